' Applies an update package to an installed application and can roll it back. The update steps
' delete files, run SQL script files against the patch database, rewrite appSettings and other
' config sections line by line, and register new IIS applications; rollback copies backed-up files
' back and resets the stored database version. The steps share the patch object, the change lists
' and intApplyMode: a value of -1 marks the apply as failed, and DeleteFiles and UpdateConfigFiles
' then do nothing. Each step reports to txtStatus, the log file and UpdateVersionHistory, and
' returns False on failure rather than throwing.
Imports System.CodeDom.Compiler
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Management
Imports System.Net.Mail
Imports System.Security
Imports System.Threading
Imports System.Xml
Imports Ionic.Zip

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Fields and declarations"

#End Region

#Region "Apply Update"

    ''' <summary>
    ''' Returns False if any listed file fails to delete; per-file errors are logged and the loop
    ''' goes on, while an error in the permission or attribute setup ends the whole step.
    ''' </summary>
    Private Function DeleteFiles() As Boolean
        Dim blnIsSuccessful As Boolean = True

        ' A -1 set by an earlier step, or by RollBackFiles, skips the whole deletion and returns
        ' True.
        If Me.intApplyMode <> -1 Then
            'Give visual feedback to the user
            Me.txtStatus.Text = Me.txtStatus.Text & Environment.NewLine
            Me.txtStatus.Text = Me.txtStatus.Text & "Deleting files..." & Environment.NewLine
            Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
            Me.txtStatus.ScrollToCaret()

            Logging.WriteToLogFile(Me.logFile, "Deleting the following files...")
            Try

                'DIRECTORY ACCESS
                Dim dirInfo As New IO.DirectoryInfo(patch.ApplicationDirectory)
                Dim dirSecurity As System.Security.AccessControl.DirectorySecurity = dirInfo.GetAccessControl()
                ' Grants the current Windows user full control on the application directory
                ' itself; ClearAttributes only covers its subdirectories.
                dirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(Environment.UserDomainName & "\" & Environment.UserName, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow))
                dirInfo.SetAccessControl(dirSecurity)
                dirSecurity = Nothing

                ' Both trees get normal file attributes first, so read-only or hidden files do not
                ' make File.Delete or a later restore fail.
                ClearAttributes(patch.ApplicationDirectory)
                ClearAttributes(patch.BackupDirectory)

                Directory.SetCurrentDirectory(patch.ApplicationDirectory)

                For I As Integer = 0 To FullFileNamesDeleted.Count - 1
                    ' Entries are paths relative to the application directory with every "$"
                    ' removed, so "a$b.txt" deletes "ab.txt" under that directory.
                    Dim strFile As String = Replace(FullFileNamesDeleted.Item(I), "$", "")

                    If InStr(strFile, "$", CompareMethod.Text) > 0 Then
                        Me.intApplyMode = -1
                        blnIsSuccessful = False

                        'Give visual feedback to the user
                        Me.txtStatus.Text = Me.txtStatus.Text & "Error with deleting files. Please see log file for more information." & Environment.NewLine
                        Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
                        Me.txtStatus.ScrollToCaret()

                        Logging.WriteToLogFile(logFile, "Error in deleting file names with '$' for '" & patch.ApplicationDirectory & "\" & strFile & "'")
                        Exit For
                    End If


                    Logging.WriteToLogFile(logFile, patch.ApplicationDirectory & "\" & strFile)

                    ' The inner Try keeps one bad file from stopping the rest: the failure is
                    ' recorded in the flags and intApplyMode, and the next entry is still tried.
                    Try
                        'If the file doesn't exist just log it and continue on
                        If System.IO.File.Exists(patch.ApplicationDirectory & "\" & strFile) Then
                            File.Delete(patch.ApplicationDirectory & "\" & strFile)
                        Else
                            Logging.WriteToLogFile(logFile, "File does not exists!")
                        End If

                    Catch ex As Exception
                        Me.intApplyMode = -1
                        blnIsSuccessful = False

                        UpdateVersionHistory("Warning! " & ex.Message, 0)

                        'Give visual feedback to the user
                        Me.txtStatus.Text = Me.txtStatus.Text & "Warning! " & ex.Message & ". Please see log file for more information." & Environment.NewLine
                        Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
                        Me.txtStatus.ScrollToCaret()

                        Logging.WriteToLogFile(logFile, "Warning: " & ex.Message)

                    End Try
                Next
            Catch ex As Exception
                UpdateVersionHistory("Error with deleting files. " & ex.Message, 0)
                Me.intApplyMode = -1
                blnIsSuccessful = False

                'Give visual feedback to the user
                Me.txtStatus.Text = Me.txtStatus.Text & "Error in deleting files. Please see log file for more information." & Environment.NewLine
                Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
                Me.txtStatus.ScrollToCaret()

                Logging.WriteToLogFile(logFile, "Error in deleting files. " & ex.Message)

            End Try
        End If

        Return blnIsSuccessful
    End Function


    ''' <summary>
    ''' Runs each script listed in SQLScripts as a series of batches on its own connection and
    ''' returns True only if every batch of every script succeeded.
    ''' </summary>
    Private Function UpdateSQLScripts() As Boolean
        Dim blnIsSuccessful As Boolean

        ' A missing DBCommandTimeout setting converts to 0, which SqlCommand treats as no time
        ' limit.
        Dim intDBCommandTimeout As Integer = CInt(ConfigurationManager.AppSettings("DBCommandTimeout"))
        Dim blnAllScriptsExecutedSuccessfully As Boolean = True
        Dim dbConnection As SqlConnection

        'set current directory to the extracted update directory
        Directory.SetCurrentDirectory(patch.UpdateTempDirectory & patch.UpdateGenDirectory)

        ' Each entry has the form "name,flag"; for "a.sql,True" the file is a.sql and its batches
        ' run in one transaction.
        For Each script As String In SQLScripts
            Try
                Dim strFile As String = Split(script, ",")(0)
                ' An entry without a comma throws IndexOutOfRangeException here, which the outer
                ' Catch logs before moving to the next script.
                Dim isRollbackable As Boolean = CBool(Split(script, ",")(1))

                'Give visual feedback to the user
                Me.txtStatus.Text = Me.txtStatus.Text & Environment.NewLine
                Me.txtStatus.Text = Me.txtStatus.Text & "Executing the following SQL script '" & strFile & "'" & Environment.NewLine
                Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
                Me.txtStatus.ScrollToCaret()

                Logging.WriteToLogFile(logFile, "Executing the following SQL script '" & strFile & "'")

                Dim filReader As New FileStream(strFile, FileMode.Open, FileAccess.Read)
                Dim objReader As New StreamReader(filReader)
                objReader.BaseStream.Seek(0, SeekOrigin.Begin)
                Dim strCommands As String = objReader.ReadToEnd()
                objReader.Close()
                filReader.Close()

                ' GO is a batch separator for client tools, not for the server, so each script is
                ' cut at every line that begins with the word "GO" and the pieces are sent one by one.
                ' "A\r\nGO\r\nB" yields "A\r\n" and "\r\nB", and the GO text itself is dropped.
                Dim r As New System.Text.RegularExpressions.Regex("^GO\b", System.Text.RegularExpressions.RegexOptions.Multiline)
                Dim commandList As String() = r.Split(strCommands)

                'Open database connection
                dbConnection = New SqlConnection(patch.ConnectionString)
                Dim objCommand = New SqlCommand With {
                    .Connection = dbConnection,
                    .CommandTimeout = intDBCommandTimeout
                }
                dbConnection.Open()

                Dim objTransaction As SqlTransaction

                If isRollbackable Then
                    objTransaction = dbConnection.BeginTransaction()

                    'Join the created transaction
                    objCommand.Transaction = objTransaction

                    For intCtr As Integer = 0 To commandList.Length - 1
                        ' Empty pieces are skipped, which happens for a script that starts with GO
                        ' because the split then yields an empty first element.
                        If commandList(intCtr).Length > 0 Then
                            Try
                                objCommand.CommandText = commandList(intCtr)
                                objCommand.ExecuteNonQuery()
                            Catch ex As Exception
                                UpdateVersionHistory("Error executing SQL scripts. " & ex.Message, 0)
                                blnAllScriptsExecutedSuccessfully = False

                                'Give visual feedback to the user
                                Me.txtStatus.Text = Me.txtStatus.Text & "Error executing SQL script. Please see log file for more information." & Environment.NewLine
                                Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
                                Me.txtStatus.ScrollToCaret()

                                Logging.WriteToLogFile(logFile, "Error executing SQL statement: " & Environment.NewLine & ex.Message)

                                'Rollback transaction
                                objTransaction.Rollback()
                                dbConnection.Close()

                                ' The jump leaves the For Each, so no later scripts run, and
                                ' returns blnIsSuccessful, which still holds its default of False.
                                GoTo ExitFunction
                            End Try
                        End If
                    Next
                    objTransaction.Commit()
                Else
                    ' Without a transaction each batch commits on its own, so batches that ran
                    ' before a failure stay applied.
                    For intCtr As Integer = 0 To commandList.Length - 1
                        If commandList(intCtr).Length > 0 Then
                            Try
                                objCommand.CommandText = commandList(intCtr)
                                objCommand.ExecuteNonQuery()
                            Catch ex As Exception
                                UpdateVersionHistory("Error executing SQL scripts. " & ex.Message, 0)
                                blnAllScriptsExecutedSuccessfully = False

                                'Give visual feedback to the user
                                Me.txtStatus.Text = Me.txtStatus.Text & "Error executing SQL script. Please see log file for more information." & Environment.NewLine
                                Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
                                Me.txtStatus.ScrollToCaret()

                                Logging.WriteToLogFile(logFile, "Error executing SQL statement: " & Environment.NewLine & ex.Message)

                                dbConnection.Close()

                                GoTo ExitFunction
                            End Try
                        End If
                    Next
                End If

                dbConnection.Close()
            Catch ex As Exception
                UpdateVersionHistory("Error executing SQL scripts. " & ex.Message, 0)
                blnAllScriptsExecutedSuccessfully = False

                'Give visual feedback to the user
                Me.txtStatus.Text = Me.txtStatus.Text & "Error executing SQL script file. Please see log file for more information." & Environment.NewLine
                Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
                Me.txtStatus.ScrollToCaret()

                Logging.WriteToLogFile(logFile, "Error executing SQL script file. " & Environment.NewLine & ex.Message)
                If dbConnection IsNot Nothing Then
                    dbConnection.Close()
                End If
            End Try
        Next

        If blnAllScriptsExecutedSuccessfully Then
            'Give visual feedback to the user
            Me.txtStatus.Text = Me.txtStatus.Text & "SQL script executed successfully." & Environment.NewLine
            Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
            Me.txtStatus.ScrollToCaret()

            Logging.WriteToLogFile(logFile, "SQL script executed successfully.")
        End If

        ' This line is only reached when the loop ends without a jump, so a batch failure returns
        ' False through the label and never reaches it.
        blnIsSuccessful = blnAllScriptsExecutedSuccessfully

ExitFunction:
        Return blnIsSuccessful

    End Function


    ''' <summary>
    ''' Edits config files as plain text in five passes: delete appSettings keys, add or update
    ''' keys, modify keys and fill placeholders, delete section entries, and add section entries.
    ''' Each pass reads a whole file into replacementText and writes it back, so a file listed
    ''' several times is read and rewritten once per setting.
    ''' </summary>
    Private Function UpdateConfigFiles() As Boolean
        Dim blnIsSuccessful As Boolean = True

        If Me.intApplyMode <> -1 Then
            Logging.WriteToLogFile(logFile, "Updating Config Files.")

            Try
                ' Becomes True on the line after one that contains "<appSettings>" and goes back
                ' to False at "</appSettings>"; only lines between those tags are filtered or
                ' rewritten.
                Dim blnStartReplace As Boolean
                Dim blnStartReplaceWithoutClosing As Boolean
                Dim fileName As String
                Dim fileReader As StreamReader
                Dim objAppSetting As AppSetting
                Dim textLine As String

                'Delete appsettings from config files
                For Each objAppSetting In AppSettingsDeleted

                    fileName = patch.ApplicationDirectory & "\" & objAppSetting.FileName

                    ' A missing config file marks the apply as failed but does not stop the loop;
                    ' the remaining settings are still processed.
                    If File.Exists(fileName) Then
                        fileReader = File.OpenText(fileName)
                        blnStartReplace = False
                        Dim replacementText As String = ""

                        While fileReader.Peek <> -1
                            textLine = fileReader.ReadLine

                            If blnStartReplace Then
                                ' The closing line is written back as a bare "</appSettings>", so
                                ' its indentation and anything else on that line are dropped.
                                If textLine.Contains("</appSettings>") Then
                                    replacementText = replacementText & "</appSettings>" & Environment.NewLine
                                    blnStartReplace = False
                                ElseIf Not textLine.Contains("key=""" & objAppSetting.Key & """") Then
                                    replacementText = replacementText & textLine & Environment.NewLine
                                End If
                            Else
                                replacementText = replacementText & textLine & Environment.NewLine
                                If textLine.Contains("<appSettings>") Then
                                    blnStartReplace = True
                                End If
                            End If
                        End While

                        fileReader.Dispose()
                        fileReader.Close()
                        Using writer As New StreamWriter(fileName)
                            writer.Write(replacementText)
                        End Using
                    Else
                        Me.intApplyMode = -1
                        blnIsSuccessful = False
                        Logging.WriteToLogFile(logFile, "Config file " & fileName & " does not exists!")
                    End If
                Next

                'Add appsettings to config files
                For Each objAppSetting In AppSettingsAdded
                    fileName = patch.ApplicationDirectory & "\" & objAppSetting.FileName

                    If File.Exists(fileName) Then
                        fileReader = File.OpenText(fileName)
                        blnStartReplace = False
                        Dim replacementText As String = ""
                        ' Set when the key is already present, so the closing tag does not get a
                        ' second entry for the same key.
                        Dim blnExistingKeyFound As Boolean = False

                        While fileReader.Peek <> -1
                            textLine = fileReader.ReadLine

                            If blnStartReplace Then

                                '------------------------------------------------------------------
                                'Does the file contain the key we're looking to add?
                                If textLine.Contains("key=""" & objAppSetting.Key & """") Then '<add key="VirtualDirectoryB"      value="vchat_b"/>

                                    blnExistingKeyFound = True

                                    ' The value is replaced from the second "=" on; for <add
                                    ' key="A" value="x"/> the line becomes <add key="A"
                                    ' value="new" /> with its indentation kept. A line with one
                                    ' "=" stays as it is.
                                    Dim startPlaceHolder As Integer = textLine.IndexOf("=")
                                    Dim endPlaceHolder As Integer = textLine.IndexOf("=", startPlaceHolder + 1)

                                    If endPlaceHolder >= 0 Then
                                        textLine = textLine.Substring(0, endPlaceHolder + 1) & """" & objAppSetting.Value & """" & " />"
                                    End If

                                End If

                                If textLine.Contains("</appSettings>") Then
                                    If blnExistingKeyFound = False Then
                                        'Key not found in config file - add the setting before the closing appsettings tag
                                        replacementText = replacementText & "<add key=""" & objAppSetting.Key & """ value=""" & objAppSetting.Value & """ />" & Environment.NewLine
                                    End If
                                    replacementText = replacementText & "</appSettings>" & Environment.NewLine
                                    blnStartReplace = False
                                Else
                                    replacementText = replacementText & textLine & Environment.NewLine
                                End If

                            Else
                                replacementText = replacementText & textLine & Environment.NewLine
                                If textLine.Contains("<appSettings>") Then
                                    blnStartReplace = True
                                End If
                            End If
                        End While

                        fileReader.Close()
                        Using writer As New StreamWriter(fileName)
                            writer.Write(replacementText)
                        End Using
                    Else
                        Me.intApplyMode = -1
                        blnIsSuccessful = False
                        Logging.WriteToLogFile(logFile, "Config file " & fileName & " does not exists!")
                    End If
                Next

                'Change appsettings in config files
                For Each objAppSetting In AppSettingsModified
                    fileName = patch.ApplicationDirectory & "\" & objAppSetting.FileName

                    If File.Exists(fileName) Then
                        fileReader = File.OpenText(fileName)
                        blnStartReplace = False
                        Dim replacementText As String = ""

                        While fileReader.Peek <> -1
                            textLine = fileReader.ReadLine

                            ' Contains is case-sensitive, so only the upper-case placeholder is
                            ' caught here, though the Replace below ignores case.
                            If textLine.Contains("[CONNECTION_STRING]") Then
                                'We've found the connection string placeholder in config file, replace the placeholder with the actual connection string
                                Logging.WriteToLogFile(logFile, "Replacing connection string in file " & fileName & ".")

                                Dim addSetting As String = String.Empty

                                'If appsetting's file name is the following then add app name setting
                                Select Case objAppSetting.FileName.ToLower
                                    Case "srsconnect\web.config"
                                        addSetting = "Application Name=SRSConnect;"
                                    Case "versachatwebapi\web.config"
                                        addSetting = "Application Name=ixvadorChat;"
                                    Case "versachatwebservices\web.config"
                                        addSetting = "Application Name=ixvadorChat;"
                                    Case Else
                                        addSetting = "Application Name=ixvadorSRS;"
                                End Select

                                ' The connection string and the Application Name are joined with
                                ' no separator between them.
                                textLine = Replace(textLine, "[CONNECTION_STRING]", patch.ConnectionString & addSetting, 1, -1, CompareMethod.Text)

                            End If

                            If textLine.Contains("[BASEURL]") Then
                                'We've found the Base URL placeholder in config file, replace the placeholder with the Base URL shown on the form
                                Dim strBaseURL As String = Replace(lblBaseURL.Text, "URL: ", "", 1, -1, CompareMethod.Text)

                                Logging.WriteToLogFile(logFile, "Replacing [BASEURL] with application Base URL in file " & fileName & ".")

                                textLine = Replace(textLine, "[BASEURL]", strBaseURL, 1, -1, CompareMethod.Text)

                            End If

                            ' blnStartReplace is only set after the "<appSettings>" line has been
                            ' copied, so a key on that same line is never rewritten.
                            If blnStartReplace AndAlso textLine.Contains("key=""" & objAppSetting.Key & """") Then
                                Dim startPlaceHolder As Integer = textLine.IndexOf("=")
                                Dim endPlaceHolder As Integer = textLine.IndexOf("=", startPlaceHolder + 1)

                                If endPlaceHolder >= 0 Then
                                    textLine = textLine.Substring(0, endPlaceHolder + 1) & """" & objAppSetting.Value & """" & " />"
                                End If
                            End If

                            If blnStartReplace Then
                                If textLine.Contains("</appSettings>") Then
                                    replacementText = replacementText & "</appSettings>" & Environment.NewLine
                                    blnStartReplace = False
                                Else
                                    replacementText = replacementText & textLine & Environment.NewLine
                                End If
                            Else
                                replacementText = replacementText & textLine & Environment.NewLine
                                If textLine.Contains("<appSettings>") Then
                                    blnStartReplace = True
                                End If
                            End If
                        End While


                        fileReader.Dispose()
                        fileReader.Close()
                        Using writer As New StreamWriter(fileName)
                            writer.Write(replacementText)
                        End Using
                    Else
                        Me.intApplyMode = -1
                        blnIsSuccessful = False
                        Logging.WriteToLogFile(logFile, "Config file " & fileName & " does not exists!")
                    End If
                Next

                'Delete webconfigsettings from config files
                For Each configSetting As WebConfigSetting In WebConfigSettingsDeleted

                    fileName = patch.ApplicationDirectory & "\" & configSetting.FileName

                    If File.Exists(fileName) Then

                        fileReader = File.OpenText(fileName)
                        blnStartReplaceWithoutClosing = False
                        Dim replacementText As String = ""

                        While fileReader.Peek <> -1
                            textLine = fileReader.ReadLine

                            ' Sections are found by the exact tag "<Section>", so an opening tag
                            ' with attributes is not recognized and that file is copied back
                            ' unchanged.
                            If blnStartReplaceWithoutClosing Then
                                If textLine.Contains("</" & configSetting.PropertySection & ">") Then

                                    replacementText = replacementText & "</" & configSetting.PropertySection & ">" & Environment.NewLine
                                    blnStartReplaceWithoutClosing = False

                                ElseIf Not textLine.Contains(configSetting.PropertyName) Then
                                    replacementText = replacementText & textLine & Environment.NewLine
                                End If

                            Else
                                replacementText = replacementText & textLine & Environment.NewLine
                                If textLine.Contains("<" & configSetting.PropertySection & ">") Then

                                    blnStartReplaceWithoutClosing = True

                                End If
                            End If

                        End While

                        fileReader.Dispose()
                        fileReader.Close()

                        Using writer As New StreamWriter(fileName)
                            writer.Write(replacementText)
                        End Using


                    Else
                        Me.intApplyMode = -1
                        blnIsSuccessful = False
                        Logging.WriteToLogFile(logFile, "Config file " & fileName & " does not exists!")

                    End If
                Next

                'Add webconfigsettings to config files
                For Each configSetting As WebConfigSetting In WebConfigSettingsAdded
                    fileName = patch.ApplicationDirectory & "\" & configSetting.FileName

                    If File.Exists(fileName) Then
                        fileReader = File.OpenText(fileName)
                        blnStartReplaceWithoutClosing = False
                        Dim replacementText As String = ""
                        Dim blnAlreadyAdded As Boolean = False

                        While fileReader.Peek <> -1
                            textLine = fileReader.ReadLine

                            If blnStartReplaceWithoutClosing Then
                                ' Only the first self-closed element with this name in the section
                                ' is replaced; the new line is written as a tab, then <Name Value
                                ' />, with PropertyValue inserted as given.
                                If textLine.Contains("<" & configSetting.PropertyName) And textLine.Contains("/>") And Not blnAlreadyAdded Then
                                    'The setting exists - however update it in case the value has changed
                                    blnAlreadyAdded = True

                                    replacementText = replacementText & vbTab & "<" & configSetting.PropertyName & " " & configSetting.PropertyValue & " />" & Environment.NewLine

                                ElseIf textLine.Contains("</" & configSetting.PropertySection & ">") Then
                                    ' If no matching element was found, the new element is
                                    ' inserted just before the section's closing tag.
                                    If Not blnAlreadyAdded Then
                                        replacementText = replacementText & vbTab & "<" & configSetting.PropertyName & " " & configSetting.PropertyValue & " />" & Environment.NewLine
                                    End If
                                    replacementText = replacementText & "</" & configSetting.PropertySection & ">" & Environment.NewLine
                                    blnStartReplaceWithoutClosing = False

                                Else
                                    replacementText = replacementText & textLine & Environment.NewLine
                                End If
                            Else
                                replacementText = replacementText & textLine & Environment.NewLine
                                If textLine.Contains("<" & configSetting.PropertySection & ">") Then
                                    blnStartReplaceWithoutClosing = True
                                End If
                            End If
                        End While

                        fileReader.Close()
                        Using writer As New StreamWriter(fileName)
                            writer.Write(replacementText)
                        End Using

                    Else
                        Me.intApplyMode = -1
                        blnIsSuccessful = False
                        Logging.WriteToLogFile(logFile, "Config file " & fileName & " does not exists!")

                    End If
                Next

            Catch ex As Exception
                UpdateVersionHistory("Error updating config filess. " & ex.Message, 0)
                Me.intApplyMode = -1
                blnIsSuccessful = False

                'Give visual feedback to the user
                Me.txtStatus.Text = Me.txtStatus.Text & "Error updating config file." & Environment.NewLine
                Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
                Me.txtStatus.ScrollToCaret()

                Logging.WriteToLogFile(logFile, "Error updating config. " & Environment.NewLine & ex.Message)
            End Try

            If blnIsSuccessful Then
                'Give visual feedback to the user
                Me.txtStatus.Text = Me.txtStatus.Text & "Config file updated successfully." & Environment.NewLine
                Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
                Me.txtStatus.ScrollToCaret()

                Logging.WriteToLogFile(logFile, "Config file updated successfully.")
            End If
        End If

        Return blnIsSuccessful
    End Function


    ''' <summary>
    ''' Registers an IIS application for each VirtualDirectoryAdded entry whose config file exists.
    ''' It neither checks nor sets intApplyMode, so it runs even after an earlier step failed.
    ''' </summary>
    Private Function SetupNewApplication() As Boolean

        Dim blnIsSuccessful As Boolean = True
        Dim configFileName As String
        Dim appPoolName As String = String.Empty
        Dim appVirtualDirectory As String = String.Empty
        Dim appDirectory As String = String.Empty


        'Add VirtualDirectorySettings to config files
        Try

            For Each virtualDirSetting As VirtualDirSetting In VirtualDirectoryAdded
                configFileName = patch.ApplicationDirectory & "\" & virtualDirSetting.FileName

                If File.Exists(configFileName) Then

                    'Since there is '\web.config' at the end of a Virtual Dir String, so it is removed to get just folder name
                    appVirtualDirectory = Mid(virtualDirSetting.FileName, 1, InStr(virtualDirSetting.FileName, "\") - 1)

                    appDirectory = patch.ApplicationDirectory & "\" & appVirtualDirectory

                    appPoolName = virtualDirSetting.ApplicationPoolName


                    If appVirtualDirectory <> "" Then


                        ' The pool is created before the application so that the application can
                        ' be assigned to it.
                        CreateAppPool(appPoolName, virtualDirSetting)
                        IISAddApplication(0, "/" & appVirtualDirectory, appDirectory, appPoolName)

                    End If

                Else
                    ' A missing config file fails the step but lets the loop go on to the next
                    ' entry.
                    blnIsSuccessful = False
                    Logging.WriteToLogFile(logFile, "Config file " & configFileName & " does not exists for new application!")
                End If
            Next

        Catch ex As Exception
            UpdateVersionHistory("Error setting up new application. " & ex.Message, 0)
            blnIsSuccessful = False

            'Give visual feedback to the user
            Me.txtStatus.Text = Me.txtStatus.Text & "Error setting up new application." & Environment.NewLine
            Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
            Me.txtStatus.ScrollToCaret()


            Logging.WriteToLogFile(logFile, "Error setting up new application. " & Environment.NewLine & ex.Message)
        End Try

        If blnIsSuccessful Then
            'Give visual feedback to the user
            Me.txtStatus.Text = Me.txtStatus.Text & "New Applications Setup Successfully." & Environment.NewLine
            Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
            Me.txtStatus.ScrollToCaret()

            Logging.WriteToLogFile(logFile, "New Applications Setup Successfully.")
        End If

        Return blnIsSuccessful
    End Function

    ''' <summary>
    ''' Walks the tree depth first, granting the current user full control on every subdirectory and
    ''' then setting each file's attributes to Normal. The directory passed in gets no new access
    ''' rule, and a path that does not exist is ignored.
    ''' </summary>
    Public Shared Sub ClearAttributes(ByVal currentDir As String)
        If IO.Directory.Exists(currentDir) Then
            Dim dirInfo As IO.DirectoryInfo
            Dim dirSecurity As System.Security.AccessControl.DirectorySecurity = Nothing
            Dim strFile As String
            Dim subdir As String

            For Each subdir In Directory.GetDirectories(currentDir)
                dirInfo = New IO.DirectoryInfo(subdir)
                dirSecurity = dirInfo.GetAccessControl()
                dirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(Environment.UserDomainName & "\" & Environment.UserName, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow))
                dirInfo.SetAccessControl(dirSecurity)
                dirSecurity = Nothing

                'recursivly set files under this directory
                ClearAttributes(subdir)
            Next

            For Each strFile In Directory.GetFiles(currentDir)
                ' Normal clears read-only, hidden and system flags, which would otherwise make
                ' deletes or overwrites of these files fail.
                File.SetAttributes(strFile, FileAttributes.Normal)
            Next
        End If
    End Sub

    Private Sub btnFolderBrowser_Click(sender As Object, e As EventArgs) Handles btnFolderBrowser.Click
        'If btnCheckUpdate enabled then only user can change path
        'If User updates already updated path, btnCheckUpdate remains disabled
        If Me.btnCheckUpdate.Enabled = True Then
            Me.ApplicationDirectoryDialog.SelectedPath = Me.txtApplicationDirectory.Text
            ApplicationDirectoryDialog.ShowDialog()
            'Desc: Bug fix, if the user doesnt select any folder in popup then app screen goes to the top of screen
            'Date: 09/23/10
            If ApplicationDirectoryDialog.SelectedPath <> "" Then
                txtApplicationDirectory.Text = ApplicationDirectoryDialog.SelectedPath
            End If
        End If
    End Sub

    Private Sub btnRollBack_Click(sender As Object, e As EventArgs)
        ' Files are restored before the database version, so if RestoreCurrentVersion throws, the
        ' files are already back and "Restoring completed" is not shown.
        RollBackFiles()
        RestoreCurrentVersion()

        'Give visual feedback to the user
        Me.txtStatus.Text = Me.txtStatus.Text & Environment.NewLine
        Me.txtStatus.Text = Me.txtStatus.Text & "Restoring completed." & Environment.NewLine
        Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
        Me.txtStatus.ScrollToCaret()

        Logging.WriteToLogFile(Me.logFile, "Restoring completed.")
    End Sub

    ''' <summary>
    ''' Each entry is restored from its copy at the same relative path under the backup folder.
    ''' Any copy error is logged as a missing file, and the loop goes on.
    ''' </summary>
    Private Sub RollBackFiles()
        'Give visual feedback to the user
        Me.txtStatus.Text = Me.txtStatus.Text & Environment.NewLine
        Me.txtStatus.Text = Me.txtStatus.Text & "Restoring backup files..." & Environment.NewLine
        Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
        Me.txtStatus.ScrollToCaret()

        Logging.WriteToLogFile(Me.logFile, "Restoring the following backup files...")

        For I As Integer = 0 To FullFileNames.Count - 1
            ' The destination name drops every "$", while the source under the backup folder keeps
            ' the entry as listed.
            Dim strFile As String = Replace(FullFileNames.Item(I), "$", "")

            Logging.WriteToLogFile(logFile, patch.ApplicationDirectory & "\" & strFile)

            Try
                File.Copy(patch.BackupDirectory & "\" & FullFileNames.Item(I), patch.ApplicationDirectory & "\" & strFile, True)

            Catch ex As Exception
                Logging.WriteToLogFile(logFile, "Missing file """ & patch.ApplicationDirectory & "\" & strFile & """")
            End Try
        Next

        ' Marks the apply as failed, so DeleteFiles and UpdateConfigFiles do nothing if they are
        ' called after a rollback.
        Me.intApplyMode = -1
    End Sub

    ''' <summary>
    ''' Errors are not caught, so a connection or query error propagates to the caller. The UPDATE has
    ''' no WHERE, so every row of tbl_CurrentVersion gets the value.
    ''' </summary>
    Private Sub RestoreCurrentVersion()
        'Give visual feedback to the user
        Me.txtStatus.Text = Me.txtStatus.Text & Environment.NewLine
        Me.txtStatus.Text = Me.txtStatus.Text & "Restoring database current version..." & Environment.NewLine
        Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
        Me.txtStatus.ScrollToCaret()

        Logging.WriteToLogFile(Me.logFile, "Restoring database current version...")

        Dim dbConnection = New SqlConnection(patch.ConnectionString)
        Dim objCommand = New SqlCommand With {.Connection = dbConnection}

        dbConnection.Open()

        Try
            objCommand.CommandText = "UPDATE tbl_CurrentVersion SET CurrentVersion = @CurrentVersion"
            ' A Nothing CurrentVersion is stored as an empty string rather than as DBNull.
            objCommand.Parameters.AddWithValue("@CurrentVersion", If(patch.CurrentVersion, String.Empty))
            objCommand.ExecuteNonQuery()
        Finally
            dbConnection.Close()
        End Try
    End Sub

    Private Sub OnlineHelpToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Opens the online help page with the system's default handler for the link.
        Process.Start("http://www.vendor.example/support/srs/v6/online_help/srs_start.htm")
    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        ' Calling the base first lets Closing handlers run before the config file is saved.
        MyBase.OnClosing(e)
        'Update App.Config with new Base/Install folder

        If Not ConfigurationManager.AppSettings("DefaultInstallPath") = Me.txtApplicationDirectory.Text Then
            Dim configDoc As XmlDocument = New XmlDocument()

            ' The program's own .exe.config in the startup folder is edited as XML, because
            ' ConfigurationManager.AppSettings cannot be saved back.
            configDoc.Load(Application.StartupPath & "/" & My.Application.Info.AssemblyName & ".exe.config")

            ' Only the first appSettings element in the document is searched.
            Dim list As XmlElement = DirectCast(configDoc.GetElementsByTagName("appSettings").Item(0), XmlElement)
            For Each subnode As XmlNode In list
                Dim strKey As String = ""
                Dim propertyNodeCollection As XmlAttributeCollection
                Dim att As XmlAttribute
                Dim value As XmlAttribute = Nothing
                propertyNodeCollection = subnode.Attributes()
                Try
                    ' Skips nodes whose names contain "#", such as #comment and #text, which are
                    ' not add elements and have no key or value attributes.
                    If InStr(subnode.Name, "#", CompareMethod.Text) = 0 Then
                        For Each att In propertyNodeCollection
                            If String.Compare(att.Name, "key") = 0 Then
                                strKey = att.InnerXml.ToString()
                            End If
                            If String.Compare(att.Name, "value") = 0 Then
                                value = att
                            End If
                        Next
                        If strKey = "DefaultInstallPath" Then
                            ' If the DefaultInstallPath entry has no value attribute, value is
                            ' Nothing, the Catch below ends the loop, and the document is still
                            ' saved unchanged.
                            value.Value = Me.txtApplicationDirectory.Text
                        End If
                    End If
                Catch ex As Exception
                    Exit For
                End Try
            Next

            ' The change only appears in ConfigurationManager.AppSettings after the program is
            ' started again.
            configDoc.Save(Application.StartupPath & "/" & My.Application.Info.AssemblyName & ".exe.config")
        End If

        ' Abort stops the worker thread if one is still running.
        If _objThread IsNot Nothing AndAlso _objThread.IsAlive = True Then
            ' The thread is aborted only while it is still alive; a finished or never-started
            ' thread is left alone.
            _objThread.Abort()
        End If


    End Sub

#End Region

End Class
