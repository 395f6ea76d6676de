Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
''' <summary>
''' Shows one audit entry (action) of a call after a client security check: its description,
''' message, address fields and attachment links. On the first request Page_Load picks the entry,
''' either from an explicit reqactioncount or, given a callid, from the lowest unread email entry
''' that GetLastUnreadEmail finds. It then loads that entry and fills the controls.
''' BuildAttachmentLinks turns the rows from GetAttachmentList into links to getattachment.aspx. All
''' database calls use strConnect, which Page_Load sets first; nothing is loaded on postback.
''' </summary>
Public Class CallAuditDetails
    Inherits System.Web.UI.Page

    'Variables
    Dim strSQL As String = String.Empty
    ''' <summary>
    ''' Set from the portal settings at the start of Page_Load; GetAttachmentList and
    ''' GetLastUnreadEmail connect with it, so they must run after that assignment.
    ''' </summary>
    Dim strConnect As String = String.Empty

    Dim intRegionID As Integer = 0
    Dim blnEmailResolveAndClose As Boolean = False
    ''' <summary>
    ''' Chooses the requestor placeholders put before the To field: 1 primary, 2 secondary, 3 both.
    ''' </summary>
    Dim intEmailRequestors As Integer = 0

    'Sites
    Dim intSiteID As Integer = 0

    Dim oClientSecurityCheck As ClientSecurityTools = New ClientSecurityTools()
    Dim oUtils1 As AlreRen.belroLor.Library.utils1 = New AlreRen.belroLor.Library.utils1()

    Public oActionDetails1 As AlreRen.belroLor.Library.ActionDetails = New AlreRen.belroLor.Library.ActionDetails()
    Public oPortalGlobalSettings As PortalGlobalSettings = New PortalGlobalSettings()
    Public oGlobalSettings As AlreRen.belroLor.Library.GlobalSettings = New AlreRen.belroLor.Library.GlobalSettings()
    ''' <summary>
    ''' Constructed only once the security check passes, since it needs the signed-in user's system
    ''' ID.
    ''' </summary>
    Public oDateFormatTools As AlreRen.belroLor.Library.DateFormatTools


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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Put user code to initialize the page here

        Dim blnExit As Boolean = True
        ' Becomes True only when the action record loads and the user may view its call; it
        ' chooses between filling the page and the denied or no-unread branch.
        Dim blnProceed As Boolean = False
        Dim intCallID As Integer = 0
        Dim intActionCount As Integer = 0

        'Set Global variables
        strConnect = oPortalGlobalSettings.ConnectionString
        intRegionID = oPortalGlobalSettings.Region
        'Set Page Level variabels via oGlobalSettings
        intSiteID = oPortalGlobalSettings.SiteID
        blnEmailResolveAndClose = oGlobalSettings.EmailResolveAndClose
        intEmailRequestors = oGlobalSettings.EmailRequestors

        oClientSecurityCheck.ConnectionString = oGlobalSettings.ConnectionString
        oUtils1.ConnectionString = oGlobalSettings.ConnectionString

        'Check security
        If (oClientSecurityCheck.RunCheck() = False) Then
            ' Response.Redirect with one argument ends the response, so the code below does not
            ' run for a denied user.
            Response.Redirect("denied.aspx")
        Else
            oDateFormatTools = New AlreRen.belroLor.Library.DateFormatTools(strConnect, oClientSecurityCheck.ClientDetails.SystemUserID)
        End If

        blnProceed = False

        If Me.Page.IsPostBack = False Then

            'Confirm intActionCount
            If IsNumeric(Request.QueryString("reqactioncount")) = True Then
                ' An explicit action count takes precedence, because GetLastUnreadEmail only
                ' overwrites intActionCount while it is still 0.
                intActionCount = CInt(Request.QueryString("reqactioncount"))
                navButton.Visible = False
            End If

            'Get CallID from QueryString
            If IsNumeric(Request.QueryString("callid")) = True Then
                'get the last action count email of that call id
                Dim oCallDetail As New AlreRen.belroLor.Library.CallDetails()
                oCallDetail.ConnectionString = strConnect
                ' Query string lookups in ASP.NET ignore case, so CallID here reads the same value
                ' that callid was checked against.
                oCallDetail.CallID = CInt(Request.QueryString("CallID"))
                If oCallDetail.GetCallDetails() Then
                    ' A count of exactly 1 means only one unread email remains for the call, so
                    ' the navigation button is hidden.
                    If GetLastUnreadEmail(oCallDetail.CallID, intActionCount) = 1 Then
                        navButton.Visible = False
                    End If
                    hdnCallID.Value = oCallDetail.CallID.ToString()
                    If intActionCount = 0 Then
                        ' -1 marks the case with no unread emails and no explicit count; the else
                        ' branch below reports it as "No more unread emails" rather than
                        ' transferring to denied.aspx.
                        intActionCount = -1
                        hdnCallID.Value = ""
                    End If

                End If
                oCallDetail = Nothing
            End If

            'If ActionCount > 0 then try and get the ActionDetails record
            If (intActionCount > 0) Then
                oActionDetails1.Region = intRegionID
                oActionDetails1.ConnectionString = strConnect

                ' The call ID comes from the loaded entry itself, so the permission check applies
                ' to the call that owns the action, not to the callid parameter.
                If oActionDetails1.Get_ActionDetails(intActionCount) Then
                    blnProceed = True
                    intCallID = oActionDetails1.CallID
                    hdnActionCount.Value = intActionCount.ToString()
                    'Check user can view this call
                    If oClientSecurityCheck.UserCanViewCall(intCallID, oClientSecurityCheck.ClientDetails.SystemUserID) = False Then
                        blnProceed = False
                    End If
                End If

            End If

            If blnProceed Then
                If oActionDetails1.IsUnread = 1 Then
                    'if email is unread change to read
                    'Set the isunread flag
                    oActionDetails1.MarkAsRead(intActionCount, intSiteID)
                End If

                divAuditFlags.InnerHtml = divAuditFlags.InnerHtml & "<img src=""images/blank.png"" align=""absmiddle"" alt="""" title="""" hspace=""4"" vspace=""0"" border=""0"" />"

                'Display the Description
                If oPortalGlobalSettings.CheckBodyForHTML Then
                    ' The description is always HTML-encoded, with carriage returns turned into
                    ' <br />. Text that HTMLCheck flags as markup, or any text when
                    ' CheckBodyForHTML is off, is first reduced by HTMLToPlainText.
                    If oUtils1.HTMLCheck(oActionDetails1.Description) = False Then
                        ' For example, "a<b", a CR LF pair and then "c" becomes "a&lt;b<br />"
                        ' followed by the line feed and "c".
                        divDescription.InnerHtml = Replace(System.Web.HttpUtility.HtmlEncode(oActionDetails1.Description), vbCr, "<br />")
                    Else
                        ' Markup is reduced to its text, so only text reaches the page
                        divDescription.InnerHtml = Replace(System.Web.HttpUtility.HtmlEncode(oUtils1.HTMLToPlainText(oActionDetails1.Description)), vbCr, "<br />")
                    End If
                Else
                    divDescription.InnerHtml = Replace(System.Web.HttpUtility.HtmlEncode(oUtils1.HTMLToPlainText(oActionDetails1.Description)), vbCr, "<br />")
                End If

                'Display the Message
                'iframe developed to prevent script from trying to create new tab from iframe without permissions
                If oPortalGlobalSettings.CheckBodyForHTML Then
                    ' Unlike the description, the message keeps its markup: it is encoded only
                    ' when CheckBodyForHTML is on and HTMLCheck finds no HTML.
                    If oUtils1.HTMLCheck(oActionDetails1.Message) = False Then
                        hdnMessage.Value = Replace(System.Web.HttpUtility.HtmlEncode(oActionDetails1.Message), vbCr, "<br />")
                    Else
                        hdnMessage.Value = oActionDetails1.Message
                    End If
                Else
                    hdnMessage.Value = oActionDetails1.Message
                End If

                'Form variables now part of ActionDetails
                txtFrom.Text = oActionDetails1.MailFrom

                ' Actions 15, 21, 22 and 31 prefix requestor placeholders to MailTo; 16 does so
                ' only when EmailResolveAndClose is on; all other actions show MailTo as stored.
                Select Case oActionDetails1.ActionID

                    Case 15, 21, 22, 31 'New/Updated Request, New request created by email, Re-Open Request

                        ' For a value outside 1 to 3 no case matches and txtTo keeps its existing
                        ' text; for example, 3 with MailTo X gives "<Primary Requestor>;
                        ' <Secondary Requestor>; X".
                        Select Case intEmailRequestors

                            Case 1

                                txtTo.Text = "<Primary Requestor>; " & oActionDetails1.MailTo

                            Case 2

                                txtTo.Text = "<Secondary Requestor>; " & oActionDetails1.MailTo

                            Case 3

                                txtTo.Text = "<Primary Requestor>; <Secondary Requestor>; " & oActionDetails1.MailTo

                        End Select

                    Case 16 'Close Request

                        ' With EmailResolveAndClose off, closing entries leave txtTo unassigned.
                        If blnEmailResolveAndClose = True Then

                            Select Case intEmailRequestors

                                Case 1

                                    txtTo.Text = "<Primary Requestor>; " & oActionDetails1.MailTo

                                Case 2

                                    txtTo.Text = "<Secondary Requestor>; " & oActionDetails1.MailTo

                                Case 3

                                    txtTo.Text = "<Primary Requestor>; <Secondary Requestor>; " & oActionDetails1.MailTo

                            End Select

                        End If

                    Case 26

                        txtTo.Text = oActionDetails1.MailTo

                    Case Else

                        txtTo.Text = oActionDetails1.MailTo

                End Select

                txtCc.Text = oActionDetails1.MailCc
                txtBcc.Text = oActionDetails1.MailBcc

                'Attachments
                divAttachments.InnerHtml = BuildAttachmentLinks(intActionCount)

                If oGlobalSettings.UserAccessAudit Then
                    ' Records this view against the ActionCount only when UserAccessAudit is on;
                    ' the 3 and the zero and empty arguments are passed as fixed values.
                    oClientSecurityCheck.SetUserAccessAudit(oClientSecurityCheck.ClientDetails.SystemUserID, intActionCount, 3, 0, 0, "")
                End If

                ' A nonzero LinkID appends the task, e.g. "Audit Details [ label 120 | Task Number
                ' 7 ]".
                If oActionDetails1.LinkID = 0 Then
                    LiteralTitle.Text = "Audit Details [ " & CStr(oGlobalSettings.SysLabels("SysLabel2")) & " " & intCallID.ToString() & " ]"
                Else
                    LiteralTitle.Text = "Audit Details [ " & CStr(oGlobalSettings.SysLabels("SysLabel2")) & " " & intCallID.ToString() & " | Task Number " & oActionDetails1.LinkID.ToString() & " ]"
                End If
                LiteralTitle.DataBind()

                Page.DataBind()
            Else
                ' intCallID is set only once an action record loads, so in the no-unread case the
                ' title shows 0.
                LiteralTitle.Text = "Audit Details [ " & CStr(oGlobalSettings.SysLabels("SysLabel2")) & " " & intCallID.ToString() & " ]"

                If intActionCount = -1 Then
                    navButton.Visible = False
                    lblSysMsg.Text = "No more unread emails"
                    divContent.Visible = False
                Else
                    ' A non-numeric or absent reference, an entry that did not load, or a call the
                    ' user may not view all end here; Server.Transfer serves denied.aspx under the
                    ' current URL.
                    Server.Transfer("denied.aspx")
                End If

                Page.DataBind()
            End If

        End If

    End Sub

    ''' <summary>
    ''' For each row that has a SeqNum and a file name, adds an icon and a link carrying siteid,
    ''' recordtypeid 1, actioncount and seqnum, with ";&amp;nbsp;" between links.
    ''' </summary>
    Public Function BuildAttachmentLinks(ByVal intActionCount As Integer) As String

        'Added intSiteID column
        'The hyperlink defined here should not be specific to a virtual directory & can be resolved
        'by the provider depending on the site config.

        'Define temp sb as String not stringbuilder!
        Dim strSB As String = ""
        Dim i As Integer = 0
        Dim intSeqNum As Integer = 0
        Dim strTempSize As String = ""
        Dim intTempSize As Integer = 0
        Dim intSiteID As Integer = 0
        Dim strSiteID As String = ""

        'Number of attachment links built
        Dim intAttachmentCount As Integer = 0

        'New DataSet and get Attachment List
        Dim objAttachDataSet As New DataSet

        ' -1 is the no-unread marker from Page_Load; in that case no query runs and the result is
        ' "No Attachments".
        If intActionCount <> -1 Then

            objAttachDataSet.Clear()
            objAttachDataSet = GetAttachmentList(intActionCount)

            ' Rows.Count - 1 is the last index, so an empty table gives -1 and the loop body never
            ' runs.
            Dim numRows As Integer = objAttachDataSet.Tables(0).Rows.Count() - 1

            i = 0
            Do While i <= numRows

                If Not IsDBNull(objAttachDataSet.Tables(0).Rows(i).Item("SeqNum")) Then
                    intSeqNum = CType(objAttachDataSet.Tables(0).Rows(i)("SeqNum"), Integer)
                Else
                    intSeqNum = -1
                End If

                If Not IsDBNull(objAttachDataSet.Tables(0).Rows(i).Item("FileSize")) Then
                    intTempSize = CType(objAttachDataSet.Tables(0).Rows(i)("FileSize"), Integer)
                Else
                    intTempSize = 0
                End If

                strTempSize = ""

                'Adding display of file size
                If intTempSize <= 1024 Then
                    strTempSize = "(" & intTempSize.ToString & " bytes)"
                Else
                    ' Sizes up to 1024 are shown in bytes; above that, CInt rounds the KB value,
                    ' e.g. 5000 gives 4.88 and "(5 KB)", while 2560 gives 2.5 and rounds to even
                    ' as "(2 KB)".
                    strTempSize = "(" & (CInt(intTempSize / 1024)).ToString & " KB)"
                End If

                'Pick up SiteID
                If Not IsDBNull(objAttachDataSet.Tables(0).Rows(i).Item("SiteID")) Then
                    intSiteID = CType(objAttachDataSet.Tables(0).Rows(i)("SiteID"), Integer)
                    strSiteID = intSiteID.ToString
                Else
                    'Clears the value stored from the previous iteration
                    strSiteID = ""
                End If

                'Added siteid
                'Only display if file still exists
                If intSeqNum <> -1 Then

                    If Not IsDBNull(objAttachDataSet.Tables(0).Rows(i).Item("Filename")) Then

                        ' The separator goes only before the second and later links, so nothing
                        ' trails the last one.
                        If strSB <> "" Then
                            strSB = strSB & ";&nbsp;"
                        End If

                        'Added request querystring of ActionCount
                        'siteid added and final .aspx added for IIS7
                        strSB = strSB & "<img src='images/attach1.png' width='15' height='16' border='0' alt='Click to view attachment, right-click to save' hspace='2' vspace='0'/>" & "<a href='getattachment.aspx?siteid=" & strSiteID & "&recordtypeid=1&actioncount=" & intActionCount.ToString() & "&seqnum=" & intSeqNum.ToString() & "' target='_blank'>" & System.Web.HttpUtility.HtmlEncode(CStr(objAttachDataSet.Tables(0).Rows(i)("Filename"))) & "&nbsp;" & strTempSize & "</a>"

                        intAttachmentCount += 1
                    End If
                End If
                i = i + 1

            Loop

        End If

        objAttachDataSet.Dispose()
        objAttachDataSet = Nothing

        'With no links the text is "No Attachments"
        If strSB = "" Then
            BuildAttachmentLinks = "No Attachments"
        Else
            ' Every single quote in the built string becomes a double quote, so the single-quoted
            ' attributes end up double-quoted.
            BuildAttachmentLinks = Replace(strSB, "'", """")
        End If

    End Function

    'Returns the attachments of one audit entry (ActionCount)
    Public Function GetAttachmentList(ByVal intActionCount As Integer) As DataSet

        'Declare variables - Database, DBCommand and Dataset
        Dim db As Database
        Dim dbCommand As DbCommand
        Dim strSQL As String

        Dim objAttachDataSet As New DataSet

        db = New SqlDatabase(strConnect)

        'Changed tbl_CallAttach to tbl_CallAuditAttach
        strSQL = "SELECT SeqNum, FileName, FileSize, SiteID FROM tbl_CallAuditAttach " & _
                  "WHERE ActionCount = @ActionCount ORDER BY SeqNum"

        ' ActionCount is bound as a parameter, and the rows are ordered by SeqNum, so the links
        ' appear in sequence order.
        dbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(dbCommand, "@ActionCount", DbType.Int32, intActionCount)
        dbCommand.CommandTimeout = oGlobalSettings.SQLCommandTimeout

        objAttachDataSet = db.ExecuteDataSet(dbCommand)
        dbCommand.Dispose()

        GetAttachmentList = objAttachDataSet

    End Function

    'Checks whether there are still unread emails, and returns the oldest intActionCount of that email
    Public Function GetLastUnreadEmail(ByVal intCallID As Integer, ByRef intActionCount As Integer) As Integer

        Dim db As Database
        Dim dbCommand As DbCommand
        Dim dr As SqlDataReader

        Dim intCount As Integer = 0   'Number of emails

        ' This assigns the page-level strSQL. The ascending sort makes the first row read the
        ' lowest unread ActionCount of the call among action types 19, 32, 76 and 263.
        strSQL = "SELECT ActionCount FROM tbl_CallAudit WHERE ActionID IN (19, 32, 76, 263) AND IsUnread = 1 AND CallID = @CallID ORDER BY ActionCount"

        db = New SqlDatabase(strConnect)
        dbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(dbCommand, "@CallID", DbType.Int32, intCallID)
        dbCommand.CommandTimeout = oGlobalSettings.SQLCommandTimeout
        dr = CType(db.ExecuteReader(dbCommand), SqlDataReader)
        ' Every row is counted, but intActionCount is taken only while it is still 0, so a
        ' caller's nonzero value is kept. For example, unread entries 40 and 52 with an input of 0
        ' give intActionCount 40 and a return value of 2.
        Do While dr.Read()
            intCount += 1
            If intActionCount = 0 Then
                If Not IsDBNull(dr("ActionCount")) Then
                    intActionCount = CType(dr("ActionCount"), Integer)
                End If
            End If

        Loop

        dr.Close()
        dr = Nothing
        dbCommand.Dispose()

        GetLastUnreadEmail = intCount
    End Function

End Class
