' Lets a signed-in approver view and change their own approval status on a change request, and
' records that change. Page_Load runs the session security check and reads the change request and
' approval log IDs, from the query string on first load and from hidden fields on postback. It
' then confirms that the approval log row's email matches the user's primary or alias email.
' Status checks on the request and on that approver row decide whether the form is shown with an
' error code or the postback is saved. A save also needs the hidden auth token to match the
' session token, after which Update_Click updates the log row, writes an audit entry and redirects
' to close.aspx.
Option Strict Off

Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Configuration
Imports System.Web.UI.HtmlControls
Imports System.Net.Mail
Imports Microsoft.VisualBasic
Imports AlreRen
Imports AlreRen.belroLor.Library
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Web.Mail


Partial Public Class ApprovalUpdate
    Inherits System.Web.UI.Page

#Region "Global Declerations"

    ''' <summary>
    ''' Read once per page instance and handed to every helper object and to SqlDatabase below.
    ''' </summary>
    Dim strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    ''' <summary>
    ''' Filled in Page_Load from the portal settings and used only in the audit record, so
    ''' Update_Click depends on Page_Load having run first.
    ''' </summary>
    Dim intSiteID As Integer = 0
    Dim oUtils1 As New AlreRen.belroLor.Library.utils1
    Public oPortalGlobalSettings As New PortalGlobalSettings

#End Region

#Region "Page Load"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim intChangeRequestID As Integer = 0
        Dim intApprovalLogID As Integer = 0
        Dim bolAccessOK As Boolean = False
        Dim bolDataCapable As Boolean = False
        Dim strPrimaryEmail As String = String.Empty
        Dim strPrimaryAliasEmail As String = String.Empty
        Dim oClientSecurity As New ClientSecurityTools
        ' Starts False so a first (non-postback) request only builds the form; only a postback
        ' sets it True, and the status checks can clear it again.
        Dim bolPerformUpdate As Boolean = False
        ' Zero means the statuses allow an update; 1 to 4 say which check blocked it and are
        ' written to a hidden field for the page.
        Dim intApproverErrorCode As Integer = 0

        intSiteID = oPortalGlobalSettings.SiteID

        '*************************************
        ' WEB SECURITY CHECK
        '*************************************
        oClientSecurity.ConnectionString = strConnect
        If oClientSecurity.RunCheck() Then
            bolAccessOK = True
            ' A passing RunCheck is taken to mean the session holds a ClientDetails; both emails
            ' are kept for the approver match further down.
            strPrimaryEmail = CType(Session("SYSTEM_USER"), ClientDetails).Email
            strPrimaryAliasEmail = CType(Session("SYSTEM_USER"), ClientDetails).AliasEmail
            If Not Page.IsPostBack Then
                authtoken.value = oUtils1.SimpleEncryptDecrypt(CType(Session("SYSTEM_USER"), ClientDetails).AuthToken, 28, 1)
            End If
        End If
        '*************************************
        ' END WEB SECURITY CHECK
        '*************************************

        If bolAccessOK = False Then
            ' Server.Transfer ends processing of this page, so nothing below runs after a failed
            ' check.
            DenyAccess()
        End If

        If Not Page.IsPostBack Then

            'Query String
            If IsNumeric(Request.QueryString("changerequestid")) = True Then
                ' A missing or non-numeric value leaves the ID at 0, which later sends the user to
                ' DenyAccess.
                intChangeRequestID = CType(Request.QueryString("changerequestid"), Integer)
            End If
            If IsNumeric(Request.QueryString("approvallogid")) = True Then
                intApprovalLogID = CType(Request.QueryString("approvallogid"), Integer)
            End If

            'Assign to Hidden
            hdnChangeRequestID.Value = intChangeRequestID.ToString
            ' These hidden fields carry the IDs to the postback, which reads them instead of the
            ' query string.
            hdnApprovalLogID.Value = intApprovalLogID.ToString

        Else

            'Perform Form Save
            bolPerformUpdate = True

            If IsNumeric(hdnChangeRequestID.Value) = True Then
                intChangeRequestID = CType(hdnChangeRequestID.Value, Integer)
            End If
            If IsNumeric(hdnApprovalLogID.Value) = True Then
                intApprovalLogID = CType(hdnApprovalLogID.Value, Integer)
            End If

        End If

        'Load Parent Change Request Object
        If intChangeRequestID <> 0 And intApprovalLogID <> 0 Then

            'Create Object
            Dim oChangeRequestDetails As New AlreRen.belroLor.Library.ChangeRequestDetails
            oChangeRequestDetails.ConnectionString = strConnect
            oChangeRequestDetails.ChangeRequestID = intChangeRequestID

            ' If the request cannot be loaded, bolDataCapable stays False and the user is denied.
            If oChangeRequestDetails.GetChangeRequestDetails() = True Then

                '*********************************************************************
                'Set Authentication Level
                '*********************************************************************

                Dim oSelectedApproverChangeRequest As New AlreRen.belroLor.Library.ChangeRequestDetails.ChangeRequestApprover
                oSelectedApproverChangeRequest = oChangeRequestDetails.GetChangeRequestApproverByApprovalLogID(intApprovalLogID)

                ' Either address may match, but a blank approver email never does; e.g. a user
                ' with an empty alias is not matched to an approver row whose email is empty.
                If (oSelectedApproverChangeRequest.Email = strPrimaryEmail Or oSelectedApproverChangeRequest.Email = strPrimaryAliasEmail) And oSelectedApproverChangeRequest.Email <> "" Then
                    bolDataCapable = True

                    '**************************************************
                    ' CHECK IF CHANGE IS CLOSED AND DENY ACCESS
                    '**************************************************
                    If oChangeRequestDetails.ApprovalStatusID = 4 Then
                        '-------------------------------------------
                        ' USER NOT PERMITTED TO AMEND THIS CHANGE
                        '-------------------------------------------
                        bolPerformUpdate = False
                        ' The request itself is closed, so the form is rebuilt with code 1 and
                        ' nothing is saved.
                        intApproverErrorCode = 1
                        '-------------------------------------------
                    ElseIf oChangeRequestDetails.ApprovalStatusID = 2 Or oChangeRequestDetails.ApprovalStatusID = 5 Then
                        '--------------------------------------------------------------------
                        ' APPROVAL STATUS FOR THIS CHANGE REQUEST IS CURRENTLY IN PROGRESS
                        '--------------------------------------------------------------------
                        If oSelectedApproverChangeRequest.ApprovalStatusID = 4 Then
                            '----------------------------
                            ' THIS APPROVAL IS CLOSED
                            '----------------------------
                            bolPerformUpdate = False
                            ' The request is open but this approver's own entry is closed.
                            intApproverErrorCode = 2
                        ElseIf oSelectedApproverChangeRequest.ApprovalStatusID = 2 Or oSelectedApproverChangeRequest.ApprovalStatusID = 5 Then
                            '------------------------------------------------------------------
                            ' THIS APPROVAL IS IN PROGRESS, 5 = AWAITING AUTO-APPROVAL STATUS
                            '------------------------------------------------------------------
                            intApproverErrorCode = 0
                        Else
                            '-----------------------------------------------------------------
                            ' THIS APPROVAL IS NOT IN PROGRESS WHICH IS A DATA INTEGRITY ISSUE
                            '-----------------------------------------------------------------
                            bolPerformUpdate = False
                            ' Any approver status other than 2, 4 or 5 on an open request ends up
                            ' here.
                            intApproverErrorCode = 3
                        End If
                    Else
                        '-------------------------------------------------------
                        ' APPROVAL IS NOT IN ITS FINAL STATE NOT YET APPROVED
                        '-------------------------------------------------------
                        bolPerformUpdate = False
                        ' Request statuses other than 2, 4 or 5 block the save with code 4.
                        intApproverErrorCode = 4
                    End If
                    '**************************************************
                    ' END CHECK IF CHANGE IS CLOSED AND DENY ACCESS
                    '**************************************************
                Else
                    bolDataCapable = False
                End If

                ' True on first load for any matched approver, and on postback only when a check
                ' blocked the save; a save that goes ahead skips this because Update_Click
                ' redirects away.
                If bolDataCapable = True And bolPerformUpdate = False Then

                    'Build Form Information
                    Set_ApproverStatus(oSelectedApproverChangeRequest.ApprovalStatusID)
                    txtSubject.Text = oChangeRequestDetails.ChangeRequest
                    ' The body is cleared each time the form is built, so earlier text is not
                    ' shown again.
                    txtHTMLDocument.Value = ""
                    hdnApproverErrorCode.Value = intApproverErrorCode.ToString
                End If

                oSelectedApproverChangeRequest = Nothing
                '*********************************************************************
                'End Set Authentication Level
                '*********************************************************************

            Else
                bolDataCapable = False
            End If
            oChangeRequestDetails = Nothing

        Else
            bolDataCapable = False
        End If

        ' Covers zero IDs, a request that failed to load and an approver email mismatch.
        If bolDataCapable = False Then
            DenyAccess()
            Exit Sub
        End If

        Dim utils1 As New AlreRen.belroLor.Library.utils1
        Dim strHTTPAuthToken As String = authtoken.value
        strHTTPAuthToken = utils1.SimpleEncryptDecrypt(strHTTPAuthToken, 28, 2)

        ' Case-insensitive comparison; if the tokens differ, the update is skipped without any
        ' message.
        If String.Compare(CType(Session("SYSTEM_USER"), ClientDetails).AuthToken, strHTTPAuthToken, True) = 0 Then
            If bolPerformUpdate = True Then
                'Perform Update
                Update_Click(strPrimaryEmail, intChangeRequestID, intApprovalLogID)
            End If
        End If

    End Sub
#End Region

#Region " Update_Click "
    ''' <summary>
    ''' Saves the chosen status to the approval log row, then writes an audit entry, and always
    ''' finishes by redirecting to close.aspx.
    ''' </summary>
    Sub Update_Click(ByVal PrimaryEmail As String, ByVal intChangeRequestID As Integer, ByVal intApprovalLogID As Integer)

        Dim strSQL As String = String.Empty
        Dim intApprovalStatusID As Integer = 0
        Dim strChangeRequestApproverNote As String = String.Empty
        Dim strApproverSubject As String = String.Empty
        Dim strApproverHTMLDocument As String = String.Empty

        If intChangeRequestID <> 0 And intApprovalLogID <> 0 Then

            'Assign Values from Form Post
            intApprovalStatusID = CType(lstApprovalStatus.Value, Integer)
            ' Both texts pass through CheckForScript before they are stored in the audit log.
            strApproverSubject = SystemWebTools.CheckForScript(txtSubject.Text)
            strApproverHTMLDocument = SystemWebTools.CheckForScript(txtHTMLDocument.Value)

            'Update SQL Record for Approver List
            Dim oDB As New SqlDatabase(strConnect)

            ' The invariant-culture format keeps the timestamp the same whatever the server
            ' culture is, and matching both IDs means only a log row belonging to this request is
            ' updated.
            strSQL = "UPDATE tbl_ChangeRequestApprovalLog " &
                      "SET LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " &
                      "ApprovalStatusID = " & intApprovalStatusID.ToString &
                    " WHERE ApprovalLogID = " & intApprovalLogID.ToString &
                    " AND ChangeRequestID = " & intChangeRequestID.ToString

            oDB.ExecuteNonQuery(CommandType.Text, strSQL)
            oDB = Nothing

            'Write Audit Record
            Dim oChangeRequestActionDetails As New AlreRen.belroLor.Library.ChangeRequestActionDetails
            oChangeRequestActionDetails.ConnectionString = strConnect

            ' The request ID, site ID, approver email, subject and body vary per call; every other
            ' argument is a fixed value.
            oChangeRequestActionDetails.Update_AuditLog((intChangeRequestID), 0, intSiteID, 261, 1, "Approver Update", PrimaryEmail, "", "", "", strApproverSubject, strApproverHTMLDocument, "", 0, 0, 1, 1, "")
            oChangeRequestActionDetails = Nothing

        End If

        ' Runs even when either ID is zero and nothing was saved.
        Response.Redirect("close.aspx")

    End Sub
#End Region

#Region "Populate List Boxes"

    'Status
    Public Function Set_ApproverStatus(ByVal intListValue As Integer) As Boolean

        Dim oSystemWebTools As New SystemWebTools
        oSystemWebTools.ConnectionString = strConnect
        ' Offers only statuses 1, 2, 3 and 5, sorted by name, with intListValue preselected.
        oSystemWebTools.Set_HTMLListBox(lstApprovalStatus, "SELECT tbl_ChangeRequestApproverStatus.ApprovalStatusID, tbl_ChangeRequestApproverStatus.ApprovalStatus FROM tbl_ChangeRequestApproverStatus WHERE ApprovalStatusID IN (1, 2, 3, 5) ORDER BY ApprovalStatus", "ApprovalStatusID", "ApprovalStatus", False, intListValue)

        ' Always True; Page_Load ignores the result.
        Return True

    End Function

#End Region

#Region "Deny Access"

    Sub DenyAccess()
        ' Hands the request to denied.aspx and stops this page.
        Server.Transfer("denied.aspx")
    End Sub

#End Region

End Class
