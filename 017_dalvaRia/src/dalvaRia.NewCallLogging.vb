Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath
Imports System.Drawing
Imports System.ServiceProcess

Imports Microsoft.Win32
Imports Microsoft.VisualBasic

Imports AlreRen.belroLor.Library
Imports VirusKila

Imports MailBee.Pop3Mail
Imports MailBee.Imap4Mail
Imports MailBee.Mime
Imports MailBee

Partial Public Class dalvaRia

#Region "Logging Functions"

    Public Function Log_NewCall(ByVal intCallID As Integer, _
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
                                   ByVal datDueDate As Date, _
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
                                   ByVal oNewCallDetails As CallDetails) As Integer

        WriteToDebugLog(Now() & " >> Logging a new call with VersaSRS")

        Dim intSysRep As Integer = 0
        Dim strFullName As String = String.Empty
        Dim strPhone As String = String.Empty
        Dim intAudit As Integer = 0
        Dim strAudit As String = String.Empty

        Dim strCallTypeTitle As String = String.Empty
        Dim strQueueName As String = String.Empty

        'Contact Lookup
        Dim oCU As New ContactLookup
        Dim i As Integer = 0
        oCU.ConnectionString = strContactLookupDSN

        oCU.ContactLookupQuery = strContactLookupQuery
        oCU.DomainLookupQuery = strDomainLookupQuery

        oCU.ContactLookupQuery = Replace(oCU.ContactLookupQuery, "[EMAIL]", Replace(strFrom, "'", "''"), , , CompareMethod.Text)

        Dim strDomain As String = ""
        Dim intDomainStart As Integer = 0
        intDomainStart = InStr(strFrom, "@", CompareMethod.Text)
        If intDomainStart <> 0 Then
            strDomain = Mid(strFrom, intDomainStart, Len(strFrom) - intDomainStart + 1).Trim
        End If
        If strDomain = "" Then
            oCU.DomainLookupQuery = ""
        Else
            oCU.DomainLookupQuery = Replace(oCU.DomainLookupQuery, "[DOMAIN]", Replace(strDomain, "'", "''"), , , CompareMethod.Text)
        End If

        If intCallTypeID = 0 Then

            intCallTypeID = oGlobalSettings.DefaultCallTypeForEmail

        End If

        If blnLogByObject = True Then

            intCallTypeID = oNewCallDetails.CallTypeID
            intQueueID = oNewCallDetails.QueueID
        End If

        strCallTypeTitle = ""
        For i = 0 To objCTDataSet.Tables("CallType").Rows.Count - 1
            If objCTDataSet.Tables("CallType").Rows(i).Item("CallTypeID") = intCallTypeID Then
                If IsDBNull(objCTDataSet.Tables("CallType").Rows(i).Item("CallTypeTitle")) Then Exit For

                strCallTypeTitle = objCTDataSet.Tables("CallType").Rows(i).Item("CallTypeTitle")
                Exit For
            End If

        Next i

        strQueueName = ""
        For i = 0 To objQDataSet.Tables(0).Rows.Count - 1
            If objQDataSet.Tables(0).Rows(i).Item("QueueID") = intQueueID Then
                If IsDBNull(objQDataSet.Tables(0).Rows(i).Item("QueueName")) Then Exit For

                strQueueName = objQDataSet.Tables(0).Rows(i).Item("QueueName")
                Exit For
            End If

        Next i

        If blnLogByObject = False Then

            If strSubject.Length > 500 Then
                strSubject = Mid(strSubject, 1, 500)
            End If

            oCU.CField2 = strFirstName
            oCU.CField3 = strLastName

            If blnContactLookup = True Then

                WriteToDebugLog(Now() & " >> Contact Lookup Enabled")
                WriteToDebugLog(Now() & " >> Contact Lookup Query: " & oCU.ContactLookupQuery)

                If oCU.LookupContact = True And oCU.NumRecords = 1 Then

                    WriteToDebugLog(Now() & " >> Contact Detected")

                    If oCU.CField1.Length > 250 Then
                        oCU.CField1 = Mid(oCU.CField1, 1, 250)
                    End If

                    If oCU.CField2.Length > 100 Then
                        oCU.CField2 = Mid(oCU.CField2, 1, 100)
                    End If

                    If oCU.CField3.Length > 100 Then
                        oCU.CField3 = Mid(oCU.CField3, 1, 100)
                    End If

                    If oCU.CField4.Length > 100 Then
                        oCU.CField4 = Mid(oCU.CField4, 1, 100)
                    End If

                    If oCU.CField5.Length > 200 Then
                        oCU.CField5 = Mid(oCU.CField5, 1, 200)
                    End If

                    If oCU.CField6.Length > 200 Then
                        oCU.CField6 = Mid(oCU.CField6, 1, 200)
                    End If

                    If oCU.CField7.Length > 200 Then
                        oCU.CField7 = Mid(oCU.CField7, 1, 200)
                    End If

                    If oCU.CField8.Length > 200 Then
                        oCU.CField8 = Mid(oCU.CField8, 1, 200)
                    End If

                    If oCU.CField9.Length > 200 Then
                        oCU.CField9 = Mid(oCU.CField9, 1, 200)
                    End If

                    If oCU.CField10.Length > 200 Then
                        oCU.CField10 = Mid(oCU.CField10, 1, 200)
                    End If

                    If oCU.CField11.Length > 200 Then
                        oCU.CField11 = Mid(oCU.CField11, 1, 200)
                    End If

                    If oCU.CompanyIDGUID.Length > 100 Then
                        oCU.CompanyIDGUID = ""
                    End If

                    If oCU.ContactIDGUID.Length > 100 Then
                        oCU.ContactIDGUID = ""
                    End If


                Else

                    If oCU.NumRecords > 1 Then

                        WriteToDebugLog(Now() & " >> Contact Lookup Returned Multiple Records - Contact Details Will Not Be Applied")

                        oCU.CField1 = ""
                        oCU.CField2 = strFirstName
                        oCU.CField3 = strLastName
                        oCU.CField4 = ""
                        oCU.CField5 = ""
                        oCU.CField6 = ""
                        oCU.CField7 = ""
                        oCU.CField8 = ""
                        oCU.CField9 = ""
                        oCU.CField10 = ""
                        oCU.CField11 = ""
                        oCU.CompanyIDGUID = ""
                        oCU.ContactIDGUID = ""

                    Else

                        If oCU.ErrorMsg <> "" Then
                            WriteToDebugLog(Now() & " >> Failed To Find Contact: " & oCU.ErrorMsg)
                        Else
                            WriteToDebugLog(Now() & " >> Failed To Find Contact.")
                        End If

                    End If

                    If oCU.DomainLookupQuery <> "" Then

                        'Contact Lookup Incomplete - Do Domain Lookup
                        WriteToDebugLog(Now() & " >> Domain Lookup To Determine Company")

                        If oCU.LookupDomain = True Then

                            WriteToDebugLog(Now() & " >> Domain Detected")

                            If oCU.CField1.Length > 250 Then
                                oCU.CField1 = Mid(oCU.CField1, 1, 250)
                            End If

                            oCU.CField2 = strFirstName
                            oCU.CField3 = strLastName

                            If oCU.CompanyIDGUID.Length > 100 Then
                                oCU.CompanyIDGUID = ""
                            End If

                        Else

                            If oCU.NumRecords > 1 Then

                                WriteToDebugLog(Now() & " >> Domain Lookup Returned Multiple Records - Domain Details Will Not Be Applied")

                                oCU.CField1 = ""
                                oCU.CField2 = strFirstName
                                oCU.CField3 = strLastName
                                oCU.CField4 = ""
                                oCU.CField5 = ""
                                oCU.CField6 = ""
                                oCU.CField7 = ""
                                oCU.CField8 = ""
                                oCU.CField9 = ""
                                oCU.CField10 = ""
                                oCU.CField11 = ""
                                oCU.CompanyIDGUID = ""
                                oCU.ContactIDGUID = ""

                            Else

                                If oCU.ErrorMsg <> "" Then
                                    WriteToDebugLog(Now() & " >> Failed To Find Domain: " & oCU.ErrorMsg)
                                Else
                                    WriteToDebugLog(Now() & " >> Failed To Find Domain.")
                                End If

                            End If


                        End If

                    End If

                End If

                If oCU.CField2 = "" Then
                    oCU.CField2 = strFirstName
                End If

                If oCU.CField3 = "" Then
                    oCU.CField3 = strLastName
                End If

            End If

            intSysRep = 2 ^ intSiteID
            strBody = oUtils.RemoveNulls(strBody)

            oNewCallDetails.CallID = intCallID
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
            oNewCallDetails.CompanyName = oCU.CField1
            oNewCallDetails.JobTitle = oCU.CField11
            oNewCallDetails.CompanyID = 0
            oNewCallDetails.ContactID = 0
            oNewCallDetails.CompanyIDGUID = oCU.CompanyIDGUID
            oNewCallDetails.ContactIDGUID = oCU.ContactIDGUID
            oNewCallDetails.FirstName = oCU.CField2
            oNewCallDetails.LastName = oCU.CField3
            oNewCallDetails.Email = strFrom
            oNewCallDetails.Phone = oCU.CField5
            oNewCallDetails.Division = oCU.CField6
            oNewCallDetails.Department = oCU.CField7
            oNewCallDetails.Location = oCU.CField8
            oNewCallDetails.Computer = oCU.CField9
            oNewCallDetails.Username = oCU.CField10
            oNewCallDetails.ReqCompanyName = ""
            oNewCallDetails.ReqJobTitle = ""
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
            oNewCallDetails.Notification = 1
            oNewCallDetails.EmailNotification = False

            If blnOpenConfirmation = True Then
                oNewCallDetails.OpenNotificationOnLog = True
            Else
                oNewCallDetails.OpenNotificationOnLog = False
            End If
            oNewCallDetails.CloseNotificationOnLog = False
            oNewCallDetails.ClosedOnCall = False
            oNewCallDetails.SysReplication = intSysRep
            oNewCallDetails.CallLocked = 0

        Else

            intSysRep = 2 ^ oNewCallDetails.SiteID

            oNewCallDetails.DateEntered = Now()
            oNewCallDetails.LastUpdated = Now()
            oNewCallDetails.SysReplication = intSysRep
            oNewCallDetails.CallLocked = 0

            If oNewCallDetails.ClosedOnCall = True Or oNewCallDetails.CloseNotificationOnLog = True Then
                If oNewCallDetails.CallStatusID <> 3 Then
                    WriteToDebugLog(Now() & " >> XML defines ClosedOnCall = True and / or CloseNotificationOnLog = True where status is not Closed. These XML properties will be ignored.")
                End If

            End If

            If oNewCallDetails.CallStatusID <> 3 Then

                oNewCallDetails.ClosedOnCall = False
                oNewCallDetails.CloseNotificationOnLog = False

            End If

        End If

        oNewCallDetails.ConnectionString = strConnect

        WriteToDebugLog(Now() & " >> Inserting new call into database")

        If oNewCallDetails.SetCallDetails = True Then

            WriteToDebugLog(Now() & " >> Creating an Audit Log Entry")

            Dim strEstSolDate As String = ""

            If oNewCallDetails.EstSolDate <> Nothing Then
                strEstSolDate = Format(oNewCallDetails.EstSolDate, "dd/MM/yyyy HH:mm:ss")
            End If

            strAudit = "" & oGlobalSettings.SysLabels("SysLabel2") & ": " & oNewCallDetails.CallID.ToString & "<br />" & _
                "Logged By: System Administrator<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel3") & ": " & HtmlText(oNewCallDetails.Problem) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel4") & ": " & HtmlText(strCallTypeTitle) & "<br />" & _
                "Received By: Email<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel5") & ": " & HtmlText(oNewCallDetails.Description) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel6") & ": Not Resolved<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel7") & ": " & HtmlText(oNewCallDetails.Solution) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel8") & ": " & HtmlText(strQueueName) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel9") & ": " & HtmlText(oNewCallDetails.SkillGroupName) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel10") & ": " & HtmlText(oNewCallDetails.UserFullName) & "<br />" & _
                "Urgency: " & HtmlText(oNewCallDetails.Urgency) & "<br />" & _
                "Risk: " & HtmlText(oNewCallDetails.Risk) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel11") & ": " & oNewCallDetails.PriorityID.ToString & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel12") & ": " & HtmlText(oNewCallDetails.Key1Text) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel13") & ": " & HtmlText(oNewCallDetails.Key2Text) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel14") & ": " & HtmlText(oNewCallDetails.Key3Text) & "<br />" & _
                "Due Date: " & Format(oNewCallDetails.DueDate, "dd/MM/yyyy HH:mm:ss") & "<br />" & _
                "Est Soln Date: " & strEstSolDate & "<br />" & _
                "Product Type: " & HtmlText(oNewCallDetails.ProductType) & "<br />" & _
                "Product: " & HtmlText(oNewCallDetails.Product) & "<br />" & _
                "Impact: " & HtmlText(oNewCallDetails.Impact) & "<br />" & _
                "Service Area: " & HtmlText(oNewCallDetails.ServiceArea) & "<br />" & _
                "Symptom Code: " & HtmlText(oNewCallDetails.SymptomCode) & "<br />" & _
                "Cause Code: " & HtmlText(oNewCallDetails.CauseCode) & "<br />" & _
                "Primary Requestor <br />" & _
                "Company: " & HtmlText(oNewCallDetails.CompanyName) & "<br />" & _
                "Job Title: " & HtmlText(oNewCallDetails.JobTitle) & "<br />" & _
                "First Name: " & HtmlText(oNewCallDetails.FirstName) & "<br />" & _
                "Last Name: " & HtmlText(oNewCallDetails.LastName) & "<br />" & _
                "Email: " & HtmlText(oNewCallDetails.Email) & "<br />" & _
                "Phone: " & HtmlText(oNewCallDetails.Phone) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel15") & ": " & HtmlText(oNewCallDetails.Division) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel16") & ": " & HtmlText(oNewCallDetails.Department) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel17") & ": " & HtmlText(oNewCallDetails.Location) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel18") & ": " & HtmlText(oNewCallDetails.Computer) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel19") & ": " & HtmlText(oNewCallDetails.Username) & "<br />" & _
                "Secondary Requestor <br />" & _
                "Company: " & HtmlText(oNewCallDetails.ReqCompanyName) & "<br />" & _
                "Job Title: " & HtmlText(oNewCallDetails.ReqJobTitle) & "<br />" & _
                "First Name: " & HtmlText(oNewCallDetails.ReqFirstName) & "<br />" & _
                "Last Name: " & HtmlText(oNewCallDetails.ReqLastName) & "<br />" & _
                "Email: " & HtmlText(oNewCallDetails.ReqEmail) & "<br />" & _
                "Phone: " & HtmlText(oNewCallDetails.ReqPhone) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel15") & ": " & HtmlText(oNewCallDetails.ReqDivision) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel16") & ": " & HtmlText(oNewCallDetails.ReqDepartment) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel17") & ": " & HtmlText(oNewCallDetails.ReqLocation) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel18") & ": " & HtmlText(oNewCallDetails.ReqComputer) & "<br />" & _
                "" & oGlobalSettings.SysLabels("SysLabel19") & ": " & HtmlText(oNewCallDetails.ReqUsername) & "<br />"

            Dim blnFirstAuditDone As Boolean = False

            Try
                If blnCheckEmailXML = True And blnLogByObject = True Then

                    intAudit = oActionDetails.Update_AuditLog(intCallID, 0, intSiteID, 268, 1, strAudit, strFrom, strTo, strCc, strBcc, strSubject, strBody, "", 0, 0, 0, 0, "")
                    blnFirstAuditDone = True
                    intAudit = oActionDetails.Update_AuditLog(intCallID, 0, intSiteID, 20, 1, strAudit, strFrom, strTo, strCc, strBcc, strSubject, oNewCallDetails.Description, "", 0, 0, 1, 1, "")

                Else

                    intAudit = oActionDetails.Update_AuditLog(intCallID, 0, intSiteID, 20, 1, strAudit, strFrom, strTo, strCc, strBcc, strSubject, strBody, "", 0, 0, 1, 1, "")

                End If

            Catch ex As Exception

                WriteToDebugLog(Now() & " >> Audit log write failed, retrying: " & ex.ToString)

                If blnCheckEmailXML = True And blnLogByObject = True Then

                    If Not blnFirstAuditDone Then
                        intAudit = oActionDetails.Update_AuditLog(intCallID, 0, intSiteID, 268, 1, strAudit, strFrom, strTo, strCc, strBcc, strSubject, strBody, "", 0, 0, 0, 0, "")
                    End If
                    intAudit = oActionDetails.Update_AuditLog(intCallID, 0, intSiteID, 20, 1, strAudit, strFrom, strTo, strCc, strBcc, strSubject, oNewCallDetails.Description, "", 0, 0, 1, 1, "")

                Else

                    intAudit = oActionDetails.Update_AuditLog(intCallID, 0, intSiteID, 20, 1, strAudit, strFrom, strTo, strCc, strBcc, strSubject, strBody, "", 0, 0, 1, 1, "")

                End If

            End Try

            WriteToDebugLog(Now() & " >> Finished logging a new call")

        Else

            WriteToDebugLog(Now() & " >> Failed to log new call")

            intAudit = -99

        End If

        oCU = Nothing

        Return intAudit

    End Function

    Private Shared Function HtmlText(ByVal strValue As String) As String
        Return HttpUtility.HtmlEncode(strValue)
    End Function

#End Region

End Class
