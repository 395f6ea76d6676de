Option Strict On
Option Explicit On
Option Infer Off

Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Security.AccessControl

Imports AlreRen.belroLor.Library.Logging

Imports Ionic.Zip

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Declarations "

#End Region

#Region " Apply Updates "

    ' **************************** EVENT raised after CLICK & COMPLETION of threaded INSTALL *****************************
    ' **********************************************************************************************************
    ' /// Threaded Apply Update Sub calls subs sequentially
    Public Sub ApplyUpdate()
        'Main sub for installing update patches, files and SQL Change Scripts. 
        '-Check the ConfigFiles entries and determine if the entry is update file or do SQL change script update
        '-Check web.config of website directory and updates it according to ConfigFiles xml file, backup before update
        '-Updating process will occur before Updating files  

        FullFileNames = New System.Collections.Specialized.StringCollection
        FileNames = New System.Collections.Specialized.StringCollection
        FullFileNamesDeleted = New System.Collections.Specialized.StringCollection
        FileNamesDeleted = New System.Collections.Specialized.StringCollection
        SQLScripts = New System.Collections.Specialized.StringCollection

        ' Application Directory - where are the applications
        patch.ApplicationDirectory = txtApplicationDirectory.Text.Trim

        ' force this form to the front of the z-order   
        txtStatus.BringToFront()
        '  ==============================================================

        If Not blnManualUpdate Then
            'Check if there is newer version available for the application.
            If patch.NewerVersion <> "" Then
                If String.Compare(patch.NewerVersion, "-1") = 0 Then
                    'The DB version is higher than the Web Service version which is current.
                    'This shuld only occur during Installation or when manually changes has been made to the patch table.
                    intApplyMode = 3 'patch.NoUpdate
                    blnApplyAll = False
                    RaiseEvent eventThreadComplete()

                    Exit Sub
                End If

                ZipFileName = patch.ApplicationName & "_" & patch.NewerVersion & ".zip"
                XmlFileName = patch.ApplicationName & "_" & patch.NewerVersion & ".xml"
            End If

            PreparePatchDirectory()
            PrepareBackupDirectory()
        End If

        Dim applyOK As Boolean = False
        If webService Is Nothing Then

            File.Copy(SelectableUpdateZipFile, patch.UpdateTempDirectory & "\" & ZipFileName, True)
            applyOK = True
            intApplyMode = 4
        Else
            'Download the patch file
            If DownLoadPatchFile() Then
                applyOK = True
            End If
        End If

        If applyOK Then
            WriteToLogFile(logFile, "Update Filename: " & ZipFileName)

            If Not blnManualUpdate Then
                'Extract zip file in Temp directory
                ExtractFiles()
            End If

            'Read the XML data and loads it in according datatables
            If intApplyMode = -1 OrElse Not ReadPatchXMLData(1) Then
                intApplyMode = -1 'patch.NoUpdate
                blnCheckAgain = False
            End If

            If intApplyMode <> -1 Then

                ' Back up the Application Files/Directories and Databases in the patch list
                txtStatus.Text = txtStatus.Text & Environment.NewLine
                txtStatus.Text = txtStatus.Text & "Backing up files  ..." & Environment.NewLine

                'Scroll text box to the last line 
                txtStatus.SelectionStart = txtStatus.TextLength
                txtStatus.ScrollToCaret()

                WriteToLogFile(logFile, "Backing up files.")

                'Back up of files
                If Not BackupFiles() Then
                    intApplyMode = -1 'patch.NoUpdate
                    blnCheckAgain = False
                    txtStatus.Text = txtStatus.Text & Environment.NewLine
                    txtStatus.Text = txtStatus.Text & "Updates was not completed successfully!" & Environment.NewLine & Environment.NewLine

                    'Scroll text box to the last line 
                    txtStatus.SelectionStart = txtStatus.TextLength
                    txtStatus.ScrollToCaret()

                ElseIf Not UpdateFiles() OrElse Not DeleteFiles() OrElse Not UpdateConfigFiles() Then

                    intApplyMode = -1 'patch.NoUpdate
                    blnCheckAgain = False
                    RollBackFiles()
                    txtStatus.Text = txtStatus.Text & Environment.NewLine
                    txtStatus.Text = txtStatus.Text & "Restoring completed." & Environment.NewLine

                    'Scroll text box to the last line 
                    txtStatus.SelectionStart = txtStatus.TextLength
                    txtStatus.ScrollToCaret()

                    WriteToLogFile(logFile, "Restoring completed.")

                    txtStatus.Text = txtStatus.Text & Environment.NewLine
                    txtStatus.Text = txtStatus.Text & "Updates was not completed successfully!" & Environment.NewLine & Environment.NewLine

                    'Scroll text box to the last line 
                    txtStatus.SelectionStart = txtStatus.TextLength
                    txtStatus.ScrollToCaret()
                Else
                    'Update SQL scripts
                    txtStatus.Text = txtStatus.Text & Environment.NewLine
                    txtStatus.Text = txtStatus.Text & "Updating SQL scripts  ..." & Environment.NewLine

                    'Scroll text box to the last line 
                    txtStatus.SelectionStart = txtStatus.TextLength
                    txtStatus.ScrollToCaret()

                    WriteToLogFile(logFile, "Updating SQL scripts.")

                    If Not UpdateSQLScripts() Then
                        intApplyMode = -1 'patch.NoUpdate
                        blnCheckAgain = False
                        RollBackFiles()
                        txtStatus.Text = txtStatus.Text & Environment.NewLine
                        txtStatus.Text = txtStatus.Text & "Restoring completed." & Environment.NewLine

                        'Scroll text box to the last line 
                        txtStatus.SelectionStart = txtStatus.TextLength
                        txtStatus.ScrollToCaret()

                        WriteToLogFile(logFile, "Restoring completed.")

                        txtStatus.Text = txtStatus.Text & Environment.NewLine
                        txtStatus.Text = txtStatus.Text & "Updates was not completed successfully!" & Environment.NewLine & Environment.NewLine

                        'Scroll text box to the last line 
                        txtStatus.SelectionStart = txtStatus.TextLength
                        txtStatus.ScrollToCaret()

                    ElseIf Not SetupNewApplication() Then
                        intApplyMode = -1 'patch.NoUpdate
                        blnCheckAgain = False
                        RollBackFiles()
                        txtStatus.Text = txtStatus.Text & Environment.NewLine
                        txtStatus.Text = txtStatus.Text & "Restoring completed." & Environment.NewLine

                        'Scroll text box to the last line 
                        txtStatus.SelectionStart = txtStatus.TextLength
                        txtStatus.ScrollToCaret()

                        WriteToLogFile(logFile, "Restoring completed.")

                        txtStatus.Text = txtStatus.Text & Environment.NewLine
                        txtStatus.Text = txtStatus.Text & "Updates was not completed successfully!" & Environment.NewLine & Environment.NewLine

                        'Scroll text box to the last line 
                        txtStatus.SelectionStart = txtStatus.TextLength
                        txtStatus.ScrollToCaret()
                    ElseIf Not UpdateCurrentVersion() Then
                        blnCheckAgain = False
                        intApplyMode = -1 'patch.NoUpdate
                        txtStatus.Text = txtStatus.Text & Environment.NewLine
                        txtStatus.Text = txtStatus.Text & "Updates was not completed successfully!" & Environment.NewLine & Environment.NewLine

                        'Scroll text box to the last line 
                        txtStatus.SelectionStart = txtStatus.TextLength
                        txtStatus.ScrollToCaret()

                    Else
                        'Update successful 
                        If intApplyMode = 4 Then
                            'If the update is done manually from a file on the local machine, then the local file settings needs to reset,
                            'to prevent it from being re-installed.
                            intApplyMode = 5 'Downgrade version
                            blnCheckAgain = False
                            blnManualUpdate = False
                            SelectableUpdateZipFile = ""
                            strWarningMessage = ""
                        End If
                        txtStatus.Text = txtStatus.Text & Environment.NewLine
                        txtStatus.Text = txtStatus.Text & "Updates was completed successfully." & Environment.NewLine & Environment.NewLine & _
                            "The original files are backed up at " & patch.BackupDirectory & "." & Environment.NewLine

                        'Scroll text box to the last line 
                        txtStatus.SelectionStart = txtStatus.TextLength
                        txtStatus.ScrollToCaret()

                        WriteToLogFile(logFile, "Updates was completed successfully." & Environment.NewLine & "The original files are backed up at " & _
                                        patch.BackupDirectory & ".")

                        UpdateVersionHistory("", 1)

                    End If

                End If
            End If
            WriteToLogFile(logFile, "========================= AlreRen soldeRa Log File End ===========================")
            WriteToLogFile(logFile, "")
            WriteToLogFile(logFile, "")
            WriteToLogFile(logFile, "")
        Else
            intApplyMode = 0 'patch.Download Error
        End If

        blnManualUpdate = False

        If blnCheckAgain Then
            If intApplyMode = 2 Then
                'mode 2 = get next update      
                intApplyMode = 1 'mode 1 = install updates

                btnCheckUpdate.Enabled = False

                'select 1st location checkbox
                For i As Integer = 0 To gvUpdateList.Rows.Count - 1
                    If CStr(gvUpdateList.Rows(i).Cells(0).Value).ToLower = "true" And (CStr(gvUpdateList.Rows(i).Cells(1).Value).ToLower = "false") And CStr(gvUpdateList.Rows(i).Cells(4).Value) = patch.NewerVersion Then
                        gvUpdateList.Rows(i).Cells(1).Value = "True"
                        gvUpdateList.Rows(i).DefaultCellStyle.SelectionBackColor = Color.FromArgb(CType(95, Byte), CType(186, Byte), CType(125, Byte))
                        gvUpdateList.Rows(i).DefaultCellStyle.SelectionForeColor = Color.White
                        gvUpdateList.Rows(i).DefaultCellStyle.BackColor = Color.FromArgb(CType(95, Byte), CType(186, Byte), CType(125, Byte))
                        gvUpdateList.Rows(i).DefaultCellStyle.ForeColor = Color.White
                        Exit For
                    End If
                Next
                gvUpdateList.Refresh()

                CheckForUpdates()
            Else
                RaiseEvent eventThreadComplete()
            End If
        Else
            blnApplyAll = False
            RaiseEvent eventThreadComplete()
        End If

    End Sub

#End Region

    'Calling sub to get connection string for SQL transfer
    Private Sub GetConnectionString()
        patch.ConnectionString = gstrConnectionString
    End Sub

#Region " Temp and Backup Section "

    'Prepare paths to store temp and backup files.   
    Private Sub PreparePatchDirectory()
        WriteToLogFile(logFile, "Preparing Temporary Update Directory... ")
        Try
            ' Temp Directory for Files to be updated before apply to Application directory
            ' Default is Startup Path of App + "\Temp"
            patch.UpdateTempDirectory = ConfigurationManager.AppSettings("UpdateTempDirectory")
            If patch.UpdateTempDirectory = "" Then
                patch.UpdateTempDirectory = Application.StartupPath & "\Temp"
            End If

            Dim tempDirInfo As DirectoryInfo = New DirectoryInfo(patch.UpdateTempDirectory)
            If tempDirInfo.Exists Then
                ' Clear attributes so we can delete hidden attributes (eg source control files )
                ClearAttributes(patch.UpdateTempDirectory)

                Try
                    tempDirInfo.Delete(True)
                Catch
                End Try

            End If
            tempDirInfo.Create()

            WriteToLogFile(logFile, "Temporary Update Directory: " & patch.UpdateTempDirectory)
            ' Add Access Rules
            Dim tempDirAccessInfo As DirectorySecurity = tempDirInfo.GetAccessControl()
            tempDirAccessInfo.AddAccessRule(New FileSystemAccessRule(Environment.UserDomainName & "\" & Environment.UserName, FileSystemRights.ReadData, AccessControlType.Allow))
            tempDirAccessInfo.AddAccessRule(New FileSystemAccessRule(Environment.UserDomainName & "\" & Environment.UserName, FileSystemRights.WriteData, AccessControlType.Allow))
            tempDirInfo.SetAccessControl(tempDirAccessInfo)

            tempDirInfo = Nothing
            tempDirAccessInfo = Nothing
        Catch exp As Exception
            UpdateVersionHistory("Error Preparing Temp Directory." & exp.Message, 0)
            txtStatus.Text = txtStatus.Text & "Error Preparing Temp Update Directory. Please see log file for more information." & Environment.NewLine
            'Scroll text box to the last line 
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Error Preparing Temp Update Directory. " & exp.Message)
            Me.Refresh()
        End Try
    End Sub

    'Prepare paths to store Backup files.   
    Private Sub PrepareBackupDirectory()
        WriteToLogFile(logFile, "Preparing Backup Directory... ")
        Try
            patch.BackupDirectory = ConfigurationManager.AppSettings("BackupDirectory")
            If patch.BackupDirectory = "" Then
                patch.BackupDirectory = Application.StartupPath & "\Backup"
            End If

            ' Prepare Backup Folder
            Dim strCurrentVersion As String = String.Empty
            strCurrentVersion = patch.ApplicationName & "_" & Replace(patch.CurrentVersion, ".", "_")
            patch.BackupDirectory = patch.BackupDirectory & "\" & strCurrentVersion
            If Directory.Exists(patch.BackupDirectory) Then
                ClearAttributes(patch.BackupDirectory)
            Else
                Directory.CreateDirectory(patch.BackupDirectory)
            End If
            WriteToLogFile(logFile, "Backup Directory: " & patch.BackupDirectory)

            Dim dirInfo As DirectoryInfo = New DirectoryInfo(patch.BackupDirectory)
            '      Set access rules
            Dim dirAccessInfo As DirectorySecurity = dirInfo.GetAccessControl()
            dirAccessInfo.AddAccessRule(New FileSystemAccessRule(Environment.UserDomainName & "\" & Environment.UserName, FileSystemRights.ReadData, AccessControlType.Allow))
            dirAccessInfo.AddAccessRule(New FileSystemAccessRule(Environment.UserDomainName & "\" & Environment.UserName, FileSystemRights.WriteData, AccessControlType.Allow))
            dirInfo.SetAccessControl(dirAccessInfo)

            dirAccessInfo = Nothing
        Catch exp As Exception
            UpdateVersionHistory("Error Preparing Backup Directory." & exp.Message, 0)
            txtStatus.Text = txtStatus.Text & "Error Preparing Backup Directory. Please see log file for more information." & Environment.NewLine
            'Scroll text box to the last line 
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Error Preparing Backup Directory. " & exp.Message)
            Me.Refresh()
        End Try
    End Sub

    'Creating logging directory
    Private Sub PrepareLogDirectory()
        WriteToLogFile(logFile, "Preparing Log Directory... ")
        Try
            If String.IsNullOrEmpty(logFile) Then
                ' Store logfiles in Log Directory
                LogDirectory = ConfigurationManager.AppSettings("LogDirectory")
                If LogDirectory = "" Then
                    LogDirectory = Application.StartupPath & "\Logs"
                End If

                If Not Directory.Exists(LogDirectory) Then
                    Directory.CreateDirectory(LogDirectory)
                End If
                Dim logDirInfo As DirectoryInfo = New DirectoryInfo(LogDirectory)
                Dim logDirAccessInfo As DirectorySecurity = logDirInfo.GetAccessControl()
                logDirAccessInfo.AddAccessRule(New FileSystemAccessRule("Everyone", FileSystemRights.FullControl, AccessControlType.Allow))
                logDirInfo.SetAccessControl(logDirAccessInfo)
                logDirAccessInfo = Nothing

                Dim logfilename As String
                logfilename = Date.Now.ToShortDateString
                logfilename = logfilename.Replace("/", "_")
                logFile = LogDirectory & "\" & logfilename & "_" & Guid.NewGuid.ToString() & ".log"

                Call CreateLogFile(logFile)
                WriteToLogFile(logFile, "====================== AlreRen soldeRa Log File ====================")
                WriteToLogFile(logFile, "soldeRa Version: " & Me.ProductVersion & vbNewLine)
                WriteToLogFile(logFile, "Date Performed: " & Format(Now, "yyyy-MM-dd HH:mm:ss"))
                WriteToLogFile(logFile, "Performed by: " & Environment.UserName)
                WriteToLogFile(logFile, "========================= Installation start ===========================")
                WriteToLogFile(logFile, "Log Directory: " & LogDirectory)
            End If
        Catch ex As Exception
            UpdateVersionHistory("Error Preparing Log Directory." & ex.Message, 0)
            txtStatus.Text = txtStatus.Text & "Error Preparing Log Directory. Please see log file for more information." & Environment.NewLine
            'Scroll text box to the last line 
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Error Preparing Log Directory. " & ex.Message)
            Me.Refresh()
        End Try
    End Sub

#End Region

#Region " Download and Extract "

    ' Download Patch File
    Private Function DownLoadPatchFile() As Boolean
        ' - Check for the patch file. If it is not there, attempt to download it. If not there can not continue.
        ' Patch filenames come from the service

        'Getting the application Update directory site
        Dim DownLoadSite As String = ConfigurationManager.AppSettings("UpdateDownloadSite") & patch.ApplicationName & "/"
        'Getting filesize in MB to be downloaded.
        Dim MaxSize As Integer = CType(ConfigurationManager.AppSettings("MaxFileSizeInMegaBytes"), Integer)
        'Getting Source and Destination location path for the applicatoin patch update.
        Dim source As String = DownLoadSite + ZipFileName
        Dim Destination As String = patch.UpdateTempDirectory & "\" & ZipFileName
        Dim downloadOK As Boolean = True

        'Attempt to download the file
        Dim httpReq As System.Net.HttpWebRequest
        Dim httpResp As System.Net.HttpWebResponse = Nothing

        Try
            ' Show text in main form to indicate progress
            txtStatus.Text = txtStatus.Text & "Preparing to downloading update file '" & ZipFileName & "'" & Environment.NewLine
            'Scroll text box to the last line 
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Preparing to downloading update file '" & ZipFileName & "' from " & DownLoadSite)

            'Connects to Update Directory provides source file is Aarchive ZIP file.
            'Getting URL to access web application using Source variable which specifies path with Archive ZIP file
            'to be downloaded.
            httpReq = CType(HttpWebRequest.Create(source), System.Net.HttpWebRequest)

            'Use the Proxy server if present.
            If ProxyPresent Then
                httpReq.Proxy = MyProxy
            End If

            'Fetching the zip file to be downloaded from the web server.
            httpResp = CType(httpReq.GetResponse(), System.Net.HttpWebResponse)
        Catch exp As Exception
            downloadOK = False
            MessageBox.Show("Error downloading: " & exp.Message)
            UpdateVersionHistory("Error downloading update file." & exp.Message, 0)
            txtStatus.Text = txtStatus.Text & "Error downloading update file." & Environment.NewLine
            'Scroll text box to the last line 
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Error downloading: " & exp.Message)
        End Try

        If downloadOK Then
            ' Show text in main form to indicate progress
            txtStatus.Text = txtStatus.Text & "Downloading update file '" & ZipFileName & "'" & Environment.NewLine
            'Scroll text box to the last line 
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Downloading update file '" & ZipFileName & "'")

            Dim st As Stream = Nothing
            Dim stream As FileStream = Nothing
            Try
                'Reading file that was downloaded using Net.WebRequest.Response function.
                st = httpResp.GetResponseStream()
                'Sets the size required for the file that is downloaded
                'Size given is derived by converting to MB by multiplying 1024^2 bytes
                'or 1024*1024.
                Dim responseByte() As Byte = New Byte(MaxSize * 1024 * 1024) {}
                Dim bytesLeft As Integer = responseByte.Length

                Dim bytesReceived As Integer = 0
                'Set a block to read the stream until all bytes are given.
                Do While bytesLeft > 0
                    Dim n As Integer = st.Read(responseByte, bytesReceived, bytesLeft)
                    If n = 0 Then Exit Do
                    bytesReceived += n
                    bytesLeft -= n
                Loop

                If bytesLeft = 0 AndAlso st.Read(New Byte(0) {}, 0, 1) > 0 Then
                    'The file is larger than the configured maximum size.
                    downloadOK = False
                    txtStatus.Text = txtStatus.Text & "Error downloading update file. The file exceeds the maximum size." & Environment.NewLine
                    WriteToLogFile(logFile, "Error downloading: the file exceeds the maximum size.")
                Else
                    'Defines a stream that stores the downloaded file into
                    'the temp folder of the client.
                    stream = New FileStream(Destination, FileMode.Create, FileAccess.Write)
                    stream.Write(responseByte, 0, bytesReceived)
                End If
            Finally
                'Closing connection to the web to read the file to be downloaded.
                httpResp.Close()
                'Closes the response stream.
                If st IsNot Nothing Then
                    st.Dispose()
                    st.Close()
                End If
                'Closes the stream on the local machine.
                If stream IsNot Nothing Then
                    stream.Dispose()
                    stream.Close()
                End If
            End Try
        End If
        Return downloadOK
    End Function

    'Extracting update files from Archive file and stores in temp directory.
    Private Sub ExtractFiles()
        Try
            ' Show text in main form to indicate progress
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            txtStatus.Text = txtStatus.Text & "Extracting files ..." & Environment.NewLine
            'Scroll text box to the last line 
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Extracting files.")
            'Using the instance of the ZIP file passed to the Update Temp Directory
            Dim zipper As ZipFile = New ZipFile(patch.UpdateTempDirectory & "\" & ZipFileName)
            'Extracting all file contents of source ZIP file and passing to update temp 
            'directory overwriting any current files.
            Try
                zipper.ExtractAll(patch.UpdateTempDirectory, ExtractExistingFileAction.OverwriteSilently)
            Finally
                ' Close the file. Very important as the file is locked.
                zipper.Dispose()
            End Try
        Catch ex As Exception
            txtStatus.Text = txtStatus.Text & "Error Extracting files ... " & ex.Message & Environment.NewLine
            'Scroll text box to the last line 
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Error Extracting files ... " & ex.Message)
            intApplyMode = -1 'patch.NoUpdate
            blnCheckAgain = False
        End Try
    End Sub

#End Region

End Class
