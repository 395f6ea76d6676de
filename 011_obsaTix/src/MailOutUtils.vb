' Builds and sends mail through the EasyMail SMTP library, and fills recipient lists on either an
' EasyMail message or an Exchange Web Services message. AddRecipients splits semicolon-separated
' To, CC and BCC strings and passes each piece through DecodeEmailAddress to get the address and
' the display name. SendEmailObject and SendFaxObject set up one SMTP server, call
' ConnectToSMTPServer in a retry loop, give the message a fresh ID, send it and then disconnect;
' the general send also sets UTF-8 and an optional Date header. Every method logs through
' WriteToDebugLog, which writes only when LogFilename is set, and failures leave their text in
' SendMailErrorMessage for the caller to read after a False result.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO

''' <summary>
''' State lives in instance fields, so the error text of one send is overwritten by the next send on
''' the same instance.
''' </summary>
Public Class MailOutUtils

    '-----------------------------
    'Member Vars.
    '-----------------------------
    Private strLogFilename As String

    ' Other member vars
    Private strLogTable As String
    Private strStorageConnectionString As String
    ''' <summary>
    ''' Cleared at the start of each send and filled by ConnectToSMTPServer or the send error
    ''' handlers, so after a False return it holds the reason. It stays empty when no connection
    ''' attempt was made, as with a negative retry count.
    ''' </summary>
    Private strSendMailErrorMessage As String

#Region "Properties"
    ' Properties
    Public Property LogFilename() As String
        Get
            Return strLogFilename
        End Get
        Set(ByVal value As String)
            strLogFilename = value
        End Set
    End Property

    Public Property LogTable() As String
        Get
            Return strLogTable
        End Get
        Set(ByVal value As String)
            strLogTable = value
        End Set
    End Property

    Public Property StorageConnectionString() As String
        Get
            Return strStorageConnectionString
        End Get
        Set(ByVal value As String)
            strStorageConnectionString = value
        End Set
    End Property

    Public Property SendMailErrorMessage() As String
        Get
            Return strSendMailErrorMessage
        End Get
        Set(ByVal value As String)
            strSendMailErrorMessage = value
        End Set
    End Property

#End Region

#Region "Public Methods"


    ''' <summary>
    ''' Fills To, CC and BCC of one message only: when objEWSEmailMsg is not Nothing every recipient
    ''' goes to it and objMsg is left alone, otherwise objMsg receives them and must not be Nothing.
    ''' Each list is a semicolon-separated string of entries such as "Name" &lt;addr&gt;, and each
    ''' entry is split into name and address by DecodeEmailAddress.
    ''' </summary>
    Public Sub AddRecipients(ByRef objMsg As Quiksoft.EasyMail.SMTP.EmailMessage,
                             ByRef objEWSEmailMsg As Microsoft.Exchange.WebServices.Data.EmailMessage,
                             ByVal strToList As String,
                             ByVal strCCList As String,
                             ByVal strBCCList As String,
                             ByVal blnTestMode As Boolean,
                             ByVal strTestEmail As String)

        Dim strRecipientList As String = ""
        Dim intFoundPos As Integer = -1
        Dim intCount As Integer = 1

        ' Overwrite recipients with test email address in test mode
        If blnTestMode = True Then
            If strToList <> "" Then
                strToList = strTestEmail
            End If
            If strCCList <> "" Then
                strCCList = strTestEmail
            End If
            If strBCCList <> "" Then
                strBCCList = strTestEmail
            End If
        End If

        ' Add To recipients
        strRecipientList = strToList
        ' An empty or Nothing list skips the loop, since Nothing compares equal to "" in Visual
        ' Basic.
        If (Not IsDBNull(strRecipientList) And strRecipientList <> "") Then
            ' intFoundPos starts at -1 so the loop runs at least once; it ends when no semicolon
            ' is left or a trailing semicolon is reached. Trace: "a@x;b@y" finds ";" at 4, adds
            ' "a@x" and keeps "b@y"; the next pass finds none, adds "b@y" and stops.
            Do While intFoundPos <> 0
                intFoundPos = InStr(strRecipientList, ";", CompareMethod.Text)

                If intFoundPos = 0 Then
                    ' One email address only
                    If (Not IsNothing(objEWSEmailMsg)) Then
                        ' The EWS collection gets the display name first and the address second,
                        ' while EasyMail's Recipients.Add gets the address first, then the name,
                        ' then the recipient type; that is why the True and False arguments are
                        ' swapped between the two branches.
                        objEWSEmailMsg.ToRecipients.Add(DecodeEmailAddress(strRecipientList, True), DecodeEmailAddress(strRecipientList, False))
                    Else
                        objMsg.Recipients.Add(DecodeEmailAddress(strRecipientList, False), DecodeEmailAddress(strRecipientList, True), Quiksoft.EasyMail.SMTP.RecipientType.To)
                    End If
                Else
                    ' A semicolon at the last position means the list ended with ";", as in
                    ' "a@x;": the text before it is added and intFoundPos is forced to 0, so the
                    ' loop stops instead of reading an empty remainder.
                    If intFoundPos = Len(strRecipientList) Then
                        ' Last recipient in seq.
                        If (Not IsNothing(objEWSEmailMsg)) Then
                            objEWSEmailMsg.ToRecipients.Add(DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), True), DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), False))
                        Else
                            objMsg.Recipients.Add(DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), False), DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), True), Quiksoft.EasyMail.SMTP.RecipientType.To)
                        End If
                        intFoundPos = 0
                    Else
                        If (Not IsNothing(objEWSEmailMsg)) Then
                            objEWSEmailMsg.ToRecipients.Add(DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), True), DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), False))
                        Else
                            objMsg.Recipients.Add(DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), False), DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), True), Quiksoft.EasyMail.SMTP.RecipientType.To)
                        End If

                        ' Keeps only the text after the semicolon; passing the full length as the
                        ' count makes Mid return the whole rest of the string.
                        strRecipientList = Mid(strRecipientList, intFoundPos + 1, Len(strRecipientList))
                    End If
                End If

                intCount = intCount + 1
            Loop
        End If

        ' Add CC recipients
        strRecipientList = strCCList
        ' Both counters are reset before each list so the CC pass starts a fresh loop; the CC and
        ' BCC blocks repeat the To logic with only the collection or RecipientType changed.
        intFoundPos = -1
        intCount = 1
        If (Not IsDBNull(strRecipientList) And strRecipientList <> "") Then
            Do While intFoundPos <> 0
                intFoundPos = InStr(strRecipientList, ";", CompareMethod.Text)

                If intFoundPos = 0 Then
                    ' One email address only
                    If (Not IsNothing(objEWSEmailMsg)) Then
                        objEWSEmailMsg.CcRecipients.Add(DecodeEmailAddress(strRecipientList, True), DecodeEmailAddress(strRecipientList, False))
                    Else
                        objMsg.Recipients.Add(DecodeEmailAddress(strRecipientList, False), DecodeEmailAddress(strRecipientList, True), Quiksoft.EasyMail.SMTP.RecipientType.CC)
                    End If
                Else
                    If intFoundPos = Len(strRecipientList) Then
                        ' Last recipient in seq.
                        If (Not IsNothing(objEWSEmailMsg)) Then
                            objEWSEmailMsg.CcRecipients.Add(DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), True), DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), False))
                        Else
                            objMsg.Recipients.Add(DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), False), DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), True), Quiksoft.EasyMail.SMTP.RecipientType.CC)
                        End If


                        intFoundPos = 0
                    Else
                        If (Not IsNothing(objEWSEmailMsg)) Then
                            objEWSEmailMsg.CcRecipients.Add(DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), True), DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), False))
                        Else
                            objMsg.Recipients.Add(DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), False), DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), True), Quiksoft.EasyMail.SMTP.RecipientType.CC)
                        End If

                        strRecipientList = Mid(strRecipientList, intFoundPos + 1, Len(strRecipientList))
                    End If
                End If

                intCount = intCount + 1
            Loop
        End If

        ' Add BCC recipients
        strRecipientList = strBCCList
        intFoundPos = -1
        intCount = 1
        If (Not IsDBNull(strRecipientList) And strRecipientList <> "") Then
            Do While intFoundPos <> 0
                intFoundPos = InStr(strRecipientList, ";", CompareMethod.Text)

                If intFoundPos = 0 Then
                    ' One email address only
                    If (Not IsNothing(objEWSEmailMsg)) Then
                        objEWSEmailMsg.BccRecipients.Add(DecodeEmailAddress(strRecipientList, True), DecodeEmailAddress(strRecipientList, False))
                    Else
                        objMsg.Recipients.Add(DecodeEmailAddress(strRecipientList, False), DecodeEmailAddress(strRecipientList, True), Quiksoft.EasyMail.SMTP.RecipientType.Bcc)
                    End If
                Else
                    If intFoundPos = Len(strRecipientList) Then
                        ' Last recipient in seq.
                        If (Not IsNothing(objEWSEmailMsg)) Then
                            objEWSEmailMsg.BccRecipients.Add(DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), True), DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), False))
                        Else
                            objMsg.Recipients.Add(DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), False), DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), True), Quiksoft.EasyMail.SMTP.RecipientType.Bcc)
                        End If
                        intFoundPos = 0
                    Else
                        If (Not IsNothing(objEWSEmailMsg)) Then
                            objEWSEmailMsg.BccRecipients.Add(DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), True), DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), False))
                        Else
                            objMsg.Recipients.Add(DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), False), DecodeEmailAddress(Left(strRecipientList, intFoundPos - 1), True), Quiksoft.EasyMail.SMTP.RecipientType.Bcc)
                        End If

                        strRecipientList = Mid(strRecipientList, intFoundPos + 1, Len(strRecipientList))
                    End If
                End If

                intCount = intCount + 1
            Loop
        End If

    End Sub

    ' Return email address from a string properly formatted as "Display name" <Email address>
    Public Function DecodeEmailAddress(ByVal strIn As String, ByVal blnDisplayName As Boolean) As String
        Dim strOut As String = ""
        Dim strAddress As String = strIn
        Dim intLen As Integer = -1
        Dim intPos As Integer = -1

        strIn = Trim(strIn)

        intPos = InStr(strIn, "<")
        intLen = InStr(strIn, ">")
        ' Both brackets must be present; their order is not checked.
        If intPos <> 0 And intLen <> 0 Then
            intLen = intLen - (intPos + 1)
            strAddress = Trim(Mid(strIn, intPos + 1, intLen))
        End If

        ' With no double quote at all the display name is empty, even if text stands before "<".
        intPos = InStr(strIn, """")
        If intPos <> 0 Then
            ' Takes everything after the first quote; a second quote then cuts the name there, and
            ' without one the rest of the text after the first quote becomes the name.
            strIn = Trim(Mid(strIn, intPos + 1, Len(strIn)))
            intPos = InStr(strIn, """")
            If intPos <> 0 Then
                strIn = Trim(Mid(strIn, 1, intPos - 1))
            End If
            strOut = strIn
        Else
            strOut = ""
        End If

        ' After the quote pass strIn holds either the extracted name or, with no quotes, the whole
        ' trimmed input. A semicolon in it means several entries were passed at once, so only the
        ' address part is returned and the name request is ignored; AddRecipients never reaches
        ' this because it splits at semicolons first.
        If InStr(strIn, ";") > 0 Then
            WriteToDebugLog(Now & ">> " & "Invalid string passed to 'DecodeEmailAddress' - Returning address only")
            Return strAddress
        End If

        If blnDisplayName = True Then
            Return Trim(strOut)
        Else
            Return Trim(strAddress)
        End If

    End Function

    ''' <summary>
    ''' Sends an already built EasyMail message through a single host and returns True only when
    ''' Send completes; with blnResetMsgObj the ByRef message is emptied afterwards for reuse.
    ''' Unlike SendEmailObject it takes one host name and leaves the charset and Date header
    ''' untouched.
    ''' </summary>
    Public Function SendFaxObject(ByRef objMsg As Quiksoft.EasyMail.SMTP.EmailMessage,
                                  ByVal strFaxSMTPServer As String,
                                  ByVal intFaxSMTPTimeout As Integer,
                                  ByVal intFaxSMTPPort As Integer,
                                  ByVal intFaxSMTPAuthentication As Integer,
                                  ByVal strFaxSMTPAccount As String,
                                  ByVal strFaxSMTPPassword As String,
                                  ByVal intFAXSMTPSSLTLS As Integer,
                                  ByVal blnFAXSMTPStartTLS As Boolean,
                                  ByVal blnSMTPLog As Boolean,
                                  ByVal strSMTPLogFileName As String,
                                  ByVal intSMTPRetries As Integer,
                                  ByVal blnResetMsgObj As Boolean) As Boolean

        Dim blnResult As Boolean = False
        Dim strMsgInfo As String = String.Empty
        Dim intCount As Integer = 0
        ' Created per call, so no connection is kept between sends.
        Dim objSMTP As New Quiksoft.EasyMail.SMTP.SMTP
        Dim objSSL As New Quiksoft.EasyMail.SSL.SSL

        ' Server settings
        objSMTP.SMTPServers.Add(strFaxSMTPServer)
        ' Timeout, port, account and password all go to index 0, the server added just above.
        objSMTP.SMTPServers(0).Timeout = intFaxSMTPTimeout
        objSMTP.SMTPServers(0).Port = intFaxSMTPPort
        objSMTP.SMTPServers(0).Account = strFaxSMTPAccount
        objSMTP.SMTPServers(0).Password = strFaxSMTPPassword

        ' Authentication codes: 0 none, 1 NTLM, 2 login, 4 Kerberos; 3 and any other value fall
        ' back to no authentication.
        Select Case intFaxSMTPAuthentication
            Case 0
                objSMTP.SMTPServers(0).AuthMode = Quiksoft.EasyMail.SMTP.SMTPAuthMode.None
            Case 1
                objSMTP.SMTPServers(0).AuthMode = Quiksoft.EasyMail.SMTP.SMTPAuthMode.NTLM
            Case 2
                objSMTP.SMTPServers(0).AuthMode = Quiksoft.EasyMail.SMTP.SMTPAuthMode.Login
            Case 4
                objSMTP.SMTPServers(0).AuthMode = Quiksoft.EasyMail.SMTP.SMTPAuthMode.Kerberos
            Case Else
                objSMTP.SMTPServers(0).AuthMode = Quiksoft.EasyMail.SMTP.SMTPAuthMode.None
        End Select

        ' SSL / TLS settings
        Select Case intFAXSMTPSSLTLS
            Case 0
                objSSL.SecureProtocol = Quiksoft.EasyMail.SSL.SecureProtocol.None
            Case 1
                objSSL.SecureProtocol = Quiksoft.EasyMail.SSL.SecureProtocol.SSL2orSSL3
            Case 2
                objSSL.SecureProtocol = Quiksoft.EasyMail.SSL.SecureProtocol.TLS
            Case 3
                objSSL.SecureProtocol = Quiksoft.EasyMail.SSL.SecureProtocol.TLS1_0
            Case 4
                objSSL.SecureProtocol = Quiksoft.EasyMail.SSL.SecureProtocol.TLS1_1
            Case 5
                objSSL.SecureProtocol = Quiksoft.EasyMail.SSL.SecureProtocol.TLS1_2
        End Select

        ' StartTLS is copied only when SSL is enabled, so with code 0 the flag is ignored.
        If intFAXSMTPSSLTLS > 0 Then objSSL.StartTLS = blnFAXSMTPStartTLS

        ' Cleared before connecting so text from an earlier call does not survive; a failed
        ' connection fills it again.
        strSendMailErrorMessage = ""

        ' The library's own protocol log is turned on only when both the flag and a file name are
        ' given.
        If blnSMTPLog And strSMTPLogFileName <> "" Then objSMTP.LogFile = strSMTPLogFileName

        ' Connect to server
        Dim intRetries As Integer = 0
        Dim blnConnected As Boolean = False
        ' intRetries is advanced inside ConnectToSMTPServer through ByRef, which is what ends the
        ' loop. With intSMTPRetries = 2 up to three attempts are made (counter 0, 1, 2), with a
        ' 3-second pause after each failure, including the last; a negative value makes no attempt
        ' and returns False.
        Do Until intRetries > intSMTPRetries
            blnConnected = ConnectToSMTPServer(objSMTP, intFAXSMTPSSLTLS, objSSL, intRetries)
            If blnConnected Then
                Exit Do
            End If
            System.Threading.Thread.Sleep(3000)
        Loop

        ' On failure the SMTP object is disposed without Disconnect, since no connection was made.
        If Not blnConnected Then
            objSMTP.Dispose()
            Return blnResult
        Else
            WriteToDebugLog(Now & ">> Connected to Fax SMTP server")

            ' Sender, each recipient with its type, and the subject are logged before sending.
            strMsgInfo = "From: " & objMsg.From.Name & " <" & objMsg.From.Email & ">" & vbCrLf
            For intCount = 0 To objMsg.Recipients.Count - 1
                strMsgInfo = strMsgInfo & objMsg.Recipients(intCount).Type.ToString() & ": " & objMsg.Recipients(intCount).Name & " <" & objMsg.Recipients(intCount).Email & ">" & vbCrLf
            Next
            strMsgInfo = strMsgInfo & "Subject: " & objMsg.Subject
            WriteToDebugLog(Now & ">> Message to be sent: " & vbCrLf & strMsgInfo)

            ' Make the message ID unique
            Dim strMessageID As String = String.Empty
            Dim strDomain As String = String.Empty
            Dim intAtPos As Integer = 0
            Try
                strMessageID = objMsg.MessageID
                If strMessageID <> "" Then
                    intAtPos = InStrRev(strMessageID, "@", -1, CompareMethod.Text)
                    If intAtPos <> 0 Then strDomain = Mid(strMessageID, intAtPos, strMessageID.Length - intAtPos + 1)
                End If
                If strDomain <> "" Then
                    strMessageID = System.Guid.NewGuid().ToString() & strDomain
                    objMsg.MessageID = strMessageID
                End If
            Catch ex As Exception
                WriteToDebugLog(Now & ">> Failed To Modify MessageID: " & ex.Source & " - " & ex.Message)
            End Try

            ' Send message
            Try
                ' Only the five EasyMail exception types below are handled. Any other exception
                ' closes the connection and leaves this method, so the reset that follows is skipped.
                objSMTP.Send(objMsg)
                ' True only means Send returned without an exception.
                blnResult = True
                WriteToDebugLog(Now & ">> Mail Queued OK for delivery by host " & strFaxSMTPServer)
                WriteToDebugLog(Now & ">> Message ID: " & objMsg.MessageID.ToString())
            Catch exLicense As Quiksoft.EasyMail.SMTP.LicenseException
                strSendMailErrorMessage = "VersaSRS License key error: " & exLicense.Message
                WriteToDebugLog(Now & ">> " & strSendMailErrorMessage)
                blnResult = False
            Catch exFileIO As Quiksoft.EasyMail.SMTP.FileIOException
                strSendMailErrorMessage = "File IO error: " & exFileIO.Message
                WriteToDebugLog(Now & ">> " & strSendMailErrorMessage)
                blnResult = False
            Catch exAuth As Quiksoft.EasyMail.SMTP.SMTPAuthenticationException
                strSendMailErrorMessage = "SMTP Authentication error: " & exAuth.Message
                WriteToDebugLog(Now & ">> " & strSendMailErrorMessage)
                blnResult = False
            Catch exConnection As Quiksoft.EasyMail.SMTP.SMTPConnectionException
                strSendMailErrorMessage = "Connection error: " & exConnection.Message
                WriteToDebugLog(Now & ">> " & strSendMailErrorMessage)
                blnResult = False
            Catch exProtocol As Quiksoft.EasyMail.SMTP.SMTPProtocolException
                strSendMailErrorMessage = "SMTP protocol error: " & exProtocol.Message
                WriteToDebugLog(Now & ">> " & strSendMailErrorMessage)
                blnResult = False
            Catch ex As Exception
                objSMTP.Disconnect()
                objSMTP.Dispose()
                Throw
            End Try

            ' The reset runs whether or not the send worked, so a caller that retries must rebuild
            ' the message.
            If blnResetMsgObj Then
                objMsg.Reset()
                objMsg.Recipients.Clear()
                objMsg.BodyParts.Clear()
            End If

            ' Disconnect and Dispose release the connection; setting the locals to Nothing only
            ' drops this method's references.
            objSSL = Nothing
            objSMTP.Disconnect()
            objSMTP.Dispose()
            objSMTP = Nothing

            Return blnResult
        End If

    End Function

    ''' <summary>
    ''' Same flow as SendFaxObject, but takes an array of servers of which only the first element is
    ''' used; an empty array raises an index error before anything is sent. It also can add a Date
    ''' header and sets UTF-8 before sending.
    ''' </summary>
    Public Function SendEmailObject(ByRef objMsg As Quiksoft.EasyMail.SMTP.EmailMessage,
                                    ByVal strSMTPServers() As String,
                                    ByVal intSMTPTimeout As Integer,
                                    ByVal intSMTPPort As Integer,
                                    ByVal intSMTPAuthenticationMode As Integer,
                                    ByVal strSMTPAccount As String,
                                    ByVal strSMTPPassword As String,
                                    ByVal intSMTPSSLTLS As Integer,
                                    ByVal blnSMTPStartTLS As Boolean,
                                    ByVal blnSMTPLog As Boolean,
                                    ByVal strSMTPLogFileName As String,
                                    ByVal strSMTPDateHeaderFormat As String,
                                    ByVal strSMTPDateHeaderTimeZone As String,
                                    ByVal intSMTPRetries As Integer,
                                    ByVal blnResetMsgObj As Boolean) As Boolean

        Dim blnResult As Boolean = False
        Dim blnConnected As Boolean = False
        Dim strMsgInfo As String = String.Empty
        Dim intCount As Integer = 0
        Dim intServerIndex As Integer = 0
        Dim objSMTP As New Quiksoft.EasyMail.SMTP.SMTP
        Dim objSSL As New Quiksoft.EasyMail.SSL.SSL
        Dim strSMTPServer As String = String.Empty

        ' Server settings
        strSMTPServer = strSMTPServers(0)
        ' Timeout, port, account and password below all go to index 0, the server added here.
        objSMTP.SMTPServers.Add(strSMTPServer)
        objSMTP.SMTPServers(0).Timeout = intSMTPTimeout
        objSMTP.SMTPServers(0).Port = intSMTPPort
        objSMTP.SMTPServers(0).Account = strSMTPAccount
        objSMTP.SMTPServers(0).Password = strSMTPPassword

        ' Same authentication codes as the fax path: 3 and unknown values mean no authentication.
        Select Case intSMTPAuthenticationMode
            Case 0
                objSMTP.SMTPServers(0).AuthMode = Quiksoft.EasyMail.SMTP.SMTPAuthMode.None
            Case 1
                objSMTP.SMTPServers(0).AuthMode = Quiksoft.EasyMail.SMTP.SMTPAuthMode.NTLM
            Case 2
                objSMTP.SMTPServers(0).AuthMode = Quiksoft.EasyMail.SMTP.SMTPAuthMode.Login
            Case 4
                objSMTP.SMTPServers(0).AuthMode = Quiksoft.EasyMail.SMTP.SMTPAuthMode.Kerberos
            Case Else
                objSMTP.SMTPServers(0).AuthMode = Quiksoft.EasyMail.SMTP.SMTPAuthMode.None
        End Select

        ' SSL / TLS settings
        Select Case intSMTPSSLTLS
            Case 0
                objSSL.SecureProtocol = Quiksoft.EasyMail.SSL.SecureProtocol.None
            Case 1
                objSSL.SecureProtocol = Quiksoft.EasyMail.SSL.SecureProtocol.SSL2orSSL3
            Case 2
                objSSL.SecureProtocol = Quiksoft.EasyMail.SSL.SecureProtocol.TLS
            Case 3
                objSSL.SecureProtocol = Quiksoft.EasyMail.SSL.SecureProtocol.TLS1_0
            Case 4
                objSSL.SecureProtocol = Quiksoft.EasyMail.SSL.SecureProtocol.TLS1_1
            Case 5
                objSSL.SecureProtocol = Quiksoft.EasyMail.SSL.SecureProtocol.TLS1_2
        End Select

        ' As in the fax path, StartTLS matters only when an SSL code above 0 is given.
        If intSMTPSSLTLS > 0 Then objSSL.StartTLS = blnSMTPStartTLS

        strSendMailErrorMessage = ""

        If blnSMTPLog And strSMTPLogFileName <> "" Then objSMTP.LogFile = strSMTPLogFileName

        ' Connect to server
        Dim intRetries As Integer = 0
        ' Same retry rule as the fax path: up to intSMTPRetries + 1 attempts, each failure
        ' followed by a 3-second pause.
        Do Until intRetries > intSMTPRetries
            blnConnected = ConnectToSMTPServer(objSMTP, intSMTPSSLTLS, objSSL, intRetries)
            If blnConnected Then
                Exit Do
            End If
            System.Threading.Thread.Sleep(3000)
        Loop

        If Not blnConnected Then
            objSMTP.Dispose()
            Return blnResult
        Else
            WriteToDebugLog(Now & ">> Connected to SMTP server")

            strMsgInfo = "From: " & objMsg.From.Name & " <" & objMsg.From.Email & ">" & vbCrLf
            For intCount = 0 To objMsg.Recipients.Count - 1
                strMsgInfo = strMsgInfo & objMsg.Recipients(intCount).Type.ToString() & ": " & objMsg.Recipients(intCount).Name & " <" & objMsg.Recipients(intCount).Email & ">" & vbCrLf
            Next
            strMsgInfo = strMsgInfo & "Subject: " & objMsg.Subject
            WriteToDebugLog(Now & ">> Message to be sent: " & vbCrLf & strMsgInfo)

            ' Make the message ID unique
            Dim strMessageID As String = ""
            Dim strDomain As String = ""
            Dim intAtPos As Integer = 0
            Try
                strMessageID = objMsg.MessageID
                ' Same ID rewrite as the fax path: the GUID replaces everything before the last
                ' "@".
                If strMessageID <> "" Then
                    intAtPos = InStrRev(strMessageID, "@", -1, CompareMethod.Text)
                    If intAtPos <> 0 Then strDomain = Mid(strMessageID, intAtPos, strMessageID.Length - intAtPos + 1)
                End If
                If strDomain <> "" Then
                    strMessageID = System.Guid.NewGuid().ToString() & strDomain
                    objMsg.MessageID = strMessageID
                End If
            Catch ex As Exception
                WriteToDebugLog(Now & ">> Failed To Modify MessageID: " & ex.Source & " - " & ex.Message)
            End Try

            ' Custom date header
            If strSMTPDateHeaderFormat <> "" Then
                Try
                    objMsg.OptionFlags = Quiksoft.EasyMail.SMTP.OptionFlags.set
                    Dim objDateHeader As New Quiksoft.EasyMail.SMTP.CustomHeader
                    objDateHeader.Name = "Date"
                    objDateHeader.Value = Format(Now, strSMTPDateHeaderFormat) & " " & Trim(strSMTPDateHeaderTimeZone)
                    objMsg.CustomHeaders.Add(objDateHeader)
                Catch ex As Exception
                    WriteToDebugLog(Now & ">> Failed To Modify Message Header Date: " & ex.Source & " - " & ex.Message)
                End Try
            End If

            ' Send message
            Try
                ' Set inside the try, so an error from the encoding lookup falls to the general
                ' catch, which disconnects and rethrows.
                objMsg.CharsetEncoding = System.Text.Encoding.GetEncoding("UTF-8")
                objSMTP.Send(objMsg)
                blnResult = True
                ' Logs strSMTPServers(0), the only server configured above.
                WriteToDebugLog(Now & ">> Mail Queued OK for delivery by host " & strSMTPServers(0))
                WriteToDebugLog(Now & ">> Message ID: " & objMsg.MessageID.ToString())
            Catch exLicense As Quiksoft.EasyMail.SMTP.LicenseException
                strSendMailErrorMessage = "versaSRS License key error: " & exLicense.Message
                WriteToDebugLog(Now & ">> " & strSendMailErrorMessage)
                blnResult = False
            Catch exFileIO As Quiksoft.EasyMail.SMTP.FileIOException
                strSendMailErrorMessage = "File IO error: " & exFileIO.Message
                WriteToDebugLog(Now & ">> " & strSendMailErrorMessage)
                blnResult = False
            Catch exAuth As Quiksoft.EasyMail.SMTP.SMTPAuthenticationException
                strSendMailErrorMessage = "SMTP Authentication error: " & exAuth.Message
                WriteToDebugLog(Now & ">> " & strSendMailErrorMessage)
                blnResult = False
            Catch exConnection As Quiksoft.EasyMail.SMTP.SMTPConnectionException
                strSendMailErrorMessage = "Connection error: " & exConnection.Message
                WriteToDebugLog(Now & ">> " & strSendMailErrorMessage)
                blnResult = False
            Catch exProtocol As Quiksoft.EasyMail.SMTP.SMTPProtocolException
                strSendMailErrorMessage = "SMTP protocol error: " & exProtocol.Message
                WriteToDebugLog(Now & ">> " & strSendMailErrorMessage)
                blnResult = False
            Catch ex As Exception
                objSMTP.Disconnect()
                objSMTP.Dispose()
                Throw
            End Try

            ' Same reset as in the fax path, run after both success and a handled failure.
            If blnResetMsgObj Then
                objMsg.Reset()
                objMsg.Recipients.Clear()
                objMsg.BodyParts.Clear()
            End If

            objSSL = Nothing
            objSMTP.Disconnect()
            objSMTP.Dispose()
            objSMTP = Nothing

            Return blnResult
        End If

    End Function

    ''' <summary>
    ''' Makes one connection attempt. intRetries is ByRef and incremented before connecting, so each
    ''' call advances the caller's loop counter even when Connect throws; the retry note is logged
    ''' only from the second attempt on. intSMTPSSLTLS and objSSL are ByRef but not changed here.
    ''' </summary>
    Public Function ConnectToSMTPServer(ByRef objSMTP As Quiksoft.EasyMail.SMTP.SMTP,
                                        ByRef intSMTPSSLTLS As Integer,
                                        ByRef objSSL As Quiksoft.EasyMail.SSL.SSL,
                                        ByRef intRetries As Integer) As Boolean
        Dim blnConnected As Boolean = False

        Try
            If intRetries > 0 Then WriteToDebugLog(Now & ">> Retry to connect to SMTP server (" & intRetries.ToString() & ")")
            intRetries = intRetries + 1

            WriteToDebugLog(Now & ">> Trying to connect to SMTP server")
            ' Any code above 0 connects through the SSL object's interface, with protocol and
            ' StartTLS already set by the caller.
            If intSMTPSSLTLS > 0 Then
                WriteToDebugLog(Now & ">> SSL / TLS Enabled")
                objSMTP.Connect(objSSL.GetInterface())
            Else
                objSMTP.Connect()
            End If
            blnConnected = True
        Catch ex As Exception
            ' Every exception is turned into False here, with source and text kept in
            ' SendMailErrorMessage; a later successful attempt does not clear that text.
            blnConnected = False
            strSendMailErrorMessage = "Failed to connect to SMTP server: " & ex.Source & " - " & ex.Message
            WriteToDebugLog(Now & ">> Failed to connect to SMTP server: " & ex.Source & " - " & ex.Message)
        End Try

        Return blnConnected
    End Function

    ''' <summary>
    ''' Writes only when LogFilename is set; callers pass text already prefixed with the current
    ''' time.
    ''' </summary>
    Public Sub WriteToDebugLog(ByVal strMessage As String)
        If strLogFilename <> "" Then
            AlreRen.belroLor.Library.Logging.WriteToLogFile(strLogFilename, strMessage)
        End If
    End Sub


#End Region

End Class
