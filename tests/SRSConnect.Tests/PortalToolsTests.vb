Imports System.Text.RegularExpressions

' Issue 8: the captcha example (013), the editor with 001's menu and the date pickers.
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

        browser.Open("getMyDoc.aspx?documentid=1")
        Assert.Contains("Office opening hours", browser.Page)
    End Sub
End Class
