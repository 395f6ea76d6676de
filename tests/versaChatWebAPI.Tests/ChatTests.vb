Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

' One test a job of the chat Web API, run in order in one class (they share the seeded operator agent, HDUserID 2).
Public Class ChatTests
    Implements IDisposable

    ' Each test leaves the shared database as it found it: the rooms it opens go, with their posts and
    ' the calls logged from them, and the operator's chat count, state and the counters are put back.
    Private ReadOnly operatorState As Object() = {Scalar("SELECT CurrentChatCount FROM tbl_VersaChatAvailableUsers WHERE HDUserID = 2"), Scalar("SELECT IsActive FROM tbl_VersaChatAvailableUsers WHERE HDUserID = 2")}
    Private ReadOnly counters As Object() = {Scalar("SELECT CallID FROM tbl_Counters WHERE RecID = 1"), Scalar("SELECT ActionCount FROM tbl_Counters WHERE RecID = 1")}

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sessionID In Opened
            Do ' the calls logged from the room
                Dim callID = Scalar("SELECT MAX(RecordID) FROM tbl_RecordVersaChats WHERE SessionID = @p0", sessionID)
                If IsDBNull(callID) Then Exit Do
                For Each table In {"tbl_CallAudit", "tbl_CallAuditAttach", "tbl_CallEscalations", "tbl_Calls"}
                    Scalar("DELETE FROM " & table & " WHERE CallID = @p0", callID)
                Next
                Scalar("DELETE FROM tbl_RecordVersaChats WHERE SessionID = @p0 AND RecordID = @p1", sessionID, callID)
            Loop
            For Each table In {"tbl_VersaChatPost", "tbl_VersaChatParticipants", "tbl_VersaChatSession"}
                Scalar("DELETE FROM " & table & " WHERE SessionID = @p0", sessionID)
            Next
        Next
        Opened.Clear()
        Scalar("UPDATE tbl_VersaChatAvailableUsers SET CurrentChatCount = @p0, IsActive = @p1 WHERE HDUserID = 2", operatorState)
        ' a counter goes back when no row above its old value is left
        Scalar("UPDATE tbl_Counters SET CallID = @p0 WHERE RecID = 1 AND NOT EXISTS (SELECT CallID FROM tbl_Calls WHERE CallID > @p0) AND NOT EXISTS (SELECT ProblemID FROM tbl_Problems WHERE ProblemID > @p0) AND NOT EXISTS (SELECT ChangeRequestID FROM tbl_ChangeRequests WHERE ChangeRequestID > @p0)", counters(0))
        Scalar("UPDATE tbl_Counters SET ActionCount = @p0 WHERE RecID = 1 AND NOT EXISTS (SELECT ActionCount FROM tbl_CallAudit WHERE ActionCount > @p0) AND NOT EXISTS (SELECT ActionCount FROM tbl_ActionAudit WHERE ActionCount > @p0) AND NOT EXISTS (SELECT ActionCount FROM tbl_ProblemAudit WHERE ActionCount > @p0) AND NOT EXISTS (SELECT ActionCount FROM tbl_ChangeRequestAudit WHERE ActionCount > @p0)", counters(1))
    End Sub

    Private Function AgentChatCount() As Integer
        Return CInt(Scalar("SELECT CurrentChatCount FROM tbl_VersaChatAvailableUsers WHERE HDUserID = 2"))
    End Function

    <Fact>
    Public Sub OperatorAvailable_WelcomesWhileRoomsAreFree_BusyWhenFull_OfflineWithNoOperator()
        Exec("UPDATE tbl_VersaChatAvailableUsers SET CurrentChatCount = 0 WHERE HDUserID = 2")
        Dim answer = JObject.Parse(GetAction("OperatorAvailable", "?SessionCode=0"))
        Assert.Equal(1, CInt(answer("Available")))
        Assert.Contains("operator is available", CStr(answer("Message")))
        Try
            Exec("UPDATE tbl_VersaChatAvailableUsers SET CurrentChatCount = MaxChatRooms WHERE HDUserID = 2")
            answer = JObject.Parse(GetAction("OperatorAvailable", "?SessionCode=0"))
            Assert.Equal(0, CInt(answer("Available")))
            Assert.Contains("busy", CStr(answer("Message")))
            Exec("UPDATE tbl_VersaChatAvailableUsers SET IsActive = 0 WHERE HDUserID = 2")
            answer = JObject.Parse(GetAction("OperatorAvailable", "?SessionCode=0"))
            Assert.Equal(0, CInt(answer("Available")))
            Assert.Contains("log a request", CStr(answer("Message")))
        Finally
            Exec("UPDATE tbl_VersaChatAvailableUsers SET CurrentChatCount = 0, IsActive = 1 WHERE HDUserID = 2")
        End Try
    End Sub

    <Fact>
    Public Sub GetCurrentActiveUsers_ListsTheActiveOperator()
        Assert.Contains("2", GetAction("GetCurrentActiveUsers").Split(","c))
    End Sub

    <Fact>
    Public Sub GetCurrentChatRooms_ListsAnOpenRoomEncrypted()
        Dim email = NewEmail()
        Dim sessionID = StartChat(email)
        Dim enc As New versaChatLibrary.versaEncryption
        Dim room = CType(RoomList("agent@example.local")("versaChatRoom"), JArray).Where(Function(r) enc.DecryptString(CStr(r("SessionID"))) = sessionID).Single()
        Assert.Equal(email, enc.DecryptString(CStr(room("EmailAddress"))))
        Assert.Equal("New", enc.DecryptString(CStr(room("ChatStatus"))))
        Assert.Equal("Local network", enc.DecryptString(CStr(room("ClientCountry"))))
    End Sub

    <Fact>
    Public Sub InitiateChatRoom_OpensARoomWithTheWelcomeAndCode()
        Dim email = NewEmail()
        Dim sessionID = StartChat(email)
        Dim code = CStr(Scalar("SELECT SessionCode FROM tbl_VersaChatSession WHERE SessionID = @p0 AND CreatedBy = @p1", New Guid(sessionID), email))
        Dim answer = JObject.Parse(PostAction("RefreshConversation", "SessionID", sessionID, "EmailAddress", email, "LastActionCount", "0"))
        Assert.Contains("Your chat code is " & code, CStr(answer("UpdateConversation")))
        Assert.Equal(1, CInt(answer("ActionCount")))
    End Sub

    <Fact>
    Public Sub InitiateSystemChat_OpensOnePrivateRoomWithTheOperator()
        ' the rooms open before are closed (marked by a date of 1900) while the test runs and opened again after it
        Exec("UPDATE tbl_VersaChatSession SET DateTerminated = '19000101' WHERE DateTerminated IS NULL")
        Dim logonStatus = Scalar("SELECT LogonStatus FROM tbl_Users WHERE UserID = 2")
        Exec("UPDATE tbl_Users SET LogonStatus = 1 WHERE UserID = 2")
        Try
            Dim email = NewEmail()
            Dim fields = {"FirstName", "Una", "LastName", "Customer", "EmailAddress", email, "SysUserID", "2"}
            Dim sessionID = PostAction("InitiateSystemChat", fields)
            Opened.Add(New Guid(sessionID))
            Assert.True(CBool(Scalar("SELECT IsPrivate FROM tbl_VersaChatSession WHERE SessionID = @p0", New Guid(sessionID))))
            Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM tbl_VersaChatParticipants WHERE SessionID = @p0 AND EmailAddress IN ('agent@example.local', @p1)", New Guid(sessionID), email)))
            ' the operator's open system chat is handed back, not a second one
            Assert.Equal(sessionID, PostAction("InitiateSystemChat", fields))
            ' another customer gets a private room of its own, not the first customer's
            Dim otherID = PostAction("InitiateSystemChat", {"FirstName", "Otto", "LastName", "Customer", "EmailAddress", NewEmail(), "SysUserID", "2"})
            Opened.Add(New Guid(otherID))
            Assert.NotEqual(sessionID, otherID)
        Finally
            Scalar("UPDATE tbl_Users SET LogonStatus = @p0 WHERE UserID = 2", logonStatus)
            Exec("UPDATE tbl_VersaChatSession SET DateTerminated = NULL WHERE DateTerminated = '19000101'")
        End Try
    End Sub

    <Fact>
    Public Sub JoinChatRoom_OperatorJoinsByCode()
        Dim sessionID = StartChat(NewEmail())
        Dim before = AgentChatCount()
        Assert.Equal(sessionID, JoinAsAgent(sessionID))
        Assert.Equal(0, CInt(Scalar("SELECT RequiresAttention FROM tbl_VersaChatSession WHERE SessionID = @p0", New Guid(sessionID))))
        Assert.Equal(before + 1, AgentChatCount())
    End Sub

    <Fact>
    Public Sub UpdateConversation_PostReachesTheOtherSideOnRefresh()
        Dim email = NewEmail()
        Dim sessionID = StartChat(email)
        JoinAsAgent(sessionID)
        Dim seen = JObject.Parse(PostAction("RefreshConversation", "SessionID", sessionID, "EmailAddress", "agent@example.local", "LastActionCount", "0"))
        Dim token = "hello" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim posted = JObject.Parse(PostAction("UpdateConversation", "SessionID", sessionID, "EmailAddress", email, "Message", token, "LastActionCount", CStr(seen("ActionCount")), "CssStyle", ""))
        Assert.Contains("Una Customer says", CStr(posted("UpdateConversation")))
        Dim refreshed = JObject.Parse(PostAction("RefreshConversation", "SessionID", sessionID, "EmailAddress", "agent@example.local", "LastActionCount", CStr(seen("ActionCount"))))
        Assert.Contains(token, CStr(refreshed("UpdateConversation")))
        Assert.Equal(CInt(posted("ActionCount")), CInt(refreshed("ActionCount")))
    End Sub

    <Fact>
    Public Sub LeaveChatRoom_LastOneOutTerminatesTheRoom()
        Dim email = NewEmail()
        Dim sessionID = StartChat(email)
        JoinAsAgent(sessionID)
        Dim before = AgentChatCount()
        Assert.Equal("OK", PostAction("LeaveChatRoom", "SessionID", sessionID, "EmailAddress", "agent@example.local"))
        Assert.Equal(before - 1, AgentChatCount())
        Assert.True(IsDBNull(Scalar("SELECT DateTerminated FROM tbl_VersaChatSession WHERE SessionID = @p0", New Guid(sessionID))))
        Assert.Equal("OK", PostAction("LeaveChatRoom", "SessionID", sessionID, "EmailAddress", email))
        Assert.False(IsDBNull(Scalar("SELECT DateTerminated FROM tbl_VersaChatSession WHERE SessionID = @p0", New Guid(sessionID))))
    End Sub

    <Fact>
    Public Sub CloseChatRoom_EndsTheSessionForItsParticipants()
        Dim email = NewEmail()
        Dim sessionID = StartChat(email)
        Assert.Equal("OK", PostAction("CloseChatRoom", "SessionID", sessionID))
        Dim answer = JObject.Parse(PostAction("RefreshConversation", "SessionID", sessionID, "EmailAddress", email, "LastActionCount", "1"))
        Assert.Equal(-1, CInt(answer("LastUpdated")))
        Assert.Contains("no longer valid", CStr(answer("UpdateConversation")))
    End Sub

    ' CallLoggingMethod is the app's web.config setting: the test sets it in the copy the web host serves
    ' (the host restarts the application on the change) and puts the file back afterwards.
    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(3)>
    Public Sub LogCall_LogsTheChatByEachLoggingMethod(method As Integer)
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(dir, "006_versaChatWebAPIControllers"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        End While
        Dim config = Path.Combine(dir, "run", "webhost", "site", "ixvadorChatWebAPI", "web.config")
        Dim original = File.ReadAllText(config)
        Dim sessionID = StartChat("user1@example.local")
        Dim token = "tok" & Guid.NewGuid().ToString("N").Substring(0, 10)
        PostAction("UpdateConversation", "SessionID", sessionID, "EmailAddress", "user1@example.local", "Message", token, "LastActionCount", "1", "CssStyle", "")
        Dim form = {"SessionID", sessionID, "FirstName", "Una", "LastName", "Customer", "EmailAddress", "user1@example.local"}
        Dim wanted = Regex.Replace(original, "(key=""CallLoggingMethod"" value="")\d", "${1}" & method)
        If wanted <> original Then File.WriteAllText(config, wanted)
        Try
            Dim deadline = Now.AddSeconds(90)
            Dim lastError = ""
            Do
                Assert.True(Now < deadline, "method " & method & " never answered " & lastError)
                Dim callID As Integer = -2
                Try
                    callID = CInt(JObject.Parse(PostAction("LogCall", form))("CallID"))
                Catch ex As Exception
                    lastError = ex.Message.Substring(0, Math.Min(300, ex.Message.Length))
                    Threading.Thread.Sleep(1000) : Continue Do ' the application restarts
                End Try
                If method = 1 AndAlso callID > 0 Then
                    Assert.Equal(callID, CInt(Scalar("SELECT RecordID FROM tbl_RecordVersaChats WHERE SessionID = @p0 AND RecordID = @p1", New Guid(sessionID), callID)))
                    Assert.Contains(token, CStr(Scalar("SELECT Description FROM tbl_Calls WHERE CallID = @p0", callID)))
                    Exit Do
                ElseIf method > 1 AndAlso callID = 0 Then
                    ' 2 pipes the call as {LogCall} text, 3 mails the transcript alone
                    Dim mailed = False
                    For i = 1 To 20
                        Dim mails = TakeMail("user1", token)
                        mailed = mails.Any(Function(m) m.Contains("{LogCall}") = (method = 2))
                        If mails.Count > 0 Then Exit For
                        Threading.Thread.Sleep(500)
                    Next
                    If mailed Then Exit Do
                End If
                Threading.Thread.Sleep(1000)
            Loop
        Finally
            If wanted <> original Then
                File.WriteAllText(config, original)
                ' the host notices the change within a few seconds and restarts the application
                Threading.Thread.Sleep(5000)
                For i = 1 To 60
                    Try
                        GetAction("GetCurrentActiveUsers") : Exit For
                    Catch
                        Threading.Thread.Sleep(1000)
                    End Try
                Next
            End If
            ' the mails of the tries, also those that came after the last look
            TakeMail("user1", token)
        End Try
    End Sub
End Class
