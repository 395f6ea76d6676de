Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Web.DataVisualization.Charting
Imports System.Data.SqlClient
Imports System.Data.Common

Imports AlreRen.belroLor.Library
Imports System.Web
Imports System.Web.Mvc

''' <summary>
''' Shows one support call to a logged-on portal client after checking that the client may see it.
''' Page_Load reads the portal settings and checks the session. It takes the call ID from the query
''' string on first load, or from the hidden txtCallID on postback, and loads the call. Access comes
''' from matching the call's requestor emails to the client's email or alias, limited by queue
''' settings; any other case goes to denied.aspx. For a call that is shown, the other functions
''' build the HTML for the audit log and attachments, using flags and a date formatter that
''' Page_Load must set first.
''' </summary>
Public Class CallReadingPane
    Inherits System.Web.UI.Page

    'Payload data
    Private strConnect As String = System.Configuration.ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    ''' <summary>
    ''' Region, secondary-requestor, queue-restriction and allowed-queue values are reloaded from
    ''' PortalGlobalSettings at the start of every Page_Load, so these initial values matter only
    ''' until then.
    ''' </summary>
    Private intRegion As Integer = 0
    ''' <summary>
    ''' When True, a match on the call's ReqEmail also grants access, not only a match on its Email.
    ''' </summary>
    Private blnAllowSecondaryRequestor As Boolean = False
    ''' <summary>
    ''' When True, the call's queue must load and have EnableClientAccess set before any email match
    ''' is tried.
    ''' </summary>
    Private blnApplyQueueRestrictions As Boolean = False
    ''' <summary>
    ''' Passed unchanged to CheckAllowedQueues after the email checks; an empty string skips that
    ''' check entirely.
    ''' </summary>
    Private strAllowedQueues As String = String.Empty

    ''' <summary>
    ''' These four flags stay False unless the correspondence box is checked; each one adds one
    ''' ActionID to the correspondence-history filter built in Get_CallAuditEntries.
    ''' </summary>
    Private blnEnableResolveAndClose As Boolean = False
    Private blnEnableEmailSent As Boolean = False
    Private blnEnableDDPCNotification As Boolean = False
    Private blnEnableFaxSent As Boolean = False

    ''' <summary>
    ''' Public, so it can be reached from outside the code-behind; Page_Load loads it and replaces
    ''' Description and Solution with display-ready text before DataBind.
    ''' </summary>
    Public oCallDetails As New CallDetails
    ''' <summary>
    ''' Created only after RunCheck succeeds, because it needs the client's ID; every date on the
    ''' page and in the audit log goes through its DisplayFormat.
    ''' </summary>
    Public oDateFormat As DateFormatTools
    Public oUtils As New Utils1

    ''' <summary>
    ''' Formatted date strings returned by the DateEntered, DueDate and EstSolDate properties; they
    ''' stay empty unless the call passes the access check.
    ''' </summary>
    Private strDateEntered As String = String.Empty
    Private strDueDate As String = String.Empty
    Private strEstSolDate As String = String.Empty

    ''' <summary>
    ''' Copied from the portal setting; False hides the comments panel and stops the comment log
    ''' from being built even when its checkbox is ticked.
    ''' </summary>
    Private blnEnableCallComments As Boolean = False

    ''' <summary>
    ''' Replaced by the session's SYSTEM_USER object once the security check passes; the instance
    ''' created here only carries the connection string until then.
    ''' </summary>
    Public oClientDetails As New ClientDetails
    Public oClientSecurityCheck As New ClientSecurityTools
    Public oGlobalSettings As New GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs settings, authentication, call-ID resolution, the access decision and rendering, in
    ''' that order. Any path that leaves blnShowCall False ends in a transfer to denied.aspx,
    ''' including a call ID of 0 or a call that fails to load.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intCallID As Integer = 0
        Dim intAttachmentCount As Integer = 0
        Dim strClientID As String = String.Empty
        Dim strClientUsername As String = String.Empty
        Dim strClientEmail As String = String.Empty
        Dim strClientAliasEmail As String = String.Empty

        ' -1 means no system-user ID; UserCanViewCall is consulted only for IDs above zero.
        Dim intClientSystemUserID As Integer = -1

        Dim blnShowCall As Boolean = False

        intCallID = 0

        blnAllowSecondaryRequestor = oPortalGlobalSettings.AllowSecondaryRequestor
        blnApplyQueueRestrictions = oPortalGlobalSettings.ApplyQueueRestrictions
        intRegion = oPortalGlobalSettings.Region
        strAllowedQueues = oPortalGlobalSettings.AllowedQueues

        ' Each helper needs the connection string before RunCheck or any load call below.
        oCallDetails.ConnectionString = strConnect
        oClientSecurityCheck.ConnectionString = strConnect
        oClientDetails.ConnectionString = strConnect
        oUtils.ConnectionString = strConnect

        ' On success the client's identity comes from the SYSTEM_USER session entry; its email,
        ' alias email and system-user ID feed the access checks further down.
        If oClientSecurityCheck.RunCheck() = True Then
            oClientDetails = CType(Session("SYSTEM_USER"), ClientDetails)

            strClientID = oClientDetails.ClientID
            strClientUsername = oClientDetails.Username
            strClientEmail = oClientDetails.Email
            strClientAliasEmail = oClientDetails.AliasEmail
            intClientSystemUserID = oClientDetails.SystemUserID

            oDateFormat = New DateFormatTools(strConnect, strClientID)
            oDateFormat.Region = intRegion
        Else
            ' Server.Transfer ends the current request, so an unauthenticated client never reaches
            ' the code below, where oDateFormat would still be Nothing.
            Server.Transfer("logon1.aspx")
        End If

        blnEnableCallComments = oPortalGlobalSettings.EnableCallComments
        If blnEnableCallComments = False Then
            pnlComments.Visible = False
        End If

        ' First load takes the call ID and edit mode from the query string. A postback reuses the
        ' ID saved in txtCallID at the end of the previous render, so toggling a checkbox keeps
        ' showing the same call. A non-numeric value leaves intCallID at 0, which leads to
        ' denied.aspx.
        If Me.Page.IsPostBack = False Then
            'store edit mode in a hidden form field
            If IsNumeric(Request.QueryString("amode")) = True Then
                ' Kept in a hidden field so it survives postbacks; Get_CallAuditEntries reads it
                ' on every render, and the value 1 switches correspondence entries to reply,
                ' reply-all and forward buttons.
                hdnAMode.Value = Request.QueryString("amode")
            End If
            If IsNumeric(Request.QueryString("callid")) = True Then
                intCallID = CType(Request.QueryString("callid"), Integer)
            End If
            ' Checkbox defaults are applied only on first load, so a user's later choices survive
            ' postbacks.
            cboxComments.Checked = oPortalGlobalSettings.ShowCallComments
            cboxCorresepondence.Checked = oPortalGlobalSettings.ShowCorrespondenceHistory
        Else
            If IsNumeric(txtCallID.Value) = True Then
                intCallID = CType(txtCallID.Value, Integer)
            End If
        End If

        ' Must run before Get_CallAuditEntries is called with log type 2, because these flags
        ' decide which ActionIDs that query includes.
        If cboxCorresepondence.Checked = True Then
            blnEnableEmailSent = oPortalGlobalSettings.EnableEmailSent
            blnEnableDDPCNotification = oPortalGlobalSettings.EnableDDPCNotification
            blnEnableResolveAndClose = oPortalGlobalSettings.EnableResolveAndClose
            blnEnableFaxSent = oPortalGlobalSettings.EnableFaxSent
        End If

        ' With call ID 123 the title reads "[ ", then the SysLabel1 label, then " # 123 ]".
        LiteralTitle.Text = "[ " & CStr(oGlobalSettings.SysLabels("SysLabel1")) & " # " & intCallID.ToString & " ]"

        ' An empty logo setting disables the image control instead of giving it a blank URL.
        If oPortalGlobalSettings.CorporateLogo <> "" Then
            imgCorporateLogo1.ImageUrl = oPortalGlobalSettings.CorporateLogo
        Else
            imgCorporateLogo1.Enabled = False
        End If

        If intCallID <> 0 Then
            oCallDetails.CallID = intCallID
            ' If the call cannot be loaded, blnShowCall stays False and the request is sent to
            ' denied.aspx.
            If oCallDetails.GetCallDetails = True Then
                'now redirect if the requestor is not permitted to view the call.
                'this scenario is likely to occur if the client clicks the back button in the browser.
                'show the call only if this ticket relates to them at all
                blnShowCall = False
                ' Both branches run the same email cascade. The queue branch first requires the
                ' call's queue to load with EnableClientAccess set; otherwise the call is refused
                ' whatever the email.
                If blnApplyQueueRestrictions = True Then
                    'verify the client ID can access the call according to the queue they are in
                    Dim oQueueDetails As New QueueDetails
                    oQueueDetails.ConnectionString = strConnect
                    oQueueDetails.QueueID = oCallDetails.QueueID
                    If oQueueDetails.GetQueueDetails = True Then
                        If oQueueDetails.EnableClientAccess = True Then
                            If blnShowCall = False Then
                                ' Comparisons ignore case and surrounding spaces, so a stored
                                ' value of " Abc" matches "ABC".
                                If Trim(oCallDetails.Email.ToUpper) = Trim(strClientEmail.ToUpper) Then
                                    blnShowCall = True
                                End If
                                ' The secondary requestor (ReqEmail) counts only when the portal
                                ' allows it.
                                If blnShowCall = False And blnAllowSecondaryRequestor = True Then
                                    If Trim(oCallDetails.ReqEmail.ToUpper) = Trim(strClientEmail.ToUpper) Then
                                        blnShowCall = True
                                    End If
                                End If
                                ' Because an empty alias is skipped, an empty Email or ReqEmail on
                                ' the call is never matched through the alias.
                                If blnShowCall = False And strClientAliasEmail <> "" Then
                                    If Trim(oCallDetails.Email.ToUpper) = Trim(strClientAliasEmail.ToUpper) Then
                                        blnShowCall = True
                                    End If
                                    If blnShowCall = False And blnAllowSecondaryRequestor = True Then
                                        If Trim(oCallDetails.ReqEmail.ToUpper) = Trim(strClientAliasEmail.ToUpper) Then
                                            blnShowCall = True
                                        End If
                                    End If
                                End If
                                ' Last step: ask UserCanViewCall, but only for clients that have a
                                ' system-user ID.
                                If blnShowCall = False And intClientSystemUserID > 0 Then
                                    blnShowCall = oClientSecurityCheck.UserCanViewCall(intCallID, intClientSystemUserID)
                                End If
                            End If
                        End If
                    End If
                    oQueueDetails = Nothing
                Else
                    ' Same cascade as the queue branch, applied to every call without the queue
                    ' gate.
                    If blnShowCall = False Then
                        If Trim(oCallDetails.Email.ToUpper) = Trim(strClientEmail.ToUpper) Then
                            blnShowCall = True
                        End If
                        If blnShowCall = False And blnAllowSecondaryRequestor = True Then
                            If Trim(oCallDetails.ReqEmail.ToUpper) = Trim(strClientEmail.ToUpper) Then
                                blnShowCall = True
                            End If
                        End If
                        If blnShowCall = False And strClientAliasEmail <> "" Then
                            If Trim(oCallDetails.Email.ToUpper) = Trim(strClientAliasEmail.ToUpper) Then
                                blnShowCall = True
                            End If
                            If blnShowCall = False And blnAllowSecondaryRequestor = True Then
                                If Trim(oCallDetails.ReqEmail.ToUpper) = Trim(strClientAliasEmail.ToUpper) Then
                                    blnShowCall = True
                                End If
                            End If
                        End If
                        If blnShowCall = False And intClientSystemUserID > 0 Then
                            blnShowCall = oClientSecurityCheck.UserCanViewCall(intCallID, intClientSystemUserID)
                        End If
                    End If
                End If

                ' The allowed-queue list can only narrow access: it runs after a match and can
                ' turn True back to False, never the reverse.
                If blnShowCall = True And strAllowedQueues <> "" Then
                    blnShowCall = oClientSecurityCheck.CheckAllowedQueues(strAllowedQueues, oCallDetails.QueueID)
                End If
            Else
                blnShowCall = False
            End If

            'start form output here
            'only process the call if the ClientID can access this ticket
            If blnShowCall = True Then

                ' Plain text goes through ConvertToSpecialChars and its carriage returns become
                ' <br>. HTML is reduced to plain text, HTML-encoded and given the same <br>
                ' treatment. Only Chr(13) is replaced, so a CR LF pair becomes <br> followed by a
                ' line feed.
                If oUtils.HTMLCheck(oCallDetails.Description) = False Then
                    oCallDetails.Description = oUtils.ConvertToSpecialChars(oCallDetails.Description)
                    oCallDetails.Description = Replace(oCallDetails.Description, Chr(13), "<br>")
                Else
                    oCallDetails.Description = Replace(HttpUtility.HtmlEncode(oUtils.HTMLToPlainText(oCallDetails.Description)), Chr(13), "<br>")
                End If
                If oUtils.HTMLCheck(oCallDetails.Solution) = False Then
                    oCallDetails.Solution = oUtils.ConvertToSpecialChars(oCallDetails.Solution)
                    oCallDetails.Solution = Replace(oCallDetails.Solution, Chr(13), "<br>")
                Else
                    oCallDetails.Solution = Replace(HttpUtility.HtmlEncode(oUtils.HTMLToPlainText(oCallDetails.Solution)), Chr(13), "<br>")
                End If

                strDateEntered = oDateFormat.DisplayFormat(oCallDetails.DateEntered, True)
                strDueDate = oDateFormat.DisplayFormat(oCallDetails.DueDate, True)
                ' #12:00:00 AM# is the default Date value (midnight on 1 January of year 1). It is
                ' taken here as "no estimate" and shown as an empty string.
                If oCallDetails.EstSolDate = #12:00:00 AM# Then
                    strEstSolDate = ""
                Else
                    strEstSolDate = oDateFormat.DisplayFormat(oCallDetails.EstSolDate, True)
                End If

                ' The comment log needs both the checkbox and the portal setting; if either is
                ' off, tblTable1 is hidden.
                If cboxComments.Checked = True Then
                    'show call comments / audit log
                    If blnEnableCallComments = True Then
                        lblLabel1.Text = Get_CallAuditEntries(intCallID, 1)
                        tblTable1.Visible = True
                    Else
                        tblTable1.Visible = False
                    End If
                Else
                    tblTable1.Visible = False
                End If
                ' Correspondence history needs only its checkbox; the ActionID flags it relies on
                ' were set from the same checkbox above.
                If cboxCorresepondence.Checked = True Then
                    'show corr history
                    lblLabel2.Text = Get_CallAuditEntries(intCallID, 2)
                    tblTable2.Visible = True
                Else
                    tblTable2.Visible = False
                End If

                ' Whatever the variable name says, GetActionCount returns the ActionCount key of
                ' one audit row, or 0 when none is found; BuildAttachmentLinks uses that key to
                ' look up the files.
                intAttachmentCount = GetActionCount(intCallID)
                If intAttachmentCount <> 0 Then
                    ltCallAttachments.Text = BuildAttachmentLinks(intAttachmentCount)
                Else
                    ltCallAttachments.Text = "No Attachments"
                End If

                ' Saving the ID here lets the next postback find the call; it is written only when
                ' the call was shown.
                txtCallID.Value = intCallID
            End If
        End If

        ' Covers a zero call ID, a failed load and a failed access check alike.
        If blnShowCall = False Then
            Server.Transfer("denied.aspx")
        End If

        ' Binding runs last, so any data-binding expressions evaluate against the values set
        ' above.
        Page.DataBind()
    End Sub

    ''' <summary>
    ''' Builds one HTML block per audit row of the call, newest first. intLogType 1 selects comment
    ''' entries (ActionID 14). Type 2 selects correspondence entries from a fixed ActionID set plus
    ''' any enabled by the four flags. When the query returns no rows, the result is "No records
    ''' found" markup.
    ''' </summary>
    Public Function Get_CallAuditEntries(ByVal intCallID As Integer, ByVal intLogType As Integer) As String
        Dim intCount As Integer
        Dim intCount2 As Integer
        Dim strSQL As String = String.Empty

        Dim strOut As String = String.Empty
        Dim objDataSet As New DataSet
        Dim objDataSet2 As New DataSet

        Dim intRecCount As Integer

        Dim intActionCount As Integer

        Dim strDateEntered As String

        Dim strAttachmentString As String
        Dim intSeqNum As Integer
        Dim intFileSize As Integer
        Dim strFileSize As String
        Dim intAttachCount As Integer

        Dim strFormat As String
        Dim strNotes As String
        Dim strSubject As String

        Dim strLogType As String
        Dim strLogType2 As String

        strOut = ""

        strLogType2 = ""

        Select Case intLogType
            Case 1
                'system generated updates only, comments
                strLogType2 = "ActionID = 14"
            ' With resolve-and-close and email-sent enabled, the filter becomes (ActionID IN (15,
            ' 18, 19, 21, 22, 16, 26)); the final append closes both parentheses opened here.
            Case 2
                'manual updates only, campaign / corr history
                strLogType2 = "(ActionID IN (15, 18, 19, 21, 22"
                If blnEnableResolveAndClose = True Then
                    strLogType2 = strLogType2 & ", 16"
                End If
                If blnEnableEmailSent = True Then
                    strLogType2 = strLogType2 & ", 26"
                End If
                If blnEnableDDPCNotification = True Then
                    strLogType2 = strLogType2 & ", 31"
                End If
                If blnEnableFaxSent = True Then
                    strLogType2 = strLogType2 & ", 80"
                End If
                strLogType2 = strLogType2 & "))"

        End Select

        ' The WHERE fragment is built only from fixed numbers, while the call ID goes in as the
        ' @CallID parameter.
        Dim db As Database = New SqlDatabase(strConnect)

        ' Build SQL SELECT statement to read the CallAudit table for the correct LogTypeID
        strSQL = "SELECT ActionCount, ActionID, ActionDate, Notes, Subject " & _
                 "FROM tbl_CallAudit " & _
                 "WHERE " & strLogType2 & " " & _
                 "AND CallID = @CallID " & _
                 "ORDER BY ActionDate DESC"

        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@CallID", DbType.Int32, intCallID)
        objDataSet = db.ExecuteDataSet(cmd)

        intRecCount = 0

        ' intRecCount mirrors the row count and serves only to detect an empty result after the
        ' loop.
        For intCount = 0 To objDataSet.Tables(0).Rows.Count - 1
            intRecCount = intRecCount + 1

            If Not IsDBNull(objDataSet.Tables(0).Rows(intCount)("ActionDate")) = True Then
                strDateEntered = oDateFormat.DisplayFormat(CType(objDataSet.Tables(0).Rows(intCount)("ActionDate"), DateTime), True)
            Else
                strDateEntered = ""
            End If

            ' A null ActionCount becomes -1. That skips the attachment lookup below, and -1 is
            ' passed as-is to the reply links.
            If Not IsDBNull(objDataSet.Tables(0).Rows(intCount)("ActionCount")) = True Then
                intActionCount = CType(objDataSet.Tables(0).Rows(intCount)("ActionCount"), Integer)
            Else
                intActionCount = -1
            End If
            If Not IsDBNull(objDataSet.Tables(0).Rows(intCount)("Subject")) = True Then
                strSubject = CType(objDataSet.Tables(0).Rows(intCount)("Subject"), String)
            Else
                strSubject = ""
            End If

            If Not IsDBNull(objDataSet.Tables(0).Rows(intCount)("Notes")) = True Then
                strNotes = CType(objDataSet.Tables(0).Rows(intCount)("Notes"), String)
            Else
                strNotes = ""
            End If
            ' The Format line reports which branch handled the notes: Plain Text or HTML.
            If oUtils.HTMLCheck(strNotes) = False Then
                strFormat = "Plain Text"
                strNotes = oUtils.ConvertToSpecialChars(strNotes)
                strNotes = Replace(strNotes, Chr(13), "<br>")
            Else
                strFormat = "HTML"
                strNotes = Replace(HttpUtility.HtmlEncode(oUtils.HTMLToPlainText(strNotes)), Chr(13), "<br>")
            End If

            strLogType = ""

            ' Comment rows (ActionID 14) match no case and get an empty heading.
            Select Case CType(objDataSet.Tables(0).Rows(intCount)("ActionID"), Integer)
                Case 15
                    strLogType = "Response To Requestor(s)"
                Case 16
                    strLogType = "Resolve And Close"
                Case 18
                    strLogType = "Email Update (Opened Record)"
                Case 19
                    strLogType = "Email Update"
                Case 21
                    strLogType = "Open Confirmation"
                Case 22
                    strLogType = "Closed Confirmation"
                Case 26
                    strLogType = "Email Sent"
                Case 31
                    strLogType = "Due Date / Priority Changed Notification"
                Case 80
                    strLogType = "Fax Sent"
            End Select

            intAttachCount = 0
            strAttachmentString = ""

            ' Each audit row's attachments are looked up by its own ActionCount, so a log with n
            ' rows runs up to n extra queries.
            If intActionCount <> -1 Then
                'determine if the audit record has attachments and return a list containing
                'sequence id numbers and filenames
                objDataSet2.Clear()
                objDataSet2 = GetAttachmentList(intActionCount)
                For intCount2 = 0 To objDataSet2.Tables(0).Rows.Count - 1
                    If Not IsDBNull(objDataSet2.Tables(0).Rows(intCount2)("SeqNum")) = True Then
                        intSeqNum = CType(objDataSet2.Tables(0).Rows(intCount2)("SeqNum"), Integer)
                    Else
                        intSeqNum = -1
                    End If
                    If Not IsDBNull(objDataSet2.Tables(0).Rows(intCount2)("FileSize")) = True Then
                        intFileSize = CType(objDataSet2.Tables(0).Rows(intCount2)("FileSize"), Integer)
                    Else
                        intFileSize = 0
                    End If
                    strFileSize = ""
                    ' Sizes up to 1024 show in bytes. Larger ones are divided by 1024 and rounded
                    ' by CInt, which rounds halves to even: 2048 gives (2 KB), 2560 gives (2 KB)
                    ' and 3584 gives (4 KB).
                    If intFileSize <= 1024 Then
                        strFileSize = "(" & intFileSize.ToString & " bytes)"
                    Else
                        strFileSize = "(" & CInt(intFileSize / 1024).ToString & " KB)"
                    End If
                    ' Rows without a sequence number or a file name produce no link and are not
                    ' counted.
                    If intSeqNum <> -1 Then
                        If Not IsDBNull(objDataSet2.Tables(0).Rows(intCount2)("Filename")) = True Then
                            ' Unlike BuildAttachmentLinks, these links carry no siteid parameter.
                            strAttachmentString = strAttachmentString & "<a href='getattachment.aspx?recordtypeid=1" & _
                            "&actioncount=" & intActionCount.ToString & "&seqnum=" & intSeqNum.ToString & "' " & _
                            "target='_blank'><img src='images/attach1.png' width='15' height='16' border='0' alt='Click to view attachment, right-click to save' hspace='2' vspace='0'>" & _
                            HttpUtility.HtmlEncode(CType(objDataSet2.Tables(0).Rows(intCount2)("Filename"), String)) & "&nbsp;" & strFileSize & "</a>&nbsp;"
                            intAttachCount = intAttachCount + 1
                        End If
                    End If
                Next
            End If

            ' Attributes are written with single quotes and then all turned into double quotes in
            ' one pass.
            strAttachmentString = Replace(strAttachmentString, "'", Chr(34))
            If intAttachCount = 0 Then
                strAttachmentString = "No Attachments"
            End If

            ' Each entry is a div wired to the client-side cmdToggleItem. For correspondence
            ' entries, the buttons call cmdReplyToUpdate with an action code and the row's
            ' ActionCount.
            strOut = strOut & "<div class=""requestsBody"" onclick=""cmdToggleItem(this);"">" & _
            "<span class=""printFriendlyBold"">" & strLogType & "</span>"
            If intLogType = 2 Then
                ' Edit mode 1 offers reply (11), reply-all (12) and forward (13); any other mode
                ' gets a single reply button with code -3.
                If hdnAMode.Value = "1" Then
                    'Response To Requestor
                    strOut = strOut & "&nbsp;" & _
                    "<a href=""javascript:cmdReplyToUpdate('11', '" & intActionCount.ToString & "');"">" & _
                    "<img src=""images/reply.png"" alt=""Click to reply"" title=""Click to reply"" style=""position:relative;top:0px;padding:2px 2px 2px 2px;"" /></a>"
                    strOut = strOut &
                    "&nbsp;" & _
                    "<a href=""javascript:cmdReplyToUpdate('12', '" & intActionCount.ToString & "');"">" & _
                    "<img src=""images/replyall.png"" alt=""Click to reply all"" title=""Click to reply all"" style=""position:relative;top:0px;padding:2px 2px 2px 2px;"" /></a>"
                    strOut = strOut & _
                    "&nbsp;" & _
                    "<a href=""javascript:cmdReplyToUpdate('13', '" & intActionCount.ToString & "');"">" & _
                    "<img src=""images/forward.png"" alt=""Click to forward"" title=""Click to forward"" style=""position:relative;top:0px;padding:2px 2px 2px 2px;"" /></a>"
                Else
                    'client side view mode
                    strOut = strOut & "&nbsp;" & _
                    "<a href=""javascript:cmdReplyToUpdate('-3', '" & intActionCount.ToString & "');"">" & _
                    "<img src=""images/reply.png"" alt=""Click to reply"" title=""Click to reply"" style=""position:relative;top:0px;padding:2px 2px 2px 2px;"" /></a>"
                End If
            End If
            ' Subject is HTML-encoded here. strNotes was already encoded or converted above, and
            ' the heading and date come from fixed text and DisplayFormat.
            strOut = strOut & "<br /><br />" & _
            "<span class=""printFriendlyBold"">Date / Time:</span> " & strDateEntered & "<br />" & _
            "<span class=""printFriendlyBold"">Format:</span> " & strFormat & "<br />" & _
            "<span class=""printFriendlyBold"">Attachments:</span> " & strAttachmentString & "<br />" & _
            "<span class=""printFriendlyBold"">Subject:</span> " & HttpUtility.HtmlEncode(strSubject) & "<br />" & _
            "<span class=""printFriendlyBold"">Message:</span><br /><br />" & strNotes & "<br />" & _
            "</div><hr />"

        Next

        objDataSet.Dispose()
        objDataSet = Nothing
        objDataSet2.Dispose()
        objDataSet2 = Nothing
        db = Nothing

        If intRecCount = 0 Then
            strOut = "<br>No records found<br><br>"
        End If

        Get_CallAuditEntries = strOut
    End Function

    ''' <summary>
    ''' Returns every attachment row for one audit entry, ordered by SeqNum. Callers index the
    ''' column as Filename; DataRow lookup by name ignores case, so it finds FileName.
    ''' </summary>
    Public Function GetAttachmentList(ByVal intActionCount As Integer) As DataSet
        Dim strSQL As String = String.Empty
        Dim db As Database = New SqlDatabase(strConnect)
        strSQL = "SELECT SeqNum, FileName, FileSize, SiteID FROM tbl_CallAuditAttach WHERE ActionCount = @ActionCount ORDER BY SeqNum"
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@ActionCount", DbType.Int32, intActionCount)
        Return db.ExecuteDataSet(cmd)
    End Function

    ''' <summary>
    ''' Renders links for the attachments of one audit entry and puts the row's SiteID in each URL;
    ''' a null SiteID leaves siteid= empty. Returns No Attachments for -1, for no rows, or when no
    ''' row has both a sequence number and a file name.
    ''' </summary>
    Public Function BuildAttachmentLinks(ByVal intActionCount As Integer) As String
        Dim strListOut As String = ""
        Dim intCount As Integer = 0
        Dim intSeqNum As Integer = 0
        Dim strFileSize As String = ""
        Dim intFileSize As Integer = 0
        Dim objDataSet As New DataSet
        Dim intSiteID As Integer = 0
        Dim strSiteID As String = ""
        Dim intAttachCount As Integer = 0

        If intActionCount <> -1 Then
            objDataSet.Clear()
            objDataSet = GetAttachmentList(intActionCount)

            For intCount = 0 To objDataSet.Tables(0).Rows.Count - 1

                If Not IsDBNull(objDataSet.Tables(0).Rows(intCount)("SeqNum")) = True Then
                    intSeqNum = CType(objDataSet.Tables(0).Rows(intCount)("SeqNum"), Integer)
                Else
                    intSeqNum = -1
                End If
                If Not IsDBNull(objDataSet.Tables(0).Rows(intCount)("FileSize")) = True Then
                    intFileSize = CType(objDataSet.Tables(0).Rows(intCount)("FileSize"), Integer)
                Else
                    intFileSize = 0
                End If
                strFileSize = ""
                If intFileSize <= 1024 Then
                    strFileSize = "(" & intFileSize.ToString & " bytes)"
                Else
                    strFileSize = "(" & CInt(intFileSize / 1024).ToString & " KB)"
                End If

                If Not IsDBNull(objDataSet.Tables(0).Rows(intCount)("SiteID")) = True Then
                    intSiteID = CType(objDataSet.Tables(0).Rows(intCount)("SiteID"), Integer)
                    strSiteID = intSiteID.ToString
                Else
                    strSiteID = ""
                End If

                If intSeqNum <> -1 Then
                    If Not IsDBNull(objDataSet.Tables(0).Rows(intCount)("Filename")) = True Then
                        strListOut = strListOut & "<a href='getattachment.aspx?siteid=" & strSiteID & "&recordtypeid=1" & _
                        "&actioncount=" & intActionCount.ToString & "&seqnum=" & intSeqNum.ToString & "' " & _
                        "target='_blank'><img src='images/attach1.png' width='15' height='16' border='0' alt='Click to view attachment, right-click to save' hspace='2' vspace='0'>" & _
                        HttpUtility.HtmlEncode(CType(objDataSet.Tables(0).Rows(intCount)("Filename"), String)) & "&nbsp;" & strFileSize & "</a>&nbsp;"
                        intAttachCount = intAttachCount + 1
                    End If
                End If
            Next
        End If

        objDataSet.Dispose()
        objDataSet = Nothing

        ' The quote swap runs only when links exist, so the plain No Attachments text is left as
        ' it is.
        If strListOut = "" Then
            strListOut = "No Attachments"
        Else
            strListOut = Replace(strListOut, "'", Chr(34))
        End If
        BuildAttachmentLinks = strListOut
    End Function

    ''' <summary>
    ''' Returns the ActionCount of the call's audit rows with ActionID 20 or 271. Each non-null
    ''' value overwrites the last, so with ascending ORDER BY a 271 row wins over a 20 row. The
    ''' result is 0 when no non-null value is found.
    ''' </summary>
    Public Function GetActionCount(ByVal intCallID As Integer) As Integer
        Dim strSQL As String = String.Empty
        Dim intActionCount As Integer = 0

        Dim db As Database = New SqlDatabase(strConnect)
        Dim dr As SqlDataReader
        intActionCount = 0
        strSQL = "SELECT ActionCount FROM tbl_CallAudit WHERE CallID = @CallID AND ActionID IN (20, 271) ORDER BY ActionID"

        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@CallID", DbType.Int32, intCallID)
        dr = CType(db.ExecuteReader(cmd), SqlDataReader)

        While dr.Read()
            If Not IsDBNull(dr("ActionCount")) = True Then
                intActionCount = CType(dr("ActionCount"), Integer)
            End If
        End While
        dr.Close()
        dr = Nothing

        GetActionCount = intActionCount
    End Function

    ''' <summary>
    ''' These three properties expose the dates formatted in Page_Load; EstSolDate is empty when the
    ''' call has no estimate.
    ''' </summary>
    Public Property DateEntered() As String
        Get
            Return strDateEntered
        End Get
        Set(ByVal Value As String)
            strDateEntered = Value
        End Set
    End Property

    Public Property DueDate() As String
        Get
            Return strDueDate
        End Get
        Set(ByVal Value As String)
            strDueDate = Value
        End Set
    End Property

    Public Property EstSolDate() As String
        Get
            Return strEstSolDate
        End Get
        Set(ByVal Value As String)
            strEstSolDate = Value
        End Set
    End Property

End Class
