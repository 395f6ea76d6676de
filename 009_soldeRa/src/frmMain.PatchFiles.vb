Imports System.IO
Imports System.Xml
Imports Ionic.Zip
Imports System.Management
Imports Microsoft.SqlServer

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Function ReadPatchXMLData(Optional ByVal ReadMode As Integer = 1) As Boolean
        If ReadMode = 2 And webService Is Nothing Then
            File.Copy(SelectableUpdateZipFile, patch.UpdateTempDirectory & "\" & ZipFileName, True)
            ExtractFiles()

            txtStatus.Text() += Environment.NewLine()
            txtStatus.Text() += "Checking for release notes..." & Environment.NewLine()
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Checking for release notes...")
        Else
            txtStatus.Text() += Environment.NewLine()
            txtStatus.Text() += "Reading update information" & Environment.NewLine()
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Reading update information")
        End If
        Dim FileName As String
        Dim Filesdeleted, ScriptFile As XmlNodeList
        Dim WebConfigSetting As XmlNodeList

        Dim LastBackSlash = ""
        Dim XmlDoc As New XmlDocument

        XmlDoc.Load(patch.UpdateTempDirectory & patch.UpdateGenDirectory & "\" & XmlFileName)

        Dim updateInformation As XmlElement = XmlDoc.GetElementsByTagName("UpdateInformation").Item(0)

        Dim eleXmlNode As XmlNode = Nothing

        'Verify if update file can be applied for CurrentVersion
        'Obtain newer version from XML file.
        'Obtain release notes from XML.
        Dim strPreviousVersion As String = String.Empty
        For Each eleXmlNode In updateInformation
            If String.Compare(eleXmlNode.Name, "PreviousVersion", True) = 0 Then
                strPreviousVersion = eleXmlNode.InnerText
                If Not VersionListContains(strPreviousVersion, patch.CurrentVersion) Then
                    UpdateVersionHistory("Error! The selected update file cannot be used for the existing version", Nothing)
                    txtStatus.Text() += "Error! The selected update file cannot be used for the existing version." & vbCrLf
                    Return False
                End If
            End If
            If String.Compare(eleXmlNode.Name, "UpdateVersion", True) = 0 Then
                patch.NewerVersion = eleXmlNode.InnerText
            End If
            If String.Compare(eleXmlNode.Name, "ReleaseNotes", True) = 0 Then
                patch.ReleaseNotes = eleXmlNode.InnerText
            End If
            If String.Compare(eleXmlNode.Name, "Warning", True) = 0 Then
                strWarningMessage = eleXmlNode.InnerText
            End If
        Next
        eleXmlNode = Nothing
        updateInformation = Nothing

        If strPreviousVersion = "" Then
            WriteToLogFile(logFile, "Cannot determine previous version from XML.")

        End If
        'intApplyMode will be 1 for execute files/scripts and 2 to read xml settings
        'If read settings, new version, list of files, and sql scripts need not be read.
        If ReadMode = 1 Then
            WriteToLogFile(logFile, "Reading list of update files.")
            Dim FileNodes As XmlNodeList = XmlDoc.GetElementsByTagName("File")
            For i = 0 To FileNodes.Count - 1
                FileName = FileNodes(i).InnerText()
                FullFileNames.Add(FileName)
                LastBackSlash = FileName.LastIndexOf("\")
                If LastBackSlash <> -1 Then
                    FileNames.Add(FileName.Substring(LastBackSlash + 1, FileName.Length - LastBackSlash - 1))
                Else
                    FileNames.Add(FileName)
                End If
            Next

            WriteToLogFile(logFile, "Reading list of files to be deleted.")
            Filesdeleted = XmlDoc.GetElementsByTagName("FileDeleted")
            For i = 0 To Filesdeleted.Count - 1
                Try
                    FileName = Filesdeleted(i).InnerText()
                    FullFileNamesDeleted.Add(FileName)
                    LastBackSlash = FileName.LastIndexOf("\")
                    If LastBackSlash <> -1 Then
                        FileNamesDeleted.Add(FileName.Substring(LastBackSlash + 1, FileName.Length - LastBackSlash - 1))
                    Else
                        FileNamesDeleted.Add(FileName)
                    End If
                Catch ex As Exception
                    UpdateVersionHistory("Error adding files to be deleted. " & ex.Message, 0)
                    WriteToLogFile(logFile, "Error adding files to be deleted. " & ex.Message)
                    Return False
                End Try
            Next
            Filesdeleted = Nothing

            WriteToLogFile(logFile, "Reading list of SQL scripts to be executed.")
            ScriptFile = XmlDoc.GetElementsByTagName("Script")

            Dim blnInTransaction As Boolean = False
            For i = 0 To ScriptFile.Count - 1
                blnInTransaction = True
                Try
                    Dim objXmlElement As Xml.XmlElement = CType(ScriptFile(i), Xml.XmlElement)
                    If objXmlElement.HasAttribute("intransaction") Then
                        blnInTransaction = objXmlElement.GetAttribute("intransaction")
                    End If
                    SQLScripts.Add(objXmlElement.InnerText() & "," & blnInTransaction.ToString)
                Catch ex As Exception
                    UpdateVersionHistory("Error adding SQL scripts to collection. " & ex.Message, 0)
                    WriteToLogFile(logFile, "Error adding SQL scripts to collection. " & ex.Message)
                    Return False
                End Try
            Next
            ScriptFile = Nothing

            WriteToLogFile(logFile, "Reading list of virtual directories to be setup in IIS.")
            Dim newApps As XmlNodeList = XmlDoc.GetElementsByTagName("NewApp")
            For i = 0 To newApps.Count - 1
                Try
                    Dim obj As New VirtualDirSetting
                    Dim strTemp As String = newApps(i).InnerText()
                    Dim strValue(6) As String

                    strValue = strTemp.Split(":"c)
                    obj.FileName = strValue(0)
                    obj.FrameworkVersion = strValue(1)
                    obj.Enable32Bit = strValue(2)
                    obj.PipelineMode = strValue(3)
                    obj.AppIdentity = strValue(4)
                    obj.RecycleTime = strValue(5)
                    obj.ApplicationPoolName = strValue(6)


                    VirtualDirectoryAdded.Add(obj)
                Catch ex As Exception
                    UpdateVersionHistory("Error adding virtual directory properties to 'VirtualDirectoryAdded' collection. " & ex.Message, 0)
                    WriteToLogFile(logFile, "Error adding virtual directory properties to 'VirtualDirectoryAdded' collection. " & ex.Message)
                    Return False
                End Try
            Next
            newApps = Nothing

            WriteToLogFile(logFile, "Reading list of configuration properties to add.")
            Dim AppSettingKey As XmlNodeList = XmlDoc.GetElementsByTagName("AddedKey")
            For i = 0 To AppSettingKey.Count - 1
                Try
                    Dim objAppSetting As New AppSetting
                    Dim strTemp As String = AppSettingKey(i).InnerText()
                    Dim strValue(4) As String

                    strValue = strTemp.Split(":"c)
                    objAppSetting.FileName = strValue(0)
                    objAppSetting.Key = strValue(1)
                    objAppSetting.Value = strValue(2)

                    'Check if the strValue(3) and key value contains actual values,
                    'if yes, then add them to the object
                    Try
                        If strValue(3) <> "" Then
                            objAppSetting.Key = objAppSetting.Key & ":" & strValue(2)
                            objAppSetting.Value = strValue(3)
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        If strValue(4) <> "" Then
                            objAppSetting.Key = objAppSetting.Key & ":" & strValue(3)
                            objAppSetting.Value = strValue(4)
                        End If
                    Catch ex As Exception
                    End Try

                    AppSettingsAdded.Add(objAppSetting)
                Catch ex As Exception
                    UpdateVersionHistory("Error adding configuration properties to 'Add' collection. " & ex.Message, 0)
                    WriteToLogFile(logFile, "Error adding configuration properties to 'Add' collection. " & ex.Message)
                    Return False
                End Try
            Next
            AppSettingKey = Nothing


            WriteToLogFile(logFile, "Reading list of configuration properties to update.")
            Dim AppSettingModKey As XmlNodeList = XmlDoc.GetElementsByTagName("ModifiedKey")
            For i = 0 To AppSettingModKey.Count - 1
                Try
                    Dim objAppSetting As New AppSetting
                    Dim strTemp As String = AppSettingModKey(i).InnerText()
                    Dim strValue(4) As String

                    strValue = strTemp.Split(":"c)
                    objAppSetting.FileName = strValue(0)
                    objAppSetting.Key = strValue(1)
                    objAppSetting.Value = strValue(2)

                    'Check if the strValue(3) and key value contains actual values,
                    'if yes, then add them to the object
                    Try
                        If strValue(3) <> "" Then
                            objAppSetting.Key = objAppSetting.Key & ":" & strValue(2)
                            objAppSetting.Value = strValue(3)
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        If strValue(4) <> "" Then
                            objAppSetting.Key = objAppSetting.Key & ":" & strValue(3)
                            objAppSetting.Value = strValue(4)
                        End If
                    Catch ex As Exception
                    End Try

                    AppSettingsModified.Add(objAppSetting)
                Catch ex As Exception
                    UpdateVersionHistory("Error adding configuration properties to 'Modify' collection. " & ex.Message, 0)
                    WriteToLogFile(logFile, "Error adding configuration properties to 'Modify' collection. " & ex.Message)
                    Return False
                End Try
            Next
            AppSettingModKey = Nothing

            WriteToLogFile(logFile, "Reading list of configuration properties to delete.")
            Dim AppSettingDelKey As XmlNodeList = XmlDoc.GetElementsByTagName("DeletedKey")
            For i = 0 To AppSettingDelKey.Count - 1
                Try
                    Dim objAppSetting As New AppSetting
                    Dim strTemp As String = AppSettingDelKey(i).InnerText()
                    Dim strValue(4) As String

                    strValue = strTemp.Split(":"c)
                    objAppSetting.FileName = strValue(0)
                    objAppSetting.Key = strValue(1)
                    objAppSetting.Value = strValue(2)

                    'Check if the strValue(3) and key value contains actual values,
                    'if yes, then add them to the object
                    Try
                        If strValue(3) <> "" Then
                            objAppSetting.Key = objAppSetting.Key & ":" & strValue(2)
                            objAppSetting.Value = strValue(3)
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        If strValue(4) <> "" Then
                            objAppSetting.Key = objAppSetting.Key & ":" & strValue(3)
                            objAppSetting.Value = strValue(4)
                        End If
                    Catch ex As Exception
                    End Try

                    AppSettingsDeleted.Add(objAppSetting)
                Catch ex As Exception
                    UpdateVersionHistory("Error adding configuration properties to 'Delete' collection. " & ex.Message, 0)
                    WriteToLogFile(logFile, "Error adding configuration properties to 'Delete' collection. " & ex.Message)
                    Return False
                End Try
            Next
            AppSettingDelKey = Nothing

        End If


        WriteToLogFile(logFile, "Reading list of web configuration properties to add.")
        WebConfigSetting = XmlDoc.GetElementsByTagName("AddedProperty")
        For i = 0 To WebConfigSetting.Count - 1
            Try
                Dim objWebConfigSetting As New WebConfigSetting
                Dim strTemp As String = WebConfigSetting(i).InnerText()
                Dim strValue(4) As String

                strValue = strTemp.Split(New Char() {":"c}, 4)
                objWebConfigSetting.FileName = strValue(0)
                objWebConfigSetting.PropertySection = strValue(1)
                objWebConfigSetting.PropertyName = strValue(2)
                objWebConfigSetting.PropertyValue = strValue(3)

                WebConfigSettingsAdded.Add(objWebConfigSetting)
            Catch ex As Exception
                UpdateVersionHistory("Error adding web configuration properties to 'Add' collection. " & ex.Message, 0)
                WriteToLogFile(logFile, "Error adding web configuration properties to 'Add' collection. " & ex.Message)
                Return False
            End Try
        Next
        WebConfigSetting = Nothing

        WriteToLogFile(logFile, "Reading list of web configuration properties to deleted.")
        WebConfigSetting = XmlDoc.GetElementsByTagName("DeletedProperty")
        For i = 0 To WebConfigSetting.Count - 1
            Try
                Dim objWebConfigSetting As New WebConfigSetting
                Dim strTemp As String = WebConfigSetting(i).InnerText()
                Dim strValue(4) As String

                strValue = strTemp.Split(":"c)
                objWebConfigSetting.FileName = strValue(0)
                objWebConfigSetting.PropertySection = strValue(1)
                objWebConfigSetting.PropertyName = strValue(2)
                objWebConfigSetting.PropertyValue = strValue(3)

                WebConfigSettingsDeleted.Add(objWebConfigSetting)
            Catch ex As Exception
                UpdateVersionHistory("Error deleting web configuration properties to 'Deleted' collection. " & ex.Message, 0)
                WriteToLogFile(logFile, "Error deleting web configuration properties to 'Deleted' collection. " & ex.Message)
                Return False
            End Try
        Next
        WebConfigSetting = Nothing


        Return True
    End Function

    Private Function IsLicenseKeyValid() As Boolean
        Dim LicenseKey As String = String.Empty

        Dim dbConnection As SqlClient.SqlConnection
        Dim dbCommand As SqlClient.SqlCommand
        Dim dbReader As SqlClient.SqlDataReader

        Dim blnStatus As Boolean = True

        dbConnection = New SqlClient.SqlConnection(patch.ConnectionString)
        dbCommand = New SqlClient.SqlCommand
        dbCommand.Connection = dbConnection

        dbConnection.Open()

        dbCommand.CommandText = "SELECT LicenseKey FROM tbl_SystemSettings WHERE RecNum = 1"
        dbReader = dbCommand.ExecuteReader
        If dbReader.Read Then
            LicenseKey = dbReader.Item("LicenseKey")
        End If
        dbReader.Close()
        dbReader = Nothing

        dbConnection.Close()

        Return blnStatus
    End Function

    Private Function GetCurrentVersion() As String
        Dim strCurrentVersion As String = "0"

        Dim dbConnection As SqlClient.SqlConnection
        Dim dbCommand As SqlClient.SqlCommand
        Dim dbReader As SqlClient.SqlDataReader

        dbConnection = New SqlClient.SqlConnection(patch.ConnectionString)
        dbCommand = New SqlClient.SqlCommand
        dbCommand.Connection = dbConnection

        dbConnection.Open()
        Try

        dbCommand.CommandText = "SELECT CurrentVersion FROM tbl_CurrentVersion"
        dbReader = dbCommand.ExecuteReader
        If dbReader.Read Then
            strCurrentVersion = dbReader.Item("CurrentVersion")
        End If
        dbReader.Close()
        dbReader = Nothing

        Finally
            dbConnection.Close()
        End Try

        Return strCurrentVersion
    End Function

    Private Function UpdateCurrentVersion() As Boolean
        Dim dbConnection As SqlClient.SqlConnection
        Dim dbCommand As SqlClient.SqlCommand

        Dim blnStatus As Boolean = True

        Try
            dbConnection = New SqlClient.SqlConnection(patch.ConnectionString)
            dbCommand = New SqlClient.SqlCommand
            dbCommand.Connection = dbConnection

            dbConnection.Open()

            dbCommand.CommandText = "UPDATE tbl_CurrentVersion SET CurrentVersion = @CurrentVersion"
            dbCommand.Parameters.AddWithValue("@CurrentVersion", If(patch.NewerVersion, String.Empty))
            dbCommand.ExecuteNonQuery()

            dbConnection.Close()
        Catch ex As Exception
            blnStatus = False
            If dbConnection IsNot Nothing Then dbConnection.Close()
            txtStatus.Text() += "Error 'Updating Current Version' to database. Please see log file for more information." & System.Environment.NewLine()
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Error 'Updating Current Version' to database. " & ex.Message)
            Me.Refresh()
        End Try

        Return blnStatus
    End Function

    Private Sub UpdateVersionHistory(ByVal ErrorMessage As String, ByVal Success As Integer)
        Dim dbConnection As SqlClient.SqlConnection
        Dim dbCommand As SqlClient.SqlCommand

        Try
            dbConnection = New SqlClient.SqlConnection(patch.ConnectionString)
            dbCommand = New SqlClient.SqlCommand
            dbCommand.Connection = dbConnection

            dbConnection.Open()

            dbCommand.CommandText = "INSERT INTO tbl_ApplicationUpdateHistory (PerformedOn, PreVersion, NextVersion, UpdateSuccess, ErrorMessage, ReleaseNotes) " & _
                                    "VALUES (GETDATE(), @PreVersion, @NextVersion, @UpdateSuccess, @ErrorMessage, @ReleaseNotes)"
            dbCommand.Parameters.AddWithValue("@PreVersion", If(patch.CurrentVersion, String.Empty))
            dbCommand.Parameters.AddWithValue("@NextVersion", If(patch.NewerVersion, String.Empty))
            dbCommand.Parameters.AddWithValue("@UpdateSuccess", Success)
            dbCommand.Parameters.AddWithValue("@ErrorMessage", If(ErrorMessage, String.Empty))
            dbCommand.Parameters.AddWithValue("@ReleaseNotes", If(patch.ReleaseNotes, String.Empty))
            dbCommand.ExecuteNonQuery()

            dbConnection.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Function BackupFiles() As Boolean
        Dim i As Integer

        Dim blnStatus As Boolean = True
        Try
            ClearAttributes(patch.BackupDirectory)

            Directory.SetCurrentDirectory(patch.ApplicationDirectory)

            Dim strFileName As String
            For i = 0 To FullFileNames.Count - 1
                Try
                    strFileName = Replace(FullFileNames(i), """", "")
                    If Not IsWithinApplicationDirectory(patch.ApplicationDirectory & "\" & strFileName) Then
                        Throw New IOException("File path is outside the application directory: " & strFileName)
                    End If
                    If File.Exists(patch.ApplicationDirectory & "\" & (strFileName)) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(patch.BackupDirectory & "\" & FullFileNames(i)))
                        File.Copy(patch.ApplicationDirectory & "\" & (strFileName), patch.BackupDirectory & "\" & FullFileNames(i), True)
                    End If
                Catch ex As Exception
                    UpdateVersionHistory("Error with backing up 'updating' files. " & ex.Message, 0)
                    blnStatus = False
                    txtStatus.Text() += "Error with backing up files. Please see log file for more information." & System.Environment.NewLine()
                    txtStatus.SelectionStart = txtStatus.TextLength
                    txtStatus.ScrollToCaret()
                    WriteToLogFile(logFile, "Error with backing up files. " & ex.Message)
                    Me.Refresh()
                    Return False
                End Try
            Next i

            For i = 0 To FullFileNamesDeleted.Count - 1
                Try
                    strFileName = Replace(FullFileNamesDeleted(i), """", "")
                    If Not IsWithinApplicationDirectory(patch.ApplicationDirectory & "\" & strFileName) Then
                        Throw New IOException("File path is outside the application directory: " & strFileName)
                    End If
                    If File.Exists(patch.ApplicationDirectory & "\" & (strFileName)) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(patch.BackupDirectory & "\" & FullFileNamesDeleted(i)))
                        File.Copy(patch.ApplicationDirectory & "\" & (strFileName), patch.BackupDirectory & "\" & FullFileNamesDeleted(i), True)
                    End If
                Catch ex As Exception
                    UpdateVersionHistory("Error with backing up 'deleting' files. " & ex.Message, 0)
                    blnStatus = False
                    txtStatus.Text() += "Error with backing up files. Please see log file for more information." & System.Environment.NewLine()
                    txtStatus.SelectionStart = txtStatus.TextLength
                    txtStatus.ScrollToCaret()
                    WriteToLogFile(logFile, "Error with backing up files. " & ex.Message)
                    Me.Refresh()
                    Return False
                End Try
            Next i
        Catch ex As Exception
            UpdateVersionHistory("Error with backing up files. " & ex.Message, 0)
            blnStatus = False
            txtStatus.Text() += "Error with backing up files. Please see log file for more information." & System.Environment.NewLine()
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Error with backing up files. " & ex.Message)
            Me.Refresh()
        End Try

        Return blnStatus
    End Function

    Private Function UpdateFiles() As Boolean
        Dim blnStatus As Boolean = True
        Dim di As DirectoryInfo
        Dim DirSec As System.Security.AccessControl.DirectorySecurity

        txtStatus.Text() += Environment.NewLine()
        txtStatus.Text() += "Updating files..." & Environment.NewLine()
        txtStatus.SelectionStart = txtStatus.TextLength
        txtStatus.ScrollToCaret()
        WriteToLogFile(logFile, "Updating the following files...")

        Try
            'Give full permission to the host name and the current user
            di = New DirectoryInfo(patch.ApplicationDirectory)
            DirSec = di.GetAccessControl()
            DirSec.AddAccessRule( _
                     New System.Security.AccessControl.FileSystemAccessRule( _
                                 System.Environment.UserDomainName & "\" & _
                                 System.Environment.UserName, _
                                 System.Security.AccessControl.FileSystemRights.FullControl, _
                                 System.Security.AccessControl.AccessControlType.Allow))
            di.SetAccessControl(DirSec)
            DirSec = Nothing


            ClearAttributes(patch.ApplicationDirectory)
            ClearAttributes(patch.BackupDirectory)

            Directory.SetCurrentDirectory(patch.ApplicationDirectory)

            For i = 0 To FullFileNames.Count - 1
                If Not IsWithinApplicationDirectory(patch.ApplicationDirectory & "\" & FullFileNames(i)) Then
                    Throw New IOException("File path is outside the application directory: " & FullFileNames(i))
                End If
            Next

            For i = 0 To FullFileNames.Count - 1
                If FullFileNames(i).Contains("\") Then
                    Dim strTargetDir As String = ""
                    strTargetDir = FullFileNames(i).Substring(0, FullFileNames(i).LastIndexOf("\"))
                    If Not Directory.Exists(strTargetDir) Then
                        Directory.CreateDirectory(strTargetDir)
                    End If
                End If
            Next

            Dim strFileName As String
            For i = 0 To FullFileNames.Count - 1
                strFileName = Replace(FullFileNames(i), "$", "")
                If InStr(strFileName, "$", CompareMethod.Text) > 0 Then
                    intApplyMode = -1
                    blnStatus = False
                    txtStatus.Text() += "Error with updating files. Please see log file for more information." & System.Environment.NewLine()
                    txtStatus.SelectionStart = txtStatus.TextLength
                    txtStatus.ScrollToCaret()
                    WriteToLogFile(logFile, "Error in replacing file names with '$' for '" & patch.ApplicationDirectory & "\" & strFileName & "'")
                    Exit For
                End If
                WriteToLogFile(logFile, patch.ApplicationDirectory & "\" & strFileName)
                Try
                    If File.Exists(patch.UpdateTempDirectory & patch.UpdateGenDirectory & "\" & FileNames(i)) Then
                        If FullFileNames(i).Contains("\") Then
                            Dim strTargetDir As String = ""
                            strTargetDir = FullFileNames(i).Substring(0, FullFileNames(i).LastIndexOf("\"))
                            File.Copy(patch.UpdateTempDirectory & patch.UpdateGenDirectory & "\" & FileNames(i), patch.ApplicationDirectory & "\" & strTargetDir & "\" & Path.GetFileName(strFileName), True)
                        Else
                            File.Copy(patch.UpdateTempDirectory & patch.UpdateGenDirectory & "\" & FileNames(i), patch.ApplicationDirectory & "\" & Path.GetFileName(strFileName), True)
                        End If
                    Else
                        txtStatus.Text() += "Warning! Could not find file '" & patch.UpdateTempDirectory & patch.UpdateGenDirectory & "\" & FileNames(i) & "'. Please see log file under ""File"" menu for more information." & System.Environment.NewLine()
                        txtStatus.SelectionStart = txtStatus.TextLength
                        txtStatus.ScrollToCaret()
                        WriteToLogFile(logFile, "Warning: Could not find file '" & patch.UpdateTempDirectory & patch.UpdateGenDirectory & "\" & FileNames(i) & "'")
                    End If
                Catch ex As Exception
                    intApplyMode = -1
                    blnStatus = False
                    UpdateVersionHistory("Warning! " & ex.Message, 0)
                    txtStatus.Text() += "Warning! " & ex.Message & ". Please see log file for more information." & System.Environment.NewLine()
                    txtStatus.SelectionStart = txtStatus.TextLength
                    txtStatus.ScrollToCaret()
                    WriteToLogFile(logFile, "Warning: " & ex.Message)
                    Exit For
                End Try
            Next i

        Catch ex As Exception
            UpdateVersionHistory("Error with updating files. " & ex.Message, 0)
            intApplyMode = -1
            blnStatus = False
            txtStatus.Text() += "Error with updating files. Please see log file for more information." & System.Environment.NewLine()
            txtStatus.SelectionStart = txtStatus.TextLength
            txtStatus.ScrollToCaret()
            WriteToLogFile(logFile, "Error with updating files. " & ex.Message)
        End Try

        Return blnStatus
    End Function

    Private Function IsWithinApplicationDirectory(ByVal targetPath As String) As Boolean
        Dim baseDir As String = Path.GetFullPath(patch.ApplicationDirectory).TrimEnd("\"c) & "\"
        Dim fullTarget As String = Path.GetFullPath(targetPath)
        Return fullTarget.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function VersionListContains(ByVal versionList As String, ByVal version As String) As Boolean
        If String.IsNullOrEmpty(version) Then Return True
        If versionList Is Nothing Then Return False
        Dim pos As Integer = versionList.IndexOf(version, StringComparison.OrdinalIgnoreCase)
        While pos >= 0
            Dim endPos As Integer = pos + version.Length
            Dim startOk As Boolean = (pos = 0) OrElse Not (Char.IsDigit(versionList(pos - 1)) OrElse versionList(pos - 1) = "."c)
            Dim endOk As Boolean = (endPos >= versionList.Length) OrElse Not (Char.IsDigit(versionList(endPos)) OrElse versionList(endPos) = "."c)
            If startOk AndAlso endOk Then Return True
            pos = versionList.IndexOf(version, pos + 1, StringComparison.OrdinalIgnoreCase)
        End While
        Return False
    End Function

End Class
