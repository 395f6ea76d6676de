' Shows the signed-in client's requests in a paged, filterable and sortable data list inside a
' user control. Page_Load reads the portal settings and runs the security check. On first load it
' fills the status list and shows the first page; on postback it rebuilds the paging state from
' the status list and hidden fields and queries again. Show_Calls_By_Page is the one query path:
' it runs a stored procedure, binds the rows, and writes the page, page count, direction and sort
' back into hidden fields that the status and paging handlers read on the next postback.
' CheckDLCall marks overdue rows as they bind, and ShortText with HTMLToPlainText turn rich text
' into short plain previews.
Imports System.Web.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Web.HttpContext
Imports System.Web.Mail
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class MyRequests
    Inherits System.Web.UI.UserControl

#Region "Local Variables/Objects"
    Dim strSQL As String = String.Empty
    ''' <summary>
    ''' Read when the control is constructed. If there is no "DSN" entry, ConnectionStrings returns
    ''' Nothing and the .ConnectionString access throws before any handler runs.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    ''' <summary>
    ''' These three are filled in Page_Load and read by Show_Calls_By_Page, so a query relies on
    ''' Page_Load having run earlier in the same request, as it does before the event handlers.
    ''' </summary>
    Dim intRegion As Integer = 0
    Dim blnAllowSecondaryRequestor As Boolean = False
    Dim strAllowedQueues As String = String.Empty

    ''' <summary>
    ''' Paging state lives only for one request, because each request gets a new control instance.
    ''' It is rebuilt from txtPageNum, hdnMaxPages, hdnOrderByID and hdnDir, which
    ''' Show_Calls_By_Page writes at the end of each query.
    ''' </summary>
    Dim intMaxPages As Integer = 0
    Dim intPageSize As Integer = 10
    Dim intPageNum As Integer = 1
    Dim intTotalRecords As Integer = 0
    Dim intOrderByID As Integer = 1

    ''' <summary>
    ''' Show_Calls_By_Page reads ClientDetails.Email and ClientDetails.AliasEmail from this object,
    ''' so the query needs the client details to be filled.
    ''' </summary>
    Dim oClientSecurityCheck As New ClientSecurityTools
    Dim oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings
    Public oUtils1 As New AlreRen.belroLor.Library.utils1
    Public oPortalGlobalSettings As New PortalGlobalSettings
    ''' <summary>
    ''' Only created when RunCheck returns True; otherwise it stays Nothing.
    ''' </summary>
    Public oDateFormatTools As AlreRen.belroLor.Library.DateFormatTools
#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'PURPOSE: Loads all controls on this page
        'Parameters: sender, e
        'Returns: N/A

        Dim blnAuthenticated As Boolean = False
        Dim intAction As Integer = 0
        Dim i As Integer = 0
        Dim strSendTo As String = String.Empty
        Dim strSendToSubject As String = String.Empty
        Dim intCallStatusID As Integer = 0

        'Get portal settings
        blnAllowSecondaryRequestor = oPortalGlobalSettings.AllowSecondaryRequestor
        intRegion = oPortalGlobalSettings.Region
        strAllowedQueues = oPortalGlobalSettings.AllowedQueues
        Dim blnEmailToDB As Boolean = oPortalGlobalSettings.EmailToDB

        'Get Page Size
        intPageSize = 10
        ' The setting is clamped to 1–200, with 10 as the fallback: a setting of 0 gives 10 and a
        ' setting of 500 gives 200. This matters because the page count divides by this value.
        intPageSize = oPortalGlobalSettings.PageSize
        If intPageSize < 1 Then
            intPageSize = 10
        End If
        If intPageSize > 200 Then
            intPageSize = 200
        End If

        'Set Email From
        i = 0
        If blnEmailToDB = True Then
            i = 0
        End If

        'Run check to verify user is logged in, if they are, give visibility to request controls
        If oClientSecurityCheck.RunCheck = True Then
            blnAuthenticated = True
            oDateFormatTools = New AlreRen.belroLor.Library.DateFormatTools(strConnect, oClientSecurityCheck.ClientDetails.ClientID)
        End If

        'Give visibility to the appropriate inner page

        If Page.IsPostBack = False Then
            If blnAuthenticated = True Then
                'We are processing the hidden buttons call in case it was a result of search filter hit

                'Get query string values
                If IsNumeric(Request.QueryString("callstatusid")) Then
                    intCallStatusID = Request.QueryString("callstatusid")
                End If

                If IsNumeric(Request.QueryString("orderbyid")) Then
                    intOrderByID = Request.QueryString("orderbyid")
                End If

                ' The status list is filled only on first load. Filling it again would add
                ' duplicates, because Set_Status never clears the items.
                Me.divMyRequests.Visible = True

                'Populate the status listbox
                Set_Status(intCallStatusID)

                'Show the Appropriate Calls
                Show_Calls_By_Page(intCallStatusID, intPageNum, intOrderByID, 1)

            Else
                Me.divMyRequests.Visible = False
            End If
        Else
            'Client did not filter, check hidden buttons call here
            If Not IsNothing(Session("SYSTEM_USER")) Then

                ' On postback the filter, sort and page come from the controls. A page box holding
                ' text such as "abc" falls back to 1. A button or status event handler then
                ' queries a second time with its own adjusted values.
                If IsNumeric(Me.lstStatus.SelectedValue) Then
                    intCallStatusID = CInt(Me.lstStatus.SelectedValue)
                End If

                If IsNumeric(Me.hdnOrderByID.Value) Then
                    intOrderByID = CInt(Me.hdnOrderByID.Value)
                End If

                If Not Integer.TryParse(Me.txtPageNum.Value, intPageNum) Then
                    intPageNum = 1
                End If

                'Show the Appropriate Calls
                Show_Calls_By_Page(intCallStatusID, intPageNum, intOrderByID, 1)
            End If
        End If

        ' The three email hidden fields are written on every request, whatever branch ran above.
        Me.txtEmailClient.Value = i.ToString
        Me.txtEmailClientTo.Value = strSendTo
        Me.txtEmailClientSubject.Value = strSendToSubject

    End Sub

    ''' <summary>
    ''' Runs the paged stored procedure and refreshes the list, labels and hidden paging fields. A
    ''' positive intDirection sends SortOrder 0 and anything else sends 1. Only the absolute value
    ''' of intOrderByID is sent as SortBy, while the signed value is kept in hdnOrderByID.
    ''' </summary>
    Public Sub Show_Calls_By_Page(ByVal intCallStatusID As Integer, ByVal intPageNum As Integer, ByVal intOrderByID As Integer, ByVal intDirection As Integer)

        'Description: Sets paging criteria, and calls Get_Calls function

        Dim strPEmail As String = String.Empty
        Dim strAEmail As String = String.Empty
        Dim strSearchTerm As String = String.Empty
        Dim intSearchBy As Integer = 2          'Default to Keyword search

        strPEmail = Me.oClientSecurityCheck.ClientDetails.Email
        strAEmail = Me.oClientSecurityCheck.ClientDetails.AliasEmail
        Dim oFilterSearchTerm As New HtmlControls.HtmlInputText
        ' The search box is looked up on the hosting page, not inside this control, so the page
        ' must contain an input with id txtQSearch. A missing one leaves Nothing, and reading
        ' .Value throws.
        oFilterSearchTerm = CType(Me.Page.FindControl("txtQSearch"), System.Web.UI.HtmlControls.HtmlInputText)
        strSearchTerm = oFilterSearchTerm.Value

        'Change the selected page number.
        If intPageNum < 1 Then
            intPageNum = 1
        Else
            ' The upper clamp uses the page count saved by the previous render. For example, with
            ' hdnMaxPages "5", a request for page 7 becomes 5. With an empty or non-numeric value
            ' the count is 0 and no upper limit applies.
            If IsNumeric(Me.hdnMaxPages.Value) Then
                intMaxPages = CInt(Me.hdnMaxPages.Value)
            Else
                intMaxPages = 0
            End If

            If intPageNum > intMaxPages And intMaxPages > 0 Then
                intPageNum = intMaxPages
            End If
        End If

        Dim sql As New SqlDatabase(strConnect)
        Dim dsCalls As DataSet = New DataSet
        Dim cmdCalls As System.Data.Common.DbCommand
        Dim intCount As Integer = 0

        cmdCalls = sql.GetStoredProcCommand("sp_Get_Client_Calls_By_Page")

        sql.AddInParameter(cmdCalls, "PrimaryEmail", SqlDbType.NVarChar, strPEmail)
        ' Empty strings are sent as database nulls rather than as empty text, for the alias email,
        ' the allowed queues and the keywords.
        If strAEmail = "" Then
            sql.AddInParameter(cmdCalls, "AliasEmail", SqlDbType.NVarChar, System.DBNull.Value)
        Else
            sql.AddInParameter(cmdCalls, "AliasEmail", SqlDbType.NVarChar, strAEmail)
        End If

        If blnAllowSecondaryRequestor = True Then
            sql.AddInParameter(cmdCalls, "AllowSecondaryRequestor", SqlDbType.Int, 1)
        Else
            sql.AddInParameter(cmdCalls, "AllowSecondaryRequestor", SqlDbType.Int, 0)
        End If

        If strAllowedQueues = "" Then
            sql.AddInParameter(cmdCalls, "AllowedQueues", SqlDbType.NVarChar, System.DBNull.Value)
        Else
            sql.AddInParameter(cmdCalls, "AllowedQueues", SqlDbType.NVarChar, strAllowedQueues)
        End If

        ' Keywords and SearchUsing are null together or set together; a non-empty term always
        ' searches with mode 2.
        If strSearchTerm = "" Then
            sql.AddInParameter(cmdCalls, "Keywords", SqlDbType.NVarChar, System.DBNull.Value)
            sql.AddInParameter(cmdCalls, "SearchUsing", SqlDbType.Int, System.DBNull.Value)
        Else
            sql.AddInParameter(cmdCalls, "Keywords", SqlDbType.NVarChar, strSearchTerm)
            sql.AddInParameter(cmdCalls, "SearchUsing", SqlDbType.Int, intSearchBy)
        End If

        ' Status 0 means no filter was chosen and is sent as 100, the same value the "Current"
        ' list item carries.
        If intCallStatusID = 0 Then
            sql.AddInParameter(cmdCalls, "ReqStatusID", SqlDbType.Int, 100)
        Else
            sql.AddInParameter(cmdCalls, "ReqStatusID", SqlDbType.Int, intCallStatusID)
        End If

        sql.AddInParameter(cmdCalls, "SortBy", SqlDbType.Int, Math.Abs(intOrderByID))
        If intDirection > 0 Then
            sql.AddInParameter(cmdCalls, "SortOrder", SqlDbType.Int, 0)
        Else
            sql.AddInParameter(cmdCalls, "SortOrder", SqlDbType.Int, 1)
        End If

        sql.AddInParameter(cmdCalls, "CurrentPage", SqlDbType.Int, intPageNum)
        sql.AddInParameter(cmdCalls, "PageSize", SqlDbType.Int, intPageSize)
        ' TotalRecords is an output parameter and is only readable after ExecuteDataSet has run.
        sql.AddOutParameter(cmdCalls, "TotalRecords", SqlDbType.Int, 4)

        dsCalls = sql.ExecuteDataSet(cmdCalls)

        intTotalRecords = CInt(sql.GetParameterValue(cmdCalls, "TotalRecords"))

        ' take the table within the DataSet, save it in a DataView
        ' and assign it to the DataGrid
        Me.dlCalls.DataSource = dsCalls.Tables(0).DefaultView
        Me.dlCalls.DataBind()

        'Calculate Number of pages

        intMaxPages = CInt(Math.Ceiling(intTotalRecords / intPageSize))

        ' With no records the page number is set to 0 and the paging controls are hidden or
        ' disabled, so Back and Forward cannot post from an empty list.
        If intTotalRecords = 0 Then
            intPageNum = 0
            ltSysMsg.Text = "<br /><b>No Records To Display</b>"
            Me.divPageCount.Visible = False
            Me.btnBack.Enabled = False
            Me.btnForward.Enabled = False
            Me.txtPageNum.Disabled = True
        Else
            Me.divPageCount.Visible = True
            Me.btnBack.Enabled = True
            Me.btnForward.Enabled = True
            Me.txtPageNum.Disabled = False
            ltSysMsg.Text = ""
        End If

        ' These values are the only state the next postback has for paging, sorting and direction.
        Me.txtPageNum.Value = intPageNum.ToString
        Me.hdnMaxPages.Value = intMaxPages.ToString
        Me.hdnDir.Value = intDirection.ToString
        Me.hdnOrderByID.Value = CStr(intOrderByID)
        Me.lblPageNum.Text = intPageNum.ToString
        Me.lblNumPages.Text = intMaxPages.ToString
        Me.lblNumRecords.Text = intTotalRecords.ToString

        cmdCalls.Dispose()
        cmdCalls = Nothing
        dsCalls.Dispose()
        dsCalls = Nothing
        sql = Nothing
    End Sub

    ''' <summary>
    ''' Shows "Overdue" in a row's DueDateAlert label when its due time has passed. Header, footer
    ''' and separator items have no data row and are skipped. A null DueDate leaves the label as the
    ''' template set it.
    ''' </summary>
    Public Sub CheckDLCall(ByVal objSender As Object, ByVal objArgs As System.Web.UI.WebControls.DataListItemEventArgs)
        'PURPOSE: Handles DataBound event of the Datalist multiline text box
        'Parameters: sender, e
        'Returns: N/A

        Dim dRowView As DataRowView
        Dim strOverdueMessage As String = String.Empty
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            dRowView = CType(objArgs.Item.DataItem, DataRowView)
            Dim oDueDateAlert As System.Web.UI.WebControls.Label
            oDueDateAlert = CType(objArgs.Item.FindControl("DueDateAlert"), System.Web.UI.WebControls.Label)
            If Not (IsDBNull(dRowView("DueDate"))) Then
                Dim dtDueDate As Date = CDate(dRowView("DueDate"))
                Dim intCallStatusID As Integer = CInt(dRowView("CallStatusID"))
                Dim CallOverdue As Long
                ' This gives minutes from now until the due date, so a negative value means the
                ' due time has passed. For example, a due time 30 minutes ago gives -30, which is
                ' flagged unless CallStatusID is 3, 5 or 6.
                CallOverdue = DateDiff(Microsoft.VisualBasic.DateInterval.Minute, Now, dtDueDate)
                If CallOverdue < 0 And intCallStatusID <> 3 And intCallStatusID <> 5 And intCallStatusID <> 6 Then
                    oDueDateAlert.Text = "Overdue"
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Escapes a string for use inside a single-quoted JavaScript literal in an HTML attribute.
    ''' Backslashes are doubled first, so the backslashes added for quotes are not doubled again:
    ''' a'b\c becomes a\'b\\c. A double quote becomes &amp;quot; so it cannot end the attribute.
    ''' </summary>
    Public Function HrefJSFriendlyString(ByVal strSourceString As String) As String

        'Purpose: This replaces invalid characters within a string with javascript friendly alternatives.
        'Parameters: strSourceString - String value to have characters replaced
        'Returns: String

        strSourceString = Replace(strSourceString, "\", "\\", Compare:=CompareMethod.Text)
        strSourceString = Replace(strSourceString, "'", "\'", Compare:=CompareMethod.Text)
        strSourceString = Replace(strSourceString, """", "&quot;", Compare:=CompareMethod.Text)
        Return strSourceString

    End Function

    ''' <summary>
    ''' Fills lstStatus with the statuses from the database, sorted by title, then inserts three
    ''' fixed filters at the top. Each insert goes to index 0, so adding them in reverse order
    ''' leaves Current (100), Due Today (200) and Overdue (201) first. A value that is not in the
    ''' list makes FindByValue return Nothing, IndexOf returns -1 and the selection is cleared. A
    ''' value of 0 leaves the default selection. The function always returns True.
    ''' </summary>
    Public Function Set_Status(intListValue As Integer) As Boolean

        'Description: This function populates a listbox with filters for request status
        'Parameters: intListValue
        'Returns: True/False
        Dim i As Integer = 0

        Dim sql As New SqlDatabase(strConnect)
        Dim dsCalls As DataSet = New DataSet

        strSQL = "SELECT CallStatusID, CallStatusTitle FROM tbl_CallStatus ORDER BY CallStatusTitle"

        dsCalls = sql.ExecuteDataSet(CommandType.Text, strSQL)

        For i = 0 To dsCalls.Tables(0).Rows.Count - 1
            lstStatus.Items.Add(New System.Web.UI.WebControls.ListItem(CStr(dsCalls.Tables(0).Rows(i).Item("CallStatusTitle")), CStr(CInt(dsCalls.Tables(0).Rows(i).Item("CallStatusID")))))

        Next i
        lstStatus.Items.Insert(0, New System.Web.UI.WebControls.ListItem("Overdue", CStr(201)))
        lstStatus.Items.Insert(0, New System.Web.UI.WebControls.ListItem("Due Today", CStr(200)))
        lstStatus.Items.Insert(0, New System.Web.UI.WebControls.ListItem("Current", CStr(100)))

        'Select the dropdown listbox value that matches the value passed into the function
        If Not intListValue = 0 Then
            lstStatus.SelectedIndex = lstStatus.Items.IndexOf(lstStatus.Items.FindByValue(intListValue.ToString))
        End If

        dsCalls.Dispose()
        dsCalls = Nothing

        Return True

    End Function

    ''' <summary>
    ''' A status change starts over: the page, the sort and the direction are all reset to 1,
    ''' whatever the hidden fields held.
    ''' </summary>
    Public Sub ChangeStatus() Handles lstStatus.SelectedIndexChanged
        Dim intListValue As Integer = 0

        If IsNumeric(Me.lstStatus.SelectedValue) Then
            intListValue = CInt(Me.lstStatus.SelectedValue)
        Else
            intListValue = 0
        End If


        If IsNumeric(Me.hdnOrderByID.Value) Then
            intOrderByID = CInt(Me.hdnOrderByID.Value)
        Else
            intOrderByID = 1
        End If

        intPageNum = 1
        intOrderByID = 1

        Dim DIR As Integer = 1
        Show_Calls_By_Page(intListValue, intPageNum, intOrderByID, DIR)

    End Sub
    ''' <summary>
    ''' Moves back one page while keeping the filter, sort and direction. Going back from page 1
    ''' asks for page 0, which Show_Calls_By_Page raises back to 1.
    ''' </summary>
    Public Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Dim intListValue As Integer = 0
        If IsNumeric(Me.lstStatus.SelectedValue) Then
            intListValue = CInt(Me.lstStatus.SelectedValue)
        Else
            intListValue = 0
        End If
        If IsNumeric(Me.hdnOrderByID.Value) Then
            intOrderByID = CInt(Me.hdnOrderByID.Value)
        Else
            intOrderByID = 1
        End If
        If Not Integer.TryParse(txtPageNum.Value, intPageNum) Then
            intPageNum = 1
        End If
        intPageNum = intPageNum - 1

        Dim intDir As Integer = 1
        If IsNumeric(Me.hdnDir.Value) Then
            intDir = CInt(Me.hdnDir.Value)
        End If
        Show_Calls_By_Page(intListValue, intPageNum, intOrderByID, intDir)

    End Sub

    ''' <summary>
    ''' Moves forward one page. Going forward from the last page, for example asking for page 4 of
    ''' 3, is clamped back to 3 by Show_Calls_By_Page using hdnMaxPages.
    ''' </summary>
    Public Sub btnForward_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnForward.Click
        Dim intListValue As Integer = 0
        If IsNumeric(Me.lstStatus.SelectedValue) Then
            intListValue = CInt(Me.lstStatus.SelectedValue)
        Else
            intListValue = 0
        End If
        If IsNumeric(Me.hdnOrderByID.Value) Then
            intOrderByID = CInt(Me.hdnOrderByID.Value)
        Else
            intOrderByID = 1
        End If
        If Not Integer.TryParse(txtPageNum.Value, intPageNum) Then
            intPageNum = 1
        End If
        intPageNum = intPageNum + 1
        Dim intDir As Integer = 1
        If IsNumeric(Me.hdnDir.Value) Then
            intDir = CInt(Me.hdnDir.Value)
        End If
        Show_Calls_By_Page(intListValue, intPageNum, intOrderByID, intDir)

    End Sub

    ''' <summary>
    ''' Builds a plain-text preview of at least intLength characters. A cut that falls inside a word
    ''' is extended to the next space or period. For example, "Hello world again" with a length of 7
    ''' gives "Hello w", which grows to "Hello world " and is returned as "Hello world ...". Any
    ''' non-blank result gets "..." even when nothing was cut. A length of 0 returns an empty
    ''' string.
    ''' </summary>
    Public Shared Function ShortText(strInString As String, intLength As Integer) As String
        'Purpose: This function strips all HTML formatting and shortens the text
        'Parameters: strInString:String value to short, shorten lengt
        'Returns: String

        Dim strPlainText As String = String.Empty
        Dim strFinalString As String = String.Empty
        Dim strLastChar As String = String.Empty
        Dim x As Integer = 0

        strPlainText = HTMLToPlainText(strInString)

        strFinalString = Mid(strPlainText, 1, intLength)

        If Len(strFinalString) > 0 And Len(strFinalString) < Len(strPlainText) Then
            If Mid(strFinalString, strFinalString.Length, 1) <> " " And Mid(strFinalString, strFinalString.Length, 1) <> "." Then
                x = strFinalString.Length + 1
                ' Adds one character at a time, keeping the space or period it stops on, or stops
                ' at the end of the text if neither appears.
                Do
                    strLastChar = Mid(strPlainText, x, 1)
                    strFinalString = strFinalString & strLastChar
                    x = x + 1
                Loop Until (strLastChar = " " Or strLastChar = ".") Or x > strPlainText.Length
            End If
        End If

        If strFinalString.Trim <> "" Then
            strFinalString = strFinalString & "..."
        End If

        Return strFinalString

    End Function

    ''' <summary>
    ''' Removes style blocks, turns &lt;br&gt; and &lt;br /&gt; into new lines, removes every other
    ''' tag, then decodes a few entities. Line breaks are replaced before the tag regex runs because
    ''' it would otherwise delete them. Other spellings such as &lt;br/&gt; are removed without a
    ''' new line.
    ''' </summary>
    Public Shared Function HTMLToPlainText(ByVal _strInString As String) As String

        'Purpose: This function converts rich text to plain text
        'Parameters: _strInString
        'Returns: String

        Dim strOutString As String = _strInString
        Dim intStylePos As Integer = InStr(strOutString, "<style", CompareMethod.Text)
        Dim intEndStylePos As Integer = InStr(strOutString, "</style>", CompareMethod.Text)
        Dim intDiff As Integer = intEndStylePos - intStylePos + 1

        ' Each pass cuts from the first "<style" through the end of the first "</style>", matched
        ' without regard to case. For example, "a<style>x</style>b" becomes "ab". The loop ends
        ' when either marker is missing or when the closing tag comes before the opening one.
        While intStylePos > 0 And intEndStylePos > 0 And intDiff > 0
            strOutString = Mid(strOutString, 1, intStylePos - 1) & Mid(strOutString, intEndStylePos + 8, strOutString.Length - intEndStylePos)
            intStylePos = InStr(strOutString, "<style", CompareMethod.Text)
            intEndStylePos = InStr(strOutString, "</style>", CompareMethod.Text)
            intDiff = intEndStylePos - intStylePos + 1
        End While

        strOutString = Regex.Replace(strOutString, "<br>", vbNewLine, RegexOptions.IgnoreCase)
        strOutString = Regex.Replace(strOutString, "<br />", vbNewLine, RegexOptions.IgnoreCase)
        strOutString = Regex.Replace(strOutString, "<[^>]+>", "")
        ' Entities are decoded only after tags are stripped, so a decoded &lt; or &gt; is never
        ' taken as part of a tag.
        strOutString = Regex.Replace(strOutString, "&nbsp;", " ", RegexOptions.IgnoreCase)
        strOutString = Regex.Replace(strOutString, "&quot;", """", RegexOptions.IgnoreCase)
        strOutString = Regex.Replace(strOutString, "&gt;", ">", RegexOptions.IgnoreCase)
        strOutString = Regex.Replace(strOutString, "&lt;", "<", RegexOptions.IgnoreCase)

        Return strOutString

    End Function


End Class
