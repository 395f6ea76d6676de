' Decides the approval outcome of open change requests and notifies approvers who are still
' pending. It also reads queue configuration (active queues, watchers, escalations) and resolves a
' recipient from a queue display name. For each request, CheckChangeRequestApprovals runs three
' phases in a fixed order: approval, then decline, then notify. A later phase runs only when the
' earlier ones left the request open. Each phase reads the same approver DataSet, loaded in SeqNum
' order. All the methods build their SQL in the class's shared strSQL field, connect through
' strConnect, and report failures through WriteToDebugLog rather than by throwing. The notify
' phase also reads intRegionID and intSiteID from the class.
Imports System.ServiceProcess
Imports System.Timers
Imports System.Text.RegularExpressions
Imports AlreRen.belroLor.Library
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


Partial Public Class obnoTia

    ''' <summary>
    ''' Runs one pass over every request the selection returns. A request settled to approval status
    ''' 1 or 3 in this pass falls outside the selection's approval status filter (2, 5), so later
    ''' passes skip it. Requests that stay open are picked up again on the next call.
    ''' </summary>
    Public Sub CheckChangeRequestApprovals()

        ' Check for any change requests that have completed the approval process
        ' so we can update the status accordingly.
        '
        ' Note: Signoff approvals are handled in AddApprover in custApprovals
        '
        Dim dsResults As New DataSet
        Dim dsApprovals As New DataSet
        ' bError first guards the request load and is then reused per request, so a failure on one
        ' request's approvers skips only that request.
        Dim bError As Boolean = False
        Dim intChangeRequestID As Integer = 0
        Dim intPolicyType As Integer = 0
        Dim intMinNumApprovers As Integer = 0
        Dim intNumApproved As Integer = 0
        Dim intApprovalLogID As Integer = 0
        Dim intSeqNum As Integer = 0
        Dim strApproverFirstName As String = String.Empty
        Dim strApproverLastName As String = String.Empty
        Dim strApproverEmail As String = String.Empty
        Dim intApprovalStatusID As Integer = 0
        Dim bMandatory As Boolean = False
        Dim bAllApproved As Boolean = False
        Dim bAllDeclined As Boolean = False
        Dim bAllActioned As Boolean = False
        Dim intCurrApproval As Integer = 0
        Dim intApproval As Integer = 0
        Dim intReqStatus As Integer = 0
        Dim intReqApprovalStatus As Integer = 0
        Dim lngPolicyID As Integer = 0

        WriteToDebugLog(Now() & ">> Determine Active Change Requests For Approval")

        ' Load all active Change Requests to be processed for approvals
        Try

            ' The status ID lists are fixed numeric filters. The newest requests are processed
            ' first because of the descending ID order.
            strSQL = "SELECT ChangeRequestID, ChangeRequestStatusID, ApprovalStatusID, PolicyID, PolicyType, MinNumApprovers FROM tbl_ChangeRequests " & _
                        "WHERE (ChangeRequestStatusID IN (1, 2, 4, 5, 7)) AND (ApprovalStatusID IN (2, 5)) " & _
                        "ORDER BY ChangeRequestID DESC"

            Dim db As SqlDatabase = New SqlDatabase(strConnect)
            dsResults.Clear()
                ' If this load throws, bError stays set, no request is processed, and the empty
                ' DataSets are still disposed at the end.
                dsResults = db.ExecuteDataSet(CommandType.Text, strSQL)
        Catch ex As Exception
            WriteToDebugLog(Now() & ">> Failed to load Active Change Requests: " & ex.Source & " - " & ex.Message)
            bError = True
        End Try


        If Not bError Then
            ' Go through each active change request and check the approvers 
            ' to see if the change request has completed its approval process.
            ' 
            For intCurrApproval = 0 To dsResults.Tables(0).Rows.Count - 1
                ' Reset per request so an approve, decline or error result from the previous row
                ' cannot leak into this one; bAllActioned is recomputed later from
                ' MinNumApprovers.
                bAllApproved = False
                bAllDeclined = False
                bError = False

                ' Request ID
                If Not IsDBNull(dsResults.Tables(0).Rows(intCurrApproval)("ChangeRequestID")) Then
                    intChangeRequestID = CInt(dsResults.Tables(0).Rows(intCurrApproval)("ChangeRequestID"))
                Else
                    ' A null ID becomes 0, and the approver query below then runs for request 0.
                    intChangeRequestID = 0
                End If
                ' Request Status
                If Not IsDBNull(dsResults.Tables(0).Rows(intCurrApproval)("ChangeRequestStatusID")) Then
                    intReqStatus = CInt(dsResults.Tables(0).Rows(intCurrApproval)("ChangeRequestStatusID"))
                End If
                ' Approval Status
                If Not IsDBNull(dsResults.Tables(0).Rows(intCurrApproval)("ApprovalStatusID")) Then
                    intReqApprovalStatus = CInt(dsResults.Tables(0).Rows(intCurrApproval)("ApprovalStatusID"))
                End If
                ' Policy ID
                If Not IsDBNull(dsResults.Tables(0).Rows(intCurrApproval)("PolicyID")) Then
                    lngPolicyID = CInt(dsResults.Tables(0).Rows(intCurrApproval)("PolicyID"))
                End If
                ' Policy Type
                If Not IsDBNull(dsResults.Tables(0).Rows(intCurrApproval)("PolicyType")) Then
                    intPolicyType = CInt(dsResults.Tables(0).Rows(intCurrApproval)("PolicyType"))
                Else
                    intPolicyType = 0
                End If
                ' Min # Approvers
                If Not IsDBNull(dsResults.Tables(0).Rows(intCurrApproval)("MinNumApprovers")) Then
                    intMinNumApprovers = CInt(dsResults.Tables(0).Rows(intCurrApproval)("MinNumApprovers"))
                Else
                    ' A null or zero minimum switches the approval phase into every-approver mode
                    ' (see bAllActioned).
                    intMinNumApprovers = 0
                End If

                WriteToDebugLog(Now() & ">> Processing Change Request: " & intChangeRequestID.ToString)

                ' Load all approvers for the active change request
                Try

                    ' The notify phase depends on this SeqNum ordering to decide which approver is
                    ' next in line.
                    strSQL = "SELECT ApprovalLogID, SeqNum, ContactID, FirstName, LastName, Email, IsMandatory, ApprovalStatusID FROM dbo.tbl_ChangeRequestApprovalLog " & _
                                "WHERE ChangeRequestID = " & intChangeRequestID.ToString & " ORDER BY SeqNum ASC"

                    Dim db As SqlDatabase = New SqlDatabase(strConnect)
                    ' dsApprovals is reused for every request; if this load throws, bError skips
                    ' all three phases, so stale rows from the previous request are never
                    ' evaluated.
                    dsApprovals.Clear()
                        dsApprovals = db.ExecuteDataSet(CommandType.Text, strSQL)
                Catch ex As Exception
                    WriteToDebugLog(Now() & ">> Failed to load Approvers for Active Change Request: " & intChangeRequestID.ToString & " " & ex.Source & " - " & ex.Message)
                    bError = True
                End Try

                If Not bError Then
                    intNumApproved = 0
                    ' A minimum of 0 means every listed approver must approve rather than a count
                    ' threshold.
                    If intMinNumApprovers = 0 Then
                        bAllActioned = True
                    Else
                        bAllActioned = False
                    End If

                    ' First check to see if we have enough approved responses
                    For intApproval = 0 To dsApprovals.Tables(0).Rows.Count - 1

                        If Not IsDBNull(dsApprovals.Tables(0).Rows(intApproval)("ApprovalStatusID")) Then
                            intApprovalStatusID = CInt(dsApprovals.Tables(0).Rows(intApproval)("ApprovalStatusID"))
                            ' number approved
                            If intApprovalStatusID = 1 Then
                                intNumApproved = intNumApproved + 1
                            End If
                        Else
                            ' A null status is treated as 0, which the mandatory check counts as
                            ' not approved.
                            intApprovalStatusID = 0
                        End If

                        ' Check for denied mandatory approver
                        If Not IsDBNull(dsApprovals.Tables(0).Rows(intApproval)("IsMandatory")) Then
                            bMandatory = CBool(dsApprovals.Tables(0).Rows(intApproval)("IsMandatory"))
                            If bMandatory = True Then
                                If intApprovalStatusID <> 1 Then
                                    ' mandatory and not approved, stop the process
                                    intNumApproved = 0
                                    Exit For
                                End If
                            End If
                        Else
                            ' A null IsMandatory flag counts as optional.
                            bMandatory = False
                        End If

                    Next

                    If bAllActioned Then
                        ' In every-approver mode the minimum is overwritten with the row count,
                        ' and the decline phase's thresholds use this new value. With no approver
                        ' rows, 0 equals 0, so an empty list with minimum 0 is approved at once.
                        intMinNumApprovers = dsApprovals.Tables(0).Rows.Count
                        If intNumApproved = dsApprovals.Tables(0).Rows.Count Then
                            bAllApproved = True
                        End If
                    Else
                        ' if we have enough approved responses
                        ' end the process
                        If intNumApproved >= intMinNumApprovers Then
                            bAllApproved = True
                        End If
                    End If

                    If bAllApproved Then
                        ' update the Change Request approval status to approved
                        Dim db As SqlDatabase = New SqlDatabase(strConnect)
                        ' Sets approval status 1 and stamps both LastUpdated and
                        ' PolicyDecisionCompletedDate with the same invariant-culture "yyyyMMdd
                        ' HH:mm:ss" text.
                        strSQL = "UPDATE tbl_ChangeRequests SET LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', PolicyDecisionCompletedDate = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', ApprovalStatusID = 1 WHERE ChangeRequestID = " & intChangeRequestID.ToString
                        db.ExecuteNonQuery(CommandType.Text, strSQL)
                        db = Nothing
                    End If

                End If

                ' Now if we haven't finished yet, check to see if the change request has been declined 
                If Not bError And Not bAllApproved Then
                    Dim intNumDeclined As Integer = 0
                    Dim intNumApprovals As Integer = 0
                    bAllDeclined = False

                    intNumApprovals = dsApprovals.Tables(0).Rows.Count

                    ' Counts rows at status 3. A mandatory row at status 3 declines the request
                    ' immediately, whatever the count.
                    For intApproval = 0 To dsApprovals.Tables(0).Rows.Count - 1
                        intApprovalStatusID = 0
                        If Not IsDBNull(dsApprovals.Tables(0).Rows(intApproval)("ApprovalStatusID")) Then
                            intApprovalStatusID = CInt(dsApprovals.Tables(0).Rows(intApproval)("ApprovalStatusID"))
                            ' Check for Declined
                            If intApprovalStatusID = 3 Then
                                intNumDeclined = intNumDeclined + 1
                            End If
                        End If

                        ' Check for declined mandatory approver
                        If Not IsDBNull(dsApprovals.Tables(0).Rows(intApproval)("IsMandatory")) Then
                            bMandatory = CBool(dsApprovals.Tables(0).Rows(intApproval)("IsMandatory"))
                            If bMandatory = True Then
                                If intApprovalStatusID = 3 Then
                                    ' mandatory and declined, stop the process
                                    bAllDeclined = True
                                    Exit For
                                End If
                            End If
                        Else
                            bMandatory = False
                        End If

                    Next

                    If Not bAllDeclined Then
                        If intNumDeclined > 0 Then
                            ' Declines when the rows not yet declined (pending ones included)
                            ' cannot reach the minimum, when every row declined, or when the
                            ' minimum equals the row count (always true in every-approver mode).
                            ' Example: 4 rows, min 3, 2 declined gives 2 < 3, so declined. With 4
                            ' rows, min 2 and 1 declined, none hold.
                            If ((intNumApprovals - intNumDeclined) < intMinNumApprovers) Or (intNumDeclined = intNumApprovals) Or (intNumApprovals = intMinNumApprovers) Then
                                bAllDeclined = True
                            End If
                        End If
                    End If

                    If bAllDeclined Then
                        ' update the Change Request approval status to declined
                        Dim db As SqlDatabase = New SqlDatabase(strConnect)
                        ' Same timestamp update as the approval branch, but with approval status
                        ' 3.
                        strSQL = "UPDATE tbl_ChangeRequests SET LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', PolicyDecisionCompletedDate = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', ApprovalStatusID = 3 WHERE ChangeRequestID = " & intChangeRequestID.ToString
                        db.ExecuteNonQuery(CommandType.Text, strSQL)
                        db = Nothing
                    End If

                End If

                ' We still haven't finished the approval process
                ' so send emails to the next approvers
                If Not bError And Not bAllApproved And Not bAllDeclined Then

                    ' bStopMailing limits how many approvers are notified in this pass.
                    ' intLastApprovalStatus carries the previous row's status in SeqNum order and
                    ' starts at 0, so the first row always qualifies.
                    Dim bStopMailing As Boolean = False
                    Dim intLastApprovalStatus As Integer = 0

                    For intApproval = 0 To dsApprovals.Tables(0).Rows.Count - 1
                        ' Step through until we find the first approver with no approval status
                        ' overall status would be null

                        If Not IsDBNull(dsApprovals.Tables(0).Rows(intApproval)("ApprovalLogID")) Then
                            intApprovalLogID = CInt(dsApprovals.Tables(0).Rows(intApproval)("ApprovalLogID"))
                        Else
                            intApprovalLogID = 0
                        End If
                        If Not IsDBNull(dsApprovals.Tables(0).Rows(intApproval)("SeqNum")) Then
                            intSeqNum = CInt(dsApprovals.Tables(0).Rows(intApproval)("SeqNum"))
                        Else
                            intSeqNum = 0
                        End If
                        If Not IsDBNull(dsApprovals.Tables(0).Rows(intApproval)("FirstName")) Then
                            strApproverFirstName = CStr(dsApprovals.Tables(0).Rows(intApproval)("FirstName"))
                        Else
                            strApproverFirstName = ""
                        End If
                        If Not IsDBNull(dsApprovals.Tables(0).Rows(intApproval)("LastName")) Then
                            strApproverLastName = CStr(dsApprovals.Tables(0).Rows(intApproval)("LastName"))
                        Else
                            strApproverLastName = ""
                        End If
                        If Not IsDBNull(dsApprovals.Tables(0).Rows(intApproval)("Email")) Then
                            strApproverEmail = CStr(dsApprovals.Tables(0).Rows(intApproval)("Email"))
                        Else
                            strApproverEmail = ""
                        End If
                        If Not IsDBNull(dsApprovals.Tables(0).Rows(intApproval)("IsMandatory")) Then
                            bMandatory = CBool(dsApprovals.Tables(0).Rows(intApproval)("IsMandatory"))
                        Else
                            bMandatory = False
                        End If
                        If Not IsDBNull(dsApprovals.Tables(0).Rows(intApproval)("ApprovalStatusID")) Then
                            intApprovalStatusID = CInt(dsApprovals.Tables(0).Rows(intApproval)("ApprovalStatusID"))
                        Else
                            intApprovalStatusID = 0
                        End If

                        ' Only rows at status 4 are notification candidates; other statuses are
                        ' skipped but still become the previous status for the next row.
                        If intApprovalStatusID = 4 Then
                            ' determine the next approver

                            If (intPolicyType <> 1) Then
                                ' For policy types other than 1, a candidate is mailed only if the
                                ' previous row's status is 0 or 1; otherwise mailing stops for the
                                ' rest of this pass. Example: statuses [1, 4, 4] mail only the
                                ' second row now. On the next pass that row reads 2, so the third
                                ' row waits.
                                If ((intLastApprovalStatus = 0) Or (intLastApprovalStatus = 1)) = False Then
                                    bStopMailing = True
                                End If
                            End If

                            ' send the email
                            If bStopMailing = False Then

                                ' Set before sending, so non-type-1 policies notify at most one
                                ' approver per pass. If a lookup below fails, it stays set for
                                ' type 1 as well, ending this pass's mailing.
                                bStopMailing = True

                                ' get request details for mailing, etc.
                                Dim changeReqDetails As New ChangeRequestDetails
                                changeReqDetails.ConnectionString = strConnect
                                changeReqDetails.ChangeRequestID = intChangeRequestID
                                ' A failed lookup writes a log line and the notification is
                                ' skipped, so the approver stays at status 4 for the next pass.
                                Dim bDetailsOK As Boolean = False
                                If changeReqDetails.GetChangeRequestDetails Then
                                    WriteToDebugLog(Now() & ">> Successfully determined Change Request details")
                                    bDetailsOK = True
                                Else
                                    WriteToDebugLog(Now() & ">> Failed to request Change Request details")
                                End If

                                ' Determine the queue info in order to get the system email address.
                                Dim oQueue As New QueueDetails
                                oQueue.ConnectionString = strConnect
                                ' The queue ID is taken from the request details even if that
                                ' lookup failed. A failed queue lookup also clears bDetailsOK, so
                                ' nothing is mailed or marked.
                                oQueue.QueueID = changeReqDetails.QueueID
                                If oQueue.GetQueueDetails Then
                                    WriteToDebugLog(Now() & ">> Successfully determined Queue details for Change Request")
                                Else
                                    WriteToDebugLog(Now() & ">> Failed to request Queue details for Change Request")
                                    bDetailsOK = False
                                End If

                                If bDetailsOK Then
                                Dim strMailSubj As String = String.Empty
                                Dim strMailMsg As String = String.Empty
                                Dim oMailUtil As New AlreRen.belroLor.Library.MailUtil
                                oMailUtil.ConnectionString = strConnect

                                ' MailUtil loads the request itself and fills the queue's subject
                                ' and message templates for the region. The approver-specific
                                ' placeholders are replaced afterwards here.
                                oMailUtil.GetChangeRequestDetails(intChangeRequestID)
                                strMailSubj = oMailUtil.ParseChangeRequestMailText(oQueue.ChangeRequestApproverNotificationSubject, intRegionID, True)
                                strMailMsg = oMailUtil.ParseChangeRequestMailText(oQueue.ChangeRequestApproverNotificationMessage, intRegionID, True)

                                ' Replace with start 1, count -1 and CompareMethod.Text replaces
                                ' every occurrence of the token regardless of letter case.
                                strMailSubj = Replace(strMailSubj, "[APPROVERFIRSTNAME]", strApproverFirstName, 1, -1, CompareMethod.Text)
                                strMailSubj = Replace(strMailSubj, "[APPROVERLASTNAME]", strApproverLastName, 1, -1, CompareMethod.Text)
                                strMailMsg = Replace(strMailMsg, "[APPROVERFIRSTNAME]", strApproverFirstName, 1, -1, CompareMethod.Text)
                                strMailMsg = Replace(strMailMsg, "[APPROVERLASTNAME]", strApproverLastName, 1, -1, CompareMethod.Text)

                                strMailSubj = Replace(strMailSubj, "[APPROVALLOGID]", intApprovalLogID.ToString, 1, -1, CompareMethod.Text)
                                strMailMsg = Replace(strMailMsg, "[APPROVALLOGID]", intApprovalLogID.ToString, 1, -1, CompareMethod.Text)

                                strMailSubj = Replace(strMailSubj, "[SEQNUM]", intSeqNum.ToString, 1, -1, CompareMethod.Text)
                                strMailMsg = Replace(strMailMsg, "[SEQNUM]", intSeqNum.ToString, 1, -1, CompareMethod.Text)

                                Dim dtfTool As New DateFormatTools(strConnect, 1)
                                dtfTool.Region = intRegionID
                                ' A date left at Nothing (the DateTime default) blanks its
                                ' placeholder instead of printing a default date.
                                If changeReqDetails.PolicyDecisionDueDate = Nothing Then
                                    strMailSubj = Replace(strMailSubj, "[DECISIONDUEDATE]", "", 1, -1, CompareMethod.Text)
                                    strMailMsg = Replace(strMailMsg, "[DECISIONDUEDATE]", "", 1, -1, CompareMethod.Text)
                                Else
                                    ' DateFormatTools renders the date for intRegionID; the same
                                    ' formatted value fills subject and message.
                                    strMailSubj = Replace(strMailSubj, "[DECISIONDUEDATE]", dtfTool.DisplayFormat(changeReqDetails.PolicyDecisionDueDate, True), 1, -1, CompareMethod.Text)
                                    strMailMsg = Replace(strMailMsg, "[DECISIONDUEDATE]", dtfTool.DisplayFormat(changeReqDetails.PolicyDecisionDueDate, True), 1, -1, CompareMethod.Text)
                                End If

                                If changeReqDetails.PolicyDecisionCompletedDate = Nothing Then
                                    strMailSubj = Replace(strMailSubj, "[DECISIONCOMPLETED]", "", 1, -1, CompareMethod.Text)
                                    strMailMsg = Replace(strMailMsg, "[DECISIONCOMPLETED]", "", 1, -1, CompareMethod.Text)
                                Else
                                    strMailSubj = Replace(strMailSubj, "[DECISIONCOMPLETED]", dtfTool.DisplayFormat(changeReqDetails.PolicyDecisionCompletedDate, True), 1, -1, CompareMethod.Text)
                                    strMailMsg = Replace(strMailMsg, "[DECISIONCOMPLETED]", dtfTool.DisplayFormat(changeReqDetails.PolicyDecisionCompletedDate, True), 1, -1, CompareMethod.Text)
                                End If

                                strMailSubj = Replace(strMailSubj, "[POLICYNAME]", changeReqDetails.PolicyName, 1, -1, CompareMethod.Text)
                                strMailMsg = Replace(strMailMsg, "[POLICYNAME]", changeReqDetails.PolicyName, 1, -1, CompareMethod.Text)

                                strMailSubj = Replace(strMailSubj, "[POLICYTYPE]", CStr(changeReqDetails.PolicyType), 1, -1, CompareMethod.Text)
                                strMailMsg = Replace(strMailMsg, "[POLICYTYPE]", CStr(changeReqDetails.PolicyType), 1, -1, CompareMethod.Text)

                                strMailSubj = Replace(strMailSubj, "[MINNOAPPROVERS]", changeReqDetails.MinNumberApprovers.ToString, 1, -1, CompareMethod.Text)
                                strMailMsg = Replace(strMailMsg, "[MINNOAPPROVERS]", changeReqDetails.MinNumberApprovers.ToString, 1, -1, CompareMethod.Text)

                                dtfTool = Nothing

                                ' Base URL substitution is applied to the message body only, not
                                ' the subject.
                                strMailMsg = ReplaceBaseURL(strMailMsg)

                                Dim crActions As New ChangeRequestActionDetails
                                crActions.ConnectionString = strConnect
                                ' The notification is recorded in the audit log for this request.
                                ' The sender is the queue's primary address and the recipient is
                                ' the approver's email, together with the filled subject and
                                ' message. The remaining arguments are fixed values.
                                crActions.Update_AuditLog(intChangeRequestID, 0, intSiteID, 259, 1, "Change Request Approver Notification", oQueue.PrimaryAddress, strApproverEmail, "", "", strMailSubj, strMailMsg, "", 0, 0, 1, 0, "")
                                crActions = Nothing

                                ' Update the log so we know who should be next
                                Dim db As SqlDatabase = New SqlDatabase(strConnect)

                                ' Moving the row from 4 to 2 removes it from later passes'
                                ' candidates, and the next approver's previous-status check then
                                ' sees 2. The ChangeRequestID condition limits the update to this
                                ' request's log.
                                strSQL = "UPDATE tbl_ChangeRequestApprovalLog SET LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', ApprovalStatusID = 2 WHERE ApprovalLogID = " & intApprovalLogID.ToString() & " AND ChangeRequestID = " & intChangeRequestID.ToString()
                                db.ExecuteNonQuery(CommandType.Text, strSQL)

                                db = Nothing

                                ' Policy type 1 clears bStopMailing after each send, so every approver
                                ' at status 4 is mailed in the same pass instead of one at a time.
                                If intPolicyType = 1 Then
                                    ' Clearing the flag after each successful send lets every
                                    ' type-1 candidate in this pass be mailed.
                                    bStopMailing = False
                                End If

                                strMailSubj = Nothing
                                strMailMsg = Nothing
                                End If

                                oQueue = Nothing
                                changeReqDetails = Nothing
                            End If

                        End If

                        ' Stores the status as loaded, not the 2 just written, so within this pass
                        ' a mailed row still counts as 4 for the row after it.
                        intLastApprovalStatus = intApprovalStatusID
                    Next


                End If

            Next ' next Change Request

        End If

        ' Disposes whichever DataSet instances the last loads produced, including the empty ones
        ' when the first load failed.
        dsApprovals.Dispose()
        dsResults.Dispose()
        dsApprovals = Nothing
        dsResults = Nothing

    End Sub

    ''' <summary>
    ''' Returns only queues with QueueStatus 1, ordered by QueueID, in a table renamed "SysQueues".
    ''' On failure it logs and returns the new, empty DataSet, which has no tables.
    ''' </summary>
    Public Function GetSystemQueues() As DataSet
        ' Get all available queues
        Dim dsResults As New DataSet

        strSQL = "SELECT QueueID, QueueName, QueueDesc, PrimaryAddress, SecondaryAddress, PriorityStart, QueueStatus, QueueSignature, DDAlert, ESDAlert FROM tbl_Queues " & _
                    "Where QueueStatus = 1 ORDER BY QueueID"

        Try
            Dim db As SqlDatabase = New SqlDatabase(strConnect)
            dsResults = db.ExecuteDataSet(CommandType.Text, strSQL)
            ' The rename runs right after the query, so a result always carries the fixed table
            ' name.
            dsResults.Tables(0).TableName = "SysQueues"
            db = Nothing
        Catch ex As Exception
            WriteToDebugLog(Now() & ">> Failed to load System Queues DataSet: " & ex.Source & " - " & ex.Message)
        End Try

        Return dsResults
    End Function

    ''' <summary>
    ''' Returns the Email column for the given queue in a table named "Watchers". On failure it logs
    ''' and returns a DataSet with no tables.
    ''' </summary>
    Public Function GetQueueWatchers(ByVal intQueueID As Integer) As DataSet
        Dim dsResults As New DataSet

        strSQL = "SELECT Email FROM tbl_QueueWatchers WHERE QueueID = " & intQueueID.ToString

        Try
            Dim db As SqlDatabase = New SqlDatabase(strConnect)
            dsResults = db.ExecuteDataSet(CommandType.Text, strSQL)
            ' This method, GetNewCallQueueWatchers and GetQueueGroupWatchers all name their table
            ' "Watchers" with a single Email column, so their results share one shape.
            dsResults.Tables(0).TableName = "Watchers"
            db = Nothing
        Catch ex As Exception
            WriteToDebugLog(Now() & ">> Failed to load Queue Watcher DataSet: " & ex.Source & " - " & ex.Message)
        End Try

        Return dsResults
    End Function

    ''' <summary>
    ''' Same pattern as GetQueueWatchers, but reads the new-call watcher table for the queue.
    ''' </summary>
    Public Function GetNewCallQueueWatchers(ByVal intQueueID As Integer) As DataSet
        Dim dsResults As New DataSet

        strSQL = "SELECT Email FROM tbl_NewCallQueueWatchers WHERE QueueID = " & intQueueID.ToString

        Try
            Dim db As SqlDatabase = New SqlDatabase(strConnect)
            dsResults = db.ExecuteDataSet(CommandType.Text, strSQL)
            dsResults.Tables(0).TableName = "Watchers"
            db = Nothing
        Catch ex As Exception
            WriteToDebugLog(Now() & ">> Failed to load New Call Queue Watcher DataSet: " & ex.Source & " - " & ex.Message)
        End Try

        Return dsResults
    End Function

    ''' <summary>
    ''' Rows come back in ascending EscalationLevel order, each with its AlertTime and Recipients.
    ''' On failure the result has no tables.
    ''' </summary>
    Public Function GetQueueEscalations(ByVal intQueueID As Integer) As DataSet
        Dim dsResults As New DataSet

        strSQL = "SELECT EscalationLevel, AlertTime, Recipients FROM tbl_QueueEscalations WHERE QueueID = " & intQueueID.ToString & " ORDER BY EscalationLevel"

        Try
            Dim db As SqlDatabase = New SqlDatabase(strConnect)
            dsResults = db.ExecuteDataSet(CommandType.Text, strSQL)
            dsResults.Tables(0).TableName = "QueueEscalations"
            db = Nothing
        Catch ex As Exception
            WriteToDebugLog(Now() & ">> Failed to load Queue Escalations DataSet: " & ex.Source & " - " & ex.Message)
        End Try

        Return dsResults
    End Function

    ''' <summary>
    ''' Filters on both queue and group, so a group with no rows for this queue yields an empty
    ''' "Watchers" table.
    ''' </summary>
    Public Function GetQueueGroupWatchers(ByVal intQueueID As Integer, ByVal intSkillGroupID As Integer) As DataSet
        Dim dsResults As New DataSet

        strSQL = "SELECT Email FROM tbl_QueueGroupWatchers WHERE QueueID = " & intQueueID.ToString & " AND GroupID = " & intSkillGroupID.ToString

        Try
            Dim db As SqlDatabase = New SqlDatabase(strConnect)
            dsResults = db.ExecuteDataSet(CommandType.Text, strSQL)
            dsResults.Tables(0).TableName = "Watchers"
            db = Nothing
        Catch ex As Exception
            WriteToDebugLog(Now() & ">> Failed to load Queue Group Watcher DataSet: " & ex.Source & " - " & ex.Message)
        End Try

        Return dsResults
    End Function

    ''' <summary>
    ''' Returns the queue display name unchanged unless it starts with the "[SRSUSERNAME]" token. In
    ''' that case a non-blank owner name is returned as-is. With a blank owner, the text between the
    ''' first "[" and first "]" left after the token is removed is returned.
    ''' </summary>
    Public Function GetEmailFromName(ByVal strOwnerFullName As String, ByVal strQueueDisplayName As String) As String
        Dim strEmail As String = String.Empty
        Dim iBegin As Integer = 0
        Dim iEnd As Integer = 0

        ' Preset to the untouched display name, so if Mid throws (for example when "]" precedes
        ' "["), the caught exception leaves this original value as the result.
        strEmail = strQueueDisplayName

        Try
            If Left(strQueueDisplayName, 13) = "[SRSUSERNAME]" Then
                ' Replacing the token with a space removes every occurrence, so the bracket search
                ' below finds the next bracketed part rather than the token itself.
                strQueueDisplayName = Replace(strQueueDisplayName, "[SRSUSERNAME]", " ")
                If Trim(strOwnerFullName) = "" Then
                    strQueueDisplayName = Trim(strQueueDisplayName)
                    iBegin = InStr(strQueueDisplayName, "[")
                    iEnd = InStr(strQueueDisplayName, "]")
                    If iBegin <> 0 And iEnd <> 0 Then
                        ' Turns the closing position into the length between the brackets.
                        ' Example: "Team [box]" gives iBegin 6 and iEnd 10, so the length is 10 -
                        ' 7 = 3 and Mid from position 7 returns "box".
                        iEnd = iEnd - (iBegin + 1)
                        strEmail = Trim(Mid(strQueueDisplayName, iBegin + 1, iEnd))
                    Else
                        ' With no bracketed part left (for example a display name that is only the
                        ' token), an empty string is returned.
                        strEmail = ""
                    End If
                Else
                    strEmail = strOwnerFullName
                End If
            Else
                strEmail = strQueueDisplayName
            End If
        Catch ex As Exception
            WriteToDebugLog(Now() & ">> GetEmailFromName generated an error: " & ex.Source & " - " & ex.Message)
        End Try

        Return strEmail
    End Function

End Class
