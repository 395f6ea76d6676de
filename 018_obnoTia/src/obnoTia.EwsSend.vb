' Sends a prepared Exchange Web Services message and records progress to an optional debug log
' file. SendEmailObjectEWS reports failure by returning False rather than throwing, and it logs
' through WriteToDebugLog. WriteToDebugLog turns a failed write into a flagged critical error and
' a call to Shutdown.
Option Explicit On
Option Strict On

Imports AlreRen.belroLor.Library
Imports System.Data.SqlClient
Imports System.IO
Imports SMTP.Net
Imports Microsoft.VisualBasic
Imports SMTP.Net.Enumerations
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Security.Cryptography
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Exchange.WebServices.Data
Imports Attachment = Microsoft.Exchange.WebServices.Data.FileAttachment
Imports MsgBodyType = Microsoft.Exchange.WebServices.Data.BodyType
#If DEBUG Then
Imports System.Net.Mail
#End If


Partial Public Class obnoTia

#Region "Send Mail"
    ''' <summary>
    ''' Returns True only when Send completes. Any exception gives False, with its source and
    ''' message written to the debug log, so callers must check the result. The message reference is
    ''' never reassigned here.
    ''' </summary>
    Public Function SendEmailObjectEWS(ByRef objEWSEmailMsg As Microsoft.Exchange.WebServices.Data.EmailMessage) As Boolean
        Dim blnSuccessful As Boolean = False
        Try
            Me.WriteToDebugLog(Now & ">> About to send EWS email...")
            objEWSEmailMsg.Send()
            blnSuccessful = True
        Catch ex As Exception
            blnSuccessful = False
            Me.WriteToDebugLog(Now & ">> SendEmailObjectEWS Failed: " & ex.Source & " - " & ex.Message)
        End Try
        Return blnSuccessful
    End Function
#End Region

    Public Sub WriteToDebugLog(strMessage As String)
        Try
            ' An empty file name turns debug logging off.
            If (strDebugLogFilename <> "") Then
                Logging.WriteToLogFile(strDebugLogFilename, strMessage)
            End If
        Catch ex As Exception
            ' A failed log write is treated as fatal. The event log entry uses a fixed source name
            ' rather than the service name, then both flags are set before Shutdown runs.
            Logging.WriteToEventLog("Unable to write to log file... " & vbNewLine & "Source: " & ex.Source & vbNewLine & "Error: " & ex.Message, "VB.NET Application", System.Diagnostics.EventLogEntryType.Error, "Application")
            Me.blnCriticalError = True
            Me.blnShutDown = True
            Shutdown()
        End Try
    End Sub
End Class
