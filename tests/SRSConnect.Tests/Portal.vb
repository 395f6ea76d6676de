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
        Xml.Linq.XDocument.Load(IO.Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "run", "webhost", "site", "SRSConnect", "web.config")).Descendants("add").First(Function(x) CStr(x.Attribute("name")) = "DSN").Attribute("connectionString").Value)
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

    ' Messages in a local POP3 mailbox (password = user name) that hold token; they are deleted. Waits up
    ' to the given seconds for the first to come.
    Public Shared Function TakeMail(user As String, token As String, Optional seconds As Integer = 10) As List(Of String)
        Dim found As New List(Of String)
        Dim until = Now.AddSeconds(seconds)
        Do
            Using tcp As New Sockets.TcpClient("127.0.0.1", 110), stream = tcp.GetStream(), reader As New IO.StreamReader(stream), writer As New IO.StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                reader.ReadLine()
                writer.WriteLine("USER " & user) : reader.ReadLine()
                writer.WriteLine("PASS " & user) : reader.ReadLine()
                writer.WriteLine("STAT")
                For i = 1 To CInt(reader.ReadLine().Split(" "c)(1))
                    writer.WriteLine("RETR " & i) : reader.ReadLine()
                    Dim text As New Text.StringBuilder
                    Dim line = reader.ReadLine()
                    While line IsNot Nothing AndAlso line <> "."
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
            If found.Count > 0 OrElse Now > until Then Return found
            Threading.Thread.Sleep(500)
        Loop
    End Function

    ' Tests put back what they change: Keep reads the row that the condition picks (one or none) and
    ' returns what writes back the values that changed since, or deletes the row when there was none.
    Public Shared Function Keep(table As String, condition As String, ParamArray args() As Object) As Action
        Dim read = Function()
                       Dim row As New Dictionary(Of String, Object)
                       Using connection As New SqlClient.SqlConnection(ConnectionString), command As New SqlClient.SqlCommand("SELECT * FROM " & table & " WHERE " & condition, connection)
                           For i = 0 To args.Length - 1
                               command.Parameters.AddWithValue("@p" & i, args(i))
                           Next
                           connection.Open()
                           Using reader = command.ExecuteReader()
                               If reader.Read() Then
                                   For i = 0 To reader.FieldCount - 1
                                       row(reader.GetName(i)) = reader(i)
                                   Next
                               End If
                           End Using
                       End Using
                       Return row
                   End Function
        Dim kept = read()
        If kept.Count = 0 Then Return Sub() Scalar("DELETE FROM " & table & " WHERE " & condition, args)
        Return Sub()
                   ' only the changed values: one written back takes the database's date precision
                   Dim now = read()
                   Dim columns = kept.Keys.Where(Function(c) Not now.ContainsKey(c) OrElse Not Equals(kept(c), now(c))).ToList()
                   If columns.Count > 0 Then Scalar("UPDATE " & table & " SET " & String.Join(", ", columns.Select(Function(c, i) c & " = @p" & (args.Length + i))) & " WHERE " & condition, args.Concat(columns.Select(Function(c) kept(c))).ToArray())
               End Sub
    End Function

    ' A record's rows (by its key column) as they are now, and its audit entries added after now: the
    ' action deletes those entries and puts the rows back.
    Public Shared Function KeepRecord(key As String, id As Integer, auditTable As String, ParamArray tables() As String) As Action
        Dim lastAction = Scalar("SELECT ActionCount FROM tbl_Counters WHERE RecID = 1")
        Dim rows = tables.Select(Function(table) Keep(table, key & " = @p0", id)).ToList()
        ' the entries not yet read, which reading the record marks read
        Dim unread As New List(Of Object)
        Using connection As New SqlClient.SqlConnection(ConnectionString), command As New SqlClient.SqlCommand("SELECT ActionCount FROM " & auditTable & " WHERE " & key & " = @p0 AND IsUnRead = 1", connection)
            command.Parameters.AddWithValue("@p0", id)
            connection.Open()
            Using reader = command.ExecuteReader()
                While reader.Read()
                    unread.Add(reader(0))
                End While
            End Using
        End Using
        rows.AddRange(unread.Select(Function(entry) Keep(auditTable, "ActionCount = @p0", entry)))
        Return Sub()
                   Scalar("DELETE FROM " & auditTable & " WHERE " & key & " = @p0 AND ActionCount > @p1", id, lastAction)
                   Scalar("DELETE FROM tbl_WatcherNotificationsLog WHERE RecordID = @p0 AND ActionCount > @p1", id, lastAction)
                   rows.ForEach(Sub(row) row())
               End Sub
    End Function

    ' Deletes a call that a test logged, with its entries.
    Public Shared Sub DeleteCall(callID As Integer)
        For Each table In {"tbl_CallAudit", "tbl_CallAuditAttach", "tbl_CallEscalations", "tbl_Calls"}
            Scalar("DELETE FROM " & table & " WHERE CallID = @p0", callID)
        Next
        Scalar("DELETE FROM tbl_WatcherNotificationsLog WHERE RecordID = @p0 AND RecordTypeID = 1", callID)
    End Sub

    ' The record counters, put back by the action when no row above their old values is left.
    Public Shared Function KeepCounters() As Action
        Dim callID = Scalar("SELECT CallID FROM tbl_Counters WHERE RecID = 1"), actionCount = Scalar("SELECT ActionCount FROM tbl_Counters WHERE RecID = 1")
        Return Sub()
                   Scalar("UPDATE tbl_Counters SET CallID = @p0 WHERE RecID = 1 AND NOT EXISTS (SELECT CallID FROM tbl_Calls WHERE CallID > @p0) AND NOT EXISTS (SELECT ProblemID FROM tbl_Problems WHERE ProblemID > @p0) AND NOT EXISTS (SELECT ChangeRequestID FROM tbl_ChangeRequests WHERE ChangeRequestID > @p0)", callID)
                   Scalar("UPDATE tbl_Counters SET ActionCount = @p0 WHERE RecID = 1 AND NOT EXISTS (SELECT ActionCount FROM tbl_CallAudit WHERE ActionCount > @p0) AND NOT EXISTS (SELECT ActionCount FROM tbl_ActionAudit WHERE ActionCount > @p0) AND NOT EXISTS (SELECT ActionCount FROM tbl_ProblemAudit WHERE ActionCount > @p0) AND NOT EXISTS (SELECT ActionCount FROM tbl_ChangeRequestAudit WHERE ActionCount > @p0)", actionCount)
               End Sub
    End Function

    Public Shared Function Scalar(sql As String, ParamArray args() As Object) As Object
        Using connection As New SqlClient.SqlConnection(ConnectionString), command As New SqlClient.SqlCommand(sql, connection)
            For i = 0 To args.Length - 1
                Dim parameter = command.Parameters.AddWithValue("@p" & i, args(i))
                ' dates keep their milliseconds
                If TypeOf args(i) Is Date Then parameter.SqlDbType = Data.SqlDbType.DateTime2
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function
End Class

' Test classes whose tests change shared rows: what each test changes is put back after it, the rows it
' keeps in undo (last first), then the record counters.
Public MustInherit Class RestoringTests
    Implements IDisposable

    Protected ReadOnly undo As New List(Of Action) From {Portal.KeepCounters()}

    Public Sub Dispose() Implements IDisposable.Dispose
        For i = undo.Count - 1 To 0 Step -1
            undo(i)()
        Next
    End Sub
End Class
