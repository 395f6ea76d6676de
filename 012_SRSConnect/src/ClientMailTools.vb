' Sends one SMTP message built from semicolon-separated address lists, and separately attaches
' every file in a folder to a message the caller supplies. SendEmail clears ErrorCode and
' ErrorMessage on each call and records any exception there instead of throwing it. SendEmail
' creates and disposes its own message and never calls AddAttachmentsToMailMessage, so attaching
' files is only possible when the caller builds the message.
Imports System.Net.Mail
Imports System.IO
Public Class ClientMailTools
#Region "Class Variables"
    Private _intErrorCode As Integer
    Private _strErrorMessage As String
#End Region

#Region "Public Property Getters"
    Public ReadOnly Property ErrorCode() As Integer
        Get
            Return _intErrorCode
        End Get
    End Property
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _strErrorMessage
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns how many files were attached, counting only files directly in the folder; a missing
    ''' folder gives 0. Nothing here catches errors, so an unreadable file throws to the caller.
    ''' </summary>
    Public Function AddAttachmentsToMailMessage(ByVal strAttachmentPath As String, ByRef objMailMessage As MailMessage) As Integer
        Dim i_Attachments As Integer = 0
        If Directory.Exists(strAttachmentPath) Then
            Dim astrFiles() As String = Directory.GetFiles(strAttachmentPath)
            Dim strAttachment As String = ""
            For Each strAttachment In astrFiles
                i_Attachments = i_Attachments + 1
                ' Disposing the message also disposes its attachments.
                Dim myAttachment = New Attachment(strAttachment)
                objMailMessage.Attachments.Add(myAttachment)
                myAttachment = Nothing
            Next
        End If
        AddAttachmentsToMailMessage = i_Attachments
    End Function
    Public Function SendEmail(ByVal strMailServer As String, ByVal intSMTPPort As Integer, ByVal strMailFrom As String, ByVal strMailTo As String, ByVal strMailCc As String, ByVal strMailBcc As String, ByVal strMailSubject As String, ByVal strMailBody As String, ByVal blnIsHTML As Boolean) As Boolean
        Dim b_return As Boolean = False
        Dim i_index As Integer = 0

        Me._strErrorMessage = String.Empty
        Me._intErrorCode = 0
        Try
            Using objMailMessage As New MailMessage
            Dim objFromAddress As New MailAddress(strMailFrom)
            Dim astrAddresses(0) As String


            astrAddresses = Split(strMailTo, ";")
            For i_index = 0 To UBound(astrAddresses)
                objMailMessage.To.Add(astrAddresses(i_index))
            Next

            ' In Visual Basic, Nothing = String.Empty is True, so a Nothing CC or BCC list is
            ' skipped the same way as an empty one.
            If strMailCc = String.Empty Then
                ' do nothing
            Else
                ReDim astrAddresses(0)
                astrAddresses = Split(strMailCc, ";")
                For i_index = 0 To UBound(astrAddresses)
                    objMailMessage.CC.Add(astrAddresses(i_index))
                Next
            End If

            If strMailBcc = String.Empty Then
                ' do nothing
            Else
                ReDim astrAddresses(0)
                astrAddresses = Split(strMailBcc, ";")
                For i_index = 0 To UBound(astrAddresses)
                    objMailMessage.Bcc.Add(astrAddresses(i_index))
                Next
            End If

            objMailMessage.From = objFromAddress
            objMailMessage.Sender = objFromAddress
            objMailMessage.IsBodyHtml = blnIsHTML
            objMailMessage.Subject = strMailSubject
            objMailMessage.Body = strMailBody

            Using SmtpMail As New SmtpClient
            SmtpMail.Host = strMailServer
            SmtpMail.Port = intSMTPPort
            SmtpMail.DeliveryMethod = SmtpDeliveryMethod.Network
            SmtpMail.Send(objMailMessage)
            End Using

            b_return = True
            End Using

        Catch objException As Exception
            b_return = False
            ' Every exception maps to the same code, whether it comes from address parsing or from
            ' the SMTP send; only the message text, built from the exception's source and message,
            ' tells them apart.
            Me._intErrorCode = -1006
            Me._strErrorMessage = "Error: " & objException.Source & " " & objException.Message
        End Try

        ' The result is True only if Send returned without throwing.
        SendEmail = b_return
    End Function
#End Region

End Class
