Imports System.Text.RegularExpressions

' Issue 8: the captcha example (013), the editor with 001's menu, the date pickers, the dashboard and the
' contact's documents, assets and forms.
Public Class PortalToolsTests

    <Fact>
    Public Sub CaptchaExampleChecksTheAnswer()
        Dim browser As New Portal("Mozilla/5.0 Chrome/120")
        browser.Open("CaptchaExample.aspx")
        Assert.Contains("data:image/png;base64,", browser.Page)
        browser.Post(New Dictionary(Of String, String) From {{"txtAnswer", "wrong"}}, "btnCheck")
        Assert.Contains("Wrong answer", browser.Page)

        ' the Listen button speaks the current answer in the browser
        browser.Post(New Dictionary(Of String, String) From {{"hdnCaptchaAction", "Listen"}, {"Captcha1$imgListen.x", "1"}, {"Captcha1$imgListen.y", "1"}})
        Dim answer = Regex.Match(browser.Page, "cmdSpeakIt\('([^']*)'\)").Groups(1).Value.Replace(" ", "")
        Assert.NotEqual("", answer)
        browser.Post(New Dictionary(Of String, String) From {{"hdnCaptchaAction", ""}, {"txtAnswer", answer}}, "btnCheck")
        Assert.Contains("Correct.", browser.Page)
    End Sub

    <Fact>
    Public Sub EditorShowsTheMenuWithCustomItems()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("Controls/versaEdit/versaEdit.aspx")
        Assert.Contains("Bold", browser.Page)
        Assert.Contains("Sample 5", browser.Page)
        Assert.Contains("Sample 1 ( Demo )", browser.Page)
        browser.Open("Controls/versaEdit/versaeditcharmap.aspx")
        Assert.Contains("cmdSelectCell(this, 0)", browser.Page)
    End Sub

    <Fact>
    Public Sub DatePickersShowTheGivenDate()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("calendar.aspx?field=txtDue&currdate=25/12/2026%2010:30&calmode=1")
        Assert.Contains("calField = ""txtDue""", browser.Page)
        Assert.Contains("calDay = 25, calMonth = 12, calYear = 2026", browser.Page)
        browser.Open("versafctcalendar.aspx?dfield=txtDue&dmode=1&cdtime=2026-12-25")
        browser.Post(New Dictionary(Of String, String) From {{"__EVENTTARGET", "Calendar1"}, {"__EVENTARGUMENT", "9856"}})
        Assert.Contains("var value = ""26/12/2026", browser.Page)
    End Sub
    <Fact>
    Public Sub DashboardShowsTheBoardsReportAndDocumentsDownload()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("portalmain.aspx?pagemode=10")
        Assert.Contains("Calls by status", browser.Page)
        Assert.Contains("datagridHeader", browser.Page)
        ' the chart image, drawn to the chart folder, and scaled down by the image handler
        Dim chart = Regex.Match(browser.Page, "<img [^>]*src=""[^""]*/Charting/Temp/(ChartPic_[^""]+\.png)""").Groups(1).Value
        Assert.NotEqual("", chart)
        browser.Open("Controls/ReportingDashboard/ChartImgHandler.ashx?filename=" & chart & "&iwidth=100")
        Assert.Equal("image/png", browser.ContentType)
        Assert.Equal(New Byte() {0, 0, 0, 100}, browser.Bytes.Skip(16).Take(4).ToArray())

        browser.Open("getMyDoc.aspx?documentid=1")
        Assert.Contains("Office opening hours", browser.Page)
    End Sub

    <Fact>
    Public Sub MyAssetsListsTheContactsAssets()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("portalmain.aspx?pagemode=9")
        Dim asset = CStr(Portal.Scalar("SELECT MIN(AssetDisplayID) FROM tbl_VersaAssets WHERE BEmail = @p0", Portal.User))
        Assert.Contains("#" & asset & " ", browser.Page)
    End Sub

    <Fact>
    Public Sub MyFormsOpensAFormThatRecordsTheAnswers()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("portalmain.aspx?pagemode=11")
        Dim row = Regex.Match(browser.Page, "cmdRecordDblClick\(this, &#39;(\d+)&#39;, &#39;(\d+)&#39;, &#39;Equipment request&#39;\)")
        Assert.True(row.Success)
        Dim answer = "Keyboard " & Guid.NewGuid().ToString("N")
        browser.Open("Controls/versaForms/viewform.aspx?formid=" & row.Groups(1).Value & "&instanceid=" & row.Groups(2).Value & "&responseid=1")
        Assert.Contains("What do you need?", browser.Page)
        browser.Post(New Dictionary(Of String, String) From {{"txtResponse_Q1", answer}, {"selResponse_Q2", "Monitor"}})
        Assert.Equal(2, CInt(Portal.Scalar("SELECT COUNT(*) FROM tbl_VFCTResponses WHERE FormID = @p0 AND InstanceID = @p1 AND ResponseID = 1 AND Response IN (@p2, 'Monitor')", CInt(row.Groups(1).Value), CInt(row.Groups(2).Value), answer)))
    End Sub
End Class
