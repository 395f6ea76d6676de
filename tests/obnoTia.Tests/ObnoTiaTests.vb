Imports AlreRen.belroLor.Library

' obnoTia's jobs as MailOutService's timer runs them: each test queues work in the database the way
' the suite's own library does, runs one Process and reads the mail back from the local mail server.
' Queue 1 "Service Desk" (helpdesk@example.local) and its templates come from the setup scripts.
Public Class ObnoTiaTests
    Implements IDisposable

    ' Each test leaves the shared database and mailboxes as it found them: what it logs is deleted with
    ' every row the worker writes for it, the mails it looks for are deleted, and the counters, the
    ' heartbeat and the queues it copies are put back. Mail that others queued waits (SendMail 0) while
    ' the test runs, so that the worker sends only the test's own.
    Private Shared ReadOnly MailQueues As String() = {"tbl_CallAudit.ActionCount", "tbl_ActionAudit.ActionCount", "tbl_ProblemAudit.ActionCount", "tbl_ChangeRequestAudit.ActionCount", "tbl_WatcherNotificationsLog.NotificationID"}
    Private ReadOnly waiting As New List(Of List(Of Object))
    Private ReadOnly counters As Object()
    Private ReadOnly heartbeat As Object = Scalar("SELECT ObnoTia FROM tbl_ServiceState WHERE RecID = 1")
    Private ReadOnly records As New List(Of Integer) ' calls, problems and change requests (one counter)
    Private ReadOnly tasks As New List(Of Integer)
    Private ReadOnly queues As New List(Of Integer)

    Public Sub New()
        For Each queue In MailQueues
            Dim table = queue.Split("."c)
            Dim keys As New List(Of Object)
            Using cn As New Data.SqlClient.SqlConnection(ConnectionString), cmd As New Data.SqlClient.SqlCommand("SELECT " & table(1) & " FROM " & table(0) & " WHERE SendMail = 1", cn)
                cn.Open()
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        keys.Add(reader(0))
                    End While
                End Using
            End Using
            For Each key In keys
                Execute("UPDATE " & table(0) & " SET SendMail = 0 WHERE " & table(1) & " = @p0", key)
            Next
            waiting.Add(keys)
        Next
        counters = {"CallID", "TaskID", "ActionCount"}.Select(Function(c) Scalar("SELECT " & c & " FROM tbl_Counters WHERE RecID = 1")).ToArray()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each id In records
            For Each table In {"tbl_CallAudit.CallID", "tbl_CallAuditAttach.CallID", "tbl_CallEscalations.CallID", "tbl_Calls.CallID", "tbl_SMTPRetries.RecordID", "tbl_WatcherNotificationsLog.RecordID",
                               "tbl_ProblemAudit.ProblemID", "tbl_ProblemEscalations.ProblemID", "tbl_Problems.ProblemID",
                               "tbl_ChangeRequestAudit.ChangeRequestID", "tbl_ChangeRequestApprovalLog.ChangeRequestID", "tbl_ChangeRequests.ChangeRequestID"}
                Execute("DELETE FROM " & table.Replace(".", " WHERE ") & " = @p0", id)
            Next
        Next
        For Each id In tasks
            For Each table In {"tbl_ActionAudit", "tbl_ActionEscalations", "tbl_Actions"}
                Execute("DELETE FROM " & table & " WHERE TaskID = @p0", id)
            Next
        Next
        For Each id In queues
            Execute("DELETE FROM tbl_NewCallQueueWatchers WHERE QueueID = @p0", id)
            Execute("DELETE FROM tbl_Queues WHERE QueueID = @p0", id)
        Next
        ' a counter goes back when no row above its old value is left
        Execute("UPDATE tbl_Counters SET CallID = @p0 WHERE RecID = 1 AND NOT EXISTS (SELECT CallID FROM tbl_Calls WHERE CallID > @p0) AND NOT EXISTS (SELECT ProblemID FROM tbl_Problems WHERE ProblemID > @p0) AND NOT EXISTS (SELECT ChangeRequestID FROM tbl_ChangeRequests WHERE ChangeRequestID > @p0)", counters(0))
        Execute("UPDATE tbl_Counters SET TaskID = @p0 WHERE RecID = 1 AND NOT EXISTS (SELECT TaskID FROM tbl_Actions WHERE TaskID > @p0)", counters(1))
        Execute("UPDATE tbl_Counters SET ActionCount = @p0 WHERE RecID = 1 AND NOT EXISTS (SELECT ActionCount FROM tbl_CallAudit WHERE ActionCount > @p0) AND NOT EXISTS (SELECT ActionCount FROM tbl_ActionAudit WHERE ActionCount > @p0) AND NOT EXISTS (SELECT ActionCount FROM tbl_ProblemAudit WHERE ActionCount > @p0) AND NOT EXISTS (SELECT ActionCount FROM tbl_ChangeRequestAudit WHERE ActionCount > @p0)", counters(2))
        Execute("UPDATE tbl_ServiceState SET ObnoTia = @p0 WHERE RecID = 1", heartbeat)
        For i = 0 To MailQueues.Length - 1
            Dim table = MailQueues(i).Split("."c)
            For Each key In waiting(i)
                Execute("UPDATE " & table(0) & " SET SendMail = 1 WHERE " & table(1) & " = @p0", key)
            Next
        Next
        RemoveMails()
    End Sub

    ' A copy of queue 1 with its templates, under its own ID and with the given columns changed.
    Private Sub CopyQueue(queueID As Integer, ParamArray columnValues() As Object)
        If CInt(Scalar("SELECT COUNT(*) FROM tbl_Queues WHERE QueueID = @p0", queueID)) > 0 Then Return
        queues.Add(queueID)
        Dim columns As New List(Of String)
        Using cn As New Data.SqlClient.SqlConnection(ConnectionString), cmd As New Data.SqlClient.SqlCommand("SELECT * FROM tbl_Queues WHERE QueueID = 1", cn)
            cn.Open()
            Using reader = cmd.ExecuteReader()
                For i As Integer = 0 To reader.FieldCount - 1
                    columns.Add(reader.GetName(i))
                Next
            End Using
        End Using
        Dim values = columns.Select(Function(c) If(c.ToLower = "queueid", "@p0", c)).ToList()
        Dim parameters As New List(Of Object) From {queueID}
        For i As Integer = 0 To columnValues.Length - 1 Step 2
            values(columns.FindIndex(Function(c) c.ToLower = CStr(columnValues(i)).ToLower)) = "@p" & parameters.Count
            parameters.Add(columnValues(i + 1))
        Next
        Execute("INSERT INTO tbl_Queues (" & String.Join(", ", columns) & ") SELECT " & String.Join(", ", values) & " FROM tbl_Queues WHERE QueueID = 1", parameters.ToArray())
    End Sub

    Private Function NewCall(email As String, Optional dueInMinutes As Integer = 600, Optional priorityID As Integer = 3, Optional problem As String = "Mail-out test call", Optional queueID As Integer = 1) As Integer
        Dim tools As New SystemTools With {.ConnectionString = ConnectionString}
        Dim c As New CallDetails With {.ConnectionString = ConnectionString}
        c.CallID = tools.Get_NewCall(False)
        records.Add(c.CallID)
        c.SiteID = 1
        c.QueueID = queueID
        c.CallStatusID = 1
        c.PriorityID = priorityID
        c.Problem = problem
        c.Description = "Printer on floor 2 is jammed."
        c.FirstName = "User"
        c.Email = email
        c.DateEntered = Now
        c.DueDate = Now.AddMinutes(dueInMinutes)
        Assert.True(c.SetCallDetails())
        Return c.CallID
    End Function

    Private Shared Function QueueAudit(callID As Integer, actionID As Integer, mailTo As String, subject As String, body As String) As Integer
        Dim audit As New ActionDetails With {.ConnectionString = ConnectionString}
        Return audit.Update_AuditLog(callID, 0, 1, actionID, 1, "mail-out test", "", mailTo, "", "", subject, body, "", 0, 0, 1, 0)
    End Function

    Private Shared Function RunOneTick() As Global.obnoTia.obnoTia
        Dim worker As New Global.obnoTia.obnoTia()
        worker.OnStart()
        worker.Process()
        Assert.False(worker.IsCriticalError)
        Assert.False(worker.IsProcessing)
        Return worker
    End Function

    <Fact>
    Public Sub QueuedCallUpdateIsMailedToTheRequestor()
        Dim callID As Integer = NewCall("user1@example.local")
        Dim subject As String = "Call update " & Guid.NewGuid().ToString("N")
        Dim actionCount As Integer = QueueAudit(callID, 21, "", subject, "<p>Your call has been logged.</p>")
        Execute("INSERT INTO tbl_CallAuditAttach (CallID, SiteID, ActionCount, SeqNum, FileName, FileSize, FileObject) VALUES (@p0, 1, @p1, 1, 'report.txt', 6, @p2)", callID, actionCount, System.Text.Encoding.ASCII.GetBytes("report"))
        Execute("UPDATE tbl_ServiceState SET ObnoTia = NULL WHERE RecID = 1")

        RunOneTick()

        Dim mail = FindMail("user1", subject)
        Assert.NotNull(mail)
        Assert.Contains("Your call has been logged.", mail.HtmlBody)
        Assert.Equal("helpdesk@example.local", mail.From.Mailboxes.First().Address)
        Dim attachment = mail.Attachments.OfType(Of MimeKit.MimePart)().Single()
        Assert.Equal("report.txt", attachment.FileName)
        Using content As New IO.MemoryStream()
            attachment.Content.DecodeTo(content)
            Assert.Equal("report", System.Text.Encoding.ASCII.GetString(content.ToArray()))
        End Using
        Assert.Equal(0, CInt(Scalar("SELECT SendMail FROM tbl_CallAudit WHERE ActionCount = @p0", actionCount)))
        Assert.True(CDate(Scalar("SELECT ObnoTia FROM tbl_ServiceState WHERE RecID = 1")) > Now.AddMinutes(-5))
    End Sub

    <Fact>
    Public Sub RecipientListMailWithNoAddressGoesToTheErrorAddress()
        Dim callID As Integer = NewCall("user1@example.local")
        Dim subject As String = "Chat transcript " & Guid.NewGuid().ToString("N")
        Dim actionCount As Integer = QueueAudit(callID, 26, "", subject, "<p>Transcript</p>")
        Execute("UPDATE tbl_CallAudit SET MailTo = NULL WHERE ActionCount = @p0", actionCount)
        Dim errorEmail = CStr(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = 'erroremail'"))
        SetSetting("ErrorEmail", "user1@example.local")
        Try
            RunOneTick()
        Finally
            SetSetting("ErrorEmail", errorEmail)
        End Try

        Dim mail = FindMail("user1", subject)
        Assert.NotNull(mail)
        Assert.StartsWith("No To: Address Specified - ", mail.Subject)
        Assert.Equal(0, CInt(Scalar("SELECT SendMail FROM tbl_CallAudit WHERE ActionCount = @p0", actionCount)))
    End Sub

    <Fact>
    Public Sub WatcherNotificationWithNoAddressDoesNotStopTheOnesAfterIt()
        Dim callID As Integer = NewCall("user1@example.local")
        Dim subject As String = "Watcher note " & Guid.NewGuid().ToString("N")
        ' the first with a NULL MailTo, the second beside it addressed as usual
        For Each mailTo In {Nothing, "user1@example.local"}
            Execute("INSERT INTO tbl_WatcherNotificationsLog (RecordID, RecordTypeID, ActionID, ActionCount, ActionDate, Subject, Body, MailFrom, MailTo, SendMail) VALUES (@p0, 1, 19, 0, @p1, @p2, '<p>Update</p>', 'helpdesk@example.local', @p3, 1)", callID, Now, subject & If(mailTo Is Nothing, " no address", " addressed"), mailTo)
        Next
        Dim errorEmail = CStr(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = 'erroremail'"))
        SetSetting("ErrorEmail", "user1@example.local")
        Try
            RunOneTick()
        Finally
            SetSetting("ErrorEmail", errorEmail)
        End Try

        Assert.StartsWith("No To: Address Specified - ", FindMail("user1", subject & " no address").Subject)
        Assert.NotNull(FindMail("user1", subject & " addressed"))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tbl_WatcherNotificationsLog WHERE RecordID = @p0 AND SendMail = 1", callID)))
    End Sub

    <Fact>
    Public Sub WatcherNotificationGoesOutByItsCallsQueueSettings()
        ' the call's queue has its own SMTP settings, pointing at a closed port: sending fails and is counted for a retry
        CopyQueue(91, "QueueName", "Broken SMTP", "SMTPStatus", True, "SMTPProtocol", 1, "SMTPServers", "127.0.0.1", "SMTPAccount", "nobody", "SMTPPort", 1)
        Dim callID As Integer = NewCall("user1@example.local", queueID:=91)
        Execute("INSERT INTO tbl_WatcherNotificationsLog (RecordID, RecordTypeID, ActionID, ActionCount, ActionDate, Subject, Body, MailFrom, MailTo, SendMail) VALUES (@p0, 1, 19, 0, @p1, 'Queue settings', '<p>Update</p>', 'helpdesk@example.local', 'user1@example.local', 1)", callID, Now)
        Dim notificationID = CInt(Scalar("SELECT NotificationID FROM tbl_WatcherNotificationsLog WHERE RecordID = @p0", callID))
        Try
            RunOneTick()
            Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_SMTPRetries WHERE RecordID = @p0 AND RecordTypeID = 20", notificationID)))
        Finally
            Execute("DELETE FROM tbl_SMTPRetries WHERE RecordID = @p0 AND RecordTypeID = 20", notificationID)
        End Try
    End Sub

    <Fact>
    Public Sub CallNearItsDueDateIsEscalatedOnceAndItsPriorityRaised()
        ' in a copy of queue 1, so that no other call is escalated
        CopyQueue(90, "QueueName", "Alert tests", "SecondaryAddress", "user1@example.local", "DDAlert", 1)
        Dim problem As String = "Escalation " & Guid.NewGuid().ToString("N")
        Dim callID As Integer = NewCall("user1@example.local", 30, 3, problem, 90)
        Execute("INSERT INTO tbl_QueueEscalations (QueueID, EscalationLevel, AlertTime, Recipients) VALUES (90, 1, 60, 'user1@example.local')")
        Try
            RunOneTick()
            RunOneTick()
        Finally
            Execute("DELETE FROM tbl_QueueEscalations WHERE QueueID = 90")
        End Try

        Dim mail = FindMail("user1", "Call escalated: " & problem)
        Assert.NotNull(mail)
        Assert.Contains("[CALL:" & callID & "]", mail.Subject)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAudit WHERE CallID = @p0 AND ActionID = 29", callID)))
        Assert.Equal(1, CInt(Scalar("SELECT Trigger1 FROM tbl_CallEscalations WHERE CallID = @p0", callID)))
        Assert.Equal(2, CInt(Scalar("SELECT PriorityID FROM tbl_Calls WHERE CallID = @p0", callID)))
    End Sub

    <Fact>
    Public Sub TaskPastItsTriggerIsEscalated()
        Dim callID As Integer = NewCall("user1@example.local")
        Dim taskID As Integer = New SystemTools With {.ConnectionString = ConnectionString}.Get_NewTask(False)
        tasks.Add(taskID)
        Execute("INSERT INTO tbl_Actions (TaskID, SiteID, RecordID, RecordTypeID, ActionStatusID, ActionTitle, DateEntered) VALUES (@p0, 1, @p1, 1, 2, 'Replace toner', @p2)", taskID, callID, Now)
        Execute("INSERT INTO tbl_ActionEscalations (TaskID, SiteID, Trigger1, Recipients1, TriggerStatus1) VALUES (@p0, 1, @p1, 'user1@example.local', 0)", taskID, Now.AddMinutes(-5))

        RunOneTick()

        Assert.Equal(1, CInt(Scalar("SELECT TriggerStatus1 FROM tbl_ActionEscalations WHERE TaskID = @p0", taskID)))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_ActionAudit WHERE TaskID = @p0 AND ActionID = 75 AND SendMail = 0", taskID)))
        Assert.NotNull(FindMail("user1", "[CALL:" & callID & "] Action escalation"))
    End Sub

    <Fact>
    Public Sub QueuedTaskMailGoesToItsRecipients()
        Dim callID As Integer = NewCall("user1@example.local")
        Dim taskID As Integer = New SystemTools With {.ConnectionString = ConnectionString}.Get_NewTask(False)
        tasks.Add(taskID)
        Dim subject As String = "Task assigned " & Guid.NewGuid().ToString("N")
        Dim audit As New TaskActionDetails With {.ConnectionString = ConnectionString}
        Dim actionCount As Integer = audit.Update_AuditLog(taskID, callID, 1, 1, 74, 1, "task notification", "", "user1@example.local", "", "", subject, "<p>Please replace the toner.</p>", "", 0, 0, 1, 0)

        RunOneTick()

        Dim mail = FindMail("user1", subject)
        Assert.NotNull(mail)
        Assert.Contains("replace the toner", mail.HtmlBody)
        Assert.Equal(0, CInt(Scalar("SELECT SendMail FROM tbl_ActionAudit WHERE ActionCount = @p0", actionCount)))
    End Sub

    <Fact>
    Public Sub QueuedProblemUpdateIsMailedToTheRequestor()
        Dim p As New ProblemDetails With {.ConnectionString = ConnectionString}
        p.ProblemID = New SystemTools With {.ConnectionString = ConnectionString}.Get_NewCall(False)
        records.Add(p.ProblemID)
        p.SiteID = 1
        p.QueueID = 1
        p.ProblemStatusID = 1
        p.PriorityID = 3
        p.Problem = "Recurring printer jams"
        p.Email = "user1@example.local"
        p.DateEntered = Now
        p.DueDate = Now.AddDays(1)
        Assert.True(p.SetProblemDetails())
        Dim subject As String = "Problem update " & Guid.NewGuid().ToString("N")
        Dim audit As New ProblemActionDetails With {.ConnectionString = ConnectionString}
        Dim actionCount As Integer = audit.Update_AuditLog(p.ProblemID, 0, 1, 128, 1, "problem update", "", "", "", "", subject, "<p>Root cause found.</p>", "", 0, 0, 1, 0)

        RunOneTick()

        Dim mail = FindMail("user1", subject)
        Assert.NotNull(mail)
        Assert.Equal(0, CInt(Scalar("SELECT SendMail FROM tbl_ProblemAudit WHERE ActionCount = @p0", actionCount)))
    End Sub

    ' A change request waiting for approval (ApprovalStatusID 2) with one approver in the given state.
    Private Function ChangeRequestWithApprover(approverStatus As Integer, subject As String) As Integer
        Dim rfcID As Integer = New SystemTools With {.ConnectionString = ConnectionString}.Get_NewCall(False)
        records.Add(rfcID)
        Execute("INSERT INTO tbl_ChangeRequests (ChangeRequestID, SiteID, QueueID, Subject, ChangeRequestStatusID, ApprovalStatusID, PolicyID, PolicyType, MinNumApprovers) VALUES (@p0, 1, 1, @p1, 1, 2, 1, 2, 1)", rfcID, subject)
        Execute("INSERT INTO tbl_ChangeRequestApprovalLog (ChangeRequestID, SeqNum, FirstName, LastName, Email, IsMandatory, ApprovalStatusID) VALUES (@p0, 1, 'User', 'One', 'user1@example.local', 1, @p1)", rfcID, approverStatus)
        Return rfcID
    End Function

    <Fact>
    Public Sub ChangeRequestApprovalsAreDecidedOrTheApproverIsAsked()
        Dim approved As Integer = ChangeRequestWithApprover(1, "Approved RFC")
        Dim rejected As Integer = ChangeRequestWithApprover(3, "Rejected RFC")
        Dim subject As String = "Pending RFC " & Guid.NewGuid().ToString("N")
        Dim pending As Integer = ChangeRequestWithApprover(4, subject)

        RunOneTick()
        RunOneTick()

        Assert.Equal(1, CInt(Scalar("SELECT ApprovalStatusID FROM tbl_ChangeRequests WHERE ChangeRequestID = @p0", approved)))
        Assert.Equal(3, CInt(Scalar("SELECT ApprovalStatusID FROM tbl_ChangeRequests WHERE ChangeRequestID = @p0", rejected)))
        Assert.Equal(2, CInt(Scalar("SELECT ApprovalStatusID FROM tbl_ChangeRequests WHERE ChangeRequestID = @p0", pending)))
        Dim mail = FindMail("user1", "[RFC:" & pending & "] Your approval is requested")
        Assert.NotNull(mail)
    End Sub

    <Fact>
    Public Sub NewCallIsMailedToTheQueueWatchers()
        CopyQueue(90, "QueueName", "Alert tests", "SecondaryAddress", "user1@example.local", "DDAlert", 1)
        If CInt(Scalar("SELECT COUNT(*) FROM tbl_NewCallQueueWatchers WHERE QueueID = 90")) = 0 Then
            Execute("INSERT INTO tbl_NewCallQueueWatchers (QueueID, Email) VALUES (90, 'user1@example.local')")
        End If
        Dim problem As String = "Watched " & Guid.NewGuid().ToString("N")
        Dim callID As Integer = NewCall("", 600, 3, problem, 90)
        QueueAudit(callID, 20, "", "", "")

        RunOneTick()

        Dim mail = FindMail("user1", "New call in your queue: " & problem)
        Assert.NotNull(mail)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tbl_WatcherNotificationsLog WHERE RecordID = @p0 AND SendMail = 1", callID)))
    End Sub

    <Fact>
    Public Sub CallPastItsDueDateAlertsTheQueue()
        CopyQueue(90, "QueueName", "Alert tests", "SecondaryAddress", "user1@example.local", "DDAlert", 1)
        Dim problem As String = "Overdue " & Guid.NewGuid().ToString("N")
        Dim callID As Integer = NewCall("", -10, 3, problem, 90)

        RunOneTick()

        Dim mail = FindMail("user1", "Call due date reached: " & problem)
        Assert.NotNull(mail)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAudit WHERE CallID = @p0 AND ActionID = 23 AND SendMail = 0", callID)))
        Assert.True(CBool(Scalar("SELECT DueDateNotification FROM tbl_Calls WHERE CallID = @p0", callID)))
    End Sub

    <Fact>
    Public Sub FaxGoesToTheGatewayAddressForTheNumber()
        Dim callID As Integer = NewCall("user1@example.local")
        Dim subject As String = "Fax " & Guid.NewGuid().ToString("N")
        ' the fax gateway's address is FaxAddressPrefix & number & FaxAddressSuffix (@example.local)
        QueueAudit(callID, 80, "user1", subject, "Fax body")

        RunOneTick()

        Dim mail = FindMail("user1", subject)
        Assert.NotNull(mail)
        Assert.Equal("user1@example.local", mail.To.Mailboxes.First().Address)
    End Sub

    <Fact>
    Public Sub UndeliverableMailIsLoggedAsDeliveryFailureAndReopensTheCall()
        ' a queue whose own SMTP settings point at a closed port
        CopyQueue(91, "QueueName", "Broken SMTP", "SMTPStatus", True, "SMTPProtocol", 1, "SMTPServers", "127.0.0.1", "SMTPAccount", "nobody", "SMTPPort", 1)
        Dim callID As Integer = NewCall("user1@example.local", queueID:=91)
        Execute("UPDATE tbl_Calls SET CallStatusID = 4 WHERE CallID = @p0", callID)
        Dim subject As String = "Never sent " & Guid.NewGuid().ToString("N")
        Dim actionCount As Integer = QueueAudit(callID, 26, "user1@example.local", subject, "<p>Update</p>")

        RunOneTick()

        Assert.Equal(0, CInt(Scalar("SELECT SendMail FROM tbl_CallAudit WHERE ActionCount = @p0", actionCount)))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAudit WHERE CallID = @p0 AND ActionID = 19 AND Description = 'Mail Delivery Error'", callID)))
        Assert.Equal(7, CInt(Scalar("SELECT CallStatusID FROM tbl_Calls WHERE CallID = @p0", callID)))
        Assert.Null(FindMail("user1", subject, 0))
    End Sub

    <Fact>
    Public Sub ChangeRequestApprovedByMoreThanItsMinimumIsApproved()
        Dim rfcID As Integer = ChangeRequestWithApprover(1, "Approved twice RFC")
        Execute("INSERT INTO tbl_ChangeRequestApprovalLog (ChangeRequestID, SeqNum, FirstName, LastName, Email, IsMandatory, ApprovalStatusID) VALUES (@p0, 2, 'User', 'Two', 'user1@example.local', 0, 1)", rfcID)

        RunOneTick()

        Assert.Equal(1, CInt(Scalar("SELECT ApprovalStatusID FROM tbl_ChangeRequests WHERE ChangeRequestID = @p0", rfcID)))
    End Sub

    <Fact>
    Public Sub WorkerRunsWithNoTempFolder()
        Dim tempFolder = CStr(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = 'tempfolder'"))
        SetSetting("TempFolder", "")
        Try
            RunOneTick()
        Finally
            SetSetting("TempFolder", tempFolder)
            IO.File.Delete("obnoTiaLog.txt")
        End Try
    End Sub

    <Fact>
    Public Sub CallUpdateAttachmentIsMailedThroughEWS()
        ' a queue that sends through EWS (its stand-in works on the local mail servers)
        CopyQueue(92, "QueueName", "EWS queue", "SMTPStatus", True, "SMTPProtocol", 2, "SMTPServers", "http://127.0.0.1/EWS/Exchange.asmx")
        Dim callID As Integer = NewCall("user1@example.local", queueID:=92)
        Dim subject As String = "EWS update " & Guid.NewGuid().ToString("N")
        Dim actionCount As Integer = QueueAudit(callID, 21, "", subject, "<p>Your call has been logged.</p>")
        Execute("INSERT INTO tbl_CallAuditAttach (CallID, SiteID, ActionCount, SeqNum, FileName, FileSize, FileObject) VALUES (@p0, 1, @p1, 1, 'report.txt', 6, @p2)", callID, actionCount, System.Text.Encoding.ASCII.GetBytes("report"))

        RunOneTick()

        Dim mail = FindMail("user1", subject)
        Assert.NotNull(mail)
        Assert.Equal("report.txt", mail.Attachments.OfType(Of MimeKit.MimePart)().Single().FileName)
    End Sub

    ' A queue whose own SMTP settings point at a closed port, so the mail built for it is never sent, and
    ' one whose EWS server is no address, so EWS cannot be set up and the mail falls back to SMTP.
    Private Sub CopyBrokenQueues()
        CopyQueue(91, "QueueName", "Broken SMTP", "SMTPStatus", True, "SMTPProtocol", 1, "SMTPServers", "127.0.0.1", "SMTPAccount", "nobody", "SMTPPort", 1)
        CopyQueue(94, "QueueName", "Broken EWS", "SMTPStatus", True, "SMTPProtocol", 2, "SMTPServers", "127.0.0.1")
    End Sub

    <Fact>
    Public Sub WatcherNotificationFallingBackToSMTPGoesOnlyToItsAddress()
        CopyBrokenQueues()
        Dim id As String = Guid.NewGuid().ToString("N")
        For Each row In {({NewCall("crm@example.local", queueID:=91), "crm"}), ({NewCall("user1@example.local", queueID:=94), "user1"})}
            Execute("INSERT INTO tbl_WatcherNotificationsLog (RecordID, RecordTypeID, ActionID, ActionCount, ActionDate, Subject, Body, MailFrom, MailTo, SendMail) VALUES (@p0, 1, 19, 0, @p1, @p2, '<p>Update</p>', 'helpdesk@example.local', @p3, 1)", row(0), Now, "Watcher " & id, row(1) & "@example.local")
        Next
        Try
            RunOneTick()
        Finally
            Execute("DELETE FROM tbl_SMTPRetries WHERE RecordTypeID = 20 AND RecordID IN (SELECT NotificationID FROM tbl_WatcherNotificationsLog WHERE Subject = @p0)", "Watcher " & id)
        End Try

        Assert.NotNull(FindMail("user1", id))
        Assert.Null(FindMail("crm", id, 2))
    End Sub

    <Fact>
    Public Sub ChangeRequestMailFallingBackToSMTPGoesOnlyToItsRequestor()
        CopyBrokenQueues()
        Dim id As String = Guid.NewGuid().ToString("N")
        For Each row In {({91, "crm"}), ({94, "user1"})}
            Dim rfcID As Integer = New SystemTools With {.ConnectionString = ConnectionString}.Get_NewCall(False)
            records.Add(rfcID)
            Execute("INSERT INTO tbl_ChangeRequests (ChangeRequestID, SiteID, QueueID, Subject, ChangeRequestStatusID, Email) VALUES (@p0, 1, @p1, 'Mail-out test RFC', 1, @p2)", rfcID, row(0), row(1) & "@example.local")
            Dim audit As New ChangeRequestActionDetails With {.ConnectionString = ConnectionString}
            audit.Update_AuditLog(rfcID, 0, 1, 237, 1, "rfc update", "", "", "", "", "RFC update " & id, "<p>Update</p>", "", 0, 0, 1, 0)
        Next

        RunOneTick()

        Assert.NotNull(FindMail("user1", id))
        Assert.Null(FindMail("crm", id, 2))
    End Sub

    <Fact>
    Public Sub CallUpdateByQueueSMTPAfterOneThroughEWSGoesOnlyToItsRequestor()
        CopyQueue(92, "QueueName", "EWS queue", "SMTPStatus", True, "SMTPProtocol", 2, "SMTPServers", "http://127.0.0.1/EWS/Exchange.asmx")
        CopyQueue(93, "QueueName", "Own SMTP", "SMTPStatus", True, "SMTPProtocol", 1)
        Dim id As String = Guid.NewGuid().ToString("N")
        QueueAudit(NewCall("crm@example.local", queueID:=92), 21, "", "First " & id, "<p>First</p>")
        QueueAudit(NewCall("user1@example.local", queueID:=93), 21, "", "Second " & id, "<p>Second</p>")

        RunOneTick()

        Assert.NotNull(FindMail("user1", "Second " & id))
        Assert.NotNull(FindMail("crm", "First " & id))
        Assert.Null(FindMail("crm", "Second " & id, 2))
    End Sub

    <Fact>
    Public Sub CallUpdateAfterOneByQueueSMTPGoesByTheGlobalProtocol()
        ' EWS is the global protocol, its server the EWS address; the first call's queue sends by its own SMTP settings
        CopyQueue(93, "QueueName", "Own SMTP", "SMTPStatus", True, "SMTPProtocol", 1)
        Dim id As String = Guid.NewGuid().ToString("N")
        QueueAudit(NewCall("crm@example.local", queueID:=93), 26, "crm@example.local", "First " & id, "<p>First</p>")
        QueueAudit(NewCall("user1@example.local"), 21, "", "Second " & id, "<p>Second</p>")
        Dim settings = {"MailOutProtocol", "SMTPServer"}.Select(Function(n) CStr(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = LOWER(@p0)", n))).ToArray()
        SetSetting("MailOutProtocol", "2")
        SetSetting("SMTPServer", "http://127.0.0.1/EWS/Exchange.asmx")
        Try
            RunOneTick()
        Finally
            SetSetting("MailOutProtocol", settings(0))
            SetSetting("SMTPServer", settings(1))
        End Try

        Assert.NotNull(FindMail("crm", "First " & id))
        Assert.NotNull(FindMail("user1", "Second " & id))
    End Sub

    <Fact>
    Public Sub CallUpdateGoesByItsQueuesOwnSMTPSettings()
        ' the queue's own SMTP settings point at a closed port, so the update is not sent but logged as undeliverable
        CopyQueue(91, "QueueName", "Broken SMTP", "SMTPStatus", True, "SMTPProtocol", 1, "SMTPServers", "127.0.0.1", "SMTPAccount", "nobody", "SMTPPort", 1)
        Dim callID As Integer = NewCall("user1@example.local", queueID:=91)
        Dim subject As String = "Queue SMTP " & Guid.NewGuid().ToString("N")
        QueueAudit(callID, 21, "", subject, "<p>Update</p>")

        RunOneTick()

        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAudit WHERE CallID = @p0 AND ActionID = 19 AND Description = 'Mail Delivery Error'", callID)))
        Assert.Null(FindMail("user1", subject, 2))
    End Sub

End Class
