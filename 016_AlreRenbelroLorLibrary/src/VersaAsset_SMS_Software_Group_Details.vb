' Loads and saves one row of tbl_VersaAsset_SMS_Software_Group keyed by AssetID, holding product
' name and version alongside storage and license settings. Callers set ConnectionString and
' AssetID, then call Get_Details to fill the fields from the row or Set_Details to insert or
' update the row from them. Unlike VersaAsset_SMS_Software_Details, product name and version live
' in this table and can be written, and no license file list is kept.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class VersaAsset_SMS_Software_Group_Details
#Region "Declarations"
    ''' <summary>
    ''' Used to build a new SqlDatabase in each method, so it must be set before Get_Details or
    ''' Set_Details runs.
    ''' </summary>
    Private strConnectionString As String
    Private intAssetID As Integer
    Private intProductID As Integer
    Private strProductName As String
    Private strProductVersion As String
    Private strStorageName As String
    Private strStorageLocation As String
    Private strLicenseType As String
    Private strLicenseKeys As String
    Private intMediaQuantity As Integer
    Private intLicenses As Integer
    ''' <summary>
    ''' Filled only by Get_Details; Set_Details saves the value already in the row through a
    ''' same-named local instead.
    ''' </summary>
    Private intLicensesDetected As Integer
    Private blnCheckLicenses As Boolean
#End Region

#Region "Properties"
    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set (ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property

    Public Property AssetID() As Integer
        Get
            Return intAssetID
        End Get
        Set (ByVal Value As Integer)
            intAssetID = Value
        End Set
    End Property

    Public Property ProductID() As Integer
        Get
            Return intProductID
        End Get
        Set (ByVal Value As Integer)
            intProductID = Value
        End Set
    End Property

    ''' <summary>
    ''' Writable here and saved by Set_Details, unlike the read-only ProductName of
    ''' VersaAsset_SMS_Software_Details.
    ''' </summary>
    Public Property ProductName() As String
        Get
            Return strProductName
        End Get
        Set (ByVal Value As String)
            strProductName = Value
        End Set
    End Property

    Public Property ProductVersion() As String
        Get
            Return strProductVersion
        End Get
        Set (ByVal Value As String)
            strProductVersion = Value
        End Set
    End Property

    Public Property StorageLocation() As String
        Get
            Return strStorageLocation
        End Get
        Set (ByVal Value As String)
            strStorageLocation = Value
        End Set
    End Property

    Public Property StorageName() As String
        Get
            Return strStorageName
        End Get
        Set (ByVal Value As String)
            strStorageName = Value
        End Set
    End Property

    Public Property LicenseType() As String
        Get
            Return strLicenseType
        End Get
        Set (ByVal Value As String)
            strLicenseType = Value
        End Set
    End Property

    Public Property LicenseKeys() As String
        Get
            Return strLicenseKeys
        End Get
        Set (ByVal Value As String)
            strLicenseKeys = Value
        End Set
    End Property

    Public Property MediaQuantity() As Integer
        Get
            Return intMediaQuantity
        End Get
        Set (ByVal Value As Integer)
            intMediaQuantity = Value
        End Set
    End Property

    Public ReadOnly Property LicensesDetected() As Integer
        Get
            Return intLicensesDetected
        End Get
    End Property

    Public Property Licenses() As Integer
        Get
            Return intLicenses
        End Get
        Set (ByVal Value As Integer)
            intLicenses = Value
        End Set
    End Property

    Public Property CheckLicenses() As Boolean
        Get
            Return blnCheckLicenses
        End Get
        Set (ByVal Value As Boolean)
            blnCheckLicenses = Value
        End Set
    End Property
#End Region

#Region "Functions"
    ''' <summary>
    ''' One query supplies every field, so True means the group row for AssetID exists. Null string
    ''' columns leave the previous field values untouched, while the counts fall back to 0 and
    ''' CheckLicenses to False.
    ''' </summary>
    Public Function Get_Details() As Boolean
        Dim strSQL As String
        Dim blnReturn As Boolean = False

        Dim sqlDB As New SqlDatabase(strConnectionString)
        Dim rdr As SqlDataReader

        strSQL = "SELECT " & _
                        "ProductName, ProductVersion, " & _
                        "StorageName, StorageLocation, LicenseType, " & _
                        "Licenses, LicensesDetected, LicenseKeys, " & _
                        "MediaQuantity, CheckLicenses " & _
                 "FROM tbl_VersaAsset_SMS_Software_Group " & _
                 "WHERE AssetID = " & intAssetID.ToString()

        rdr = sqlDB.ExecuteReader(CommandType.Text, strSQL)

        If rdr.Read() Then
            blnReturn = True
            If Not IsDBNull(rdr("ProductName")) Then strProductName = CStr(rdr("ProductName"))
            If Not IsDBNull(rdr("ProductVersion")) Then strProductVersion = CStr(rdr("ProductVersion"))
            If Not IsDBNull(rdr("StorageName")) Then strStorageName = CStr(rdr("StorageName"))
            If Not IsDBNull(rdr("StorageLocation")) Then strStorageLocation = CStr(rdr("StorageLocation"))
            If Not IsDBNull(rdr("LicenseType")) Then strLicenseType = CStr(rdr("LicenseType"))
            If Not IsDBNull(rdr("LicenseKeys")) Then strLicenseKeys = CStr(rdr("LicenseKeys"))
            If Not IsDBNull(rdr("Licenses")) Then
                intLicenses = CInt(rdr("Licenses"))
            Else
                intLicenses = 0
            End If
            If Not IsDBNull(rdr("LicensesDetected")) Then
                intLicensesDetected = CInt(rdr("LicensesDetected"))
            Else
                intLicensesDetected = 0
            End If
            If Not IsDBNull(rdr("MediaQuantity")) Then
                intMediaQuantity = CInt(rdr("MediaQuantity"))
            Else
                intMediaQuantity = 0
            End If
            If Not IsDBNull(rdr("CheckLicenses")) Then
                blnCheckLicenses = CBool(rdr("CheckLicenses"))
            Else
                blnCheckLicenses = False
            End If
        End If

        rdr.Close() : rdr = Nothing

        Return blnReturn

    End Function

    ''' <summary>
    ''' Checks for an existing row by AssetID, then builds an INSERT or an UPDATE. Counts and the
    ''' Boolean are written as literals in the SQL text, and the six string fields are passed as
    ''' named parameters. Returns True only when at least one row is affected.
    ''' </summary>
    Public Function Set_Details() As Boolean
        Dim strSQL As String
        Dim strFieldList As String, strValueList As String
        ' Shadows the field: it holds the count already stored in the row, or 0 for a new row, and
        ' that value is what gets written back.
        Dim intLicensesDetected As Integer = 0
        Dim blnReturn As Boolean = False, blnSuccess As Boolean

        Dim sqlDB As New SqlDatabase(strConnectionString)
        Dim rdr As SqlDataReader
        Dim cmd As DbCommand

        'Check to see if Asset ID exists in Software Table
        strSQL = "SELECT " & _
                      "LicensesDetected " & _
                "FROM tbl_VersaAsset_SMS_Software_Group " & _
                 "WHERE AssetID = " & intAssetID.ToString()

        rdr = sqlDB.ExecuteReader(CommandType.Text, strSQL)
        ' Existence of the row selects UPDATE; blnReturn is only this switch, and the result comes
        ' from blnSuccess.
        If rdr.Read() Then
            'Record exists for this asset, keep track of  current Licenses Detected  
            blnReturn = True
            If Not IsDBNull(rdr("LicensesDetected")) Then
                intLicensesDetected = CInt(rdr("LicensesDetected"))
            End If
        End If

        rdr.Close() : rdr = Nothing

        If Not blnReturn Then
            'INSERT FUNCTION
            strFieldList = "(" & _
                                "AssetID, " & _
                                "ProductName, " & _
                                "ProductVersion, " & _
                                "StorageName, " & _
                                "StorageLocation, " & _
                                "LicenseType, " & _
                                "MediaQuantity, " & _
                                "Licenses, " & _
                                "LicensesDetected, " & _
                                "LicenseKeys, " & _
                                "CheckLicenses" & _
                            ")"

            ' Must match strFieldList in order. For example, AssetID 7 with 1 media, 10 licenses,
            ' no existing row and CheckLicenses False yields (7, @ProductName, @ProductVersion,
            ' @StorageName, @StorageLocation, @LicenseType, 1, 10, 0, @LicenseKeys, 0).
            strValueList = "(" & _
                                intAssetID.ToString() & ", " & _
                                "@ProductName, " & _
                                "@ProductVersion, " & _
                                "@StorageName, " & _
                                "@StorageLocation, " & _
                                "@LicenseType, " & _
                                intMediaQuantity.ToString() & ", " & _
                                intLicenses.ToString() & ", " & _
                                intLicensesDetected.ToString() & ", " & _
                                "@LicenseKeys, " & _
                                DBBoolean(blnCheckLicenses) & _
                            ")"

            strSQL = "INSERT INTO tbl_VersaAsset_SMS_Software_Group " & _
                        strFieldList & " VALUES " & strValueList

        Else
            'UPDATE FUNCTION
            strSQL = "UPDATE tbl_VersaAsset_SMS_Software_Group Set " & _
                            "ProductName = @ProductName, " & _
                            "ProductVersion = @ProductVersion, " & _
                            "StorageName = @StorageName, " & _
                            "StorageLocation = @StorageLocation, " & _
                            "LicenseType = @LicenseType, " & _
                            "MediaQuantity = " & intMediaQuantity.ToString() & ", " & _
                            "Licenses = " & intLicenses.ToString() & ", " & _
                            "LicensesDetected = " & intLicensesDetected.ToString() & ", " & _
                            "LicenseKeys = @LicenseKeys, " & _
                            "CheckLicenses = " & DBBoolean(blnCheckLicenses) & _
                    "WHERE AssetID = " & intAssetID.ToString()
        End If

        ' The same six parameter names appear in both statements, so one set of parameters serves
        ' either branch.
        cmd = sqlDB.GetSqlStringCommand(strSQL)
        ' Nothing becomes an empty string, so an unset name or version is saved as empty text
        ' rather than null.
        sqlDB.AddInParameter(cmd, "@ProductName", DbType.String, If(strProductName, ""))
        sqlDB.AddInParameter(cmd, "@ProductVersion", DbType.String, If(strProductVersion, ""))
        sqlDB.AddInParameter(cmd, "@StorageName", DbType.String, If(strStorageName, ""))
        sqlDB.AddInParameter(cmd, "@StorageLocation", DbType.String, If(strStorageLocation, ""))
        sqlDB.AddInParameter(cmd, "@LicenseType", DbType.String, If(strLicenseType, ""))
        sqlDB.AddInParameter(cmd, "@LicenseKeys", DbType.String, If(strLicenseKeys, ""))

        ' Zero affected rows gives False; exceptions from the database are not caught and reach
        ' the caller.
        If sqlDB.ExecuteNonQuery(cmd) > 0 Then
            blnSuccess = True
        Else
            blnSuccess = False
        End If

        sqlDB = Nothing

        Return blnSuccess

    End Function

    ''' <summary>
    ''' True gives "1" and False gives "0", embedded as a bit literal in the SQL built by
    ''' Set_Details.
    ''' </summary>
    Public Shared Function DBBoolean(ByVal blnIn As Boolean) As String
        If blnIn = True Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
#End Region
End Class
