' Shows a paged, filterable list of the signed-in system user's calls as an ASP.NET user control.
' On first load, once the security check passes, it fills the queue and status drop-downs and
' takes the status and sort order from the query string. On postback it rebuilds the filters from
' the posted list selections and hidden fields. Every listing goes through one routine that passes
' user, keywords, queue, status, sort and page to a stored procedure, binds the rows, and writes
' the page, page count, direction and sort back into form fields for the next postback to read. An
' item handler flags overdue rows and unread email, and shared helpers strip HTML and shorten text
' for display.
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl

Imports System.Web.UI
Imports System.Web.UI.DataVisualization.Charting
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.ScriptManagerProxy
Imports System.Web.UI.ScriptControl
Imports System.Web.UI.UserControl

Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Drawing.Color
Imports System.Math
Imports System.Web.Mail
Imports System.Text.RegularExpressions
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports AlreRen.belroLor.Library

Public Class MyCalls
	Inherits System.Web.UI.UserControl

	''' <summary>
	''' Set_Queue and Set_Status each assign this from scratch before running it, so no SQL text
	''' carries over between them.
	''' </summary>
	Dim strSQL As String = String.Empty
	''' <summary>
	''' Resolved when each control instance is constructed; if the configuration has no "DSN" entry,
	''' the lookup yields Nothing and construction fails.
	''' </summary>
	Dim strConnect As String = Configuration.ConfigurationManager.ConnectionStrings("DSN").ConnectionString

	Private intRegion As Integer = 0

	Private blnAllowSecondaryRequestor As Boolean = False
	''' <summary>
	''' Comma-separated queue IDs; when non-empty it limits both the queue drop-down and the queues
	''' searched when no single queue is picked.
	''' </summary>
	Dim strAllowedQueues As String = String.Empty

	''' <summary>
	''' Filled from hdnMaxPages, so it holds the page count computed on the previous render and
	''' serves as the upper bound for the requested page.
	''' </summary>
	Dim intMaxPages As Integer = 0
	Dim intPageSize As Integer = 10
	Dim intPageNum As Integer = 1
	Dim intTotalRecords As Integer = 0

	''' <summary>
	''' Sort code for the stored procedure; its sign is dropped when sent, and direction travels
	''' separately.
	''' </summary>
	Private intOrderByID As Integer = 1

	''' <summary>
	''' Used when the first request has no numeric "callstatusid" in the query string.
	''' </summary>
	Dim intCallStatusID As Integer = 100
	''' <summary>
	''' 0 stands for the " All " entry, so the search falls back to the allowed queues or to no
	''' queue filter.
	''' </summary>
	Dim intQueueID As Integer = 0

	''' <summary>
	''' Page_Load calls RunCheck before any method here reads ClientDetails.
	''' </summary>
	Private oClientSecurityCheck As New ClientSecurityTools
	Private oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings
	Public oUtils1 As New AlreRen.belroLor.Library.utils1
	Public oPortalGlobalSettings As New PortalGlobalSettings
	''' <summary>
	''' Created only when the security check passes, so it stays Nothing otherwise.
	''' </summary>
	Public oDateFormatTools As AlreRen.belroLor.Library.DateFormatTools

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

		Dim blnAuthenticated As Boolean = False
		Dim intAllowSecondaryQueue As Integer = 0

		Dim strASPNET_SessionID As String = String.Empty
		Dim strASPNET_BrowserID As String = String.Empty

		blnAllowSecondaryRequestor = oPortalGlobalSettings.AllowSecondaryRequestor
		intRegion = oPortalGlobalSettings.Region
		strAllowedQueues = oPortalGlobalSettings.AllowedQueues
		Dim blnEmailToDB As Boolean = oPortalGlobalSettings.EmailToDB

		' Keeps the configured size within 1 to 200, e.g. 0 becomes 10 and 500 becomes 200.
		intPageSize = 10
		intPageSize = oPortalGlobalSettings.PageSize
		If intPageSize < 1 Then intPageSize = 10
		If intPageSize > 200 Then intPageSize = 200

		intAllowSecondaryQueue = 0
		If blnEmailToDB = True Then
			intAllowSecondaryQueue = 0
		End If

		If oClientSecurityCheck.RunCheck() = True Then
			blnAuthenticated = True
			oDateFormatTools = New DateFormatTools(strConnect, oClientSecurityCheck.ClientDetails.ClientID)
		End If

		If Page.IsPostBack = False Then

			If blnAuthenticated = True Then

				' IsNumeric guards each CInt, so a missing or non-numeric value keeps the field
				' default.
				If IsNumeric(Request.QueryString("callstatusid")) = True Then
					intCallStatusID = CInt(Request.QueryString("callstatusid"))
				End If

				If IsNumeric(Request.QueryString("orderbyid")) = True Then
					intOrderByID = CInt(Request.QueryString("orderbyid"))
				End If

				divMyCalls.Visible = True

				' intQueueID is still 0 here, so no queue is preselected and the first entry " All
				' " stays selected.
				Set_Queue(intQueueID)
				Set_Status(intCallStatusID)

				Show_Calls_By_Page(intQueueID, intCallStatusID, intPageNum, intOrderByID, 1)

			Else

				divMyCalls.Visible = False

			End If
		Else

			' Postbacks are gated on the session entry rather than on RunCheck, and the lists are
			' not re-filled, so their selections come from the posted form.
			If IsNothing(Session("SYSTEM_USER")) = False Then

				If IsNumeric(lstQueue.SelectedValue) = True Then
					intQueueID = CInt(lstQueue.SelectedValue)
				End If
				If IsNumeric(lstStatus.SelectedValue) = True Then
					intCallStatusID = CInt(lstStatus.SelectedValue)
				End If
				If IsNumeric(hdnOrderByID.Value) = True Then
					intOrderByID = CInt(hdnOrderByID.Value)
				End If

				' Load always renders page 1 with direction 1; paging and list-change events run
				' after Load and call Show_Calls_By_Page again, replacing this output and the page
				' fields.
				Show_Calls_By_Page(intQueueID, intCallStatusID, intPageNum, intOrderByID, 1)

			End If
		End If

		txtEmailClient.Value = intAllowSecondaryQueue.ToString
		txtEmailClientTo.Value = strASPNET_SessionID
		txtEmailClientSubject.Value = strASPNET_BrowserID

	End Sub

	''' <summary>
	''' Clamps the page, builds the stored-procedure parameters from the filters, binds the rows and
	''' writes paging state back to the form; intDirection above 0 sends SortOrder 0, otherwise 1.
	''' </summary>
	Public Sub Show_Calls_By_Page(ByVal intQueueID As Integer, ByVal intCallStatusID As Integer, ByVal intPageNum As Integer, ByVal intOrderByID As Integer, ByVal intDirection As Integer)

		Dim intUserID As Integer = -1
		Dim strKeywords As String = String.Empty
		Dim intSearchUsing As Integer = 2

		intUserID = oClientSecurityCheck.ClientDetails.SystemUserID

		' Searches the hosting page rather than this control, so the page must contain an
		' HtmlInputText with ID "txtQSearch".
		Dim txtQSearch As New HtmlInputText
		txtQSearch = CType(Me.Page.FindControl("txtQSearch"), HtmlInputText)

		strKeywords = txtQSearch.Value

		' Example: with hdnMaxPages at "5", page 7 becomes 5 and page 0 becomes 1; when the stored
		' count is 0 or non-numeric there is no upper clamp.
		If intPageNum < 1 Then
			intPageNum = 1
		Else
			If IsNumeric(hdnMaxPages.Value) = True Then
				intMaxPages = CInt(hdnMaxPages.Value)
			Else
				intMaxPages = 0
			End If

			If intPageNum > intMaxPages And intMaxPages > 0 Then
				intPageNum = intMaxPages
			End If
		End If

		Dim db As SqlDatabase = New SqlDatabase(strConnect)
		Dim ds As DataSet = New DataSet
		Dim dbCommand As DbCommand

		dbCommand = db.GetStoredProcCommand("sp_Get_Full_Text_Calls_By_Page_Lite")

		db.AddInParameter(dbCommand, "ReqUserID", SqlDbType.Int, intUserID)

		' SearchUsing is sent only alongside keywords; an empty search box sends NULL for both.
		If strKeywords = "" Then
			db.AddInParameter(dbCommand, "Keywords", SqlDbType.NVarChar, DBNull.Value)
			db.AddInParameter(dbCommand, "SearchUsing", SqlDbType.Int, DBNull.Value)
		Else
			db.AddInParameter(dbCommand, "Keywords", SqlDbType.NVarChar, strKeywords)
			db.AddInParameter(dbCommand, "SearchUsing", SqlDbType.Int, intSearchUsing)
		End If

		' A picked queue is sent as a one-ID string, otherwise the raw allowed list such as "3,7",
		' otherwise NULL.
		If intQueueID > 0 Then
			db.AddInParameter(dbCommand, "ReqQueueIDs", SqlDbType.VarChar, intQueueID.ToString)
		ElseIf strAllowedQueues <> "" Then
			db.AddInParameter(dbCommand, "ReqQueueIDs", SqlDbType.VarChar, strAllowedQueues)
		Else
			db.AddInParameter(dbCommand, "ReqQueueIDs", SqlDbType.VarChar, DBNull.Value)
		End If

		' The "Current" entry carries value 0, which is sent as 100.
		If intCallStatusID <> 0 Then
			db.AddInParameter(dbCommand, "ReqStatusID", SqlDbType.Int, intCallStatusID)
		Else
			db.AddInParameter(dbCommand, "ReqStatusID", SqlDbType.Int, 100)
		End If

		db.AddInParameter(dbCommand, "SortBy", SqlDbType.Int, Math.Abs(intOrderByID))
		If intDirection > 0 Then
			db.AddInParameter(dbCommand, "SortOrder", SqlDbType.Int, 0)
		Else
			db.AddInParameter(dbCommand, "SortOrder", SqlDbType.Int, 1)
		End If
		db.AddInParameter(dbCommand, "CurrentPage", SqlDbType.Int, intPageNum)
		db.AddInParameter(dbCommand, "PageSize", SqlDbType.Int, intPageSize)

		' The count for the whole filtered result, not just this page, is returned here.
		db.AddOutParameter(dbCommand, "TotalRecords", SqlDbType.Int, 4)

		ds = db.ExecuteDataSet(dbCommand)

		' Read only after ExecuteDataSet, since output parameters are filled once the command has
		' run.
		intTotalRecords = CInt(db.GetParameterValue(dbCommand, "TotalRecords"))

		dlCalls.DataSource = ds.Tables(0).DefaultView
		dlCalls.DataBind()

		' VB "/" divides in floating point, so 23 records at page size 10 gives 2.3, rounded up to
		' 3 pages; 0 records gives 0.
		intMaxPages = CInt(Math.Ceiling(intTotalRecords / intPageSize))

		If intTotalRecords = 0 Then

			' With no rows, page 0 is shown and the paging controls are disabled.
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

		' These hidden fields carry state to the next postback: hdnMaxPages feeds the clamp, while
		' hdnDir and hdnOrderByID are reread by the event handlers.
		txtPageNum.Value = intPageNum.ToString
		hdnMaxPages.Value = intMaxPages.ToString
		hdnDir.Value = intDirection.ToString

		hdnOrderByID.Value = CStr(intOrderByID)

		lblPageNum.Text = intPageNum.ToString
		lblNumPages.Text = intMaxPages.ToString
		lblNumRecords.Text = intTotalRecords.ToString

		dbCommand.Dispose()
		dbCommand = Nothing

		ds.Dispose()
		ds = Nothing

		db = Nothing

	End Sub

	''' <summary>
	''' Runs per DataList item; only Item and AlternatingItem carry a DataRowView, since header,
	''' footer and separator items have none.
	''' </summary>
	Public Sub CheckDLCall(ByVal objSender As Object, ByVal objArgs As System.Web.UI.WebControls.DataListItemEventArgs)

		'Make sure we're only acting on an Item or Alternating Item 
		If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then

			'Get a reference to the Databound DataRowView 
			Dim drv As DataRowView = CType(objArgs.Item.DataItem, DataRowView)

			Dim strDueAlertNum As String = String.Empty

			Dim lblDueDateAlert As Label = CType(objArgs.Item.FindControl("DueDateAlert"), Label)

			Dim intCallID As Integer = CInt(drv("CallID"))

			' A NULL due date never raises the alert.
			If Not IsDBNull(drv("DueDate")) Then

				Dim dtDueDate As Date = CDate(drv("DueDate"))
				Dim intStatusID As Integer = CInt(drv("CallStatusID"))

				' DateDiff is negative when the due time lies in an earlier minute than now, e.g.
				' due 10:00 and now 10:05 gives -5; statuses 3, 5 and 6 are excluded.
				If DateDiff(DateInterval.Minute, Date.Now, dtDueDate) < 0 And intStatusID <> 3 And intStatusID <> 5 And intStatusID <> 6 Then

					lblDueDateAlert.Text = "Overdue"

				End If
			End If

			Dim imgEmail As HtmlImage = CType(objArgs.Item.FindControl("imgEmail"), HtmlImage)

			' The icon is changed only when the count is above zero; otherwise it keeps whatever
			' the item template set.
			If Not IsDBNull(drv("NumEmails")) Then

				If CInt(drv("NumEmails")) > 0 Then
					imgEmail.Src = "../images/email1.png"
					imgEmail.Alt = CStr(drv("NumEmails")) & " unread email(s)"
					imgEmail.Attributes("title") = CStr(drv("NumEmails")) & " unread email(s)"
					imgEmail.Attributes.Add("onclick", "cmdUnreadEmails(" & intCallID.ToString & ");")
					imgEmail.Attributes.Add("style", "cursor: pointer;")
				End If

			End If

		End If

	End Sub

	''' <summary>
	''' Backslashes are doubled first, so the backslashes added before single quotes are not doubled
	''' again; e.g. a'b becomes a\'b and a\b becomes a\\b.
	''' </summary>
	Public Function HrefJSFriendlyString(ByVal strSourceString As String) As String

		'Prevent JavaScript I.E. Parent Window from being BLANKED OUT!

		strSourceString = Replace(strSourceString, "\", "\\", 1, -1, CompareMethod.Text)
		strSourceString = Replace(strSourceString, "'", "\'", 1, -1, CompareMethod.Text)
		' Double quotes become an HTML entity rather than a JavaScript escape, so the text can sit
		' inside a double-quoted attribute.
		strSourceString = Replace(strSourceString, ControlChars.Quote, "&quot;", 1, -1, CompareMethod.Text)
		Return strSourceString

	End Function

	''' <summary>
	''' Lists the queues linked to the current user in tbl_QueueUsers whose QueueStatus is 1,
	''' narrowed to the allowed IDs when set, with " All " on top.
	''' </summary>
	Public Function Set_Queue(ByVal intListValue As Integer) As Boolean

		Dim intIndex As Integer = 0

		Dim db As SqlDatabase = New SqlDatabase(strConnect)
		Dim ds As DataSet = New DataSet

		Dim drNewRow As DataRow

		strSQL = "SELECT tbl_Queues.QueueID, tbl_Queues.QueueName " & _
		"FROM tbl_Queues " & _
		" INNER JOIN tbl_QueueUsers ON tbl_QueueUsers.QueueID = tbl_Queues.QueueID AND tbl_Queues.QueueStatus = 1 " & _
		" WHERE tbl_QueueUsers.UserID = " & oClientSecurityCheck.ClientDetails.SystemUserID

		If strAllowedQueues <> "" Then
			Dim lstAllowedQueueIDs As New List(Of String)
			Dim intAllowedQueueID As Integer
			' Only entries that parse as integers are kept, e.g. " 4, x,9" yields 4 and 9.
			For Each strAllowedQueueID As String In strAllowedQueues.Split(","c)
				If Integer.TryParse(strAllowedQueueID.Trim, intAllowedQueueID) Then lstAllowedQueueIDs.Add(intAllowedQueueID.ToString)
			Next
			' Keeps the IN list from being empty, which would make the SQL invalid.
			If lstAllowedQueueIDs.Count = 0 Then lstAllowedQueueIDs.Add("0")
			strSQL &= " AND tbl_Queues.QueueID IN (" & String.Join(",", lstAllowedQueueIDs) & ") "
		End If

		strSQL &= " ORDER BY tbl_Queues.QueueName"

		ds = db.ExecuteDataSet(CommandType.Text, strSQL)

		' The synthetic " All " row has ID 0, which Show_Calls_By_Page treats as no single queue.
		drNewRow = ds.Tables(0).NewRow()
		drNewRow("QueueID") = 0
		drNewRow("QueueName") = " All "
		ds.Tables(0).Rows.InsertAt(drNewRow, 0)

		lstQueue.DataSource = ds.Tables(0).DefaultView

		lstQueue.DataValueField = "QueueID"
		lstQueue.DataTextField = "QueueName"

		lstQueue.DataBind()

		' A value of 0 or one not found leaves the current selection unchanged.
		If intListValue <> 0 Then

			intIndex = lstQueue.Items.IndexOf(lstQueue.Items.FindByValue(intListValue.ToString))

			If intIndex <> -1 Then
				lstQueue.SelectedIndex = intIndex
			End If
		End If

		ds.Dispose()
		ds = Nothing

		Return True

	End Function

	''' <summary>
	''' Any queue change restarts at page 1 with sort order 1 and direction 1.
	''' </summary>
	Public Sub ChangeQueue() Handles lstQueue.SelectedIndexChanged

		If IsNumeric(lstStatus.SelectedValue) = True Then
			intCallStatusID = CInt(lstStatus.SelectedValue)
		Else
			intCallStatusID = 0
		End If

		If IsNumeric(lstQueue.SelectedValue) = True Then
			intQueueID = CInt(lstQueue.SelectedValue)
		Else
			intQueueID = 0
		End If

		If IsNumeric(hdnOrderByID.Value) = True Then
			intOrderByID = CInt(hdnOrderByID.Value)
		Else
			intOrderByID = 1
		End If

		intPageNum = 1
		intOrderByID = 1
		Dim intDirection As Integer = 1

		Show_Calls_By_Page(intQueueID, intCallStatusID, intPageNum, intOrderByID, intDirection)

	End Sub

	''' <summary>
	''' Binds the statuses sorted by title, preceded by three fixed entries: Current (0), Due Today
	''' (200) and Overdue (201).
	''' </summary>
	Public Function Set_Status(ByVal intListValue As Integer) As Boolean

		Dim intIndex As Integer = 0

		Dim db As SqlDatabase = New SqlDatabase(strConnect)
		Dim ds As DataSet = New DataSet

		Dim drNewRow As DataRow

		strSQL = "SELECT CallStatusID, CallStatusTitle FROM tbl_CallStatus ORDER BY CallStatusTitle"

		ds = db.ExecuteDataSet(CommandType.Text, strSQL)

		drNewRow = ds.Tables(0).NewRow()
		drNewRow("CallStatusID") = 0
		drNewRow("CallStatusTitle") = "Current"
		ds.Tables(0).Rows.InsertAt(drNewRow, 0)

		drNewRow = ds.Tables(0).NewRow()
		drNewRow("CallStatusID") = 200
		drNewRow("CallStatusTitle") = "Due Today"
		ds.Tables(0).Rows.InsertAt(drNewRow, 1)

		drNewRow = ds.Tables(0).NewRow()
		drNewRow("CallStatusID") = 201
		drNewRow("CallStatusTitle") = "Overdue"
		ds.Tables(0).Rows.InsertAt(drNewRow, 2)

		lstStatus.DataSource = ds.Tables(0).DefaultView

		lstStatus.DataValueField = "CallStatusID"
		lstStatus.DataTextField = "CallStatusTitle"

		lstStatus.DataBind()

		If intListValue <> 0 Then
			intIndex = lstStatus.Items.IndexOf(lstStatus.Items.FindByValue(intListValue.ToString))

			If intIndex <> -1 Then
				lstStatus.SelectedIndex = intIndex
			End If

		End If

		ds.Dispose()
		ds = Nothing

		Return True

	End Function

	''' <summary>
	''' Any status change restarts at page 1 with sort order 1 and direction 1.
	''' </summary>
	Public Sub ChangeStatus() Handles lstStatus.SelectedIndexChanged

		If IsNumeric(lstStatus.SelectedValue) = True Then
			intCallStatusID = CInt(lstStatus.SelectedValue)
		Else
			intCallStatusID = 0
		End If

		If IsNumeric(lstQueue.SelectedValue) = True Then
			intQueueID = CInt(lstQueue.SelectedValue)
		Else
			intQueueID = 0
		End If

		If IsNumeric(hdnOrderByID.Value) = True Then
			intOrderByID = CInt(hdnOrderByID.Value)
		Else
			intOrderByID = 1
		End If

		intPageNum = 1
		intOrderByID = 1
		Dim intDirection As Integer = 1

		Show_Calls_By_Page(intQueueID, intCallStatusID, intPageNum, intOrderByID, intDirection)

	End Sub

	Public Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click

		If IsNumeric(lstQueue.SelectedValue) = True Then
			intQueueID = CInt(lstQueue.SelectedValue)
		Else
			intQueueID = 0
		End If

		If IsNumeric(lstStatus.SelectedValue) = True Then
			intCallStatusID = CInt(lstStatus.SelectedValue)
		Else
			intCallStatusID = 0
		End If

		If IsNumeric(hdnOrderByID.Value) = True Then
			intOrderByID = CInt(hdnOrderByID.Value)
		Else
			intOrderByID = 1
		End If

		' Reads the raw posted value because Page_Load has already overwritten txtPageNum.Value
		' while rendering page 1.
		If IsNumeric(Request.Form(txtPageNum.UniqueID)) = True Then
			intPageNum = CInt(Request.Form(txtPageNum.UniqueID))
		End If
		' Going back from page 1 asks for page 0, which the clamp turns back into 1.
		intPageNum = intPageNum - 1
		Dim intDirection As Integer = 1
		' The direction posted in hdnDir is kept while paging, so moving between pages does not
		' flip the sort.
		If IsNumeric(Request.Form(hdnDir.UniqueID)) = True Then
			intDirection = CInt(Request.Form(hdnDir.UniqueID))
		End If
		Show_Calls_By_Page(intQueueID, intCallStatusID, intPageNum, intOrderByID, intDirection)

	End Sub

	Public Sub btnForward_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnForward.Click

		If IsNumeric(lstQueue.SelectedValue) = True Then
			intQueueID = CInt(lstQueue.SelectedValue)
		Else
			intQueueID = 0
		End If

		If IsNumeric(lstStatus.SelectedValue) = True Then
			intCallStatusID = CInt(lstStatus.SelectedValue)
		Else
			intCallStatusID = 0
		End If

		If IsNumeric(hdnOrderByID.Value) = True Then
			intOrderByID = CInt(hdnOrderByID.Value)
		Else
			intOrderByID = 1
		End If

		If IsNumeric(Request.Form(txtPageNum.UniqueID)) = True Then
			intPageNum = CInt(Request.Form(txtPageNum.UniqueID))
		End If
		' Going forward from the last page, e.g. 3 of 3, asks for 4, which the clamp returns to 3;
		' a non-numeric page box yields 1 + 1 = 2.
		intPageNum = intPageNum + 1
		Dim intDirection As Integer = 1
		If IsNumeric(Request.Form(hdnDir.UniqueID)) = True Then
			intDirection = CInt(Request.Form(hdnDir.UniqueID))
		End If
		Show_Calls_By_Page(intQueueID, intCallStatusID, intPageNum, intOrderByID, intDirection)

	End Sub

	''' <summary>
	''' Strips HTML, cuts to intLength characters, then extends to the next space or period so a
	''' word is not split, adding "..." whenever the result is not blank, even if nothing was cut.
	''' </summary>
	Public Shared Function ShortText(ByVal strInString As String, ByVal intLength As Integer) As String

		Dim strNewText As String = String.Empty
		Dim strPlainText As String = String.Empty
		Dim strChar As String = String.Empty
		Dim intLoop As Integer = 0

		strPlainText = HTMLToPlainText(strInString)

		strNewText = Mid(strPlainText, 1, intLength)

		If Len(strNewText) > 0 And Len(strNewText) < Len(strPlainText) Then

			If Mid(strNewText, strNewText.Length, 1) <> " " And Mid(strNewText, strNewText.Length, 1) <> "." Then

				intLoop = strNewText.Length + 1

				' Example: "Hello world again" at length 7 gives "Hello w", then grows to "Hello
				' world " and ends as "Hello world ..."; the stopping space or period stays in the
				' text.
				Do
					strChar = Mid(strPlainText, intLoop, 1)
					strNewText &= strChar
					intLoop += 1
				Loop Until strChar = " " Or strChar = "." Or intLoop > strPlainText.Length

			End If

		End If

		If strNewText.Trim <> "" Then

			strNewText &= "..."

		End If

		Return strNewText

	End Function

	''' <summary>
	''' Input must not be Nothing, since Regex.Replace rejects null.
	''' </summary>
	Public Shared Function HTMLToPlainText(ByVal _strInString As String) As String

		Dim strHTML As String = _strInString
		'Find position of beginning style tag

		Dim intStartPos As Integer = InStr(strHTML, "<style", CompareMethod.Text)
		Dim intEndPos As Integer = InStr(strHTML, "</style>", CompareMethod.Text)
		Dim intTotalLen As Integer = intEndPos - intStartPos + 1
		While intStartPos > 0 And intEndPos > 0 And intTotalLen > 0
			' Cuts from "<style" through the eight characters of "</style>", e.g.
			' "a<style>x</style>b" becomes "ab"; the loop stops when either tag is missing or the
			' closing tag comes first.
			strHTML = Mid(strHTML, 1, intStartPos - 1) & Mid(strHTML, intEndPos + 8, strHTML.Length - intEndPos)
			intStartPos = InStr(strHTML, "<style", CompareMethod.Text)
			intEndPos = InStr(strHTML, "</style>", CompareMethod.Text)
			intTotalLen = intEndPos - intStartPos + 1
		End While

		' Only the exact forms "<br>" and "<br />" become line breaks, ignoring case; every other
		' tag is removed outright by the next pattern.
		strHTML = Regex.Replace(strHTML, "<br>", vbCrLf, RegexOptions.IgnoreCase)
		strHTML = Regex.Replace(strHTML, "<br />", vbCrLf, RegexOptions.IgnoreCase)
		strHTML = Regex.Replace(strHTML, "<[^>]+>", "")
		' Entities are decoded only after tags are stripped, so an encoded "&lt;b&gt;" in the text
		' survives as literal "<b>".
		strHTML = Regex.Replace(strHTML, "&nbsp;", " ", RegexOptions.IgnoreCase)
		strHTML = Regex.Replace(strHTML, "&quot;", """", RegexOptions.IgnoreCase)
		strHTML = Regex.Replace(strHTML, "&gt;", ">", RegexOptions.IgnoreCase)
		strHTML = Regex.Replace(strHTML, "&lt;", "<", RegexOptions.IgnoreCase)

		Return strHTML

	End Function

End Class
