Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Diagnostics

Public Class Logging

    ''' <summary>
    ''' Every error path below passes this as the event source, so assign it before the first
    ''' logging call.
    ''' </summary>
    Public Shared EventSourceName As String = String.Empty

    '**********************************************************************
    ' Subroutine calls functions to check for log file size, and
    ' write out to event log
    '**********************************************************************
    Public Shared Function Check_LogFile(ByVal strFilename As String, ByVal intMaxFileSize As Integer) As Boolean

        Try
            If File.Exists(strFilename) Then
                ' Size is measured in kilobytes as a Double: with intMaxFileSize 512, a
                ' 524,288-byte file rotates but 524,287 bytes does not. A file of 2 GB or more
                ' overflows CInt and ends in the Catch.
                If CInt((New FileInfo(strFilename)).Length) / 1024 >= intMaxFileSize Then
                    ' Drops the last four characters, so the name needs a three-letter extension,
                    ' and app.log becomes app.bak. Only one backup is kept, and the old one is
                    ' deleted first because File.Move fails when the target exists.
                    If File.Exists(Microsoft.VisualBasic.Left(strFilename, Len(strFilename) - 4) & ".bak") Then File.Delete(Microsoft.VisualBasic.Left(strFilename, Len(strFilename) - 4) & ".bak")
                    File.Move(strFilename, Left(strFilename, Len(strFilename) - 4) & ".bak")
                    ' WriteToLogFile writes only to existing files, so an empty file must exist
                    ' again after the move.
                    CreateLogFile(strFilename)
                End If
            End If
        Catch ex As Exception
            WriteToEventLog("Error 'Check_LogFile' for " & EventSourceName & vbCrLf & _
            "Error Message: " & vbCrLf & ex.Message & vbCrLf & _
            "Error Source: " & vbCrLf & ex.Source, EventSourceName, EventLogEntryType.Error, "Application")
        End Try
        ' Always True, even after an error; failures show only in the event log.
        Return True

    End Function

    Public Shared Function CreateLogFile(ByVal strFilename As String) As Boolean

        Try
            ' Replaces any existing file with an empty one.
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
            ' A missing file is skipped silently rather than created.
            If File.Exists(strFilename) Then
                Dim objStreamWriter As StreamWriter
                objStreamWriter = New StreamWriter(strFilename, True)
                objStreamWriter.WriteLine(strLogText)
                objStreamWriter.Close()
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
            ' Nothing here is caught: when this is called from the Catch blocks above, its
            ' exceptions propagate out of those functions.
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
