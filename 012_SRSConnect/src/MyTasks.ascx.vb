' Shows the signed-in client's actions a page at a time, using the stored procedure
' sp_Get_Actions_By_Page, with a status filter, a signed sort order and back/forward paging. State
' between requests travels in the form fields txtPageNum, hdnMaxPages, hdnOrderByID and hdnDir.
' Page_Load and the click or selection handlers read these fields, and Show_Actions_By_Page writes
' them back after every query. Set_Status fills the status list only on the first load.
' CheckDLTask flags past-due rows, and the shared helpers ShortText and HTMLToPlainText turn HTML
' into short plain-text snippets.
Option Strict On
Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.Common
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Text.RegularExpressions
Imports AlreRen.belroLor.Library

Public Class MyTasks
    Inherits System.Web.UI.UserControl
    Dim strSQL As String = String.Empty
    Dim strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString()
    Dim intRegion As Integer = 0
    Dim intMaxPages As Integer = 0
    Dim intPageSize As Integer = 10
    Dim intPageNum As Integer = 1
    Dim intTotalRecords As Integer = 0
    ''' <summary>
    ''' Encodes both sort column and direction. The absolute value becomes SortBy, and the sign
    ''' picks SortOrder: positive sends 0 and negative sends 1. For example, -3 sorts by column 3
    ''' with SortOrder 1.
    ''' </summary>
    Dim intOrderByID As Integer = 1
    ''' <summary>
    ''' Zero means no status was chosen and is sent to the procedure as 100, the value of the
    ''' "Current" list entry. CheckDLTask also reads this field when deciding whether to flag a row.
    ''' </summary>
    Dim intActionStatusID As Integer = 0
    Dim oClientSecurityCheck As New ClientSecurityTools
    Dim oGlobalSettings As New GlobalSettings
    Public oUtils1 As New AlreRen.belroLor.Library.utils1
    Public oPortalGlobalSettings As New PortalGlobalSettings

    Public oDateFormatTools As DateFormatTools

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim bGo As Boolean = False
        Dim intRetentionTimer As Integer = 5
        Dim strEmailClientTo As String = String.Empty
        Dim strEmailClientSubject As String = String.Empty
        Dim bEmailToDB As Boolean = True

        intRegion = oPortalGlobalSettings.Region
        bEmailToDB = oPortalGlobalSettings.EmailToDB
        intPageSize = 10
        ' The configured size is kept within 1..200, so 0 becomes 10 and 500 becomes 200.
        intPageSize = oPortalGlobalSettings.PageSize
        If intPageSize < 1 Then intPageSize = 10
        If intPageSize > 200 Then intPageSize = 200

        intRetentionTimer = 0
        If bEmailToDB = True Then
            intRetentionTimer = 0
        Else
            intRetentionTimer = intRetentionTimer
        End If

        'Check for authentication
        If oClientSecurityCheck.RunCheck() Then
            bGo = True
            ' On postbacks this object is built only if RunCheck passes again, because it is
            ' created here and nowhere else.
            oDateFormatTools = New DateFormatTools(strConnect, oClientSecurityCheck.ClientDetails.ClientID)

        End If

        If Not Page.IsPostBack Then
            If bGo = True Then
                ' Query-string values that are not numeric leave the field defaults in place
                ' (status 0, sort 1), so a plain first visit lists current actions sorted by
                ' column 1 ascending.
                If Not IsNumeric(Request.QueryString("actionstatusid")) Then
                Else
                    intActionStatusID = CInt(Request.QueryString("actionstatusid"))
                End If
                If Not IsNumeric(Request.QueryString("orderbyid")) Then
                Else
                    intOrderByID = CInt(Request.QueryString("orderbyid"))
                End If

                divMyTasks.Visible = True

                ' The list has to be filled before the query so the status passed in the query
                ' string can be preselected.
                Set_Status(intActionStatusID)
                Show_Actions_By_Page(intActionStatusID, intPageNum, intOrderByID, 1)

            Else
                divMyTasks.Visible = False
            End If
        Else
            ' Events such as btnBack.Click and lstStatus.SelectedIndexChanged fire after Load, so
            ' on those postbacks this query for the current page runs first and the handler's query
            ' then overwrites the bound results and hidden fields.
            If Not IsNothing(Session("SYSTEM_USER")) Then

                If Not IsNumeric(lstStatus.SelectedValue) Then
                Else
                    intActionStatusID = CInt(lstStatus.SelectedValue)
                End If

                If Not IsNumeric(hdnOrderByID.Value) Then
                Else
                    intOrderByID = CInt(hdnOrderByID.Value)
                End If
                ' A non-numeric page box leaves intPageNum at 1. Show_Actions_By_Page then clamps
                ' values below 1 up to 1 and values above the stored page count down to it.
                If IsNumeric(txtPageNum.Value) Then intPageNum = CInt(txtPageNum.Value)
                Show_Actions_By_Page(intActionStatusID, intPageNum, intOrderByID, 1)
            End If
        End If

        ' These hidden fields are written on every request, whichever branch ran above.
        txtEmailClient.Value = intRetentionTimer.ToString
        txtEmailClientTo.Value = strEmailClientTo
        txtEmailClientSubject.Value = strEmailClientSubject

	End Sub
    ''' <summary>
    ''' Runs one paged query and then rewrites every paging control from the result. The next
    ''' postback depends on txtPageNum, hdnMaxPages, hdnOrderByID and hdnDir being set here.
    ''' intDirection is only stored in hdnDir and does not affect the query.
    ''' </summary>
    Sub Show_Actions_By_Page(ByVal intActionStatusID As Integer, ByVal intPageNum As Integer, ByVal intOrderByID As Integer, ByVal intDirection As Integer)
        Dim strEmail As String = String.Empty
        Dim strAliasEmail As String = String.Empty
        Dim strQSearch As String = String.Empty
        Dim intSearchUsing As Integer = 2

        Dim oQSearch As New HtmlControls.HtmlInputText

        strEmail = oClientSecurityCheck.ClientDetails.Email
        strAliasEmail = oClientSecurityCheck.ClientDetails.AliasEmail

        strQSearch = CType(Page.FindControl("txtQSearch"), HtmlControls.HtmlInputText).Value

        ' The page is clamped against the count from the previous request. With hdnMaxPages "5", a
        ' request for page 7 becomes 5. A stored count of 0 disables the upper clamp, and page 0
        ' or below becomes 1.
        If Not intPageNum < 1 Then 
            If IsNumeric(hdnMaxPages.Value) Then
                intMaxPages = CType(hdnMaxPages.Value, Integer)
            Else
                intMaxPages = 0
            End If
            If intPageNum > intMaxPages And intMaxPages > 0 Then intPageNum = intMaxPages
        Else
            intPageNum = 1
        End If

        Dim db As SqlDatabase = New SqlDatabase(strConnect)
        Dim ds As DataSet = New DataSet() 
        Dim dbCommand As DbCommand = db.GetStoredProcCommand("sp_Get_Actions_By_Page")

        ' An empty search box sends NULL for both Keywords and SearchUsing. Any text sends the
        ' keywords with SearchUsing 2.
        If strQSearch = "" Then
            db.AddInParameter(dbCommand, "Keywords", SqlDbType.NVarChar, DBNull.Value)
            db.AddInParameter(dbCommand, "SearchUsing", SqlDbType.Int, DBNull.Value)
        Else
            db.AddInParameter(dbCommand, "Keywords", SqlDbType.NVarChar, strQSearch)
            db.AddInParameter(dbCommand, "SearchUsing", SqlDbType.Int, intSearchUsing)
        End If
        db.AddInParameter(dbCommand, "ReqUserEmail", SqlDbType.NVarChar, strEmail)
        db.AddInParameter(dbCommand, "ReqQueueID", SqlDbType.Int, 0)
        db.AddInParameter(dbCommand, "ReqGroupID", SqlDbType.Int, 0)
        db.AddInParameter(dbCommand, "ReqUserID", SqlDbType.Int, 0)
        If Not intActionStatusID = 0 Then
            db.AddInParameter(dbCommand, "ReqStatusIDs", SqlDbType.Int, intActionStatusID)
        Else
            db.AddInParameter(dbCommand, "ReqStatusIDs", SqlDbType.Int, 100)
        End If
        db.AddInParameter(dbCommand, "SortBy", SqlDbType.Int, Math.Abs(intOrderByID))

        If intOrderByID > 0 Then
            db.AddInParameter(dbCommand, "SortOrder", SqlDbType.Int, 0)
        Else
            db.AddInParameter(dbCommand, "SortOrder", SqlDbType.Int, 1)
        End If
        db.AddInParameter(dbCommand, "CurrentPage", SqlDbType.Int, intPageNum)
        db.AddInParameter(dbCommand, "PageSize", SqlDbType.Int, intPageSize)

        ' Add Out params
        db.AddOutParameter(dbCommand, "TotalRecords", SqlDbType.Int, 4)
		' The TotalRecords output parameter can be read only after the command has executed.
		ds = db.ExecuteDataSet(dbCommand)

        ' Grab the total number of records discovered in the stored proc OUT variable
        intTotalRecords = CType(db.GetParameterValue(dbCommand, "TotalRecords"), Integer)

        ' Data bind the results to the data list on the page
        dlTasks.DataSource = ds.Tables(0).DefaultView
        dlTasks.DataBind()

        ' Compute the max number of pages to display
        intMaxPages = CInt(Math.Ceiling(intTotalRecords / intPageSize))

        'If there are no records to display then show message on page
        If intTotalRecords = 0 Then
            ' With no records the page shows as 0 and paging is disabled. Because 0 is stored in
            ' hdnMaxPages, the next request is only clamped from below.
            intPageNum = 0
            ltSysMsg.Text = "<br /><b>No Records To Display" & "</b>"
            divPageCount.Visible = False
            btnBack.Enabled = False
            btnForward.Enabled = False
            txtPageNum.Disabled = True
        Else
            divPageCount.Visible = True
            btnBack.Enabled = True
            btnForward.Enabled = True
            txtPageNum.Disabled = False
            ltSysMsg.Text = ""
        End If

        ' Set the val for the current pagenum 
        txtPageNum.Value = intPageNum.ToString

        ' Store the max number of pages
        hdnMaxPages.Value = intMaxPages.ToString

        ' Indicates the paging direction being called
        hdnDir.Value = intDirection.ToString

        hdnOrderByID.Value = CStr(intOrderByID)

        lblPageNum.Text = intPageNum.ToString
        lblNumPages.Text = intMaxPages.ToString
        lblNumRecords.Text = intTotalRecords.ToString
        dbCommand.Dispose() : dbCommand = Nothing
        ds.Dispose() : ds = Nothing
        db = Nothing
    End Sub
    ''' <summary>
    ''' Works on objArgs.Item.DataItem, which is set only while items are being data-bound. Header,
    ''' footer and separator items are skipped because they carry no row.
    ''' </summary>
    Sub CheckDLTask(ByVal objSender As Object, ByVal objArgs As DataListItemEventArgs)
        Dim dvReference As DataRowView
        Dim strReference As String = String.Empty
        Dim daCheck As Date

        ' Check each item in the data list and flag it if needed
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            dvReference = CType(objArgs.Item.DataItem, DataRowView)

            Dim DueDateAlert As Label = CType(objArgs.Item.FindControl("DueDateAlert"), Label)
            'If there is a due date, is it past due, and is the status not a closed one
            If Not IsDBNull(dvReference("ActionDueDate")) Then
                daCheck = CType(dvReference("ActionDueDate"), Date)
                ' A negative minute difference means the due date is already behind the server's
                ' current time. No row is flagged while the selected filter is status 1, 7 or 8.
                If DateAndTime.DateDiff(DateInterval.Minute, System.DateTime.Now, daCheck) < 0 And (intActionStatusID <> 1 And intActionStatusID <> 7 And intActionStatusID <> 8) Then
                    DueDateAlert.Text = "Overdue"
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Loads the statuses ordered by name, then puts three fixed entries in front. Because each is
    ''' inserted at index 0, the final order is Current (100), Due Today (201), Overdue (200), then
    ''' the table rows. It always returns True.
    ''' </summary>
    Function Set_Status(ByVal intListValue As Integer) As Boolean
        Dim i As Integer = 0

        Dim db As SqlDatabase = New SqlDatabase(strConnect)

        Dim ds As New DataSet
        strSQL = "SELECT ActionStatusID, ActionStatus FROM tbl_ActionStatus ORDER BY ActionStatus"
        ds = db.ExecuteDataSet(CommandType.Text, strSQL)

        For i = 0 To ds.Tables(0).Rows.Count - 1 Step 1
            lstStatus.Items.Add(New ListItem(CStr(ds.Tables(0).Rows(i).Item("ActionStatus")), CStr(CInt(ds.Tables(0).Rows(i).Item("ActionStatusID")))))
        Next i

        lstStatus.Items.Insert(0, New ListItem("Overdue", CStr(200)))
        lstStatus.Items.Insert(0, New ListItem("Due Today", CStr(201)))
        lstStatus.Items.Insert(0, New ListItem("Current", CStr(100)))
        ' If the value is not in the list, FindByValue returns Nothing, IndexOf gives -1 and the
        ' selection is cleared. A value of 0 leaves the default first entry, Current, selected.
        If intListValue <> 0 Then lstStatus.SelectedIndex = lstStatus.Items.IndexOf(lstStatus.Items.FindByValue(intListValue.ToString))

        ds.Dispose() : ds = Nothing

        Return True
    End Function
    Sub ChangeStatus() Handles lstStatus.SelectedIndexChanged

        If Not IsNumeric(lstStatus.SelectedValue) Then
            intActionStatusID = 0
        Else
            intActionStatusID = CInt(lstStatus.SelectedValue)
        End If

        If Not IsNumeric(hdnOrderByID.Value) Then
            intOrderByID = 1
        Else
            intOrderByID = CInt(hdnOrderByID.Value)
        End If

        ' Choosing a status always restarts at page 1 sorted by column 1 ascending, replacing the
        ' value just read from hdnOrderByID.
        intPageNum = 1
        intOrderByID = 1
        Dim intDirection As Integer = 1
        Show_Actions_By_Page(intActionStatusID, intPageNum, intOrderByID, intDirection)
    End Sub
    Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click

        If Not IsNumeric(lstStatus.SelectedValue) Then
            intActionStatusID = 0
        Else
            intActionStatusID = CInt(lstStatus.SelectedValue)
        End If

        If Not IsNumeric(hdnOrderByID.Value) Then
            intOrderByID = 1
        Else
            intOrderByID = CInt(hdnOrderByID.Value)
        End If

        ' Going back from page 1 asks for page 0, which Show_Actions_By_Page turns into 1.
        intPageNum = CInt(txtPageNum.Value)
        intPageNum = intPageNum - 1

        Dim intDirection As Integer = 1 
        ' The stored direction is read back from hdnDir and passed through unchanged.
        If IsNumeric(hdnDir.Value) Then intDirection = CType(hdnDir.Value, Integer)

        Show_Actions_By_Page(intActionStatusID, intPageNum, intOrderByID, intDirection)
    End Sub
    Sub btnForward_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnForward.Click
        If Not IsNumeric(lstStatus.SelectedValue) Then
            intActionStatusID = 0
        Else
            intActionStatusID = CInt(lstStatus.SelectedValue)
        End If

        If Not IsNumeric(hdnOrderByID.Value) Then
            intOrderByID = 1
        Else
            intOrderByID = CInt(hdnOrderByID.Value)
        End If

        intPageNum = CInt(txtPageNum.Value)
        ' Going forward from the last page, for example 3 of 3, asks for 4, which
        ' Show_Actions_By_Page clamps back to 3 using hdnMaxPages.
        intPageNum = intPageNum + 1

        Dim intDirection As Integer = 1 
        If IsNumeric(hdnDir.Value) Then intDirection = CType(hdnDir.Value, Integer)

        Show_Actions_By_Page(intActionStatusID, intPageNum, intOrderByID, intDirection)
    End Sub
    ''' <summary>
    ''' Takes the first intLength characters of the plain text and, if the cut lands inside a word,
    ''' extends it up to and including the next space or period. "Hello world again" with length 8
    ''' cuts to "Hello wo", grows to "Hello world " and returns "Hello world ...".
    ''' </summary>
    Shared Function ShortText(ByVal strInString As String, ByVal intLength As Integer) As String
        Dim strOutString As String = String.Empty
        Dim strTrimText As String = String.Empty
        Dim strHold As String = String.Empty
        Dim i As Integer = 0

        ' Convert any html to plain text
        strTrimText = HTMLToPlainText(strInString)

        ' Take the beginning of the text based on the length passed in
        strOutString = Mid(strTrimText, 1, intLength)

        ' Trim the text so it does not end in the middle of a word
        If Len(strOutString) > 0 And Len(strOutString) < Len(strTrimText) AndAlso ((Mid(strOutString, strOutString.Length, 1)) <> " " And (Mid(strOutString, strOutString.Length, 1)) <> ".") Then
            i = strOutString.Length + 1
            Do While (Not (strHold = " " Or strHold = ".")) AndAlso i <= strTrimText.Length
                strHold = Mid(strTrimText, i, 1)
                strOutString = strOutString & strHold
                i = i + 1
            Loop
        End If

        ' Do not show the ellipsis when there is no text
        If strOutString.Trim <> "" Then strOutString = strOutString & "..."
        Return strOutString
    End Function
    ''' <summary>
    ''' Steps run in a fixed order: style blocks are cut out, line-break tags become CRLF, every
    ''' remaining tag is stripped, and finally four entities are decoded.
    ''' </summary>
    Shared Function HTMLToPlainText(ByVal _strInString As String) As String
        Dim strOutString As String = _strInString
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim x As Integer = 0

        ' Each pass removes from "<style" through the end of the next "</style>". In
        ' "a<style>x</style>b", i is 2 and j is 10, leaving "ab". The loop ends when either tag is
        ' missing or the closing tag comes first (x <= 0).
        i = InStr(strOutString, "<style", CompareMethod.Text)
        j = InStr(strOutString, "</style>", CompareMethod.Text)
        x = j - i + 1
        Do While i > 0 And j > 0 And x > 0
            strOutString = Mid(strOutString, 1, i - 1) + Mid(strOutString, j + 8, strOutString.Length - j)
            i = InStr(strOutString, "<style", CompareMethod.Text)
            j = InStr(strOutString, "</style>", CompareMethod.Text)
            x = j - i + 1
        Loop

        ' Replace <BR> with line breaks
        strOutString = Regex.Replace(strOutString, "<br>", vbCrLf, RegexOptions.IgnoreCase)
        strOutString = Regex.Replace(strOutString, "<br />", vbCrLf, RegexOptions.IgnoreCase)

        ' Remove all html formatting
        strOutString = Regex.Replace(strOutString, "<[^>]+>", "")

        ' Handle any encoding issues with HTML >, <, &nbsp;, and &quot;
        strOutString = Regex.Replace(strOutString, "&nbsp;", " ", RegexOptions.IgnoreCase)
        ' Entities are decoded after tags are stripped, so an encoded "&lt;b&gt;" stays as visible
        ' text; "&amp;" is left as is.
        strOutString = Regex.Replace(strOutString, "&quot;", """", RegexOptions.IgnoreCase)
        strOutString = Regex.Replace(strOutString, "&gt;", ">", RegexOptions.IgnoreCase)
        strOutString = Regex.Replace(strOutString, "&lt;", "<", RegexOptions.IgnoreCase)

        Return strOutString
    End Function

End Class
