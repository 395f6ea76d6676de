Imports System.Text.RegularExpressions

' Issue 7: a contact's requests, the reading pane and logging a call from the e-mail form.
Public Class RequestTests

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
        browser.Post(New Dictionary(Of String, String) From {{"txtHTMLDocument", "<p>My screen is blank.</p>"}})
        Assert.EndsWith("close.aspx", browser.Url.AbsolutePath)
        Assert.True(CInt(Portal.Scalar("SELECT COALESCE(MAX(CallID), 0) FROM tbl_Calls WHERE Email = @p0", Portal.User)) > lastCall)
    End Sub
    <Fact>
    Public Sub AgentSeesMyCallsAndUpdatesACall()
        Dim browser As New Portal()
        browser.SignIn("agent@example.local", "agent")
        browser.Open("portalmain.aspx?pagemode=12")
        Dim callID = Regex.Match(browser.Page, "callauditdetails.aspx\?callid=(\d+)").Groups(1).Value
        Assert.NotEqual("", callID)
        browser.Open("callauditdetails.aspx?callid=" & callID)
        Assert.Contains("Audit Details", browser.Page)

        Dim subject = "Updated " & Guid.NewGuid().ToString("N").Substring(0, 6)
        browser.Open("call_manage.aspx?callid=" & callID)
        browser.Post(New Dictionary(Of String, String) From {{"hdnSave", "1"}, {"txtSubject", subject}})
        Assert.Equal(subject, Portal.Scalar("SELECT Subject FROM tbl_Calls WHERE CallID = @p0", CInt(callID)))
    End Sub
End Class
