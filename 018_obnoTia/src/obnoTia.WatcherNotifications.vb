' Sends queued watcher notification emails from tbl_WatcherNotificationsLog and keeps the status
' columns of calls, problems and change requests up to date. CheckWatcherNotificationAudit loads
' every row still flagged SendMail = 1. For each row it resolves the record's queue, then sends
' either through the EasyMail SMTP object or through an Exchange Web Services message built by
' InitEWSEmailMsg. A failed send bumps a counter through UpdateSMTPRetries and leaves the row
' pending until that counter passes intNumSMTPRetries. CreateWatcherNotificationLog writes the
' rows that this loop later consumes.
Option Explicit On
Imports System.Threading
Imports System.Net
Imports System.Data.Common
Imports AlreRen.belroLor.Library
Imports Quiksoft.EasyMail.SMTP
Imports Quiksoft.EasyMail.SSL
Imports System.Net.Mail
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class obnoTia

#Region " Variables "




#End Region

#Region " Public Functions and Subs "

    ''' <summary>
    ''' Returns True only when the UPDATE changed at least one row. A database exception is logged
    ''' and swallowed, so it also yields False. Record type ids 1, 4 and 8 map to calls, problems
    ''' and change requests; any other id builds no statement and the function returns False.
    ''' </summary>
    Public Function Update_RecordStatus(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intSiteID As Integer, ByVal intCallStatusID As Integer) As Boolean

        WriteToDebugLog(Now() & ">> Update the Record Status")

        Dim blnSuccess As Boolean = False
        Dim intSysReplication As Integer = 0
        Dim strSQL As String = String.Empty
        Dim intRecordsAffected As Integer = 0

        ' SysReplication holds one bit per site, 2 raised to the site id; site 3 gives 8. CInt
        ' runs before the Try, so a site id of 31 or more overflows Integer and the exception
        ' reaches the caller.
        intSysReplication = CInt(2 ^ intSiteID)

        Select Case intRecordTypeID
            Case 1
                strSQL = "UPDATE tbl_Calls SET CallStatusID = " & intCallStatusID.ToString
                strSQL &= ", SysReplication = " & intSysReplication.ToString
                ' The timestamp is formatted by DBTools.DBDateWriteFormat and embedded in quotes,
                ' unlike the invariant "yyyyMMdd HH:mm:ss" text used by the insert methods further
                ' down.
                strSQL &= ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now()) & "'"
                strSQL &= " WHERE CallID = " & intRecordID.ToString
            Case 4
                strSQL = "UPDATE tbl_Problems SET ProblemStatusID = " & intCallStatusID.ToString
                strSQL &= ", SysReplication = " & intSysReplication.ToString
                strSQL &= ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now()) & "'"
                strSQL &= " WHERE ProblemID = " & intRecordID.ToString
            Case 8
                strSQL = "UPDATE tbl_ChangeRequests SET ChangeRequestStatusID = " & intCallStatusID.ToString
                strSQL &= ", SysReplication = " & intSysReplication.ToString
                strSQL &= ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now()) & "'"
                strSQL &= " WHERE ChangeRequestID = " & intRecordID.ToString
        End Select

        Try
            Dim db As Database = New SqlDatabase(strConnect)
            intRecordsAffected = db.ExecuteNonQuery(CommandType.Text, strSQL)
        Catch ex As Exception
            WriteToDebugLog(Now() & ">> Update_RecordStatus Failed: " & ex.Source & " - " & ex.Message)
        End Try

        ' intRecordsAffected stays 0 when the statement throws, so failure and "no matching row"
        ' are reported the same way.
        If intRecordsAffected > 0 Then
            blnSuccess = True
        End If

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Looks up the display title of a status id in the status table for the record type (1 call, 4
    ''' problem, 8 change request). It returns an empty string when no row matches.
    ''' </summary>
    Public Function Get_RecordStatus(ByVal intRecordStatusID As Integer, ByVal intRecordTypeID As Integer) As String

        WriteToDebugLog(Now() & ">> Determining the Record Status Title")

        Dim strSQL As String = String.Empty
        Dim strTitle As String = String.Empty

        Select Case intRecordTypeID
            Case 1
                strSQL = "SELECT CallStatusTitle AS RecordStatusTitle FROM tbl_CallStatus WHERE CallStatusID = " & intRecordStatusID.ToString
            Case 4
                strSQL = "SELECT ProblemStatusTitle AS RecordStatusTitle FROM tbl_ProblemStatus WHERE ProblemStatusID = " & intRecordStatusID.ToString
            Case 8
                strSQL = "SELECT ChangeRequestStatusTitle AS RecordStatusTitle FROM tbl_ChangeRequestStatus WHERE ChangeRequestStatusID = " & intRecordStatusID.ToString
        End Select

        Dim oDBConn As Database = New SqlDatabase(strConnect)
        ' There is no Try here, so a connection or query error propagates to the caller and the
        ' reader is left unclosed.
        Dim dr As SqlClient.SqlDataReader = CType(oDBConn.ExecuteReader(CommandType.Text, strSQL), SqlClient.SqlDataReader)

        If (dr.Read()) Then
            ' Concatenating with "" turns a DBNull title into an empty string instead of raising a
            ' cast error.
            strTitle = "" & dr("RecordStatusTitle")
        End If

        dr.Close()
        dr = Nothing

        Return strTitle

    End Function

    ''' <summary>
    ''' Processes every pending watcher notification once per call. A row's SendMail flag is cleared
    ''' when the mail was sent, when it was skipped for missing subject, body or sender, or when its
    ''' retry count has passed intNumSMTPRetries. Otherwise the row stays pending and is picked up
    ''' again by the next call.
    ''' </summary>
    Public Sub CheckWatcherNotificationAudit()

        Dim oDataSet As New DataSet

        Dim intRowCount As Integer = 0
        Dim intNotifyLoop As Integer = 0
        Dim intNotificationID As Integer = 0
        Dim intRecordID As Integer = 0
        Dim intRecordTypeID As Integer = 0
        Dim strSubject As String = String.Empty
        Dim strBody As String = String.Empty
        Dim strMailFrom As String = String.Empty
        Dim strMailTo As String = String.Empty
        Dim strMailCc As String = String.Empty
        Dim strMailBcc As String = String.Empty

        Dim oQueueDetails As QueueDetails
        Dim oCallDetails As CallDetails
        Dim oTaskDetails As TaskDetails
        Dim oProblemDetails As ProblemDetails
        Dim oChangeRequestDetails As ChangeRequestDetails

        Try

            ' strSQL is not declared in this method, so this assignment writes a variable outside
            ' it. Rows are taken in NotificationID order, so older notifications go out first.
            strSQL = "SELECT NotificationID, RecordID, RecordTypeID, ActionID, ActionCount, ActionDate, Subject, Body, MailFrom, MailTo, MailCc, MailBcc, SendMail FROM tbl_WatcherNotificationsLog WHERE SendMail = 1 ORDER BY NotificationID, ActionDate"

            Dim db As Database = New SqlDatabase(strConnect)
            oDataSet.Clear()
            oDataSet = db.ExecuteDataSet(CommandType.Text, strSQL)
            oDataSet.Tables(0).TableName = "AuditLog"

        Catch ex As Exception
            WriteToDebugLog(Now() & ">> Failed to load Watcher Notifications Audit Log: " & ex.Source & " - " & ex.Message)
            ' If the log cannot be loaded, nothing is sent and no flags change.
            Exit Sub
        End Try

        intRowCount = oDataSet.Tables(0).Rows.Count

        'Email
        Quiksoft.EasyMail.SMTP.License.Key = "YOUR-SMTP-LICENSE-KEY"
        Quiksoft.EasyMail.SSL.License.Key = "YOUR-SSL-LICENSE-KEY"

        ' One SMTP message object serves every row, so the per-row reset further down is what
        ' keeps recipients, body parts and attachments from leaking between notifications.
        Dim oEmail As New Quiksoft.EasyMail.SMTP.EmailMessage
        Dim oExchangeService As ExchangeService = Nothing
        Dim oEWSEmailMsg As Microsoft.Exchange.WebServices.Data.EmailMessage = Nothing
        Dim oRecipient As New Quiksoft.EasyMail.SMTP.Recipient
        Dim blnStatus As Boolean = True

        For intNotifyLoop = 0 To intRowCount - 1

            ' A row that skips the send block keeps this True and is therefore marked as done
            ' further down.
            blnStatus = True

            intNotificationID = CInt(oDataSet.Tables(0).Rows(intNotifyLoop).Item("NotificationID"))

            ' A NULL RecordID or RecordTypeID becomes 0. A type of 0 falls to Case Else and is
            ' treated as a call with id 0.
            If Not IsDBNull(oDataSet.Tables(0).Rows(intNotifyLoop).Item("RecordID")) Then
                intRecordID = CInt(oDataSet.Tables(0).Rows(intNotifyLoop).Item("RecordID"))
            Else
                intRecordID = 0
            End If

            If Not IsDBNull(oDataSet.Tables(0).Rows(intNotifyLoop).Item("RecordTypeID")) Then
                intRecordTypeID = CInt(oDataSet.Tables(0).Rows(intNotifyLoop).Item("RecordTypeID"))
            Else
                intRecordTypeID = 0
            End If

            ' The details objects are loaded only to reach the owning queue. Only oQueueDetails is
            ' read later, for its SMTP settings, and it is passed to the senders.
            Select Case intRecordTypeID
                Case 1
                    oCallDetails = New CallDetails
                    oCallDetails.ConnectionString = strConnect
                    oCallDetails.CallID = intRecordID
                    oCallDetails.GetCallDetails()
                    oQueueDetails = New QueueDetails
                    oQueueDetails.ConnectionString = strConnect
                    oQueueDetails.QueueID = oCallDetails.QueueID
                    oQueueDetails.GetQueueDetails()

                Case 2
                    oTaskDetails = New TaskDetails
                    oTaskDetails.ConnectionString = strConnect
                    oTaskDetails.TaskID = intRecordID
                    oTaskDetails.GetTaskDetails()

                    ' A task (type 2) has no queue of its own, so its parent record's type picks
                    ' which details class supplies the queue. Unknown parent types are treated as
                    ' calls.
                    Select Case oTaskDetails.RecordTypeID
                        Case 1
                            oCallDetails = New CallDetails
                            oCallDetails.ConnectionString = strConnect
                            oCallDetails.CallID = oTaskDetails.RecordID
                            oCallDetails.GetCallDetails()

                            oQueueDetails = New QueueDetails
                            oQueueDetails.ConnectionString = strConnect
                            oQueueDetails.QueueID = oCallDetails.QueueID
                            oQueueDetails.GetQueueDetails()
                        Case 4
                            oProblemDetails = New ProblemDetails
                            oProblemDetails.ConnectionString = strConnect
                            oProblemDetails.ProblemID = oTaskDetails.RecordID
                            oProblemDetails.GetProblemDetails()

                            oQueueDetails = New QueueDetails
                            oQueueDetails.ConnectionString = strConnect
                            oQueueDetails.QueueID = oProblemDetails.QueueID
                            oQueueDetails.GetQueueDetails()
                        Case 8
                            oChangeRequestDetails = New ChangeRequestDetails
                            oChangeRequestDetails.ConnectionString = strConnect
                            oChangeRequestDetails.ChangeRequestID = oTaskDetails.RecordID
                            oChangeRequestDetails.GetChangeRequestDetails()

                            oQueueDetails = New QueueDetails
                            oQueueDetails.ConnectionString = strConnect
                            oQueueDetails.QueueID = oChangeRequestDetails.QueueID
                            oQueueDetails.GetQueueDetails()
                        Case Else
                            oCallDetails = New CallDetails
                            oCallDetails.ConnectionString = strConnect
                            oCallDetails.CallID = oTaskDetails.RecordID
                            oCallDetails.GetCallDetails()

                            oQueueDetails = New QueueDetails
                            oQueueDetails.ConnectionString = strConnect
                            oQueueDetails.QueueID = oCallDetails.QueueID
                            oQueueDetails.GetQueueDetails()
                    End Select

                Case 4
                    oProblemDetails = New ProblemDetails
                    oProblemDetails.ConnectionString = strConnect
                    oProblemDetails.ProblemID = intRecordID
                    oProblemDetails.GetProblemDetails()

                    oQueueDetails = New QueueDetails
                    oQueueDetails.ConnectionString = strConnect
                    oQueueDetails.QueueID = oProblemDetails.QueueID
                    oQueueDetails.GetQueueDetails()

                Case 8
                    oChangeRequestDetails = New ChangeRequestDetails
                    oChangeRequestDetails.ConnectionString = strConnect
                    oChangeRequestDetails.ChangeRequestID = intRecordID
                    oChangeRequestDetails.GetChangeRequestDetails()

                    oQueueDetails = New QueueDetails
                    oQueueDetails.ConnectionString = strConnect
                    oQueueDetails.QueueID = oChangeRequestDetails.QueueID
                    oQueueDetails.GetQueueDetails()
                Case Else
                    oCallDetails = New CallDetails
                    oCallDetails.ConnectionString = strConnect
                    oCallDetails.CallID = intRecordID
                    oCallDetails.GetCallDetails()

                    oQueueDetails = New QueueDetails
                    oQueueDetails.ConnectionString = strConnect
                    oQueueDetails.QueueID = oCallDetails.QueueID
                    oQueueDetails.GetQueueDetails()
            End Select

            ' A queue with its own SMTP settings enabled chooses the protocol. Otherwise the
            ' global setting applies, with 0 read as 1. For example, a disabled queue and a global
            ' value of 0 give protocol 1, the SMTP object path.
            If oQueueDetails.SMTPStatus Then
                intMailOutProtocol = oQueueDetails.SMTPProtocol
            Else
                intMailOutProtocol = If(oGlobalSettings.MailOutProtocol = 0, 1, oGlobalSettings.MailOutProtocol)
            End If

            If intMailOutProtocol = 1 Then
                ' The SMTP message object is shared across rows, so it is emptied before each
                ' notification is built.
                ' An EWS message left by an earlier row would otherwise take this row's mail.
                oEWSEmailMsg = Nothing
                oEmail.Reset()
                oEmail.Recipients.Clear()
                oEmail.BodyParts.Clear()
                oEmail.Attachments.Clear()
            Else
                oExchangeService = Nothing
                oEWSEmailMsg = Nothing
                ' If every attempt below fails the row is sent on the SMTP message, so it is
                ' emptied here as well.
                oEmail.Reset()
                oEmail.Recipients.Clear()
                oEmail.BodyParts.Clear()
                oEmail.Attachments.Clear()

                ' The loop runs intNumSMTPRetries + 1 attempts; a setting of 2 allows three
                ' attempts. If all fail, oEWSEmailMsg is left Nothing by InitEWSEmailMsg and the
                ' row is sent through the SMTP object instead.
                For intRetries As Integer = 0 To intNumSMTPRetries
                    If InitEWSEmailMsg(oExchangeService, oEWSEmailMsg, strSMTPServers(0), strSMTPAccount, strSMTPPassword, intRetries, oQueueDetails) Then
                        Exit For
                    End If
                    ' The 3-second pause also follows the last failed attempt, so three failures
                    ' add 9 seconds before the SMTP fallback.
                    Thread.Sleep(3000)
                Next
            End If

            If Not IsDBNull(oDataSet.Tables(0).Rows(intNotifyLoop).Item("MailFrom")) Then
                strMailFrom = CStr(oDataSet.Tables(0).Rows(intNotifyLoop).Item("MailFrom"))
            Else
                strMailFrom = ""
            End If

            If Not IsDBNull(oDataSet.Tables(0).Rows(intNotifyLoop).Item("Subject")) Then
                strSubject = CStr(oDataSet.Tables(0).Rows(intNotifyLoop).Item("Subject"))
            Else
                strSubject = ""
            End If

            If Not IsDBNull(oDataSet.Tables(0).Rows(intNotifyLoop).Item("Body")) Then
                strBody = CStr(oDataSet.Tables(0).Rows(intNotifyLoop).Item("Body"))
            Else
                strBody = ""
            End If

            ' All three of subject, body and sender must be non-empty. If any is missing, nothing
            ' is sent, but blnStatus is still True, so the row is marked done.
            If strSubject <> "" And strBody <> "" And strMailFrom <> "" Then

                ' This first call adds only the logging BCC address, with empty To and Cc, to
                ' whichever message object is active.
                oMailOutUtils.AddRecipients(oEmail, oEWSEmailMsg, "", "", Me.strLoggingBCCAddress, Me.blnTestMode, Me.strTestEmail)

                If Not IsDBNull(oDataSet.Tables(0).Rows(intNotifyLoop).Item("MailCc")) Then
                    strMailCc = CStr(oDataSet.Tables(0).Rows(intNotifyLoop).Item("MailCc"))
                Else
                    strMailCc = ""
                End If

                If Not IsDBNull(oDataSet.Tables(0).Rows(intNotifyLoop).Item("MailBcc")) Then
                    strMailBcc = CStr(oDataSet.Tables(0).Rows(intNotifyLoop).Item("MailBcc"))
                Else
                    strMailBcc = ""
                End If

                ' A missing or empty To address sends the mail to strErrorEmail and prefixes the
                ' subject, so the notification still goes out instead of failing.
                If IsDBNull(oDataSet.Tables(0).Rows(intNotifyLoop).Item("MailTo")) OrElse oDataSet.Tables(0).Rows(intNotifyLoop).Item("MailTo") = "" Then
                    strMailTo = Me.strErrorEmail
                    strSubject = "No To: Address Specified - " & strSubject
                Else
                    strMailTo = CStr(oDataSet.Tables(0).Rows(intNotifyLoop).Item("MailTo"))
                End If

                oMailOutUtils.AddRecipients(oEmail, oEWSEmailMsg, strMailTo, strMailCc, strMailBcc, Me.blnTestMode, Me.strTestEmail)

                ' Plain-text bodies become HTML by turning carriage returns into line breaks,
                ' because both send paths send the body as HTML.
                If Me.blnCheckBodyForHTML Then
                    If Not oUtils1.HTMLCheck(strBody) Then
                        strBody = Replace(strBody, vbCr, "<br />")
                    End If
                End If

                strBody = Branding(strBody, Me.blnBranding)

                ' ReplaceImageTag gets both message objects and runs after branding, so it also
                ' sees content that Branding added.
                strBody = ReplaceImageTag(strBody, oEmail, oEWSEmailMsg)

                ' A non-null EWS message means protocol 2 connected for this row. In every other
                ' case the SMTP object sends, which also covers the fallback after failed EWS
                ' logons.
                If Not IsNothing(oEWSEmailMsg) Then

                    oEWSEmailMsg.From = New EmailAddress(strMailFrom)
                    oEWSEmailMsg.Subject = strSubject
                    oEWSEmailMsg.Body = strBody
                    oEWSEmailMsg.Body.BodyType = BodyType.HTML

                    blnStatus = SendEmailObjectEWS(oEWSEmailMsg)

                Else

                    oEmail.From.Email = strMailFrom
                    oEmail.Subject = strSubject
                    oEmail.BodyParts.Add(strBody, BodyPartFormat.HTML)

                    blnStatus = oMailOutUtils.SendEmailObject(oEmail, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, blnSMTPLog, strSMTPLogFileName, strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True, oQueueDetails)

                End If

                ' Each record type gets its own action id for the retry table: call 20, task 21,
                ' problem 22, change request 23. Type 3 and any other type use 0.
                Dim intActionID As Integer = 0
                If Not blnStatus Then
                    Select Case intRecordTypeID
                        Case 1
                            intActionID = 20
                        Case 2
                            intActionID = 21
                        Case 4
                            intActionID = 22
                        Case 8
                            intActionID = 23
                        Case 3
                    End Select

                    ' The counter is keyed by notification id and action id. With
                    ' intNumSMTPRetries = 3, failures one to three return 1 to 3 and leave the row
                    ' pending; the fourth returns 4, is logged, and clears the row.
                    If UpdateSMTPRetries(intNotificationID, intActionID, 0) > intNumSMTPRetries Then
                        WriteToDebugLog(Now() & ">> Failed To Send Watcher Notification: " & intNotificationID.ToString)
                        blnStatus = True
                    Else
                        blnStatus = False
                    End If

                End If

            End If

            ' Clearing the flag removes the row from the next run's query. Rows left at False are
            ' retried on a later call.
            If blnStatus Then
                UpdateWatcherNotificationSendMailFlag(intNotificationID)
            End If

        Next

        oDataSet = Nothing
        oEmail = Nothing

    End Sub
    ''' <summary>
    ''' Inserts one notification row and returns its new NotificationID, or 0 if the insert or
    ''' read-back fails. A row created with blnSendMail True is one that
    ''' CheckWatcherNotificationAudit will later try to send.
    ''' </summary>
    Public Function CreateWatcherNotificationLog(ByVal intSiteID As Integer, ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intActionID As Integer, ByVal intActionCount As Integer, ByVal strMailFrom As String, ByVal strMailTo As String, ByVal strMailCc As String, ByVal strMailBcc As String, ByVal strSubject As String, ByVal strBody As String, ByVal blnSendMail As Boolean) As Integer

        Dim intNotificationID As Integer = 0
        Dim strFields As String = String.Empty
        Dim strValues As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim intSendMail As Integer = 0
        Dim intSysReplication As Integer = 0

        ' Same per-site bit as in Update_RecordStatus: 2 raised to the site id.
        intSysReplication = CInt(2 ^ intSiteID)

        If blnSendMail Then
            intSendMail = 1
        Else
            intSendMail = 0
        End If

        strFields = "(RecordID, RecordTypeID, ActionID, ActionCount, ActionDate, MailFrom, MailTo, MailCc, MailBcc, Subject, Body, SendMail, SysReplication)"
        ' Numbers, the invariant "yyyyMMdd HH:mm:ss" timestamp and the flags are embedded as text.
        ' The free-text mail fields go in as parameters, with Nothing passed as an empty string.
        strValues = "(" & intRecordID.ToString & ", " & intRecordTypeID.ToString & ", " & intActionID.ToString & ", " & intActionCount.ToString & ", '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', @MailFrom, @MailTo, @MailCc, @MailBcc, @Subject, @Body, " & intSendMail.ToString & ", " & intSysReplication.ToString & ")"
        ' The second statement in the batch reads back the identity value generated by this
        ' session's insert. Its single result set is what the reader sees first.
        strSQL = "INSERT INTO tbl_WatcherNotificationsLog " & strFields & " VALUES " & strValues & "; SELECT NotificationID FROM tbl_WatcherNotificationsLog WHERE (NotificationID = @@IDENTITY)"

        Try
            Dim oDBConn As Database = New SqlDatabase(strConnect)
            Dim oCommand As DbCommand = oDBConn.GetSqlStringCommand(strSQL)
            oDBConn.AddInParameter(oCommand, "@MailFrom", DbType.String, If(strMailFrom, String.Empty))
            oDBConn.AddInParameter(oCommand, "@MailTo", DbType.String, If(strMailTo, String.Empty))
            oDBConn.AddInParameter(oCommand, "@MailCc", DbType.String, If(strMailCc, String.Empty))
            oDBConn.AddInParameter(oCommand, "@MailBcc", DbType.String, If(strMailBcc, String.Empty))
            oDBConn.AddInParameter(oCommand, "@Subject", DbType.String, If(strSubject, String.Empty))
            oDBConn.AddInParameter(oCommand, "@Body", DbType.String, If(strBody, String.Empty))
            Dim dr As SqlClient.SqlDataReader = CType(oDBConn.ExecuteReader(oCommand), SqlClient.SqlDataReader)

            If (dr.Read()) Then
                intNotificationID = CInt(dr("NotificationID"))
            End If

            dr.Close()
            dr = Nothing

        Catch ex As Exception
            WriteToDebugLog(Now() & ">> CreateWatcherNotificationLog Failed: " & ex.Source & " - " & ex.Message)
        End Try

        ' Zero means no id was obtained; exceptions are logged here and not rethrown.
        Return intNotificationID

    End Function

    ''' <summary>
    ''' Increments and persists the retry counter for one (RecordID, RecordTypeID, ActionCount) key
    ''' and returns the new count. For example, a stored 2 becomes 3. It returns 0 if the read
    ''' fails, and the incremented value if only the write fails.
    ''' </summary>
    Public Function UpdateSMTPRetries(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intActionCount As Integer) As Integer

        Dim intRetries As Integer = 0
        Dim strSQL As String = String.Empty
        Dim strFields As String = String.Empty
        Dim strValues As String = String.Empty

        WriteToDebugLog(Now() & ">> About to set SMTP Retry for: RecordID = " & intRecordID.ToString & "; RecordTypeID = " & intRecordTypeID.ToString & "; ActionCount = " & intActionCount.ToString)

        Try
            Dim db As Database = New SqlDatabase(strConnect)

            ' CheckWatcherNotificationAudit passes a NotificationID and an action id in the first
            ' two slots and always 0 as ActionCount.
            strSQL = "SELECT SMTPRetries FROM tbl_SMTPRetries WHERE RecordID = " & intRecordID.ToString & " AND RecordTypeID = " & intRecordTypeID.ToString & " AND ActionCount = " & intActionCount.ToString

            Dim dr As SqlClient.SqlDataReader = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlClient.SqlDataReader)

            If (dr.Read()) Then
                intRetries = CInt(dr("SMTPRetries"))
            End If

            dr.Close()
            dr = Nothing

            ' A missing row reads as 0 and gets an INSERT starting at 1. An existing non-zero
            ' count is raised by one with an UPDATE.
            If intRetries = 0 Then
                intRetries += 1
                strFields = "(RecordID, RecordTypeID, ActionCount, DateEntered, LastUpdated, SMTPRetries)"
                strValues = "(" & intRecordID.ToString & ", " & intRecordTypeID.ToString & ", " & intActionCount.ToString & ", '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & intRetries.ToString & ")"
                strSQL = "INSERT INTO tbl_SMTPRetries " & strFields & " VALUES " & strValues
            Else
                intRetries += 1
                strSQL = "UPDATE tbl_SMTPRetries SET LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', SMTPRetries = " & intRetries.ToString & " WHERE RecordID = " & intRecordID.ToString & " AND RecordTypeID = " & intRecordTypeID.ToString & " AND ActionCount = " & intActionCount.ToString
            End If

            db.ExecuteNonQuery(CommandType.Text, strSQL)

            db = Nothing

        Catch ex As Exception
            WriteToDebugLog(Now() & ">> UpdateSMTPRetries Failed: " & ex.Source & " - " & ex.Message)
        End Try

        Return intRetries

    End Function


    ''' <summary>
    ''' Builds an ExchangeService and an empty EWS message bound to it, returning both through the
    ''' ByRef parameters. Returns False, with the message set to Nothing, when any step throws.
    ''' </summary>
    Public Function InitEWSEmailMsg(ByRef managedService As ExchangeService, ByRef objEWSEmailMsg As Microsoft.Exchange.WebServices.Data.EmailMessage, _
                                   ByVal strSMTPServer As String, ByVal strSMTPProfile As String, ByVal strSMTPPassword As String, _
                                   ByVal intRetries As Integer,
                                   Optional ByRef oQueueDetails As QueueDetails = Nothing) As Boolean

        Dim strSMTPDomain As String
        Dim strSMTPAccount As String
        Dim intBackSlashPos As Integer
        Dim blnStatus As Boolean = True

        Try

            If intRetries > 0 Then
                WriteToDebugLog(Now() & ">> Retry to connect to EWS Server (" & intRetries.ToString & ")")
            End If

            ' intRetries is ByVal, so this increment changes only this call's copy and not the
            ' caller's loop counter.
            intRetries += 1

            strSMTPDomain = String.Empty
            strSMTPAccount = String.Empty
            intBackSlashPos = 0

            ' And binds tighter than AndAlso, so the null test guards both queue property reads.
            ' The queue settings override the passed-in server, profile and password only for
            ' protocol 2 with a server and account filled in.
            If Not IsNothing(oQueueDetails) AndAlso oQueueDetails.SMTPStatus And oQueueDetails.SMTPProtocol = 2 Then
                If oQueueDetails.SMTPServers <> "" And oQueueDetails.SMTPAccount <> "" Then
                    WriteToDebugLog(Now() & ">> Using Queue EWS Configuration to Send...")
                    ' Only the first entry of the queue's comma-separated server list is used.
                    strSMTPServer = oQueueDetails.SMTPServers.Split(","c)(0)
                    strSMTPProfile = oQueueDetails.SMTPAccount

                    ' Encryption settings 1 and 2 both mean the stored queue password must be
                    ' decrypted before use.
                    If oGlobalSettings.UNPWDEncryption = 1 Or oGlobalSettings.UNPWDEncryption = 2 Then
                        strSMTPPassword = oUtils1.DecryptString(oQueueDetails.SMTPPassword, "")
                    Else
                        strSMTPPassword = oQueueDetails.SMTPPassword
                    End If

                    ' strEWSTimezone is not local, so a queue's time zone remains in effect for
                    ' later calls that have no queue override.
                    strEWSTimezone = oQueueDetails.Timezone

                    WriteToDebugLog(Now() & ">> Queue Timezone: " & (strEWSTimezone))
                End If
            End If

            If strSMTPProfile <> "" Then
                'Split the smtp profile variable to get the account and domain variables
                intBackSlashPos = InStrRev(strSMTPProfile, "\", , CompareMethod.Text)

                If intBackSlashPos > 0 And strSMTPProfile.Length <> intBackSlashPos Then
                    strSMTPAccount = Mid(strSMTPProfile, intBackSlashPos + 1, (strSMTPProfile.Length - intBackSlashPos) + 1)
                    strSMTPDomain = Mid(strSMTPProfile, 1, intBackSlashPos - 1)
                Else
                    strSMTPAccount = strSMTPProfile
                    strSMTPDomain = ""
                End If
            End If

            WriteToDebugLog(Now() & ">> Trying to connect to EWS Server: " & strSMTPServer & ", Account: " & strSMTPAccount & ", Docmain: " & strSMTPDomain)

            'https://msdn.microsoft.com/en-us/library/aa493775(v=exchg.81).aspx
            Select Case intEWSExchangeVersion
                ' Settings 1 to 5 pick successively newer Exchange versions, and any other value
                ' uses Exchange2013. FindSystemTimeZoneById throws for an unknown zone id, which
                ' makes this logon attempt fail.
                Case 1
                    managedService = New ExchangeService(ExchangeVersion.Exchange2007_SP1, TimeZoneInfo.FindSystemTimeZoneById(strEWSTimezone))
                Case 2
                    managedService = New ExchangeService(ExchangeVersion.Exchange2010, TimeZoneInfo.FindSystemTimeZoneById(strEWSTimezone))
                Case 3
                    managedService = New ExchangeService(ExchangeVersion.Exchange2010_SP1, TimeZoneInfo.FindSystemTimeZoneById(strEWSTimezone))
                Case 4
                    managedService = New ExchangeService(ExchangeVersion.Exchange2010_SP2, TimeZoneInfo.FindSystemTimeZoneById(strEWSTimezone))
                Case 5
                    managedService = New ExchangeService(ExchangeVersion.Exchange2013, TimeZoneInfo.FindSystemTimeZoneById(strEWSTimezone))
                Case Else
                    managedService = New ExchangeService(ExchangeVersion.Exchange2013, TimeZoneInfo.FindSystemTimeZoneById(strEWSTimezone))
            End Select

            managedService.Credentials = New WebCredentials(strSMTPAccount, strSMTPPassword, strSMTPDomain)
            ' strSMTPServer must be a full absolute URL; a bare host name makes the Uri
            ' constructor throw and the attempt return False.
            managedService.Url = New Uri(strSMTPServer)

            If intSMTPTimeout > 0 Then
                ' The setting is in seconds and the service expects milliseconds, so 30 becomes
                ' 30000. Zero or less keeps the library default.
                managedService.Timeout = intSMTPTimeout * 1000
            End If

            ' ServicePointManager is process-wide, so this callback applies to every HTTPS
            ' connection in the process. It accepts a certificate only when there are no SSL
            ' policy errors.
            ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, policyErrors) policyErrors = System.Net.Security.SslPolicyErrors.None

            objEWSEmailMsg = New Microsoft.Exchange.WebServices.Data.EmailMessage(managedService)

            WriteToDebugLog(Now() & ">> Successfully connected to EWS Server")

        Catch ex As Exception
            ' Clearing the message is what sends the caller's row down the SMTP fallback path once
            ' all attempts fail.
            blnStatus = False
            objEWSEmailMsg = Nothing
            WriteToDebugLog(Now() & ">> Unable to logon to EWS server: " & ex.Source & " - " & ex.Message)
        End Try

        Return blnStatus

    End Function


#End Region

End Class
