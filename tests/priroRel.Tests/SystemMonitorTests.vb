Imports Microsoft.Web.Administration

''' <summary>
''' priroRel's jobs on the running program. Windows services cannot be listed or controlled
''' under Mono (no WMI, no Service Control Manager): every service panel shows "not installed",
''' and a start or stop ends in ServiceController.
''' One program serves the whole run: the tests run in the order of their names, the reloading
''' and the window manager's work last.
''' </summary>
<Collection("priroRel"), TestCaseOrderer("priroRel.Tests.ByName", "priroRel.Tests")>
Public Class SystemMonitorTests

    <Fact>
    Public Sub Job1_StatusCheckShowsDatabaseWebSitePoolAndServicesPerPanel()
        Dim app = FirstCheck()
        Assert.Equal("System is currently running successfully", app.Value("lblHeadingStatus", "Text"))
        Assert.Contains("/ixvadorSRS/"" accessed successfully.", app.Value("lblError", "Text"))
        Using iis As New ServerManager()
            Assert.Equal(ObjectState.Started, iis.ApplicationPools("ixvadorSRS").State)
        End Using
        For Each status In {"lblStatus1", "lblStatus2", "lblStatus3", "lblStatus5", "lblStatus6", "lblStatus7"}
            Assert.Equal("Service is not installed.", app.Value(status, "Text"))
        Next

        ' The site goes down: the next refresh shows it on the site's panel.
        Site.Stop()
        app.Raise("pboxRefresh", "Click")
        Assert.Contains("Error Retrieving Windows Services", app.DismissMessage())
        app.WaitText("lblStatus", "Error trying to access website URL")
        app.WaitText("lblHeadingStatus", "System has error(s) please review")
    End Sub

    <Fact>
    Public Sub Job1_StatusCheckWorksAgainWhenTheDatabaseIsBack()
        Dim app = FirstCheck()
        ' One pass cannot reach the database; the next pass, with it back, runs every check again:
        ' the site, down since Job1, is seen again.
        Db("DROP TABLE tbl_CurrentVersion")
        app.Raise("pboxRefresh", "Click")
        app.WaitText("lblHeadingStatus", "Error Connecting to SQL Server")
        Db("CREATE TABLE tbl_CurrentVersion (CurrentVersion nvarchar(50) NULL)")
        Db("INSERT INTO tbl_CurrentVersion (CurrentVersion) VALUES ('6.1.7')")
        app.Raise("pboxRefresh", "Click")
        Assert.Contains("Error Retrieving Windows Services", app.DismissMessage())
        app.WaitText("lblHeadingStatus", "System has error(s) please review")
    End Sub

    <Fact>
    Public Sub Job2_PanelsOpenAsAnAccordionAndLightUpOnHover()
        Dim app = FirstCheck()
        For Each p In {"SRS", "CRMMailIn", "CRMMailOut", "AssetsAgent", "3CXServer"}
            Dim panel = "PanelVersa" & p
            Dim lit = Function() app.Value(panel, "BackgroundImage") IsNot Nothing
            app.Raise(panel, "MouseEnter")
            Assert.True(lit(), panel & ".MouseEnter")
            app.Raise(panel, "MouseLeave")
            Assert.False(lit(), panel & ".MouseLeave")
            app.Raise("lblVersa" & p, "MouseEnter")
            Assert.True(lit(), "lblVersa" & p & ".MouseEnter")
            If p <> "SRS" Then
                app.Raise(panel, "MouseLeave")
                app.Raise("btnVersa" & p, "MouseEnter")
                Assert.True(lit(), "btnVersa" & p & ".MouseEnter")
            End If
            For Each clicked In {panel, "lblVersa" & p}
                app.Raise(panel, "MouseLeave")
                app.Raise(clicked, "Click")
                Assert.True(lit(), clicked & ".Click")
            Next
        Next
        ' Opening a panel closes the others and moves the panels below it down by 30. (The
        ' assets agent and 3CX panels are given their windows by the check thread, which then
        ' ends: they take no new size here.)
        app.Raise("PanelVersaCRMMailIn", "Click")
        Assert.Equal("68", app.Value("PanelVersaCRMMailIn", "Height"))
        Assert.Equal("235", app.Value("PanelVersaCRMMailOut", "Top"))
        app.Raise("Panel3", "Click")
        Assert.Equal("38", app.Value("PanelVersaCRMMailIn", "Height"))
        app.Raise("lblVersaSRS", "Click")
        Assert.Equal("68", app.Value("PanelVersaSRS", "Height"))
        Assert.Equal("38", app.Value("PanelVersaCRMMailIn", "Height"))
        Assert.Equal("79", app.Value("PanelDalvaRia", "Top"))
        Assert.Equal("196", app.Value("PanelVersaCRMMailIn", "Top"))
        app.Raise("lblVersaCRMMailOut", "Click")
        Assert.Equal("68", app.Value("PanelVersaCRMMailOut", "Height"))
        Assert.Equal("38", app.Value("PanelVersaSRS", "Height"))
    End Sub

    <Fact>
    Public Sub Job3_StartAndStopEndInTheServiceControlManager()
        Dim app = FirstCheck()
        For Each b In {"CRMMailIn", "CRMMailOut", "AssetsAgent", "3CXServer"}
            app.Raise("btnVersa" & b, "Click")
            Assert.Equal("False", app.Value("btnVersa" & b, "Enabled"))
            Assert.Equal("versa" & b, app.Field("strCurrentServiceName"))
            ' The action's thread ends in ServiceController.GetServices (not implemented by
            ' Mono): no completion comes back, so the button stays disabled.
            AppDriver.Wait(Function() app.Field("objThread") = "False", "the end of the action for " & b)
            Threading.Thread.Sleep(3500)
            Assert.Equal("False", app.Value("btnVersa" & b, "Enabled"))
        Next
    End Sub

    <Fact>
    Public Sub Job4_ConfigurationDialogTestsTheConnectionAndSavesBothConfigs()
        Dim app = FirstCheck()
        app.Raise("pboxConfig", "Click")
        Assert.True(app.IsOpen("SystemConfig"))
        Assert.Equal("versaCRMMailIn", app.Value("txtIxvadorCRMMailIn", "Text"))

        app.Raise("lnkConnect", "LinkClicked")
        Assert.True(app.IsOpen("SQLConnect"))
        app.Type("txtServerName", Server)
        app.SetValue("radUserpass", "Checked", True)
        app.Type("txtUsername", "sa")
        app.Type("txtDatabase", DatabaseName)
        ' The server refuses a wrong password: the dialog shows its message and stays open.
        app.Type("txtPassword", "wrong")
        app.Click("btnConnect")
        Assert.StartsWith("Login failed for user 'sa'.", NextMessage(app))
        Assert.True(app.IsOpen("SQLConnect"))
        app.Type("txtPassword", "sa")
        app.SetValue("chkRemConnection", "Checked", True)
        app.Click("btnConnect")
        AppDriver.Wait(Function() Not app.IsOpen("SQLConnect"), "the connection test")
        Assert.Equal("Server=" & Server & "; Database=" & DatabaseName & "; uid=sa; pwd=sa", app.Value("txtSQLConnectionString", "Text"))

        app.SetValue("numRefreshRate", "Value", 120D)
        app.Type("txtDalvaRia", "dalvaRiaTest")
        app.Click("btnOK")
        Assert.Contains("needs to restart", NextMessage(app))

        For Each file In {"priroRel.exe.config", "versaSRSServiceMonitor.exe.config"}
            Dim config = XDocument.Load(Path.Combine(AppDir, file))
            Dim setting = Function(key As String) CStr(config.Descendants("add").Single(Function(a) CStr(a.Attribute("key")) = key).Attribute("value"))
            Assert.Equal("120", setting("RefreshRate"))
            Assert.Equal("dalvaRiaTest", setting("dalvaRiaServiceName"))
            Assert.Equal("Server=" & Server & "; Database=" & DatabaseName & "; uid=sa; pwd=sa", CStr(config.Descendants("add").Single(Function(a) CStr(a.Attribute("name")) = "SqlServerConnectionString").Attribute("connectionString")))
        Next
        ' Remembered: server, database and user in plain text, the password encrypted.
        Dim own = XDocument.Load(Path.Combine(AppDir, "priroRel.exe.config"))
        Dim remembered = Function(key As String) CStr(own.Descendants("add").Single(Function(a) CStr(a.Attribute("key")) = key).Attribute("value"))
        Assert.Equal(Server, remembered("DBServerName"))
        Assert.Equal(DatabaseName, remembered("DatabaseName"))
        Assert.Equal("sa", remembered("DBUsername"))
        Assert.NotEqual("sa", remembered("DBPassword"))
    End Sub

    <Fact>
    Public Sub Job5_ViewLogOpensTheServiceLogFromTheTempFolder()
        Dim app = FirstCheck()
        app.Raise("LinkLabel5", "Click")
        Assert.Equal("versaCRMMailIn log file does not exists!", NextMessage(app))

        File.WriteAllText(Path.Combine(LogDir, "versaCRMMailInLog.txt"), "started")
        ' The log is handed to the shell, which Mono cannot do for a text file.
        Dim refused = Assert.ThrowsAny(Of ComponentModel.Win32Exception)(Sub() app.Raise("LinkLabel5", "Click"))
        Assert.Contains("Process.Start", refused.StackTrace)
    End Sub

    <Fact>
    Public Sub Job6_MinimiseHidesToTheTrayAndDoubleClickRestores()
        Dim app = FirstCheck()
        ' Minimising is the window manager's work: the desktop's one, here openbox.
        Using wm = Process.Start(New ProcessStartInfo("openbox") With {.UseShellExecute = False, .RedirectStandardError = True})
            Try
                Threading.Thread.Sleep(1000)
                app.Minimise()
                AppDriver.Wait(Function() Not app.MainVisible(), "the window hidden")
                Assert.EndsWith(" False", app.MainState())
                ' The window manager's own iconify ends before the window is restored.
                Threading.Thread.Sleep(2000)
                app.DoubleClickTray()
                Dim state = ""
                Try
                    AppDriver.Wait(Function()
                                       state = app.MainVisible() & " " & app.MainState()
                                       Return state = "True Normal True"
                                   End Function, "the window restored", 20)
                Catch ex As TimeoutException
                    Throw New TimeoutException(ex.Message & " (visible, state, in taskbar: " & state & ")")
                End Try
                ' Shown again, the window loads anew under Mono and runs a fresh status check.
                Assert.StartsWith("Error Retrieving Windows Services", app.DismissMessage())
                app.WaitText("lblFooterStatus", "Last Refreshed")
            Finally
                wm.Kill()
            End Try
        End Using
    End Sub
End Class

Public Class ByName
    Implements Xunit.Sdk.ITestCaseOrderer

    Public Function OrderTestCases(Of TTestCase As Xunit.Abstractions.ITestCase)(testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements Xunit.Sdk.ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(t) t.TestMethod.Method.Name)
    End Function
End Class
