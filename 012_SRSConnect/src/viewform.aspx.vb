Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Web

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports AlreRen.belroLor.Library

''' <summary>
''' Renders a questionnaire defined in the database as rows of server controls in tblForm. On
''' postback it reads the answers back by control name, checks the required questions and stores
''' each answer. Page_Load checks the session and query string, and copies the form, response and
''' instance identifiers into hidden fields so they survive postbacks. On a postback it calls
''' SaveFormResponses before rebuilding the page through RetrieveDBQuestions, and both methods read
''' the same rows from sp_GetFormQuestions, so the names given to controls when rendering must match
''' the names read when saving. When the response ID is 0, the first stored answer draws a number
''' from a shared counter and writes it back to the hidden field, where the remaining answers and
''' RecordFormStatus reuse it.
''' </summary>
Public Class ViewForm
    Inherits System.Web.UI.Page

    Dim blnUseCheckSum As Boolean = False
    ''' <summary>
    ''' Compared with the OverRideKey query-string value on first load; a match switches the page
    ''' into admin mode.
    ''' </summary>
    Dim strOverRideKey As String = ""

    ''' <summary>
    ''' When True, a request with no numeric responseid is let through on first load instead of
    ''' being redirected to the denied page.
    ''' </summary>
    Dim blnAutoGenID As Boolean = False
    ''' <summary>
    ''' Selects GUID-based storage. Stored answers are read back by response GUID instead of by
    ''' response ID, and the first stored answer creates a new GUID when none was supplied.
    ''' </summary>
    Dim blnUseGuid As Boolean = False

    Dim intRegion As Integer = 0
    ''' <summary>
    ''' Connection string from the global settings. Every data method opens its own SqlDatabase with
    ''' it.
    ''' </summary>
    Dim strConnect As String = ""

    ''' <summary>
    ''' Holds the lookup query built by RecordFormStatus.
    ''' </summary>
    Dim strSQL As String
    ''' <summary>
    ''' Collects the error texts of unanswered required questions during SaveFormResponses.
    ''' Page_Load shows it when it is non-empty and a generic message otherwise.
    ''' </summary>
    Dim strErrorMessage As String = ""

    ''' <summary>
    ''' Created only after the security check passes. Both the save and the render paths use it for
    ''' date answers, so they depend on that check having run first.
    ''' </summary>
    Dim oDateFormat As DateFormatTools

    ''' <summary>
    ''' Set only on first load, when the override key matches, and sent as the Admin bit to
    ''' sp_GetFormQuestions. Page_Load never sets it on a postback, so it is False there.
    ''' </summary>
    Dim blnAdmin As Boolean = False

    ''' <summary>
    ''' Filled by RetrieveDBQuestions with the form ID, name and decoded description before
    ''' Page.DataBind runs at the end of Page_Load.
    ''' </summary>
    Public objFormDetails As New FormDetails
    Private oClientSecurityCheck As New ClientSecurityTools
    Private oClientDetails As New ClientDetails

    Public oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' These hidden inputs keep the form, response, GUID and instance identifiers across postbacks.
    ''' Query-string values are copied into them only on first load, and all later code reads the
    ''' hidden fields rather than the query string.
    ''' </summary>
    Protected WithEvents hdnFormID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnResponseID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnResponseGUID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnInstanceID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents tblError As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents ltrErrorMessage As System.Web.UI.WebControls.Literal
    Protected WithEvents tblForm As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents divNotes As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnPrint As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnClose As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnSave As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents lblNotes As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Checks the user, then either checks the query string (first load) or saves the posted
    ''' answers (postback), and always rebuilds the question table last. Controls created in code
    ''' are not kept between requests, so the table must be rebuilt on every request before DataBind
    ''' runs.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Settings are reloaded on every request, before any branch below uses them.
        strConnect = oGlobalSettings.FCTDSN
        intRegion = oGlobalSettings.Region
        blnUseGuid = oGlobalSettings.UseGUID
        blnAutoGenID = oGlobalSettings.AutoGenerateID
        blnUseCheckSum = False
        strOverRideKey = oGlobalSettings.OverrideKey
        Dim strChecksum As String = String.Empty
        Dim strClientID As String = String.Empty
        Dim strClientDSN As String = String.Empty
        Dim strUsername As String = String.Empty
        Dim strEmail As String = String.Empty

        ' objFormDetails needs the connection string before RetrieveDBQuestions calls its
        ' GetFormDetails for a form with no questions.
        objFormDetails.ConnectionString = strConnect

        If oClientSecurityCheck.RunCheck() Then
            ' The session's user object is read only after RunCheck succeeds. Its client ID is
            ' used to build the date formatter used for every date question.
            strClientID = CType(Session("SYSTEM_USER"), ClientDetails).ClientID
            strUsername = CType(Session("SYSTEM_USER"), ClientDetails).Username
            strEmail = CType(Session("SYSTEM_USER"), ClientDetails).Email

            oDateFormat = New DateFormatTools(strConnect, strClientID)
            oDateFormat.Region = oPortalGlobalSettings.Region
        Else
            ' Response.Redirect with a single argument ends the response, so nothing below runs
            ' for a rejected user.
            Response.Redirect("../../denied.aspx")
        End If

        ' The error table and notes panel start hidden on every request. Later steps show them
        ' only when a save fails or a required question is drawn.
        tblError.Visible = False
        divNotes.Visible = False

        If Not Page.IsPostBack Then

            ' A non-numeric formid is ignored here. The hidden field then keeps its value from the
            ' page, and the IsNumeric check before RetrieveDBQuestions decides whether the request
            ' is denied.
            If IsNumeric(Request.QueryString("formid")) Then
                hdnFormID.Value = Request.QueryString("formid")
            End If

            ' Admin mode needs a non-empty OverRideKey equal to the configured key. It also hides
            ' the Save button.
            If Request.QueryString("OverRideKey") <> "" Then
                If strOverRideKey = Request.QueryString("OverRideKey") Then
                    btnSave.Visible = False
                    blnAdmin = True
                End If
            End If

            ' A missing or non-numeric responseid is allowed only in admin mode or when IDs are
            ' generated automatically. A responseid of 0 is accepted here and makes
            ' StoreResponseInDB draw a new number from the counter.
            If IsNumeric(Request.QueryString("responseid")) Then
                hdnResponseID.Value = Request.QueryString("responseid")
            Else
                If blnAdmin = False And blnAutoGenID = False Then
                    Response.Redirect("../../denied.aspx")
                End If
            End If

            ' Without a numeric instanceid the Print, Save and Close buttons are all hidden.
            If IsNumeric(Request.QueryString("instanceid")) Then
                hdnInstanceID.Value = Request.QueryString("instanceid")
            Else
                btnPrint.Visible = False
                btnSave.Visible = False
                btnClose.Visible = False
            End If

            ' The GUID is copied as given. It is later passed on as a uniqueidentifier parameter
            ' when answers or the status row are stored.
            If Request.QueryString("responseguid") <> "" Then
                hdnResponseGUID.Value = Request.QueryString("responseguid")
            End If

            If blnAdmin = False And blnUseCheckSum = True Then

                If Request.QueryString("CS") <> "" Then
                    strChecksum = Request.QueryString("CS")
                    Dim oFC As New FormSecurity
                    Dim strNewCS As String
                    Dim intCheckSum As Integer

                    Dim intFormChk As Integer
                    Dim intRespChk As Integer
                    Dim intInstChk As Integer

                    strNewCS = oFC.SimpleEncryptDecrypt(strChecksum, 16, 2)

                    intFormChk = CType(Mid(strNewCS, 11, 5), Integer)
                    intRespChk = CType(Mid(strNewCS, 16, 5), Integer)
                    intInstChk = CType(Mid(strNewCS, 21, 4), Integer)

                    If intFormChk = CType(hdnFormID.Value, Integer) And intRespChk = CType(hdnResponseID.Value, Integer) And intInstChk = CType(hdnInstanceID.Value, Integer) Then

                        intCheckSum = oFC.CalcCheckSum(Mid(strNewCS, 1, Len(strNewCS) - 4))

                        If CInt(Mid(strNewCS, 33, 4)) <> intCheckSum Then
                            Response.Redirect("../../denied.aspx")
                        End If
                    Else
                        Response.Redirect("../../denied.aspx")
                    End If
                Else
                    Response.Redirect("../../denied.aspx")
                End If
            End If
        Else
            ' On postback the answers are saved first. The status row is written only when the
            ' save succeeded, and the question table is rebuilt afterwards in either case.
            If Not SaveFormResponses() Then
                tblError.Visible = True

                If strErrorMessage <> "" Then
                    ltrErrorMessage.Text = strErrorMessage
                Else
                    ltrErrorMessage.Text = "<span class=comp1>Error saving form, please check all required fields has been filled in.</span>"
                End If

            Else
                ' Runs after the saves, so a response ID drawn from the counter during the save is
                ' already in hdnResponseID when the status row is keyed.
                RecordFormStatus()
            End If
        End If

        ' The form ID must be numeric by now, taken from the query string on first load or from
        ' the posted hidden field on postback.
        If IsNumeric(hdnFormID.Value) Then
            RetrieveDBQuestions()
        Else
            Response.Redirect("../../denied.aspx")
        End If

        ' Binding runs after RetrieveDBQuestions has filled objFormDetails.
        Page.DataBind()

    End Sub

    ''' <summary>
    ''' Keeps one status row per form, response and instance. An existing row gets a new LastUpdated
    ''' stamp; otherwise a row is inserted with both dates set to the current time. All three hidden
    ''' fields must hold integers, or CInt throws before any query runs.
    ''' </summary>
    Sub RecordFormStatus()

        Dim parameters(5) As SqlParameter
        Dim Result As Integer
        Dim SQLString As String
        Dim Fields As String
        Dim Values As String

        Dim dbsql As SqlDatabase = New SqlDatabase(strConnect)
        Dim dr As SqlDataReader

        strSQL = "Select FormID From tbl_VFCTFormStatus " _
             & "Where FormID = " & CInt(hdnFormID.Value) _
             & " And ResponseID = " & CInt(hdnResponseID.Value) _
             & " And InstanceID = " & CInt(hdnInstanceID.Value)

        ' This reader only tests whether the row exists. The Finally block closes it whichever
        ' branch runs, including when the update or insert throws.
        dr = CType(dbsql.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        Try
        If dr.Read Then
            ' The stamp uses the invariant pattern yyyyMMdd HH:mm:ss, year-month-day with no
            ' separators, so its text does not depend on the server's culture.
            SQLString = "Update tbl_VFCTFormStatus Set " _
                & "LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' " _
                & "Where FormID = " & CInt(hdnFormID.Value) _
                & " And ResponseID = " & CInt(hdnResponseID.Value) _
                & " And InstanceID = " & CInt(hdnInstanceID.Value)

            Result = dbsql.ExecuteNonQuery(CommandType.Text, SQLString)
        Else
            Fields = "(FormID, ResponseID, ResponseGUID, InstanceID, DateEntered, LastUpdated)"

            Values = "(@FormID, @ResponseID, @ResponseGUID, @InstanceID, @DateEntered, @LastUpdated)"

            SQLString = "Insert INTO tbl_VFCTFormStatus " & Fields & " Values " & Values

            ' The insert goes through parameters, so the GUID and the dates are typed by the
            ' command instead of being joined into the SQL text.
            Dim dbCmd As Data.Common.DbCommand = dbsql.GetSqlStringCommand(SQLString)

            dbsql.AddInParameter(dbCmd, "@FormID", SqlDbType.Int, CInt(hdnFormID.Value))
            dbsql.AddInParameter(dbCmd, "@ResponseID", SqlDbType.Int, CInt(hdnResponseID.Value))

            ' The GUID column is filled only when GUID mode is on and a GUID is known; otherwise
            ' it is stored as NULL.
            If blnUseGuid = True And hdnResponseGUID.Value <> "" Then
                dbsql.AddInParameter(dbCmd, "@ResponseGUID", SqlDbType.UniqueIdentifier, hdnResponseGUID.Value)
            Else
                dbsql.AddInParameter(dbCmd, "@ResponseGUID", SqlDbType.UniqueIdentifier, DBNull.Value)
            End If

            dbsql.AddInParameter(dbCmd, "@InstanceID", SqlDbType.Int, CInt(hdnInstanceID.Value))

            ' Both dates are taken from the clock and formatted to whole seconds, so a new row
            ' starts with DateEntered and LastUpdated (almost always) equal.
            dbsql.AddInParameter(dbCmd, "@DateEntered", SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            dbsql.AddInParameter(dbCmd, "@LastUpdated", SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))

            Result = dbsql.ExecuteNonQuery(dbCmd)

            dbCmd.Dispose()
            dbCmd = Nothing
            dbsql = Nothing
        End If
        Finally
        dr.Close()
        dr = Nothing
        End Try
        dbsql = Nothing
    End Sub

    ''' <summary>
    ''' Reads one answer per non-directive question from the posted form and checks the required
    ''' questions. The answers are stored only if no required answer is empty, so a failed check
    ''' writes nothing at all. Any exception is written to the response and makes the result False.
    ''' </summary>
    Function SaveFormResponses() As Boolean

        Dim strResponse As String
        Dim strQuestion As String
        Dim strQuestionError As String
        Dim intCount As Integer
        Dim intQID As Integer
        Dim intTypeID As Integer
        Dim intCurrencyFormatID As Integer
        Dim blnRequiredResponse As Boolean
        ' Each entry holds the question ID, the answer text and the question text, and is kept
        ' until every question has been checked.
        Dim colPending As New System.Collections.ArrayList
        SaveFormResponses = True

        Dim dbsql As SqlDatabase
        Try
            dbsql = New SqlDatabase(strConnect)

            Dim ds As DataSet = New DataSet
            Dim dbCmd As Data.Common.DbCommand

            ' Called with the same procedure and parameter names as in RetrieveDBQuestions, so
            ' these rows describe the controls that were rendered.
            dbCmd = dbsql.GetStoredProcCommand("sp_GetFormQuestions")
            dbsql.AddInParameter(dbCmd, "FormID", SqlDbType.Int, CInt(hdnFormID.Value))
            dbsql.AddInParameter(dbCmd, "Admin", SqlDbType.Bit, blnAdmin)

            ds = dbsql.ExecuteDataSet(dbCmd)

            For intCount = 0 To ds.Tables(0).Rows.Count - 1

                intQID = CType(ds.Tables(0).Rows(intCount)("QuestionID"), Integer)
                intTypeID = CType(ds.Tables(0).Rows(intCount)("ResponseTypeID"), Integer)
                strQuestion = CType(ds.Tables(0).Rows(intCount)("Question"), String)
                blnRequiredResponse = CType(ds.Tables(0).Rows(intCount)("RequiredResponse"), Boolean)
                ' A NULL ErrorMessage still adds the line break to strErrorMessage.
                If Not IsDBNull(ds.Tables(0).Rows(intCount)("ErrorMessage")) Then
                    strQuestionError = CType(ds.Tables(0).Rows(intCount)("ErrorMessage"), String)
                Else
                    strQuestionError = ""
                End If

                strResponse = ""
                Select Case intTypeID
                    Case enumResponseType.Text
                        ' The posted field names are built from the question ID the same way
                        ' RetrieveDBQuestions builds the control IDs; for example, question 42 is
                        ' read from txtResponse_Q42.
                        strResponse = Request.Form("txtResponse_Q" & intQID)
                    Case enumResponseType.TextArea
                        ' An HTML-enabled text area is rendered as an editable div, which posts
                        ' nothing, so the answer comes from its companion hidden field
                        ' hdnResponse_Q.
                        If CType(ds.Tables(0).Rows(intCount)("AllowHTML"), Boolean) = True Then
                            strResponse = Request.Form("hdnResponse_Q" & intQID)
                        Else
                            strResponse = Request.Form("txtResponse_Q" & intQID)
                        End If
                    Case enumResponseType.FixedChoice
                        Dim Choices() As String
                        ' Choices are stored one per line. The index counts every line, empty ones
                        ' included, which matches the indices used in the checkbox IDs when
                        ' rendering.
                        Choices = Split(CType(ds.Tables(0).Rows(intCount)("Choices"), String), Chr(10))

                        Select Case CType(ds.Tables(0).Rows(intCount)("ChoiceFormat"), String)
                            Case "CHECKBOX"
                                Dim intIndex As Integer

                                For intIndex = 0 To UBound(Choices)
                                    ' A checkbox rendered without a value attribute posts "on"
                                    ' when ticked and nothing otherwise. Ticked choices are joined
                                    ' with commas: with choices Red, Green and Blue and boxes 0
                                    ' and 2 ticked, the result is "Red,Blue," before the last
                                    ' comma is removed.
                                    If UCase(Request.Form("chkResponse_Q" & intQID & "_Choice" & intIndex)) = "ON" Then
                                        strResponse = strResponse & Choices(intIndex) & ","
                                    End If
                                Next

                                ' A ticked Others box adds the free text from txtChoiceExtra_Q as
                                ' the last list entry. On rendering, a last entry that matches
                                ' none of the choices is taken to be this text.
                                If Not IsDBNull(ds.Tables(0).Rows(intCount)("AdditionalField")) AndAlso CType(ds.Tables(0).Rows(intCount)("AdditionalField"), Boolean) = True Then
                                    If UCase(Request.Form("chkResponse_Q" & intQID & "_ChoiceExt")) = "ON" Then
                                        strResponse = strResponse & Request.Form("txtChoiceExtra_Q" & intQID) & ","
                                    End If
                                End If

                                ' With nothing ticked the answer stays empty, which is what the
                                ' required check tests.
                                If strResponse <> "" Then
                                    'Remove last comma from list of choices selected
                                    strResponse = Left(strResponse, Len(strResponse) - 1)
                                End If
                            Case "SELECT"
                                strResponse = Request.Form("selResponse_Q" & intQID)

                                If Not IsDBNull(ds.Tables(0).Rows(intCount)("AdditionalField")) AndAlso CType(ds.Tables(0).Rows(intCount)("AdditionalField"), Boolean) = True Then
                                    ' Choosing the Others item (compared without regard to case)
                                    ' replaces the answer with the typed text, so the stored value
                                    ' is either a listed choice or that text.
                                    If UCase(strResponse) = "OTHERS" Then
                                        strResponse = Request.Form("txtChoiceExtra_Q" & intQID)
                                    End If
                                End If

                            Case "RADIO"
                                ' All radio buttons of a question share the group name
                                ' radResponse_Q plus the question ID, and that group name is the
                                ' field read here.
                                strResponse = Request.Form("radResponse_Q" & intQID)

                                If Not IsDBNull(ds.Tables(0).Rows(intCount)("AdditionalField")) AndAlso CType(ds.Tables(0).Rows(intCount)("AdditionalField"), Boolean) = True Then
                                    If UCase(strResponse) = "OTHERS" Then
                                        strResponse = Request.Form("txtChoiceExtra_Q" & intQID)
                                    End If
                                End If
                        End Select
                    Case enumResponseType.Number
                        strResponse = Request.Form("txtResponse_Q" & intQID)
                        ' Formatting added on the client is stripped; for example, "1,234.5%"
                        ' becomes "1234.5".
                        strResponse = Replace(strResponse, "%", "")
                        strResponse = Replace(strResponse, ",", "")
                    Case enumResponseType.Decimal
                        intCurrencyFormatID = CType(ds.Tables(0).Rows(intCount)("CurrencyFormat"), Integer)
                        strResponse = Request.Form("txtResponse_Q" & intQID)
                        ' RemoveCurrency returns a Double, which is turned back into text here. An
                        ' empty or non-numeric entry makes its CDbl throw, and the Catch below
                        ' turns that into a failed save.
                        strResponse = RemoveCurrency(strResponse, intCurrencyFormatID)
                    Case enumResponseType.DateTime
                        strResponse = Request.Form("txtResponse_Q" & intQID)

                        If strResponse <> "" Then
                            ' An empty date skips CorrectFormat and stays empty, so a required
                            ' date question still fails the check.
                            strResponse = oDateFormat.CorrectFormat(strResponse, True)
                        End If
                    Case enumResponseType.CheckBox
                        strResponse = Request.Form("chkResponse_Q" & intQID)
                        ' A single checkbox is never empty, because an unticked box gives "No".
                        ' The required check therefore cannot fail for this type.
                        If UCase(strResponse) = "ON" Then
                            strResponse = "Yes"
                        Else
                            strResponse = "No"
                        End If
                End Select

                ' A failed required question does not stop the loop, so every missing answer adds
                ' its message in the same pass.
                If blnRequiredResponse Then
                    If strResponse = "" Then
                        strErrorMessage = strErrorMessage & strQuestionError & "<br />"
                        SaveFormResponses = False
                    End If
                End If
                ' Directive rows are for display only and are never stored.
                If intTypeID <> enumResponseType.Directive Then
                    colPending.Add(New Object() {intQID, strResponse, ds.Tables(0).Rows(intCount)("Question")})
                End If
            Next
            If SaveFormResponses = True Then
                ' Answers are stored one at a time in question order. A failed store writes a
                ' notice naming the question but leaves the result True.
                For Each objPending As Object() In colPending
                    ' The first call may create a new response ID or GUID inside
                    ' StoreResponseInDB. Both are written to the hidden fields, so the later calls
                    ' in this loop reuse them.
                    If StoreResponseInDB(CInt(objPending(0)), CStr(objPending(1))) = False Then
                        Response.Write("Error Saving - " & CStr(objPending(2)))
                    End If
                Next
            End If
            ds.Dispose()
            ds = Nothing
            dbCmd.Dispose()
            dbCmd = Nothing
        Catch ex As Exception
            ' The exception message is written straight into the page output, and the page is
            ' still rebuilt afterwards.
            Response.Write(ex.Message)
            SaveFormResponses = False
        End Try
    End Function

    ''' <summary>
    ''' Writes one answer through sp_RecordQuestionResponse and returns True when the call affected
    ''' at least one row. For a new response, the response ID and GUID are resolved on the first
    ''' answer and kept in the hidden fields for the answers that follow.
    ''' </summary>
    Function StoreResponseInDB(ByVal QuestionID As Integer, ByVal QResponse As String) As Boolean

        Dim dbsql As SqlDatabase = New SqlDatabase(strConnect)
        Dim IntRecords As Integer

        Dim dbCmd As Data.Common.DbCommand = dbsql.GetStoredProcCommand("sp_RecordQuestionResponse")

        dbsql.AddInParameter(dbCmd, "FormID", SqlDbType.Int, CInt(hdnFormID.Value))
        ' A response ID of 0 means a new response, so the next counter value is used.
        ' GetResponseCounter also stores that value in hdnResponseID, so within one request only
        ' the first answer draws a number.
        If CInt(hdnResponseID.Value) = 0 Then
            dbsql.AddInParameter(dbCmd, "ResponseID", SqlDbType.Int, GetResponseCounter())
        Else
            dbsql.AddInParameter(dbCmd, "ResponseID", SqlDbType.Int, CInt(hdnResponseID.Value))
        End If

        ' In GUID mode a missing GUID is created once and saved to hdnResponseGUID. Without GUID
        ' mode the parameter is NULL.
        If hdnResponseGUID.Value = "" Then
            If blnUseGuid = True Then
                Dim gidResponse As Guid = Guid.NewGuid()
                hdnResponseGUID.Value = gidResponse.ToString()
                dbsql.AddInParameter(dbCmd, "ResponseGUID", SqlDbType.UniqueIdentifier, gidResponse)
            Else
                dbsql.AddInParameter(dbCmd, "ResponseGUID", SqlDbType.UniqueIdentifier, DBNull.Value)
            End If
        Else
            dbsql.AddInParameter(dbCmd, "ResponseGUID", SqlDbType.UniqueIdentifier, hdnResponseGUID.Value)
        End If

        dbsql.AddInParameter(dbCmd, "InstanceID", SqlDbType.Int, CInt(hdnInstanceID.Value))
        dbsql.AddInParameter(dbCmd, "QuestionID", SqlDbType.Int, QuestionID)
        dbsql.AddInParameter(dbCmd, "Response", SqlDbType.NVarChar, QResponse)

        ' The row count returned here is the only value used to decide the result.
        IntRecords = dbsql.ExecuteNonQuery(dbCmd)

        dbCmd.Dispose()
        dbCmd = Nothing
        dbsql = Nothing

        If IntRecords > 0 Then
            StoreResponseInDB = True
        Else
            StoreResponseInDB = False
        End If
    End Function

    ''' <summary>
    ''' Builds the form as rows of tblForm. Each question gets a title row with one cell spanning
    ''' three columns, then an answer row with a 20-wide spacer cell and a full-width cell holding
    ''' the input. Each input is filled from the stored answer when there is one, otherwise from the
    ''' question's default. It returns True whenever it finishes.
    ''' </summary>
    Function RetrieveDBQuestions() As Boolean

        Dim intDecimalPlaces As Integer = 0
        Dim intCount As Integer = 0
        Dim i As Integer

        Dim lblTitle As Label
        Dim txtText As TextBox
        Dim chkTitle As CheckBox
        Dim selOptions As DropDownList
        Dim radOptions As RadioButton
        Dim imgStyle As Image

        Dim intCurrencyFormatID As Integer = 0
        Dim strStyle As String
        Dim strWidth As String = ""

        Dim intQID As Integer = 0
        Dim strValue As String = ""

        Dim dblMinValue As Double
        Dim dblMaxValue As Double

        ' intDecPlaces is used as the index of the cell being filled in the latest row: 0 for the
        ' title or spacer cell, 1 for the answer cell.
        Dim intDecPlaces As Integer = 0
        Dim blnRequiredResponse As Boolean

        Dim dbsql As SqlDatabase
        dbsql = New SqlDatabase(strConnect)

        Dim ds As DataSet = New DataSet
        Dim dbCmd As Data.Common.DbCommand

        dbCmd = dbsql.GetStoredProcCommand("sp_GetFormQuestions")
        dbsql.AddInParameter(dbCmd, "FormID", SqlDbType.Int, CInt(hdnFormID.Value))
        dbsql.AddInParameter(dbCmd, "Admin", SqlDbType.Bit, blnAdmin)

        ds = dbsql.ExecuteDataSet(dbCmd)

        ' When the procedure returns no question rows, only the form's own details are loaded.
        If ds.Tables(0).Rows.Count > 0 Then
            ' An existing response (an ID other than 0) may be shown only when the form is
            ' published. The Publish flag is read from the first row.
            If IsNumeric(hdnResponseID.Value) Then
                If CInt(hdnResponseID.Value) <> 0 Then
                    If CType(ds.Tables(0).Rows(0)("Publish"), Boolean) = False Then
                        Response.Redirect("../../denied.aspx")
                    End If
                End If
            End If

            Dim blnCheckQ As Boolean = False

            For intCount = 0 To ds.Tables(0).Rows.Count - 1

                blnRequiredResponse = CType(ds.Tables(0).Rows(intCount)("RequiredResponse"), Boolean)

                intQID = CType(ds.Tables(0).Rows(intCount)("QuestionID"), Integer)
                ' Looks up the stored answer to this question; an empty string means there is
                ' none.
                strValue = RetrieveResponseFromDB(intQID)

                intDecPlaces = 0

                ' A NULL MinValue or MaxValue becomes 0. A MaxValue of 0 later means no range
                ' check is attached to the input.
                If Not IsDBNull(ds.Tables(0).Rows(intCount)("MinValue")) Then
                    dblMinValue = CType(ds.Tables(0).Rows(intCount)("MinValue"), Double)
                Else
                    dblMinValue = 0
                End If

                If Not IsDBNull(ds.Tables(0).Rows(intCount)("MaxValue")) Then
                    dblMaxValue = CType(ds.Tables(0).Rows(intCount)("MaxValue"), Double)
                Else
                    dblMaxValue = 0
                End If

                ' The form-level columns repeat on every row, so they are copied only once, from
                ' the first row.
                If intCount = 0 Then
                    objFormDetails.FormID = CInt(hdnFormID.Value)
                    objFormDetails.FormName = CType(ds.Tables(0).Rows(0)("FormName"), String)
                    objFormDetails.FormDescription = Server.HtmlDecode(CStr(ds.Tables(0).Rows(0)("FormDescription")))
                End If

                AddNewRow()
                ' The title cell spans three columns; because a span is given, AddNewCell ignores
                ' the width argument.
                AddNewCell(intDecPlaces, "0", 3, False, "left")

                'Add Question Text
                lblTitle = New Label
                lblTitle.CssClass = "formquestion"
                ' Question text is stored encoded and is decoded back to markup for the label.
                lblTitle.Text = Server.HtmlDecode(CType(ds.Tables(0).Rows(intCount)("Question"), String))

                If blnRequiredResponse Then
                    blnCheckQ = True
                    ' Required questions get an asterisk in class comp1, and blnCheckQ records
                    ' that the notes panel must be shown.
                    lblTitle.Text = lblTitle.Text & " <span class=comp1>*</span>"
                End If

                tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(lblTitle)
                'Add Question Text

                AddNewRow()

                ' Directive questions get an empty answer row. Every other type gets the spacer
                ' cell and the answer cell, which leaves intDecPlaces at 1 for the input.
                If CType(ds.Tables(0).Rows(intCount)("ResponseTypeID"), Integer) <> enumResponseType.Directive Then
                    AddNewCell(intDecPlaces, "20", 0, True, "left")
                    lblTitle = New Label
                    lblTitle.CssClass = "style1"
                    lblTitle.Text = "&nbsp;"

                    tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(lblTitle)

                    intDecPlaces = intDecPlaces + 1
                    AddNewCell(intDecPlaces, "100%", 0, False, "left")
                End If

                Select Case CType(ds.Tables(0).Rows(intCount)("ResponseTypeID"), Integer)
                    Case enumResponseType.Text
                        txtText = New TextBox
                        ' These control IDs follow the naming that SaveFormResponses reads back,
                        ' so renaming either side breaks saving.
                        txtText.ID = "txtResponse_Q" & CStr(intQID)

                        ' MaxLength is applied only when the value is positive.
                        If Not IsDBNull(ds.Tables(0).Rows(intCount)("MaxCharacters")) Then
                            If CType(ds.Tables(0).Rows(intCount)("MaxCharacters"), Integer) > 0 Then
                                txtText.MaxLength = CType(ds.Tables(0).Rows(intCount)("MaxCharacters"), Integer)
                            End If
                        End If

                        ' An empty or NULL ResponseStyle falls back to a width of 350 pixels.
                        If Not IsDBNull(ds.Tables(0).Rows(intCount)("ResponseStyle")) Then
                            If CStr(ds.Tables(0).Rows(intCount)("ResponseStyle")) <> "" Then
                                txtText.Attributes("style") = CType(ds.Tables(0).Rows(intCount)("ResponseStyle"), String)
                            Else
                                txtText.Attributes("style") = "width: 350px"
                            End If
                        Else
                            txtText.Attributes("style") = "width: 350px"
                        End If

                        If Not IsDBNull(ds.Tables(0).Rows(intCount)("DefaultValue")) Then
                            txtText.Text = CType(ds.Tables(0).Rows(intCount)("DefaultValue"), String)
                        End If

                        ' The stored answer is assigned after the default, so it overrides it.
                        If strValue <> "" Then
                            txtText.Text = strValue
                        End If

                        tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(txtText)
                    Case enumResponseType.TextArea
                        If Not IsDBNull(ds.Tables(0).Rows(intCount)("ResponseStyle")) Then
                            If CStr(ds.Tables(0).Rows(intCount)("ResponseStyle")) <> "" Then
                                strStyle = CType(ds.Tables(0).Rows(intCount)("ResponseStyle"), String)
                                ' The width declaration is cut out of the style so the toolbar
                                ' above the editor can use the same width. For example, "height:
                                ' 80px; width: 400px; color: red" gives "width: 400px"; when no
                                ' semicolon follows, the rest of the string is taken.
                                If InStr(strStyle, "width") <> 0 Then
                                    Dim intWidthStart As Integer = InStr(strStyle, "width")
                                    Dim intWidthEnd As Integer = InStr(intWidthStart, strStyle, ";")
                                    If intWidthEnd = 0 Then intWidthEnd = Len(strStyle) + 1
                                    strWidth = Mid(strStyle, intWidthStart, intWidthEnd - intWidthStart)
                                End If
                            Else
                                strStyle = "width: 350px; height: 70px"
                                strWidth = "width: 350px"
                            End If
                        Else
                            strStyle = "width: 350px; height: 70px"
                            strWidth = "width: 350px"
                        End If

                        ' HTML answers get a toolbar of image buttons above a contenteditable div.
                        ' Each button calls setStyle_VersaEdit with a command name and the div's
                        ' ID.
                        If CType(ds.Tables(0).Rows(intCount)("AllowHTML"), Boolean) = True Then
                            Dim tblHidden As New HtmlTable
                            tblHidden.Border = 0
                            tblHidden.CellPadding = 3
                            tblHidden.CellSpacing = 0
                            ' The toolbar table takes the width found in the question's style plus
                            ' a fixed height of 20 pixels.
                            tblHidden.Attributes("style") = strWidth & "; height: 20px"
                            tblHidden.Attributes("class") = "mainBodyHeader"

                            tblHidden.Rows.Add(New HtmlTableRow)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Align = "left"
                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).VAlign = "middle"
                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Width = "100%"

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('bold', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/bold.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('underline', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/under.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('italic', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/italic.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('JustifyLeft', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/aleft.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('JustifyCenter', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/center.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('JustifyRight', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/aright.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('JustifyFull', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/justify.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('InsertUnorderedList', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/blist.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('InsertOrderedList', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/nlist.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('Outdent', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/ileft.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('Indent', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/iright.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('CreateLink', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/wlink.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            imgStyle = New Image
                            imgStyle.Attributes("hspace") = "0"
                            imgStyle.Attributes("vspace") = "0"
                            imgStyle.Attributes("onClick") = "javascript:setStyle_VersaEdit('InsertImage', 'divResponse_Q" & intQID & "');"
                            imgStyle.Attributes("onmouseover") = "button_over(this);"
                            imgStyle.Attributes("onmouseout") = "button_out(this);"
                            imgStyle.ImageUrl = "images/editor/image1.png"
                            imgStyle.ImageAlign = ImageAlign.AbsMiddle
                            imgStyle.BorderWidth = Unit.Pixel(0)

                            tblHidden.Rows(tblHidden.Rows.Count - 1).Cells(0).Controls.Add(imgStyle)

                            ' The toolbar cell loses its bottom padding and the editor cell its
                            ' top padding, so the two sit together.
                            tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Attributes("style") = "padding-bottom: 0px"
                            tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(tblHidden)

                            ' A new row holds the editor, with the spacer cell at index 0 and the
                            ' editor cell at index 1.
                            intDecPlaces = 0
                            AddNewRow()
                            AddNewCell(intDecPlaces, "20", 0, True, "left")
                            lblTitle = New Label
                            lblTitle.CssClass = "style1"
                            lblTitle.Text = "&nbsp;"

                            tblForm.Rows(tblForm.Rows.Count - 1).Cells(0).Controls.Add(lblTitle)

                            intDecPlaces = intDecPlaces + 1
                            AddNewCell(intDecPlaces, "100%", 0, False, "left")

                            'add hidden fields to store response
                            Dim hdnHidden As New HtmlInputHidden
                            ' The hidden field carries the stored HTML and is the field
                            ' SaveFormResponses reads. The div is created on the server without
                            ' the stored content.
                            hdnHidden.ID = "hdnResponse_Q" & intQID

                            If strValue <> "" Then
                                hdnHidden.Value = strValue
                            End If

                            Dim divResponse As New HtmlGenericControl
                            divResponse.ID = "divResponse_Q" & intQID
                            divResponse.Attributes("style") = strStyle
                            divResponse.Attributes("class") = "editDiv"
                            ' The div's ID matches the target passed by every toolbar button
                            ' above.
                            divResponse.Attributes("contenteditable") = "true"

                            tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Attributes("style") = "padding-top: 0px"
                            tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(hdnHidden)
                            tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(divResponse)
                        Else
                            ' Otherwise a plain multi-line text box is used, with a style that
                            ' falls back to 350 by 70 pixels.
                            txtText = New TextBox
                            txtText.ID = "txtResponse_Q" & CStr(intQID)
                            txtText.TextMode = TextBoxMode.MultiLine
                            txtText.Attributes("style") = strStyle

                            If strValue <> "" Then
                                txtText.Text = strValue
                            End If

                            tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(txtText)
                        End If
                    Case enumResponseType.FixedChoice
                        Dim Choices() As String
                        Dim AdditionalChoice As String = String.Empty

                        ' Choices are split on line feeds. Empty lines are skipped when rendering
                        ' but still use up an index; for example, "A", "" and "B" give the IDs
                        ' _Choice0 and _Choice2.
                        Choices = Split(CType(ds.Tables(0).Rows(intCount)("Choices"), String), Chr(10))

                        Select Case CType(ds.Tables(0).Rows(intCount)("ChoiceFormat"), String)
                            Case "CHECKBOX"
                                For i = 0 To UBound(Choices)
                                    If Choices(i) <> "" Then
                                        ' Every choice after the first goes on its own row with a
                                        ' spacer, so intDecPlaces is reset to 0 and then moved to
                                        ' the answer cell.
                                        If i > 0 Then
                                            intDecPlaces = 0
                                            AddNewRow()
                                            AddNewCell(intDecPlaces, "20", 0, False, "left")
                                            lblTitle = New Label
                                            lblTitle.CssClass = "style1"
                                            lblTitle.Text = "&nbsp;"

                                            tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(lblTitle)

                                            intDecPlaces = intDecPlaces + 1
                                            AddNewCell(intDecPlaces, "100%", 0, False, "left")
                                        End If

                                        chkTitle = New CheckBox
                                        chkTitle.ID = "chkResponse_Q" & intQID & "_Choice" & i
                                        chkTitle.Text = Choices(i)

                                        ' A choice is ticked when it appears exactly as one of the
                                        ' comma-separated entries of the stored answer.
                                        If Array.IndexOf(Split(strValue, ","), Choices(i)) >= 0 Then
                                            chkTitle.Checked = True
                                        End If

                                        tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(chkTitle)
                                    End If
                                Next

                                If Not IsDBNull(ds.Tables(0).Rows(intCount)("AdditionalField")) Then
                                    If CType(ds.Tables(0).Rows(intCount)("AdditionalField"), Boolean) = True Then
                                        AddNewRow()
                                        AddNewCell(0, "20", 0, False, "left")
                                        lblTitle = New Label
                                        lblTitle.CssClass = "style1"
                                        lblTitle.Text = "&nbsp;"

                                        tblForm.Rows(tblForm.Rows.Count - 1).Cells(0).Controls.Add(lblTitle)

                                        chkTitle = New CheckBox
                                        chkTitle.ID = "chkResponse_Q" & intQID & "_ChoiceExt"
                                        chkTitle.Text = "Others, please specify"
                                        ' The Others box is ticked when the last stored entry is
                                        ' not a listed choice. For example, the stored answer
                                        ' "Red,Teal" with choices Red and Green gives "Teal",
                                        ' which also fills the extra text box below.
                                        Dim AdditionalChoices() As String = Split(strValue, ",")
                                        AdditionalChoice = ""

                                        For i = 0 To UBound(Choices)
                                            If AdditionalChoices(UBound(AdditionalChoices)) = Choices(i) Then
                                                AdditionalChoice = Choices(i)
                                                Exit For
                                            End If
                                        Next

                                        If AdditionalChoice = "" And strValue <> "" Then
                                            chkTitle.Checked = True
                                            AdditionalChoice = AdditionalChoices(UBound(AdditionalChoices))
                                        End If

                                        ' The Others checkbox goes into cell 1 of its own row,
                                        ' after the spacer at cell 0.
                                        AddNewCell(1, "100%", 0, False, "left")

                                        tblForm.Rows(tblForm.Rows.Count - 1).Cells(1).Controls.Add(chkTitle)
                                    End If
                                End If
                            Case "SELECT"
                                selOptions = New DropDownList
                                selOptions.ID = "selResponse_Q" & intQID
                                ' The empty first item lets the list start with nothing chosen;
                                ' posting it gives an empty answer, which fails a required check.
                                selOptions.Items.Insert(0, New ListItem("{Select Below}", ""))

                                For i = 0 To UBound(Choices)
                                    If Choices(i) <> "" Then
                                        selOptions.Items.Add(New ListItem(Choices(i), Choices(i)))
                                        If Not IsNothing(strValue) And Not IsNothing(Choices(i)) Then
                                            ' The stored answer is matched after trimming both
                                            ' sides.
                                            If strValue.Trim() = Choices(i).Trim() Then
                                                selOptions.Items(selOptions.Items.Count - 1).Selected = True
                                            End If
                                        End If
                                    End If
                                Next

                                If Not IsDBNull(ds.Tables(0).Rows(intCount)("AdditionalField")) Then
                                    If CType(ds.Tables(0).Rows(intCount)("AdditionalField"), Boolean) = True Then
                                        ' When the stored answer is not a listed choice, the
                                        ' Others item is selected and the text goes into the extra
                                        ' text box. This mirrors SaveFormResponses, which replaces
                                        ' Others with the typed text.
                                        selOptions.Items.Add(New ListItem("Others", "Others"))

                                        Dim AdditionalChoices() As String = Split(strValue, ",")
                                        AdditionalChoice = ""

                                        For i = 0 To UBound(Choices)
                                            If AdditionalChoices(UBound(AdditionalChoices)) = Choices(i) Then
                                                AdditionalChoice = Choices(i)
                                                Exit For
                                            End If
                                        Next

                                        If AdditionalChoice = "" And strValue <> "" Then
                                            selOptions.Items(selOptions.Items.Count - 1).Selected = True
                                            AdditionalChoice = AdditionalChoices(UBound(AdditionalChoices))
                                        End If
                                    End If
                                End If

                                ' An empty or NULL ResponseStyle falls back to a width of 350
                                ' pixels.
                                If Not IsDBNull(ds.Tables(0).Rows(intCount)("ResponseStyle")) Then
                                    If CType(ds.Tables(0).Rows(intCount)("ResponseStyle"), String) <> "" Then
                                        selOptions.Attributes("style") = CType(ds.Tables(0).Rows(intCount)("ResponseStyle"), String)
                                    Else
                                        selOptions.Attributes("style") = "width: 350px"
                                    End If
                                Else
                                    selOptions.Attributes("style") = "width: 350px"
                                End If

                                tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(selOptions)
                            Case "RADIO"
                                Dim blnValueFound As Boolean = False

                                For i = 0 To UBound(Choices)
                                    If Choices(i) <> "" Then
                                        If i > 0 Then
                                            intDecPlaces = 0
                                            AddNewRow()
                                            AddNewCell(intDecPlaces, "20", 0, False, "left")
                                            lblTitle = New Label
                                            lblTitle.CssClass = "style1"
                                            lblTitle.Text = "&nbsp;"

                                            tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(lblTitle)

                                            intDecPlaces = intDecPlaces + 1
                                            AddNewCell(intDecPlaces, "100%", 0, False, "left")
                                        End If
                                        radOptions = New RadioButton
                                        ' Each radio button needs its own ID, built from the
                                        ' question ID and the choice text. The shared GroupName
                                        ' makes them one group, posted under radResponse_Q plus
                                        ' the question ID.
                                        radOptions.ID = "Q" & CStr(intQID) & "_" & Choices(i)
                                        radOptions.GroupName = "radResponse_Q" & CStr(intQID)
                                        radOptions.Text = Choices(i)
                                        radOptions.Attributes("value") = Choices(i)

                                        If Not IsNothing(strValue) And Not IsNothing(Choices(i)) Then
                                            If strValue.Trim() = Choices(i).Trim() Then
                                                blnValueFound = True
                                                radOptions.Checked = True
                                            End If
                                        End If

                                        tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(radOptions)
                                    End If
                                Next

                                If Not IsDBNull(ds.Tables(0).Rows(intCount)("AdditionalField")) Then
                                    If CType(ds.Tables(0).Rows(intCount)("AdditionalField"), Boolean) = True Then
                                        AddNewRow()
                                        AddNewCell(0, "20", 0, False, "left")
                                        lblTitle = New Label
                                        lblTitle.CssClass = "style1"
                                        lblTitle.Text = "&nbsp;"

                                        tblForm.Rows(tblForm.Rows.Count - 1).Cells(0).Controls.Add(lblTitle)
                                        AddNewCell(1, "100%", 0, False, "left")

                                        radOptions = New RadioButton
                                        radOptions.ID = "Q" & CStr(intQID) & "_Others"
                                        radOptions.GroupName = "radResponse_Q" & CStr(intQID)
                                        radOptions.Text = "Others, please specify"
                                        radOptions.Attributes("value") = "Others"

                                        ' Others is selected only when a stored answer exists and
                                        ' matched none of the choices, and that stored text then
                                        ' goes into the extra text box.
                                        If blnValueFound = False Then
                                            If strValue <> "" Then
                                                radOptions.Checked = True
                                                AdditionalChoice = strValue
                                            End If
                                        End If

                                        tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(radOptions)
                                    End If
                                End If
                        End Select

                        ' Every fixed-choice question with AdditionalField gets a free-text box
                        ' named txtChoiceExtra_Q on its own row, filled from AdditionalChoice.
                        If Not IsDBNull(ds.Tables(0).Rows(intCount)("AdditionalField")) Then
                            If CType(ds.Tables(0).Rows(intCount)("AdditionalField"), Boolean) = True Then
                                AddNewRow()
                                AddNewCell(0, "20", 0, False, "left")
                                lblTitle = New Label
                                lblTitle.CssClass = "style1"
                                lblTitle.Text = "&nbsp;"

                                tblForm.Rows(tblForm.Rows.Count - 1).Cells(0).Controls.Add(lblTitle)
                                AddNewCell(1, "100%", 0, False, "left")

                                txtText = New TextBox
                                txtText.ID = "txtChoiceExtra_Q" & intQID

                                If Not IsDBNull(ds.Tables(0).Rows(intCount)("ResponseStyle")) Then
                                    If CStr(ds.Tables(0).Rows(intCount)("ResponseStyle")) <> "" Then
                                        txtText.Attributes("style") = CType(ds.Tables(0).Rows(intCount)("ResponseStyle"), String)
                                    Else
                                        txtText.Attributes("style") = "width: 350px"
                                    End If
                                Else
                                    txtText.Attributes("style") = "width: 350px"
                                End If

                                ' AdditionalChoice is empty unless one of the branches above found
                                ' an unmatched stored entry.
                                txtText.Text = AdditionalChoice

                                tblForm.Rows(tblForm.Rows.Count - 1).Cells(1).Controls.Add(txtText)
                            End If
                        End If
                    Case enumResponseType.Number
                        ' Numbers are shown through FormatNumber with the configured number of
                        ' decimal places, and client script keeps the same format on blur.
                        intDecimalPlaces = CType(ds.Tables(0).Rows(intCount)("DecimalPlaces"), Integer)
                        txtText = New TextBox
                        txtText.ID = "txtResponse_Q" & intQID
                        txtText.Attributes("onkeypress") = "return Check_Decimal();"
                        txtText.Attributes("onblur") = "FormatDecimal(this, " & intDecimalPlaces & ");"

                        If Not IsDBNull(ds.Tables(0).Rows(intCount)("ResponseStyle")) Then
                            If CType(ds.Tables(0).Rows(intCount)("ResponseStyle"), String) <> "" Then
                                txtText.Attributes("style") = CType(ds.Tables(0).Rows(intCount)("ResponseStyle"), String)
                            Else
                                txtText.Attributes("style") = "text-align: right; width: 100px"
                            End If
                        Else
                            txtText.Attributes("style") = "text-align: right; width: 100px"
                        End If

                        If Not IsDBNull(ds.Tables(0).Rows(intCount)("DefaultValue")) Then
                            If CType(ds.Tables(0).Rows(intCount)("DefaultValue"), String) <> "" Then
                                txtText.Text = FormatNumber(CType(ds.Tables(0).Rows(intCount)("DefaultValue"), String), intDecimalPlaces)
                            End If
                        End If

                        If strValue <> "" Then
                            ' A stored answer replaces the default and is formatted the same way.
                            txtText.Text = FormatNumber(strValue, intDecimalPlaces)
                        End If

                        ' Percent questions show a trailing % and reformat as a percentage on
                        ' blur; SaveFormResponses strips the sign again.
                        If CType(ds.Tables(0).Rows(intCount)("ShowAsPercent"), Boolean) = True Then
                            txtText.Attributes("onblur") = "FormatDecimal(this, " & intDecimalPlaces & "); CmdFormatPercent();"
                            If txtText.Text <> "" Then
                                txtText.Text = txtText.Text & "%"
                            End If
                        End If

                        ' The range check is put first in the blur handler. For example, min 0,
                        ' max 100 and 2 places give "Check_Min_Max(0, 100); FormatDecimal(this,
                        ' 2);".
                        If dblMaxValue > 0 Then
                            txtText.Attributes("onblur") = "Check_Min_Max(" & dblMinValue & ", " & dblMaxValue & "); " & txtText.Attributes("onblur")
                        End If

                        tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(txtText)
                    Case enumResponseType.Decimal
                        ' Each call to GetCurrencySigns and FormatCurrency below runs its own
                        ' query on the currency format table.
                        intCurrencyFormatID = CType(ds.Tables(0).Rows(intCount)("CurrencyFormat"), Integer)
                        intDecimalPlaces = CType(ds.Tables(0).Rows(intCount)("DecimalPlaces"), Integer)
                        txtText = New TextBox
                        txtText.ID = "txtResponse_Q" & intQID
                        txtText.Attributes("onkeypress") = "return Check_Decimal();"

                        If dblMaxValue > 0 Then
                            ' With a range, the handler starts with the range check, and the
                            ' currency formatting call is appended to it after a comma. Without a
                            ' range, the handler is only the CmdFormatCurrency call with the
                            ' decimal places and the pre and post symbols.
                            txtText.Attributes("onblur") = "return Check_Min_Max(" & dblMinValue & ", " & dblMaxValue & "), "
                        End If

                        txtText.Attributes("onblur") = txtText.Attributes("onblur") & "CmdFormatCurrency(this, " & intDecimalPlaces & ", '" & GetCurrencySigns(1, intCurrencyFormatID) & "', '" & GetCurrencySigns(2, intCurrencyFormatID) & "');"

                        If Not IsDBNull(ds.Tables(0).Rows(intCount)("ResponseStyle")) Then
                            If CType(ds.Tables(0).Rows(intCount)("ResponseStyle"), String) <> "" Then
                                txtText.Attributes("style") = CType(ds.Tables(0).Rows(intCount)("ResponseStyle"), String)
                            Else
                                txtText.Attributes("style") = "text-align: right; width: 100px"
                            End If
                        Else
                            txtText.Attributes("style") = "text-align: right; width: 100px"
                        End If

                        If Not IsDBNull(ds.Tables(0).Rows(intCount)("DefaultValue")) Then
                            If CType(ds.Tables(0).Rows(intCount)("DefaultValue"), String) <> "" Then
                                ' FormatCurrency here resolves to this page's method, not the
                                ' Visual Basic library function of the same name. It wraps the
                                ' formatted number with the format's symbols.
                                txtText.Text = FormatCurrency(FormatNumber(CType(ds.Tables(0).Rows(intCount)("DefaultValue"), String), intDecimalPlaces), intCurrencyFormatID)
                            End If
                        End If

                        If strValue <> "" Then
                            txtText.Text = FormatCurrency(FormatNumber(strValue, intDecimalPlaces), intCurrencyFormatID)
                        End If

                        tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(txtText)
                    Case enumResponseType.DateTime
                        txtText = New TextBox
                        txtText.ID = "txtResponse_Q" & intQID
                        ' The box is read-only, so dates come from the calendar popup. For
                        ' DateOnly questions the popup call gets a third argument of 1.
                        txtText.ReadOnly = True
                        txtText.Attributes("onclick") = "cmdOpenCalendar(this, this.name);"

                        If CType(ds.Tables(0).Rows(intCount)("DateOnly"), Boolean) = True Then
                            txtText.Attributes("onclick") = "cmdOpenCalendar(this, this.name, 1);"
                        End If

                        If Not IsDBNull(ds.Tables(0).Rows(intCount)("ResponseStyle")) Then
                            If CType(ds.Tables(0).Rows(intCount)("ResponseStyle"), String) <> "" Then
                                txtText.Attributes("style") = CType(ds.Tables(0).Rows(intCount)("ResponseStyle"), String)
                            Else
                                txtText.Attributes("style") = "text-align: center; width: 150px"
                            End If
                        Else
                            txtText.Attributes("style") = "text-align: center; width: 150px"
                        End If

                        If Not IsDBNull(ds.Tables(0).Rows(intCount)("DefaultValue")) Then
                            ' A default of NOW shows the current date and time, or only the date
                            ' for DateOnly questions. Any other non-empty default is parsed with
                            ' CDate and formatted by oDateFormat.
                            If CType(ds.Tables(0).Rows(intCount)("DefaultValue"), String) = "NOW" Then
                                txtText.Text = CStr(Now())

                                If CType(ds.Tables(0).Rows(intCount)("DateOnly"), Boolean) = True Then
                                    txtText.Text = Now.ToShortDateString()
                                End If
                            ElseIf CType(ds.Tables(0).Rows(intCount)("DefaultValue"), String) <> "" Then
                                If CType(ds.Tables(0).Rows(intCount)("DateOnly"), Boolean) = True Then
                                    txtText.Text = oDateFormat.DisplayShortFormat(CDate(ds.Tables(0).Rows(intCount)("DefaultValue")), True)
                                Else
                                    txtText.Text = oDateFormat.DisplayFormat(CDate(ds.Tables(0).Rows(intCount)("DefaultValue")), True)
                                End If
                            End If
                        End If

                        If strValue <> "" Then
                            If CType(ds.Tables(0).Rows(intCount)("DateOnly"), Boolean) = True Then
                                ' A stored answer must parse with CDate, or rendering the page
                                ' throws.
                                txtText.Text = oDateFormat.DisplayShortFormat(CDate(strValue), True)
                            Else
                                txtText.Text = oDateFormat.DisplayFormat(CDate(strValue), True)
                            End If
                        End If

                        tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(txtText)
                    Case enumResponseType.CheckBox
                        chkTitle = New CheckBox
                        chkTitle.ID = "chkResponse_Q" & intQID
                        chkTitle.Text = "Yes"

                        If Not IsDBNull(ds.Tables(0).Rows(intCount)("DefaultValue")) Then
                            ' The default must be exactly YES to tick the box. A stored answer
                            ' replaces it, and any stored value other than Yes unticks the box.
                            If CType(ds.Tables(0).Rows(intCount)("DefaultValue"), String) = "YES" Then
                                chkTitle.Checked = True
                            End If
                        End If

                        If strValue <> "" Then
                            If strValue = "Yes" Then
                                chkTitle.Checked = True
                            Else
                                chkTitle.Checked = False
                            End If
                        End If

                        tblForm.Rows(tblForm.Rows.Count - 1).Cells(intDecPlaces).Controls.Add(chkTitle)
                End Select
            Next

            ' The notes panel appears only when at least one required question was drawn.
            If blnCheckQ = True Then
                divNotes.Visible = True
            End If

        Else
            ' In this case objFormDetails loads the form's details itself.
            objFormDetails.FormID = CInt(hdnFormID.Value)
            objFormDetails.GetFormDetails()
        End If

        ds.Dispose()
        ds = Nothing
        dbCmd.Dispose()
        dbCmd = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Rows are always appended, and every caller addresses the last row.
    ''' </summary>
    Sub AddNewRow()
        tblForm.Rows.Add(New HtmlTableRow)
    End Sub

    ''' <summary>
    ''' Appends a cell to the last row and formats the cell at CellIndex. Callers must therefore
    ''' pass the index of the cell just added, which is the row's cell count before the call. A
    ''' positive CellSpan sets the column span and skips the width.
    ''' </summary>
    Sub AddNewCell(ByVal CellIndex As Integer, ByVal CellWidth As String, ByVal CellSpan As Integer, ByVal NoCellWrap As Boolean, ByVal Alignment As String)
        tblForm.Rows(tblForm.Rows.Count - 1).Cells.Add(New HtmlTableCell)

        tblForm.Rows(tblForm.Rows.Count - 1).Cells(CellIndex).Align = Alignment
        tblForm.Rows(tblForm.Rows.Count - 1).Cells(CellIndex).VAlign = "top"

        If CellSpan > 0 Then
            tblForm.Rows(tblForm.Rows.Count - 1).Cells(CellIndex).ColSpan = CellSpan
        Else
            tblForm.Rows(tblForm.Rows.Count - 1).Cells(CellIndex).Width = CellWidth
        End If
        tblForm.Rows(tblForm.Rows.Count - 1).Cells(CellIndex).NoWrap = NoCellWrap
    End Sub

    ''' <summary>
    ''' Wraps the text with the pre and post symbols of the given currency format; for example, a
    ''' pre symbol of $ turns "12.50" into "$12.50". With no matching format row, or with NULL
    ''' symbols, the text comes back unchanged.
    ''' </summary>
    Public Function FormatCurrency(ByVal InputString As String, ByVal CurrencyID As Integer) As String
        Dim strSQL As String
        Dim dr As SqlDataReader

        Dim dbsql As SqlDatabase
        dbsql = New SqlDatabase(strConnect)

        strSQL = "Select * From tbl_VFCTCurrencyFormat Where CurrencyFormatID = " & CurrencyID
        dr = CType(dbsql.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        If dr.Read Then
            If Not IsDBNull(dr("PreSymbol")) Then
                InputString = CType(dr("PreSymbol"), String) & InputString
            End If
            If Not IsDBNull(dr("PostSymbol")) Then
                InputString = InputString + CType(dr("PostSymbol"), String)
            End If
        End If
        dr.Close()
        dr = Nothing

        FormatCurrency = InputString
    End Function

    ''' <summary>
    ''' Reverses FormatCurrency by removing every occurrence of the format's symbols and converting
    ''' the rest with CDbl. For example, "$1,234.50" gives 1234.5 where the comma is the group
    ''' separator.
    ''' </summary>
    Public Function RemoveCurrency(ByVal InputString As String, ByVal CurrencyID As Integer) As Double
        Dim strSQL As String
        Dim dr As SqlDataReader

        Dim dbsql As SqlDatabase
        dbsql = New SqlDatabase(strConnect)

        strSQL = "Select * From tbl_VFCTCurrencyFormat Where CurrencyFormatID = " & CurrencyID
        dr = CType(dbsql.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        If dr.Read Then
            If Not IsDBNull(dr("PreSymbol")) Then
                InputString = Replace(InputString, CType(dr("PreSymbol"), String), "")
            End If
            If Not IsDBNull(dr("PostSymbol")) Then
                InputString = Replace(InputString, CType(dr("PostSymbol"), String), "")
            End If

            ' The conversion happens only when a format row exists; with no row the function
            ' returns 0. Empty or non-numeric text makes CDbl throw.
            RemoveCurrency = CDbl(InputString)
        End If
        dr.Close()
        dr = Nothing
    End Function

    ''' <summary>
    ''' Returns the pre symbol for SignID 1 and the post symbol for SignID 2. Any other SignID, a
    ''' missing row or a NULL symbol gives an empty string.
    ''' </summary>
    Public Function GetCurrencySigns(ByVal SignID As Integer, ByVal CurrencyID As Integer) As String
        Dim strSQL As String
        Dim strResponse As String = ""
        Dim dr As SqlDataReader

        Dim dbsql As SqlDatabase
        dbsql = New SqlDatabase(strConnect)

        strSQL = "Select * From tbl_VFCTCurrencyFormat Where CurrencyFormatID = " & CurrencyID.ToString
        dr = CType(dbsql.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        If dr.Read Then
            If SignID = 1 Then
                If Not IsDBNull(dr("PreSymbol")) Then
                    strResponse = CType(dr("PreSymbol"), String)
                End If
            ElseIf SignID = 2 Then
                If Not IsDBNull(dr("PostSymbol")) Then
                    strResponse = CType(dr("PostSymbol"), String)
                End If
            End If
        End If
        dr.Close()
        dr = Nothing

        GetCurrencySigns = strResponse
    End Function

    ''' <summary>
    ''' Fetches the stored answer to one question for the current response, by GUID in GUID mode and
    ''' by response ID otherwise, always within the current instance. A non-numeric hidden ID counts
    ''' as 0, and a missing GUID as an empty string.
    ''' </summary>
    Function RetrieveResponseFromDB(ByVal QuestionID As Integer) As String
        Dim intFormID As Integer = CInt(hdnFormID.Value)
        Dim intResponseID As Integer
        Dim intInstanceID As Integer
        Dim strGUID As String = ""

        If IsNumeric(hdnResponseID.Value) Then
            intResponseID = CInt(hdnResponseID.Value)
        End If

        If IsNumeric(hdnInstanceID.Value) Then
            intInstanceID = CInt(hdnInstanceID.Value)
        End If

        If hdnResponseGUID.Value <> "" Then
            strGUID = hdnResponseGUID.Value
        End If

        ' A separate FormDetails object is filled with the same identifiers for this lookup,
        ' leaving objFormDetails as it is.
        Dim oFormDetails As New AlreRen.belroLor.Library.FormDetails()
        oFormDetails.ConnectionString = strConnect
        oFormDetails.FormID = CInt(hdnFormID.Value)
        If IsNumeric(hdnResponseID.Value) Then
            oFormDetails.ResponseID = CInt(hdnResponseID.Value)
        End If
        If IsNumeric(hdnInstanceID.Value) Then
            oFormDetails.InstanceID = CInt(hdnInstanceID.Value)
        End If
        If hdnResponseGUID.Value <> "" Then
            oFormDetails.ResponseGUIDID = hdnResponseGUID.Value
        End If

        Dim strValue As String

        ' Only one of the two keys is used; in GUID mode the response ID is ignored even when it
        ' is known.
        If blnUseGuid = True Then
            strValue = oFormDetails.GetQuestionResponseByGUID(strGUID, QuestionID, intInstanceID)
        Else
            strValue = oFormDetails.GetQuestionResponseByID(intResponseID, QuestionID, intInstanceID)
        End If
        Return strValue
    End Function

    ''' <summary>
    ''' Increments counter row 1 and reads the new value in one UPDATE with OUTPUT, so two requests
    ''' cannot read the same value between the increment and the read. If counter row 1 does not
    ''' exist, the result stays 0.
    ''' </summary>
    Public Function GetResponseCounter() As Integer
        Dim strSQL As String
        Dim dr As SqlDataReader
        GetResponseCounter = 0

        Dim dbsql As SqlDatabase
        dbsql = New SqlDatabase(strConnect)

        strSQL = "Update tbl_VFCTCounters Set RecordCount = RecordCount + 1 OUTPUT INSERTED.RecordCount Where CounterID = 1"

        dr = CType(dbsql.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        If dr.Read Then
            GetResponseCounter = CType(dr("RecordCount"), Integer)
            ' Writing the number to hdnResponseID is what lets the following StoreResponseInDB
            ' calls, and RecordFormStatus, reuse it instead of drawing again.
            hdnResponseID.Value = CStr(GetResponseCounter)
        End If
        dr.Close()
        dr = Nothing
    End Function

End Class
