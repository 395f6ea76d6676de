Imports System.IO
Imports Microsoft.Web.Administration
Imports System.Threading

Public Class Form1
    Dim strLaunchURL As String = String.Empty
    Dim gInstallPath As String = String.Empty

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim bUninstall As Boolean = False

        For Each strArg In GetCommandLineArgs()
            If LCase(strArg).Trim = "u" Then bUninstall = True
        Next


        If bUninstall = False Then
            lblTitle.Text = "Setup ixvadorSRS Application Site"

            PanelUninstall.Visible = False
            PanelInstall.Visible = True

            'initialize
            LoadAvailableWebsites()
            ' Selecting index 0 raises SelectedIndexChanged, which enables the new-site fields.
            cbWebsite.SelectedIndex = 0
        Else
            lblTitle.Text = "Uninstall ixvadorSRS Application Site"

            PanelUninstall.Visible = True
            PanelInstall.Visible = False
            btnCancel.Text = "Close"
            btnCancel.Location = New Point(477, 13)

            ' Both buttons stay hidden until UninstallWebsite shows Close when it ends.
            btnCancel.Visible = False
            btnOK.Visible = False

            'Uninstall iis settings and remove files
            Dim tdUninstall As Thread = New Thread(AddressOf UninstallWebsite)
            ' Removal runs on its own thread so Load returns and the form is shown while IIS
            ' changes commit.
            tdUninstall.Start()
        End If

    End Sub


    Public Sub UninstallWebsite()

        If File.Exists(My.Application.Info.DirectoryPath & "\uninstall.ini") = True Then

            '***Get parameters from uninstall.ini
            Dim strFileText As String = String.Empty
            Using sr As StreamReader = File.OpenText(My.Application.Info.DirectoryPath & "\uninstall.ini")
                strFileText = sr.ReadToEnd()
            End Using

            Dim arrLine() As String
            Dim x As Integer
            Dim bNewSite As Boolean = False
            Dim strWebSiteName As String = String.Empty

            ' CompareMethod.Text makes the key case-insensitive; without NewSite=1 the site is
            ' treated as pre-existing.
            If InStr(strFileText, "NewSite=1", CompareMethod.Text) > 0 Then bNewSite = True

            arrLine = strFileText.Split(vbCrLf.ToCharArray)
            For x = 0 To UBound(arrLine)
                If InStr(arrLine(x), "SiteName=", CompareMethod.Text) > 0 Then
                    ' 9 is the length of "SiteName=", so "SiteName=Default Web Site" gives
                    ' "Default Web Site". InStr finds the key anywhere in the line, and a later
                    ' matching line overwrites an earlier one.
                    strWebSiteName = Mid(arrLine(x), InStr(arrLine(x), "SiteName=", CompareMethod.Text) + 9, Len(arrLine(x)))
                End If
            Next
            '*********
            IISRemoveWebsite(strWebSiteName, bNewSite)

            'Uninstall services
            Dim intErrorCode As Integer = 0

            UninstallWindowsServices(intErrorCode)

            Dim strMsg As String = String.Empty
            ' An unlisted code leaves the services message empty.
            Select Case intErrorCode
                Case 1002
                    strMsg = "Windows services also successfully uninstalled..."
                Case 0
                    strMsg = ""
                Case -1002
                    strMsg = "Timeout! Windows services uninstall failed."
            End Select

            ' The record is deleted only after the IIS and service removal calls, so a missing
            ' file means nothing is removed.
            File.Delete(My.Application.Info.DirectoryPath & "\uninstall.ini")
            Me.Invoke(New MethodInvoker(Sub()
                                            PictureBox2.Visible = False
                                            lblUninstallText.Location = New Point(42, 56)
                                            lblUninstallText.Text = "You have successfully removed ixvadorSRS application site." & vbCrLf & strMsg
                                        End Sub))
        Else
            Me.Invoke(New MethodInvoker(Sub()
                                            PictureBox2.Visible = False
                                            lblUninstallText.Location = New Point(42, 56)
                                            lblUninstallText.Text = ""
                                        End Sub))
            ' Without uninstall.ini nothing is known about the site, so no IIS or service change
            ' is made.
            MessageBox.Show(ControlChars.Quote & My.Application.Info.DirectoryPath & "\uninstall.ini" & ControlChars.Quote & " not found.")
        End If

        Me.Invoke(New MethodInvoker(Sub() btnCancel.Visible = True))

    End Sub

    Private Sub UninstallWindowsServices(ByRef intErrorCode As Integer)
        Dim strInstallPath As String = String.Empty
        ' Removing "alroVex" from the tool's folder gives the parent install folder, e.g.
        ' "C:\App\alroVex" becomes "C:\App\". Replace removes every case-sensitive occurrence.
        strInstallPath = Replace(My.Application.Info.DirectoryPath(), "alroVex", "")

        Dim strServiceName As String = String.Empty

        '***Get parameters from uninstall.ini
        If File.Exists(My.Application.Info.DirectoryPath & "\uninstall.ini") = True Then
            Dim strFileText As String = String.Empty
            Using sr As StreamReader = File.OpenText(My.Application.Info.DirectoryPath & "\uninstall.ini")
                strFileText = sr.ReadToEnd()
            End Using

            Dim arrLine() As String

            arrLine = strFileText.Split(vbCrLf.ToCharArray)

            For x = 0 To UBound(arrLine)
                If InStr(arrLine(x), "ServiceName=", CompareMethod.Text) > 0 Then
                    ' 12 is the length of "ServiceName=", so the value is everything after the
                    ' key.
                    strServiceName = Mid(arrLine(x), InStr(arrLine(x), "ServiceName=", CompareMethod.Text) + 12, Len(arrLine(x)))
                End If
            Next
        End If
        '*********

        If strServiceName = "" Then Exit Sub

        Dim strProcessName As String = strInstallPath & "uninstall_services.cmd"
        ' The service name "vddefault" runs the script with no argument; any other name is passed
        ' as one quoted argument.
        Dim strProcessArgs As String = If(strServiceName = "vddefault", "", ControlChars.Quote & strServiceName & ControlChars.Quote)

        Dim processinstall As Process = Process.Start(New ProcessStartInfo(strProcessName, strProcessArgs))

        'wait 2 minutes before timeout
        ' -1002 marks a timeout and 1002 completion; UninstallWebsite maps these codes to
        ' messages.
        If processinstall.WaitForExit(120000) = False Then
            intErrorCode = -1002  'TIMEOUT   
            Exit Sub
        End If
        processinstall.WaitForExit()

        If processinstall.HasExited = True Then intErrorCode = 1002  'DONE
    End Sub

    Public Sub LoadAvailableWebsites()

        Using iisManager As ServerManager = New ServerManager()
            For Each iisSite As Site In iisManager.Sites
                cbWebsite.Items.Add(iisSite.Name)
            Next
        End Using
        ' Index 0 is always the new-site entry, and index 0 is what the install code tests for a
        ' new site.
        cbWebsite.Items.Insert(0, "{ New Web Site }")

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Only a finished install sets Text to "Close" with the install panel visible; in
        ' uninstall mode the panel is hidden, so nothing is opened.
        If btnCancel.Text = "Close" And PanelInstall.Visible = True Then
            If strLaunchURL <> "" Then Process.Start(strLaunchURL)
        End If
        Me.Close()
    End Sub

    Private Sub cbWebsite_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbWebsite.SelectedIndexChanged
        ' Name, port and host apply only to a new site; an existing site takes them from its own
        ' bindings.
        If cbWebsite.SelectedIndex = 0 Then
            txtSiteName.Enabled = True
            txtSitePort.Enabled = True
            txtHostName.Enabled = True
        Else
            txtSiteName.Enabled = False
            txtSitePort.Enabled = False
            txtHostName.Enabled = False
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        Dim strErrMsg As String = String.Empty
        Dim bError As Boolean = False

        If cbWebsite.SelectedIndex = -1 Then
            bError = True
            strErrMsg = strErrMsg + "Select an option from available Websites." & vbCrLf
        Else
            If cbWebsite.SelectedIndex = 0 Then
                If txtSiteName.Text = "" Then
                    bError = True
                    strErrMsg = strErrMsg + "A valid site name." & vbCrLf
                End If
                'validate host header when port is 80 or blank
                If (txtSitePort.Text = "80" Or txtSitePort.Text = "") And txtHostName.Text = "" Then
                    bError = True
                    strErrMsg = strErrMsg + "A valid host header when using port 80." & vbCrLf & vbCrLf & "Note: " & vbCrLf & "Default port number is 80 when empty."
                End If
            End If
        End If

        If bError = False Then
            pbInstall.Visible = True
            lblSetupText.Visible = True

            Dim tdInstallViaIIS As Thread = New Thread(AddressOf IISCreateWebSite)
            tdInstallViaIIS.Start()
        Else
            MessageBox.Show("The following information were not provided: " & vbCrLf & vbCrLf & strErrMsg, "alroVex - Information Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

    End Sub


    Private Sub IISCreateWebSite()

        Dim bSuccess As Boolean = False
        ' OK stays disabled after this so setup cannot start twice.
        Me.Invoke(New MethodInvoker(Sub() btnOK.Enabled = False))

        ' Same derivation as for uninstall: the parent folder of this tool holds the application
        ' folders and shipped files.
        gInstallPath = Replace(My.Application.Info.DirectoryPath(), "alroVex", "")

        Dim strSiteName As String = String.Empty
        Dim strSitePort As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim intSelectedIndex As Integer = -1
        Dim strSelectedItem As String = String.Empty
        Me.Invoke(New MethodInvoker(Sub()
                                        strSiteName = txtSiteName.Text
                                        strSitePort = txtSitePort.Text
                                        strHostName = txtHostName.Text
                                        intSelectedIndex = cbWebsite.SelectedIndex
                                        strSelectedItem = CStr(cbWebsite.SelectedItem)
                                    End Sub))
        ' "8080" gives 8080; blank or non-numeric text gives 80.
        Dim intSitePort As Integer = If(IsNumeric(strSitePort) = True, CInt(strSitePort), 80)

        Try
        If intSelectedIndex = 0 Then 'new sitename

            Dim siteProtocol As String = String.Empty
            Dim siteIpPort As String = String.Empty
            If strSiteName <> "" Then

                siteProtocol = "http"
                ' IIS binding info has the form IP:port:host, so port 8080 with host "myhost"
                ' gives "*:8080:myhost"; with no host the three-argument overload below binds all
                ' addresses on the port.
                siteIpPort = "*:" & intSitePort.ToString & If(strHostName <> "", ":" & strHostName, "")

                Dim strPool As String = strSiteName
                'Create appool
                CreateAppPool(strPool)
                'Create appool
                CreateAppPool(strPool & " - SRSConnect")

                'Create website
                Dim iisManager As ServerManager = New ServerManager()

                Dim newSite As Site

                If strHostName = "" Then
                    newSite = iisManager.Sites.Add(strSiteName, gInstallPath & "ixvadorSRS", intSitePort)
                Else
                    newSite = iisManager.Sites.Add(strSiteName, siteProtocol, siteIpPort, gInstallPath & "ixvadorSRS")
                End If
                newSite.ServerAutoStart = True

                'Apply appool
                iisManager.Sites.Item(strSiteName).Applications.Item(0).ApplicationPoolName = strPool

                Dim machineConfig As Configuration = iisManager.GetApplicationHostConfiguration()

                ' Enable Windows Authentication
                Dim windowsAuthenticationSection As ConfigurationSection = machineConfig.GetSection("system.webServer/security/authentication/anonymousAuthentication", strSiteName)
                windowsAuthenticationSection("enabled") = False
                windowsAuthenticationSection = machineConfig.GetSection("system.webServer/security/authentication/windowsAuthentication", strSiteName)
                windowsAuthenticationSection("enabled") = True

                ' Commit the configuration changes to IIS
                iisManager.CommitChanges()
            End If

            'separate pool for webservices and assets should run under ixvadorSRS appool
            IISAddApplication(strSiteName, strSiteName, "", "/lanvoVan", gInstallPath & "lanvoVan")
            IISAddApplication(strSiteName, strSiteName & " - SRSConnect", "mix", "/SRSConnect", gInstallPath & "SRSConnect")
            IISAddApplication(strSiteName, strSiteName, "", "/ixvadorAssetsWebService", gInstallPath & "ixvadorAssetsWebService")
            IISAddApplication(strSiteName, strSiteName & " - SRSConnect", "", "/ixvadorChatWebAPI", gInstallPath & "ixvadorChatWebAPI")
            IISAddApplication(strSiteName, strSiteName, "", "/ixvadorSRSWebServices", gInstallPath & "ixvadorSRSWebServices")
            IISAddApplication(strSiteName, strSiteName & " - SRSConnect", "", "/ixvadorSurvey", gInstallPath & "ixvadorSurvey")

        Else

            ' An existing site uses the shared pools "ixvadorSRS" and "SRSConnect", created only
            ' if missing.
            CreateAppPool("ixvadorSRS")
            CreateAppPool("SRSConnect")

            Using iisManager As ServerManager = New ServerManager()
                For Each iisSite As Site In iisManager.Sites
                    ' Site names are matched case-insensitively; strSiteName takes the name as IIS
                    ' spells it.
                    If String.Compare(iisSite.Name, strSelectedItem, True) = 0 Then
                        ' Reset so that 0 remains only when no binding uses a port other than 80;
                        ' the URL rewriting below branches on that.
                        intSitePort = 0
                        strSiteName = iisSite.Name
                        ' Each binding overwrites strHostName until the first one not on port 80,
                        ' so the host comes from that binding, or from the last binding when all
                        ' are on port 80.
                        For Each bind As Binding In iisSite.Bindings
                            strHostName = bind.Host
                            If bind.EndPoint.Port <> 80 Then
                                intSitePort = bind.EndPoint.Port
                                Exit For
                            End If
                        Next
                        Exit For
                    End If
                Next
            End Using

            'Add applications
            IISAddApplication(strSiteName, "ixvadorSRS", "windows", "/ixvadorSRS", gInstallPath & "ixvadorSRS")
            IISAddApplication(strSiteName, "ixvadorSRS", "", "/lanvoVan", gInstallPath & "lanvoVan")
            IISAddApplication(strSiteName, "SRSConnect", "mix", "/SRSConnect", gInstallPath & "SRSConnect")

            'separate pool for webservices and assets should run under ixvadorSRS appool
            IISAddApplication(strSiteName, "ixvadorSRS", "", "/ixvadorAssetsWebService", gInstallPath & "ixvadorAssetsWebService")
            IISAddApplication(strSiteName, "SRSConnect", "", "/ixvadorChatWebAPI", gInstallPath & "ixvadorChatWebAPI")
            IISAddApplication(strSiteName, "ixvadorSRS", "", "/ixvadorSRSWebServices", gInstallPath & "ixvadorSRSWebServices")
            IISAddApplication(strSiteName, "SRSConnect", "", "/ixvadorSurvey", gInstallPath & "ixvadorSurvey")

        End If

        bSuccess = True
        Catch ex As Exception
            Me.Invoke(New MethodInvoker(Sub() MessageBox.Show(Me, ex.Message, "alroVex - Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)))
        End Try

        If bSuccess = True Then
        '*** create uninstall.ini
        If File.Exists(My.Application.Info.DirectoryPath & "\uninstall.ini") = True Then
            File.Delete(My.Application.Info.DirectoryPath & "\uninstall.ini")
        End If
        ' uninstall.ini is deleted and rewritten, so it records only the latest install. NewSite=1
        ' tells removal to delete the whole site and its two pools; NewSite=0 removes only the
        ' applications.
        Using sw As StreamWriter = File.CreateText(My.Application.Info.DirectoryPath & "\uninstall.ini")
            sw.WriteLine("; alroVex for ixvadorSRS")
            sw.WriteLine("NewSite=" & If(intSelectedIndex = 0, 1, 0))
            sw.WriteLine("SiteName=" & strSiteName)
            sw.WriteLine("DateInstalled=" & Format(Now, "yyyy-MM-dd HH:mm:ss"))
        End Using
        '***

        'Update Installation_Notes Urls
        Dim strFileText As String = String.Empty  'string to read into

        ' intSitePort is 0 only for an existing site whose bindings all use port 80 (or that has
        ' no binding); a new site keeps the entered port, which is 80 when blank or non-numeric.
        ' Here the URLs get no port and point under /ixvadorSRS/.
        If intSitePort = 0 Then
            If strHostName = "" Then strHostName = "localhost"

            If File.Exists(gInstallPath & "Installation_Notes.htm") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "Installation_Notes.htm")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[LANVOVANURL]", "http://" & strHostName & "/lanvoVan/startup.aspx", 1, -1, CompareMethod.Text)
                strFileText = Replace(strFileText, "[VERSASRSURL]", "http://" & strHostName & "/ixvadorSRS/default.aspx", 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "Installation_Notes.htm", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

            'Update url


            If File.Exists(gInstallPath & "lanvoVan_shortcut.url") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "lanvoVan_shortcut.url")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[LANVOVANURL]", "http://" & strHostName & "/lanvoVan/startup.aspx", 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "lanvoVan_shortcut.url", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

            If File.Exists(gInstallPath & "ixvadorSRS_shortcut.url") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "ixvadorSRS_shortcut.url")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[VERSASRSURL]", "http://" & strHostName & "/ixvadorSRS/default.aspx", 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "ixvadorSRS_shortcut.url", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

            If File.Exists(gInstallPath & "lanvoVan\install.aspx") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "lanvoVan\install.aspx")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[VERSASRSURL]", "http://" & strHostName & "/ixvadorSRS/", 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "lanvoVan\install.aspx", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

            If File.Exists(gInstallPath & "ixvadorSRS\guide.htm") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "ixvadorSRS\guide.htm")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[VERSASRSURL]", "http://" & strHostName & "/ixvadorSRS/", 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "ixvadorSRS\guide.htm", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

            If File.Exists(gInstallPath & "ixvadorSRS\web.config") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "ixvadorSRS\web.config")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[BASEURL]", "http://" & strHostName, 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "ixvadorSRS\web.config", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

            If File.Exists(gInstallPath & "ixvadorSRS\quick_links.htm") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "ixvadorSRS\quick_links.htm")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[VERSASRSURL]", "http://" & strHostName & "/ixvadorSRS/", 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "ixvadorSRS\quick_links.htm", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If
        Else
            ' Port 80 adds no suffix, so "" with 8080 gives "localhost:8080" and "myhost" with 80
            ' gives "myhost". These URLs point at the site root for a new site and under
            ' /ixvadorSRS for an existing one.
            Dim strAppPath As String = If(intSelectedIndex = 0, "", "/ixvadorSRS")
            If strHostName = "" Then
                strHostName = "localhost" & If(intSitePort = "80", "", ":" & intSitePort.ToString)
            Else
                strHostName = strHostName & If(intSitePort = "80", "", ":" & intSitePort.ToString)
            End If

            If File.Exists(gInstallPath & "Installation_Notes.htm") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "Installation_Notes.htm")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[LANVOVANURL]", "http://" & strHostName & "/lanvoVan/startup.aspx", 1, -1, CompareMethod.Text)
                strFileText = Replace(strFileText, "[VERSASRSURL]", "http://" & strHostName & strAppPath & "/default.aspx", 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "Installation_Notes.htm", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

            'Update url


            If File.Exists(gInstallPath & "lanvoVan_shortcut.url") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "lanvoVan_shortcut.url")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[LANVOVANURL]", "http://" & strHostName & "/lanvoVan/startup.aspx", 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "lanvoVan_shortcut.url", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

            If File.Exists(gInstallPath & "ixvadorSRS_shortcut.url") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "ixvadorSRS_shortcut.url")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[VERSASRSURL]", "http://" & strHostName & strAppPath & "/default.aspx", 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "ixvadorSRS_shortcut.url", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

            If File.Exists(gInstallPath & "lanvoVan\install.aspx") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "lanvoVan\install.aspx")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[VERSASRSURL]", "http://" & strHostName & strAppPath & "/default.aspx", 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "lanvoVan\install.aspx", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

            If File.Exists(gInstallPath & "ixvadorSRS\guide.htm") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "ixvadorSRS\guide.htm")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[VERSASRSURL]", "http://" & strHostName & strAppPath & "/default.aspx", 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "ixvadorSRS\guide.htm", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

            If File.Exists(gInstallPath & "ixvadorSRS\web.config") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "ixvadorSRS\web.config")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[BASEURL]", "http://" & strHostName, 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "ixvadorSRS\web.config", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

            If File.Exists(gInstallPath & "ixvadorSRS\quick_links.htm") = True Then

                ' use with statement with the StreamReader to ensure closure of the string
                Using sr As StreamReader = File.OpenText(gInstallPath & "ixvadorSRS\quick_links.htm")
                    strFileText = sr.ReadToEnd()
                End Using

                'replace old url string with new
                strFileText = Replace(strFileText, "[VERSASRSURL]", "http://" & strHostName & strAppPath & "/default.aspx", 1, -1, CompareMethod.Text)

                ' use with statement with the StreamWriter to ensure closure of the string
                Using sw As StreamWriter = New StreamWriter(gInstallPath & "ixvadorSRS\quick_links.htm", False)
                    sw.Write(strFileText)  ' write the string to file
                End Using
            End If

        End If

        End If

        If bSuccess = True Then
            Me.Invoke(New MethodInvoker(Sub()

            'Install services
            Dim frmServices As New Form2
            ' The services form is shown modally, only after IIS and URL updates are done.
            With frmServices
                .StartPosition = FormStartPosition.CenterScreen
                .TopMost = True
                .ShowDialog()
            End With

            Dim strMsg As String = String.Empty
            ' 1001 reports installed services, -1001 a timeout; any other code adds no message.
            Select Case frmServices.ErrorCode
                Case 1001
                    strMsg = "Windows services also successfully installed."
                Case 0
                    strMsg = ""
                Case -1001
                    strMsg = "Timeout! Windows services install failed."
            End Select

            ' Opened by btnCancel_Click when Close is pressed.
            strLaunchURL = gInstallPath & "Installation_Notes.htm"
            pbInstall.Visible = False
            lblSetupText.Location = New Point(42, 15)
            lblSetupText.Text = "You have successfully setup ixvadorSRS application site." & vbCrLf & strMsg
            btnCancel.Text = "Close"
            ' Close takes the place of the hidden OK button.
            btnCancel.Location = New Point(477, 13)
            btnOK.Visible = False
                                        End Sub))

        Else
            Me.Invoke(New MethodInvoker(Sub()
                                            strLaunchURL = ""
                                            pbInstall.Visible = False
                                            lblSetupText.Visible = False
                                        End Sub))
        End If

    End Sub

    Private Sub CreateAppPool(ByVal appPool As String)

        Dim bAppPoolExists As Boolean = False

        Using iisManager As ServerManager = New ServerManager()

        'check if exists
        For Each pool As ApplicationPool In iisManager.ApplicationPools
            ' The comparison is case-sensitive. An existing pool is left as it is, and its
            ' settings are not reapplied.
            If String.Compare(pool.Name, appPool) = 0 Then
                bAppPoolExists = True
                Exit For
            End If
        Next

        If bAppPoolExists = False Then
            Dim newPool As ApplicationPool = iisManager.ApplicationPools.Add(appPool)
            ' New pools run 32-bit apps, use the NetworkService identity and .NET 4.0 in
            ' integrated mode.
            newPool.Enable32BitAppOnWin64 = True
            newPool.ProcessModel.IdentityType = ProcessModelIdentityType.NetworkService
            newPool.ManagedPipelineMode = ManagedPipelineMode.Integrated
            newPool.ManagedRuntimeVersion = "v4.0"

            ' 2 hours, 0 minutes, 0 seconds: a daily recycle at 02:00.
            Dim ts As TimeSpan = New TimeSpan(2, 0, 0)

            ' A zero interval turns off time-based recycling, so the pool recycles only at the
            ' scheduled 02:00.
            newPool.Recycling.PeriodicRestart.Time = TimeSpan.FromMinutes(0)
            newPool.Recycling.PeriodicRestart.Schedule.Add(ts)

            iisManager.CommitChanges()
        End If
        End Using

    End Sub

    Private Sub IISAddApplication(ByVal siteName As String, ByVal appPoolName As String, ByVal authType As String, ByVal appPath As String, ByVal physicalPath As String)

        Dim bAppPathExists As Boolean = False

        Using iisManager As ServerManager = New ServerManager()

        'check if exists
        For Each app As Microsoft.Web.Administration.Application In iisManager.Sites.Item(siteName).Applications
            ' An application already at this path is left untouched, including its pool and login
            ' settings.
            If String.Compare(app.Path, appPath) = 0 Then
                bAppPathExists = True
                Exit For
            End If
        Next

        If bAppPathExists = False Then
            'enable windows authentication
            Dim machineConfig As Configuration = iisManager.GetApplicationHostConfiguration()
            ' The location path is site name plus app path, e.g. "Default Web Site/ixvadorSRS";
            ' both sections change in the same commit as the new application.
            Dim anonymousAuthenticationSection As ConfigurationSection = machineConfig.GetSection("system.webServer/security/authentication/anonymousAuthentication", siteName & appPath)
            Dim windowsAuthenticationSection As ConfigurationSection = machineConfig.GetSection("system.webServer/security/authentication/windowsAuthentication", siteName & appPath)

            'Add application
            If authType = "" Then
                anonymousAuthenticationSection("enabled") = True
                windowsAuthenticationSection("enabled") = False
            ElseIf authType = "windows" Then
                anonymousAuthenticationSection("enabled") = False
                windowsAuthenticationSection("enabled") = True
            ElseIf authType = "mix" Then
                anonymousAuthenticationSection("enabled") = True
                windowsAuthenticationSection("enabled") = True
            End If

            iisManager.Sites.Item(siteName).Applications.Add(appPath, physicalPath)

            'update apppool
            iisManager.Sites.Item(siteName).Applications.Item(appPath).ApplicationPoolName = appPoolName

            iisManager.CommitChanges()
        End If
        End Using
    End Sub

    Private Sub IISRemoveWebsite(ByVal siteName As String, ByVal NewSite As Boolean)
        Dim iisManager As ServerManager = New ServerManager()
        Dim sites = iisManager.Sites
        If iisManager.Sites([siteName]) Is Nothing Then Exit Sub
        Dim apps = iisManager.Sites([siteName]).Applications
        Dim appPools = iisManager.ApplicationPools


        'check if exists
        If NewSite = True Then
            ' The site is removed and committed before its two pools, so the pools are no longer
            ' held by the site's applications when they go.
            iisManager.Sites.Remove(iisManager.Sites.Item(siteName))
            iisManager.CommitChanges()
            'New appool is created so remove it
            iisManager.ApplicationPools.Remove(iisManager.ApplicationPools.Item(siteName))
            iisManager.CommitChanges()
            ' These pool names must match the ones CreateAppPool got for a new site, the site name
            ' and the site name plus " - SRSConnect", or Item returns no pool to remove.
            iisManager.ApplicationPools.Remove(iisManager.ApplicationPools.Item(siteName & " - SRSConnect"))
            iisManager.CommitChanges()
        Else
            'appool is common to all apps so don't remove shared appool

            IISRemoveApplication(siteName, "/SRSConnect")
            IISRemoveApplication(siteName, "/ixvadorAssetsWebService")
            IISRemoveApplication(siteName, "/ixvadorChatWebAPI")
            IISRemoveApplication(siteName, "/ixvadorSRS")
            IISRemoveApplication(siteName, "/ixvadorSRSWebServices")
            IISRemoveApplication(siteName, "/ixvadorSurvey")
            IISRemoveApplication(siteName, "/lanvoVan")
        End If

    End Sub

    Private Sub IISRemoveApplication(ByVal siteName As String, ByVal appPath As String)

        Dim iisManager As ServerManager = New ServerManager()

        'check if exists
        If IsNothing(iisManager.Sites([siteName]).Applications([appPath])) = False Then
            iisManager.Sites([siteName]).Applications.Remove(iisManager.Sites([siteName]).Applications([appPath]))
            iisManager.CommitChanges()
        End If

    End Sub

    Private Function GetCommandLineArgs() As String()
        Dim strSep As String
        strSep = "/"

        ' The Command() returns a string of all of the command
        ' line arguments separated by spaces. Use the split
        ' function to separate the string into individual
        ' arguments based on the separator string
        Return Command.Split(strSep.ToCharArray)

    End Function
End Class
