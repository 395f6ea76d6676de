Imports System.ServiceProcess
Imports System.Xml.XPath
Imports Microsoft.Exchange.WebServices.Data
Imports MailBee
Imports MailBee.Pop3Mail
Imports MailBee.ImapMail
Imports MailBee.Global
Imports AlreRen.belroLor.Library
Imports AlreRen.belroLor.Library.Encryption
Imports AlreRen.belroLor.Library.utils1
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Parse
Imports Microsoft.Win32

Partial Public Class dalvaRia
    Inherits System.ServiceProcess.ServiceBase

#Region "Global Variables"
#End Region

    Public Sub Process()
        ChangeCulture(strCulture)

        Dim strMailProtocol As String
        strMailProtocol = String.Empty

        Try
            ' Re-entry guard: a call made while a run is still in progress does nothing at all.
            ' The guard is cleared at the end of a normal run or by Shutdown.
            If blnProcessing = False Then
                blnProcessing = True

                ' Once this flag is set, by Shutdown or elsewhere, every later call only logs the
                ' stored reason, if any, and calls Shutdown again. No mail is processed after
                ' that.
                If blnCriticalError = True Then
                    If strCriticalError <> "" Then
                        WriteToDebugLog(Now() & " >> The service will shutdown as a result of the following error / condition:")
                        WriteToDebugLog(Now() & " >> " & strCriticalError)
                    End If

                    Shutdown()
                Else
                    ' The queue ID is reset on every run. The single-account path therefore always
                    ' passes 0, while its other settings come from the fields as they already
                    ' stand.
                    intMailboxQueueID = 0
                    WriteToDebugLog(Now() & " >> Cleanup log data older than " & intLogRetentionDays & " day(s)")
                    ' The cleanup message is logged even when no log file is configured, but
                    ' trimming only runs when a file name is set.
                    If strDebugLogFilename <> "" Then
                        Logging.Check_LogFile(strDebugLogFilename, intMaxFileSize, intLogRetentionDays)
                    End If

                    WriteToDebugLog(Now() & " >> About to start processing")

                    If intMultiMailbox = 1 Then
                        Dim intCounter As Integer = 0

                        WriteToDebugLog(Now() & " >> Multiple Account Processing Enabled")

                        objMailAccountsDataSet.Clear()
                        objMailAccountsDataSet = Get_MailAccounts()

                        ' An empty account table means the loop runs zero times and no mailbox is
                        ' polled.
                        For intCounter = 0 To objMailAccountsDataSet.Tables(0).Rows.Count - 1
                            If Not IsDBNull(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailProtocol")) = True Then
                                intMailProtocol = CInt(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailProtocol"))
                                ' A stored protocol of 0 counts the same as a missing one and uses
                                ' the service-wide default.
                                If intMailProtocol = 0 Then
                                    intMailProtocol = intDefaultMailProtocol
                                End If
                            Else
                                intMailProtocol = intDefaultMailProtocol
                            End If

                            ' Only the logged label falls back to POP3. The number passed to
                            ' Process_Email stays unchanged, so a value of 7 is logged as POP3 but
                            ' passed on as 7.
                            Select Case intMailProtocol
                                Case MAILINPROTOCOL.POP3
                                    strMailProtocol = "POP3"
                                Case MAILINPROTOCOL.IMAP4
                                    strMailProtocol = "IMAP"
                                Case MAILINPROTOCOL.EWS
                                    strMailProtocol = "EWS"
                                Case Else
                                    strMailProtocol = "POP3"
                            End Select

                            ' Every per-account field is overwritten on each row, with null
                            ' columns becoming "", 0 or False. This keeps one account's settings
                            ' from carrying into the next.
                            If Not IsDBNull(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailServer")) = True Then
                                strMailServer = CType(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailServer"), String)
                            Else
                                strMailServer = ""
                            End If
                            If Not IsDBNull(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailServerTimeout")) = True Then
                                intMailServerTimeout = CInt(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailServerTimeout"))
                            Else
                                intMailServerTimeout = 0
                            End If
                            If Not IsDBNull(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxProfile")) = True Then
                                strMailServerProfile = CType(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxProfile"), String)
                            Else
                                strMailServerProfile = ""
                            End If
                            If Not IsDBNull(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxPassword")) = True Then
                                ' The password is decrypted only when the global setting is 1 or
                                ' 2. For any other value the stored text is passed on as it is.
                                If oGlobalSettings.UNPWDEncryption = 1 Or oGlobalSettings.UNPWDEncryption = 2 Then
                                    strMailServerPassword = oUtils.DecryptString(CType(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxPassword"), String), "")
                                Else
                                    strMailServerPassword = CType(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxPassword"), String)
                                End If
                            Else
                                strMailServerPassword = ""
                            End If
                            If Not IsDBNull(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxPort")) = True Then
                                intMailServerPort = CInt(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxPort"))
                            Else
                                intMailServerPort = 0
                            End If
                            If Not IsDBNull(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxSSL")) = True Then
                                blnMailServerSSL = CBool(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxSSL"))
                            Else
                                blnMailServerSSL = False
                            End If
                            If Not IsDBNull(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxAuthMode")) = True Then
                                intMailAuthMode = CInt(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxAuthMode"))
                            Else
                                intMailAuthMode = 0
                            End If
                            If Not IsDBNull(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxQueueID")) = True Then
                                intMailboxQueueID = CInt(objMailAccountsDataSet.Tables(0).Rows(intCounter).Item("MailboxQueueID"))
                                ' Negative or zero queue IDs are normalised to 0, so -5 becomes 0.
                                If intMailboxQueueID < 1 Then
                                    intMailboxQueueID = 0
                                End If
                            Else
                                intMailboxQueueID = 0
                            End If

                            WriteToDebugLog(Now() & " >> About to process mail for Mail Profile: " & strMailServerProfile & " (" & strMailProtocol & ")")

                            Process_Email(intMailProtocol, strMailServer, strMailServerProfile, strMailServerPassword, intMailServerTimeout, intMailAuthMode, intMailServerPort, blnMailServerSSL, intMailboxQueueID, strTempFolder, strErrorEmail)
                        Next intCounter
                    Else
                        Process_Email(intMailProtocol, strMailServer, strMailServerProfile, strMailServerPassword, intMailServerTimeout, intMailAuthMode, intMailServerPort, blnMailServerSSL, intMailboxQueueID, strTempFolder, strErrorEmail)
                    End If

                    blnProcessing = False
                End If
            End If
        Catch oException As Exception
            WriteToDebugLog(Now() & " >> Service Stopping - Unhandled Critical Error")
            ' Any exception from any account ends the whole run, so the accounts after it in the
            ' table are skipped. Shutdown also sets the critical flag, so later calls stop
            ' processing too.
            WriteToDebugLog(Now() & " >> " & oException.Source & " - " & oException.Message & vbNewLine & oException.StackTrace)

            Shutdown()
        End Try
    End Sub

    ''' <summary>
    ''' This does not stop the Windows service itself. It clears the re-entry guard and sets the
    ''' critical flag, which makes every later Process call go down the shutdown path.
    ''' </summary>
    Public Sub Shutdown()
        blnProcessing = False
        blnCriticalError = True

        WriteToDebugLog(">> ---- " & Product & " (" & strCustomServiceName & ") Shutting Down ----")
    End Sub
End Class
