Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' The tests share one portal, its database and sessions: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What a browser does with the portal: keeps its cookies and posts a page's form back with every field
' as rendered (view state included), changed by the given values.
Public Class Portal
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SRSCONNECT_URL"), "http://127.0.0.1:8080/SRSConnect/")
    Public Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("SRSCONNECT_DSN"),
        Xml.Linq.XDocument.Load(IO.Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "012_SRSConnect", "src", "web.config")).Descendants("add").First(Function(x) CStr(x.Attribute("name")) = "DSN").Attribute("connectionString").Value)
    Public Const User As String = "user1@example.local"
    Public Const Password As String = "user1"

    Public ReadOnly Cookies As New CookieContainer()
    Private ReadOnly client As HttpClient
    Public Page As String
    Public Bytes As Byte()
    Public ContentType As String
    Public Status As HttpStatusCode
    Public Url As Uri

    Public Sub New(Optional userAgent As String = Nothing)
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies}) With {.BaseAddress = New Uri(BaseUrl), .Timeout = TimeSpan.FromMinutes(5)}
        If userAgent IsNot Nothing Then client.DefaultRequestHeaders.TryAddWithoutValidation("User-Agent", userAgent)
    End Sub

    Private Function Send(request As HttpRequestMessage) As String
        Dim response = client.SendAsync(request).Result
        Status = response.StatusCode
        Url = response.RequestMessage.RequestUri
        Page = response.Content.ReadAsStringAsync().Result
        Bytes = response.Content.ReadAsByteArrayAsync().Result
        ContentType = response.Content.Headers.ContentType?.MediaType
        ' a browser follows the default document's meta refresh
        Dim refresh = Regex.Match(Page, "http-equiv=""refresh"" content=""0; url=([^""]+)""")
        If refresh.Success Then Return Send(New HttpRequestMessage(HttpMethod.Get, New Uri(Url, refresh.Groups(1).Value)))
        Return Page
    End Function

    Public Function Open(path As String) As String
        Return Send(New HttpRequestMessage(HttpMethod.Get, path))
    End Function

    ' Posts the last page's form to its action, as the named submit button (or a script) sends it.
    Public Function Post(changes As Dictionary(Of String, String), Optional button As String = Nothing) As String
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Page, "<input ([^>]*)>")
            Dim a = Attributes(m.Groups(1).Value)
            Dim kind = If(a.ContainsKey("type"), a("type").ToLower, "text")
            If Not a.ContainsKey("name") OrElse kind = "submit" OrElse kind = "button" OrElse kind = "image" Then Continue For
            If (kind = "checkbox" OrElse kind = "radio") AndAlso Not a.ContainsKey("checked") Then Continue For
            fields(a("name")) = If(a.ContainsKey("value"), a("value"), If(kind = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(Page, "<select ([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim a = Attributes(m.Groups(1).Value)
            Dim selected = Regex.Match(m.Groups(2).Value, "<option[^>]*selected=""selected""[^>]*value=""([^""]*)""|<option[^>]*value=""([^""]*)""[^>]*selected")
            Dim first = Regex.Match(m.Groups(2).Value, "<option[^>]*value=""([^""]*)""")
            ' a select without options is not sent
            If a.ContainsKey("name") AndAlso first.Success Then fields(a("name")) = WebUtility.HtmlDecode(If(selected.Success, selected.Groups(1).Value & selected.Groups(2).Value, first.Groups(1).Value))
        Next
        For Each m As Match In Regex.Matches(Page, "<textarea ([^>]*)>(.*?)</textarea>", RegexOptions.Singleline)
            Dim a = Attributes(m.Groups(1).Value)
            If a.ContainsKey("name") Then fields(a("name")) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ChrW(13), ChrW(10)))
        Next
        If button IsNot Nothing Then fields(button) = "x"
        For Each c In changes
            fields(c.Key) = c.Value
        Next
        Dim action = WebUtility.HtmlDecode(Regex.Match(Page, "<form [^>]*action=""([^""]*)""").Groups(1).Value)
        Return Send(New HttpRequestMessage(HttpMethod.Post, New Uri(Url, action)) With {.Content = New FormUrlEncodedContent(fields)})
    End Function

    ' Posts form fields to a page or web method, as a page's script does.
    Public Function Post(path As String, fields As Dictionary(Of String, String)) As String
        Return Send(New HttpRequestMessage(HttpMethod.Post, path) With {.Content = New FormUrlEncodedContent(fields)})
    End Function

    ' Posts a JSON body to a script method, as a page's script does.
    Public Function PostJson(path As String, json As String) As String
        Return Send(New HttpRequestMessage(HttpMethod.Post, path) With {.Content = New StringContent(json, Text.Encoding.UTF8, "application/json")})
    End Function

    Private Shared Function Attributes(text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each x As Match In Regex.Matches(text, "([\w-]+)=""([^""]*)""")
            result(x.Groups(1).Value.ToLower) = WebUtility.HtmlDecode(x.Groups(2).Value)
        Next
        Return result
    End Function

    ' Signs in through Logon1.aspx, by default as the seeded portal contact.
    Public Function SignIn(Optional remember As Boolean = False) As String
        Return SignIn(User, Password, remember)
    End Function

    Public Function SignIn(username As String, secret As String, Optional remember As Boolean = False) As String
        Open("Logon1.aspx")
        Dim values As New Dictionary(Of String, String) From {{"txtUsername", username}, {"txtPassword", secret}}
        If remember Then values("cboxRemember") = "on"
        Return Post(values, "btnLogon")
    End Function

    ' Messages in a local POP3 mailbox (password = user name) that hold token; they are deleted.
    Public Shared Function TakeMail(user As String, token As String) As List(Of String)
        Dim found As New List(Of String)
        Using tcp As New Sockets.TcpClient("127.0.0.1", 110), stream = tcp.GetStream(), reader As New IO.StreamReader(stream), writer As New IO.StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
            reader.ReadLine()
            writer.WriteLine("USER " & user) : reader.ReadLine()
            writer.WriteLine("PASS " & user) : reader.ReadLine()
            writer.WriteLine("STAT")
            For i = 1 To CInt(reader.ReadLine().Split(" "c)(1))
                writer.WriteLine("RETR " & i) : reader.ReadLine()
                Dim text As New Text.StringBuilder
                Dim line = reader.ReadLine()
                While line <> "."
                    text.AppendLine(line)
                    line = reader.ReadLine()
                End While
                If text.ToString().Contains(token) Then
                    found.Add(text.ToString())
                    writer.WriteLine("DELE " & i) : reader.ReadLine()
                End If
            Next
            writer.WriteLine("QUIT") : reader.ReadLine()
        End Using
        Return found
    End Function

    Public Shared Function Scalar(sql As String, ParamArray args() As Object) As Object
        Using connection As New SqlClient.SqlConnection(ConnectionString), command As New SqlClient.SqlCommand(sql, connection)
            For i = 0 To args.Length - 1
                command.Parameters.AddWithValue("@p" & i, args(i))
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function
End Class
