' Sends the mail queued in the change request audit table and records the outcome.
' CheckChangeRequestAudit reads every audit row flagged SendMail = 1 and loads the row's change
' request and queue. It then chooses SMTP or Exchange Web Services for that queue, stages any
' attachments in a temporary folder, and builds and sends a message according to the row's
' ActionID. When the send succeeds, or when nothing needed sending, it writes watcher notification
' log entries and calls UpdateSendMailFlag; a failed send leaves the row pending until a per-row
' retry count passes the limit. It relies on class-level state such as objDataSet, objWDataSet and
' the SMTP, fax and mode settings, and Option Strict Off lets untyped DataRow values be assigned
' directly to Integer and String variables.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading
Imports Microsoft.Exchange.WebServices.Data
Imports Quiksoft.EasyMail.SMTP
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class obnoTia

#Region " Check Change Request Audit Sub "

    ''' <summary>
    ''' Processes the whole pending queue in one pass and returns nothing; every outcome is a side
    ''' effect: mail sent, retry counters updated, delivery failures logged, watcher notification
    ''' logs created and send flags updated. Within a row the ActionID blocks below are separate If
    ''' statements, and no ID appears in more than one sending block, so at most one of them sends
    ''' mail for a row. The watcher section that follows runs independently of which block matched.
    ''' </summary>
    Sub CheckChangeRequestAudit()
        Dim objADataSet As New DataSet
        Dim intCounter As Integer = 0
        Dim intCounter2 As Integer = 0
        Dim intCounter3 As Integer = 0
        Dim lngQueueID As Integer = 0
        Dim lngChangeRequestID As Integer = 0
        Dim lngLinkID As Integer = 0
        Dim lngActionID As Integer = 0
        Dim lngActionCount As Integer = 0
        Dim lngAttachmentCount As Integer = 0
        Dim lngSkillGroupID As Integer = 0
        Dim intSeqNum As Integer = 0
        Dim strSubject As String = String.Empty
        Dim strBody As String = String.Empty
        Dim strWatcherEmail As String = String.Empty
        Dim strAttachmentPath As String = String.Empty
        Dim strAttachmentFilename As String = String.Empty
        ' Receives the attachment content from GetAttachmentFromDB when no file path comes back,
        ' and is then attached as a stream instead of a file.
        Dim objStream As MemoryStream = Nothing
        Dim strAuditTempFolder As String = String.Empty
        Dim strTo As String = String.Empty
        Dim strCc As String = String.Empty
        Dim strBcc As String = String.Empty
        Dim blnTempFolder As Boolean = False
        Dim blnContinue As Boolean = False
        Dim blnEmailRequestors As Boolean = False
        ' Both detail objects are created once and reloaded for each audit row by setting the ID
        ' and calling their Get method, so after loading they describe the current row's change
        ' request and queue.
        Dim oChangeRequestDetails As New AlreRen.belroLor.Library.ChangeRequestDetails
        Dim oQueueDetails As New AlreRen.belroLor.Library.QueueDetails
        Dim oSQLDatabase As SqlDatabase

        ' Both share the connection string used for the audit query itself.
        oChangeRequestDetails.ConnectionString = strConnect
        oQueueDetails.ConnectionString = strConnect

        objADataSet.Clear()
        Try
            ' Only rows still flagged SendMail = 1 are read, in ActionCount then ActionDate order.
            ' ActionCount is the identifier this method passes to the attachment, retry,
            ' failure-log and flag calls for the entry.
            strSQL = "SELECT ActionCount, ChangeRequestID, LinkID, ActionID, ActionDate, PerformedOn, TimeWorked, UserID, Description, Notes, Headers, Subject, ResUserID, SendMail, MailFrom, MailTo, MailCc, MailBcc FROM tbl_ChangeRequestAudit WHERE SendMail = 1 ORDER BY ActionCount, ActionDate"
            oSQLDatabase = New SqlDatabase(strConnect)
            ' objDataSet is a class-level field, so it is emptied before it is replaced by the new
            ' result.
            objDataSet.Clear()
            objDataSet = oSQLDatabase.ExecuteDataSet(CommandType.Text, strSQL)
            ' Every later lookup uses the table name AuditLog, so this rename must stay in step
            ' with them.
            objDataSet.Tables(0).TableName = "AuditLog"
            oSQLDatabase = Nothing
        Catch myException As Exception
            ' On a load failure nothing is sent and no flag changes, so the rows remain flagged
            ' for a later call.
            WriteToDebugLog(Now & ">> Failed to load Audit Log: " & myException.Source & " - " & myException.Message)
            Exit Sub
        End Try

        ' The row count is taken once from this result; rows written to the table after the query
        ' are not seen until a later call.
        Dim intNumRecords As Integer = objDataSet.Tables("AuditLog").Rows.Count

        'Load the email library and set-up the default settings (but they'll need changing if we are sending a test email) and set the counter back to zero
        Quiksoft.EasyMail.SMTP.License.Key = "YOUR-EASYMAIL-SMTP-LICENSE-KEY"
        Quiksoft.EasyMail.SSL.License.Key = "YOUR-EASYMAIL-SSL-LICENSE-KEY"
        ' One SMTP message object serves every row; each row resets it and clears recipients, body
        ' parts and attachments before use, so nothing carries over from the previous row.
        Dim objMessage As New Quiksoft.EasyMail.SMTP.EmailMessage
        ' These are filled by InitEWSEmailMsg when the protocol is not 1. The sending steps below
        ' test whether objMessageEWS is Nothing to choose between Exchange Web Services and the
        ' SMTP message.
        Dim objExchangeService As ExchangeService = Nothing
        Dim objMessageEWS As Microsoft.Exchange.WebServices.Data.EmailMessage = Nothing
        Dim objRecipient As New Quiksoft.EasyMail.SMTP.Recipient
        ' Starts True for each row. It stays True when the ActionID matches no sending block or a
        ' block's minimum conditions are not met, which lets the watcher section run and the row
        ' be flagged as sent.
        Dim blnSendResults As Boolean = True

        For intCounter = 0 To intNumRecords - 1
            ' Per-row resets so that a previous row's temp folder state or send result cannot
            ' affect this row.
            blnTempFolder = False
            blnSendResults = True

            'Work out whether something needs to be sent
            lngChangeRequestID = objDataSet.Tables("AuditLog").Rows(intCounter).Item("ChangeRequestID")

            ' A null LinkID becomes 0; the value is only passed on to LogMailDeliveryFailure.
            If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("LinkID")) Then
                lngLinkID = objDataSet.Tables("AuditLog").Rows(intCounter).Item("LinkID")
            Else
                lngLinkID = 0
            End If

            'Get the user details for the change request
            oChangeRequestDetails.ChangeRequestID = lngChangeRequestID
            ' Loads the change request so its QueueID, requestor addresses, names and owner
            ' details are available for the rest of the row.
            oChangeRequestDetails.GetChangeRequestDetails()
            lngQueueID = oChangeRequestDetails.QueueID

            'Get the queue details
            oQueueDetails.QueueID = lngQueueID
            ' Loads the queue for its mail settings, sender addresses and watcher templates.
            oQueueDetails.GetQueueDetails()

            ' Chooses the outgoing protocol: a queue with SMTPStatus set uses its own protocol;
            ' otherwise the global setting applies, with a global value of 0 treated as 1. Only
            ' the value 1 takes the SMTP path below; any other value tries Exchange Web Services
            ' first. Example: SMTPStatus False and a global value of 0 gives 1, so SMTP.
            If oQueueDetails.SMTPStatus = True Then
                intMailOutProtocol = oQueueDetails.SMTPProtocol
            Else
                If oGlobalSettings.MailOutProtocol = 0 Then
                    intMailOutProtocol = 1
                Else
                    intMailOutProtocol = oGlobalSettings.MailOutProtocol
                End If
            End If

            ' ActionID decides which sending block runs; ActionCount identifies this audit entry
            ' in the calls that follow.
            lngActionID = objDataSet.Tables("AuditLog").Rows(intCounter).Item("ActionID")
            lngActionCount = objDataSet.Tables("AuditLog").Rows(intCounter).Item("ActionCount")

            'Retrieve details of any attachments linked to the audit log entry
            objADataSet = GetAttachmentDetails(lngActionCount, 8)
            ' The attachment list is looked up by ActionCount with the constant 8 that every audit
            ' call in this method passes. Its row count controls both the staging below and the
            ' folder deletion at the end of the row.
            lngAttachmentCount = objADataSet.Tables("Attachments").Rows.Count
            'Check to see that the protocol we are using is SMTP
            If intMailOutProtocol = 1 Then
                ' With objMessageEWS set to Nothing, every send step for this row uses the SMTP
                ' message, which is cleared of the previous row's content here.
                objMessageEWS = Nothing
                objMessage.Reset()
                objMessage.Recipients.Clear()
                objMessage.BodyParts.Clear()
                objMessage.Attachments.Clear()
            Else
                'Initialise EWS message object
                objExchangeService = Nothing
                objMessageEWS = Nothing
                ' If every attempt below fails the row is sent on the SMTP message, so it is
                ' emptied here as well.
                objMessage.Reset()
                objMessage.Recipients.Clear()
                objMessage.BodyParts.Clear()
                objMessage.Attachments.Clear()
                ' Counts attempts to set up the Exchange Web Services message; the count is also
                ' passed to InitEWSEmailMsg.
                Dim intEWSCount2 As Integer = 0

                ' Tries InitEWSEmailMsg up to intNumSMTPRetries + 1 times with the first SMTP
                ' server entry, the SMTP account and password and the queue details, and waits
                ' three seconds after each failed attempt. Example: with intNumSMTPRetries = 2
                ' there are at most three attempts and up to nine seconds of waiting before the
                ' row continues.
                Do While intEWSCount2 <= intNumSMTPRetries
                    If InitEWSEmailMsg(objExchangeService, objMessageEWS, strSMTPServers(0), strSMTPAccount, strSMTPPassword, intEWSCount2, oQueueDetails) Then
                        Exit Do
                    End If
                    ' The wait also follows the last failed attempt, so a complete failure adds
                    ' three more seconds before the row moves on.
                    Thread.Sleep(3000)
                    intEWSCount2 += 1
                Loop
            End If

            'Check for any attachments linked to the audit log entry
            strAuditTempFolder = ""
            ' Attachments are staged in a new folder named with a fresh GUID under strTempFolder,
            ' so two rows do not share files.
            If lngAttachmentCount <> 0 Then
                blnTempFolder = True
                strAuditTempFolder = strTempFolder & GUIDGen()
                Try
                    Directory.CreateDirectory(strAuditTempFolder)
                Catch myException As Exception
                    ' If the folder cannot be created, the row is still processed and sent, only
                    ' without any of its attachments.
                    blnTempFolder = False
                    WriteToDebugLog(Now & ">> Igonoring all attachments: " & myException.Message.ToString())
                End Try

                If blnTempFolder = True Then
                    'Iterate through the attachments retrieving those linked to the audit log entry
                    For intCounter3 = 0 To lngAttachmentCount - 1
                        ' Attachment rows with a null SeqNum are skipped; the others are fetched
                        ' by ActionCount, the constant 8 and their SeqNum.
                        If Not IsDBNull(objADataSet.Tables("Attachments").Rows(intCounter3).Item("SeqNum")) Then
                            intSeqNum = objADataSet.Tables("Attachments").Rows(intCounter3).Item("SeqNum")

                            ' Returns the attachment through its reference arguments: a file name
                            ' and path when the content was written into the temp folder,
                            ' otherwise content in objStream.
                            GetAttachmentFromDB(strAuditTempFolder, lngActionCount, 8, intSeqNum, objStream, strAttachmentFilename, strAttachmentPath)

                            'Add the attachments to the email
                            If strAttachmentFilename <> "" And strAttachmentPath <> "" Then
                                ' A file written to disk is attached by path under its returned
                                ' name, on whichever message object this row uses.
                                If Not IsNothing(objMessageEWS) Then
                                    'Add as file attachment
                                    objMessageEWS.Attachments.AddFileAttachment(strAttachmentPath, strAttachmentFilename)
                                Else
                                    objMessage.Attachments.Add(strAttachmentFilename, strAttachmentPath)
                                End If
                            Else
                                ' When the file name or the path comes back empty, the content is
                                ' attached from the stream under the returned file name.
                                If Not IsNothing(objMessageEWS) Then
                                    'Add as stream attachment
                                    objMessageEWS.Attachments.AddFileAttachment(strAttachmentFilename, objStream)
                                Else
                                    objMessage.Attachments.Add(objStream, strAttachmentFilename)
                                End If
                            End If
                        End If
                    Next intCounter3
                End If
            End If

            '****************************************************************************************************************************************************
            '****************************************************************************************************************************************************
            '* These first actions are admin actions
            '* 237 = Admin Sent Email
            '* 238 = Admin Sent Email & Resolved
            '* 243 = Admin Sent Email & Closed
            '* 244 = Admin Sent Email & Resolved & Closed
            '* 251 = Admin Email To Requestor & Update Email Addresses
            '****************************************************************************************************************************************************
            '****************************************************************************************************************************************************
            If lngActionID = 237 Or lngActionID = 238 Or lngActionID = 243 Or lngActionID = 244 Or lngActionID = 251 Then
                'This is an admin email to the requestor
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")) Then
                    ' A null Subject or Notes becomes an empty string, which blocks the send
                    ' below; the Notes column supplies the message body.
                    strSubject = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")
                Else
                    strSubject = ""
                End If
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")) Then
                    strBody = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")
                Else
                    strBody = ""
                End If
                ' Records whether the requestor address chosen by intEmailRequestors exists: 1
                ' needs Email, 2 needs ReqEmail and 3 needs either. Any other value leaves it
                ' False, so nothing is sent while blnSendResults stays True and the row is still
                ' flagged as sent.
                blnContinue = False
                'Check for the primary email address and the secondary email address
                Select Case intEmailRequestors
                    Case 1
                        'Primary Email Address
                        If oChangeRequestDetails.Email <> "" Then
                            blnContinue = True
                        End If
                    Case 2
                        'Secondary Email Address
                        If oChangeRequestDetails.ReqEmail <> "" Then
                            blnContinue = True
                        End If
                    Case 3
                        'Primary + Secondary
                        If oChangeRequestDetails.Email <> "" Then
                            blnContinue = True
                        End If
                        If oChangeRequestDetails.ReqEmail <> "" Then
                            blnContinue = True
                        End If
                End Select

                'Work out whether something needs to be sent
                If strSubject <> "" And strBody <> "" And oQueueDetails.PrimaryAddress <> "" And blnContinue = True Then
                    'Check to see that the protocol we are using is SMTP
                    If Not (IsNothing(objMessageEWS)) Then
                        ' In this block the queue's PrimaryAddress goes through DecodeEmailAddress
                        ' with False to get the sender address. The sender name comes from
                        ' GetEmailFromName using the change request's HDUserFullName and the
                        ' queue's PrimaryDisplayName.
                        objMessageEWS.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(GetEmailFromName(oChangeRequestDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName), oMailOutUtils.DecodeEmailAddress(oQueueDetails.PrimaryAddress, False))
                    Else
                        objMessage.From.Email = oMailOutUtils.DecodeEmailAddress(oQueueDetails.PrimaryAddress, False)
                        objMessage.From.Name = GetEmailFromName(oChangeRequestDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName)
                    End If
                    'Add recipient address
                    Call oMailOutUtils.AddRecipients(objMessage, objMessageEWS, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)

                    'Add recipient address
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")) Then
                        strCc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")
                    Else
                        strCc = ""
                    End If
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")) Then
                        strBcc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")
                    Else
                        strBcc = ""
                    End If

                    ' The To address follows the same intEmailRequestors value as the check above.
                    ' Case 3 joins both addresses with a semicolon even when one is empty.
                    ' Example: Email ABC and an empty ReqEmail give ABC; as the To text.
                    Select Case intEmailRequestors
                        Case 1
                            'Primary Email Address
                            strTo = oChangeRequestDetails.Email
                            Call oMailOutUtils.AddRecipients(objMessage, objMessageEWS, strTo, strCc, strBcc, blnTestMode, strTestEmail)

                        Case 2
                            'Secondary Email Address
                            strTo = oChangeRequestDetails.ReqEmail
                            Call oMailOutUtils.AddRecipients(objMessage, objMessageEWS, strTo, strCc, strBcc, blnTestMode, strTestEmail)

                        Case 3
                            'Primary + Secondary
                            strTo = oChangeRequestDetails.Email & ";" & oChangeRequestDetails.ReqEmail
                            Call oMailOutUtils.AddRecipients(objMessage, objMessageEWS, strTo, strCc, strBcc, blnTestMode, strTestEmail)

                    End Select

                    'Check that the body is in HTML format
                    If blnCheckBodyForHTML = True Then
                        ' Runs only when blnCheckBodyForHTML is set: a body that HTMLCheck rejects
                        ' has each carriage return replaced with a br tag. Example: Line1, CR LF,
                        ' Line2 becomes Line1<br /> followed by LF and Line2, because only vbCr is
                        ' replaced. Branding then appends the footer before the image and base URL
                        ' rewrites, so those rewrites also cover the footer.
                        If oUtils1.HTMLCheck(strBody) = False Then
                            'br tags added
                            strBody = Replace(strBody, vbCr, "<br />")
                        End If
                    End If

                    'Retrieve any images and Append the branding footer to the bottom of the email
                    strBody = Branding(strBody, blnBranding)
                    'Replace embedded images
                    strBody = ReplaceImageTag(strBody, objMessage, objMessageEWS)
                    'Replace base URL
                    strBody = ReplaceBaseURL(strBody)

                    ' Action 238 sends only when intEmailResolveAndClose is 1. With any other
                    ' value nothing is sent, blnSendResults stays True, and the watchers still run
                    ' and the row is flagged as sent. The other IDs in this block take the Else
                    ' branch.
                    If lngActionID = 238 Then
                        'This is an admin email to the requestor and include resolve code
                        If intEmailResolveAndClose = 1 Then
                            'Send a normal email templated email
                            If Not IsNothing(objMessageEWS) Then
                                ' The subject and HTML body are set on the EWS message, and
                                ' SendEmailObjectEWS returns the result used by the retry
                                ' handling.
                                objMessageEWS.Subject = strSubject
                                objMessageEWS.Body = strBody
                                objMessageEWS.Body.BodyType = BodyType.HTML
                                blnSendResults = SendEmailObjectEWS(objMessageEWS)
                            Else
                                objMessage.Subject = strSubject
                                objMessage.BodyParts.Add(strBody, BodyPartFormat.HTML)
                                ' The SMTP send uses the shared server list, timeout, port,
                                ' authentication, TLS, logging and date-header settings plus the
                                ' queue details, and its Boolean result drives the retry handling
                                ' below.
                                blnSendResults = oMailOutUtils.SendEmailObject(objMessage, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                            End If
                            'Check the success of the email sending process
                            If blnSendResults = False Then
                                'Send failed and we need to know if the retry limit has been reached
                                If UpdateSMTPRetries(lngChangeRequestID, 8, lngActionCount) > intNumSMTPRetries Then
                                    ' UpdateSMTPRetries returns this row's failure count, and the
                                    ' row stays pending until that count exceeds
                                    ' intNumSMTPRetries. Example: with a limit of 3, failures 1 to
                                    ' 3 leave blnSendResults False and the row is tried again on a
                                    ' later call. On the fourth failure LogMailDeliveryFailure is
                                    ' called, and its result decides whether watchers run and the
                                    ' flag is updated.
                                    blnSendResults = LogMailDeliveryFailure(lngActionCount, lngChangeRequestID, 8, lngLinkID, strTo, strCc, strBcc, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                                Else
                                    ' Skips the watcher section and leaves the SendMail flag
                                    ' unchanged, so the row is read again on a later call.
                                    blnSendResults = False
                                End If
                            End If
                        End If
                    Else
                        'Send a normal email templated email
                        If Not IsNothing(objMessageEWS) Then
                            objMessageEWS.Subject = strSubject
                            objMessageEWS.Body = strBody
                            objMessageEWS.Body.BodyType = BodyType.HTML
                            ' Same send steps as the 238 branch, for the remaining admin requestor
                            ' actions.
                            blnSendResults = SendEmailObjectEWS(objMessageEWS)
                        Else
                            objMessage.Subject = strSubject
                            objMessage.BodyParts.Add(strBody, BodyPartFormat.HTML)
                            blnSendResults = oMailOutUtils.SendEmailObject(objMessage, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                        End If

                        'Check the success of the email sending process
                        If blnSendResults = False Then
                            'Send failed and we need to know if the retry limit has been reached
                            If UpdateSMTPRetries(lngChangeRequestID, 8, lngActionCount) > intNumSMTPRetries Then
                                ' Same retry rule as in the 238 branch: a delivery failure is
                                ' logged only after the failure count passes the limit.
                                blnSendResults = LogMailDeliveryFailure(lngActionCount, lngChangeRequestID, 8, lngLinkID, strTo, strCc, strBcc, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                            Else
                                blnSendResults = False
                            End If
                        End If
                    End If
                End If
            End If

            '****************************************************************************************************************************************************
            '****************************************************************************************************************************************************
            '* These first actions are admin actions
            '* 248 = Admin Email to Watcher(s)
            '* 249 = Admin Email to Watcher(s) & Resolved
            '* 259 = Admin Email to Watcher(s) & Closed
            '* 260 = Admin Email to Watcher(s) & Resolved & Closed
            '****************************************************************************************************************************************************
            '****************************************************************************************************************************************************
            If lngActionID = 248 Or lngActionID = 249 Or lngActionID = 259 Or lngActionID = 260 Then
                'This is an admin email to the watchers
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")) Then
                    ' As in the requestor block, a null Subject or Notes becomes empty and
                    ' prevents the send.
                    strSubject = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")
                Else
                    strSubject = ""
                End If
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")) Then
                    strBody = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")
                Else
                    strBody = ""
                End If
                'Work out whether something needs to be sent
                If strSubject <> "" And strBody <> "" And oQueueDetails.PrimaryAddress <> "" Then
                    'Check to see that the protocol we are using is SMTP
                    If Not (IsNothing(objMessageEWS)) Then
                        ' Unlike the requestor block, this block uses the queue's PrimaryAddress
                        ' as stored, without DecodeEmailAddress.
                        objMessageEWS.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(GetEmailFromName(oChangeRequestDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName), oQueueDetails.PrimaryAddress)
                    Else
                        objMessage.From.Email = oQueueDetails.PrimaryAddress
                        objMessage.From.Name = GetEmailFromName(oChangeRequestDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName)
                    End If
                    'Add recipient address
                    Call oMailOutUtils.AddRecipients(objMessage, objMessageEWS, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)

                    'Add recipient address
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")) Then
                        strCc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")
                    Else
                        strCc = ""
                    End If
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")) Then
                        strBcc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")
                    Else
                        strBcc = ""
                    End If

                    ' A null or empty MailTo sends the message to strErrorEmail instead and marks
                    ' the subject. Example: the subject Update becomes No To: Address Specified -
                    ' Update.
                    If IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo")) OrElse objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo") = "" Then
                        'No To: Address Specified
                        strTo = strErrorEmail
                        strSubject = "No To: Address Specified - " & strSubject
                    Else
                        'To: Address Specified on the Audit Log entry
                        strTo = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo")
                    End If
                    ' Here the To address comes from the audit row itself, not from the change
                    ' request, together with the row's Cc and Bcc.
                    Call oMailOutUtils.AddRecipients(objMessage, objMessageEWS, strTo, strCc, strBcc, blnTestMode, strTestEmail)

                    'Check that the body is in HTML format
                    If blnCheckBodyForHTML = True Then
                        ' Same HTML conversion, branding, image and base URL steps as the
                        ' requestor block, in the same order.
                        If oUtils1.HTMLCheck(strBody) = False Then
                            'br tags added
                            strBody = Replace(strBody, vbCr, "<br />")
                        End If
                    End If

                    'Retrieve any images and Append the branding footer to the bottom of the email
                    strBody = Branding(strBody, blnBranding)
                    'Replace embedded images
                    strBody = ReplaceImageTag(strBody, objMessage, objMessageEWS)
                    'Replace base URL
                    strBody = ReplaceBaseURL(strBody)

                    'Send a normal email templated email
                    If Not IsNothing(objMessageEWS) Then
                        objMessageEWS.Subject = strSubject
                        objMessageEWS.Body = strBody
                        objMessageEWS.Body.BodyType = BodyType.HTML
                        ' The send result feeds the same retry rule as the other email blocks.
                        blnSendResults = SendEmailObjectEWS(objMessageEWS)
                    Else
                        objMessage.Subject = strSubject
                        objMessage.BodyParts.Add(strBody, BodyPartFormat.HTML)
                        blnSendResults = oMailOutUtils.SendEmailObject(objMessage, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                    End If

                    'Check the success of the email sending process
                    If blnSendResults = False Then
                        'Send failed and we need to know if the retry limit has been reached
                        If UpdateSMTPRetries(lngChangeRequestID, 8, lngActionCount) > intNumSMTPRetries Then
                            ' After the retry limit is passed, the failure log records the To
                            ' address actually used, which may be strErrorEmail.
                            blnSendResults = LogMailDeliveryFailure(lngActionCount, lngChangeRequestID, 8, lngLinkID, strTo, strCc, strBcc, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                        Else
                            blnSendResults = False
                        End If
                    End If
                End If
            End If

            '****************************************************************************************************************************************************
            '****************************************************************************************************************************************************
            '* These next actions are system actions
            '* 245 = Estimated Tech Start Date Assigned - Email Requestor
            '* 246 = Estimated Solution Date Assigned - Email Requestor
            '* 247 = Change Request Assignment Alert - Email Requestor
            '****************************************************************************************************************************************************
            '****************************************************************************************************************************************************
            If lngActionID = 245 Or lngActionID = 246 Or lngActionID = 247 Then
                'This is an system email to the requestor
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")) Then
                    ' System notices read their subject and body from the row like the admin
                    ' blocks, but take the recipient from the change request.
                    strSubject = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")
                Else
                    strSubject = ""
                End If
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")) Then
                    strBody = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")
                Else
                    strBody = ""
                End If

                'Work out whether something needs to be sent
                If oQueueDetails.PrimaryAddress <> "" And strSubject <> "" And strBody <> "" Then
                    'Get the requestors email address
                    oChangeRequestDetails.ChangeRequestID = lngChangeRequestID
                    ' Reloads the same change request ID that was loaded at the start of the row.
                    oChangeRequestDetails.GetChangeRequestDetails()

                    strTo = ""
                    ' The change request's UserEmail is preferred; when it is empty the queue's
                    ' SecondaryAddress receives the notice. Cc and Bcc are set empty, so the row's
                    ' MailCc and MailBcc are not used, though the logging BCC still is.
                    If oChangeRequestDetails.UserEmail <> "" Then
                        strTo = oChangeRequestDetails.UserEmail
                    Else
                        strTo = oQueueDetails.SecondaryAddress
                    End If
                    strCc = ""
                    strBcc = ""

                    ' With no address at all nothing is sent, and blnSendResults stays True, so
                    ' the row is still flagged as sent.
                    If strTo <> "" Then
                        Select Case lngActionID
                            Case 245
                                ' Writes a debug line naming the notice type and the recipient
                                ' before sending.
                                WriteToDebugLog(Now & ">> Due Date notification about to be sent to: " & strTo)
                            Case 246
                                WriteToDebugLog(Now & ">> Estimated Solution Date notification about to be sent to: " & strTo)
                            Case 247
                                WriteToDebugLog(Now & ">> Change Request Assignment Alert about to be sent to: " & strTo)
                        End Select

                        'Add recipient address
                        Call oMailOutUtils.AddRecipients(objMessage, objMessageEWS, strTo, "", "", blnTestMode, strTestEmail)

                        'Add recipient address
                        Call oMailOutUtils.AddRecipients(objMessage, objMessageEWS, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)

                        'Check to see that the protocol we are using is SMTP
                        If Not (IsNothing(objMessageEWS)) Then
                            ' System notices pass an empty user name to GetEmailFromName, where
                            ' the admin blocks pass HDUserFullName.
                            objMessageEWS.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(GetEmailFromName("", oQueueDetails.PrimaryDisplayName), oQueueDetails.PrimaryAddress)
                        Else
                            objMessage.From.Email = oQueueDetails.PrimaryAddress
                            objMessage.From.Name = GetEmailFromName("", oQueueDetails.PrimaryDisplayName)
                        End If

                        'Check that the body is in HTML format
                        If blnCheckBodyForHTML = True Then
                            If oUtils1.HTMLCheck(strBody) = False Then
                                'br tags added
                                strBody = Replace(strBody, vbCr, "<br />")
                            End If
                        End If

                        'Retrieve any images and Append the branding footer to the bottom of the email
                        strBody = Branding(strBody, blnBranding)
                        'Replace embedded images
                        strBody = ReplaceImageTag(strBody, objMessage, objMessageEWS)
                        'Replace base URL
                        strBody = ReplaceBaseURL(strBody)

                        'Send a normal email templated email
                        If Not IsNothing(objMessageEWS) Then
                            objMessageEWS.Subject = strSubject
                            objMessageEWS.Body = strBody
                            objMessageEWS.Body.BodyType = BodyType.HTML
                            blnSendResults = SendEmailObjectEWS(objMessageEWS)
                        Else
                            objMessage.Subject = strSubject
                            objMessage.BodyParts.Add(strBody, BodyPartFormat.HTML)
                            blnSendResults = oMailOutUtils.SendEmailObject(objMessage, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                        End If

                        'Check the success of the email sending process
                        If blnSendResults = False Then
                            'Send failed and we need to know if the retry limit has been reached
                            If UpdateSMTPRetries(lngChangeRequestID, 8, lngActionCount) > intNumSMTPRetries Then
                                ' Same retry rule as the other email blocks.
                                blnSendResults = LogMailDeliveryFailure(lngActionCount, lngChangeRequestID, 8, lngLinkID, strTo, strCc, strBcc, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                            Else
                                blnSendResults = False
                            End If
                        End If
                    End If
                End If
            End If

            '****************************************************************************************************************************************************
            '****************************************************************************************************************************************************
            '* This action is a fax
            '* 255 = Fax The Requestor
            '****************************************************************************************************************************************************
            '****************************************************************************************************************************************************
            If lngActionID = 255 Then
                'Send a fax to the requestor
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")) Then
                    ' The fax block needs only a subject and a sender; an empty body does not stop
                    ' it.
                    strSubject = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")
                Else
                    strSubject = ""
                End If
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")) Then
                    strBody = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")
                Else
                    strBody = ""
                End If

                'Work out whether something needs to be sent
                If strSubject <> "" And (oQueueDetails.PrimaryAddress <> "" Or strFaxSMTPFrom <> "") Then
                    'Check to see that the protocol we are using is SMTP
                    If Not (IsNothing(objMessageEWS)) Then
                        ' A configured strFaxSMTPFrom overrides the queue address and is used
                        ' without a display name; otherwise the queue's PrimaryAddress and
                        ' GetEmailFromName supply the sender.
                        If strFaxSMTPFrom <> "" Then
                            objMessageEWS.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(strFaxSMTPFrom)
                        Else
                            objMessageEWS.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(GetEmailFromName(oChangeRequestDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName), oQueueDetails.PrimaryAddress)
                        End If
                    Else
                        If strFaxSMTPFrom <> "" Then
                            objMessage.From.Email = strFaxSMTPFrom
                        Else
                            objMessage.From.Email = oQueueDetails.PrimaryAddress
                            objMessage.From.Name = GetEmailFromName(oChangeRequestDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName)
                        End If
                    End If

                    ' The fax recipient is MailTo with all spaces removed, wrapped in
                    ' strFaxAddressPrefix and strFaxAddressSuffix. Example: MailTo 01 234 567
                    ' becomes 01234567 between the prefix and the suffix. A missing MailTo goes to
                    ' strErrorEmail and the subject is marked.
                    If IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo")) OrElse objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo") = "" Then
                        'No To: Address Specified - Fax To ???
                        strTo = strErrorEmail
                        strSubject = "No To: Address Specified - " & strSubject
                    Else
                        'To: Address Specified on the Audit Log entry
                        strTo = strFaxAddressPrefix & Replace(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo"), " ", "") & strFaxAddressSuffix
                    End If

                    'Add recipient address
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")) Then
                        strCc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")
                    Else
                        strCc = ""
                    End If
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")) Then
                        strBcc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")
                    Else
                        strBcc = ""
                    End If

                    ' This is the only AddRecipients call for a fax, so no logging BCC is added,
                    ' unlike the email blocks.
                    Call oMailOutUtils.AddRecipients(objMessage, objMessageEWS, strTo, strCc, strBcc, blnTestMode, strTestEmail)

                    ' intFaxCodeBase 1 wraps the body in html and head tags; other values leave it
                    ' unchanged.
                    Select Case intFaxCodeBase
                        Case 1
                            strBody = "<html><head><title></title></head>" & strBody & "</html>"
                    End Select

                    Dim strFaxTempFolder As String = ""
                    ' Send-as-attachment mode writes the body to a file in its own GUID-named
                    ' folder and sends the message with an empty body. A failure to create the
                    ' folder is only logged, and FaxToFile is still called with that path.
                    If blnFaxSendAsAttachment = True Then
                        WriteToDebugLog(Now & ">> Sending Fax As Attachment")

                        'Body of email is an attachment

                        strFaxTempFolder = strTempFolder & GUIDGen()
                        Try
                            Directory.CreateDirectory(strFaxTempFolder)
                        Catch myException As Exception
                            WriteToDebugLog(Now & ">> Failed to create temporary folder for Fax: " & myException.Source & " - " & myException.Message)
                        End Try

                        'Create the HTML Attachment here
                        If Not IsNothing(objMessageEWS) Then

                            ' The existing attachments are copied to a scratch EWS message and the
                            ' list is cleared. The fax file is then added as Fax.htm and the
                            ' copies are added back, so the fax page comes first in the attachment
                            ' list.
                            Dim objEWSAttach As Microsoft.Exchange.WebServices.Data.EmailMessage = New Microsoft.Exchange.WebServices.Data.EmailMessage(objExchangeService)
                            Dim intEWSCount As Integer = 0

                            For intEWSCount = 0 To objMessageEWS.Attachments.Count - 1
                                'Add as file attachment
                                objEWSAttach.Attachments.AddFileAttachment(objMessageEWS.Attachments(intEWSCount).ContentLocation)
                            Next intEWSCount
                            'Clear Attachments
                            objMessageEWS.Attachments.Clear()

                            ' FaxToFile reports the written file through strAttachmentFilename;
                            ' when that comes back empty, no fax attachment is added and the other
                            ' attachments are still restored.
                            Call FaxToFile(strBody, strFaxTempFolder, lngActionCount, 0, strAttachmentFilename)

                            If strAttachmentFilename <> "" Then
                                objMessageEWS.Attachments.AddFileAttachment("Fax.htm", strAttachmentFilename)
                            End If

                            For intEWSCount = 0 To objEWSAttach.Attachments.Count - 1
                                'Add as file attachment
                                objMessageEWS.Attachments.AddFileAttachment(objEWSAttach.Attachments(intEWSCount).ContentLocation)
                            Next intEWSCount
                            ' The content now travels in the attachment, so the message body is
                            ' emptied.
                            strBody = ""
                            objEWSAttach = Nothing
                        Else
                            ' Same reordering for the SMTP message: attachments are copied to a
                            ' scratch message and cleared, the fax file is added, and the copies
                            ' are restored after it.
                            Dim objAttach As Quiksoft.EasyMail.SMTP.EmailMessage = New Quiksoft.EasyMail.SMTP.EmailMessage
                            Dim intAttachCount As Integer = 0

                            For intAttachCount = 0 To objMessage.Attachments.Count - 1
                                objAttach.Attachments.Add(objMessage.Attachments.Item(intAttachCount))
                            Next intAttachCount

                            'Clear the message attachments
                            objMessage.Attachments.Clear()

                            Call FaxToFile(strBody, strFaxTempFolder, lngActionCount, 0, strAttachmentFilename)

                            If strAttachmentFilename <> "" Then
                                objMessage.Attachments.Add(strAttachmentFilename, "Fax.htm")
                            End If

                            'Copy all the normal attachments to the out going message
                            For intAttachCount = 0 To objAttach.Attachments.Count - 1
                                objMessage.Attachments.Add(objAttach.Attachments.Item(intAttachCount))
                            Next intAttachCount

                            ' The body is emptied because it now travels as the Fax.htm
                            ' attachment.
                            strBody = ""
                            objAttach = Nothing
                        End If
                    End If

                    'Process the email body
                    If Not IsNothing(objMessageEWS) Then
                        objMessageEWS.Subject = strSubject
                        objMessageEWS.Body = strBody
                        objMessageEWS.Body.BodyType = BodyType.HTML
                        blnSendResults = SendEmailObjectEWS(objMessageEWS)
                    Else
                        objMessage.Subject = strSubject
                        ' intFaxFormat 0 adds the body as HTML and 1 as plain text.
                        Select Case intFaxFormat
                            Case 0
                                objMessage.BodyParts.Add(strBody, BodyPartFormat.HTML)
                            Case 1
                                objMessage.BodyParts.Add(strBody, BodyPartFormat.Plain)
                        End Select

                        ' intFaxEncoding 0, 1 and 2 select 7-bit, quoted-printable and 8-bit
                        ' encoding for the first body part; other values keep the library's
                        ' setting.
                        Select Case intFaxEncoding
                            Case 0
                                objMessage.BodyParts.Item(0).Encoding = BodyPartEncoding.SevenBit
                            Case 1
                                objMessage.BodyParts.Item(0).Encoding = BodyPartEncoding.QuotedPrintable
                            Case 2
                                objMessage.BodyParts.Item(0).Encoding = BodyPartEncoding.EightBit
                        End Select
                        ' Faxes go through the separate fax SMTP server, timeout, port,
                        ' authentication, account and TLS settings, but share the SMTP log and the
                        ' retry count.
                        blnSendResults = oMailOutUtils.SendFaxObject(objMessage, strFaxSMTPServer, intFaxSMTPTimeout, intFaxSMTPPort, intFaxSMTPAuthentication, strFaxSMTPAccount, strFaxSMTPPassword, intFAXSMTPSSLTLS, blnFAXSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, intNumSMTPRetries, True)
                    End If

                    'Check the success of the email sending process
                    If blnSendResults = False Then
                        ' A failed fax goes straight to LogMailDeliveryFailure without
                        ' UpdateSMTPRetries, so the result of that call alone decides whether the
                        ' watchers run and the flag is updated.
                        blnSendResults = LogMailDeliveryFailure(lngActionCount, lngChangeRequestID, 8, lngLinkID, strTo, strCc, strBcc, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                    End If
                    ' The fax folder exists only in send-as-attachment mode and is removed after
                    ' the send whatever the result; a failed delete is only logged.
                    If strFaxTempFolder <> "" Then
                        Try
                            Directory.Delete(strFaxTempFolder, True)
                        Catch myException As Exception
                            WriteToDebugLog(Now & ">> Failed to remove temporary folder for Fax: " & myException.Source & " - " & myException.Message)
                        End Try
                    End If
                End If
            End If

            '****************************************************************************************************************************************************
            '****************************************************************************************************************************************************
            '* These actions are special actions
            '* -1 = Special Feature
            '* These action cannot be used without a template action
            '****************************************************************************************************************************************************
            '****************************************************************************************************************************************************
            If lngActionID < 0 Then
                'Start of special feature
                Dim strOriginalEmailAddress As String = ""

                ' Negative ActionIDs take their sender from the row's MailFrom. If MailFrom, To,
                ' Subject or Notes is missing, nothing is sent and a debug line is written, and
                ' because blnSendResults stays True the row is still flagged as sent.
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailFrom")) Then
                    strOriginalEmailAddress = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailFrom")
                Else
                    strOriginalEmailAddress = ""
                End If

                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")) Then
                    strSubject = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")
                Else
                    strSubject = ""
                End If
                ' The MailTo fallback runs before the completeness check, so a missing MailTo does
                ' not block the send as long as strErrorEmail is set.
                If IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo")) OrElse objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo") = "" Then
                    'No To: Address Specified
                    strTo = strErrorEmail
                    strSubject = "No To: Address Specified - " & strSubject
                Else
                    'To: Address Specified on the Audit Log entry
                    strTo = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo")
                End If
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")) Then
                    strBody = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")
                Else
                    strBody = ""
                End If
                If strOriginalEmailAddress <> "" And strTo <> "" And strSubject <> "" And strBody <> "" Then
                    ' The debug line names the audit entry by ActionCount and the resolved To
                    ' address.
                    WriteToDebugLog(Now & ">> Special Feature - About To Send Email (Audit Log: " & lngActionCount.ToString & ") To: " & strTo)
                    'Add recipient address
                    Call oMailOutUtils.AddRecipients(objMessage, objMessageEWS, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)

                    'Add recipient address
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")) Then
                        strCc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")
                    Else
                        strCc = ""
                    End If
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")) Then
                        strBcc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")
                    Else
                        strBcc = ""
                    End If
                    ' The logging BCC is added first, then the row's To, Cc and Bcc, as in the
                    ' admin blocks.
                    Call oMailOutUtils.AddRecipients(objMessage, objMessageEWS, strTo, strCc, strBcc, blnTestMode, strTestEmail)

                    'These next lines will ensure that the Special Feature email from address matches
                    If Not IsNothing(objMessageEWS) Then
                        ' DecodeEmailAddress splits MailFrom: as used here, the True call gives
                        ' the display name and the False call the address, so the message carries
                        ' the row's own sender instead of the queue's.
                        objMessageEWS.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(oMailOutUtils.DecodeEmailAddress(strOriginalEmailAddress, True), oMailOutUtils.DecodeEmailAddress(strOriginalEmailAddress, False))
                    Else
                        objMessage.From.Email = oMailOutUtils.DecodeEmailAddress(strOriginalEmailAddress, False)
                        objMessage.From.Name = oMailOutUtils.DecodeEmailAddress(strOriginalEmailAddress, True)
                    End If

                    'Check that the body is in HTML format
                    If blnCheckBodyForHTML = True Then
                        If oUtils1.HTMLCheck(strBody) = False Then
                            'br tags added
                            strBody = Replace(strBody, vbCr, "<br />")
                        End If
                    End If

                    'Retrieve any images and Append the branding footer to the bottom of the email
                    strBody = Branding(strBody, blnBranding)
                    'Replace embedded images
                    strBody = ReplaceImageTag(strBody, objMessage, objMessageEWS)
                    'Replace base URL
                    strBody = ReplaceBaseURL(strBody)

                    If Not IsNothing(objMessageEWS) Then
                        objMessageEWS.Subject = strSubject
                        objMessageEWS.Body = strBody
                        objMessageEWS.Body.BodyType = BodyType.HTML
                        blnSendResults = SendEmailObjectEWS(objMessageEWS)
                    Else
                        'Send a normal email templated email
                        objMessage.Subject = strSubject
                        objMessage.BodyParts.Add(strBody, BodyPartFormat.HTML)
                        blnSendResults = oMailOutUtils.SendEmailObject(objMessage, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                    End If

                    'Check the success of the email sending process
                    If blnSendResults = False Then
                        'Send failed and we need to know if the retry limit has been reached
                        If UpdateSMTPRetries(lngChangeRequestID, 8, lngActionCount) > intNumSMTPRetries Then
                            ' Same retry rule as the other email blocks.
                            blnSendResults = LogMailDeliveryFailure(lngActionCount, lngChangeRequestID, 8, lngLinkID, strTo, strCc, strBcc, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                        Else
                            blnSendResults = False
                        End If
                    End If
                Else
                    WriteToDebugLog(Now & ">> Special Feature - About To Send Email Failed (Audit Log: " & lngActionCount.ToString & ") - Minimum Email Requirements Were Not Met")
                End If
            End If

            '****************************************************************************************************************************************************
            '****************************************************************************************************************************************************
            '* This section is for Queue Watcher/Change Request Watcher Notifications
            '* These notifications are for the following actions
            '* 237 = Admin Sent Email
            '* 238 = Admin Sent Email & Resolved
            '* 242 = Change Request Logged
            '* 248 = Admin Email to Watcher(s)
            '* 249 = Admin Email to Watcher(s) & Resolved
            '* 250 = Admin Assign To Me
            '* 251 = Admin Email To Requestor & Update Email Addresses
            '* 253 = Admin Manually Assign Change Request
            '* 255 = Fax The Requestor
            '* 256 = User Assign To Me
            '* 259 = Admin Email to Watcher(s) & Closed
            '* 260 = Admin Email to Watcher(s) & Resolved & Closed
            '****************************************************************************************************************************************************
            '****************************************************************************************************************************************************
            If blnSendResults = True Then
                ' Watcher notices are not sent here; each one is written through
                ' CreateWatcherNotificationLog. This section runs only when blnSendResults is
                ' True: after a successful send, when no send was needed, or when a logged
                ' delivery failure returned True.
                Dim oMailUtil As New AlreRen.belroLor.Library.MailUtil
                Dim objWatcherActions As WatcherActions
                ' The change request is loaded into MailUtil before ParseChangeRequestMailText is
                ' used on the templates below.
                oMailUtil.ConnectionString = strConnect

                'Get the change request details
                oMailUtil.GetChangeRequestDetails(oChangeRequestDetails.ChangeRequestID)

                'Retrieve the watcher template and send watchers
                If lngActionID = 242 Then
                    'Change Request Logged Watcher
                    lngQueueID = oChangeRequestDetails.QueueID
                    ' Action 242 notifies the new-call queue watchers with the queue watcher
                    ' template. The action configuration below is still checked for 242
                    ' afterwards.
                    objWDataSet.Clear()
                    ' objWDataSet is a class-level field, emptied and then replaced by each
                    ' watcher list in turn.
                    objWDataSet = GetNewCallQueueWatchers(lngQueueID)
                    strSubject = oQueueDetails.ChangeRequestQWSubject
                    strBody = oQueueDetails.ChangeRequestQWMessage

                    'Get the level 1 text, decode it and then insert, any changes get the level 2 text decoded and then inserted
                    strBody = ReplaceImageTag(strBody, objMessage, Nothing)
                    ' Template text is processed in a fixed order: images first, then audit tags
                    ' for the current AuditLog row, which is passed by its index, then the change
                    ' request fields for intRegionID.
                    strSubject = ReplaceAuditTags(strSubject, intCounter, 8)
                    strBody = ReplaceAuditTags(strBody, intCounter, 8)

                    strSubject = oMailUtil.ParseChangeRequestMailText(strSubject, intRegionID, True)
                    strBody = oMailUtil.ParseChangeRequestMailText(strBody, intRegionID, True)

                    ' Each watcher needs a non-empty email, and the queue needs a PrimaryAddress,
                    ' with a non-empty subject and body.
                    For intCounter2 = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        'Check Watcher
                        strWatcherEmail = objWDataSet.Tables("Watchers").Rows(intCounter2).Item("Email")

                        If oQueueDetails.PrimaryAddress <> "" And strWatcherEmail <> "" And strSubject <> "" And strBody <> "" Then
                            'Check that the body is in HTML format
                            If blnCheckBodyForHTML = True Then
                                ' strBody is reassigned inside the loop, so each later watcher
                                ' receives text already converted and URL-rewritten for the
                                ' earlier ones.
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    'br tags added
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If
                            'Replace base URL
                            strBody = ReplaceBaseURL(strBody)
                            WriteToDebugLog(Now & ">> New Change Request Queue Watcher Notification Log about to be created for: " & strWatcherEmail)
                            ' Each log entry carries the queue's PrimaryAddress as sender, the
                            ' watcher as recipient, no Cc and the logging BCC address.
                            Call CreateWatcherNotificationLog(intSiteID, lngChangeRequestID, 8, lngActionID, lngActionCount, oQueueDetails.PrimaryAddress, strWatcherEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If
                    Next intCounter2
                End If

                ' Get action configurations
                Load_WatcherActions(lngQueueID)
                ' Load_WatcherActions fills colWatcherActions for this queue, keyed by the action
                ' ID as text; for example action 248 is looked up under 248. When there is no
                ' entry, objWatcherActions stays a new WatcherActions instance and
                ' blnEmailRequestors stays False.
                objWatcherActions = New WatcherActions
                blnEmailRequestors = False
                If colWatcherActions.Contains(lngActionID.ToString) Then
                    objWatcherActions = colWatcherActions.Item(lngActionID.ToString)
                    blnEmailRequestors = objWatcherActions.Watchers
                End If

                ' Holds the action's Watchers setting and gates the queue, queue group and change
                ' request watcher lists.
                If blnEmailRequestors Then

                    'Queue Watchers
                    lngQueueID = oChangeRequestDetails.QueueID
                    objWDataSet.Clear()
                    ' The queue watchers use the same queue watcher template as the 242 notice,
                    ' processed in the same order.
                    objWDataSet = GetQueueWatchers(lngQueueID)
                    strSubject = oQueueDetails.ChangeRequestQWSubject
                    strBody = oQueueDetails.ChangeRequestQWMessage

                    'Get the level 1 text, decode it and then insert, any changes get the level 2 text decoded and then inserted
                    strBody = ReplaceImageTag(strBody, objMessage, Nothing)
                    strSubject = ReplaceAuditTags(strSubject, intCounter, 8)
                    strBody = ReplaceAuditTags(strBody, intCounter, 8)

                    strSubject = oMailUtil.ParseChangeRequestMailText(strSubject, intRegionID, True)
                    strBody = oMailUtil.ParseChangeRequestMailText(strBody, intRegionID, True)

                    For intCounter2 = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        'Check Watcher
                        strWatcherEmail = objWDataSet.Tables("Watchers").Rows(intCounter2).Item("Email")
                        'Is it the owner
                        If blnOwnerIsCallWatcher = True And strWatcherEmail = oChangeRequestDetails.UserEmail Then
                            ' With blnOwnerIsCallWatcher set, the owner's UserEmail is dropped
                            ' from the queue list; the owner is handled by a separate block after
                            ' the change request watchers.
                            strWatcherEmail = ""
                        End If

                        If oQueueDetails.PrimaryAddress <> "" And strWatcherEmail <> "" And strSubject <> "" And strBody <> "" Then
                            'Check that the body is in HTML format
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    'br tags added
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If
                            'Replace base URL
                            strBody = ReplaceBaseURL(strBody)
                            WriteToDebugLog(Now & ">> Queue Watcher Notification Log about to be created for: " & strWatcherEmail)
                            ' Same log entry shape as the other watcher lists.
                            Call CreateWatcherNotificationLog(intSiteID, lngChangeRequestID, 8, lngActionID, lngActionCount, oQueueDetails.PrimaryAddress, strWatcherEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If
                    Next intCounter2

                    'Queue Group Watchers
                    lngQueueID = oChangeRequestDetails.QueueID
                    ' Group watchers are chosen by both the queue and the change request's
                    ' SkillGroupID, and use the group watcher template.
                    lngSkillGroupID = oChangeRequestDetails.SkillGroupID
                    objWDataSet.Clear()
                    objWDataSet = GetQueueGroupWatchers(lngQueueID, lngSkillGroupID)
                    strSubject = oQueueDetails.ChangeRequestGWSubject
                    strBody = oQueueDetails.ChangeRequestGWMessage

                    'Get the level 1 text, decode it and then insert, any changes get the level 2 text decoded and then inserted
                    strBody = ReplaceImageTag(strBody, objMessage, Nothing)
                    strSubject = ReplaceAuditTags(strSubject, intCounter, 8)
                    strBody = ReplaceAuditTags(strBody, intCounter, 8)

                    strSubject = oMailUtil.ParseChangeRequestMailText(strSubject, intRegionID, True)
                    strBody = oMailUtil.ParseChangeRequestMailText(strBody, intRegionID, True)

                    For intCounter2 = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        'Check Watcher
                        strWatcherEmail = objWDataSet.Tables("Watchers").Rows(intCounter2).Item("Email")
                        'Is it the owner
                        If blnOwnerIsCallWatcher = True And strWatcherEmail = oChangeRequestDetails.UserEmail Then
                            ' The same owner exclusion applies to the queue group list.
                            strWatcherEmail = ""
                        End If

                        If oQueueDetails.PrimaryAddress <> "" And strWatcherEmail <> "" And strSubject <> "" And strBody <> "" Then
                            'Check that the body is in HTML format
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    'br tags added
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If
                            'Replace base URL
                            strBody = ReplaceBaseURL(strBody)
                            WriteToDebugLog(Now & ">> Queue Group Watcher Notification Log about to be created for: " & strWatcherEmail)
                            Call CreateWatcherNotificationLog(intSiteID, lngChangeRequestID, 8, lngActionID, lngActionCount, oQueueDetails.PrimaryAddress, strWatcherEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If
                    Next intCounter2

                    'Change Request Watchers
                    objWDataSet.Clear()
                    ' Change request watchers come from GetRecordWatchers with the change request
                    ' ID and the constant 4, and use the change request watcher template; this
                    ' list has no owner exclusion.
                    objWDataSet = GetRecordWatchers(lngChangeRequestID, 4)
                    strSubject = oQueueDetails.ChangeRequestCRWSubject
                    strBody = oQueueDetails.ChangeRequestCRWMessage

                    strBody = ReplaceImageTag(strBody, objMessage, Nothing)
                    strSubject = ReplaceAuditTags(strSubject, intCounter, 8)
                    strBody = ReplaceAuditTags(strBody, intCounter, 8)

                    ' Same tag and field replacement order as the queue templates.
                    strSubject = oMailUtil.ParseChangeRequestMailText(strSubject, intRegionID, True)
                    strBody = oMailUtil.ParseChangeRequestMailText(strBody, intRegionID, True)

                    For intCounter2 = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        'Check Watcher
                        strWatcherEmail = objWDataSet.Tables("Watchers").Rows(intCounter2).Item("Email")

                        If oQueueDetails.PrimaryAddress <> "" And strWatcherEmail <> "" And strSubject <> "" And strBody <> "" Then
                            'Check that the body is in HTML format
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    'br tags added
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If
                            'Replace base URL
                            strBody = ReplaceBaseURL(strBody)
                            WriteToDebugLog(Now & ">> Change Request Watcher Notification Log about to be created for: " & strWatcherEmail)
                            Call CreateWatcherNotificationLog(intSiteID, lngChangeRequestID, 8, lngActionID, lngActionCount, oQueueDetails.PrimaryAddress, strWatcherEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If
                    Next intCounter2

                    ' The owner and email-update blocks reuse the subject and body last built from
                    ' the change request watcher template.
                    If blnOwnerIsCallWatcher = True Then
                        'Owner Is Call Watcher
                        strWatcherEmail = oChangeRequestDetails.UserEmail

                        If oQueueDetails.PrimaryAddress <> "" And strWatcherEmail <> "" And strSubject <> "" And strBody <> "" Then
                            'Check that the body is in HTML format
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    'br tags added
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If
                            'Replace base URL
                            strBody = ReplaceBaseURL(strBody)
                            WriteToDebugLog(Now & ">> Change Request Watcher (Owner Is Change Request Watcher Enabled) Notification Log about to be created for: " & strWatcherEmail)
                            Call CreateWatcherNotificationLog(intSiteID, lngChangeRequestID, 8, lngActionID, lngActionCount, oQueueDetails.PrimaryAddress, strWatcherEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If
                    ElseIf lngActionID = 241 And blnNotifyOwnerOnEmailUpdateFromRequestor = True Then
                        'Notify Owner Of Email Update From Requestor
                        '241 = Change Email Address
                        strWatcherEmail = oChangeRequestDetails.UserEmail
                        ' Action 241 with blnNotifyOwnerOnEmailUpdateFromRequestor notifies the
                        ' owner, or the queue's SecondaryAddress when the owner has no email. This
                        ' branch is reached only when blnOwnerIsCallWatcher is not set.
                        If strWatcherEmail = "" Then strWatcherEmail = oQueueDetails.SecondaryAddress

                        If oQueueDetails.PrimaryAddress <> "" And strWatcherEmail <> "" And strSubject <> "" And strBody <> "" Then
                            'Check that the body is in HTML format
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    'br tags added
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If
                            'Replace base URL
                            strBody = ReplaceBaseURL(strBody)
                            WriteToDebugLog(Now & ">> Change Request Watcher (Email Update From Requestor) Notification Log about to be created for: " & strWatcherEmail)
                            Call CreateWatcherNotificationLog(intSiteID, lngChangeRequestID, 8, lngActionID, lngActionCount, oQueueDetails.PrimaryAddress, strWatcherEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If
                    End If
                End If

                ' Requestor watchers
                If objWatcherActions.PrimaryIsWatcher Or objWatcherActions.SecondaryIsWatcher Then

                    ' Requestor notices use a call update template chosen per action. They run
                    ' outside the Watchers gate and read their flags from objWatcherActions
                    ' whether or not the action was found in the collection.
                    Dim strRecepCheckSubject As String = String.Empty
                    Dim strRecepCheckBody As String = String.Empty
                    Dim blnRecepCheck As Boolean = False
                    WriteToDebugLog(Now & ">> Primary Or Secondary Requestor Watcher Notification Enabled - About To Load Template.")

                    ' Send to primary or secondary
                    Dim oTemplateDetails As New AlreRen.belroLor.Library.CallUpdateTemplateDetails()

                    ' Get template
                    oTemplateDetails.ConnectionString = strConnect
                    ' The template ID comes from the action's configuration entry.
                    oTemplateDetails.TemplateID = objWatcherActions.TemplateID
                    Try
                        ' Only a True result from GetCallUpdateTemplateDetails enables the
                        ' requestor notices; a False result or an exception is logged, and both
                        ' are then skipped.
                        If oTemplateDetails.GetCallUpdateTemplateDetails() Then
                            blnRecepCheck = True
                            strRecepCheckSubject = oTemplateDetails.Subject
                            strRecepCheckBody = oTemplateDetails.Body
                        Else
                            WriteToDebugLog(Now & ">> Template Invalid - Notification Will Not Be Created.")
                        End If
                    Catch myException As Exception
                        WriteToDebugLog(Now & ">> Failed to load update template details for templateid = " & objWatcherActions.TemplateID.ToString() & ": " & myException.Source & " - " & myException.Message)
                    End Try
                    oTemplateDetails = Nothing

                    If blnRecepCheck Then

                        If objWatcherActions.PrimaryIsWatcher Then

                            ' Each requestor starts from the untouched template copies, so the
                            ' primary's substitutions cannot leak into the secondary's text.
                            strSubject = strRecepCheckSubject
                            strBody = strRecepCheckBody

                            ' Audit tags are replaced with 1 as the last argument here, where the
                            ' watcher lists pass 8.
                            strSubject = ReplaceAuditTags(strSubject, intCounter, 1)
                            strBody = ReplaceAuditTags(strBody, intCounter, 1)

                            strSubject = oMailUtil.ParseChangeRequestMailText(strSubject, intRegionID, True)
                            strBody = oMailUtil.ParseChangeRequestMailText(strBody, intRegionID, True)

                            strWatcherEmail = oChangeRequestDetails.Email
                            ' Name tokens are replaced after ParseChangeRequestMailText with a
                            ' case-insensitive match, so [requestorfirstname] is replaced as well.
                            ' The primary uses Email, FirstName and LastName.
                            strSubject = Replace(strSubject, "[REQUESTORFIRSTNAME]", oChangeRequestDetails.FirstName, , , CompareMethod.Text)
                            strSubject = Replace(strSubject, "[REQUESTORLASTNAME]", oChangeRequestDetails.LastName, , , CompareMethod.Text)
                            strBody = Replace(strBody, "[REQUESTORFIRSTNAME]", oChangeRequestDetails.FirstName, , , CompareMethod.Text)
                            strBody = Replace(strBody, "[REQUESTORLASTNAME]", oChangeRequestDetails.LastName, , , CompareMethod.Text)

                            If oQueueDetails.PrimaryAddress <> "" And strWatcherEmail <> "" And strSubject <> "" And strBody <> "" Then
                                'Check that the body is in HTML format
                                If blnCheckBodyForHTML = True Then
                                    ' Here images are replaced after the HTML conversion, the
                                    ' reverse of the order used for the watcher templates.
                                    If oUtils1.HTMLCheck(strBody) = False Then
                                        'br tags added
                                        strBody = Replace(strBody, vbCr, "<br />")
                                    End If
                                End If
                                'Replace images
                                strBody = ReplaceImageTag(strBody, objMessage, Nothing)
                                'Replace base URL
                                strBody = ReplaceBaseURL(strBody)
                                WriteToDebugLog(Now & ">> Primary Requestor Watcher Notification Log about to be created for: " & strWatcherEmail)

                                ' Same log entry shape as the watcher lists, addressed to the
                                ' primary requestor.
                                Call CreateWatcherNotificationLog(intSiteID, lngChangeRequestID, 8, lngActionID, lngActionCount, oQueueDetails.PrimaryAddress, strWatcherEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                            End If
                        End If

                        If objWatcherActions.SecondaryIsWatcher Then
                            ' Change Request's Secondary Watcher

                            strSubject = strRecepCheckSubject
                            strBody = strRecepCheckBody

                            strSubject = ReplaceAuditTags(strSubject, intCounter, 1)
                            strBody = ReplaceAuditTags(strBody, intCounter, 1)

                            strSubject = oMailUtil.ParseChangeRequestMailText(strSubject, intRegionID, True)
                            strBody = oMailUtil.ParseChangeRequestMailText(strBody, intRegionID, True)

                            ' The secondary notice uses ReqEmail, ReqFirstName and ReqLastName in
                            ' place of the primary's fields.
                            strWatcherEmail = oChangeRequestDetails.ReqEmail
                            strSubject = Replace(strSubject, "[REQUESTORFIRSTNAME]", oChangeRequestDetails.ReqFirstName, , , CompareMethod.Text)
                            strSubject = Replace(strSubject, "[REQUESTORLASTNAME]", oChangeRequestDetails.ReqLastName, , , CompareMethod.Text)
                            strBody = Replace(strBody, "[REQUESTORFIRSTNAME]", oChangeRequestDetails.ReqFirstName, , , CompareMethod.Text)
                            strBody = Replace(strBody, "[REQUESTORLASTNAME]", oChangeRequestDetails.ReqLastName, , , CompareMethod.Text)

                            If oQueueDetails.PrimaryAddress <> "" And strWatcherEmail <> "" And strSubject <> "" And strBody <> "" Then
                                'Check that the body is in HTML format
                                If blnCheckBodyForHTML = True Then
                                    If oUtils1.HTMLCheck(strBody) = False Then
                                        'br tags added
                                        strBody = Replace(strBody, vbCr, "<br />")
                                    End If
                                End If
                                'Replace images
                                strBody = ReplaceImageTag(strBody, objMessage, Nothing)
                                'Replace base URL
                                strBody = ReplaceBaseURL(strBody)
                                WriteToDebugLog(Now & ">> Secondary Requestor Watcher Notification Log about to be created for: " & strWatcherEmail)
                                ' Same log entry shape, addressed to the secondary requestor.
                                Call CreateWatcherNotificationLog(intSiteID, lngChangeRequestID, 8, lngActionID, lngActionCount, oQueueDetails.PrimaryAddress, strWatcherEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                            End If
                        End If
                    End If
                End If

                objWatcherActions = Nothing
                oMailUtil = Nothing
            End If

            'Delete attachment folder
            If lngAttachmentCount <> 0 Then
                ' The attachment folder is removed whenever attachments were listed, even if it
                ' was never created, and any delete error is swallowed. After this,
                ' UpdateSendMailFlag runs only when blnSendResults is True, so failed rows below
                ' the retry limit stay pending.
                Try
                    Directory.Delete(strAuditTempFolder, True)
                Catch myException As Exception
                    blnTempFolder = False
                End Try
            End If

            'Do we mark the record as sent in the audit log if it has been sent successfully
            If blnSendResults = True Then Call UpdateSendMailFlag(lngActionCount, 8)
        Next intCounter

        ' The shared datasets are emptied after the loop so the next call starts from empty
        ' results, and the detail and message objects are released.
        objDataSet.Clear()
        objWDataSet.Clear()
        oChangeRequestDetails = Nothing
        oQueueDetails = Nothing
        objMessage = Nothing
    End Sub

#End Region

End Class
