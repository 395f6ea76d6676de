Imports System.Threading

''' <summary>
''' Runs alroVex's Form1 in an application domain whose base is a copy of the program in
''' &lt;install&gt;/alroVex, so that the program finds its install folder as it does when started there.
''' One domain serves every test, since the program keeps its folder for the life of its domain.
''' </summary>
Public Class FormDriver
    Inherits MarshalByRefObject

    Private Shared _driver As FormDriver

    Public Shared Function Create(installDir As String) As FormDriver
        If _driver IsNot Nothing Then Return _driver
        Dim programDir = Path.Combine(installDir, "alroVex")
        Directory.CreateDirectory(programDir)
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        For Each f In {"alroVex.exe", "Microsoft.Web.Administration.dll", "System.Resources.Extensions.dll", "System.Memory.dll", "System.Buffers.dll", "System.Numerics.Vectors.dll", "System.Runtime.CompilerServices.Unsafe.dll"}
            File.Copy(Path.Combine(bin, f), Path.Combine(programDir, f), True)
        Next
        Dim domain = AppDomain.CreateDomain("alroVex", Nothing, New AppDomainSetup With {.ApplicationBase = programDir})
        _driver = CType(domain.CreateInstanceFromAndUnwrap(Path.Combine(bin, "alroVex.Tests.dll"), GetType(FormDriver).FullName), FormDriver)
        Return _driver
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>Opens Form1, selects the site, types the entries, clicks OK, answers the services
    ''' prompt (Yes with serviceName, or No when it is Nothing) and returns the final setup text.</summary>
    Public Function Install(siteIndex As Integer, siteName As String, port As String, hostName As String, serviceName As String) As String
        Dim f As New alroVex.Form1()
        f.Show()
        Pump(Function() True, "")
        CType(Find(f, "cbWebsite"), ComboBox).SelectedIndex = siteIndex
        Find(f, "txtSiteName").Text = siteName
        Find(f, "txtSitePort").Text = port
        Find(f, "txtHostName").Text = hostName
        ' The services prompt is modal on the form's thread, so it is answered by a timer that
        ' ticks inside the prompt's own message loop.
        Dim answered As Boolean = False
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim prompt = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) TypeOf x Is alroVex.Form2 AndAlso x.Visible)
                                   If prompt Is Nothing Then Return
                                   timer.Stop()
                                   answered = True
                                   If serviceName Is Nothing Then
                                       CType(Find(prompt, "btnCancel"), Button).PerformClick()
                                   Else
                                       Find(prompt, "txtServiceName").Text = serviceName
                                       CType(Find(prompt, "btnOK"), Button).PerformClick()
                                   End If
                               End Sub
        timer.Start()
        CType(Find(f, "btnOK"), Button).PerformClick()

        Pump(Function() answered, "services prompt")
        timer.Dispose()
        Dim setupText = Find(f, "lblSetupText")
        Pump(Function() setupText.Text.Contains("successfully"), "setup result")
        Dim result = setupText.Text
        f.Close()
        Return result
    End Function

    Private Shared Function Find(f As Control, name As String) As Control
        Return f.Controls.Find(name, True).Single()
    End Function

    Private Shared Sub Pump(done As Func(Of Boolean), what As String)
        Dim until = DateTime.Now.AddSeconds(60)
        Do
            Application.DoEvents()
            If done() Then Exit Sub
            Thread.Sleep(20)
        Loop While DateTime.Now < until
        Throw New TimeoutException("No " & what & " after 60 s")
    End Sub
End Class
