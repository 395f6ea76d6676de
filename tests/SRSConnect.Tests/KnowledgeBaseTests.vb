Imports System.Text.RegularExpressions

' Issue 8: the knowledge base (007) inside the portal and the portal's web services, as the pages' scripts call them.
Public Class KnowledgeBaseTests

    <Fact>
    Public Sub ArticleIsShownVotedOnAndItsAttachmentDownloaded()
        Dim browser As New Portal()
        browser.Open("kbview.aspx?kbaid=1")
        Assert.Contains("KB-0001", browser.Page)
        Assert.Contains("password-reset.txt", browser.Page)
        Dim before = CInt(Portal.Scalar("SELECT COALESCE(SUM(ArticleYes), 0) FROM tbl_kblog WHERE ArticleID = 1"))
        browser.Post(New Dictionary(Of String, String) From {{"vote", "rbRadio1"}})
        Assert.Contains("Thank you for your feedback.", browser.Page)
        Assert.Equal(before + 1, CInt(Portal.Scalar("SELECT SUM(ArticleYes) FROM tbl_kblog WHERE ArticleID = 1")))

        browser.Open("kbgetattachment.aspx?articleid=1&seqnum=1&siteid=1")
        Assert.StartsWith("Password reset steps", browser.Page)
    End Sub

    <Fact>
    Public Sub SearchFindsTheArticle()
        Dim browser As New Portal()
        browser.Open("kbsearch.aspx")
        browser.Post(New Dictionary(Of String, String) From {{"kb1$txtSearchFor", "password"}}, "kb1$btnSearch")
        Assert.Contains("kbview.aspx?kbaid=1", browser.Page)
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
    End Sub
End Class
