Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports System.Net.Sockets
Imports Newtonsoft.Json.Linq

' Calls the hosted chat Web API as its client does (GET with a query string, form posts), reads the
' database through the SQL Server stand-in and a mailbox through the local POP3 server.
Public Module ChatClient
    Public ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("CHAT_URL"), "http://127.0.0.1:8080/ixvadorChatWebAPI/api/versaChatService/")
    Public Const ConnStr As String = "Server=127.0.0.1,14330; Database=versaSRS; uid=sa; pwd=sa;"
    Private ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(120)}

    ' The first string of the action's answer (every action answers a list of strings).
    Public Function GetAction(action As String, Optional query As String = "") As String
        Return Answer(Http.GetAsync(BaseUrl & action & query).Result)
    End Function

    Public Function PostAction(action As String, ParamArray fields() As String) As String
        Dim form As New List(Of KeyValuePair(Of String, String))
        For i = 0 To fields.Length - 1 Step 2
            form.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Return Answer(Http.PostAsync(BaseUrl & action, New FormUrlEncodedContent(form)).Result)
    End Function

    Private Function Answer(r As HttpResponseMessage) As String
        Dim body = r.Content.ReadAsStringAsync().Result
        If Not r.IsSuccessStatusCode Then Throw New Exception(CInt(r.StatusCode).ToString() & ": " & body)
        Dim list = JArray.Parse(body)
        Return If(list.Count > 0, CStr(list(0)), "")
    End Function

    Public Function RoomList(userEmail As String) As JObject
        Return JObject.Parse(Http.GetStringAsync(BaseUrl & "GetCurrentChatRooms?UserEmail=" & Uri.EscapeDataString(userEmail)).Result)
    End Function

    ' The rooms the tests open (ChatTests deletes them with what was logged from them).
    Public ReadOnly Opened As New List(Of Guid)

    ' A customer opens a room: returns its SessionID.
    Public Function StartChat(email As String) As String
        Dim sessionID = PostAction("InitiateChatRoom", "FirstName", "Una", "LastName", "Customer", "ClientAddress", "127.0.0.1", "EmailAddress", email, "SysUser", "false")
        Opened.Add(New Guid(sessionID))
        Return sessionID
    End Function

    Public Function JoinAsAgent(sessionID As String) As String
        Dim code = CStr(Scalar("SELECT SessionCode FROM tbl_VersaChatSession WHERE SessionID = @p0", New Guid(sessionID)))
        Return PostAction("JoinChatRoom", "FirstName", "Service", "LastName", "Agent", "EmailAddress", "agent@example.local", "SessionCode", code, "SysUser", "true", "Invisible", "false")
    End Function

    Public Function NewEmail() As String
        Return "cust" & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.local"
    End Function

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Exec(sql As String)
        Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand(sql, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Messages in the POP3 mailbox that hold token (quoted-printable soft breaks removed); they are deleted.
    Public Function TakeMail(user As String, token As String) As List(Of String)
        Dim found As New List(Of String)
        Using tcp As New TcpClient("127.0.0.1", 110), s = tcp.GetStream(), rd As New StreamReader(s), wr As New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
            rd.ReadLine()
            wr.WriteLine("USER " & user) : rd.ReadLine()
            wr.WriteLine("PASS " & user) : rd.ReadLine()
            wr.WriteLine("STAT")
            Dim count = CInt(rd.ReadLine().Split(" "c)(1))
            For i = 1 To count
                wr.WriteLine("RETR " & i)
                Dim sb As New System.Text.StringBuilder
                rd.ReadLine()
                Dim line = rd.ReadLine()
                While line IsNot Nothing AndAlso line <> "."
                    sb.Append(line).Append(vbCrLf)
                    line = rd.ReadLine()
                End While
                Dim text = sb.ToString().Replace("=" & vbCrLf, "")
                If text.Contains(token) Then
                    found.Add(text)
                    wr.WriteLine("DELE " & i) : rd.ReadLine()
                End If
            Next
            wr.WriteLine("QUIT") : rd.ReadLine()
        End Using
        Return found
    End Function
End Module
