Imports System.Configuration
Imports System.Data.SqlClient
Imports MailKit.Net.Smtp
Imports MimeKit

' A mail put on the local SMTP server for crm@example.local becomes a CRM correspondence when the
' worker's Process runs (as its timer calls it), read from the CRM mailbox by POP3, IMAP or EWS.
Public Class MailInTests
    Implements IDisposable

    Private Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Sub SetSetting(name As String, value As String)
        Scalar("UPDATE tbl_ApplicationSettings SET Value1 = @p1 WHERE LOWER(Name) = LOWER(@p0)", name, value)
    End Sub

    ' the heartbeat as the test found it, put back after it with the correspondence its mail becomes removed
    Private ReadOnly heartbeat As Object = Scalar("SELECT versaCRMMailIn FROM tbl_VCRMServiceState WHERE RecID = 1")
    Private ReadOnly strSubject As String = "CRM mail " & Guid.NewGuid.ToString("N")

    Public Sub Dispose() Implements IDisposable.Dispose
        Scalar("DELETE FROM tbl_VCRMCorrespondenceAttachments WHERE CorrespondenceID IN (SELECT CorrespondenceID FROM tbl_VCRMCorrespondence WHERE Subject = @p0); DELETE FROM tbl_VCRMCorrespondence WHERE Subject = @p0; UPDATE tbl_VCRMServiceState SET versaCRMMailIn = @p1 WHERE RecID = 1", strSubject, heartbeat)
    End Sub

    ' Sends a mail from user1 with an inline image and an attachment, runs one pass with the given
    ' mailbox protocol and server, and returns the correspondence's ID.
    Private Function DeliverAndProcess(protocol As Integer, server As String) As Guid
        Dim oBuilder As New BodyBuilder
        Dim oImage As MimeEntity = oBuilder.LinkedResources.Add("dot.png", Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg=="))
        oImage.ContentId = "dot1"
        oBuilder.HtmlBody = "<p>Hello CRM</p><img src=""cid:dot1"" />"
        oBuilder.Attachments.Add("notes.txt", System.Text.Encoding.ASCII.GetBytes("attached notes"))
        Dim oMessage As New MimeMessage
        oMessage.From.Add(MailboxAddress.Parse("user1@example.local"))
        oMessage.To.Add(MailboxAddress.Parse("crm@example.local"))
        oMessage.Subject = strSubject
        oMessage.Body = oBuilder.ToMessageBody()
        Using client As New SmtpClient()
            client.Connect("127.0.0.1", 25, MailKit.Security.SecureSocketOptions.None)
            client.Send(oMessage)
            client.Disconnect(True)
        End Using

        Dim strOldProtocol As String = CStr(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = 'mailboxprotocol'"))
        Dim strOldServer As String = CStr(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = 'crmmailserver'"))
        Dim strOldEmbedded As String = CStr(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = 'emailembeddedobjects'"))
        Try
            SetSetting("MailboxProtocol", protocol.ToString)
            SetSetting("CRMMailServer", server)
            SetSetting("EmailEmbeddedObjects", "1")
            Dim until As Date = Now.AddSeconds(20)
            Do
                Dim oMailIn As New Global.versaCRMMailIn.versaCRMMailIn
                oMailIn.OnStart()
                oMailIn.Process()
                Dim objID As Object = Scalar("SELECT CorrespondenceID FROM tbl_VCRMCorrespondence WHERE Subject = @p0", strSubject)
                If objID IsNot Nothing Then Return CType(objID, Guid)
                Threading.Thread.Sleep(1000) ' delivery by the SMTP server may still be under way
            Loop While Now < until
        Finally
            SetSetting("MailboxProtocol", strOldProtocol)
            SetSetting("CRMMailServer", strOldServer)
            SetSetting("EmailEmbeddedObjects", strOldEmbedded)
        End Try
        Throw New Xunit.Sdk.XunitException("no correspondence for " & strSubject)
    End Function

    Private Shared Sub AssertCorrespondence(correspondenceID As Guid, attachmentRows As Integer)
        ' the sender's contact, unread, incoming
        Assert.Equal(Scalar("SELECT ContactID FROM vew_VCRMCompanyAndContactDetails WHERE EmailAddress1 = 'user1@example.local'"), Scalar("SELECT ContactID FROM tbl_VCRMCorrespondence WHERE CorrespondenceID = @p0", correspondenceID))
        Assert.True(CBool(Scalar("SELECT IsUnread FROM tbl_VCRMCorrespondence WHERE CorrespondenceID = @p0", correspondenceID)))
        Assert.Equal("attached notes", System.Text.Encoding.ASCII.GetString(CType(Scalar("SELECT FileObject FROM tbl_VCRMCorrespondenceAttachments WHERE CorrespondenceID = @p0 AND Filename = 'notes.txt'", correspondenceID), Byte()), 0, 14))
        ' the inline image is stored and the body points at it (attachment, image)
        Assert.Contains("getcrmstream.aspx", CStr(Scalar("SELECT Message FROM tbl_VCRMCorrespondence WHERE CorrespondenceID = @p0", correspondenceID)))
        Assert.Equal(attachmentRows, CInt(Scalar("SELECT COUNT(*) FROM tbl_VCRMCorrespondenceAttachments WHERE CorrespondenceID = @p0", correspondenceID)))
        ' each stored file has its own sequence number, which the body's link names
        Assert.Equal(attachmentRows, CInt(Scalar("SELECT COUNT(DISTINCT SeqNum) FROM tbl_VCRMCorrespondenceAttachments WHERE CorrespondenceID = @p0", correspondenceID)))
        ' each stored image is just its 70 bytes
        Assert.Equal(attachmentRows - 1, CInt(Scalar("SELECT COUNT(*) FROM tbl_VCRMCorrespondenceAttachments WHERE CorrespondenceID = @p0 AND DATALENGTH(FileObject) = 70", correspondenceID)))
        ' heartbeat
        Assert.True(Math.Abs(DateDiff(DateInterval.Second, Now, CDate(Scalar("SELECT versaCRMMailIn FROM tbl_VCRMServiceState WHERE RecID = 1")))) < 60)
    End Sub

    <Fact>
    Public Sub Pop3MailBecomesCorrespondence()
        AssertCorrespondence(DeliverAndProcess(1, "127.0.0.1"), 2)
    End Sub

    <Fact>
    Public Sub ImapMailBecomesCorrespondence()
        AssertCorrespondence(DeliverAndProcess(2, "127.0.0.1"), 2)
    End Sub

    <Fact>
    Public Sub EwsMailBecomesCorrespondence()
        ' EWS lists the inline image among the attachments too, so it is stored twice
        AssertCorrespondence(DeliverAndProcess(3, "http://127.0.0.1/EWS/Exchange.asmx"), 3)
    End Sub

End Class
