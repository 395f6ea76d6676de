' Polls one mailbox over POP3, IMAP4 or Exchange Web Services and hands each message to
' Process_StandardMail, one message per pass of a loop. Each pass connects and logs on, counts the
' Inbox, reads the ID of the oldest message, downloads and parses it, processes it, deletes it
' from the server and disconnects. The next pass then reconnects and again takes the first
' message. The loop stops on any error, on an empty Inbox, when the same message ID turns up twice
' in a row, or after one pass in debug mode.
Imports System.ServiceProcess
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.IO
Imports System.Globalization
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports AlreRen.belroLor.Library
Imports AlreRen.belroLor.Library.SQLDatabase
Imports AlreRen.belroLor.Library.clsCrypto

Partial Public Class dalvaRia

    ''' <summary>
    ''' Drains the mailbox described by the arguments. intMailProtocol picks the branch used in
    ''' every later Select, and intMailAuthMode is mapped separately for POP3 and IMAP4. For POP3, 1
    ''' maps to PLAIN, 4 to APOP, 8 to AUTH, and anything else to USER. For IMAP4, 2 maps to AUTH, 4
    ''' to APOP, and anything else to LOGIN. A port of 0 means the protocol default. Class state it
    ''' relies on includes intEWSExchangeVersion, strEWSTimeZone, intDebug, intDownloadRetries and
    ''' blnCriticalError.
    ''' </summary>
    Public Sub Process_Email(ByVal intMailProtocol As Integer, ByVal strMailServer As String, ByVal strMailProfile As String, ByVal strMailPassword As String, ByVal intMailServerTimeOut As Integer, ByVal intMailAuthMode As Integer, ByVal intMailServerPort As Integer, ByVal blnMailServerSSL As Boolean, ByVal intMailProfileQueueID As Integer, ByVal strTempFolder As String, ByVal strErrorEmail As String)
        Dim objPOP3 As New Quiksoft.EasyMail.POP3.POP3
        Dim objIMAP4 As New Quiksoft.EasyMail.IMAP4.IMAP4
        Dim objSSL As New Quiksoft.EasyMail.SSL.SSL
        Dim objEWS As Microsoft.Exchange.WebServices.Data.ExchangeService = Nothing
        Dim objEWSFindClientResults As Microsoft.Exchange.WebServices.Data.FindItemsResults(Of Microsoft.Exchange.WebServices.Data.Item) = Nothing
        Dim objEWSEmailMessage As Microsoft.Exchange.WebServices.Data.EmailMessage = Nothing
        Dim objParseEmailMessage As Quiksoft.EasyMail.Parse.EmailMessage = Nothing
        Dim objMailBee As New MailBee.Mime.MailMessage
        Dim intMessageCount As Integer = 0
        Dim intQueueCount As Integer = 0
        Dim intCallTagSubjectLoc As Integer = 0
        Dim blnLoopThroughMessages As Boolean = False
        Dim blnMessageDownloaded As Boolean = False
        Dim blnSendToProcessing As Boolean = False
        Dim blnMessageError As Boolean = False
        Dim blnUndeliverable As Boolean = False
        Dim strCurrentMessageID As String = String.Empty
        Dim strPreviousMessageID As String = String.Empty
        Dim strLocalMailServer As String = String.Empty
        Dim strLocalMailProfile As String = String.Empty
        Dim strLocalMailPassword As String = String.Empty
        Dim intLocalMailServerPort As Integer = 0
        Dim strFileName As String = String.Empty
        Dim strLocalTempFolder As String = String.Empty
        Dim strLocalErrorEmail As String = String.Empty
        Dim strMailSubject As String = String.Empty
        Dim strAlternativeSubject As String = String.Empty
        Dim strSubjectStart As String = String.Empty

        ' Works on local copies so the caller's values stay untouched while the port is defaulted
        ' below.
        strLocalMailServer = strMailServer
        strLocalMailProfile = strMailProfile
        strLocalMailPassword = strMailPassword
        intLocalMailServerPort = intMailServerPort
        strLocalTempFolder = strTempFolder

        ' Only a zero port is replaced, giving 110 for POP3, 143 for IMAP4 and 443 for EWS. A port
        ' of 995 passed with SSL on is kept as it is.
        Select Case intMailProtocol
            Case MAILINPROTOCOL.POP3
                If intLocalMailServerPort = 0 Then
                    intLocalMailServerPort = 110
                End If
            Case MAILINPROTOCOL.IMAP4
                If intLocalMailServerPort = 0 Then
                    intLocalMailServerPort = 143
                End If
            Case MAILINPROTOCOL.EWS
                If intLocalMailServerPort = 0 Then
                    intLocalMailServerPort = 443
                End If
        End Select

        ' The lookup tables are class fields, cleared and reloaded on every call so each run works
        ' from current database contents.
        objQDataSet.Clear()
        objGroupDataSet.Clear()
        objRBDataSet.Clear()
        objCTDataSet.Clear()
        objFileTypeDataSet.Clear()

        objQDataSet = Get_SystemQueues()
        objGroupDataSet = Get_SkillGroup()
        objRBDataSet = Get_ReceivedBy()
        objCTDataSet = Get_CallType()
        objFileTypeDataSet = Get_FileType()

        ' This check comes after the loads and before any mailbox connection. A blnCriticalError
        ' flag that is still set, for example from reaching the download retry limit on an earlier
        ' run, stops the service here without touching the mail server.
        If blnCriticalError = True Then
            Call Shutdown()
            Exit Sub
        End If

        ' intQueueCount is only reported in the log.
        intQueueCount = objQDataSet.Tables(0).Rows.Count()
        WriteToDebugLog(Now & " >> There are " & intQueueCount.ToString & " system queues available")

        ' blnMessageError is not reset inside the loop. Every place that sets it also clears
        ' blnLoopThroughMessages, so the first error ends the loop.
        blnMessageError = False
        blnLoopThroughMessages = True

        ' The loop ends only when a step clears blnLoopThroughMessages, or after a single pass
        ' in debug mode. A repeated message ID also ends it.
        While blnLoopThroughMessages = True
            ' The logon differs per protocol, but every failure is handled the same way: the error
            ' flags are set so the counting and processing steps below are skipped, and the
            ' disconnect block still runs.
            Select Case intMailProtocol
                Case MAILINPROTOCOL.POP3
                    WriteToDebugLog(Now & " >> Logging on to POP3 Server - " & strMailServer & ", Port " & intLocalMailServerPort.ToString)
                    Try
                        ' Specify a TimeOut of x seconds on all operations
                        objPOP3.TimeOut = intMailServerTimeOut

                        ' With SSL the library's SSL interface is passed to Connect, so TLS starts
                        ' right away on the given port.
                        If blnMailServerSSL = False Then
                            objPOP3.Connect(strLocalMailServer, intLocalMailServerPort)
                        Else
                            objPOP3.Connect(strLocalMailServer, intLocalMailServerPort, objSSL.GetInterface)
                        End If
                        WriteToDebugLog(Now & " >> POP3 server connected successfully")
                        Dim oAuth As New Quiksoft.EasyMail.POP3.AuthMode
                        Select Case intMailAuthMode
                            Case 1
                                oAuth = Quiksoft.EasyMail.POP3.AuthMode.PLAIN
                            Case 2
                                oAuth = Quiksoft.EasyMail.POP3.AuthMode.USER_
                            Case 3
                                oAuth = Quiksoft.EasyMail.POP3.AuthMode.USER_
                            Case 4
                                oAuth = Quiksoft.EasyMail.POP3.AuthMode.APOP
                            Case 8
                                oAuth = Quiksoft.EasyMail.POP3.AuthMode.AUTH
                            Case Else
                                oAuth = Quiksoft.EasyMail.POP3.AuthMode.USER_
                        End Select
                        ' The auth enum is only needed for this call and is released straight
                        ' after.
                        objPOP3.Login(strLocalMailProfile, strLocalMailPassword, oAuth)
                        oAuth = Nothing
                        WriteToDebugLog(Now & " >> POP3 server logged on successfully")
                    Catch oEx As Exception
                        blnMessageError = True
                        blnLoopThroughMessages = False
                        WriteToDebugLog(Now & " >> Unable to logon to POP3 server: " & oEx.Source & " - " & oEx.Message)
                    End Try
                Case MAILINPROTOCOL.IMAP4
                    WriteToDebugLog(Now & " >> Logging on to IMAP Server - " & strMailServer & ", Port " & intLocalMailServerPort.ToString)
                    Try
                        ' Specify a TimeOut of x seconds on all operations
                        objIMAP4.TimeOut = intMailServerTimeOut

                        If blnMailServerSSL = False Then
                            objIMAP4.Connect(strLocalMailServer, intLocalMailServerPort)
                        Else
                            objIMAP4.Connect(strLocalMailServer, intLocalMailServerPort, objSSL.GetInterface)
                        End If
                        WriteToDebugLog(Now & " >> IMAP server connected successfully")
                        ' IMAP4 codes differ from POP3. Code 3 and unknown codes fall to LOGIN,
                        ' while for POP3 codes 2 and 3 both give USER.
                        Dim oAuthMode As Quiksoft.EasyMail.IMAP4.IMAP4AuthMode = Nothing
                        Select Case intMailAuthMode
                            Case 1
                                oAuthMode = Quiksoft.EasyMail.IMAP4.IMAP4AuthMode.LOGIN
                            Case 2
                                oAuthMode = Quiksoft.EasyMail.IMAP4.IMAP4AuthMode.AUTH
                            Case 4
                                oAuthMode = Quiksoft.EasyMail.IMAP4.IMAP4AuthMode.APOP
                            Case Else
                                oAuthMode = Quiksoft.EasyMail.IMAP4.IMAP4AuthMode.LOGIN
                        End Select
                        objIMAP4.Login(strLocalMailProfile, strLocalMailPassword, oAuthMode)
                        oAuthMode = Nothing
                        WriteToDebugLog(Now & " >> IMAP server logged on successfully")
                    Catch oEx As Exception
                        blnMessageError = True
                        blnLoopThroughMessages = False
                        WriteToDebugLog(Now & " >> Unable to logon to IMAP server: " & oEx.Source & " - " & oEx.Message)
                    End Try
                Case MAILINPROTOCOL.EWS
                    WriteToDebugLog(Now & " >> Logging on to EWS Server: " & strMailServer)

                    Dim strEWSNetworkDomain As String = String.Empty
                    Dim strEWSUsername As String = String.Empty

                    Dim intSlashLocation As Integer = 0
                    If Not strMailProfile = "" Then
                        intSlashLocation = InStrRev(strMailProfile, "\", , CompareMethod.Text)
                        ' InStrRev finds the last backslash. A profile that ends in a backslash,
                        ' such as "CORP\", is treated as having no domain and is sent whole as the
                        ' user name.
                        If (intSlashLocation > 0) And (strMailProfile.Length <> intSlashLocation) Then
                            ' Example "CORP\jdoe": the slash is at 5 and the length is 9, so
                            ' Mid(s, 6, 5) gives "jdoe" (Mid stops at the end of the string) and
                            ' Mid(s, 1, 4) gives "CORP".
                            strEWSUsername = Mid(strMailProfile, intSlashLocation + 1, strMailProfile.Length - intSlashLocation + 1)
                            strEWSNetworkDomain = Mid(strMailProfile, 1, intSlashLocation - 1)
                        Else
                            strEWSUsername = strMailProfile
                            strEWSNetworkDomain = ""
                        End If
                    End If

                    WriteToDebugLog(Now & " >> EWS Server Domain: " & strEWSNetworkDomain)
                    WriteToDebugLog(Now & " >> EWS Server Username: " & strEWSUsername)

                    Try
                        ' intEWSExchangeVersion 1 to 5 picks the schema version requested from the
                        ' server, and any other value uses the same version as 5.
                        ' FindSystemTimeZoneById throws on an unknown strEWSTimeZone, which is
                        ' caught below as a logon failure.
                        Select Case intEWSExchangeVersion
                            Case 1
                                objEWS = New Microsoft.Exchange.WebServices.Data.ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2007_SP1, TimeZoneInfo.FindSystemTimeZoneById(strEWSTimeZone))
                            Case 2
                                objEWS = New Microsoft.Exchange.WebServices.Data.ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010, TimeZoneInfo.FindSystemTimeZoneById(strEWSTimeZone))
                            Case 3
                                objEWS = New Microsoft.Exchange.WebServices.Data.ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010_SP1, TimeZoneInfo.FindSystemTimeZoneById(strEWSTimeZone))
                            Case 4
                                objEWS = New Microsoft.Exchange.WebServices.Data.ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010_SP2, TimeZoneInfo.FindSystemTimeZoneById(strEWSTimeZone))
                            Case 5
                                objEWS = New Microsoft.Exchange.WebServices.Data.ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2013, TimeZoneInfo.FindSystemTimeZoneById(strEWSTimeZone))
                            Case Else
                                objEWS = New Microsoft.Exchange.WebServices.Data.ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2013, TimeZoneInfo.FindSystemTimeZoneById(strEWSTimeZone))
                        End Select

                        ' The domain split above goes in as the third credential part. An empty
                        ' domain is passed as an empty string.
                        objEWS.Credentials = New Microsoft.Exchange.WebServices.Data.WebCredentials(strEWSUsername, strLocalMailPassword, strEWSNetworkDomain)

                        ' For EWS the server value must be the full service URL, not a host name.
                        ' The port computed above plays no part in this connection.
                        objEWS.Url = New System.Uri(strMailServer)

                        ' The EWS timeout is in milliseconds, so a setting of 30 becomes 30000,
                        ' while POP3 and IMAP4 receive the setting unchanged. The certificate
                        ' callback set next is process-wide and accepts a certificate only when
                        ' there are no policy errors. It is set back to Nothing in the disconnect
                        ' block at the end of each pass.
                        If intMailServerTimeOut > 0 Then objEWS.Timeout = intMailServerTimeOut * 1000

                        ' attach a validation handler
                        ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, policyErrors) policyErrors = SslPolicyErrors.None

                    Catch oEx As Exception
                        blnMessageError = True
                        blnLoopThroughMessages = False
                        WriteToDebugLog(Now & " >> Unable to logon to EWS server: " & oEx.Source & " - " & oEx.Message)

                    End Try

            End Select

            ' The Inbox is counted only after a successful logon. Otherwise the pass goes straight
            ' to disconnecting.
            If blnMessageError = False Then
                intMessageCount = 0

                Try
                    Select Case intMailProtocol
                        Case MAILINPROTOCOL.POP3
                            ' POP3 has a single mailbox, so no folder is selected.
                            intMessageCount = objPOP3.GetMessageCount()
                        Case MAILINPROTOCOL.IMAP4
                            ' IMAP message numbers used below, such as sequence number 1, refer to
                            ' the selected Inbox, so this must run before any download or envelope
                            ' call.
                            objIMAP4.SelectMailbox("Inbox")
                            intMessageCount = objIMAP4.MessageCount
                        Case MAILINPROTOCOL.EWS
                            ' An ItemView of Integer.MaxValue with TotalCount gives the full Inbox
                            ' size. The result object is reused below when the oldest item is
                            ' fetched.
                            objEWSFindClientResults = objEWS.FindItems(Microsoft.Exchange.WebServices.Data.WellKnownFolderName.Inbox, New Microsoft.Exchange.WebServices.Data.ItemView(Integer.MaxValue))
                            intMessageCount = objEWSFindClientResults.TotalCount
                    End Select

                    ' An empty Inbox ends the loop after this pass's disconnect, so the method
                    ' returns when the mailbox is drained.
                    If intMessageCount < 1 Then blnLoopThroughMessages = False
                    WriteToDebugLog(Now & " >> " & intMessageCount.ToString & " email(s) from server waiting to be processed")
                Catch oEx As Exception
                    WriteToDebugLog(Now & " >> Unable to determine number of emails: " & oEx.Source & " - " & oEx.Message)
                    blnMessageError = True
                    blnLoopThroughMessages = False
                End Try
            Else
                WriteToDebugLog(Now & " >> Sleeping...")
            End If

            ' Only the first message is handled per pass. After it is deleted and the session
            ' ends, the next pass sees the following message as number 1.
            If blnMessageError = False And blnLoopThroughMessages = True Then
                WriteToDebugLog(Now & " >> Process available mail messages")

                '// Get the IDs of messages.
                blnSendToProcessing = True

                Select Case intMailProtocol
                    Case MAILINPROTOCOL.POP3
                        Try
                            ' The POP3 ID of message 1 is used both for the repeat check and in
                            ' the temporary file name.
                            strCurrentMessageID = objPOP3.GetMessageID(1)
                        Catch oEx As Exception
                            blnMessageError = True
                            blnLoopThroughMessages = False
                            WriteToDebugLog(Now & " >> Unable to process mail on POP3 server: " & oEx.Source & " - " & oEx.Message)
                        End Try

                    Case MAILINPROTOCOL.IMAP4
                        Try
                            Dim objEnvs As Quiksoft.EasyMail.IMAP4.EnvelopeCollection = Nothing
                            ' Only the envelope of sequence number 1 is requested. Its UniqueID is
                            ' kept because the IMAP delete below works by unique ID, which stays
                            ' stable where sequence numbers can shift.
                            objEnvs = objIMAP4.GetEnvelopes("1", Quiksoft.EasyMail.IMAP4.MessageID.SequenceNumber)

                            For Each objEnv As Quiksoft.EasyMail.IMAP4.Envelope In objEnvs
                                objEnv.From.MoveNext()
                                strCurrentMessageID = objEnv.UniqueID.ToString
                            Next
                        Catch oEx As Exception
                            blnMessageError = True
                            blnLoopThroughMessages = False
                            WriteToDebugLog(Now & " >> Unable to process mail on IMAP server: " & oEx.Source & " - " & oEx.Message)
                        End Try

                    Case MAILINPROTOCOL.EWS
                        Try
                            ' A one-item view sorted by received time gives the oldest message, or
                            ' the newest in debug mode, where a single pass then ends the run.
                            Dim objView As New Microsoft.Exchange.WebServices.Data.ItemView(1)

                            If intDebug = 1 Then
                                objView.OrderBy.Add(Microsoft.Exchange.WebServices.Data.ItemSchema.DateTimeReceived, Microsoft.Exchange.WebServices.Data.SortDirection.Descending)
                            Else
                                objView.OrderBy.Add(Microsoft.Exchange.WebServices.Data.ItemSchema.DateTimeReceived, Microsoft.Exchange.WebServices.Data.SortDirection.Ascending)
                            End If
                            ' If the search returns no items, strCurrentMessageID keeps its value
                            ' from the last pass. The repeat check below then sees equal IDs and
                            ' stops the loop.
                            objEWSFindClientResults.Items.Clear()
                            objEWSFindClientResults = objEWS.FindItems(Microsoft.Exchange.WebServices.Data.WellKnownFolderName.Inbox, objView)
                            If objEWSFindClientResults.Items.Count > 0 Then strCurrentMessageID = objEWSFindClientResults.Items(0).Id.UniqueId
                        Catch oEx As Exception
                            blnMessageError = True
                            blnLoopThroughMessages = False
                            WriteToDebugLog(Now & " >> Unable to process mail on EWS server: " & oEx.Source & " - " & oEx.Message)
                        End Try

                End Select

                '// Only want to process a message once. So if the ID of message is the same as the previous message
                '// processed, must have failed to delete the message and will try to repeatedly process this message.
                '// This would create an infinite loop.
                If strPreviousMessageID = strCurrentMessageID And blnMessageError = False Then
                    ' A message that keeps its ID between passes was not deleted, for example
                    ' because the delete call failed. Stopping here prevents processing it again
                    ' and looping forever. On the first pass strPreviousMessageID is empty, so any
                    ' non-empty ID counts as new.
                    blnSendToProcessing = False
                    blnLoopThroughMessages = False
                    WriteToDebugLog(Now & " >> Detected previous message id: " & strPreviousMessageID)
                Else
                    WriteToDebugLog(Now & " >> Detected new message id: " & strCurrentMessageID)
                    ' The ID is recorded before processing, so a message whose processing or
                    ' deletion fails still counts as seen on the next pass.
                    strPreviousMessageID = strCurrentMessageID
                End If

                '// Get the email item
                If blnSendToProcessing Then
                    ' Set optimistically and cleared by the download Catch. It decides whether
                    ' fields are checked and the message is deleted.
                    blnMessageDownloaded = True
                    strMailSubject = ""
                    strAlternativeSubject = ""

                    WriteToDebugLog(Now & " >> Start processing mail " & strCurrentMessageID)

                    ' The raw message for POP3 and IMAP4 is held in memory. Both parsers below
                    ' read the same stream, which is why its position is rewound before each of
                    ' them.
                    Dim objEmailStream As New MemoryStream()

                    Try
                        WriteToDebugLog(Now & " >> Downloading email")

                        ' POP3 and IMAP4 both download message 1 into the stream and parse it. EWS
                        ' instead loads the item found by the search.
                        If intMailProtocol = MAILINPROTOCOL.POP3 Or intMailProtocol = MAILINPROTOCOL.IMAP4 Then
                            Select Case intMailProtocol
                                Case MAILINPROTOCOL.POP3
                                    objPOP3.DownloadMessage(1, objEmailStream)
                                Case MAILINPROTOCOL.IMAP4
                                    objIMAP4.DownloadMessage(1, Quiksoft.EasyMail.IMAP4.MessageID.SequenceNumber, objEmailStream)
                            End Select

                            '// create a new parse email 2.0 object to manipulate the file name so that it meets the naming convention, than create a new file from the string returned
                            '// This will check for invalid characters within the file name or path.
                            objEmailStream.Position = 0
                            ' The EasyMail parse object is what Process_StandardMail receives for
                            ' POP3 and IMAP4. For EWS it stays Nothing, or keeps the value from an
                            ' earlier pass.
                            objParseEmailMessage = New Quiksoft.EasyMail.Parse.EmailMessage(objEmailStream)

                            Try
                                ' MailBee is reset and reloaded for each message only to read a
                                ' second copy of the subject. Its failure is logged but does not
                                ' stop the message, and the parsed subject is used instead.
                                objEmailStream.Position = 0
                                objMailBee.Reset()
                                objMailBee.LoadMessage(objEmailStream)
                                strAlternativeSubject = objMailBee.Subject
                            Catch oEx As Exception
                                WriteToDebugLog(Now & " >> Error determining alternative subject: " & oEx.Source & " - " & oEx.Message)
                            End Try

                            ' Correct_Filename shapes the name built from the message ID, such as
                            ' message_123.eml. The same name is used by the temporary file cleanup
                            ' further down.
                            strFileName = Correct_Filename("message_" & strCurrentMessageID & ".eml")

                            Dim objStreamWriter As New MemoryStream()
                            objEmailStream.WriteTo(objStreamWriter)
                            objStreamWriter.Dispose()
                            objStreamWriter = Nothing

                        Else
                            ' The Item Class needs to be "IPM.Note". This does not work for meeting requests and calendar items!
                            objEWSEmailMessage = objEWSFindClientResults.Items(0)
                            ' The item from FindItems holds only summary properties. Load fetches
                            ' the full message, including the subject read below.
                            objEWSEmailMessage.Load()

                        End If

                    Catch oEx As Exception
                        ' A failed download stops the loop without deleting the message, so the
                        ' same message is tried again on the next run of this method.
                        blnMessageDownloaded = False
                        blnLoopThroughMessages = False
                        WriteToDebugLog(Now & " >> Unable to download message " & strCurrentMessageID)
                        WriteToDebugLog(Now & " >> " & oEx.Source & " - " & oEx.Message)
                        ' intDownloadRetries is class state that persists across runs. It counts
                        ' consecutive failures because every successful download sets it back to
                        ' 0.
                        intDownloadRetries += 1
                        WriteToDebugLog(Now & " >> Download Attempt No. " & intDownloadRetries.ToString)

                        ' With a limit of 3, the third consecutive failure sets the critical flag.
                        ' The check near the top of this method then shuts the service down on the
                        ' next run in which the flag is still set.
                        If intDownloadRetries >= intMaxDownloadRetries Then
                            blnCriticalError = True
                            strCriticalError = "Reached maximum number of message download retries - Service Will Be Stopped"
                        End If
                    End Try

                    If blnMessageDownloaded = True Then
                        ' Any successful download resets the consecutive failure count.
                        intDownloadRetries = 0
                        WriteToDebugLog(Now & " >> Message " & strCurrentMessageID & " has been downloaded. Checking fields")

                        Select Case intMailProtocol
                            Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4
                                ' The MailBee subject is preferred whenever it is non-empty. The
                                ' EasyMail subject is used only when MailBee failed or returned an
                                ' empty string.
                                If strAlternativeSubject <> "" Then
                                    strMailSubject = strAlternativeSubject
                                    WriteToDebugLog(Now & " >> Using alternative subject")
                                Else
                                    strMailSubject = objParseEmailMessage.Subject
                                    WriteToDebugLog(Now & " >> Using default subject")
                                End If

                            Case MAILINPROTOCOL.EWS
                                strMailSubject = objEWSEmailMessage.Subject
                        End Select

                        ' The subject is normalised before use: Nothing becomes an empty string
                        ' and tabs become spaces, so the length test and the string searches below
                        ' always get a string.
                        If strMailSubject Is Nothing Then strMailSubject = ""
                        strMailSubject = Replace(strMailSubject, vbTab, " ")
                        If intVerboseLogging > 0 Then
                            WriteToDebugLog(Now & " >> Mail Subject: " & strMailSubject)
                        End If

                        blnUndeliverable = False
                        strSubjectStart = ""

                        Try
                            ' Bounce detection compares the first 14 characters, which is exactly
                            ' the length of "Undeliverable:". A subject such as "Undeliverable:
                            ' Re: X" yields "Undeliverable:", while a shorter subject leaves
                            ' strSubjectStart empty.
                            If strMailSubject.Length >= 14 Then strSubjectStart = Trim(Mid(strMailSubject, 1, 14))
                        Catch oEx As Exception
                            WriteToDebugLog(Now & " >> Error when determining length of subject: " & oEx.Source & " - " & oEx.Message)
                            ' If the length test throws, the default invalid subject replaces the
                            ' subject passed on to processing.
                            strMailSubject = strDefaultInvalidSubject
                        End Try

                        ' A bounce is processed only when its subject still carries the call tag
                        ' prefix. The case-sensitive Binary comparison means a prefix changed in
                        ' case is not found.
                        If strSubjectStart = "Undeliverable:" Then
                            blnUndeliverable = True
                            intCallTagSubjectLoc = InStr(strMailSubject, oGlobalSettings.CallTagPrefix, CompareMethod.Binary)

                            If intCallTagSubjectLoc = 0 Then
                                intCallTagSubjectLoc = InStr(strMailSubject, oGlobalSettings.CallTagPrefix, CompareMethod.Binary)
                            End If

                            ' blnUndeliverable goes into Process_StandardMail so that it can treat
                            ' the message as a bounce of a tagged message.
                            If intCallTagSubjectLoc <> 0 Then
                                Call Process_StandardMail(intMailProtocol, objParseEmailMessage, objEWSEmailMessage, strLocalTempFolder, strMailSubject, blnUndeliverable)
                            Else
                                ' An untagged bounce is logged and skipped, but it still falls
                                ' through to the delete below, so it does not come back.
                                WriteToDebugLog(Now & " >> This is junk mail and does not need processing!")
                            End If
                        Else
                            Call Process_StandardMail(intMailProtocol, objParseEmailMessage, objEWSEmailMessage, strLocalTempFolder, strMailSubject, blnUndeliverable)
                        End If

                        WriteToDebugLog(Now & " >> About to delete the email from the mail server")
                        ' Every downloaded message is deleted once processing returns, whether it
                        ' was processed or skipped as junk. A failed delete is only logged, and
                        ' the repeat check on the next pass then stops the loop.
                        Select Case intMailProtocol
                            Case MAILINPROTOCOL.POP3
                                Try
                                    ' Under the POP3 standard, DELE only marks the message. It is
                                    ' removed when the session ends with QUIT, which is why the
                                    ' disconnect at the end of each pass matters before message 1
                                    ' is read again.
                                    objPOP3.DeleteMessage(1)
                                    WriteToDebugLog(Now & " >> Current email has been processed and deleted from the POP3 server")
                                Catch oEx As Exception
                                    WriteToDebugLog(Now & " >> Failed to delete the email from the POP3 server: " & oEx.Source & " - " & oEx.Message)
                                End Try
                            Case MAILINPROTOCOL.IMAP4
                                Try
                                    ' The delete uses the unique ID taken from the envelope.
                                    ' Expunge then removes the message so it no longer appears as
                                    ' sequence number 1.
                                    objIMAP4.DeleteMessages(strCurrentMessageID, Quiksoft.EasyMail.IMAP4.MessageID.UniqueID)
                                    objIMAP4.Expunge()
                                    WriteToDebugLog(Now & " >> Current email has been processed and deleted from the IMAP server")
                                Catch oEx As Exception
                                    WriteToDebugLog(Now & " >> Failed to delete the email from the IMAP server: " & oEx.Source & " - " & oEx.Message)
                                End Try
                            Case MAILINPROTOCOL.EWS
                                Try
                                    ' HardDelete removes the item outright instead of moving it to
                                    ' Deleted Items.
                                    objEWSEmailMessage.Delete(Microsoft.Exchange.WebServices.Data.DeleteMode.HardDelete)
                                    WriteToDebugLog(Now & " >> Current email has been processed and deleted from the EWS enabled server")
                                Catch oEx As Exception
                                    WriteToDebugLog(Now & " >> Failed to delete the email from the EWS enabled server: " & oEx.Source & " - " & oEx.Message)
                                End Try
                        End Select
                    End If

                    ' Clear the file
                    Try
                        ' The path is formed by plain concatenation, so strLocalTempFolder must
                        ' end with a path separator. The loop repeats until File.Exists reports
                        ' the file gone, and a Delete that throws ends it through the Catch.
                        Do While File.Exists(strLocalTempFolder & strFileName)
                            WriteToDebugLog(Now & " >> File " & strLocalTempFolder & strFileName & " still exists")
                            File.Delete(strLocalTempFolder & strFileName)
                        Loop
                        WriteToDebugLog(Now & " >> Temporary file has been deleted")
                    Catch oEx As Exception
                        WriteToDebugLog(Now & " >> Failed to delete temporary file: " & oEx.Source & " - " & oEx.Message)
                    End Try

                    ' The stream is created per message and disposed here whether or not the
                    ' download succeeded.
                    objEmailStream.Dispose()
                    objEmailStream = Nothing
                End If
            End If

            ' Runs on every pass, including passes that failed to log on. Errors are only logged,
            ' so the loop decision below is not affected.
            Select Case intMailProtocol
                Case MAILINPROTOCOL.POP3
                    Try
                        objPOP3.Disconnect()
                        WriteToDebugLog(Now & " >> Disconnect from the POP3 server")
                    Catch oEx As Exception
                        WriteToDebugLog(Now & " >> Error disconnecting from POP3 server: " & oEx.Source & " - " & oEx.Message)
                    End Try
                Case MAILINPROTOCOL.IMAP4
                    Try
                        objIMAP4.Logout()
                        WriteToDebugLog(Now & " >> Disconnect from the IMAP server")
                    Catch oEx As Exception
                        WriteToDebugLog(Now & " >> Error disconnecting from IMAP server: " & oEx.Source & " - " & oEx.Message)
                    End Try
                Case MAILINPROTOCOL.EWS
                    Try
                        ' EWS keeps no session to close. Clearing the process-wide certificate
                        ' callback restores default validation for other HTTPS calls in the
                        ' process.
                        ServicePointManager.ServerCertificateValidationCallback = Nothing
                        WriteToDebugLog(Now & " >> Disconnect from the EWS enabled server")
                    Catch oEx As Exception
                        WriteToDebugLog(Now & " >> Error disconnecting from EWS enabled server: " & oEx.Source & " - " & oEx.Message)
                    End Try
            End Select

            ' In debug mode only one pass runs, so a single message is handled per run.
            If intDebug = 1 Then
                Exit While
            End If
        End While

        ' The mail objects are created once per call and reused across passes, so they are
        ' released only after the loop ends.
        objSSL = Nothing
        objPOP3 = Nothing
        objIMAP4 = Nothing
        objMailBee.Dispose()
        objMailBee = Nothing
        objEWS = Nothing
        objEWSFindClientResults = Nothing
        objEWSEmailMessage = Nothing

        ' Runs once per call, whatever the outcome of the passes.
        Call UpdateDTStamp(1)

        ' intMessageCount comes from the last pass. In debug mode the service is stopped only when
        ' that pass found mail.
        If intDebug = 1 And intMessageCount > 0 Then
            WriteToDebugLog(Now & " >> Finished processing... Shutting down service.")
            OnStop()
        End If
    End Sub

End Class
