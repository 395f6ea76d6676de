' Sends outgoing mail and fax messages through the EasyMail SMTP component, and fills recipient
' lists for either an EasyMail message or an Exchange Web Services message. AddRecipients splits
' semicolon-separated lists and passes each entry through DecodeEmailAddress to get a display name
' and a bare address. SendFaxObject and SendEmailObject each set up one server and call
' ConnectToSMTPServer in a retry loop with a three-second pause after each failed attempt. They
' then log a header summary, give the message id a fresh GUID before its last "@", send, and
' disconnect. Failure text is shared through SendMailErrorMessage, which each send clears before
' connecting and which connection failures and caught send exceptions fill in. All logging goes
' through WriteToDebugLog, which writes only when LogFilename is set.
Option Strict OFF

Imports System.Security.Cryptography
Imports System.IO
Imports Quiksoft
Imports Quiksoft.EasyMail
Imports Quiksoft.EasyMail.SMTP
Imports Quiksoft.EasyMail.SSL
Imports AlreRen.belroLor.Library

''' <summary>
''' Holds the log target and the last send error between calls, so one instance is used for
''' configuration, sending and reading back the error text.
''' </summary>
Public Class MailOutUtils

#Region "versaSRS Library Properties"
    ''' <summary>
    ''' When empty or Nothing, WriteToDebugLog writes nothing, so every diagnostic line in this
    ''' class depends on this value being set.
    ''' </summary>
    Private strLogFilename As String
    Private strLogTable As String
    Private strStorageConnectionString As String
    ''' <summary>
    ''' Shared error slot: both send functions clear it before connecting, ConnectToSMTPServer sets
    ''' it on each failed attempt, and the send catch blocks overwrite it with the specific failure.
    ''' </summary>
    Private strSendMailErrorMessage As String

#End Region

#Region "Properties..."
    ''' <summary>
    ''' Must be set before sending if the connection attempts, header summary and send results are
    ''' to be logged.
    ''' </summary>
    Property LogFilename() As String
        Get
            Return strLogFilename
        End Get
        Set(ByVal value As String)
            strLogFilename = value
        End Set
    End Property


    Property LogTable() As String
        Get
            Return strLogTable
        End Get
        Set(ByVal value As String)
            strLogTable = value
        End Set
    End Property


    Property StorageConnectionString() As String
        Get
            Return strStorageConnectionString
        End Get
        Set(ByVal value As String)
            strStorageConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Read this after a send function returns False to learn why; any value set here is cleared by
    ''' the next send call.
    ''' </summary>
    Property SendMailErrorMessage() As String
        Get
            Return strSendMailErrorMessage
        End Get
        Set(ByVal value As String)
            strSendMailErrorMessage = value
        End Set
    End Property

#End Region

#Region "SMTP Functions..."

    ''' <summary>
    ''' When objEWSEmailMsg is not Nothing every recipient goes to it and objMsg is not touched, so
    ''' either object may be Nothing as long as the other path is chosen. The two targets take their
    ''' arguments in opposite order: the EWS Add gets name then address, while the EasyMail Add gets
    ''' address, name, then recipient type. In test mode each non-empty list is replaced as a whole
    ''' by strTestEmail, so the To, CC and BCC categories keep their presence but all go to the test
    ''' address, and an empty list stays empty.
    ''' </summary>
    Public Sub AddRecipients(ByRef objMsg As Quiksoft.EasyMail.SMTP.EmailMessage, ByRef objEWSEmailMsg As Microsoft.Exchange.WebServices.Data.EmailMessage, ByVal strToList As String, ByVal strCCList As String, ByVal strBCCList As String, ByVal blnTestMode As Boolean, ByVal strTestEmail As String)
        'Add recipients to the message object
        'This sub also handles changing email destinations if testmode is enabled
        'With multiple recipients using a semi-colon separator, add them each time...
        Dim strAddresses As String = ""
        ' Starting at -1 rather than 0 is what lets each Do Until loop run at least once, because
        ' 0 is the exit value; it has to be set back to -1 before each later list because the
        ' previous loop always ends with it at 0.
        Dim intSemicolonPos As Integer = -1
        Dim intAddressCount As Integer = 1

        'modify addresses if testmode is enabled
        If blnTestMode = True Then
            If strToList <> "" Then strToList = strTestEmail
            If strCCList <> "" Then strCCList = strTestEmail
            If strBCCList <> "" Then strBCCList = strTestEmail
        End If

        'Create message recipients
        'TO Recipients
        strAddresses = strToList
        ' Only a non-empty list is split; a Nothing string compares equal to "" in VB, so Nothing
        ' also adds no recipients.
        If Not IsDBNull(strAddresses) And strAddresses <> "" Then
            Do Until intSemicolonPos = 0
                ' InStr is 1-based and returns 0 when no semicolon remains, which is the loop's
                ' exit condition.
                intSemicolonPos = InStr(strAddresses, ";", CompareMethod.Text)
                If intSemicolonPos = 0 Then
                    ' Only one email specified, no semi-colon
                    If Not IsNothing(objEWSEmailMsg) Then
                        ' Display name first, address second, matching the EWS collection's
                        ' argument order.
                        objEWSEmailMsg.ToRecipients.Add(DecodeEmailAddress(strAddresses, True), DecodeEmailAddress(strAddresses, False))
                    Else
                        ' Address first, display name second, opposite to the EWS call.
                        objMsg.Recipients.Add(DecodeEmailAddress(strAddresses, False), DecodeEmailAddress(strAddresses, True), RecipientType.Primary)
                    End If
                ElseIf intSemicolonPos = Len(strAddresses) Then
                    'Last item in the list...remove add to collection and exit Do statement
                    If Not IsNothing(objEWSEmailMsg) Then
                        objEWSEmailMsg.ToRecipients.Add(DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), True), DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), False))
                    Else
                        objMsg.Recipients.Add(DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), False), DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), True), RecipientType.Primary)
                    End If
                    ' The text left is just the final entry plus its trailing separator, so the
                    ' loop is ended here instead of running again on an empty remainder.
                    intSemicolonPos = 0
                Else
                    'somewhere in the middle of the list
                    If Not IsNothing(objEWSEmailMsg) Then
                        objEWSEmailMsg.ToRecipients.Add(DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), True), DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), False))
                    Else
                        objMsg.Recipients.Add(DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), False), DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), True), RecipientType.Primary)
                    End If
                    ' Mid with the full length as the count simply takes everything after the
                    ' semicolon; asking for more characters than remain is allowed. Leading spaces
                    ' after the separator stay here and are trimmed by DecodeEmailAddress.
                    strAddresses = Mid(strAddresses, intSemicolonPos + 1, Len(strAddresses))
                End If
                intAddressCount = intAddressCount + 1
            Loop
        End If

        'CC Recipients
        strAddresses = strCCList
        ' Reset so the CC loop is entered; the To loop left this at 0.
        intSemicolonPos = -1
        intAddressCount = 1
        ' Same splitting as the To list, but added to CcRecipients on the EWS path and as
        ' CarbonCopy on the EasyMail path.
        If Not IsDBNull(strAddresses) And strAddresses <> "" Then
            Do Until intSemicolonPos = 0
                intSemicolonPos = InStr(strAddresses, ";", CompareMethod.Text)
                If intSemicolonPos = 0 Then
                    ' Only one email specified, no semi-colon
                    If Not IsNothing(objEWSEmailMsg) Then
                        objEWSEmailMsg.CcRecipients.Add(DecodeEmailAddress(strAddresses, True), DecodeEmailAddress(strAddresses, False))
                    Else
                        objMsg.Recipients.Add(DecodeEmailAddress(strAddresses, False), DecodeEmailAddress(strAddresses, True), RecipientType.CarbonCopy)
                    End If
                ElseIf intSemicolonPos = Len(strAddresses) Then
                    'Last item in the list...remove add to collection and exit Do statement
                    If Not IsNothing(objEWSEmailMsg) Then
                        objEWSEmailMsg.CcRecipients.Add(DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), True), DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), False))
                    Else
                        objMsg.Recipients.Add(DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), False), DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), True), RecipientType.CarbonCopy)
                    End If
                    intSemicolonPos = 0
                Else
                    'somewhere in the middle of the list
                    If Not IsNothing(objEWSEmailMsg) Then
                        objEWSEmailMsg.CcRecipients.Add(DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), True), DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), False))
                    Else
                        objMsg.Recipients.Add(DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), False), DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), True), RecipientType.CarbonCopy)
                    End If
                    strAddresses = Mid(strAddresses, intSemicolonPos + 1, Len(strAddresses))
                End If
                intAddressCount = intAddressCount + 1
            Loop
        End If

        'BCC Recipients
        strAddresses = strBCCList
        ' Reset again so the BCC loop is entered after the CC loop finished at 0.
        intSemicolonPos = -1
        intAddressCount = 1
        ' Same splitting again, going to BccRecipients or as BlindCarbonCopy.
        If Not IsDBNull(strAddresses) And strAddresses <> "" Then
            Do Until intSemicolonPos = 0
                intSemicolonPos = InStr(strAddresses, ";", CompareMethod.Text)
                If intSemicolonPos = 0 Then
                    ' Only one email specified, no semi-colon
                    If Not IsNothing(objEWSEmailMsg) Then
                        objEWSEmailMsg.BccRecipients.Add(DecodeEmailAddress(strAddresses, True), DecodeEmailAddress(strAddresses, False))
                    Else
                        objMsg.Recipients.Add(DecodeEmailAddress(strAddresses, False), DecodeEmailAddress(strAddresses, True), RecipientType.BlindCarbonCopy)
                    End If
                ElseIf intSemicolonPos = Len(strAddresses) Then
                    'Last item in the list...remove add to collection and exit Do statement
                    If Not IsNothing(objEWSEmailMsg) Then
                        objEWSEmailMsg.BccRecipients.Add(DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), True), DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), False))
                    Else
                        objMsg.Recipients.Add(DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), False), DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), True), RecipientType.BlindCarbonCopy)
                    End If
                    intSemicolonPos = 0
                Else
                    'somewhere in the middle of the list
                    If Not IsNothing(objEWSEmailMsg) Then
                        objEWSEmailMsg.BccRecipients.Add(DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), True), DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), False))
                    Else
                        objMsg.Recipients.Add(DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), False), DecodeEmailAddress(Left(strAddresses, intSemicolonPos - 1), True), RecipientType.BlindCarbonCopy)
                    End If
                    strAddresses = Mid(strAddresses, intSemicolonPos + 1, Len(strAddresses))
                End If
                intAddressCount = intAddressCount + 1
            Loop
        End If
    End Sub

    Public Function DecodeEmailAddress(ByVal strIn As String, ByVal blnDisplayName As Boolean) As String
        'Separate an email address in the form "Name <emailaddress>" or "emailaddress" into a name and an email address.
        'Return either the display name or email address depending on the value of blnDisplayName.
        Dim strDisplayName As String = ""
        ' Starts as the untrimmed input so that input without angle brackets falls back to the
        ' whole string as the address.
        Dim strAddress As String = strIn
        Dim intPos1 As Integer = -1
        Dim intPos2 As Integer = -1

        'Remove Spaces first...
        strIn = Trim(strIn)

        'Get email address from string...
        intPos1 = InStr(strIn, "<")
        intPos2 = InStr(strIn, ">")
        ' Both brackets must be found; with only one of them the fallback address is kept.
        If intPos1 <> 0 And intPos2 <> 0 Then
            ' Turns the ">" position into a character count between the brackets for Mid.
            intPos2 = intPos2 - (intPos1 + 1)
            strAddress = Trim(Mid(strIn, intPos1 + 1, intPos2))
        End If

        'Get name from string...
        intPos1 = InStr(strIn, """")
        ' strIn is overwritten from here on, so the semicolon test below sees only the name text
        ' when quotes were found, or the whole trimmed input when they were not.
        If intPos1 <> 0 Then
            strIn = Trim(Mid(strIn, intPos1 + 1, Len(strIn)))
            intPos1 = InStr(strIn, """")
            If intPos1 <> 0 Then
                strIn = Trim(Mid(strIn, 1, intPos1 - 1))
            End If
            strDisplayName = strIn
        Else
            'No Name specified...
            strDisplayName = ""
        End If

        ' A semicolon means more than one entry reached this function; the address is then
        ' returned even when the display name was asked for, and it is not trimmed here, unlike
        ' the normal return.
        If InStr(strIn, ";") <> 0 Then
            WriteToDebugLog(Now() & ">> Invalid string passed to 'DecodeEmailAddress' - Returning address only")
            DecodeEmailAddress = strAddress
        Else
            'Return just the display name if required
            If blnDisplayName Then
                DecodeEmailAddress = Trim(strDisplayName)
            Else
                DecodeEmailAddress = Trim(strAddress)
            End If
        End If

    End Function

    ''' <summary>
    ''' Uses one server built from the given settings. It returns True only when Send completes, and
    ''' returns False when every connection attempt fails or when one of the listed EasyMail
    ''' exceptions is raised. Any other exception closes and disposes the connection and is rethrown
    ''' to the caller, in which case the message reset below does not run.
    ''' </summary>
    Public Function SendFaxObject(ByRef objMsg As Quiksoft.EasyMail.SMTP.EmailMessage, ByVal strFaxSMTPServer As String, ByVal intFaxSMTPTimeout As Integer, ByVal intFaxSMTPPort As Integer, ByVal intFaxSMTPAuthentication As Integer, ByVal strFaxSMTPAccount As String, ByVal strFaxSMTPPassword As String, ByVal intFAXSMTPSSLTLS As Integer, ByVal blnFAXSMTPStartTLS As Boolean, ByVal blnSMTPLog As Boolean, ByVal strSMTPLogFileName As String, ByVal intSMTPRetries As Integer, ByVal blnResetMsgObj As Boolean) As Boolean

        'Send a fax
        Dim blnOK As Boolean = False
        Dim strMsgHeader As String = String.Empty
        Dim intCounter As Integer = 0

        ' Create an instance of the SMTP Object
        Dim oSMTP As New Quiksoft.EasyMail.SMTP.SMTP
        Dim oSSL As New Quiksoft.EasyMail.SSL.SSL

        'add SMTP Servers....
        oSMTP.SMTPServers.Add(strFaxSMTPServer)
        ' The SMTP object is new, so index 0 is always the server that was just added.
        oSMTP.SMTPServers(0).Timeout = intFaxSMTPTimeout
        oSMTP.SMTPServers(0).Port = intFaxSMTPPort
        oSMTP.SMTPServers(0).Account = strFaxSMTPAccount
        oSMTP.SMTPServers(0).Password = strFaxSMTPPassword
        ' Only 0, 1, 2 and 4 are mapped; 3 and any other value fall to no authentication.
        Select Case intFaxSMTPAuthentication
            Case 0 'None
                oSMTP.SMTPServers(0).AuthMode = SMTPAuthMode.None
            Case 1 'NTLM
                oSMTP.SMTPServers(0).AuthMode = SMTPAuthMode.NTLM
            Case 2 'Login
                oSMTP.SMTPServers(0).AuthMode = SMTPAuthMode.Login
            Case 4 'Kerberos
                oSMTP.SMTPServers(0).AuthMode = SMTPAuthMode.Kerberos
            Case Else
                oSMTP.SMTPServers(0).AuthMode = SMTPAuthMode.None
        End Select

        'TLS?
        Select Case intFAXSMTPSSLTLS
            Case 0
                oSSL.SecureProtocol = SecureProtocol.None
            Case 1
                oSSL.SecureProtocol = SecureProtocol.SSL2orSSL3
            Case 2
                oSSL.SecureProtocol = SecureProtocol.TLS
            Case 3
                oSSL.SecureProtocol = SecureProtocol.TLS1_0
            Case 4
                oSSL.SecureProtocol = SecureProtocol.TLS1_1
            Case 5
                oSSL.SecureProtocol = SecureProtocol.TLS1_2
        End Select
        ' Uses the same greater-than-zero test that ConnectToSMTPServer uses to choose a secure
        ' connection; a value above 5 sets no protocol in the Select above but still turns on
        ' StartTLS and a secure connect.
        If intFAXSMTPSSLTLS > 0 Then
            oSSL.StartTLS = blnFAXSMTPStartTLS
        End If

        ' Cleared before connecting so text from an earlier call does not survive a successful
        ' send.
        strSendMailErrorMessage = ""

        'Enable debug logging at SMTP component?
        If blnSMTPLog = True And strSMTPLogFileName <> "" Then
            ' The component log file is set only when the flag is on and a file name is given.
            oSMTP.LogFile = strSMTPLogFileName
        End If

        Dim intRetries As Integer = 0
        Dim blnConnectOK As Boolean = False
        ' ConnectToSMTPServer increments intRetries by reference, so this allows intSMTPRetries +
        ' 1 attempts: with 2 there are attempts at counts 0, 1 and 2. The sleep also follows the
        ' final failure, so three failed attempts take at least nine seconds. A negative value
        ' makes no attempt, and the function returns False with the error text still empty.
        While intRetries <= intSMTPRetries
            blnConnectOK = ConnectToSMTPServer(oSMTP, intFAXSMTPSSLTLS, oSSL, intRetries)
            If blnConnectOK = True Then
                Exit While
            End If
            System.Threading.Thread.Sleep(3000)
        End While

        ' No connection was opened, so the object is only disposed; the error text was already set
        ' by the last failed attempt.
        If blnConnectOK = False Then
            oSMTP.Dispose()
            Return blnOK
        Else
            WriteToDebugLog(Now() & ">> Connected to Fax SMTP server")
        End If

        'Log SMTP server activity
        strMsgHeader = "From: " & objMsg.From.Name & " <" & objMsg.From.Email & ">" & vbCrLf
        ' The header summary is only written to the debug log. The CType to Address gives access
        ' to each recipient's name and email for that line.
        For intCounter = 0 To (objMsg.Recipients.Count - 1)
            strMsgHeader = strMsgHeader & objMsg.Recipients(intCounter).Type.ToString() & ": " & CType(objMsg.Recipients(intCounter), Address).Name & " <" & CType(objMsg.Recipients(intCounter), Address).Email & ">" & vbCrLf
        Next
        strMsgHeader = strMsgHeader & "Subject: " & objMsg.Subject
        WriteToDebugLog(Now() & ">> Message to be sent: " & vbCrLf & strMsgHeader)

        ' Strip out any @'s before the last.  Encoders seen online (e.g. Airmail, Exchange Word Templates) support
        ' appending our message id's from earlier messages.  Our current versions of Easymail do not support multiple @s
        ' inside one message id, and the framework appears to throw an exception due to this.  Instead of stripping
        ' off everything but the last @, we try to protect chance cases by just making it a UUID.  This should be sufficently
        ' unique and prevent the loss of SMTP submit for these simple cases.
        Dim strMessageId As String = String.Empty
        Dim strSuffix As String = String.Empty
        Dim intLocation As Integer = 0
        Try
            strMessageId = objMsg.MessageID
            If strMessageId <> "" Then
                intLocation = InStrRev(strMessageId, "@", , CompareMethod.Text)
                If intLocation <> 0 Then
                    strSuffix = Mid(strMessageId, intLocation, strMessageId.Length - intLocation + 1)
                End If
            End If
            If strSuffix <> "" Then
                strMessageId = System.Guid.NewGuid().ToString + strSuffix
                objMsg.MessageID = strMessageId
            End If
        Catch ex As Exception
            WriteToDebugLog(Now() & ">> Failed To Modify MessageID: " & ex.Source & " - " & ex.Message)
        End Try

        'Send Fax...
        Try
            ' Send message...
            oSMTP.Send(objMsg)
            ' Set only after Send returns without an exception; every catch below leaves the
            ' result False.
            blnOK = True
            WriteToDebugLog(Now() & ">> Mail Queued OK for delivery by host " & strFaxSMTPServer)
            WriteToDebugLog(Now() & ">> Message ID: " & objMsg.MessageID.ToString())
        Catch mailException As LicenseException
            strSendMailErrorMessage = "VersaSRS License key error: " & mailException.Message
            WriteToDebugLog(Now() & ">> " & strSendMailErrorMessage)
            blnOK = False
        Catch mailException As FileIOException
            strSendMailErrorMessage = "File IO error: " & mailException.Message
            WriteToDebugLog(Now() & ">> " & strSendMailErrorMessage)
            blnOK = False
        Catch mailException As SMTPAuthenticationException
            strSendMailErrorMessage = "SMTP Authentication error: " & mailException.Message
            WriteToDebugLog(Now() & ">> " & strSendMailErrorMessage)
            blnOK = False
        Catch mailException As SMTPConnectionException
            strSendMailErrorMessage = "Connection error: " & mailException.Message
            WriteToDebugLog(Now() & ">> " & strSendMailErrorMessage)
            blnOK = False
        Catch mailException As SMTPProtocolException
            strSendMailErrorMessage = "SMTP protocol error: " & mailException.Message
            WriteToDebugLog(Now() & ">> " & strSendMailErrorMessage)
            blnOK = False
        Catch ex As Exception
            ' The rethrow skips the cleanup at the end of the function, so the connection is
            ' closed and disposed here first.
            oSMTP.Disconnect()
            oSMTP.Dispose()
            Throw
        End Try

        ' Runs whether or not the send succeeded, emptying the caller's message object, including
        ' its recipients and body parts, so it can be filled again for the next send.
        If blnResetMsgObj Then
            'Reset the message
            objMsg.Reset()
            objMsg.Recipients.Clear()
            objMsg.BodyParts.Clear()
        End If

        oSSL = Nothing

        ' Disconnect from SMTP server
        oSMTP.Disconnect()

        'Cleanup
        oSMTP.Dispose()
        oSMTP = Nothing

        'Return True for success
        Return blnOK

    End Function

    ''' <summary>
    ''' Works like SendFaxObject, with three differences: server, account and security settings can
    ''' come from the queue details, a Date header can be added, and every exception during Send is
    ''' caught and turned into a False return with the text in SendMailErrorMessage, so this
    ''' function does not rethrow send failures.
    ''' </summary>
    Public Function SendEmailObject(ByRef objMsg As Quiksoft.EasyMail.SMTP.EmailMessage, ByVal strSMTPServers As Array, ByVal intSMTPTimeout As Integer, ByVal intSMTPPort As Integer, ByVal intSMTPAuthenticationMode As Integer, ByVal strSMTPAccount As String, ByVal strSMTPPassword As String, ByVal intSMTPSSLTLS As Integer, ByVal blnSMTPStartTLS As Boolean, ByVal blnSMTPLog As Boolean, ByVal strSMTPLogFileName As String, ByVal strSMTPDateHeaderFormat As String, ByVal strSMTPDateHeaderTimeZone As String, ByVal intSMTPRetries As Integer, ByVal blnResetMsgObj As Boolean, Optional ByRef oQueueDetails As QueueDetails = Nothing) As Boolean

        'Send an SMTP mail
        Dim blnOK As Boolean = False
        Dim blnConnectOK As Boolean = False
        Dim strMsgHeader As String = String.Empty
        Dim intCounter As Integer = 0
        Dim strSMTPServer As String = String.Empty

        ' Create an instance of the SMTP Object
        Dim oSMTP As New Quiksoft.EasyMail.SMTP.SMTP
        Dim oSSL As New Quiksoft.EasyMail.SSL.SSL

        ' The queue settings replace the server list, account, password, port, authentication
        ' mode, SSL/TLS choice and StartTLS, but not the timeout, logging, retry count or date
        ' header settings passed in.
        If Not IsNothing(oQueueDetails) Then
            Dim oUtils1 As New utils1
            Dim oGlobalSettings As New GlobalSettings
            ' System settings are loaded only to read UNPWDEncryption, which decides below whether
            ' the queue password is decrypted.
            oGlobalSettings.LoadSysSettings()

            ' All four conditions must hold: SMTPStatus True, SMTPProtocol equal to 1, and
            ' non-empty server and account strings. The server string is split on commas, so
            ' "a.example,b.example" becomes two entries, and any space after a comma is kept.
            If (oQueueDetails.SMTPStatus = True And oQueueDetails.SMTPProtocol = 1) AndAlso (oQueueDetails.SMTPServers <> "" And oQueueDetails.SMTPAccount <> "") Then
                WriteToDebugLog(Now() & ">> Queue SMTP Enabled...")
                'User specified queue SMTP servers instead...

                strSMTPServers = oQueueDetails.SMTPServers.Split(","c)
                strSMTPAccount = oQueueDetails.SMTPAccount
                'use our decryption method if the SMTP password option is selected, otherwise, use inbuilt functionality here
                'so we dont break any customer VB.Net code.
                If oGlobalSettings.UNPWDEncryption = 1 Or oGlobalSettings.UNPWDEncryption = 2 Then
                    ' With UNPWDEncryption set to 1 or 2, the stored queue password is passed
                    ' through DecryptString before use; any other value uses it exactly as stored.
                    strSMTPPassword = oUtils1.DecryptString(oQueueDetails.SMTPPassword, "")
                Else
                    strSMTPPassword = oQueueDetails.SMTPPassword
                End If
                intSMTPPort = oQueueDetails.SMTPPort
                intSMTPAuthenticationMode = oQueueDetails.SMTPAuthentication
                intSMTPSSLTLS = oQueueDetails.SMTPSSLTLS
                blnSMTPStartTLS = oQueueDetails.SMTPStartTLS
            End If
        End If

        'add SMTP Servers....
        strSMTPServer = strSMTPServers(0)
        ' Only the first entry of the server array is used, and the rest are ignored. An empty
        ' array fails on the read just above, before any connection, and that exception goes
        ' straight to the caller.
        oSMTP.SMTPServers.Add(strSMTPServer)
        oSMTP.SMTPServers(0).Timeout = intSMTPTimeout
        oSMTP.SMTPServers(0).Port = intSMTPPort
        oSMTP.SMTPServers(0).Account = strSMTPAccount
        oSMTP.SMTPServers(0).Password = strSMTPPassword
        ' Same mapping as the fax path: 3 and any unlisted value mean no authentication.
        Select Case intSMTPAuthenticationMode
            Case 0 'None
                oSMTP.SMTPServers(0).AuthMode = SMTPAuthMode.None
            Case 1 'NTLM
                oSMTP.SMTPServers(0).AuthMode = SMTPAuthMode.NTLM
            Case 2 'Login
                oSMTP.SMTPServers(0).AuthMode = SMTPAuthMode.Login
            Case 4 'Kerberos
                oSMTP.SMTPServers(0).AuthMode = SMTPAuthMode.Kerberos
            Case Else
                oSMTP.SMTPServers(0).AuthMode = SMTPAuthMode.None
        End Select

        'TLS?
        Select Case intSMTPSSLTLS
            Case 0
                oSSL.SecureProtocol = SecureProtocol.None
            Case 1
                oSSL.SecureProtocol = SecureProtocol.SSL2orSSL3
            Case 2
                oSSL.SecureProtocol = SecureProtocol.TLS
            Case 3
                oSSL.SecureProtocol = SecureProtocol.TLS1_0
            Case 4
                oSSL.SecureProtocol = SecureProtocol.TLS1_1
            Case 5
                oSSL.SecureProtocol = SecureProtocol.TLS1_2
        End Select
        ' The greater-than-zero test matches ConnectToSMTPServer, so values above 5 still trigger
        ' a secure connect with no protocol chosen here.
        If intSMTPSSLTLS > 0 Then
            oSSL.StartTLS = blnSMTPStartTLS
        End If

        ' Cleared before connecting, as in the fax path.
        strSendMailErrorMessage = ""

        'Enable debug logging at SMTP component?
        If blnSMTPLog = True And strSMTPLogFileName <> "" Then
            oSMTP.LogFile = strSMTPLogFileName
        End If

        Dim intRetries As Integer = 0

        ' intRetries is advanced inside ConnectToSMTPServer, giving intSMTPRetries + 1 attempts
        ' with a three-second pause after each failure.
        While intRetries <= intSMTPRetries
            blnConnectOK = ConnectToSMTPServer(oSMTP, intSMTPSSLTLS, oSSL, intRetries)
            If blnConnectOK = True Then
                Exit While
            End If
            System.Threading.Thread.Sleep(3000)
        End While

        If blnConnectOK = False Then
            oSMTP.Dispose()
            Return blnOK
        Else
            WriteToDebugLog(Now() & ">> Connected to SMTP server")
        End If

        'Log SMTP server activity
        strMsgHeader = "From: " & objMsg.From.Name & " <" & objMsg.From.Email & ">" & vbCrLf
        ' The summary covers the sender, every recipient with its type, and the subject, and it is
        ' written only to the debug log.
        For intCounter = 0 To (objMsg.Recipients.Count - 1)
            strMsgHeader = strMsgHeader & objMsg.Recipients(intCounter).Type.ToString() & ": " & CType(objMsg.Recipients(intCounter), Address).Name & " <" & CType(objMsg.Recipients(intCounter), Address).Email & ">" & vbCrLf
        Next
        strMsgHeader = strMsgHeader & "Subject: " & objMsg.Subject
        WriteToDebugLog(Now() & ">> Message to be sent: " & vbCrLf & strMsgHeader)

        ' Strip out any @'s before the last.  Encoders seen online (e.g. Airmail, Exchange Word Templates) support
        ' appending our message id's from earlier messages.  Our current versions of Easymail do not support multiple @s
        ' inside one message id, and the framework appears to throw an exception due to this.  Instead of stripping
        ' off everything but the last @, we try to protect chance cases by just making it a UUID.  This should be sufficently
        ' unique and prevent the loss of SMTP submit for these simple cases.
        Dim strMessageId As String = ""
        Dim strSuffix As String = ""
        Dim intLocation As Integer = 0
        Try
            ' Same message id rewrite as the fax path: a new GUID plus everything from the last
            ' "@" onward, and a failure is logged without stopping the send.
            strMessageId = objMsg.MessageID
            If strMessageId <> "" Then
                intLocation = InStrRev(strMessageId, "@", , CompareMethod.Text)
                If intLocation <> 0 Then
                    strSuffix = Mid(strMessageId, intLocation, strMessageId.Length - intLocation + 1)
                End If
            End If
            If strSuffix <> "" Then
                strMessageId = System.Guid.NewGuid().ToString + strSuffix
                objMsg.MessageID = strMessageId
            End If
        Catch ex As Exception
            WriteToDebugLog(Now() & ">> Failed To Modify MessageID: " & ex.Source & " - " & ex.Message)
        End Try

        ' If the date header format is not specified, Easymail will add this header when sent.
        If strSMTPDateHeaderFormat <> "" Then
            ' The header value is the current time in the given format, then a space and the
            ' trimmed time zone; with format "HH:mm" and zone " +0100 " it reads like "14:05
            ' +0100". An empty zone leaves a trailing space, and a failure here is logged while
            ' the send continues.
            Try
                objMsg.OptionFlags = OptionFlags.set
                ' Set the date correctly to the send time (no need to specify date header version anymore, we now always dynamically generate it)
                Dim oCustomHeader As New CustomHeader
                oCustomHeader.Name = "Date"
                oCustomHeader.Value = Format(Now(), strSMTPDateHeaderFormat) & " " & Trim(strSMTPDateHeaderTimeZone)
                objMsg.CustomHeaders.Add(oCustomHeader)

            Catch ex As Exception
                WriteToDebugLog(Now() & ">> Failed To Modify Message Header Date: " & ex.Source & " - " & ex.Message)
            End Try
        End If

        'Send the Email...
        Try

            ' Always ensure that encoding is UTF-8
            objMsg.CharsetEncoding = System.Text.Encoding.GetEncoding("UTF-8")

            ' Send message...
            oSMTP.Send(objMsg)
            blnOK = True

            ' After a queue override this logs the queue's first server, because the server array
            ' was replaced.
            WriteToDebugLog(Now() & ">> Mail Queued OK for delivery by host " & strSMTPServers(0))

            WriteToDebugLog(Now() & ">> Message ID: " & objMsg.MessageID.ToString())
        Catch mailException As LicenseException
            strSendMailErrorMessage = "versaSRS License key error: " & mailException.Message
            WriteToDebugLog(Now() & ">> " & strSendMailErrorMessage)
            blnOK = False
        Catch mailException As FileIOException
            strSendMailErrorMessage = "File IO error: " & mailException.Message
            WriteToDebugLog(Now() & ">> " & strSendMailErrorMessage)
            blnOK = False
        Catch mailException As SMTPAuthenticationException
            strSendMailErrorMessage = "SMTP Authentication error: " & mailException.Message
            WriteToDebugLog(Now() & ">> " & strSendMailErrorMessage)
            blnOK = False
        Catch mailException As SMTPConnectionException
            strSendMailErrorMessage = "Connection error: " & mailException.Message
            WriteToDebugLog(Now() & ">> " & strSendMailErrorMessage)
            blnOK = False
        Catch mailException As SMTPProtocolException
            strSendMailErrorMessage = "SMTP protocol error: " & mailException.Message
            WriteToDebugLog(Now() & ">> " & strSendMailErrorMessage)
            blnOK = False
        Catch ex As Exception
            ' Unlike the fax path, other exceptions are recorded with source, message and stack
            ' trace and end as a False return, so the disconnect and dispose below always run once
            ' a connection has been made.
            strSendMailErrorMessage = "SMTP Error: " & ex.Source & " - " & ex.Message & vbCrLf & ex.StackTrace
            WriteToDebugLog(Now() & ">> " & strSendMailErrorMessage)
            blnOK = False
        End Try

        ' Reset message object (for attachments support)... set in queue settings
        If blnResetMsgObj Then
            'Reset the message
            objMsg.Reset()
            ' Runs after both success and failure, emptying the caller's message so attachments
            ' and recipients from this send do not carry into the next.
            objMsg.Recipients.Clear()
            objMsg.BodyParts.Clear()
        End If

        oSSL = Nothing

        ' Disconnect from SMTP server
        oSMTP.Disconnect()

        ' Cleanup
        oSMTP.Dispose()
        oSMTP = Nothing

        'Return True for success
        Return blnOK
    End Function

    ''' <summary>
    ''' Makes exactly one connection attempt and returns True only if Connect does not throw. It
    ''' increments the caller's counter through ByRef, which is the only thing that moves both send
    ''' loops toward their limit. On any exception it stores and logs the failure text and returns
    ''' False rather than throwing.
    ''' </summary>
    Public Function ConnectToSMTPServer(ByRef objSMTP As Quiksoft.EasyMail.SMTP.SMTP, ByRef intSMTPSSLTLS As Integer, ByRef objSSL As Quiksoft.EasyMail.SSL.SSL, ByRef intRetries As Integer) As Boolean
        Dim blnConnectOK As Boolean = False
        Try
            ' The retry number is logged before the increment, so the first retry is logged as 1.
            If intRetries > 0 Then
                WriteToDebugLog(Now & ">> Retry to connect to SMTP server (" & intRetries.ToString & ")")
            End If
            ' Without this increment the callers' while loops would never reach their limit while
            ' the server keeps refusing connections.
            intRetries = intRetries + 1
            WriteToDebugLog(Now & ">> Trying to connect to SMTP Server: " & objSMTP.SMTPServers(0).Name & ", Account: " & objSMTP.SMTPServers(0).Account)

            ' A positive setting connects through the SSL object's interface, which carries the
            ' protocol and StartTLS choices made by the caller.
            If intSMTPSSLTLS > 0 Then
                WriteToDebugLog(Now & ">> SSL / TLS Enabled")
                objSMTP.Connect(objSSL.GetInterface)
            Else
                objSMTP.Connect()
            End If

            blnConnectOK = True
        Catch ex As Exception
            blnConnectOK = False
            ' This text stays in SendMailErrorMessage if every attempt fails, and it is what the
            ' caller reads when a send returns False without a send exception.
            strSendMailErrorMessage = "Failed to connect to SMTP server: " & ex.Source & " - " & ex.Message
            WriteToDebugLog(Now() & ">> Failed to connect to SMTP server: " & ex.Source & " - " & ex.Message)
        End Try
        Return blnConnectOK
    End Function

#End Region

#Region "Logging Functions..."
    ''' <summary>
    ''' Callers put the timestamp in the message themselves. With no log file name set, which
    ''' includes Nothing because it compares equal to "", every message is dropped.
    ''' </summary>
    Sub WriteToDebugLog(ByVal strMessage As String)
        If strLogFilename <> "" Then
            'Append the message to our SRS Log file
            AlreRen.belroLor.Library.Logging.WriteToLogFile(strLogFilename, strMessage)
        End If
    End Sub

#End Region


End Class
