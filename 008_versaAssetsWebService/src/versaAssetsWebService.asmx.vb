Imports System.Web.Services
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports System.Configuration
Imports System.Reflection
Imports AlreRen.belroLor.Library

<WebService(Namespace:="http://alreRen.example/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
Public Class VersaAssets
    Inherits System.Web.Services.WebService

#Region "'Globals'"
    ReadOnly connectionString As String = ConfigurationManager.ConnectionStrings("ConnectionString").ToString()
    Private LogFile As String = "versaAssetsWebServiceLog.txt"
    Private LogFileDirectory As String = String.Empty
    Private MaxLogFileSize As Integer = 2048
    Private intLogRetentionDays As Integer = 0
    ReadOnly intConcurrentScans As Integer = ConfigurationManager.AppSettings("NumberConcurrentScans")
    ReadOnly oGlobalSettings As New GlobalSettings
    ReadOnly Property AsmName() As String
        Get
            Return Assembly.GetExecutingAssembly().GetName().Name.ToString
        End Get
    End Property
    ReadOnly Property AsmFQName() As String
        Get
            Return Assembly.GetExecutingAssembly().GetName().FullName.ToString
        End Get
    End Property
    ReadOnly Property CodeBase() As String
        Get
            Return Assembly.GetExecutingAssembly.CodeBase
        End Get
    End Property
    Overloads ReadOnly Property Copyright() As String
        Get
            Dim attributes As Object() = Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(AssemblyCopyrightAttribute), False)
            Return CType(attributes(0), AssemblyCopyrightAttribute).Copyright
        End Get
    End Property
    Overloads ReadOnly Property Company() As String
        Get
            Dim attributes As Object() = Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(AssemblyCompanyAttribute), False)
            Return CType(attributes(0), AssemblyCompanyAttribute).Company
        End Get
    End Property
    Overloads ReadOnly Property Description() As String
        Get
            Dim attributes As Object() = Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(AssemblyDescriptionAttribute), False)
            Return CType(attributes(0), AssemblyDescriptionAttribute).Description
        End Get
    End Property
    Overloads ReadOnly Property Product() As String
        Get
            Dim attributes As Object() = Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(AssemblyProductAttribute), False)
            Return CType(attributes(0), AssemblyProductAttribute).Product
        End Get
    End Property
    Overloads ReadOnly Property Title() As String
        Get
            Dim attributes As Object() = Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(AssemblyTitleAttribute), False)
            Return CType(attributes(0), AssemblyTitleAttribute).Title
        End Get
    End Property
    ReadOnly Property Version() As String
        Get
            Return Assembly.GetExecutingAssembly.GetName.Version.ToString
        End Get
    End Property

    Public Sub New()
        'we need to create a call log for the web service
        LogFileDirectory = oGlobalSettings.TempFolder
        MaxLogFileSize = oGlobalSettings.MaxLogFileSize
        intLogRetentionDays = oGlobalSettings.LogFilesRetentionDays
        LogFile = LogFileDirectory & "\" & LogFile
        'now we need to check if the logfile exists, if yes see if we need to reset it
        If Logging.Check_LogFile(LogFile, MaxLogFileSize, intLogRetentionDays) Then
            Logging.WriteToLogFile(LogFile, Now & ">> ---- " & Product & " Version " & Version & " ----")
        End If
    End Sub
#End Region

#Region "'Tools'"
    ''' <summary>
    ''' Get the Log File Path
    ''' </summary>
    ''' <returns>the Log File path and size in KB</returns>
    <WebMethod(Description:="Get the Log File Path")>
    Public Function GetLogPath() As String
        LogFileDirectory = oGlobalSettings.TempFolder
        MaxLogFileSize = oGlobalSettings.MaxLogFileSize
        intLogRetentionDays = oGlobalSettings.LogFilesRetentionDays
        LogFileDirectory = LogFileDirectory & ";" & CStr(MaxLogFileSize)
        Return LogFileDirectory
    End Function

    ''' <summary>
    ''' Does a lookup in the database to get the AssetID using teh SerialNumber as argument
    ''' </summary>
    ''' <param name="SerialNumber"></param>
    ''' <returns>Integer, if = 0 then not found, else return the found AssetID</returns>
    <WebMethod(Description:="Gets the AssetID of a vdComputer from its SerialNumber")>
    Public Function GetAssetID(ByVal SerialNumber As String) As Integer
        Try
            Dim AssetID As Integer
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure

            DBcmd.CommandText = "dbo.sp_versaAssets_GetAssetIDBySerialNumber"
            DBcmd.Parameters.AddWithValue("@SerialNumber", SerialNumber)

            'Execute the query
            DBconn.Open()
            AssetID = Integer.Parse(DBcmd.ExecuteScalar.ToString)
            DBconn.Dispose()
            DBcmd.Dispose()
            Return AssetID
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in GetAssetID() :" & ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Saves the Parent ID of a specific laptop, based on the information it found in the vdComputer Parent property
    ''' </summary>
    ''' <param name="AssetID">The assetID of the laptop to be updated</param>
    ''' <param name="ParentAssetDisplayID">The AssetDisplayID of the laptop's parent</param>
    ''' <returns>Boolean True is successful, otherwise False (and will generate an exception)</returns>
    <WebMethod(Description:="Saves the ParentID of an asset")>
    Public Function SaveAssetPID(ByVal AssetID As Integer, ByVal ParentAssetDisplayID As String) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.Text

            DBcmd.CommandText = "UPDATE tbl_versaAssets SET AssetPID = ISNULL((SELECT AssetID FROM tbl_versaAssets WHERE AssetDisplayID = @ParentAssetDisplayID), 0) " _
                        & " WHERE AssetID = @AssetID"
            DBcmd.Parameters.AddWithValue("@ParentAssetDisplayID", If(ParentAssetDisplayID, String.Empty))
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID)

            'Execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
            DBcmd.Dispose()
            Return True
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveAssetPID() :" & ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Saves a scan (agent start/stop) to the database and verifies if the allowed number of scans is not reached
    ''' </summary>
    ''' <param name="AssetID">The AssetID of the vdComputer to be saved</param>
    ''' <param name="mode">1 = started, 2 = finished</param>
    ''' <returns>0 is successful (started), otherwise -1 (save finished)</returns>
    <WebMethod(Description:="Records the start/stop of the agent. Returns 0 if successful, -1 otherwise")>
    Public Function SaveAgentScans(ByVal AssetID As Integer, ByVal mode As Integer, ByVal Description As String, ByVal AssetStatusID As Integer) As Integer
        Dim result As Integer = -1
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure

            'arguments passed via assembly
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveAgentScans"
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID)					' int 
            DBcmd.Parameters.AddWithValue("@Mode", mode)						' int 1 = ADD (started), 2 = UPDATE (finished)
            DBcmd.Parameters.AddWithValue("@AllowedActive", intConcurrentScans)	' int - the maximum number of simultaneous scans currently defined in System Settings
            'execute the query
            DBconn.Open()
            'The sp returns 0 if successful (started and updated if mode=2, a -1 if another scan is active for the same computer
            ' For this reason mode=2 is not checked here.
            result = DBcmd.ExecuteScalar
            DBconn.Dispose()
            DBcmd.Dispose()

            If mode = 2 Then
                'this is an update - we want the AssetID to be updated with the new status and a thorough Audit log entry 
                'load the basic classes
                Dim oGlobalSettings As New GlobalSettings
                oGlobalSettings.ConnectionString = connectionString 'this HAS to be set!
                oGlobalSettings.LoadSysSettings()
                'now we load the Asset into an object and update it for Status
                Dim oVersaAssetDetails As New VersaAssetDetails
                oVersaAssetDetails.ConnectionString = oGlobalSettings.VersaAssetsDSN
                oVersaAssetDetails.AssetID = AssetID
                If oVersaAssetDetails.GetAssetDetails Then
                    oVersaAssetDetails.AssetStatusID = AssetStatusID
                    oVersaAssetDetails.SetAssetDetails()
                End If
                oVersaAssetDetails = Nothing

                'update the AuditLog table
                Dim oVersaAuditLog As New VersaAsset_AuditLog
                oVersaAuditLog.ConnectionString = connectionString
                oVersaAuditLog.Update_AuditLog(AssetID, oGlobalSettings.SiteID, 20, 1, Description)
                oGlobalSettings = Nothing

            End If
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveAgentScans() :" & ex.Message)
            Throw ex
        End Try
        Return result   'if I made it all the way here, I guess there was no exception
    End Function

    ''' <summary>
    ''' Updates the database to record a software scan finish
    ''' </summary>
    ''' <param name="AssetID">The assetID of the vdComputer</param>
    ''' <param name="Description"></param>
    ''' <param name="AssetStatusID"></param>
    ''' <returns></returns>
    <WebMethod(Description:="Records the end of a software scan. Returns 0 when successful, -1 otherwise")>
    Public Function SaveAgentSoftwareScan(ByVal AssetID As Integer, ByVal Description As String, ByVal AssetStatusID As Integer) As Integer
        Dim result As Integer = -1
        'this is an update - we want the AssetID to be updated with the new status and a thorough Audit log entry 
        'load the basic classes
        Try
            Dim oGlobalSettings As New GlobalSettings
            oGlobalSettings.ConnectionString = connectionString 'this HAS to be set!
            oGlobalSettings.LoadSysSettings()
            'now we load the Asset into an object and update it for Status
            Dim oVersaAssetDetails As New VersaAssetDetails
            oVersaAssetDetails.ConnectionString = oGlobalSettings.VersaAssetsDSN
            oVersaAssetDetails.AssetID = AssetID
            If oVersaAssetDetails.GetAssetDetails Then
                oVersaAssetDetails.AssetStatusID = AssetStatusID
                oVersaAssetDetails.SetAssetDetails()
            End If
            oVersaAssetDetails = Nothing

            'update the AuditLog table
            Dim oVersaAuditLog As New VersaAsset_AuditLog
            oVersaAuditLog.ConnectionString = connectionString
            oVersaAuditLog.Update_AuditLog(AssetID, oGlobalSettings.SiteID, 20, 1, Description)
            oGlobalSettings = Nothing
            result = 0
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveAgentSoftwareScan() :" & ex.Message)
            Throw ex
        End Try
        Return result   'if I made it all the way here, I guess there was no exception
    End Function

    ''' <summary>
    ''' Saves a Disk to the knowledge database
    ''' </summary>
    ''' <param name="AssetID">The assetID of the vdComputer</param>
    ''' <param name="SeqNum">The sequence in the vdComputer XML file</param>
    ''' <param name="PNPDeviceID">The PNPDeviceID of the disk, helps making it unique</param>
    ''' <param name="Model">The vdComputer's AssetDisplayID - important to crosscheck later on if it has changed!</param>
    ''' <param name="Description"></param>
    ''' <param name="DeviceID">The disk's BIOS DeviceID </param>
    ''' <param name="Index">The disk's BIOS numeric identifier</param>
    ''' <param name="InterfaceType">For example IDE, SCSI, ...</param>
    ''' <param name="Manufacturer"></param>
    ''' <param name="MediaType">Hard Disk, CD ROM..</param>
    ''' <param name="Partitions">The number of partitions on this particular disk</param>
    ''' <param name="Size">The disk's size</param>
    ''' <returns>Boolean: True is successful, otherwise False (and will generate an exception)</returns>
    <WebMethod(Description:="Saves a Disk entry to the database. Returns True if successful, False otherwise")>
    Public Function SaveDisk(ByVal AssetID As Integer, ByVal SeqNum As Integer, ByVal PNPDeviceID As String, _
         ByVal Model As String, ByVal Description As String, _
         ByVal DeviceID As String, ByVal Index As Integer, _
         ByVal InterfaceType As String, ByVal Manufacturer As String, _
         ByVal MediaType As String, ByVal Partitions As Integer, ByVal Size As String) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure

            'arguments passed via assembly
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveDisk"
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID) ' int
            DBcmd.Parameters.AddWithValue("@SeqNum", SeqNum) 'int ID of the vdDisk_Drive node in the xml. Ex.: 1,2,3...
            DBcmd.Parameters.AddWithValue("@PNPDeviceID", PNPDeviceID) 'char
            DBcmd.Parameters.AddWithValue("@Model", Model) 'char
            DBcmd.Parameters.AddWithValue("@Description", Description) 'char
            DBcmd.Parameters.AddWithValue("@DeviceID", DeviceID) 'char
            DBcmd.Parameters.AddWithValue("@Index", Index) 'int
            DBcmd.Parameters.AddWithValue("@InterfaceType", InterfaceType) 'char
            DBcmd.Parameters.AddWithValue("@Manufacturer", Manufacturer)   'char
            DBcmd.Parameters.AddWithValue("@MediaType", MediaType) 'char
            DBcmd.Parameters.AddWithValue("@Partitions", Partitions) 'int
            DBcmd.Parameters.AddWithValue("@Size", Size) 'char

            'execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
            DBcmd.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveDisk() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Saves a Logical Disk entry to the database
    ''' </summary>
    ''' <param name="AssetID">The assetID of the vdComputer</param>
    ''' <param name="SeqNum">An XML specific sequence, beginning with 1</param>
    ''' <param name="Name">An XML specific logical disk name, e.g.; C: or D:</param>
    ''' <param name="Size">The size of the Logical Disk (in GB)</param>
    ''' <param name="FreeSpace">The free space of the Logical Disk (in GB)</param>
    ''' <returns>Boolean: True is successful, otherwise False (and will generate an exception)</returns>
    <WebMethod(Description:="Saves a Logical Disk entry to the database. Returns True if successfull, False otherwise")>
    Public Function SaveLogicalDisk(ByVal AssetID As Integer, ByVal SeqNum As Integer, ByVal Name As String, ByVal Size As String, ByVal FreeSpace As String) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure

            'arguments passed via assembly
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveLogicalDisk"
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID)   ' int
            DBcmd.Parameters.AddWithValue("@SeqNum", SeqNum) 'int ID of the vdLogicalDisk_Entry node in the xml. Ex.: 1,2,3...
            DBcmd.Parameters.AddWithValue("@Name", Name) 'char
            DBcmd.Parameters.AddWithValue("@Size", Size) 'char
            DBcmd.Parameters.AddWithValue("@FreeSpace", FreeSpace) 'int

            'execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
            DBcmd.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveLogicalDisk() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Saves an Enclosure to the database
    ''' </summary>
    ''' <param name="AssetID">The assetID of the vdComputer</param>
    ''' <param name="Manufacturer">The Manufacturer of the enclosure as defined in the vdComputer's XML</param>
    ''' <param name="SerialNumber">The Serial number of the enclosure as defined in the vdComputer's XML</param>
    ''' <returns>Boolean: True is successful, otherwise False (and will generate an exception)</returns>
    <WebMethod(Description:="Saves an Enclosure to the database. Returns True if successful, False otherwise")>
    Public Function SaveEnclosure(ByVal AssetID As Integer, ByVal Manufacturer As String, ByVal SerialNumber As String) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure

            'arguments passed via assembly
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveEnclosure"
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID)  ' int
            DBcmd.Parameters.AddWithValue("@Manufacturer", Manufacturer) 'char
            DBcmd.Parameters.AddWithValue("@SerialNumber", SerialNumber) 'char

            'execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
            DBcmd.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveEnclosure() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Saves the Memory definitions to the knowledge databse
    ''' </summary>
    ''' <param name="AssetID">The assetID of the vdComputer</param>
    ''' <param name="TotalPageFileSpace">The size of the core virtual memory / swap space setting by the BIOS</param>
    ''' <param name="TotalPhysicalMemory">The physical memory (total)</param>
    ''' <param name="TotalVirtualMemory">The total virtual memory (total) = physical + swap</param>
    ''' <returns>Boolean: True is successful, otherwise False (and will generate an exception)</returns>
    <WebMethod(Description:="Records the Memory definition entries to the database. Returns True if successfule, False otherwise")>
    Public Function SaveMemory(ByVal AssetID As Integer, ByVal TotalPageFileSpace As String, ByVal TotalPhysicalMemory As String, ByVal TotalVirtualMemory As String) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure

            'arguments passed via assembly
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveMemory"
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID) 'int
            DBcmd.Parameters.AddWithValue("@TotalPageFileSpace", TotalPageFileSpace) 'int
            DBcmd.Parameters.AddWithValue("@TotalPhysicalMemory", TotalPhysicalMemory) 'int
            DBcmd.Parameters.AddWithValue("@TotalVirtualMemory", TotalVirtualMemory) 'int

            'execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
            DBcmd.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveMemory() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Saves a NIC to the knowledge database
    ''' </summary>
    ''' <param name="AssetID">The assetID of the vdComputer as defined in the knowledge database</param>
    ''' <param name="SeqNum">The sequence number in which this NIC is defined, starting with 1</param>
    ''' <param name="DefaultIPGateway">The default IP Gateway (or Router) for this NIC</param>
    ''' <param name="DHCPEnabled">Determines if the IP on this NIC is set via DHCP</param>
    ''' <param name="Index">A numeric identifier for this NIC</param>
    ''' <param name="IPAddress">The IP address of this NIC</param>
    ''' <param name="IPSubnet">The IP subnet of this NIC</param>
    ''' <param name="MACAddress">The MAC/HWAddress of this NIC</param>
    ''' <param name="ServiceName">The Service Name as defined in Windows Network Settings for this NIC</param>
    ''' <returns>Boolean: True is successful, otherwise False (and will generate an exception)</returns>
    <WebMethod(Description:="Saves a NIC to the database. Returns True if successful, False otherwise")>
    Public Function SaveNetwork(ByVal AssetID As Integer, ByVal SeqNum As Integer, ByVal DefaultIPGateway As String, _
                    ByVal DHCPEnabled As Boolean, ByVal Index As Integer, _
                    ByVal IPAddress As String, ByVal IPSubnet As String, _
                    ByVal MACAddress As String, ByVal ServiceName As String, ByVal DHCPServer As String) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure

            'arguments passed via assembly
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveNetwork"
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID)  'int
            DBcmd.Parameters.AddWithValue("@SeqNum", SeqNum)   'int
            DBcmd.Parameters.AddWithValue("@DefaultIPGateway", DefaultIPGateway) 'char
            DBcmd.Parameters.AddWithValue("@DHCPEnabled", DHCPEnabled)  'boolean
            DBcmd.Parameters.AddWithValue("@Index", Index) 'int
            DBcmd.Parameters.AddWithValue("@IPAddress", IPAddress) 'char
            DBcmd.Parameters.AddWithValue("@IPSubnet", IPSubnet) 'char
            DBcmd.Parameters.AddWithValue("@MACAddress", MACAddress) 'char
            DBcmd.Parameters.AddWithValue("@ServiceName", ServiceName) 'char
            DBcmd.Parameters.AddWithValue("@DHCPServer", DHCPServer) 'char

            'execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
            DBcmd.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveNetwork() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Saves a Processor to the knowledge database
    ''' </summary>
    ''' <param name="AssetID">The assetID of the vdComputer as defined in the knowledge database</param>
    ''' <param name="SeqNum">The sequence number in which this Processor is defined, starting with 1</param>
    ''' <param name="CurrentClockSpeed">The current clock speed of this CPU</param>
    ''' <param name="DeviceID">The Device ID of this processor as reported by the BIOS</param>
    ''' <param name="Family"></param>
    ''' <param name="Manufacturer">The manufacturer of this CPU</param>
    ''' <param name="MaxClockSpeed">The Maximum Clock Speed of this CPU</param>
    ''' <param name="Name">The name of this processor</param>
    ''' <param name="Version">The version or type of this processor</param>
    ''' <param name="ProcessorID">The Unique Processor ID of this CPU as reported by the BIOS</param>
    ''' <param name="ProcessorType">The CPU TYpe, as reported by the BIOS</param>
    ''' <param name="Revision">The Revision number of this processor</param>
    ''' <returns>Boolean: True is successful, otherwise False (and will generate an exception)</returns>
    <WebMethod(Description:="Saves a Processor to the database. Returns True if successful, False otherwise")>
    Public Function SaveProcessor(ByVal AssetID As Integer, ByVal SeqNum As Integer, ByVal CurrentClockSpeed As Integer, _
                    ByVal DeviceID As String, ByVal Family As Integer, ByVal Manufacturer As String, _
                    ByVal MaxClockSpeed As Integer, ByVal Name As String, _
                    ByVal Version As String, ByVal ProcessorID As String, _
                    ByVal ProcessorType As Integer, ByVal Revision As Integer) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure

            'arguments passed via assembly
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveProcessor"
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID)  'int
            DBcmd.Parameters.AddWithValue("@SeqNum", SeqNum)   'int
            DBcmd.Parameters.AddWithValue("@CurrentClockSpeed", CurrentClockSpeed) 'int
            DBcmd.Parameters.AddWithValue("@DeviceID", DeviceID) 'char
            DBcmd.Parameters.AddWithValue("@Family", Family)  'char
            DBcmd.Parameters.AddWithValue("@Manufacturer", Manufacturer) 'char
            DBcmd.Parameters.AddWithValue("@MaxClockSpeed", MaxClockSpeed) 'int
            DBcmd.Parameters.AddWithValue("@Name", Name) 'char
            DBcmd.Parameters.AddWithValue("@Version", Version) 'char
            DBcmd.Parameters.AddWithValue("@ProcessorID", ProcessorID) 'char
            DBcmd.Parameters.AddWithValue("@ProcessorType", ProcessorType) 'int
            DBcmd.Parameters.AddWithValue("@Revision", Revision) 'char

            'execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
            DBcmd.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveProcessor() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Saves the information for a vdComputer system to the knowledge database
    ''' </summary>
    ''' <param name="AssetID">The assetID of the vdComputer as defined in the knowledge database</param>
    ''' <param name="Description">The Description field of the System as defined in the XML file</param>
    ''' <param name="Domain">The domain of this vdComputer</param>
    ''' <param name="Model">The vdComputer's AssetDisplayID</param>
    ''' <param name="Name">The vdComputer's ComputerName - this should be synced to the AssetDisplayID at all times!</param>
    ''' <param name="Roles">The defined Role of this computer if as a Domain Controller for example</param>
    ''' <param name="UserName">The last user to log on this vdComputer</param>
    ''' <param name="Manufacturer">The vdComputer Manufacturer</param>
    ''' <param name="NumberOfProcessors">The number of processors in this computer (dual proc computers will be > 1)</param>
    ''' <param name="SystemType">The System type - not needed but available if needed for future use</param>
    ''' <param name="OSName">The name of the Operating System installed on this vdComputer's hard drive - this field will determine the vdComputer type in table tbl_versaAssets.AssetTypeID</param>
    ''' <returns>Boolean: True is successful, otherwise False (and will generate an exception)</returns>
    <WebMethod(Description:="Records the system profile to the database. Returns True if successfull, or False otherwise")>
    Public Function SaveSystem(ByVal AssetID As Integer, ByVal Description As String, _
                             ByVal Domain As String, ByVal Model As String, _
                             ByVal Name As String, ByVal Roles As String, _
                             ByVal UserName As String, ByVal Manufacturer As String, _
                             ByVal NumberOfProcessors As Integer, _
                             ByVal SystemType As String, ByVal OSName As String, _
                             ByVal ChassisType As String, ByVal LastBootUpTime As String, _
                             ByVal BiosVersion As String) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure
            'arguments passed via assembly
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveComputerSystem"

            DBcmd.Parameters.AddWithValue("@AssetID", AssetID) 'int
            DBcmd.Parameters.AddWithValue("@Description", Description) 'char
            DBcmd.Parameters.AddWithValue("@Domain", Domain) 'char
            DBcmd.Parameters.AddWithValue("@Model", Model) 'char
            DBcmd.Parameters.AddWithValue("@Name", Name) 'char
            DBcmd.Parameters.AddWithValue("@Roles", Roles) 'char
            DBcmd.Parameters.AddWithValue("@UserName", UserName) 'char
            DBcmd.Parameters.AddWithValue("@Manufacturer", Manufacturer) 'char
            DBcmd.Parameters.AddWithValue("@NumberOfProcessors", NumberOfProcessors) 'int
            DBcmd.Parameters.AddWithValue("@SystemType", SystemType) 'char
            DBcmd.Parameters.AddWithValue("@OSName", OSName) 'char
            DBcmd.Parameters.AddWithValue("@ChassisType", ChassisType)
            DBcmd.Parameters.AddWithValue("@LastBootUpTime", LastBootUpTime)
            DBcmd.Parameters.AddWithValue("@BiosVersion", BiosVersion) 'char

            'execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
            DBcmd.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveSystem() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Records Video card related information to the knowledge database
    ''' sp_versaAssets_SaveVideo (tbl_versaAssets_Video)
    ''' </summary>
    ''' <param name="AssetID">The assetID of the vdComputer as defined in the knowledge database</param>
    ''' <param name="SeqNum">Sequence number as defined in the vdComputer's XML file</param>
    ''' <param name="VideoProcessor">This is a String field that contains the information from the XML's VideoProcessor as it is defined in the node. It may contain the name of the actual Video card.</param>
    ''' <param name="AdapterRAM">The video card's memory (in MB or GB as read from the XML file)</param>
    ''' <param name="Name">The Name of the Video card as defined in the XML file</param>
    ''' <param name="Description">The Description of the Video card as defined in the XML file</param>
    ''' <param name="DeviceID">The device definition of the Video card as defined in the XML file</param>
    ''' <param name="VideoModeDescription">The description of the video mode card (based from BIOS definitions) as defined in the XML file</param>
    ''' <param name="DriverDate">Video Card driver date in YYYYMMDD format</param>
    ''' <param name="DriverVersion">Video Card Driver version - here we keep a direct String that is also stored in the database</param>
    ''' <param name="InstalledDisplayDrivers">The InstalledDisplayDrivers definition as passed by the XML</param>
    ''' <param name="CurrentBitsPerPixel">The Bits per Pixel resolution of this Video card definition</param>
    ''' <param name="CurrentHorizontalResolution">The Horizontal resolutino of this video card</param>
    ''' <param name="CurrentVerticalResolution">The Vertical resolution of this video card</param>
    ''' <param name="CurrentRefreshRate">The Current Refresh rate of this video card</param>
    ''' <returns>Boolean: True is successful, otherwise False (and will generate an exception)</returns>
    <WebMethod(Description:="Records Video card related information to the knowledge database. Returns True if successful, or False otherwise")>
    Public Function SaveVideo(ByVal AssetID As Integer, ByVal SeqNum As Integer, ByVal VideoProcessor As String, _
                    ByVal AdapterRAM As Long, ByVal Name As String, _
                    ByVal Description As String, ByVal DeviceID As String, _
                    ByVal VideoModeDescription As String, ByVal DriverDate As String, _
                    ByVal DriverVersion As String, ByVal InstalledDisplayDrivers As String, _
                    ByVal CurrentBitsPerPixel As Integer, ByVal CurrentHorizontalResolution As Integer, _
                    ByVal CurrentVerticalResolution As Integer, ByVal CurrentRefreshRate As Integer) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure

            'arguments passed via assembly
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveVideo"
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID)  'int
            DBcmd.Parameters.AddWithValue("@SeqNum", SeqNum)   'int
            DBcmd.Parameters.AddWithValue("@VideoProcessor", VideoProcessor) 'char
            DBcmd.Parameters.AddWithValue("@AdapterRAM", AdapterRAM) 'int
            DBcmd.Parameters.AddWithValue("@Description", Description) 'char
            DBcmd.Parameters.AddWithValue("@DeviceID", DeviceID) 'char
            DBcmd.Parameters.AddWithValue("@DriverDate", DriverDate)  'date
            DBcmd.Parameters.AddWithValue("@DriverVersion", DriverVersion)  'char
            DBcmd.Parameters.AddWithValue("@InstalledDisplayDrivers", InstalledDisplayDrivers) 'char
            DBcmd.Parameters.AddWithValue("@Name", Name) 'char
            DBcmd.Parameters.AddWithValue("@VideoModeDescription", VideoModeDescription) 'char
            DBcmd.Parameters.AddWithValue("@CurrentBitsPerPixel", CurrentBitsPerPixel) 'int
            DBcmd.Parameters.AddWithValue("@CurrentHorizontalResolution", CurrentHorizontalResolution) 'int
            DBcmd.Parameters.AddWithValue("@CurrentVerticalResolution", CurrentVerticalResolution) 'int
            DBcmd.Parameters.AddWithValue("@CurrentRefreshRate", CurrentRefreshRate) 'int

            'execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
            DBcmd.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveVideo() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Records Sound card related information to the knowledge database
    ''' sp_versaAssets_SaveSound (tbl_versaAssets_Sound)
    ''' </summary>
    ''' <param name="AssetID">The assetID of the vdComputer as defined in the knowledge database</param>
    ''' <param name="SeqNum">Sequence number as defined in the vdComputer's XML file</param>
    ''' <param name="Availability"></param>
    ''' <param name="Description">The sound card's description as read from XML</param>
    ''' <param name="DeviceID">The DeviceID of the sound card as read from XML</param>
    ''' <param name="InstallDate">The Install Date of the Sound Card</param>
    ''' <param name="Manufacturer"></param>
    ''' <param name="Name"></param>
    ''' <param name="PNPDeviceID">The sound card's PNP Device ID as read from XML</param>
    ''' <param name="ProductName">The sound card's product name as read from XML</param>
    ''' <param name="Status"></param>
    ''' <returns>Boolean: True is successful, otherwise False (and will generate an exception)</returns>
    <WebMethod(Description:="Records the Sound card related information to the knowledge database. Returns True if successfull, or False otherwise")>
    Public Function SaveSound(ByVal AssetID As Integer, ByVal SeqNum As Integer, _
                    ByVal Availability As String, ByVal Description As String, _
                    ByVal DeviceID As String, ByVal InstallDate As String, _
                    ByVal Manufacturer As String, ByVal Name As String, _
                    ByVal PNPDeviceID As String, ByVal ProductName As String, _
                    ByVal Status As String) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure

            'arguments passed via assembly
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveSound"
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID)  'int
            DBcmd.Parameters.AddWithValue("@SeqNum", SeqNum)   'int
            DBcmd.Parameters.AddWithValue("@Availability", Availability) 'char
            DBcmd.Parameters.AddWithValue("@Description", Description) 'char
            DBcmd.Parameters.AddWithValue("@DeviceID", DeviceID) 'char
            DBcmd.Parameters.AddWithValue("@InstallDate", InstallDate) 'char
            DBcmd.Parameters.AddWithValue("@Manufacturer", Manufacturer) 'char
            DBcmd.Parameters.AddWithValue("@Name", Name) 'char
            DBcmd.Parameters.AddWithValue("@PNPDeviceID", PNPDeviceID) 'char
            DBcmd.Parameters.AddWithValue("@ProductName", ProductName) 'char
            DBcmd.Parameters.AddWithValue("@Status", Status) 'char

            'execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveSound() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' GetAssetTypeIDByOSName
    ''' </summary>
    ''' <param name="osName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebMethod(Description:="Gets the AssetID of a vdComputer from its SerialNumber")>
    Public Function GetAssetTypeIDByOSName(ByVal osName As String) As Integer
        Dim tools As New SystemTools
        tools.ConnectionString = connectionString
        Return tools.GetAssetTypeIDByOSName(osName)
    End Function

    ''' <summary>
    ''' GetAssetManufacturerIDByName
    ''' </summary>
    ''' <param name="manufacturer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebMethod(Description:="Gets the AssetID of a vdComputer from its SerialNumber")>
    Public Function GetAssetManufacturerIDByName(ByVal manufacturer As String) As Integer
        Dim tools As New SystemTools
        tools.ConnectionString = connectionString
        Return tools.GetAssetManufacturerIDByName(manufacturer)
    End Function

    ''' <summary>
    ''' Get_NewVersaAsset
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebMethod(Description:="Gets a new assetID from the knowledge database")>
    Public Function Get_NewVersaAsset() As Integer
        'get a new AssetID
        Dim tools As New SystemTools
        tools.ConnectionString = connectionString
        Return tools.Get_NewVersaAsset
    End Function

    ''' <summary>
    ''' SaveHardwareAsset
    ''' </summary>
    ''' <param name="AssetID"></param>
    ''' <param name="AssetDisplayID"></param>
    ''' <param name="AssetTypeID"></param>
    ''' <param name="AssetManufacturerID"></param>
    ''' <param name="SerialNumber"></param>
    ''' <param name="Model"></param>
    ''' <param name="LastLoggedOnUser"></param>
    ''' <param name="ComputerName"></param>
    ''' <returns>Boolean</returns>
    <WebMethod(Description:="Saves a new SNMP-scanned printer or saves the printer's port. Returns True if successfull, or False if not")>
    Public Function SaveHardwareAsset(ByVal AssetID As Integer, _
                                        ByVal AssetDisplayID As String, _
                                        ByVal AssetTypeID As Integer, _
                                        ByVal AssetManufacturerID As Integer, _
                                        ByVal SerialNumber As String, _
                                        ByVal Model As String, _
                                        ByVal LastLoggedOnUser As String, _
                                        ByVal ComputerName As String) As Boolean
        'this action saves a basic asset information in the case of a hardware, and printer type vdComputer

        Dim oVersaAssetDetails As New VersaAssetDetails
        oVersaAssetDetails.ConnectionString = connectionString
        oVersaAssetDetails.AssetID = AssetID
        oVersaAssetDetails.GetAssetDetails()
        oVersaAssetDetails.AssetDisplayID = AssetDisplayID
        oVersaAssetDetails.AssetTypeID = AssetTypeID
        oVersaAssetDetails.AssetManufacturerID = AssetManufacturerID
        oVersaAssetDetails.SerialNumber = SerialNumber
        oVersaAssetDetails.Model = Model
        oVersaAssetDetails.LastLoggedOnUser = LastLoggedOnUser
        oVersaAssetDetails.ComputerName = ComputerName
        oVersaAssetDetails.AssetStatusID = 1
        oVersaAssetDetails.Quantity = 1 ' Assetquantity is always 1
        oVersaAssetDetails.IsComputer = True
        Return oVersaAssetDetails.SetAssetDetails()
    End Function

    ''' <summary>
    ''' SaveNetworkPrinter
    ''' </summary>
    ''' <param name="AssetID"></param>
    ''' <param name="AssetDisplayID"></param>
    ''' <param name="PrinterPort"></param>
    ''' <param name="DeviceName"></param>
    ''' <param name="AssetManufacturerID"></param>
    ''' <param name="SerialNumber"></param>
    ''' <param name="Model"></param>
    ''' <param name="Location"></param>
    ''' <returns>Boolean</returns>
    <WebMethod(Description:="Saves a new SNMP-scanned printer or saves the printer's port. Returns True if successfull, or False if not")>
    Public Function SaveNetworkPrinter(ByVal AssetID As Integer, _
                                        ByVal AssetDisplayID As String, _
                                        ByVal PrinterPort As String, _
                                        ByVal DeviceName As String, _
                                        ByVal AssetManufacturerID As Integer, _
                                        ByVal SerialNumber As String, _
                                        ByVal Model As String, _
                                        ByVal Location As String) As Boolean
        'this action saves a basic asset information in the case of a network printer which will only have the PrinterPort as unique ady
        ' the sub is initiated with the AssetDisplayID == PrinterPort

        'save the basic vdComputer
        Dim oVersaAssetDetails As New VersaAssetDetails
        oVersaAssetDetails.ConnectionString = connectionString
        oVersaAssetDetails.AssetID = AssetID
        oVersaAssetDetails.SerialNumber = IIf(SerialNumber = "", AssetDisplayID, SerialNumber)
        oVersaAssetDetails.AssetDisplayID = AssetDisplayID
        oVersaAssetDetails.Model = Model
        oVersaAssetDetails.Location = Location
        oVersaAssetDetails.AssetManufacturerID = AssetManufacturerID
        oVersaAssetDetails.AssetTypeID = -16 'NETWORK PRINTER
        oVersaAssetDetails.AssetStatusID = 1
        oVersaAssetDetails.Quantity = 1 ' Assetquantity is always 1
        oVersaAssetDetails.IsComputer = False
        oVersaAssetDetails.DateEntered = Date.Now
        oVersaAssetDetails.LastUpdated = Date.Now
        'we also need to save the printer details in the SNMP table
        Dim oVSD As New AlreRen.belroLor.Library.VersaAsset_SNMP_Printer_Details
        oVSD.ConnectionString = connectionString
        oVSD.AssetID = AssetID
        oVSD.DeviceName = DeviceName
        oVSD.IPAddress = PrinterPort
        oVSD.TotalPageCount = 0
        oVSD.DeviceSpeed = ""
        oVSD.Set_Details()


        Return oVersaAssetDetails.SetAssetDetails()
    End Function

    ''' <summary>
    ''' Saves a software, product-only entry to tbl_versaAssets (AssetTypeID = -33)
    ''' </summary>
    ''' <param name="AssetID"></param>
    ''' <param name="ProductName"></param>
    ''' <returns>Boolean, True or False</returns>
    <WebMethod(Description:="Saves a new software, product-only entry to tbl_versaAssets (AssetTypeID = -33), Returns True if successfull, or False if not")>
    Public Function SaveSoftwareAsset(ByVal AssetID As Integer, ByVal ProductName As String) As Boolean
        'save the basic vdComputer
        Dim oVersaAssetDetails As New VersaAssetDetails
        oVersaAssetDetails.ConnectionString = connectionString
        oVersaAssetDetails.AssetID = AssetID
        oVersaAssetDetails.GetAssetDetails()
        oVersaAssetDetails.AssetDisplayID = ProductName
        oVersaAssetDetails.AssetTypeID = -33
        oVersaAssetDetails.IsComputer = False    'SOFTWARE VERSIONS ARE NOT COMPUTERS...
        oVersaAssetDetails.AssetStatusID = 1
        oVersaAssetDetails.Quantity = 1 ' Assetquantity is always 1
        oVersaAssetDetails.DateEntered = Date.Now
        oVersaAssetDetails.LastUpdated = Date.Now


        Return oVersaAssetDetails.SetAssetDetails()

    End Function

    ''' <summary>
    ''' Saves one of the discovered software products to the knowledge database so that it can be compared with the vdComputer's listed installed software
    ''' </summary>
    ''' <param name="CompanyName"></param>
    ''' <param name="ProductName"></param>
    ''' <param name="ProductVersion"></param>
    ''' <param name="ProductLanguage"></param>
    ''' <returns>FileID</returns>
    <WebMethod(Description:="Saves one of the discovered software products to the knowledge database so that it can be compared with the vdComputer's listed installed software. Returns the new FileID")>
    Public Function SaveSoftwareProduct(ByVal CompanyName As String, ByVal ProductName As String, ByVal ProductVersion As String, ByVal ProductLanguage As String) As Integer
        Dim NewFileID As Integer = -1
        Try
            If String.IsNullOrEmpty(ProductName) = False Then
                Dim DBconn As New SqlConnection(connectionString)
                Dim DBcmd As New SqlCommand
                DBcmd.Connection = DBconn
                DBcmd.CommandType = CommandType.StoredProcedure
                DBcmd.CommandText = "dbo.sp_versaAssets_SaveSoftwareProduct"
                DBcmd.Parameters.AddWithValue("@CompanyName", CompanyName)
                DBcmd.Parameters.AddWithValue("@ProductName", ProductName)
                DBcmd.Parameters.AddWithValue("@ProductVersion", ProductVersion)
                DBcmd.Parameters.AddWithValue("@ProductLanguage", ProductLanguage)
                'execute the query
                DBconn.Open()
                NewFileID = DBcmd.ExecuteScalar()
                DBconn.Dispose()
            End If
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveSoftwareProduct() :" & ex.Message)
            Throw ex
        End Try
        Return NewFileID
    End Function

    ''' <summary>
    ''' Saves one of the discovered software files defined in the Agent XML file
    ''' </summary>
    ''' <param name="FileID">The Main file ID (FK to tbl_versaAssets_SoftwareProducts.SoftwareID field) which serves as Unique ID in the database</param>
    ''' <param name="AssetID">The vdComputer AssetID to which we are linking this software entryl. If this field conains a ZERO, we'll also create a package in tbl_versaAssets</param>
    ''' <param name="FileName">The name of this particular file being currently entered</param>
    ''' <param name="FileDescription">The File's description</param>
    ''' <param name="FileVersion">The File's Version</param>
    ''' <param name="FileSize">The File's size</param>
    ''' <returns>boolean</returns>
    <WebMethod(Description:="Saves one of the discovered software files defined in the Agent XML file. It returns True if successful, or False in case of an error (exception)")>
    Public Function SaveSoftwareFile(ByVal FileID As Integer, ByVal AssetID As Integer, ByVal FileName As String, ByVal FileDescription As String, ByVal FileVersion As String, ByVal FileSize As Integer) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveSoftwareFile"
            DBcmd.Parameters.AddWithValue("@FileID", FileID)
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID)
            DBcmd.Parameters.AddWithValue("@FileName", FileName)
            DBcmd.Parameters.AddWithValue("@FileDescription", FileDescription)
            DBcmd.Parameters.AddWithValue("@FileVersion", FileVersion)
            DBcmd.Parameters.AddWithValue("@FileSize", FileSize)
            'execute the query
            DBconn.Open()
            AssetID = DBcmd.ExecuteScalar()
            DBconn.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveSoftwareFile() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Saves one of the discovered software files defined dunring the vdComputer's software scan and linkes it to the vdComputer 
    ''' </summary>
    ''' <param name="ClientID">The assetID o fthe vdComputer</param>
    ''' <param name="AssetID">The tbl_versaAssets.AssetID of the software product vdComputer or ZERO to be added as package to the vdComputer's profile</param>
    ''' <param name="FileID">The FileID of the software product as defined in the database (FK to tbl_versaAssets_SoftwareProducts.FileID) and in the XML file</param>
    ''' <param name="FilePath">Since the multiple software versions may be discovered for the same software on the same vdComputer at different locations, we save the software's full file path also so not stop as soon as we find a file but keep on going. </param>
    ''' <param name="FileModifiedDate">The vdComputer's FileModifiedDate as defined in teh XML file</param>
    ''' <returns></returns>
    <WebMethod(Description:="Saves one of the discovered software files of a vdComputer's software scan and links it to the vdComputer. Returns True if successful, or an Exception on error")>
    Public Function SaveSoftwareInventory(ByVal ClientID As Integer, ByVal AssetID As Integer, ByVal FileID As Integer, ByVal FilePath As String, ByVal FileModifiedDate As String) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveSoftwareInventory"
            DBcmd.Parameters.AddWithValue("@ClientID", ClientID)
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID)
            DBcmd.Parameters.AddWithValue("@FileID", FileID)
            DBcmd.Parameters.AddWithValue("@FilePath", FilePath)
            DBcmd.Parameters.AddWithValue("@FileModifiedDate", Date.Parse(FileModifiedDate))
            'execute the query
            DBconn.Open()
            AssetID = DBcmd.ExecuteScalar()
            DBconn.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveSoftwareInventory() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Clears software inventory entries for a special client
    ''' </summary>
    ''' <param name="ClientID">the AssetID of the client vdComputer</param>
    ''' <returns>True,otherwise Exception in case of problems</returns>
    <WebMethod(Description:="Clears the entire software inventory related to a vdComputer (clientID)")>
    Public Function ClearSoftwareInventory(ByVal ClientID As Integer) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure
            DBcmd.CommandText = "dbo.sp_versaAssets_ClearSoftwareInventory"
            DBcmd.Parameters.AddWithValue("@ClientID", ClientID)
            'execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveSoftwareInventory() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' This function get the AssetID of the software product looking up all other arguments and return -1 in case no such software is found in the database
    ''' </summary>
    ''' <param name="CompanyName">Vdcomputer's software's company name</param>
    ''' <param name="ProductName">Vdcomputer's software's product name </param>
    ''' <param name="ProductVersion">Vdcomputer's software's product version </param>
    ''' <param name="ProductLanguage">Vdcomputer's software's product language </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebMethod(Description:="Returns the AssetID of one of the already existing tbl_vdcomputers_Software entries or 0 if not found (New FileID)")>
    Public Function GetSoftwareAssetID(ByVal CompanyName As String, ByVal ProductName As String, ByVal ProductVersion As String, ByVal ProductLanguage As String) As Integer
        Dim Result As Integer = 0
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure
            DBcmd.CommandText = "dbo.sp_versaAssets_GetSoftwareAssetID"
            DBcmd.Parameters.AddWithValue("@CompanyName", CompanyName)
            DBcmd.Parameters.AddWithValue("@ProductName", ProductName)
            DBcmd.Parameters.AddWithValue("@ProductVersion", ProductVersion)
            DBcmd.Parameters.AddWithValue("@Productlanguage", ProductLanguage)
            'execute the query
            DBconn.Open()
            Result = DBcmd.ExecuteScalar()
            DBconn.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in GetSoftwareAssetID() :" & ex.Message)
            Throw ex
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Saves a discovered vdComputer antivirus entry to the tbl_versaAssets_AntiVirus table. Returns TRUE in case of success or an Exception on error
    ''' </summary>
    ''' <param name="AssetID"></param>
    ''' <param name="SeqNum"></param>
    ''' <param name="DisplayName"></param>
    ''' <param name="IsEnabled"></param>
    ''' <param name="IsUpToDate"></param>
    ''' <returns></returns>
    <WebMethod(Description:="Saves a discovered vdComputer antivirus entry to the tbl_versaAssets_AntiVirus table. Returns TRUE in case of success or an Exception on error")>
    Public Function SaveAntiVirus(ByVal AssetID As Integer, ByVal SeqNum As Integer, ByVal DisplayName As String, ByVal IsEnabled As Boolean, ByVal IsUpToDate As Boolean) As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure
            'arguments passed via assembly
            DBcmd.CommandText = "dbo.sp_versaAssets_SaveAntiVirus"
            DBcmd.Parameters.AddWithValue("@AssetID", AssetID)  'int
            DBcmd.Parameters.AddWithValue("@SeqNum", SeqNum)    'int
            DBcmd.Parameters.AddWithValue("@DisplayName", DisplayName) 'char
            DBcmd.Parameters.AddWithValue("@IsEnabled", IsEnabled)   'bool
            DBcmd.Parameters.AddWithValue("@IsUpToDate", IsUpToDate)   'bool

            'execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
            DBcmd.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in SaveAntiVirus() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' UpdateSoftwareProduct LicenseCount
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>used to update the license count attribute of the software inventory</remarks>
    <WebMethod(Description:="Updates the LicenseCount Attribute of the tbl_versaAssets_SoftwareInventory table. Returns True if successfull and Thows an Exception in case of error.")>
    Public Function UpdateSoftwareProductLicenseCount() As Boolean
        Try
            Dim DBconn As New SqlConnection(connectionString)
            Dim DBcmd As New SqlCommand
            DBcmd.Connection = DBconn
            DBcmd.CommandType = CommandType.StoredProcedure
            'arguments passed via assembly
            DBcmd.CommandText = "dbo.sp_versaAssets_Software_License_Count"
            DBcmd.Parameters.AddWithValue("@ReqCriterias", "")   'char
            'execute the query
            DBconn.Open()
            DBcmd.ExecuteNonQuery()
            DBconn.Dispose()
            DBcmd.Dispose()
        Catch ex As Exception
            Logging.WriteToLogFile(LogFile, Now & ">> Error in UpdateSoftwareProductLicenseCount() :" & ex.Message)
            Throw ex
        End Try
        Return True
    End Function


#End Region

#Region "'Third Party Software Actions'"

#End Region

#Region "'Images & Documents'"

#End Region


End Class
