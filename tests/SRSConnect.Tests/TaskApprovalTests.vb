Imports System.Text.RegularExpressions

' A contact's tasks and approvals, from the portal's lists (seeded task and approval for user1).
Public Class TaskApprovalTests
    Inherits RestoringTests

    <Fact>
    Public Sub TaskIsUpdatedFromMyTasks()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("portalmain.aspx?pagemode=4")
        Dim taskID = Regex.Match(browser.Page, "Taskupdate.aspx\?taskid=(\d+)").Groups(1).Value
        Assert.NotEqual("", taskID)
        undo.Add(Portal.KeepRecord("TaskID", CInt(taskID), "tbl_ActionAudit", "tbl_Actions", "tbl_ActionEscalations"))
        browser.Open("Taskupdate.aspx?taskid=" & taskID)
        browser.Post(New Dictionary(Of String, String) From {{"lstStatus", "3"}, {"lstPercentComplete", "50"}, {"txtNotes", "Checked"}}, "btnOK")
        Assert.Equal(50, CInt(Portal.Scalar("SELECT PercentComplete FROM tbl_Actions WHERE TaskID = @p0", CInt(taskID))))
        Assert.Equal(3, CInt(Portal.Scalar("SELECT ActionStatusID FROM tbl_Actions WHERE TaskID = @p0", CInt(taskID))))
    End Sub

    <Fact>
    Public Sub ApprovalIsReadAndDecided()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("portalmain.aspx?pagemode=5")
        ' the seeded change request (other suites add their own)
        Dim seeded = Portal.Scalar("SELECT MIN(ChangeRequestID) FROM tbl_ChangeRequests WHERE Subject = 'Upgrade the office printers'").ToString()
        Dim link = Regex.Match(browser.Page, "ApprovalReadingPane.aspx\?changerequestid=(" & seeded & ")&amp;approvallogid=(\d+)")
        Assert.True(link.Success)
        undo.Add(Portal.KeepRecord("ChangeRequestID", CInt(seeded), "tbl_ChangeRequestAudit", "tbl_ChangeRequests"))
        undo.Add(Portal.Keep("tbl_ChangeRequestApprovalLog", "ApprovalLogID = @p0", CInt(link.Groups(2).Value)))
        Dim query = "?changerequestid=" & link.Groups(1).Value & "&approvallogid=" & link.Groups(2).Value
        browser.Open("ApprovalReadingPane.aspx" & query)
        Assert.Contains("One approver from the change board", browser.Page)
        ' the pane's link to the decision form, which has a send button
        Dim update = Net.WebUtility.HtmlDecode(Regex.Match(browser.Page, "href='(ApprovalUpdate\.aspx[^']*)'").Groups(1).Value)
        Assert.Equal("ApprovalUpdate.aspx" & query, update)

        Dim logID = CInt(link.Groups(2).Value)
        Dim decide = Function(status As String)
                         browser.Open(update)
                         Assert.Contains("<div id=""divButtonSend""><input type=""submit"" value=""Send"" /></div>", browser.Page)
                         browser.Post(New Dictionary(Of String, String) From {{"lstApprovalStatus", status}})
                         Return CInt(Portal.Scalar("SELECT ApprovalStatusID FROM tbl_ChangeRequestApprovalLog WHERE ApprovalLogID = @p0", logID))
                     End Function
        Try
            Assert.Equal(3, decide("3"))
            ' a decided approval takes no further decision
            Assert.Equal(3, decide("1"))
            Portal.Scalar("UPDATE tbl_ChangeRequestApprovalLog SET ApprovalStatusID = 2 WHERE ApprovalLogID = @p0", logID)
            Assert.Equal(1, decide("1"))
        Finally
            ' back to awaiting approval, as seeded
            Portal.Scalar("UPDATE tbl_ChangeRequestApprovalLog SET ApprovalStatusID = 2 WHERE ApprovalLogID = @p0", logID)
        End Try
    End Sub

    <Fact>
    Public Sub MyApprovalsPagesForwardAndBack()
        ' three pages of approvals awaiting the contact
        Dim seeded = Portal.Scalar("SELECT MIN(ChangeRequestID) FROM tbl_ChangeRequests WHERE Subject = 'Upgrade the office printers'")
        Dim email = Portal.Scalar("SELECT MIN(Email) FROM tbl_ChangeRequestApprovalLog WHERE ChangeRequestID = @p0", seeded)
        Dim pageSize = CInt(Portal.Scalar("SELECT Value1 FROM tbl_PortalSettings WHERE Name = 'pagesize'"))
        Dim marker = "Pager " & Guid.NewGuid().ToString("N").Substring(0, 6)
        For i = 1 To pageSize * 2 + 1
            Portal.Scalar("INSERT INTO tbl_ChangeRequestApprovalLog (ApprovalStatusID, ChangeRequestID, Email, DateEntered, LastUpdated, FirstName) VALUES (2, @p0, @p1, GETDATE(), GETDATE(), @p2)", seeded, email, marker)
        Next
        Try
            Dim browser As New Portal()
            browser.SignIn()
            browser.Open("portalmain.aspx?pagemode=5")
            browser.Post(New Dictionary(Of String, String), "MyApprovals1$btnForward")
            browser.Post(New Dictionary(Of String, String), "MyApprovals1$btnForward")
            Assert.Contains("MyApprovals1_lblPageNum"">3<", browser.Page)
            browser.Post(New Dictionary(Of String, String), "MyApprovals1$btnBack")
            Assert.Contains("MyApprovals1_lblPageNum"">2<", browser.Page)
        Finally
            Portal.Scalar("DELETE FROM tbl_ChangeRequestApprovalLog WHERE FirstName = @p0", marker)
        End Try
    End Sub
End Class
