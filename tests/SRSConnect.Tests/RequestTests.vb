Imports System.Text.RegularExpressions

' A contact's requests, the reading pane, the e-mail form and attachments.
Public Class RequestTests
    Inherits RestoringTests

    <Fact>
    Public Sub MyRequestsListsOpensAndGuardsTheContactsCalls()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("portalmain.aspx?pagemode=3")
        Assert.Contains("MyRequests1_lblPageNum"">1<", browser.Page)
        Dim ownCall = Regex.Match(browser.Page, "CallReadingPane.aspx\?callid=(\d+)").Groups(1).Value
        Assert.NotEqual("", ownCall)

        browser.Post(New Dictionary(Of String, String) From {{"__EVENTTARGET", "MyRequests1$lstStatus"}, {"MyRequests1$lstStatus", "3"}})
        For Each listed As Match In Regex.Matches(browser.Page, "CallReadingPane.aspx\?callid=(\d+)")
            Assert.Equal(3, CInt(Portal.Scalar("SELECT CallStatusID FROM tbl_Calls WHERE CallID = @p0", CInt(listed.Groups(1).Value))))
        Next

        browser.Open("CallReadingPane.aspx?callid=" & ownCall)
        Assert.Contains("[ Call # " & ownCall & " ]", browser.Page)
        ' the call's own subject and status
        Assert.Contains("<h3>" & Web.HttpUtility.HtmlEncode(Portal.Scalar("SELECT Subject FROM tbl_Calls WHERE CallID = @p0", CInt(ownCall))) & "</h3>", browser.Page)
        Assert.Contains("<div>" & CStr(Portal.Scalar("SELECT CallStatusTitle FROM tbl_CallStatus INNER JOIN tbl_Calls ON tbl_Calls.CallStatusID = tbl_CallStatus.CallStatusID WHERE CallID = @p0", CInt(ownCall))) & " / ", browser.Page)

        ' another contact's call (or, without one, a call number nobody holds) is refused
        Dim otherCall = Portal.Scalar("SELECT COALESCE(MAX(CallID), 999999) FROM tbl_Calls WHERE Email <> @p0 OR Email IS NULL", Portal.User)
        browser.Open("CallReadingPane.aspx?callid=" & otherCall.ToString())
        Assert.Contains("You do not have access", browser.Page)
    End Sub

    <Fact>
    Public Sub ServiceCatalogueLogsANewCallThroughTheEmailForm()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("portalmain.aspx?pagemode=2")
        Dim link = Net.WebUtility.HtmlDecode(Regex.Match(browser.Page, "href='(sendemail.aspx\?templateid=\d+&amp;calltemplateid=\d+)'").Groups(1).Value)
        Assert.NotEqual("", link)
        Dim lastCall = CInt(Portal.Scalar("SELECT COALESCE(MAX(CallID), 0) FROM tbl_Calls WHERE Email = @p0", Portal.User))

        browser.Open(link)
        Dim subject = "Blank screen " & Guid.NewGuid().ToString("N").Substring(0, 6)
        browser.Post(New Dictionary(Of String, String) From {{"txtSubject", subject}, {"txtHTMLDocument", "<p>My screen is blank.</p>"}})
        Assert.EndsWith("close.aspx", browser.Url.AbsolutePath)
        Dim newCall = CInt(Portal.Scalar("SELECT COALESCE(MAX(CallID), 0) FROM tbl_Calls WHERE Email = @p0", Portal.User))
        Assert.True(newCall > lastCall)
        undo.Add(Sub() Portal.DeleteCall(newCall))
        ' the catalogue's call template keeps the subject and text the user wrote
        Assert.Equal(subject, Portal.Scalar("SELECT Subject FROM tbl_Calls WHERE CallID = @p0", newCall))
        Assert.Contains("My screen is blank.", CStr(Portal.Scalar("SELECT Description FROM tbl_Calls WHERE CallID = @p0", newCall)))
    End Sub
    <Fact>
    Public Sub AgentSeesMyCallsAndUpdatesACall()
        Dim browser As New Portal()
        browser.SignIn("agent@example.local", "agent")
        browser.Open("portalmain.aspx?pagemode=12")
        Dim callID = Regex.Match(browser.Page, "callauditdetails.aspx\?callid=(\d+)").Groups(1).Value
        Assert.NotEqual("", callID)
        undo.Add(Portal.KeepRecord("CallID", CInt(callID), "tbl_CallAudit", "tbl_Calls", "tbl_CallEscalations"))
        browser.Open("callauditdetails.aspx?callid=" & callID)
        Assert.Contains("Audit Details", browser.Page)

        Dim subject = "Updated " & Guid.NewGuid().ToString("N").Substring(0, 6)
        browser.Open("call_manage.aspx?callid=" & callID)
        browser.Post(New Dictionary(Of String, String) From {{"hdnSave", "1"}, {"txtSubject", subject}})
        Assert.Equal(subject, Portal.Scalar("SELECT Subject FROM tbl_Calls WHERE CallID = @p0", CInt(callID)))

        ' a call locked by another user opens the notice that names that user, not the form
        Dim locked = Portal.Scalar("SELECT CallLocked FROM tbl_Calls WHERE CallID = @p0", CInt(callID))
        Dim locker = CInt(Portal.Scalar("SELECT MIN(UserID) FROM tbl_Users WHERE Email <> 'agent@example.local'"))
        Portal.Scalar("UPDATE tbl_Calls SET CallLocked = @p0 WHERE CallID = @p1", locker, CInt(callID))
        Try
            browser.Open("call_manage.aspx?callid=" & callID)
            Assert.EndsWith("locked-record.aspx", browser.Url.AbsolutePath)
            Assert.Contains("This record is locked by " & CStr(Portal.Scalar("SELECT FirstName FROM tbl_Users WHERE UserID = @p0", locker)), browser.Page)
        Finally
            Portal.Scalar("UPDATE tbl_Calls SET CallLocked = @p0 WHERE CallID = @p1", locked, CInt(callID))
        End Try
    End Sub

    <Fact>
    Public Sub SavedCallKeepsItsQueueAndAssignee()
        ' a call assigned to another user than the agent who manages it
        Dim callID = CInt(Portal.Scalar("SELECT MIN(c.CallID) FROM tbl_Calls c INNER JOIN tbl_QueueGroupUsers g ON c.QueueID = g.QueueID AND c.GroupID = g.GroupID INNER JOIN tbl_Users u ON u.UserID = g.UserID WHERE u.Email <> 'agent@example.local'"))
        Dim assignee = CInt(Portal.Scalar("SELECT MIN(g.UserID) FROM tbl_QueueGroupUsers g INNER JOIN tbl_Calls c ON c.QueueID = g.QueueID AND c.GroupID = g.GroupID INNER JOIN tbl_Users u ON u.UserID = g.UserID WHERE c.CallID = @p0 AND u.Email <> 'agent@example.local'", callID))
        undo.Add(Portal.KeepRecord("CallID", callID, "tbl_CallAudit", "tbl_Calls", "tbl_CallEscalations"))
        Portal.Scalar("UPDATE tbl_Calls SET UserID = @p0 WHERE CallID = @p1", assignee, callID)
        Dim queue = Portal.Scalar("SELECT QueueID FROM tbl_Calls WHERE CallID = @p0", callID)
        Dim browser As New Portal()
        browser.SignIn("agent@example.local", "agent")
        browser.Open("call_manage.aspx?callid=" & callID)
        ' saved as opened, then again from the page the save returns
        browser.Post(New Dictionary(Of String, String) From {{"hdnSave", "1"}})
        browser.Post(New Dictionary(Of String, String) From {{"hdnSave", "1"}})
        Assert.Equal(assignee, CInt(Portal.Scalar("SELECT UserID FROM tbl_Calls WHERE CallID = @p0", callID)))
        Assert.Equal(queue, Portal.Scalar("SELECT QueueID FROM tbl_Calls WHERE CallID = @p0", callID))
    End Sub

    <Fact>
    Public Sub EmailFormRepliesToACallAndUpdatesATask()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("portalmain.aspx?pagemode=3")
        Dim callID = CInt(Regex.Match(browser.Page, "CallReadingPane.aspx\?callid=(\d+)").Groups(1).Value)
        Dim note = "<p>Reply " & Guid.NewGuid().ToString("N") & "</p>"
        undo.Add(Portal.KeepRecord("CallID", callID, "tbl_CallAudit", "tbl_Calls", "tbl_CallEscalations"))
        browser.Open("sendemail.aspx?recordid=" & callID & "&recordtypeid=1")
        browser.Post(New Dictionary(Of String, String) From {{"txtHTMLDocument", note}})
        Assert.EndsWith("close.aspx", browser.Url.AbsolutePath)
        Assert.Equal(callID, CInt(Portal.Scalar("SELECT CallID FROM tbl_CallAudit WHERE ActionID = 19 AND Notes = @p0", note)))

        browser.Open("portalmain.aspx?pagemode=4")
        Dim taskID = CInt(Regex.Match(browser.Page, "Taskupdate.aspx\?taskid=(\d+)").Groups(1).Value)
        undo.Add(Portal.KeepRecord("TaskID", taskID, "tbl_ActionAudit", "tbl_Actions", "tbl_ActionEscalations"))
        browser.Open("sendemail.aspx?recordid=" & taskID & "&recordtypeid=2")
        browser.Post(New Dictionary(Of String, String) From {{"txtHTMLDocument", note}})
        Assert.Equal(taskID, CInt(Portal.Scalar("SELECT TaskID FROM tbl_ActionAudit WHERE ActionID = 76 AND Notes = @p0", note)))
        For Each column In {"RecordID", "RecordTypeID"}
            Assert.Equal(Portal.Scalar("SELECT " & column & " FROM tbl_Actions WHERE TaskID = @p0", taskID), Portal.Scalar("SELECT " & column & " FROM tbl_ActionAudit WHERE ActionID = 76 AND Notes = @p0", note))
        Next
    End Sub

    <Fact>
    Public Sub EmailFormSendsThroughTheMailServerWhenNotLoggingToTheDatabase()
        Dim subject = "Portal mail " & Guid.NewGuid().ToString("N")
        Dim emailToDB = Portal.Scalar("SELECT Value1 FROM tbl_PortalSettings WHERE Name = 'emailtodb'")
        Portal.Scalar("UPDATE tbl_PortalSettings SET Value1 = '0' WHERE Name = 'emailtodb'")
        Try
            Dim browser As New Portal()
            browser.SignIn()
            browser.Open("sendemail.aspx")
            browser.Post(New Dictionary(Of String, String) From {{"txtSubject", subject}, {"txtHTMLDocument", "<p>Please call me back.</p>"}})
            Assert.EndsWith("close.aspx", browser.Url.AbsolutePath)
        Finally
            ' the settings are read again when the next session starts
            Portal.Scalar("UPDATE tbl_PortalSettings SET Value1 = @p0 WHERE Name = 'emailtodb'", emailToDB)
        End Try
        Dim mail = Portal.TakeMail("helpdesk", subject)
        Assert.Single(mail)
        Assert.Contains("From: user1@example.local", mail(0))
    End Sub

    <Fact>
    Public Sub CallAttachmentDownloadsAndAnUpdatesFilesAreListedAndDeleted()
        Dim callID = CInt(Portal.Scalar("SELECT MIN(CallID) FROM tbl_CallAuditAttach WHERE FileName = 'screen.png'"))
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("CallReadingPane.aspx?callid=" & callID)
        browser.Open(Net.WebUtility.HtmlDecode(Regex.Match(browser.Page, "getattachment\.aspx\?[^'""]+").Value))
        Assert.Equal(CType(Portal.Scalar("SELECT FileObject FROM tbl_CallAuditAttach WHERE CallID = @p0 AND FileName = 'screen.png'", callID), Byte()), browser.Bytes)

        ' the files of an update in progress, found by its GUID
        Dim updateGuid = Guid.NewGuid().ToString()
        Portal.Scalar("INSERT INTO tbl_CallAuditAttach (CallID, ActionCount, SeqNum, FileName, FileSize, FileObject, UpdateGUID, SiteID) VALUES (@p0, 0, 1, 'notes.txt', 3, @p1, @p2, 1)", callID, New Byte() {65, 66, 67}, updateGuid)
        browser.Open("attachments.aspx?recordid=" & callID & "&recordtypeid=1&updateguid=" & updateGuid)
        Assert.Contains("<td>notes.txt</td>", browser.Page)
        browser.Post(New Dictionary(Of String, String) From {{"hdnPageMode", "-1"}, {"hdnDelFilename", "notes.txt"}})
        Assert.DoesNotContain("notes.txt", browser.Page)
        Assert.Equal(0, CInt(Portal.Scalar("SELECT COUNT(*) FROM tbl_CallAuditAttach WHERE UpdateGUID = @p0", updateGuid)))
    End Sub

    <Fact>
    Public Sub AttachmentOfACallWithoutSecondRequestorGoesToItsOwnerOnly()
        Dim callID = CInt(Portal.Scalar("SELECT MIN(CallID) FROM tbl_CallAuditAttach WHERE FileName = 'screen.png'"))
        undo.Add(Portal.Keep("tbl_Calls", "CallID = @p0", callID))
        Portal.Scalar("UPDATE tbl_Calls SET ReqEmail = '' WHERE CallID = @p0", callID)
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("CallReadingPane.aspx?callid=" & callID)
        Dim link = Net.WebUtility.HtmlDecode(Regex.Match(browser.Page, "getattachment\.aspx\?[^'""]+").Value)
        ' a visitor who is not signed in gets nothing, the owner the file as what it is
        Dim guest As New Portal()
        guest.Open(link)
        Assert.Empty(guest.Bytes)
        browser.Open(link)
        Assert.Equal("image/png", browser.ContentType)
    End Sub
End Class
