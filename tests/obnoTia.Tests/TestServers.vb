Imports System.Configuration
Imports System.Data.SqlClient
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Net.Smtp
Imports MailKit.Search
Imports MimeKit

' The servers the mail services talk to: the installed database on the SQL Server stand-in (the
' service's own connection string) and the local mail servers (stubs/mail; login = password).
Public Module TestServers

    ' Read once: after a worker has run, System.Web may have taken over the configuration system.
    Public ReadOnly ConnectionString As String = ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(ConnectionString), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                Dim parameter = cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                ' dates keep their milliseconds
                If TypeOf values(i) Is Date Then parameter.SqlDbType = SqlDbType.DateTime2
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Execute(sql As String, ParamArray values() As Object)
        Scalar(sql, values)
    End Sub

    ' Sets one row of tbl_ApplicationSettings (the services read them when they are constructed).
    Public Sub SetSetting(name As String, value As String)
        If CInt(Scalar("SELECT COUNT(*) FROM tbl_ApplicationSettings WHERE LOWER(Name) = LOWER(@p0)", name)) = 0 Then
            Execute("INSERT INTO tbl_ApplicationSettings (Name, Value1, Status) VALUES (@p0, @p1, 1)", name, value)
        Else
            Execute("UPDATE tbl_ApplicationSettings SET Value1 = @p1, Status = 1 WHERE LOWER(Name) = LOWER(@p0)", name, value)
        End If
    End Sub

    ' The mails looked for (account, subject text): RemoveMails deletes them afterwards.
    Public ReadOnly LookedFor As New List(Of String())

    ' Waits for a mail whose subject holds the text in the account's inbox; Nothing when none comes.
    Public Function FindMail(account As String, subjectText As String, Optional seconds As Integer = 15) As MimeMessage
        LookedFor.Add({account, subjectText})
        Dim until As Date = Now.AddSeconds(seconds)
        Do
            Using client As New ImapClient()
                client.Connect("127.0.0.1", 143, MailKit.Security.SecureSocketOptions.None)
                client.Authenticate(account, account)
                client.Inbox.Open(FolderAccess.ReadOnly)
                Dim ids = client.Inbox.Search(SearchQuery.SubjectContains(subjectText))
                If ids.Count > 0 Then Return client.Inbox.GetMessage(ids(ids.Count - 1))
            End Using
            If Now > until Then Return Nothing
            Threading.Thread.Sleep(500)
        Loop
    End Function

    ' Deletes the mails looked for since the last call.
    Public Sub RemoveMails()
        For Each looked In LookedFor
            Using client As New ImapClient()
                client.Connect("127.0.0.1", 143, MailKit.Security.SecureSocketOptions.None)
                client.Authenticate(looked(0), looked(0))
                client.Inbox.Open(FolderAccess.ReadWrite)
                client.Inbox.AddFlags(client.Inbox.Search(SearchQuery.SubjectContains(looked(1))), MessageFlags.Deleted, True)
                client.Inbox.Expunge()
            End Using
        Next
        LookedFor.Clear()
    End Sub

    ' Puts a mail on the local SMTP server for delivery to the given address.
    Public Sub SendMail(message As MimeMessage)
        Using client As New SmtpClient()
            client.Connect("127.0.0.1", 25, MailKit.Security.SecureSocketOptions.None)
            client.Send(message)
            client.Disconnect(True)
        End Using
    End Sub

End Module
