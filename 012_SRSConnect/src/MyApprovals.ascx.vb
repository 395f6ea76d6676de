' Lists the signed-in client's change-request approvals one page at a time, with a status filter,
' a sort column and direction, and back/forward paging. On the first request, once the security
' check passes, the status and sort come from the query string, the status list is filled, and
' page one is bound. On a postback with a session user, Page_Load rebinds the current page from
' the hidden fields and the page box, and any status or paging handler then rebinds with its own
' values. Show_Approvals_By_Page is the one path to the stored procedure, and it writes the page
' state back into those fields for the next request. ShortText and HTMLToPlainText are shared
' helpers that turn HTML into short display text.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Sql
Imports System.Configuration
Imports System.Net.Mail
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports AlreRen.belroLor.Library
Public Class MyApprovals
    Inherits System.Web.UI.UserControl

    Dim strSQL As String = String.Empty
    ''' <summary>
    ''' Read once when the control is constructed, and used by every database call here.
    ''' </summary>
    Dim strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    Dim intRegion As Integer = 0
    Dim intMaxPages As Integer = 0
    Dim intPageSize As Integer = 10
    Dim intPageNum As Integer = 1
    Dim intTotalRecords As Integer = 0
    ''' <summary>
    ''' The sign carries the direction and the absolute value is the sort column: 3 sends SortBy 3
    ''' with SortOrder 0, and -3 sends SortBy 3 with SortOrder 1.
    ''' </summary>
    Dim intOrderByID As Integer = 1
    ''' <summary>
    ''' A field separate from the same-named parameter of Show_Approvals_By_Page; CheckDLApproval
    ''' reads this field while items bind, so it must be set before binding; 0 stands for the
    ''' unfiltered view.
    ''' </summary>
    Dim intApprovalStatusID As Integer = 0

    Dim oClientSecurityCheck As New ClientSecurityTools
    Dim oGlobalSettings As New GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings
    Public oDateFormatTools As DateFormatTools


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim blnSecurityCheck As Boolean = False
        intRegion = oPortalGlobalSettings.Region
        intPageSize = 10
        ' The configured size is clamped to 1..200: 0 falls back to 10 and 500 becomes 200.
        intPageSize = oPortalGlobalSettings.PageSize
        If intPageSize < 1 Then intPageSize = 10
        If intPageSize > 200 Then intPageSize = 200

        ' oDateFormatTools is created only when the check passes and otherwise stays Nothing.
        If oClientSecurityCheck.RunCheck Then
            blnSecurityCheck = True

            oDateFormatTools = New DateFormatTools(strConnect, oClientSecurityCheck.ClientDetails.ClientID)

        End If

        If Not Page.IsPostBack Then
            If blnSecurityCheck Then
                ' Query-string values are read only on the first request; non-numeric values leave
                ' the defaults of status 0 and sort 1.
                If IsNumeric(Request.QueryString("approvalstatusid")) Then intApprovalStatusID = CInt(Request.QueryString("approvalstatusid"))
                If IsNumeric(Request.QueryString("orderbyid")) Then intOrderByID = CInt(Request.QueryString("orderbyid"))
                divMyApprovals.Visible = True
                ' Set_Status runs only here, so the status list is filled only on the first
                ' request.
                Set_Status(intApprovalStatusID)

                ' Load First Page
                Show_Approvals_By_Page(intApprovalStatusID, intPageNum, intOrderByID, 1)
            Else
                divMyApprovals.Visible = False
            End If
        Else
            ' Load runs before postback event handlers, so the current page is bound here and then
            ' rebound by whichever handler follows.
            If Not IsNothing(Session("SYSTEM_USER")) Then
                ' Restores the state that the previous Show_Approvals_By_Page call wrote into the
                ' list, the hidden fields and the page box.
                If IsNumeric(lstStatus.SelectedValue) Then intApprovalStatusID = lstStatus.SelectedValue
                If IsNumeric(hdnOrderByID.Value) Then intOrderByID = hdnOrderByID.Value
                If IsNumeric(txtPageNum.Value) Then intPageNum = CInt(txtPageNum.Value)
                Dim intDir As Integer = 1
                If IsNumeric(hdnDir.Value) Then intDir = CInt(hdnDir.Value)

                ' Reload Current Page
                Show_Approvals_By_Page(intApprovalStatusID, intPageNum, intOrderByID, intDir)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Calls sp_Get_Approvals_By_Page for the client's primary and alias e-mail, binds the first
    ''' result table to dlApprovals, and saves page, page count, direction and sort into the page
    ''' controls for the next postback.
    ''' </summary>
    Public Sub Show_Approvals_By_Page(intApprovalStatusID As Integer, intPageNum As Integer, intOrderByID As Integer, intDirection As Integer)
        Dim strSearchEmail1 = String.Empty
        Dim strSearchEmail2 = String.Empty
        Dim strKeywords = String.Empty
        Dim intSearchUsing As Integer = 2


        strSearchEmail1 = oClientSecurityCheck.ClientDetails.Email
        strSearchEmail2 = oClientSecurityCheck.ClientDetails.AliasEmail
        Dim _txtQSearch As New HtmlControls.HtmlInputText
        ' Looked up on the Page rather than in this control, so the hosting page must hold an
        ' HtmlInputText with ID txtQSearch; an empty value means no keyword search.
        _txtQSearch = CType(Page.FindControl("txtQSearch"), HtmlControls.HtmlInputText)
        strKeywords = _txtQSearch.Value


        ' Pages below 1 become 1; a page above the stored count is capped to it, so with
        ' hdnMaxPages 5 a request for 6 loads 5; a stored count of 0 sets no cap.
        If intPageNum < 1 Then
            intPageNum = 1
        Else
            If IsNumeric(hdnMaxPages.Value) Then intMaxPages = CInt(hdnMaxPages.Value) Else intMaxPages = 0
            If intPageNum > intMaxPages And intMaxPages > 0 Then intPageNum = intMaxPages
        End If

        Dim db As New SqlDatabase(strConnect)
        Dim objDS As New DataSet
        Dim dbCmd As Common.DbCommand = db.GetStoredProcCommand("sp_Get_Approvals_By_Page")
        ' With no keywords, both Keywords and SearchUsing go as NULL; otherwise SearchUsing is 2.
        If strKeywords = "" Then
            db.AddInParameter(dbCmd, "Keywords", SqlDbType.NVarChar, System.DBNull.Value)
            db.AddInParameter(dbCmd, "SearchUsing", SqlDbType.Int, System.DBNull.Value)
        Else
            db.AddInParameter(dbCmd, "Keywords", SqlDbType.NVarChar, strKeywords)
            db.AddInParameter(dbCmd, "SearchUsing", SqlDbType.Int, intSearchUsing)
        End If
        db.AddInParameter(dbCmd, "PrimaryEmail", SqlDbType.NVarChar, strSearchEmail1)
        If strSearchEmail2 = "" Then
            db.AddInParameter(dbCmd, "AliasEmail", SqlDbType.NVarChar, System.DBNull.Value)
        Else
            db.AddInParameter(dbCmd, "AliasEmail", SqlDbType.NVarChar, strSearchEmail2)
        End If
        ' Status 0 is sent as 100, the same value as the "Current" item that Set_Status puts at
        ' the top of the list.
        If intApprovalStatusID <> 0 Then
            db.AddInParameter(dbCmd, "ReqStatusID", SqlDbType.Int, intApprovalStatusID)
        Else 'Include all status types (defaults to All Requests View)
            db.AddInParameter(dbCmd, "ReqStatusID", SqlDbType.Int, 100)
        End If
        db.AddInParameter(dbCmd, "SortBy", SqlDbType.Int, Math.Abs(intOrderByID))
        If intOrderByID > 0 Then    ' Sort Order 0=Descending   1=Ascending
            db.AddInParameter(dbCmd, "SortOrder", SqlDbType.Int, 0)
        Else
            db.AddInParameter(dbCmd, "SortOrder", SqlDbType.Int, 1)
        End If
        db.AddInParameter(dbCmd, "CurrentPage", SqlDbType.Int, intPageNum)
        db.AddInParameter(dbCmd, "PageSize", SqlDbType.Int, intPageSize)
        db.AddOutParameter(dbCmd, "TotalRecords", SqlDbType.Int, 4)
        objDS = db.ExecuteDataSet(dbCmd)
        ' The output parameter is read only after ExecuteDataSet has run the command.
        intTotalRecords = db.GetParameterValue(dbCmd, "TotalRecords")


        dlApprovals.DataSource = objDS.Tables(0).DefaultView
        dlApprovals.DataBind()

        ' Integer division would truncate, so the Double quotient is rounded up: 23 records at 10
        ' per page give 2.3, then 3 pages.
        intMaxPages = Math.Ceiling(intTotalRecords / intPageSize)
        ' With no records the page number becomes 0 and the paging controls are disabled.
        If intTotalRecords = 0 Then
            intPageNum = 0
            ltSysMsg.Text = "<br /><b>No Records To Display</b>"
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

        ' These values are what the next postback's Page_Load and handlers read back; hdnMaxPages
        ' sets the cap on the next call.
        txtPageNum.Value = intPageNum.ToString
        hdnMaxPages.Value = intMaxPages.ToString
        hdnDir.Value = intDirection.ToString
        hdnOrderByID.Value = CStr(intOrderByID)


        lblPageNum.Text = intPageNum.ToString
        lblNumPages.Text = intMaxPages.ToString
        lblNumRecords.Text = intTotalRecords.ToString

        dbCmd.Dispose()
        dbCmd = Nothing
        objDS.Dispose()
        objDS = Nothing
        db = Nothing

    End Sub

    ''' <summary>
    ''' Handles only data rows, skipping header, footer and separator items, and shows "Overdue" in
    ''' the item's DueDateAlert label when the decision due date has passed.
    ''' </summary>
    Public Sub CheckDLApproval(ByVal objSender As Object, ByVal objArgs As DataListItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim objData As DataRowView = CType(objArgs.Item.DataItem, DataRowView)
            Dim strDecision As String = String.Empty
            Dim lblDueDateAlert As Label

            lblDueDateAlert = CType(objArgs.Item.FindControl("DueDateAlert"), Label)

            'Assign Due Date Alert
            If Not IsDBNull(objData("PolicyDecisionDueDate")) Then
                Dim dtDueDate As Date = objData("PolicyDecisionDueDate")
                ' A negative minute difference means the due date is earlier than now, for example
                ' due 10:00 and now 10:05 gives -5; statuses 1 and 3 never get the flag.
                If DateDiff(DateInterval.Minute, Date.Now, dtDueDate) < 0 And intApprovalStatusID <> 1 And intApprovalStatusID <> 3 Then
                    lblDueDateAlert.Text = "Overdue"
                End If
            End If


        End If

    End Sub

    ''' <summary>
    ''' Fills lstStatus from tbl_ChangeRequestApprovalStatus in name order, puts "Current" (100)
    ''' first, and selects intListValue when it is not 0; it returns True whenever it finishes.
    ''' </summary>
    Public Function Set_Status(intListValue As Integer) As Boolean

        Dim intTmp As Integer = 0

        Dim db As New SqlDatabase(strConnect)
        Dim objDS As New DataSet

        strSQL = "SELECT ChangeRequestApprovalStatusID, ChangeRequestApprovalStatus FROM tbl_ChangeRequestApprovalStatus ORDER BY ChangeRequestApprovalStatus"
        objDS = db.ExecuteDataSet(CommandType.Text, strSQL)
        For intTmp = 0 To objDS.Tables(0).Rows.Count - 1
            Me.lstStatus.Items.Add(New System.Web.UI.WebControls.ListItem(objDS.Tables(0).Rows(intTmp).Item("ChangeRequestApprovalStatus"), CInt(objDS.Tables(0).Rows(intTmp).Item("ChangeRequestApprovalStatusID"))))
        Next
        ' Value 100 matches what Show_Approvals_By_Page sends for status 0.
        Me.lstStatus.Items.Insert(0, New System.Web.UI.WebControls.ListItem("Current", 100))

        If intListValue <> 0 Then
            ' If no item has that value, FindByValue returns Nothing, IndexOf gives -1, and the
            ' selection is cleared.
            lstStatus.SelectedIndex = lstStatus.Items.IndexOf(lstStatus.Items.FindByValue(intListValue.ToString))
        End If

        objDS.Dispose()
        objDS = Nothing

        Set_Status = True

    End Function

    ''' <summary>
    ''' A new filter always starts at page 1 with sort 1 and direction 1, whatever the hidden field
    ''' held.
    ''' </summary>
    Public Sub ChangeStatus() Handles lstStatus.SelectedIndexChanged
        If IsNumeric(lstStatus.SelectedValue) Then intApprovalStatusID = lstStatus.SelectedValue Else intApprovalStatusID = 0
        If IsNumeric(hdnOrderByID.Value) Then intOrderByID = hdnOrderByID.Value Else intOrderByID = 1
        intPageNum = 1
        intOrderByID = 1
        Dim intDir As New Integer

        intDir = 1
        Show_Approvals_By_Page(intApprovalStatusID, intPageNum, intOrderByID, intDir)
    End Sub

    Public Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click

        If IsNumeric(lstStatus.SelectedValue) Then intApprovalStatusID = lstStatus.SelectedValue Else intApprovalStatusID = 0
        If IsNumeric(hdnOrderByID.Value) Then intOrderByID = hdnOrderByID.Value Else intOrderByID = 1
        ' Page one minus one gives 0, which Show_Approvals_By_Page raises back to 1.
        intPageNum = txtPageNum.Value
        intPageNum -= 1
        Dim intDir As New Integer

        intDir = 1
        If IsNumeric(hdnDir.Value) Then intDir = CInt(hdnDir.Value)
        Show_Approvals_By_Page(intApprovalStatusID, intPageNum, intOrderByID, intDir)

    End Sub

    Public Sub btnForward_Click(sender As Object, e As EventArgs) Handles btnForward.Click

        If IsNumeric(lstStatus.SelectedValue) Then intApprovalStatusID = lstStatus.SelectedValue Else intApprovalStatusID = 0
        If IsNumeric(hdnOrderByID.Value) Then intOrderByID = hdnOrderByID.Value Else intOrderByID = 1
        ' Past the last page the number goes above hdnMaxPages and is capped back, so page 3 of 3
        ' reloads page 3.
        intPageNum = txtPageNum.Value
        intPageNum += 1
        Dim intDir As New Integer

        intDir = 1
        If IsNumeric(hdnDir.Value) Then intDir = CInt(hdnDir.Value)
        Show_Approvals_By_Page(intApprovalStatusID, intPageNum, intOrderByID, intDir)

    End Sub

    ''' <summary>
    ''' Strips HTML, cuts to intLength characters, then extends to the next space or period so a
    ''' word is not split. "Hello world again" with 7 gives "Hello w", which extends to "Hello world
    ''' " and returns "Hello world ...".
    ''' </summary>
    Public Shared Function ShortText(strInString As String, intLength As Integer) As String
        Dim strValue As String = String.Empty
        Dim _strValue As String = String.Empty
        Dim _strChar As String = String.Empty
        Dim intCount As Integer = 0

        _strValue = HTMLToPlainText(strInString)

        strValue = Mid(_strValue, 1, intLength)
        ' Extends only when the text was actually cut and the cut did not already end on a space
        ' or period.
        If Len(strValue) > 0 And Len(strValue) < Len(_strValue) Then
            If Mid(strValue, strValue.Length, 1) <> " " And Mid(strValue, strValue.Length, 1) <> "." Then
                intCount = strValue.Length + 1
                Do
                    _strChar = Mid(_strValue, intCount, 1)
                    strValue &= _strChar
                    intCount += 1
                Loop Until _strChar = " " Or _strChar = "." OrElse intCount > _strValue.Length
            End If
        End If

        ' The ellipsis is added to any non-blank result, even when nothing was cut.
        If strValue.Trim <> "" Then strValue &= "..."

        ShortText = strValue
    End Function

    ''' <summary>
    ''' Removes each style block, turns the two br spellings into line breaks, strips every other
    ''' tag, then decodes four entities.
    ''' </summary>
    Public Shared Function HTMLToPlainText(_strInString As String) As String
        Dim _strValue As String = _strInString
        Dim intStartTag As Integer = InStr(_strValue, "<style", CompareMethod.Text)
        Dim intEndTag As Integer = InStr(_strValue, "</style>", CompareMethod.Text)
        Dim intLength As Integer = intEndTag - intStartTag + 1
        ' Runs only while both markers exist and the close comes after the open; a "</style>"
        ' before "<style" ends the loop.
        Do While intStartTag > 0 And intEndTag > 0 And intLength > 0
            ' The 8 skips the characters of "</style>": in "a<style>x</style>b" the open is at 2
            ' and the close at 10, leaving "ab".
            _strValue = Mid(_strValue, 1, intStartTag - 1) & Mid(_strValue, intEndTag + 8, _strValue.Length - intEndTag)
            intStartTag = InStr(_strValue, "<style", CompareMethod.Text)
            intEndTag = InStr(_strValue, "</style>", CompareMethod.Text)
            intLength = intEndTag - intStartTag + 1
        Loop

        ' The br tags are replaced before the general tag strip, which would otherwise remove them
        ' without a line break.
        _strValue = Text.RegularExpressions.Regex.Replace(_strValue, "<br>", vbCrLf, RegularExpressions.RegexOptions.IgnoreCase)
        _strValue = Text.RegularExpressions.Regex.Replace(_strValue, "<br />", vbCrLf, RegularExpressions.RegexOptions.IgnoreCase)
        _strValue = Text.RegularExpressions.Regex.Replace(_strValue, "<[^>]+>", "")
        ' Entities are decoded after tags are stripped, so a decoded "&lt;b&gt;" stays as literal
        ' text instead of being removed as a tag.
        _strValue = Text.RegularExpressions.Regex.Replace(_strValue, "&nbsp;", " ", RegularExpressions.RegexOptions.IgnoreCase)
        _strValue = Text.RegularExpressions.Regex.Replace(_strValue, "&quot;", Chr(34), RegularExpressions.RegexOptions.IgnoreCase)
        _strValue = Text.RegularExpressions.Regex.Replace(_strValue, "&gt;", ">", RegularExpressions.RegexOptions.IgnoreCase)
        _strValue = Text.RegularExpressions.Regex.Replace(_strValue, "&lt;", "<", RegularExpressions.RegexOptions.IgnoreCase)

        HTMLToPlainText = _strValue
    End Function


End Class
