' Sends the pending mail recorded in the task action audit table. It loads every row flagged
' SendMail = 1 and handles each row in turn. The linked call, problem or change request supplies
' the queue, and the queue or global settings choose between the EasyMail SMTP message and an
' Exchange Web Services message. Each row goes through at most three send branches, chosen by
' action ID: the standard notes mail, the fax-by-email mail for 87, and a self-addressed mail for
' negative IDs. One SMTP message object is shared by all rows, and each send step prefers the EWS
' message when one exists. After a row succeeds, watcher notification log entries are written and
' UpdateSendMailFlag is called. Failed rows either wait for another run or, once past the retry
' limit, are logged as delivery failures.
#Region "Imports"
Imports Microsoft.VisualBasic
Imports Microsoft.Exchange.WebServices
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

#End Region
Partial Public Class obnoTia

#Region "Check Mail Log"
    ''' <summary>
    ''' The method takes no arguments and returns nothing. Everything it needs comes from
    ''' class-level state: strConnect, the SMTP, EWS and fax settings, test mode, strTempFolder and
    ''' the error and logging addresses. Its effects are outgoing mail, temporary folders created
    ''' and then deleted, watcher log entries, and retry and send-flag updates for each audit row.
    ''' </summary>
    Public Sub CheckTaskAudit()
        ' oDS holds the attachment list for the current audit row. GetAttachmentDetails replaces
        ' it on every pass of the row loop.
        Dim oDS As New DataSet
        Dim intCounter As Integer = 0
        Dim intWatcher As Integer = 0
        Dim intAttachCounter As Integer = 0
        ' intQueueID is reset to 0 at the start of each row. A row whose RecordTypeID is not 1, 4
        ' or 8 therefore looks up queue 0, not the previous row's queue.
        Dim intQueueID As Integer = 0
        Dim intTaskID As Integer = 0
        Dim intRecordID As Integer = 0
        Dim intRecordTypeID As Integer = 0
        Dim intActionID As Integer = 0
        Dim intActionCount As Integer = 0
        Dim intAttachmentCount As Integer = 0
        Dim intAttachID As Integer = 0

        Dim strSubject As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strTo As String = String.Empty
        Dim strHDUserFullName As String = String.Empty
        Dim strOutputAttachFilename As String = String.Empty
        Dim strAttachFilename As String = String.Empty
        Dim msOutput As System.IO.MemoryStream = Nothing
        Dim strAttachPath As String = String.Empty
        Dim strEmailTo As String = String.Empty
        Dim strEmailCc As String = String.Empty
        Dim strEmailBcc As String = String.Empty
        Dim blnAttachmentAdded As Boolean = False
        Dim blnSendWatcherMail As Boolean = False

        ' These four detail objects are created once and reused for every row. Each row sets the
        ' ID property and then calls the matching Get...Details method before QueueID,
        ' HDUserFullName or the queue settings are read.
        Dim oCall As New AlreRen.belroLor.Library.CallDetails
        Dim oProblem As New AlreRen.belroLor.Library.ProblemDetails
        Dim oChangeRequest As New AlreRen.belroLor.Library.ChangeRequestDetails
        Dim oQueue As New AlreRen.belroLor.Library.QueueDetails
        Dim intSkillGroupID As Integer

        ' All four objects use the same connection string as the audit query below.
        oCall.ConnectionString = strConnect
        oProblem.ConnectionString = strConnect
        oChangeRequest.ConnectionString = strConnect
        oQueue.ConnectionString = strConnect

        oDS.Clear()

        Try
            ' Only rows with SendMail = 1 are loaded. Ordering by ActionCount and then ActionDate
            ' sends older audit entries first. ActionCount is also the key later passed for
            ' attachments, retry counting, failure logging, watcher logs and the flag update.
            strSQL = "SELECT ActionCount, TaskID, RecordID, RecordTypeID, " & _
                    "ActionID, ActionDate, PerformedOn, TimeWorked, UserID, " & _
                    "Description, Notes, Headers, Subject, ResUserID, SendMail, " & _
                    "MailFrom, MailTo, MailCc, MailBcc " & _
                    "FROM tbl_ActionAudit WHERE SendMail = 1 " & _
                    "ORDER BY ActionCount, ActionDate"

            Dim objDatabase As SqlDatabase
            ' The result is stored in the class-level objDataSet. Its first table is renamed
            ' "AuditLog", which is the name every later row lookup in this method uses.
            objDatabase = New SqlDatabase(strConnect)
            objDataSet.Clear()
            objDataSet = objDatabase.ExecuteDataSet(CommandType.Text, strSQL)
            objDataSet.Tables(0).TableName = "AuditLog"
            objDatabase = Nothing
        Catch ex As Exception
            ' If the query fails, the method returns before any mail object is built. No row's
            ' flag changes, so the same rows are read again on the next call.
            WriteToDebugLog(Now() & ">> Failed to load Task Audit Log: " & ex.Source & " - " & ex.Message)
            Exit Sub
        End Try

        ' The row count is taken once. The loop below walks rows 0 to count - 1 by index. With no
        ' pending rows the loop body never runs, and only the cleanup after it executes.
        Dim intTasksAuditCount As Integer = objDataSet.Tables("AuditLog").Rows.Count

        Quiksoft.EasyMail.SMTP.License.Key = "YOUR-EASYMAIL-SMTP-LICENSE-KEY"
        Quiksoft.EasyMail.SSL.License.Key = "YOUR-EASYMAIL-SSL-LICENSE-KEY"

        ' objMessage1 is the single SMTP message reused for every row. objExchangeService and
        ' objEWSMessage are set only on the EWS path and are reset at the top of each row.
        Dim objMessage1 As New Quiksoft.EasyMail.SMTP.EmailMessage
        Dim objExchangeService As ExchangeService = Nothing
        Dim objEWSMessage As EmailMessage = Nothing
        Dim objRecipient As New Quiksoft.EasyMail.SMTP.Recipient
        ' blnEmailSent is set back to True for every row. A row whose action ID matches none of
        ' the three send branches, or whose required fields are empty, still counts as sent. Such
        ' a row gets watcher processing and has UpdateSendMailFlag called.
        Dim blnEmailSent As Boolean = True

        For intCounter = 0 To intTasksAuditCount - 1
            intQueueID = 0
            strHDUserFullName = String.Empty
            blnAttachmentAdded = False
            blnEmailSent = True

            ' TaskID, ActionID and ActionCount are read without a DBNull check, so those columns
            ' must hold values. RecordID and RecordTypeID fall back to 0 when null.
            intTaskID = objDataSet.Tables("AuditLog").Rows(intCounter).Item("TaskID")

            If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("RecordID")) Then
                intRecordID = objDataSet.Tables("AuditLog").Rows(intCounter).Item("RecordID")
            Else
                intRecordID = 0
            End If

            If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("RecordTypeID")) Then
                intRecordTypeID = objDataSet.Tables("AuditLog").Rows(intCounter).Item("RecordTypeID")
            Else
                intRecordTypeID = 0
            End If

            ' The record type picks which detail object supplies the queue, skill group and
            ' HDUserFullName: 1 uses call details, 4 uses problem details and 8 uses change
            ' request details. Any other value, including the 0 used for a null, leaves the queue
            ' at 0 and the name empty.
            Select Case intRecordTypeID
                Case 1
                    oCall.CallID = intRecordID
                    oCall.GetCallDetails()
                    intQueueID = oCall.QueueID
                    intSkillGroupID = oCall.SkillGroupID
                    strHDUserFullName = oCall.HDUserFullName
                Case 4
                    oProblem.ProblemID = intRecordID
                    oProblem.GetProblemDetails()
                    intQueueID = oProblem.QueueID
                    intSkillGroupID = oProblem.SkillGroupID
                    strHDUserFullName = oProblem.HDUserFullName
                Case 8
                    oChangeRequest.ChangeRequestID = intRecordID
                    oChangeRequest.GetChangeRequestDetails()
                    intQueueID = oChangeRequest.QueueID
                    intSkillGroupID = oChangeRequest.SkillGroupID
                    strHDUserFullName = oChangeRequest.HDUserFullName
            End Select

            '-- Determine MailOut Protocol to be used (SMTP vs EWS)
            oQueue.QueueID = intQueueID
            ' Queue details must be loaded before the protocol is chosen. If the queue's
            ' SMTPStatus is set, its own SMTPProtocol wins. Otherwise the global MailOutProtocol
            ' is used, and a global value of 0 is treated as 1. A protocol of 1 uses the SMTP
            ' message; any other value takes the EWS branch.
            oQueue.GetQueueDetails()

            ' SMTP or EWS
            If oQueue.SMTPStatus Then
                intMailOutProtocol = oQueue.SMTPProtocol
            Else
                If oGlobalSettings.MailOutProtocol = 0 Then
                    intMailOutProtocol = 1
                Else
                    intMailOutProtocol = oGlobalSettings.MailOutProtocol
                End If
            End If

            intActionID = objDataSet.Tables("AuditLog").Rows(intCounter).Item("ActionID")
            intActionCount = objDataSet.Tables("AuditLog").Rows(intCounter).Item("ActionCount")

            ' Attachments are looked up by the row's ActionCount with the literal 2. The same 2 is
            ' passed to every helper in this method that takes a record kind. The row count of the
            ' "Attachments" table decides whether a temporary folder is needed.
            oDS = GetAttachmentDetails(intActionCount, 2)
            intAttachmentCount = oDS.Tables("Attachments").Rows.Count

            If intMailOutProtocol = 1 Then
                ' The SMTP message object is shared by all rows, so recipients, body parts and
                ' attachments from the previous row must be cleared first.
                ' An EWS message left by an earlier row would otherwise take this row's mail.
                objEWSMessage = Nothing
                objMessage1.Reset()
                objMessage1.Recipients.Clear()
                objMessage1.BodyParts.Clear()
                objMessage1.Attachments.Clear()
            Else
                '-- MailOutProtocol = 2
                objExchangeService = Nothing
                objEWSMessage = Nothing
                ' If every attempt below fails the row is sent on the SMTP message, so it is
                ' emptied here as well.
                objMessage1.Reset()
                objMessage1.Recipients.Clear()
                objMessage1.BodyParts.Clear()
                objMessage1.Attachments.Clear()
                ' EWS set-up is tried up to intNumSMTPRetries + 1 times, always against the first
                ' entry of strSMTPServers, and the attempt number is passed in. A 3-second pause
                ' follows every failed attempt. With intNumSMTPRetries = 2, attempts 0, 1 and 2
                ' run, and three failures cost about 9 seconds before the row continues.
                Dim intCount1 As Integer = 0

                While intCount1 <= intNumSMTPRetries
                    If InitEWSEmailMsg(objExchangeService, objEWSMessage, strSMTPServers(0), strSMTPAccount, strSMTPPassword, intCount1, oQueue) Then
                        Exit While
                    End If
                    Threading.Thread.Sleep(3000)
                    intCount1 += 1
                End While
            End If

            '-- check if attachment exists
            strAttachPath = ""
            ' Each row's attachments are written to a new GUID-named subfolder of strTempFolder,
            ' so rows never share a folder. If the folder cannot be created, all of the row's
            ' attachments are skipped, but the mail itself still goes out.
            If intAttachmentCount <> 0 Then
                blnAttachmentAdded = True

                strAttachPath = strTempFolder & GUIDGen()
                '-- create temporary attachment folder for action
                Try
                    System.IO.Directory.CreateDirectory(strAttachPath)
                Catch ex As Exception
                    blnAttachmentAdded = False
                    WriteToDebugLog(Now() & ">> Igonoring all Task attachments: " & ex.Message.ToString)
                End Try

                If blnAttachmentAdded Then
                    '-- process attachments
                    For intAttachCounter = 0 To intAttachmentCount - 1
                        ' Attachment rows with a null SeqNum are skipped. GetAttachmentFromDB
                        ' leaves results in msOutput, strAttachFilename and
                        ' strOutputAttachFilename. When both names come back non-empty, the file
                        ' is attached by name from the folder. Otherwise the stream in msOutput is
                        ' attached under strAttachFilename. Each attachment goes to the EWS
                        ' message when there is one, else to the SMTP message.
                        If Not IsDBNull(oDS.Tables("Attachments").Rows(intAttachCounter).Item("SeqNum")) Then
                            intAttachID = oDS.Tables("Attachments").Rows(intAttachCounter).Item("SeqNum")
                            GetAttachmentFromDB(strAttachPath, intActionCount, 2, intAttachID, msOutput, strAttachFilename, strOutputAttachFilename)
                            If strAttachFilename <> "" And strOutputAttachFilename <> "" Then
                                If Not IsNothing(objEWSMessage) Then
                                    objEWSMessage.Attachments.AddFileAttachment(strOutputAttachFilename, strAttachFilename)
                                Else
                                    objMessage1.Attachments.Add(strAttachFilename, strOutputAttachFilename)
                                End If
                            Else
                                If Not IsNothing(objEWSMessage) Then
                                    objEWSMessage.Attachments.AddFileAttachment(strAttachFilename, msOutput)
                                Else
                                    objMessage1.Attachments.Add(msOutput, strAttachFilename)
                                End If
                            End If
                        End If
                    Next intAttachCounter
                End If
            End If

            ' These five action IDs take the standard path, which mails the row's Subject and
            ' Notes from the queue's primary address. Subject, Notes and PrimaryAddress must all
            ' be non-empty. If any is empty, nothing is sent and the row keeps blnEmailSent =
            ' True.
            If intActionID = 86 Or intActionID = 74 Or intActionID = 75 Or intActionID = 266 Or intActionID = 269 Then

                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")) Then
                    strSubject = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")
                Else
                    strSubject = ""
                End If

                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")) Then
                    strNotes = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")
                Else
                    strNotes = ""
                End If

                If strSubject <> "" And strNotes <> "" And oQueue.PrimaryAddress <> "" Then

                    ' The sender address is always the queue's primary address. Its display name
                    ' is whatever GetEmailFromName returns for the record's HDUserFullName and the
                    ' queue's PrimaryDisplayName.
                    If Not IsNothing(objEWSMessage) Then
                        '-- From Address
                        objEWSMessage.From = New Microsoft.Exchange.WebServices.Data.EmailAddress( _
                            GetEmailFromName(strHDUserFullName, oQueue.PrimaryDisplayName), _
                            oQueue.PrimaryAddress)
                    Else
                        '-- From Address
                        objMessage1.From.Email = oQueue.PrimaryAddress
                        objMessage1.From.Name = GetEmailFromName(strHDUserFullName, oQueue.PrimaryDisplayName)
                    End If

                    '-- Add BCC recipients
                    oMailOutUtils.AddRecipients(objMessage1, objEWSMessage, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)

                    '-- email body
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")) Then
                        strEmailCc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")
                    Else
                        strEmailCc = ""
                    End If
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")) Then
                        strEmailBcc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")
                    Else
                        strEmailBcc = ""
                    End If
                    ' A null or empty MailTo sends the mail to strErrorEmail and prefixes the
                    ' subject. For example, the subject "Update" becomes "No To: Address Specified
                    ' - Update". The same redirect is used on all three send branches.
                    If IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo")) OrElse objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo") = "" Then
                        '-- No TO: address specified
                        strEmailTo = strErrorEmail
                        strSubject = "No To: Address Specified - " & strSubject
                    Else
                        strEmailTo = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo")
                    End If

                    ' This second AddRecipients call adds the row's To, Cc and Bcc to the message
                    ' that already carries strLoggingBCCAddress. Test mode and the test address
                    ' are passed along on both calls.
                    oMailOutUtils.AddRecipients(objMessage1, objEWSMessage, strEmailTo, strEmailCc, strEmailBcc, blnTestMode, strTestEmail)

                    ' When body checking is on and Notes do not pass HTMLCheck, each carriage
                    ' return becomes "<br />". For example, "Line1" & vbCr & "Line2" becomes
                    ' "Line1<br />Line2", which keeps the line break in the HTML body. Branding,
                    ' image-tag and base-URL replacement then run in that order. ReplaceImageTag
                    ' receives both message objects.
                    If blnCheckBodyForHTML AndAlso Not oUtils1.HTMLCheck(strNotes) Then
                        strNotes = Replace(strNotes, vbCr, "<br />")
                    End If

                    strNotes = Branding(strNotes, blnBranding)
                    strNotes = ReplaceImageTag(strNotes, objMessage1, objEWSMessage)
                    strNotes = ReplaceBaseURL(strNotes)

                    If Not IsNothing(objEWSMessage) Then
                        '-- Set Subject and Message Text
                        objEWSMessage.Subject = strSubject
                        objEWSMessage.Body = strNotes
                        ' Assigning a string to Body creates a new EWS MessageBody, so BodyType
                        ' has to be set after that assignment or it would be replaced.
                        objEWSMessage.Body.BodyType = BodyType.HTML

                        blnEmailSent = SendEmailObjectEWS(objEWSMessage)
                    Else
                        '-- Set Subject and Message Text
                        objMessage1.Subject = strSubject
                        ' No BodyParts.Clear is needed here because the shared SMTP message was
                        ' cleared at the top of the row. This HTML part is therefore the only body
                        ' part.
                        objMessage1.BodyParts.Add(strNotes, Quiksoft.EasyMail.SMTP.BodyPartFormat.HTML)

                        '-######### CALL EMAIL SEND OBJECT - SMTP ##########
                        blnEmailSent = oMailOutUtils.SendEmailObject(objMessage1, strSMTPServers, intSMTPTimeout, _
                                                                   intSMTPPort, intSMTPAuthenticationMode, _
                                                                   strSMTPAccount, strSMTPPassword, _
                                                                   intSMTPSSLTLS, blnSMTPStartTLS, _
                                                                   blnSMTPLog, strSMTPLogFileName, _
                                                                   strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, _
                                                                   intNumSMTPRetries, True, oQueue)
                    End If

                    ' On failure, the value returned by UpdateSMTPRetries for this row is compared
                    ' with intNumSMTPRetries. While it is not greater, blnEmailSent stays False,
                    ' so the flag is left alone and a later run retries the row. Once it exceeds
                    ' the limit, the failure is logged and LogMailDeliveryFailure's result becomes
                    ' blnEmailSent. With intNumSMTPRetries = 3, for example, counts 1 to 3 retry
                    ' and count 4 is logged.
                    If blnEmailSent = False Then
                        '-- Email Failed - update SendMail Flag to 0
                        If UpdateSMTPRetries(intTaskID, 2, intActionCount) > intNumSMTPRetries Then
                            blnEmailSent = LogMailDeliveryFailure(CStr(intActionCount), intTaskID, 2, intRecordID, strEmailTo, strEmailCc, strEmailBcc, strSubject, strNotes, oMailOutUtils.SendMailErrorMessage)
                        Else
                            blnEmailSent = False
                        End If
                    End If
                End If
            End If

            '-- Special Feature
            If intActionID = 87 Then

                ' Action 87 sends the row through the fax settings. Unlike the standard path,
                ' Notes may be empty. Only one sender source is needed: strFaxSMTPFrom when it is
                ' set, otherwise the queue's primary address together with the GetEmailFromName
                ' display name.
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")) Then
                    strSubject = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")
                Else
                    strSubject = ""
                End If

                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")) Then
                    strNotes = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")
                Else
                    strNotes = ""
                End If

                ' Subject must be non-empty, and at least one of PrimaryAddress and strFaxSMTPFrom
                ' must be non-empty. Otherwise nothing is sent and blnEmailSent stays True.
                If strSubject <> "" And (oQueue.PrimaryAddress <> "" Or strFaxSMTPFrom <> "") Then

                    If Not IsNothing(objEWSMessage) Then
                        If strFaxSMTPFrom <> "" Then
                            objEWSMessage.From = New Microsoft.Exchange.WebServices.Data.EmailAddress(strFaxSMTPFrom)
                        Else
                            '-- From Address
                            objEWSMessage.From = New Microsoft.Exchange.WebServices.Data.EmailAddress( _
                                GetEmailFromName(strHDUserFullName, oQueue.PrimaryDisplayName), _
                                oQueue.PrimaryAddress)
                        End If
                    Else
                        If strFaxSMTPFrom <> "" Then
                            objMessage1.From.Email = strFaxSMTPFrom
                        Else
                            '-- From Address
                            objMessage1.From.Email = oQueue.PrimaryAddress
                            objMessage1.From.Name = GetEmailFromName(strHDUserFullName, oQueue.PrimaryDisplayName)
                        End If
                    End If

                    '-- email body
                    If IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo")) OrElse objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo") = "" Then
                        ' A missing MailTo goes to strErrorEmail unchanged, without the fax prefix
                        ' or suffix. A present MailTo has all its spaces removed and is wrapped in
                        ' strFaxAddressPrefix and strFaxAddressSuffix. For example, "01 23 45"
                        ' with prefix P and suffix S becomes P & "012345" & S.
                        strEmailTo = strErrorEmail
                        strSubject = "No To: Address Specified - " & strSubject
                    Else
                        '-- Use this email address as defined
                        strEmailTo = strFaxAddressPrefix & Replace(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo"), " ", "") & strFaxAddressSuffix
                    End If

                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")) Then
                        strEmailCc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")
                    Else
                        strEmailCc = ""
                    End If
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")) Then
                        strEmailBcc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")
                    Else
                        strEmailBcc = ""
                    End If

                    ' This is the only AddRecipients call on the fax path, so strLoggingBCCAddress
                    ' is not added here.
                    oMailOutUtils.AddRecipients(objMessage1, objEWSMessage, strEmailTo, strEmailCc, strEmailBcc, blnTestMode, strTestEmail)

                    '-- FORMAT FAX
                    Select Case intFaxCodeBase
                        ' With intFaxCodeBase = 1, Notes are wrapped in a minimal html/head/title
                        ' envelope before any further formatting. Any other value leaves Notes as
                        ' stored.
                        Case 1
                            Dim strHTMLHeader As String
                            Dim strHTMLFooter As String
                            strHTMLHeader = "<html><head><title></title></head>"
                            strHTMLFooter = "</html>"
                            strNotes = strHTMLHeader & strNotes & strHTMLFooter
                    End Select
                    '-- END FORMAT FAX

                    '-- Fax Send As Attachment
                    Dim strFaxAttachPath As String = ""
                    ' In attachment mode, the existing attachments are copied onto a temporary
                    ' message and the list is cleared. The body written by FaxToFile is added as
                    ' "Fax.htm", and then the originals are added back, so Fax.htm comes before
                    ' the row's own attachments. Notes are emptied afterwards, so the message body
                    ' is blank. A failure to create the folder is only logged, and FaxToFile is
                    ' still called with that path.
                    If blnFaxSendAsAttachment Then
                        WriteToDebugLog(Now() & ">> Sending Task Fax As Attachment")

                        '-- create temporary attachment folder for fax
                        strFaxAttachPath = strTempFolder & GUIDGen()
                        Try
                            System.IO.Directory.CreateDirectory(strFaxAttachPath)
                        Catch ex As Exception
                            WriteToDebugLog(Now() & ">> Failed to create temporary folder for Task Fax: " & ex.Source & " - " & ex.Message)
                        End Try

                        If Not IsNothing(objEWSMessage) Then
                            Dim objAttachMessage As New EmailMessage(objExchangeService)

                            '-- save original attachments (if any)
                            Dim intCountAttach As Integer = 0
                            For intCountAttach = 0 To objEWSMessage.Attachments.Count - 1
                                objAttachMessage.Attachments.AddFileAttachment(objEWSMessage.Attachments.Item(intCountAttach).ContentLocation)
                            Next
                            objEWSMessage.Attachments.Clear()

                            '-- save fax message body to external file for attachment
                            FaxToFile(strNotes, strFaxAttachPath, intActionCount, 0, strAttachFilename)
                            ' FaxToFile overwrites strAttachFilename. If it comes back empty, no
                            ' Fax.htm is attached, yet Notes are still cleared below.
                            If strAttachFilename <> "" Then objEWSMessage.Attachments.AddFileAttachment("Fax.htm", strAttachFilename)

                            '-- add copy of original attachments
                            For intCountAttach = 0 To objAttachMessage.Attachments.Count - 1
                                objEWSMessage.Attachments.AddFileAttachment(objAttachMessage.Attachments.Item(intCountAttach).ContentLocation)
                            Next
                            strNotes = ""
                            objAttachMessage = Nothing
                        Else
                            Dim objAttachMessage As New Quiksoft.EasyMail.SMTP.EmailMessage

                            '-- save original attachments (if any)
                            Dim intCountAttach As Integer = 0
                            For intCountAttach = 0 To objMessage1.Attachments.Count - 1
                                objAttachMessage.Attachments.Add(objMessage1.Attachments(intCountAttach))
                            Next
                            objMessage1.Attachments.Clear()

                            '-- save fax message body to external file for attachment
                            FaxToFile(strNotes, strFaxAttachPath, intActionCount, 0, strAttachFilename)
                            If strAttachFilename <> "" Then objMessage1.Attachments.Add(strAttachFilename, "Fax.htm")

                            '-- add copy of original attachments
                            For intCountAttach = 0 To objAttachMessage.Attachments.Count - 1
                                objMessage1.Attachments.Add(objAttachMessage.Attachments(intCountAttach))
                            Next
                            strNotes = ""
                            objAttachMessage = Nothing
                        End If
                    End If

                    If Not IsNothing(objEWSMessage) Then
                        '-- Set Subject and Message Text EWS
                        objEWSMessage.Subject = strSubject
                        objEWSMessage.Body = strNotes

                        ' intFaxFormat 0 marks the EWS body as HTML and 1 marks it as plain text.
                        ' As on the standard path, the body type is set after the body text is
                        ' assigned.
                        Select Case intFaxFormat
                            Case 0
                                objEWSMessage.Body.BodyType = BodyType.HTML
                            Case 1
                                objEWSMessage.Body.BodyType = BodyType.Text
                        End Select

                        blnEmailSent = SendEmailObjectEWS(objEWSMessage)
                    Else            ' -- MailOutProtocol = 1
                        '-- Set Subject and Message Text
                        objMessage1.Subject = strSubject
                        ' intFaxFormat chooses the format of the single SMTP body part. The part
                        ' is added to a message whose body parts were cleared at the top of the
                        ' row.
                        Select Case intFaxFormat
                            Case 0
                                objMessage1.BodyParts.Add(strNotes, Quiksoft.EasyMail.SMTP.BodyPartFormat.HTML)
                            Case 1
                                objMessage1.BodyParts.Add(strNotes, Quiksoft.EasyMail.SMTP.BodyPartFormat.Text)
                        End Select

                        ' The encoding is applied to body part 0, the part added just above. The
                        ' fax send then goes through SendFaxObject with the separate fax server,
                        ' port, credentials and TLS settings rather than strSMTPServers.
                        Select Case intFaxEncoding
                            Case 0
                                objMessage1.BodyParts.Item(0).Encoding = Quiksoft.EasyMail.SMTP.BodyPartEncoding.SevenBit
                            Case 1
                                objMessage1.BodyParts.Item(0).Encoding = Quiksoft.EasyMail.SMTP.BodyPartEncoding.QuotedPrintable
                            Case 2
                                objMessage1.BodyParts.Item(0).Encoding = Quiksoft.EasyMail.SMTP.BodyPartEncoding.Base64
                        End Select

                        '######### CALL EMAIL SEND OBJECT ##########
                        blnEmailSent = oMailOutUtils.SendFaxObject(objMessage1, strFaxSMTPServer, intFaxSMTPTimeout, _
                                                                    intFaxSMTPPort, intFaxSMTPAuthentication, _
                                                                    strFaxSMTPAccount, strFaxSMTPPassword, _
                                                                    intFAXSMTPSSLTLS, blnFAXSMTPStartTLS, _
                                                                    blnSMTPLog, strSMTPLogFileName, _
                                                                    intNumSMTPRetries, True)
                    End If


                    ' Fax failures go straight to LogMailDeliveryFailure with no retry counting.
                    ' One failed send is therefore logged and, if logging succeeds, the row is
                    ' finalised.
                    If blnEmailSent = False Then
                        '-- Email Failed - update SendMail Flag to 0
                        blnEmailSent = LogMailDeliveryFailure(CStr(intActionCount), intTaskID, 2, intRecordID, strEmailTo, strEmailCc, strEmailBcc, strSubject, strNotes, oMailOutUtils.SendMailErrorMessage)
                    End If
                    ' The temporary fax folder is removed whether or not the send worked. A
                    ' failure to remove it is only written to the debug log.
                    If strFaxAttachPath <> "" Then
                        Try
                            System.IO.Directory.Delete(strFaxAttachPath, True)
                        Catch ex As Exception
                            WriteToDebugLog(Now() & ">> Failed to remove temporary folder for Task Fax: " & ex.Source & " - " & ex.Message)
                        End Try
                    End If
                End If
            End If

            '-- Special Feature
            If intActionID < 0 Then
                ' Negative action IDs take their sender from the row's MailFrom. All four of From,
                ' To, Subject and Notes must be non-empty. A missing MailTo is replaced by
                ' strErrorEmail before that test, so the To condition holds whenever strErrorEmail
                ' is non-empty.
                Dim strEmailFrom As String = ""
                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailFrom")) Then
                    strEmailFrom = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailFrom")
                Else
                    strEmailFrom = ""
                End If

                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")) Then
                    strSubject = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Subject")
                Else
                    strSubject = ""
                End If

                If IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo")) OrElse objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo") = "" Then
                    '-- No TO: address specified
                    strEmailTo = strErrorEmail
                    strSubject = "No To: Address Specified - " & strSubject
                Else
                    strEmailTo = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailTo")
                End If

                If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")) Then
                    strNotes = objDataSet.Tables("AuditLog").Rows(intCounter).Item("Notes")
                Else
                    strNotes = ""
                End If

                If strEmailFrom <> "" And strEmailTo <> "" And strSubject <> "" And strNotes <> "" Then

                    ' DecodeEmailAddress with True yields the display name and with False yields
                    ' the address. This follows from EWS taking (name, address) and from the SMTP
                    ' From.Name and From.Email assignments below.
                    If Not IsNothing(objEWSMessage) Then
                        '-- From Address
                        objEWSMessage.From = New Microsoft.Exchange.WebServices.Data.EmailAddress( _
                                    oMailOutUtils.DecodeEmailAddress(strEmailFrom, True), _
                                    oMailOutUtils.DecodeEmailAddress(strEmailFrom, False))
                    Else
                        '-- From Address
                        objMessage1.From.Email = oMailOutUtils.DecodeEmailAddress(strEmailFrom, False)
                        objMessage1.From.Name = oMailOutUtils.DecodeEmailAddress(strEmailFrom, True)
                    End If

                    WriteToDebugLog(Now() & ">> Special Feature - About To Send Email (Task Audit Log: " & intActionCount.ToString() & ") To: " & strEmailTo)

                    ' As on the standard path, the logging BCC is added first and the row's own
                    ' recipients after it. Notes then get the same HTML, branding, image and
                    ' base-URL processing before sending.
                    oMailOutUtils.AddRecipients(objMessage1, objEWSMessage, "", "", strLoggingBCCAddress, blnTestMode, strTestEmail)

                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")) Then
                        strEmailCc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailCc")
                    Else
                        strEmailCc = ""
                    End If
                    If Not IsDBNull(objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")) Then
                        strEmailBcc = objDataSet.Tables("AuditLog").Rows(intCounter).Item("MailBcc")
                    Else
                        strEmailBcc = ""
                    End If

                    oMailOutUtils.AddRecipients(objMessage1, objEWSMessage, strEmailTo, strEmailCc, strEmailBcc, blnTestMode, strTestEmail)

                    If blnCheckBodyForHTML AndAlso Not oUtils1.HTMLCheck(strNotes) Then
                        strNotes = Replace(strNotes, vbCr, "<br />")
                    End If

                    strNotes = Branding(strNotes, blnBranding)
                    strNotes = ReplaceImageTag(strNotes, objMessage1, objEWSMessage)
                    strNotes = ReplaceBaseURL(strNotes)

                    If Not IsNothing(objEWSMessage) Then
                        '-- Set Subject and Message Text EWS
                        objEWSMessage.Subject = strSubject
                        objEWSMessage.Body = strNotes
                        objEWSMessage.Body.BodyType = BodyType.HTML

                        blnEmailSent = SendEmailObjectEWS(objEWSMessage)
                    Else
                        '-- Set Subject and Message Text SMTP
                        objMessage1.Subject = strSubject
                        objMessage1.BodyParts.Add(strNotes, Quiksoft.EasyMail.SMTP.BodyPartFormat.HTML)

                        '-######### CALL EMAIL SEND OBJECT - SMTP ##########
                        blnEmailSent = oMailOutUtils.SendEmailObject(objMessage1, strSMTPServers, intSMTPTimeout, _
                                                                   intSMTPPort, intSMTPAuthenticationMode, _
                                                                   strSMTPAccount, strSMTPPassword, _
                                                                   intSMTPSSLTLS, blnSMTPStartTLS, _
                                                                   blnSMTPLog, strSMTPLogFileName, _
                                                                   strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, _
                                                                   intNumSMTPRetries, True, oQueue)
                    End If

                    ' This uses the same retry rule as the standard path: the row is retried on
                    ' later runs until UpdateSMTPRetries returns more than intNumSMTPRetries, and
                    ' is then logged as a delivery failure.
                    If blnEmailSent = False Then
                        '-- Email Failed - update SendMail Flag to 0
                        If UpdateSMTPRetries(intTaskID, 2, intActionCount) > intNumSMTPRetries Then
                            blnEmailSent = LogMailDeliveryFailure(CStr(intActionCount), intTaskID, 2, intRecordID, strEmailTo, strEmailCc, strEmailBcc, strSubject, strNotes, oMailOutUtils.SendMailErrorMessage)
                        Else
                            blnEmailSent = False
                        End If
                    End If
                Else
                    ' Only a debug line records the unmet requirements. blnEmailSent is still
                    ' True, so the row continues to watcher processing and the flag update.
                    WriteToDebugLog(Now() & ">> Special Feature - About To Send Email Failed (Task Audit Log: " & intActionCount.ToString() & ") - Minimum Email Requirements Were Not Met")
                End If
            End If

            '-- If the Email is sent successfully create Watcher
            '-- Notification Log entry - 1 entry for each watcher
            '-- We do not create a notification log entry for the user actioning the action

            If blnEmailSent Then
                ' Watcher processing runs only for rows counted as sent. GetTaskDetails must run
                ' before ParseTaskMailText below. Load_WatcherActions fills colWatcherActions for
                ' this row's queue, keyed by action ID as text. For example, action 86 is looked
                ' up under "86", and its Watchers flag decides whether watchers are notified.
                Dim oMailUtil As New AlreRen.belroLor.Library.MailUtil
                oMailUtil.ConnectionString = strConnect
                oMailUtil.GetTaskDetails(intTaskID)

                Call Load_WatcherActions(intQueueID)

                Dim objWatcherAction As New WatcherActions()
                blnSendWatcherMail = False

                If colWatcherActions.Contains(intActionID.ToString()) Then
                    blnSendWatcherMail = DirectCast(colWatcherActions(intActionID.ToString()), WatcherActions).Watchers
                End If

                If blnSendWatcherMail Then
                    ' The watcher list for the task is reloaded for each row. Subject and body
                    ' come from the queue's WNSubject and WNMessage templates, not from the audit
                    ' row.
                    objWDataSet.Clear()
                    objWDataSet = GetRecordWatchers(intTaskID, 2)
                    strSubject = oQueue.WNSubject
                    strNotes = oQueue.WNMessage

                    '-- check if a logo is attached
                    strNotes = ReplaceImageTag(strNotes, objMessage1, Nothing)

                    '-- Replace Audit Tags
                    strSubject = ReplaceAuditTags(strSubject, intCounter, 2)
                    ' ReplaceAuditTags receives intCounter, the current row's index in AuditLog,
                    ' and is given the templates before ParseTaskMailText applies the task details
                    ' for intRegionID.
                    strNotes = ReplaceAuditTags(strNotes, intCounter, 2)

                    '-- Parse Task Mail Text
                    strSubject = oMailUtil.ParseTaskMailText(strSubject, intRegionID, True)
                    strNotes = oMailUtil.ParseTaskMailText(strNotes, intRegionID, True)

                    '-- Loop Watchers
                    For intWatcher = 0 To objWDataSet.Tables("Watchers").Rows.Count - 1
                        ' Email is read without a DBNull check. Each watcher with a non-empty
                        ' address, when subject, body and the queue's primary address are also
                        ' non-empty, gets one CreateWatcherNotificationLog entry with the logging
                        ' BCC. strNotes is modified in place, so from the second watcher on, the
                        ' HTML and base-URL steps act on text already converted.
                        strTo = objWDataSet.Tables("Watchers").Rows(intWatcher).Item("Email")

                        If oQueue.PrimaryAddress <> "" And strTo <> "" And strSubject <> "" And strNotes <> "" Then
                            If blnCheckBodyForHTML AndAlso Not oUtils1.HTMLCheck(strNotes) Then
                                strNotes = Replace(strNotes, vbCr, "<br />")
                            End If

                            strNotes = ReplaceBaseURL(strNotes)

                            '-######### CREATE WATCHER NOTIFICATION EMAIL ##########
                            WriteToDebugLog(Now() & ">> Task Watcher Notification Log about to be created for: " & strTo)
                            Call CreateWatcherNotificationLog(intSiteID, intTaskID, 2, _
                                intActionID, intActionCount, oQueue.PrimaryAddress, strTo, _
                                "", strLoggingBCCAddress, strSubject, strNotes, True)
                        End If
                    Next intWatcher
                End If

                oMailUtil = Nothing
            End If

            '-- delete attachment directory containing each detailed attachment from db
            If intAttachmentCount <> 0 Then
                Try
                    System.IO.Directory.Delete(strAttachPath, True)
                Catch ex As Exception
                    blnAttachmentAdded = False
                End Try
            End If

            '-- update send mail flag
            If blnEmailSent Then
                ' Only rows counted as sent reach UpdateSendMailFlag. A failed row still under the
                ' retry limit keeps SendMail = 1 and is picked up by the next call.
                UpdateSendMailFlag(intActionCount, 2)
            End If
        Next

        ' After the loop, the shared datasets are cleared and the detail and message objects
        ' released. objWDataSet is cleared even when no row loaded watchers.
        objDataSet.Clear()
        objWDataSet.Clear()
        oCall = Nothing
        oProblem = Nothing
        oChangeRequest = Nothing
        oQueue = Nothing
        objMessage1 = Nothing

    End Sub

#End Region

End Class
