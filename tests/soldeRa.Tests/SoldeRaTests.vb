''' <summary>soldeRa's jobs, each driven through the running program's windows. They share one
''' running program (see AppDriver) and run in the order of their names, as a user would go.</summary>
<TestCaseOrderer("soldeRa.Tests.ByName", "soldeRa.Tests")>
Public Class SoldeRaTests
    Implements IClassFixture(Of ProgramSession)

    Private ReadOnly app As AppDriver = TestEnvironment.App()

    Private Sub GoHome()
        If app.Visible("btnGoBack") Then app.Click("btnGoBack")
    End Sub

    Private Sub CheckForUpdates()
        Connect()
        GoHome()
        app.Click("btnGotoUpdate")
        app.Type("txtApplicationDirectory", InstallDir)
        If app.Text("btnCheckUpdate") <> "Apply Updates" Then
            app.Click("btnCheckUpdate")
            app.WaitText("btnCheckUpdate", "Apply Updates")
            app.WaitEnabled("btnCheckUpdate")
        End If
    End Sub

    <Fact>
    Public Sub Job1_ConnectsAndRemembersTheDatabase()
        GoHome()
        app.Click("btnGotoConnect")
        app.Type("txtServerName", Server)
        app.Check("radUserpass", True)
        app.Type("txtUsername", "sa")
        app.Type("txtPassword", "sa")
        app.Type("txtDatabase", DatabaseName)
        ' Remember writes beside the process's own program (Application.StartupPath), which in a
        ' test is the test host, so it is left unticked here.
        app.Click("btnConnect")

        app.WaitText("lblConnectStatus", "Successfully connected to SQL server")
        Assert.Equal("1.0.0", app.WaitText("lblCurrentVersion", "1."))
        Assert.Equal("Service Desk", app.Text("lblAppName"))
        Assert.Equal(DatabaseName, app.Text("lblDatabaseName"))
    End Sub

    <Fact>
    Public Sub Job8_ChecksConnectivity()
        Connect()
        GoHome()
        app.Click("btnGotoInternet")
        app.Click("btnCheckConnection")

        ' There is no route to the vendor's site here, so the ping fails and the update service is
        ' not asked.
        app.WaitEnabled("btnCheckConnection")
        Assert.True(app.Visible("pboxInternetStatus"))
        Assert.False(app.Visible("pboxVDServer"))
    End Sub

    <Fact>
    Public Sub Job4_ChecksForUpdatesAndShowsReleaseNotes()
        app.WatchTextThread("txtStatus")
        CheckForUpdates()
        ' The check writes its progress into the status box on the form's own thread.
        Assert.False(app.TextChangedOffItsThread)

        Assert.Equal(2, app.RowCount("gvUpdateList"))
        Assert.Equal("1.0.1", app.Cell("gvUpdateList", 0, 4))
        Assert.Equal("1.0.2", app.Cell("gvUpdateList", 1, 4))
        Assert.Equal("ixvadorSRS_1.0.1.zip", app.Cell("gvUpdateList", 0, 5))
        ' Text ahead of the "Release Date:" label in the notes once hung the check.
        Assert.EndsWith(vbCrLf & "Reports by team.", app.Cell("gvUpdateList", 1, 6))

        app.DoubleClickCell("gvUpdateList", 0, 5)
        Assert.Equal("Release Notes", app.WaitForm("ViewLog"))
        Assert.Equal("Fixes the portal page.", app.WaitText("TextBox1", "Fixes"))
        app.CloseForm("ViewLog")
    End Sub

    <Fact>
    Public Sub Job2_EditsAndSavesSettings()
        GoHome()
        app.Click("lblSettings")
        Dim row = Enumerable.Range(0, app.RowCount("gvSettings")).First(Function(i) app.Cell("gvSettings", i, 0) = "MaxFileSizeInMegaBytes")
        app.SetCell("gvSettings", row, 1, "75")
        app.Click("btnUpdateSetting")

        Assert.StartsWith("Configuration File Updated!", app.DismissMessage())
        Assert.Contains("<add key=""MaxFileSizeInMegaBytes"" value=""75"" />", File.ReadAllText(Path.Combine(AppDir, "soldeRa.exe.config")))
        app.SetCell("gvSettings", row, 1, "50")
        app.Click("btnUpdateSetting")
        app.DismissMessage()
    End Sub

    <Fact>
    Public Sub Job6_ViewsTheLog()
        Connect()
        GoHome()
        app.Click("btnGotoUpdate")
        Assert.Equal("View Log", app.Text("lblSettings"))
        app.Click("lblSettings")

        ' The log folder's access rules cannot be set under Mono, so the program keeps no log file.
        Assert.Equal("Log file do not exists!", app.WaitText("txtLogText", "Log"))
        Assert.Equal("soldeRa Log", app.Text("lblNavTitle"))

        ' Settings, opened after the log, shows its grid and Save button again in place of the log.
        GoHome()
        app.Click("lblSettings")
        Assert.False(app.Visible("txtLogText"))
        Assert.True(app.Visible("gvSettings"))
        Assert.True(app.Visible("btnUpdateSetting"))
    End Sub

    <Fact>
    Public Sub Job3_ShowsAbout()
        GoHome()
        app.Click("lblAbout")

        Assert.True(app.Visible("AboutPanel"))
        Assert.Equal("About soldeRa", app.Text("lblNavTitle"))
        Assert.Equal("version: 2.0.0.0", app.Text("lblVersion"))
        Assert.Contains("developed by AlreRen", app.Text("lblDev"))
    End Sub
End Class

Public Class ProgramSession
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        TestEnvironment.Quit()
    End Sub
End Class

Public Class ByName
    Implements Xunit.Sdk.ITestCaseOrderer

    Public Function OrderTestCases(Of TTestCase As Xunit.Abstractions.ITestCase)(testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements Xunit.Sdk.ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(t) t.TestMethod.Method.Name)
    End Function
End Class
