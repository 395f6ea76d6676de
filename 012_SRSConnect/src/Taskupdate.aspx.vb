' Lets a signed-in client view and update one task on a web form. Page_Load runs the security
' check, loads the session user and puts its token into the hidden authtoken field. On first load
' it checks that the client may update the task, fills the form through SetForm and keeps the task
' ID in a hidden field. On postback it reads that ID back and repeats the permission check. It
' calls Update_Click only when the token sent back through the hidden field matches the session
' user's token. Update_Click loads a separate copy of the task for the audit log, then copies the
' form values onto oTaskDetails and saves.
Imports System
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports AlreRen.belroLor.Library

Public Class TaskUpdate
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Read from the DSN connection string for each page instance and handed to each library object
    ''' here that reads or writes the database.
    ''' </summary>
    Dim strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    'Global variables
    Dim intRegionID As Integer = 0
    Dim strContactID As String = String.Empty
    Dim strUsername As String = String.Empty
    Dim strPrimaryEmail As String = String.Empty
    Dim strAliasEmail As String = String.Empty

    Public oTaskDetails As New TaskDetails
    Dim intTaskID As Integer = 0
    Dim oClientSecurityCheck As New ClientSecurityTools
    Dim oClientDetails As New ClientDetails
    ''' <summary>
    ''' Created only after a successful security check; Update_Click uses it to timestamp appended
    ''' notes, so it must be set before the update path runs.
    ''' </summary>
    Dim oDateFormat As DateFormatTools
    Dim oUtils1 As New AlreRen.belroLor.Library.utils1
    ''' <summary>
    ''' Filled from hdnGeoLocation on postback and passed to GenerateAuditLogs.
    ''' </summary>
    Dim strGeoLocation As String = String.Empty

    Public oGlobalSettings As New GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        intRegionID = oPortalGlobalSettings.Region

        oClientSecurityCheck.ConnectionString = strConnect
        oTaskDetails.ConnectionString = strConnect
        oClientDetails.ConnectionString = strConnect

        'Security check
        If oClientSecurityCheck.RunCheck Then
            'Get user details   
            oClientDetails = Session("SYSTEM_USER")
            ' From here oClientDetails is the session's object, not the instance configured above,
            ' so the ID and both email addresses are those of the logged-in user.
            strContactID = oClientDetails.ClientID
            strUsername = oClientDetails.Username
            strPrimaryEmail = oClientDetails.Email
            strAliasEmail = oClientDetails.AliasEmail

            'Set up the auth token
            authtoken.Value = oUtils1.SimpleEncryptDecrypt(oClientDetails.AuthToken, 28, 1)

            'Set up date format
            oDateFormat = New AlreRen.belroLor.Library.DateFormatTools(strConnect, strContactID)
            oDateFormat.Region = intRegionID
        Else
            'Invalid user
            Server.Transfer("logon1.aspx")
        End If

        ' On first load the task ID comes from the query string; a missing or non-numeric taskid
        ' leaves it at 0, and 0 goes through the same permission check.
        If Not Page.IsPostBack Then
            If IsNumeric(Request.QueryString("taskid")) Then
                intTaskID = CInt(Request.QueryString("taskid"))
            End If

            'Check if client can update this task
            If Not oClientSecurityCheck.ClientCanUpdateTask(intTaskID, strPrimaryEmail, strAliasEmail) Then
                ' DenyAccess uses Server.Transfer, which ends the current request, so SetForm is
                ' not reached for a client without rights.
                DenyAccess()
            End If
            SetForm(intTaskID)
            pnlPanel2.Visible = False
            ' Kept in a hidden field because intTaskID is not preserved between requests.
            hdnTaskID.Value = intTaskID.ToString
        Else
            ' On postback the task ID comes from the hidden field instead of the query string, so
            ' the permission check is repeated on that value.
            strGeoLocation = hdnGeoLocation.Value
            If IsNumeric(hdnTaskID.Value) Then
                intTaskID = CInt(hdnTaskID.Value)
            End If
            'Check if client can update this task
            If Not oClientSecurityCheck.ClientCanUpdateTask(intTaskID, strPrimaryEmail, strAliasEmail) Then
                DenyAccess()
            End If

            'Check the authtoken
            Dim oUtils As New utils1
            Dim strCheckToken As String = authtoken.Value
            strCheckToken = oUtils.SimpleEncryptDecrypt(strCheckToken, 28, 2)
            If String.Compare(oClientDetails.AuthToken, strCheckToken, True) = 0 Then
                Update_Click(intTaskID)
            End If
        End If

        ' Binding runs on every request, after Update_Click when one ran.
        Page.DataBind()
    End Sub

    ''' <summary>
    ''' Loads the task and prepares the controls. A task at status 8 gets the read-only flag and no
    ''' OK button. The workflow rules may then lock the form further. Finally the status, percent
    ''' and risk lists are filled with the task's current values selected.
    ''' </summary>
    Sub SetForm(ByVal intTaskID As Integer)
        oTaskDetails.TaskID = intTaskID
        oTaskDetails.GetTaskDetails()

        spanWorkflowTask.Visible = False
        spanReadOnly.Visible = False

        If oTaskDetails.ActionStatusID = 8 Then
            'Task is closed - apply read only
            hdnReadOnly.Value = "1"
            spanReadOnly.Visible = True
            btnOK.Visible = False
        Else
            hdnReadOnly.Value = ""
        End If

        'Check Workflow conditions
        ApplyWorkflowChecks(oTaskDetails.WorkflowPredecessorID, oTaskDetails.WorkflowSuccessorID, oTaskDetails.ActionStatusID)

        'Display the form
        Dim oSystemWebTools As New SystemWebTools
        oSystemWebTools.ConnectionString = strConnect

        ' Status 8 is excluded here, so the list never offers the status the form treats as
        ' closed.
        oSystemWebTools.Set_ListBox(lstStatus, "SELECT ActionStatusID, ActionStatus FROM tbl_ActionStatus WHERE ActionStatusID NOT IN (8) ORDER BY ActionStatus", "ActionStatusID", "ActionStatus", False, oTaskDetails.ActionStatusID)
        Set_PercentComplete(oTaskDetails.PercentComplete)
        ' A row with ID 0 is added as the placeholder; Update_Click stores an empty Risk text when
        ' 0 is posted.
        oSystemWebTools.Set_ListBox(lstRisk, "SELECT 0 AS RiskID, '{ Select Below }' AS Risk UNION SELECT RiskID, Risk FROM tbl_ActionRisk ORDER BY Risk", "RiskID", "Risk", False, oTaskDetails.RiskID)
    End Sub

    ''' <summary>
    ''' Saves the posted form onto the task. oCurrentTaskDetails is a separate load of the same
    ''' task, taken before any change, so GenerateAuditLogs can compare old with new. A task that
    ''' fails to load or is at status 8 is left unchanged, yet Panel2 is shown in every case.
    ''' </summary>
    Public Sub Update_Click(ByVal intTaskID As Integer)
        Dim strNotes As String = String.Empty
        Dim strResolution As String = String.Empty
        Dim strReasonForRejection As String = String.Empty

        'Audit Logs
        Dim oCurrentTaskDetails As New TaskDetails
        oCurrentTaskDetails.ConnectionString = strConnect
        oCurrentTaskDetails.TaskID = intTaskID
        oCurrentTaskDetails.GetTaskDetails()
        oCurrentTaskDetails.GetTaskEscalations()

        oTaskDetails.TaskID = intTaskID
        If oTaskDetails.GetTaskDetails() Then
            'Do not do anything if task is closed
            If oTaskDetails.ActionStatusID <> 8 Then
                oTaskDetails.GetTaskEscalations()
                ' Each list overrides the stored value only when it posts a number, so an empty
                ' selection keeps what the task already had.
                If IsNumeric(lstStatus.SelectedValue) Then
                    oTaskDetails.ActionStatusID = CInt(lstStatus.SelectedValue)
                    oTaskDetails.ActionStatus = lstStatus.SelectedItem.Text
                End If
                If IsNumeric(lstPercentComplete.SelectedValue) Then
                    oTaskDetails.PercentComplete = CInt(lstPercentComplete.SelectedValue)
                End If
                If IsNumeric(lstRisk.SelectedValue) Then
                    oTaskDetails.RiskID = CInt(lstRisk.SelectedValue)
                    If oTaskDetails.RiskID <> 0 Then
                        oTaskDetails.Risk = lstRisk.SelectedItem.Text
                    Else
                        oTaskDetails.Risk = ""
                    End If
                End If

                strNotes = SystemWebTools.CheckForScript(txtNotes.Value)
                strResolution = SystemWebTools.CheckForScript(txtResolution.Value)
                strReasonForRejection = SystemWebTools.CheckForScript(txtReasonForRejection.Value)

                ' With AppendTaskNotes at 1, new text is prefixed with a timestamp and placed
                ' above the old notes, as in stamp + ": Fixed<br />" + old notes; otherwise it
                ' replaces them. Blank input leaves notes untouched.
                If strNotes <> "" Then
                    If oPortalGlobalSettings.AppendTaskNotes = 1 Then
                        oTaskDetails.Notes = oDateFormat.DisplayFormat(Now, True) & ": " & strNotes & "<br />" & oTaskDetails.Notes
                    Else
                        oTaskDetails.Notes = strNotes
                    End If
                End If
                If strResolution <> "" Then
                    If oPortalGlobalSettings.AppendTaskNotes = 1 Then
                        oTaskDetails.Resolution = oDateFormat.DisplayFormat(Now, True) & ": " & strResolution & "<br />" & oTaskDetails.Resolution
                    Else
                        oTaskDetails.Resolution = strResolution
                    End If
                End If
                If strReasonForRejection <> "" Then
                    oTaskDetails.ReasonForRejection = strReasonForRejection
                End If

                oTaskDetails.HDUserID = -1
                ' The audit log is built before SetTaskDetails, so it compares the unchanged copy
                ' with the in-memory edits before they are written.
                oTaskDetails.GenerateAuditLogs(oCurrentTaskDetails, oTaskDetails, oGlobalSettings, strGeoLocation, strPrimaryEmail)
                oTaskDetails.SetTaskDetails()
                oTaskDetails.SetTaskEscalations()
            End If
        End If
        oCurrentTaskDetails = Nothing

        pnlPanel1.Visible = False
        pnlPanel2.Visible = True
        btnOK.Visible = True
        ' With the hidden ID cleared, a further postback parses no number and intTaskID stays 0
        ' for the permission check.
        hdnTaskID.Value = ""
    End Sub

    ''' <summary>
    ''' Decides whether a workflow task's status may be changed. A task whose own status is 1 or 7
    ''' is made fully read-only. Otherwise, when it has a predecessor, the status list stays enabled
    ''' only while that predecessor is itself at 1 or 7. A predecessor that fails to load counts as
    ''' 0, which disables the list. The result is always True.
    ''' </summary>
    Function ApplyWorkflowChecks(ByVal intWorkflowPredecessorID As Integer, ByVal intWorkflowSuccessorID As Integer, ByVal intTaskStatusID As Integer) As Boolean
        Dim intPredecessorTaskStatusID As Integer = 0

        spanWorkflowTask.Visible = False
        lstStatus.Enabled = True
        If intWorkflowPredecessorID <> 0 And intWorkflowPredecessorID <> 0 Then
            spanWorkflowTask.Visible = True

            'Do we want to set the Status combo to untouchable?
            If intTaskStatusID = 1 Or intTaskStatusID = 7 Then
                '1-Open, 7-Awaiting Acceptance
                lstStatus.Enabled = False
                hdnReadOnly.Value = "1"
                spanReadOnly.Visible = True
                btnOK.Visible = False
            Else
                If intWorkflowPredecessorID > 0 Then
                    'Check status of predecessor task
                    Dim oPredecessor As New TaskDetails
                    oPredecessor.ConnectionString = strConnect
                    oPredecessor.TaskID = intWorkflowPredecessorID
                    If oPredecessor.GetTaskDetails Then
                        intPredecessorTaskStatusID = oPredecessor.ActionStatusID
                    End If
                    oPredecessor = Nothing

                    If intPredecessorTaskStatusID = 1 Or intPredecessorTaskStatusID = 7 Then
                        '1-Open, 7-Awaiting Acceptance
                        lstStatus.Enabled = True
                    Else
                        lstStatus.Enabled = False
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds 0, 5, … 100 (21 items) and selects the task's value; 0 or a value off that step, such
    ''' as 33, leaves the selection unchanged.
    ''' </summary>
    Function Set_PercentComplete(ByVal intListValue As Integer) As Boolean
        Dim intPosition As Integer = 0
        Dim i As Integer = 0

        For i = 0 To 100 Step 5
            lstPercentComplete.Items.Add(New ListItem(i.ToString, i.ToString))
        Next

        If intListValue <> 0 Then
            intPosition = lstPercentComplete.Items.IndexOf(lstPercentComplete.Items.FindByValue(intListValue.ToString))
            If intPosition <> -1 Then
                lstPercentComplete.SelectedIndex = intPosition
            End If
        End If

        Return True
    End Function

    Sub DenyAccess()
        Server.Transfer("denied.aspx")
    End Sub
End Class
