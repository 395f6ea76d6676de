''' <summary>
''' The monitor's members of obnoTia's MailOutUtils (018_obnoTia/src/MailOutUtils.vb, built into
''' this service as well): the log file under the name the monitor uses, and recipients for an
''' SMTP message alone.
''' </summary>
Partial Public Class MailOutUtils

    Property LogFile() As String
        Get
            Return LogFilename
        End Get
        Set(ByVal value As String)
            LogFilename = value
        End Set
    End Property

    Public Sub AddRecipients(ByRef objMsg As Quiksoft.EasyMail.SMTP.EmailMessage, ByVal strToList As String, ByVal strCCList As String, ByVal strBCCList As String)
        AddRecipients(objMsg, Nothing, strToList, strCCList, strBCCList, False, "")
    End Sub

End Class
