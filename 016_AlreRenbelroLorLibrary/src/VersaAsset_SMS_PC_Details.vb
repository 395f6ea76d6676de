' Loads an inventory record for one machine from a SQL Server database and exposes it as read-only
' properties plus four typed lists: processors, disks, network adapters and video controllers. A
' caller sets ConnectionString and MachineID, then calls Get_Details, which runs eight queries
' keyed on that MachineID through the Enterprise Library SqlDatabase wrapper. The first four
' queries fill scalar fields from the first returned row only. The last four add one item per row,
' ordered by InstanceKey, to the matching nested collection. Get_Details does not empty those
' collections first, so a second call on the same instance appends every row again.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class VersaAsset_SMS_PC_Details

    ''' <summary>
    ''' Must be set through ConnectionString before Get_Details, which hands it to SqlDatabase when
    ''' it builds the database object.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' Key used in the WHERE clause of every query. It is an Integer turned to text with ToString,
    ''' so only digits and a possible minus sign are joined into the SQL.
    ''' </summary>
    Private intMachineID As Integer
    ''' <summary>
    ''' The scalar fields from here down are written only by Get_Details. A NULL column or a missing
    ''' row leaves a field unchanged, so on a fresh instance it stays Nothing or 0.
    ''' </summary>
    Private strComputerNumber As String
    Private strSerialNumber As String
    Private strModel As String
    Private strManufacturer As String
    Private strMonitorType As String
    Private strMonitorSize As String
    Private strLastLoggedOnUsername As String
    Private strSoundCard As String
    Private intPhysicalMemory As Integer
    ''' <summary>
    ''' The four collections are created with the instance and never replaced. The read-only
    ''' properties below therefore always hand back these same objects, and Get_Details fills them
    ''' in place.
    ''' </summary>
    Private colProcessorDetails As New ProcessorDetailsCollection
    Private colDiskDetails As New DiskDetailsCollection
    Private colNetworkDetails As New NetworkDetailsCollection
    Private colVideoDetails As New VideoDetailsCollection

    ''' <summary>
    ''' Typed list built on CollectionBase. The Add that takes an item is private, so outside code
    ''' appends only by passing field values and the collection builds the ProcessorDetail itself.
    ''' Insert and the Item setter still accept a ready-made object.
    ''' </summary>
    Public Class ProcessorDetailsCollection
        Inherits CollectionBase

        Private Sub Add(ByVal pd As ProcessorDetail)
            List.Add(pd)
        End Sub

        Public Sub Add(ByVal DeviceID As String, ByVal Manufacturer As String, ByVal Name As String, ByVal Version As String, ByVal CurrentClockSpeed As String)
            Add(New ProcessorDetail(DeviceID, Manufacturer, Name, Version, CurrentClockSpeed))
        End Sub

        ''' <summary>
        ''' Checks the index itself and throws a plain Exception instead of relying on the inner
        ''' list. With Count 3, index 3 fails because 3 &gt; 2, while index 2 removes the last item.
        ''' </summary>
        Public Sub Remove(ByVal index As Integer)

            If index > Count - 1 Or index < 0 Then
                Throw New Exception("Index out of bounds")
            Else
                List.RemoveAt(index)
            End If

        End Sub

        ''' <summary>
        ''' No bounds check here: an index below 0 or above Count is left to the inner list, which
        ''' throws ArgumentOutOfRangeException. An index equal to Count appends.
        ''' </summary>
        Public Sub Insert(ByVal index As Integer, ByVal pd As ProcessorDetail)
            List.Insert(index, pd)
        End Sub

        ''' <summary>
        ''' The cast holds for items placed through this class, because every way in takes a
        ''' ProcessorDetail.
        ''' </summary>
        Default Public Property Item(ByVal index As Integer) As ProcessorDetail
            Get
                Return CType(List(index), ProcessorDetail)
            End Get
            Set(ByVal Value As ProcessorDetail)
                List(index) = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Same pattern as ProcessorDetailsCollection, for network adapters. The public Add builds each
    ''' NetworkDetail from six values, and DHCPEnabled is passed as an Integer.
    ''' </summary>
    Public Class NetworkDetailsCollection
        Inherits CollectionBase

        Private Sub Add(ByVal nd As NetworkDetail)
            List.Add(nd)
        End Sub

        Public Sub Add(ByVal DefaultIPGateway As String, ByVal IPAddress As String, ByVal IPSubnet As String, ByVal MACAddress As String, ByVal DHCPServer As String, ByVal DHCPEnabled As Integer)
            Add(New NetworkDetail(DefaultIPGateway, IPAddress, IPSubnet, MACAddress, DHCPServer, DHCPEnabled))
        End Sub

        ''' <summary>
        ''' Same explicit range check as the other collections: valid indexes run from 0 to Count -
        ''' 1, and anything else throws a plain Exception.
        ''' </summary>
        Public Sub Remove(ByVal index As Integer)

            If index > Count - 1 Or index < 0 Then
                Throw New Exception("Index out of bounds")
            Else
                List.RemoveAt(index)
            End If

        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal nd As NetworkDetail)
            List.Insert(index, nd)
        End Sub

        Default Public Property Item(ByVal index As Integer) As NetworkDetail
            Get
                Return CType(List(index), NetworkDetail)
            End Get
            Set(ByVal Value As NetworkDetail)
                List(index) = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Same pattern for disks. The public Add takes the size as an Integer, so callers must already
    ''' have converted it.
    ''' </summary>
    Public Class DiskDetailsCollection
        Inherits CollectionBase

        Private Sub Add(ByVal dd As DiskDetail)
            List.Add(dd)
        End Sub

        Public Sub Add(ByVal DeviceID As String, ByVal InterfaceType As String, ByVal Size As Integer)
            Add(New DiskDetail(DeviceID, InterfaceType, Size))
        End Sub

        ''' <summary>
        ''' An empty collection has Count 0, so every index fails the check and throws.
        ''' </summary>
        Public Sub Remove(ByVal index As Integer)

            If index > Count - 1 Or index < 0 Then
                Throw New Exception("Index out of bounds")
            Else
                List.RemoveAt(index)
            End If

        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal dd As DiskDetail)
            List.Insert(index, dd)
        End Sub

        Default Public Property Item(ByVal index As Integer) As DiskDetail
            Get
                Return CType(List(index), DiskDetail)
            End Get
            Set(ByVal Value As DiskDetail)
                List(index) = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Same pattern for video controllers. The public Add takes the four numeric display values in
    ''' constructor order, with vertical resolution before refresh rate.
    ''' </summary>
    Public Class VideoDetailsCollection
        Inherits CollectionBase

        Private Sub Add(ByVal vd As VideoDetail)
            List.Add(vd)
        End Sub

        Public Sub Add(ByVal Description As String, ByVal VideoModeDescription As String, ByVal AdapterRAM As Integer, ByVal CurrentHorizontalResolution As Integer, ByVal CurrentVerticalResolution As Integer, ByVal CurrentRefreshRate As Integer)
            Add(New VideoDetail(Description, VideoModeDescription, AdapterRAM, CurrentHorizontalResolution, CurrentVerticalResolution, CurrentRefreshRate))
        End Sub

        Public Sub Remove(ByVal index As Integer)

            If index > Count - 1 Or index < 0 Then
                Throw New Exception("Index out of bounds")
            Else
                List.RemoveAt(index)
            End If

        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal vd As VideoDetail)
            List.Insert(index, vd)
        End Sub

        Default Public Property Item(ByVal index As Integer) As VideoDetail
            Get
                Return CType(List(index), VideoDetail)
            End Get
            Set(ByVal Value As VideoDetail)
                List(index) = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Holds one processor row. Every value, clock speed included, is kept as text, and Get_Details
    ''' passes an empty string for any NULL column.
    ''' </summary>
    Public Class ProcessorDetail
        Private strDeviceID As String
        Private strManufacturer As String
        Private strName As String
        Private strVersion As String
        Private strCurrentClockSpeed As String

        Public Property DeviceID() As String
            Get
                Return strDeviceID
            End Get
            Set(ByVal Value As String)
                strDeviceID = Value
            End Set
        End Property

        Public Property Manufacturer() As String
            Get
                Return strManufacturer
            End Get
            Set(ByVal Value As String)
                strManufacturer = Value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return strName
            End Get
            Set(ByVal Value As String)
                strName = Value
            End Set
        End Property

        Public Property Version() As String
            Get
                Return strVersion
            End Get
            Set(ByVal Value As String)
                strVersion = Value
            End Set
        End Property

        Public Property CurrentClockSpeed() As String
            Get
                Return strCurrentClockSpeed
            End Get
            Set(ByVal Value As String)
                strCurrentClockSpeed = Value
            End Set
        End Property

        Public Sub New(ByVal DeviceID As String, ByVal Manufacturer As String, ByVal Name As String, ByVal Version As String, ByVal CurrentClockSpeed As String)
            Me.DeviceID = DeviceID
            Me.Manufacturer = Manufacturer
            Me.Name = Name
            Me.Version = Version
            Me.CurrentClockSpeed = CurrentClockSpeed
        End Sub

    End Class

    ''' <summary>
    ''' Holds one network adapter row. DHCPEnabled is an Integer, and Get_Details stores 0 when the
    ''' column is NULL, so 0 does not tell a disabled adapter from a missing value.
    ''' </summary>
    Public Class NetworkDetail
        Private strDefaultIPGateway As String
        Private strIPAddress As String
        Private strIPSubnet As String
        Private strMACAddress As String
        Private strDHCPServer As String
        Private intDHCPEnabled As Integer

        Public Property DefaultIPGateway() As String
            Get
                Return strDefaultIPGateway
            End Get
            Set(ByVal Value As String)
                strDefaultIPGateway = Value
            End Set
        End Property

        Public Property IPAddress() As String
            Get
                Return strIPAddress
            End Get
            Set(ByVal Value As String)
                strIPAddress = Value
            End Set
        End Property

        Public Property IPSubnet() As String
            Get
                Return strIPSubnet
            End Get
            Set(ByVal Value As String)
                strIPSubnet = Value
            End Set
        End Property

        Public Property MACAddress() As String
            Get
                Return strMACAddress
            End Get
            Set(ByVal Value As String)
                strMACAddress = Value
            End Set
        End Property

        Public Property DHCPServer() As String
            Get
                Return strDHCPServer
            End Get
            Set(ByVal Value As String)
                strDHCPServer = Value
            End Set
        End Property

        Public Property DHCPEnabled() As Integer
            Get
                Return intDHCPEnabled
            End Get
            Set(ByVal Value As Integer)
                intDHCPEnabled = Value
            End Set
        End Property

        Public Sub New(ByVal DefaultIPGateway As String, ByVal IPAddress As String, ByVal IPSubnet As String, ByVal MACAddress As String, ByVal DHCPServer As String, ByVal DHCPEnabled As Integer)
            Me.DefaultIPGateway = DefaultIPGateway
            Me.IPAddress = IPAddress
            Me.IPSubnet = IPSubnet
            Me.MACAddress = MACAddress
            Me.DHCPServer = DHCPServer
            Me.DHCPEnabled = DHCPEnabled
        End Sub

    End Class

    ''' <summary>
    ''' Holds one disk row. Size is an Integer, so the database value must fit Int32 or the
    ''' conversion in Get_Details throws; NULL is stored as 0.
    ''' </summary>
    Public Class DiskDetail
        Private strDeviceID As String
        Private strInterfaceType As String
        Private intSize As Integer

        Public Property DeviceID() As String
            Get
                Return strDeviceID
            End Get
            Set(ByVal Value As String)
                strDeviceID = Value
            End Set
        End Property

        Public Property InterfaceType() As String
            Get
                Return strInterfaceType
            End Get
            Set(ByVal Value As String)
                strInterfaceType = Value
            End Set
        End Property

        Public Property Size() As Integer
            Get
                Return intSize
            End Get
            Set(ByVal Value As Integer)
                intSize = Value
            End Set
        End Property

        Public Sub New(ByVal DeviceID As String, ByVal InterfaceType As String, ByVal Size As Integer)
            Me.DeviceID = DeviceID
            Me.InterfaceType = InterfaceType
            Me.Size = Size
        End Sub

    End Class

    ''' <summary>
    ''' Holds one video controller row. AdapterRAM and the three display settings are Integers, and
    ''' NULL is stored as 0.
    ''' </summary>
    Public Class VideoDetail
        Private strDescription As String
        Private strVideoModeDescription As String
        Private intAdapterRAM As Integer
        Private intCurrentHorizontalResolution As Integer
        Private intCurrentVerticalResolution As Integer
        Private intCurrentRefreshRate As Integer

        Public Property Description() As String
            Get
                Return strDescription
            End Get
            Set(ByVal Value As String)
                strDescription = Value
            End Set
        End Property

        Public Property VideoModeDescription() As String
            Get
                Return strVideoModeDescription
            End Get
            Set(ByVal Value As String)
                strVideoModeDescription = Value
            End Set
        End Property

        Public Property AdapterRAM() As Integer
            Get
                Return intAdapterRAM
            End Get
            Set(ByVal Value As Integer)
                intAdapterRAM = Value
            End Set
        End Property

        Public Property CurrentHorizontalResolution() As Integer
            Get
                Return intCurrentHorizontalResolution
            End Get
            Set(ByVal Value As Integer)
                intCurrentHorizontalResolution = Value
            End Set
        End Property

        Public Property CurrentVerticalResolution() As Integer
            Get
                Return intCurrentVerticalResolution
            End Get
            Set(ByVal Value As Integer)
                intCurrentVerticalResolution = Value
            End Set
        End Property

        Public Property CurrentRefreshRate() As Integer
            Get
                Return intCurrentRefreshRate
            End Get
            Set(ByVal Value As Integer)
                intCurrentRefreshRate = Value
            End Set
        End Property

        ''' <summary>
        ''' The parameter order puts vertical resolution before refresh rate, unlike the SELECT in
        ''' Get_Details. That query reads each column by name, so the two orders need not match.
        ''' </summary>
        Public Sub New(ByVal Description As String, ByVal VideoModeDescription As String, ByVal AdapterRAM As Integer, ByVal CurrentHorizontalResolution As Integer, ByVal CurrentVerticalResolution As Integer, ByVal CurrentRefreshRate As Integer)

            Me.Description = Description
            Me.VideoModeDescription = VideoModeDescription
            Me.AdapterRAM = AdapterRAM
            Me.CurrentHorizontalResolution = CurrentHorizontalResolution
            Me.CurrentVerticalResolution = CurrentVerticalResolution
            Me.CurrentRefreshRate = CurrentRefreshRate

        End Sub

    End Class

    ''' <summary>
    ''' Input for Get_Details. Changing it later has no effect on data that is already loaded.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(value As String)
            strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Input for Get_Details. Changing it and calling Get_Details again does not reset anything.
    ''' Scalar fields whose column is NULL, or whose query finds no row, keep the previous machine's
    ''' value. The collections gain the new rows after the old ones.
    ''' </summary>
    Public Property MachineID() As Integer
        Get
            Return intMachineID
        End Get
        Set(value As Integer)
            intMachineID = value
        End Set
    End Property

    ''' <summary>
    ''' This and the following read-only properties return what Get_Details stored. They hold
    ''' Nothing or 0 until it runs and finds data.
    ''' </summary>
    Public ReadOnly Property ComputerNumber() As String
        Get
            Return strComputerNumber
        End Get
    End Property


    Public ReadOnly Property SerialNumber() As String
        Get
            Return strSerialNumber
        End Get
    End Property

    Public ReadOnly Property Model() As String
        Get
            Return strModel
        End Get
    End Property

    Public ReadOnly Property Manufacturer() As String
        Get
            Return strManufacturer
        End Get
    End Property

    ''' <summary>
    ''' Returns the integer read from TotalPhysicalMemory0 as it is, with no unit conversion.
    ''' </summary>
    Public ReadOnly Property PhysicalMemory() As Integer
        Get
            Return intPhysicalMemory
        End Get
    End Property

    Public ReadOnly Property MonitorType() As String
        Get
            Return strMonitorType
        End Get
    End Property

    Public ReadOnly Property MonitorSize() As String
        Get
            Return strMonitorSize
        End Get
    End Property

    Public ReadOnly Property LastLoggedOnUsername() As String
        Get
            Return strLastLoggedOnUsername
        End Get
    End Property

    Public ReadOnly Property SoundCard() As String
        Get
            Return strSoundCard
        End Get
    End Property

    ''' <summary>
    ''' Returns the live collection, not a copy. Items a caller adds, inserts or removes are seen by
    ''' every other user of this object.
    ''' </summary>
    Public ReadOnly Property ProcessorDetails() As ProcessorDetailsCollection
        Get
            Return colProcessorDetails
        End Get
    End Property

    Public ReadOnly Property DiskDetails() As DiskDetailsCollection
        Get
            Return colDiskDetails
        End Get
    End Property

    Public ReadOnly Property NetworkDetails() As NetworkDetailsCollection
        Get
            Return colNetworkDetails
        End Get
    End Property

    Public ReadOnly Property VideoDetails() As VideoDetailsCollection
        Get
            Return colVideoDetails
        End Get
    End Property

    ''' <summary>
    ''' Runs the queries one after another on one SqlDatabase, closing each reader before the next
    ''' query starts. It returns True only when Computer_System_Data has a row for the MachineID.
    ''' The other seven queries run and fill data either way, so False can come back with filled
    ''' collections. Database and conversion errors are not caught. They pass through the Finally
    ''' block, which closes the open reader, and reach the caller. Anything loaded before the
    ''' failure stays in the fields and collections.
    ''' </summary>
    Public Function Get_Details() As Boolean

        Dim blnReturn As Boolean = False
        Dim strSQL As String
        Dim sdr As SqlDataReader
        ' Created outside Try, so a failure here skips the Finally block; sdr would still be
        ' Nothing at that point anyway.
        Dim db As New SqlDatabase(strConnectionString)
        Try

        ' Only the first row is read. Each non-NULL value is converted implicitly from Object to
        ' String, and a NULL column is skipped rather than stored.
        strSQL = "SELECT Name0, Model0, Manufacturer00, UserName0 FROM Computer_System_Data WHERE MachineID = " & intMachineID.ToString
        sdr = db.ExecuteReader(CommandType.Text, strSQL)
        If sdr.Read Then
            blnReturn = True
            If Not IsDBNull(sdr("Name0")) Then strComputerNumber = sdr("Name0")
            If Not IsDBNull(sdr("Model0")) Then strModel = sdr("Model0")
            ' Me. is needed here because the local strManufacturer declared further down is in
            ' scope for the whole Try block and hides the field.
            If Not IsDBNull(sdr("Manufacturer00")) Then Me.strManufacturer = sdr("Manufacturer00")
            If Not IsDBNull(sdr("UserName0")) Then strLastLoggedOnUsername = sdr("UserName0")
        End If
        sdr.Close()

        ' Limited to the row tagged 'System Enclosure 0'. Without a matching row, strSerialNumber
        ' keeps its earlier value.
        strSQL = "SELECT SerialNumber00 FROM System_Enclosure_DATA WHERE Tag00 = 'System Enclosure 0' AND MachineID = " & intMachineID.ToString
        sdr = db.ExecuteReader(CommandType.Text, strSQL)
        If sdr.Read Then
            If Not IsDBNull(sdr("SerialNumber00")) Then strSerialNumber = sdr("SerialNumber00")
        End If
        sdr.Close()

        ' TotalPhysicalMemory0 is converted to Integer on assignment. A value beyond the Int32
        ' range raises OverflowException, and the remaining queries do not run.
        strSQL = "SELECT TotalPhysicalMemory0 FROM PC_Memory_Data WHERE MachineID = " & intMachineID.ToString
        sdr = db.ExecuteReader(CommandType.Text, strSQL)
        If sdr.Read Then
            If Not IsDBNull(sdr("TotalPhysicalMemory0")) Then intPhysicalMemory = sdr("TotalPhysicalMemory0")
        End If
        sdr.Close()

        ' This query has no ORDER BY. When a machine has several sound devices, the database
        ' decides which row comes first, and only that one is kept.
        strSQL = "SELECT ProductName00 FROM Sound_Devices_Data WHERE MachineID = " & intMachineID.ToString
        sdr = db.ExecuteReader(CommandType.Text, strSQL)
        If sdr.Read Then
            If Not IsDBNull(sdr("ProductName00")) Then strSoundCard = sdr("ProductName00")
        End If
        sdr.Close()

        ' ORDER BY InstanceKey fixes the order of appending, so ProcessorDetails(0) is the row
        ' with the lowest InstanceKey among this call's rows.
        strSQL = "SELECT DeviceID0, Manufacturer0, Name0, Version0, CurrentClockSpeed0 FROM Processor_Data WHERE MachineID = " & intMachineID.ToString & " ORDER BY InstanceKey"
        sdr = db.ExecuteReader(CommandType.Text, strSQL)
        Dim strDeviceID As String
        Dim strManufacturer As String
        Dim strName As String
        Dim strVersion As String
        Dim strCurrentClockSpeed As String

        ' Each row becomes exactly one item. NULL columns become empty strings, so Add never
        ' receives a missing value. Every local is reassigned on each pass, so no value carries
        ' over from the previous row.
        Do While sdr.Read
            If Not IsDBNull(sdr("DeviceID0")) Then
                strDeviceID = sdr("DeviceID0")
            Else
                strDeviceID = ""
            End If
            If Not IsDBNull(sdr("Manufacturer0")) Then
                strManufacturer = sdr("Manufacturer0")
            Else
                strManufacturer = ""
            End If
            If Not IsDBNull(sdr("Name0")) Then
                strName = sdr("Name0")
            Else
                strName = ""
            End If
            If Not IsDBNull(sdr("Version0")) Then
                strVersion = sdr("Version0")
            Else
                strVersion = ""
            End If
            If Not IsDBNull(sdr("CurrentClockSpeed0")) Then
                strCurrentClockSpeed = sdr("CurrentClockSpeed0")
            Else
                strCurrentClockSpeed = ""
            End If

            Me.ProcessorDetails.Add(strDeviceID, strManufacturer, strName, strVersion, strCurrentClockSpeed)
        Loop
        sdr.Close()

        ' Same one-item-per-row pattern for network adapters. The address, gateway, subnet and MAC
        ' columns are copied as text with no parsing.
        strSQL = "SELECT DefaultIPGateway0, IPAddress0, IPSubnet0, MACAddress0, DHCPServer00, DHCPEnabled0 FROM Network_Data WHERE MachineID = " & intMachineID.ToString & " ORDER BY InstanceKey"
        sdr = db.ExecuteReader(CommandType.Text, strSQL)
        Dim strDefaultIPGateway As String
        Dim strIPAddress As String
        Dim strIPSubnet As String
        Dim strMACAddress As String
        Dim strDHCPServer As String
        Dim intDHCPEnabled As Integer

        Do While sdr.Read
            If Not IsDBNull(sdr("DefaultIPGateway0")) Then
                strDefaultIPGateway = sdr("DefaultIPGateway0")
            Else
                strDefaultIPGateway = ""
            End If
            If Not IsDBNull(sdr("IPAddress0")) Then
                strIPAddress = sdr("IPAddress0")
            Else
                strIPAddress = ""
            End If
            If Not IsDBNull(sdr("IPSubnet0")) Then
                strIPSubnet = sdr("IPSubnet0")
            Else
                strIPSubnet = ""
            End If
            If Not IsDBNull(sdr("MACAddress0")) Then
                strMACAddress = sdr("MACAddress0")
            Else
                strMACAddress = ""
            End If
            If Not IsDBNull(sdr("DHCPServer00")) Then
                strDHCPServer = sdr("DHCPServer00")
            Else
                strDHCPServer = ""
            End If
            ' NULL becomes 0, the same value that a stored 0 produces.
            If Not IsDBNull(sdr("DHCPEnabled0")) Then
                intDHCPEnabled = sdr("DHCPEnabled0")
            Else
                intDHCPEnabled = 0
            End If

            Me.NetworkDetails.Add(strDefaultIPGateway, strIPAddress, strIPSubnet, strMACAddress, strDHCPServer, intDHCPEnabled)
        Loop
        sdr.Close()

        ' The disk table also has a DeviceID0 column. Its local is named strDeviceID2 because
        ' strDeviceID is already declared in this Try block, and a second Dim of that name would
        ' not compile.
        strSQL = "SELECT DeviceID0, InterfaceType0, Size0 FROM Disk_Data WHERE MachineID = " & intMachineID.ToString & " ORDER BY InstanceKey"
        sdr = db.ExecuteReader(CommandType.Text, strSQL)
        Dim strDeviceID2 As String
        Dim strInterfaceType As String
        Dim intSize As Integer

        Do While sdr.Read
            If Not IsDBNull(sdr("DeviceID0")) Then
                strDeviceID2 = sdr("DeviceID0")
            Else
                strDeviceID2 = ""
            End If
            If Not IsDBNull(sdr("InterfaceType0")) Then
                strInterfaceType = sdr("InterfaceType0")
            Else
                strInterfaceType = ""
            End If
            ' Size0 must fit an Integer. A larger value throws OverflowException on this
            ' assignment and ends Get_Details.
            If Not IsDBNull(sdr("Size0")) Then
                intSize = sdr("Size0")
            Else
                intSize = 0
            End If

            Me.DiskDetails.Add(strDeviceID2, strInterfaceType, intSize)
        Loop
        sdr.Close()

        ' The columns list refresh rate before vertical resolution, but each value below is read
        ' by name, so this order does not have to match the VideoDetail constructor.
        strSQL = "SELECT Description00, VideoModeDescription00, AdapterRAM00, CurrentHorizontalResoluti0, CurrentRefreshRate00, CurrentVerticalResolution0 FROM Video_Controller_Data WHERE MachineID = " & intMachineID.ToString & " ORDER BY InstanceKey"
        sdr = db.ExecuteReader(CommandType.Text, strSQL)
        Dim strDescription As String
        Dim strVideoModeDescription As String
        Dim intAdapterRAM As Integer
        Dim intCurrentHorizontalResolution As Integer
        Dim intCurrentVerticalResolution As Integer
        Dim intCurrentRefreshRate As Integer

        Do While sdr.Read
            If Not IsDBNull(sdr("Description00")) Then
                strDescription = sdr("Description00")
            Else
                strDescription = ""
            End If
            If Not IsDBNull(sdr("VideoModeDescription00")) Then
                strVideoModeDescription = sdr("VideoModeDescription00")
            Else
                strVideoModeDescription = ""
            End If
            If Not IsDBNull(sdr("AdapterRAM00")) Then
                intAdapterRAM = sdr("AdapterRAM00")
            Else
                intAdapterRAM = 0
            End If
            If Not IsDBNull(sdr("CurrentHorizontalResoluti0")) Then
                intCurrentHorizontalResolution = sdr("CurrentHorizontalResoluti0")
            Else
                intCurrentHorizontalResolution = 0
            End If
            If Not IsDBNull(sdr("CurrentVerticalResolution0")) Then
                intCurrentVerticalResolution = sdr("CurrentVerticalResolution0")
            Else
                intCurrentVerticalResolution = 0
            End If
            If Not IsDBNull(sdr("CurrentRefreshRate00")) Then
                intCurrentRefreshRate = sdr("CurrentRefreshRate00")
            Else
                intCurrentRefreshRate = 0
            End If

            Me.VideoDetails.Add(strDescription, strVideoModeDescription, intAdapterRAM, intCurrentHorizontalResolution, intCurrentVerticalResolution, intCurrentRefreshRate)
        Loop
        sdr.Close()
        ' Setting sdr to Nothing after the last Close keeps the Finally block from closing the
        ' reader a second time when everything succeeded.
        sdr = Nothing
        db = Nothing
        Finally
            ' Runs on both success and failure. If an exception came while a reader was open, this
            ' closes it before the exception leaves the method.
            If sdr IsNot Nothing Then sdr.Close()
        End Try
        ' Reached only when no exception occurred. The value reflects the first query alone.
        Return blnReturn
    End Function

End Class
