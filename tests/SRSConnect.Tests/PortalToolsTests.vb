Imports System.Text.RegularExpressions

' The captcha example (013), the editor with 001's menu, the date pickers, the dashboard and the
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
        browser.Open("versafctcalendar.aspx?dfield=txtDue&dmode=0&cdtime=2026-12-25%2016:05")
        browser.Post(New Dictionary(Of String, String) From {{"__EVENTTARGET", "Calendar1"}, {"__EVENTARGUMENT", "9856"}})
        Assert.Contains("var value = ""26/12/2026 04:05 PM""", browser.Page)
    End Sub
    <Fact>
    Public Sub DashboardShowsTheBoardsReportAndDocumentsDownload()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("portalmain.aspx?pagemode=10")
        Assert.Contains("Calls by status", browser.Page)
        ' the chart's data, the report query's rows (x: status, y: calls), listed in the table above the chart
        Dim table = Regex.Match(browser.Page, "<table id=""[^""]*tblResults_1_0"".*?</table>", RegexOptions.Singleline).Value
        Dim rows = Regex.Matches(table, "<td[^>]*>([^<]+)</td><td[^>]*>(\d+)</td>").Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value, Function(m) CInt(m.Groups(2).Value))
        Const calls As String = "SELECT COUNT(tbl_Calls.CallID) FROM tbl_Calls INNER JOIN tbl_CallStatus ON tbl_CallStatus.CallStatusID = tbl_Calls.CallStatusID"
        Assert.Equal(CInt(Portal.Scalar(calls)), rows.Values.Sum())
        For Each row In rows
            Assert.Equal(CInt(Portal.Scalar(calls & " WHERE tbl_CallStatus.CallStatusTitle = @p0", row.Key)), row.Value)
        Next
        ' the chart image the report asked for (query row 0, the report's heading), scaled down by the image handler
        Dim chart = Regex.Match(browser.Page, "<img [^>]*src=""/SRSConnect/Charting/Temp/(ChartPic_\d{3}_0\.png)"" alt=""Calls by status""").Groups(1).Value
        Assert.NotEqual("", chart)
        browser.Open("Controls/ReportingDashboard/ChartImgHandler.ashx?filename=" & chart & "&iwidth=100")
        Assert.Equal("image/png", browser.ContentType)
        Using image = Drawing.Image.FromStream(New IO.MemoryStream(browser.Bytes))
            Assert.Equal(100, image.Width)
        End Using
        ' its bars: the report's X and Y columns, counted from 1, are the query's status and count
        browser.Open("Charting/Temp/" & chart)
        Using image As New Drawing.Bitmap(New IO.MemoryStream(browser.Bytes))
            Assert.Contains(Drawing.Color.SteelBlue.ToArgb(), Enumerable.Range(0, image.Width).Select(Function(x) image.GetPixel(x, image.Height - 5).ToArgb()))
        End Using

        browser.Open("getMyDoc.aspx?documentid=1")
        Assert.Contains("Office opening hours", browser.Page)

        ' a document published to the contact is listed in My documents
        Dim contact = Portal.Scalar("SELECT ContactID FROM tbl_VCRMContact WHERE Username = @p0", Portal.User)
        Dim documentID = CInt(Portal.Scalar("INSERT INTO tbl_VCRMDocuments (Title, Filename, DateEntered, LastUpdated, TypeID, PublishStatus, ContactID) VALUES ('Price list', 'prices.pdf', GETDATE(), GETDATE(), 2, 1, @p0); SELECT CAST(SCOPE_IDENTITY() AS int)", contact))
        Try
            browser.Open("portalmain.aspx?pagemode=7")
            Assert.Contains("getMyDoc.aspx?documentid=" & documentID & "'>Price list</a>", browser.Page)
        Finally
            Portal.Scalar("DELETE FROM tbl_VCRMDocuments WHERE DocumentID = @p0", documentID)
        End Try
    End Sub

    <Fact>
    Public Sub MyDocumentsPagesForwardToTheLastPage()
        ' three pages of documents published to the contact
        Dim contact = Portal.Scalar("SELECT ContactID FROM tbl_VCRMContact WHERE Username = @p0", Portal.User)
        Dim pageSize = CInt(Portal.Scalar("SELECT Value1 FROM tbl_PortalSettings WHERE Name = 'pagesize'"))
        Dim title = "Sheet " & Guid.NewGuid().ToString("N").Substring(0, 6)
        For i = 1 To pageSize * 2 + 1
            Portal.Scalar("INSERT INTO tbl_VCRMDocuments (Title, Filename, DateEntered, LastUpdated, TypeID, PublishStatus, ContactID) VALUES (@p0, 'sheet.pdf', GETDATE(), GETDATE(), 2, 1, @p1)", title, contact)
        Next
        Try
            Dim browser As New Portal()
            browser.SignIn()
            browser.Open("portalmain.aspx?pagemode=7")
            browser.Post(New Dictionary(Of String, String), "MyDocuments1$btnForward")
            browser.Post(New Dictionary(Of String, String), "MyDocuments1$btnForward")
            Assert.Contains("MyDocuments1_lblPageNum"">3<", browser.Page)
        Finally
            Portal.Scalar("DELETE FROM tbl_VCRMDocuments WHERE Title = @p0", title)
        End Try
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
        ' opened as the row opens it, the form takes a new response number from the counter (here set past those on record)
        Dim counter = Portal.Scalar("SELECT RecordCount FROM tbl_VFCTCounters WHERE CounterID = 1")
        Dim responseID = CInt(Portal.Scalar("SELECT MAX(ResponseID) FROM (SELECT ResponseID FROM tbl_VFCTFormStatus UNION SELECT ResponseID FROM tbl_VFCTResponses) AS r")) + 1
        Portal.Scalar("UPDATE tbl_VFCTCounters SET RecordCount = @p0 WHERE CounterID = 1", responseID - 1)
        Try
            browser.Open("Controls/versaForms/viewform.aspx?formid=" & row.Groups(1).Value & "&instanceid=" & row.Groups(2).Value)
            Assert.Contains("What do you need?", browser.Page)
            browser.Post(New Dictionary(Of String, String) From {{"txtResponse_Q1", answer}, {"selResponse_Q2", "Monitor"}})
            Assert.Equal(2, CInt(Portal.Scalar("SELECT COUNT(*) FROM tbl_VFCTResponses WHERE FormID = @p0 AND InstanceID = @p1 AND ResponseID = @p2 AND Response IN (@p3, 'Monitor')", CInt(row.Groups(1).Value), CInt(row.Groups(2).Value), responseID, answer)))
        Finally
            Portal.Scalar("DELETE FROM tbl_VFCTResponses WHERE ResponseID = @p0", responseID)
            Portal.Scalar("DELETE FROM tbl_VFCTFormStatus WHERE ResponseID = @p0", responseID)
            Portal.Scalar("UPDATE tbl_VFCTCounters SET RecordCount = @p0 WHERE CounterID = 1", counter)
        End Try
    End Sub
End Class
