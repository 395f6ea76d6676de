Imports System.Web.UI
Imports System.Configuration
Imports System.Data
Imports System.Data.Common
Imports System.Globalization.DateTimeFormatInfo
Imports System.Data.SqlClient
Imports System.Web.UI.Page
Imports System.Net.Mail
Imports System.Web.HttpContext
Imports System.Web.HttpResponse
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports AlreRen.belroLor.Library
Imports System.Web


''' <summary>
''' Web form for sending an email from the client portal, either to log a new call or to reply to an
''' existing call (record type 1) or task (record type 2). The first request fills the form from
''' query-string values, stored templates and the last correspondence. On postback the message is
''' either written into the database as a call or task update, or sent by SMTP, depending on the
''' EmailToDB portal setting, and the page then redirects to close.aspx.
''' </summary>
Public Class sendemail
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared SQL text buffer. Get_SystemQueues, Get_CallType, ReCalcDueDateFromStalledDate and
    ''' UpdateRecordDueDate write their statements here. Get_RecordStatus, Update_RecordStatus and
    ''' CommitAttachments declare a local of the same name that hides this field.
    ''' </summary>
    Dim strSQL As String = String.Empty
    Dim objDataSet As New DataSet
    ''' <summary>
    ''' Read when the page object is built, so each request gets the current "DSN" entry, and every
    ''' data helper on this page is given this string. If the entry is absent, ConnectionStrings
    ''' returns Nothing and this initializer throws before Page_Load runs.
    ''' </summary>
    Dim strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    ''' <summary>
    ''' Root folder for uploaded attachments, taken from the portal settings. Update_Click appends a
    ''' trailing backslash when needed, then adds the per-compose subfolder.
    ''' </summary>
    Dim strUploadPath As String = String.Empty
    Dim intRegionID As Integer = 0
    Dim intSiteID As Integer = 0
    Dim intNewCallTemplateID As Integer = 0
    Dim strPrimaryEmail As String = String.Empty
    Dim strAliasEmail As String = String.Empty
    Dim strUsername As String = String.Empty
    ''' <summary>
    ''' Key that ties uploaded attachments to one compose session. It is generated on the first
    ''' request and round-tripped in the updateguid hidden field. It is used both as part of the
    ''' attachment folder name and to find tbl_CallAuditAttach rows when attachments are committed.
    ''' </summary>
    Dim strUpdateGUID As String = String.Empty
    ''' <summary>
    ''' Record being replied to, or 0 for a new call. Page fields are rebuilt on every request, so
    ''' the values picked in the first request reach the postback only through hdnRecordID and
    ''' hdnRecordTypeID. DBLogNewCall overwrites this field with the newly generated call number,
    ''' and the DB* methods read it.
    ''' </summary>
    Dim intRecordID As Integer = 0
    ''' <summary>
    ''' 1 selects call handling and 2 selects task handling throughout this page. On the first
    ''' request any other value is turned into 1, with a record id of 0 (a new call).
    ''' </summary>
    Dim intRecordTypeID As Integer = 0
    Dim strMailServer As String = String.Empty
    ''' <summary>
    ''' Default only: Page_Load replaces it with the SMTPPort portal setting on every request,
    ''' before any mail is sent.
    ''' </summary>
    Dim intSMTPPort As Integer = 25
    Dim intSMTPTimeout As Integer = 0
    Dim blnSMTPAuthentication As Boolean = False
    Dim blnSMTPSSL As Boolean = False
    Dim strSMTPAccount As String = String.Empty
    Dim strSMTPPassword As String = String.Empty
    Dim strVersaSRSEmail As String = String.Empty
    Dim strVersaSRSSubject As String = String.Empty
    ''' <summary>
    ''' Passed to ClientCanUpdateCall so the call permission check can take this setting into
    ''' account; the task checks do not receive it.
    ''' </summary>
    Dim blnAllowSecondaryRequestor As Boolean = False

    '/// The Version SRS Call and Task objects.
    Dim oCallDetails As New CallDetails
    ''' <summary>
    ''' Together with oCallDetails above, holds the record loaded for the permission checks.
    ''' DBUpdateCall reads status, due date, queue, priority and status title from oCallDetails
    ''' without reloading it, so on postback Update_Click must call GetCallDetails before
    ''' DBUpdateCall. DBUpdateTask reloads oTaskDetails itself to get the parent RecordID and
    ''' RecordTypeID.
    ''' </summary>
    Dim oTaskDetails As New TaskDetails
    ''' <summary>
    ''' Runs the session check in Page_Load and the per-record ClientCanUpdateCall and
    ''' ClientCanUpdateTask checks in both requests. It must receive strConnect before it is used.
    ''' </summary>
    Dim oClientSecurityCheck As New ClientSecurityTools
    ''' <summary>
    ''' The instance created here is only a placeholder. After RunCheck succeeds it is replaced by
    ''' the ClientDetails stored in Session("SYSTEM_USER"). That object's Email, AliasEmail,
    ''' Username and AuthToken drive the permission checks, the From address and the postback token
    ''' comparison.
    ''' </summary>
    Dim oClientDetails As New ClientDetails
    ''' <summary>
    ''' Supplies GUIDGen for strUpdateGUID and SimpleEncryptDecrypt for the authtoken round trip.
    ''' Log_NewCall creates its own utils1 for RemoveNulls.
    ''' </summary>
    Dim oUtils1 As New utils1

    '/// The Geo Location
    Dim strGeoLocation As String = String.Empty

    ''' <summary>
    ''' Source of the SysLabels captions, the call and task subject tag prefixes and suffixes, the
    ''' contact lookup settings, UseMasterCounters, and the ReOpenClosed and
    ''' UpdateDueDateOnEmailUpdate flags.
    ''' </summary>
    Public oGlobalSettings As New GlobalSettings
    ''' <summary>
    ''' Source of per-portal values: region, site, upload path, SMTP settings, default To address
    ''' and subject, EmailToDB, NewCallTemplateID, ApplyCustomRoutingRules, and the connection
    ''' string for the client queue lookup.
    ''' </summary>
    Public oPortalGlobalSettings As New PortalGlobalSettings

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Literaltitle As System.Web.UI.WebControls.Literal
    Protected WithEvents editor As System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' Carries the calltemplateid query value from the first request to the postback. Update_Click
    ''' uses it as the template for a new call and falls back to 0 when the value is not numeric.
    ''' </summary>
    Protected WithEvents hdnCallTemplateID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnAssetID As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' This field and the ones below carry per-compose state to the postback, because page fields
    ''' start over on each request. Update_Click parses hdnRecordID and hdnRecordTypeID and uses 0
    ''' and 1 when they are not numeric.
    ''' </summary>
    Protected WithEvents hdnRecordID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnRecordTypeID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents updateguid As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnGeoLocation As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds the session AuthToken after it has passed through SimpleEncryptDecrypt on the first
    ''' request. The postback passes this value through SimpleEncryptDecrypt again and calls
    ''' Update_Click only when the result matches the session value.
    ''' </summary>
    Protected WithEvents authtoken As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents divButtonSend As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divAttachment As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divAttachmentSpacer As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtFrom As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTo As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSubject As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Carries the HTML message body: it is set on the first request and read back on postback as
    ''' the mail body.
    ''' </summary>
    Protected WithEvents txtHTMLDocument As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents VersaEditFrame As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents imgAttachment As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents imgAttachmentSpacer As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents btnSubmit As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnUpdate As System.Web.UI.WebControls.Button
    Protected WithEvents ltContactModule As System.Web.UI.WebControls.Literal
    Protected WithEvents HDUserID As System.Web.UI.WebControls.Literal
    Protected WithEvents imgCal1 As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents trRequestors As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trTemplateName As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents tdSpacer1 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents tdButtonSend As System.Web.UI.HtmlControls.HtmlTableCell

    ''' <summary>
    ''' Designer hook run at Init, before Page_Load. InitializeComponent is empty, so this adds no
    ''' behaviour.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request. In both cases the settings and the client check run first. The first
    ''' request then resolves the target record, checks access, builds the title, To address,
    ''' subject and quoted body, and stores the record id, type, asset id and GUID in hidden fields.
    ''' The postback verifies the auth token and hands over to Update_Click.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim blnUpdateCallAuditWithEmails As Boolean
        Dim strNewCallTitle As String = String.Empty
        Dim strSubject As String = String.Empty
        Dim strMessage As String = String.Empty
        Dim intTemplateID As Integer = 0
        Dim intReturnActionID As Integer = 0
        Dim intAssetID As Integer = -1
        Dim strTitle As String = String.Empty
        Dim oRst As SqlDataReader
        Dim strContactID As String
        Dim blnCanLogon As Boolean = False

        ' Portal settings are reloaded on postback too. Update_Click, DBLogNewCall and the SMTP
        ' path depend on these fields, and nothing keeps them between requests.
        blnAllowSecondaryRequestor = oPortalGlobalSettings.AllowSecondaryRequestor
        intRegionID = oPortalGlobalSettings.Region
        intSiteID = oPortalGlobalSettings.SiteID

        strUploadPath = oPortalGlobalSettings.UploadPath
        '/// Get the mail settings.
        strMailServer = oPortalGlobalSettings.MailServer
        intSMTPTimeout = oPortalGlobalSettings.SMTPTimeout
        intSMTPPort = oPortalGlobalSettings.SMTPPort
        strSMTPAccount = oPortalGlobalSettings.SMTPAccount
        strSMTPPassword = oPortalGlobalSettings.SMTPPassword
        strVersaSRSEmail = oPortalGlobalSettings.MailTo
        strVersaSRSSubject = oPortalGlobalSettings.MailSubject

        '/// Run Client Security Check.
        oClientSecurityCheck.ConnectionString = strConnect
        oCallDetails.ConnectionString = strConnect
        oTaskDetails.ConnectionString = strConnect
        oClientDetails.ConnectionString = strConnect
        ' The connection strings must be assigned before RunCheck, because the check and the later
        ' loads use them. When the check fails, Server.Transfer moves processing to
        ' portalmain.aspx and ends this page's execution, so nothing below runs without a session
        ' user.
        If oClientSecurityCheck.RunCheck Then
            '/// Set the client details.
            oClientDetails = CType(Session("SYSTEM_USER"), ClientDetails)

            '/// Set the primary email.
            strPrimaryEmail = oClientDetails.Email
            strAliasEmail = oClientDetails.AliasEmail
            strUsername = oClientDetails.Username
            ' The postback passes this field back through SimpleEncryptDecrypt with 2 as the last
            ' argument and the same second argument, then compares the result with the session
            ' AuthToken. These two calls must keep matching arguments, or every postback will skip
            ' the update.
            authtoken.Value = oUtils1.SimpleEncryptDecrypt(oClientDetails.AuthToken, 28, 1)
        Else
            '/// Force Redirect back to the Portal Home Page.
            Server.Transfer("portalmain.aspx")
        End If


        ' EmailToDB chooses the postback path in Update_Click. True writes the message into the
        ' database as a call or task entry; False sends it by SMTP.
        blnUpdateCallAuditWithEmails = oPortalGlobalSettings.EmailToDB
        intNewCallTemplateID = oPortalGlobalSettings.NewCallTemplateID

        intSMTPPort = oPortalGlobalSettings.SMTPPort
        blnSMTPAuthentication = oPortalGlobalSettings.SMTPAuthentication
        blnSMTPSSL = oPortalGlobalSettings.SMTPSSL

        oUtils1.ConnectionString = strConnect

        ' First request only: prepare the form. Whatever is set here on server controls and hidden
        ' fields is what the postback sees.
        If Not (Page.IsPostBack) Then

            intRecordID = 0
            intRecordTypeID = 0
            ' A fresh GUID is created on each first request, so each opened form gets its own
            ' attachment folder and its own attachment rows.
            strUpdateGUID = oUtils1.GUIDGen()

            '// Calls
            If IsNumeric(Request.QueryString("recordid")) Then
                ' Missing or non-numeric query values leave the id and type at 0, which the Select
                ' below treats as a new call.
                intRecordID = CType(Request.QueryString("recordid"), Integer)
            End If

            If IsNumeric(Request.QueryString("recordtypeid")) Then
                intRecordTypeID = CType(Request.QueryString("recordtypeid"), Integer)
            End If

            ' Access gate for replies. If the record fails to load, or the client may not update
            ' it, DenyAccess transfers to denied.aspx and ends the request, so the form is never
            ' filled for that record.
            Select Case intRecordTypeID
                Case 1
                    oCallDetails.CallID = intRecordID
                    If oCallDetails.GetCallDetails Then
                        If Not oClientSecurityCheck.ClientCanUpdateCall(intRecordID, strPrimaryEmail, strAliasEmail, blnAllowSecondaryRequestor) Then
                            Call DenyAccess()
                        End If
                    Else
                        Call DenyAccess()
                    End If

                Case 2
                    '/// Load the Task details.
                    oTaskDetails.TaskID = intRecordID
                    If oTaskDetails.GetTaskDetails Then
                        If Not (oClientSecurityCheck.ClientCanUpdateTask(intRecordID, strPrimaryEmail, strAliasEmail)) Then
                            Call DenyAccess()
                        End If
                    Else
                        Call DenyAccess()
                    End If
                ' Any type other than 1 or 2, including the default 0, becomes a new call: record
                ' id 0 and type 1.
                Case Else
                    '// Default is new Call
                    intRecordID = 0
                    intRecordTypeID = 1
            End Select

            txtFrom.Text = strPrimaryEmail

            'Retrieve queue's details'
            Dim strClientQueueEmail As String() = GetClientQueueEmailAddressAndSubject()

            ' The lookup returns the To address at index 0 and the subject at index 1. When no
            ' contact row matched, the entries are Nothing, and VB string comparison treats
            ' Nothing as equal to "". In that case both fall back to the portal MailTo and
            ' MailSubject values.
            If strClientQueueEmail(0) <> "" Then
                txtTo.Text = strClientQueueEmail(0)
            Else
                txtTo.Text = strVersaSRSEmail
            End If
            If strClientQueueEmail(1) <> "" Then
                strSubject = strClientQueueEmail(1)
            Else
                strSubject = strVersaSRSSubject
            End If

            '/// Set the Send to, and subject
            Select Case intRecordTypeID
                ' For a reply, the subject becomes "RE: " plus the call problem or the task action
                ' title, replacing the queue subject. A new call keeps the queue or portal
                ' subject. The audit-history block below may replace the subject again.
                Case 1
                    If intRecordID <> 0 Then
                        strNewCallTitle = "Reply To An Existing " & oGlobalSettings.SysLabels.Item("SysLabel1")
                        strSubject = "RE: " & oCallDetails.Problem
                    Else
                        strNewCallTitle = "Log A New " & oGlobalSettings.SysLabels.Item("SysLabel1")
                    End If
                Case 2
                    strNewCallTitle = "Reply To An Existing " & oGlobalSettings.SysLabels.Item("SysLabel32")
                    strSubject = "RE: " & oTaskDetails.ActionTitle
            End Select

            ' From and To are fixed to the client's primary address and the queue address. The
            ' postback still reads both text boxes and passes them through CheckForScript.
            txtFrom.ReadOnly = True
            txtTo.ReadOnly = True

            strMessage = ""

            ' The configured new-call template only seeds the body of a brand-new call. An empty
            ' template description leaves the body blank, and a template that fails to load
            ' changes nothing.
            If intRecordID = 0 And intNewCallTemplateID <> 0 Then
                Dim oCallTemplateDetails As New CallTemplateDetails
                oCallTemplateDetails.ConnectionString = strConnect
                oCallTemplateDetails.TemplateID = intNewCallTemplateID
                If oCallTemplateDetails.GetCallTemplateDetails() Then
                    If oCallTemplateDetails.Description <> "" Then
                        strMessage = oCallTemplateDetails.Description
                    End If
                End If
                oCallTemplateDetails = Nothing
            End If

            '/// Load Audit History.
            If intRecordID <> 0 Then
                ' Replies quote an earlier message below the new text. blnCanLogon is reused here
                ' only as the success flag of loading that message.
                blnCanLogon = False
                Select Case intRecordTypeID
                    Case 1
                        Dim oCallActionDetails As New ActionDetails
                        oCallActionDetails.ConnectionString = strConnect
                        ' A numeric reqactioncount above 0 loads that specific action. Otherwise
                        ' Get_LastCorrespondence is asked for the latest one on the record.
                        If IsNumeric(Request.QueryString("reqactioncount")) Then
                            intReturnActionID = CInt(Request.QueryString("reqactioncount"))
                        End If
                        If intReturnActionID > 0 Then
                            blnCanLogon = oCallActionDetails.Get_ActionDetails(intReturnActionID)
                        Else
                            blnCanLogon = oCallActionDetails.Get_LastCorrespondence(intRecordID, 2)
                        End If

                        If blnCanLogon Then
                            ' The loaded action must belong to the call in the URL. An action id
                            ' from another call is ignored, and the body keeps what was set above.
                            If oCallActionDetails.CallID = intRecordID Then

                                If oCallActionDetails.Subject = "" Then
                                    strSubject = oCallDetails.Problem
                                Else
                                    strSubject = oCallActionDetails.Subject
                                End If
                                ' Removes the tag that Update_Click adds on send, then every "RE:
                                ' " and "FW: " (case-insensitive) before adding a single "RE: ".
                                ' Example: with call prefix "[#" and suffix "]", "RE: Printer down
                                ' [#12]" for call 12 becomes "Printer down", then "RE: Printer
                                ' down". Prefixes and tags therefore do not pile up across
                                ' replies.
                                strSubject = Replace(strSubject, " " & oGlobalSettings.CallTagPrefix & intRecordID.ToString() & oGlobalSettings.CallTagSuffix, "", 1, -1, vbTextCompare)
                                strSubject = Replace(strSubject, " " & oGlobalSettings.TaskTagPrefix & oCallActionDetails.LinkID.ToString() & oGlobalSettings.TaskTagSuffix, "", 1, -1, vbTextCompare)
                                strSubject = Replace(strSubject, "RE: ", "", 1, -1, vbTextCompare)
                                strSubject = Replace(strSubject, "FW: ", "", 1, -1, vbTextCompare)
                                strSubject = "RE: " & strSubject

                                '/// Set the email reply.
                                strMessage = "<p><font face=""Verdana"" size=""2""><br /><br /><hr />"
                                ' Builds a quoted header above the earlier body: two blank lines
                                ' and a rule, then From, Sent and To when the action had a
                                ' recipient, or Requestor and Date when it did not. Cc follows if
                                ' present, then the Subject, then the earlier message HTML.
                                If oCallActionDetails.MailTo.Trim() <> "" Then
                                    ' The date is written as full weekday name, day without a
                                    ' leading zero, full month name, four-digit year and 24-hour
                                    ' time, using the current culture's names.
                                    strMessage = strMessage & "<b>From:</b> " & oCallActionDetails.MailFrom & "<br />" & "<b>Sent:</b> " & oCallActionDetails.ActionDate.ToString("dddd, d MMMM yyyy HH:mm:ss") & "<br />" & "<b>To:</b> " & oCallActionDetails.MailTo & "<br />"
                                Else
                                    strMessage = strMessage & "<b>Requestor:</b> " & oCallActionDetails.MailFrom & "<br />" & "<b>Date:</b> " & oCallActionDetails.ActionDate.ToString("dddd, d MMMM yyyy HH:mm:ss") & "<br />"
                                End If
                                If oCallActionDetails.MailCc.Trim() <> "" Then
                                    strMessage = strMessage & "<b>Cc:</b> " & oCallActionDetails.MailCc & "<br />"
                                End If
                                strMessage = strMessage & "<b>Subject:</b> " & oCallActionDetails.Subject & "<br />" & "<br /></font></p>" & oCallActionDetails.Message
                            End If
                        End If
                        oCallActionDetails = Nothing

                    ' Same flow as the call branch, but for task actions. The loaded action must
                    ' belong to the task in the URL, and its subject is cleaned of both the parent
                    ' record's call tag and the task's own tag.
                    Case 2
                        Dim oTaskActionDetails As New TaskActionDetails
                        oTaskActionDetails.ConnectionString = strConnect
                        If IsNumeric(Request.QueryString("reqactioncount")) Then
                            intReturnActionID = CInt(Request.QueryString("reqactioncount"))
                        End If
                        If intReturnActionID > 0 Then
                            blnCanLogon = oTaskActionDetails.Get_ActionDetails(intReturnActionID)
                        Else
                            blnCanLogon = oTaskActionDetails.Get_LastCorrespondence(intRecordID, 2)
                        End If

                        If blnCanLogon = True Then
                            ' The action's TaskID must match the task in the URL; otherwise
                            ' nothing is quoted.
                            If intRecordID = oTaskActionDetails.TaskID Then
                                strMessage = oTaskActionDetails.Message

                                ' Cleans the action's Subject property in place, so the quoted
                                ' header below shows the cleaned subject rather than the stored
                                ' one.
                                oTaskActionDetails.Subject = Replace(oTaskActionDetails.Subject, " " & oGlobalSettings.CallTagPrefix & oTaskActionDetails.RecordID.ToString() & oGlobalSettings.CallTagSuffix, "", 1, -1, vbTextCompare)
                                oTaskActionDetails.Subject = Replace(oTaskActionDetails.Subject, " " & oGlobalSettings.TaskTagPrefix & oTaskActionDetails.TaskID.ToString() & oGlobalSettings.TaskTagSuffix, "", 1, -1, vbTextCompare)
                                oTaskActionDetails.Subject = Replace(oTaskActionDetails.Subject, "RE: ", "", 1, -1, vbTextCompare)
                                oTaskActionDetails.Subject = Replace(oTaskActionDetails.Subject, "FW: ", "", 1, -1, vbTextCompare)
                                strSubject = "RE: " & oTaskActionDetails.Subject

                                '/// Set the email reply.
                                strMessage = "<p><font face=""Verdana"" size=""2""><br /><br /><hr />"
                                If oTaskActionDetails.MailTo.Trim() <> "" Then
                                    strMessage = strMessage & "<b>From:</b> " & oTaskActionDetails.MailFrom & "<br />" & "<b>Sent:</b> " & oTaskActionDetails.ActionDate.ToString("dddd, d MMMM yyyy HH:mm:ss") & "<br />" & "<b>To:</b> " & oTaskActionDetails.MailTo & "<br />"
                                Else
                                    ' Unlike the call branch, the task branch omits the Requestor
                                    ' line when the sender is blank, but it always writes the Date
                                    ' line.
                                    If oTaskActionDetails.MailFrom.Trim() <> "" Then
                                        strMessage = strMessage & "<b>Requestor:</b> " & oTaskActionDetails.MailFrom & "<br />"
                                    End If
                                    strMessage = strMessage & "<b>Date:</b> " & oTaskActionDetails.ActionDate.ToString("dddd, d MMMM yyyy HH:mm:ss") & "<br />"
                                End If
                                If oTaskActionDetails.MailCc.Trim() <> "" Then
                                    strMessage = strMessage & "<b>Cc:</b> " & oTaskActionDetails.MailCc & "<br />"
                                End If
                                strMessage = strMessage & "<b>Subject:</b> " & oTaskActionDetails.Subject & "<br />" & "<br /></font></p>" & oTaskActionDetails.Message
                            End If
                        End If
                        oTaskActionDetails = Nothing
                End Select
            End If

            '/// Load the Template details.
            If IsNumeric(Request.QueryString("templateid")) Then
                ' An update template named by templateid replaces both the body and the subject
                ' built above, including any quoted history. calltemplateid is copied into the
                ' hidden field for the postback only when a nonzero template id is given.
                intTemplateID = CInt(Request.QueryString("templateid"))
                If intTemplateID <> 0 Then
                    Dim oCallUpdateTemplateDetails = New CallUpdateTemplateDetails
                    oCallUpdateTemplateDetails.ConnectionString = strConnect
                    oCallUpdateTemplateDetails.TemplateID = intTemplateID
                    If oCallUpdateTemplateDetails.GetCallUpdateTemplateDetails Then
                        strMessage = oCallUpdateTemplateDetails.Body
                        strSubject = oCallUpdateTemplateDetails.Subject
                    End If
                    oCallUpdateTemplateDetails = Nothing

                    '/// Set the Call Template ID.
                    If IsNumeric(Request.QueryString("calltemplateid")) Then
                        intNewCallTemplateID = CInt(Request.QueryString("calltemplateid"))
                        hdnCallTemplateID.Value = intNewCallTemplateID
                    End If
                End If
            End If


            '/// Set the asset id.
            blnCanLogon = False
            ' The asset id from the URL is kept only when the asset loads and ClientOwnsAsset
            ' confirms it belongs to this client. In every other case, including a missing or
            ' non-positive id, it becomes -1, which Log_NewCall reads as no asset.
            If IsNumeric(Request.QueryString("assetid")) Then
                intAssetID = CInt(Request.QueryString("assetid"))
                If intAssetID > 0 Then
                    Dim oAssetDetails As New VersaAssetDetails
                    oAssetDetails.ConnectionString = strConnect
                    oAssetDetails.AssetID = intAssetID
                    If oAssetDetails.GetAssetDetails Then
                        blnCanLogon = ClientOwnsAsset(oAssetDetails)
                    End If
                    oAssetDetails = Nothing
                End If
            End If
            If Not (blnCanLogon) Then intAssetID = -1

            hdnAssetID.Value = intAssetID

            '/// Bind the Literal Title.
            Literaltitle.Text = strNewCallTitle
            Literaltitle.DataBind()

            txtSubject.Text = strSubject
            txtSubject.DataBind()

            'Wire up event handler and append attributes  '
            txtTo.Attributes.Add("onblur", "cmdCheckEmail(this);")

            ' Body, record id, record type and GUID go into hidden fields so the postback can
            ' rebuild its state. DataBind on these controls evaluates any binding expressions
            ' attached to them in the markup.
            txtHTMLDocument.Value = strMessage
            txtHTMLDocument.DataBind()

            'Set the recordid
            hdnRecordID.Value = intRecordID.ToString()
            hdnRecordID.DataBind()

            'Set the recordtypeid
            hdnRecordTypeID.Value = intRecordTypeID.ToString()
            hdnRecordTypeID.DataBind()

            updateguid.Value = strUpdateGUID
            updateguid.DataBind()

        Else
            ' Postback path: Update_Click runs only when the decoded authtoken field equals the
            ' session AuthToken, compared without regard to case. A mismatch skips the update
            ' without any message.
            Dim hashedString As String = String.Empty
            strGeoLocation = hdnGeoLocation.Value
            hashedString = authtoken.Value
            hashedString = oUtils1.SimpleEncryptDecrypt(hashedString, 28, 2)
            '/// POSTBACK:  Do the update.
            If (String.Compare(oClientDetails.AuthToken, hashedString, True) = 0) Then
                Update_Click(blnUpdateCallAuditWithEmails)
            End If
            ' Update_Click ends with Response.Redirect, which ends the response, so this reset is
            ' reached only when the token did not match.
            hdnCallTemplateID.Value = ""
        End If

    End Sub

#Region "Update Button"

    ''' <summary>
    ''' Handles the postback after the token check. It rebuilds the record id, type and GUID from
    ''' hidden fields, cleans the subject and body, and tags the subject of an existing record. It
    ''' then either logs to the database (blnEmailToDB True) or re-checks permission and sends by
    ''' SMTP, and finally redirects to close.aspx. A DenyAccess call on any path ends the request
    ''' before the redirect.
    ''' </summary>
    Sub Update_Click(ByVal blnEmailToDB As Boolean)

        Dim blnCanUpdate As Boolean = False
        Dim strMailSubject As String = String.Empty
        Dim strMailBody As String = String.Empty

        intRecordID = 0
        ' Hidden-field values come back from the browser, so each is parsed only when numeric.
        ' Otherwise the record id stays 0 and the type stays 1, meaning a new call.
        If IsNumeric(hdnRecordID.Value) Then intRecordID = CInt(hdnRecordID.Value)
        intRecordTypeID = 1
        If IsNumeric(hdnRecordTypeID.Value) Then intRecordTypeID = CInt(hdnRecordTypeID.Value)
        strUpdateGUID = updateguid.Value
        ' Subject and body both go through SystemWebTools.CheckForScript before they are mailed or
        ' stored.
        strMailSubject = SystemWebTools.CheckForScript(txtSubject.Text)
        strMailBody = SystemWebTools.CheckForScript(txtHTMLDocument.Value)
        Select Case intRecordTypeID
            Case 1
                ' Appends the record tag to an existing record's subject. For call 12 with prefix
                ' "[#" and suffix "]", "Printer down" becomes "Printer down [#12]". New calls
                ' (record 0) get no tag here. Page_Load strips this same pattern when quoting.
                If intRecordID <> 0 Then strMailSubject = strMailSubject & " " & oGlobalSettings.CallTagPrefix & intRecordID.ToString() & oGlobalSettings.CallTagSuffix
            Case 2
                If intRecordID <> 0 Then strMailSubject = strMailSubject & " " & oGlobalSettings.TaskTagPrefix & intRecordID.ToString() & oGlobalSettings.TaskTagSuffix
        End Select

        '/// Log the email to the database.
        If blnEmailToDB Then
            Select Case intRecordTypeID
                Case 1
                    If intRecordID = 0 Then
                        '/// Log new call.
                        If IsNumeric(hdnCallTemplateID.Value) Then
                            ' The template id comes from the hidden field filled on the first
                            ' request; an empty or non-numeric value means no template.
                            intNewCallTemplateID = CInt(hdnCallTemplateID.Value)
                        Else
                            intNewCallTemplateID = 0
                        End If
                        ' First and last names, Cc and Bcc are passed empty. The contact lookup
                        ' settings come from the global settings, and the custom-routing switch
                        ' comes from the portal settings.
                        DBLogNewCall(SystemWebTools.CheckForScript(txtFrom.Text), "", "", SystemWebTools.CheckForScript(txtTo.Text), "", "", strMailSubject, strMailBody, oGlobalSettings.ContactLookup, oGlobalSettings.ContactLookupDSN, oGlobalSettings.ContactLookupQuery, oGlobalSettings.DomainLookupQuery, oPortalGlobalSettings.ApplyCustomRoutingRules, intNewCallTemplateID)
                    Else
                        '/// Update Existing call.

                        '/// Load the call details.
                        oCallDetails.CallID = intRecordID
                        ' This load is required, because DBUpdateCall reads the status, due date,
                        ' queue and priority from oCallDetails without reloading it. If the call
                        ' cannot be loaded, nothing is written and the page still redirects.
                        If oCallDetails.GetCallDetails Then
                            blnCanUpdate = oClientSecurityCheck.ClientCanUpdateCall(intRecordID, strPrimaryEmail, strAliasEmail, blnAllowSecondaryRequestor)

                            If Not (blnCanUpdate) Then
                                DenyAccess()
                                Exit Select
                            End If
                            DBUpdateCall(SystemWebTools.CheckForScript(txtFrom.Text), SystemWebTools.CheckForScript(txtTo.Text), "", "", strMailSubject, strMailBody)
                        End If
                    End If
                Case 2
                    If intRecordID <> 0 Then
                        blnCanUpdate = oClientSecurityCheck.ClientCanUpdateTask(intRecordID, strPrimaryEmail, strAliasEmail)
                        If blnCanUpdate Then
                            DBUpdateTask(SystemWebTools.CheckForScript(txtFrom.Text), SystemWebTools.CheckForScript(txtTo.Text), "", "", strMailSubject, strMailBody)
                        Else
                            DenyAccess()
                        End If
                    End If
            End Select
        Else
            '/// Do not log the email to the databse.

            '/// Run check.
            If intRecordTypeID = 1 And intRecordID = 0 Then
                ' Without database logging, a new call (type 1, record 0) needs no record
                ' permission. An existing call or task must pass the same check used on the first
                ' request. Types other than 1 and 2 leave blnCanUpdate False, so no mail is sent.
                blnCanUpdate = True
            Else
                Select Case intRecordTypeID
                    Case 1
                        blnCanUpdate = oClientSecurityCheck.ClientCanUpdateCall(intRecordID, strPrimaryEmail, strAliasEmail, blnAllowSecondaryRequestor)
                    Case 2
                        blnCanUpdate = oClientSecurityCheck.ClientCanUpdateTask(intRecordID, strPrimaryEmail, strAliasEmail)
                End Select
            End If

            '///  Email the message.
            If blnCanUpdate Then
                Dim objMailMsg As New MailMessage
                ' The client's primary address is used as From, Sender and Reply-To. The
                ' MailAddress constructor throws if that address is empty or malformed.
                Dim objMailAddress As New MailAddress(strPrimaryEmail)
                objMailMsg.From = objMailAddress
                objMailMsg.Sender = objMailAddress

                objMailMsg.ReplyToList.Add(objMailAddress)
                ' The text of txtTo becomes the recipient list. MailAddressCollection.Add accepts
                ' several comma-separated addresses in one string.
                objMailMsg.To.Add(SystemWebTools.CheckForScript(txtTo.Text))

                objMailMsg.Subject = strMailSubject
                objMailMsg.IsBodyHtml = True
                objMailMsg.Body = strMailBody

                '/// Get the attachments.
                Dim strAttachPath As String = String.Empty
                ' Makes sure the upload root ends in a backslash. An empty root is left empty,
                ' which gives a path relative to the process's current directory.
                If Len(strUploadPath) <> 0 Then
                    'check if the last chars in the file path are backslashes.
                    If Mid(strUploadPath, Len(strUploadPath), 1) <> "\" Then
                        strUploadPath = strUploadPath + "\"
                    End If
                End If
                ' Example: root "D:\Uploads" (normalized to "D:\Uploads\"), GUID "abc" and record
                ' 12 give "D:\Uploads\abc_12\". For a new call the record part is 0.
                strAttachPath = strUploadPath & strUpdateGUID & "_" & intRecordID.ToString & "\"
                Dim oClientMailTools As New ClientMailTools
                ' Attachments are added only when the GUID from the hidden field is a single
                ' folder name. A value containing path separators or other invalid file-name
                ' characters, or Nothing, skips the attachments.
                If IsSingleFolderName(strUpdateGUID) Then
                    oClientMailTools.AddAttachmentsToMailMessage(strAttachPath, objMailMsg)
                End If

                ' The SMTP client is configured entirely from portal settings read in Page_Load:
                ' host, port, timeout in milliseconds, optional credentials and SSL. Delivery is
                ' always over the network.
                Dim MailClient As New SmtpClient
                MailClient.Host = strMailServer
                MailClient.Port = intSMTPPort
                MailClient.Timeout = intSMTPTimeout
                If blnSMTPAuthentication Then
                    Dim SMTPUserInfo As New System.Net.NetworkCredential(strSMTPAccount, strSMTPPassword)
                    MailClient.Credentials = SMTPUserInfo
                End If
                If blnSMTPSSL Then
                    MailClient.EnableSsl = True
                Else
                    MailClient.EnableSsl = False
                End If
                MailClient.DeliveryMethod = SmtpDeliveryMethod.Network
                ' Send has no local handler, so an SMTP exception propagates out of Update_Click
                ' before the redirect below runs.
                MailClient.Send(objMailMsg)
                MailClient = Nothing
                objMailAddress = Nothing
                objMailMsg = Nothing
            End If
        End If

        ' Reached after either branch, unless DenyAccess already transferred the request.
        ' Response.Redirect ends the response.
        Response.Redirect("close.aspx")
    End Sub
#End Region


#Region "Get the Client Queue Email Address And Subject Line"

    ''' <summary>
    ''' Get the Client Queue Email Address And Subject Line
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClientQueueEmailAddressAndSubject() As String()
        ' An upper bound of 1 gives two slots: index 0 for the support email and index 1 for the
        ' support subject. Both start as Nothing and stay that way when no contact row matches.
        Dim strClientQueueEmail(1) As String
        Dim strClientUserName As String = oClientDetails.Username
        ' This query runs against the client-validation database named in the portal settings, not
        ' strConnect. The username is passed as a parameter, and contacts that are disabled or
        ' marked for deletion are skipped (a NULL flag counts as not set).
        Dim strClientValidationConnectionString = oPortalGlobalSettings.ClientValidationConnectionString

        Dim strIDTitle As String = "SELECT dbo.tbl_VCRMContact.ContactID, dbo.tbl_VCRMContact.SupportEmail, dbo.tbl_VCRMContact.SupportSubject FROM dbo.tbl_VCRMContact WHERE (dbo.tbl_VCRMContact.Username = @Username)  AND (dbo.tbl_VCRMContact.ToBeDeleted = 0 OR dbo.tbl_VCRMContact.ToBeDeleted IS NULL) AND (dbo.tbl_VCRMContact.IsDisabled = 0 OR dbo.tbl_VCRMContact.IsDisabled IS NULL)"

        Dim db As Database = New SqlDatabase(strClientValidationConnectionString)
        Dim oRst As SqlDataReader
        Dim intRecCount As Integer = 0
        Dim oCommand As DbCommand = db.GetSqlStringCommand(strIDTitle)
        db.AddInParameter(oCommand, "@Username", DbType.String, strClientUserName)
        oRst = db.ExecuteReader(oCommand)
        ' At most two rows are read: the loop stops after the second one, so a count of 2 signals
        ' an ambiguous username.
        Do While oRst.Read()
            Dim ClientID As Guid
            If Not IsDBNull(oRst.Item("ContactID")) Then
                ClientID = oRst.Item("ContactID")
            End If
            If Not IsDBNull(oRst.Item("SupportEmail")) Then
                strClientQueueEmail(0) = oRst.Item("SupportEmail")
            Else
                strClientQueueEmail(0) = ""
            End If
            If Not IsDBNull(oRst.Item("SupportSubject")) Then
                strClientQueueEmail(1) = oRst.Item("SupportSubject")
            Else
                strClientQueueEmail(1) = ""
            End If

            intRecCount += 1
            If intRecCount > 1 Then
                Exit Do
            End If
        Loop
        oRst.Close()
        oRst = Nothing

        ' More than one matching contact ends the request through DenyAccess, so the values read
        ' from the second row are never used.
        If intRecCount > 1 Then
            'if they find more than one record on the initial ClientID lookup then throw an alert '
            Call DenyAccess()
        End If

        GetClientQueueEmailAddressAndSubject = strClientQueueEmail
    End Function

#End Region

    'Last Updated 14.04.2010'
    'added in geolocations '
    'added in asset support'
    Public Function DBLogNewCall(ByVal MailFrom As String, ByVal MailFromFirstName As String, ByVal MailFromLastName As String, ByVal MailTo As String, ByVal MailCc As String, ByVal MailBcc As String, ByVal MailSubject As String, ByVal MailBody As String, ByVal blnContactLookup As Boolean, ByVal strContactLookupDSN As String, ByVal strContactLookupQuery As String, ByVal strDomainLookupQuery As String, ByVal blnApplyCustomRoutingRules As Boolean, ByVal intNewCallTemplateID As Integer) As Boolean

        ' Creates a new call from the submitted email. A queue row is chosen by address match,
        ' then a custom routing rule, then a new-call template, with the master-queue row as the
        ' last fallback. The call is logged only if that queue is active, and the due date is
        ' computed before Log_NewCall runs. Afterwards an open-confirmation audit entry is
        ' written, plus a routing audit entry when a rule applied. The result is always True.
        Dim blnAutoCreateCallHitFound As Boolean = False
        Dim blnOpenNotificationOnLog As Boolean = False
        Dim blnDoLog As Boolean = False
        Dim blnAutoRedirectCall As Boolean = False
        Dim intTimeShift As Integer = 0
        Dim intElapsedTime As Integer = 0
        Dim intPreviousCallID As Integer = 0
        Dim intCallTypeID As Integer = 0
        Dim intQueueID As Integer = 0
        Dim intMasterQueueID As Integer = 0
        Dim intReceivedByID As Integer = 0
        Dim intLogQueueNo As Integer = 0
        Dim intMasterQueueNo As Integer = 0
        Dim intQueueType As Integer = 0
        Dim intQueueNo As Integer = 0
        Dim intPriorityID As Integer = 0
        Dim intQueueCount As Integer = 0
        Dim strCheckQueueEmail As String = String.Empty
        Dim intKey1 As Integer = 0
        Dim intKey2 As Integer = 0
        Dim intKey3 As Integer = 0
        Dim intSkillGroupID As Integer = 0
        Dim intUserID As Integer = 0

        Dim datDueDate As Date

        Dim strMailFrom As String = MailFrom
        Dim strMailTo As String = MailTo
        Dim strMailCc As String = MailCc
        Dim strMailBcc As String = MailBcc
        Dim strMailFromFN As String = MailFromFirstName
        Dim strMailFromLN As String = MailFromLastName
        Dim strMailSubject As String = MailSubject
        Dim strMailBody As String = MailBody
        Dim strNote As String = String.Empty
        Dim strCallType As String = String.Empty
        Dim strQueue As String = String.Empty
        Dim strSkillGroup As String = String.Empty
        Dim datDateEntered As Date
        Dim intSysRoutingRuleID As Integer = 0
        Dim intActionID As Integer = 0
        Dim intOpenNotification As Integer = 0
        Dim intI As Integer = 0

        Dim dsCallStatus As New DataSet
        Dim dsCallType As New DataSet
        Dim dsRoutingRules As New DataSet
        Dim dsQueueDetails As New DataSet
        Dim objSysTools As New SystemTools
        Dim objCallActionDetails As New ActionDetails
        Dim objMailUtil As New MailUtil
        Dim strCustomRoutingRule As String = String.Empty
        Dim blnCustomRoutingRuleApplied As Boolean = False
        Dim blnTemplateApplied As Boolean = False

        objCallActionDetails.ConnectionString = strConnect
        objMailUtil.ConnectionString = strConnect
        objSysTools.ConnectionString = strConnect

        '/// Get the queue details.
        dsQueueDetails.Clear()
        ' The queue and call-type tables are loaded once and reused. In this method, queue
        ' "numbers" such as intQueueNo, intMasterQueueNo and intLogQueueNo are row indices into
        ' this table, which is ordered by QueueID; -1 means none.
        dsQueueDetails = Get_SystemQueues()

        '/// Get the call types.
        dsCallType.Clear()
        dsCallType = Get_CallType()

        '/// Open at the start.
        blnDoLog = False

        '/// Gen CallID.
        intRecordID = objSysTools.Get_NewCall(oGlobalSettings.UseMasterCounters)
        '/// Default to a call.
        intRecordTypeID = 1

        '/// Create the call details object.
        Dim oNewCallDetails As New CallDetails

        '/// Get the master queue details.
        intMasterQueueNo = -1
        ' Records the row index whose QueueID equals the current value of intMasterQueueID,
        ' intReceivedByID and intQueueID respectively. A later matching row overwrites an earlier
        ' one, and rows with a NULL QueueID are skipped.
        For intI = 0 To (dsQueueDetails.Tables(0).Rows.Count - 1)
            If Not (IsDBNull(dsQueueDetails.Tables(0).Rows(intI).Item("QueueID"))) Then
                If (dsQueueDetails.Tables(0).Rows(intI).Item("QueueID") = intMasterQueueID) Then
                    intMasterQueueNo = intI
                End If
                If (dsQueueDetails.Tables(0).Rows(intI).Item("QueueID") = intReceivedByID) Then
                    intLogQueueNo = intI
                End If
                If (dsQueueDetails.Tables(0).Rows(intI).Item("QueueID") = intQueueID) Then
                    intQueueCount = intI
                End If
            End If
        Next

        '/// Get the queue ID from the 'ReceivedBy' address.
        intQueueNo = -1
        strCheckQueueEmail = MailTo
        ' Finds the first queue whose primary address equals the To address, ignoring case and any
        ' display name. If two or more queues share that address, the match is dropped, so an
        ' ambiguous address never picks a queue.
        intQueueNo = Get_QueueIDByAddress(dsQueueDetails, strCheckQueueEmail)
        If (intQueueNo <> -1) Then
            If (Get_CountQueueIDByAddress(dsQueueDetails, strCheckQueueEmail) > 1) Then
                intQueueNo = -1
            End If
        End If
        If (intQueueType = 1) Then
            '/// Is master queue.
            intQueueNo = -1
        End If

        '/// Check for call redirecton.
        If (blnAutoRedirectCall And Not (intLogQueueNo = -1)) Then
            '/// Redirect the call.
            intQueueNo = intLogQueueNo
            intPreviousCallID = intRecordID
            strMailSubject = "Redirect Call"
        End If

        ' When intQueueID matched a row after the first one above and no redirect applies, that
        ' row replaces the address match.
        If ((intQueueType <> 1) And Not (blnAutoRedirectCall) AndAlso intQueueID <> 0 AndAlso intQueueCount > 0) Then
            '/// If multiple queue-ids, then use the one associated with the mailto address.
            intQueueNo = intQueueCount
        End If

        '/// Apply Custom Routing Rules.
        If blnApplyCustomRoutingRules Then
            Dim objPortalRouting = New PortalRouting
            objPortalRouting.ConnectionString = strConnect
            blnCustomRoutingRuleApplied = False
            ' ApplyCustomRoutingRules may fill oNewCallDetails, the rule name and the hit flag
            ' through its arguments. A True result counts as applied only when its QueueID exists
            ' in the queue table; that row then replaces any earlier choice.
            If objPortalRouting.ApplyCustomRoutingRules(strMailFrom, strMailTo, strMailSubject, strCustomRoutingRule, oNewCallDetails, blnAutoCreateCallHitFound) Then
                For intI = 0 To (dsQueueDetails.Tables(0).Rows.Count - 1)
                    If Not (IsDBNull(dsQueueDetails.Tables(0).Rows(intI).Item("QueueID"))) Then
                        If (CInt(dsQueueDetails.Tables(0).Rows(intI).Item("QueueID")) = oNewCallDetails.QueueID) Then
                            blnCustomRoutingRuleApplied = True
                            intQueueNo = intI
                            Exit For
                        End If
                    End If
                Next
            End If
            objPortalRouting = Nothing
        Else
            '/// No Custom Routing Rules.
            blnCustomRoutingRuleApplied = False
        End If

        '/// Check for New Call Template.
        If (intNewCallTemplateID <> 0 And Not blnCustomRoutingRuleApplied) Then
            ' A new-call template applies only when no custom rule applied. It copies
            ' classification, assignment and secondary-requestor fields into oNewCallDetails. It
            ' moves intQueueNo to the template's queue row only if that row exists; otherwise the
            ' earlier choice stays.
            Dim oCallTemplateDetails As New CallTemplateDetails

            oCallTemplateDetails.TemplateID = intNewCallTemplateID
            oCallTemplateDetails.ConnectionString = strConnect
            If oCallTemplateDetails.GetCallTemplateDetails Then
                blnTemplateApplied = True
                ' A template problem of exactly "[IGNORE]" keeps the submitted subject. The
                ' description is skipped when "[IGNORE]" appears anywhere in it, compared
                ' case-insensitively.
                If oCallTemplateDetails.Problem <> "[IGNORE]" Then strMailSubject = oCallTemplateDetails.Problem
                If InStr(oCallTemplateDetails.Description, "[IGNORE]", vbTextCompare) = 0 Then strMailBody = oCallTemplateDetails.Description
                oNewCallDetails.CallTypeID = oCallTemplateDetails.CallTypeID
                oNewCallDetails.ReceivedByID = oCallTemplateDetails.ReceivedByID
                oNewCallDetails.QueueID = oCallTemplateDetails.QueueID
                oNewCallDetails.SkillGroupID = oCallTemplateDetails.SkillGroupID
                oNewCallDetails.UserID = oCallTemplateDetails.UserID
                oNewCallDetails.UrgencyID = oCallTemplateDetails.UrgencyID
                oNewCallDetails.RiskID = oCallTemplateDetails.RiskID
                oNewCallDetails.PriorityID = oCallTemplateDetails.PriorityID
                oNewCallDetails.Key1 = oCallTemplateDetails.Key1
                oNewCallDetails.Key2 = oCallTemplateDetails.Key2
                oNewCallDetails.Key3 = oCallTemplateDetails.Key3
                oNewCallDetails.ProductTypeID = oCallTemplateDetails.ProductTypeID
                oNewCallDetails.ProductID = oCallTemplateDetails.ProductID
                oNewCallDetails.ImpactID = oCallTemplateDetails.ImpactID
                oNewCallDetails.ServiceAreaID = oCallTemplateDetails.ServiceAreaID
                oNewCallDetails.SymptomCodeID = oCallTemplateDetails.SymptomCodeID
                oNewCallDetails.CauseCodeID = oCallTemplateDetails.CauseCodeID
                oNewCallDetails.ReqCompanyID = oCallTemplateDetails.ReqCompanyID
                oNewCallDetails.ReqCompanyIDGUID = oCallTemplateDetails.ReqCompanyIDGUID
                oNewCallDetails.ReqContactID = oCallTemplateDetails.ReqContactID
                oNewCallDetails.ReqContactIDGUID = oCallTemplateDetails.ReqContactIDGUID
                oNewCallDetails.ReqCompanyName = oCallTemplateDetails.ReqCompanyName
                oNewCallDetails.ReqJobTitle = oCallTemplateDetails.ReqJobTitle
                oNewCallDetails.ReqFirstName = oCallTemplateDetails.ReqFirstName
                oNewCallDetails.ReqLastName = oCallTemplateDetails.ReqLastName
                oNewCallDetails.ReqEmail = oCallTemplateDetails.ReqEmail
                oNewCallDetails.ReqPhone = oCallTemplateDetails.ReqPhone
                oNewCallDetails.ReqDivision = oCallTemplateDetails.ReqDivision
                oNewCallDetails.ReqDepartment = oCallTemplateDetails.ReqDepartment
                oNewCallDetails.ReqLocation = oCallTemplateDetails.ReqLocation
                oNewCallDetails.ReqComputer = oCallTemplateDetails.ReqComputer
                oNewCallDetails.ReqUsername = oCallTemplateDetails.ReqUsername

                '/// Get the queue details.
                For intI = 0 To (dsQueueDetails.Tables(0).Rows.Count - 1)
                    If Not (IsDBNull(dsQueueDetails.Tables(0).Rows(intI).Item("QueueID"))) Then
                        If (CInt(dsQueueDetails.Tables(0).Rows(intI).Item("QueueID")) = oNewCallDetails.QueueID) Then
                            intQueueNo = intI
                            Exit For
                        End If
                    End If
                Next
            End If
            oCallTemplateDetails = Nothing
        End If

        '/// Set the values.
        If (intQueueNo = -1) Then
            ' No queue was chosen, so fall back to the master-queue row, but only when it exists
            ' and its QueueStatus is True. If neither holds, blnDoLog stays False and no call is
            ' created or audited.
            If (intMasterQueueNo <> -1 AndAlso dsQueueDetails.Tables(0).Rows(intMasterQueueNo).Item("QueueStatus") = True) Then
                '/// Use master queue.
                intQueueNo = intMasterQueueNo
                blnDoLog = True
            End If
        Else
            ' A chosen queue is logged only when its QueueStatus is True; an inactive queue means
            ' the email produces no call.
            If (dsQueueDetails.Tables(0).Rows(intQueueNo).Item("QueueStatus") = True) Then
                blnDoLog = True
            End If
        End If

        blnOpenNotificationOnLog = False
        ' The queue row's OpenConfirmationOnAutoLog flag decides whether an open notification is
        ' requested, and a NULL flag leaves it False. A routing-rule hit overrides this below.
        If intQueueNo <> -1 AndAlso Not (IsDBNull(dsQueueDetails.Tables(0).Rows(intQueueNo).Item("OpenConfirmationOnAutoLog"))) Then
            blnOpenNotificationOnLog = dsQueueDetails.Tables(0).Rows(intQueueNo).Item("OpenConfirmationOnAutoLog")
        End If

        If (blnDoLog = True) Then
            intKey1 = 0
            intKey2 = 0
            intKey3 = 0
            intCallTypeID = 0
            '/// Set the default received by.
            intReceivedByID = 2

            ' When a rule or template applied, every routing and priority value comes from
            ' oNewCallDetails. Otherwise the group and user come from the queue row's defaults
            ' (NULL becomes 0), the queue and priority come from the row itself, received-by stays
            ' 2 and the call type stays 0.
            If (blnCustomRoutingRuleApplied) Or (blnTemplateApplied) Then
                intCallTypeID = oNewCallDetails.CallTypeID
                intReceivedByID = oNewCallDetails.ReceivedByID
                intQueueID = oNewCallDetails.QueueID
                intSkillGroupID = oNewCallDetails.SkillGroupID
                intUserID = oNewCallDetails.UserID
                intPriorityID = oNewCallDetails.PriorityID
                intKey1 = oNewCallDetails.Key1
                intKey2 = oNewCallDetails.Key2
                intKey3 = oNewCallDetails.Key3
                ' For a routing-rule hit, the open notification follows the rule's hit flag
                ' instead of the queue setting.
                If blnCustomRoutingRuleApplied Then blnOpenNotificationOnLog = blnAutoCreateCallHitFound
            Else
                If Not (IsDBNull(dsQueueDetails.Tables(0).Rows(intQueueNo).Item("DefaultGroupID"))) Then
                    intSkillGroupID = dsQueueDetails.Tables(0).Rows(intQueueNo).Item("DefaultGroupID")
                Else
                    intSkillGroupID = 0
                End If
                If Not (IsDBNull(dsQueueDetails.Tables(0).Rows(intQueueNo).Item("DefaultUserID"))) Then
                    intUserID = dsQueueDetails.Tables(0).Rows(intQueueNo).Item("DefaultUserID")
                Else
                    intUserID = 0
                End If
            End If

            If (Not blnTemplateApplied) And (Not blnCustomRoutingRuleApplied) Then
                intQueueID = dsQueueDetails.Tables(0).Rows(intQueueNo).Item("QueueID")
                intPriorityID = dsQueueDetails.Tables(0).Rows(intQueueNo).Item("PriorityStart")
            End If
            ' A priority of 0, for example from a template without one, falls back to the row's
            ' PriorityStart.
            If intPriorityID = 0 Then intPriorityID = dsQueueDetails.Tables(0).Rows(intQueueNo).Item("PriorityStart")
            If Not (IsDBNull(dsQueueDetails.Tables(0).Rows(intQueueNo).Item("TimeShift"))) Then
                intTimeShift = dsQueueDetails.Tables(0).Rows(intQueueNo).Item("TimeShift")
            Else
                intTimeShift = 0
            End If

            ' The due date is computed from the queue's working hours and the priority, starting
            ' now. The row's TimeShift (NULL means 0) only moves Get_DueDate's fallback result.
            datDueDate = Get_DueDate(intQueueID, intPriorityID, intTimeShift, Now())
            ' The first name is capped at 100 characters; Update_Click passes an empty one.
            If (Len(strMailFromFN) > 100) Then
                strMailFromFN = Mid(strMailFromFN, 1, 100)
            End If

            ' blnLogByObject is passed as False, so Log_NewCall builds the call from these
            ' arguments plus whatever the rule or template put into oNewCallDetails.
            Call Log_NewCall(intRecordID, _
                                intPreviousCallID, _
                                intSiteID, _
                                intQueueID, _
                                intSkillGroupID, _
                                intUserID, _
                                intKey1, _
                                intKey2, _
                                intKey3, _
                                intCallTypeID, _
                                intPriorityID, _
                                datDueDate, _
                                strMailFrom, _
                                strMailTo, _
                                strMailCc, _
                                strMailBcc, _
                                strMailSubject, _
                                strMailBody, _
                                strMailFromFN, _
                                strMailFromLN, _
                                blnOpenNotificationOnLog, _
                                intReceivedByID, _
                                False, _
                                blnContactLookup, _
                                strContactLookupDSN, _
                                strContactLookupQuery, _
                                strDomainLookupQuery, _
                                dsCallType, _
                                dsQueueDetails, _
                                oNewCallDetails)

        End If

        ' Post-log step for a chosen, active queue: build the open-confirmation subject and body
        ' from the queue settings, expand them through MailUtil, and write them to the audit log.
        If (blnDoLog = True And intQueueNo <> -1) Then

            Dim oQueueDetails As New QueueDetails
            Dim strSenderEmail As String = String.Empty
            Dim strMailAction As String = String.Empty
            Dim strMailHistory As String = String.Empty

            oQueueDetails.ConnectionString = strConnect
            oQueueDetails.QueueID = intQueueID
            oQueueDetails.GetQueueDetails()
            If Not IsDBNull(dsQueueDetails.Tables(0).Rows(intQueueNo).Item("PrimaryAddress")) Then
                strSenderEmail = dsQueueDetails.Tables(0).Rows(intQueueNo).Item("PrimaryAddress")
            End If
            ' A queue with an OpenSubject gets that subject plus the call tag. For call 57 with
            ' prefix "[#" and suffix "]", this gives "<OpenSubject> [#57]". Otherwise the subject
            ' is empty.
            If (oQueueDetails.OpenSubject <> "") Then
                strMailSubject = oQueueDetails.OpenSubject & " " & oGlobalSettings.CallTagPrefix & intRecordID.ToString() & oGlobalSettings.CallTagSuffix
            Else
                strMailSubject = ""
            End If
            strMailBody = oQueueDetails.OpenMessage
            oQueueDetails = Nothing
            ' ParseMailText is applied only after GetCallDetails has loaded the new call, and it
            ' uses the portal region.
            If (objMailUtil.GetCallDetails(intRecordID)) Then
                strMailSubject = objMailUtil.ParseMailText(strMailSubject, intRegionID, True)
                strMailBody = objMailUtil.ParseMailText(strMailBody, intRegionID, True)
            End If

            '/// Update audit log.
            intActionID = 21
            strMailHistory = oGlobalSettings.SysLabels.Item("SysLabel1") & " open confirmation"
            If (blnOpenNotificationOnLog) Then
                intOpenNotification = 1
            Else
                intOpenNotification = 0
            End If

            ' intOpenNotification passes the open-notification choice into the audit entry as 1 or
            ' 0. The final argument is the geo location posted from the form.
            objCallActionDetails.Update_AuditLog(intRecordID,
                                                            0,
                                                            intSiteID,
                                                            intActionID,
                                                            1,
                                                            strMailHistory,
                                                            "",
                                                            "",
                                                            "",
                                                            "",
                                                            strMailSubject,
                                                            strMailBody,
                                                            "",
                                                            0,
                                                            0,
                                                            intOpenNotification,
                                                            1, strGeoLocation)

            ' A second audit entry names the routing rule that placed the call, wrapped in Chr(34)
            ' quotes. It is written only when custom routing is on and a rule actually applied.
            If blnApplyCustomRoutingRules Then
                If blnCustomRoutingRuleApplied Then
                    intActionID = 271
                    strMailHistory = oGlobalSettings.SysLabels.Item("SysLabel1") & " logged via system routing rule " & Chr(34) & strCustomRoutingRule & Chr(34)
                    objCallActionDetails.Update_AuditLog(intRecordID,
                                                                    0,
                                                                    intSiteID,
                                                                    intActionID,
                                                                    1,
                                                                    strMailHistory,
                                                                    "",
                                                                    "",
                                                                    "",
                                                                    "",
                                                                    strMailSubject,
                                                                    strMailBody,
                                                                    "",
                                                                    0,
                                                                    0,
                                                                    0,
                                                                    1, strGeoLocation)
                End If
            End If
        End If

        '/// Dispose call details objects.
        If oNewCallDetails IsNot Nothing Then
            oNewCallDetails = Nothing
        End If

        '/// Dispose the datasets.
        If dsQueueDetails IsNot Nothing Then
            ' The datasets are disposed here, and the other helper references are released.
            dsQueueDetails.Dispose()
            dsQueueDetails = Nothing
        End If

        If dsCallType IsNot Nothing Then
            dsCallType.Dispose()
            dsCallType = Nothing
        End If

        '/// Dispose the objects.
        If objMailUtil IsNot Nothing Then
            objMailUtil = Nothing
        End If

        If objCallActionDetails IsNot Nothing Then
            objCallActionDetails = Nothing
        End If

        If objSysTools IsNot Nothing Then
            objSysTools = Nothing
        End If

        Return True

    End Function

    'last update 08.02.2010'
    'Added in GeoLocation feature'
    Public Function DBUpdateTask(ByVal MailFrom As String, ByVal MailTo As String, ByVal MailCc As String, ByVal MailBcc As String, ByVal MailSubject As String, ByVal MailBody As String) As Boolean
        ' Records an email against a task. It loads the task to find the parent record, writes an
        ' audit entry with recipients, subject and body, then hands strUpdateGUID and the returned
        ' update id to CommitAttachments. Always returns True.
        Dim intSysUpdateID As Integer = 0
        Dim intActionID As Integer = 0
        Dim blnEmailUpdate As Integer = 0
        Dim strMailHistory As String = String.Empty
        '/// Get the actionid.

        Dim oTaskActionDetails As New TaskActionDetails
        oTaskActionDetails.ConnectionString = strConnect
        blnEmailUpdate = 1
        intActionID = 76
        strMailHistory = "Task Email update"

        ' intRecordID must already hold the task id, as Update_Click sets it from the hidden
        ' field.
        oTaskDetails.TaskID = intRecordID
        oTaskDetails.GetTaskDetails()
        intSysUpdateID = oTaskActionDetails.Update_AuditLog(intRecordID, oTaskDetails.RecordID, oTaskDetails.RecordTypeID, intSiteID, intActionID, 1, strMailHistory, "", MailTo, MailCc, MailBcc, MailSubject, MailBody, "", 0, 0, blnEmailUpdate, 1, strGeoLocation)
        '/// Update attachment link.
        oTaskActionDetails.CommitAttachments(strUpdateGUID, intSysUpdateID, -1)
        oTaskActionDetails = Nothing
        Return True
    End Function

    'last updated 08.02.2010'
    'added in GeoLocation feature '
    Public Function DBUpdateCall(ByVal MailFrom As String, ByVal MailTo As String, ByVal MailCc As String, ByVal MailBcc As String, ByVal MailSubject As String, ByVal MailBody As String) As Boolean

        'Separated from existing code for DB update of format changes
        Dim intSysUpdateID As Integer = 0
        ' Records an email update on an existing call, then adjusts the call: it commits
        ' attachments, shifts or recomputes the due date, and may re-open the call. It depends on
        ' oCallDetails having been loaded by Update_Click, and it always returns True.
        Dim intActionID As Integer = 0
        Dim intCallStatusID As Integer = 0
        Dim datDueDate As Date
        Dim strTemp As String = String.Empty
        Dim blnDoSet As Boolean = False
        Dim datNewDueDate As Date
        Dim intQueueID As Integer = 0
        Dim intPriorityID As Integer = 0
        Dim intEmailUpdate As Integer = 0
        Dim blnReOpenClosed As Boolean = False
        Dim blnUpdateDueDateOnEmailUpdate As Boolean = False
        Dim strNote As String = String.Empty

        Dim objCallActionDetails As New ActionDetails
        objCallActionDetails.ConnectionString = strConnect
        ' ReOpenClosed controls whether a closed call is re-opened by a client email.
        ' UpdateDueDateOnEmailUpdate controls whether the due date is recomputed from now.
        blnReOpenClosed = oGlobalSettings.ReOpenClosed
        blnUpdateDueDateOnEmailUpdate = oGlobalSettings.UpdateDueDateOnEmailUpdate
        intRecordTypeID = 1
        intEmailUpdate = 1
        intActionID = 19
        strNote = "Email update"

        ' The email audit entry is written first because its returned update id is what the
        ' attachment commit needs.
        intSysUpdateID = objCallActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, intActionID, 1, strNote, MailFrom, MailTo, MailCc, MailBcc, MailSubject, MailBody, "", 0, 0, intEmailUpdate, 1, strGeoLocation)
        '/// Update attachment link.
        objCallActionDetails.CommitAttachments(strUpdateGUID, intSysUpdateID, -1)

        '/// Get the call status.
        intCallStatusID = oCallDetails.CallStatusID
        '/// Get the current due date.
        datDueDate = oCallDetails.DueDate
        '/// Get the queue id.
        intQueueID = oCallDetails.QueueID
        '/// Get the priority id.
        intPriorityID = oCallDetails.PriorityID

        ' Status 3 re-opens only when ReOpenClosed is set, and any status above 3 always re-opens.
        ' Statuses below 3 are left as they are.
        If (intCallStatusID = 3) Then
            '/// Status is 3 = Closed, so re-open it.
            If (blnReOpenClosed) Then
                blnDoSet = True
            End If
        ElseIf (intCallStatusID > 3) Then
            '/// Status is 4 = Client Reply or 5 = Stalled or 6 = Referred, so re-open it.
            blnDoSet = True
        End If
        ' For status 5, the due date is pushed back by the time since the latest audit entry with
        ' ActionID 17. Date.MinValue means no such entry was found, and the due date is left
        ' alone. For other statuses except 3, the due date may be recomputed instead.
        If intCallStatusID = 5 Then
            datNewDueDate = ReCalcDueDateFromStalledDate(intRecordID, intRecordTypeID, datDueDate)
            If datNewDueDate <> Date.MinValue Then
                Call UpdateRecordDueDate(intRecordID, intRecordTypeID, intSiteID, datNewDueDate)
                ' The note uses oCallDetails.DueDate, which still holds the value from before the
                ' update.
                strNote = "Due Date updated from " & oCallDetails.DueDate.ToString() & " to " & datNewDueDate.ToString()
                Call objCallActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, 5, 1, strNote, "", "", "", "", "", "", "", 0, 0, 1, 1, strGeoLocation)
            End If
        Else
            ' The new due date is computed from the call's queue and priority with no time shift.
            ' It is written and audited only when it differs from the old value.
            If blnUpdateDueDateOnEmailUpdate And intCallStatusID <> 3 Then
                datNewDueDate = Get_DueDate(intQueueID, intPriorityID, 0, Now())
                If (datDueDate <> datNewDueDate) Then
                    strTemp = "The Due Date has been updated from " & datDueDate.ToString() & " to " & datNewDueDate.ToString() & " due to Email Update Received"
                    Call UpdateRecordDueDate(intRecordID, intRecordTypeID, intSiteID, datNewDueDate)
                    Call objCallActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, 5, 1, strTemp, "", "", "", "", "", "", "", 0, 0, 1, 1, strGeoLocation)
                End If
            End If
        End If

        If blnDoSet Then
            '/// So, change the call status to 'Re-open'.
            Call Update_RecordStatus(intRecordID, intRecordTypeID, intSiteID, 7)
            ' oCallDetails.CallStatus still holds the title from before the update, so the note
            ' reads from the old status to the title that Get_RecordStatus returns for status 7.
            strNote = oGlobalSettings.SysLabels.Item("SysLabel1") & " Status changed from " & oCallDetails.CallStatus & " to " & Get_RecordStatus(7, intRecordTypeID) & " Due to Email Update Received"
            intActionID = 17
            '/// Update Call-Audit Status Changed.
            intSysUpdateID = objCallActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, intActionID, 1, strNote, "", "", "", "", "", "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        objCallActionDetails = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Saves a new call and its opening audit entry. Unless blnLogByObject is set, oNewCallDetails
    ''' is filled from the arguments and the contact lookups; otherwise it is saved mostly as given.
    ''' After SetCallDetails it writes a description audit entry, commits attachments and links the
    ''' asset. Returns the audit update id, or -99 when SetCallDetails fails.
    ''' </summary>
    Public Function Log_NewCall( _
        ByVal intCallID As Integer, _
        ByVal intCallPID As Integer, _
        ByVal intSiteID As Integer, _
        ByVal intQueueID As Integer, _
        ByVal intSkillGroupID As Integer, _
        ByVal intUserID As Integer, _
        ByVal intKey1 As Integer, _
        ByVal intKey2 As Integer, _
        ByVal intKey3 As Integer, _
        ByVal intCallTypeID As Integer, _
        ByVal intPriorityID As Integer, _
        ByVal datDueDate As DateTime, _
        ByVal strFrom As String, _
        ByVal strTo As String, _
        ByVal strCc As String, _
        ByVal strBcc As String, _
        ByVal strSubject As String, _
        ByVal strBody As String, _
        ByVal strFirstName As String, _
        ByVal strLastName As String, _
        ByVal blnOpenConfirmation As Boolean, _
        ByVal intReceivedBy As Integer, _
        ByVal blnLogByObject As Boolean, _
        ByVal blnContactLookup As Boolean, _
        ByVal strContactLookupDSN As String, _
        ByVal strContactLookupQuery As String, _
        ByVal strDomainLookupQuery As String, _
        ByVal objCTDataSet As System.Data.DataSet, _
        ByVal objQDataSet As System.Data.DataSet, _
        ByVal oNewCallDetails As CallDetails _
    ) As Integer

        Dim intSysReplication As Integer = 0
        Dim intSysUpdateID As Integer = 0
        Dim intActionID As Integer = 0
        Dim strCallTypeTitle As String = String.Empty
        Dim strActionTitle As String = String.Empty
        Dim strQName As String = String.Empty
        Dim blnSuccess As Boolean = False
        Dim objSec As ClientSecurityTools
        Dim strUsername As String = String.Empty
        Dim strContactIDGUID As String = String.Empty
        Dim strCallDescription As String = String.Empty
        Dim strCallSolution As String = String.Empty
        Dim objContactLookup As ContactLookup
        Dim objCallActionDetails As ActionDetails
        Dim objUtils1 As utils1
        Dim strCallAuditDescription As String = String.Empty
        Dim strCallQueue As String = String.Empty
        Dim strCallReceivedBy As String = String.Empty
        Dim intI As Integer = 0

        ' Contact lookups run against their own DSN using queries from the settings. The [EMAIL]
        ' and [DOMAIN] placeholders are replaced by the sender address and domain below.
        objContactLookup = New ContactLookup
        'If retrieved from FU rather than Global'
        objContactLookup.ConnectionString = strContactLookupDSN
        objContactLookup.ContactLookupQuery = strContactLookupQuery
        objContactLookup.DomainLookupQuery = strDomainLookupQuery

        objCallActionDetails = New ActionDetails
        objCallActionDetails.ConnectionString = strConnect

        objUtils1 = New utils1

        intI = 0

        ' Placeholder replacement is case-insensitive and replaces every occurrence. Each
        ' apostrophe in the address becomes two, so the value stays one SQL string literal.
        objContactLookup.ContactLookupQuery = Replace(objContactLookup.ContactLookupQuery, "[EMAIL]", Replace(strFrom, "'", "''"), 1, -1, vbTextCompare)
        Dim strDomain As String = ""
        intI = InStr(strFrom, "@", vbTextCompare)
        If intI <> 0 Then
            strDomain = Mid(strFrom, intI, Len(strFrom) - intI + 1).Trim()
        End If
        If (strDomain = "") Then
            objContactLookup.DomainLookupQuery = ""
        Else
            objContactLookup.DomainLookupQuery = Replace(objContactLookup.DomainLookupQuery, "[DOMAIN]", Replace(strDomain, "'", "''"), 1, -1, vbTextCompare)
        End If

        intI = 0
        blnSuccess = False

        '/// Get the call type
        If (intCallTypeID = 0) Then intCallTypeID = oGlobalSettings.DefaultCallTypeForEmail

        strCallTypeTitle = ""

        '/// Log by object.
        If (blnLogByObject) Then
            '/// Set the call type.
            intCallTypeID = oNewCallDetails.CallTypeID
            '/// Set the queue.
            intQueueID = oNewCallDetails.QueueID
        End If

        ' A call type of 0 has already been replaced by DefaultCallTypeForEmail. The title for the
        ' audit description comes from the first call-type row with a matching id, and is empty if
        ' there is none or it is NULL. The queue name below is found the same way.
        For intI = 0 To (objCTDataSet.Tables(0).Rows.Count - 1)
            If (objCTDataSet.Tables(0).Rows(intI).Item("CallTypeID") = intCallTypeID) Then
                If Not (IsDBNull(objCTDataSet.Tables(0).Rows(intI).Item("CallTypeTitle"))) Then
                    strCallTypeTitle = objCTDataSet.Tables(0).Rows(intI).Item("CallTypeTitle")
                End If
                Exit For
            End If
        Next
        strQName = ""
        For intI = 0 To (objQDataSet.Tables(0).Rows.Count - 1)
            If (objQDataSet.Tables(0).Rows(intI).Item("QueueID") = intQueueID) Then
                If Not (IsDBNull(objQDataSet.Tables(0).Rows(intI).Item("QueueName"))) Then
                    strQName = objQDataSet.Tables(0).Rows(intI).Item("QueueName")
                End If
                Exit For
            End If
        Next

        ' Normal path: cap the subject at 250 characters, start with the names passed in, and
        ' optionally fill in the requestor from the contact lookup.
        If (Not (blnLogByObject)) Then
            If (strSubject.Length > 250) Then strSubject = Mid(strSubject, 1, 250)

            objContactLookup.CField2 = strFirstName
            objContactLookup.CField3 = strLastName

            If (blnContactLookup) Then
                ' A unique contact match (NumRecords = 1) fills company, names, phone and
                ' organisational fields, each cut to its column size. Over-long GUID strings are
                ' blanked rather than cut.
                If (objContactLookup.LookupContact() And objContactLookup.NumRecords = 1) Then
                    If (objContactLookup.CField1.Length > 250) Then objContactLookup.CField1 = Mid(objContactLookup.CField1, 1, 250)
                    If (objContactLookup.CField2.Length > 100) Then objContactLookup.CField2 = Mid(objContactLookup.CField2, 1, 100)
                    If (objContactLookup.CField3.Length > 100) Then objContactLookup.CField3 = Mid(objContactLookup.CField3, 1, 100)
                    If (objContactLookup.CField4.Length > 100) Then objContactLookup.CField4 = Mid(objContactLookup.CField4, 1, 100)
                    If (objContactLookup.CField5.Length > 200) Then objContactLookup.CField5 = Mid(objContactLookup.CField5, 1, 200)
                    If (objContactLookup.CField6.Length > 200) Then objContactLookup.CField6 = Mid(objContactLookup.CField6, 1, 200)
                    If (objContactLookup.CField7.Length > 200) Then objContactLookup.CField7 = Mid(objContactLookup.CField7, 1, 200)
                    If (objContactLookup.CField8.Length > 200) Then objContactLookup.CField8 = Mid(objContactLookup.CField8, 1, 200)
                    If (objContactLookup.CField9.Length > 200) Then objContactLookup.CField9 = Mid(objContactLookup.CField9, 1, 200)
                    If (objContactLookup.CompanyIDGUID.Length > 100) Then objContactLookup.CompanyIDGUID = ""
                    If (objContactLookup.ContactIDGUID.Length > 100) Then objContactLookup.ContactIDGUID = ""
                Else
                    ' With several contacts, the contact fields are reset to the passed names and
                    ' blanks. The domain query, if any, then runs. A domain hit caps CField1 at
                    ' 250, resets the names and blanks an over-long company GUID, leaving the
                    ' other fields as LookupDomain set them. Several domain matches clear the
                    ' fields again.
                    If (objContactLookup.NumRecords > 1) Then
                        objContactLookup.CField1 = ""
                        objContactLookup.CField2 = strFirstName
                        objContactLookup.CField3 = strLastName
                        objContactLookup.CField4 = ""
                        objContactLookup.CField5 = ""
                        objContactLookup.CField6 = ""
                        objContactLookup.CField7 = ""
                        objContactLookup.CField8 = ""
                        objContactLookup.CField9 = ""
                        objContactLookup.CompanyIDGUID = ""
                        objContactLookup.ContactIDGUID = ""
                    End If
                    If (objContactLookup.DomainLookupQuery <> "") Then
                        If (objContactLookup.LookupDomain) Then
                            '/// Domain found.
                            If (objContactLookup.CField1.Length > 250) Then objContactLookup.CField1 = Mid(objContactLookup.CField1, 1, 250)
                            objContactLookup.CField2 = strFirstName
                            objContactLookup.CField3 = strLastName
                            If (objContactLookup.CompanyIDGUID.Length > 100) Then objContactLookup.CompanyIDGUID = ""
                        Else
                            If (objContactLookup.NumRecords > 1) Then
                                objContactLookup.CField1 = ""
                                objContactLookup.CField2 = strFirstName
                                objContactLookup.CField3 = strLastName
                                objContactLookup.CField4 = ""
                                objContactLookup.CField5 = ""
                                objContactLookup.CField6 = ""
                                objContactLookup.CField7 = ""
                                objContactLookup.CField8 = ""
                                objContactLookup.CField9 = ""
                                objContactLookup.CompanyIDGUID = ""
                                objContactLookup.ContactIDGUID = ""
                            End If
                        End If
                    End If
                End If
                ' Whatever the lookups returned, empty names fall back to the names passed in.
                If (objContactLookup.CField2 = "") Then objContactLookup.CField2 = strFirstName
                If (objContactLookup.CField3 = "") Then objContactLookup.CField3 = strLastName
            End If

            ' The replication mask is 2 to the power of the site id, so site 3 gives 8. Math.Pow
            ' returns a Double, which is converted to Integer on assignment.
            intSysReplication = Math.Pow(2, intSiteID)
            strBody = objUtils1.RemoveNulls(strBody)

            'Check for form details object
            oNewCallDetails.CallID = intCallID
            ' The call is saved with status 1, solution type 1, HDUserID 1 and elapsed time 0,
            ' with entered and last-updated times set to now. CompanyID and ContactID stay 0,
            ' while the GUID fields carry the contact link.
            oNewCallDetails.CallPID = intCallPID
            oNewCallDetails.SiteID = intSiteID
            oNewCallDetails.HDUserID = 1
            oNewCallDetails.DateEntered = Now()
            oNewCallDetails.LastUpdated = Now()
            oNewCallDetails.ElapsedTime = 0
            oNewCallDetails.CallTypeID = intCallTypeID
            oNewCallDetails.ReceivedByID = intReceivedBy
            oNewCallDetails.CallStatusID = 1
            oNewCallDetails.Problem = strSubject
            oNewCallDetails.Description = strBody
            oNewCallDetails.SolutionTypeID = 1
            oNewCallDetails.Solution = ""
            oNewCallDetails.PriorityID = intPriorityID
            oNewCallDetails.Key1 = intKey1
            oNewCallDetails.Key2 = intKey2
            oNewCallDetails.Key3 = intKey3
            oNewCallDetails.DueDate = datDueDate
            oNewCallDetails.QueueID = intQueueID
            oNewCallDetails.SkillGroupID = intSkillGroupID
            oNewCallDetails.UserID = intUserID
            oNewCallDetails.CompanyName = objContactLookup.CField1
            oNewCallDetails.CompanyID = 0
            oNewCallDetails.ContactID = 0
            oNewCallDetails.CompanyIDGUID = objContactLookup.CompanyIDGUID
            oNewCallDetails.ContactIDGUID = objContactLookup.ContactIDGUID
            oNewCallDetails.FirstName = objContactLookup.CField2
            oNewCallDetails.LastName = objContactLookup.CField3
            oNewCallDetails.Email = strFrom
            oNewCallDetails.Phone = objContactLookup.CField4
            oNewCallDetails.Division = objContactLookup.CField5
            oNewCallDetails.Department = objContactLookup.CField6
            oNewCallDetails.Location = objContactLookup.CField7
            oNewCallDetails.Computer = objContactLookup.CField8
            oNewCallDetails.Username = objContactLookup.CField9
            ' Without a secondary-requestor email, any partial secondary-requestor data, such as
            ' values copied from a template, is cleared.
            If (oNewCallDetails.ReqEmail = "") Then
                oNewCallDetails.ReqCompanyName = ""
                oNewCallDetails.ReqCompanyID = 0
                oNewCallDetails.ReqContactID = 0
                oNewCallDetails.ReqCompanyIDGUID = ""
                oNewCallDetails.ReqContactIDGUID = ""
                oNewCallDetails.ReqFirstName = ""
                oNewCallDetails.ReqLastName = ""
                oNewCallDetails.ReqEmail = ""
                oNewCallDetails.ReqUsername = ""
                oNewCallDetails.ReqPhone = ""
                oNewCallDetails.ReqDivision = ""
                oNewCallDetails.ReqDepartment = ""
                oNewCallDetails.ReqLocation = ""
                oNewCallDetails.ReqComputer = ""
                oNewCallDetails.ReqUsername = ""
            End If
            oNewCallDetails.Notification = 1
            oNewCallDetails.EmailNotification = False
            ' OpenNotificationOnLog mirrors blnOpenConfirmation, while close notification and
            ' closed-on-call start as False.
            If (blnOpenConfirmation) Then
                oNewCallDetails.OpenNotificationOnLog = True
            Else
                oNewCallDetails.OpenNotificationOnLog = False
            End If
            oNewCallDetails.CloseNotificationOnLog = False
            oNewCallDetails.ClosedOnCall = False
            oNewCallDetails.SysReplication = intSysReplication
            oNewCallDetails.CallLocked = 0
        Else
            ' Object path: the caller's object is saved nearly as is. Only the timestamps,
            ' replication mask and lock are set, and the close flags are cleared unless the object
            ' already has status 3.
            intSysReplication = Math.Pow(2, oNewCallDetails.SiteID)
            oNewCallDetails.DateEntered = Now()
            oNewCallDetails.LastUpdated = Now()
            oNewCallDetails.SysReplication = intSysReplication
            oNewCallDetails.CallLocked = 0
            If (oNewCallDetails.CallStatusID <> 3) Then
                oNewCallDetails.ClosedOnCall = False
                oNewCallDetails.CloseNotificationOnLog = False
            End If
        End If

        oNewCallDetails.ConnectionString = strConnect
        ' Audit, attachment and asset work happen only after a successful save.
        If (oNewCallDetails.SetCallDetails()) Then

            Dim strEstSolDate As String = String.Empty
            Dim strCallDesc As String = String.Empty
            ' Est Soln Date stays blank when EstSolDate is Date.MinValue. Dates are written as
            ' day/month/year with 24-hour time.
            If (oNewCallDetails.EstSolDate <> Date.MinValue) Then strEstSolDate = Format(oNewCallDetails.EstSolDate, "dd/MM/yyyy HH:mm:ss")

            ' HTML summary of the saved call for the audit log, one "label: value" line per field
            ' joined with <br>. Several labels come from SysLabels, and the values are read from
            ' oNewCallDetails after SetCallDetails.
            strCallDesc = "" & oGlobalSettings.SysLabels.Item("SysLabel2") & ": " & oNewCallDetails.CallID.ToString() & "<br>" &
                "Logged By: " & "System Administrator" & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel3") & ": " & oNewCallDetails.Problem & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel4") & ": " & strCallTypeTitle & "<br>" &
                "Received By: " & "Email" & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel5") & ": " & oNewCallDetails.Description & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel6") & ": " & "Not Resolved" & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel7") & ": " & oNewCallDetails.Solution & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel8") & ": " & strQName & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel9") & ": " & oNewCallDetails.SkillGroupName & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel10") & ": " & oNewCallDetails.UserFullName & "<br>" &
                "Urgency: " & oNewCallDetails.Urgency & "<br>" &
                "Risk: " & oNewCallDetails.Risk & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel11") & ": " & oNewCallDetails.PriorityID.ToString() & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel12") & ": " & oNewCallDetails.Key1Text & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel13") & ": " & oNewCallDetails.Key2Text & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel14") & ": " & oNewCallDetails.Key3Text & "<br>" &
                "Due Date: " & Format(oNewCallDetails.DueDate, "dd/MM/yyyy HH:mm:ss") & "<br>" &
                "Est Soln Date: " & strEstSolDate & "<br>" &
                "Product Type: " & oNewCallDetails.ProductType & "<br>" &
                "Product: " & oNewCallDetails.Product & "<br>" &
                "Impact: " & oNewCallDetails.Impact & "<br>" &
                "Service Area: " & oNewCallDetails.ServiceArea & "<br>" &
                "Symptom Code: " & oNewCallDetails.SymptomCode & "<br>" &
                "Cause Code: " & oNewCallDetails.CauseCode & "<br>" &
                "Primary Requestor " & "<br>" &
                "Company: " & oNewCallDetails.CompanyName & "<br>" &
                "First Name: " & oNewCallDetails.FirstName & "<br>" &
                "Last Name: " & oNewCallDetails.LastName & "<br>" &
                "Email: " & oNewCallDetails.Email & "<br>" &
                "Phone: " & oNewCallDetails.Phone & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel15") & ": " & oNewCallDetails.Division & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel16") & ": " & oNewCallDetails.Department & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel17") & ": " & oNewCallDetails.Location & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel18") & ": " & oNewCallDetails.Computer & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel19") & ": " & oNewCallDetails.Username & "<br>" &
                "Secondary Requestor " & "<br>" &
                "Company: " & oNewCallDetails.ReqCompanyName & "<br>" &
                "First Name: " & oNewCallDetails.ReqFirstName & "<br>" &
                "Last Name: " & oNewCallDetails.ReqLastName & "<br>" &
                "Email: " & oNewCallDetails.ReqEmail & "<br>" &
                "Phone: " & oNewCallDetails.ReqPhone & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel15") & ": " & oNewCallDetails.ReqDivision & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel16") & ": " & oNewCallDetails.ReqDepartment & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel17") & ": " & oNewCallDetails.ReqLocation & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel18") & ": " & oNewCallDetails.ReqComputer & "<br>" &
                oGlobalSettings.SysLabels.Item("SysLabel19") & ": " & oNewCallDetails.ReqUsername & "<br>"

            '/// Update call description.
            strCallAuditDescription = Replace(strCallDesc, "'", "''")
            ' Single quotes in the description are doubled first. The returned update id is then
            ' passed to this page's CommitAttachments, which moves this GUID's attachment rows
            ' onto the new call with that id as their ActionCount.
            intSysUpdateID = objCallActionDetails.Update_AuditLog(intCallID, 0, intSiteID, 20, 1, strCallAuditDescription, strFrom, strTo, strCc, strBcc, strSubject, strBody, "", 0, 0, 1, 1, strGeoLocation)

            '/// Update attachment link.
            Call CommitAttachments(strUpdateGUID, intCallID, intSysUpdateID)

            ' hdnAssetID holds -1 unless Page_Load confirmed ownership. AddAssetToCall checks
            ' ownership again before linking.
            If hdnAssetID.Value <> -1 Then
                '/// Add asset to call.
                Call AddAssetToCall(intCallID)
            End If
        Else
            ' -99 signals that the call record was not saved.
            intSysUpdateID = -99
        End If

        '/// Dispose of objects.
        If objContactLookup IsNot Nothing Then
            objContactLookup = Nothing
        End If
        If objUtils1 IsNot Nothing Then
            objUtils1 = Nothing
        End If
        If objCallActionDetails IsNot Nothing Then
            objCallActionDetails = Nothing
        End If

        Return intSysUpdateID

    End Function 'End Log_NewCall


    ''' <summary>
    ''' Commit the attachments in the temp attachment tbl to tbl_callaudit entry 
    ''' </summary>
    ''' <param name="strUpdateGUID"></param>
    ''' <param name="intCallID"></param>
    ''' <param name="intActionCount"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CommitAttachments(ByVal strUpdateGUID As String, ByVal intCallID As Integer, ByVal intActionCount As Integer) As Integer
        Dim strSQL As String = String.Empty
        Dim objRetInt As Integer = 0

        Dim objDB As SqlDatabase
        objDB = New SqlDatabase(strConnect)
        ' Moves every attachment row uploaded under this GUID onto the given call and action
        ' count. The GUID is passed as a parameter, while the two integers are formatted into the
        ' SQL text. Returns the number of rows changed, which is 0 when nothing was uploaded.
        strSQL = "UPDATE tbl_CallAuditAttach SET ActionCount = " & intActionCount.ToString & ", CallID = " & intCallID.ToString & " WHERE UpdateGUID = @UpdateGUID"
        Dim objCommand As DbCommand = objDB.GetSqlStringCommand(strSQL)
        objDB.AddInParameter(objCommand, "@UpdateGUID", DbType.String, strUpdateGUID)
        objRetInt = objDB.ExecuteNonQuery(objCommand)
        objDB = Nothing
        Return objRetInt
    End Function

    Private Sub AddAssetToCall(ByVal CallID As Integer)

        ' Links the asset in hdnAssetID to the call as record type 1. Because the hidden value
        ' comes back from the browser, ownership is checked again. CInt throws if the field is not
        ' numeric.
        Dim intAssetID As Integer = CInt(hdnAssetID.Value)

        '/// Add asset to call.
        Dim oAssetDetails As New VersaAssetDetails
        oAssetDetails.ConnectionString = strConnect
        oAssetDetails.AssetID = intAssetID
        If oAssetDetails.GetAssetDetails AndAlso ClientOwnsAsset(oAssetDetails) Then
            oAssetDetails.AddAssetToRecord(CallID, 1, intAssetID, intSiteID)
        End If
        oAssetDetails = Nothing

    End Sub

    Private Function ClientOwnsAsset(ByVal oAssetDetails As VersaAssetDetails) As Boolean
        ' Returns True when the asset's ContactIDGUID matches the logged-in contact, or when its
        ' Email equals the client's primary email or non-empty alias email. All comparisons trim
        ' and ignore case.
        Dim strContactID As String = String.Empty
        Dim strQuery As String = "SELECT dbo.tbl_VCRMContact.ContactID " _
                    & "FROM dbo.tbl_VCRMContact " _
                    & "LEFT OUTER JOIN dbo.tbl_VCRMAddresses ON dbo.tbl_VCRMContact.ContactID = dbo.tbl_VCRMAddresses.ParentID " _
                    & "WHERE (dbo.tbl_VCRMContact.Username = @Username) AND (dbo.tbl_VCRMContact.CanLogon = 1)  AND (dbo.tbl_VCRMAddresses.ParentTypeID = 2) AND (dbo.tbl_VCRMAddresses.AddressNumber = 1) AND (dbo.tbl_VCRMContact.ToBeDeleted = 0 OR dbo.tbl_VCRMContact.ToBeDeleted IS NULL)  AND (dbo.tbl_VCRMContact.IsDisabled = 0 OR dbo.tbl_VCRMContact.IsDisabled IS NULL)"
        ' The contact must match the username, be allowed to log on, be neither disabled nor
        ' marked for deletion, and have an address row with ParentTypeID 2 and AddressNumber 1.
        ' The WHERE conditions on the address table drop contacts without such a row despite the
        ' LEFT OUTER JOIN. Only the first row is read.
        Dim db As Database = New SqlDatabase(strConnect)
        Dim oCommand As DbCommand = db.GetSqlStringCommand(strQuery)
        db.AddInParameter(oCommand, "@Username", DbType.String, strUsername)
        Dim oRst As SqlDataReader = db.ExecuteReader(oCommand)
        If oRst.Read Then
            If Not IsDBNull(oRst.Item("ContactID")) Then
                strContactID = CType(oRst.Item("ContactID"), Guid).ToString()
            End If
        End If
        oRst.Close()
        oRst = Nothing
        ' ContactID is read as a Guid and compared in its string form. A missing contact leaves
        ' strContactID empty and skips this test.
        If strContactID <> "" AndAlso Trim(oAssetDetails.ContactIDGUID.ToUpper()) = Trim(strContactID.ToUpper()) Then Return True
        If Trim(oAssetDetails.Email.ToUpper()) = Trim(strPrimaryEmail.ToUpper()) Then Return True
        If strAliasEmail <> "" AndAlso Trim(oAssetDetails.Email.ToUpper()) = Trim(strAliasEmail.ToUpper()) Then Return True
        Return False
    End Function

    Public Function Get_SystemQueues() As DataSet
        Dim dsQueues As New DataSet
        ' Selects all the queue columns used elsewhere on this page, ordered by QueueID so row
        ' indices stay consistent within one request.
        strSQL = "SELECT QueueID, QueueName, QueueDesc, PrimaryDisplayName, PrimaryAddress, SecondaryDisplayName, SecondaryAddress, QueueSignature, PriorityStart, DefaultGroupID, DefaultUserID, TimeShift, QueueStatus, OpenConfirmationOnAutoLog, DDAlert, ESDAlert FROM tbl_Queues ORDER BY QueueID"
        Try
            ' Any error is swallowed, and the DataSet returned then has no tables.
            dsQueues = New SqlDatabase(strConnect).ExecuteDataSet(CommandType.Text, strSQL)
            dsQueues.Tables(0).TableName = "SysQueues"
        Catch ex As Exception
        End Try
        Return dsQueues
    End Function

    Public Function Get_CallType() As DataSet
        Dim dsCallTypes As New DataSet
        Try
            ' Call type id and title pairs for the title lookup in Log_NewCall. On an error the
            ' DataSet returned has no tables.
            strSQL = "SELECT CallTypeID, CallTypeTitle From tbl_CallType ORDER BY CallTypeID"
            dsCallTypes = New SqlDatabase(strConnect).ExecuteDataSet(CommandType.Text, strSQL)
            dsCallTypes.Tables(0).TableName = "CallType"
        Catch ex As Exception
        End Try
        Return dsCallTypes
    End Function

    'Last Updated 09-10-07
    'Amended to include ContactLookup Domain
    Public Function Get_QueueIDByAddress(ByVal dsQueueDetails As DataSet, ByVal strRecipientEmail As String) As Integer

        Dim intI As Integer = 0
        Dim intQueueID As Integer = -1
        Dim intPos1 As Integer = 0
        Dim intPos2 As Integer = 0
        Dim strAddress As String = String.Empty

        For intI = 0 To (dsQueueDetails.Tables(0).Rows.Count - 1)
            If Not (IsDBNull(dsQueueDetails.Tables(0).Rows(intI).Item("PrimaryAddress"))) Then
                strAddress = dsQueueDetails.Tables(0).Rows(intI).Item("PrimaryAddress")
                intPos1 = InStr(strAddress, "<", vbBinaryCompare)
                intPos2 = InStr(strAddress, ">", vbBinaryCompare)
                If (intPos1 <> 0 And intPos2 <> 0) Then
                    intPos2 = intPos2 - (intPos1 + 1)
                    strAddress = Trim(Mid(strAddress, intPos1 + 1, intPos2))
                End If
                ' Both sides are lowercased, so case does not matter. The recipient is compared as
                ' given, without trimming or bracket removal.
                If (strAddress.ToLower = strRecipientEmail.ToLower) Then
                    intQueueID = intI
                    Exit For
                End If
            End If
        Next

        Get_QueueIDByAddress = intQueueID

    End Function

    'Last Updated 09-10-07
    'Amended to include ContactLookup Domain
    Public Function Get_CountQueueIDByAddress(ByVal dsQueueDetails As DataSet, ByVal strRecipientEmail As String) As Integer

        Dim intI As Integer = 0
        Dim intCounter As Integer = 0
        Dim intPos1 As Integer = 0
        Dim intPos2 As Integer = 0
        Dim strAddress As String = String.Empty

        ' Uses the same address normalisation as Get_QueueIDByAddress, but counts every matching
        ' row. DBLogNewCall treats a count above 1 as ambiguous.
        For intI = 0 To (dsQueueDetails.Tables(0).Rows.Count - 1)
            If Not (IsDBNull(dsQueueDetails.Tables(0).Rows(intI).Item("PrimaryAddress"))) Then
                strAddress = dsQueueDetails.Tables(0).Rows(intI).Item("PrimaryAddress")
                intPos1 = InStr(strAddress, "<", vbBinaryCompare)
                intPos2 = InStr(strAddress, ">", vbBinaryCompare)
                If (intPos1 <> 0 And intPos2 <> 0) Then
                    intPos2 = intPos2 - (intPos1 + 1)
                    strAddress = Trim(Mid(strAddress, intPos1 + 1, intPos2))
                End If
                If (strAddress.ToLower = strRecipientEmail.ToLower) Then
                    intCounter = intCounter + 1
                End If
            End If
        Next
        Get_CountQueueIDByAddress = intCounter
    End Function

    'Last Updated 02-11-06
    'Amended to extract Work Hours from tbl_Queues
    Public Function Get_DueDate(ByVal intQueueID As Integer, ByVal intPriority As Integer, ByVal intTimeShift As Integer, ByVal datCallDate As Date) As Date
        ' Returns the due date for a queue and priority. If the queue has working hours and a
        ' NumMins entry for the priority, those minutes are counted either within weekday working
        ' hours (relative mode) or as plain elapsed time (AbsoluteMins). Otherwise the result
        ' falls back to the current time plus intTimeShift minutes.
        Dim intEstMins As Integer = 0
        Dim intStart As Integer = 0
        Dim intEnd As Integer = 0
        Dim intNumQueueMins As Integer = 0
        Dim intDayOfWeek As Integer = 0
        Dim intHour As Integer = 0
        Dim intMin As Integer = 0
        Dim intNowMins As Integer = 0
        Dim intNumWDMins As Integer = 0
        Dim intRemMins As Integer = 0
        Dim intNewMins As Integer = 0
        Dim datDueDate As Date
        Dim sngDueDate As String = ""
        Dim blnDateFound As Boolean = False
        Dim intCount As Integer = 0
        Dim sqlCommand As String = String.Empty
        Dim intStartHour As Integer = -1
        Dim intStartMin As Integer = -1
        Dim intEndHour As Integer = -1
        Dim intEndMin As Integer = -1
        Dim blnOnlyWeekdays As Boolean = False
        Dim intNumMins As Integer = -1
        Dim blnAbsoluteMins As Boolean = False


        '/// Get the UTC/GMT date/time.
        datDueDate = Now()

        '/// Adjust for timeshift.
        If intTimeShift <> 0 Then
            datDueDate = DateAdd(DateInterval.Minute, intTimeShift, datDueDate)
        End If

        '/// Get the queue data.
        sqlCommand = "SELECT StartHour, StartMin, EndHour, EndMin, OnlyWeekdays FROM tbl_Queues WHERE QueueID = " & intQueueID.ToString()

        ' Queue id and priority are formatted into the SQL as integers. Missing or NULL columns
        ' leave the hours and minutes at -1, which turns off the calculation below.
        Dim oDB As New SqlDatabase(strConnect)
        Dim oReader As SqlDataReader
        oReader = oDB.ExecuteReader(CommandType.Text, sqlCommand)
        If oReader.Read Then
            If Not (IsDBNull(oReader.Item("StartHour"))) Then
                intStartHour = CInt(oReader.Item("StartHour"))
            End If
            If Not (IsDBNull(oReader.Item("StartMin"))) Then
                intStartMin = CInt(oReader.Item("StartMin"))
            End If
            If Not (IsDBNull(oReader.Item("EndHour"))) Then
                intEndHour = CInt(oReader.Item("EndHour"))
            End If
            If Not (IsDBNull(oReader.Item("EndMin"))) Then
                intEndMin = CInt(oReader.Item("EndMin"))
            End If
            If Not (IsDBNull(oReader.Item("OnlyWeekdays"))) Then
                blnOnlyWeekdays = CBool(oReader.Item("OnlyWeekdays"))
            End If
        End If
        oReader.Close()

        ' All four working-hour values must be present; otherwise the fallback date is returned.
        If ((intStartHour <> -1) And (intStartMin <> -1) And (intEndHour <> -1) And (intEndMin <> -1)) Then

            '/// Get the due date and abs time flag.
            sqlCommand = "SELECT NumMins, AbsoluteMins FROM tbl_QueueDueDates WHERE PriorityID = " & intPriority.ToString() & " AND QueueID = " & intQueueID.ToString()
            oReader = oDB.ExecuteReader(CommandType.Text, sqlCommand)
            If oReader.Read Then
                If Not (IsDBNull(oReader.Item("NumMins"))) Then
                    intNumMins = CInt(oReader.Item("NumMins"))
                End If
                If Not (IsDBNull(oReader.Item("AbsoluteMins"))) Then
                    blnAbsoluteMins = CBool(oReader.Item("AbsoluteMins"))
                End If
            End If
            oReader.Close()

            ' A priority without a tbl_QueueDueDates row leaves NumMins at -1, which also returns
            ' the fallback.
            If (intNumMins <> -1) Then

                intEstMins = intNumMins

                If Not (blnAbsoluteMins) Then
                    '/// Calc due date.
                    intStart = intStartHour * 60 + intStartMin
                    ' Working hours are expressed as minutes since midnight: 09:00 to 17:00 gives
                    ' intStart 540, intEnd 1020, and 480 minutes per working day.
                    intEnd = intEndHour * 60 + intEndMin
                    intNumQueueMins = intEnd - intStart

                    '/// Get the day of the week.
                    intDayOfWeek = Weekday(datCallDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday)

                    ' A minute count of 0 or less in relative mode builds no date string, so the
                    ' fallback applies.
                    If (intEstMins > 0) Then
                        '/// Calculate minutes during work-day.
                        intNumWDMins = 0
                        ' Weekday numbering starts at Sunday = 1, so 2 to 6 are Monday to Friday.
                        ' On a weekend no minutes of the current day count, and intNowMins stays
                        ' 0.
                        If (intDayOfWeek >= 2 And intDayOfWeek <= 6) Then
                            '/// Is work-day.
                            intHour = Hour(datCallDate)
                            intMin = Minute(datCallDate)
                            intNowMins = 0
                            ' Splitting off hours above 12 and adding 720 still gives minutes
                            ' since midnight: 14:30 becomes 720 + 2*60 + 30 = 870.
                            If (intHour > 12) Then
                                intHour = intHour - 12
                                intNowMins = 720
                            End If
                            intNowMins = intNowMins + (intHour * 60) + intMin
                            ' Inside working hours, the minutes left today count. Before the
                            ' start, the whole working day counts and the clock moves to the
                            ' start. After the end, no minutes count.
                            If (intNowMins >= intStart And intNowMins <= intEnd) Then
                                '/// Set work-day mins based on current time.
                                intNumWDMins = intEnd - intNowMins
                            End If
                            If (intNowMins < intStart) Then
                                '/// Set work-day mins based on start-time.
                                intNumWDMins = intEnd - intStart
                                intNowMins = intStart
                            End If
                        End If

                        ' Example: working hours 09:00-17:00 and a Monday call at 10:00 give
                        ' intNowMins 600 and 420 minutes left today. With NumMins 240 the
                        ' remainder is -180, so the due time is 600 + 240 = 840, which is 02:00:00
                        ' PM the same day.
                        intRemMins = intEstMins - intNumWDMins
                        If (intRemMins <= 0) Then
                            '/// Current work-day has enough mins to fullfil the due date.

                            '/// Set new due date.
                            intNewMins = intNowMins + intEstMins
                            ' The date string joins the call date with the 12-hour text from
                            ' MinsToTime; CDate parses it at the end.
                            sngDueDate = Year(datCallDate) & "-" & Month(datCallDate).ToString("00") & "-" & Day(datCallDate).ToString("00") & " " & MinsToTime(intNewMins)
                        End If

                        If (intRemMins > 0) Then
                            '/// Current work-day does not have enough mins, so look for next work-day.

                            blnDateFound = False
                            intCount = 0
                            ' Steps forward one day at a time, subtracting a full working day for
                            ' each weekday, until the remainder fits. Continuing the example with
                            ' NumMins 600: 180 minutes remain after Monday, and Tuesday absorbs
                            ' them. intCount is then 1 and the due time is 540 + 180 = 720, which
                            ' is 12:00:00 PM on Tuesday.
                            Do
                                '/// Jump to the next date.
                                intDayOfWeek = intDayOfWeek + 1
                                intCount = intCount + 1
                                If intDayOfWeek = 8 Then
                                    intDayOfWeek = 1
                                End If

                                If ((intDayOfWeek >= 2) And (intDayOfWeek <= 6)) Then
                                    '/// Is work day.
                                    intRemMins = intRemMins - intNumQueueMins
                                    ' Adding that day's minutes back leaves intRemMins as the
                                    ' number of minutes needed into the final day.
                                    If (intRemMins <= 0) Then
                                        '///  Enough time to fullfil.
                                        intRemMins = intRemMins + intNumQueueMins
                                        blnDateFound = True
                                    End If
                                End If
                            Loop Until blnDateFound = True

                            '/// Set new due date.
                            intNewMins = intStart + intRemMins
                            datDueDate = DateAdd("d", intCount, datCallDate)
                            sngDueDate = Year(datDueDate) & "-" & Month(datDueDate).ToString("00") & "-" & Day(datDueDate).ToString("00") & " " & MinsToTime(intNewMins)

                        End If
                    End If
                Else
                    ' Absolute mode adds the minutes directly to the call time. With OnlyWeekdays,
                    ' a result on Saturday or Sunday is pushed forward one day at a time: Friday
                    ' 16:00 plus 1440 minutes lands on Saturday 16:00 and moves to Monday 16:00.
                    datDueDate = DateAdd(DateInterval.Minute, intEstMins, datCallDate)
                    If (blnOnlyWeekdays) Then
                        '///  Only check weekdays.
                        blnDateFound = False
                        Do
                            intDayOfWeek = Weekday(datDueDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                            If ((intDayOfWeek >= 2) And (intDayOfWeek <= 6)) Then
                                '///  Found weekday.
                                blnDateFound = True
                            Else
                                '/// Is a weekend, so jump a day.
                                datDueDate = DateAdd("d", 1, datDueDate)

                            End If
                        Loop Until blnDateFound = True
                    End If
                    sngDueDate = Format(datDueDate, "yyyy-MM-dd HH:mm:ss")
                End If
            End If
        End If

        oReader = Nothing
        oDB = Nothing

        '/// Set the due date  set to UTC/GMT date/time.
        If IsDate(sngDueDate) Then
            ' Only a string that parses as a date replaces the fallback. The fallback is Now()
            ' plus intTimeShift, not the call date.
            datDueDate = CDate(sngDueDate)
        End If

        Return datDueDate
    End Function

    Public Function MinsToTime(ByVal intNumMins As Integer) As String
        Dim intHour As Integer = 0
        Dim intMin As Integer = 0
        Dim strTime As String = String.Empty
        Dim strAMPM As String = String.Empty

        intHour = 0
        intMin = 0
        ' Int floors, so 840 minutes gives hour 14 and minute 0. With a non-negative region the
        ' text is 12-hour with AM or PM: 840 gives "02:00:00 PM", 720 gives "12:00:00 PM" and 30
        ' gives "00:30:00 AM". A negative region keeps the 24-hour hour and ends with a space but
        ' no suffix.
        intHour = Int(intNumMins / 60)
        intMin = intNumMins - (intHour * 60)
        If (intRegionID >= 0) Then
            If (intHour >= 12) Then
                strAMPM = "PM"
                If (intHour > 12) Then
                    intHour = intHour - 12
                End If
            Else
                strAMPM = "AM"
            End If
        End If
        MinsToTime = intHour.ToString("00") & ":" & intMin.ToString("00") & ":00" & " " & strAMPM
    End Function

    Function Get_RecordStatus(ByVal intRecordStatusID As Integer, ByVal intRecordTypeID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim strRecordStatus As String = String.Empty
        ' Record types 1, 4 and 8 select the call, problem and change-request status tables. The
        ' status title is returned, or "" when no row matches.
        Select Case intRecordTypeID
            Case 1
                strSQL = "SELECT CallStatusTitle AS RecordStatusTitle FROM tbl_CallStatus WHERE CallStatusID = " & intRecordStatusID.ToString()
            Case 4
                strSQL = "SELECT ProblemStatusTitle AS RecordStatusTitle FROM tbl_ProblemStatus WHERE ProblemStatusID = " & intRecordStatusID.ToString()
            Case 8
                strSQL = "SELECT ChangeRequestStatusTitle AS RecordStatusTitle FROM tbl_ChangeRequestStatus WHERE ChangeRequestStatusID = " & intRecordStatusID.ToString()
        End Select

        Dim db As Database = New SqlDatabase(strConnect)
        Dim oRst As SqlDataReader
        oRst = db.ExecuteReader(CommandType.Text, strSQL)
        If oRst.Read Then
            strRecordStatus = "" & oRst.Item("RecordStatusTitle")
        End If
        oRst.Close()
        oRst = Nothing
        Get_RecordStatus = strRecordStatus
    End Function

    Function ReCalcDueDateFromStalledDate(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal datDueDate As Date) As Date
        Dim oRst As SqlDataReader

        Dim datStalledDate As Date = Date.MinValue
        Dim datNewDueDate As Date = Date.MinValue

        ' Finds the most recent audit date with ActionID 17, 130 or 239 for record types 1, 4 or
        ' 8. The due date is moved forward by the seconds between that date and now. Example: due
        ' 12:00, entry at 09:00, now 11:00 gives 7200 seconds and a new due date of 14:00.
        Select Case intRecordTypeID
            Case 1
                strSQL = "SELECT TOP 1 ActionDate FROM tbl_CallAudit WHERE CallID = " & intRecordID.ToString & " AND ActionID = 17 ORDER BY ActionDate DESC"
            Case 4
                strSQL = "SELECT TOP 1 ActionDate FROM tbl_ProblemAudit WHERE ProblemID = " & intRecordID.ToString & " AND ActionID = 130 ORDER BY ActionDate DESC"
            Case 8
                strSQL = "SELECT TOP 1 ActionDate FROM tbl_ChangeRequestAudit WHERE ChangeRequestID = " & intRecordID.ToString & " AND ActionID = 239 ORDER BY ActionDate DESC"
        End Select

        Try
            Dim db As Database = New SqlDatabase(strConnect)
            oRst = db.ExecuteReader(CommandType.Text, strSQL)
            ' Date.MinValue is returned when no entry exists, the date is NULL or the query fails;
            ' DBUpdateCall uses that value to skip the update.
            datNewDueDate = Date.MinValue
            If oRst.Read Then
                If Not (IsDBNull(oRst.Item("ActionDate"))) Then
                    datStalledDate = oRst.Item("ActionDate")
                    datNewDueDate = DateAdd(DateInterval.Second, DateDiff(DateInterval.Second, datStalledDate, Now()), datDueDate)
                End If
            End If
            oRst.Close()
            oRst = Nothing
        Catch ex As Exception
        End Try

        Return datNewDueDate

    End Function

    ''' <summary>
    ''' Update the Record Due Date
    ''' </summary>
    ''' <param name="intRecordID"></param>
    ''' <param name="intRecordTypeID"></param>
    ''' <param name="intSiteID"></param>
    ''' <param name="datDueDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function UpdateRecordDueDate(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intSiteID As Integer, ByVal datDueDate As Date) As Boolean

        ' Writes the due date, clears DueDateNotification, and updates replication and
        ' last-updated on the record, then sets all ten escalation triggers to 0. Returns True
        ' only when each of the two updates changed exactly one row (2 in total). Errors are
        ' swallowed, leaving False or the first update's result.
        Dim intSysReplication As Integer = 0
        Dim intRowsAffected As Integer = 0
        Dim blnReturn As Boolean = False

        '/// Set System Replication on the Call.
        intSysReplication = Math.Pow(2, intSiteID)

        ' The DBTools date format is set before DBDateWriteFormat builds the quoted date literals
        ' below.
        DBTools.DBDateFormat = "yyyy/MM/dd HH:mm:ss"
        Select Case intRecordTypeID
            Case 1
                strSQL = "UPDATE tbl_Calls SET DueDateNotification = 0, DueDate = '" & DBTools.DBDateWriteFormat(datDueDate) & "', SysReplication = " & intSysReplication.ToString() & ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now()) & "' WHERE CallID=" & intRecordID.ToString()
            Case 4
                strSQL = "UPDATE tbl_Problems SET DueDateNotification = 0, DueDate = '" & DBTools.DBDateWriteFormat(datDueDate) & "', SysReplication = " & intSysReplication.ToString() & ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now()) & "' WHERE ProblemID=" & intRecordID.ToString()
            Case 8
                strSQL = "UPDATE tbl_ChangeRequests SET DueDateNotification = 0, DueDate = '" & DBTools.DBDateWriteFormat(datDueDate) & "', SysReplication = " & intSysReplication.ToString() & ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now()) & "' WHERE ChangeRequestID=" & intRecordID.ToString()
        End Select

        Dim objDB As SqlDatabase
        objDB = New SqlDatabase(strConnect)
        Try
            intRowsAffected = objDB.ExecuteNonQuery(CommandType.Text, strSQL)
            If intRowsAffected = 1 Then
                blnReturn = True
            Else
                blnReturn = False
            End If
        Catch ex As Exception
        End Try

        Select Case intRecordTypeID
            Case 1
                strSQL = "UPDATE tbl_CallEscalations SET Trigger1 = 0, Trigger2 = 0, Trigger3 = 0, Trigger4 = 0, Trigger5 = 0, Trigger6 = 0, Trigger7 = 0, Trigger8 = 0, Trigger9 = 0, Trigger10 = 0, SysReplication = " & intSysReplication.ToString() & " WHERE CallID=" & intRecordID.ToString()
            Case 4
                strSQL = "UPDATE tbl_ProblemEscalations SET Trigger1 = 0, Trigger2 = 0, Trigger3 = 0, Trigger4 = 0, Trigger5 = 0, Trigger6 = 0, Trigger7 = 0, Trigger8 = 0, Trigger9 = 0, Trigger10 = 0, SysReplication = " & intSysReplication.ToString() & " WHERE ProblemID=" & intRecordID.ToString()
            Case 8
                strSQL = "UPDATE tbl_ChangeRequestEscalations SET Trigger1 = 0, Trigger2 = 0, Trigger3 = 0, Trigger4 = 0, Trigger5 = 0, Trigger6 = 0, Trigger7 = 0, Trigger8 = 0, Trigger9 = 0, Trigger10 = 0, SysReplication = " & intSysReplication.ToString() & " WHERE ChangeRequestID=" & intRecordID.ToString()
        End Select
        Try
            intRowsAffected = intRowsAffected + objDB.ExecuteNonQuery(CommandType.Text, strSQL)
            If intRowsAffected = 2 Then
                blnReturn = True
            Else
                blnReturn = False
            End If
        Catch ex As Exception
        End Try

        objDB = Nothing
        Return blnReturn
    End Function

    ''' <summary>
    ''' Sets the status column of a call, problem or change request (types 1, 4 or 8), with the same
    ''' replication mask and last-updated stamp. Returns True when at least one row changed, and
    ''' False when nothing matched or an error was swallowed.
    ''' </summary>
    Function Update_RecordStatus(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intSiteID As Integer, ByVal intCallStatusID As Integer) As Boolean
        Dim blnUpdateSuccess As Boolean = False
        Dim intSysReplication As Integer = 0
        Dim strSQL As String = String.Empty
        Dim intRowsAffected As Integer = 0

        '/// Set System Replication on the Call.
        intSysReplication = Math.Pow(2, intSiteID)

        DBTools.DBDateFormat = "yyyy/MM/dd HH:mm:ss"

        Select Case intRecordTypeID
            Case 1
                strSQL = "UPDATE tbl_Calls SET CallStatusID = " & intCallStatusID.ToString() & ", SysReplication = " & intSysReplication.ToString() & ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now()) & "' WHERE CallID = " & intRecordID.ToString()
            Case 4
                strSQL = "UPDATE tbl_Problems SET ProblemStatusID = " & intCallStatusID.ToString() & ", SysReplication = " & intSysReplication.ToString() & ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now()) & "' WHERE ProblemID = " & intRecordID.ToString()
            Case 8
                strSQL = "UPDATE tbl_ChangeRequests SET ChangeRequestStatusID = " & intCallStatusID.ToString() & ", SysReplication = " & intSysReplication.ToString() & ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now()) & "' WHERE ChangeRequestID = " & intRecordID.ToString()
        End Select
        Try
            intRowsAffected = New SqlDatabase(strConnect).ExecuteNonQuery(CommandType.Text, strSQL)
        Catch ex As Exception
        End Try
        If (intRowsAffected > 0) Then
            blnUpdateSuccess = True
        End If

        Update_RecordStatus = blnUpdateSuccess

    End Function

    Public Sub DenyAccess()
        ' Server.Transfer ends this page's execution, so no code after any DenyAccess call runs.
        Server.Transfer("denied.aspx")
    End Sub

    Private Function IsSingleFolderName(ByVal strName As String) As Boolean
        ' Returns True only for a non-null name that contains no character from
        ' GetInvalidFileNameChars. Path separators and ":" are in that set, so a value such as
        ' "a\b" returns False and no attachments are read.
        If strName Is Nothing Then Return False
        Return strName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0
    End Function

End Class
