Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Configuration
Imports System.Data.Common
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports AlreRen.belroLor.Library

''' <summary>
''' Shows one change request to an approver as read-only HTML: its details, its attachments,
''' approval-related audit entries and policy instructions. Page_Load checks the session user, takes
''' the request and approval-log IDs from the query string on first load or from hidden fields on
''' postback, and checks access before loading anything. It then fills string fields and labels and
''' calls DataBind. GetActionCount finds the creation action, and BuildAttachmentLinks turns it into
''' links through GetAttachmentList. Get_ChangeRequestApprovalLogAuditEntries renders the mail log
''' and reuses BuildAttachmentLinks for each entry. Both date paths depend on the oDateFormat
''' instance that Page_Load creates first.
''' </summary>
Public Class ApprovalReadingPane
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' The four hidden inputs carry the request ID, the approval-log ID and both status IDs to the
    ''' browser, so that a postback can rebuild the page without the query string.
    ''' </summary>
    Protected WithEvents hdnChangeRequestID As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnChangeRequestApprovalStatusID As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnApprovalLogID As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnApprovalLogStatusID As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents imgCorporateLogo1 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblCustLabel2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ltChangeRequestAttachments As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lblCustLabel8 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel9 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel10 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel11 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel12 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel13 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel14 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel15 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel16 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel17 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel18 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel19 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel20 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel21 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel22 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel23 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel24 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents tblTable2 As Global.System.Web.UI.HtmlControls.HtmlTable
    ''' <summary>
    ''' Receives the rendered approval audit entries, which are raw HTML built by
    ''' Get_ChangeRequestApprovalLogAuditEntries.
    ''' </summary>
    Protected WithEvents lblLabel2 As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Created with the page, but it has no connection string until Page_Load assigns strConnect to
    ''' it.
    ''' </summary>
    Public oChangeRequestDetails As New AlreRen.belroLor.Library.ChangeRequestDetails
    ''' <summary>
    ''' Stays Nothing until the session check in Page_Load passes, and every DisplayFormat call in
    ''' this class needs it.
    ''' </summary>
    Public oDateFormat As AlreRen.belroLor.Library.DateFormatTools
    Public oUtils As New AlreRen.belroLor.Library.utils1
    ''' <summary>
    ''' Read from the "DSN" connection string entry when the page object is constructed, then passed
    ''' to every helper object and SqlDatabase that this page creates.
    ''' </summary>
    Private strConnect As String = System.Configuration.ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    ''' <summary>
    ''' Region of the parent site, copied onto oDateFormat so that dates are shown in that region's
    ''' format.
    ''' </summary>
    Private intRegion As Integer = 0
    Private strCorporateLogo1 As String = String.Empty
    ''' <summary>
    ''' The four backing strings below are filled in Page_Load and exposed through the public
    ''' properties at the end of the class, so the page's data-binding can read them.
    ''' </summary>
    Private strDateEntered As String = String.Empty
    Private strDueDate As String = String.Empty
    Private strEstSolDate As String = String.Empty
    Private strInstructions As String = String.Empty
    Private oClientSecurityCheck As New ClientSecurityTools
    Public oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings


    ''' <summary>
    ''' Runs on every request, both first loads and postbacks. Server.Transfer ends the current
    ''' request after handing control to the target page, so none of the code after a transfer runs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strClientID As String = String.Empty
        Dim strUsername As String = String.Empty
        Dim strEmail As String = String.Empty
        Dim strAliasEmail As String = String.Empty
        Dim intChangeRequestID As Integer = 0
        Dim intApprovalLogID As Integer = 0
        Dim intActionCount As Integer = 0
        'Get Parent site region
        intRegion = oPortalGlobalSettings.Region
        'Get Parent site corporate logo
        strCorporateLogo1 = oGlobalSettings.CorporateLogo1
        ' These helpers need a connection string before any of their methods run, so it is
        ' assigned before RunCheck and the detail lookups.
        oChangeRequestDetails.ConnectionString = strConnect
        oClientSecurityCheck.ConnectionString = strConnect
        oUtils.ConnectionString = strConnect

        ' The session's "SYSTEM_USER" entry is cast to ClientDetails only when RunCheck returns
        ' True; if it returns False, the user is sent to the logon page.
        If oClientSecurityCheck.RunCheck Then
            strClientID = CType(Session("SYSTEM_USER"), ClientDetails).ClientID
            strUsername = CType(Session("SYSTEM_USER"), ClientDetails).Username
            strEmail = CType(Session("SYSTEM_USER"), ClientDetails).Email
            strAliasEmail = CType(Session("SYSTEM_USER"), ClientDetails).AliasEmail
            'Email Check
            If strEmail = "" Then
                'No email address, redirect to logon
                Server.Transfer("logon1.aspx")
            End If
            ' The formatter is built per client, and the region is applied to it at once.
            ' Everything that formats dates later, including the audit-entry function, depends on
            ' this assignment.
            oDateFormat = New AlreRen.belroLor.Library.DateFormatTools(strConnect, strClientID)
            oDateFormat.Region = intRegion
        Else
            Server.Transfer("logon1.aspx")
        End If

        ' On first load the IDs come from the query string; on postback they come from the hidden
        ' fields written below. Any value that is not numeric leaves the ID at 0.
        If Not Page.IsPostBack Then
            'Set local properties with querystring values        
            If IsNumeric(Request.QueryString("changerequestid")) Then
                intChangeRequestID = CInt(Request.QueryString("changerequestid"))
            End If

            If IsNumeric(Request.QueryString("approvallogid")) Then
                intApprovalLogID = CInt(Request.QueryString("approvallogid"))
            End If
        Else
            'Set local properties with control values
            If IsNumeric(Me.hdnChangeRequestID.Value) Then
                intChangeRequestID = CInt(Me.hdnChangeRequestID.Value)
            End If

            If IsNumeric(Me.hdnApprovalLogID.Value) Then
                intApprovalLogID = CInt(Me.hdnApprovalLogID.Value)
            End If
        End If

        ' Both IDs must be non-zero. For example, "?changerequestid=12" with no approvallogid
        ' leaves intApprovalLogID at 0, and the user is sent to denied.aspx.
        If intChangeRequestID <> 0 And intApprovalLogID <> 0 Then
            ' Access is granted when the request matches either the primary email or the alias
            ' email, as judged by CheckChangeRequest.
            If Not (oClientSecurityCheck.CheckChangeRequest(intChangeRequestID, strEmail, strAliasEmail)) Then
                Server.Transfer("denied.aspx")
            End If

            oChangeRequestDetails.ChangeRequestID = intChangeRequestID
            ' ChangeRequestID must be set before this call, because it loads the fields read below
            ' (Description, dates, PolicyID, ApprovalStatusID).
            oChangeRequestDetails.GetChangeRequestDetails()
            Dim oChangeRequestApprover As New AlreRen.belroLor.Library.ChangeRequestDetails.ChangeRequestApprover
            ' Finds the approver record for this approval log entry; only its ApprovalStatusID is
            ' used, and it goes to a hidden field.
            oChangeRequestApprover = oChangeRequestDetails.GetChangeRequestApproverByApprovalLogID(intApprovalLogID)

            ' Plain-text descriptions are converted with ConvertToSpecialChars, and carriage
            ' returns become line breaks. HTML descriptions are first reduced to plain text and
            ' then HTML-encoded before the same line-break replacement.
            If Not (oUtils.HTMLCheck(oChangeRequestDetails.Description)) Then
                oChangeRequestDetails.Description = oUtils.ConvertToSpecialChars(oChangeRequestDetails.Description)
                'Insert <br> tags in place of CR
                oChangeRequestDetails.Description = Replace(oChangeRequestDetails.Description, vbCr, "<br>")
            Else
                oChangeRequestDetails.Description = Replace(HttpUtility.HtmlEncode(oUtils.HTMLToPlainText(oChangeRequestDetails.Description)), vbCr, "<br>")
            End If

            ' Both dates are formatted with the region-aware formatter; the second argument is
            ' passed as True in every call in this class.
            strDateEntered = oDateFormat.DisplayFormat(oChangeRequestDetails.DateEntered, True)
            strDueDate = oDateFormat.DisplayFormat(oChangeRequestDetails.DueDate, True)

            ' A value equal to Nothing (the default value for the property's type) is shown as an
            ' empty string and is not formatted.
            If oChangeRequestDetails.EstSolDate = Nothing Then
                strEstSolDate = ""
            Else
                strEstSolDate = oDateFormat.DisplayFormat(oChangeRequestDetails.EstSolDate, True)
            End If

            'Populate request attachments
            intActionCount = GetActionCount(intChangeRequestID)

            If intActionCount <> 0 Then
                ' BuildAttachmentLinks can itself return "No Attachments" when the creation action
                ' has no usable attachment rows.
                Me.ltChangeRequestAttachments.Text = BuildAttachmentLinks(intActionCount)
            Else
                Me.ltChangeRequestAttachments.Text = "No Attachments"
            End If

            'Approval Log Entries
            Me.lblLabel2.Text = Get_ChangeRequestApprovalLogAuditEntries(intChangeRequestID, intApprovalLogID, strEmail, 2)
            'Store the request ID in a hidden field for postbacks
            Me.hdnChangeRequestID.Value = intChangeRequestID.ToString
            'Request Approval Status ID
            Me.hdnChangeRequestApprovalStatusID.Value = oChangeRequestDetails.ApprovalStatusID
            'Store the approval log ID in a hidden field for postbacks
            Me.hdnApprovalLogID.Value = intApprovalLogID.ToString
            'Approval Log Approval Status ID
            Me.hdnApprovalLogStatusID.Value = oChangeRequestApprover.ApprovalStatusID.ToString

            'Instructions - Populated by system or default policy
            Dim oChangeRequestPolicy As New AlreRen.belroLor.Library.ChangeRequestPolicy
            ' The policy object needs its own connection string and PolicyID before
            ' Get_ChangeRequestPolicy loads PolicyDetails.
            oChangeRequestPolicy.ConnectionString = strConnect
            oChangeRequestPolicy.PolicyID = oChangeRequestDetails.PolicyID
            oChangeRequestPolicy.Get_ChangeRequestPolicy()
            ' Goes through the Instructions property, so the text is kept in strInstructions for
            ' binding.
            Instructions = oChangeRequestPolicy.PolicyDetails
            oChangeRequestPolicy = Nothing
            oChangeRequestApprover = Nothing

        Else
            ' Reached when either ID is missing or zero.
            Server.Transfer("denied.aspx")
        End If

        'Get Global Labels for label controls       
        'Request ID
        Me.lblCustLabel2.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel42"), String)
        'Site ID
        Me.lblCustLabel3.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel41"), String)
        'Account Executive
        Me.lblCustLabel4.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel43"), String)
        'Last Updated
        Me.lblCustLabel5.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel5"), String)
        'Entered By
        Me.lblCustLabel8.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel8"), String)
        'Date Entered
        Me.lblCustLabel9.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel9"), String)
        'Category
        Me.lblCustLabel10.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel10"), String)
        'Subject
        Me.lblCustLabel11.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel11"), String)
        'Description
        Me.lblCustLabel12.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel12"), String)
        'Est. Solution Date:
        Me.lblCustLabel13.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel13"), String)
        'Actual Solution Date:
        Me.lblCustLabel14.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel14"), String)
        'Bill Amount:
        Me.lblCustLabel15.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel15"), String)
        'Bill Date:
        Me.lblCustLabel16.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel16"), String)
        'Bill Hours:
        Me.lblCustLabel17.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel17"), String)
        'Hours:
        Me.lblCustLabel18.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel18"), String)
        'Rate:
        Me.lblCustLabel19.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel19"), String)
        'Amount
        Me.lblCustLabel20.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel15"), String)
        'Date 
        Me.lblCustLabel21.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel16"), String)
        'Hours
        Me.lblCustLabel22.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel17"), String)
        'Description
        Me.lblCustLabel23.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel18"), String)
        'Type
        Me.lblCustLabel24.Text = CType(oGlobalSettings.SysLabels.Item("SysLabel19"), String)

        'Get Corporate Logo
        If oPortalGlobalSettings.CorporateLogo <> "" Then
            ' With no corporate logo configured, the image control is disabled and not given an
            ' empty URL.
            Me.imgCorporateLogo1.ImageUrl = oPortalGlobalSettings.CorporateLogo
        Else
            Me.imgCorporateLogo1.Enabled = False
        End If

        ' Evaluates the page's data-binding expressions after all fields, properties and labels
        ' above have been set.
        Page.DataBind()

    End Sub

    ''' <summary>
    ''' Builds one HTML block per matching audit row, newest first, and joins them into a single
    ''' string. oDateFormat must already be initialized. intLogType selects the action filter, and 2
    ''' is the only value given a clause here.
    ''' </summary>
    Public Function Get_ChangeRequestApprovalLogAuditEntries(ByVal intChangeRequestID As Integer, ByVal intApprovalLogID As Integer, ByVal strPrimaryEmail As String, ByVal intLogType As Integer) As String
        'This function returns a string containing all audit log entries for indicated change request ID
        'Build SQL query string based on intLogType
        Dim i As Integer
        Dim strSQL As String = String.Empty
        Dim strAuditEntries As String = String.Empty
        Dim strActionDescription As String = String.Empty
        Dim intLogRecordCount As Integer = 0
        Dim intActionCount As Integer = 0
        Dim strActionCount As String = String.Empty
        Dim strActionDate As String = String.Empty
        Dim strEmailType As String = String.Empty
        Dim strSubject As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strAttachmentLinks As String = String.Empty
        Dim strTypeClause As String = String.Empty
        'Define dataset
        Dim myDataSet As New DataSet
        strAuditEntries = ""

        Select Case intLogType
            Case 2
                'Only approval Entries
                strTypeClause = "(ActionID IN (259, 260, 261))"
        End Select

        'Build a SQL string to query the database
        Dim myDatabase As New SqlDatabase(strConnect)
        ' The email filter is a bound parameter, while the request ID is added to the text as an
        ' integer. A row is included if any of MailFrom, MailTo or MailCc matches the pattern.
        strSQL = "SELECT ActionCount, ActionID, ActionDate, Notes, Subject FROM tbl_ChangeRequestAudit WHERE " & strTypeClause & " AND ChangeRequestID = " & intChangeRequestID.ToString & "AND (MailFrom LIKE @EmailPattern OR MailTo LIKE @EmailPattern OR MailCc LIKE @EmailPattern) ORDER BY ActionDate DESC"
        Dim myCommand As DbCommand = myDatabase.GetSqlStringCommand(strSQL)
        myDatabase.AddInParameter(myCommand, "@EmailPattern", DbType.String, "%" & strPrimaryEmail & "%")
        'Initialize the data set and get the records
        myDataSet = myDatabase.ExecuteDataSet(myCommand)
        ' Counts the rendered rows so that an empty result can be replaced by a message after the
        ' loop.
        intLogRecordCount = 0

        For i = 0 To myDataSet.Tables(0).Rows.Count - 1
            'Get Action Date
            intLogRecordCount = intLogRecordCount + 1
            ' Each nullable column is checked with IsDBNull before conversion, and a null becomes
            ' an empty string or a sentinel value.
            If Not IsDBNull(myDataSet.Tables(0).Rows(i).Item("ActionDate")) Then
                strActionDate = oDateFormat.DisplayFormat(CType(myDataSet.Tables(0).Rows(i).Item("ActionDate"), Date), True)
            Else
                strActionDate = ""
            End If

            If Not IsDBNull(myDataSet.Tables(0).Rows(i).Item("ActionCount")) Then
                intActionCount = CInt(myDataSet.Tables(0).Rows(i).Item("ActionCount"))
            Else
                ' -1 marks a missing ActionCount; BuildAttachmentLinks then skips its query and
                ' returns "No Attachments" for this entry.
                intActionCount = -1
            End If

            If Not IsDBNull(myDataSet.Tables(0).Rows(i).Item("Subject")) Then
                ' The subject is HTML-encoded because it is inserted directly into the markup of
                ' the entry.
                strSubject = HttpUtility.HtmlEncode(CStr(myDataSet.Tables(0).Rows(i).Item("Subject")))
            Else
                strSubject = ""
            End If

            If Not IsDBNull(myDataSet.Tables(0).Rows(i).Item("Notes")) Then
                strNotes = CStr(myDataSet.Tables(0).Rows(i).Item("Notes"))
            Else
                strNotes = ""
            End If

            ' Notes follow the same two paths as the description in Page_Load, and the chosen path
            ' is also reported in the entry's "Format" line.
            If Not (oUtils.HTMLCheck(strNotes)) Then
                strEmailType = "Plain Text"
                strNotes = oUtils.ConvertToSpecialChars(strNotes)
                'Insert <br /> tags in place of CR
                strNotes = Replace(strNotes, vbCr, "<br />")
            Else
                strEmailType = "HTML"
                strNotes = Replace(HttpUtility.HtmlEncode(oUtils.HTMLToPlainText(strNotes)), vbCr, "<br />")
            End If

            ' Reset for each row, so an ActionID outside the three cases below shows an empty
            ' heading rather than the previous row's heading.
            strActionDescription = ""

            ' These three cases are the same IDs as the type-2 filter above, so every row returned
            ' under that filter gets a heading.
            Select Case CInt(myDataSet.Tables(0).Rows(i).Item("ActionID"))
                Case 259
                    strActionDescription = "Approver Assignment Notification"
                Case 260
                    strActionDescription = "Email To Approver"
                Case 261
                    strActionDescription = "Approver Email Update"
            End Select

            ' Each audit entry has its own ActionCount, so this runs one attachment query per row.
            strAttachmentLinks = BuildAttachmentLinks(intActionCount)

            'Build the audit entry
            strAuditEntries &= "<div class=""requestsBody"" onclick=""cmdToggleItem(this);""><span class=""printFriendlyBold"">" & strActionDescription & "</span><br /><br /><span class=""printFriendlyBold"">Date / Time:</span> " & strActionDate & "<br /><span class=""printFriendlyBold"">Format:</span> " & strEmailType & "<br /><span class=""printFriendlyBold"">Attachments:</span> " & strAttachmentLinks & "<br /><span class=""printFriendlyBold"">Subject:</span> " & strSubject & "<br /><span class=""printFriendlyBold"">Message:</span><br /><br />" & strNotes & "<br /></div><hr />"
        Next

        'Reset the database info
        myDataSet.Dispose()
        myDataSet = Nothing
        myDatabase = Nothing

        'Set up record entries
        If intLogRecordCount = 0 Then
            ' Replaces the empty result with a message, so the label never renders blank.
            strAuditEntries = "<br>No records found<br><br>"
        End If

        ' Returns the result by assigning to the function name.
        Get_ChangeRequestApprovalLogAuditEntries = strAuditEntries

    End Function

    ''' <summary>
    ''' Returns every attachment row for one audit action, ordered by SeqNum, so the links appear in
    ''' sequence order.
    ''' </summary>
    Public Function GetAttachmentList(ByVal intActionCount As Integer) As DataSet
        Dim strSQL As String = String.Empty
        Dim myDatabase As New SqlDatabase(strConnect)
        strSQL = "SELECT SeqNum, FileName, FileSize, SiteID FROM tbl_ChangeRequestAuditAttach WHERE ActionCount = " & intActionCount.ToString & " ORDER BY SeqNum"
        'Initialize the data set
        Return myDatabase.ExecuteDataSet(CommandType.Text, strSQL)
    End Function

    Public Function BuildAttachmentLinks(ByVal intActionCount As Integer) As String
        Dim strAttachmentLinks As String = String.Empty
        Dim intAttachCount As Integer = 0
        Dim intSeqNum As Integer = 0
        Dim strFilesize As String = String.Empty
        Dim intFileSize As Integer = 0
        Dim intSiteID As Integer = 0
        Dim strSiteID As String = String.Empty
        Dim i As Integer = 0
        Dim myAttachments As New DataSet

        ' -1 is the sentinel for a missing ActionCount; in that case no query runs and the result
        ' falls through to "No Attachments".
        If intActionCount <> -1 Then
            'Build a string containing all attachment links
            myAttachments.Clear()
            myAttachments = GetAttachmentList(intActionCount)

            ' Rows with a null SeqNum or a null Filename produce no link, so a returned result can
            ' still be empty even when rows exist.
            For i = 0 To myAttachments.Tables(0).Rows.Count - 1
                If Not IsDBNull(myAttachments.Tables(0).Rows(i).Item("SeqNum")) Then
                    intSeqNum = CInt(myAttachments.Tables(0).Rows(i).Item("SeqNum"))
                Else
                    intSeqNum = -1
                End If

                If Not IsDBNull(myAttachments.Tables(0).Rows(i).Item("FileSize")) Then
                    intFileSize = CInt(myAttachments.Tables(0).Rows(i).Item("FileSize"))
                Else
                    intFileSize = 0
                End If

                strFilesize = ""

                ' Sizes up to 1024 are shown in bytes; larger sizes are divided by 1024 and
                ' converted with CInt, which rounds halves to even. For example, 1536 becomes "(2
                ' KB)" and 2560 becomes "(2 KB)".
                If intFileSize <= 1024 Then
                    strFilesize = "(" & intFileSize.ToString & " bytes)"
                Else
                    'Convert to kb
                    strFilesize = "(" & CInt(intFileSize / 1024).ToString & " KB)"
                End If

                ' A null SiteID leaves the siteid parameter empty in the link but does not
                ' suppress the link.
                If Not IsDBNull(myAttachments.Tables(0).Rows(i).Item("SiteID")) Then
                    intSiteID = CInt(myAttachments.Tables(0).Rows(i).Item("SiteID"))
                    strSiteID = intSiteID.ToString
                Else
                    strSiteID = ""
                End If

                If intSeqNum <> -1 Then
                    If Not IsDBNull(myAttachments.Tables(0).Rows(i).Item("Filename")) Then
                        ' The filename is HTML-encoded for display. recordtypeid is fixed at 8,
                        ' and actioncount plus seqnum identify the attachment that
                        ' getattachment.aspx should return.
                        strAttachmentLinks &= "<a href='getattachment.aspx?siteid=" & strSiteID & "&recordtypeid=8&actioncount=" & intActionCount.ToString & "&seqnum=" & intSeqNum.ToString & "' target='_blank'><img src='images/attach1.png' width='15' height='16' border='0' alt='Click to view attachment, right-click to save' hspace='2' vspace='0'>" & HttpUtility.HtmlEncode(CType(myAttachments.Tables(0).Rows(i).Item("Filename"), String)) & "&nbsp;" & strFilesize & "</a>&nbsp;"
                        intAttachCount = intAttachCount + 1
                    End If
                End If
            Next
        End If

        'Release myAttachments
        myAttachments.Dispose()
        myAttachments = Nothing

        ' An empty result becomes the literal "No Attachments", so both callers can show the
        ' return value directly.
        If strAttachmentLinks = "" Then
            strAttachmentLinks = "No Attachments"
        Else
            ' The links are built with single-quoted attributes, and every apostrophe in the
            ' string is then changed to a double quote, so the markup that is returned uses
            ' double-quoted attributes.
            strAttachmentLinks = Replace(strAttachmentLinks, "'", Chr(34))
        End If

        Return strAttachmentLinks

    End Function

    ''' <summary>
    ''' Returns 0 when no creation action (ActionID 242) exists or its ActionCount is null.
    ''' Page_Load treats 0 as "no attachments", so this method never passes the -1 sentinel to
    ''' BuildAttachmentLinks.
    ''' </summary>
    Public Function GetActionCount(ByVal intChangeRequestID As Integer) As Integer
        'This function returns the actioncount from the New Request creation action
        Dim strSQL As String = String.Empty
        Dim intActCount As Integer = 0
        Dim myReader As SqlClient.SqlDataReader
        intActCount = 0
        'Build a SQL string to query the database
        Dim myDatabase As New SqlDatabase(strConnect)
        strSQL = "SELECT ActionCount FROM tbl_ChangeRequestAudit WHERE ChangeRequestID = " & intChangeRequestID.ToString & " AND ActionID = 242"
        myReader = CType(myDatabase.ExecuteReader(CommandType.Text, strSQL), SqlClient.SqlDataReader)

        ' Only the first row the reader returns is used; any further rows with ActionID 242 are
        ' ignored.
        If myReader.Read Then
            'Check fields for dbnull values
            If Not IsDBNull(myReader("ActionCount")) Then
                intActCount = CInt(myReader("ActionCount"))
            End If
        End If

        ' The reader is closed explicitly before the method returns.
        myReader.Close()
        myReader = Nothing

        Return intActCount

    End Function

    ''' <summary>
    ''' Holds the formatted entry date set in Page_Load, for data-binding.
    ''' </summary>
    Public Property DateEntered() As String
        Get
            Return strDateEntered
        End Get

        Set(ByVal value As String)
            strDateEntered = value
        End Set

    End Property

    ''' <summary>
    ''' Holds the formatted due date set in Page_Load, for data-binding.
    ''' </summary>
    Public Property DueDate() As String
        Get
            Return strDueDate
        End Get

        Set(ByVal value As String)
            strDueDate = value
        End Set

    End Property

    ''' <summary>
    ''' Empty when the request has no estimated solution date; otherwise it holds the formatted
    ''' date.
    ''' </summary>
    Public Property EstSolDate() As String
        Get
            Return strEstSolDate
        End Get

        Set(ByVal value As String)
            strEstSolDate = value
        End Set

    End Property

    ''' <summary>
    ''' Filled from the request policy's PolicyDetails in Page_Load.
    ''' </summary>
    Public Property Instructions() As String
        Get
            Return strInstructions
        End Get

        Set(ByVal value As String)
            strInstructions = value
        End Set

    End Property

End Class
