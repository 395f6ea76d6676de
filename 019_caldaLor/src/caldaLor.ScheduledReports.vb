' Finds report schedules whose next run time has arrived, works out each one's following run,
' downloads the report over HTTP and records it for emailing as an audit log entry, with an
' optional stored attachment. Process_ScheduledReports drives the whole flow. One query loads the
' due, active schedules into a DataSet. The loop then edits each row's ScheduleStatus, NextDate
' and RepeatCount in memory, and a single UpdateDataSet call writes those edits back after the
' loop. The Frequency column chooses whether the next run comes from Calculate_Daily_NextDate,
' Calculate_Weekly_NextDate or Calculate_Monthly_NextDate. Connection, URL, proxy, service-account
' and template settings come from members of the class such as strConnect, strReportBaseURL and
' oGlobalSettings.
Imports System.Configuration
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Net
Imports System.IO
Imports AlreRen.belroLor.Library
Imports System.Text.RegularExpressions

Partial Public Class caldaLor


    ''' <summary>
    ''' Processes every due schedule in one pass. Nothing is written to tbl_ReportSchedules until
    ''' the loop has finished. If an exception escapes the loop outside the two Try blocks, every
    ''' schedule keeps its old NextDate and is picked up again by the next call, while audit log
    ''' entries already created for earlier rows remain.
    ''' </summary>
    Public Sub Process_ScheduledReports()

        Dim strScheduleName As String = String.Empty
        ' datNextDate holds the run that is due now. datCalcNextDate receives the run after it and
        ' stays Date.MinValue when no calculation applies, which later stops both the NextDate
        ' update and the send.
        Dim datNextDate, datCalcNextDate As DateTime
        Dim strCurrentDateTime As String = String.Empty
        Dim datEndDate As Date
        Dim intEvery As Integer = 0
        Dim intRepeat As Integer = 0
        ' Read from EndDateStatus. A value outside 1 to 3, or a null column that leaves 0, matches
        ' no case below and so behaves like having no end date.
        Dim intEndDateStatus As Integer = 0
        Dim intDayNum As Integer = 0
        Dim intDayOfWeek As Integer = 0
        Dim intWeekOfMonth As Integer = 0
        Dim intRepeatCount As Integer = 0

        Dim strReportName As String = String.Empty
        Dim intScheduleID As Integer = 0
        Dim strReportURL As String = String.Empty
        Dim intReportID As Integer = 0

        Dim strMailTo As String = String.Empty
        Dim strMailCc As String = String.Empty
        Dim strMailBcc As String = String.Empty

        Dim strReportParameters As String = String.Empty

        Dim strEmailBody As String = String.Empty
        Dim intRowCount As Integer
        Dim intReportOutput As Integer = 0

        Dim blnWeekdays As Boolean = False
        Dim blnNextRun As Boolean = False
        Dim blnNextDateCalc As Boolean = False
        ' blnNextRun becomes the row's new ScheduleStatus. blnTriggerUpdate is cleared only when
        ' the due run already lies past the end date, which suppresses sending.
        Dim blnTriggerUpdate As Boolean = False
        Dim blnReportDownload As Boolean
        ' Indexes 1 to 7 hold Sunday to Saturday, the same numbering as the VB Weekday function
        ' with Sunday first; index 0 is not used.
        Dim bolAllDays(7) As Boolean
        Dim dsScheduledReports As New DataSet

        Dim oSchedulerDB As SqlDatabase
        Dim oSchedulerCommand As DbCommand

        WriteToDebugLog(Now & ">> Checking For Scheduled Reports")

        ' ======================================================
        '   Get Current DateTime
        ' ======================================================
        strCurrentDateTime = Format(Now(), "yyyy-MM-dd HH:mm:ss")

        ' ======================================================
        '   Get List Of Timers Past Specified DateTime
        ' ======================================================
        strSQL = "SELECT ScheduleID, ScheduleName, " & _
                         "tbl_ReportSchedules.ReportID, ReportName, " & _
                         "ScheduleStatus, StartDate, EndDate, EndDateStatus, " & _
                         "NextDate, Repeat, RepeatStatus, RepeatCount, " & _
                         "Frequency, Every, " & _
                         "Weekdays, Mon, Tue, Wed, Thu, Fri, Sat, Sun, " & _
                         "DayNum, WeekOfMonth, DayOfWeek, " & _
                         "MailTo, MailCc, MailBcc, " & _
                         "ReportParameters, " & _
                         "ExportReportAs " & _
                         "FROM tbl_ReportSchedules INNER JOIN tbl_Reports ON tbl_Reports.ReportID = tbl_ReportSchedules.ReportID " & _
                         "WHERE ((DateDiff([Minute], '" & strCurrentDateTime & "', NextDate) <= 0) AND ScheduleStatus = 1) ORDER BY ScheduleID"

        ' The query returns only active schedules (ScheduleStatus = 1) whose NextDate is at or
        ' before the captured time, to the minute. For example, a NextDate of 09:00 with a
        ' captured time of 09:00:40 gives a minute difference of 0 and is due. Rows come back
        ' ordered by ScheduleID, which is also the processing order.
        oSchedulerDB = New SqlDatabase(strConnect)
        oSchedulerCommand = oSchedulerDB.GetSqlStringCommand(strSQL)
        dsScheduledReports.AcceptChanges()
        ' Loads the due rows into a table named ScheduledReports. Every row access below and the
        ' write-back after the loop use this name.
        oSchedulerDB.LoadDataSet(oSchedulerCommand, dsScheduledReports, "ScheduledReports")

        ' ======================================================
        '   Update Schedules Status
        ' ======================================================
        strSQL = "UPDATE tbl_ReportSchedules SET ScheduleStatus = @ScheduleStatus, NextDate = @NextDate, RepeatCount = @RepeatCount WHERE ScheduleID = @ScheduleID"
        ' This update command is handed to UpdateDataSet after the loop, with no insert or delete
        ' command and without a transaction. Each parameter is bound to a DataTable source column
        ' with DataRowVersion.Current. The values assigned to ScheduleStatus, NextDate and
        ' RepeatCount inside the loop are therefore what get written, keyed by ScheduleID.
        Dim oUpdateCommand As DbCommand = oSchedulerDB.GetSqlStringCommand(strSQL)
        oSchedulerDB.AddInParameter(oUpdateCommand, "@ScheduleStatus", DbType.Boolean, "ScheduleStatus", DataRowVersion.Current)
        oSchedulerDB.AddInParameter(oUpdateCommand, "@NextDate", DbType.DateTime, "NextDate", DataRowVersion.Current)
        oSchedulerDB.AddInParameter(oUpdateCommand, "@RepeatCount", DbType.Int32, "RepeatCount", DataRowVersion.Current)
        oSchedulerDB.AddInParameter(oUpdateCommand, "@ScheduleID", DbType.Int32, "ScheduleID", DataRowVersion.Current)

        ' ======================================================
        '   Process Scheduled Reports
        ' ======================================================
        intRowCount = dsScheduledReports.Tables("ScheduledReports").Rows.Count
        ' Read once before the loop. They are only placed into the report URL when
        ' strReportBaseURL is empty.
        Dim strReportUsername As String = ConfigurationManager.AppSettings("ReportUsername")
        Dim strReportPassword As String = ConfigurationManager.AppSettings("ReportPassword")

        ' When no schedule is due, the loop body never runs and the later write-back has no edited
        ' rows to send.
        For i As Integer = 0 To intRowCount - 1
            ' ======================================================
            '   Build Report URL
            ' ======================================================
            If strReportBaseURL <> "" Then
                ' The URL is rebuilt at the top of each iteration because the report ID and
                ' parameters are appended to it further down; reusing the previous value would
                ' chain several report IDs together. Both forms end with "reportid=" so the ID can
                ' be appended directly.
                strReportURL = strReportBaseURL & "?reportid="
            Else
                ' Without a base URL, the request goes through the logon page, passing the
                ' configured credentials in the query string and the dashboard page as requrl.
                strReportURL = oGlobalSettings.versaSRSURL & "/logon1.aspx?username=" & strReportUsername & "&password=" & strReportPassword & "&requrl=reporting_dashboard.aspx?reportid="
            End If

            ' Per-row state is reset here so a value read for one schedule cannot leak into the
            ' next. The frequency-specific values, such as intEvery, blnWeekdays, the day flags
            ' and intDayNum, are reset inside each Frequency case instead.
            blnNextRun = True
            blnNextDateCalc = False
            blnTriggerUpdate = True
            strScheduleName = ""
            intScheduleID = 0
            intRepeat = 0
            intRepeatCount = 0
            intReportID = 0
            strMailTo = ""
            strMailCc = ""
            strMailBcc = ""
            strReportParameters = ""
            intEndDateStatus = 0
            intReportOutput = 0
            ' Nothing for a Date is Date.MinValue, the sentinel tested before NextDate is updated
            ' and the report is sent.
            datCalcNextDate = Nothing

            ' ======================================================
            '   Get Schedule ID
            ' ======================================================
            If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("ScheduleID")) Then
                ' A null ScheduleID leaves 0, which only appears in the log line. The database
                ' update still matches rows by the DataTable's own ScheduleID column.
                intScheduleID = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("ScheduleID"))
            End If

            WriteToDebugLog(Now & ">> Schedule ID: " & intScheduleID.ToString)

            ' ======================================================
            '   Get Schedule Name
            ' ======================================================
            If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("ScheduleName")) Then
                strScheduleName = CStr(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("ScheduleName"))
            End If

            ' ======================================================
            '   Get Next Date
            ' ======================================================
            If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("NextDate")) Then
                ' The current due time is the starting point for the next-date calculation and for
                ' both end-date comparisons.
                datNextDate = CDate(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("NextDate"))
            End If

            ' ======================================================
            '   Get Days/Weeks/Months Interval For Repeated Reports
            '   And Calculate Next Date For Report After Sending
            '   Based On Repeat Interval
            ' ======================================================
            If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Frequency")) Then
                ' Frequency values 1, 2 and 3 select the daily, weekly and monthly calculations.
                ' Any other value, or a null Frequency, computes nothing, so datCalcNextDate stays
                ' Date.MinValue. The row then gets only its ScheduleStatus and RepeatCount
                ' assigned, with no NextDate change and no email.
                Select Case CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Frequency"))
                    Case 1  ' Daily
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Every")) Then
                            intEvery = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Every"))
                        Else
                            intEvery = 0
                        End If

                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Weekdays")) Then
                            blnWeekdays = CBool(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Weekdays"))
                        Else
                            blnWeekdays = False
                        End If

                        ' The daily calculation returns the date directly, so success is flagged
                        ' here. The weekly and monthly calls below receive datCalcNextDate and
                        ' blnNextDateCalc as arguments, and the code reads both afterwards.
                        datCalcNextDate = Calculate_Daily_NextDate(datNextDate, intEvery, blnWeekdays)
                        blnNextDateCalc = True

                    Case 2  ' Weekly
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Every")) Then
                            intEvery = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Every"))
                        Else
                            intEvery = 0
                        End If

                        ' The shared day array is cleared before each weekly row so days chosen by
                        ' an earlier schedule are not carried over. A null day column counts as
                        ' not selected.
                        bolAllDays(1) = False
                        bolAllDays(2) = False
                        bolAllDays(3) = False
                        bolAllDays(4) = False
                        bolAllDays(5) = False
                        bolAllDays(6) = False
                        bolAllDays(7) = False
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Sun")) Then
                            bolAllDays(1) = CBool(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Sun"))
                        End If
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Mon")) Then
                            bolAllDays(2) = CBool(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Mon"))
                        End If
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Tue")) Then
                            bolAllDays(3) = CBool(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Tue"))
                        End If
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Wed")) Then
                            bolAllDays(4) = CBool(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Wed"))
                        End If
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Thu")) Then
                            bolAllDays(5) = CBool(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Thu"))
                        End If
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Fri")) Then
                            bolAllDays(6) = CBool(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Fri"))
                        End If
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Sat")) Then
                            bolAllDays(7) = CBool(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Sat"))
                        End If

                        ' For weekly rows the stored RepeatCount is loaded here, so the value
                        ' written back at the end of the iteration keeps it when the "end after"
                        ' branch does not increment it.
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("RepeatCount")) Then
                            intRepeatCount = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("RepeatCount"))
                        End If

                        Call Calculate_Weekly_NextDate(datNextDate, datCalcNextDate, intEvery, bolAllDays, blnNextDateCalc)

                    Case 3  ' Monthly
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Every")) Then
                            intEvery = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Every"))
                        Else
                            intEvery = 0
                        End If

                        ' Null DayNum, WeekOfMonth or DayOfWeek values become 0 before being
                        ' passed to the monthly calculation.
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("DayNum")) Then
                            intDayNum = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("DayNum"))
                        Else
                            intDayNum = 0
                        End If

                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("WeekOfMonth")) Then
                            intWeekOfMonth = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("WeekOfMonth"))
                        Else
                            intWeekOfMonth = 0
                        End If

                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("DayOfWeek")) Then
                            intDayOfWeek = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("DayOfWeek"))
                        Else
                            intDayOfWeek = 0
                        End If

                        ' As with the weekly call, the result is read back from datCalcNextDate
                        ' and blnNextDateCalc after the call returns.
                        Call Calculate_Monthly_NextDate(datNextDate, datCalcNextDate, intWeekOfMonth, intDayOfWeek, intEvery, intDayNum, blnNextDateCalc)
                End Select

                ' ======================================================
                '   Check End Date Status
                ' ======================================================
                If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("EndDateStatus")) Then
                    ' The end-date rules are only evaluated when Frequency is not null, because
                    ' this block sits inside the Frequency check.
                    intEndDateStatus = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("EndDateStatus"))
                End If

                Select Case intEndDateStatus
                    Case 1  ' No date specified
                        ' Continue regardless

                    Case 2  ' End after
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Repeat")) Then
                            intRepeat = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("Repeat"))
                        End If

                        ' The run count advances only when a next date was actually computed.
                        ' Example: Repeat 5 and a stored RepeatCount of 4 give 5 here, so
                        ' blnNextRun turns False and the row is saved with ScheduleStatus False,
                        ' dropping it from future queries. The report for this due run is still
                        ' sent because blnTriggerUpdate stays True.
                        If blnNextDateCalc = True Then
                            If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("RepeatCount")) Then
                                intRepeatCount = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("RepeatCount"))
                                intRepeatCount = intRepeatCount + 1
                            End If

                            If intRepeat = intRepeatCount Then
                                blnNextRun = False
                            End If
                        End If

                    Case 3  ' End by
                        ' Reset so an end date read for a previous "end by" row cannot apply to
                        ' this one.
                        datEndDate = Nothing

                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("EndDate")) Then
                            datEndDate = CDate(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("EndDate"))
                        End If

                        If Not IsNothing(datEndDate) And Not IsNothing(datCalcNextDate) Then
                            ' A difference of zero or less means the computed next run is at or
                            ' after the end date, so the schedule is deactivated. Example: a next
                            ' run of 11:00 and an end of 10:30 give -30. A current due run of
                            ' 10:00 is still before the end and is sent once more, but no later
                            ' run follows.
                            If DateDiff(DateInterval.Minute, datCalcNextDate, datEndDate) <= 0 Then
                                blnNextRun = False
                                ' Example: with a due run of 10:05 and an end of 10:00, the
                                ' difference is -5. The due run is not sent, and
                                ' NextDate is kept at its current value.
                                If DateDiff(DateInterval.Minute, datNextDate, datEndDate) < 0 Then
                                    datCalcNextDate = datNextDate
                                    blnTriggerUpdate = False
                                End If
                            End If
                        End If
                End Select

            End If

            ' ======================================================
            '   Update Schedule Status
            ' ======================================================
            dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("ScheduleStatus") = blnNextRun
            ' These assignments happen for every due row, including rows without a computed next
            ' date, so each one's status and count are part of the final write-back.
            dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("RepeatCount") = intRepeatCount

            ' ======================================================
            '   Update Next Report Run Date
            ' ======================================================
            If datCalcNextDate <> Date.MinValue Then
                ' Only reached when a next date exists; when sending was suppressed, this writes
                ' the unchanged due time back. The new NextDate is saved even if the download or
                ' email below fails, so a failed run is not retried.
                dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("NextDate") = datCalcNextDate

                ' ======================================================
                '   Send Report
                ' ======================================================
                If blnTriggerUpdate = True Then
                    ' A null ReportID skips the send, while the NextDate change above still
                    ' stands.
                    If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("ReportID")) Then
                        intReportID = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("ReportID"))
                        WriteToDebugLog(Now & ">> Sending Report ID: " & intReportID.ToString)

                        strReportName = dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("ReportName").ToString
                        Dim strPattern As String = "[^a-zA-Z0-9]"
                        Dim regEx As New Regex(strPattern)
                        ' Every character outside A-Z, a-z and 0-9 becomes an underscore; for
                        ' example, "Open Calls (All)" becomes "Open_Calls__All_". The result
                        ' serves as the attachment file name stem and fills the
                        ' [SCHEDULER_REPORT_NAME] placeholder.
                        strReportName = regEx.Replace(strReportName, "_")

                        ' Get Report Paramters
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("MailTo")) Then
                            strMailTo = CStr(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("MailTo"))
                        End If
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("MailCc")) Then
                            strMailCc = CStr(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("MailCc"))
                        End If
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("MailBcc")) Then
                            strMailBcc = CStr(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("MailBcc"))
                        End If

                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("ReportParameters")) Then
                            strReportParameters = CStr(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("ReportParameters"))
                        End If
                        If Not IsDBNull(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("ExportReportAs")) Then
                            intReportOutput = CInt(dsScheduledReports.Tables("ScheduledReports").Rows(i).Item("ExportReportAs"))
                        End If

                        ' Link placed in the email through [SCHEDULER_REPORT_URL]. It goes through
                        ' the ntautologon page instead of carrying credentials and always asks for
                        ' export=1, whatever ExportReportAs holds.
                        strEmailBody = oGlobalSettings.versaSRSURL & "/ntautologon.aspx?requrl=reporting_dashboard.aspx?reportid=" & intReportID.ToString & "&export=1"

                        ' Completes the download URL; for ReportID 12 and ExportReportAs 4 it ends
                        ' with "reportid=12&export=4". ReportParameters is appended raw after "&"
                        ' to both URLs, so it must already be query-string text such as "a=1&b=2".
                        strReportURL = strReportURL & intReportID.ToString & "&export=" & intReportOutput.ToString
                        If strReportParameters <> "" Then
                            strReportURL = strReportURL & "&" & strReportParameters
                            strEmailBody = strEmailBody & "&" & strReportParameters
                        End If

                        ' Download Report
                        Dim strResponse As String = String.Empty
                        Dim strDownloadError As String = String.Empty
                        Dim objStream As MemoryStream = Nothing
                        Dim strReportFilename As String = strReportName

                        ' ExportReportAs 1 to 4 map to .htm, .doc, .xls and .pdf attachments. Any
                        ' other value, including 0 from a null column, leaves an empty file name,
                        ' which selects an inline text download and no attachment.
                        Select Case intReportOutput
                            Case 1
                                strReportFilename = strReportFilename & ".htm"
                            Case 2
                                strReportFilename = strReportFilename & ".doc"
                            Case 3
                                strReportFilename = strReportFilename & ".xls"
                            Case 4
                                strReportFilename = strReportFilename & ".pdf"
                            Case Else
                                strReportFilename = ""
                        End Select

                        ' The password is masked in the log by replacing the literal "password="
                        ' plus its value. When no password is configured, the URL is logged as is.
                        WriteToDebugLog(Now & ">> Report URL: " & If(strReportPassword <> "", Replace(strReportURL, "password=" & strReportPassword, "password=****"), strReportURL))

                        ' Assumed successful until the download Catch clears it. The email stage
                        ' uses this flag to decide whether to add the failure notice.
                        blnReportDownload = True

                        Try
                            Using webClient As New WebClient
                                ' Credentials go onto WebClient's existing Proxy object.
                                ' strProxyURL only decides whether this step runs and what is
                                ' written to the log.
                                If strProxyURL <> "" Then
                                    WriteToDebugLog(Now & ">> Proxy Enabled")
                                    WriteToDebugLog("                    >> Proxy URL: " & strProxyURL)
                                    WriteToDebugLog("                    >> Proxy Domain: " & strProxyDomain)
                                    WriteToDebugLog("                    >> Proxy Username: " & strProxyUserName)

                                    Dim oCredentials As New NetworkCredential
                                    oCredentials.Domain = strProxyDomain
                                    oCredentials.UserName = strProxyUserName
                                    oCredentials.Password = strProxyPassword
                                    webClient.Proxy.Credentials = oCredentials
                                End If

                                ' The service account is used only when both its user name and
                                ' password are non-empty; its credential is registered for NTLM
                                ' against the full report URL. Otherwise the process's default
                                ' credentials are sent.
                                If strSysServiceUserName <> "" And strSysServicePassword <> "" Then
                                    WriteToDebugLog(Now & ">> Service Account Authentication")
                                    WriteToDebugLog("                    >> Account Domain: " & strSysServiceDomain)
                                    WriteToDebugLog("                    >> Account Username: " & strSysServiceUserName)
                                    Dim oCredCache As New CredentialCache
                                    oCredCache.Add(New Uri(strReportURL), "NTLM", New NetworkCredential(strSysServiceUserName, strSysServicePassword, strSysServiceDomain))
                                    webClient.Credentials = oCredCache
                                    webClient.UseDefaultCredentials = False
                                Else
                                    webClient.Credentials = CredentialCache.DefaultCredentials
                                    webClient.UseDefaultCredentials = True
                                End If

                                ' An empty file name means inline output: the response is read as
                                ' a string for insertion into the email body. Otherwise the raw
                                ' bytes are copied into a MemoryStream, which outlives the Using
                                ' block and is read later when the attachment row is inserted.
                                If strReportFilename = "" Then
                                    ' Retrieve Inline Report
                                    WriteToDebugLog(Now & ">> Downloading report...")
                                    strResponse = webClient.DownloadString(strReportURL)
                                Else
                                    strResponse = ""
                                    ' Open Memory Stream For Download Report To Memory
                                    WriteToDebugLog(Now & ">> Downloading report into memory...")
                                    objStream = New MemoryStream
                                    Dim response As Byte() = webClient.DownloadData(strReportURL)
                                    objStream.Write(response, 0, response.Length)
                                End If
                            End Using

                            ' Logged only after a successful download, since any exception jumps
                            ' straight to the Catch.
                            WriteToDebugLog(Now & ">> Report Output: " & If(strReportFilename = "", "Inline Report", strReportFilename))

                        Catch ex As Exception
                            blnReportDownload = False
                            ' Clearing the file name keeps the attachment insert from running,
                            ' since that insert reads objStream, which may still be Nothing here.
                            strReportFilename = ""
                            WriteToDebugLog(Now & ">> Fail to download report. " & vbNewLine & "Source: " & ex.Source & vbNewLine & "Message: " & ex.Message & vbNewLine)
                            ' HTML fragment with line breaks, built for embedding in the email
                            ' body.
                            strDownloadError = "Fail to download report... " & "<br />Source: " & ex.Source & "<br />Message: " & ex.Message & "<br />"
                        End Try

                        Try
                            Dim strEmailSubjectTemplate As String = String.Empty
                            Dim strEmailBodyTemplate As String = String.Empty

                            ' The template comes from intReportUpdateTemplateID. If it cannot be
                            ' loaded, both templates stay empty and the subject later falls back
                            ' to the schedule name. The empty body then fails the check before the
                            ' audit log, so nothing is recorded for this schedule.
                            oCallUpdateTemplateDetails.TemplateID = intReportUpdateTemplateID
                            If oCallUpdateTemplateDetails.GetCallUpdateTemplateDetails Then
                                ' Subject and body text are passed through oMailUtil.ParseMailText
                                ' with intRegionID before the scheduler placeholders are filled.
                                strEmailSubjectTemplate = oMailUtil.ParseMailText(oCallUpdateTemplateDetails.Subject, intRegionID, True)
                                strEmailBodyTemplate = oMailUtil.ParseMailText(oCallUpdateTemplateDetails.Body, intRegionID, True)

                                ' Update Email Body If Report Is Inline Report
                                If strReportFilename = "" And strResponse <> "" Then
                                    ' Placeholder checks and replacements use CompareMethod.Text,
                                    ' so the tokens match regardless of case, and a count of -1
                                    ' replaces every occurrence.
                                    If InStr(strEmailBodyTemplate, "[SCHEDULER_REPORT_DATA]", CompareMethod.Text) > 0 Then
                                        strEmailBodyTemplate = Replace(strEmailBodyTemplate, "[SCHEDULER_REPORT_DATA]", strResponse, 1, -1, CompareMethod.Text)
                                    End If
                                End If

                                ' Update Email Subject/Body If Unable To Download Report For Attachment/Inline
                                If Not blnReportDownload Then
                                    ' On a failed download, the red notice replaces
                                    ' [SCHEDULER_REPORT_DATA] where the template has it and is
                                    ' appended to the end of the body where it does not, so the
                                    ' notice is always included.
                                    If InStr(strEmailBodyTemplate, "[SCHEDULER_REPORT_DATA]", CompareMethod.Text) > 0 Then
                                        strEmailBodyTemplate = Replace(strEmailBodyTemplate, "[SCHEDULER_REPORT_DATA]", "<br /><p style=""font-family: Arial; font-style: normal; font-weight: bold; color: #ff0000"">Unable to download report.<br />" & strDownloadError & "<br /><br />Please use the report URL above to get live results.</p><br /><br />", 1, -1, CompareMethod.Text)
                                    Else
                                        strEmailBodyTemplate = strEmailBodyTemplate & "<br /><p style=""font-family: Arial; font-style: normal; font-weight: bold; color: #ff0000"">Unable to download report.<br />" & strDownloadError & "<br /><br />Please use the report URL above to get live results.</p><br /><br />"
                                    End If
                                End If

                                ' Replace Report Extra
                                strEmailSubjectTemplate = Replace(strEmailSubjectTemplate, "[SCHEDULER_REPORT_RUN_DATE]", Now, 1, -1, CompareMethod.Text)
                                strEmailSubjectTemplate = Replace(strEmailSubjectTemplate, "[SCHEDULER_REPORT_NAME]", strReportName, 1, -1, CompareMethod.Text)

                                ' [SCHEDULER_REPORT_RUN_DATE] receives Now converted to text in
                                ' the process's current culture format, in the subject and body
                                ' alike.
                                strEmailBodyTemplate = Replace(strEmailBodyTemplate, "[SCHEDULER_REPORT_RUN_DATE]", Now, 1, -1, CompareMethod.Text)
                                strEmailBodyTemplate = Replace(strEmailBodyTemplate, "[SCHEDULER_REPORT_NAME]", strReportName, 1, -1, CompareMethod.Text)
                                ' Runs after the inline and failure substitutions, so it only
                                ' clears leftover placeholders, as when the report was attached or
                                ' the inline response was empty.
                                strEmailBodyTemplate = Replace(strEmailBodyTemplate, "[SCHEDULER_REPORT_DATA]", "", 1, -1, CompareMethod.Text)
                                strEmailBodyTemplate = Replace(strEmailBodyTemplate, "[SCHEDULER_REPORT_URL]", strEmailBody, 1, -1, CompareMethod.Text)
                            End If

                            ' The subject falls back to the schedule name when the template was
                            ' not loaded or its subject is empty.
                            If strEmailSubjectTemplate = "" Then
                                strEmailSubjectTemplate = strScheduleName
                            End If

                            ' An email is only recorded when a system admin address, a To address,
                            ' a subject and a body are all present. Otherwise the schedule still
                            ' advances but nothing is recorded.
                            If oGlobalSettings.SysAdminEmail <> "" And _
                               strMailTo <> "" And _
                               strEmailSubjectTemplate <> "" And _
                               strEmailBodyTemplate <> "" Then

                                ' Log Report Action
                                WriteToDebugLog(Now & ">> Create Schedule Report Audit Log Ready for Sending...")
                                Dim intActionCount As Integer = 0
                                ' The email is recorded as an audit log entry with the admin
                                ' address, recipients, subject, body and the captured run time.
                                ' The returned count is stored as ActionCount on the attachment
                                ' row to tie the file to this entry.
                                intActionCount = oActionDetails.Update_AuditLog(0, _
                                                                                0, _
                                                                                intSiteID, _
                                                                                -54, _
                                                                                1, _
                                                                                "Schedule Report Sent", _
                                                                                oGlobalSettings.SysAdminEmail, _
                                                                                strMailTo, _
                                                                                strMailCc, _
                                                                                strMailBcc, _
                                                                                strEmailSubjectTemplate, _
                                                                                strEmailBodyTemplate, _
                                                                                strCurrentDateTime, _
                                                                                0, _
                                                                                0, _
                                                                                1, _
                                                                                0, _
                                                                                "")

                                ' An attachment row is written only for file outputs whose
                                ' download succeeded, because a failed download cleared
                                ' strReportFilename.
                                If strReportFilename <> "" Then
                                    ' Attach Report Document
                                    Dim strCallAuditAttachCols As String = String.Empty
                                    Dim strCallAuditAttachVals As String = String.Empty

                                    strCallAuditAttachCols = "(CallID, ActionCount, SeqNum, Filename, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
                                    strCallAuditAttachVals = "(@CallID, @ActionCount, @SeqNum, @Filename, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"

                                    strSQL = "INSERT INTO tbl_CallAuditAttach " & strCallAuditAttachCols & " Values " & strCallAuditAttachVals
                                    Dim oCallAuditAttachDB As New SqlDatabase(strConnect)
                                    Dim oCallAuditAttachCommand As DbCommand = oCallAuditAttachDB.GetSqlStringCommand(strSQL)

                                    ' CallID 0 and SeqNum 1 are fixed for every scheduled report
                                    ' attachment.
                                    oCallAuditAttachDB.AddInParameter(oCallAuditAttachCommand, "CallID", SqlDbType.Int, 0)
                                    oCallAuditAttachDB.AddInParameter(oCallAuditAttachCommand, "ActionCount", SqlDbType.Int, intActionCount)
                                    oCallAuditAttachDB.AddInParameter(oCallAuditAttachCommand, "SeqNum", SqlDbType.Int, 1)
                                    oCallAuditAttachDB.AddInParameter(oCallAuditAttachCommand, "Filename", SqlDbType.NVarChar, strReportFilename)
                                    ' FileSize and FileObject both come from the same stream
                                    ' contents, so the stored size equals the stored byte count.
                                    oCallAuditAttachDB.AddInParameter(oCallAuditAttachCommand, "FileSize", SqlDbType.Int, objStream.ToArray.Length)
                                    oCallAuditAttachDB.AddInParameter(oCallAuditAttachCommand, "FileObject", SqlDbType.VarBinary, objStream.ToArray)
                                    oCallAuditAttachDB.AddInParameter(oCallAuditAttachCommand, "UpdateGUID", SqlDbType.NVarChar, System.Guid.NewGuid.ToString)
                                    oCallAuditAttachDB.AddInParameter(oCallAuditAttachCommand, "SiteID", SqlDbType.Int, intSiteID)
                                    ' 2 raised to the site ID gives a value with only that site's
                                    ' bit set; for example, site 3 gives 8 (binary 1000).
                                    oCallAuditAttachDB.AddInParameter(oCallAuditAttachCommand, "SysReplication", SqlDbType.Int, (2 ^ intSiteID))
                                    oCallAuditAttachDB.ExecuteNonQuery(oCallAuditAttachCommand)
                                End If
                            End If

                        Catch ex As Exception
                            ' Errors from template loading, the audit log or the attachment insert
                            ' are logged with the stack trace, and the loop continues with the
                            ' next schedule. The NextDate already set on the row is kept.
                            WriteToDebugLog(Now & ">> Fail to email report. " & vbNewLine & "Source: " & ex.Source & vbNewLine & "Message: " & ex.Message & vbNewLine & "Stack Trace: " & ex.StackTrace & vbNewLine)
                        End Try
                    End If
                End If
            End If
        Next

        ' ======================================================
        '   Update Schedule Status
        ' ======================================================
        oSchedulerDB.UpdateDataSet(dsScheduledReports, "ScheduledReports", Nothing, oUpdateCommand, Nothing, UpdateBehavior.Standard)

        ' ======================================================
        '   Release Object
        ' ======================================================
        dsScheduledReports.Clear()
        ' Released only after the UpdateDataSet call above has written the edited rows back;
        ' clearing the DataSet earlier would lose those changes.
        dsScheduledReports = Nothing

        ' Both commands were created by this method for its own query and update and are disposed
        ' here.
        oUpdateCommand.Dispose()
        oUpdateCommand = Nothing

        oSchedulerCommand.Dispose()
        oSchedulerCommand = Nothing

        oSchedulerDB = Nothing


        ' Called last, so it runs only when the schedule processing and the write-back have
        ' completed without an exception.
        UpdateDTStamp(3)
    End Sub

End Class
