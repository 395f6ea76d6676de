Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports Ionic.Zip

''' <summary>
''' What the soldeRa tests share: a database on the SQL Server stand-in (its connection string in
''' SOLDERA_TEST_DB, default the stand-in on 127.0.0.1,14330), the update service stand-in serving
''' two packages (1.0.0 to 1.0.1 to 1.0.2), an installed application folder, and the running program.
''' </summary>
Public Module TestEnvironment
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "solderaTest_" & Process.GetCurrentProcess().Id)
    Public ReadOnly AppDir As String = Path.Combine(Root, "tool")
    Public ReadOnly InstallDir As String = Path.Combine(Root, "ixvadorSRS")
    Public ReadOnly PackageDir As String = Path.Combine(Root, "packages")
    Public Const DatabaseName As String = "soldeRaTest"
    Private _app As AppDriver
    Private _service As UpdaterWebService.UpdaterHost

    Public ReadOnly Property Server As String
        Get
            Return If(Environment.GetEnvironmentVariable("SOLDERA_TEST_SERVER"), "127.0.0.1,14330")
        End Get
    End Property

    Public Function Db(sql As String) As Object
        Using cn As New SqlConnection("Server=" & Server & ";Database=" & DatabaseName & ";uid=sa;pwd=sa;Encrypt=False")
            cn.Open()
            Return New SqlCommand(sql, cn).ExecuteScalar()
        End Using
    End Function

    Private Sub Master(sql As String)
        Using cn As New SqlConnection("Server=" & Server & ";Database=master;uid=sa;pwd=sa;Encrypt=False")
            cn.Open()
            Call New SqlCommand(sql, cn).ExecuteNonQuery()
        End Using
    End Sub

    Private Sub DropDatabase()
        Master("IF DB_ID('" & DatabaseName & "') IS NOT NULL DROP DATABASE " & DatabaseName)
    End Sub

    Public Function App() As AppDriver
        If _app IsNot Nothing Then Return _app
        DropDatabase()
        Master("CREATE DATABASE " & DatabaseName)
        Db("CREATE TABLE tbl_ApplicationSettings (ID int NOT NULL PRIMARY KEY, Value1 nvarchar(max) NULL, Name nvarchar(4000) NULL)")
        Db("CREATE TABLE tbl_CurrentVersion (CurrentVersion nvarchar(4000) NULL)")
        Db("INSERT INTO tbl_ApplicationSettings (ID, Value1, Name) VALUES (2, 'Service Desk', 'apptitle'), (199, 'http://127.0.0.1:8080/ixvadorSRS/', 'baseurl')")
        Db("INSERT INTO tbl_CurrentVersion (CurrentVersion) VALUES ('1.0.0')")

        Directory.CreateDirectory(Path.Combine(InstallDir, "bin"))
        File.WriteAllText(Path.Combine(InstallDir, "default.aspx"), "version 1.0.0")
        File.WriteAllText(Path.Combine(InstallDir, "web.config"), "<configuration><appSettings><add key=""BaseURL"" value=""old"" /></appSettings></configuration>")
        Directory.CreateDirectory(Path.Combine(PackageDir, "ixvadorSRS"))
        MakePackage("1.0.0", "1.0.1", "Fixes the portal page.")
        MakePackage("1.0.1", "1.0.2", "Adds reports." & vbLf & "Release Date: 1 May 2026" & vbLf & "Reports by team.")

        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        _service = New UpdaterWebService.UpdaterHost("http://127.0.0.1:" & port & "/", PackageDir)
        _service.Start()

        ' The program's own config, pointed at this test's database, service and folders.
        Directory.CreateDirectory(AppDir)
        Dim configPath = Path.Combine(AppDir, "soldeRa.exe.config")
        Dim config = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "soldeRa.exe.config"))
        Dim settings As New Dictionary(Of String, String) From {
            {"DefaultInstallPath", InstallDir}, {"UpdateDownloadSite", "http://127.0.0.1:" & port & "/updates/"},
            {"DBServerName", Server}, {"DatabaseName", DatabaseName}, {"DBUsername", "sa"}, {"DBPassword", "sa"}}
        For Each add In config.Root.Element("appSettings").Elements("add")
            If settings.ContainsKey(CStr(add.Attribute("key"))) Then add.SetAttributeValue("value", settings(CStr(add.Attribute("key"))))
        Next
        config.Descendants("setting").Single().Element("value").Value = "http://127.0.0.1:" & port & "/UpdaterWebService.asmx"
        config.Save(configPath)

        ' The program reads the processor entry that Windows keeps; Mono's registry gets it here.
        Dim registry = Path.Combine(Root, "registry")
        Dim cpu = Path.Combine(registry, "LocalMachine", "hardware", "description", "system", "centralprocessor", "0")
        Directory.CreateDirectory(cpu)
        File.WriteAllText(Path.Combine(cpu, "values.xml"), "<values><value name=""Identifier"" type=""string"">Intel64 Family 6</value></values>")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registry)
        Environment.CurrentDirectory = AppDir

        _app = AppDriver.Start(AppDir)
        Return _app
    End Function

    ''' <summary>Closes the program, so that the test process can end, and drops the test's database.</summary>
    Public Sub Quit()
        If _app Is Nothing Then Return
        Try
            _app.Quit()
            _service.Stop()
        Finally
            _app = Nothing
            DropDatabase()
        End Try
    End Sub

    Private Sub MakePackage(before As String, after As String, notes As String)
        Dim name = "ixvadorSRS_" & after
        Using zip As New ZipFile()
            zip.AddEntry(name & ".xml",
                "<Update><UpdateInformation><PreviousVersion>" & before & "</PreviousVersion><UpdateVersion>" & after & "</UpdateVersion>" &
                "<ReleaseNotes>" & notes & "</ReleaseNotes></UpdateInformation>" &
                "<File>default.aspx</File></Update>")
            zip.AddEntry("default.aspx", "version " & after)
            zip.Save(Path.Combine(PackageDir, "ixvadorSRS", name & ".zip"))
        End Using
    End Sub

    ''' <summary>Connects through the connect panel unless the program is connected already.</summary>
    Public Sub Connect()
        Dim app = TestEnvironment.App()
        If app.Text("lblDatabaseName") = DatabaseName Then Return
        app.Click("btnGotoConnect")
        app.Type("txtServerName", Server)
        app.Check("radUserpass", True)
        app.Type("txtUsername", "sa")
        app.Type("txtPassword", "sa")
        app.Type("txtDatabase", DatabaseName)
        app.Click("btnConnect")
        app.WaitText("lblConnectStatus", "Successfully connected")
    End Sub
End Module
