Imports System.Text.RegularExpressions

' The knowledge base (007) inside the portal and the portal's web services, as the pages' scripts call them.
Public Class KnowledgeBaseTests

    <Fact>
    Public Sub ArticleIsShownVotedOnAndItsAttachmentDownloaded()
        Dim browser As New Portal()
        browser.Open("kbview.aspx?kbaid=1")
        Assert.Contains("KB-0001", browser.Page)
        Assert.Contains("password-reset.txt", browser.Page)
        Dim before = CInt(Portal.Scalar("SELECT COALESCE(SUM(ArticleYes), 0) FROM tbl_kblog WHERE ArticleID = 1"))
        Dim votes = Portal.Keep("tbl_kblog", "ArticleID = @p0", 1)
        Try
            browser.Post(New Dictionary(Of String, String) From {{"vote", "rbRadio1"}})
            Assert.Contains("Thank you for your feedback.", browser.Page)
            Assert.Equal(before + 1, CInt(Portal.Scalar("SELECT SUM(ArticleYes) FROM tbl_kblog WHERE ArticleID = 1")))
        Finally
            votes()
        End Try

        browser.Open("kbgetattachment.aspx?articleid=1&seqnum=1&siteid=1")
        Assert.StartsWith("Password reset steps", browser.Page)
        ' the file type found by its extension
        Assert.Equal("text/plain", browser.ContentType)
    End Sub

    <Fact>
    Public Sub SearchFindsTheArticle()
        Dim browser As New Portal()
        browser.Open("kbsearch.aspx")
        browser.Post(New Dictionary(Of String, String) From {{"kb1$txtSearchFor", "password"}}, "kb1$btnSearch")
        Assert.Contains("kbview.aspx?kbaid=1", browser.Page)
    End Sub

    <Fact>
    Public Sub AnyWordSearchIgnoresExtraSpaces()
        Dim browser As New Portal()
        Dim found = Function(words As String)
                        browser.Open("kbsearch.aspx")
                        browser.Post(New Dictionary(Of String, String) From {{"kb1$txtSearchFor", words}, {"kb1$lstUsing", "1"}}, "kb1$btnSearch")
                        Return String.Join(" ", Regex.Matches(browser.Page, "kbview\.aspx\?kbaid=\d+").Cast(Of Match)().Select(Function(m) m.Value).Distinct())
                    End Function
        Dim once = found("password reset")
        Assert.Contains("kbaid=1", once)
        Assert.Equal(once, found("password  reset "))
    End Sub

    <Fact>
    Public Sub WebServicesAnswerThePagesScripts()
        Dim browser As New Portal()
        browser.SignIn()
        Assert.Contains("<isLogin>True</isLogin>", browser.Post("SystemServiceTools.asmx/IsLogin", New Dictionary(Of String, String)))
        Assert.Contains("<ShortDateFormat>dd/MM/yyyy</ShortDateFormat>", browser.Post("SystemServiceTools.asmx/GetCultureDetails", New Dictionary(Of String, String) From {{"CultureName", "en-GB"}, {"TimezoneName", "UTC"}}))
        Assert.Contains("<value>1</value>", browser.Post("SystemServiceTools.asmx/PriorityList", New Dictionary(Of String, String) From {{"intQueueID", "1"}}))
        Assert.Contains("<TemplateName>", browser.Post("SystemServiceTools.asmx/UpdateTemplate", New Dictionary(Of String, String) From {{"intTemplateID", "1"}, {"intRecordID", "0"}, {"intRecordTypeID", "1"}, {"strUpdateGUID", "x"}}))
        Assert.Contains("User One", browser.Post("type-ahead-contacts.asmx/GetContacts", New Dictionary(Of String, String) From {{"strFilter", "Us"}, {"intMode", "0"}}))
        Dim details = browser.Post("type-ahead-contacts.asmx/GetContactDetails", New Dictionary(Of String, String) From {{"strContactID", "6F9619FF-8B86-D011-B42D-00C04FC964FF"}, {"strCompanyID", ""}})
        Assert.Contains("<EmailAddress1>user1@example.local</EmailAddress1>", details)
        ' that contact alone, by the CRM module setting
        Assert.Single(Regex.Matches(details, "<EmailAddress1>"))
        Assert.Contains("<StateName>England</StateName>", browser.Post("SystemServiceTools.asmx/GetStatesByCountry", New Dictionary(Of String, String) From {{"CountryID", "1"}}))
        Assert.Contains("<text>Service Desk</text>", browser.Post("SystemServiceTools.asmx/Assignment", New Dictionary(Of String, String) From {{"intAssignmentLevel", "1"}, {"intParent1ID", "0"}, {"intParent2ID", "0"}}))
        Assert.Contains("<text>Hardware</text>", browser.Post("SystemServiceTools.asmx/Keys", New Dictionary(Of String, String) From {{"intKeyLevel", "1"}, {"intParent1ID", "0"}, {"intParent2ID", "0"}, {"intQueueID", "1"}}))
        ' queue 1 works 9:00 to 17:00 (UTC)
        Assert.Contains("<duedate>12/15/2026 5:00:00 PM</duedate>", browser.Post("SystemServiceTools.asmx/Priority", New Dictionary(Of String, String) From {{"intReqPriority", "3"}, {"intQueueID", "1"}, {"intKey1", "0"}, {"intKey2", "0"}, {"intKey3", "0"}, {"strCallLogDate", "2026-12-15 09:00"}}))
        ' the article filed under queue 1's key set 2/3/3
        Assert.Contains("<ArticleNum>KB-0001</ArticleNum>", browser.Post("SystemServiceTools.asmx/GetKBArticlesByQueueKeySetAsXML", New Dictionary(Of String, String) From {{"QueueID", "1"}, {"Key1", "2"}, {"Key2", "3"}, {"Key3", "3"}, {"MaxRecords", "5"}, {"Weighting", "1"}}))
        Assert.Contains("\""ArticleNum\"": \""KB-0001\""", browser.PostJson("SystemServiceTools.asmx/GetKBArticlesByQueueKeySetAsString", "{""QueueID"": 1, ""Key1"": 2, ""Key2"": 3, ""Key3"": 3, ""MaxRecords"": 5, ""Weighting"": 0}"))
    End Sub
End Class
