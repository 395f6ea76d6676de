Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Sheet templates (tbl_SheetTemplates); a record template names the sheets that a new record gets.
''' </summary>
Public Class versaSheetTemplateDetails
    Public Property ConnectionString As String
End Class

''' <summary>
''' The sheets attached to records (tbl_RecordSheets).
''' </summary>
Public Class versaSheetDetails
    Public Property ConnectionString As String

    ''' <summary>
    ''' Adds a sheet from the template to the record and returns the number of rows added.
    ''' intSheetID 0 is a new sheet; intUserID is the user it is added for.
    ''' </summary>
    Public Function Add_Sheet(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intSheetTemplateID As Integer, ByVal intSheetID As Integer, ByVal intUserID As Integer, ByVal intRegionID As Integer) As Integer
        Dim db As New SqlDatabase(ConnectionString)
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand("INSERT INTO tbl_RecordSheets (RecordID, RecordTypeID, SheetTemplateID, SheetID, CreatedBy, RegionID, DateEntered) VALUES (@RecordID, @RecordTypeID, @SheetTemplateID, @SheetID, @CreatedBy, @RegionID, @DateEntered)")
        db.AddInParameter(cmd, "RecordID", SqlDbType.Int, intRecordID)
        db.AddInParameter(cmd, "RecordTypeID", SqlDbType.Int, intRecordTypeID)
        db.AddInParameter(cmd, "SheetTemplateID", SqlDbType.Int, intSheetTemplateID)
        db.AddInParameter(cmd, "SheetID", SqlDbType.Int, intSheetID)
        db.AddInParameter(cmd, "CreatedBy", SqlDbType.Int, intUserID)
        db.AddInParameter(cmd, "RegionID", SqlDbType.Int, intRegionID)
        db.AddInParameter(cmd, "DateEntered", SqlDbType.DateTime, Now)
        Return db.ExecuteNonQuery(cmd)
    End Function
End Class
