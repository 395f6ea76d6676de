Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports obsaTix

' versaCRMMailOut's job as its host's timer runs it: queued CRM correspondence goes out through the
' local SMTP server and is read back from the addressee's mailbox.
Public Class CRMMailOutTests
    Implements IDisposable

    ' the heartbeat as the test found it, put back after it with the correspondence it queues and the mails it sends removed
    Private ReadOnly heartbeat As Object = Scalar("SELECT versaCRMMailOut FROM tbl_VCRMServiceState WHERE RecID = 1")
    Private ReadOnly queued As New Dictionary(Of Guid, String)

    Public Sub Dispose() Implements IDisposable.Dispose
        Execute("UPDATE tbl_VCRMServiceState SET versaCRMMailOut = @p0 WHERE RecID = 1", heartbeat)
        Using client As New ImapClient()
            client.Connect("127.0.0.1", 143, MailKit.Security.SecureSocketOptions.None)
            client.Authenticate("user1", "user1")
            client.Inbox.Open(FolderAccess.ReadWrite)
            For Each item In queued
                Execute("DELETE FROM tbl_VCRMCorrespondenceAttachments WHERE CorrespondenceID = @p0; DELETE FROM tbl_VCRMCorrespondence WHERE CorrespondenceID = @p0", item.Key)
                Dim ids = client.Inbox.Search(SearchQuery.SubjectContains(item.Value))
                client.Inbox.AddFlags(ids, MessageFlags.Deleted, True)
                client.Inbox.Expunge(ids)
            Next
        End Using
    End Sub

    Private Function QueueCorrespondence(mailTo As String, subject As String) As Guid
        Dim id As Guid = Guid.NewGuid()
        queued.Add(id, subject)
        Execute("INSERT INTO tbl_VCRMCorrespondence (CorrespondenceID, MailFrom, MailTo, MailCc, Subject, Message, SendMail, CorrespondenceActionID) VALUES (@p0, 'crm@example.local', @p1, '', @p2, '<p>Dear customer</p>', 1, 1)", id, mailTo, subject)
        Return id
    End Function

    Private Shared Sub RunOneTick()
        Dim worker As New versaCRMMailOut()
        worker.OnStart()
        Assert.True(worker.ServiceRefreshRate >= 5000)
        worker.Process()
        Assert.False(worker.IsCriticalError)
        Assert.False(worker.IsProcessing)
    End Sub

    <Fact>
    Public Sub QueuedCorrespondenceIsSentWithAttachmentAndHeartbeat()
        Dim subject As String = "CRM letter " & Guid.NewGuid().ToString("N")
        Dim id As Guid = QueueCorrespondence("user1@example.local", subject)
        Execute("INSERT INTO tbl_VCRMCorrespondenceAttachments (CorrespondenceID, SeqNum, Filename, FileSize, FileObject) VALUES (@p0, 1, 'terms.txt', 5, @p1)", id, Text.Encoding.ASCII.GetBytes("terms"))
        Execute("UPDATE tbl_VCRMServiceState SET versaCRMMailOut = NULL WHERE RecID = 1")

        RunOneTick()

        Dim mail = FindMail("user1", subject)
        Assert.NotNull(mail)
        Assert.Contains("Dear customer", mail.HtmlBody)
        Assert.Equal("crm@example.local", mail.From.Mailboxes.First().Address)
        Dim att = mail.Attachments.OfType(Of MimeKit.MimePart)().Single()
        Assert.Equal("terms.txt", att.FileName)
        Assert.False(CBool(Scalar("SELECT SendMail FROM tbl_VCRMCorrespondence WHERE CorrespondenceID = @p0", id)))
        Assert.True(CDate(Scalar("SELECT versaCRMMailOut FROM tbl_VCRMServiceState WHERE RecID = 1")) > Now.AddMinutes(-5))
    End Sub

    <Fact>
    Public Sub CorrespondenceWithNoAddressStaysQueuedAndTheRestIsSent()
        Dim noAddress As Guid = QueueCorrespondence("", "CRM no address " & Guid.NewGuid().ToString("N"))
        Dim subject As String = "CRM after no address " & Guid.NewGuid().ToString("N")
        Dim sent As Guid = QueueCorrespondence("user1@example.local", subject)

        RunOneTick()

        Assert.True(CBool(Scalar("SELECT SendMail FROM tbl_VCRMCorrespondence WHERE CorrespondenceID = @p0", noAddress)))
        Assert.NotNull(FindMail("user1", subject))
        Assert.False(CBool(Scalar("SELECT SendMail FROM tbl_VCRMCorrespondence WHERE CorrespondenceID = @p0", sent)))
    End Sub

End Class
