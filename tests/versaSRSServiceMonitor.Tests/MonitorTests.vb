Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MimeKit

' The monitor's Process (as its timer calls it) against the heartbeats in the installed database;
' its mails go through the local SMTP server to user1@example.local (EmailTemplates.xml).
Public Class MonitorTests
    Implements IDisposable

    Private Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' the heartbeats a test changes, put back after it with the mails it finds and the log it writes removed
    Private ReadOnly state As Object() = {Scalar("SELECT CaldaLor FROM tbl_ServiceState WHERE RecID = 1"), Scalar("SELECT CaldaLorRestart FROM tbl_ServiceState WHERE RecID = 1"), Scalar("SELECT VersaSRSServiceMonitor FROM tbl_ServiceState WHERE RecID = 1")}
    Private ReadOnly found As New List(Of UniqueId)

    Public Sub Dispose() Implements IDisposable.Dispose
        Scalar("UPDATE tbl_ServiceState SET CaldaLor = @p0, CaldaLorRestart = @p1, VersaSRSServiceMonitor = @p2 WHERE RecID = 1", state)
        File.Delete(Path.Combine(LogFolder, "caldaLorLog_test.bak"))
        Using client As New ImapClient()
            client.Connect("127.0.0.1", 143, MailKit.Security.SecureSocketOptions.None)
            client.Authenticate("user1", "user1")
            client.Inbox.Open(FolderAccess.ReadWrite)
            client.Inbox.AddFlags(found, MessageFlags.Deleted, True)
            client.Inbox.Expunge(found)
        End Using
    End Sub

    Private Shared ReadOnly Property LogFolder As String
        Get
            Return CStr(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = 'tempfolder'"))
        End Get
    End Property

    ' Runs fn and returns what the monitor wrote to its log meanwhile.
    Private Shared Function LogOf(fn As Action) As String
        Dim strLog As String = Path.Combine(LogFolder, "VersaSRSServiceMonitorLog.txt")
        Dim lngStart As Long = If(File.Exists(strLog), New FileInfo(strLog).Length, 0)
        fn()
        Using fs As New FileStream(strLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), sr As New StreamReader(fs)
            fs.Seek(If(fs.Length >= lngStart, lngStart, 0), SeekOrigin.Begin)
            Return sr.ReadToEnd()
        End Using
    End Function

    ' The newest mail to user1 whose subject holds the text and that came after the given time.
    Private Function FindMail(subjectText As String, after As DateTimeOffset) As MimeMessage
        Dim until As Date = Now.AddSeconds(15)
        Do
            Using client As New ImapClient()
                client.Connect("127.0.0.1", 143, MailKit.Security.SecureSocketOptions.None)
                client.Authenticate("user1", "user1")
                client.Inbox.Open(FolderAccess.ReadOnly)
                For Each uid In client.Inbox.Search(SearchQuery.SubjectContains(subjectText)).Reverse()
                    Dim oMessage As MimeMessage = client.Inbox.GetMessage(uid)
                    If oMessage.Date >= after.AddSeconds(-1) Then found.Add(uid) : Return oMessage
                Next
            End Using
            If Now > until Then Return Nothing
            Threading.Thread.Sleep(500)
        Loop
    End Function

    Private Shared Function NewMonitor() As Global.versaSRSServiceMonitor.MonitorServices
        Dim oMonitor As New Global.versaSRSServiceMonitor.MonitorServices
        oMonitor.Initialise()
        Return oMonitor
    End Function

    <Fact>
    Public Sub StalledServiceIsRestartedThroughServiceControllerAndRecoveryMailed()
        Dim oMonitor = NewMonitor()
        Scalar("UPDATE tbl_ServiceState SET CaldaLor = @p0, CaldaLorRestart = 0 WHERE RecID = 1", Now.AddHours(-1))

        Dim strLog As String = LogOf(AddressOf oMonitor.Process)

        Assert.Contains("CheckTimeStamp: Outside Threshold", strLog)
        Assert.Contains("Number of consecutive errors for caldaLor: 1", strLog)
        ' the restart goes to the Service Control Manager, which Mono does not have
        Assert.Contains("Method RestartService Failed", strLog)
        ' the monitor's own heartbeat
        Assert.True(Math.Abs(DateDiff(DateInterval.Second, Now, CDate(Scalar("SELECT VersaSRSServiceMonitor FROM tbl_ServiceState WHERE RecID = 1")))) < 60)

        ' the service writes its heartbeat again: the next pass mails that it recovered
        Dim datSent As DateTimeOffset = DateTimeOffset.Now
        Scalar("UPDATE tbl_ServiceState SET CaldaLor = @p0 WHERE RecID = 1", Now)
        oMonitor.Process()
        Dim oMail As MimeMessage = FindMail("Service alert: caldaLor", datSent)
        Assert.NotNull(oMail)
        Assert.Contains("caldaLor is running again", oMail.HtmlBody)
    End Sub

    <Fact>
    Public Sub AlertMailCarriesTailOfServiceLog()
        Dim oMonitor = NewMonitor()
        File.WriteAllText(Path.Combine(LogFolder, "caldaLorLog_test.bak"), String.Join(vbCrLf, Enumerable.Range(1, 40).Select(Function(i) "caldaLor line " & i)) & vbCrLf)
        Dim datSent As DateTimeOffset = DateTimeOffset.Now

        Assert.True(oMonitor.SendEmailAlert(3, 1009))

        Dim oMail As MimeMessage = FindMail("Service alert: caldaLor", datSent)
        Assert.Contains("Service Is Not Running - Force Restart", oMail.HtmlBody)
        Assert.Contains("caldaLor line 40", oMail.HtmlBody)
        Assert.DoesNotContain("caldaLor line 10<", oMail.HtmlBody)
    End Sub

    <Fact>
    Public Sub AlertMailCarriesAShortServiceLogWhole()
        Dim oMonitor = NewMonitor()
        File.WriteAllText(Path.Combine(LogFolder, "caldaLorLog_test.bak"), "caldaLor line 1" & vbCrLf & "caldaLor line 2" & vbCrLf)
        Dim datSent As DateTimeOffset = DateTimeOffset.Now

        Assert.True(oMonitor.SendEmailAlert(3, 1009))

        Assert.Contains("caldaLor line 1", FindMail("Service alert: caldaLor", datSent).HtmlBody)
    End Sub

    <Fact>
    Public Sub PassAfterAFailedPassStillRuns()
        Dim oMonitor = NewMonitor()
        ' a malformed mail template makes the due statistics mail throw
        Dim strTemplate As String = Path.GetTempFileName()
        File.WriteAllText(strTemplate, "<broken")
        GetType(Global.versaSRSServiceMonitor.MonitorServices).GetField("strMailTemplate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(oMonitor, strTemplate)
        Threading.Thread.Sleep(2500) ' EmailStatistics is 1 second

        Dim exFirst As Exception = Record.Exception(AddressOf oMonitor.Process)
        Dim exSecond As Exception = Record.Exception(AddressOf oMonitor.Process)
        File.Delete(strTemplate)

        Assert.NotNull(exFirst)
        Assert.NotNull(exSecond) ' the second pass ran too
    End Sub

    <Fact>
    Public Sub StatisticsMailIsSentWhenDue()
        Dim oMonitor = NewMonitor()
        Threading.Thread.Sleep(2500) ' EmailStatistics is 1 second
        Dim datSent As DateTimeOffset = DateTimeOffset.Now

        oMonitor.Process()

        Dim oMail As MimeMessage = FindMail("versaSRS service statistics", datSent)
        Assert.NotNull(oMail)
        Assert.Contains("DateTime Stamp for caldaLor", oMail.HtmlBody)
    End Sub

    <Fact>
    Public Sub ConfiguredServiceNameIsSetBeforeTheServiceRuns()
        ' ServiceBase.Run (and mono-service -n:) takes the service by the name it has once built;
        ' App.config's CustomServiceName is versaSRSServiceMonitor, the designer's VersaSRSServiceMonitor
        Using oService As New Global.versaSRSServiceMonitor.Service1
            Assert.Equal("versaSRSServiceMonitor", oService.ServiceName)
        End Using
    End Sub

End Class
