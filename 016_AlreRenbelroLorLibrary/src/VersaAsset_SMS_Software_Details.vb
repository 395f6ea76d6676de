' Loads and saves one asset's software storage and license record, taking product name and version
' from SoftwareProduct and the other values from tbl_VersaAsset_SMS_Software. Callers set
' ConnectionString, AssetID and, for product data and distribution, ProductID. They then call
' Get_Details to fill the fields, or Set_Details to insert or update the asset row from them.
' SoftwareDistribution turns the stored comma-separated LicenseFiles names into file IDs for the
' product and returns the distinct clients whose inventory holds any of them. Each method opens
' its own SqlDatabase from the connection string, so calls share only the instance fields.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class VersaAsset_SMS_Software_Details
#Region "Declarations"
    ''' <summary>
    ''' Passed to a new SqlDatabase in every method, so it must be set before Get_Details,
    ''' Set_Details or SoftwareDistribution is called.
    ''' </summary>
    Private strConnectionString As String
    Private intAssetID As Integer
    Private intProductID As Integer
    Private strProductName As String
    Private strProductVersion As String
    Private strStorageName As String
    Private strStorageLocation As String
    Private strLicenseType As String
    ''' <summary>
    ''' Comma-separated file names such as "file1, file2"; SoftwareDistribution splits this on
    ''' commas and trims each entry.
    ''' </summary>
    Private strLicenseFiles As String
    Private strLicenseKeys As String
    Private intMediaQuantity As Integer
    Private intLicenses As Integer
    ''' <summary>
    ''' Filled only from the database by Get_Details; Set_Details writes back the stored value
    ''' through a local of the same name, so this field never reaches the database.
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
    ''' Read-only: filled only by Get_Details from the SoftwareProduct row for ProductID, and never
    ''' saved by Set_Details.
    ''' </summary>
    Public ReadOnly Property ProductName() As String
        Get
            Return strProductName
        End Get
    End Property

    Public ReadOnly Property ProductVersion() As String
        Get
            Return strProductVersion
        End Get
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

    Public Property LicenseFiles() As String
        Get
            Return strLicenseFiles
        End Get
        Set (ByVal Value As String)
            strLicenseFiles = Value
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

    ''' <summary>
    ''' Read-only, so callers cannot change the stored count; Set_Details keeps whatever value the
    ''' row already holds.
    ''' </summary>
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
    ''' Runs two independent queries, one keyed on ProductID and one on AssetID, and returns True if
    ''' either finds a row. True therefore does not mean both records exist. String fields are
    ''' assigned only when their column is non-null, so a null column leaves the previous value in
    ''' place, while the counts and CheckLicenses fall back to 0 and False.
    ''' </summary>
    Public Function Get_Details() As Boolean
        Dim strSQL As String
        Dim blnReturn As Boolean = False

        Dim sqlDB As New SqlDatabase(strConnectionString)
        Dim rdr As SqlDataReader


        '----------------------------------------------
        'Get Software Product Information
        '----------------------------------------------
        strSQL = "SELECT " & _
                        "ProductName, ProductVersion " & _
                 "FROM SoftwareProduct " & _
                 "WHERE ProductId = " & intProductID.ToString()

        rdr = sqlDB.ExecuteReader(CommandType.Text, strSQL)

        If rdr.Read() Then
            blnReturn = True
            If Not IsDBNull(rdr("ProductName")) Then strProductName = CStr(rdr("ProductName"))
            If Not IsDBNull(rdr("ProductVersion")) Then strProductVersion = CStr(rdr("ProductVersion"))
        End If
        rdr.Close()
        '----------------------------------------------

        strSQL = "SELECT " & _
                        "StorageName, StorageLocation, LicenseType, " & _
                        "Licenses, LicensesDetected, LicenseFiles, LicenseKeys, " & _
                        "MediaQuantity, CheckLicenses " & _
                 "FROM tbl_VersaAsset_SMS_Software " & _
                 "WHERE AssetID = " & intAssetID.ToString()

        ' If no asset row exists, this whole block is skipped and every asset field keeps its
        ' earlier value.
        rdr = sqlDB.ExecuteReader(CommandType.Text, strSQL)

        If rdr.Read() Then
            blnReturn = True
            If Not IsDBNull(rdr("StorageName")) Then strStorageName = CStr(rdr("StorageName"))
            If Not IsDBNull(rdr("StorageLocation")) Then strStorageLocation = CStr(rdr("StorageLocation"))
            If Not IsDBNull(rdr("LicenseType")) Then strLicenseType = CStr(rdr("LicenseType"))
            If Not IsDBNull(rdr("LicenseFiles")) Then strLicenseFiles = CStr(rdr("LicenseFiles"))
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
    ''' Upserts the asset row: it checks whether a row exists for AssetID, then builds either an
    ''' INSERT or an UPDATE from the current fields. Counts and the Boolean are written into the SQL
    ''' text, while the five string fields go through named parameters. Returns True only when
    ''' ExecuteNonQuery reports at least one affected row.
    ''' </summary>
    Public Function Set_Details() As Boolean
        Dim strSQL As String
        Dim strFieldList As String, strValueList As String
        ' This local shadows the field of the same name and holds the count already stored in the
        ' row, or 0 when there is no row. That value is what gets written, so the saved
        ' LicensesDetected is never changed by this method.
        Dim intLicensesDetected As Integer = 0
        Dim blnReturn As Boolean = False, blnSuccess As Boolean

        Dim sqlDB As New SqlDatabase(strConnectionString)
        Dim rdr As SqlDataReader
        Dim cmd As DbCommand

        'Check to see if Asset ID exists in Software Table
        strSQL = "SELECT " & _
                      "LicensesDetected " & _
                "FROM tbl_VersaAsset_SMS_Software " & _
                 "WHERE AssetID = " & intAssetID.ToString()

        rdr = sqlDB.ExecuteReader(CommandType.Text, strSQL)
        ' blnReturn here only records that the row exists, which chooses UPDATE over INSERT; the
        ' method's result comes from blnSuccess.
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
                                "StorageName, " & _
                                "StorageLocation, " & _
                                "LicenseType, " & _
                                "MediaQuantity, " & _
                                "Licenses, " & _
                                "LicensesDetected, " & _
                                "LicenseFiles, " & _
                                "LicenseKeys, " & _
                                "CheckLicenses" & _
                            ")"

            ' Values must line up with strFieldList column for column. For example, AssetID 42
            ' with 2 media, 5 licenses, no existing row and CheckLicenses True gives (42,
            ' @StorageName, @StorageLocation, @LicenseType, 2, 5, 0, @LicenseFiles, @LicenseKeys,
            ' 1).
            strValueList = "(" & _
                                intAssetID.ToString() & ", " & _
                                "@StorageName, " & _
                                "@StorageLocation, " & _
                                "@LicenseType, " & _
                                intMediaQuantity.ToString() & ", " & _
                                intLicenses.ToString() & ", " & _
                                intLicensesDetected.ToString() & ", " & _
                                "@LicenseFiles, " & _
                                "@LicenseKeys, " & _
                                DBBoolean(blnCheckLicenses) & _
                            ")"

            strSQL = "INSERT INTO tbl_VersaAsset_SMS_Software " & _
                        strFieldList & " VALUES " & strValueList

        Else
            'UPDATE FUNCTION
            strSQL = "UPDATE tbl_VersaAsset_SMS_Software Set " & _
                            "StorageName = @StorageName, " & _
                            "StorageLocation = @StorageLocation, " & _
                            "LicenseType = @LicenseType, " & _
                            "MediaQuantity = " & intMediaQuantity.ToString() & ", " & _
                            "Licenses = " & intLicenses.ToString() & ", " & _
                            "LicensesDetected = " & intLicensesDetected.ToString() & ", " & _
                            "LicenseFiles = @LicenseFiles, " & _
                            "LicenseKeys = @LicenseKeys, " & _
                            "CheckLicenses = " & DBBoolean(blnCheckLicenses) & _
                    "WHERE AssetID = " & intAssetID.ToString()
        End If

        cmd = sqlDB.GetSqlStringCommand(strSQL)
        ' If(x, "") sends an empty string when the field is Nothing, so unset properties are
        ' stored as empty text rather than null. Both branches use these same five names.
        sqlDB.AddInParameter(cmd, "@StorageName", DbType.String, If(strStorageName, ""))
        sqlDB.AddInParameter(cmd, "@StorageLocation", DbType.String, If(strStorageLocation, ""))
        sqlDB.AddInParameter(cmd, "@LicenseType", DbType.String, If(strLicenseType, ""))
        sqlDB.AddInParameter(cmd, "@LicenseFiles", DbType.String, If(strLicenseFiles, ""))
        sqlDB.AddInParameter(cmd, "@LicenseKeys", DbType.String, If(strLicenseKeys, ""))

        ' An UPDATE that matches no row gives 0 and a False result; database exceptions are not
        ' caught here and reach the caller.
        If sqlDB.ExecuteNonQuery(cmd) > 0 Then
            blnSuccess = True
        Else
            blnSuccess = False
        End If

        sqlDB = Nothing

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Returns an empty DataSet with no tables when the asset has no license files or none of the
    ''' names match a file of the product. Otherwise it returns one table of distinct ClientId
    ''' values. As a side effect, LicenseFiles is overwritten with the stored value.
    ''' </summary>
    Public Function SoftwareDistribution() As DataSet
        Dim dsFiles As DataSet, dsReturn As New DataSet
        Dim strSQL As String, strFileList As String
        Dim times As Integer

        Dim sqlDB As New SqlDatabase(strConnectionString)
        Dim rdr As SqlDataReader
        Dim cmdFiles As DbCommand

        'First, get a list of file IDs
        strSQL = "SELECT LicenseFiles FROM tbl_VersaAsset_SMS_Software WHERE AssetID = " & intAssetID.ToString()
        rdr = sqlDB.ExecuteReader(CommandType.Text, strSQL)
        ' When no row exists for the asset, strLicenseFiles keeps whatever it held before this
        ' call.
        If rdr.Read() Then
            If Not IsDBNull(rdr("LicenseFiles")) Then
                strLicenseFiles = CStr(rdr("LicenseFiles"))
            Else
                strLicenseFiles = ""
            End If
        End If
        rdr.Close() : rdr = Nothing

        ' In Visual Basic a Nothing string compares equal to "", so both null and empty lists skip
        ' the lookups.
        If strLicenseFiles <> "" Then
            ' Example: "a, b,c" splits into three entries and UBound gives 2. The loops below then
            ' build @File0, @File1 and @File2, bound to a, b and c after trimming.
            Dim arrFiles() As String = Split(strLicenseFiles, ",")
            Dim intFileCount As Integer = UBound(arrFiles)
            strFileList = ""

            'Get list of files associated with product
            strSQL = "SELECT FileId FROM SoftwareFile WHERE (ProductId = " & _
                        intProductID.ToString() & ") AND (FileName IN("
            For times = 0 To intFileCount
                If strFileList = "" Then
                    strFileList = "@File" & times.ToString()
                Else
                    strFileList = strFileList & ", @File" & times.ToString()
                End If
            Next
            strSQL = strSQL & strFileList & "))"

            cmdFiles = sqlDB.GetSqlStringCommand(strSQL)
            For times = 0 To intFileCount
                sqlDB.AddInParameter(cmdFiles, "@File" & times.ToString(), DbType.String, arrFiles(times).Trim())
            Next

            dsFiles = New DataSet
            dsFiles = sqlDB.ExecuteDataSet(cmdFiles)

            ' The matched file IDs are joined into the SQL text; for example, rows with FileId 7
            ' and 12 give "FileId IN(7, 12))".
            If dsFiles.Tables(0).Rows.Count <> 0 Then
                strFileList = ""
                'Grab all client IDs with a matching Product and a matching File Id
                strSQL = "SELECT DISTINCT ClientId FROM SoftwareInventory WHERE (ProductId = " & _
                            intProductID.ToString() & ") AND (FileId IN("
                For times = 0 To dsFiles.Tables(0).Rows.Count - 1
                    If strFileList = "" Then
                        strFileList = dsFiles.Tables(0).Rows(times)("FileId")
                    Else
                        strFileList = strFileList & ", " & dsFiles.Tables(0).Rows(times)("FileId")
                    End If
                Next
                strSQL = strSQL & strFileList & "))"

                ' Replaces the empty DataSet created at declaration, so the result holds a table
                ' only when files matched.
                dsReturn = sqlDB.ExecuteDataSet(CommandType.Text, strSQL)
            End If

            dsFiles.Dispose() : dsFiles = Nothing
        End If

        sqlDB = Nothing

        Return dsReturn

    End Function

    ''' <summary>
    ''' Converts a Boolean to the text "1" or "0" so Set_Details can write it straight into the SQL
    ''' as a bit value.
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
