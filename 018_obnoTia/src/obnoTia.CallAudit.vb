' Sends the mail queued in tbl_CallAudit rows flagged SendMail = 1 and, after a row ends
' successfully, writes watcher and requestor notification logs for the same action. CheckCallAudit
' loads every flagged row into the shared objDataSet. For each row it loads the call and its
' queue, picks Exchange Web Services or SMTP from the queue or global protocol, and collects any
' stored attachments into a temporary folder for that row. It then builds a message whose sender,
' recipients and body depend on which ActionID group the row belongs to. One SMTP message object
' is reset and reused for every row, while an EWS message exists only when its setup succeeded,
' and each branch checks for that message to choose the transport. A failed send is counted
' through UpdateSMTPRetries and handed to LogMailDeliveryFailure once the limit is passed; only
' rows whose blnSendMessage ends True get notification logs and reach UpdateSendMailFlag.
Option Strict Off
Option Explicit On

Imports AlreRen.belroLor.Library
Imports System.IO
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class obnoTia

    ''' <summary>
    ''' Takes no arguments: the connection string, SMTP, fax, requestor and watcher settings all
    ''' come from members of the class, so those must be loaded before the call. Only the initial
    ''' load, the attachment folder work, the fax folder work and the template load have their own
    ''' error handling, so any other exception ends the pass for the rows that remain.
    ''' </summary>
    Sub CheckCallAudit()
        ' Holds the attachment list for the current row only; GetAttachmentDetails replaces it on
        ' every pass, and its "Attachments" table decides whether a temporary folder is made.
        Dim objAttachmentDetails As New DataSet
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim k As Integer = 0
        Dim intQueueID As Integer = 0
        Dim intSkillGroupID As Integer = 0
        Dim intCallID As Integer = 0
        Dim intLinkID As Integer = 0
        Dim intActionID As Integer = 0
        Dim intActionCount As Integer = 0
        Dim intAttachmentCount As Integer = 0
        Dim intSeqNum As Integer = 0
        Dim strSubject As String = String.Empty
        Dim strBody As String = String.Empty
        Dim strWatcherTo As String = String.Empty
        Dim strAttachmentName As String = String.Empty
        Dim strAttachmentPath As String = String.Empty
        ' GetAttachmentFromDB hands back either a file (strAttachmentPath plus strAttachmentName)
        ' or this stream through its arguments; all three are read after each call to decide how
        ' the attachment is added.
        Dim objMSAttachment As MemoryStream = Nothing
        Dim strAttachmentFolder As String = String.Empty
        Dim strTo As String = String.Empty
        Dim strCc As String = String.Empty
        Dim strBcc As String = String.Empty
        ' Set only when the row has attachment records and its temporary folder could be created;
        ' it gates the download loop.
        Dim blnDownloadAttachments As Boolean = False
        Dim blnSendMail As Boolean = False
        Dim blnWatcherActions As Boolean = False
        ' Both detail objects last for the whole pass and are reloaded for each row by setting an
        ' ID and calling their Get method, so their properties still hold the previous row's
        ' values until that call runs.
        Dim oCallDetails As New AlreRen.belroLor.Library.CallDetails
        Dim oQueueDetails As New AlreRen.belroLor.Library.QueueDetails

        ' Both detail objects read from the same database as the audit query.
        oCallDetails.ConnectionString = strConnect
        oQueueDetails.ConnectionString = strConnect
        objAttachmentDetails.Clear()
        Dim objSMTPEmail As Quiksoft.EasyMail.SMTP.EmailMessage
        Dim objEWSService As Microsoft.Exchange.WebServices.Data.ExchangeService
        ' Stays Nothing unless the row uses protocol 2 and InitEWSEmailMsg provides a message.
        Dim objEWSEmail As Microsoft.Exchange.WebServices.Data.EmailMessage
        ' The outcome of the row. It starts True and a send branch may overwrite it, and it alone
        ' decides whether notifications are logged and whether UpdateSendMailFlag runs.
        Dim blnSendMessage As Boolean
        Dim recipient As Quiksoft.EasyMail.SMTP.Recipient
        ' A value of 2 selects Exchange Web Services; every other value leaves the row on SMTP.
        Dim intCurrentProtocol As Integer

        Try
            ' Rows are handled in ascending ActionCount, with ActionDate only breaking ties, and
            ' only rows still flagged SendMail = 1 are loaded.
            strSQL = "SELECT ActionCount, CallID, LinkID, ActionID, ActionDate, PerformedOn, TimeWorked, UserID, Description, Notes, Headers, Subject, ResUserID, SendMail, MailFrom, MailTo, MailCc, MailBcc FROM tbl_CallAudit WHERE SendMail = 1 ORDER BY ActionCount, ActionDate"

            Dim db As SqlDatabase = New SqlDatabase(strConnect)
            objDataSet.Clear()
            ' objDataSet and strSQL are class members, not locals. ExecuteDataSet returns a fresh
            ' DataSet and every later row value is read through objDataSet, so nothing else may
            ' replace it while this loop runs.
            objDataSet = db.ExecuteDataSet(CommandType.Text, strSQL)
            ' Renaming the only returned table lets every lookup below address it by the name
            ' "AuditLog".
            objDataSet.Tables(0).TableName = "AuditLog"
            db = Nothing
        Catch ex As Exception
            ' If the rows cannot be loaded, the source and message are logged and the pass ends
            ' before any mail is built, so nothing is sent or flagged until the next call.
            WriteToDebugLog(Now() & ">> Failed to load Audit Log: " & ex.Source & " - " & ex.Message)
            Exit Sub
        End Try
        ' Counted once. With zero rows the loop body never runs and only the cleanup at the end
        ' executes.
        Dim intAuditCount As Integer = objDataSet.Tables("AuditLog").Rows.Count

        ' One SMTP message object serves every row. Each row resets it and clears its recipients,
        ' body parts and attachments first, so none of these carry over from the previous row.
        objSMTPEmail = New Quiksoft.EasyMail.SMTP.EmailMessage()
        objEWSService = Nothing
        objEWSEmail = Nothing
        recipient = New Quiksoft.EasyMail.SMTP.Recipient()
        blnSendMessage = True
        ' This starting value is overwritten for every row by the queue or global setting, so it
        ' never decides a row's transport on its own.
        intCurrentProtocol = intMailOutProtocol
        For i = 0 To intAuditCount - 1

            ' Reset for each row. A row whose ActionID matches none of the send groups below, or
            ' that fails a group's minimum-data check, keeps blnSendMessage True and is still
            ' treated as done.
            blnDownloadAttachments = False
            blnSendMessage = True

            ' CallID is read without a DBNull check, so every row the query returns is expected to
            ' carry one.
            intCallID = objDataSet.Tables("AuditLog").Rows(i)("CallID")
            ' A missing LinkID becomes 0; the value is only passed on to LogMailDeliveryFailure.
            If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("LinkID")) Then
                intLinkID = objDataSet.Tables("AuditLog").Rows(i)("LinkID")
            Else
                intLinkID = 0
            End If

            oCallDetails.CallID = intCallID
            ' Loads the call whose fields feed the rest of the row: QueueID here, the requestor
            ' and owner addresses and names for recipients, HDUserFullName for the sender name and
            ' SkillGroupID for group watchers.
            oCallDetails.GetCallDetails()
            intQueueID = oCallDetails.QueueID

            oQueueDetails.QueueID = intQueueID
            ' Loads the queue's sender addresses, display name, SMTP override and the watcher
            ' subject and message templates used after a successful send.
            oQueueDetails.GetQueueDetails()
            ' The queue's protocol overrides the global setting only when the queue's
            ' SMTPStatus is True; otherwise the global one applies, with 0 treated as 1.
            If oQueueDetails.SMTPStatus = True Then
                intCurrentProtocol = oQueueDetails.SMTPProtocol
            Else
                ' Example: with SMTPStatus False and a global MailOutProtocol of 0,
                ' intCurrentProtocol becomes 1 and the row goes by SMTP; a global value of 2 would
                ' send it by Exchange Web Services.
                intCurrentProtocol = If(oGlobalSettings.MailOutProtocol = 0, 1, oGlobalSettings.MailOutProtocol)
            End If

            ' ActionID picks which send group, if any, handles the row. ActionCount identifies the
            ' row itself and is the key passed to the attachment, retry, failure-log, watcher-log
            ' and flag calls.
            intActionID = objDataSet.Tables("AuditLog").Rows(i)("ActionID")
            intActionCount = objDataSet.Tables("AuditLog").Rows(i)("ActionCount")

            ' The second argument, 1, is the same constant passed with this row to
            ' GetAttachmentFromDB, UpdateSMTPRetries, LogMailDeliveryFailure,
            ' CreateWatcherNotificationLog and UpdateSendMailFlag.
            objAttachmentDetails = GetAttachmentDetails(intActionCount, 1)
            intAttachmentCount = objAttachmentDetails.Tables("Attachments").Rows.Count

            ' Only protocol 2 tries to build an Exchange Web Services message. From here on, every
            ' branch tests objEWSEmail for Nothing to choose between the two transports.
            If intCurrentProtocol = 2 Then

                ' Clearing both references first means objEWSEmail can only become non-Nothing
                ' through InitEWSEmailMsg during this row.
                objEWSService = Nothing
                objEWSEmail = Nothing
                ' If every attempt below fails the row is sent on the SMTP message, so it is
                ' emptied here as well.
                objSMTPEmail.Reset()
                objSMTPEmail.Recipients.Clear()
                objSMTPEmail.BodyParts.Clear()
                objSMTPEmail.Attachments.Clear()


                ' The counter runs from 0 to intNumSMTPRetries inclusive, so there are at most
                ' intNumSMTPRetries + 1 attempts; with 2 retries those are attempts 0, 1 and 2.
                Dim intExpTry As Integer = 0
                While (intExpTry <= intNumSMTPRetries)
                    ' Only the first configured server, strSMTPServers(0), is used for Exchange
                    ' Web Services, and the attempt number and queue details are passed in with
                    ' the account credentials.
                    If InitEWSEmailMsg(objEWSService, objEWSEmail, strSMTPServers(0), strSMTPAccount, strSMTPPassword, intExpTry, oQueueDetails) = True Then
                        Exit While
                    End If
                    ' The 3 second pause follows every failed attempt, including the last, so with
                    ' 2 retries a row whose setup never succeeds waits 9 seconds before
                    ' continuing.
                    System.Threading.Thread.Sleep(3000)
                    intExpTry = intExpTry + 1
                End While

            Else

                ' An EWS message left by an earlier row would otherwise take this row's mail.
                objEWSEmail = Nothing
                '//Wipe data from SMTPEmail
                objSMTPEmail.Reset()
                objSMTPEmail.Recipients.Clear()
                objSMTPEmail.BodyParts.Clear()
                objSMTPEmail.Attachments.Clear()

            End If

            ' Cleared for each row; the delete at the end of the loop uses it only when the row
            ' had attachment records.
            strAttachmentFolder = ""
            If intAttachmentCount <> 0 Then

                blnDownloadAttachments = True
                ' A fresh GUID-named folder under strTempFolder keeps one row's downloaded files
                ' apart from any other row's.
                strAttachmentFolder = strTempFolder & GUIDGen()
                Try
                    Directory.CreateDirectory(strAttachmentFolder)
                Catch ex As System.Exception
                    ' If the folder cannot be created, the row is still sent, just without any of
                    ' its attachments.
                    blnDownloadAttachments = False
                    WriteToDebugLog(Now() & ">> Igonoring all attachments: " & ex.Message.ToString)
                End Try

                If blnDownloadAttachments = True Then
                    ' Attachments are added in the order of the rows GetAttachmentDetails
                    ' returned.
                    For k = 0 To intAttachmentCount - 1
                        ' A record with no SeqNum cannot be fetched and is skipped without
                        ' logging.
                        If Not IsDBNull(objAttachmentDetails.Tables("Attachments").Rows(k)("SeqNum")) Then
                            intSeqNum = objAttachmentDetails.Tables("Attachments").Rows(k)("SeqNum")
                            ' GetAttachmentFromDB receives the row's folder, ActionCount and
                            ' sequence number and returns either a saved file or an in-memory
                            ' stream.
                            GetAttachmentFromDB(strAttachmentFolder, intActionCount, 1, intSeqNum, objMSAttachment, strAttachmentPath, strAttachmentName)
                            ' A file result needs both the path and the display name. When either
                            ' is empty the stream is attached instead, with strAttachmentPath used
                            ' as its name.
                            If (strAttachmentPath <> "" And strAttachmentName <> "") Then
                                If Not IsNothing(objEWSEmail) Then
                                    objEWSEmail.Attachments.AddFileAttachment(strAttachmentName, strAttachmentPath)
                                Else
                                    objSMTPEmail.Attachments.Add(strAttachmentPath, strAttachmentName)
                                End If
                            Else
                                If Not IsNothing(objEWSEmail) Then
                                    objEWSEmail.Attachments.AddFileAttachment(strAttachmentPath, objMSAttachment)
                                Else
                                    objSMTPEmail.Attachments.Add(objMSAttachment, strAttachmentPath)
                                End If
                            End If
                        End If
                    Next
                End If

            End If

            'Exisitng Call Update
            If (intActionID = 15 Or intActionID = 16 Or intActionID = 21 Or intActionID = 22 Or intActionID = 31) Then 'Resolve and Mail WITHOUT CLOSE (31) added Aug 11

                ' Subject and Notes become the mail subject and body; a null column becomes empty,
                ' which later blocks the send.
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("Subject")) Then
                    strSubject = objDataSet.Tables("AuditLog").Rows(i)("Subject")
                Else
                    strSubject = ""
                End If
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("Notes")) Then
                    strBody = objDataSet.Tables("AuditLog").Rows(i)("Notes")
                Else
                    strBody = ""
                End If

                ' intEmailRequestors decides which requestor addresses count. Any value other than
                ' 1, 2 or 3 leaves blnSendMail False, so this group sends nothing and the row is
                ' still treated as done.
                blnSendMail = False
                Select Case intEmailRequestors
                    Case 1
                        'Send Primary Requestor notifications ONLY
                        If oCallDetails.Email <> "" Then blnSendMail = True
                    Case 2
                        'Send Secondary Requestor notifications ONLY
                        If oCallDetails.ReqEmail <> "" Then blnSendMail = True
                    Case 3
                        'Send Both Primary and Secondary Requestor notifications
                        If oCallDetails.Email <> "" Then blnSendMail = True
                        If oCallDetails.ReqEmail <> "" Then blnSendMail = True
                End Select

                ' All four conditions must hold. When any fails nothing is sent, yet
                ' blnSendMessage stays True, so the row still goes on to the watcher step and
                ' UpdateSendMailFlag.
                If strSubject <> "" And strBody <> "" And oQueueDetails.PrimaryAddress <> "" And blnSendMail = True Then
                    'We have enough data to send a message so lets go ahead.

                    If Not IsNothing(objEWSEmail) Then
                        ' In this group the queue's PrimaryAddress passes through
                        ' DecodeEmailAddress with False before it becomes the sender address. The
                        ' name comes from GetEmailFromName with the call's HDUserFullName and the
                        ' queue's display name.
                        objEWSEmail.From = New EmailAddress(GetEmailFromName(oCallDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName), oMailOutUtils.DecodeEmailAddress(oQueueDetails.PrimaryAddress, False))
                    Else
                        objSMTPEmail.From.Email = oMailOutUtils.DecodeEmailAddress(oQueueDetails.PrimaryAddress, False)
                        objSMTPEmail.From.Name = GetEmailFromName(oCallDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName)
                    End If

                    ' AddRecipients is called twice: first with only the logging BCC address, then
                    ' with the row's To, Cc and Bcc, so both sets end up on the same message.
                    ' blnTestMode and strTestEmail are passed on both calls.
                    oMailOutUtils.AddRecipients(objSMTPEmail, objEWSEmail, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)

                    ' MailCc and MailBcc come from the audit row itself, while To comes from the
                    ' call according to intEmailRequestors.
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("MailCc")) Then
                        strCc = objDataSet.Tables("AuditLog").Rows(i)("MailCc")
                    Else
                        strCc = ""
                    End If
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("MailBcc")) Then
                        strBcc = objDataSet.Tables("AuditLog").Rows(i)("MailBcc")
                    Else
                        strBcc = ""
                    End If

                    Select Case intEmailRequestors
                        Case 1
                            'Send Primary Requestor notifications ONLY
                            strTo = oCallDetails.Email
                            oMailOutUtils.AddRecipients(objSMTPEmail, objEWSEmail, strTo, strCc, strBcc, blnTestMode, strTestEmail)
                        Case 2
                            'Send Secondary Requestor notifications ONLY
                            strTo = oCallDetails.ReqEmail
                            oMailOutUtils.AddRecipients(objSMTPEmail, objEWSEmail, strTo, strCc, strBcc, blnTestMode, strTestEmail)
                        Case 3
                            'Send Both Primary and Secondary Requestor notifications
                            strTo = oCallDetails.Email & ";" & oCallDetails.ReqEmail
                            oMailOutUtils.AddRecipients(objSMTPEmail, objEWSEmail, strTo, strCc, strBcc, blnTestMode, strTestEmail)
                    End Select

                    ' Text judged not to be HTML has each carriage return turned into a line break
                    ' tag: "Hi" & vbCrLf & "There" becomes "Hi<br />" & vbLf & "There", and the
                    ' line feed stays.
                    If blnCheckBodyForHTML = True Then
                        If oUtils1.HTMLCheck(strBody) = False Then
                            strBody = Replace(strBody, vbCr, "<br />")
                        End If
                    End If
                    ' The body passes through Branding, then ReplaceImageTag, which also receives
                    ' both message objects, then ReplaceBaseURL. This runs after the message was
                    ' reset for the row and before the body is assigned.
                    strBody = Branding(strBody, blnBranding)
                    strBody = ReplaceImageTag(strBody, objSMTPEmail, objEWSEmail)
                    strBody = ReplaceBaseURL(strBody)


                    ' ActionID 16 sends only when intEmailResolveAndClose is 1. Otherwise no mail
                    ' goes out, but blnSendMessage stays True, so the row is still treated as
                    ' done.
                    If (intActionID = 16) Then
                        If (intEmailResolveAndClose = 1) Then
                            If Not IsNothing(objEWSEmail) Then
                                objEWSEmail.Subject = strSubject
                                objEWSEmail.Body.BodyType = BodyType.HTML
                                objEWSEmail.Body = strBody
                                ' The body type is set to HTML before the body text is assigned,
                                ' and the Boolean result of the send becomes the row's outcome.
                                blnSendMessage = SendEmailObjectEWS(objEWSEmail)
                            Else
                                objSMTPEmail.Subject = strSubject
                                objSMTPEmail.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.HTML)
                                ' The SMTP send gets the full server list, every general SMTP
                                ' setting, intNumSMTPRetries and the queue details; its Boolean
                                ' result becomes the row's outcome.
                                blnSendMessage = oMailOutUtils.SendEmailObject(objSMTPEmail, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                            End If
                            If (blnSendMessage = False) Then
                                ' UpdateSMTPRetries is asked for a count for this row, and while
                                ' that count is at most intNumSMTPRetries the row stays unsent for
                                ' a later pass. Example: with 3 retries, a returned 3 leaves the
                                ' row pending, while a returned 4 logs the failure and the
                                ' logger's result decides whether the row counts as done.
                                If (UpdateSMTPRetries(intCallID, 1, intActionCount) > intNumSMTPRetries) Then
                                    blnSendMessage = LogMailDeliveryFailure(intActionCount, intCallID, 1, intLinkID, strTo, strCc, strBcc, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                                Else
                                    blnSendMessage = False
                                End If
                            End If
                        End If
                    Else
                        ' Every ActionID in this group other than 16 is sent without further
                        ' conditions once the checks above pass.
                        If Not IsNothing(objEWSEmail) Then
                            objEWSEmail.Subject = strSubject
                            objEWSEmail.Body.BodyType = BodyType.HTML
                            objEWSEmail.Body = strBody
                            blnSendMessage = SendEmailObjectEWS(objEWSEmail)
                        Else
                            objSMTPEmail.Subject = strSubject
                            objSMTPEmail.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.HTML)
                            blnSendMessage = oMailOutUtils.SendEmailObject(objSMTPEmail, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                        End If
                        If (blnSendMessage = False) Then
                            If (UpdateSMTPRetries(intCallID, 1, intActionCount) > intNumSMTPRetries) Then
                                blnSendMessage = LogMailDeliveryFailure(intActionCount, intCallID, 1, intLinkID, strTo, strCc, strBcc, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                            Else
                                blnSendMessage = False
                            End If
                        End If
                    End If
                End If
            End If

            'Live Chat Email Requestor Confirmation
            If (intActionID = 26 Or intActionID = 29) Then
                ' ActionIDs 26 and 29 need a subject, a body and the queue PrimaryAddress. Unlike
                ' the call-update group, recipients come from the row's MailTo and no requestor
                ' setting is consulted.
                WriteToDebugLog(Now() & ">> Ready to sending actionid 26")
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("Subject")) Then
                    strSubject = objDataSet.Tables("AuditLog").Rows(i)("Subject")
                Else
                    strSubject = ""
                End If
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("Notes")) Then
                    strBody = objDataSet.Tables("AuditLog").Rows(i)("Notes")
                Else
                    strBody = ""
                End If
                If strSubject <> "" And strBody <> "" And oQueueDetails.PrimaryAddress <> "" Then
                    'We have enough data to send a message so lets go ahead.

                    If Not IsNothing(objEWSEmail) Then
                        WriteToDebugLog(Now() & ">> valid ews")
                        ' Here the queue PrimaryAddress is used as the sender address as it
                        ' stands, without DecodeEmailAddress.
                        objEWSEmail.From = New EmailAddress(GetEmailFromName(oCallDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName), oQueueDetails.PrimaryAddress)
                        WriteToDebugLog(Now() & ">> ews from")
                    Else
                        objSMTPEmail.From.Email = oQueueDetails.PrimaryAddress
                        objSMTPEmail.From.Name = GetEmailFromName(oCallDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName)
                    End If

                    oMailOutUtils.AddRecipients(objSMTPEmail, objEWSEmail, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)

                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("MailCc")) Then
                        strCc = objDataSet.Tables("AuditLog").Rows(i)("MailCc")
                    Else
                        strCc = ""
                    End If
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("MailBcc")) Then
                        strBcc = objDataSet.Tables("AuditLog").Rows(i)("MailBcc")
                    Else
                        strBcc = ""
                    End If
                    ' An empty or null MailTo sends the message to strErrorEmail instead and puts
                    ' a prefix on the subject; for example, subject "Chat" becomes "No To: Address
                    ' Specified - Chat".
                    If (IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("MailTo")) OrElse objDataSet.Tables("AuditLog").Rows(i)("MailTo") = "") Then
                        strTo = strErrorEmail
                        strSubject = "No To: Address Specified - " & strSubject
                    Else
                        strTo = objDataSet.Tables("AuditLog").Rows(i)("MailTo")
                    End If
                    ' This second AddRecipients call adds To, Cc and Bcc on top of the logging BCC
                    ' added above.
                    oMailOutUtils.AddRecipients(objSMTPEmail, objEWSEmail, strTo, strCc, strBcc, blnTestMode, strTestEmail)

                    If blnCheckBodyForHTML = True Then
                        If oUtils1.HTMLCheck(strBody) = False Then
                            strBody = Replace(strBody, vbCr, "<br />")
                        End If
                    End If
                    strBody = Branding(strBody, blnBranding)
                    strBody = ReplaceImageTag(strBody, objSMTPEmail, objEWSEmail)
                    strBody = ReplaceBaseURL(strBody)

                    If Not IsNothing(objEWSEmail) Then
                        objEWSEmail.Subject = strSubject
                        WriteToDebugLog(Now() & ">> ews body ready")
                        objEWSEmail.Body.BodyType = BodyType.HTML
                        objEWSEmail.Body = strBody
                        WriteToDebugLog(Now() & ">> ews body go")
                        blnSendMessage = SendEmailObjectEWS(objEWSEmail)
                        WriteToDebugLog(Now() & ">> ews body sent")
                    Else
                        objSMTPEmail.Subject = strSubject
                        objSMTPEmail.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.HTML)
                        blnSendMessage = oMailOutUtils.SendEmailObject(objSMTPEmail, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                    End If

                    ' Failure handling follows the same counted-retry rule as the call-update
                    ' group.
                    If (blnSendMessage = False) Then
                        If (UpdateSMTPRetries(intCallID, 1, intActionCount) > intNumSMTPRetries) Then
                            blnSendMessage = LogMailDeliveryFailure(intActionCount, intCallID, 1, intLinkID, strTo, strCc, strBcc, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                        Else
                            blnSendMessage = False
                        End If
                    End If
                End If
            End If

            'OnCallDue, OnEstDateDue, Reminder
            If (intActionID = 23 Or intActionID = 24 Or intActionID = 25) Then
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("Subject")) Then
                    strSubject = objDataSet.Tables("AuditLog").Rows(i)("Subject")
                Else
                    strSubject = ""
                End If
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("Notes")) Then
                    strBody = objDataSet.Tables("AuditLog").Rows(i)("Notes")
                Else
                    strBody = ""
                End If

                ' Reminder rows need only the queue PrimaryAddress, a subject and a body; the
                ' row's MailTo, MailCc and MailBcc are not used.
                If oQueueDetails.PrimaryAddress <> "" And strSubject <> "" And strBody <> "" Then
                    ' The call is reloaded with the same CallID already loaded at the top of the
                    ' row, so UserEmail below reflects the call as stored at this moment.
                    oCallDetails.CallID = intCallID
                    oCallDetails.GetCallDetails()

                    strTo = ""
                    ' The message goes to the call's UserEmail. When that is empty the queue's
                    ' SecondaryAddress is used, and if both are empty nothing is sent.
                    If oCallDetails.UserEmail <> "" Then
                        strTo = oCallDetails.UserEmail
                    Else
                        strTo = oQueueDetails.SecondaryAddress
                    End If

                    ' Cc and Bcc are cleared, so a failure log for this row records only the To
                    ' address.
                    strCc = ""
                    strBcc = ""

                    ' With no address the row sends nothing, yet it keeps blnSendMessage True.
                    If strTo <> "" Then
                        Select Case intActionID
                            Case 23
                                WriteToDebugLog(Now() & ">> Due Date notification about to be sent to: " & strTo)
                            Case 24
                                WriteToDebugLog(Now() & ">> Estimated Solution Date notification about to be sent to: " & strTo)
                            Case 25
                                WriteToDebugLog(Now() & ">> Call Assignment Alert about to be sent to: " & strTo)
                        End Select

                        ' Here recipients are added before the sender, and the logging BCC goes in
                        ' with a second call.
                        oMailOutUtils.AddRecipients(objSMTPEmail, objEWSEmail, strTo, "", "", blnTestMode, strTestEmail)
                        oMailOutUtils.AddRecipients(objSMTPEmail, objEWSEmail, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)

                        If Not IsNothing(objEWSEmail) Then
                            ' No user name is supplied to GetEmailFromName, only the queue display
                            ' name.
                            objEWSEmail.From = New EmailAddress(GetEmailFromName("", oQueueDetails.PrimaryDisplayName), oQueueDetails.PrimaryAddress)
                        Else
                            objSMTPEmail.From.Email = oQueueDetails.PrimaryAddress
                            objSMTPEmail.From.Name = GetEmailFromName("", oQueueDetails.PrimaryDisplayName)
                        End If

                        If blnCheckBodyForHTML = True Then
                            If oUtils1.HTMLCheck(strBody) = False Then
                                strBody = Replace(strBody, vbCr, "<br />")
                            End If
                        End If

                        strBody = Branding(strBody, blnBranding)
                        strBody = ReplaceImageTag(strBody, objSMTPEmail, objEWSEmail)
                        strBody = ReplaceBaseURL(strBody)

                        If Not IsNothing(objEWSEmail) Then
                            objEWSEmail.Subject = strSubject
                            objEWSEmail.Body.BodyType = BodyType.HTML
                            objEWSEmail.Body = strBody
                            blnSendMessage = SendEmailObjectEWS(objEWSEmail)
                        Else
                            objSMTPEmail.Subject = strSubject
                            objSMTPEmail.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.HTML)
                            blnSendMessage = oMailOutUtils.SendEmailObject(objSMTPEmail, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                        End If

                        ' The same counted-retry rule as above applies.
                        If (blnSendMessage = False) Then
                            If (UpdateSMTPRetries(intCallID, 1, intActionCount) > intNumSMTPRetries) Then
                                blnSendMessage = LogMailDeliveryFailure(intActionCount, intCallID, 1, intLinkID, strTo, strCc, strBcc, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                            Else
                                blnSendMessage = False
                            End If
                        End If
                    End If
                End If
            End If

            'Fax (action 80): mailed to the fax gateway address
            If (intActionID = 80) Then
                ' Fax rows need only a subject and either a queue PrimaryAddress or
                ' strFaxSMTPFrom; an empty body is allowed.
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("Subject")) Then
                    strSubject = objDataSet.Tables("AuditLog").Rows(i)("Subject")
                Else
                    strSubject = ""
                End If
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("Notes")) Then
                    strBody = objDataSet.Tables("AuditLog").Rows(i)("Notes")
                Else
                    strBody = ""
                End If

                If strSubject <> "" And (oQueueDetails.PrimaryAddress <> "" Or strFaxSMTPFrom <> "") Then

                    If Not IsNothing(objEWSEmail) Then
                        ' A configured strFaxSMTPFrom takes precedence and is used as a bare
                        ' address with no display name. The queue address and the GetEmailFromName
                        ' name apply only when it is empty.
                        If strFaxSMTPFrom <> "" Then
                            objEWSEmail.From = New EmailAddress(strFaxSMTPFrom)
                        Else
                            objEWSEmail.From = New EmailAddress(GetEmailFromName(oCallDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName), oQueueDetails.PrimaryAddress)
                        End If
                    Else
                        If strFaxSMTPFrom <> "" Then
                            objSMTPEmail.From.Email = strFaxSMTPFrom
                        Else
                            objSMTPEmail.From.Email = oQueueDetails.PrimaryAddress
                            objSMTPEmail.From.Name = GetEmailFromName(oCallDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName)
                        End If
                    End If

                    If (IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("MailTo")) OrElse objDataSet.Tables("AuditLog").Rows(i)("MailTo") = "") Then
                        strTo = strErrorEmail
                        strSubject = "No To: Address Specified - " & strSubject
                    Else
                        ' The fax number has all spaces removed and is wrapped in
                        ' strFaxAddressPrefix and strFaxAddressSuffix; for example, MailTo "12 34"
                        ' with prefix P and suffix S gives P & "1234" & S.
                        strTo = strFaxAddressPrefix & Replace(objDataSet.Tables("AuditLog").Rows(i)("MailTo"), " ", "") & strFaxAddressSuffix
                    End If

                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("MailCc")) Then
                        strCc = objDataSet.Tables("AuditLog").Rows(i)("MailCc")
                    Else
                        strCc = ""
                    End If

                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("MailBcc")) Then
                        strBcc = objDataSet.Tables("AuditLog").Rows(i)("MailBcc")
                    Else
                        strBcc = ""
                    End If

                    ' Unlike the other groups, no logging BCC address is added for fax rows; one
                    ' AddRecipients call carries To, Cc and Bcc.
                    oMailOutUtils.AddRecipients(objSMTPEmail, objEWSEmail, strTo, strCc, strBcc, blnTestMode, strTestEmail)

                    ' With intFaxCodeBase 1, the body is wrapped in a minimal html document when
                    ' strFaxCodeBaseText is empty; otherwise that text is put in front. Any other
                    ' value leaves the body as it is.
                    Select Case intFaxCodeBase
                        Case 1
                            If strFaxCodeBaseText = "" Then
                                strBody = "<html><head><title></title></head>" + strBody + "</html>"
                            Else
                                strBody = strFaxCodeBaseText + strBody
                            End If
                    End Select

                    Dim objAttachmentFolder As String = ""
                    ' In attachment mode the body is written to a file and attached as Fax.htm,
                    ' and the message body is then emptied.
                    If (blnFaxSendAsAttachment = True) Then

                        WriteToDebugLog(Now() & ">> Sending Fax As Attachment")

                        ' A separate GUID-named folder holds the fax file, and it is removed after
                        ' the send whether or not the send succeeded.
                        objAttachmentFolder = strTempFolder & GUIDGen()
                        Try
                            Directory.CreateDirectory(objAttachmentFolder)
                        Catch ex2 As Exception
                            WriteToDebugLog(Now() & ">> Failed to create temporary folder for Fax: " & ex2.Source & " - " & ex2.Message)
                        End Try

                        If Not IsNothing(objEWSEmail) Then

                            ' A scratch message holds the existing attachments while the list is
                            ' cleared, so that Fax.htm can be added first and the row's own
                            ' attachments re-added after it.
                            Dim objEWSEmail_FileBody As New EmailMessage(objEWSService)

                            Dim l As Integer = 0
                            For l = 0 To objEWSEmail.Attachments.Count - 1
                                objEWSEmail_FileBody.Attachments.AddFileAttachment(objEWSEmail.Attachments.Item(l).ContentLocation)
                            Next
                            objEWSEmail.Attachments.Clear()
                            ' FaxToFile writes the body into the folder and returns the file path
                            ' through strAttachmentPath; an empty path means no fax file is
                            ' attached.
                            FaxToFile(strBody, objAttachmentFolder, intActionCount, 0, strAttachmentPath)

                            If strAttachmentPath <> "" Then
                                objEWSEmail.Attachments.AddFileAttachment("Fax.htm", strAttachmentPath)
                            End If

                            For l = 0 To objEWSEmail_FileBody.Attachments.Count - 1
                                objEWSEmail.Attachments.AddFileAttachment(objEWSEmail_FileBody.Attachments.Item(l).ContentLocation)
                            Next
                            objEWSEmail_FileBody = Nothing
                        Else
                            ' The SMTP branch keeps the same order: stored attachments are parked
                            ' on a scratch message, Fax.htm is added first, then the stored ones
                            ' are put back behind it.
                            Dim objSMTPEmail_FileBody As New Quiksoft.EasyMail.SMTP.EmailMessage()

                            Dim l As Integer = 0
                            For l = 0 To objSMTPEmail.Attachments.Count - 1
                                objSMTPEmail_FileBody.Attachments.Add(objSMTPEmail.Attachments.Item(l))
                            Next
                            objSMTPEmail.Attachments.Clear()
                            FaxToFile(strBody, objAttachmentFolder, intActionCount, 0, strAttachmentPath)

                            If strAttachmentPath <> "" Then
                                objSMTPEmail.Attachments.Add(strAttachmentPath, "Fax.htm")
                            End If

                            For l = 0 To objSMTPEmail_FileBody.Attachments.Count - 1
                                objSMTPEmail.Attachments.Add(objSMTPEmail_FileBody.Attachments.Item(l))
                            Next
                            objSMTPEmail_FileBody = Nothing
                        End If

                        ' Emptied so the message carries no inline body; the fax content travels
                        ' only in Fax.htm.
                        strBody = ""
                    End If

                    If Not IsNothing(objEWSEmail) Then
                        objEWSEmail.Subject = strSubject
                        ' intFaxFormat 0 sends the body as HTML and 1 as plain text; other values
                        ' set no body.
                        Select Case intFaxFormat
                            Case 0
                                objEWSEmail.Body.BodyType = BodyType.HTML
                                objEWSEmail.Body = strBody
                            Case 1
                                objEWSEmail.Body.BodyType = BodyType.Text
                                objEWSEmail.Body = strBody
                        End Select

                        blnSendMessage = SendEmailObjectEWS(objEWSEmail)
                    Else
                        Select Case intFaxFormat
                            Case 0
                                objSMTPEmail.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.HTML)
                            Case 1
                                objSMTPEmail.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.Plain)
                        End Select
                        ' The transfer encoding is set on the first body part, the one added just
                        ' above, when intFaxEncoding is 0, 1 or 2; other values leave the default.
                        Select Case intFaxEncoding
                            Case 0
                                objSMTPEmail.BodyParts(0).Encoding = Quiksoft.EasyMail.SMTP.BodyPartEncoding.Base64
                            Case 1
                                objSMTPEmail.BodyParts(0).Encoding = Quiksoft.EasyMail.SMTP.BodyPartEncoding.QuotedPrintable
                            Case 2
                                objSMTPEmail.BodyParts(0).Encoding = Quiksoft.EasyMail.SMTP.BodyPartEncoding.SevenBit
                        End Select
                        objSMTPEmail.Subject = strSubject

                        ' Fax rows go through SendFaxObject with the fax server, port, timeout,
                        ' authentication and TLS settings instead of the general SMTP ones; only
                        ' the logging switches and the retry count are shared.
                        blnSendMessage = oMailOutUtils.SendFaxObject(objSMTPEmail, strFaxSMTPServer, intFaxSMTPTimeout, intFaxSMTPPort, intFaxSMTPAuthentication, strFaxSMTPAccount, strFaxSMTPPassword, intFAXSMTPSSLTLS, blnFAXSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, intNumSMTPRetries, True)
                    End If

                    If (blnSendMessage = False) Then
                        ' A failed fax is logged at once through LogMailDeliveryFailure, without
                        ' an UpdateSMTPRetries count, and the logger's result becomes the row's
                        ' outcome.
                        blnSendMessage = LogMailDeliveryFailure(intActionCount, intCallID, 1, intLinkID, strTo, strCc, strBcc, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                    End If
                    If objAttachmentFolder <> "" Then
                        Try
                            ' The folder is deleted recursively; a failure is only logged and does
                            ' not change the row's outcome.
                            Directory.Delete(objAttachmentFolder, True)
                        Catch ex2 As Exception
                            WriteToDebugLog(Now() & ">> Failed to remove temporary folder for Fax: " & ex2.Source & " - " & ex2.Message)
                        End Try
                    End If
                End If

            End If

            ' A negative ActionID sends the row directly from its own MailFrom, MailTo, MailCc and
            ' MailBcc, with no queue address required.
            If intActionID < 0 Then
                'New Special Requirement - Send Audit Direct If Set 16 May 2012
                Dim strDirectFrom As String = ""
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("MailFrom")) Then
                    strDirectFrom = objDataSet.Tables("AuditLog").Rows(i)("MailFrom")
                Else
                    strDirectFrom = ""
                End If
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("Subject")) Then
                    strSubject = objDataSet.Tables("AuditLog").Rows(i)("Subject")
                Else
                    strSubject = ""
                End If
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("Notes")) Then
                    strBody = objDataSet.Tables("AuditLog").Rows(i)("Notes")
                Else
                    strBody = ""
                End If
                ' The same fallback to strErrorEmail applies as above, so strTo is empty here only
                ' when strErrorEmail is empty; in practice MailFrom decides whether the row is
                ' sent.
                If (IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("MailTo")) OrElse objDataSet.Tables("AuditLog").Rows(i)("MailTo") = "") Then
                    strTo = strErrorEmail
                    strSubject = "No To: Address Specified - " & strSubject
                Else
                    strTo = objDataSet.Tables("AuditLog").Rows(i)("MailTo")
                End If

                ' Subject and body are not checked in this group, so a row with an empty subject
                ' or body is still sent.
                If strDirectFrom <> "" And strTo <> "" Then
                    WriteToDebugLog(Now() & ">> Special Feature - About To Send Email (Audit Log: " & intActionCount.ToString & ") To: " & strTo)
                    oMailOutUtils.AddRecipients(objSMTPEmail, objEWSEmail, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("MailCc")) Then
                        strCc = objDataSet.Tables("AuditLog").Rows(i)("MailCc")
                    Else
                        strCc = ""
                    End If
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(i)("MailBcc")) Then
                        strBcc = objDataSet.Tables("AuditLog").Rows(i)("MailBcc")
                    Else
                        strBcc = ""
                    End If
                    oMailOutUtils.AddRecipients(objSMTPEmail, objEWSEmail, strTo, strCc, strBcc, blnTestMode, strTestEmail)

                    If Not IsNothing(objEWSEmail) Then
                        ' DecodeEmailAddress is called twice on MailFrom: with True for the
                        ' display name and with False for the address.
                        objEWSEmail.From = New EmailAddress(oMailOutUtils.DecodeEmailAddress(strDirectFrom, True), oMailOutUtils.DecodeEmailAddress(strDirectFrom, False))
                    Else
                        objSMTPEmail.From.Email = oMailOutUtils.DecodeEmailAddress(strDirectFrom, False)
                        objSMTPEmail.From.Name = oMailOutUtils.DecodeEmailAddress(strDirectFrom, True)
                    End If

                    If blnCheckBodyForHTML = True Then
                        If oUtils1.HTMLCheck(strBody) = False Then
                            strBody = Replace(strBody, vbCr, "<br />")
                        End If
                    End If
                    strBody = Branding(strBody, blnBranding)
                    strBody = ReplaceImageTag(strBody, objSMTPEmail, objEWSEmail)
                    strBody = ReplaceBaseURL(strBody)

                    If Not IsNothing(objEWSEmail) Then
                        objEWSEmail.Subject = strSubject
                        objEWSEmail.Body.BodyType = BodyType.HTML
                        objEWSEmail.Body = strBody
                        blnSendMessage = SendEmailObjectEWS(objEWSEmail)
                    Else
                        objSMTPEmail.Subject = strSubject
                        objSMTPEmail.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.HTML)
                        blnSendMessage = oMailOutUtils.SendEmailObject(objSMTPEmail, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                    End If
                    If (blnSendMessage = False) Then
                        If (UpdateSMTPRetries(intCallID, 1, intActionCount) > intNumSMTPRetries) Then
                            blnSendMessage = LogMailDeliveryFailure(intActionCount, intCallID, 1, intLinkID, strTo, strCc, strBcc, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                        Else
                            blnSendMessage = False
                        End If
                    End If
                Else
                    ' When the minimum fields are missing the row is only logged, and
                    ' blnSendMessage stays True.
                    WriteToDebugLog(Now() & ">> Special Feature - About To Send Email Failed (Audit Log: " & intActionCount.ToString & ") - Minimum Email Requirements Were Not Met")
                End If
            End If

            ' Reached after a successful send, or when blnSendMessage stayed True because no send
            ' was attempted. Notifications are written as logs through
            ' CreateWatcherNotificationLog, not sent here.
            If (blnSendMessage = True) Then

                Dim objMailUtil As New AlreRen.belroLor.Library.MailUtil
                objMailUtil.ConnectionString = strConnect
                ' The MailUtil object is loaded for this row's call before any ParseMailText call
                ' below.
                objMailUtil.GetCallDetails(oCallDetails.CallID)

                ' ActionID 20 also notifies the new-call queue watchers, using the queue's
                ' QWSubject and QWMessage templates.
                If intActionID = 20 Then

                    intQueueID = oCallDetails.QueueID
                    ' objWDataSet is another class member; it is cleared and replaced before each
                    ' watcher list is read.
                    objWDataSet.Clear()
                    objWDataSet = GetNewCallQueueWatchers(intQueueID)
                    strSubject = oQueueDetails.QWSubject
                    strBody = oQueueDetails.QWMessage
                    ' ReplaceImageTag gets the SMTP message and Nothing for the EWS one, whichever
                    ' transport the row used.
                    strBody = ReplaceImageTag(strBody, objSMTPEmail, Nothing)
                    ' ReplaceAuditTags receives the loop index i rather than the row's values, so
                    ' objDataSet must still hold the AuditLog rows in the order they were loaded.
                    strSubject = ReplaceAuditTags(strSubject, i, 1)
                    strBody = ReplaceAuditTags(strBody, i, 1)

                    ' ParseMailText runs on both subject and body with intRegionID, after the
                    ' audit tags are replaced.
                    strSubject = objMailUtil.ParseMailText(strSubject, intRegionID, True)
                    strBody = objMailUtil.ParseMailText(strBody, intRegionID, True)

                    ' Each watcher gets its own notification log, with the queue PrimaryAddress as
                    ' sender and the logging BCC address; a watcher with an empty Email is
                    ' skipped.
                    For j = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        strWatcherTo = objWDataSet.Tables("Watchers").Rows(j)("Email")
                        If (oQueueDetails.PrimaryAddress <> "" And strWatcherTo <> "" And strSubject <> "" And strBody <> "") Then
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If
                            strBody = ReplaceBaseURL(strBody)
                            WriteToDebugLog(Now() & ">> New Call Queue Watcher Notification Log about to be created for: " & strWatcherTo)
                            ' Each log is keyed by intSiteID and by the call, ActionID and
                            ' ActionCount of this audit row.
                            CreateWatcherNotificationLog(intSiteID, intCallID, 1, intActionID, intActionCount, oQueueDetails.PrimaryAddress, strWatcherTo, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If
                    Next

                End If

                ' Load_WatcherActions fills colWatcherActions for the row's queue, keyed by
                ' ActionID as text. An ActionID with no entry keeps a freshly created
                ' WatcherActions object and leaves blnWatcherActions False.
                Load_WatcherActions(intQueueID)
                Dim objWatcherActions As New WatcherActions
                blnWatcherActions = False
                If (colWatcherActions.Contains(intActionID.ToString)) Then
                    objWatcherActions = colWatcherActions.Item(intActionID.ToString)
                    blnWatcherActions = objWatcherActions.Watchers
                End If

                ' The queue, queue group and call watcher lists are each read and notified in
                ' turn, each with its own queue template pair; the owner rules at the end reuse
                ' the subject and body the call watcher step left.
                If blnWatcherActions = True Then

                    'Queue Watchers

                    intQueueID = oCallDetails.QueueID
                    objWDataSet.Clear()
                    objWDataSet = GetQueueWatchers(intQueueID)
                    strSubject = oQueueDetails.QWSubject
                    strBody = oQueueDetails.QWMessage
                    strBody = ReplaceImageTag(strBody, objSMTPEmail, Nothing)
                    strSubject = ReplaceAuditTags(strSubject, i, 1)
                    strBody = ReplaceAuditTags(strBody, i, 1)

                    strSubject = objMailUtil.ParseMailText(strSubject, intRegionID, True)
                    strBody = objMailUtil.ParseMailText(strBody, intRegionID, True)

                    For j = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        strWatcherTo = objWDataSet.Tables("Watchers").Rows(j)("Email")
                        ' With blnOwnerIsCallWatcher set, the call owner's UserEmail is blanked
                        ' out of this list, so the owner is notified only once, by the owner step
                        ' further down.
                        If blnOwnerIsCallWatcher = True And strWatcherTo = oCallDetails.UserEmail Then strWatcherTo = ""
                        If (oQueueDetails.PrimaryAddress <> "" And strWatcherTo <> "" And strSubject <> "" And strBody <> "") Then
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If
                            strBody = ReplaceBaseURL(strBody)
                            WriteToDebugLog(Now() & ">> Queue Watcher Notification Log about to be created for: " & strWatcherTo)
                            CreateWatcherNotificationLog(intSiteID, intCallID, 1, intActionID, intActionCount, oQueueDetails.PrimaryAddress, strWatcherTo, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If
                    Next

                    'Queue Group Watchers
                    intQueueID = oCallDetails.QueueID
                    intSkillGroupID = oCallDetails.SkillGroupID
                    objWDataSet.Clear()
                    ' Group watchers are chosen by both the queue and the call's SkillGroupID, and
                    ' they use the queue's GWSubject and GWMessage.
                    objWDataSet = GetQueueGroupWatchers(intQueueID, intSkillGroupID)
                    strSubject = oQueueDetails.GWSubject
                    strBody = oQueueDetails.GWMessage
                    strBody = ReplaceImageTag(strBody, objSMTPEmail, Nothing)
                    strSubject = ReplaceAuditTags(strSubject, i, 1)
                    strBody = ReplaceAuditTags(strBody, i, 1)
                    strSubject = objMailUtil.ParseMailText(strSubject, intRegionID, True)
                    strBody = objMailUtil.ParseMailText(strBody, intRegionID, True)
                    For j = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        strWatcherTo = objWDataSet.Tables("Watchers").Rows(j)("Email")
                        If blnOwnerIsCallWatcher = True And strWatcherTo = oCallDetails.UserEmail Then strWatcherTo = ""
                        If (oQueueDetails.PrimaryAddress <> "" And strWatcherTo <> "" And strSubject <> "" And strBody <> "") Then
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If
                            strBody = ReplaceBaseURL(strBody)
                            WriteToDebugLog(Now() & ">> Queue Group Watcher Notification Log about to be created for: " & strWatcherTo)
                            CreateWatcherNotificationLog(intSiteID, intCallID, 1, intActionID, intActionCount, oQueueDetails.PrimaryAddress, strWatcherTo, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If
                    Next
                    'Call Watchers
                    objWDataSet.Clear()
                    ' Call watchers are read for this call with GetRecordWatchers and use the
                    ' queue's CWSubject and CWMessage.
                    objWDataSet = GetRecordWatchers(intCallID, 1)
                    strSubject = oQueueDetails.CWSubject
                    strBody = oQueueDetails.CWMessage
                    strBody = ReplaceImageTag(strBody, objSMTPEmail, Nothing)
                    strSubject = ReplaceAuditTags(strSubject, i, 1)
                    strBody = ReplaceAuditTags(strBody, i, 1)
                    strSubject = objMailUtil.ParseMailText(strSubject, intRegionID, True)
                    strBody = objMailUtil.ParseMailText(strBody, intRegionID, True)
                    For j = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        strWatcherTo = objWDataSet.Tables("Watchers").Rows(j)("Email")
                        If (oQueueDetails.PrimaryAddress <> "" And strWatcherTo <> "" And strSubject <> "" And strBody <> "") Then
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If
                            strBody = ReplaceBaseURL(strBody)
                            WriteToDebugLog(Now() & ">> Call Watcher Notification Log about to be created for: " & strWatcherTo)
                            CreateWatcherNotificationLog(intSiteID, intCallID, 1, intActionID, intActionCount, oQueueDetails.PrimaryAddress, strWatcherTo, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If
                    Next

                    '//Send Call Watcher (Owner) If Global Option Is Set
                    If blnOwnerIsCallWatcher = True Then
                        ' The owner's notification reuses strSubject and strBody, which still hold
                        ' the call watcher text prepared above; a missing UserEmail skips it.
                        strWatcherTo = oCallDetails.UserEmail
                        If (oQueueDetails.PrimaryAddress <> "" And strWatcherTo <> "" And strSubject <> "" And strBody <> "") Then
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If
                            strBody = ReplaceBaseURL(strBody)
                            WriteToDebugLog(Now() & ">> Call Watcher (Owner Is Call Watcher Enabled) Notification Log about to be created for: " & strWatcherTo)
                            CreateWatcherNotificationLog(intSiteID, intCallID, 1, intActionID, intActionCount, oQueueDetails.PrimaryAddress, strWatcherTo, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If
                    Else
                        ' Without the owner option, the owner is notified only for ActionID 19
                        ' with blnNotifyOwnerOnEmailUpdateFromRequestor set, again with the call
                        ' watcher text.
                        If intActionID = 19 And blnNotifyOwnerOnEmailUpdateFromRequestor = True Then

                            strWatcherTo = oCallDetails.UserEmail

                            ' When the call has no owner address, the queue's SecondaryAddress is
                            ' notified instead.
                            If strWatcherTo = "" Then
                                strWatcherTo = oQueueDetails.SecondaryAddress
                            End If

                            If (oQueueDetails.PrimaryAddress <> "" And strWatcherTo <> "" And strSubject <> "" And strBody <> "") Then
                                If blnCheckBodyForHTML = True Then
                                    If oUtils1.HTMLCheck(strBody) = False Then
                                        strBody = Replace(strBody, vbCr, "<br />")
                                    End If
                                End If
                                strBody = ReplaceBaseURL(strBody)
                                WriteToDebugLog(Now() & ">> Call Watcher Message (Email Update From Requestor) about to create Notification Log for: " & strWatcherTo)
                                CreateWatcherNotificationLog(intSiteID, intCallID, 1, intActionID, intActionCount, oQueueDetails.PrimaryAddress, strWatcherTo, "", strLoggingBCCAddress, strSubject, strBody, True)
                            End If
                        End If
                    End If
                End If


                ' Requestor notifications depend only on the WatcherActions entry, not on
                ' blnWatcherActions, and both requestors share one call update template named by
                ' its TemplateID.
                If objWatcherActions.PrimaryIsWatcher = True Or objWatcherActions.SecondaryIsWatcher = True Then
                    Dim strRequestorSubject As String = String.Empty
                    Dim strRequestorBody As String = String.Empty
                    Dim blnTemplateLoaded As Boolean = False

                    WriteToDebugLog(Now() & ">> Primary Or Secondary Requestor Watcher Notification Enabled - About To Load Template.")

                    Dim objCallUpdateTemplateDetails As New AlreRen.belroLor.Library.CallUpdateTemplateDetails

                    objCallUpdateTemplateDetails.ConnectionString = strConnect
                    objCallUpdateTemplateDetails.TemplateID = objWatcherActions.TemplateID
                    Try
                        ' The template counts as loaded only when GetCallUpdateTemplateDetails
                        ' returns True; a False result or an exception is logged, and no requestor
                        ' notification is created.
                        If objCallUpdateTemplateDetails.GetCallUpdateTemplateDetails() = True Then
                            blnTemplateLoaded = True
                            strRequestorSubject = objCallUpdateTemplateDetails.Subject
                            strRequestorBody = objCallUpdateTemplateDetails.Body
                        Else
                            WriteToDebugLog(Now() & ">> Template Invalid - Notification Will Not Be Created.")
                        End If
                    Catch ex As Exception
                        WriteToDebugLog(Now() & ">> Failed to load update template details for templateid = " & objWatcherActions.TemplateID.ToString & ": " & ex.Source & " - " & ex.Message)
                    End Try
                    objCallUpdateTemplateDetails = Nothing

                    If blnTemplateLoaded = True Then

                        'Primary Requestor
                        If objWatcherActions.PrimaryIsWatcher = True Then

                            ' Each requestor starts again from the raw template text, so the
                            ' primary's replacements never leak into the secondary's copy.
                            strSubject = strRequestorSubject
                            strBody = strRequestorBody
                            strSubject = ReplaceAuditTags(strSubject, i, 1)
                            strBody = ReplaceAuditTags(strBody, i, 1)
                            strSubject = objMailUtil.ParseMailText(strSubject, intRegionID, True)
                            strBody = objMailUtil.ParseMailText(strBody, intRegionID, True)

                            strWatcherTo = oCallDetails.Email
                            ' Name tags are replaced after ParseMailText, case-insensitively
                            ' (vbTextCompare) and for every occurrence (count -1); for example,
                            ' "Dear [requestorfirstname]" becomes "Dear " followed by FirstName.
                            strSubject = Replace(strSubject, "[REQUESTORFIRSTNAME]", oCallDetails.FirstName, 1, -1, vbTextCompare)
                            strSubject = Replace(strSubject, "[REQUESTORLASTNAME]", oCallDetails.LastName, 1, -1, vbTextCompare)
                            strBody = Replace(strBody, "[REQUESTORFIRSTNAME]", oCallDetails.FirstName, 1, -1, vbTextCompare)
                            strBody = Replace(strBody, "[REQUESTORLASTNAME]", oCallDetails.LastName, 1, -1, vbTextCompare)
                            If (oQueueDetails.PrimaryAddress <> "" And strWatcherTo <> "" And strSubject <> "" And strBody <> "") Then

                                If blnCheckBodyForHTML = True Then
                                    If oUtils1.HTMLCheck(strBody) = False Then
                                        strBody = Replace(strBody, vbCr, "<br />")
                                    End If
                                End If
                                ' Here ReplaceImageTag runs after the name tags, whereas the
                                ' watcher steps run it on the raw template.
                                strBody = ReplaceImageTag(strBody, objSMTPEmail, Nothing)
                                strBody = ReplaceBaseURL(strBody)
                                WriteToDebugLog(Now() & ">> Primary Requestor Watcher Notification Log about to be created for: " & strWatcherTo)
                                CreateWatcherNotificationLog(intSiteID, intCallID, 1, intActionID, intActionCount, oQueueDetails.PrimaryAddress, strWatcherTo, "", strLoggingBCCAddress, strSubject, strBody, True)
                            End If
                        End If

                        'Secondary Requestor
                        If objWatcherActions.SecondaryIsWatcher = True Then

                            strSubject = strRequestorSubject
                            strBody = strRequestorBody

                            strSubject = ReplaceAuditTags(strSubject, i, 1)
                            strBody = ReplaceAuditTags(strBody, i, 1)

                            strSubject = objMailUtil.ParseMailText(strSubject, intRegionID, True)
                            strBody = objMailUtil.ParseMailText(strBody, intRegionID, True)

                            ' The secondary requestor gets the ReqEmail address, with ReqFirstName
                            ' and ReqLastName filling the same tags.
                            strWatcherTo = oCallDetails.ReqEmail
                            strSubject = Replace(strSubject, "[REQUESTORFIRSTNAME]", oCallDetails.ReqFirstName, 1, -1, vbTextCompare)
                            strSubject = Replace(strSubject, "[REQUESTORLASTNAME]", oCallDetails.ReqLastName, 1, -1, vbTextCompare)
                            strBody = Replace(strBody, "[REQUESTORFIRSTNAME]", oCallDetails.ReqFirstName, 1, -1, vbTextCompare)
                            strBody = Replace(strBody, "[REQUESTORLASTNAME]", oCallDetails.ReqLastName, 1, -1, vbTextCompare)
                            If (oQueueDetails.PrimaryAddress <> "" And strWatcherTo <> "" And strSubject <> "" And strBody <> "") Then

                                If blnCheckBodyForHTML = True Then
                                    If oUtils1.HTMLCheck(strBody) = False Then
                                        strBody = Replace(strBody, vbCr, "<br />")
                                    End If
                                End If
                                strBody = ReplaceImageTag(strBody, objSMTPEmail, Nothing)
                                strBody = ReplaceBaseURL(strBody)
                                WriteToDebugLog(Now() & ">> Secondary Requestor Watcher Notification Log about to be created for: " & strWatcherTo)
                                CreateWatcherNotificationLog(intSiteID, intCallID, 1, intActionID, intActionCount, oQueueDetails.PrimaryAddress, strWatcherTo, "", strLoggingBCCAddress, strSubject, strBody, True)
                            End If
                        End If

                    End If
                End If

                ' Both helpers are released before the attachment folder is removed.
                objWatcherActions = Nothing
                objMailUtil = Nothing

            End If

            'Delete Attachment Folder If Present
            If (intAttachmentCount <> 0) Then
                ' The folder is removed recursively whenever the row had attachment records, even
                ' if it was never created, and any failure is swallowed.
                Try
                    Directory.Delete(strAttachmentFolder, True)
                Catch ex As System.Exception
                    blnDownloadAttachments = False
                End Try
            End If

            If (blnSendMessage = True) Then
                ' Only rows ending with blnSendMessage True reach UpdateSendMailFlag. A row left
                ' False by a counted retry is not passed to it, so the next pass picks that row up
                ' again as long as its SendMail stays 1.
                UpdateSendMailFlag(intActionCount, 1)
            End If

        Next

        ' The shared data sets are cleared, not released, so the class members remain usable by
        ' later calls.
        objDataSet.Clear()
        objWDataSet.Clear()

        oCallDetails = Nothing
        oQueueDetails = Nothing
        ' The SMTP message object is dropped only after every row is done, since all rows shared
        ' it.
        objSMTPEmail = Nothing
    End Sub

End Class
