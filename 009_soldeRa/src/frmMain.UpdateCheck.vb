' Checks for and applies updates from the main form. The constructor settles the install directory
' and an optional proxy for the web service. The check button decides between checking and
' applying by reading its own caption, then starts a worker thread that hands CheckForUpdates
' straight back to the form's thread. That method checks the inputs and reads the current version.
' It then either loads a local patch package or asks the web service for available updates and
' binds them to gvUpdateList; on later passes the grid's two leading string columns choose the
' version, and it calls ApplyUpdate, queries again or reports that nothing remains. State carries
' between passes through intApplyMode, blnApplyAll, blnCheckAgain, the button caption and patch,
' and each pass ends by raising eventThreadComplete.
Imports System.Threading
Imports System.Configuration
Imports Ionic.Zip
Imports System.Management
Imports System.Security.Principal
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Smo
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Xml

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Log Directory
    Private LogDirectory As String = String.Empty

    'Log File
    Private logFile As String = String.Empty

    'Patch Object
    Private patch As New PatchDetails()

    'Web Service Object

    'Zip File Name

    'File Name of the selectable update
    Private SelectableUpdateZipFile As String = ""

    'Collection to keep track of the App Settings Added when comparing old and new web configs.
    Private AppSettingsAdded As New Collection
    ''' <summary>
    ''' Filled alongside AppSettingsAdded when old and new web configs are compared; nothing in this
    ''' file reads or writes it.
    ''' </summary>
    Private AppSettingsModified As New Collection
    Private AppSettingsDeleted As New Collection

    'Collection to keep track of the Web Settings Added settings when comparing old and new web configs.
    Private WebConfigSettingsAdded As New Collection

    'Variable that holds what value was applied to the CheckForUpdates() function so that the function will know what to do.
    Private intApplyMode As Integer = 0

    ''' <summary>
    ''' Counterpart of WebConfigSettingsAdded; nothing in this file touches it.
    ''' </summary>
    Private WebConfigSettingsDeleted As New Collection

    ''' <summary>
    ''' Not referenced in this file.
    ''' </summary>
    Dim VirtualDirectoryAdded As New Collection

    'Flag that tells the framework whether to check for updates again or not.
    Dim blnCheckAgain As Boolean = False

    'This mode is to detect if the update is from hotfix. In case of hotfix, we already have the patch xml in dll, and not from server
    Dim blnManualUpdate As Boolean = False

    ''' <summary>
    ''' While False, btnCheckUpdate_Click returns at once, so neither a check nor an apply can
    ''' start.
    ''' </summary>
    Private blnIsCompatible As Boolean = True
    ''' <summary>
    ''' Configured only in the constructor and only when ProxyPresent is set; otherwise the web
    ''' service keeps whatever proxy it has by default.
    ''' </summary>
    Dim MyProxy As New WebProxy()
    Dim ProxyUrl As String = String.Empty
    Dim ProxyDomain As String = String.Empty
    Dim ProxyUserName As String = String.Empty
    Dim ProxyPassword As String = String.Empty
    ''' <summary>
    ''' Cleared at the start of every CheckForUpdates pass and again when a local package fails to
    ''' read.
    ''' </summary>
    Dim strWarningMessage As String = String.Empty

    '0 = Folder Browser
    '1 = Check updates
    '2 = Apply Updates
    '3 = Up to date
    Dim blnApplyAll As Boolean = False

#Region "Assembly Attribute Accessors"

    ''' <summary>
    ''' Each attribute accessor reads from the assembly that contains this form, and requires that
    ''' attribute to be declared on it, since GetCustomAttribute returns Nothing when it is absent.
    ''' </summary>
    Public ReadOnly Property Copyright() As String
        Get
            Dim attribute As AssemblyCopyrightAttribute = CType(AssemblyCopyrightAttribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly(), GetType(AssemblyCopyrightAttribute)), AssemblyCopyrightAttribute)

            Return attribute.Copyright
        End Get
    End Property
    Public ReadOnly Property Company() As String
        Get
            Dim attribute As AssemblyCompanyAttribute = CType(AssemblyCompanyAttribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly(), GetType(AssemblyCompanyAttribute)), AssemblyCompanyAttribute)
            Return attribute.Company
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Dim attribute As AssemblyDescriptionAttribute = CType(AssemblyDescriptionAttribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly(), GetType(AssemblyDescriptionAttribute)), AssemblyDescriptionAttribute)
            Return attribute.Description
        End Get
    End Property
    Public ReadOnly Property Product() As String
        Get

            Dim attribute As AssemblyProductAttribute = CType(AssemblyProductAttribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly(), GetType(AssemblyProductAttribute)), AssemblyProductAttribute)
            Return attribute.Product
        End Get
    End Property
    Public ReadOnly Property Title() As String
        Get
            Dim attribute As AssemblyTitleAttribute = CType(AssemblyTitleAttribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly(), GetType(AssemblyTitleAttribute)), AssemblyTitleAttribute)
            Return attribute.Title
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The order matters: the disclaimer blocks until closed, the application name must be on patch
    ''' before the title uses it, and the install directory is settled before the log directory is
    ''' prepared.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        'Instantiate the disclaimer form and prompt the user to accept before proceeding.
        Dim d As New Disclaimer
        ' ShowDialog is modal, so nothing below runs until the disclaimer window closes; its
        ' result is not examined here.
        d.ShowDialog()

        'Set the application name in the patch class to get proper data.
        patch.ApplicationName = ConfigurationManager.AppSettings("UpdateApplication")

        'Change the form title.
        Me.Text = Me.Text & " for " & patch.ApplicationName

        Dim regKey As Microsoft.Win32.RegistryKey
        ' The processor identifier is read only to pick a default install root: an identifier
        ' containing x86 gets the plain Program Files folder, anything else gets the Program Files
        ' (x86) folder.
        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Hardware\Description\System\CentralProcessor\0")
        Dim str As String = regKey.GetValue("Identifier").ToString

        If str.Contains("x86") = True Then
            txtApplicationDirectory.Text = "C:\Program Files\AlreRen\IxvadorSRS"
        Else
            txtApplicationDirectory.Text = "C:\Program Files (x86)\AlreRen\IxvadorSRS"
        End If


        'Determines whether webService is going to be connected through a proxy or directly
        ProxyPresent = CBool(ConfigurationManager.AppSettings("ProxyPresent"))
        ' The web service is created here only when a proxy is configured; otherwise
        ' CheckForUpdates creates it lazily on its first server query.
        If ProxyPresent = True Then
            webService = New soldeRaWebService.UpdaterWebService()
            ProxyUrl = ConfigurationManager.AppSettings("ProxyUrl")
            ProxyDomain = ConfigurationManager.AppSettings("ProxyDomain")
            ProxyUserName = ConfigurationManager.AppSettings("ProxyUserName")
            ProxyPassword = ConfigurationManager.AppSettings("ProxyPassword")
            Dim MyNetworkCreds As NetworkCredential
            ' A domain-qualified credential is built only when ProxyDomain has a value, so a blank
            ' domain yields plain user name and password credentials.
            If String.IsNullOrEmpty(ProxyDomain) Then
                MyNetworkCreds = New NetworkCredential(ProxyUserName, ProxyPassword)
            Else
                MyNetworkCreds = New NetworkCredential(ProxyUserName, ProxyPassword, ProxyDomain)
            End If
            MyProxy.Address = New Uri(ProxyUrl)
            ' With both user name and password empty, the proxy uses the process's default Windows
            ' credentials and the credential built above is left unused.
            If ProxyUserName = "" And ProxyPassword = "" Then
                MyProxy.UseDefaultCredentials = True
                webService.Proxy = MyProxy
            Else
                MyProxy.Credentials = MyNetworkCreds
                webService.Proxy = MyProxy
            End If

        End If

        'Add default install path here
        Dim UseDefaultInstallPath As String = ConfigurationManager.AppSettings("DefaultInstallPath")
        ' A missing key also lands here, because VB treats Nothing as equal to an empty string.
        If UseDefaultInstallPath = "" Then
            ' When no DefaultInstallPath is configured, the working directory with "\soldeRa"
            ' removed (compared case-insensitively) becomes the install path. For example,
            ' C:\Apps\IxvadorSRS\soldeRa becomes C:\Apps\IxvadorSRS.
            Dim myDirectory As String = Replace(System.Environment.CurrentDirectory, "\soldeRa", "", 1, -1, CompareMethod.Text)
            ' The architecture-based default is kept only when the working directory, with the
            ' segment removed, equals it; any other working directory replaces it in both the text
            ' box and patch.
            patch.ApplicationDirectory = txtApplicationDirectory.Text.Trim

            If myDirectory <> patch.ApplicationDirectory Then
                txtApplicationDirectory.Text = myDirectory
                patch.ApplicationDirectory = myDirectory
            End If

        Else
            ' An explicit DefaultInstallPath goes to patch only, so the text box keeps the
            ' architecture-based default.
            patch.ApplicationDirectory = UseDefaultInstallPath
        End If


        'Create the log directory
        PrepareLogDirectory()
    End Sub

    ''' <summary>
    ''' The title label and the window icon share the drag, mousex and mousey fields, so a drag can
    ''' begin on either one. mousex holds the cursor's offset from the form's left edge at the
    ''' press; with Left at 100 and the cursor at 130 it becomes 30.
    ''' </summary>
    Private Sub lblWinTitle_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblWinTitle.MouseDown
        drag = True  'sets drag to true 
        mousex = Windows.Forms.Cursor.Position.X - Me.Left 'sets mousex 
        mousey = Windows.Forms.Cursor.Position.Y - Me.Top 'sets mousey 
    End Sub

    ''' <summary>
    ''' Keeping the pressed offset constant moves the form with the cursor: with mousex at 30, a
    ''' cursor at X 200 puts Left at 170.
    ''' </summary>
    Private Sub lblWinTitle_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblWinTitle.MouseMove
        If drag = True Then  'if drag is true 
            Me.Top = Windows.Forms.Cursor.Position.Y - mousey 'sets top 
            Me.Left = Windows.Forms.Cursor.Position.X - mousex 'sets left 
        End If
    End Sub

    Private Sub lblWinTitle_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblWinTitle.MouseUp
        drag = False 'sets drag to false 
    End Sub

    ''' <summary>
    ''' Same drag start as the title label, so the borderless window can also be moved by its icon.
    ''' </summary>
    Private Sub pboxWinIcon_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pboxWinIcon.MouseDown
        drag = True  'sets drag to true 
        mousex = Windows.Forms.Cursor.Position.X - Me.Left 'sets mousex 
        mousey = Windows.Forms.Cursor.Position.Y - Me.Top 'sets mousey 
    End Sub

    Private Sub pboxWinIcon_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pboxWinIcon.MouseMove
        If drag = True Then  'if drag is true 
            Me.Top = Windows.Forms.Cursor.Position.Y - mousey 'sets top 
            Me.Left = Windows.Forms.Cursor.Position.X - mousex 'sets left 
        End If
    End Sub

    Private Sub pboxWinIcon_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pboxWinIcon.MouseUp
        drag = False 'sets drag to false 
    End Sub

    ''' <summary>
    ''' The button caption acts as the state switch: "Check for Updates" starts a check with
    ''' intApplyMode 1, and any other caption starts an apply pass with intApplyMode 2. Both paths
    ''' run CheckForUpdates through a new thread.
    ''' </summary>
    Private Sub btnCheckUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheckUpdate.Click
        If blnIsCompatible = False Then
            Exit Sub
        End If

        btnFolderBrowser.Enabled = False

        Dim blnIsRunning As Boolean = False
        If btnCheckUpdate.Text = "Check for Updates" Then
            ' WMI query over the installed Windows services whose names start with any of the
            ' three listed prefixes; one running service is enough to prompt.
            Dim objWMIService As New ManagementObjectSearcher("SELECT * FROM Win32_Service WHERE (Name LIKE 'ixvadorSRS%' OR Name LIKE 'ixvadorCRM%' OR Name LIKE 'ixvadorAsset%')")

            ' A WMI failure is swallowed, which leaves blnIsRunning False, so the check goes ahead
            ' as if no service were running.
            Try
                For Each current As ManagementObject In objWMIService.Get()
                    If current("State").ToString().ToLower() = "running" Then
                        blnIsRunning = True
                        Exit For
                    End If
                Next
            Catch ex As Exception

            End Try

            'If the services are running prompt the user for input
            If blnIsRunning Then
                ' Answering No leaves intApplyMode at 0, so no thread starts and the folder
                ' browser is enabled again.
                intApplyMode = 0
                If MessageBox.Show("ixvadorSRS Windows Services detected still running. This may prevent the services from being updated if required. Do you still want to continue with updates?", "soldeRa - Services Active", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    intApplyMode = 1
                End If
            Else
                intApplyMode = 1
            End If


            If intApplyMode = 1 Then

                btnCheckUpdate.Enabled = False


                ' The handler is attached before the thread starts so the completion event raised
                ' by CheckForUpdates reaches OnThreadComplete.
                AddHandler eventThreadComplete, New eventThreadCompleteEventHandler(AddressOf Me.OnThreadComplete)
                _objThread = New Thread(addressof CheckForUpdates)
                _objThread.Start()

            Else
                btnFolderBrowser.Enabled = True
            End If
        Else
            ' Apply path. Unless a local hotfix is loaded, blnApplyAll and blnCheckAgain are
            ' preset, but CheckForUpdates recomputes blnApplyAll from the grid whenever the grid
            ' already has rows.
            intApplyMode = 2
            btnCheckUpdate.Enabled = False

            If blnManualUpdate = False Then
                blnApplyAll = True
                blnCheckAgain = True
            End If

            AddHandler eventThreadComplete, New eventThreadCompleteEventHandler(AddressOf Me.OnThreadComplete)
            _objThread = New Thread(addressof CheckForUpdates)
            _objThread.Start()

        End If
    End Sub

    ''' <summary>
    ''' Started on a worker thread, it runs on the form's thread, as it reads and sets the form's
    ''' controls throughout. intApplyMode values: 0 means cancelled or failed, 1 means check, 2
    ''' means apply, 3 means up to date, 4 means a hotfix is ready, 6 means the latest version is
    ''' reached, and -1 means the hotfix could not be read.
    ''' </summary>
    Public Sub CheckForUpdates()
        ' The worker thread's Invoke re-enters this method on the form's thread and blocks until
        ' the whole pass finishes there, so every control access below happens on the form's
        ' thread.
        If InvokeRequired Then
            Invoke(New Action(AddressOf CheckForUpdates))
            Return
        End If
        strWarningMessage = ""
        txtStatus.BringToFront()
        txtStatus.Visible = True
        txtStatus.ForeColor = Color.Red
        txtStatus.BackColor = txtStatus.BackColor

        ' Checks the inputs in order: an empty directory is reported first and the database check
        ' is skipped. Either failure skips the version lookup and both update paths, and goes
        ' straight to the result handling below.
        If txtApplicationDirectory.Text.Length = 0 Then
            Logging.WriteToLogFile(logFile, "Application directory needs to be specified.")
            txtStatus.Text &= "Application directory needs to be specified." & Environment.NewLine
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
        ElseIf blnConnectSuccess = False Then
            Logging.WriteToLogFile(logFile, "Database server needs to be specified.")
            txtStatus.Text &= "Database server needs to be specified." & Environment.NewLine
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
        Else

            txtStatus.ForeColor = Color.Black
            txtStatus.BackColor = txtStatus.BackColor

            ' The current version read here is sent to the web service and is later compared with
            ' the version that was picked.
            patch.CurrentVersion = GetCurrentVersion()
            lblCurrentVersion.Text = patch.CurrentVersion

            ' A chosen local package (hotfix) takes priority over the server. ReadPatchXMLData(2)
            ' must succeed before a backup directory is prepared and the caption switches to
            ' "Apply Update".
            If Not String.IsNullOrEmpty(SelectableUpdateZipFile) Then
                If ReadPatchXMLData(2) = True Then
                    PrepareBackupDirectory()
                    intApplyMode = 4
                    btnCheckUpdate.Text = "Apply Update"
                    btnCheckUpdate.Enabled = True
                Else
                    ' On a failed read the copied package is removed from the update temp
                    ' directory so it is not picked up again.
                    If File.Exists(patch.UpdateTempDirectory & "\" & ZipFileName) Then
                        File.Delete(patch.UpdateTempDirectory & "\" & ZipFileName)
                    End If

                    ' Every hotfix flag is reset here, so the next click behaves as a plain server
                    ' check.
                    intApplyMode = -1
                    btnCheckUpdate.Text = "Check for Updates"
                    btnCheckUpdate.Enabled = True
                    blnManualUpdate = False

                    SelectableUpdateZipFile = ""
                    strWarningMessage = ""

                    ' With intApplyMode at -1, the method ends here after raising the event
                    ' and does not continue into the server check below.
                    RaiseEvent eventThreadComplete()
                    Exit Sub
                End If
            End If

            ' With intApplyMode at 4 the server is not consulted at all; the hotfix outcome goes
            ' straight to the result handling below.
            If intApplyMode <> 4 Then
                ' The server is queried only while the grid is empty. Once updates are listed,
                ' later passes read the user's selections from the grid instead.
                If gvUpdateList.Rows.Count = 0 Then
                    txtStatus.BringToFront()
                    Logging.WriteToLogFile(logFile, "Checking server for updates, please wait...")
                    txtStatus.Text &= "Checking server for updates, please wait..." & Environment.NewLine
                    txtStatus.SelectionStart = 0
                    txtStatus.ScrollToCaret()
                    lblStatusBar.Text = "Checking server for updates, please wait..."

                    Try

                        'Instantiate the web service for the ixvadorSRS application.
                        If webService Is Nothing = True Then
                            ' Created here when the constructor did not already create it for a
                            ' proxy, so it is created once and reused on later passes.
                            webService = New soldeRaWebService.UpdaterWebService()
                        End If

                        'Get a reference to the xml patch data from the server
                        Dim xml As XmlElement = webService.AvailableUpdates("ixvadorSRS",
                                                                            patch.CurrentVersion)

                        ' "-1" marks that no version has been picked yet. After a fresh listing
                        ' the method therefore takes the final Else branch below and does not try
                        ' to apply anything.
                        patch.NewerVersion = "-1"

                        ' These split arrays are not used further in this method.
                        Dim strCurrentVersion As String() = patch.CurrentVersion.Split(".")
                        Dim strNewerVersion As String() = patch.NewerVersion.Split(".")

                        ' The latest version and the grid are built only on a check pass. On an
                        ' apply pass with an empty grid, only AvailableUpdates is called and
                        ' NewerVersion stays "-1".
                        If btnCheckUpdate.Text = "Check for Updates" Then

                            patch.LatestVersion = webService.LatestVersion("ixvadorSRS",
                                                                           patch.CurrentVersion,
                                                                           String.Empty,
                                                                           String.Empty,
                                                                           String.Empty,
                                                                           String.Empty)

                            'Read the available update tree
                            Dim UpdateNodeList As XmlNodeList = xml.GetElementsByTagName("Update")
                            Dim UpdateNode As XmlNode


                            ' Seven read-only columns. Once bound, they appear in the grid at
                            ' indexes 2 through 8, after the two leading columns that hold the
                            ' "True" and "False" markers.
                            Dim datatable As New DataTable
                            Dim datarow As DataRow

                            'Create the datacolumns
                            Dim dc As DataColumn = New DataColumn()
                            dc.ColumnName = "Date"
                            dc.DataType = Type.GetType("System.DateTime")
                            dc.ReadOnly = True
                            datatable.Columns.Add(dc)

                            dc = New DataColumn()
                            dc.ColumnName = "Pre-Version"
                            dc.DataType = Type.GetType("System.String")
                            dc.ReadOnly = True
                            datatable.Columns.Add(dc)

                            dc = New DataColumn()
                            dc.ColumnName = "Version"
                            dc.DataType = Type.GetType("System.String")
                            dc.ReadOnly = True
                            datatable.Columns.Add(dc)

                            dc = New DataColumn()
                            dc.ColumnName = "PackageName"
                            dc.DataType = Type.GetType("System.String")
                            dc.ReadOnly = True
                            datatable.Columns.Add(dc)

                            dc = New DataColumn()
                            dc.ColumnName = "ReleaseNotes"
                            dc.DataType = Type.GetType("System.String")
                            dc.ReadOnly = True
                            datatable.Columns.Add(dc)

                            dc = New DataColumn()
                            dc.ColumnName = "Warning"
                            dc.DataType = Type.GetType("System.String")
                            dc.ReadOnly = True
                            datatable.Columns.Add(dc)

                            dc = New DataColumn()
                            dc.ColumnName = "FileSize"
                            dc.DataType = Type.GetType("System.String")
                            dc.ReadOnly = True
                            datatable.Columns.Add(dc)

                            Dim UpdateAttributeCollection As XmlAttributeCollection
                            Dim UpdateAttribute As XmlAttribute
                            Dim strVersionName As String = String.Empty
                            Dim dblVersionSize As Double = 0.0
                            Dim strVersionSize As String = String.Empty
                            Dim strVersionReleaseDate As String = String.Empty
                            Dim strReleaseNotes As String = String.Empty
                            Dim strVersionWarning As String = String.Empty

                            'Loop through all of the updates and add them to the datatable
                            If UpdateNodeList.Count > 0 Then
                                Logging.WriteToLogFile(logFile, "The following updates were found available for '" & patch.ApplicationName & "'" & vbCrLf)
                            End If

                            ' Each Update element becomes one row, but only when its size
                            ' attribute is present and positive; other elements are skipped
                            ' silently.
                            For Each UpdateNode In UpdateNodeList
                                'Write out the attributes of the update
                                UpdateAttributeCollection = UpdateNode.Attributes

                                ' Reset on every element so that values from the previous update
                                ' never carry over to one that lacks an attribute.
                                strVersionName = ""
                                strVersionReleaseDate = ""
                                strReleaseNotes = ""
                                strVersionWarning = ""
                                dblVersionSize = 0
                                strVersionSize = ""

                                For Each UpdateAttribute In UpdateAttributeCollection

                                    ' Attribute names are lowercased before comparison, so Name,
                                    ' NAME and name all match.
                                    If String.Compare(UpdateAttribute.Name.ToLower, "name") = 0 Then
                                        strVersionName = UpdateAttribute.Value
                                    End If

                                    If String.Compare(UpdateAttribute.Name.ToLower, "releasedate") = 0 Then
                                        strVersionReleaseDate = UpdateAttribute.Value
                                    End If

                                    If String.Compare(UpdateAttribute.Name.ToLower, "size") = 0 Then
                                        ' A non-numeric size throws here and is reported through
                                        ' the Catch below as a server connection error. The value
                                        ' is divided by 1024, so 2048000 becomes 2000 KB.
                                        dblVersionSize = CType(UpdateAttribute.Value, Long)
                                        dblVersionSize = dblVersionSize / 1024
                                    End If

                                Next

                                If dblVersionSize > 0 Then

                                    ' A missing or blank name is shown as "Update" in the Package
                                    ' Name column.
                                    If String.IsNullOrEmpty(strVersionName) Or String.IsNullOrWhiteSpace(strVersionName) Then
                                        strVersionName = "Update"
                                    End If

                                    'There is no need to display the release date and availability since it will be shown in the table just prior to the release notes.
                                    strReleaseNotes = UpdateNode.Item("ReleaseNotes").InnerText

                                    ' Warning is optional, unlike ReleaseNotes, Before and After;
                                    ' if any of those three elements is missing, the exception
                                    ' lands in the Catch below.
                                    If Not IsNothing(UpdateNode.Item("Warning")) Then
                                        strVersionWarning = UpdateNode.Item("Warning").InnerText
                                    End If

                                    ' Line feeds ahead of the label are stripped; text before the label ends the loop.
                                    While strReleaseNotes.IndexOf("Release Date:") > 0 AndAlso strReleaseNotes.IndexOf(Chr(10)) >= 0 AndAlso strReleaseNotes.IndexOf(Chr(10)) < strReleaseNotes.IndexOf("Release Date:")
                                        ' Replace with count 1 removes only the first line feed
                                        ' per pass. For notes that begin with a line feed followed
                                        ' by "Release Date:", one pass removes it, the label moves
                                        ' to index 0, and the loop stops.
                                        strReleaseNotes = Replace(Trim(strReleaseNotes), Chr(10), "", 1, 1, vbTextCompare)
                                    End While

                                    strReleaseNotes = Replace(Trim(strReleaseNotes), Chr(20), "", 1, -1, vbTextCompare)
                                    ' Remaining line feeds become CR LF so the notes wrap on
                                    ' separate lines in the grid cell.
                                    strReleaseNotes = Replace(strReleaseNotes, Chr(10), vbCrLf, 1, -1, vbTextCompare)


                                    ' Sizes under 1024 KB stay in KB; larger sizes are divided
                                    ' again, so 2000 KB becomes 1.953125 MB and is shown as 1.95
                                    ' MB by the format below.
                                    If dblVersionSize < 1024 Then
                                        strVersionSize = " KB"
                                    Else
                                        dblVersionSize = dblVersionSize / 1024
                                        strVersionSize = " MB"
                                    End If

                                    datarow = datatable.NewRow
                                    ' IsDate decides whether a date is stored; an empty or
                                    ' unparseable release date leaves the cell DBNull.
                                    datarow("Date") = If(IsDate(strVersionReleaseDate) = True, CObj(CType(strVersionReleaseDate, Date).ToLongDateString()), DBNull.Value)
                                    datarow("Pre-Version") = UpdateNode.Item("Before").InnerText()
                                    datarow("Version") = UpdateNode.Item("After").InnerText()
                                    datarow("PackageName") = strVersionName
                                    datarow("ReleaseNotes") = strReleaseNotes
                                    datarow("Warning") = strVersionWarning
                                    datarow("FileSize") = Format(dblVersionSize, "###,###,###.##") & strVersionSize
                                    datatable.Rows.Add(datarow)

                                    Logging.WriteToLogFile(logFile, "Date: " & datarow("Date"))
                                    Logging.WriteToLogFile(logFile, "Version: " & datarow("Version"))
                                    Logging.WriteToLogFile(logFile, "Name: " & datarow("PackageName"))
                                    Logging.WriteToLogFile(logFile, "Size: " & datarow("FileSize") & vbCrLf)
                                End If
                            Next


                            ' Binding the table adds its columns after the grid's two leading
                            ' columns, which is why every index below is offset by two.
                            gvUpdateList.DataSource = datatable
                            gvUpdateList.Refresh()

                            gvUpdateList.ColumnHeadersDefaultCellStyle.Padding = New System.Windows.Forms.Padding(0)
                            gvUpdateList.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                            gvUpdateList.ColumnHeadersHeight = 28
                            gvUpdateList.RowHeadersVisible = False

                            'Set the column width
                            gvUpdateList.Columns(2).Width = 60
                            ' Index 3 is Pre-Version and index 7 is Warning. Both stay in the data
                            ' but are hidden from view.
                            gvUpdateList.Columns(3).Visible = False
                            gvUpdateList.Columns(4).Width = 40
                            gvUpdateList.Columns(5).Width = 150
                            gvUpdateList.Columns(6).Width = 180
                            gvUpdateList.Columns(7).Visible = False
                            gvUpdateList.Columns(8).Width = 80

                            gvUpdateList.Columns(2).HeaderText = "Date"
                            gvUpdateList.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
                            gvUpdateList.Columns(3).HeaderText = "Pre-Version"
                            gvUpdateList.Columns(4).HeaderText = "Version"
                            gvUpdateList.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
                            gvUpdateList.Columns(5).HeaderText = "Package Name"
                            gvUpdateList.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
                            gvUpdateList.Columns(6).HeaderText = "Release Notes"
                            gvUpdateList.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
                            gvUpdateList.Columns(6).DefaultCellStyle.WrapMode = DataGridViewTriState.True
                            gvUpdateList.Columns(7).HeaderText = "Warning"
                            gvUpdateList.Columns(8).HeaderText = "File Size"
                            gvUpdateList.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                            gvUpdateList.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopRight

                            'Turn off the sort
                            gvUpdateList.Columns(2).SortMode = DataGridViewColumnSortMode.NotSortable
                            gvUpdateList.Columns(3).SortMode = DataGridViewColumnSortMode.NotSortable
                            gvUpdateList.Columns(4).SortMode = DataGridViewColumnSortMode.NotSortable
                            gvUpdateList.Columns(5).SortMode = DataGridViewColumnSortMode.NotSortable
                            gvUpdateList.Columns(6).SortMode = DataGridViewColumnSortMode.NotSortable
                            gvUpdateList.Columns(7).SortMode = DataGridViewColumnSortMode.NotSortable
                            gvUpdateList.Columns(8).SortMode = DataGridViewColumnSortMode.NotSortable

                            'Since the user can't see the buttons at the bottom of the datagrid, move it to the front.
                            gvUpdateList.BringToFront()

                            'Now that the grid has been populated set the properties for each column.
                            'set the datagrid to auto stretch.
                            gvUpdateList.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                            ' Cleared so that the completion event at the end of this pass fires
                            ' after a fresh listing.
                            blnApplyAll = False

                            'Set the rows to false
                            For i As Integer = 0 To gvUpdateList.Rows.Count - 1
                                ' Both marker columns start as the string "False" on every row.
                                ' Later passes compare them lowercased to decide what is selected
                                ' and what remains.
                                gvUpdateList.Rows(i).Cells(0).Value = "False"
                                gvUpdateList.Rows(i).Cells(1).Value = "False"
                            Next

                            gvUpdateList.Refresh()
                        End If

                        'Cleanup.
                        xml = Nothing
                    Catch ex As Exception
                        ' A failure anywhere in the query or in building the grid ends up here. It
                        ' resets intApplyMode to 0 and clears blnCheckAgain before the event is
                        ' raised.
                        lblStatusBar.Text = ""
                        txtStatus.BringToFront()

                        UpdateVersionHistory("Error connecting to the server." & ex.Message(), 0)
                        Logging.WriteToLogFile(logFile, "An error with the connection to the server has occurred. Please check your internet connection before proceeding. If error continues, please contact AlreRen support. Error: " & ex.Message)
                        txtStatus.Text &= "An error with the connection to the server has occurred. Please check your internet connection before proceeding. If error continues, please contact AlreRen support." & Environment.NewLine _
                                    & "Message: " & ex.Message & Environment.NewLine _
                                    & "Stack Trace: " & ex.StackTrace & Environment.NewLine
                        txtStatus.SelectionStart = txtStatus.TextLength
                        txtStatus.ScrollToCaret()

                        intApplyMode = 0
                        blnCheckAgain = False
                        RaiseEvent eventThreadComplete()
                    End Try
                Else
                    ' The grid already has rows, so the first row whose first column is "true" and
                    ' second column is "false" supplies the target version from its Version cell
                    ' (index 4). With no such row, NewerVersion stays "0".
                    blnApplyAll = False
                    patch.NewerVersion = "0"
                    'Set the Check for Update button back to Apply Update only if there are selected checkboxes for an update in the grid.
                    For i As Integer = 0 To gvUpdateList.Rows.Count - 1
                        If CType(gvUpdateList.Rows(i).Cells(0).Value, String).ToLower = "true" And CType(gvUpdateList.Rows(i).Cells(1).Value, String).ToLower = "false" Then
                            blnApplyAll = True
                            patch.NewerVersion = CType(gvUpdateList.Rows(i).Cells(4).Value, String)
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        ' "0" means the grid had no row left to apply. The status text is replaced rather than
        ' appended, and the mode becomes 3 (up to date).
        If String.Compare(patch.NewerVersion, "0") = 0 Then
            txtStatus.BringToFront()
            lblStatusBar.Text = ""

            Logging.WriteToLogFile(logFile, "You are currently running the latest version of " & patch.ApplicationName & ". No updates available.")
            txtStatus.Text = "You are currently running the latest version of " & patch.ApplicationName & ". " & vbCrLf & vbCrLf & "No updates available." & Environment.NewLine
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            blnApplyAll = False
            blnCheckAgain = False

            btnCheckUpdate.Text = "Check for Updates"
            intApplyMode = 3
        Else
            If Not String.Compare(patch.NewerVersion, "-1") = 0 Then
                ' If the picked version equals the installed one, there is nothing to apply: the
                ' mode becomes 3, the sentinel is restored, and the pass ends after raising the
                ' event.
                If patch.NewerVersion = patch.CurrentVersion Then
                    intApplyMode = 3
                    patch.NewerVersion = "-1"
                    blnApplyAll = False
                    RaiseEvent eventThreadComplete()
                    Exit Sub
                End If
                ' From here on, a concrete version other than the current one has been picked, so
                ' blnCheckAgain is set for the next pass.
                txtStatus.SendToBack()
                lblStatusBar.Text = ""
                txtStatus.Text &= "For more information please visit http://www.updates-portal.example/releasenotes" & vbCrLf & vbCrLf & vbCrLf
                txtStatus.SelectionStart = 0
                txtStatus.ScrollToCaret()
                blnCheckAgain = True

                ' A loaded hotfix only prompts for the Apply Update click; it is not applied
                ' automatically on this pass.
                If intApplyMode = 4 Then
                    txtStatus.BringToFront()
                    txtStatus.Text &= Environment.NewLine
                    txtStatus.Text &= "Click 'Apply Update' to proceed with " & patch.ApplicationName & " version: " & patch.NewerVersion & " updates." & vbCrLf & vbCrLf
                Else
                    txtStatus.SendToBack()
                    txtStatus.Text &= Environment.NewLine
                    txtStatus.Text &= patch.ApplicationName & " version: " & patch.NewerVersion & " is available for update." & vbCrLf & vbCrLf
                    If blnApplyAll = True Then
                        'Navigate to the Apply Update function
                        txtStatus.BringToFront()
                        blnCheckAgain = True
                        intApplyMode = 2
                        ' A target below the latest version is applied at once. Reaching the
                        ' latest version instead switches to mode 6 and checks whether any row
                        ' remains.
                        If patch.NewerVersion <> patch.LatestVersion Then
                            ApplyUpdate()
                        Else
                            txtStatus.SelectionStart = txtStatus.TextLength
                            txtStatus.ScrollToCaret()
                            blnCheckAgain = False

                            btnCheckUpdate.Text = "Check for Updates"
                            intApplyMode = 6

                            'Set the Check for Update button back to Apply Update only if there are selected checkboxes for an update to the latest version.
                            For i As Integer = 0 To gvUpdateList.Rows.Count - 1
                                ' Any row whose second column is still "false" sends the pass on
                                ' to ApplyUpdate under the "Apply Updates" caption.
                                If CType(gvUpdateList.Rows(i).Cells(1).Value, String).ToLower = "false" Then
                                    btnCheckUpdate.Text = "Apply Updates"
                                    Exit For
                                End If
                            Next

                            If btnCheckUpdate.Text = "Apply Updates" Then
                                ApplyUpdate()
                            Else
                                ' With no row left, the grid is emptied and the method calls
                                ' itself. Because the grid now has no rows, that call queries the
                                ' server again, and it runs directly since the code is already on
                                ' the form's thread.
                                gvUpdateList.Rows.Clear()
                                CheckForUpdates()
                            End If
                        End If
                    End If
                End If
            Else
                ' Reached with the "-1" sentinel. After a fresh check the caption still reads
                ' "Check for Updates", so intApplyMode stays 1 and the user can select rows; on
                ' any other caption the mode becomes 3.
                If Not btnCheckUpdate.Text = "Check for Updates" Then
                    blnApplyAll = False
                    intApplyMode = 3
                End If
            End If
        End If

        'Raise the onThreadComplete event handler if applyUpdate hasn't started
        If Not blnApplyAll Then
            ' When blnApplyAll is still True, this pass handed work to ApplyUpdate, and the event
            ' is not raised here.
            RaiseEvent eventThreadComplete()
        End If
    End Sub
End Class
