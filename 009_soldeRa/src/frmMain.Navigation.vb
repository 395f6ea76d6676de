' Drives the main form's navigation and the update workflow behind it. One content panel is shown
' at a time, and each navigation handler sets the visibility of every panel itself. The handlers
' share form state: gstrConnectionString decides where navigation may go, blnIsCompatible (cleared
' by GetDatabaseSettings) gates the update view, and the text of lblSettings switches its click
' handler between a settings grid and a log viewer. The update grid keeps a contiguous checked
' range and records its last version in patch.LatestVersion, a chosen zip file is passed on by
' clicking btnCheckUpdate, and CreateAppPool and IISAddApplication set up IIS through
' ServerManager.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports Ionic.Zip
Imports System.Web.Services
Imports Microsoft.Web.Administration
Imports System.Management
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Xml
Imports System.Configuration

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    '------------------------------------------
    '*******************************************************
    ' FUNCTION: gvUpdateList_CellContentClick
    ' PURPOSE: The control is for a single selection. Whenever user choose a higher version, the previous version
    '           will be automatically included in the update and the user selected higher version will be deselect.
    '*******************************************************
    Private Sub gvUpdateList_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles gvUpdateList.CellContentClick
        ' Keeps the update grid as a contiguous selection that starts at the first row. Checking
        ' row N checks rows 0 through N, and unchecking row N leaves rows 0 through N-1 checked,
        ' so an update is never chosen without every row above it. patch.LatestVersion follows the
        ' last checked row, read from column 4.
        Dim x As Integer = 0

        If e.RowIndex > -1 Then
            If e.ColumnIndex = 0 Then
                ' Committing the pending edit first makes Cells(0).Value hold the new checkbox
                ' state, not the state before the click. The Boolean then converts to "True" or
                ' "False" and is lowered for the comparison below.
                gvUpdateList.CommitEdit(DataGridViewDataErrorContexts.Commit)

                Dim strValue As String = CStr(gvUpdateList.Rows(e.RowIndex).Cells(0).Value).ToLower
                Dim intIndex As Integer = e.RowIndex


                ' Every row is cleared before the range is rebuilt, so a selection further down
                ' left by an earlier click is dropped.
                For x = 0 To gvUpdateList.Rows.Count - 1
                    gvUpdateList.Rows(x).Cells(0).Value = False
                Next

                If strValue = "true" Then
                    ' Column 7 of the clicked row holds a warning text. It is shown at most once,
                    ' on the first pass of the loop, and then emptied so the message box does not
                    ' come up again for each checked row.
                    strWarningMessage = gvUpdateList.Rows(e.RowIndex).Cells(7).Value
                    For x = 0 To intIndex
                        gvUpdateList.Rows(x).Cells(0).Value = True
                        If String.IsNullOrEmpty(strWarningMessage) = False Then
                            MessageBox.Show(strWarningMessage, "Important Information for Update " & gvUpdateList.Rows(x).Cells(4).Value, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            strWarningMessage = String.Empty
                        End If
                    Next
                    ' Example: checking row 2 checks rows 0, 1 and 2 and takes the version text
                    ' from row 2, column 4.
                    patch.LatestVersion = gvUpdateList.Rows(intIndex).Cells(4).Value
                Else
                    ' Example: unchecking row 2 re-checks rows 0 and 1 and takes the version from
                    ' row 1. Unchecking row 0 leaves every row cleared, and patch.LatestVersion
                    ' keeps its earlier value.
                    If intIndex > 0 Then
                        For x = 0 To intIndex - 1
                            gvUpdateList.Rows(x).Cells(0).Value = True
                        Next
                        patch.LatestVersion = gvUpdateList.Rows(intIndex - 1).Cells(4).Value
                    End If
                End If

            End If
        End If


    End Sub

    '*******************************************************
    ' FUNCTION: gvUpdateList_CellDoubleClick
    ' PURPOSE: This function is to allow the user to click the Notes section to view the details of release notes
    '*******************************************************
    Private Sub gvUpdateList_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles gvUpdateList.CellDoubleClick
        ' Only a double click on column 5 of a data row opens the notes; the header row has index
        ' -1 and is skipped.
        If e.RowIndex > -1 Then
            If e.ColumnIndex = 5 Then
                ' Column 6 holds the release note text. It reaches the ViewLog dialog through
                ' Notes, with IsLog set to False, and the dialog is modal.
                Dim strNotes As String = gvUpdateList.Rows(e.RowIndex).Cells(6).Value

                Dim frmNotes As New ViewLog
                frmNotes.Title = "Release Notes"
                frmNotes.Notes = strNotes
                frmNotes.IsLog = False

                frmNotes.ShowDialog()
            End If
        End If
    End Sub
    

    '*******************************************************
    ' FUNCTION: lblManualUpdate_Click
    ' PURPOSE: This function is execute and pop up a dialog box for the user to select which path to locate 
    '          the directories of updates to update the system.
    '*******************************************************
    Private Sub lblManualUpdate_Click(sender As Object, e As EventArgs) Handles lblManualUpdate.Click

        ' Manual update is refused while btnCheckUpdate is disabled, because the chosen file is
        ' processed by clicking that button from OpenFileDialog1_FileOk. No file is asked for
        ' until a connection string has been set.
        If btnCheckUpdate.Enabled = False Then Exit Sub
        If gstrConnectionString = "" Then
            MsgBox("Please connect to SQL Server first.")
            Exit Sub
        Else
            OpenFileDialog1.Title = "Please select the update zip file."
            OpenFileDialog1.Filter = "Zip files (*.zip)|*.zip"
            ' The file name is preset to a wildcard so the dialog opens listing only zip files.
            OpenFileDialog1.FileName = "*.zip"
            ' The chosen file is handled in OpenFileDialog1_FileOk, which is raised only when the
            ' user confirms a file; cancelling the dialog ends here.
            OpenFileDialog1.ShowDialog()

        End If

        Exit Sub


    End Sub

    Private Sub lblManualUpdate_MouseHover(sender As Object, e As EventArgs) Handles lblManualUpdate.MouseHover
        ' Hover and leave swap between underlined bold and plain bold at the same size, with a
        ' hand cursor, so the label looks like a link.
        Me.lblManualUpdate.Font = New Font("Segoe UI", 8.25!, FontStyle.Underline Or FontStyle.Bold, GraphicsUnit.Point)
        Me.lblManualUpdate.Cursor = Cursors.Hand
    End Sub

    Private Sub lblManualUpdate_MouseLeave(sender As Object, e As EventArgs) Handles lblManualUpdate.MouseLeave
        Me.lblManualUpdate.Font = New Font("Segoe UI", 8.25!, FontStyle.Bold, GraphicsUnit.Point)
    End Sub

    '*******************************************************
    ' FUNCTION: OpenFileDialog1_FileOk
    ' PURPOSE: This function is execute when the file been selected by user dialog box above, it will set the
    '          manual update flags and call a function to prepare patch directory.
    '*******************************************************
    Private Sub OpenFileDialog1_FileOk(sender As Object, e As CancelEventArgs) Handles OpenFileDialog1.FileOk
        'call the manual update function from here.

        SelectableUpdateZipFile = OpenFileDialog1.FileName
        ' The zip path is kept in SelectableUpdateZipFile and the bare file name in ZipFileName.
        ' The matching XML name comes from replacing the extension, e.g. "patch_5.zip" gives
        ' "patch_5.xml". Replace compares case-sensitively here, so a name ending in ".ZIP" is
        ' left unchanged.
        Dim info As New System.IO.FileInfo(SelectableUpdateZipFile)
        ZipFileName = info.Name
        XmlFileName = Replace(info.Name, ".zip", ".xml")
        ' PreparePatchDirectory is called only after the zip and XML names above have been set.
        PreparePatchDirectory()

       
        ' The manual-update flag is set before btnCheckUpdate.PerformClick, so the check handler
        ' runs with the flag already on.
        blnManualUpdate = True
        txtStatus.Text += "You have selected the file """ & ZipFileName & """ to update. " & vbCrLf
        txtStatus.Text += "Reading update package. Please wait..." & vbCrLf & vbCrLf

        ' PerformClick runs the button's Click handler synchronously from here, so webService is
        ' cleared only after that handler has returned.
        btnCheckUpdate.PerformClick()


        webService = Nothing

    End Sub

    '*******************************************************
    ' FUNCTION: CreateAppPool
    ' PURPOSE: This function is to create a new application pool in IIS
    '*******************************************************
    Private Sub CreateAppPool(ByVal appPool As String, ByVal newAppSettings As VirtualDirSetting)

        ' A fresh ServerManager is used, and the pool is looked up by its exact name. An existing
        ' pool is left as it is, and none of newAppSettings is applied to it.
        WriteToLogFile(logFile, Now & " >> Creating application pool """ & appPool & """")
        '1. Search for existing app pool. If not found then create the app pool
        Dim appPoolFound As Boolean = False
        Dim serverManager = New ServerManager

        For iAPcnt As Integer = 0 To serverManager.ApplicationPools.Count - 1
            If serverManager.ApplicationPools(iAPcnt).Name = appPool Then
                appPoolFound = True
                Exit For
            End If
        Next

        If appPoolFound = False Then
            'Create a new app pool
            Dim newpool As Microsoft.Web.Administration.ApplicationPool

            ' The new pool exists only in this ServerManager until CommitChanges at the end writes
            ' the configuration.
            newpool = serverManager.ApplicationPools.Add(appPool)

            ' Any PipelineMode other than the exact text "Integrated" gives a Classic pipeline.
            If newAppSettings.PipelineMode = "Integrated" Then
                newpool.ManagedPipelineMode = Microsoft.Web.Administration.ManagedPipelineMode.Integrated
            Else
                newpool.ManagedPipelineMode = Microsoft.Web.Administration.ManagedPipelineMode.Classic
            End If

            '.NET Framework
            newpool.ManagedRuntimeVersion = newAppSettings.FrameworkVersion
            '32 bit Applications
            newpool.Enable32BitAppOnWin64 = newAppSettings.Enable32Bit

            '7. App Pool Identity 

            Select Case newAppSettings.AppIdentity.ToLower
                ' AppIdentity is compared in lower case. A value outside these four leaves the new
                ' pool's default identity type unchanged.
                Case "networkservice"
                    newpool.ProcessModel.IdentityType = Microsoft.Web.Administration.ProcessModelIdentityType.NetworkService
                Case "localservice"
                    newpool.ProcessModel.IdentityType = Microsoft.Web.Administration.ProcessModelIdentityType.LocalService
                Case "localsystem"
                    newpool.ProcessModel.IdentityType = Microsoft.Web.Administration.ProcessModelIdentityType.LocalSystem
                Case "applicationpoolidentity"
                    newpool.ProcessModel.IdentityType = Microsoft.Web.Administration.ProcessModelIdentityType.ApplicationPoolIdentity
            End Select

            ' RecycleTime is read as days.hours.minutes split on dots, and all three parts must be
            ' present. A part that is not numeric counts as zero.
            Dim tempArray As String() = Split(newAppSettings.RecycleTime, ".")
            Dim intDays As Integer = 0
            Dim intHours As Integer = 0
            Dim intMinutes As Integer = 0

            If IsNumeric(tempArray(0)) Then
                intDays = CInt(tempArray(0))
            End If

            If IsNumeric(tempArray(1)) Then
                intHours = CInt(tempArray(1))
            End If

            If IsNumeric(tempArray(2)) Then
                intMinutes = CInt(tempArray(2))
            End If

            ' When all three parts are zero, the pool recycles on a fixed interval of 1740 minutes
            ' (29 hours). Otherwise the interval is set to zero and one scheduled time is added
            ' instead; for example, "0.3.30" gives a recycle at 03:30.
            If intDays = 0 And intHours = 0 And intMinutes = 0 Then
                newpool.Recycling.PeriodicRestart.Time = TimeSpan.FromMinutes(1740)
            Else
                newpool.Recycling.PeriodicRestart.Time = TimeSpan.FromMinutes(0)

                Dim tsRecycle As New TimeSpan(intDays, intHours, intMinutes)
                newpool.Recycling.PeriodicRestart.Schedule.Add(tsRecycle)
            End If
            'End Recycling--------------------------------------------------  

            serverManager.CommitChanges()

        End If

    End Sub

    '*******************************************************
    ' FUNCTION: IISAddApplication
    ' PURPOSE: This function is to add a new application or existing application into IIS
    '*******************************************************
    Private Sub IISAddApplication(ByVal siteIndex As Integer, ByVal appPath As String, ByVal physicalPath As String, ByVal appPoolName As String)


        ' Always works on Sites(0), the first site that ServerManager lists.
        WriteToLogFile(logFile, "Add Application with the following application pool """ & appPoolName & """")
        Try
            Dim serverManager = New ServerManager
            Dim appFound As Boolean = False

            ' The loop runs through all applications without stopping early; only whether appPath
            ' matches matters.
            For iAPcnt As Integer = 0 To serverManager.Sites(0).Applications.Count - 1
                If serverManager.Sites(0).Applications(iAPcnt).Path = appPath Then
                    appFound = True
                End If
            Next

            If appFound = False Then
                ' A new application is created with physicalPath. An existing one only has its
                ' pool changed, and its physical path is kept.
                serverManager.Sites(0).Applications.Add(appPath, physicalPath).ApplicationPoolName = appPoolName

            Else
                serverManager.Sites(0).Applications(appPath).ApplicationPoolName = appPoolName
            End If
            serverManager.CommitChanges()
        Catch ex As Exception
            ' Errors are logged and not raised again, so the caller continues even when the
            ' application was not added.
            WriteToLogFile(logFile, "Error adding new application: " & ex.Message)
        End Try

    End Sub

    '*******************************************************
    ' FUNCTION: ViewLogToolStripMenuItem_Click
    ' PURPOSE: This function is to allow the user to open and view the log file.
    '*******************************************************
    Private Sub ViewLogToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' The log opens only when the file exists; ViewLog gets the file name through
        ' DebugLogFileName.
        If File.Exists(logFile) Then
            Dim frmLog As New ViewLog
            frmLog.DebugLogFileName = logFile
            frmLog.ShowDialog()

        Else
            MsgBox("No log file to view")
        End If

    End Sub

    Private Sub lblAbout_MouseHover(sender As Object, e As EventArgs) Handles lblAbout.MouseHover
        Me.lblAbout.Font = New Font("Segoe UI", 8.25!, FontStyle.Underline Or FontStyle.Bold, GraphicsUnit.Point)
        Me.lblAbout.Cursor = Cursors.Hand
    End Sub

    Private Sub lblAbout_MouseLeave(sender As Object, e As EventArgs) Handles lblAbout.MouseLeave
        Me.lblAbout.Font = New Font("Segoe UI", 8.25!, FontStyle.Bold, GraphicsUnit.Point)
    End Sub

    Private Sub lblAbout_Click(sender As Object, e As EventArgs) Handles lblAbout.Click
        NavPanel.Visible = False
        SettingsPanel.Visible = False
        ConnectPanel.Visible = False
        UpdatePanel.Visible = False
        ConnectivityPanel.Visible = False
        SupportPanel.Visible = False
        AboutPanel.Visible = True
        StatusPanel.Visible = False
        FooterPanel.Height = 26
        CopyrightPanel.Visible = False
        CustomButtonPanel.Visible = False
        lblHome.Visible = False
        btnGoBack.Visible = True
        lblNavTitle.Visible = True
        lblNavTitle.Text = "About soldeRa"
        CopyrightPanel.Visible = False

    End Sub

    Private Sub btnGotoConnect_Click(sender As Object, e As EventArgs) Handles btnGotoConnect.Click

        ' Connection view. The manual update link and the custom buttons belong to the update
        ' view, so they are hidden here.
        NavPanel.Visible = False
        SettingsPanel.Visible = False
        ConnectPanel.Visible = True
        UpdatePanel.Visible = False
        ConnectivityPanel.Visible = False
        SupportPanel.Visible = False
        AboutPanel.Visible = False
        FooterPanel.Height = 70
        CopyrightPanel.Visible = True
        lblHome.Visible = False
        btnGoBack.Visible = True
        CustomButtonPanel.Visible = False
        lblManualUpdate.Visible = False
        lblNavTitle.Visible = True
        lblNavTitle.Text = "Database Connection"

    End Sub

    Private Sub btnGotoUpdate_Click(sender As Object, e As EventArgs) Handles btnGotoUpdate.Click
        'Added to read the setting information from the config file.
        If gstrConnectionString = "" Then
            ' Without a connection string, the user is sent to the connection view by clicking its
            ' button. When GetDatabaseSettings has cleared blnIsCompatible, the update view stays
            ' closed and only the message is shown.
            MessageBox.Show("You must connect to the database first!", "soldeRa - Database Connection", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            btnGotoConnect.PerformClick()
        Else
            If blnIsCompatible Then
                NavPanel.Visible = False
                SettingsPanel.Visible = False
                ConnectPanel.Visible = False
                UpdatePanel.Visible = True
                ConnectivityPanel.Visible = False
                SupportPanel.Visible = False
                AboutPanel.Visible = False
                FooterPanel.Height = 70
                CopyrightPanel.Visible = True
                lblHome.Visible = False
                btnGoBack.Visible = True
                lblNavTitle.Visible = True
                lblNavTitle.Text = "Updates and Upgrades"
                lblSettings.Text = "View Log" ' Instead of Settings button in the nav bar, change into View Log.
                ' While the update view is open, lblSettings reads "View Log", which switches
                ' lblSettings_Click to its log branch. GoToNav and btnGoBack_Click set the text
                ' back to "Settings".
                CustomButtonPanel.Visible = True
                lblManualUpdate.Visible = True ' Show Manual Update button when at the Update panel
                'Hide Setting button to loading when clicking on View Log
                If CustomButtonPanel.Controls.Find("btnUpdateSetting", True).Length > 0 Then
                    CustomButtonPanel.Controls.Find("btnUpdateSetting", True)(0).Visible = False
                End If

                ' UpdateGenDirectory is read from appSettings each time the update view opens.
                ' ConfigurationManager keeps the values it loaded at startup, so a value saved
                ' through UpdateSettings takes effect only after a restart, as that method's
                ' message says.
                patch.UpdateGenDirectory = System.Configuration.ConfigurationManager.AppSettings("UpdateGenDirectory")

                GetConnectionString()
            Else
                MessageBox.Show("This version of soldeRa is not compatible with the current version of versaSRS database. " & vbCrLf & vbCrLf & _
                                "Please use the previous version from your backup.", "soldeRa - Compatibility Issue", MessageBoxButtons.OK)
            End If
        End If

    End Sub

    Private Sub btnGotoInternet_Click(sender As Object, e As EventArgs) Handles btnGotoInternet.Click


        ' Connectivity view, with the same footer and hidden update controls as the connection
        ' view.
        NavPanel.Visible = False
        SettingsPanel.Visible = False
        ConnectPanel.Visible = False
        UpdatePanel.Visible = False
        ConnectivityPanel.Visible = True
        SupportPanel.Visible = False
        AboutPanel.Visible = False
        FooterPanel.Height = 70
        CopyrightPanel.Visible = True
        lblHome.Visible = False
        btnGoBack.Visible = True
        CustomButtonPanel.Visible = False
        lblManualUpdate.Visible = False
        lblNavTitle.Visible = True
        lblNavTitle.Text = "Check Internet Connectivity"

    End Sub
    Private Sub btnGotoSupport_Click(sender As Object, e As EventArgs) Handles btnGotoSupport.Click
        ' Opens the support page in the default browser through the shell.
        System.Diagnostics.Process.Start("http://www.support.example/help-desk-support.aspx")

    End Sub

    Private Sub lblSettings_MouseHover(sender As Object, e As EventArgs) Handles lblSettings.MouseHover
        Me.lblSettings.Font = New Font("Segoe UI", 8.25!, FontStyle.Underline Or FontStyle.Bold, GraphicsUnit.Point)
        Me.lblSettings.Cursor = Cursors.Hand
    End Sub

    Private Sub lblSettings_MouseLeave(sender As Object, e As EventArgs) Handles lblSettings.MouseLeave
        Me.lblSettings.Font = New Font("Segoe UI", 8.25!, FontStyle.Bold, GraphicsUnit.Point)
    End Sub

    Private Sub UpdateSettings(sender As Object, e As EventArgs)
        ' Does nothing until lblSettings_Click has built the grid. Each grid row's Name selects
        ' the add element with that key, and its value attribute is overwritten. The rows were
        ' read from this same file, so each key is expected to be found.
        If SettingsPanel.Controls.Find("gvSettings", True).Length > 0 Then
            Dim gvDT As New DataGridView
            gvDT = CType(SettingsPanel.Controls.Find("gvSettings", True)(0), DataGridView)

            'Write information to config file.

            Dim strName As String = String.Empty
            Dim strValue As String = String.Empty

            Dim doc As New XmlDocument
            ' The config file sits beside the program; an update changes the working directory.
            doc.Load(My.Application.Info.DirectoryPath & "\soldeRa.exe.config")

            For Each dr As DataGridViewRow In gvDT.Rows
                ' A DBNull name keeps the name from the previous row, while a DBNull value is
                ' written as an empty string.
                If IsDBNull(dr.Cells(0).Value) = False Then
                    strName = CType(dr.Cells(0).Value, String)
                End If

                If IsDBNull(dr.Cells(1).Value) = False Then
                    strValue = CType(dr.Cells(1).Value, String)
                Else
                    strValue = String.Empty
                End If

                If String.IsNullOrEmpty(strName) = False Then
                    CType(doc.SelectSingleNode("/configuration/appSettings/add[@key = '" & strName & "']/@value"), XmlAttribute).Value = strValue
                End If

            Next
            ' The document is saved back to the same path it was loaded from, with only the value
            ' attributes changed.
            doc.Save(My.Application.Info.DirectoryPath & "\soldeRa.exe.config")

            MessageBox.Show("Configuration File Updated! You must run the application again to reload the configurations.", "soldeRa - Configuration Settings", MessageBoxButtons.OK, MessageBoxIcon.Information)

        End If


    End Sub

    Private Sub lblSettings_Click(sender As Object, e As EventArgs) Handles lblSettings.Click
        NavPanel.Visible = False
        ' Shows the settings panel in one of two modes, chosen by the label's text: "Settings"
        ' shows an editable grid of appSettings, and "View Log" loads the log file on a worker
        ' thread.
        SettingsPanel.Visible = True
        ConnectPanel.Visible = False
        UpdatePanel.Visible = False
        ConnectivityPanel.Visible = False
        SupportPanel.Visible = False
        AboutPanel.Visible = False
        FooterPanel.Height = 70

        lblHome.Visible = False
        btnGoBack.Visible = True
        lblManualUpdate.Visible = False


        If lblSettings.Text = "Settings" Then 'Show Setting Info
            CustomButtonPanel.Visible = True
            txtLogText.Visible = False
            lblNavTitle.Visible = True
            lblNavTitle.Text = "soldeRa Settings"

            ' The grid and its Save button are built once, on the first visit, and found by name
            ' afterwards; the else branch only shows them again.
            If SettingsPanel.Controls.Find("gvSettings", True).Length = 0 Then
                Dim btnUpdateSetting As New Button

                btnUpdateSetting.Name = "btnUpdateSetting"
                btnUpdateSetting.Font = New System.Drawing.Font("Segoe UI", 9.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                btnUpdateSetting.Size = New System.Drawing.Size(100, 30)
                btnUpdateSetting.Location = New System.Drawing.Point(8, 10)
                btnUpdateSetting.Text = "Save Settings"
                btnUpdateSetting.Visible = True
                btnUpdateSetting.UseVisualStyleBackColor = True
                ' Save runs UpdateSettings, which finds this grid by the name "gvSettings" given
                ' below.
                AddHandler btnUpdateSetting.Click, AddressOf UpdateSettings
                CustomButtonPanel.Controls.Add(btnUpdateSetting)

                Dim gvDT As New DataGridView

                gvDT.Name = "gvSettings"
                gvDT.AutoSizeColumnsMode = Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
                gvDT.Padding = New Padding(3)
                gvDT.BackgroundColor = Drawing.Color.White
                gvDT.BorderStyle = BorderStyle.None
                gvDT.Dock = System.Windows.Forms.DockStyle.Fill
                gvDT.Visible = True

                SettingsPanel.Controls.Add(gvDT)

                Dim SettingsDT As New DataTable
                Dim col As New DataColumn

                ' Name is read-only, so only values can be edited and each row stays tied to its
                ' config key.
                col.ReadOnly = True
                col.ColumnName = "Name"
                SettingsDT.Columns.Add(col)

                col = New DataColumn
                col.ReadOnly = False
                col.ColumnName = "Value"
                SettingsDT.Columns.Add(col)


                Dim doc As New XmlDocument
                doc.Load(My.Application.Info.DirectoryPath & "\soldeRa.exe.config")


                ' Reads the children of the first appSettings element. Only add elements with a
                ' non-empty key become rows; comments and other elements leave name empty and are
                ' skipped.
                Dim Nodes As XmlNodeList = doc.GetElementsByTagName("appSettings")(0).ChildNodes
                Dim dr As DataRow

                For Each Node As XmlNode In Nodes
                    Dim name As String = String.Empty
                    Dim value As String = String.Empty

                    If String.Compare(Node.Name, "add") = 0 Then


                        Dim attributes As XmlAttributeCollection = Node.Attributes
                        For Each attribute As XmlAttribute In attributes
                            If String.Compare(attribute.Name, "key") = 0 Then
                                name = attribute.InnerText
                            End If

                            If String.Compare(attribute.Name, "value") = 0 Then
                                value = attribute.InnerText
                            End If
                        Next
                    End If

                    If String.IsNullOrEmpty(name) = False Then
                        dr = SettingsDT.NewRow
                        dr.Item("Name") = name
                        dr.Item("Value") = value
                        SettingsDT.Rows.Add(dr)
                    End If
                Next

                ' Rows cannot be added or deleted, so saving changes values only and never adds or
                ' removes keys.
                gvDT.AllowUserToAddRows = False
                gvDT.AllowUserToDeleteRows = False
                gvDT.DataSource = SettingsDT

                gvDT.Columns(0).Width = 160

            Else
                CustomButtonPanel.Controls.Find("btnUpdateSetting", True)(0).Visible = True
                SettingsPanel.Controls.Find("gvSettings", True)(0).Visible = True
            End If

        Else
            If lblSettings.Text = "View Log" Then

                ' Log mode: the progress panel is shown while the worker thread reads the file.
                CustomButtonPanel.Visible = False

                FileProgressPanel.Visible = True
                txtLogText.Visible = False
                lblNavTitle.Visible = True
                lblNavTitle.Text = "soldeRa Log"
                'Hide Setting information when richtextbox comes up 
                If SettingsPanel.Controls.Find("gvSettings", True).Length > 0 Then
                    ' The settings grid and its Save button share this panel, so they are hidden
                    ' before the log is shown.
                    SettingsPanel.Controls.Find("gvSettings", True)(0).Visible = False
                    CustomButtonPanel.Controls.Find("btnUpdateSetting", True)(0).Visible = False
                End If

                'Show Log info and update real time with new line
                If String.IsNullOrEmpty(logFile) = False AndAlso File.Exists(logFile) Then
                    ' The handler is attached before the thread starts, so no line is raised
                    ' before anything is listening.
                    AddHandler eventUpdateLogText, AddressOf UpdateLogText

                    _objThread = New System.Threading.Thread(AddressOf ParseLogFile)
                    _objThread.Start()

                Else
                    ' With no log file, a message in the text box takes the place of the progress
                    ' panel.
                    FileProgressPanel.Visible = False
                    txtLogText.Visible = True
                    txtLogText.Text = "Log file do not exists!"
                End If

            End If
        End If

    End Sub

    Private Sub ParseLogFile()
        Dim objReader As StreamReader

        ' Runs on the worker thread started by lblSettings_Click. Each line, with CRLF added back,
        ' is raised with code 1; after the file is closed, code 2 with an empty string marks the
        ' end. Events are raised on this thread, so UpdateLogText also runs here and not on the UI
        ' thread.
        objReader = File.OpenText(logFile)
        Dim strLine As String = String.Empty

        While objReader.Peek() >= 0
            strLine = objReader.ReadLine & vbCrLf
            RaiseEvent eventUpdateLogText(1, strLine)

        End While
        objReader.Close()

        RaiseEvent eventUpdateLogText(2, "")

    End Sub

    Public Sub GoToNav()
        ' Home view that can be called from outside this class. It also resets lblSettings to
        ' "Settings" and hides the manual update link.
        NavPanel.Visible = True
        SettingsPanel.Visible = False
        ConnectPanel.Visible = False
        UpdatePanel.Visible = False
        ConnectivityPanel.Visible = False
        SupportPanel.Visible = False
        AboutPanel.Visible = False
        StatusPanel.Visible = True
        FooterPanel.Height = 70
        CopyrightPanel.Visible = True
        btnGoBack.Visible = False
        lblHome.Visible = True
        lblNavTitle.Visible = False
        lblNavTitle.Text = ""
        lblHome.Text = "Home"
        lblManualUpdate.Visible = False
        lblSettings.Text = "Settings"

    End Sub

    Private Sub btnGoBack_Click(sender As Object, e As EventArgs) Handles btnGoBack.Click

        ' Without a connection, Back leads to the connection panel and lblHome reads "Connect To
        ' Database...". With a connection, it returns to the home panel the way GoToNav does and
        ' also hides the Save settings button.
        If gstrConnectionString = "" Then
            NavPanel.Visible = False
            SettingsPanel.Visible = False
            ConnectPanel.Visible = True
            UpdatePanel.Visible = False
            ConnectivityPanel.Visible = False
            SupportPanel.Visible = False
            AboutPanel.Visible = False
            StatusPanel.Visible = True
            FooterPanel.Height = 70
            CopyrightPanel.Visible = True
            lblHome.Visible = False
            btnGoBack.Visible = False
            lblManualUpdate.Visible = False
            lblNavTitle.Visible = False
            lblNavTitle.Text = ""
            lblHome.Visible = True
            lblHome.Text = "Connect To Database..."
        Else
            NavPanel.Visible = True
            SettingsPanel.Visible = False
            ConnectPanel.Visible = False
            UpdatePanel.Visible = False
            ConnectivityPanel.Visible = False
            SupportPanel.Visible = False
            AboutPanel.Visible = False
            StatusPanel.Visible = True
            FooterPanel.Height = 70
            CopyrightPanel.Visible = True
            btnGoBack.Visible = False
            lblHome.Visible = True
            lblNavTitle.Visible = False
            lblNavTitle.Text = ""
            lblManualUpdate.Visible = False
            lblSettings.Text = "Settings" 'Change View Logs in the nav bar back to Settings
            'Hide Setting button to loading when clicking on View Log
            If CustomButtonPanel.Controls.Find("btnUpdateSetting", True).Length > 0 Then
                CustomButtonPanel.Controls.Find("btnUpdateSetting", True)(0).Visible = False
            End If

        End If

    End Sub

    Public Sub GetDatabaseSettings()
        ' Runs only when a connection string is set. The UNION query returns Name/Value rows:
        ' AppName and BaseURL from two fixed rows of tbl_ApplicationSettings, and CurrentVersion
        ' from one row of tbl_CurrentVersion. Each Name fills one pair of labels.
        If gstrConnectionString <> "" Then
            Dim strQuery As String = String.Empty
            Dim cnnGetVersion As New SqlConnection(gstrConnectionString)
            Dim cmdGetVersion As SqlCommand = cnnGetVersion.CreateCommand
            strQuery = "SELECT 'AppName' As Name, Value1 As Value FROM tbl_ApplicationSettings WHERE ID = 2 " &
                                " UNION SELECT 'BaseURL' As Name, Value1 As Value FROM tbl_ApplicationSettings WHERE ID = 199 " &
                                " UNION  SELECT TOP 1 'CurrentVersion' As Name, CurrentVersion As Value FROM tbl_CurrentVersion "

            cmdGetVersion.CommandText = strQuery
            Dim drVersion As SqlDataReader = Nothing
            Try
            cnnGetVersion.Open()
            drVersion = cmdGetVersion.ExecuteReader()

            Do While drVersion.Read()
                Dim strName As String = CStr(drVersion("Name"))
                Select Case strName
                    Case "AppName"
                        LabelAppTitle.Visible = True
                        lblAppName.Visible = True
                        lblAppName.Text = CStr(drVersion("Value"))

                    Case "BaseURL"
                        ' A NULL or empty BaseURL hides both URL labels and clears the text.
                        If IsDBNull(drVersion("Value")) = False Then
                            If String.IsNullOrEmpty(drVersion("Value")) Then
                                LabelUrl.Visible = False
                                lblBaseURL.Visible = False
                                lblBaseURL.Text = ""
                            Else
                                LabelUrl.Visible = True
                                lblBaseURL.Visible = True
                                lblBaseURL.Text = CStr(drVersion("Value"))
                            End If
                        Else
                            LabelUrl.Visible = False
                            lblBaseURL.Visible = False
                            lblBaseURL.Text = ""
                        End If
                    Case "CurrentVersion"
                        LabelVersion.Visible = True
                        lblCurrentVersion.Visible = True
                        lblCurrentVersion.Text = CStr(drVersion("Value"))

                End Select
            Loop
            Finally
            ' The Finally block closes the reader, command and connection whether reading succeeds
            ' or throws; an exception still reaches the caller.
            If drVersion IsNot Nothing Then drVersion.Close()
            drVersion = Nothing

            cmdGetVersion.Dispose()
            cmdGetVersion = Nothing
            cnnGetVersion.Close()
            cnnGetVersion.Dispose()
            cnnGetVersion = Nothing
            End Try

            'code to check wheter database version is compatible with soldeRa
            Dim varCurrentVersion() As String = Split(lblCurrentVersion.Text, ".")

            ' The check uses the version text just put into lblCurrentVersion. When the program's
            ' Version has major part 2, database versions 6.1.0 through 6.1.6 are rejected:
            ' "6.1.5" splits into 6, 1 and 5 and clears blnIsCompatible, while "6.1.7" or "6.2.0"
            ' pass. btnGotoUpdate_Click reads the flag before opening the update view.
            If (CInt(Split(Version, ".")(0)) = 2 AndAlso varCurrentVersion(0) = 6 And varCurrentVersion(1) = 1 And varCurrentVersion(2) < 7) Then
                MessageBox.Show("This version of soldeRa is not compatible with the current version of versaSRS database. " & vbCrLf & vbCrLf & _
                                "Please use the previous version from your backup.", "soldeRa - Compatibility Issue", MessageBoxButtons.OK)
                blnIsCompatible = False

            End If
        End If

    End Sub

End Class
