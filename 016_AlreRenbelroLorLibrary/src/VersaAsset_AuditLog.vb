Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Writes one audit entry of an asset to tbl_VersaAssetsAuditLog. Set ConnectionString first.
''' </summary>
Public Class VersaAsset_AuditLog

    Public Property ConnectionString As String

    Public Function Update_AuditLog(ByVal intAssetID As Integer, ByVal intSiteID As Integer, ByVal intAuditTypeID As Integer, ByVal intLoggedByID As Integer, ByVal strDescription As String) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(ConnectionString)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand("INSERT INTO tbl_VersaAssetsAuditLog (AssetID, SiteID, AuditTypeID, AuditDate, LoggedByID, Description) " & _
                                                                   "VALUES (@AssetID, @SiteID, @AuditTypeID, @AuditDate, @LoggedByID, @Description)")
        db.AddInParameter(dbCommand, "AssetID", SqlDbType.Int, intAssetID)
        db.AddInParameter(dbCommand, "SiteID", SqlDbType.Int, intSiteID)
        db.AddInParameter(dbCommand, "AuditTypeID", SqlDbType.Int, intAuditTypeID)
        db.AddInParameter(dbCommand, "AuditDate", SqlDbType.DateTime, Now)
        db.AddInParameter(dbCommand, "LoggedByID", SqlDbType.Int, intLoggedByID)
        db.AddInParameter(dbCommand, "Description", SqlDbType.NVarChar, strDescription)
        Return db.ExecuteNonQuery(dbCommand) = 1
    End Function

End Class

Namespace Global.AlreRen.VersaEnums.VersaSRS

    ' the part of an asset an audit entry tells of (20 is an agent's software scan, see the
    ' assets web service)
    Public Enum eVersaSRSAssetsAuditLogType
        AssetDisplayID = 1
        AssetTag
        AssetType
        AssetManufacturer
        AssetStatus
        AssetQuantity
        AssetSMSQuantity
        AssetSerialNumber
        AssetModel
        AssetLocation
        AssetConfiguration
        AssetNotes
        AssetComputerName
        AssetPurchaseSaleDetails
        AssetFinancialValues
        AssetLeaseDetails
        AssetWarrantyDetails
        AssetAssignedTo
    End Enum

End Namespace
