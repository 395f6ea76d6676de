' Keeps plain-text log files and reports its own failures to the Windows event log. Check_LogFile
' rotates a file once its size in kilobytes reaches a limit: it moves the file to a .bak beside it
' and creates an empty replacement. The overloads that take a retention count first prune dated
' entries through RemoveOldLogData. WriteToLogFile only appends to a file that already exists, so
' CreateLogFile or a rotation must come first. Each file method catches its own exceptions, sends
' them to WriteToEventLog under EventSourceName, and returns True whatever happened.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Diagnostics

Public Class Logging

    ''' <summary>
    ''' Every method uses this field as the event source for error reports and puts it in the report
    ''' text, so it should be set before any logging call.
    ''' </summary>
    Public Shared EventSourceName As String = String.Empty

    '**********************************************************************
    ' Subroutine calls functions to check for log file size, and
    ' write out to event log
    '**********************************************************************
    Public Shared Function Check_LogFile(ByVal strFilename As String, ByVal intMaxFileSize As Integer) As Boolean

        Try
            If File.Exists(strFilename) Then
                ' Length is converted to Integer, and / then gives a Double in kilobytes. For
                ' example, 2,621,440 bytes is 2560 KB, so a limit of 2560 or lower triggers
                ' rotation.
                If CInt((New FileInfo(strFilename)).Length) / 1024 >= intMaxFileSize Then
                    ' The backup name drops the last four characters, so app.log becomes app.bak.
                    ' An older backup is deleted first because File.Move will not overwrite an
                    ' existing file.
                    If File.Exists(Microsoft.VisualBasic.Left(strFilename, Len(strFilename) - 4) & ".bak") Then File.Delete(Microsoft.VisualBasic.Left(strFilename, Len(strFilename) - 4) & ".bak")
                    File.Move(strFilename, Left(strFilename, Len(strFilename) - 4) & ".bak")
                    ' A fresh empty file is left behind so that later WriteToLogFile calls, which
                    ' skip missing files, keep logging.
                    CreateLogFile(strFilename)
                End If
            End If
        Catch ex As Exception
            WriteToEventLog("Error 'Check_LogFile' for " & EventSourceName & vbCrLf & _
            "Error Message: " & vbCrLf & ex.Message & vbCrLf & _
            "Error Source: " & vbCrLf & ex.Source, EventSourceName, EventLogEntryType.Error, "Application")
        End Try
        Return True

    End Function

    ''' <summary>
    ''' As Check_LogFile, after dropping the entries older than intRetentionDays days (0 keeps
    ''' them all).
    ''' </summary>
    Public Shared Function Check_LogFile(ByVal strFilename As String, ByVal intMaxFileSize As Integer, ByVal intRetentionDays As Integer) As Boolean

        ' Pruning runs first so that the size check sees the already shortened file.
        RemoveOldLogData(strFilename, intRetentionDays)
        Return Check_LogFile(strFilename, intMaxFileSize)

    End Function

    ''' <summary>
    ''' Keeps an existing log, less its entries older than intRetentionDays days (0 keeps them
    ''' all), and creates the file when it is missing.
    ''' </summary>
    Public Shared Function CreateLogFile(ByVal strFilename As String, ByVal intRetentionDays As Integer) As Boolean

        ' A missing file is just created, since it has nothing to prune.
        If Not File.Exists(strFilename) Then Return CreateLogFile(strFilename)
        RemoveOldLogData(strFilename, intRetentionDays)
        Return True

    End Function

    ''' <summary>
    ''' Entries start with their date and ">>"; a line without one belongs to the entry above.
    ''' </summary>
    Private Shared Sub RemoveOldLogData(ByVal strFilename As String, ByVal intRetentionDays As Integer)

        ' Zero or negative retention, or a missing file, leaves everything untouched.
        If intRetentionDays <= 0 OrElse Not File.Exists(strFilename) Then Exit Sub
        Try
            Dim datCutOff As Date = Now.AddDays(-intRetentionDays)
            Dim objKept As New System.Text.StringBuilder
            ' Starts True so that lines before the first dated entry are kept. After that it
            ' carries the last dated line's decision to the undated continuation lines below it.
            Dim blnKeep As Boolean = True
            Dim datEntry As Date
            For Each strLine As String In File.ReadAllLines(strFilename)
                Dim intPos As Integer = InStr(strLine, ">>")
                ' Only the text before the first >> is parsed, under the current culture, and
                ' intPos > 1 requires at least one character there. Example: with 7 days retention
                ' at noon on the 10th, the cut-off is noon on the 3rd. An entry dated the 2nd is
                ' dropped along with its undated lines, while one dated the 5th is kept.
                If intPos > 1 AndAlso Date.TryParse(Trim(Left(strLine, intPos - 1)), datEntry) Then blnKeep = (datEntry >= datCutOff)
                If blnKeep Then objKept.AppendLine(strLine)
            Next
            ' The whole file is rewritten from the kept lines; an exception before this point
            ' leaves the file as it was.
            File.WriteAllText(strFilename, objKept.ToString)
        Catch ex As Exception
            WriteToEventLog("Error 'RemoveOldLogData' for " & EventSourceName & vbCrLf & _
            "Error Message: " & vbCrLf & ex.Message & vbCrLf & _
            "Error Source: " & vbCrLf & ex.Source, EventSourceName, EventLogEntryType.Error, "Application")
        End Try

    End Sub

    Public Shared Function CreateLogFile(ByVal strFilename As String) As Boolean

        Try
            ' CreateText makes the file or truncates an existing one to empty, and Close releases
            ' the handle at once.
            File.CreateText(strFilename).Close()
        Catch ex As Exception
            WriteToEventLog("Error 'CreateLogFile' for " & EventSourceName & vbCrLf & _
            "Error Message: " & vbCrLf & ex.Message & vbCrLf & _
            "Error Source: " & vbCrLf & ex.Source, EventSourceName, EventLogEntryType.Error, "Application")
        End Try
        Return True

    End Function
    Public Shared Function WriteToLogFile(ByVal strFilename As String, ByVal strLogText As String) As Boolean

        Try
            ' A missing file is skipped without being created.
            If File.Exists(strFilename) Then
                Dim objStreamWriter As StreamWriter
                objStreamWriter = New StreamWriter(strFilename, True)
                Try
                    objStreamWriter.WriteLine(strLogText)
                Finally
                    ' Runs even if WriteLine throws, so the file is released for the next append.
                    objStreamWriter.Close()
                End Try
            End If
        Catch ex As Exception
            WriteToEventLog("Error 'WriteToLogFile' for " & EventSourceName & vbCrLf & _
            "Error Message: " & vbCrLf & ex.Message & vbCrLf & _
            "Error Source: " & vbCrLf & ex.Source, EventSourceName, EventLogEntryType.Error, "Application")
        End Try
        Return True

    End Function

    '
    ' Writes the supplied message to the event log
    '
    Public Shared Sub WriteToEventLog(ByVal Entry As String, Optional ByVal AppName As String = "VB.NET Application", _
              Optional ByVal EventType As EventLogEntryType = EventLogEntryType.Information, _
              Optional ByVal LogName As String = "Application")

        Dim objEventLog As New EventLog()

        'Register the App as an Event Source
        If Not EventLog.SourceExists(AppName) Then
            EventLog.CreateEventSource(AppName, LogName)
        End If

        objEventLog.Source = AppName

        'WriteEntry is overloaded; this is one
        'of the simpler versions
        objEventLog.WriteEntry(Entry, EventType)

        objEventLog.Dispose()
        objEventLog.Close()

    End Sub

End Class
