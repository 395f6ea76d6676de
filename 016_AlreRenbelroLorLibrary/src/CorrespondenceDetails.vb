Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' One CRM correspondence (a mail to or from a contact) in tbl_VCRMCorrespondence. Set
''' ConnectionString and the fields, then SetCorrepondenceDetails: a new row is written when no
''' row has this CorrespondenceID (an empty ID gets a new one), otherwise the row is updated.
''' </summary>
Public Class CorrespondenceDetails

    Public Property ConnectionString As String
    Public Property CorrespondenceID As Guid
    Public Property ContactID As Guid
    Public Property OrganizationID As Guid
    Public Property MailFrom As String = ""
    Public Property MailTo As String = ""
    Public Property MailCc As String = ""
    Public Property Subject As String = ""
    Public Property Message As String = ""
    Public Property SendMail As Boolean
    Public Property IsUnread As Boolean
    Public Property CorrespondenceActionID As Integer
    Public Property CreatedBy As Integer
    Public Property LastUpdatedBy As Integer
    Public Property PerformedOn As DateTime

    Public Function SetCorrepondenceDetails() As Boolean
        Dim db As New SqlDatabase(ConnectionString)
        Dim strSQL As String

        If CorrespondenceID = Guid.Empty Then CorrespondenceID = Guid.NewGuid

        Dim cmdCount As DbCommand = db.GetSqlStringCommand("SELECT COUNT(*) FROM tbl_VCRMCorrespondence WHERE CorrespondenceID = @CorrespondenceID")
        db.AddInParameter(cmdCount, "@CorrespondenceID", DbType.Guid, CorrespondenceID)
        If CInt(db.ExecuteScalar(cmdCount)) = 0 Then
            strSQL = "INSERT INTO tbl_VCRMCorrespondence (CorrespondenceID, ContactID, OrganizationID, MailFrom, MailTo, MailCc, Subject, Message, SendMail, IsUnread, CorrespondenceActionID, CreatedBy, LastUpdatedBy, PerformedOn, DateEntered, LastUpdated) " &
                     "VALUES (@CorrespondenceID, @ContactID, @OrganizationID, @MailFrom, @MailTo, @MailCc, @Subject, @Message, @SendMail, @IsUnread, @CorrespondenceActionID, @CreatedBy, @LastUpdatedBy, @PerformedOn, GETDATE(), GETDATE())"
        Else
            strSQL = "UPDATE tbl_VCRMCorrespondence SET ContactID = @ContactID, OrganizationID = @OrganizationID, MailFrom = @MailFrom, MailTo = @MailTo, MailCc = @MailCc, Subject = @Subject, Message = @Message, SendMail = @SendMail, IsUnread = @IsUnread, " &
                     "CorrespondenceActionID = @CorrespondenceActionID, LastUpdatedBy = @LastUpdatedBy, PerformedOn = @PerformedOn, LastUpdated = GETDATE() WHERE CorrespondenceID = @CorrespondenceID"
        End If

        Dim cmdSave As DbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmdSave, "@CorrespondenceID", DbType.Guid, CorrespondenceID)
        db.AddInParameter(cmdSave, "@ContactID", DbType.Guid, If(ContactID = Guid.Empty, CObj(DBNull.Value), ContactID))
        db.AddInParameter(cmdSave, "@OrganizationID", DbType.Guid, If(OrganizationID = Guid.Empty, CObj(DBNull.Value), OrganizationID))
        db.AddInParameter(cmdSave, "@MailFrom", DbType.String, MailFrom)
        db.AddInParameter(cmdSave, "@MailTo", DbType.String, MailTo)
        db.AddInParameter(cmdSave, "@MailCc", DbType.String, MailCc)
        db.AddInParameter(cmdSave, "@Subject", DbType.String, Subject)
        db.AddInParameter(cmdSave, "@Message", DbType.String, Message)
        db.AddInParameter(cmdSave, "@SendMail", DbType.Boolean, SendMail)
        db.AddInParameter(cmdSave, "@IsUnread", DbType.Boolean, IsUnread)
        db.AddInParameter(cmdSave, "@CorrespondenceActionID", DbType.Int32, CorrespondenceActionID)
        db.AddInParameter(cmdSave, "@CreatedBy", DbType.Int32, CreatedBy)
        db.AddInParameter(cmdSave, "@LastUpdatedBy", DbType.Int32, LastUpdatedBy)
        db.AddInParameter(cmdSave, "@PerformedOn", DbType.DateTime, PerformedOn)
        Return db.ExecuteNonQuery(cmdSave) > 0
    End Function

End Class
