Imports System
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports AlreRen.belroLor.Library

Partial Public Class call_manage
    Inherits System.Web.UI.Page

    Dim oClientSecurityCheck As New ClientSecurityTools
    Dim oClientDetails As New ClientDetails
    Dim oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings()
    Dim strConnect As String = oPortalGlobalSettings.ConnectionString
    Dim oDateFormatTools As AlreRen.belroLor.Library.DateFormatTools

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim oSystemTools As AlreRen.belroLor.Library.SystemTools
        Dim intCallID As Integer = -1 'the ID of the call record currently being managed

        Dim intQueueID As Integer = 0
        Dim intSkillGroupID As Integer = 0
        Dim intKey1ID As Integer = 0
        Dim intKey2ID As Integer = 0
        Dim intKey3ID As Integer = 0
        Dim intSessionUserID As Integer = -1
        Dim intUserID As Integer = 0
        Dim strDefaultKeyLabel As String = String.Empty

        Dim intUrgencyID As Integer = 0
        Dim intRiskID As Integer = 0
        Dim intPriorityID As Integer = 0
        Dim strRecordLogDate As String = String.Empty

        'check security
        If Not oClientSecurityCheck.RunCheck() Then

            'access denied
            Response.Redirect("denied.aspx")

        Else

            'access granted
            'get the client user details object
            oClientDetails = Session("SYSTEM_USER")
            'get the User ID
            intSessionUserID = oClientDetails.SystemUserID
            'default the assigned user to the session user
            intUserID = intSessionUserID
            'create the date formatting object and set the format
            oDateFormatTools = New AlreRen.belroLor.Library.DateFormatTools(strConnect, oClientDetails.ClientID)

        End If

        If Not Page.IsPostBack Then

            If IsNumeric(Request.QueryString("callid")) Then
                'get the call id from teh query string
                intCallID = CInt(Request.QueryString("callid"))
            End If

            If intCallID > 0 Then

                Dim strLockedBy As String = String.Empty
                oClientSecurityCheck.ConnectionString = strConnect
                If oClientSecurityCheck.UserCanUpdateCall(intCallID, intSessionUserID, strLockedBy) = -1 Then Response.Redirect("locked-record.aspx?recordtypeid=1&recordid=" & intCallID & "&lockedby=" & Server.UrlEncode(strLockedBy))

                'If the record exists then get the details, if it does not exist then the case ID will be zero

                Dim oCallDetails1 = New AlreRen.belroLor.Library.CallDetails

                'Set the connection string
                oCallDetails1.ConnectionString = strConnect

                'Set the case ID
                oCallDetails1.CallID = intCallID

                'Get the case details
                If oCallDetails1.GetCallDetails() Then

                    cboxNotify1.Visible = False

                    'Set teh update flag
                    hdnUpdate.Value = "1"

                    'Now get the call details
                    strRecordLogDate = oDateFormatTools.CorrectFormat(oDateFormatTools.DisplayFormat(oCallDetails1.DateEntered, True), True)

                    intQueueID = oCallDetails1.QueueID
                    intSkillGroupID = oCallDetails1.SkillGroupID
                    intPriorityID = oCallDetails1.PriorityID
                    intUrgencyID = oCallDetails1.UrgencyID
                    intRiskID = oCallDetails1.RiskID
                    intKey1ID = oCallDetails1.Key1
                    intKey2ID = oCallDetails1.Key2
                    intKey3ID = oCallDetails1.Key3
                    intUserID = oCallDetails1.UserID

                    txtSubject.Text = oCallDetails1.Problem
                    txtDetails.Value = oCallDetails1.Description

                    hdnCompanyIDGUID.Value = oCallDetails1.CompanyIDGUID
                    hdnContactIDGUID.Value = oCallDetails1.ContactIDGUID
                    hdnCompanyName.Value = oCallDetails1.CompanyName
                    hdnJobTitle.Value = oCallDetails1.JobTitle
                    hdnFirstName.Value = oCallDetails1.FirstName
                    hdnLastName.Value = oCallDetails1.LastName
                    hdnEmail.Value = oCallDetails1.Email
                    hdnPhone.Value = oCallDetails1.Phone
                    hdnDivision.Value = oCallDetails1.Division
                    hdnDepartment.Value = oCallDetails1.Department
                    hdnLocation.Value = oCallDetails1.Location
                    hdnComputer.Value = oCallDetails1.Computer
                    hdnUsername.Value = oCallDetails1.Username

                    'show the primary requestors name only
                    txtRequestor.Text = oCallDetails1.FirstName + " " + oCallDetails1.LastName
                    'add the company name
                    If oCallDetails1.CompanyName <> "" Then
                        txtRequestor.Text = txtRequestor.Text + " (" + oCallDetails1.CompanyName + ")"
                    End If

                    txtDueDate.Value = oDateFormatTools.DisplayFormat(oCallDetails1.DueDate, True)

                    ltrRecordTitle.Text = "Manage " + Resources.Resource._Call_Details + " [" + intCallID.ToString + " - " + oCallDetails1.CallStatus + "]"

                End If

                oCallDetails1 = Nothing

            Else

                'Get the new call ID
                oSystemTools = New AlreRen.belroLor.Library.SystemTools
                oSystemTools.ConnectionString = strConnect
                intCallID = oSystemTools.Get_NewCall(oGlobalSettings.UseMasterCounters)
                oSystemTools = Nothing

                'Set the call title
                ltrRecordTitle.Text = CStr(oGlobalSettings.SysCallStatus("1")) + " " + Resources.Resource._Call_Details + " [" + intCallID.ToString + "]"

                'Set the update flag
                hdnUpdate.Value = "0"

            End If

        Else

            'keep the selections posted from the form
            intQueueID = CInt(Request.Form("lstQueue"))
            intSkillGroupID = CInt(Request.Form("lstSkillGroup"))
            intUserID = CInt(Request.Form("lstUser"))
            intPriorityID = CInt(lstPriority.Value)
            intUrgencyID = CInt(lstUrgency.Value)
            intRiskID = CInt(lstRisk.Value)
            intKey1ID = CInt(Request.Form("lstKey1"))
            intKey2ID = CInt(Request.Form("lstKey2"))
            intKey3ID = CInt(Request.Form("lstKey3"))

            'get the case ID from the hidden field

            If hdnSave.Value = "1" Then 'save the details to the database 

                If IsNumeric(hdnCallID.Value) Then
                    'get the case id from the hidden field
                    intCallID = CInt(hdnCallID.Value)
                Else
                    intCallID = 0
                End If

                Try

                    'Now save the updates after verification
                    UpdateDetails(intCallID)

                Catch ex As Exception
                    hdnSave.Value = "Source: " & ex.Source & "<br />Message: " & ex.Message & "<br />"
                End Try

            End If

        End If

        'Set the record ID
        hdnCallID.Value = intCallID

        If strRecordLogDate <> "" Then

            'This CallID was already saved
            'Set the record log date
            hdnRecordLogDate.Value = strRecordLogDate

        Else

            'This is a new CallID and will not need to be saved
            'Set the record log date
            hdnRecordLogDate.Value = oDateFormatTools.CorrectFormat(oDateFormatTools.DisplayFormat(Now(), True), False)

        End If

        strDefaultKeyLabel = "{ Select Below }"

        'set the urgency
        Set_Urgency(intUrgencyID)

        'set the risk
        Set_Risk(intRiskID)

        'set the priority
        Set_Priority(intQueueID, intPriorityID)

        'set the queue list
        Set_AssignmentList(1, 0, 0, intQueueID, intSessionUserID)

        'set the skill group list
        Set_AssignmentList(2, intQueueID, 0, intSkillGroupID, intSessionUserID)

        'set the user list
        Set_AssignmentList(3, intQueueID, intSkillGroupID, intUserID, intSessionUserID)

        'set default keys if the adapted to are not set
        SetFormDefaultKeys(strDefaultKeyLabel)

        'set the key 1 list 
        Set_KeyList(intQueueID, 1, 0, 0, intKey1ID)

        'set the key 2 list
        Set_KeyList(intQueueID, 2, intKey1ID, 0, intKey2ID)

        'set the key 3 list
        Set_KeyList(intQueueID, 3, intKey1ID, intKey2ID, intKey3ID)

        Page.DataBind()

    End Sub

    Public Sub UpdateDetails(ByVal intCallID As Integer)

        Dim strNote1 As String = String.Empty
        Dim strSubject1 As String = String.Empty
        Dim strMessage1 As String = String.Empty
        Dim strLogGUID As String = String.Empty
        Dim intAuditLogID As Integer = 0
        Dim intSendSLAEmails As Integer = 0
        Dim oQueueDetails As QueueDetails = New QueueDetails
        Dim oGroupDetails As GroupDetails = New GroupDetails
        Dim oUserDetails As UserDetails = New UserDetails
        Dim oActionDetails As ActionDetails = New ActionDetails
        Dim oMailUtil As MailUtil = New MailUtil
        Dim strNote2 As String = String.Empty
        Dim intLoggedBy As Integer = 0
        Dim intUser As Integer = oGlobalSettings.SiteID
        Dim intRegion As Integer = oGlobalSettings.Region
        Dim strGeoLocation As String = hdnGeoLocation.Value
        Dim strSlaList As String = String.Empty

        'set the connection string 
        oActionDetails.ConnectionString = strConnect
        oGroupDetails.ConnectionString = strConnect
        oQueueDetails.ConnectionString = strConnect
        oUserDetails.ConnectionString = strConnect
        oMailUtil.ConnectionString = strConnect

        'get the call id
        intCallID = CInt(hdnCallID.Value)

        'get the update flag
        Dim intUpdate As Integer = CInt(hdnUpdate.Value)
        'get a guid for the file attachments
        strLogGUID = Guid.NewGuid.ToString

        Dim intSessionUserID As Integer = 0

        'Get the session user ID
        intSessionUserID = oClientDetails.SystemUserID

        'Set an object to hold the new details
        Dim oFormCallDetails As AlreRen.belroLor.Library.CallDetails = New AlreRen.belroLor.Library.CallDetails
        'set the connection string
        oFormCallDetails.ConnectionString = strConnect
        'Get the form call details
        oFormCallDetails = Get_FormCallDetails(intUpdate)

        'Set an object to hold the existing details
        Dim oExistingCallDetails As AlreRen.belroLor.Library.CallDetails = New AlreRen.belroLor.Library.CallDetails
        'set the connection string
        oExistingCallDetails.ConnectionString = strConnect

        If intUpdate = 1 Then

            'Set the call ID for the existing record
            oExistingCallDetails.CallID = intCallID
            'Get the record data
            If oExistingCallDetails.GetCallDetails Then

                'Check to see if the problem changed and save the audit if it has
                If oFormCallDetails.Problem <> oExistingCallDetails.Problem Then

                    'build the note
                    strNote1 = "SRSConnect <br /><br />" & CStr(oGlobalSettings.SysLabels("SysLabel3")) & " updated from" & "<br /><br />" & oExistingCallDetails.Problem & "<br /><br />to" & "<br /><br />" & oFormCallDetails.Problem

                    'Update the Audit Log
                    oActionDetails.Update_AuditLog(intCallID, 0, intUser, 27, intSessionUserID, strNote1, "", "", "", "", oFormCallDetails.Problem, "", "", 0, 0, 1, 1, strGeoLocation)

                End If

                'Check to see if the description changed and save the audit if it has
                If oFormCallDetails.Description <> oExistingCallDetails.Description Then

                    'build the note
                    strNote1 = "SRSConnect <br /><br />" & CStr(oGlobalSettings.SysLabels("SysLabel5")) & " updated from" & "<br /><br />" & oExistingCallDetails.Description & "<br /><br />to" & "<br /><br />" & oFormCallDetails.Description

                    'Update the Audit Log
                    oActionDetails.Update_AuditLog(intCallID, 0, intUser, 28, intSessionUserID, strNote1, "", "", "", "", oFormCallDetails.Problem, "", "", 0, 0, 1, 1, strGeoLocation)

                End If

                'Check to see if the priority changed and save the audit if it has
                If oFormCallDetails.PriorityID <> oExistingCallDetails.PriorityID Then

                    'build the note
                    strNote1 = "SRSConnect <br /><br />" & CStr(oGlobalSettings.SysLabels("SysLabel11")) & " updated from " & oExistingCallDetails.PriorityID.ToString & " to " & oFormCallDetails.PriorityID.ToString

                    'Update the Audit Log
                    oActionDetails.Update_AuditLog(intCallID, 0, intUser, 3, intSessionUserID, strNote1, "", "", "", "", oFormCallDetails.Problem, "", "", 0, 0, 1, 1, strGeoLocation)

                End If

                'Check to see if the Key 1 changed and save the audit if it has
                If oFormCallDetails.Key1 <> oExistingCallDetails.Key1 Then

                    'get the key text 
                    oExistingCallDetails.Key1Text = GetKey(1, oExistingCallDetails.Key1)
                    oFormCallDetails.Key1Text = GetKey(1, oFormCallDetails.Key1)

                    'build the note
                    strNote1 = "SRSConnect <br /><br />" & CStr(oGlobalSettings.SysLabels("SysLabel12")) & " updated from " & oExistingCallDetails.Key1Text & " to " & oFormCallDetails.Key1Text

                    'Update the Audit Log
                    oActionDetails.Update_AuditLog(intCallID, 0, intUser, 4, intSessionUserID, strNote1, "", "", "", "", oFormCallDetails.Problem, "", "", 0, 0, 1, 1, strGeoLocation)

                End If

                'Check to see if the Key 2 changed and save the audit if it has
                If oFormCallDetails.Key2 <> oExistingCallDetails.Key2 Then

                    'get the key text
                    oExistingCallDetails.Key2Text = GetKey(2, oExistingCallDetails.Key2)
                    oFormCallDetails.Key2Text = GetKey(2, oFormCallDetails.Key2)

                    'build the note
                    strNote1 = "SRSConnect <br /><br />" & CStr(oGlobalSettings.SysLabels("SysLabel13")) & " updated from " & oExistingCallDetails.Key2Text & " to " & oFormCallDetails.Key2Text

                    'Update the Audit Log
                    oActionDetails.Update_AuditLog(intCallID, 0, intUser, 4, intSessionUserID, strNote1, "", "", "", "", oFormCallDetails.Problem, "", "", 0, 0, 1, 1, strGeoLocation)

                End If

                'Check to see if the Key 3 changed and save the audit if it has
                If oFormCallDetails.Key3 <> oExistingCallDetails.Key3 Then

                    'get the key text 
                    oExistingCallDetails.Key3Text = GetKey(3, oExistingCallDetails.Key3)
                    oFormCallDetails.Key3Text = GetKey(3, oFormCallDetails.Key3)

                    'build the note
                    strNote1 = "SRSConnect <br /><br />" & CStr(oGlobalSettings.SysLabels("SysLabel14")) & " updated from " & oExistingCallDetails.Key3Text & " to " & oFormCallDetails.Key3Text

                    'Update the Audit Log
                    oActionDetails.Update_AuditLog(intCallID, 0, intUser, 4, intSessionUserID, strNote1, "", "", "", "", oFormCallDetails.Problem, "", "", 0, 0, 1, 1, strGeoLocation)

                End If

                If oFormCallDetails.UrgencyID <> oExistingCallDetails.UrgencyID Then

                    'build the note
                    strNote2 = "SRSConnect <br /><br />Urgency updated from " & oExistingCallDetails.Urgency & " to " & oFormCallDetails.Urgency

                    'Update the Audit Log
                    oActionDetails.Update_AuditLog(intCallID, 0, intUser, 33, intSessionUserID, strNote2, "", "", "", "", oFormCallDetails.Problem, "", "", 0, 0, 1, 1, strGeoLocation)

                End If

                'Check to see if the risk changed and save the audit if it has
                If oFormCallDetails.RiskID <> oExistingCallDetails.RiskID Then

                    'build the note
                    strNote2 = "SRSConnect <br /><br />Risk updated from " & oExistingCallDetails.Risk & " to " & oFormCallDetails.Risk

                    'Update the Audit Log
                    oActionDetails.Update_AuditLog(intCallID, 0, intUser, 34, intSessionUserID, strNote2, "", "", "", "", oFormCallDetails.Problem, "", "", 0, 0, 1, 1, strGeoLocation)

                End If


                'Check to see if the queue changed and save the audit if it has
                If oFormCallDetails.QueueID <> oExistingCallDetails.QueueID Then

                    oExistingCallDetails.QueueName = Get_QueueName(oExistingCallDetails.QueueID)
                    oFormCallDetails.QueueName = Get_QueueName(oFormCallDetails.QueueID)

                    'build the note
                    strNote2 = "SRSConnect <br /><br />" & CStr(oGlobalSettings.SysLabels("SysLabel8")) & " changed from " & oExistingCallDetails.QueueName & " to " & oFormCallDetails.QueueName

                    'Update the Audit Log
                    intAuditLogID = oActionDetails.Update_AuditLog(intCallID, 0, intUser, 8, intSessionUserID, strNote2, "", "", "", "", oFormCallDetails.Problem, "", "", 0, 0, 1, 1, strGeoLocation)

                End If

                'Check to see if the skill group changed and save the audit if it has
                If oFormCallDetails.SkillGroupID <> oExistingCallDetails.SkillGroupID Then

                    oExistingCallDetails.SkillGroupName = Get_SkillGroupName(oExistingCallDetails.SkillGroupID)
                    oFormCallDetails.SkillGroupName = Get_SkillGroupName(oFormCallDetails.SkillGroupID)

                    'build the note
                    strNote2 = "SRSConnect <br /><br />" & CStr(oGlobalSettings.SysLabels("SysLabel9")) & " changed from " & oExistingCallDetails.SkillGroupName & " to " & oFormCallDetails.SkillGroupName

                    'Update the Audit Log
                    intAuditLogID = oActionDetails.Update_AuditLog(intCallID, 0, intUser, 9, intSessionUserID, strNote2, "", "", "", "", oFormCallDetails.Problem, strSlaList, "", 0, 0, 1, 1, strGeoLocation)

                End If

                'Check to see if the user changed and save the audit if it has
                If oFormCallDetails.UserID <> oExistingCallDetails.UserID Then

                    oExistingCallDetails.UserFullName = Get_UserFullName(oExistingCallDetails.UserID)
                    oFormCallDetails.UserFullName = Get_UserFullName(oFormCallDetails.UserID)

                    'build the note
                    strNote2 = "SRSConnect <br /><br />" & CStr(oGlobalSettings.SysLabels("SysLabel20")) & " changed from " & oExistingCallDetails.UserFullName & " to " & oFormCallDetails.UserFullName

                    'Update the Audit Log
                    intAuditLogID = oActionDetails.Update_AuditLog(intCallID, 0, intUser, 10, intSessionUserID, strNote2, "", "", "", "", oFormCallDetails.Problem, strSlaList, "", 0, 0, 1, 1, strGeoLocation)

                End If

                'Check to see if the due date changed and save the audit if it has
                If oFormCallDetails.DueDate <> Nothing Then
                    If oFormCallDetails.DueDate <> oExistingCallDetails.DueDate Then

                        'build the note
                        strNote1 = "SRSConnect <br /><br />Due Date updated from " & oExistingCallDetails.DueDate.ToString & " to " & oFormCallDetails.DueDate.ToString

                        'Update the Audit Log
                        oActionDetails.Update_AuditLog(intCallID, 0, intUser, 5, intSessionUserID, strNote1, "", "", "", "", oFormCallDetails.Problem, "", "", 0, 0, 1, 1, strGeoLocation)

                    End If
                End If

                'If the company name, requestor details changed then save the audit if they have
                If oFormCallDetails.CompanyName <> oExistingCallDetails.CompanyName Or oFormCallDetails.JobTitle <> oExistingCallDetails.JobTitle Or oFormCallDetails.Username <> oExistingCallDetails.Username Or oFormCallDetails.FirstName <> oExistingCallDetails.FirstName Or oFormCallDetails.LastName <> oExistingCallDetails.LastName Or oFormCallDetails.Email <> oExistingCallDetails.Email Or oFormCallDetails.Phone <> oExistingCallDetails.Phone Or oFormCallDetails.Division <> oExistingCallDetails.Division Or oFormCallDetails.Department <> oExistingCallDetails.Department Or oFormCallDetails.Location <> oExistingCallDetails.Location Or oFormCallDetails.Computer <> oExistingCallDetails.Computer Then

                    'build the note
                    strNote1 = "SRSConnect <br /><br />" & _
                        "The Primary Requestor has been updated from " & "<br /><br />" & _
                        "Company: " & oExistingCallDetails.CompanyName & "<br />" & _
                        "Job Title: " & oExistingCallDetails.JobTitle & "<br />" & _
                        "First Name: " & oExistingCallDetails.FirstName & "<br />" & _
                        "LastName: " & oExistingCallDetails.LastName & "<br />" & _
                        "Email: " & oExistingCallDetails.Email & "<br />" & _
                        "Phone: " & oExistingCallDetails.Phone & "<br />" & _
                        CStr(oGlobalSettings.SysLabels("SysLabel15")) & ": " & oExistingCallDetails.Division & "<br />" & _
                        CStr(oGlobalSettings.SysLabels("SysLabel16")) & ": " & oExistingCallDetails.Department & "<br />" & _
                        CStr(oGlobalSettings.SysLabels("SysLabel17")) & ": " & oExistingCallDetails.Location & "<br />" & _
                        CStr(oGlobalSettings.SysLabels("SysLabel18")) & ": " & oExistingCallDetails.Computer & "<br />" & _
                         CStr(oGlobalSettings.SysLabels("SysLabel19")) & ": " & oExistingCallDetails.Username & "<br />" & vbCrLf & _
                        "<br /><br />" & _
                        "To " & "<br /><br />" & _
                        "Company: " & oFormCallDetails.CompanyName & "<br />" & _
                        "Job Title: " & oFormCallDetails.JobTitle & "<br />" & _
                        "First Name: " & oFormCallDetails.FirstName & "<br />" & _
                        "LastName: " & oFormCallDetails.LastName & "<br />" & _
                        "Email: " & oFormCallDetails.Email & "<br />" & _
                        "Phone: " & oFormCallDetails.Phone & "<br />" & _
                        CStr(oGlobalSettings.SysLabels("SysLabel15")) & ": " & oFormCallDetails.Division & "<br />" & _
                        CStr(oGlobalSettings.SysLabels("SysLabel16")) & ": " & oFormCallDetails.Department & "<br />" & _
                        CStr(oGlobalSettings.SysLabels("SysLabel17")) & ": " & oFormCallDetails.Location & "<br />" & _
                    CStr(oGlobalSettings.SysLabels("SysLabel18")) & ": " & oFormCallDetails.Computer & "<br />" & _
                     CStr(oGlobalSettings.SysLabels("SysLabel19")) & ": " & oFormCallDetails.Username & "<br />"


                    'Update the Audit Log
                    oActionDetails.Update_AuditLog(intCallID, 0, intUser, 12, intSessionUserID, strNote1, "", "", "", "", oFormCallDetails.Problem, "", "", 0, 0, 1, 1, strGeoLocation)

                End If

            End If

        End If

        If intUpdate = 0 Then

            'get the assigned queue SLA template
            oQueueDetails.QueueID = oFormCallDetails.QueueID
            oQueueDetails.GetQueueDetails()

            'Set the queue name
            oFormCallDetails.QueueName = oQueueDetails.QueueName

            'get the assigned skill group details
            oGroupDetails.GroupID = oFormCallDetails.SkillGroupID
            oGroupDetails.SetGroupDetails()

            'Set the skill group name
            oFormCallDetails.SkillGroupName = oGroupDetails.GroupName

            'get the assigned user details
            oUserDetails.UserID = oFormCallDetails.UserID 'get the user firstname lastname with the user id
            oUserDetails.GetUserDetails()

            'Set the user first name
            oFormCallDetails.UserFirstName = oUserDetails.UserFirstName
            'set the user last name
            oFormCallDetails.UserLastName = oUserDetails.UserLastName

            'Build the call note from the form details
            strNote1 = "SRSConnect <br /><br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel2")) & ": " & oFormCallDetails.CallID & "<br />" & _
                "Logged By: " & oFormCallDetails.HDUserFullName & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel3")) & ": " & oFormCallDetails.Problem & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel4")) & ": " & oFormCallDetails.CallType & "<br />" & _
                "Received By: " & oFormCallDetails.ReceivedBy & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel5")) & ": " & oFormCallDetails.Description & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel6")) & ": " & oFormCallDetails.SolutionType & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel7")) & ": " & oFormCallDetails.Solution & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel8")) & ": " & oFormCallDetails.QueueName & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel9")) & ": " & oFormCallDetails.SkillGroupName & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel10")) & ": " & oFormCallDetails.UserFirstName & " " & oFormCallDetails.UserLastName & "<br />" & _
                "Urgency: " & lstUrgency.Items(lstUrgency.SelectedIndex).Text & "Risk: " & lstRisk.Items(lstRisk.SelectedIndex).Text & _
                CStr(oGlobalSettings.SysLabels("SysLabel11")) & ": " & oFormCallDetails.PriorityID & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel12")) & ": " & GetKey(1, oFormCallDetails.Key1) & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel13")) & ": " & GetKey(2, oFormCallDetails.Key2) & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel14")) & ": " & GetKey(3, oFormCallDetails.Key3) & "<br />"

            'Check if the due date has been set in the form and if so add it to the notes
            If oFormCallDetails.DueDate <> Nothing Then

                'Add the line to the note
                strNote1 = strNote1 & "Due Date: " & oFormCallDetails.DueDate & "<br />"

            Else
                strNote1 = strNote1 & "Due Date: " & "<br />"
            End If


            'Check if the solution date has been set in the form and if so add it to the notes
            If oFormCallDetails.EstSolDate <> Nothing Then

                'Add the line to the note
                strNote1 = strNote1 & "Est Soln Date: " & oFormCallDetails.EstSolDate & "<br />"

            Else
                strNote1 = strNote1 & "Est Soln Date: " & "<br />"
            End If

            'add the personal details of the primary requestor
            strNote1 = strNote1 & _
                "Primary Requestor <br />" & _
                "Company: " & oFormCallDetails.CompanyName & "<br />" & _
                "Job Title: " & oFormCallDetails.JobTitle & "<br />" & _
                "First Name: " & oFormCallDetails.FirstName & "<br />" & _
                "Last Name: " & oFormCallDetails.LastName & "<br />" & _
                "Email: " & oFormCallDetails.Email & "<br />" & _
                "Phone: " & oFormCallDetails.Phone & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel15")) & ": " & oFormCallDetails.Division & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel16")) & ": " & oFormCallDetails.Department & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel17")) & ": " & oFormCallDetails.Location & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel18")) & ": " & oFormCallDetails.Computer & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel19")) & ": " & oFormCallDetails.Username & "<br />"

            'add the personal details of the secondery requestor
            strNote1 = strNote1 & "Secondary Requestor <br />" & _
                "Company: " & oFormCallDetails.ReqCompanyName & "<br />" & _
                "Job Title: " & oFormCallDetails.ReqJobTitle & "<br />" & _
                "First Name: " & oFormCallDetails.ReqFirstName & "<br />" & _
                "Last Name: " & oFormCallDetails.ReqLastName & "<br />" & _
                "Email: " & oFormCallDetails.ReqEmail & "<br />" & _
                "Phone: " & oFormCallDetails.ReqPhone & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel15")) & ": " & oFormCallDetails.ReqDivision & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel16")) & ": " & oFormCallDetails.ReqDepartment & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel17")) & ": " & oFormCallDetails.ReqLocation & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel18")) & ": " & oFormCallDetails.ReqComputer & "<br />" & _
                CStr(oGlobalSettings.SysLabels("SysLabel19")) & ": " & oFormCallDetails.ReqUsername & "<br />"

            strNote1 = Replace(strNote1, "'", "''")

            'Update the Audit Log
            intAuditLogID = oActionDetails.Update_AuditLog(intCallID, 0, intUser, 20, intSessionUserID, strNote1, "", "", "", "", oFormCallDetails.Problem, "", "", 0, 0, 1, 1, strGeoLocation)

            'Commit all attachments (both pending & new)
            oActionDetails.CommitAttachments(strLogGUID, intAuditLogID, -1)

        End If

        'Update tbl_CallDetails
        oFormCallDetails.SetCallDetails()

        If intUpdate = 0 Then
            If cboxNotify1.Checked Then
                'get the open subject 
                If oQueueDetails.OpenSubject <> "" Then
                    strSubject1 = oQueueDetails.OpenSubject & " " & oGlobalSettings.CallTagPrefix & oFormCallDetails.CallID.ToString & oGlobalSettings.CallTagSuffix
                Else
                    strSubject1 = ""
                End If

                'get the open message
                strMessage1 = oQueueDetails.OpenMessage

                'Parse the mail text
                If oMailUtil.GetCallDetails(intCallID) Then
                    strSubject1 = oMailUtil.ParseMailText(strSubject1, intRegion, True)
                    strMessage1 = oMailUtil.ParseMailText(strMessage1, intRegion, True)
                End If

                'Update with Surveys if enabled
                If oGlobalSettings.VersaSurveys = True Then
                    'apply a checksum digit and add survey URL
                    strMessage1 = oMailUtil.ApplySurveyCheckSum(strMessage1, oGlobalSettings.VersaSurveyURL, intCallID)
                End If


                intLoggedBy = 21
                strNote2 = CStr(oGlobalSettings.SysLabels("SysLabel1")) & " open confirmation"

                'Send a notification
                oActionDetails.Update_AuditLog(intCallID, 0, intUser, intLoggedBy, intSessionUserID, strNote2, "", "", "", "", strSubject1, strMessage1, "", 0, 0, 1, 1, strGeoLocation)
            End If
        End If

        'Now do the aussignment alerts
        If oFormCallDetails.UserID <> 0 And oFormCallDetails.UserID <> intSessionUserID And oFormCallDetails.QueueID <> 0 And oFormCallDetails.SolutionTypeID <> 3 Then

            oQueueDetails.QueueID = oFormCallDetails.QueueID
            If oQueueDetails.GetQueueDetails Then

                'get the assignment alert subject 
                If oQueueDetails.CAASubject <> "" Then
                    strSubject1 = oQueueDetails.CAASubject & " " & oGlobalSettings.CallTagPrefix & intCallID.ToString & oGlobalSettings.CallTagSuffix
                Else
                    strSubject1 = ""
                End If

                'get the assignment alert message
                strMessage1 = oQueueDetails.CAAMessage

                'Parse the mail text
                If oMailUtil.GetCallDetails(intCallID) Then
                    strSubject1 = oMailUtil.ParseMailText(strSubject1, intRegion, True)
                    strMessage1 = oMailUtil.ParseMailText(strMessage1, intRegion, True)
                End If

                'Update with Surveys if enabled
                If oGlobalSettings.VersaSurveys = True Then
                    'apply a checksum digit and add survey URL
                    strMessage1 = oMailUtil.ApplySurveyCheckSum(strMessage1, oGlobalSettings.VersaSurveyURL, intCallID)
                End If


                strMessage1 = Replace(strMessage1, "[ASSIGNMENTALERTCOMMENTS]", "", 1, -1, vbTextCompare)

                intLoggedBy = 25
                strNote2 = CStr(oGlobalSettings.SysLabels("SysLabel1")) & " assignment alert"
                intSendSLAEmails = 1
                intAuditLogID = oActionDetails.Update_AuditLog(intCallID, 0, intUser, intLoggedBy, 1, strNote2, "", oFormCallDetails.UserEmail, "", "", strSubject1, strMessage1, "", 0, 0, intSendSLAEmails, 1, strGeoLocation)
            End If
        End If

        oQueueDetails = Nothing
        oGroupDetails = Nothing
        oUserDetails = Nothing
        oActionDetails = Nothing
        oMailUtil = Nothing

    End Sub

    Public Function Get_FormCallDetails(ByVal intUpdate As Integer) As CallDetails

        Dim strDueDate As String = String.Empty

        'Set the new details object
        Dim oCallDetails1 As AlreRen.belroLor.Library.CallDetails = New AlreRen.belroLor.Library.CallDetails
        'set the connection string
        oCallDetails1.ConnectionString = strConnect
        'get the call id
        oCallDetails1.CallID = CInt(hdnCallID.Value)

        'Get the existing call details
        oCallDetails1.GetCallDetails()

        'Set the HD user full name from the client object
        oCallDetails1.HDUserFullName = oClientDetails.UserFirstName + " " + oClientDetails.UserLastName

        'Get the details from the form
        oCallDetails1.PriorityID = CInt(lstPriority.Value)
        oCallDetails1.Problem = txtSubject.Text
        oCallDetails1.Description = txtDetails.Value
        oCallDetails1.UrgencyID = CInt(lstUrgency.Value)
        oCallDetails1.Urgency = lstUrgency.Items(lstUrgency.SelectedIndex).Text
        oCallDetails1.RiskID = CInt(lstRisk.Value)
        oCallDetails1.Risk = lstRisk.Items(lstRisk.SelectedIndex).Text
        oCallDetails1.Key1 = CInt(Request.Form("lstKey1"))
        oCallDetails1.Key2 = CInt(Request.Form("lstKey2"))
        oCallDetails1.Key3 = CInt(Request.Form("lstKey3"))
        oCallDetails1.QueueID = CInt(Request.Form("lstQueue"))
        oCallDetails1.SkillGroupID = CInt(Request.Form("lstSkillGroup"))
        oCallDetails1.UserID = CInt(Request.Form("lstUser"))


        'Get the Due date
        strDueDate = oDateFormatTools.CorrectFormat(Trim(txtDueDate.Value), True)
        If IsDate(strDueDate) Then
            oCallDetails1.DueDate = strDueDate
        Else
            oCallDetails1.DueDate = Nothing
        End If

        'Set the requestor first and last name if it was not already done
        If hdnContactIDGUID.Value = "" Then

            Dim strName As String() = Split(txtRequestor.Text, " ")

            If strName.Length = 1 Then

                'set the first name
                hdnFirstName.Value = strName(0)

            Else

                'Set the first and last name
                hdnFirstName.Value = strName(0)
                hdnLastName.Value = strName(1)

            End If

        End If

        'set the requestor details
        oCallDetails1.CompanyID = 0
        oCallDetails1.ContactID = 0
        oCallDetails1.CompanyIDGUID = hdnCompanyIDGUID.Value
        oCallDetails1.ContactIDGUID = hdnContactIDGUID.Value
        oCallDetails1.CompanyName = hdnCompanyName.Value
        oCallDetails1.JobTitle = hdnJobTitle.Value
        oCallDetails1.FirstName = hdnFirstName.Value
        oCallDetails1.LastName = hdnLastName.Value
        oCallDetails1.Email = hdnEmail.Value
        oCallDetails1.Phone = hdnPhone.Value
        oCallDetails1.Division = hdnDivision.Value
        oCallDetails1.Department = hdnDepartment.Value
        oCallDetails1.Location = hdnLocation.Value
        oCallDetails1.Computer = hdnComputer.Value
        oCallDetails1.Username = hdnUsername.Value

        Return oCallDetails1

    End Function

    Public Function SetFormDefaultKeys(ByVal strDefaultKeyLabel As String) As Boolean

        'Add the Select Below to the key 1 list
        lstKey1.Items.Add(New System.Web.UI.WebControls.ListItem(strDefaultKeyLabel, "0"))

        'Add the Select Below to the key 2 list
        lstKey2.Items.Add(New System.Web.UI.WebControls.ListItem(strDefaultKeyLabel, "0"))

        'Add the Select Below to the key 3 list
        lstKey3.Items.Add(New System.Web.UI.WebControls.ListItem(strDefaultKeyLabel, "0"))

        Return True

    End Function

    Public Function Set_Urgency(ByVal intListValue As Integer) As Boolean

        Dim intLoop As Integer = 0
        'set the database object
        Dim oSqlDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
        Dim oDataSet As DataSet = New DataSet
        Dim strSQL As String = String.Empty

        strSQL = "SELECT UrgencyID, Urgency FROM tbl_Urgency ORDER BY UrgencyID"

        'Now execute the query to build the dataset
        oDataSet = oSqlDatabase.ExecuteDataSet(CommandType.Text, strSQL)
        'update the form
        lstUrgency.Items.Clear()
        lstUrgency.Items.Add(New System.Web.UI.WebControls.ListItem("{ Select Below }", "0"))

        For intLoop = 0 To oDataSet.Tables(0).Rows.Count - 1
            lstUrgency.Items.Add(New ListItem(CStr(oDataSet.Tables(0).Rows(intLoop)("Urgency")), CStr(CInt(oDataSet.Tables(0).Rows(intLoop)("UrgencyID")))))
        Next

        'Check to see if list value is 0 which means the form is hasbeen intialised for new data entry
        If intListValue <> 0 Then
            lstUrgency.SelectedIndex = lstUrgency.Items.IndexOf(lstUrgency.Items.FindByValue(intListValue.ToString))
        End If

        oDataSet.Dispose()
        oDataSet = Nothing
        Return True
    End Function

    Public Function Set_Risk(ByVal intListValue As Integer) As Boolean

        Dim intLoop As Integer = 0
        'set the database object
        Dim oSqlDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
        Dim oDataSet As DataSet = New DataSet
        Dim strSQL As String = String.Empty

        strSQL = "SELECT RiskID, Risk FROM tbl_Risk ORDER BY RiskID"

        'Now execute the query to build the dataset
        oDataSet = oSqlDatabase.ExecuteDataSet(CommandType.Text, strSQL)
        'update the form
        lstRisk.Items.Clear()
        lstRisk.Items.Add(New System.Web.UI.WebControls.ListItem("{ Select Below }", "0"))

        For intLoop = 0 To oDataSet.Tables(0).Rows.Count - 1
            lstRisk.Items.Add(New ListItem(CStr(oDataSet.Tables(0).Rows(intLoop)("Risk")), CStr(CInt(oDataSet.Tables(0).Rows(intLoop)("RiskID")))))
        Next

        'Check to see if list value is 0 which means the form is hasbeen intialised for new data entry
        If intListValue <> 0 Then
            lstRisk.SelectedIndex = lstRisk.Items.IndexOf(lstRisk.Items.FindByValue(intListValue.ToString))
        End If

        oDataSet.Dispose()
        oDataSet = Nothing
        Return True
    End Function

    Public Function Set_Priority(ByVal intQueueID As Integer, ByVal intListValue As Integer) As Boolean

        Dim intItemCount As Integer = 0
        Dim intItem As Integer = 0
        Dim strItem As String = String.Empty
        'set the database object
        Dim oSqlDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
        Dim oDataReader As SqlClient.SqlDataReader
        Dim strSQL As String = String.Empty

        strSQL = "SELECT tbl_Priority.PriorityID, tbl_Priority.PriorityDesc, " & _
            "(Select tbl_QueueDueDates.DisplayLabel From tbl_QueueDueDates Where QueueID = " & intQueueID.ToString & " And PriorityID = tbl_Priority.PriorityID) AS DisplayLabel From tbl_Priority Order By tbl_Priority.PriorityID"

        'Now execute the reader
        oDataReader = oSqlDatabase.ExecuteReader(CommandType.Text, strSQL)
        'clear the list
        lstPriority.Items.Clear()
        lstPriority.Items.Add(New System.Web.UI.WebControls.ListItem("{ Select Below }", "0"))
        While oDataReader.Read
            'get the ID and the description
            intItem = CInt(oDataReader.Item("PriorityID"))
            'Get trhe display label
            If Not IsDBNull(oDataReader.Item("DisplayLabel")) Then strItem = intItem.ToString + " " + CStr(oDataReader.Item("DisplayLabel")) Else strItem = intItem.ToString
            'add it
            lstPriority.Items.Add(New ListItem(strItem, intItem.ToString))
        End While

        'bind the extra data
        lstPriority.DataBind()

        'Check to see if list value is 0 which means the form is has been intialised for new data entry
        If intListValue <> 0 Then

            intItemCount = lstPriority.Items.IndexOf(lstPriority.Items.FindByValue(intListValue.ToString))
            If intItemCount <> -1 Then lstPriority.SelectedIndex = intItemCount

        End If

        oDataReader.Close()
        oDataReader = Nothing
        Return True
    End Function

    Public Function Set_AssignmentList(ByVal intAssignmentLevel As Integer, ByVal intParent1ID As Integer, ByVal intParent2ID As Integer, ByVal intAssignmentValue As Integer, ByVal intSessionUserID As Integer) As Boolean

        Dim intItem1 As Integer = 0
        Dim intItemCount As Integer = 0
        Dim strSQL As String = String.Empty
        Dim strValue As String = String.Empty
        Dim strText As String = String.Empty
        Dim strText2 As String = String.Empty
        Dim strItem1 As String = String.Empty
        Dim oDataReader As SqlClient.SqlDataReader

        'Get the SQL Statement for either the queue, group or user 
        Select Case intAssignmentLevel
            Case 1
                If CInt(hdnCallID.Value) > 0 Then
                    strSQL = "SELECT tbl_QueueUsers.QueueID, tbl_Queues.QueueName FROM tbl_QueueUsers INNER JOIN tbl_Queues ON tbl_QueueUsers.QueueID = tbl_Queues.QueueID WHERE UserID = " + intSessionUserID.ToString + " AND QueueStatus = 1 ORDER BY QueueName"
                Else
                    strSQL = "SELECT tbl_Queues.QueueID, tbl_Queues.QueueName FROM tbl_Queues WHERE QueueStatus = 1 ORDER BY QueueName"
                End If
                strValue = "QueueID" : strText = "QueueName"
            Case 2
                strSQL = "SELECT DISTINCT tbl_QueueGroups.QueueID, tbl_QueueGroups.GroupID, tbl_Groups.GroupName, tbl_Groups.GroupStatus From tbl_QueueGroups " & _
                    "INNER JOIN tbl_Groups ON tbl_QueueGroups.GroupID = tbl_Groups.GroupID WHERE QueueID = " + intParent1ID.ToString + " AND GroupStatus = 1 ORDER BY GroupName"
                strValue = "GroupID" : strText = "GroupName"
            Case 3
                strSQL = "SELECT DISTINCT tbl_QueueGroupUsers.QueueID, tbl_QueueGroupUsers.GroupID, tbl_QueueGroupUsers.UserID, tbl_Users.Username, tbl_Users.FirstName, tbl_Users.LastName, tbl_Users.Archived " & _
                    "From tbl_QueueGroupUsers INNER JOIN tbl_Users ON tbl_QueueGroupUsers.UserID = tbl_Users.UserID " & _
                    "WHERE QueueID = " + intParent1ID.ToString + " AND GroupID = " + intParent2ID.ToString + " AND CanBeAssignedJobs = 1"
                strSQL = strSQL & " UNION " & _
                 " SELECT " & intParent1ID.ToString & " As QueueID, " & intParent2ID.ToString & " As GroupID, UserID, " & _
                 " Username, FirstName, LastName, Archived " & _
                 " FROM tbl_Users WHERE UserID = " & intSessionUserID & " AND Archived = 1 ORDER BY LastName" 'Added Session user to allow archived users to be set
                strValue = "UserID" : strText = "FirstName" : strText2 = "LastName"
        End Select

        'Now execute the reader
        oDataReader = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect).ExecuteReader(CommandType.Text, strSQL)

        intItemCount = 0
        'Get the Assignment list data if the assignment level has been set
        Select Case intAssignmentLevel
            Case 1

                lstQueue.Items.Clear()
                lstQueue.Items.Add(New ListItem("{ Select Below }", "0"))

                While oDataReader.Read
                    intItemCount = intItemCount + 1
                    lstQueue.Items.Add(New ListItem(CStr(oDataReader.Item(strText)), CStr(oDataReader.Item(strValue))))
                End While

                lstQueue.DataBind()
                'Check to see if current value exists and if so select it
                If intAssignmentValue <> 0 Then
                    intItem1 = lstQueue.Items.IndexOf(lstQueue.Items.FindByValue(intAssignmentValue.ToString))
                    If intItem1 <> -1 Then
                        lstQueue.SelectedIndex = intItem1
                    End If
                End If

            Case 2

                lstSkillGroup.Items.Clear()
                lstSkillGroup.Items.Add(New System.Web.UI.WebControls.ListItem("{ Select Below }", "0"))
                While oDataReader.Read
                    intItemCount = intItemCount + 1
                    lstSkillGroup.Items.Add(New ListItem(CStr(oDataReader.Item(strText)), CStr(oDataReader.Item(strValue))))
                End While
                'Check to see if current value exists and if so select it
                If intAssignmentValue <> 0 Then
                    intItem1 = lstSkillGroup.Items.IndexOf(lstSkillGroup.Items.FindByValue(intAssignmentValue.ToString))
                    If intItem1 <> -1 Then
                        lstSkillGroup.SelectedIndex = intItem1
                    End If
                End If

            Case 3
                lstUser.Items.Clear()
                lstUser.Items.Add(New System.Web.UI.WebControls.ListItem("{ Select Below }", "0"))
                While oDataReader.Read
                    intItemCount = intItemCount + 1
                    strItem1 = ""
                    If Not IsDBNull(oDataReader.Item(strText)) Then strItem1 = oDataReader.Item(strText) 'as long as the data is not null build the data string
                    If Not IsDBNull(oDataReader.Item(strText2)) Then strItem1 = strItem1 + " " + CStr(oDataReader.Item(strText2))
                    If Not IsDBNull(oDataReader.Item("Archived")) Then
                        If CBool(oDataReader.Item("Archived")) Then
                            strItem1 = strItem1 + " (Archived)"
                        End If
                    End If
                    lstUser.Items.Add(New ListItem(strItem1, CStr(oDataReader.Item(strValue)))) 'for the user choosing firstname and lastname as text
                End While
                'Check to see if current value exists and if so select it
                If intAssignmentValue <> 0 Then
                    intItem1 = lstUser.Items.IndexOf(lstUser.Items.FindByValue(intAssignmentValue.ToString))
                    If intItem1 <> -1 Then
                        lstUser.SelectedIndex = intItem1
                    End If
                End If

        End Select

        oDataReader.Close()
        oDataReader = Nothing
        Return True
    End Function

    Public Function Set_KeyList(ByVal intQueueID As Integer, ByVal intKeyLevel As Integer, ByVal intParent1ID As Integer, ByVal intParent2ID As Integer, ByVal intKeyValue As Integer) As Boolean

        Dim intItem1 As Integer = 0
        Dim intItemCount As Integer = 0
        Dim strValue As String = String.Empty
        Dim strText As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim oDataReader As SqlClient.SqlDataReader

        Select Case intKeyLevel
            Case 1
                strSQL = "SELECT DISTINCT tbl_QueueKeySets.PrimaryKeyID, tbl_PrimaryKeys.PrimaryKey From tbl_QueueKeySets INNER JOIN tbl_PrimaryKeys ON tbl_QueueKeySets.PrimaryKeyID = tbl_PrimaryKeys.PrimaryKeyID " & _
                        "WHERE QueueID = " + intQueueID.ToString + " Order By PrimaryKey"

                strValue = "PrimaryKeyID" : strText = "PrimaryKey"

            Case 2
                strSQL = "SELECT DISTINCT tbl_QueueKeySets.SecondaryKeyID, tbl_SecondaryKeys.SecondaryKey From tbl_QueueKeySets INNER JOIN tbl_SecondaryKeys ON tbl_QueueKeySets.SecondaryKeyID = tbl_SecondaryKeys.SecondaryKeyID " & _
                    "WHERE QueueID = " + intQueueID.ToString + " AND tbl_QueueKeySets.PrimaryKeyID = " + intParent1ID.ToString + " Order By SecondaryKey"
                strValue = "SecondaryKeyID" : strText = "SecondaryKey"

            Case 3

                strSQL = "SELECT DISTINCT tbl_QueueKeySets.TertiaryKeyID, tbl_TertiaryKeys.TertiaryKey From tbl_QueueKeySets INNER JOIN tbl_TertiaryKeys ON tbl_QueueKeySets.TertiaryKeyID = tbl_TertiaryKeys.TertiaryKeyID " & _
                    "WHERE QueueID = " + intQueueID.ToString + " AND tbl_QueueKeySets.PrimaryKeyID = " + intParent1ID.ToString + " AND tbl_QueueKeySets.SecondaryKeyID = " + intParent2ID.ToString + " Order By TertiaryKey"
                strValue = "TertiaryKeyID" : strText = "TertiaryKey"

        End Select

        'Now execute the reader
        oDataReader = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect).ExecuteReader(CommandType.Text, strSQL)

        intItemCount = 0
        'Get the key data if the key level has been set
        Select Case intKeyLevel
            Case 1

                lstKey1.Items.Clear()
                lstKey1.Items.Add(New System.Web.UI.WebControls.ListItem("{ Select Below }", "0"))
                While oDataReader.Read
                    intItemCount = intItemCount + 1
                    lstKey1.Items.Add(New ListItem(CStr(oDataReader.Item(strText)), CStr(oDataReader.Item(strValue))))
                End While

                lstKey1.DataBind()
                'Check to see if current value exists and if so select it
                If intKeyValue <> 0 Then
                    intItem1 = lstKey1.Items.IndexOf(lstKey1.Items.FindByValue(intKeyValue.ToString))
                    If intItem1 <> -1 Then
                        lstKey1.SelectedIndex = intItem1
                    End If
                End If

            Case 2

                lstKey2.Items.Clear()
                lstKey2.Items.Add(New System.Web.UI.WebControls.ListItem("{ Select Below }", "0"))
                While oDataReader.Read
                    intItemCount = intItemCount + 1
                    lstKey2.Items.Add(New ListItem(CStr(oDataReader.Item(strText)), CStr(oDataReader.Item(strValue))))
                End While
                'Check to see if current value exists and if so select it
                If intKeyValue <> 0 Then
                    intItem1 = lstKey2.Items.IndexOf(lstKey2.Items.FindByValue(intKeyValue.ToString))
                    If intItem1 <> -1 Then
                        lstKey2.SelectedIndex = intItem1
                    End If
                End If

            Case 3

                lstKey3.Items.Clear()
                lstKey3.Items.Add(New System.Web.UI.WebControls.ListItem("{ Select Below }", "0"))
                While oDataReader.Read
                    intItemCount = intItemCount + 1
                    lstKey3.Items.Add(New ListItem(CStr(oDataReader.Item(strText)), CStr(oDataReader.Item(strValue))))
                End While
                'Check to see if current value exists and if so select it
                If intKeyValue <> 0 Then
                    intItem1 = lstKey3.Items.IndexOf(lstKey3.Items.FindByValue(intKeyValue.ToString))
                    If intItem1 <> -1 Then
                        lstKey3.SelectedIndex = intItem1
                    End If
                End If

        End Select

        oDataReader.Close()
        oDataReader = Nothing
        Return True

    End Function

    Public Function Get_QueueName(ByVal intQueueID As Integer) As String

        Dim strQueueName As String = String.Empty
        strQueueName = "Not Assigned"

        'set the database object
        Dim oSqlDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
        Dim oDataReader As SqlClient.SqlDataReader
        Dim strSQL As String = String.Empty

        'Now get the reader of the queue name 

        strSQL = "SELECT QueueName From tbl_Queues Where QueueID = " + intQueueID.ToString
        oDataReader = oSqlDatabase.ExecuteReader(CommandType.Text, strSQL)

        If oDataReader.Read Then

            'Check to see that the data is not null
            If Not IsDBNull(oDataReader.Item("QueueName")) Then strQueueName = oDataReader.Item("QueueName") Else strQueueName = ""

        End If

        oDataReader.Close()
        oDataReader = Nothing

        Return strQueueName

    End Function

    Public Function Get_SkillGroupName(ByVal intSkillGroupID As Integer) As String

        Dim strSkillGroupName As String = String.Empty
        strSkillGroupName = "Not Assigned"

        'set the database object
        Dim oSqlDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
        Dim oDataReader As SqlClient.SqlDataReader
        Dim strSQL As String = String.Empty

        'Now get the reader of the group name 

        strSQL = "SELECT GroupName From tbl_Groups Where GroupID = " + intSkillGroupID.ToString
        oDataReader = oSqlDatabase.ExecuteReader(CommandType.Text, strSQL)

        If oDataReader.Read Then

            'Check to see that the data is not null
            If Not IsDBNull(oDataReader.Item("GroupName")) Then strSkillGroupName = oDataReader.Item("GroupName") Else strSkillGroupName = ""

        End If

        oDataReader.Close()
        oDataReader = Nothing

        Return strSkillGroupName

    End Function

    Public Function Get_UserFullName(ByVal intUserID As Integer) As String

        Dim strUserFullName As String = String.Empty
        strUserFullName = "Not Assigned"

        'set the database object
        Dim oSqlDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
        Dim oDataReader As SqlClient.SqlDataReader
        Dim strSQL As String = String.Empty

        'Now get the user full name 

        strSQL = "SELECT FirstName, LastName From tbl_Users Where UserID = " + intUserID.ToString
        oDataReader = oSqlDatabase.ExecuteReader(CommandType.Text, strSQL)

        If oDataReader.Read Then

            'Check to see that the data is not null
            strUserFullName = ""

            If Not IsDBNull(oDataReader.Item("FirstName")) Then strUserFullName = oDataReader.Item("FirstName")
            If Not IsDBNull(oDataReader.Item("LastName")) Then strUserFullName = strUserFullName + " " + CStr(oDataReader.Item("LastName"))

        End If

        oDataReader.Close()
        oDataReader = Nothing

        Return strUserFullName

    End Function

    Public Function GetKey(ByVal intKeyLevel As Integer, ByVal intKeyID As Integer) As String

        Dim strKey As String = String.Empty
        Dim strFieldName As String = String.Empty
        Dim strSQL As String = String.Empty

        strKey = "Unassigned"

        If intKeyID <> 0 Then

            'set the database object
            Dim oSqlDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
            Dim oDataReader As SqlClient.SqlDataReader

            Select Case intKeyLevel
                Case 1
                    strSQL = "SELECT PrimaryKey FROM tbl_PrimaryKeys WHERE PrimaryKeyID = " & intKeyID.ToString
                    strFieldName = "PrimaryKey"

                Case 2
                    strSQL = "SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE SecondaryKeyID = " & intKeyID.ToString
                    strFieldName = "SecondaryKey"

                Case 3
                    strSQL = "SELECT TertiaryKey FROM tbl_TertiaryKeys WHERE TertiaryKeyID = " & intKeyID.ToString
                    strFieldName = "TertiaryKey"

            End Select

            'Now get the reader of the key name 
            oDataReader = oSqlDatabase.ExecuteReader(CommandType.Text, strSQL)

            If oDataReader.Read Then
                strKey = oDataReader.Item(strFieldName)
            End If

            oDataReader.Close()
            oDataReader = Nothing

        End If

        Return strKey

    End Function

End Class
