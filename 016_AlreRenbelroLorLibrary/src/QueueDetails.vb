Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Holds one row of tbl_Queues: its addresses, signature, own SMTP account and the subject and
''' message templates of the queue's mails. Set ConnectionString and QueueID before calling
''' GetQueueDetails.
''' </summary>
Public Class QueueDetails

    Public Property ConnectionString As String
    Public Property QueueID As Integer
    Public Property QueueName As String
    Public Property PrimaryDisplayName As String
    Public Property PrimaryAddress As String
    Public Property SecondaryAddress As String
    Public Property QueueSignature As String
    Public Property Timezone As String
    Public Property EnableClientAccess As Boolean

    ' the queue's own outgoing mail account, used while SMTPStatus is True
    Public Property SMTPStatus As Boolean
    Public Property SMTPProtocol As Integer
    Public Property SMTPServers As String
    Public Property SMTPAccount As String
    Public Property SMTPPassword As String
    Public Property SMTPPort As Integer
    Public Property SMTPAuthentication As Integer
    Public Property SMTPSSLTLS As Integer
    Public Property SMTPStartTLS As Boolean

    ' mail templates, each a Subject and Message column pair of the same name
    Public Property OpenSubject As String
    Public Property OpenMessage As String
    Public Property CAASubject As String
    Public Property CAAMessage As String
    Public Property ANSubject As String
    Public Property ANMessage As String
    Public Property AWPNSubject As String
    Public Property AWPNMessage As String
    Public Property AWRPNSubject As String
    Public Property AWRPNMessage As String
    Public Property QWSubject As String
    Public Property QWMessage As String
    Public Property GWSubject As String
    Public Property GWMessage As String
    Public Property CWSubject As String
    Public Property CWMessage As String
    Public Property ProblemQWSubject As String
    Public Property ProblemQWMessage As String
    Public Property ProblemGWSubject As String
    Public Property ProblemGWMessage As String
    Public Property ProblemPWSubject As String
    Public Property ProblemPWMessage As String
    Public Property ChangeRequestQWSubject As String
    Public Property ChangeRequestQWMessage As String
    Public Property ChangeRequestGWSubject As String
    Public Property ChangeRequestGWMessage As String
    Public Property ChangeRequestCRWSubject As String
    Public Property ChangeRequestCRWMessage As String
    Public Property ChangeRequestApproverNotificationSubject As String
    Public Property ChangeRequestApproverNotificationMessage As String
    Public Property ESubject As String
    Public Property EMessage As String
    Public Property AENSubject As String
    Public Property AENMessage As String
    Public Property DDSubject As String
    Public Property DDMessage As String
    Public Property ESDSubject As String
    Public Property ESDMessage As String
    Public Property WNSubject As String
    Public Property WNMessage As String

    ' retrieves details for the queue QueueID.
    ' returns = true if the queue was found.
    Public Function GetQueueDetails() As Boolean

        Dim db As SqlDatabase = New SqlDatabase(ConnectionString)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand("SELECT * FROM tbl_Queues WHERE QueueID = @QueueID")
        Dim dr As SqlDataReader
        Dim blnSuccess As Boolean = False

        db.AddInParameter(dbCommand, "QueueID", SqlDbType.Int, QueueID)
        dr = db.ExecuteReader(dbCommand)
        If dr.Read Then
            blnSuccess = True
            ' Every String property not set above is filled from the column of its own name.
            For Each oProperty As System.Reflection.PropertyInfo In Me.GetType.GetProperties
                If oProperty.PropertyType Is GetType(String) AndAlso oProperty.Name <> "ConnectionString" Then
                    oProperty.SetValue(Me, "" & dr.Item(oProperty.Name), Nothing)
                End If
            Next
            EnableClientAccess = ReadBoolean(dr, "EnableClientAccess")
            SMTPStatus = ReadBoolean(dr, "SMTPStatus")
            SMTPStartTLS = ReadBoolean(dr, "SMTPStartTLS")
            SMTPProtocol = ReadInteger(dr, "SMTPProtocol")
            SMTPPort = ReadInteger(dr, "SMTPPort")
            SMTPAuthentication = ReadInteger(dr, "SMTPAuthentication")
            SMTPSSLTLS = ReadInteger(dr, "SMTPSSLTLS")
        End If
        dr.Close()
        dr = Nothing
        Return blnSuccess

    End Function

    Private Function ReadBoolean(ByVal dr As SqlDataReader, ByVal strColumn As String) As Boolean
        If IsDBNull(dr.Item(strColumn)) Then Return False
        Return CType(dr.Item(strColumn), Boolean)
    End Function

    Private Function ReadInteger(ByVal dr As SqlDataReader, ByVal strColumn As String) As Integer
        If IsDBNull(dr.Item(strColumn)) Then Return 0
        Return CType(dr.Item(strColumn), Integer)
    End Function

End Class
