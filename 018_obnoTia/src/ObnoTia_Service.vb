' Runs one periodic processing pass of a service and shuts it down after a failure. Process uses
' blnProcessing to stop overlapping passes, trims the debug and SMTP logs, then runs the
' escalation, due-date, audit and approval checks in a fixed order. Any exception in that sequence
' is written to strCriticalError and sets blnCriticalError, so the next Process call shuts down
' instead of working. CheckCallForEscalation walks every queue and its escalation levels, picks
' matching calls with built SQL, fills the queue's templates, marks the level's trigger, writes an
' audit row and can raise priority. CheckTasksForEscalation does the same for tasks over levels 1
' to 5, taking templates from the queue of each task's parent record.
Imports AlreRen.belroLor.Library
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Exchange.WebServices.Data



Partial Public Class obnoTia

#Region "Variables"

#End Region


    ''' <summary>
    ''' Entry point for one pass. The caller may invoke it repeatedly, and each call either does
    ''' nothing, shuts down, or runs the full sequence of checks.
    ''' </summary>
    Public Sub Process()

        ChangeCulture(strCulture)
        Try
            ' Re-entrancy guard: while an earlier call has not yet reset blnProcessing, a new call
            ' returns without doing anything. The flag is cleared at the end of a normal pass, or
            ' by Shutdown when an exception escapes.
            If Not blnProcessing Then 'If Last Process Call Has Completed Then
                blnProcessing = True

                ' blnCriticalError is set by a failed earlier pass or by Shutdown itself, so once
                ' it is set every later call takes this branch. It logs the stored reason, if
                ' there is one, and repeats Shutdown.
                If blnCriticalError Then 'Shutdown the service
                    If strCriticalError <> "" Then
                        WriteToDebugLog(Now & ">> The service will shutdown as a result of the following error / condition:")
                        WriteToDebugLog(Now & ">> " & strCriticalError)
                    End If
                    Shutdown()
                Else
        '* 1.3 Code added - call SMTPLogFile to check size and roles off if necessary */
        WriteToDebugLog(Now & ">> Cleanup log data older than " & intLogRetentionDays & " day(s)")
        ' Log maintenance runs before the checks on every pass. An empty filename skips that log,
        ' and the same size and retention limits apply to both files.
        If strDebugLogFilename <> "" Then Logging.Check_LogFile(strDebugLogFilename, intMaxFileSize, intLogRetentionDays)
        'Check the SMTP log file size and retention ...
        If strSMTPLogFileName <> "" Then Logging.Check_LogFile(strSMTPLogFileName, intMaxFileSize, intLogRetentionDays)

        ' One Try covers all the checks, so an exception in any of them skips the checks after it
        ' for this pass. For example, a failure in CheckCallAudit means CheckProblemAudit through
        ' CheckWatcherNotificationAudit do not run.
        Try
            If Me.blnCallEscalation Then  '* If call escalation is enabled
                WriteToDebugLog(Now & ">> Checking Calls for Escalation Alerts - Enabled")
                CheckCallForEscalation()
            Else
                WriteToDebugLog(Now & ">> Checking Calls for Escalation Alerts - Disabled")
            End If

            If Me.blnCallActionEscalation Then  '* If call action escalation is enabled
                WriteToDebugLog(Now & ">> Checking Tasks for Escalation Alerts - Enabled")
                CheckTasksForEscalation()
            Else
                WriteToDebugLog(Now & ">> Checking Tasks for Escalation Alerts - Disabled")
            End If

            WriteToDebugLog(Now & ">> Checking Calls for Due Date / Est Sol Date Alerts")
            CheckCalls()

            WriteToDebugLog(Now & ">> Checking Call Audit Log")
            CheckCallAudit()

            WriteToDebugLog(Now & ">> Checking Problem Audit Log")
            CheckProblemAudit()

            WriteToDebugLog(Now & ">> Checking Change Request Audit Log")
            CheckChangeRequestAudit()

            WriteToDebugLog(Now & ">> Checking Task Audit Log")
            CheckTaskAudit()

            WriteToDebugLog(Now & ">> Checking Change Request Approvals")
            CheckChangeRequestApprovals()

            WriteToDebugLog(Now & ">> Checking Watcher Notification Audit Log")
            CheckWatcherNotificationAudit()

        Catch ex As SqlException
            If blnExtendedLogging = True Then
                WriteToDebugLog(Now & ">> Process SQL Error: " & ex.Source & " - " & ex.Message & vbNewLine & ex.StackTrace)
                strCriticalError = "Process SQL Error: " & ex.Source & " - " & ex.Message & vbNewLine & ex.StackTrace
            Else
                WriteToDebugLog(Now & ">> Process SQL Error: " & ex.Source & " - " & ex.Message)
                strCriticalError = "Process SQL Error: " & ex.Source & " - " & ex.Message
            End If
            ' Setting the flag does not end this pass. UpdateDTStamp and the reset of
            ' blnProcessing still run, and the shutdown happens on the next call.
            blnCriticalError = True
        Catch ex As Exception
            If blnExtendedLogging = True Then
                WriteToDebugLog(Now & ">> Process Error: " & ex.Source & " - " & ex.Message & vbNewLine & ex.StackTrace)
                strCriticalError = "Process Error: " & ex.Source & " - " & ex.Message & vbNewLine & ex.StackTrace
            Else
                WriteToDebugLog(Now & ">> Process Error: " & ex.Source & " - " & ex.Message)
                strCriticalError = "Process Error: " & ex.Source & " - " & ex.Message
            End If
            blnCriticalError = True
        End Try

        ' Reached after both success and a caught failure, because the inner handlers swallow the
        ' exception.
        UpdateDTStamp(2)

        ' Clearing the flag lets the next call in. If this pass failed, that next call goes to the
        ' critical-error branch.
        blnProcessing = False
                End If
            End If

        Catch ex As Exception
            ' Catches anything thrown outside the inner Try, such as the log checks or
            ' UpdateDTStamp. It shuts down at once rather than on the next call.
            WriteToDebugLog(Now & ">> Service Stopping - Unhandled Critical Error")
            WriteToDebugLog(Now & ">> " & ex.Source & " - " & ex.Message & vbNewLine & ex.StackTrace)

            Shutdown()
        End Try

    End Sub

    ''' <summary>
    ''' Stops no thread or timer itself. It only clears blnProcessing and sets blnCriticalError, so
    ''' that later Process calls go straight to the shutdown branch.
    ''' </summary>
    Public Sub Shutdown()
        blnProcessing = False
        blnCriticalError = True
        WriteToDebugLog(">> ---- " & Product & " Shutting Down ----")
    End Sub

#Region "Calls Routines"


    ''' <summary>
    ''' Sends call escalation notices. For each queue it reads the escalation rows and the queue's
    ''' escalation subject and message templates. For each valid level it finds the calls that have
    ''' crossed the alert threshold and have not yet been flagged at that level. Each such call gets
    ''' a filled message, its trigger is marked, an audit row is written, and its priority may be
    ''' raised.
    ''' </summary>
    Public Sub CheckCallForEscalation()

        Dim dsQueue As New DataSet
        Dim dsEscalation As New DataSet
        Dim dsCalls As New DataSet

        Dim intQueue As Integer
        Dim intEscalation As Integer
        Dim intCall As Integer
        Dim intRecordID As Integer
        Dim intSendToType As Integer
        Dim intQueueID As Integer

        Dim strPrimaryAddress As String = String.Empty
        Dim strSecondaryAddress As String = String.Empty
        Dim strESubject As String = String.Empty
        Dim strEMessage As String = String.Empty
        Dim strSubject As String = String.Empty
        Dim strMessage As String = String.Empty

        Dim callDetail As New CallDetails
        Dim oMailUtil As New MailUtil
        Dim actionDetail As New ActionDetails

        Dim intEscalationLevel As Integer = 0
        Dim intAlertTime As Integer = 0
        Dim strRecipients As String = String.Empty
        Dim intActionType As Integer = 0
        Dim strAuditComment As String = String.Empty
        Dim blnValidTrigger As Boolean = False

        'Set the Connection String on the Objects ...
        callDetail.ConnectionString = strConnect
        oMailUtil.ConnectionString = strConnect
        actionDetail.ConnectionString = strConnect

        'Get a list of the Site Queues ...
        dsQueue = GetSystemQueues()

        ' An empty queue list means nothing is done. Each queue is handled on its own under the
        ' Try below.
        For intQueue = 0 To dsQueue.Tables(0).Rows.Count - 1

            'Get the Queue Details ...
            intQueueID = CInt(dsQueue.Tables(0).Rows(intQueue)("QueueID"))

            If IsDBNull(dsQueue.Tables(0).Rows(intQueue)("PrimaryAddress")) = False Then strPrimaryAddress = dsQueue.Tables(0).Rows(intQueue)("PrimaryAddress")
            If IsDBNull(dsQueue.Tables(0).Rows(intQueue)("SecondaryAddress")) = False Then strSecondaryAddress = dsQueue.Tables(0).Rows(intQueue)("SecondaryAddress")

            ' Any failure while loading a queue, its escalations or its calls is logged, and the
            ' loop moves on to the next queue. Calls already marked in the failed queue stay
            ' marked.
            Try
            Dim Q = New QueueDetails With {.ConnectionString = strConnect,
                                           .QueueID = intQueueID}
            Q.GetQueueDetails()
            strESubject = Q.ESubject
            strEMessage = Q.EMessage

            'Get a list of Queue Escalation Details
            dsEscalation.Clear()
            dsEscalation = GetQueueEscalations(intQueueID)
                For intEscalation = 0 To dsEscalation.Tables("QueueEscalations").Rows.Count - 1

                    ' A row counts only when EscalationLevel is between 1 and 10, AlertTime is not
                    ' null, and Recipients is not blank. For example, level 0, level 11, or
                    ' Recipients of "  " skip the row. AlertTime itself is not range-checked.
                    blnValidTrigger = True

                    'Confirm Escalation Level is valid
                    If IsDBNull(dsEscalation.Tables("QueueEscalations").Rows(intEscalation)("EscalationLevel")) = False Then
                        intEscalationLevel = CInt(dsEscalation.Tables("QueueEscalations").Rows(intEscalation)("EscalationLevel"))
                        If intEscalationLevel < 1 Or intEscalationLevel > 10 Then blnValidTrigger = False
                    Else
                        blnValidTrigger = False
                    End If

                    'Confirm alert time is valid
                    If IsDBNull(dsEscalation.Tables("QueueEscalations").Rows(intEscalation)("AlertTime")) = False Then
                        intAlertTime = CInt(dsEscalation.Tables("QueueEscalations").Rows(intEscalation)("AlertTime"))
                    Else
                        blnValidTrigger = False
                    End If

                    'Confirm recipients list exists
                    If IsDBNull(dsEscalation.Tables("QueueEscalations").Rows(intEscalation)("Recipients")) = False Then
                        strRecipients = dsEscalation.Tables("QueueEscalations").Rows(intEscalation)("Recipients")
                        If strRecipients.Trim = "" Then blnValidTrigger = False
                    Else
                        blnValidTrigger = False
                    End If

                    If blnValidTrigger Then
                        'Get a list of the calls requiring notification ...
                        dsCalls.Clear()

                        ' The level is put into the column name, so level 3 tests Trigger3. The
                        ' LEFT OUTER JOIN keeps calls that have no escalation row, where the
                        ' trigger is NULL. The current time is written in an invariant yyyyMMdd
                        ' format so the server reads it the same way under any culture. With
                        ' AlertTime 60, a call due in 45 minutes gives DATEDIFF 45 and is chosen.
                        ' An overdue call gives a negative value and is also chosen. A NULL
                        ' DueDate never matches.
                        strSQL = "SELECT tbl_Calls.CallID, tbl_Calls.DueDate " _
                               & "FROM tbl_Calls LEFT OUTER JOIN tbl_CallEscalations ON tbl_Calls.CallID = tbl_CallEscalations.CallID " _
                               & "WHERE (tbl_Calls.QueueID = " & intQueueID.ToString & ") " _
                               & "AND (tbl_Calls.SiteID = " & intSiteID.ToString & ") " _
                               & "AND (tbl_Calls.CallStatusID = 1 OR tbl_Calls.CallStatusID = 2 Or tbl_Calls.CallStatusID = 4 Or tbl_Calls.CallStatusID = 7) " _
                               & "AND (DATEDIFF([Minute], '" & DateTime.Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', tbl_Calls.DueDate) < " & intAlertTime.ToString & ") " _
                               & "AND (tbl_CallEscalations.Trigger" & intEscalationLevel.ToString & " = 0 OR tbl_CallEscalations.Trigger" & intEscalationLevel.ToString & " IS NULL)"

                        Dim db As Database = New SqlDatabase(strConnect)
                        dsCalls = db.ExecuteDataSet(CommandType.Text, strSQL)
                        dsCalls.Tables(0).TableName = "Calls"

                        ' The shared callDetail and oMailUtil objects are reused for every call.
                        ' Each one is reloaded for the current CallID before it is used.
                        For intCall = 0 To dsCalls.Tables("Calls").Rows.Count - 1

                            intRecordID = dsCalls.Tables("Calls").Rows(intCall)("CallID")

                            'Get the call details
                            callDetail.CallID = intRecordID
                            ' Loads the call so that PriorityID is available for the priority step
                            ' below. The value is read before any priority update in this pass.
                            callDetail.GetCallDetails()

                            'Parse the call / task details and insert as required
                            strSubject = ""
                            strMessage = ""
                            ' If the call details cannot be loaded, the call is skipped without
                            ' being marked, so the next pass tries it again.
                            If oMailUtil.GetCallDetails(intRecordID) Then
                                strSubject = oMailUtil.ParseMailText(strESubject, intRegionID, True)
                                strMessage = oMailUtil.ParseMailText(strEMessage, intRegionID, True)
                            Else
                                Continue For
                            End If

                            ' The placeholder is replaced without regard to case, and only after
                            ' the queue template has been parsed. For example, at level 2 every
                            ' "[escalationlevel]" becomes "2".
                            strSubject = Replace(strSubject, "[ESCALATIONLEVEL]", intEscalationLevel.ToString, 1, -1, CompareMethod.Text)
                            strMessage = Replace(strMessage, "[ESCALATIONLEVEL]", intEscalationLevel.ToString, 1, -1, CompareMethod.Text)

                            'Set the callmethod at the end of the URL
                            strMessage = ReplaceBaseURL(strMessage)

                            'Set the new trigger value in the table
                            UpdateCallEscalationStatus(intRecordID, intEscalationLevel)

                            'Add details to the audit log ...
                            intActionType = 29  'Escalation
                            ' The trigger for this level is already marked at this point. If this
                            ' audit write throws, the call is still treated as escalated and is
                            ' not picked again at this level. Action type 29 with send-to type 1
                            ' stores the recipient list, subject and message with the entry.
                            strAuditComment = oGlobalSettings.SysLabels("SysLabel1") & " escalation notification - level " & intEscalationLevel.ToString
                            intSendToType = 1  'Recipient List
                            actionDetail.Update_AuditLog(intRecordID, 0, intSiteID, intActionType, intSendToType, strAuditComment, "", strRecipients, "", "", strSubject, strMessage, "", 0, 0, 1, 1, "")

                            'Update the priority if enabled ...

                            If blnPriorityEscalation Then

                                ' A lower PriorityID counts as higher priority here, so the value
                                ' is decremented. For example, 3 becomes 2, and a call already at
                                ' 1 is left as it is. The second audit row is written only when
                                ' Update_RecordPriority reports success, and its comment shows the
                                ' before and after values.
                                If callDetail.PriorityID > 1 Then 'Increment the priority 
                                    If Update_RecordPriority(intRecordID, 1, intSiteID, callDetail.PriorityID - 1) = True Then

                                        'Add details to the audit log ...
                                        intActionType = 3  'Priority Change
                                        intSendToType = 1  'Recipient List
                                        strAuditComment = "Triggered by escalation " & CStr(oGlobalSettings.SysLabels("SysLabel11")) & " updated from " & callDetail.PriorityID.ToString & " to " & (callDetail.PriorityID - 1).ToString
                                        actionDetail.Update_AuditLog(intRecordID, 0, intSiteID, intActionType, intSendToType, strAuditComment, "", "", "", "", "", "", "", 0, 0, 1, 1, "")

                                    End If

                                End If

                            End If


                        Next 'Call

                    End If

                Next 'Queue Escalation

            Catch ex As Exception
                WriteToDebugLog(Now & ">> Error Determining Calls Requiring Escalation Notification: " & ex.Source & " - " & ex.Message)
            End Try

        Next 'Queue

        ' Only the local references are released here. The DataSets are not disposed in this
        ' method.
        actionDetail = Nothing
        callDetail = Nothing
        dsCalls = Nothing
        dsEscalation = Nothing
        dsQueue = Nothing

    End Sub

    ''' <summary>
    ''' Sends task escalation notices for levels 1 to 5. For each level it finds tasks whose trigger
    ''' time has passed and whose trigger status is unset. It loads the parent record's queue to get
    ''' the escalation templates, fills the templates with task details and then record details,
    ''' marks the level, and writes a task audit row. A single Try surrounds all levels, so one
    ''' exception stops every remaining task and level.
    ''' </summary>
    Public Sub CheckTasksForEscalation()

        Dim dsSet As New DataSet
        Dim intCount As Integer
        Dim intRecord As Integer
        Dim intRecordID As Integer
        Dim intRecordTypeID As Integer
        Dim intEscalationLevel As Integer
        Dim intTaskID As Integer

        Dim strPrimaryAddress As String = String.Empty
        Dim strSecondaryAddress As String = String.Empty
        Dim strESubject As String = String.Empty
        Dim strEMessage As String = String.Empty
        Dim strESubjectOutput As String = String.Empty
        Dim strEMessageOutput As String = String.Empty

        Dim taskDetail As New TaskDetails
        Dim oMailUtil As New MailUtil

        Dim strRecipients As String = String.Empty
        Dim intActionType As Integer = 0
        Dim strAuditComment As String = String.Empty
        Dim intSendToType As Integer = 0
        Dim intQueueID As Integer = 0


        'Set the Connection String on the Objects ...
        taskDetail.ConnectionString = strConnect
        oMailUtil.ConnectionString = strConnect

        'Build a list of the tasks for all required escalation levels
        Try

            ' The levels run in order. A task that is due at several levels is handled once per
            ' level in the same pass.
            For intEscalationLevel = 1 To 5

                dsSet.Clear()

                ' DATEDIFF(now, TriggerN) <= 0 means the trigger time is now or in the past. For
                ' example, a trigger set 10 minutes ago gives -10 and matches. The recipients
                ' column is chosen per level, for example Recipients2 at level 2. The WHERE test
                ' on tbl_Actions.SiteID drops escalation rows that have no matching action, even
                ' though the join is outer.
                strSQL = "SELECT tbl_ActionEscalations.TaskID, tbl_ActionEscalations.Recipients" & intEscalationLevel.ToString & ", tbl_Actions.RecordID, tbl_Actions.RecordTypeID, tbl_Actions.ActionStatusID " _
                & "FROM tbl_ActionEscalations LEFT OUTER JOIN tbl_Actions ON tbl_ActionEscalations.TaskID = tbl_Actions.TaskID " _
                & "WHERE (tbl_Actions.SiteID = " & intSiteID.ToString & ") AND (tbl_Actions.ActionStatusID IN (2, 3, 4, 5, 6)) AND (DATEDIFF([Minute], '" & DateTime.Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', tbl_ActionEscalations.Trigger" & intEscalationLevel.ToString & ") <= 0) AND (tbl_ActionEscalations.TriggerStatus" & intEscalationLevel.ToString & " = 0 OR tbl_ActionEscalations.TriggerStatus" & intEscalationLevel.ToString & " IS NULL) "

                Dim db As Database = New SqlDatabase(strConnect)
                dsSet = db.ExecuteDataSet(CommandType.Text, strSQL)
                dsSet.Tables(0).TableName = "Tasks"

                intCount = dsSet.Tables("Tasks").Rows.Count

                'Check if we have anything to do
                If intCount > 0 Then
                    ' RecordID and RecordTypeID from the query row go to the audit row. Queue
                    ' lookup and template parsing use the values loaded into taskDetail.
                    For intRecord = 0 To intCount - 1
                        intTaskID = dsSet.Tables("Tasks").Rows(intRecord)("TaskID")
                        intRecordID = dsSet.Tables("Tasks").Rows(intRecord)("RecordID")
                        intRecordTypeID = dsSet.Tables("Tasks").Rows(intRecord)("RecordTypeID")

                        WriteToDebugLog(Now & ">> Processing Tasks: " & intTaskID.ToString & " Escalation Level: " & intEscalationLevel.ToString)
                        ' A NULL recipients column becomes an empty string. The task is still
                        ' processed, marked and audited, but with no recipients.
                        If IsDBNull(dsSet.Tables("Tasks").Rows(intRecord)("Recipients" & intEscalationLevel.ToString)) = False Then
                            strRecipients = CStr(dsSet.Tables("Tasks").Rows(intRecord)("Recipients" & intEscalationLevel.ToString))
                        Else
                            strRecipients = ""
                        End If
                        WriteToDebugLog(Now & ">> Recipients: " & strRecipients)

                        'Get the task details
                        taskDetail.Clear()
                        taskDetail.TaskID = intTaskID
                        taskDetail.GetTaskDetails()
                        taskDetail.GetTaskEscalations()

                        ' The queue comes from the parent record. Type 1 is a call, type 4 a
                        ' problem, and type 8 a change request. Any other type, or a record that
                        ' fails to load, leaves intQueueID at 0. The subject and message templates
                        ' then stay empty.
                        intQueueID = 0
                        Select Case taskDetail.RecordTypeID
                            Case 1  'Call

                                Dim t = New CallDetails With {.ConnectionString = strConnect,
                                                              .CallID = taskDetail.RecordID}
                                If t.GetCallDetails() Then
                                    intQueueID = t.QueueID
                                End If
                                t = Nothing

                            Case 4  'Problem

                                Dim t = New ProblemDetails With {.ConnectionString = strConnect,
                                                                 .ProblemID = taskDetail.RecordID}
                                If t.GetProblemDetails() Then
                                    intQueueID = t.QueueID
                                End If
                                t = Nothing

                            Case 8  'Change Request

                                Dim t = New ChangeRequestDetails With {.ConnectionString = strConnect,
                                                                       .ChangeRequestID = taskDetail.RecordID}
                                If t.GetChangeRequestDetails Then
                                    intQueueID = t.QueueID
                                End If
                                t = Nothing
                        End Select

                        'Get the queue details
                        strPrimaryAddress = String.Empty
                        strSecondaryAddress = String.Empty
                        strESubject = String.Empty
                        strEMessage = String.Empty
                        ' The template and address variables are reset first, so a task without a
                        ' queue cannot pick up the previous task's values.
                        If intQueueID > 0 Then

                            Dim objQueue = New QueueDetails With {.ConnectionString = strConnect,
                                                                  .QueueID = intQueueID}
                            If objQueue.GetQueueDetails() Then
                                strPrimaryAddress = objQueue.PrimaryAddress
                                strSecondaryAddress = objQueue.SecondaryAddress
                                strESubject = objQueue.AENSubject
                                strEMessage = objQueue.AENMessage
                            End If
                            objQueue = Nothing

                        End If

                        'Parse the call / task details and insert
                        strESubjectOutput = String.Empty
                        strEMessageOutput = String.Empty
                        ' Task fields are filled in first. The record-specific ParseMailText below
                        ' then fills the call, problem or change request fields in the same text.
                        strESubjectOutput = oMailUtil.ParseActionMailText(taskDetail, strESubject, intRegionID, intEscalationLevel, True)
                        strEMessageOutput = oMailUtil.ParseActionMailText(taskDetail, strEMessage, intRegionID, intEscalationLevel, True)

                        Select Case taskDetail.RecordTypeID
                            Case 1  'Call
                                If oMailUtil.GetCallDetails(taskDetail.RecordID) Then
                                    strESubjectOutput = oMailUtil.ParseMailText(strESubjectOutput, intRegionID, True)
                                    strEMessageOutput = oMailUtil.ParseMailText(strEMessageOutput, intRegionID, True)
                                End If

                                'Check if we are using Ixvador Surveys - and setup the link if so ...
                                Try
                                    ' The survey link is applied only to call tasks and only when
                                    ' the global setting is on. If it fails, the error is logged
                                    ' and the message is kept without the link.
                                    If oGlobalSettings.VersaSurveys Then strEMessageOutput = oMailUtil.ApplySurveyCheckSum(strEMessageOutput, oGlobalSettings.VersaSurveyURL, intRecordID)
                                Catch ex As Exception
                                    WriteToDebugLog(Now & ">> Error Parsing Survey URL: " & ex.Source & " - " & ex.Message)
                                End Try

                            Case 4  'Problem
                                If oMailUtil.GetProblemDetails(taskDetail.RecordID) Then
                                    strESubjectOutput = oMailUtil.ParseMailText(strESubjectOutput, intRegionID, True)
                                    strEMessageOutput = oMailUtil.ParseMailText(strEMessageOutput, intRegionID, True)
                                End If
                            Case 8  'Change Request
                                If oMailUtil.GetChangeRequestDetails(taskDetail.RecordID) Then
                                    strESubjectOutput = oMailUtil.ParseMailText(strESubjectOutput, intRegionID, True)
                                    strEMessageOutput = oMailUtil.ParseMailText(strEMessageOutput, intRegionID, True)
                                End If
                        End Select

                        'Set the callmethod at the end of the URL
                        strEMessageOutput = ReplaceBaseURL(strEMessageOutput)

                        'Set the new trigger value in the table
                        UpdateTaskEscalationStatus(intTaskID, intEscalationLevel)

                        'Add details to the audit log ...
                        Dim db_action As TaskActionDetails = New TaskActionDetails
                        ' The trigger is already marked, so if this audit write throws, the task
                        ' is not retried at this level. Action type 75 with send-to type 1 stores
                        ' the level's recipients, subject and message.
                        db_action.ConnectionString = strConnect
                        intActionType = 75
                        strAuditComment = "Action escalation notification - level " & intEscalationLevel.ToString
                        intSendToType = 1
                        db_action.Update_AuditLog(intTaskID, intRecordID, intRecordTypeID, intSiteID, intActionType, intSendToType, strAuditComment, "", strRecipients, "", "", strESubjectOutput, strEMessageOutput, "", 0, 0, 1, 1, "")
                        db_action = Nothing

                    Next 'Record
                End If 'RecordCount (if > 0)

            Next 'Escalation 

        Catch ex As Exception
            WriteToDebugLog(Now & ">> Error Determining Task Escalation Notifications: " & ex.Source & " - " & ex.Message)
        End Try

        'Clean Up ...
        taskDetail = Nothing
        oMailUtil = Nothing

        ' dsSet is disposed only when the method ends normally or after the catch. A fresh result
        ' was assigned to it on each level.
        dsSet.Dispose()
        dsSet = Nothing

    End Sub


#End Region


End Class
