Imports System.Diagnostics
Imports Microsoft.Web.Administration

''' <summary>alroVex's jobs: install on a new site, on an existing site, and uninstall. IIS is the
''' stand-in in stubs/WebAdministration, kept in a file of this test's own.</summary>
Public Class SetupTests
    Implements IDisposable

    Private Shared ReadOnly _installDir As String = Path.Combine(Path.GetTempPath(), "setupTest_" & Process.GetCurrentProcess().Id, "Install")

    Public Sub New()
        If Directory.Exists(_installDir) Then
            For Each d In Directory.GetDirectories(_installDir).Where(Function(x) Path.GetFileName(x) <> "alroVex")
                Directory.Delete(d, True)
            Next
            For Each f In Directory.GetFiles(_installDir).Concat({Path.Combine(_installDir, "alroVex", "uninstall.ini")})
                File.Delete(f)
            Next
        End If
        Directory.CreateDirectory(Path.Combine(_installDir, "ixvadorSRS"))
        Environment.SetEnvironmentVariable("IIS_APPHOST_CONFIG", Path.Combine(_installDir, "..", "applicationHost.config"))
        File.WriteAllText(Path.Combine(_installDir, "Installation_Notes.htm"), "<a href=""[LANVOVANURL]"">setup</a> <a href=""[VERSASRSURL]"">portal</a>")
        File.WriteAllText(Path.Combine(_installDir, "ixvadorSRS", "web.config"), "<add key=""BaseURL"" value=""[BASEURL]"" />")
        ' Stands for the shipped service scripts: records the argument it was given.
        For Each script In {"install_services.cmd", "uninstall_services.cmd"}
            Dim p = Path.Combine(_installDir, script)
            File.WriteAllText(p, "#!/bin/sh" & vbLf & "echo ""$1"" > """ & p & ".ran""" & vbLf)
            Process.Start("chmod", "+x """ & p & """").WaitForExit()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(Path.Combine(_installDir, "..", "applicationHost.config"))
    End Sub

    Private Function Ini() As String
        Return File.ReadAllText(Path.Combine(_installDir, "alroVex", "uninstall.ini"))
    End Function

    <Fact>
    Public Sub InstallOnNewSite()
        Dim text = FormDriver.Create(_installDir).Install(0, "SRS Site", "8080", "", "crmsvc")

        Using iis As New ServerManager()
            Dim site = iis.Sites("SRS Site")
            Assert.Equal(8080, site.Bindings(0).EndPoint.Port)
            Assert.Equal("SRS Site", site.Applications("/").ApplicationPoolName)
            Assert.Equal("SRS Site - SRSConnect", site.Applications("/SRSConnect").ApplicationPoolName)
            Assert.Equal(7, site.Applications.Count)
            Assert.NotNull(iis.ApplicationPools("SRS Site - SRSConnect"))
        End Using
        Assert.Contains("NewSite=1", Ini())
        Assert.Contains("SiteName=SRS Site", Ini())
        Assert.Contains("ServiceName=crmsvc", Ini())
        Assert.Equal("crmsvc", File.ReadAllText(Path.Combine(_installDir, "install_services.cmd.ran")).Trim())
        Assert.Contains("Windows services also successfully installed.", text)
        Assert.Equal("<a href=""http://localhost:8080/lanvoVan/startup.aspx"">setup</a> <a href=""http://localhost:8080/default.aspx"">portal</a>",
                     File.ReadAllText(Path.Combine(_installDir, "Installation_Notes.htm")))
        Assert.Contains("value=""http://localhost:8080""", File.ReadAllText(Path.Combine(_installDir, "ixvadorSRS", "web.config")))
    End Sub

    <Fact>
    Public Sub InstallOnExistingSite()
        Using iis As New ServerManager()
            iis.Sites.Add("Default Web Site", "http", "*:80:intranet", "/var/www")
            iis.CommitChanges()
        End Using

        Dim text = FormDriver.Create(_installDir).Install(1, "", "", "", Nothing)

        Using iis As New ServerManager()
            Dim apps = iis.Sites("Default Web Site").Applications
            Assert.Equal(8, apps.Count)
            Assert.Equal("ixvadorSRS", apps("/ixvadorSRS").ApplicationPoolName)
            Assert.Equal("SRSConnect", apps("/ixvadorSurvey").ApplicationPoolName)
            Assert.NotNull(iis.ApplicationPools("SRSConnect"))
        End Using
        Assert.Contains("NewSite=0", Ini())
        Assert.DoesNotContain("ServiceName", Ini())
        Assert.False(File.Exists(Path.Combine(_installDir, "install_services.cmd.ran")))
        Assert.Contains("http://intranet/ixvadorSRS/default.aspx", File.ReadAllText(Path.Combine(_installDir, "Installation_Notes.htm")))
        Assert.DoesNotContain("Windows services", text)
    End Sub

    <Fact>
    Public Sub UninstallRemovesNewSiteAndServices()
        Using iis As New ServerManager()
            iis.ApplicationPools.Add("Other")
            iis.CommitChanges()
        End Using
        ' The install on a new site writes the uninstall.ini that the uninstall reads.
        FormDriver.Create(_installDir).Install(0, "SRS Site", "8080", "", "crmsvc")
        Dim programDir = Path.Combine(_installDir, "alroVex")

        ' The program is started with /u as the uninstall shortcut does.
        Using p = Process.Start(New ProcessStartInfo("bash", "-c ""exec mono alroVex.exe /u > /dev/null 2>&1""") With {.WorkingDirectory = programDir, .UseShellExecute = False})
            Try
                Dim until = DateTime.Now.AddSeconds(60)
                While File.Exists(Path.Combine(programDir, "uninstall.ini")) AndAlso DateTime.Now < until
                    Threading.Thread.Sleep(100)
                End While
            Finally
                p.Kill()
            End Try
        End Using

        Assert.False(File.Exists(Path.Combine(programDir, "uninstall.ini")))
        Using iis As New ServerManager()
            Assert.Null(iis.Sites("SRS Site"))
            Assert.Equal({"Other"}, iis.ApplicationPools.Select(Function(x) x.Name).ToArray())
        End Using
        Assert.Equal("crmsvc", File.ReadAllText(Path.Combine(_installDir, "uninstall_services.cmd.ran")).Trim())
    End Sub

    <Fact>
    Public Sub InstallOnExistingSiteWithAnotherPort()
        Using iis As New ServerManager()
            iis.Sites.Add("Intranet", "http", "*:8080:intranet", "/var/www")
            iis.CommitChanges()
        End Using

        FormDriver.Create(_installDir).Install(1, "", "", "", Nothing)

        Assert.Contains("http://intranet:8080/ixvadorSRS/default.aspx", File.ReadAllText(Path.Combine(_installDir, "Installation_Notes.htm")))
    End Sub

    <Fact>
    Public Sub UninstallAfterTheSiteWasDeleted()
        FormDriver.Create(_installDir).Install(0, "SRS Site", "8080", "", Nothing)
        Using iis As New ServerManager()
            iis.Sites.Remove(iis.Sites("SRS Site"))
            iis.CommitChanges()
        End Using
        Dim programDir = Path.Combine(_installDir, "alroVex")

        Using p = Process.Start(New ProcessStartInfo("bash", "-c ""exec mono alroVex.exe /u > /dev/null 2>&1""") With {.WorkingDirectory = programDir, .UseShellExecute = False})
            Try
                Dim until = DateTime.Now.AddSeconds(60)
                While File.Exists(Path.Combine(programDir, "uninstall.ini")) AndAlso Not p.HasExited AndAlso DateTime.Now < until
                    Threading.Thread.Sleep(100)
                End While
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
        End Using

        Assert.False(File.Exists(Path.Combine(programDir, "uninstall.ini")))
    End Sub
End Class
