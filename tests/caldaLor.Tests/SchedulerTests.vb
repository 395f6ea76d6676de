Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Net

' One pass of the scheduler (caldaLor.Process, as its timer runs it) against the installed database.
Public Class SchedulerTests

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

    Private Shared Sub RunOnce()
        Dim oScheduler As New Global.caldaLor.caldaLor
        oScheduler.OnStart()
        oScheduler.Process()
    End Sub

    <Fact>
    Public Sub DueScheduleLogsCallFromTemplateAndAdvances()
        Dim intScheduleID As Integer = NewID("tbl_CallSchedules", "ScheduleID")
        Dim intTemplateID As Integer = CInt(Scalar("SELECT MIN(TemplateID) FROM tbl_CallTemplates WHERE Subject <> ''"))
        Dim datDue As Date = Now.AddMinutes(-2)
        datDue = datDue.AddTicks(-(datDue.Ticks Mod TimeSpan.TicksPerSecond))
        ' daily, ends after 2 runs; a second schedule ends by a date before its next run
        Scalar("INSERT INTO tbl_CallSchedules (ScheduleID, ScheduleName, TemplateID, ScheduleStatus, EndDateStatus, NextDate, Repeat, RepeatCount, Frequency, Every, Weekdays) VALUES (@p0, 'test', @p1, 1, 2, @p2, 2, 0, 1, 1, 0)", intScheduleID, intTemplateID, datDue)
        Scalar("INSERT INTO tbl_CallSchedules (ScheduleID, ScheduleName, TemplateID, ScheduleStatus, EndDateStatus, EndDate, NextDate, Frequency, Every, Weekdays) VALUES (@p0, 'ended', @p1, 1, 3, @p2, @p3, 1, 1, 0)", intScheduleID + 1, intTemplateID, Now.AddHours(1), datDue)
        Dim strSubject As String = CStr(Scalar("SELECT Subject FROM tbl_CallTemplates WHERE TemplateID = @p0", intTemplateID))
        Dim intCalls As Integer = CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE Subject = @p0", strSubject))

        RunOnce()

        ' one call from the template (the ended schedule logs none)
        Assert.Equal(intCalls + 1, CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE Subject = @p0", strSubject)))
        Assert.Equal(datDue.AddDays(1), CDate(Scalar("SELECT NextDate FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID)))
        Assert.Equal(1, CInt(Scalar("SELECT RepeatCount FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID)))
        Assert.True(CBool(Scalar("SELECT ScheduleStatus FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID)))
        ' the ended schedule logged nothing, kept its date and was switched off
        Assert.False(CBool(Scalar("SELECT ScheduleStatus FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID + 1)))
        Assert.Equal(datDue, CDate(Scalar("SELECT NextDate FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID + 1)))
        ' heartbeat
        Assert.True(Math.Abs(DateDiff(DateInterval.Second, Now, CDate(Scalar("SELECT CaldaLor FROM tbl_ServiceState WHERE RecID = 1")))) < 60)
    End Sub

    <Fact>
    Public Sub LastRunOfRepeatLimitSwitchesScheduleOff()
        Dim intScheduleID As Integer = NewID("tbl_CallSchedules", "ScheduleID")
        Dim intTemplateID As Integer = CInt(Scalar("SELECT MIN(TemplateID) FROM tbl_CallTemplates WHERE Subject <> ''"))
        Scalar("INSERT INTO tbl_CallSchedules (ScheduleID, ScheduleName, TemplateID, ScheduleStatus, EndDateStatus, NextDate, Repeat, RepeatCount, Frequency, Every, Weekdays) VALUES (@p0, 'last', @p1, 1, 2, @p2, 2, 1, 1, 1, 0)", intScheduleID, intTemplateID, Now.AddMinutes(-2))
        Dim strSubject As String = CStr(Scalar("SELECT Subject FROM tbl_CallTemplates WHERE TemplateID = @p0", intTemplateID))
        Dim intCalls As Integer = CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE Subject = @p0", strSubject))

        RunOnce()

        Assert.Equal(intCalls + 1, CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE Subject = @p0", strSubject)))
        Assert.False(CBool(Scalar("SELECT ScheduleStatus FROM tbl_CallSchedules WHERE ScheduleID = @p0", intScheduleID)))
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
        Dim intCallID As Integer = NewID("tbl_Calls", "CallID")
        Dim intTaskID As Integer = NewID("tbl_Actions", "TaskID")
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
    Public Sub ScheduledReportIsFetchedAndQueuedAsMailWithAttachment()
        Dim intReportID As Integer = NewID("tbl_Reports", "ReportID")
        Dim intScheduleID As Integer = NewID("tbl_ReportSchedules", "ScheduleID")
        Scalar("INSERT INTO tbl_Reports (ReportID, ReportName, Frequency, Every, Weekdays, EndDateStatus, MailTo, ExportReportAs) VALUES (@p0, 'Open calls/week', 1, 7, 0, 1, 'user1@example.local', '4')", intReportID)
        Scalar("INSERT INTO tbl_ReportSchedules (ScheduleID, ReportID, ScheduleStatus, NextDate, RepeatCount) VALUES (@p0, @p1, 1, @p2, 0)", intScheduleID, intReportID, Now.AddMinutes(-2))
        Dim strRequested As String = ""
        Dim bytReport As Byte() = Text.Encoding.ASCII.GetBytes("%PDF-1.4 report " & intReportID)

        Using listener As New HttpListener
            listener.Prefixes.Add("http://127.0.0.1:18089/")
            listener.Start()
            listener.BeginGetContext(Sub(ar)
                                         Dim ctx As HttpListenerContext = listener.EndGetContext(ar)
                                         strRequested = ctx.Request.Url.PathAndQuery
                                         ctx.Response.OutputStream.Write(bytReport, 0, bytReport.Length)
                                         ctx.Response.Close()
                                     End Sub, Nothing)
            RunOnce()
        End Using

        Assert.Equal("/report.aspx?reportid=" & intReportID & "&export=4", strRequested)
        Dim intActionCount As Integer = CInt(Scalar("SELECT MAX(ActionCount) FROM tbl_CallAudit WHERE ActionID = -54 AND SendMail = 1 AND MailTo = 'user1@example.local'"))
        Assert.Contains("Open_calls_week", CStr(Scalar("SELECT Subject FROM tbl_CallAudit WHERE ActionCount = @p0", intActionCount)))
        Assert.Equal(bytReport, CType(Scalar("SELECT FileObject FROM tbl_CallAuditAttach WHERE ActionCount = @p0 AND Filename = 'Open_calls_week.pdf'", intActionCount), Byte()))
        ' replicated to this site: bit 2 ^ SiteID
        Assert.Equal(CInt(2 ^ CInt(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = 'siteid'"))), CInt(Scalar("SELECT SysReplication FROM tbl_CallAuditAttach WHERE ActionCount = @p0", intActionCount)))
        Assert.True(CDate(Scalar("SELECT NextDate FROM tbl_ReportSchedules WHERE ScheduleID = @p0", intScheduleID)) > Now.AddDays(6))
    End Sub

    <Fact>
    Public Sub ReportThatCannotBeFetchedIsStillMailedWithNotice()
        Dim intReportID As Integer = NewID("tbl_Reports", "ReportID")
        Scalar("INSERT INTO tbl_Reports (ReportID, ReportName, Frequency, Every, Weekdays, EndDateStatus, MailTo, ExportReportAs) VALUES (@p0, 'Unreachable', 1, 1, 0, 1, 'user1@example.local', '4')", intReportID)
        Scalar("INSERT INTO tbl_ReportSchedules (ScheduleID, ReportID, ScheduleStatus, NextDate, RepeatCount) VALUES (@p0, @p1, 1, @p2, 0)", NewID("tbl_ReportSchedules", "ScheduleID"), intReportID, Now.AddMinutes(-2))

        RunOnce() ' nothing listens on the report URL

        Dim intActionCount As Integer = CInt(Scalar("SELECT MAX(ActionCount) FROM tbl_CallAudit WHERE ActionID = -54 AND Subject LIKE 'Unreachable%'"))
        Assert.Contains("Unable to download report", CStr(Scalar("SELECT Notes FROM tbl_CallAudit WHERE ActionCount = @p0", intActionCount)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tbl_CallAuditAttach WHERE ActionCount = @p0", intActionCount)))
    End Sub

End Class
