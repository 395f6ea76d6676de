Imports AlreRen.belroLor.Library
Imports MimeKit

' dalvaRia's jobs as MailInService's timer runs them: a real mail is put on the local SMTP server for
' the helpdesk mailbox (POP3, as the setup scripts configure it), then one Process turns it into a
' call or an update. Queue 1 "Service Desk" (helpdesk@example.local) comes from the setup scripts.
Public Class DalvaRiaTests
    Implements IDisposable

    ' what a test adds, removed after it, and the counters and heartbeat it moves, put back
    Private ReadOnly undo As New List(Of Action)
    Private ReadOnly state As Object() = {Scalar("SELECT CallID FROM tbl_Counters WHERE RecID = 1"), Scalar("SELECT TaskID FROM tbl_Counters WHERE RecID = 1"), Scalar("SELECT ActionCount FROM tbl_Counters WHERE RecID = 1"), Scalar("SELECT DalvaRia FROM tbl_ServiceState WHERE RecID = 1")}

    Public Sub Dispose() Implements IDisposable.Dispose
        undo.ForEach(Sub(a) a())
        Execute("UPDATE tbl_Counters SET CallID = @p0, TaskID = @p1, ActionCount = @p2 WHERE RecID = 1; UPDATE tbl_ServiceState SET DalvaRia = @p3 WHERE RecID = 1", state)
    End Sub

    Private Sub RemoveAfter(sql As String, ParamArray values() As Object)
        undo.Add(Sub() Execute(sql, values))
    End Sub

    ' the call, problem or change request with this number, with its audit, files, escalations and tasks
    Private Sub RemoveRecordAfter(recordID As Object)
        RemoveAfter("DELETE FROM tbl_ActionAudit WHERE TaskID IN (SELECT TaskID FROM tbl_Actions WHERE RecordID = @p0); DELETE FROM tbl_ActionEscalations WHERE TaskID IN (SELECT TaskID FROM tbl_Actions WHERE RecordID = @p0); DELETE FROM tbl_Actions WHERE RecordID = @p0; " &
                    "DELETE FROM tbl_CallAuditAttach WHERE CallID = @p0; DELETE FROM tbl_CallAudit WHERE CallID = @p0; DELETE FROM tbl_CallEscalations WHERE CallID = @p0; DELETE FROM tbl_Calls WHERE CallID = @p0; " &
                    "DELETE FROM tbl_ProblemAudit WHERE ProblemID = @p0; DELETE FROM tbl_ProblemEscalations WHERE ProblemID = @p0; DELETE FROM tbl_Problems WHERE ProblemID = @p0; " &
                    "DELETE FROM tbl_ChangeRequestAudit WHERE ChangeRequestID = @p0; DELETE FROM tbl_ChangeRequests WHERE ChangeRequestID = @p0", recordID)
    End Sub

    Private Shared Sub MailToHelpdesk(subject As String, body As String, Optional attachment As String = Nothing, Optional htmlBody As String = Nothing, Optional images As Integer = 1)
        Dim message As New MimeMessage()
        message.From.Add(New MailboxAddress("User One", "user1@example.local"))
        message.To.Add(New MailboxAddress("Service Desk", "helpdesk@example.local"))
        message.Subject = subject
        Dim builder As New BodyBuilder With {.TextBody = body}
        If attachment IsNot Nothing Then builder.Attachments.Add(attachment, System.Text.Encoding.ASCII.GetBytes("log line 1"))
        If htmlBody IsNot Nothing Then
            ' small PNGs shown inline through their Content-IDs dot, img2, img3, ...
            For i As Integer = 1 To images
                Dim name As String = If(i = 1, "dot", "img" & i)
                builder.LinkedResources.Add(name & ".png", Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg==")).ContentId = name
            Next
            builder.HtmlBody = htmlBody
        End If
        message.Body = builder.ToMessageBody()
        SendMail(message)
        Assert.NotNull(FindMail("helpdesk", subject))
    End Sub

    ' One worker for all ticks, as the service holds it: on Mono, System.Web's HttpUtility (which the
    ' worker uses) swaps the configuration system, so a second worker would find no connection string.
    Private Shared ReadOnly Service As New Lazy(Of Global.dalvaRia.dalvaRia)(
        Function()
            ' XML call logging, tag routing and custom routing are off in the seeded settings; the
            ' worker reads them when it is made, so they are put back after its start
            Dim names As String() = {"CheckEmailXML", "EnableTagRoutingRules", "ApplyCustomRoutingRules"}
            Dim found = names.Select(Function(name) CStr(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = LOWER(@p0)", name))).ToList()
            Array.ForEach(names, Sub(name) SetSetting(name, "1"))
            Dim worker As New Global.dalvaRia.dalvaRia()
            worker.OnStart()
            For i As Integer = 0 To names.Length - 1
                SetSetting(names(i), found(i))
            Next
            Return worker
        End Function)

    Private Shared Sub RunOneTick()
        Dim worker As Global.dalvaRia.dalvaRia = Service.Value
        worker.Process()
        Assert.False(worker.IsCriticalError)
        Assert.False(worker.IsProcessing)
    End Sub

    <Fact>
    Public Sub NewMailBecomesACallWithAttachmentAndOpenConfirmation()
        Dim subject As String = "Printer jammed " & Guid.NewGuid().ToString("N")
        MailToHelpdesk(subject, "The printer on floor 2 is jammed.", "printer.log")
        Execute("UPDATE tbl_ServiceState SET DalvaRia = NULL WHERE RecID = 1")

        RunOneTick()

        Dim callID As Object = Scalar("SELECT CallID FROM tbl_Calls WHERE Subject = @p0", subject)
        RemoveRecordAfter(callID)
        Assert.NotNull(callID)
        Assert.Equal(1, CInt(Scalar("SELECT QueueID FROM tbl_Calls WHERE CallID = @p0", callID)))
        Assert.Equal("user1@example.local", CStr(Scalar("SELECT Email FROM tbl_Calls WHERE CallID = @p0", callID)))
        Assert.Equal("printer.log", CStr(Scalar("SELECT Filename FROM tbl_CallAuditAttach WHERE CallID = @p0", callID)))
        ' the open confirmation is queued for obnoTia
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAudit WHERE CallID = @p0 AND ActionID = 21 AND SendMail = 1", callID)))
        Assert.Null(FindMail("helpdesk", subject, 0))
        Assert.True(CDate(Scalar("SELECT DalvaRia FROM tbl_ServiceState WHERE RecID = 1")) > Now.AddMinutes(-5))
    End Sub

    <Fact>
    Public Sub ReplyWithCallTagUpdatesAndReopensTheClosedCall()
        Dim tools As New SystemTools With {.ConnectionString = ConnectionString}
        Dim c As New CallDetails With {.ConnectionString = ConnectionString}
        c.CallID = tools.Get_NewCall(False)
        RemoveRecordAfter(c.CallID)
        c.SiteID = 1
        c.QueueID = 1
        c.CallStatusID = 3
        c.PriorityID = 3
        c.Problem = "Closed call"
        c.Email = "user1@example.local"
        c.DateEntered = Now
        c.DueDate = Now.AddDays(1)
        Assert.True(c.SetCallDetails())

        Dim subject As String = "RE: [CALL:" & c.CallID & "] Closed call " & Guid.NewGuid().ToString("N")
        MailToHelpdesk(subject, "It is broken again.")

        RunOneTick()

        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAudit WHERE CallID = @p0 AND ActionID = 19", c.CallID)))
        Assert.Equal(7, CInt(Scalar("SELECT CallStatusID FROM tbl_Calls WHERE CallID = @p0", c.CallID)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE Subject = @p0", subject)))
    End Sub

    <Fact>
    Public Sub ReplyWithProblemTagUpdatesTheProblem()
        Dim p As New ProblemDetails With {.ConnectionString = ConnectionString}
        p.ProblemID = New SystemTools With {.ConnectionString = ConnectionString}.Get_NewCall(False)
        RemoveRecordAfter(p.ProblemID)
        p.SiteID = 1
        p.QueueID = 1
        p.ProblemStatusID = 2
        p.PriorityID = 3
        p.Problem = "Recurring jams"
        p.Email = "user1@example.local"
        p.DateEntered = Now
        p.DueDate = Now.AddDays(1)
        Assert.True(p.SetProblemDetails())

        MailToHelpdesk("RE: [PRB:" & p.ProblemID & "] Recurring jams " & Guid.NewGuid().ToString("N"), "Seen again today.")

        RunOneTick()

        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_ProblemAudit WHERE ProblemID = @p0 AND ActionID = 132", p.ProblemID)))
    End Sub

    <Fact>
    Public Sub CallXmlInTheBodyLogsTheCallItDescribes()
        Dim subject As String = "Form request " & Guid.NewGuid().ToString("N")
        MailToHelpdesk("Web form", "{LogCall}{CallData}{Subject}" & subject & "{/Subject}{Description}New starter needs a laptop{/Description}{QueueID}1{/QueueID}{PriorityID}2{/PriorityID}{/CallData}{/LogCall}")

        RunOneTick()

        Dim callID As Object = Scalar("SELECT CallID FROM tbl_Calls WHERE Subject = @p0", subject)
        RemoveRecordAfter(callID)
        Assert.NotNull(callID)
        ' queue 1 starts calls at priority 3; the XML sets 2
        Assert.Equal(2, CInt(Scalar("SELECT PriorityID FROM tbl_Calls WHERE CallID = @p0", callID)))
        Assert.Equal("New starter needs a laptop", CStr(Scalar("SELECT Description FROM tbl_Calls WHERE CallID = @p0", callID)))
    End Sub

    <Fact>
    Public Sub TagRoutingRuleLogsTheCallFromItsTemplateWithATask()
        If CInt(Scalar("SELECT COUNT(*) FROM tbl_ActionTemplates WHERE TemplateID = 90")) = 0 Then
            Execute("INSERT INTO tbl_ActionTemplates (TemplateID, TemplateName, ActionTitle, ActionDescription, ActionTypeID, ActionStatusID, PercentComplete) VALUES (90, 'Laptop', 'Prepare laptop', 'Prepare [TASK_TAG_DETAILS]', 1, 2, 0)")
            Execute("INSERT INTO tbl_TagRoutingRules (TagRoutingName, TagRoutingStatus, TagRoutingOrder, OpenConfirmation, TagRoutingData) VALUES ('New starter', 1, 1, 0, @p0)",
                    "<TagRoute><CallTag><Tag>#NEWSTARTER#</Tag><CallTemplate>4</CallTemplate></CallTag><TaskTags><Task id=""1""><TagStart>{laptop}</TagStart><TagEnd>{/laptop}</TagEnd><TaskTemplate>90</TaskTemplate><TaskDueDate relativeto=""3"" relativetime=""3600"" /></Task></TaskTags></TagRoute>")
            RemoveAfter("DELETE FROM tbl_TagRoutingRules WHERE TagRoutingName = @p0; DELETE FROM tbl_ActionTemplates WHERE TemplateID = 90", "New starter")
        End If
        Dim laptop As String = "laptop " & Guid.NewGuid().ToString("N")
        MailToHelpdesk("New starter", "#NEWSTARTER# {laptop}" & laptop & "{/laptop}")

        RunOneTick()

        Dim callID As Object = Scalar("SELECT RecordID FROM tbl_Actions WHERE ActionDescription = @p0", "Prepare " & laptop)
        RemoveRecordAfter(callID)
        Assert.NotNull(callID)
        ' the call takes template 4's priority (1; queue 1 would give 3) and keeps the mail's subject
        Assert.Equal(1, CInt(Scalar("SELECT PriorityID FROM tbl_Calls WHERE CallID = @p0", callID)))
        Assert.Equal("New starter", CStr(Scalar("SELECT Subject FROM tbl_Calls WHERE CallID = @p0", callID)))
    End Sub

    ' the three routing rule types that the rules below use
    Private Sub EnsureRoutingRuleTypes()
        For ruleType As Integer = 1 To 3
            If CInt(Scalar("SELECT COUNT(*) FROM tbl_RoutingRuleTypes WHERE RuleTypeID = @p0", ruleType)) = 0 Then
                Execute("INSERT INTO tbl_RoutingRuleTypes (RuleTypeID, Status) VALUES (@p0, 1)", ruleType)
                RemoveAfter("DELETE FROM tbl_RoutingRuleTypes WHERE RuleTypeID = @p0", ruleType)
            End If
        Next
    End Sub

    <Fact>
    Public Sub CustomRoutingRuleOnTheSubjectSetsTheCallsRoute()
        EnsureRoutingRuleTypes()
        If CInt(Scalar("SELECT COUNT(*) FROM tbl_RoutingRules WHERE RuleID = 90")) = 0 Then
            Execute("INSERT INTO tbl_RoutingRules (RuleID, RuleName, TemplateID, QueueID, PriorityID, CallTypeID, OpenConfirmation, Status, RuleOrder) VALUES (90, 'Printers', 0, 1, 1, 2, 0, 1, 1)")
            Execute("INSERT INTO tbl_RoutingRuleTypeData (RuleID, RuleTypeID, RuleData) VALUES (90, 3, '*PRINTROUTE*')")
            RemoveAfter("DELETE FROM tbl_RoutingRuleTypeData WHERE RuleID = 90; DELETE FROM tbl_RoutingRules WHERE RuleID = 90")
        End If
        Dim subject As String = "PRINTROUTE jam " & Guid.NewGuid().ToString("N")
        MailToHelpdesk(subject, "Jammed again.")

        RunOneTick()

        RemoveRecordAfter(Scalar("SELECT CallID FROM tbl_Calls WHERE Subject = @p0", subject))
        ' the rule's priority (1) instead of queue 1's starting priority (3)
        Assert.Equal(1, CInt(Scalar("SELECT PriorityID FROM tbl_Calls WHERE Subject = @p0", subject)))
        Assert.Equal(2, CInt(Scalar("SELECT CallType FROM tbl_Calls WHERE Subject = @p0", subject)))
    End Sub

    <Fact>
    Public Sub EmbeddedImageBecomesACallAttachment()
        Dim subject As String = "Screenshot " & Guid.NewGuid().ToString("N")
        MailToHelpdesk(subject, "See the screenshot", htmlBody:="<p>Error shown:</p><img src=""cid:dot"">")

        RunOneTick()

        Dim callID As Object = Scalar("SELECT CallID FROM tbl_Calls WHERE Subject = @p0", subject)
        RemoveRecordAfter(callID)
        Assert.NotNull(callID)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAuditAttach WHERE CallID = @p0 AND FileSize = 70", callID)))
        Assert.Contains("getstream.aspx?", CStr(Scalar("SELECT Description FROM tbl_Calls WHERE CallID = @p0", callID)))
    End Sub

    <Fact>
    Public Sub ElevenEmbeddedImagesKeepTheirOwnLinksAndBytes()
        Dim subject As String = "Screenshots " & Guid.NewGuid().ToString("N")
        MailToHelpdesk(subject, "See the screenshots", htmlBody:="<img src=""cid:dot"">" & String.Concat(Enumerable.Range(2, 10).Select(Function(i) "<img src=""cid:img" & i & """>")), images:=11)

        RunOneTick()

        Dim callID As Object = Scalar("SELECT CallID FROM tbl_Calls WHERE Subject = @p0", subject)
        RemoveRecordAfter(callID)
        ' image 1's link leaves those of images 10 and 11 whole; each stored file is just its 70 bytes
        Assert.Contains("&seqnum=10&", CStr(Scalar("SELECT Description FROM tbl_Calls WHERE CallID = @p0", callID)))
        Assert.Contains("&seqnum=11&", CStr(Scalar("SELECT Description FROM tbl_Calls WHERE CallID = @p0", callID)))
        Assert.Equal(11, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAuditAttach WHERE CallID = @p0 AND DATALENGTH(FileObject) = 70", callID)))
    End Sub

    <Fact>
    Public Sub TagRoutingRuleWithoutATagLeavesOrdinaryMailToTheQueue()
        Execute("INSERT INTO tbl_TagRoutingRules (TagRoutingName, TagRoutingStatus, TagRoutingOrder, OpenConfirmation, TagRoutingData) VALUES ('No tag', 1, 1, 0, '<TagRoute><CallTag><CallTemplate>4</CallTemplate></CallTag></TagRoute>')")
        RemoveAfter("DELETE FROM tbl_TagRoutingRules WHERE TagRoutingName = 'No tag'")
        Dim subject As String = "Monitor flickers " & Guid.NewGuid().ToString("N")
        MailToHelpdesk(subject, "The monitor flickers.")

        RunOneTick()

        RemoveRecordAfter(Scalar("SELECT CallID FROM tbl_Calls WHERE Subject = @p0", subject))
        ' queue 1's starting priority (3), not template 4's (1)
        Assert.Equal(3, CInt(Scalar("SELECT PriorityID FROM tbl_Calls WHERE Subject = @p0", subject)))
    End Sub

    <Fact>
    Public Sub RoutingRulesWithTheSameOrderAreJudgedOnAllTheirConditions()
        EnsureRoutingRuleTypes()
        ' rule 91 wants the helpdesk address and a subject word the mail lacks; rule 92 another sender
        Execute("INSERT INTO tbl_RoutingRules (RuleID, RuleName, TemplateID, QueueID, PriorityID, CallTypeID, OpenConfirmation, Status, RuleOrder) VALUES (91, 'Both', 0, 1, 1, 2, 0, 1, 1), (92, 'Other', 0, 1, 1, 2, 0, 1, 1)")
        Execute("INSERT INTO tbl_RoutingRuleTypeData (RuleID, RuleTypeID, RuleData) VALUES (91, 1, 'helpdesk@example.local'), (91, 3, '*NOSUCHWORD*'), (92, 2, 'nobody@example.local')")
        RemoveAfter("DELETE FROM tbl_RoutingRuleTypeData WHERE RuleID IN (91, 92); DELETE FROM tbl_RoutingRules WHERE RuleID IN (91, 92)")
        Dim subject As String = "Keyboard sticks " & Guid.NewGuid().ToString("N")
        MailToHelpdesk(subject, "The keyboard sticks.")

        RunOneTick()

        RemoveRecordAfter(Scalar("SELECT CallID FROM tbl_Calls WHERE Subject = @p0", subject))
        ' no rule applies: queue 1's starting priority (3), not the rules' (1)
        Assert.Equal(3, CInt(Scalar("SELECT PriorityID FROM tbl_Calls WHERE Subject = @p0", subject)))
    End Sub

    <Fact>
    Public Sub RepliesWithTaskOrChangeRequestTagUpdateThoseRecords()
        Dim tools As New SystemTools With {.ConnectionString = ConnectionString}
        Dim taskID As Integer = tools.Get_NewTask(False)
        RemoveAfter("DELETE FROM tbl_ActionAudit WHERE TaskID = @p0; DELETE FROM tbl_Actions WHERE TaskID = @p0", taskID)
        Execute("INSERT INTO tbl_Actions (TaskID, SiteID, RecordID, RecordTypeID, ActionStatusID, ActionTitle, DateEntered) VALUES (@p0, 1, 0, 1, 2, 'Replace toner', @p1)", taskID, Now)
        Dim rfcID As Integer = tools.Get_NewCall(False)
        RemoveRecordAfter(rfcID)
        Execute("INSERT INTO tbl_ChangeRequests (ChangeRequestID, SiteID, QueueID, Subject, ChangeRequestStatusID, ApprovalStatusID) VALUES (@p0, 1, 1, 'New printer', 2, 1)", rfcID)

        MailToHelpdesk("RE: [TASK:" & taskID & "] Replace toner " & Guid.NewGuid().ToString("N"), "Toner is on its way.")
        MailToHelpdesk("RE: [RFC:" & rfcID & "] New printer " & Guid.NewGuid().ToString("N"), "Approved by finance.")

        RunOneTick()

        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_ActionAudit WHERE TaskID = @p0 AND ActionID = 76", taskID)))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_ChangeRequestAudit WHERE ChangeRequestID = @p0 AND ActionID = 241", rfcID)))
    End Sub

    <Fact>
    Public Sub CopyingATasksAttachmentsTakesOnlyItsOwnCallsFiles()
        ' another call holds a file under the same action count (as one copied in under the temporary-attachment counter)
        Dim tools As New SystemTools With {.ConnectionString = ConnectionString}
        Dim callID As Integer = tools.Get_NewCall(False), otherCallID As Integer = tools.Get_NewCall(False)
        RemoveRecordAfter(callID)
        RemoveRecordAfter(otherCallID)
        Dim actionCount As Integer = tools.Get_NewActionCount(False), targetActionCount As Integer = tools.Get_NewActionCount(False)
        Execute("INSERT INTO tbl_CallAuditAttach (CallID, ActionCount, SeqNum, FileName, FileSize, FileObject, SiteID) VALUES (@p0, @p2, 1, 'a.txt', 1, 0x41, 1), (@p1, @p2, 1, 'b.txt', 1, 0x42, 1)", callID, otherCallID, actionCount)

        Assert.Equal(1, Service.Value.CopyActionAttachments(callID, actionCount, targetActionCount, Guid.NewGuid().ToString()))

        Assert.Equal("a.txt", CStr(Scalar("SELECT FileName FROM tbl_CallAuditAttach WHERE CallID = @p0 AND ActionCount = @p1", callID, targetActionCount)))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAuditAttach WHERE CallID = @p0 AND ActionCount = @p1", callID, targetActionCount)))
    End Sub

    <Fact>
    Public Sub UndeliverableReportWithoutCallTagIsDeletedUnlogged()
        Dim subject As String = "Undeliverable: Newsletter " & Guid.NewGuid().ToString("N")
        MailToHelpdesk(subject, "Delivery has failed to these recipients.")

        RunOneTick()

        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE Subject = @p0", subject)))
        Assert.Null(FindMail("helpdesk", subject, 0))
    End Sub

End Class
