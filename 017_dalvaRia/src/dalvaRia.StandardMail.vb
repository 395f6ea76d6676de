Imports System.Configuration
Imports AlreRen.belroLor.Library
Imports System.Net.Mail
Imports Microsoft.Exchange.WebServices.Data
Imports Quiksoft.EasyMail.Parse
Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Public Class dalvaRia

    Private Sub Process_StandardMail(ByVal intMailProtocol As Integer, ByVal objMail As Quiksoft.EasyMail.Parse.EmailMessage, ByRef EWSEmailMessage As Microsoft.Exchange.WebServices.Data.EmailMessage, _
                             ByVal strTempAttFolder As String, ByVal strSubject As String, ByVal blnUndeliverable As Boolean)
        Dim dtmCallDueDate As Date
        Dim strNewCallBody As String = String.Empty
        Dim objBodyParts As Quiksoft.EasyMail.Parse.BodyPartCollection
        Dim blnDoNewCall As Boolean = False
        Dim blnExistingTaskUpdate As Boolean = False
        Dim strNewCallFromAddress As String = String.Empty
        Dim strNewCallFromName As String = String.Empty
        Dim strNewCallFromLastName As String = String.Empty
        Dim strNewCallToAddress As String = String.Empty
        Dim strNewCallCcAddress As String = String.Empty
        Dim strNewCallBccAddress As String = String.Empty
        Dim strPlainTextBody As String = String.Empty
        Dim strNewCallBody1 As String = String.Empty
        Dim strNewCallBody2 As String = String.Empty
        Dim strEnrichedText As String = String.Empty
        Dim strRichText As String = String.Empty
        Dim strXML As String = String.Empty
        Dim strUnknown As String = String.Empty
        Dim strBodyError As String = String.Empty

        Dim strActionDetails As String = String.Empty
        Dim intReceivedByID As Integer = 0
        Dim blnAssignQueueID As Boolean = False
        Dim lngNewCallID As Integer = 0
        Dim lngParentRecordID As Integer = 0
        Dim lngNewTaskID As Integer = 0
        Dim lngNewProblemID As Integer = 0
        Dim lngNewChangeRequestID As Integer = 0
        Dim lngRecordID As Integer = 0
        Dim lngRecordTypeID As Integer = 0
        Dim lngGroupID As Integer = 0
        Dim lngUserID As Integer = 0
        Dim lngKey1 As Integer = 0
        Dim lngKey2 As Integer = 0
        Dim lngKey3 As Integer = 0
        Dim lngCallTypeID As Integer = 0
        Dim lngPriorityID As Integer = 0
        Dim lngQueueID As Integer = 0
        Dim lngActionID As Integer = 0
        Dim lngAuditActionCount As Integer = 0
        Dim blnProcessRouteRule As Boolean = False
        Dim blnProcessTagRoute As Boolean = False
        Dim intUserQueue As Integer = 0
        Dim intCount As Integer = 0
        Dim intCount2 As Integer = 0
        Dim q As Integer = 0
        Dim blnSendOpenNotification As Integer = 0
        Dim lngNewQueueID As Integer = 0
        Dim lngNewGroupID As Integer = 0
        Dim lngNewUserID As Integer = 0
        Dim lngNewKey1 As Integer = 0
        Dim lngNewKey2 As Integer = 0
        Dim lngNewKey3 As Integer = 0
        Dim lngNewCallTypeID As Integer = 0
        Dim intPriorityID As Integer = 0
        Dim intUrgencyID As Integer = 0
        Dim intRiskID As Integer = 0
        Dim intProductTypeID As Integer = 0
        Dim intProductID As Integer = 0
        Dim intImpactID As Integer = 0
        Dim intServiceAreaID As Integer = 0
        Dim intSymptomCodeID As Integer = 0
        Dim intCauseCodeID As Integer = 0
        Dim blnCustomRouteDisableGlobalOpenRequestCheck As Boolean = False
        Dim strTagRoutingRuleName As String = String.Empty
        Dim strTagRoutingRuleActionName As String = String.Empty
        Dim intTimeShift As Integer = 0
        Dim blnProcessOpenNotification As Boolean = False
        Dim UndeliverableNotificationInt As Integer = 0

        WriteToDebugLog(Now & " >> Starting to process Standard Mail")

        oTaskDetails1.Clear()
        oTaskDetails2.Clear()
        strNewCallToAddress = ""
        Select Case intMailProtocol
            Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4
                intCount = objMail.To.Count
                If intCount <> 0 Then
                    For intCount2 = 0 To intCount - 1
                        If intCount2 = 0 Then
                            strNewCallToAddress = strNewCallToAddress & objMail.To(intCount2).EmailAddress
                        Else
                            strNewCallToAddress = strNewCallToAddress & "; " & objMail.To(intCount2).EmailAddress
                        End If
                    Next
                    WriteToDebugLog(Now & " >> Message is To:" & strNewCallToAddress)
                Else
                    strNewCallToAddress = ""
                    WriteToDebugLog(Now & " >> Message has no To Address")
                End If
            Case MAILINPROTOCOL.EWS
                intCount = EWSEmailMessage.ToRecipients.Count
                If intCount <> 0 Then
                    For intCount2 = 0 To intCount - 1
                        If intCount2 = 0 Then
                            strNewCallToAddress = strNewCallToAddress & EWSEmailMessage.ToRecipients(intCount2).Address
                        Else
                            strNewCallToAddress = strNewCallToAddress & "; " & EWSEmailMessage.ToRecipients(intCount2).Address
                        End If
                    Next
                    WriteToDebugLog(Now & " >> Message is To:" & strNewCallToAddress)
                Else
                    strNewCallToAddress = ""
                    WriteToDebugLog(Now & " >> Message has no To Address")
                End If
        End Select
        strNewCallCcAddress = ""
        Select Case intMailProtocol
            Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4
                intCount = objMail.CC.Count
                If intCount <> 0 Then
                    For intCount2 = 0 To intCount - 1
                        If intCount2 = 0 Then
                            strNewCallCcAddress = strNewCallCcAddress & objMail.CC(intCount2).EmailAddress
                        Else
                            strNewCallCcAddress = strNewCallCcAddress & "; " & objMail.CC(intCount2).EmailAddress
                        End If
                    Next
                    WriteToDebugLog(Now & " >> Message Cc Recipients:" & strNewCallCcAddress)
                Else
                    WriteToDebugLog(Now & " >> Message has no Cc Recipients")
                End If
            Case MAILINPROTOCOL.EWS
                intCount = EWSEmailMessage.CcRecipients.Count
                If intCount <> 0 Then
                    For intCount2 = 0 To intCount - 1
                        If intCount2 = 0 Then
                            strNewCallCcAddress = strNewCallCcAddress & EWSEmailMessage.CcRecipients(intCount2).Address
                        Else
                            strNewCallCcAddress = strNewCallCcAddress & "; " & EWSEmailMessage.CcRecipients(intCount2).Address
                        End If
                    Next
                    WriteToDebugLog(Now & " >> Message Cc Recipients:" & strNewCallCcAddress)
                Else
                    WriteToDebugLog(Now & " >> Message has no Cc Recipients")
                End If
        End Select
        strNewCallBccAddress = ""
        strNewCallBody = ""
        strPlainTextBody = ""
        strNewCallBody1 = ""
        strNewCallBody2 = ""
        strEnrichedText = ""
        strRichText = ""
        strXML = ""
        strUnknown = ""
        strBodyError = ""

        Select Case intMailProtocol
            Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4
                objBodyParts = objMail.BodyParts
                WriteToDebugLog(Now & " >> Message has " & objBodyParts.Count.ToString & " body parts")
                For intCount2 = 0 To objBodyParts.Count - 1
                    Select Case objBodyParts(intCount2).Format
                        Case Quiksoft.EasyMail.Parse.BodyPartFormat.Html
                            WriteToDebugLog(Now & " >>>> Message part " & (intCount2 + 1).ToString & " is HTML")
                            strNewCallBody1 = objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.Html).BodyText
                        Case Quiksoft.EasyMail.Parse.BodyPartFormat.Text
                            WriteToDebugLog(Now & " >>>> Message part " & (intCount2 + 1).ToString & " is TEXT - Converting to HTML")
                            strNewCallBody2 = Replace(oUtils.ConvertToSpecialChars(objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.Text).BodyText), vbCr, "<br />")
                            strPlainTextBody = objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.Text).BodyText
                        Case Quiksoft.EasyMail.Parse.BodyPartFormat.Enriched
                            WriteToDebugLog(Now & " >>>> Message part " & (intCount2 + 1).ToString & " is ENRICHED")
                            strEnrichedText = "<br /><b>Enriched Email Body Format Not Supported:</b><br />Set your mail server to deliver HTML or Plain Text<br />" & _
                                objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.Enriched).BodyText
                        Case Quiksoft.EasyMail.Parse.BodyPartFormat.Rtf
                            WriteToDebugLog(Now & " >>>> Message part " & (intCount2 + 1).ToString & " is RTF")
                            strRichText = "<br /><b>RTF Email Body Format Not Supported:</b><br />Set your mail server to deliver HTML or Plain Text<br />" & _
                                objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.Rtf).BodyText
                        Case Quiksoft.EasyMail.Parse.BodyPartFormat.Xml
                            WriteToDebugLog(Now & " >>>> Message part " & (intCount2 + 1).ToString & " is XML")
                            strXML = "<br /><b>XML Email Body Format Not Supported:</b><br />Set your mail server to deliver HTML or Plain Text<br />" & _
                                objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.Xml).BodyText
                        Case Quiksoft.EasyMail.Parse.BodyPartFormat.Unknown
                            strUnknown = "<br /><b>Unknown Email Body Format Not Supported:</b><br />Set your mail server to deliver HTML or Plain Text<br />" & _
                                objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.Unknown).BodyText
                        Case Else
                            strBodyError = "<br /><b>Error Determining Email Body Format Not Supported:</b><br />Set your POP3 server to deliver HTML or Plain Text<br />"
                    End Select
                Next
            Case MAILINPROTOCOL.EWS
                If EWSEmailMessage.Body.BodyType = Microsoft.Exchange.WebServices.Data.BodyType.HTML Then
                    strNewCallBody1 = EWSEmailMessage.Body.Text
                End If
                If EWSEmailMessage.Body.BodyType = Microsoft.Exchange.WebServices.Data.BodyType.Text Then
                    strNewCallBody2 = oUtils.ConvertToSpecialChars(EWSEmailMessage.Body.Text)
                    strNewCallBody2 = Replace(strNewCallBody2, vbCr, "<br />")
                    strPlainTextBody = EWSEmailMessage.Body.Text
                End If
                Try
                    If intEWSExchangeVersion >= 5 Then
                        strNewCallBody2 = oUtils.ConvertToSpecialChars(EWSEmailMessage.TextBody.Text)
                        strNewCallBody2 = Replace(strNewCallBody2, vbCr, "<br />")
                        strPlainTextBody = EWSEmailMessage.TextBody.Text
                    End If
                Catch
                End Try
        End Select

        Select Case intProcessMailBody
            Case 0
                strNewCallBody = strNewCallBody1 & strNewCallBody2
            Case 1
                strNewCallBody = strNewCallBody1
            Case 2
                strNewCallBody = strNewCallBody2
            Case 3
                If strNewCallBody1 <> "" And strNewCallBody2 <> "" Then
                    strNewCallBody = strNewCallBody1
                Else
                    If strNewCallBody1 <> "" Then
                        strNewCallBody = strNewCallBody1
                    End If
                    If strNewCallBody2 <> "" Then
                        strNewCallBody = strNewCallBody2
                    End If
                End If
            Case Else
                strNewCallBody = strNewCallBody1 & strNewCallBody2
        End Select

        strNewCallBody = strNewCallBody & strEnrichedText & strRichText & strXML & strUnknown & strBodyError
        strNewCallBody = CheckForScriptInjection(strNewCallBody)

        Select Case intMailProtocol
            Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4
                Try
                    strNewCallFromAddress = objMail.From(0).EmailAddress
                Catch ex As Exception
                    strNewCallFromAddress = ""
                End Try
            Case MAILINPROTOCOL.EWS
                Try
                    strNewCallFromAddress = EWSEmailMessage.Sender.Address
                Catch ex As Exception
                    strNewCallFromAddress = ""
                End Try
        End Select
        WriteToDebugLog(Now & " >> Email From: " & strNewCallFromAddress)
        If Len(strNewCallFromAddress) > 100 Then
            strNewCallFromAddress = Mid(strNewCallFromAddress, 1, 100)
        End If
        Try
            Select Case intMailProtocol
                Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4
                    strNewCallFromName = objMail.From(0).Name
                    strNewCallFromLastName = ""
                    If strNewCallFromName = "" Then
                        strNewCallFromName = strNewCallFromAddress
                    Else
                        ProcessReqName(strNewCallFromName, strNewCallFromLastName)
                    End If
                Case MAILINPROTOCOL.EWS
                    strNewCallFromName = EWSEmailMessage.Sender.Name
                    strNewCallFromLastName = ""
                    If strNewCallFromName = "" Then
                        strNewCallFromName = strNewCallFromAddress
                    Else
                        ProcessReqName(strNewCallFromName, strNewCallFromLastName)
                    End If
            End Select
        Catch ex As Exception
            strNewCallFromName = ""
        End Try
        WriteToDebugLog(Now & " >> Determine If We Are Dealing With A New Or Existing Call, Task, Problem Or RFC Update")
        blnDoNewCall = True
        blnExistingTaskUpdate = False
        lngNewCallID = Check_Subject(strSubject)
        lngNewTaskID = Check_SubjectForTask(strSubject)
        lngNewProblemID = Check_SubjectForProblem(strSubject)
        lngNewChangeRequestID = Check_SubjectForRFC(strSubject)
        If lngNewCallID = 0 And lngNewTaskID = 0 And lngNewProblemID = 0 And lngNewChangeRequestID = 0 Then
            lngRecordID = 0
            lngRecordTypeID = 0
            blnDoNewCall = True
        End If
        If lngNewCallID <> 0 And lngNewTaskID = 0 Then
            lngRecordID = lngNewCallID
            lngRecordTypeID = RECORDTYPE.Call
        End If
        If lngNewCallID <> 0 And lngNewTaskID <> 0 Then
            lngRecordID = lngNewTaskID
            lngRecordTypeID = RECORDTYPE.Task
        End If
        If lngNewTaskID <> 0 Then
            lngRecordID = lngNewTaskID
            lngRecordTypeID = RECORDTYPE.Task
        End If
        If lngNewProblemID <> 0 Then
            lngRecordID = lngNewProblemID
            lngRecordTypeID = RECORDTYPE.Problem
        End If
        If lngNewChangeRequestID <> 0 Then
            lngRecordID = lngNewChangeRequestID
            lngRecordTypeID = RECORDTYPE.ChangeRequest
        End If

        Select Case lngRecordTypeID

            Case RECORDTYPE.Call 'EXISTING CALL
                WriteToDebugLog(Now & " >> Checking For Valid Call Update")
                oCallDetails.CallID = lngNewCallID
                If oCallDetails.GetCallDetails Then
                    blnDoNewCall = False
                    WriteToDebugLog(Now & " >> Call Already Exists")
                    If oCallDetails.CallStatusID = 9 Then
                        blnDoNewCall = True
                        WriteToDebugLog(Now & " >> Call Has Been Archived. Will Log As New Call")
                        strSubject = Replace(strSubject, oGlobalSettings.CallTagPrefix, oGlobalSettings.CallTagPrefix & " Archived", , , CompareMethod.Text)
                        If intVerboseLogging > 0 Then
                            WriteToDebugLog(Now & " >> Call Subject Modified: " & strSubject)
                        Else
                            WriteToDebugLog(Now & " >> Call Subject Modified with 'Archived' text.")
                        End If
                    End If
                Else
                    WriteToDebugLog(Now & " >> Call Does Not Exist. Will Log As New Call")
                    blnDoNewCall = True
                End If

            Case RECORDTYPE.Task 'EXISTING TASK
                WriteToDebugLog(Now & " >> Checking For Valid Task Update")
                oTaskDetails2.TaskID = lngNewTaskID
                If oTaskDetails2.GetTaskDetails = True Then
                    blnExistingTaskUpdate = True
                    blnDoNewCall = False
                    WriteToDebugLog(Now & " >> Task Already Exists")
                    oTaskDetails1.TaskID = lngNewTaskID
                    If Not oTaskDetails1.GetTaskDetails Then
                        blnExistingTaskUpdate = False
                        blnDoNewCall = True
                        WriteToDebugLog(Now & " >> Failed to load second set of Task Details to support Audit Log creation.")
                        WriteToDebugLog(Now & " >> Will Log As New Call")
                    Else
                        If oTaskDetails1.ActionStatusID = 8 Then
                            blnDoNewCall = True
                            WriteToDebugLog(Now & " >> Task Has Been Archived. Will Log As New Call")
                            strSubject = Replace(strSubject, oGlobalSettings.TaskTagPrefix, oGlobalSettings.TaskTagPrefix & " Archived Task", , , CompareMethod.Text)
                            If intVerboseLogging > 0 Then
                                WriteToDebugLog(Now & " >> The Archived Task Update Subject Modified: " & strSubject)
                            Else
                                WriteToDebugLog(Now & " >> The Archived Task Update Subject Modified with 'Archived Task' text.")
                            End If
                        End If
                    End If
                Else
                    WriteToDebugLog(Now & " >> Task Does Not Exist. Will Log As New Call")
                    blnDoNewCall = True
                End If

            Case RECORDTYPE.Problem 'EXISTING PROBLEM
                WriteToDebugLog(Now & " >> Checking For Valid Problem Update")
                oProblemDetails.ProblemID = lngNewProblemID
                If oProblemDetails.GetProblemDetails Then
                    blnDoNewCall = False
                    WriteToDebugLog(Now & " >> Problem Already Exists")
                    If oProblemDetails.ProblemStatusID = 9 Then
                        blnDoNewCall = True
                        WriteToDebugLog(Now & " >> Problem Has Been Archived. Will Log As New Call")
                        strSubject = Replace(strSubject, oGlobalSettings.ProblemTagPrefix, oGlobalSettings.ProblemTagPrefix & " Archived Problem", , , CompareMethod.Text)
                        If intVerboseLogging > 0 Then
                            WriteToDebugLog(Now & " >> Problem Subject Modified: " & strSubject)
                        Else
                            WriteToDebugLog(Now & " >> Problem Subject Modified with 'Archived Problem' text.")
                        End If
                    End If
                Else
                    WriteToDebugLog(Now & " >> Problem Does Not Exist. Will Log As New Call")
                    blnDoNewCall = True
                End If

            Case RECORDTYPE.ChangeRequest 'EXISTING RFC
                WriteToDebugLog(Now & " >> Checking For Valid Change Request Update")
                oChangeRequestDetails.ChangeRequestID = lngNewChangeRequestID
                If oChangeRequestDetails.GetChangeRequestDetails Then
                    blnDoNewCall = False
                    WriteToDebugLog(Now & " >> RFC Already Exists")
                    If oChangeRequestDetails.ChangeRequestStatusID = 9 Then
                        blnDoNewCall = True
                        WriteToDebugLog(Now & " >> Change Request Has Been Archived. Will Log As New Call")
                        strSubject = Replace(strSubject, oGlobalSettings.ChangeRequestTagPrefix, oGlobalSettings.ChangeRequestTagPrefix & " Archived Change Request", , , CompareMethod.Text)
                        If intVerboseLogging > 0 Then
                            WriteToDebugLog(Now & " >> Change Request Subject Modified: " & strSubject)
                        Else
                            WriteToDebugLog(Now & " >> Change Request Subject Modified with 'Archived Change Request' text.")
                        End If
                    End If
                Else
                    WriteToDebugLog(Now & " >> Change Request Does Not Exist. Will Log As New Call")
                    blnDoNewCall = True
                End If

            Case 3

        End Select

        Dim blnRedirect As Boolean = False
        Dim intRedirectQueueIndex As Integer = -1
        Dim intMailboxQueueIndex As Integer = -1
        ' Note. Will not apply redirect Tag if email is for an existing Task (because a Task email can include the Call tag for the Call that was created by that Task)
        If lngNewTaskID = 0 AndAlso intRedirectQueue <> -1 AndAlso Check_SubjectForRedirectTag(strSubject, strRedirectTag) Then
            blnDoNewCall = True
            blnRedirect = True
        End If

        If blnDoNewCall Then

            WriteToDebugLog(Now & " >> Message is a new Call")
            blnAssignQueueID = False
            Dim lngOriginalCallID As Integer = lngNewCallID
            lngNewCallID = New_CallID()
            lngRecordID = lngNewCallID
            lngRecordTypeID = RECORDTYPE.Call

            Dim newCall As New CallDetails
            Dim blnReceivedCallTag As Boolean

            If blnApplyTagRoutingRules Then
                WriteToDebugLog(Now & " >> Checking message body for Call Custom Email Tagging (TagRoute)")
                blnProcessTagRoute = False
                WriteToDebugLog(Now & " >> Email Tag Routing Rules Processing:")

                If ApplyTagRoutingRules(strNewCallBody, strNewCallFromName, strNewCallFromLastName, strNewCallFromAddress, strTagRoutingRuleName, strTagRoutingRuleActionName, blnProcessOpenNotification, newCall) Then
                    blnProcessTagRoute = True
                    WriteToDebugLog(Now & " >> Custom Email Tag Route, " & strTagRoutingRuleName & ", has passed all checks")
                    newCall.CallID = lngNewCallID
                    newCall.Problem = strSubject
                    lngQueueID = newCall.QueueID
                    intSiteID = newCall.SiteID
                    lngGroupID = newCall.SkillGroupID
                    lngUserID = newCall.UserID
                    lngKey1 = newCall.Key1
                    lngKey2 = newCall.Key2
                    lngKey3 = newCall.Key3
                    lngCallTypeID = newCall.CallTypeID
                    lngPriorityID = newCall.PriorityID

                    If newCall.DueDate = Nothing Then
                        dtmCallDueDate = Get_DueDate(newCall.QueueID, newCall.PriorityID, intTimeShift, Now)
                        newCall.DueDate = dtmCallDueDate
                    End If

                    lngAuditActionCount = Log_NewCall(lngNewCallID, lngParentRecordID, intSiteID, lngQueueID, lngGroupID, lngUserID, lngKey1, lngKey2, lngKey3, lngCallTypeID, lngPriorityID, dtmCallDueDate, _
                                          strNewCallFromAddress, strNewCallToAddress, strNewCallCcAddress, strNewCallBccAddress, strSubject, strNewCallBody, strNewCallFromName, strNewCallFromLastName, _
                                          blnProcessOpenNotification, intReceivedByID, False, newCall)

                    If lngAuditActionCount = -99 Then
                        blnProcessTagRoute = False
                        WriteToDebugLog(Now & " >> Failed to log new call based on Tag Route XML")
                    Else
                        blnAssignQueueID = True
                        WriteToDebugLog(Now & " >> Call logged based on Tag Routing Rule, " & strTagRoutingRuleName)
                        ApplyTagRoutingTasks(lngNewCallID, strNewCallBody, strTagRoutingRuleActionName, newCall)
                    End If
                Else
                    WriteToDebugLog(Now & " >> Custom Tag Route was not detected.")
                End If

            End If

            blnReceivedCallTag = False
            If blnCheckEmailXML And Not blnProcessTagRoute Then
                WriteToDebugLog(Now & " >> Checking message body for Call XML")
                If Process_CallXML(strNewCallBody, strPlainTextBody, newCall) Then

                    WriteToDebugLog(Now & " >> Call XML detected")

                    newCall.CallID = lngNewCallID
                    For q = 0 To objQDataSet.Tables(0).Rows.Count - 1
                        ' Check incoming TAG for Queue and if valid, Check For Due Date and if Null use Get_Due_Date function to get it.
                        If Not IsDBNull(objQDataSet.Tables(0).Rows(q).Item("QueueID")) Then

                            If CInt(objQDataSet.Tables(0).Rows(q).Item("QueueID")) = newCall.QueueID Then

                                blnReceivedCallTag = True
                                intUserQueue = q
                                If Not IsDBNull(objQDataSet.Tables(0).Rows(q).Item("TimeShift")) Then
                                    intTimeShift = CInt(objQDataSet.Tables(0).Rows(q).Item("TimeShift"))
                                Else
                                    intTimeShift = 0
                                End If
                                blnProcessOpenNotification = False
                                If Not IsDBNull(objQDataSet.Tables(0).Rows(q).Item("OpenConfirmationOnAutoLog")) Then
                                    blnProcessOpenNotification = CBool(objQDataSet.Tables(0).Rows(q).Item("OpenConfirmationOnAutoLog"))
                                End If

                                Exit For

                            End If

                        End If

                    Next q

                    If blnReceivedCallTag Then

                        If newCall.DueDate = Nothing Then
                            dtmCallDueDate = Get_DueDate(newCall.QueueID, newCall.PriorityID, intTimeShift, Now)
                            newCall.DueDate = dtmCallDueDate
                        End If

                    Else
                        WriteToDebugLog(Now & " >> Call XML contains invalid queue - call will be logged as email")
                    End If

                    If blnReceivedCallTag Then
                        blnProcessOpenNotification = newCall.OpenNotificationOnLog
                        lngAuditActionCount = Log_NewCall(lngNewCallID, lngParentRecordID, intSiteID, lngQueueID, lngGroupID, lngUserID, lngKey1, lngKey2, lngKey3, lngCallTypeID, lngPriorityID, dtmCallDueDate, _
                                              strNewCallFromAddress, strNewCallToAddress, strNewCallCcAddress, strNewCallBccAddress, strSubject, strNewCallBody, strNewCallFromName, strNewCallFromLastName, _
                                              blnProcessOpenNotification, intReceivedByID, True, newCall)

                        If lngAuditActionCount = -99 Then
                            WriteToDebugLog(Now & " >> Failed to log new call based on XML - call will be logged as email")
                            blnReceivedCallTag = False
                        Else
                            blnAssignQueueID = True
                        End If
                    End If
                End If
            End If

            If Not blnReceivedCallTag Then
                Dim strXMRouteRuleName As String = ""

                If blnApplyCustomRoutingRules And Not blnProcessTagRoute Then

                    Dim toAddress As String = ""

                    Select Case intMailProtocol
                        Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4
                            For q = 0 To objMail.To.Count - 1
                                If toAddress <> "" Then
                                    toAddress = toAddress & "; " & objMail.To(q).EmailAddress
                                Else
                                    toAddress = objMail.To(q).EmailAddress
                                End If
                            Next
                            If blnRouteCcAsTo Then
                                For q = 0 To objMail.CC.Count - 1
                                    If toAddress <> "" Then
                                        toAddress = toAddress & "; " & objMail.CC(q).EmailAddress
                                    Else
                                        toAddress = objMail.CC(q).EmailAddress
                                    End If
                                Next
                            End If
                        Case MAILINPROTOCOL.EWS
                            For q = 0 To EWSEmailMessage.ToRecipients.Count - 1
                                If toAddress <> "" Then
                                    toAddress = toAddress & "; " & EWSEmailMessage.ToRecipients(q).Address
                                Else
                                    toAddress = EWSEmailMessage.ToRecipients(q).Address
                                End If
                            Next
                            If blnRouteCcAsTo Then
                                For q = 0 To EWSEmailMessage.CcRecipients.Count - 1
                                    If toAddress <> "" Then
                                        toAddress = toAddress & "; " & EWSEmailMessage.CcRecipients(q).Address
                                    Else
                                        toAddress = EWSEmailMessage.CcRecipients(q).Address
                                    End If
                                Next
                            End If
                    End Select

                    blnProcessRouteRule = False

                    WriteToDebugLog(Now & " >> Routing Rules Processing:")
                    WriteToDebugLog(Now & " >> Message From: " & strNewCallFromAddress)
                    WriteToDebugLog(Now & " >> Message To: " & toAddress)
                    WriteToDebugLog(Now & " >> Message Subject: " & strSubject)

                    If ApplyCustomRoutingRules(strNewCallFromAddress, toAddress, strSubject, strXMRouteRuleName, lngNewQueueID, lngNewGroupID, lngNewUserID, lngNewKey1, lngNewKey2, lngNewKey3, lngNewCallTypeID, intPriorityID, intUrgencyID, intRiskID, intProductTypeID, intProductID, intImpactID, intServiceAreaID, intSymptomCodeID, intCauseCodeID, blnCustomRouteDisableGlobalOpenRequestCheck) Then

                        WriteToDebugLog(Now & " >> Custom Call Route, " & strXMRouteRuleName & ", has passed all checks")

                        blnProcessRouteRule = False
                        For q = 0 To objQDataSet.Tables(0).Rows.Count - 1
                            If Not IsDBNull(objQDataSet.Tables(0).Rows(q).Item("QueueID")) Then
                                If CInt(objQDataSet.Tables(0).Rows(q).Item("QueueID")) = lngNewQueueID Then
                                    blnProcessRouteRule = True
                                    intUserQueue = q
                                    Exit For
                                End If
                            End If
                        Next q

                        If Not blnProcessRouteRule Then
                            WriteToDebugLog(Now & " >> Custom Call Route defines invalid Queue - Call will be logged as normal.")
                        End If

                    Else
                        WriteToDebugLog(Now & " >> No Rules Apply")
                    End If
                ElseIf Not blnProcessTagRoute Then
                    WriteToDebugLog(Now & " >> Routing Rules Disabled")
                Else
                    WriteToDebugLog(Now & " >> Skip Routing Rules due to Tag Route Rule")
                End If

                ' Determine if blnProcessRouteRule = False AND blnProcessTagRoute = False
                If Not blnProcessRouteRule And Not blnProcessTagRoute Then

                    Dim intDefaultQueueIndex As Integer = -1

                    WriteToDebugLog(Now & " >> Determining The Default Queue DataSet Index Value And The Redirect Queue DataSet Index Value")
                    For q = 0 To objQDataSet.Tables(0).Rows.Count - 1
                        If Not IsDBNull(objQDataSet.Tables(0).Rows(q).Item("QueueID")) Then
                            If CInt(objQDataSet.Tables(0).Rows(q).Item("QueueID")) = intDefaultQueueID Then
                                intDefaultQueueIndex = q
                            End If

                            If CInt(objQDataSet.Tables(0).Rows(q).Item("QueueID")) = intRedirectQueue Then
                                intRedirectQueueIndex = q
                            End If

                            If CInt(objQDataSet.Tables(0).Rows(q).Item("QueueID")) = intMailboxQueueID Then
                                intMailboxQueueIndex = q
                            End If

                        End If
                    Next q

                    intUserQueue = -1
                    Dim CallAddress As String = ""

                    Select Case intMailProtocol
                        Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4
                            For intCount2 = 0 To objMail.To.Count - 1
                                CallAddress = objMail.To(intCount2).EmailAddress
                                intUserQueue = Get_QueueIDByAddress(objQDataSet, CallAddress)
                                If intUserQueue <> -1 Then
                                    Exit For
                                End If
                            Next intCount2
                        Case MAILINPROTOCOL.EWS
                            For intCount2 = 0 To EWSEmailMessage.ToRecipients.Count - 1
                                CallAddress = EWSEmailMessage.ToRecipients(intCount2).Address
                                intUserQueue = Get_QueueIDByAddress(objQDataSet, CallAddress)
                                If intUserQueue <> -1 Then
                                    Exit For
                                End If
                            Next intCount2
                    End Select

                    If intUserQueue = -1 Then
                        Select Case intMailProtocol
                            Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4
                                For intCount2 = 0 To objMail.CC.Count - 1
                                    CallAddress = objMail.CC(intCount2).EmailAddress
                                    intUserQueue = Get_QueueIDByAddress(objQDataSet, CallAddress)
                                    If intUserQueue <> -1 Then
                                        Exit For
                                    End If
                                Next intCount2
                            Case MAILINPROTOCOL.EWS
                                For intCount2 = 0 To EWSEmailMessage.CcRecipients.Count - 1
                                    CallAddress = EWSEmailMessage.CcRecipients(intCount2).Address
                                    intUserQueue = Get_QueueIDByAddress(objQDataSet, CallAddress)
                                    If intUserQueue <> -1 Then
                                        Exit For
                                    End If
                                Next intCount2
                        End Select
                    End If

                    If intUserQueue = -1 Then
                        Select Case intMailProtocol
                            Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4
                                For intCount2 = 0 To objMail.BCC.Count - 1
                                    CallAddress = objMail.BCC(intCount2).EmailAddress
                                    intUserQueue = Get_QueueIDByAddress(objQDataSet, CallAddress)
                                    If intUserQueue <> -1 Then
                                        Exit For
                                    End If
                                Next intCount2
                            Case MAILINPROTOCOL.EWS
                                For intCount2 = 0 To EWSEmailMessage.BccRecipients.Count - 1
                                    CallAddress = EWSEmailMessage.BccRecipients(intCount2).Address
                                    intUserQueue = Get_QueueIDByAddress(objQDataSet, CallAddress)
                                    If intUserQueue <> -1 Then
                                        Exit For
                                    End If
                                Next intCount2
                        End Select
                    End If

                    If (intUserQueue <> -1) Then
                        If Get_CountQueueIDByAddress(objQDataSet, CallAddress) > 1 Then
                            intUserQueue = -1
                            WriteToDebugLog(Now & " >> The Call destination address can be mapped to more than one queue. The Call will be logged with the default Queue.")
                        End If
                    End If

                    If intApplyDefaultQueue = 1 Then
                        intUserQueue = -1
                        WriteToDebugLog(Now & " >> New Calls Will Be Mapped To Default Queue.")
                    End If

                    If blnRedirect And Not (intRedirectQueueIndex = -1) Then
                        'callxx contains a tag - this is a redirect call from the existing callxx, log this call in queuez
                        intUserQueue = intRedirectQueueIndex
                        lngParentRecordID = lngOriginalCallID
                        strSubject = "Redirect Call"
                    End If

                    If Not intApplyDefaultQueue = 1 AndAlso Not blnRedirect AndAlso intMailboxQueueID <> 0 AndAlso intMailboxQueueIndex >= 0 Then
                        'new call in the mailbox queue - put this in the queue that owns the mailbox after processing the custom tag  " Redirect to QueueZ"
                        intUserQueue = intMailboxQueueIndex
                        WriteToDebugLog(Now & " >> Multi Mailbox Enabled. New Calls Will Be Mapped To The Default Queue Of The Mailbox.")
                    End If

                    If intUserQueue = -1 Then
                        WriteToDebugLog(Now & " >> Unable To Map Email To Queue. Log The Call With The Default Queue If The Queue Is Enabled.")
                        If intDefaultQueueIndex <> -1 Then
                            If objQDataSet.Tables(0).Rows(intDefaultQueueIndex).Item("QueueStatus") Then
                                intUserQueue = intDefaultQueueIndex
                                blnAssignQueueID = True
                            End If
                        Else
                            WriteToDebugLog(Now & " >> Cannot determine default queue. Using the first Queue is available list of Queues.")
                            intUserQueue = 0
                            blnAssignQueueID = True
                        End If
                    Else
                        WriteToDebugLog(Now & " >> Mapped Email To Queue - " & objQDataSet.Tables(0).Rows(intUserQueue).Item("QueueName"))
                        If objQDataSet.Tables(0).Rows(intUserQueue).Item("QueueStatus") Then
                            blnAssignQueueID = True
                            WriteToDebugLog(Now & " >> Queue is enabled.")
                        End If
                    End If
                Else
                    If blnProcessRouteRule Then
                        WriteToDebugLog(Now & " >> Call will be logged based on Custom Routing Rule, " & strXMRouteRuleName)
                        blnAssignQueueID = True
                    End If

                End If

                WriteToDebugLog(Now & " >> Determine if an open confirmation email is to be sent to the requestor(s)")
                blnProcessOpenNotification = False
                If intUserQueue <> -1 AndAlso Not IsDBNull(objQDataSet.Tables(0).Rows(intUserQueue).Item("OpenConfirmationOnAutoLog")) Then
                    blnProcessOpenNotification = CBool(objQDataSet.Tables(0).Rows(intUserQueue).Item("OpenConfirmationOnAutoLog"))
                End If
                ' set blnProcessOpenNotification to blnCustomRouteDisableGlobalOpenRequestCheck result if either blnProcessRouteRule 
                ' or blnProcessTagRoute is True
                If blnProcessRouteRule Or blnProcessTagRoute Then blnProcessOpenNotification = blnCustomRouteDisableGlobalOpenRequestCheck

                If blnAssignQueueID Then
                    WriteToDebugLog(Now & " >> Set the Queue ID and Priority ID")

                    lngKey1 = 0
                    lngKey2 = 0
                    lngKey3 = 0
                    lngCallTypeID = 0
                    If Not blnProcessRouteRule AndAlso Not blnProcessTagRoute Then
                        lngQueueID = CInt(objQDataSet.Tables(0).Rows(intUserQueue).Item("QueueID"))
                        lngPriorityID = CInt(objQDataSet.Tables(0).Rows(intUserQueue).Item("PriorityStart"))
                        If Not IsDBNull(objQDataSet.Tables(0).Rows(intUserQueue).Item("DefaultGroupID")) Then
                            lngGroupID = CInt(objQDataSet.Tables(0).Rows(intUserQueue).Item("DefaultGroupID"))
                        Else
                            lngGroupID = 0
                        End If
                        If Not IsDBNull(objQDataSet.Tables(0).Rows(intUserQueue).Item("DefaultUserID")) Then
                            lngUserID = CInt(objQDataSet.Tables(0).Rows(intUserQueue).Item("DefaultUserID"))
                        Else
                            lngUserID = 0
                        End If
                    ElseIf blnProcessRouteRule And Not blnProcessTagRoute Then
                        lngQueueID = lngNewQueueID
                        lngGroupID = lngNewGroupID
                        lngUserID = lngNewUserID
                        lngKey1 = lngNewKey1
                        lngKey2 = lngNewKey2
                        lngKey3 = lngNewKey3
                        lngCallTypeID = lngNewCallTypeID
                        newCall.UrgencyID = intUrgencyID
                        newCall.RiskID = intRiskID
                        newCall.ProductTypeID = intProductTypeID
                        newCall.ProductID = intProductID
                        newCall.ImpactID = intImpactID
                        newCall.ServiceAreaID = intServiceAreaID
                        newCall.SymptomCodeID = intSymptomCodeID
                        newCall.CauseCodeID = intCauseCodeID

                        WriteToDebugLog(Now & " >> Custom Route Data: QueueID(" & lngQueueID.ToString & "); GroupID(" & lngGroupID.ToString & "); UserID(" & lngUserID.ToString & "); Key1(" & lngKey1.ToString & "); Key2(" & lngKey2.ToString & "); Key3(" & lngKey3.ToString & "); PriorityID(" & lngPriorityID.ToString & "); CallTypeID(" & lngCallTypeID.ToString & ")")

                        If intPriorityID <= 0 Or intPriorityID > 10 Then
                            lngPriorityID = CInt(objQDataSet.Tables(0).Rows(intUserQueue).Item("PriorityStart"))
                            WriteToDebugLog(Now & " >> Custom Call Route defines invalid or default Priority. Default Priority, " & lngPriorityID.ToString & " will be applied.")
                        Else
                            lngPriorityID = intPriorityID
                        End If
                    End If

                    If Not IsDBNull(objQDataSet.Tables(0).Rows(intUserQueue).Item("TimeShift")) Then
                        intTimeShift = CInt(objQDataSet.Tables(0).Rows(intUserQueue).Item("TimeShift"))
                    Else
                        intTimeShift = 0
                    End If

                    dtmCallDueDate = Get_DueDate(lngQueueID, lngPriorityID, intTimeShift, Now)

                    If Len(strNewCallFromName) > 100 Then
                        strNewCallFromName = Mid(strNewCallFromName, 1, 100)
                    End If

                    If blnEmailEmbeddedObjects Then

                        WriteToDebugLog(Now & " >> Checking for embedded email objects")

                        Select Case intMailProtocol
                            Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4
                                Dim tempString As String = ""
                                tempString = Process_EmbeddedObjects(intSiteID, lngRecordID, lngRecordTypeID, objMail)
                                If tempString <> "" Then
                                    WriteToDebugLog(Now & " >> Embedded email objects detected")
                                    strNewCallBody = tempString
                                End If
                            Case MAILINPROTOCOL.EWS
                                Dim tempString As String = ""
                                tempString = Process_EWSEmbeddedObjects(intSiteID, lngRecordID, lngRecordTypeID, EWSEmailMessage)
                                If tempString <> "" Then
                                    WriteToDebugLog(Now & " >> Embedded email objects detected")
                                    strNewCallBody = tempString
                                End If
                        End Select
                    End If

                    If Not blnProcessTagRoute Then
                        WriteToDebugLog(Now & " >> Log the call - Determine The Action Count")
                        intReceivedByID = 2

                        lngAuditActionCount = Log_NewCall(lngNewCallID, lngParentRecordID, intSiteID, lngQueueID, lngGroupID, lngUserID, lngKey1, lngKey2, lngKey3, lngCallTypeID, lngPriorityID, dtmCallDueDate, _
                                              strNewCallFromAddress, strNewCallToAddress, strNewCallCcAddress, strNewCallBccAddress, strSubject, strNewCallBody, strNewCallFromName, strNewCallFromLastName, _
                                              blnProcessOpenNotification, intReceivedByID, False, newCall)

                        If blnProcessRouteRule Then
                            lngAuditActionCount = oActionDetails.Update_AuditLog(lngNewCallID, lngParentRecordID, intSiteID, 271, 1, "Logged via system routing rule """ & strXMRouteRuleName & """", _
                                                                 strNewCallFromAddress, strNewCallToAddress, strNewCallCcAddress, strNewCallBccAddress, strSubject, strNewCallBody, "", 0, 0, 0, 0, "")
                        End If

                    End If
                End If
            End If

            If blnAssignQueueID Then

                If blnReceivedCallTag Then
                    intSiteID = newCall.SiteID
                    lngQueueID = newCall.QueueID
                End If

                ' Process the Attachments
                Process_Attachments(objMail, EWSEmailMessage, intSiteID, lngNewCallID, RECORDTYPE.Call, lngAuditActionCount, strTempAttFolder)

                WriteToDebugLog(Now & " >> Determine the open confirmation template for the queue, provide the requestor with email confirmation")
                Dim queue As New QueueDetails
                queue.ConnectionString = strConnect
                queue.QueueID = lngQueueID

                If queue.GetQueueDetails Then
                    WriteToDebugLog(Now & " >> Determined Queue Details")
                Else
                    WriteToDebugLog(Now & " >> Unable To Determine Queue Details")
                End If

                WriteToDebugLog(Now & " >> Determine the primary email address for the queue")
                Dim strDefaultAddress As String = ""
                If Not IsDBNull(objQDataSet.Tables(0).Rows(intUserQueue).Item("PrimaryAddress")) Then
                    strDefaultAddress = CStr(objQDataSet.Tables(0).Rows(intUserQueue).Item("PrimaryAddress"))
                End If

                WriteToDebugLog(Now & " >> Append the ticket number to the message")
                If queue.OpenSubject <> "" Then
                    strSubject = queue.OpenSubject & " " & oGlobalSettings.CallTagPrefix & lngNewCallID.ToString & oGlobalSettings.CallTagSuffix
                Else
                    strSubject = ""
                End If
                strNewCallBody = queue.OpenMessage
                queue = Nothing

                WriteToDebugLog(Now & " >> Append the queue signature to the message body")
                WriteToDebugLog(Now & " >> Parse the subject and body replacing tags with call properties")
                If oMailUtil.GetCallDetails(lngNewCallID) Then
                    strSubject = oMailUtil.ParseMailText(strSubject, intRegionID, True)
                    strNewCallBody = oMailUtil.ParseMailText(strNewCallBody, intRegionID, True)
                End If

                WriteToDebugLog(Now & " >> Update the audit log - Open confirmation")
                lngActionID = 21
                strActionDetails = oGlobalSettings.SysLabels("SysLabel1") & " open confirmation"

                If blnProcessOpenNotification Then
                    blnSendOpenNotification = 1
                    If blnReceivedCallTag AndAlso Not newCall.OpenNotificationOnLog Then blnSendOpenNotification = 0
                Else
                    blnSendOpenNotification = 0
                End If

                oActionDetails.Update_AuditLog(lngNewCallID, 0, intSiteID, lngActionID, 1, strActionDetails, "", _
                                                        "", "", "", strSubject, _
                                                        strNewCallBody, "", 0, 0, blnSendOpenNotification, 1, "")

                If blnReceivedCallTag AndAlso newCall.CallStatusID = 3 Then
                    If newCall.SolutionTypeID = 3 Then
                        lngActionID = 16
                        strActionDetails = CStr(oGlobalSettings.SysLabels("SysLabel1")) & " resolved and closed"
                        oActionDetails.Update_AuditLog(lngNewCallID, 0, intSiteID, lngActionID, 1, strActionDetails, "", _
                                                          "", "", "", "", _
                                                          "", "", 0, newCall.ResUserID, 1, 1, "")
                    End If

                    If newCall.CloseNotificationOnLog Then

                        WriteToDebugLog(Now & " >> Determine the close confirmation template for the queue, provide the requestor with email confirmation")
                        Dim close As New CloseConfirmation
                        close.ConnectionString = oGlobalSettings.ConnectionString
                        close.QueueID = newCall.QueueID
                        close.SetCloseConfirmation()

                        WriteToDebugLog(Now & " >> Determine the primary email address for the queue")
                        Dim strDefaultAddress2 As String = ""
                        If Not IsDBNull(objQDataSet.Tables(0).Rows(intUserQueue).Item("PrimaryAddress")) Then
                            strDefaultAddress2 = CStr(objQDataSet.Tables(0).Rows(intUserQueue).Item("PrimaryAddress"))
                        End If

                        If close.Subject <> "" Then
                            strSubject = close.Subject & " " & oGlobalSettings.CallTagPrefix & lngNewCallID.ToString & oGlobalSettings.CallTagSuffix
                        Else
                            strSubject = ""
                        End If

                        strNewCallBody = close.Message

                        If oMailUtil.GetCallDetails(lngNewCallID) Then
                            strSubject = oMailUtil.ParseMailText(strSubject, intRegionID, True)
                            strNewCallBody = oMailUtil.ParseMailText(strNewCallBody, intRegionID, True)
                        End If

                        ' add survey section
                        If oGlobalSettings.VersaSurveys = True Then
                            strNewCallBody = oMailUtil.ApplySurveyCheckSum(strNewCallBody, oGlobalSettings.VersaSurveyURL, lngNewCallID)
                        End If

                        lngActionID = 22
                        strActionDetails = CStr(oGlobalSettings.SysLabels("SysLabel1")) & " closed confirmation"

                        oActionDetails.Update_AuditLog(lngNewCallID, 0, intSiteID, lngActionID, 1, strActionDetails, "", _
                                                                "", "", "", strSubject, _
                                                                strNewCallBody, "", 0, 0, 1, 1, "")
                        close = Nothing
                    End If
                End If
            End If

            newCall = Nothing

        Else ' Existing Call, Problem or Change Request - or existing Task

            Dim RecordStatusID As Integer = 0
            Dim RecordDueDate As Date = Nothing
            Dim RecordUpdateText As String = String.Empty
            Dim ReopenRecord As Boolean = False
            Dim EmailStalledDueDate As Date = Nothing

            If blnUndeliverable Then
                UndeliverableNotificationInt = 0
            Else
                UndeliverableNotificationInt = 1
            End If

            If Not blnExistingTaskUpdate Then

                Select Case lngRecordTypeID
                    Case RECORDTYPE.Call
                        WriteToDebugLog(Now & " >> Existing Call: " & lngNewCallID.ToString)
                    Case RECORDTYPE.Problem
                        WriteToDebugLog(Now & " >> Existing Problem: " & lngNewProblemID.ToString)
                    Case RECORDTYPE.ChangeRequest
                        WriteToDebugLog(Now & " >> Existing Change Request: " & lngNewChangeRequestID.ToString)
                End Select

                ' strip out Null values 
                strNewCallBody = oUtils.RemoveNulls(strNewCallBody)

                If blnEmailEmbeddedObjects Then

                    WriteToDebugLog(Now & " >> Checking for embedded email objects")

                    Select Case intMailProtocol
                        Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4
                            Dim tempString As String = ""
                            tempString = Process_EmbeddedObjects(intSiteID, lngRecordID, lngRecordTypeID, objMail)
                            If tempString <> "" Then
                                WriteToDebugLog(Now & " >> Embedded email objects detected")
                                strNewCallBody = tempString
                            End If
                        Case MAILINPROTOCOL.EWS
                            Dim tempString As String = ""
                            tempString = Process_EWSEmbeddedObjects(intSiteID, lngRecordID, lngRecordTypeID, EWSEmailMessage)
                            If tempString <> "" Then
                                WriteToDebugLog(Now & " >> Embedded email objects detected")
                                strNewCallBody = tempString
                            End If
                    End Select
                End If

                Select Case lngRecordTypeID
                    Case RECORDTYPE.Call
                        WriteToDebugLog(Now & " >> Update the Call audit log - Email Update")
                        lngRecordID = lngNewCallID
                        lngActionID = 19
                        strActionDetails = "Email update"
                        lngAuditActionCount = oActionDetails.Update_AuditLog(lngRecordID, 0, intSiteID, lngActionID, 1, strActionDetails, _
                                                                     strNewCallFromAddress, strNewCallToAddress, strNewCallCcAddress, strNewCallBccAddress, strSubject, _
                                                                     strNewCallBody, "", 0, 0, UndeliverableNotificationInt, 1, "")

                    Case RECORDTYPE.Problem
                        WriteToDebugLog(Now & " >> Update the Problem audit log - Email Update")
                        lngRecordID = lngNewProblemID
                        lngActionID = 132
                        strActionDetails = "Email update"
                        lngAuditActionCount = oProblemActionDetails.Update_AuditLog(lngRecordID, 0, intSiteID, lngActionID, 1, strActionDetails, _
                                                               strNewCallFromAddress, strNewCallToAddress, strNewCallCcAddress, strNewCallBccAddress, strSubject, _
                                                               strNewCallBody, "", 0, 0, UndeliverableNotificationInt, 1, "")

                    Case RECORDTYPE.ChangeRequest
                        WriteToDebugLog(Now & " >> Update the Change Request audit log - Email Update")
                        lngRecordID = lngNewChangeRequestID
                        lngActionID = 241
                        strActionDetails = "Email update"
                        lngAuditActionCount = oChangeRequestActionDetails.Update_AuditLog(lngRecordID, 0, intSiteID, lngActionID, 1, strActionDetails, _
                                                                       strNewCallFromAddress, strNewCallToAddress, strNewCallCcAddress, strNewCallBccAddress, strSubject, _
                                                                       strNewCallBody, "", 0, 0, UndeliverableNotificationInt, 1, "")
                End Select

                ' Process any attachments
                Process_Attachments(objMail, EWSEmailMessage, intSiteID, lngRecordID, lngRecordTypeID, lngAuditActionCount, strTempAttFolder)

                ' Check on the update as to next Due Date

                Select Case lngRecordTypeID
                    Case RECORDTYPE.Call
                        RecordStatusID = oCallDetails.CallStatusID
                        RecordDueDate = oCallDetails.DueDate
                        lngQueueID = oCallDetails.QueueID
                        lngPriorityID = oCallDetails.PriorityID
                    Case RECORDTYPE.Problem
                        RecordStatusID = oProblemDetails.ProblemStatusID
                        RecordDueDate = oProblemDetails.DueDate
                        lngQueueID = oProblemDetails.QueueID
                        lngPriorityID = oProblemDetails.PriorityID
                    Case RECORDTYPE.ChangeRequest
                        RecordStatusID = oChangeRequestDetails.ChangeRequestStatusID
                        RecordDueDate = oChangeRequestDetails.DueDate
                        lngQueueID = oChangeRequestDetails.QueueID
                        lngPriorityID = oChangeRequestDetails.PriorityID
                End Select

                If RecordStatusID = 3 Then
                    If blnReOpenClosed Then ' determine if we are allowed to re-open this record
                        ReopenRecord = True
                    End If
                ElseIf RecordStatusID > 3 Then
                    ReopenRecord = True
                End If

                ' check for Stalled Status
                If RecordStatusID = 5 Then
                    WriteToDebugLog(Now & " >> Status of Record is currently Stalled - About to recalculate Due Date")
                    EmailStalledDueDate = ReCalcDueDateFromStalledDate(lngRecordID, lngRecordTypeID, RecordDueDate)
                    If EmailStalledDueDate <> Nothing Then
                        UpdateRecordDueDate(lngRecordID, lngRecordTypeID, intSiteID, EmailStalledDueDate)
                        Select Case lngRecordTypeID
                            Case RECORDTYPE.Call
                                strActionDetails = "Due Date updated from " & oCallDetails.DueDate.ToString & " to " & EmailStalledDueDate.ToString
                                WriteToDebugLog(Now & " >> Update the audit log for Stalled Call - Due Date Change")
                                oActionDetails.Update_AuditLog(lngRecordID, 0, intSiteID, 5, 1, strActionDetails, _
                                                    "", "", _
                                                    "", "", _
                                                    "", "", _
                                                    "", 0, 0, 1, 1, "")
                            Case RECORDTYPE.Problem
                                strActionDetails = "Due Date updated from " & oProblemDetails.DueDate.ToString & " to " & EmailStalledDueDate.ToString
                                WriteToDebugLog(Now & " >> Update the audit log for Stalled Problem - Due Date Change")
                                oProblemActionDetails.Update_AuditLog(lngRecordID, 0, intSiteID, 5, 1, strActionDetails, _
                                                    "", "", _
                                                    "", "", _
                                                    "", "", _
                                                    "", 0, 0, 1, 1, "")
                            Case RECORDTYPE.ChangeRequest
                                strActionDetails = "Due Date updated from " & oChangeRequestDetails.DueDate.ToString & " to " & EmailStalledDueDate.ToString
                                WriteToDebugLog(Now & " >> Update the audit log for Stalled Change Request - Due Date Change")
                                oChangeRequestActionDetails.Update_AuditLog(lngRecordID, 0, intSiteID, 5, 1, strActionDetails, _
                                                "", "", _
                                                "", "", _
                                                "", "", _
                                                "", 0, 0, 1, 1, "")
                        End Select
                    End If
                ElseIf blnUpdateDueDateOnEmailUpdate And Not RecordStatusID = 3 Then
                    WriteToDebugLog(Now & " >> Checking for Due Date Change due to Global Setting - UpdateDueDateOnEmailUpdate")
                    EmailStalledDueDate = Get_DueDate(lngQueueID, lngPriorityID, 0, Now)
                    If RecordDueDate <> EmailStalledDueDate Then
                        RecordUpdateText = "The Due Date has been updated from " & RecordDueDate.ToString & " to " & EmailStalledDueDate.ToString & " due to Email Update Received"
                        WriteToDebugLog(Now & " >> Update Record Due Date")
                        UpdateRecordDueDate(lngRecordID, lngRecordTypeID, intSiteID, EmailStalledDueDate)
                        WriteToDebugLog(Now & " >> Update the audit log - Due Date Change")

                        Select Case lngRecordTypeID
                            Case RECORDTYPE.Call
                                oActionDetails.Update_AuditLog(lngRecordID, 0, intSiteID, 5, 1, RecordUpdateText, _
                                                            "", "", _
                                                            "", "", _
                                                            "", "", _
                                                            "", 0, 0, 1, 1, "")
                            Case RECORDTYPE.Problem
                                oProblemActionDetails.Update_AuditLog(lngRecordID, 0, intSiteID, 103, 1, RecordUpdateText, _
                                                            "", "", _
                                                            "", "", _
                                                            "", "", _
                                                            "", 0, 0, 1, 1, "")
                            Case RECORDTYPE.ChangeRequest
                                oChangeRequestActionDetails.Update_AuditLog(lngRecordID, 0, intSiteID, 209, 1, RecordUpdateText, _
                                            "", "", _
                                            "", "", _
                                            "", "", _
                                            "", 0, 0, 1, 1, "")
                        End Select

                        WriteToDebugLog(Now & " >> Updated the audit log - Due Date Change")
                    Else
                        WriteToDebugLog(Now & " >> Existing Record - Email Update did not trigger Due Date Change")
                    End If
                Else
                    WriteToDebugLog(Now & " >> Not Checking for Due Date Change due to Global Setting - UpdateDueDateOnEmailUpdate")
                End If

                If ReopenRecord Then
                    Update_RecordStatus(lngRecordID, lngRecordTypeID, intSiteID, 7)
                    WriteToDebugLog(Now & " >> Updated the Record Status to Re-Opened")
                    Select Case lngRecordTypeID
                        Case RECORDTYPE.Call
                            strActionDetails = oGlobalSettings.SysLabels("SysLabel1") & " Status changed from " & oCallDetails.CallStatus & " to " & Get_RecordStatus(7, lngRecordTypeID) & " Due to Email Update Received"
                            lngActionID = 17
                            lngAuditActionCount = oActionDetails.Update_AuditLog(lngRecordID, 0, intSiteID, lngActionID, 1, strActionDetails, "", "", "", "", "", "", "", 0, 0, 1, 1, "")
                        Case RECORDTYPE.Problem
                            strActionDetails = oGlobalSettings.SysLabels("SysLabel33") & " Status changed from " & oProblemDetails.ProblemStatus & " to " & Get_RecordStatus(7, lngRecordTypeID) & " Due to Email Update Received"
                            lngActionID = 130
                            lngAuditActionCount = oProblemActionDetails.Update_AuditLog(lngRecordID, 0, intSiteID, lngActionID, 1, strActionDetails, "", "", "", "", "", "", "", 0, 0, 1, 1, "")
                        Case RECORDTYPE.ChangeRequest
                            strActionDetails = oGlobalSettings.SysLabels("SysLabel41") & " Status changed from " & oChangeRequestDetails.ChangeRequestStatus & " to " & Get_RecordStatus(7, lngRecordTypeID) & " Due to Email Update Received"
                            lngActionID = 239
                            lngAuditActionCount = oChangeRequestActionDetails.Update_AuditLog(lngRecordID, 0, intSiteID, lngActionID, 1, strActionDetails, "", "", "", "", "", "", "", 0, 0, 1, 1, "")
                    End Select
                End If


            Else   'Task Update

                WriteToDebugLog(Now & " >> Task Update for Task # " & lngNewTaskID.ToString)

                ' strip out Null values 
                strNewCallBody = oUtils.RemoveNulls(strNewCallBody)

                If blnEmailEmbeddedObjects Then

                    WriteToDebugLog(Now & " >> Checking for Task embedded email objects")

                    Dim tempString As String = ""
                    Select Case intMailProtocol
                        Case MAILINPROTOCOL.EWS
                            tempString = Process_EWSEmbeddedObjects(intSiteID, lngNewTaskID, RECORDTYPE.Task, EWSEmailMessage)
                        Case Else
                            tempString = Process_EmbeddedObjects(intSiteID, lngNewTaskID, RECORDTYPE.Task, objMail)
                    End Select
                    If tempString <> "" Then
                        WriteToDebugLog(Now & " >> Embedded Task email objects detected")
                        strNewCallBody = tempString
                    End If
                End If

                lngActionID = 76
                strActionDetails = "Task Email Update"
                lngAuditActionCount = oTaskDetails1.Update_TaskAuditLog(lngNewTaskID, oTaskDetails1.RecordID, oTaskDetails1.RecordTypeID, intSiteID, lngActionID, 1, strActionDetails, _
                                                             strNewCallFromAddress, strNewCallToAddress, strNewCallCcAddress, strNewCallBccAddress, strSubject, _
                                                             strNewCallBody, "", 0, 0, UndeliverableNotificationInt, 1, "")

                If Process_TaskUpdateXML(strNewCallBody, oTaskDetails1) Then
                    If oTaskDetails1.SetTaskDetails Then
                        WriteToDebugLog(Now & " >> Updated Task Details")
                    Else
                        WriteToDebugLog(Now & " >> Failed to update Task Details")
                    End If
                    WriteToDebugLog(Now & " >> Task Email Update Resulted In Changes To Task Details - Now Generating Appropriate Audit Logs")
                    oTaskDetails1.GenerateAuditLogs(oTaskDetails2, oTaskDetails1, oGlobalSettings, "", "")
                Else
                    WriteToDebugLog(Now & " >> Invalid XML Or Nothing To Process For Task Update")
                End If

                If blnTaskEmailUpdateParent Then

                    lngActionID = 262
                    strActionDetails = "Task Update Parent"
                    lngAuditActionCount = oTaskDetails1.Update_TaskAuditLog(lngNewTaskID, oTaskDetails1.RecordID, oTaskDetails1.RecordTypeID, intSiteID, lngActionID, 1, strActionDetails, _
                                                                 strNewCallFromAddress, strNewCallToAddress, strNewCallCcAddress, strNewCallBccAddress, strSubject, _
                                                                 strNewCallBody, "", 0, 0, UndeliverableNotificationInt, 1, "")

                End If

            End If

            RecordStatusID = 0
            RecordDueDate = Nothing
            RecordUpdateText = Nothing
            ReopenRecord = False
            EmailStalledDueDate = Nothing

        End If

        WriteToDebugLog(Now & " >> Finished processing standard mail")

    End Sub

End Class
