Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' What a browser does with the installer's pages: keeps the session cookie and posts a page's form back
' with every field as rendered (view state included), changed by the given values.
Public Class Browser
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("LANVOVAN_URL"), "http://127.0.0.1:8080/lanvoVan/")
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(BaseUrl), .Timeout = TimeSpan.FromMinutes(10)}
    Public Page As String

    Public Function Open(url As String) As String
        Page = client.GetStringAsync(url).Result
        Return Page
    End Function

    ' Posts the last page's form; an async post is the update panel's partial postback and leaves Page as it was.
    Public Function Post(url As String, changes As Dictionary(Of String, String), Optional async As Boolean = False) As String
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Page, "<input ([^>]*)>")
            Dim a = Regex.Matches(m.Groups(1).Value, "(\w+)=""([^""]*)""").Cast(Of Match).ToDictionary(Function(x) x.Groups(1).Value, Function(x) WebUtility.HtmlDecode(x.Groups(2).Value))
            Dim kind = If(a.ContainsKey("type"), a("type"), "text")
            If Not a.ContainsKey("name") OrElse kind = "submit" OrElse kind = "button" Then Continue For
            If (kind = "checkbox" OrElse kind = "radio") AndAlso Not a.ContainsKey("checked") Then Continue For
            fields(a("name")) = If(a.ContainsKey("value"), a("value"), If(kind = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(Page, "<textarea name=""([^""]*)""[^>]*>\r?\n?(.*?)</textarea>", RegexOptions.Singleline)
            fields(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each c In changes
            fields(c.Key) = c.Value
        Next
        Dim request As New HttpRequestMessage(HttpMethod.Post, url) With {.Content = New FormUrlEncodedContent(fields)}
        If async Then request.Headers.Add("X-MicrosoftAjax", "Delta=true")
        Dim text = client.SendAsync(request).Result.Content.ReadAsStringAsync().Result
        If Not async Then Page = text
        Return text
    End Function

    ' Calls a web method of services/dbinstall.asmx as the page script does: form-encoded POST, "+" sent as "plus".
    Public Function CallService(method As String, args As Dictionary(Of String, String)) As String
        Dim body = args.ToDictionary(Function(x) x.Key, Function(x) x.Value.Replace("+", "plus"))
        Dim response = client.PostAsync("services/dbinstall.asmx/" & method, New FormUrlEncodedContent(body)).Result
        Return Xml.Linq.XElement.Parse(response.Content.ReadAsStringAsync().Result).Value
    End Function

    Public Function Field(id As String) As String
        Dim m = Regex.Match(Page, "<(input|textarea)[^>]*id=""" & id & """[^>]*?(value=""(?<v>[^""]*)""[^>]*)?/?>(?<t>[^<]*)")
        Return WebUtility.HtmlDecode(If(m.Groups("v").Success, m.Groups("v").Value, m.Groups("t").Value.TrimStart(ChrW(13), ChrW(10))))
    End Function

    Public Function SignIn(password As String) As String
        Open("install.aspx")
        Post("install.aspx", New Dictionary(Of String, String) From {{"txtAdminUser", "admin"}, {"txtAdminPass", password}, {"hdnChangePwd", ""}})
        Return Field("hdnLoggedIn")
    End Function
End Class
