Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' What the priroRel tests share: a database of their own on the SQL Server stand-in
''' (PRIROREL_TEST_SERVER, default 127.0.0.1,14330) holding what the monitor reads, a web site
''' answering on a loopback port, an IIS stand-in file with a stopped application pool, the log
''' folder, and the running program started from a folder of its own.
''' </summary>
Public Module TestEnvironment
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "prirorelTest_" & Process.GetCurrentProcess().Id)
    Public ReadOnly AppDir As String = Path.Combine(Root, "monitor")
    Public ReadOnly LogDir As String = Path.Combine(Root, "logs")
    Public ReadOnly IisFile As String = Path.Combine(Root, "applicationHost.config")
    Public Const DatabaseName As String = "priroRelTest"
    Public Site As HttpListener
    Private _app As AppDriver

    Public ReadOnly Property Server As String
        Get
            Return If(Environment.GetEnvironmentVariable("PRIROREL_TEST_SERVER"), "127.0.0.1,14330")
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

    Public Sub DropDatabase()
        Master("IF DB_ID('" & DatabaseName & "') IS NOT NULL DROP DATABASE " & DatabaseName)
    End Sub

    Public Function App() As AppDriver
        If _app IsNot Nothing Then Return _app
        DropDatabase()
        Master("CREATE DATABASE " & DatabaseName)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Directory.CreateDirectory(LogDir)
        Db("CREATE TABLE tbl_CurrentVersion (CurrentVersion nvarchar(50) NULL)")
        Db("INSERT INTO tbl_CurrentVersion (CurrentVersion) VALUES ('6.1.7')")
        Db("CREATE TABLE tbl_SystemSettings (RecNum int NOT NULL, LicenseKey nvarchar(200) NULL)")
        Db("INSERT INTO tbl_SystemSettings (RecNum, LicenseKey) VALUES (1, '')")
        Db("CREATE TABLE tbl_ServiceState (RecID int NOT NULL, DalvaRia datetime NULL, ObnoTia datetime NULL, CaldaLor datetime NULL, IxvadorSRSReplication datetime NULL)")
        Db("CREATE TABLE tbl_VCRMServiceState (RecID int NOT NULL, versaCRMMailIn datetime NULL, versaCRMMailOut datetime NULL)")
        Db("INSERT INTO tbl_ServiceState (RecID, DalvaRia) VALUES (1, GETDATE())")
        Db("INSERT INTO tbl_VCRMServiceState (RecID, versaCRMMailIn) VALUES (1, GETDATE())")
        Db("CREATE TABLE tbl_ApplicationSettings (ID int NOT NULL, Name nvarchar(100) NULL, Description nvarchar(200) NULL, TypeID int NULL, Value1 nvarchar(400) NULL, Value2 nvarchar(400) NULL, Value3 nvarchar(400) NULL, Value4 nvarchar(400) NULL, Status int NULL)")
        Db("INSERT INTO tbl_ApplicationSettings (ID, Name, TypeID, Value1, Status) VALUES (1, 'versasrsurl', 2, 'http://127.0.0.1:" & port & "/ixvadorSRS/', 1), (2, 'tempfolder', 2, '" & LogDir & "', 1)")

        ' The monitored web site.
        Site = New HttpListener()
        Site.Prefixes.Add("http://127.0.0.1:" & port & "/ixvadorSRS/")
        Site.Start()
        Dim serve As New Thread(Sub()
                                    Try
                                        Do
                                            Dim ctx = Site.GetContext()
                                            Dim body = Text.Encoding.ASCII.GetBytes("<html>portal</html>")
                                            ctx.Response.OutputStream.Write(body, 0, body.Length)
                                            ctx.Response.Close()
                                        Loop
                                    Catch ex As Exception
                                    End Try
                                End Sub) With {.IsBackground = True}
        serve.Start()

        ' IIS: the pool that system.xml names, stopped.
        File.WriteAllText(IisFile, "<configuration><system.applicationHost><applicationPools><add name=""ixvadorSRS"" state=""Stopped"" /></applicationPools><sites /></system.applicationHost></configuration>")
        Environment.SetEnvironmentVariable("IIS_APPHOST_CONFIG", IisFile)

        ' The program's folder: its config pointed at this test's database, and the monitor
        ' service's config beside it (the configuration dialog saves both).
        Directory.CreateDirectory(AppDir)
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        Dim config = XDocument.Load(Path.Combine(bin, "priroRel.exe.config"))
        config.Descendants("add").Single(Function(a) CStr(a.Attribute("name")) = "SqlServerConnectionString").SetAttributeValue("connectionString", "Server=" & Server & ";Database=" & DatabaseName & ";uid=sa;pwd=sa;Encrypt=False")
        config.Descendants("add").Single(Function(a) CStr(a.Attribute("key")) = "RefreshRate").SetAttributeValue("value", "3600")
        config.Save(Path.Combine(AppDir, "priroRel.exe.config"))
        config.Save(Path.Combine(AppDir, "versaSRSServiceMonitor.exe.config"))
        ' Started from another folder, as from a shortcut: the files beside the program are still its own.
        Environment.CurrentDirectory = Root

        _app = AppDriver.Start(AppDir)
        Return _app
    End Function

    ''' <summary>The program's first status check: it reports that Windows services cannot be
    ''' listed here (no WMI under Mono), then finishes the pass.</summary>
    Public Function FirstCheck() As AppDriver
        Static done As Boolean
        Dim a = App()
        If Not done Then
            Assert.Contains("Error Retrieving Windows Services", a.DismissMessage())
            a.WaitText("lblFooterStatus", "Last Refreshed")
            done = True
        End If
        Return a
    End Function

    ''' <summary>The next message the program shows, past the services report of any check
    ''' pass running meanwhile.</summary>
    Public Function NextMessage(app As AppDriver) As String
        Dim text As String
        Do
            text = app.DismissMessage()
        Loop While text.StartsWith("Error Retrieving Windows Services")
        Return text
    End Function
End Module

''' <summary>The run's tests share the program; the database they made goes when they are done.</summary>
<CollectionDefinition("priroRel")>
Public Class PriroRelRun
    Implements ICollectionFixture(Of TestDatabase)
End Class

Public Class TestDatabase
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        DropDatabase()
    End Sub
End Class
