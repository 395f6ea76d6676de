' The inventory agent's calls to the assets web service, as SOAP over HTTP, checked in the database.
Public Class VersaAssetsTests
    Implements IDisposable
    Private ReadOnly svc As New Soap("ixvadorAssetsWebService/versaAssetsWebService.asmx", "http://alreRen.example/")
    Private ReadOnly tag As String = Guid.NewGuid().ToString("N").Substring(0, 10)
    Private ReadOnly assets As New List(Of Integer)

    Private Function NewAsset() As Integer
        assets.Add(CInt(svc.Call("Get_NewVersaAsset")))
        Return assets.Last()
    End Function

    ' Removes the test's assets with every row that names them and its software product, and puts the asset
    ' counter back unless another caller has taken a number since.
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each id In assets
            For Each table In {"tbl_VersaAssets", "tbl_VersaAsset_SNMP_Printer", "tbl_versaAssets_AgentScans", "tbl_VersaAssetsAuditLog", "tbl_versaAssets_Disk", "tbl_versaAssets_LogicalDisk", "tbl_versaAssets_Enclosure", "tbl_versaAssets_Memory", "tbl_versaAssets_Network", "tbl_versaAssets_Processor", "tbl_versaAssets_ComputerSystem", "tbl_versaAssets_Video", "tbl_versaAssets_Sound", "tbl_versaAssets_AntiVirus", "tbl_versaAssets_SoftwareFiles"}
                Soap.Query("DELETE FROM " & table & " WHERE AssetID = @p0", id)
            Next
            Soap.Query("DELETE FROM tbl_versaAssets_SoftwareInventory WHERE ClientID = @p0", id)
        Next
        Soap.Query("DELETE FROM tbl_versaAssets_SoftwareProducts WHERE ProductName = @p0", "Product " & tag)
        If assets.Count > 0 AndAlso assets.Max() - assets.Min() + 1 = assets.Count Then
            Soap.Query("UPDATE tbl_Counters SET AssetID = @p0 WHERE RecID = 1 AND AssetID = @p1", assets.Min() - 1, assets.Max())
        End If
    End Sub

    Private Function Count(table As String, assetID As Integer) As Integer
        Return CInt(Soap.Query("SELECT COUNT(*) FROM " & table & " WHERE AssetID = @p0", assetID))
    End Function

    <Fact>
    Public Sub AgentScanRecordsEachPartOfTheComputerAndTheAuditLog()
        Dim id = NewAsset()
        ' the agent looks up its operating system's asset type and its manufacturer first
        Dim typeID = CInt(svc.Call("GetAssetTypeIDByOSName", "osName", "Microsoft Windows 10 Pro"))
        Dim manufacturerID = CInt(svc.Call("GetAssetManufacturerIDByName", "manufacturer", "Dell"))
        Assert.True(typeID > 0 AndAlso manufacturerID > 0)
        Assert.Equal(0, CInt(svc.Call("GetAssetManufacturerIDByName", "manufacturer", "None " & tag)))
        Assert.True(CBool(svc.Call("SaveHardwareAsset", "AssetID", id, "AssetDisplayID", "PC-" & tag, "AssetTypeID", typeID, "AssetManufacturerID", manufacturerID, "SerialNumber", tag, "Model", "M1", "LastLoggedOnUser", "bob", "ComputerName", "PC" & tag)))
        Assert.Equal(id, CInt(svc.Call("GetAssetID", "SerialNumber", tag)))
        Assert.Equal(typeID, CInt(Soap.Query("SELECT AssetTypeID FROM tbl_VersaAssets WHERE AssetID = @p0", id)))
        Assert.Equal(0, CInt(svc.Call("SaveAgentScans", "AssetID", id, "mode", 1, "Description", "started", "AssetStatusID", 1)))
        ' a second start while this computer's scan runs is refused
        Assert.Equal(-1, CInt(svc.Call("SaveAgentScans", "AssetID", id, "mode", 1, "Description", "started", "AssetStatusID", 1)))

        Assert.True(CBool(svc.Call("SaveDisk", "AssetID", id, "SeqNum", 1, "PNPDeviceID", "IDE\DISK", "Model", "HD1", "Description", "Disk", "DeviceID", "PHYSICALDRIVE0", "Index", 0, "InterfaceType", "IDE", "Manufacturer", "Acme", "MediaType", "Fixed", "Partitions", 2, "Size", "500")))
        Assert.True(CBool(svc.Call("SaveLogicalDisk", "AssetID", id, "SeqNum", 1, "Name", "C:", "Size", "500", "FreeSpace", "200")))
        Assert.True(CBool(svc.Call("SaveEnclosure", "AssetID", id, "Manufacturer", "Acme", "SerialNumber", tag)))
        Assert.True(CBool(svc.Call("SaveMemory", "AssetID", id, "TotalPageFileSpace", "1", "TotalPhysicalMemory", "8", "TotalVirtualMemory", "16")))
        Assert.True(CBool(svc.Call("SaveNetwork", "AssetID", id, "SeqNum", 1, "DefaultIPGateway", "10.0.0.1", "DHCPEnabled", True, "Index", 1, "IPAddress", "10.0.0.5", "IPSubnet", "255.0.0.0", "MACAddress", "00:11", "ServiceName", "e1000", "DHCPServer", "10.0.0.1")))
        Assert.True(CBool(svc.Call("SaveProcessor", "AssetID", id, "SeqNum", 1, "CurrentClockSpeed", 2000, "DeviceID", "CPU0", "Family", 2, "Manufacturer", "Acme", "MaxClockSpeed", 3000, "Name", "P1", "Version", "1", "ProcessorID", "X1", "ProcessorType", 3, "Revision", 1)))
        Assert.True(CBool(svc.Call("SaveSystem", "AssetID", id, "Description", "PC", "Domain", "LAB", "Model", "M2", "Name", "NAME" & tag, "Roles", "ws", "UserName", "carol", "Manufacturer", "Acme", "NumberOfProcessors", 1, "SystemType", "x64", "OSName", "OS", "ChassisType", "3", "LastBootUpTime", "2024", "BiosVersion", "1")))
        Assert.True(CBool(svc.Call("SaveVideo", "AssetID", id, "SeqNum", 1, "VideoProcessor", "V", "AdapterRAM", 1073741824L * 4, "Name", "Video", "Description", "Video", "DeviceID", "VC0", "VideoModeDescription", "1920x1080", "DriverDate", "2024", "DriverVersion", "1", "InstalledDisplayDrivers", "v.dll", "CurrentBitsPerPixel", 32, "CurrentHorizontalResolution", 1920, "CurrentVerticalResolution", 1080, "CurrentRefreshRate", 60)))
        Assert.True(CBool(svc.Call("SaveSound", "AssetID", id, "SeqNum", 1, "Availability", "3", "Description", "Sound", "DeviceID", "S0", "InstallDate", "2024", "Manufacturer", "Acme", "Name", "Sound", "PNPDeviceID", "HDAUDIO", "ProductName", "Sound", "Status", "OK")))
        Assert.True(CBool(svc.Call("SaveAntiVirus", "AssetID", id, "SeqNum", 1, "DisplayName", "AV " & tag, "IsEnabled", True, "IsUpToDate", False)))
        For Each table In {"tbl_versaAssets_Disk", "tbl_versaAssets_LogicalDisk", "tbl_versaAssets_Enclosure", "tbl_versaAssets_Memory", "tbl_versaAssets_Network", "tbl_versaAssets_Processor", "tbl_versaAssets_ComputerSystem", "tbl_versaAssets_Video", "tbl_versaAssets_Sound", "tbl_versaAssets_AntiVirus"}
            Assert.Equal(1, Count(table, id))
        Next
        Assert.Equal(4294967296L, CLng(Soap.Query("SELECT AdapterRAM FROM tbl_versaAssets_Video WHERE AssetID = @p0", id)))
        Assert.Equal("NAME" & tag, CStr(Soap.Query("SELECT ComputerName FROM tbl_VersaAssets WHERE AssetID = @p0", id)))

        ' the finish sets the asset's status and writes the audit log
        Assert.Equal(0, CInt(svc.Call("SaveAgentScans", "AssetID", id, "mode", 2, "Description", "finished " & tag, "AssetStatusID", 2)))
        Assert.Equal(2, CInt(Soap.Query("SELECT AssetStatusID FROM tbl_VersaAssets WHERE AssetID = @p0", id)))
        Assert.Equal(20, CInt(Soap.Query("SELECT AuditTypeID FROM tbl_VersaAssetsAuditLog WHERE AssetID = @p0 AND Description = @p1", id, "finished " & tag)))
        Assert.Equal(0, CInt(Soap.Query("SELECT COUNT(*) FROM tbl_versaAssets_AgentScans WHERE AssetID = @p0 AND Active = 1", id)))
    End Sub

    <Fact>
    Public Sub SoftwareInventoryCountsLicencesAndClears()
        Dim client = NewAsset()
        Dim product = "Product " & tag
        Assert.Equal(0, CInt(svc.Call("GetSoftwareAssetID", "CompanyName", "Acme", "ProductName", product, "ProductVersion", "1.0", "ProductLanguage", "en")))
        Dim fileID = CInt(svc.Call("SaveSoftwareProduct", "CompanyName", "Acme", "ProductName", product, "ProductVersion", "1.0", "ProductLanguage", "en"))
        Assert.True(fileID > 0)
        Assert.Equal(fileID, CInt(svc.Call("GetSoftwareAssetID", "CompanyName", "Acme", "ProductName", product, "ProductVersion", "1.0", "ProductLanguage", "en")))
        Assert.True(CBool(svc.Call("SaveSoftwareFile", "FileID", fileID, "AssetID", client, "FileName", "app.exe", "FileDescription", product, "FileVersion", "1.0", "FileSize", 1234)))
        Assert.True(CBool(svc.Call("SaveSoftwareInventory", "ClientID", client, "AssetID", 0, "FileID", fileID, "FilePath", "C:\app\app.exe", "FileModifiedDate", "2024-05-06 07:08:09")))
        Assert.True(CBool(svc.Call("UpdateSoftwareProductLicenseCount")))
        Assert.Equal(1, CInt(Soap.Query("SELECT LicenseCount FROM tbl_versaAssets_SoftwareProducts WHERE FileID = @p0", fileID)))

        Assert.True(CBool(svc.Call("ClearSoftwareInventory", "ClientID", client)))
        Assert.Equal(0, CInt(Soap.Query("SELECT COUNT(*) FROM tbl_versaAssets_SoftwareInventory WHERE ClientID = @p0", client)))
        Assert.True(CBool(svc.Call("UpdateSoftwareProductLicenseCount")))
        Assert.Equal(0, CInt(Soap.Query("SELECT LicenseCount FROM tbl_versaAssets_SoftwareProducts WHERE FileID = @p0", fileID)))

        Assert.Equal(0, CInt(svc.Call("SaveAgentSoftwareScan", "AssetID", client, "Description", "software " & tag, "AssetStatusID", 1)))
        Assert.Equal(1, CInt(Soap.Query("SELECT COUNT(*) FROM tbl_VersaAssetsAuditLog WHERE AssetID = @p0 AND Description = @p1", client, "software " & tag)))
    End Sub

    <Fact>
    Public Sub PrinterAndSoftwareAssetsAreSavedAndLinkedToTheirParent()
        Dim printer = NewAsset()
        Assert.True(CBool(svc.Call("SaveNetworkPrinter", "AssetID", printer, "AssetDisplayID", "PRN-" & tag, "PrinterPort", "10.1.1.9", "DeviceName", "Printer " & tag, "AssetManufacturerID", 1, "SerialNumber", "", "Model", "LJ", "Location", "Office")))
        Assert.Equal(-16, CInt(Soap.Query("SELECT AssetTypeID FROM tbl_VersaAssets WHERE AssetID = @p0", printer)))
        ' a printer without a serial number is known by its display id
        Assert.Equal(printer, CInt(svc.Call("GetAssetID", "SerialNumber", "PRN-" & tag)))
        Assert.Equal("10.1.1.9", CStr(Soap.Query("SELECT IPAddress FROM tbl_VersaAsset_SNMP_Printer WHERE AssetID = @p0", printer)))

        Dim software = NewAsset()
        Assert.True(CBool(svc.Call("SaveSoftwareAsset", "AssetID", software, "ProductName", "Suite " & tag)))
        Assert.Equal(-33, CInt(Soap.Query("SELECT AssetTypeID FROM tbl_VersaAssets WHERE AssetDisplayID = @p0", "Suite " & tag)))

        Assert.True(CBool(svc.Call("SaveAssetPID", "AssetID", software, "ParentAssetDisplayID", "PRN-" & tag)))
        Assert.Equal(printer, CInt(Soap.Query("SELECT AssetPID FROM tbl_VersaAssets WHERE AssetID = @p0", software)))
    End Sub
End Class
