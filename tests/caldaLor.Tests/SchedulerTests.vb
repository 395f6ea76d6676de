Imports System.Configuration
Imports System.Data.SqlClient

' One pass of the scheduler (caldaLor.Process, as its timer runs it) against the installed database; reports
' come from the report page stand-in (stubs/ReportingDashboard) at App.config ReportURL. Each test removes the
' rows it and the pass add, and puts back the counters and the heartbeat that the pass moves.
Public Class SchedulerTests
    Implements IDisposable

    Private ReadOnly lstAdded As New List(Of Tuple(Of String, String, Integer))
    Private ReadOnly aryCounters As String() = {"CallID", "TaskID", "ActionCount"}
    Private aryCountersBefore As Object()
    Private objHeartbeat As Object

    Private Function Added(table As String, column As String, id As Integer) As Integer
        lstAdded.Add(Tuple.Create(table, column, id))
        Return id
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each objRow In lstAdded
            Scalar("DELETE FROM " & objRow.Item1 & " WHERE " & objRow.Item2 & " = @p0", objRow.Item3)
        Next
        If aryCountersBefore Is Nothing Then Return
        ' what the pass logged took its numbers from the counters: those numbers' rows go, the counters go back
        Dim aryTables As String()() = {New String() {"tbl_Calls", "tbl_CallAudit", "tbl_CallEscalations", "tbl_Actions"}, New String() {"tbl_Actions", "tbl_ActionAudit"}, New String() {"tbl_CallAudit", "tbl_ActionAudit", "tbl_CallAuditAttach"}}
        For i As Integer = 0 To aryCounters.Length - 1
            For Each strTable As String In aryTables(i)
                Scalar("DELETE FROM " & strTable & " WHERE " & aryCounters(i) & " > @p0 AND " & aryCounters(i) & " <= (SELECT " & aryCounters(i) & " FROM tbl_Counters WHERE RecID = 1)", aryCountersBefore(i))
            Next
            Scalar("UPDATE tbl_Counters SET " & aryCounters(i) & " = @p0 WHERE RecID = 1", aryCountersBefore(i))
        Next
        Scalar("UPDATE tbl_ServiceState SET CaldaLor = @p0 WHERE RecID = 1", objHeartbeat)
    End Sub

    Private Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Function NewID(table As String, column As String) As Integer
        Return CInt(Scalar("SELECT COALESCE(MAX(" & column & "), 0) + 1000 FROM " & table))
    End Function

    Private Sub RunOnce()
        aryCountersBefore = aryCounters.Select(Function(c) Scalar("SELECT " & c & " FROM tbl_Counters WHERE RecID = 1")).ToArray()
        objHeartbeat = Scalar("SELECT CaldaLor FROM tbl_ServiceState WHERE RecID = 1")
        Dim oScheduler As New Global.caldaLor.caldaLor
        oScheduler.OnStart()
        oScheduler.Process()
    End Sub

    <Fact>
    Public Sub DueScheduleLogsCallFromTemplateAndAdvances()
        Dim intScheduleID As Integer = Added("tbl_CallSchedules", "ScheduleID", NewID("tbl_CallSchedules", "ScheduleID"))
        Added("tbl_CallSchedules", "ScheduleID", intScheduleID + 1)
        Dim intTemplateID As Integer = CInt(Scalar("SELECT MIN(TemplateID) FROM tbl_CallTemplates WHERE Subject NOT IN ('', '[IGNORE]')"))
        Dim datDue As Date = Now.AddMinutes(-2)
        datDue = datDue.AddTicks(-(datDue.Ticks Mod TimeSpan.TicksPerSecond))
        ' daily, ends after 2 runs; a second schedule ends by a date before its next run
        Scalar("INSERT INTO tbl_CallSchedules (ScheduleID, ScheduleName, TemplateID, ScheduleStatus, EndDateStatus, NextDate, Repeat, RepeatCount, Frequency, Every, Weekdays) VALUES (@p0, 'test', @p1, 1, 2, @p2, 2, 0, 1, 1, 0)", intScheduleID, intTemplateID, datDue)
        Scalar("INSERT INTO tbl_CallSchedules (ScheduleID, ScheduleName, TemplateID, ScheduleStatus, EndDateStatus, EndDate, NextDate, Frequency, Every, Weekdays) VALUES (@p0, 'ended', @p1, 1, 3, @p2, @p3, 1, 1, 0)", intScheduleID + 1, intTemplateID, Now.AddHours(1), datDue)
        Dim strSubject As String = CStr(Scalar("SELECT Subject FROM tbl_CallTemplates WHERE TemplateID = @p0", intTemplateID))
        Dim intCalls As Integer = CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE Subject = @p0", strSubject))

        RunOnce()

        ' one call from each schedule (the due run of the ending one is inside its end date)
        Assert.Equal(intCalls + 2, CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE Subject = @p0", strSubject)))
        Assert.Equal(datDue.AddDays(1), CDate(Scalar("SELECT NextDate FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID)))
        Assert.Equal(1, CInt(Scalar("SELECT RepeatCount FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID)))
        Assert.True(CBool(Scalar("SELECT ScheduleStatus FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID)))
        ' the ending schedule logged its last run, advanced and was switched off
        Assert.False(CBool(Scalar("SELECT ScheduleStatus FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID + 1)))
        Assert.Equal(datDue.AddDays(1), CDate(Scalar("SELECT NextDate FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID + 1)))
        ' heartbeat
        Assert.True(Math.Abs(DateDiff(DateInterval.Second, Now, CDate(Scalar("SELECT CaldaLor FROM tbl_ServiceState WHERE RecID = 1")))) < 60)
    End Sub

    <Fact>
    Public Sub LastRunOfRepeatLimitSwitchesScheduleOff()
        Dim intScheduleID As Integer = Added("tbl_CallSchedules", "ScheduleID", NewID("tbl_CallSchedules", "ScheduleID"))
        Dim intTemplateID As Integer = CInt(Scalar("SELECT MIN(TemplateID) FROM tbl_CallTemplates WHERE Subject NOT IN ('', '[IGNORE]')"))
        Scalar("INSERT INTO tbl_CallSchedules (ScheduleID, ScheduleName, TemplateID, ScheduleStatus, EndDateStatus, NextDate, Repeat, RepeatCount, Frequency, Every, Weekdays) VALUES (@p0, 'last', @p1, 1, 2, @p2, 2, 1, 1, 1, 0)", intScheduleID, intTemplateID, Now.AddMinutes(-2))
        Dim strSubject As String = CStr(Scalar("SELECT Subject FROM tbl_CallTemplates WHERE TemplateID = @p0", intTemplateID))
        Dim intCalls As Integer = CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE Subject = @p0", strSubject))

        RunOnce()

        Assert.Equal(intCalls + 1, CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE Subject = @p0", strSubject)))
        Assert.False(CBool(Scalar("SELECT ScheduleStatus FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID)))
    End Sub

    <Fact>
    Public Sub ScheduleWithoutFrequencyLogsNothingAndMonthlyOffDayKeepsItsCount()
        Dim intScheduleID As Integer = Added("tbl_CallSchedules", "ScheduleID", NewID("tbl_CallSchedules", "ScheduleID"))
        Added("tbl_CallSchedules", "ScheduleID", intScheduleID + 1)
        Dim intTemplateID As Integer = CInt(Scalar("SELECT MIN(TemplateID) FROM tbl_CallTemplates WHERE Subject NOT IN ('', '[IGNORE]')"))
        Dim datDue As Date = Now.AddMinutes(-2)
        datDue = datDue.AddTicks(-(datDue.Ticks Mod TimeSpan.TicksPerSecond))
        ' monthly on another day than the due one, 1 of 3 runs done; then a schedule without a frequency
        Scalar("INSERT INTO tbl_CallSchedules (ScheduleID, ScheduleName, TemplateID, ScheduleStatus, EndDateStatus, NextDate, Repeat, RepeatCount, Frequency, Every, DayNum) VALUES (@p0, 'monthly', @p1, 1, 2, @p2, 3, 1, 3, 1, @p3)", intScheduleID, intTemplateID, datDue, If(datDue.Day = 1, 2, 1))
        Scalar("INSERT INTO tbl_CallSchedules (ScheduleID, ScheduleName, TemplateID, ScheduleStatus, NextDate) VALUES (@p0, 'no frequency', @p1, 1, @p2)", intScheduleID + 1, intTemplateID, datDue)
        Dim strSubject As String = CStr(Scalar("SELECT Subject FROM tbl_CallTemplates WHERE TemplateID = @p0", intTemplateID))
        Dim intCalls As Integer = CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE Subject = @p0", strSubject))

        RunOnce()

        Assert.Equal(intCalls + 1, CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE Subject = @p0", strSubject)))
        Assert.Equal(1, CInt(Scalar("SELECT RepeatCount FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID)))
        Assert.Equal(datDue, CDate(Scalar("SELECT NextDate FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID + 1)))
    End Sub

    <Theory>
    <InlineData("2026-12-14 09:00", "2026-12-16 09:00", True)>   ' Monday -> Wednesday, same week
    <InlineData("2026-12-18 09:00", "2026-12-28 09:00", False)>  ' Friday (not ticked) -> Monday two weeks on
    Public Sub WeeklyNextDateTakesNextTickedDay(fromDate As String, expected As String, canLog As Boolean)
        Dim blnDays(7) As Boolean
        blnDays(2) = True ' Monday
        blnDays(4) = True ' Wednesday
        Dim datNext As Date, blnCanLog As Boolean
        Call New Global.caldaLor.caldaLor().Calculate_Weekly_NextDate(CDate(fromDate), datNext, 2, blnDays, blnCanLog)
        Assert.Equal(CDate(expected), datNext)
        Assert.Equal(canLog, blnCanLog)
    End Sub

    <Theory>
    <InlineData(31, 0, 0, "2027-02-28 08:00")>  ' day 31 in February is its last day
    <InlineData(0, 5, 6, "2027-02-26 08:00")>   ' last Friday of February
    Public Sub MonthlyNextDate(dayNum As Integer, weekOfMonth As Integer, dayOfWeek As Integer, expected As String)
        Dim datNext As Date, blnCanLog As Boolean
        Call New Global.caldaLor.caldaLor().Calculate_Monthly_NextDate(CDate("2027-01-31 08:00"), datNext, weekOfMonth, dayOfWeek, 1, dayNum, blnCanLog)
        Assert.Equal(CDate(expected), datNext)
    End Sub

    <Fact>
    Public Sub DormantCallAndTaskAreReopenedWithAuditAndNotification()
        Dim intCallID As Integer = Added("tbl_Calls", "CallID", NewID("tbl_Calls", "CallID"))
        Dim intTaskID As Integer = Added("tbl_Actions", "TaskID", NewID("tbl_Actions", "TaskID"))
        Scalar("INSERT INTO tbl_Calls (CallID, CallPID, SiteID, QueueID, CallStatusID, DateEntered, LastUpdated, DueDate, Subject, Description, PriorityID, HDUserID, UserID) VALUES (@p0, @p0, 1, 1, 8, @p1, @p1, @p1, 'dormant call', 'wake up', 1, 1, 1)", intCallID, Now.AddHours(-1))
        Scalar("INSERT INTO tbl_Actions (TaskID, RecordID, RecordTypeID, CallID, SiteID, ActionStatusID, NotificationWhenLogged, DateEntered, LastUpdated, DueDate, ActionTitle, ActionDescription, AssignedToEmail, HDUserID) VALUES (@p0, @p1, 1, @p1, 1, 9, 1, @p2, @p2, @p2, 'dormant task', 'wake up', 'user1@example.local', 1)", intTaskID, intCallID, Now.AddHours(-1))

        RunOnce()

        Assert.Equal(1, CInt(Scalar("SELECT CallStatusID FROM tbl_Calls WHERE CallID = @p0", intCallID)))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAudit WHERE CallID = @p0 AND ActionID = 17", intCallID)))
        Assert.Equal(4, CInt(Scalar("SELECT ActionStatusID FROM tbl_Actions WHERE TaskID = @p0", intTaskID)))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_ActionAudit WHERE TaskID = @p0 AND ActionID = 55", intTaskID)))
        ' the task notification is queued for obnoTia (audit 74 with SendMail) and the request cleared
        Assert.Equal("user1@example.local", CStr(Scalar("SELECT MailTo FROM tbl_ActionAudit WHERE TaskID = @p0 AND ActionID = 74 AND SendMail = 1", intTaskID)))
        Assert.Equal(0, CInt(Scalar("SELECT NotificationWhenLogged FROM tbl_Actions WHERE TaskID = @p0", intTaskID)))
    End Sub

    <Fact>
    Public Sub ScheduledReportIsComputedAndQueuedAsMailAttachedOrInline()
        ' the report lists its own row (the schedule's parameter names it); export 4 is attached as .pdf, 0 is inline
        Dim strDefinition As String = "<ReportDefinition><Report><Title>Own row</Title><Query>SELECT ReportName, MailTo FROM tbl_Reports WHERE ReportID = [ID]</Query></Report></ReportDefinition>"
        Dim intReportID As Integer = NewID("tbl_Reports", "ReportID")
        Dim intScheduleID As Integer = NewID("tbl_ReportSchedules", "ScheduleID")
        For Each objReport In {Tuple.Create(0, "Open calls/week", "4"), Tuple.Create(1, "Inline calls", "0")}
            Dim intID As Integer = Added("tbl_Reports", "ReportID", intReportID + objReport.Item1)
            Scalar("INSERT INTO tbl_Reports (ReportID, ReportName, Report, Frequency, Every, Weekdays, EndDateStatus, MailTo, ReportParameters, ExportReportAs) VALUES (@p0, @p1, @p2, 1, 7, 0, 1, 'user1@example.local', @p3, @p4)", intID, objReport.Item2, strDefinition, "id=" & intID, objReport.Item3)
            Scalar("INSERT INTO tbl_ReportSchedules (ScheduleID, ReportID, ScheduleStatus, NextDate, RepeatCount) VALUES (@p0, @p1, 1, @p2, 0)", Added("tbl_ReportSchedules", "ScheduleID", intScheduleID + objReport.Item1), intID, Now.AddMinutes(-2))
        Next

        RunOnce()

        Dim intActionCount As Integer = CInt(Scalar("SELECT MAX(ActionCount) FROM tbl_CallAudit WHERE ActionID = -54 AND SendMail = 1 AND MailTo = 'user1@example.local' AND Subject LIKE 'Open_calls_week%'"))
        Dim strAttached As String = Text.Encoding.UTF8.GetString(CType(Scalar("SELECT FileObject FROM tbl_CallAuditAttach WHERE ActionCount = @p0 AND Filename = 'Open_calls_week.pdf'", intActionCount), Byte()))
        Assert.Contains("<tr><td>Open calls/week</td><td>user1@example.local</td></tr>", strAttached)
        ' replicated to this site: bit 2 ^ SiteID
        Assert.Equal(CInt(2 ^ CInt(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = 'siteid'"))), CInt(Scalar("SELECT SysReplication FROM tbl_CallAuditAttach WHERE ActionCount = @p0", intActionCount)))
        Assert.True(CDate(Scalar("SELECT NextDate FROM tbl_ReportSchedules WHERE ScheduleID = @p0", intScheduleID)) > Now.AddDays(6))
        intActionCount = CInt(Scalar("SELECT MAX(ActionCount) FROM tbl_CallAudit WHERE ActionID = -54 AND SendMail = 1 AND Subject LIKE 'Inline_calls%'"))
        Assert.Contains("<tr><td>Inline calls</td><td>user1@example.local</td></tr>", CStr(Scalar("SELECT Notes FROM tbl_CallAudit WHERE ActionCount = @p0", intActionCount)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAuditAttach WHERE ActionCount = @p0", intActionCount)))
    End Sub

    <Fact>
    Public Sub ReportWithoutNameOrEndingBeforeItsNextRunIsStillSent()
        ' the first report has no name; the second ends by a date between this run and its next, so this run is its last
        Dim intReportID As Integer = NewID("tbl_Reports", "ReportID")
        Dim intScheduleID As Integer = NewID("tbl_ReportSchedules", "ScheduleID")
        For i As Integer = 0 To 1
            Scalar("INSERT INTO tbl_Reports (ReportID, ReportName, Frequency, Every, Weekdays, EndDateStatus, EndDate, MailTo, ExportReportAs) VALUES (@p0, @p1, 1, 1, 0, @p2, @p3, @p4, '0')", Added("tbl_Reports", "ReportID", intReportID + i), If(i = 0, DBNull.Value, CObj("Ending")), 1 + 2 * i, Now.AddHours(1), "report" & (intReportID + i) & "@example.local")
            Scalar("INSERT INTO tbl_ReportSchedules (ScheduleID, ReportID, ScheduleStatus, NextDate, RepeatCount) VALUES (@p0, @p1, 1, @p2, 0)", Added("tbl_ReportSchedules", "ScheduleID", intScheduleID + i), intReportID + i, Now.AddMinutes(-2))
        Next

        RunOnce()

        For i As Integer = 0 To 1
            Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAudit WHERE ActionID = -54 AND MailTo = @p0", "report" & (intReportID + i) & "@example.local")))
            Assert.True(CDate(Scalar("SELECT NextDate FROM tbl_ReportSchedules WHERE ScheduleID = @p0", intScheduleID + i)) > Now.AddHours(20))
        Next
        Assert.False(CBool(Scalar("SELECT ScheduleStatus FROM tbl_ReportSchedules WHERE ScheduleID = @p0", intScheduleID + 1)))
    End Sub

    <Fact>
    Public Sub ReportThatCannotBeFetchedIsStillMailedWithNotice()
        Dim intReportID As Integer = Added("tbl_Reports", "ReportID", NewID("tbl_Reports", "ReportID"))
        Scalar("INSERT INTO tbl_Reports (ReportID, ReportName, Frequency, Every, Weekdays, EndDateStatus, MailTo, ExportReportAs) VALUES (@p0, 'Unreachable', 1, 1, 0, 1, 'user1@example.local', '4')", intReportID)
        Scalar("INSERT INTO tbl_ReportSchedules (ScheduleID, ReportID, ScheduleStatus, NextDate, RepeatCount) VALUES (@p0, @p1, 1, @p2, 0)", Added("tbl_ReportSchedules", "ScheduleID", NewID("tbl_ReportSchedules", "ScheduleID")), intReportID, Now.AddMinutes(-2))

        RunOnce() ' the report has no definition: the report page answers 404

        Dim intActionCount As Integer = CInt(Scalar("SELECT MAX(ActionCount) FROM tbl_CallAudit WHERE ActionID = -54 AND Subject LIKE 'Unreachable%'"))
        Dim strNotes As String = CStr(Scalar("SELECT Notes FROM tbl_CallAudit WHERE ActionCount = @p0", intActionCount))
        Assert.Contains("Unable to download report", strNotes)
        Assert.Contains("(404)", strNotes)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAuditAttach WHERE ActionCount = @p0", intActionCount)))
    End Sub

End Class
