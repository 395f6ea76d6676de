' Sends the pending e-mail for problem audit rows and then queues watcher and requestor
' notifications for them. CheckProblemAudit loads every tbl_ProblemAudit row with SendMail = 1
' into objDataSet. For each row it looks up the problem and its queue, chooses EasyMail SMTP or
' Exchange Web Services, and copies any stored attachments into a temporary folder. It then builds
' a message whose sender, recipients and body depend on the ActionID. When a row ends with
' blnSendOK True, notifications are written through CreateWatcherNotificationLog and
' UpdateSendMailFlag is called. One EasyMail message and the fields objDataSet and objWDataSet are
' shared across rows, so each row resets them before use.
Imports AlreRen.belroLor.Library
Imports System.IO
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class obnoTia


    ''' <summary>
    ''' Takes no arguments and returns nothing. It works from class fields such as strConnect, the
    ''' SMTP and fax settings, intEmailRequestors and the test-mode switches, and reports problems
    ''' only through WriteToDebugLog. It can be called again and again. A row whose send fails while
    ''' still under the retry limit ends with blnSendOK False, so it is not passed to
    ''' UpdateSendMailFlag in that iteration.
    ''' </summary>
    Public Sub CheckProblemAudit()
        ' ds holds the attachment list for the current row only. GetAttachmentDetails replaces it
        ' on every iteration, and its "Attachments" table drives the copy loop.
        Dim ds As New DataSet()
        Dim rowCount As Integer = 0
        Dim rowCount2 As Integer = 0
        Dim rowCount3 As Integer = 0
        Dim intQueueID As Integer = 0
        Dim intSkillGroupID As Integer = 0
        Dim intProblemID As Integer = 0
        Dim intLinkID As Integer = 0
        Dim intActionID As Integer = 0
        Dim intAuditLogID As Integer = 0
        Dim intAttachCount As Integer = 0
        Dim intSeqNum As Integer = 0
        Dim strSubject As String = String.Empty
        Dim strBody As String = String.Empty
        Dim strTo As String = String.Empty
        Dim strCC As String = String.Empty
        Dim strBCC As String = String.Empty
        ' data_stream, filepath and attach are handed to GetAttachmentFromDB, and filepath also to
        ' FaxToFile. After each call the code reads them back to decide how the result is
        ' attached.
        Dim data_stream As MemoryStream = Nothing
        Dim filepath As String = String.Empty
        Dim attach As String = String.Empty
        Dim folderName As String = String.Empty
        Dim strEmail As String = String.Empty
        ' blnDoEmail only controls attachment copying. It turns True when the row has attachments
        ' and back to False if the temporary folder cannot be created. It never decides whether
        ' mail is sent.
        Dim blnDoEmail As Boolean = False
        ' blnSendFailure is set True when a requestor address chosen by intEmailRequestors is
        ' non-empty. Actions 128, 129, 134, 135 and 142 send nothing while it is False.
        Dim blnSendFailure As Boolean = False
        Dim blnNotifyWatchers As Boolean = False
        Dim oEmailMessage As Quiksoft.EasyMail.SMTP.EmailMessage = Nothing
        Dim oEWSService As Microsoft.Exchange.WebServices.Data.ExchangeService = Nothing
        Dim oEWSEmailMessage As Microsoft.Exchange.WebServices.Data.EmailMessage = Nothing
        Dim oRecip As Quiksoft.EasyMail.SMTP.Recipient = Nothing
        ' blnSendOK is the per-row outcome. It starts True and is lowered by a failed send that is
        ' still under the retry limit, or by a False from LogMailDeliveryFailure. When it is True,
        ' the watcher section and UpdateSendMailFlag run. A row that sends nothing keeps True,
        ' whether because its action has no case or because a required field is empty.
        Dim blnSendOK As Boolean = True
        Dim oProblemDetails As AlreRen.belroLor.Library.ProblemDetails = Nothing
        Dim oQueueDetails As AlreRen.belroLor.Library.QueueDetails = Nothing


        ' Both detail objects are created once and reused. Each row sets ProblemID or QueueID and
        ' reloads, so the properties read later reflect the current row's problem and queue.
        oProblemDetails = New AlreRen.belroLor.Library.ProblemDetails()
        oProblemDetails.ConnectionString = strConnect
        oQueueDetails = New AlreRen.belroLor.Library.QueueDetails()
        oQueueDetails.ConnectionString = strConnect

        ds.Clear()

        Try
            ' Only rows still flagged SendMail = 1 are read, in ascending ActionCount with ties
            ' broken by ActionDate. The loop reads ProblemID, LinkID, ActionID, ActionCount,
            ' Subject, Notes, MailFrom, MailTo, MailCc and MailBcc by name, so they must stay in
            ' the column list.
            strSQL = "SELECT ActionCount, ProblemID, LinkID, ActionID, ActionDate, PerformedOn, TimeWorked, " _
                & "UserID, Description, " _
                & "Notes, Headers, Subject, ResUserID, SendMail, MailFrom, MailTo, MailCc, MailBcc " _
                & "FROM tbl_ProblemAudit WHERE SendMail = 1 ORDER BY ActionCount, ActionDate"

            ' SqlDatabase comes from the Enterprise Library data block. ExecuteDataSet runs the
            ' text command and returns a new DataSet, which replaces the class field objDataSet.
            Dim oDatabase = New SqlDatabase(strConnect)


            objDataSet.Clear()
            objDataSet = oDatabase.ExecuteDataSet(CommandType.Text, strSQL)
            ' Every later lookup in this method goes through Tables("AuditLog"), so the first
            ' table must carry this name.
            objDataSet.Tables(0).TableName = "AuditLog"

            oDatabase = Nothing

        Catch ex As System.Exception
            ' A load failure is only logged. The method returns before any mail is sent or any row
            ' is touched in this call.
            WriteToDebugLog(Now & ">> Failed to load Audit Log: " & ex.Source & " - " & ex.Message)
            Exit Sub
        End Try

        ' The row count is taken once. rowCount indexes this table for the whole loop and is also
        ' passed to ReplaceAuditTags, so objDataSet must not be cleared or reloaded until the loop
        ' ends.
        Dim intAuditRows As Integer = objDataSet.Tables("AuditLog").Rows.Count

        ' Both EasyMail license keys are assigned before the first EasyMail object is created
        ' below.
        Quiksoft.EasyMail.SMTP.License.Key = "YOUR-EASYMAIL-SMTP-LICENSE-KEY"
        Quiksoft.EasyMail.SSL.License.Key = "YOUR-EASYMAIL-SSL-LICENSE-KEY"

        ' One EasyMail message serves every row and is never recreated inside the loop, so
        ' whatever one row adds stays until the next row's reset. It is also handed to
        ' ReplaceImageTag for the watcher templates.
        oEmailMessage = New Quiksoft.EasyMail.SMTP.EmailMessage()
        oEWSService = Nothing
        oEWSEmailMessage = Nothing
        oRecip = New Quiksoft.EasyMail.SMTP.Recipient()
        blnSendOK = True

        ' Each pass handles one audit row from start to finish: lookup, transport choice,
        ' attachments, the action-specific send, notifications, attachment cleanup and then the
        ' send flag. With zero rows the loop is skipped and only the final cleanup runs.
        For rowCount = 0 To intAuditRows - 1

            ' Both flags are reset per row, so an earlier row's outcome cannot mark this row as
            ' sent or turn on its attachment copying.
            blnSendOK = True

            blnDoEmail = False

            intProblemID = CInt(objDataSet.Tables("AuditLog").Rows(rowCount)("ProblemID"))

            ' A NULL LinkID becomes 0. intLinkID is read only when a delivery failure is logged.
            If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("LinkID")) Then
                intLinkID = CInt(objDataSet.Tables("AuditLog").Rows(rowCount)("LinkID"))
            Else
                intLinkID = 0
            End If

            'Need to lookup queueid for problemid.
            oProblemDetails.ProblemID = intProblemID
            ' GetProblemDetails supplies the properties read later in the row: QueueID, Email and
            ' ReqEmail for the requestors, UserEmail for the owner, HDUserFullName for the From
            ' name, SkillGroupID, and the requestor name fields.
            oProblemDetails.GetProblemDetails()
            intQueueID = oProblemDetails.QueueID

            oQueueDetails.QueueID = intQueueID
            oQueueDetails.GetQueueDetails()
            ' When the queue's SMTPStatus is True, its own SMTPProtocol is used. Otherwise the
            ' global MailOutProtocol is used, with 0 treated as 1. Example: SMTPStatus False and a
            ' global value of 0 give intMailOutProtocol = 1, the EasyMail path. Any value other
            ' than 1 tries EWS.
            If oQueueDetails.SMTPStatus = True Then
                intMailOutProtocol = oQueueDetails.SMTPProtocol
            Else
                If oGlobalSettings.MailOutProtocol = 0 Then
                    intMailOutProtocol = 1
                Else
                    intMailOutProtocol = oGlobalSettings.MailOutProtocol
                End If
            End If


            intActionID = CInt(objDataSet.Tables("AuditLog").Rows(rowCount)("ActionID"))

            ' ActionCount serves as this row's audit log ID. The same value keys the attachment
            ' lookup, the retry counter, the failure log, the watcher logs and the final
            ' UpdateSendMailFlag call.
            intAuditLogID = CInt(objDataSet.Tables("AuditLog").Rows(rowCount)("ActionCount"))

            'Has an attachment been recorded against this audit record?
            ds = Me.GetAttachmentDetails(intAuditLogID, 4)

            ' With zero attachments, both the temporary folder and its removal at the end of the
            ' row are skipped, since both test intAttachCount <> 0. The literal 4 passed here also
            ' goes to most of the helpers called below. Only the requestor ReplaceAuditTags calls
            ' pass 1 instead.
            intAttachCount = ds.Tables("Attachments").Rows.Count

            ' Protocol 1 keeps oEWSEmailMessage at Nothing. Every later branch tests
            ' oEWSEmailMessage Is Nothing to choose EasyMail, so that test, not
            ' intMailOutProtocol, selects the transport for the rest of the row.
            If intMailOutProtocol = 1 Then
                ' Reset alone is not relied on. Recipients, body parts and attachments are also
                ' cleared explicitly before the message is reused.
                ' An EWS message left by an earlier row would otherwise take this row's mail.
                oEWSEmailMessage = Nothing
                oEmailMessage.Reset()
                oEmailMessage.Recipients.Clear()
                oEmailMessage.BodyParts.Clear()
                oEmailMessage.Attachments.Clear()
            Else
                ' For EWS the service and message are dropped first, so each row's InitEWSEmailMsg
                ' attempts start from Nothing.
                oEWSService = Nothing
                oEWSEmailMessage = Nothing
                ' If every attempt below fails the row is sent on the SMTP message, so it is
                ' emptied here as well.
                oEmailMessage.Reset()
                oEmailMessage.Recipients.Clear()
                oEmailMessage.BodyParts.Clear()
                oEmailMessage.Attachments.Clear()
                Dim intCount As Integer = 0
                ' InitEWSEmailMsg is tried up to intNumSMTPRetries + 1 times, with a 3 second
                ' pause after every failed attempt, including the last. Example: intNumSMTPRetries
                ' = 2 gives attempts with intCount 0, 1 and 2 and at most 9 seconds of waiting.
                ' Only the first entry of strSMTPServers is passed.
                Do While intCount <= intNumSMTPRetries
                    If Me.InitEWSEmailMsg(oEWSService, oEWSEmailMessage, strSMTPServers(0), strSMTPAccount, strSMTPPassword, intCount, oQueueDetails) = True Then
                        Exit Do
                    End If
                    System.Threading.Thread.Sleep(3000)
                    intCount += 1
                Loop
            End If

            'Need to obtain the temp folder GUID.
            folderName = ""

            ' Attachments are copied before the action is examined, so they go on whichever
            ' message this row sends, faxes included. A row whose action sends nothing still
            ' creates the folder and later deletes it.
            If intAttachCount <> 0 Then ' We have attachments to process

                blnDoEmail = True

                'Create the attachments in a temp folder.
                folderName = strTempFolder & GUIDGen()

                ' Each row gets its own folder named by GUIDGen under strTempFolder, so rows never
                ' share files. If the folder cannot be created, every attachment is skipped but
                ' the row's mail is still sent.
                Try
                    System.IO.Directory.CreateDirectory(folderName)
                Catch ex As System.Exception
                    blnDoEmail = False
                    WriteToDebugLog(Now & ">> Igonoring all attachments: " & ex.Message.ToString)
                End Try

                If blnDoEmail = True Then

                    ' Attachment rows with a NULL SeqNum are skipped. Every other row is fetched
                    ' from the database into folderName by its sequence number.
                    For rowCount3 = 0 To intAttachCount - 1

                        If Not IsDBNull(ds.Tables("Attachments").Rows(rowCount3)("SeqNum")) Then

                            intSeqNum = CInt(ds.Tables("Attachments").Rows(rowCount3)("SeqNum"))

                            Call GetAttachmentFromDB(folderName, intAuditLogID, 4, intSeqNum, data_stream, filepath, attach)

                            ' GetAttachmentFromDB returns either a file on disk (filepath plus
                            ' display name) or a stream. In the stream case SMTP and EWS take
                            ' filepath as the name.
                            If filepath <> "" And attach <> "" Then

                                ' EasyMail's Add takes the path and then the display name, while
                                ' EWS AddFileAttachment takes the display name and then the path.
                                ' Swapping them would exchange the name and the file.
                                If oEWSEmailMessage Is Nothing Then
                                    'SMTP
                                    oEmailMessage.Attachments.Add(filepath, attach)
                                Else
                                    'EWS
                                    oEWSEmailMessage.Attachments.AddFileAttachment(attach, filepath)
                                End If

                            Else

                                ' In the stream branch the order flips the same way: EasyMail
                                ' takes the stream and then the name, EWS the name and then the
                                ' stream.
                                If oEWSEmailMessage Is Nothing Then
                                    'SMTP
                                    oEmailMessage.Attachments.Add(data_stream, filepath)
                                Else
                                    'EWS
                                    oEWSEmailMessage.Attachments.AddFileAttachment(filepath, data_stream)
                                End If


                            End If

                        End If

                    Next

                End If

            End If


            ' The ActionID picks the recipients and the source of the row's own mail. Positive IDs
            ' without a case send nothing here and keep blnSendOK True, so only the watcher
            ' section and the send flag run for them.
            Select Case intActionID

                Case 128, 129, 134, 135, 142
                    ' Problem Created (128)
                    ' Problem Closed (129)
                    ' Problem Data Modified (134)
                    ' Problem Unassigned (135)
                    ' Problem Transfered (142)

                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("Subject")) Then
                        strSubject = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("Subject"))
                    Else
                        strSubject = ""
                    End If

                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("Notes")) Then
                        strBody = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("Notes"))
                    Else
                        strBody = ""
                    End If

                    ' blnSendFailure is recomputed for every row of these actions. An
                    ' intEmailRequestors value outside 1 to 3 leaves it False, so no mail goes
                    ' out.
                    blnSendFailure = False

                    ' intEmailRequestors chooses who is told: 1 is the problem's Email, 2 its
                    ' ReqEmail, 3 both. The row qualifies when any chosen address is non-empty.
                    ' Example: setting 3 with Email empty and ReqEmail set still qualifies.
                    Select Case intEmailRequestors
                        Case 1
                            If oProblemDetails.Email <> "" Then
                                blnSendFailure = True
                            End If
                        Case 2
                            If oProblemDetails.ReqEmail <> "" Then
                                blnSendFailure = True
                            End If
                        Case 3
                            If oProblemDetails.Email <> "" Then
                                blnSendFailure = True
                            End If
                            If oProblemDetails.ReqEmail <> "" Then
                                blnSendFailure = True
                            End If
                    End Select

                    ' All four conditions are needed. If any fails, nothing is sent but blnSendOK
                    ' stays True, so the row still reaches UpdateSendMailFlag.
                    If strSubject <> "" And strBody <> "" And oQueueDetails.PrimaryAddress <> "" And blnSendFailure = True Then

                        ' The sender address passes through DecodeEmailAddress with False. The
                        ' display name comes from GetEmailFromName, using the assigned user's full
                        ' name and the queue's display name.
                        If oEWSEmailMessage Is Nothing Then
                            'SMTP
                            oEmailMessage.From.Email = oMailOutUtils.DecodeEmailAddress(oQueueDetails.PrimaryAddress, False)
                            oEmailMessage.From.Name = GetEmailFromName(oProblemDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName)
                        Else
                            'EWS
                            oEWSEmailMessage.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(GetEmailFromName(oProblemDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName), oMailOutUtils.DecodeEmailAddress(oQueueDetails.PrimaryAddress, False))
                        End If
                        ' The logging BCC is added first, with empty To and CC, before the row's
                        ' own recipients.
                        oMailOutUtils.AddRecipients(oEmailMessage, oEWSEmailMessage, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)

                        'Updates to problem data require ability to set a cc and bcc address.

                        If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("MailCc")) Then
                            strCC = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("MailCc"))
                        Else
                            strCC = ""
                        End If
                        If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("MailBcc")) Then
                            strBCC = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("MailBcc"))
                        Else
                            strBCC = ""
                        End If

                        ' Case 3 joins both addresses with a semicolon, so an empty one leaves a
                        ' bare separator. Example: Email "a" and ReqEmail "" give "a;".
                        Select Case intEmailRequestors
                            Case 1
                                strTo = oProblemDetails.Email
                                oMailOutUtils.AddRecipients(oEmailMessage, oEWSEmailMessage, strTo, strCC, strBCC, blnTestMode, strTestEmail)
                            Case 2
                                strTo = oProblemDetails.ReqEmail
                                oMailOutUtils.AddRecipients(oEmailMessage, oEWSEmailMessage, strTo, strCC, strBCC, blnTestMode, strTestEmail)
                            Case 3
                                strTo = oProblemDetails.Email & ";" & oProblemDetails.ReqEmail
                                oMailOutUtils.AddRecipients(oEmailMessage, oEWSEmailMessage, strTo, strCC, strBCC, blnTestMode, strTestEmail)
                        End Select

                        ' When blnCheckBodyForHTML is on and HTMLCheck reports plain text, each
                        ' carriage return becomes <br /> so line breaks survive in the HTML body
                        ' part. Line feeds stay in place. Example: "a" vbCrLf "b" becomes "a<br
                        ' />" vbLf "b".
                        If blnCheckBodyForHTML = True Then
                            If oUtils1.HTMLCheck(strBody) = False Then
                                strBody = Replace(strBody, vbCr, "<br />")
                            End If
                        End If

                        ' Branding, ReplaceImageTag and ReplaceBaseURL run in that order on the
                        ' converted body. ReplaceImageTag receives both message objects, whichever
                        ' transport is live.
                        strBody = Branding(strBody, blnBranding)

                        strBody = ReplaceImageTag(strBody, oEmailMessage, oEWSEmailMessage) 'SMTP and EWS
                        strBody = ReplaceBaseURL(strBody)

                        ' A closed problem (129) is mailed only when intEmailResolveAndClose is 1.
                        ' With any other value nothing is sent and blnSendOK keeps its True from
                        ' the start of the row.
                        If intActionID = 129 Then
                            'If we are closing a problem, only send the closure notice if EmailResolveAndClose flag is enabled.
                            'Otherwise, send always
                            If intEmailResolveAndClose = 1 Then
                                If oEWSEmailMessage Is Nothing Then
                                    'SMTP
                                    oEmailMessage.Subject = strSubject
                                    oEmailMessage.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.Html)

                                    ' SendEmailObject receives the whole SMTP configuration, the
                                    ' server list, intNumSMTPRetries and the queue details. Its
                                    ' Boolean result becomes blnSendOK.
                                    blnSendOK = oMailOutUtils.SendEmailObject(oEmailMessage, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)

                                Else
                                    'EWS
                                    oEWSEmailMessage.Subject = strSubject
                                    oEWSEmailMessage.Body = strBody
                                    ' Body is assigned as a string first, and BodyType is then set
                                    ' on the resulting body object to mark it as HTML.
                                    oEWSEmailMessage.Body.BodyType = Microsoft.Exchange.WebServices.Data.BodyType.HTML
                                    blnSendOK = Me.SendEmailObjectEWS(oEWSEmailMessage)

                                End If

                                If blnSendOK = False Then
                                    ' On failure, UpdateSMTPRetries returns the row's count. Only
                                    ' when that count exceeds intNumSMTPRetries is the failure
                                    ' handed to LogMailDeliveryFailure, whose result decides
                                    ' whether the row is finished. Example: with intNumSMTPRetries
                                    ' = 3, a returned 3 leaves blnSendOK False, while a returned 4
                                    ' logs the failure.
                                    If Me.UpdateSMTPRetries(intProblemID, 4, intAuditLogID) > intNumSMTPRetries Then
                                        blnSendOK = Me.LogMailDeliveryFailure(CStr(intAuditLogID), intProblemID, 4, intLinkID, strTo, strCC, strBCC, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                                    Else
                                        blnSendOK = False 'Try sending again
                                    End If
                                End If
                            End If
                        Else
                            'Send all other problem updates normally
                            If oEWSEmailMessage Is Nothing Then
                                'SMTP
                                oEmailMessage.Subject = strSubject
                                oEmailMessage.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.Html)

                                blnSendOK = oMailOutUtils.SendEmailObject(oEmailMessage, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                            Else
                                'EWS
                                oEWSEmailMessage.Subject = strSubject
                                oEWSEmailMessage.Body = strBody
                                oEWSEmailMessage.Body.BodyType = Microsoft.Exchange.WebServices.Data.BodyType.HTML
                                blnSendOK = Me.SendEmailObjectEWS(oEWSEmailMessage)

                            End If

                            If blnSendOK = False Then
                                ' Same retry threshold as the closure branch: the row is logged as
                                ' a delivery failure only after its count passes
                                ' intNumSMTPRetries.
                                If Me.UpdateSMTPRetries(intProblemID, 4, intAuditLogID) > intNumSMTPRetries Then
                                    blnSendOK = Me.LogMailDeliveryFailure(CStr(intAuditLogID), intProblemID, 4, intLinkID, strTo, strCC, strBCC, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                                Else
                                    blnSendOK = False 'Try sending again
                                End If
                            End If

                        End If

                    End If

                ' Special-routing transfers go to the address stored in the row's MailTo, not to
                ' the requestors. They need only a subject, a body and a queue primary address.
                Case 139, 140
                    ' Special Routing Transfer: Current Queue Transfered To (139)
                    ' Special Routing Transferred: Into Current Queue (140)


                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("Subject")) Then
                        strSubject = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("Subject"))
                    Else
                        strSubject = ""
                    End If

                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("Notes")) Then
                        strBody = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("Notes"))
                    Else
                        strBody = ""
                    End If

                    If strSubject <> "" And strBody <> "" And oQueueDetails.PrimaryAddress <> "" Then

                        ' Here the queue's PrimaryAddress is used as the sender exactly as stored,
                        ' without DecodeEmailAddress.
                        If oEWSEmailMessage Is Nothing Then
                            'SMTP
                            oEmailMessage.From.Email = oQueueDetails.PrimaryAddress
                            oEmailMessage.From.Name = GetEmailFromName(oProblemDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName)
                        Else
                            'EWS
                            oEWSEmailMessage.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(GetEmailFromName(oProblemDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName), oQueueDetails.PrimaryAddress)
                        End If

                        oMailOutUtils.AddRecipients(oEmailMessage, oEWSEmailMessage, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)    'SMTP and EWS

                        If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("MailCc")) Then
                            strCC = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("MailCc"))
                        Else
                            strCC = ""
                        End If
                        If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("MailBcc")) Then
                            strBCC = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("MailBcc"))
                        Else
                            strBCC = ""
                        End If

                        ' A NULL or empty MailTo sends the mail to strErrorEmail and marks the
                        ' subject. OrElse stops before the comparison when the value is NULL.
                        ' Example: subject "Transfer" becomes "No To: Address Specified -
                        ' Transfer", and that marked subject is also what LogMailDeliveryFailure
                        ' receives.
                        If IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("MailTo")) OrElse objDataSet.Tables("AuditLog").Rows(rowCount)("MailTo") = "" Then
                            strTo = strErrorEmail
                            strSubject = "No To: Address Specified - " & strSubject
                        Else
                            strTo = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("MailTo"))
                        End If
                        ' Recipients go on in two calls, the logging BCC first and then To, CC and
                        ' BCC, in the same order as the other actions.
                        oMailOutUtils.AddRecipients(oEmailMessage, oEWSEmailMessage, strTo, strCC, strBCC, blnTestMode, strTestEmail) 'SMTP and EWS

                        If blnCheckBodyForHTML = True Then
                            If oUtils1.HTMLCheck(strBody) = False Then
                                strBody = Replace(strBody, vbCr, "<br />")
                            End If
                        End If

                        strBody = Branding(strBody, blnBranding)

                        strBody = ReplaceImageTag(strBody, oEmailMessage, oEWSEmailMessage) 'SMTP and EWS
                        strBody = ReplaceBaseURL(strBody)

                        If oEWSEmailMessage Is Nothing Then
                            'SMTP
                            oEmailMessage.Subject = strSubject
                            oEmailMessage.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.Html)

                            blnSendOK = oMailOutUtils.SendEmailObject(oEmailMessage, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                        Else
                            'EWS
                            oEWSEmailMessage.Subject = strSubject
                            oEWSEmailMessage.Body = strBody
                            oEWSEmailMessage.Body.BodyType = Microsoft.Exchange.WebServices.Data.BodyType.HTML
                            blnSendOK = Me.SendEmailObjectEWS(oEWSEmailMessage)

                        End If

                        If blnSendOK = False Then
                            ' Same retry threshold: only a count above intNumSMTPRetries turns the
                            ' failure over to LogMailDeliveryFailure.
                            If Me.UpdateSMTPRetries(intProblemID, 4, intAuditLogID) > intNumSMTPRetries Then
                                blnSendOK = Me.LogMailDeliveryFailure(CStr(intAuditLogID), intProblemID, 4, intLinkID, strTo, strCC, strBCC, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                            Else
                                blnSendOK = False 'Try sending again
                            End If
                        End If

                    End If

                ' Date and reassignment alerts go to the problem's owner, falling back to the
                ' queue's secondary address. They carry no CC or BCC from the audit row.
                Case 136, 137, 138
                    ' Due Date Changed (136)
                    ' Estimated Solution Date Changed (137)
                    ' Call Reassigned (138)


                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("Subject")) Then
                        strSubject = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("Subject"))
                    Else
                        strSubject = ""
                    End If

                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("Notes")) Then
                        strBody = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("Notes"))
                    Else
                        strBody = ""
                    End If


                    If oQueueDetails.PrimaryAddress <> "" And strSubject <> "" And strBody <> "" Then

                        ' The problem is loaded again just before UserEmail is read.
                        oProblemDetails.ProblemID = intProblemID
                        oProblemDetails.GetProblemDetails()

                        strTo = ""
                        If oProblemDetails.UserEmail <> "" Then
                            strTo = oProblemDetails.UserEmail
                        Else
                            strTo = oQueueDetails.SecondaryAddress
                        End If

                        ' CC and BCC are blanked so that a failure logged for this row carries no
                        ' copies left from an earlier row.
                        strCC = ""
                        strBCC = ""

                        ' With neither an owner address nor a secondary address there is no
                        ' recipient. Nothing is sent and blnSendOK stays True.
                        If strTo <> "" Then

                            Select Case intActionID
                                Case 136
                                    WriteToDebugLog(Now & ">> Due Date notification about to be sent to: " & strTo)
                                Case 137
                                    WriteToDebugLog(Now & ">> Estimated Solution Date notification about to be sent to: " & strTo)
                                Case 138
                                    WriteToDebugLog(Now & ">> Problem Assignment Alert about to be sent to: " & strTo)
                            End Select

                            ' To is added before the logging BCC. The From name passes an empty
                            ' user name to GetEmailFromName, leaving only the queue display name
                            ' for it to use.
                            oMailOutUtils.AddRecipients(oEmailMessage, oEWSEmailMessage, strTo, "", "", blnTestMode, strTestEmail) 'SMTP and EWS
                            oMailOutUtils.AddRecipients(oEmailMessage, oEWSEmailMessage, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail) 'SMTP and EWS

                            If oEWSEmailMessage Is Nothing Then
                                'SMTP
                                oEmailMessage.From.Email = oQueueDetails.PrimaryAddress
                                oEmailMessage.From.Name = GetEmailFromName("", oQueueDetails.PrimaryDisplayName)
                            Else
                                'EWS
                                oEWSEmailMessage.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(GetEmailFromName("", oQueueDetails.PrimaryDisplayName), oQueueDetails.PrimaryAddress)
                            End If

                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If

                            strBody = Branding(strBody, blnBranding)

                            strBody = ReplaceImageTag(strBody, oEmailMessage, oEWSEmailMessage) 'SMTP and EWS
                            strBody = ReplaceBaseURL(strBody)

                            If oEWSEmailMessage Is Nothing Then
                                'SMTP
                                oEmailMessage.Subject = strSubject
                                oEmailMessage.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.Html)

                                blnSendOK = oMailOutUtils.SendEmailObject(oEmailMessage, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                            Else
                                'EWS
                                oEWSEmailMessage.Subject = strSubject
                                oEWSEmailMessage.Body = strBody
                                oEWSEmailMessage.Body.BodyType = Microsoft.Exchange.WebServices.Data.BodyType.HTML
                                blnSendOK = Me.SendEmailObjectEWS(oEWSEmailMessage)

                            End If

                            If blnSendOK = False Then
                                ' Same retry threshold as the other actions.
                                If Me.UpdateSMTPRetries(intProblemID, 4, intAuditLogID) > intNumSMTPRetries Then
                                    blnSendOK = Me.LogMailDeliveryFailure(CStr(intAuditLogID), intProblemID, 4, intLinkID, strTo, strCC, strBCC, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                                Else
                                    blnSendOK = False 'Try sending again
                                End If
                            End If

                        End If

                    End If

                ' Action 146 sends the row as a fax, through the fax SMTP settings or through EWS.
                ' The body may be empty here; only a subject and some sender source are required.
                Case 146
                    ' Problem Email Received 

                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("Subject")) Then
                        strSubject = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("Subject"))
                    Else
                        strSubject = ""
                    End If

                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("Notes")) Then
                        strBody = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("Notes"))
                    Else
                        strBody = ""
                    End If


                    If strSubject <> "" And (oQueueDetails.PrimaryAddress <> "" Or strFaxSMTPFrom <> "") Then

                        ' When strFaxSMTPFrom is set, it replaces the queue address as the sender
                        ' and is used without a display name.
                        If Not IsNothing(oEWSEmailMessage) Then
                            'EWS
                            If strFaxSMTPFrom <> "" Then
                                oEWSEmailMessage.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(strFaxSMTPFrom)
                            Else
                                oEWSEmailMessage.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(GetEmailFromName(oProblemDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName), oQueueDetails.PrimaryAddress)
                            End If
                        Else
                            'SMTP
                            If strFaxSMTPFrom <> "" Then
                                oEmailMessage.From.Email = strFaxSMTPFrom
                            Else
                                oEmailMessage.From.Email = oQueueDetails.PrimaryAddress
                                oEmailMessage.From.Name = GetEmailFromName(oProblemDetails.HDUserFullName, oQueueDetails.PrimaryDisplayName)
                            End If
                        End If

                        ' A non-empty MailTo is treated as a fax number: its spaces are removed
                        ' and strFaxAddressPrefix and strFaxAddressSuffix are placed around it.
                        ' Example: "12 34 56" becomes the prefix, then "123456", then the suffix.
                        If IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("MailTo")) OrElse objDataSet.Tables("AuditLog").Rows(rowCount)("MailTo") = "" Then
                            strTo = strErrorEmail
                            strSubject = "No To: Address Specified - " & strSubject
                        Else
                            strTo = strFaxAddressPrefix & Replace(CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("MailTo")), " ", "") & strFaxAddressSuffix 'Need fax server address appended to fax number.
                        End If

                        If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("MailCc")) Then
                            strCC = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("MailCc"))
                        Else
                            strCC = ""
                        End If
                        If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("MailBcc")) Then
                            strBCC = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("MailBcc"))
                        Else
                            strBCC = ""
                        End If

                        ' Unlike the other actions, faxes get no logging BCC. Only To, CC and BCC
                        ' from the row are added.
                        oMailOutUtils.AddRecipients(oEmailMessage, oEWSEmailMessage, strTo, strCC, strBCC, blnTestMode, strTestEmail)

                        ' intFaxCodeBase 1 wraps the body in a minimal html and head skeleton.
                        ' Other values leave the body untouched.
                        Select Case intFaxCodeBase

                            Case 1 ' Standard
                                strBody = "<html><head><title></title></head>" & strBody & "</html>"
                        End Select

                        Dim strTempDir As String = ""

                        ' With blnFaxSendAsAttachment, FaxToFile renders the body to a file in a
                        ' per-row GUID folder, which is attached as "Fax.htm", and the body is
                        ' then emptied. A folder creation failure is only logged, and FaxToFile is
                        ' still called.
                        If blnFaxSendAsAttachment = True Then

                            WriteToDebugLog(Now & ">> Sending Fax As Attachment")

                            strTempDir = strTempFolder & GUIDGen()

                            Try
                                System.IO.Directory.CreateDirectory(strTempDir)
                            Catch Ex As Exception
                                WriteToDebugLog(Now & ">> Failed to create temporary folder for Fax: " & Ex.Source & " - " & Ex.Message)
                            End Try

                            ' Existing attachments are copied to a scratch message, cleared, and
                            ' re-added after the fax file, which puts the fax first in the list.
                            ' The EWS scratch message is built on oEWSService and re-adds each
                            ' attachment by its ContentLocation.
                            If Not IsNothing(oEWSEmailMessage) Then
                                'EWS
                                Dim oTempEmailMessage As New Microsoft.Exchange.WebServices.Data.EmailMessage(oEWSService)
                                Dim intCount As Integer = 0
                                If oEWSEmailMessage.HasAttachments = True Then
                                    For intCount = 0 To oEWSEmailMessage.Attachments.Count - 1
                                        oTempEmailMessage.Attachments.AddFileAttachment(oEWSEmailMessage.Attachments.Item(intCount).ContentLocation)
                                    Next
                                End If
                                oEWSEmailMessage.Attachments.Clear()

                                'Create the fax file and attach it ahead of the other attachments
                                Call Me.FaxToFile(strBody, strTempDir, intAuditLogID, 0, filepath)

                                ' Even when FaxToFile leaves filepath empty, the saved attachments
                                ' are still restored by the loop that follows.
                                If filepath <> "" Then
                                    oEWSEmailMessage.Attachments.AddFileAttachment("Fax.htm", filepath)
                                End If
                                For intCount = 0 To oTempEmailMessage.Attachments.Count - 1
                                    oEWSEmailMessage.Attachments.AddFileAttachment(oTempEmailMessage.Attachments.Item(intCount).ContentLocation)
                                Next

                                strBody = ""
                                oTempEmailMessage = Nothing
                            Else
                                'SMTP
                                Dim oTempEmailMessage As New Quiksoft.EasyMail.SMTP.EmailMessage()
                                Dim intCount As Integer = 0
                                For intCount = 0 To oEmailMessage.Attachments.Count - 1
                                    oTempEmailMessage.Attachments.Add(oEmailMessage.Attachments.Item(intCount))
                                Next
                                oEmailMessage.Attachments.Clear()

                                'Create the fax file and attach it ahead of the other attachments
                                Call Me.FaxToFile(strBody, strTempDir, intAuditLogID, 0, filepath)

                                If filepath <> "" Then
                                    oEmailMessage.Attachments.Add(filepath, "Fax.htm")
                                End If
                                For intCount = 0 To oTempEmailMessage.Attachments.Count - 1
                                    oEmailMessage.Attachments.Add(oTempEmailMessage.Attachments.Item(intCount))
                                Next
                                strBody = ""
                                oTempEmailMessage = Nothing
                            End If

                        End If

                        ' intFaxFormat 0 sends HTML and 1 sends plain text, on either transport.
                        If Not IsNothing(oEWSEmailMessage) Then
                            'EWS
                            oEWSEmailMessage.Subject = strSubject
                            oEWSEmailMessage.Body = strBody
                            Select Case intFaxFormat

                                Case 0 ' Html
                                    oEWSEmailMessage.Body.BodyType = Microsoft.Exchange.WebServices.Data.BodyType.HTML
                                Case 1 ' Text
                                    oEWSEmailMessage.Body.BodyType = Microsoft.Exchange.WebServices.Data.BodyType.Text
                            End Select

                            blnSendOK = Me.SendEmailObjectEWS(oEWSEmailMessage)

                        Else
                            'SMTP
                            oEmailMessage.Subject = strSubject
                            Select Case intFaxFormat

                                Case 0 ' Html
                                    oEmailMessage.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.Html)
                                Case 1 ' Text
                                    oEmailMessage.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.Plain)
                            End Select
                            ' BodyParts was cleared at the start of the row and one part was just
                            ' added, so BodyParts(0) is the fax body. intFaxEncoding 0, 1 and 2
                            ' choose 7bit, 8bit or Base64 transfer encoding.
                            Select Case intFaxEncoding
                                Case 0
                                    oEmailMessage.BodyParts(0).Encoding = Quiksoft.EasyMail.SMTP.BodyPartEncoding._7bit
                                Case 1
                                    oEmailMessage.BodyParts(0).Encoding = Quiksoft.EasyMail.SMTP.BodyPartEncoding._8bit
                                Case 2
                                    oEmailMessage.BodyParts(0).Encoding = Quiksoft.EasyMail.SMTP.BodyPartEncoding._Base64
                            End Select

                            ' SendFaxObject uses the separate fax server, port, timeout,
                            ' authentication and TLS settings. Only the SMTP log settings and the
                            ' retry count are shared with normal mail.
                            blnSendOK = oMailOutUtils.SendFaxObject(oEmailMessage, strFaxSMTPServer, intFaxSMTPTimeout, intFaxSMTPPort, intFaxSMTPAuthentication, strFaxSMTPAccount, strFaxSMTPPassword, intFAXSMTPSSLTLS, blnFAXSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, intNumSMTPRetries, True)
                        End If

                        ' Fax failures skip UpdateSMTPRetries and go straight to
                        ' LogMailDeliveryFailure. A failed fax is left pending only when that call
                        ' returns False.
                        If blnSendOK = False Then
                            blnSendOK = Me.LogMailDeliveryFailure(CStr(intAuditLogID), intProblemID, 4, intLinkID, strTo, strCC, strBCC, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                        End If

                        ' The fax folder is deleted recursively whether or not the send worked,
                        ' and a deletion error is only logged. strTempDir stays empty when the fax
                        ' is not sent as an attachment, so nothing is removed then.
                        If strTempDir <> "" Then
                            Try
                                System.IO.Directory.Delete(strTempDir, True)
                            Catch ex As System.Exception
                                WriteToDebugLog(Now & ">> Failed to remove temporary folder for Fax: " & ex.Source & " - " & ex.Message)
                            End Try
                        End If

                    End If

                Case Else
                    ' All other non fixed problem audit types were processed when the audit log entry was
                    ' processed when monitoring mailboxes.

                    If intActionID < 0 Then

                        ' Each negative intactionid is to a specific template.

                        Dim strFrom As String = ""
                        ' Negative action IDs carry their own sender in MailFrom.
                        ' DecodeEmailAddress with False gives its address and with True its
                        ' display name.
                        If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("MailFrom")) Then
                            strFrom = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("MailFrom"))
                        Else
                            strFrom = ""
                        End If

                        If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("Subject")) Then
                            strSubject = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("Subject"))
                        Else
                            strSubject = ""
                        End If

                        ' Same fallback as the transfers: a missing MailTo sends to strErrorEmail
                        ' under a marked subject.
                        If IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("MailTo")) OrElse objDataSet.Tables("AuditLog").Rows(rowCount)("MailTo") = "" Then
                            strTo = strErrorEmail
                            strSubject = "No To: Address Specified - " & strSubject
                        Else
                            strTo = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("MailTo"))
                        End If

                        If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("Notes")) Then
                            strBody = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("Notes"))
                        Else
                            strBody = ""
                        End If


                        ' All four values must be non-empty. A missing MailTo already falls back
                        ' to strErrorEmail, so strTo is empty only when strErrorEmail is. A row
                        ' that fails this test is logged but keeps blnSendOK True.
                        If strFrom <> "" And strTo <> "" And strSubject <> "" And strBody <> "" Then 'Recipient as well

                            WriteToDebugLog(Now & ">> Special Feature - About To Send Email (Audit Log: " & intAuditLogID.ToString & ") To: " & strTo)

                            ' The logging BCC is added first, then the row's To, CC and BCC.
                            oMailOutUtils.AddRecipients(oEmailMessage, oEWSEmailMessage, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)       'SMTP and EWS

                            If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("MailCc")) Then
                                strCC = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("MailCc"))
                            Else
                                strCC = ""
                            End If
                            If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(rowCount)("MailBcc")) Then
                                strBCC = CStr(objDataSet.Tables("AuditLog").Rows(rowCount)("MailBcc"))
                            Else
                                strBCC = ""
                            End If

                            oMailOutUtils.AddRecipients(oEmailMessage, oEWSEmailMessage, strTo, strCC, strBCC, blnTestMode, strTestEmail)

                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If

                            strBody = Branding(strBody, blnBranding)

                            strBody = ReplaceImageTag(strBody, oEmailMessage, oEWSEmailMessage)
                            strBody = ReplaceBaseURL(strBody)

                            If oEWSEmailMessage Is Nothing Then
                                'SMTP
                                oEmailMessage.From.Email = oMailOutUtils.DecodeEmailAddress(strFrom, False)
                                oEmailMessage.From.Name = oMailOutUtils.DecodeEmailAddress(strFrom, True)
                                oEmailMessage.Subject = strSubject
                                oEmailMessage.BodyParts.Add(strBody, Quiksoft.EasyMail.SMTP.BodyPartFormat.Html)
                                blnSendOK = oMailOutUtils.SendEmailObject(oEmailMessage, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)
                            Else
                                'EWS
                                oEWSEmailMessage.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(oMailOutUtils.DecodeEmailAddress(strFrom, True), oMailOutUtils.DecodeEmailAddress(strFrom, False))
                                oEWSEmailMessage.Subject = strSubject
                                oEWSEmailMessage.Body = strBody
                                oEWSEmailMessage.Body.BodyType = Microsoft.Exchange.WebServices.Data.BodyType.HTML
                                blnSendOK = Me.SendEmailObjectEWS(oEWSEmailMessage)
                            End If

                            If blnSendOK = False Then
                                ' Same retry threshold as the fixed actions.
                                If Me.UpdateSMTPRetries(intProblemID, 4, intAuditLogID) > intNumSMTPRetries Then
                                    blnSendOK = Me.LogMailDeliveryFailure(CStr(intAuditLogID), intProblemID, 4, intLinkID, strTo, strCC, strBCC, strSubject, strBody, oMailOutUtils.SendMailErrorMessage)
                                Else
                                    blnSendOK = False 'Try sending again
                                End If
                            End If
                        Else

                            WriteToDebugLog(Now & ">> Special Feature - About To Send Email Failed (Audit Log: " & intAuditLogID.ToString & ") - Minimum Email Requirements Were Not Met")

                        End If

                    End If
            End Select

            ' Notifications run only when the row's mail went out, was not needed, or had its
            ' failure accepted by LogMailDeliveryFailure. A row waiting for a retry gets none yet,
            ' so watchers are told when the row is settled.
            If blnSendOK = True Then

                Dim oMailUtil As MailUtil = New MailUtil()
                oMailUtil.ConnectionString = strConnect

                ' oMailUtil is loaded with the current problem before any ParseProblemMailText
                ' call below. oProblemDetails.ProblemID still holds this row's problem here.
                oMailUtil.GetProblemDetails(oProblemDetails.ProblemID)

                ' NEW CALL QUEUE WATCHER FOR WATCHERS NOTIFICATION
                If intActionID = 133 Then

                    ' For action 133, the new-call watchers of the problem's queue are notified
                    ' with the queue's watcher template, independently of colWatcherActions.
                    intQueueID = oProblemDetails.QueueID

                    'Get a dataset of all new call watchers.
                    objWDataSet.Clear()
                    ' objWDataSet is a shared field. Each watcher lookup replaces it, and the
                    ' loops expect a "Watchers" table with an Email column.
                    objWDataSet = Me.GetNewCallQueueWatchers(intQueueID)

                    'Load watchers template from queue details
                    strSubject = oQueueDetails.ProblemQWSubject
                    strBody = oQueueDetails.ProblemQWMessage

                    ' Watcher templates are passed to ReplaceImageTag with oEmailMessage and
                    ' Nothing in place of the EWS message.
                    strBody = ReplaceImageTag(strBody, oEmailMessage, Nothing)

                    'Need to replace template tags
                    strSubject = Me.ReplaceAuditTags(strSubject, rowCount, 4)
                    ' ReplaceAuditTags receives rowCount, the index of this row in objDataSet's
                    ' AuditLog table. Audit tags are replaced before ParseProblemMailText fills
                    ' the problem fields for intRegionID.
                    strBody = Me.ReplaceAuditTags(strBody, rowCount, 4)

                    strSubject = oMailUtil.ParseProblemMailText(strSubject, intRegionID, True)
                    strBody = oMailUtil.ParseProblemMailText(strBody, intRegionID, True)

                    ' Subject and body are built once per list and shared by every watcher in it.
                    ' The HTML conversion inside the loop changes strBody for the watchers that
                    ' follow.
                    For rowCount2 = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        strEmail = CStr(objWDataSet.Tables("Watchers").Rows(rowCount2)("Email"))

                        ' A watcher is skipped when the queue has no primary address or when the
                        ' email, subject or body is empty.
                        If oQueueDetails.PrimaryAddress <> "" And strEmail <> "" And strSubject <> "" And strBody <> "" Then
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If

                            strBody = ReplaceBaseURL(strBody)

                            WriteToDebugLog(Now & ">> New Problem Queue Watcher Notification Log about to be created for: " & strEmail)

                            ' Email the new call queue watchers.
                            Me.CreateWatcherNotificationLog(intSiteID, intProblemID, 4, intActionID, intAuditLogID, oQueueDetails.PrimaryAddress, strEmail, "", strLoggingBCCAddress, strSubject, strBody, True)

                        End If

                    Next

                End If

                ' Load_WatcherActions fills colWatcherActions for intQueueID, keyed by the action
                ' ID as text. An action missing from it leaves blnNotifyWatchers False and
                ' oWatcherActions as a newly constructed WatcherActions.
                Call Load_WatcherActions(intQueueID)

                Dim oWatcherActions As New WatcherActions()

                blnNotifyWatchers = False

                If colWatcherActions.Contains(intActionID.ToString) Then
                    oWatcherActions = colWatcherActions.Item(intActionID.ToString)
                    blnNotifyWatchers = oWatcherActions.Watchers
                End If

                ' Queue, group and problem watchers are notified in that order, each list with its
                ' own queue template: ProblemQW, ProblemGW and ProblemPW.
                If blnNotifyWatchers Then

                    'PROBLEM QUEUE WATCHER FOR AUDIT
                    intQueueID = oProblemDetails.QueueID

                    objWDataSet.Clear()
                    objWDataSet = Me.GetQueueWatchers(intQueueID)

                    'Load watchers template from queue details
                    strSubject = oQueueDetails.ProblemQWSubject
                    strBody = oQueueDetails.ProblemQWMessage

                    strBody = ReplaceImageTag(strBody, oEmailMessage, Nothing)

                    'Need to replace template tags
                    strSubject = Me.ReplaceAuditTags(strSubject, rowCount, 4)
                    strBody = Me.ReplaceAuditTags(strBody, rowCount, 4)

                    strSubject = oMailUtil.ParseProblemMailText(strSubject, intRegionID, True)
                    strBody = oMailUtil.ParseProblemMailText(strBody, intRegionID, True)

                    For rowCount2 = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        strEmail = CStr(objWDataSet.Tables("Watchers").Rows(rowCount2)("Email"))

                        ' With blnOwnerIsCallWatcher, the owner's address is dropped from each
                        ' list. The owner is then notified once, separately, after the problem
                        ' watchers. Example: an owner address found in both the queue and problem
                        ' watcher lists gets only that final notification.
                        If blnOwnerIsCallWatcher And strEmail = oProblemDetails.UserEmail Then
                            strEmail = ""
                        End If

                        If oQueueDetails.PrimaryAddress <> "" And strEmail <> "" And strSubject <> "" And strBody <> "" Then
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If

                            strBody = ReplaceBaseURL(strBody)

                            WriteToDebugLog(Now & ">> Queue Watcher Notification Log about to be created for: " & strEmail)

                            ' Email the call queue watchers.
                            Me.CreateWatcherNotificationLog(intSiteID, intProblemID, 4, intActionID, intAuditLogID, oQueueDetails.PrimaryAddress, strEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If

                    Next

                    ' GROUP WATCHERS NOTIFICATION
                    intQueueID = oProblemDetails.QueueID
                    ' Group watchers are chosen by the queue together with the problem's
                    ' SkillGroupID.
                    intSkillGroupID = oProblemDetails.SkillGroupID

                    'Get a dataset of all group watchers.
                    objWDataSet.Clear()
                    objWDataSet = Me.GetQueueGroupWatchers(intQueueID, intSkillGroupID)

                    strSubject = oQueueDetails.ProblemGWSubject
                    strBody = oQueueDetails.ProblemGWMessage

                    strBody = ReplaceImageTag(strBody, oEmailMessage, Nothing)

                    'Need to replace template tags
                    strSubject = Me.ReplaceAuditTags(strSubject, rowCount, 4)
                    strBody = Me.ReplaceAuditTags(strBody, rowCount, 4)

                    strSubject = oMailUtil.ParseProblemMailText(strSubject, intRegionID, True)
                    strBody = oMailUtil.ParseProblemMailText(strBody, intRegionID, True)

                    For rowCount2 = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        strEmail = CStr(objWDataSet.Tables("Watchers").Rows(rowCount2)("Email"))

                        If blnOwnerIsCallWatcher And strEmail = oProblemDetails.UserEmail Then
                            strEmail = ""
                        End If

                        If oQueueDetails.PrimaryAddress <> "" And strEmail <> "" And strSubject <> "" And strBody <> "" Then
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If

                            strBody = ReplaceBaseURL(strBody)

                            WriteToDebugLog(Now & ">> Queue Group Watcher Notification Log about to be created for: " & strEmail)

                            ' Email the queue group watchers.
                            Me.CreateWatcherNotificationLog(intSiteID, intProblemID, 4, intActionID, intAuditLogID, oQueueDetails.PrimaryAddress, strEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If

                    Next

                    ' PROBLEM WATCHER NOTIFICATION

                    'Get a dataset of all problem watchers.
                    objWDataSet.Clear()
                    ' Problem watchers are looked up by problem ID rather than by queue.
                    objWDataSet = Me.GetRecordWatchers(intProblemID, 4)

                    strSubject = oQueueDetails.ProblemPWSubject
                    strBody = oQueueDetails.ProblemPWMessage

                    strBody = ReplaceImageTag(strBody, oEmailMessage, Nothing)

                    'Need to replace template tags
                    strSubject = Me.ReplaceAuditTags(strSubject, rowCount, 4)
                    strBody = Me.ReplaceAuditTags(strBody, rowCount, 4)

                    strSubject = oMailUtil.ParseProblemMailText(strSubject, intRegionID, True)
                    strBody = oMailUtil.ParseProblemMailText(strBody, intRegionID, True)

                    For rowCount2 = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        strEmail = CStr(objWDataSet.Tables("Watchers").Rows(rowCount2)("Email"))
                        If blnOwnerIsCallWatcher And strEmail = oProblemDetails.UserEmail Then
                            strEmail = ""
                        End If
                        If oQueueDetails.PrimaryAddress <> "" And strEmail <> "" And strSubject <> "" And strBody <> "" Then
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If

                            strBody = ReplaceBaseURL(strBody)

                            WriteToDebugLog(Now & ">> Problem Watcher Notification Log about to be created for: " & strEmail)

                            ' Email the problem watchers.
                            Me.CreateWatcherNotificationLog(intSiteID, intProblemID, 4, intActionID, intAuditLogID, oQueueDetails.PrimaryAddress, strEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If

                    Next

                    ' The owner notification reuses the problem-watcher subject and body still
                    ' held in strSubject and strBody.
                    If blnOwnerIsCallWatcher Then
                        strEmail = oProblemDetails.UserEmail

                        If oQueueDetails.PrimaryAddress <> "" And strEmail <> "" And strSubject <> "" And strBody <> "" Then
                            If blnCheckBodyForHTML = True Then
                                If oUtils1.HTMLCheck(strBody) = False Then
                                    strBody = Replace(strBody, vbCr, "<br />")
                                End If
                            End If

                            strBody = ReplaceBaseURL(strBody)

                            WriteToDebugLog(Now & ">> Problem Watcher (Owner Is Problem Watcher Enabled) Notification Log about to be created for: " & strEmail)

                            ' Email the problem watchers.
                            Me.CreateWatcherNotificationLog(intSiteID, intProblemID, 4, intActionID, intAuditLogID, oQueueDetails.PrimaryAddress, strEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                        End If
                    Else
                        ' Without the owner-as-watcher setting, action 132 can still notify the
                        ' owner when blnNotifyOwnerOnEmailUpdateFromRequestor is on. The queue's
                        ' secondary address is used when the owner has no email.
                        If intActionID = 132 And blnNotifyOwnerOnEmailUpdateFromRequestor = True Then
                            strEmail = oProblemDetails.UserEmail

                            If strEmail = "" Then
                                strEmail = oQueueDetails.SecondaryAddress
                            End If

                            If oQueueDetails.PrimaryAddress <> "" And strEmail <> "" And strSubject <> "" And strBody <> "" Then
                                If blnCheckBodyForHTML = True Then
                                    If oUtils1.HTMLCheck(strBody) = False Then
                                        strBody = Replace(strBody, vbCr, "<br />")
                                    End If
                                End If

                                strBody = ReplaceBaseURL(strBody)

                                WriteToDebugLog(Now & ">> Problem Watcher (Email Update From Requestor) Notification Log about to be created for: " & strEmail)

                                ' Email the problem watchers.
                                Me.CreateWatcherNotificationLog(intSiteID, intProblemID, 4, intActionID, intAuditLogID, oQueueDetails.PrimaryAddress, strEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                            End If
                        End If
                    End If

                End If

                ' Requestor notifications depend on the WatcherActions entry for this action even
                ' when its Watchers flag is off.
                If oWatcherActions.PrimaryIsWatcher = True Or oWatcherActions.SecondaryIsWatcher = True Then

                    Dim strLoadSubject As String = String.Empty
                    Dim strLoadBody As String = String.Empty
                    Dim blnLoadOK As Boolean = False

                    WriteToDebugLog(Now & ">> Primary Or Secondary Requestor Watcher Notification Enabled - About To Load Template.")

                    ' The template named by oWatcherActions.TemplateID is loaded once and shared
                    ' by both requestor notifications. A False result or an exception leaves
                    ' blnLoadOK False, and both are skipped.
                    Dim oCallUpdateTemplateDetails As New AlreRen.belroLor.Library.CallUpdateTemplateDetails()
                    oCallUpdateTemplateDetails.ConnectionString = strConnect
                    oCallUpdateTemplateDetails.TemplateID = oWatcherActions.TemplateID

                    Try
                        If oCallUpdateTemplateDetails.GetCallUpdateTemplateDetails() = True Then
                            blnLoadOK = True
                            strLoadSubject = oCallUpdateTemplateDetails.Subject
                            strLoadBody = oCallUpdateTemplateDetails.Body
                        Else
                            WriteToDebugLog(Now & ">> Template Invalid - Notification Will Not Be Created.")
                        End If

                    Catch ex As Exception
                        WriteToDebugLog(Now & ">> Failed to load update template details for templateid = " & oWatcherActions.TemplateID.ToString & ": " & ex.Source & " - " & ex.Message)

                    End Try

                    oCallUpdateTemplateDetails = Nothing

                    If blnLoadOK = True Then

                        ' PRIMARY USER USING REQUESTOR
                        If oWatcherActions.PrimaryIsWatcher Then

                            ' Each requestor starts again from the loaded template, so the primary
                            ' requestor's substitutions never reach the secondary one.
                            ' ReplaceAuditTags receives 1 here instead of 4.
                            strSubject = strLoadSubject
                            strBody = strLoadBody

                            strSubject = Me.ReplaceAuditTags(strSubject, rowCount, 1)
                            strBody = Me.ReplaceAuditTags(strBody, rowCount, 1)

                            strSubject = oMailUtil.ParseProblemMailText(strSubject, intRegionID, True)
                            strBody = oMailUtil.ParseProblemMailText(strBody, intRegionID, True)

                            strEmail = oProblemDetails.Email

                            ' The requestor name tags are replaced after ParseProblemMailText, for
                            ' every occurrence from the first character and regardless of case.
                            ' Replace gets start 1, count -1 and CompareMethod.Text, so
                            ' "[requestorfirstname]" matches too.
                            strSubject = Replace(strSubject, "[REQUESTORFIRSTNAME]", oProblemDetails.FirstName, 1, -1, CompareMethod.Text)
                            strSubject = Replace(strSubject, "[REQUESTORLASTNAME]", oProblemDetails.LastName, 1, -1, CompareMethod.Text)
                            strBody = Replace(strBody, "[REQUESTORFIRSTNAME]", oProblemDetails.FirstName, 1, -1, CompareMethod.Text)
                            strBody = Replace(strBody, "[REQUESTORLASTNAME]", oProblemDetails.LastName, 1, -1, CompareMethod.Text)


                            If oQueueDetails.PrimaryAddress <> "" And strEmail <> "" And strSubject <> "" And strBody <> "" Then
                                If blnCheckBodyForHTML = True Then
                                    If oUtils1.HTMLCheck(strBody) = False Then
                                        strBody = Replace(strBody, vbCr, "<br />")
                                    End If
                                End If

                                ' Unlike the watcher templates, requestor templates pass the live
                                ' EWS message to ReplaceImageTag.
                                strBody = ReplaceImageTag(strBody, oEmailMessage, oEWSEmailMessage)
                                strBody = ReplaceBaseURL(strBody)

                                WriteToDebugLog(Now & ">> Primary Requestor Watcher Notification Log about to be created for: " & strEmail)

                                ' Email the primary requestor.
                                Me.CreateWatcherNotificationLog(intSiteID, intProblemID, 4, intActionID, intAuditLogID, oQueueDetails.PrimaryAddress, strEmail, "", strLoggingBCCAddress, strSubject, strBody, True)

                            End If

                        End If

                        ' SECONDARY USER USING REQUESTOR
                        If oWatcherActions.SecondaryIsWatcher Then

                            strSubject = strLoadSubject
                            strBody = strLoadBody

                            strSubject = Me.ReplaceAuditTags(strSubject, rowCount, 1)
                            strBody = Me.ReplaceAuditTags(strBody, rowCount, 1)

                            strSubject = oMailUtil.ParseProblemMailText(strSubject, intRegionID, True)
                            strBody = oMailUtil.ParseProblemMailText(strBody, intRegionID, True)

                            ' The secondary requestor is addressed at ReqEmail and named from
                            ' ReqFirstName and ReqLastName.
                            strEmail = oProblemDetails.ReqEmail

                            strSubject = Replace(strSubject, "[REQUESTORFIRSTNAME]", oProblemDetails.ReqFirstName, 1, -1, CompareMethod.Text)
                            strSubject = Replace(strSubject, "[REQUESTORLASTNAME]", oProblemDetails.ReqLastName, 1, -1, CompareMethod.Text)
                            strBody = Replace(strBody, "[REQUESTORFIRSTNAME]", oProblemDetails.ReqFirstName, 1, -1, CompareMethod.Text)
                            strBody = Replace(strBody, "[REQUESTORLASTNAME]", oProblemDetails.ReqLastName, 1, -1, CompareMethod.Text)

                            If oQueueDetails.PrimaryAddress <> "" And strEmail <> "" And strSubject <> "" And strBody <> "" Then
                                If blnCheckBodyForHTML = True Then
                                    If oUtils1.HTMLCheck(strBody) = False Then
                                        strBody = Replace(strBody, vbCr, "<br />")
                                    End If
                                End If

                                strBody = ReplaceImageTag(strBody, oEmailMessage, oEWSEmailMessage)
                                strBody = ReplaceBaseURL(strBody)

                                WriteToDebugLog(Now & ">> Secondary Requestor Watcher Notification Log about to be created for: " & strEmail)

                                ' Email the secondary requestor.
                                Me.CreateWatcherNotificationLog(intSiteID, intProblemID, 4, intActionID, intAuditLogID, oQueueDetails.PrimaryAddress, strEmail, "", strLoggingBCCAddress, strSubject, strBody, True)
                            End If

                        End If

                    End If

                End If

                oWatcherActions = Nothing
                oMailUtil = Nothing

            End If


            ' The attachment folder is removed recursively after all sends and notifications, and
            ' a failure is dropped without logging. This also runs when the folder could not be
            ' created, since only intAttachCount is tested.
            If intAttachCount <> 0 Then

                Try
                    System.IO.Directory.Delete(folderName, True)
                Catch ex As System.Exception
                    blnDoEmail = False
                End Try

            End If

            ' UpdateSendMailFlag runs only for rows that ended with blnSendOK True. A row still
            ' waiting for a retry is left as it is for a later call.
            If blnSendOK = True Then
                Me.UpdateSendMailFlag(intAuditLogID, 4)
            End If

        Next

        ' After the loop the shared datasets are emptied and the per-call objects released; the
        ' EWS objects are not reset here.
        objDataSet.Clear()
        objWDataSet.Clear()

        oProblemDetails = Nothing
        oQueueDetails = Nothing
        oEmailMessage = Nothing

    End Sub


End Class
