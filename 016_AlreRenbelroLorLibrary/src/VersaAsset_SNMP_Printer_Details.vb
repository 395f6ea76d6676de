' Holds one printer's SNMP details, keyed by AssetID, and loads or saves them in
' tbl_VersaAsset_SNMP_Printer through the Enterprise Library SqlDatabase wrapper. Callers set
' ConnectionString and AssetID first. Get_Details then fills the fields from the matching row.
' Set_Details writes the current fields back, updating the row if one exists for that AssetID and
' inserting it otherwise. Both methods exchange only DeviceName, IPAddress, DeviceSpeed and
' TotalPageCount with the table; the collate, colour, duplex, media, orientation and share-name
' values are held in memory only by this class.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports System.Net

Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.Common

Public Class VersaAsset_SNMP_Printer_Details

    ''' <summary>
    ''' Both methods build a new SqlDatabase from this value on each call, so it must be set before
    ''' either Get_Details or Set_Details runs.
    ''' </summary>
    Private strConnectionString As String

    ''' <summary>
    ''' Used as the key in every WHERE clause and as the inserted key; an AssetID with no row makes
    ''' Get_Details return False and Set_Details insert.
    ''' </summary>
    Private intAssetID As Integer

    Private strDeviceName As String
    Private strIPAddress As String
    Private intTotalPageCount As Integer
    Private strDeviceSpeed As String
    Private blnPrintCollate As Boolean
    Private blnPrintColour As Boolean
    Private blnDuplexSupported As Boolean
    Private strMediaSupported As String
    Private strOrientationsSupported As String
    Private strSharedName As String


    Public Property ConnectionString() As String
        Get
            Return Me.strConnectionString
        End Get
        Set(value As String)
            Me.strConnectionString = value
        End Set
    End Property

    Public Property AssetID() As Integer
        Get
            Return Me.intAssetID
        End Get
        Set(value As Integer)
            Me.intAssetID = value
        End Set
    End Property

    Public Property DeviceName() As String
        Get
            Return Me.strDeviceName
        End Get
        Set(value As String)
            Me.strDeviceName = value
        End Set
    End Property
    Public Property IPAddress() As String
        Get
            Return Me.strIPAddress
        End Get
        Set(value As String)
            Me.strIPAddress = value
        End Set
    End Property
    Public Property TotalPageCount() As Integer
        Get
            Return Me.intTotalPageCount
        End Get
        Set(value As Integer)
            Me.intTotalPageCount = value
        End Set
    End Property
    Public Property DeviceSpeed() As String
        Get
            Return Me.strDeviceSpeed
        End Get
        Set(value As String)
            Me.strDeviceSpeed = value
        End Set
    End Property
    Public Property PrintCollate() As Boolean
        Get
            Return Me.blnPrintCollate
        End Get
        Set(value As Boolean)
            Me.blnPrintCollate = value
        End Set
    End Property
    Public Property PrintColour() As Boolean
        Get
            Return Me.blnPrintColour
        End Get
        Set(value As Boolean)
            Me.blnPrintColour = value
        End Set
    End Property
    Public Property DuplexSupported() As Boolean
        Get
            Return Me.blnDuplexSupported
        End Get
        Set(value As Boolean)
            Me.blnDuplexSupported = value
        End Set
    End Property
    Public Property MediaSupported() As String
        Get
            Return Me.strMediaSupported
        End Get
        Set(value As String)
            Me.strMediaSupported = value
        End Set
    End Property
    Public Property OrientationsSupported() As String
        Get
            Return Me.strOrientationsSupported
        End Get
        Set(value As String)
            Me.strOrientationsSupported = value
        End Set
    End Property
    Public Property SharedName() As String
        Get
            Return Me.strSharedName
        End Get
        Set(value As String)
            Me.strSharedName = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up the row for AssetID and copies its four columns into the fields, returning True
    ''' only if a row was read; with no row, every field keeps its earlier value.
    ''' </summary>
    Public Function Get_Details() As Boolean
        Dim strSQL As String
        Dim blnFound As Boolean = False
        Dim db As SqlDatabase = New SqlDatabase(strConnectionString)
        strSQL = "SELECT DeviceName, IPAddress, TotalPageCount, DeviceSpeed FROM tbl_VersaAsset_SNMP_Printer WHERE AssetID = @AssetID"
        Dim cmdSelect As DbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmdSelect, "AssetID", SqlDbType.Int, intAssetID)
        Dim drDetails As SqlDataReader = CType(db.ExecuteReader(cmdSelect), SqlDataReader)
        ' Only the first row is read; any further matches are ignored.
        If drDetails.Read() Then
            blnFound = True
            ' A NULL text column leaves the matching field as it was rather than clearing it, so a
            ' value set earlier by the caller or a previous load survives.
            If Not IsDBNull(drDetails("DeviceName")) Then
                strDeviceName = CStr(drDetails("DeviceName"))
            End If
            If Not IsDBNull(drDetails("IPAddress")) Then
                strIPAddress = CStr(drDetails("IPAddress"))
            End If
            If Not IsDBNull(drDetails("DeviceSpeed")) Then
                strDeviceSpeed = CStr(drDetails("DeviceSpeed"))
            End If
            ' Unlike the text columns, a NULL page count resets the field to 0, so a count from an
            ' earlier load is not kept.
            If Not IsDBNull(drDetails("TotalPageCount")) Then
                intTotalPageCount = CInt(drDetails("TotalPageCount"))
            Else
                intTotalPageCount = 0
            End If
        End If
        ' Closing the reader ends the read so its connection can be released before returning.
        drDetails.Close()
        drDetails = Nothing
        Return blnFound
    End Function

    ''' <summary>
    ''' Saves the four columns as an upsert: a separate existence query decides between UPDATE and
    ''' INSERT, so calling it twice for the same AssetID updates the row rather than adding a second
    ''' one.
    ''' </summary>
    Public Sub Set_Details()
        Dim strFields, strValues As String
        Dim db As SqlDatabase = New SqlDatabase(strConnectionString)
        Dim cmdSave As DbCommand
        Dim blnExists As Boolean = False
        Dim dbCheck As SqlDatabase = New SqlDatabase(strConnectionString)
        Dim strSQL As String = String.Empty
        ' Only whether a row comes back matters; the selected AssetID value itself is not read.
        strSQL = "SELECT AssetID FROM tbl_VersaAsset_SNMP_Printer WHERE AssetID = @AssetID"
        Dim cmdCheck As DbCommand = dbCheck.GetSqlStringCommand(strSQL)
        dbCheck.AddInParameter(cmdCheck, "AssetID", SqlDbType.Int, intAssetID)
        Dim drCheck As SqlDataReader = CType(dbCheck.ExecuteReader(cmdCheck), SqlDataReader)
        If drCheck.Read() Then
            blnExists = True
        End If
        drCheck.Close()
        ' Parameter names are given without the @ prefix; SqlDatabase adds it so they bind to the
        ' @ placeholders in the SQL text.
        If blnExists Then
            ' Every stored column is overwritten with the current field values, so call
            ' Get_Details first if only some fields should change.
            strSQL = "UPDATE tbl_VersaAsset_SNMP_Printer SET DeviceName = @DeviceName, IPAddress = @IPAddress, DeviceSpeed = @DeviceSpeed, TotalPageCount = @TotalPageCount  Where AssetID = @AssetID"
            cmdSave = db.GetSqlStringCommand(strSQL)
            db.AddInParameter(cmdSave, "DeviceName", SqlDbType.NVarChar, strDeviceName)
            db.AddInParameter(cmdSave, "IPAddress", SqlDbType.NVarChar, strIPAddress)
            db.AddInParameter(cmdSave, "DeviceSpeed", SqlDbType.NVarChar, strDeviceSpeed)
            db.AddInParameter(cmdSave, "TotalPageCount", SqlDbType.Int, intTotalPageCount)
            db.AddInParameter(cmdSave, "AssetID", SqlDbType.Int, intAssetID)
        Else
            ' AssetID is supplied explicitly so the new row carries the caller's key.
            strFields = "(AssetID, DeviceName, IPAddress, DeviceSpeed, TotalPageCount)"
            strValues = "(@AssetID, @DeviceName, @IPAddress, @DeviceSpeed, @TotalPageCount)"
            strSQL = "INSERT INTO tbl_VersaAsset_SNMP_Printer " & strFields & " VALUES " & strValues
            cmdSave = db.GetSqlStringCommand(strSQL)
            db.AddInParameter(cmdSave, "AssetID", SqlDbType.Int, intAssetID)
            db.AddInParameter(cmdSave, "DeviceName", SqlDbType.NVarChar, strDeviceName)
            db.AddInParameter(cmdSave, "IPAddress", SqlDbType.NVarChar, strIPAddress)
            db.AddInParameter(cmdSave, "DeviceSpeed", SqlDbType.NVarChar, strDeviceSpeed)
            db.AddInParameter(cmdSave, "TotalPageCount", SqlDbType.Int, intTotalPageCount)
        End If
        ' Runs whichever command the branch built; both use the same five parameters, bound by
        ' name, so their order of addition differs without effect.
        db.ExecuteNonQuery(cmdSave)
    End Sub

End Class
