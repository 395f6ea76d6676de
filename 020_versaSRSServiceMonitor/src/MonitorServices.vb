' Watches heartbeat timestamps that other Windows services write to SQL Server, restarts services
' whose stamp has gone stale or which are not running, and mails alert, recovery and periodic
' statistics messages built from an XML template file. Initialise must run first, since it fills
' every setting the other methods read; it returns the polling interval. After that, each Process
' call runs CheckServices, writes the monitor's own heartbeat with UpdateDTStamp and, when the
' statistics interval has passed, adds IIS pool, SQL Server and disk figures and mails them.
' CheckServices drives the per-service helpers through the shared _intErrorCode field: the check
' helpers clear it on entry and set a 1000-series code on failure, and the caller reads it
' straight afterwards to choose its next step. Arrays indexed by service ID count errors, healthy
' passes and final restarts, and together they decide when restarts stop and when they may resume.
Imports System
Imports System.Xml
Imports System.Data
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Diagnostics
Imports System.Diagnostics.Process
Imports System.Management
Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports AlreRen.belroLor.Library
Imports Quiksoft.EasyMail.SMTP

''' <summary>
''' Checks the heartbeat stamps in tbl_ServiceState and tbl_VCRMServiceState, restarts stalled or
''' stopped services and sends template mails. Service IDs used throughout: 1 dalvaRia, 2
''' obnoTia, 3 caldaLor, 4 versaSRSReplication, 5 versaCRMMailIn, 6
''' versaCRMMailOut. CheckServices never checks ID 4.
''' </summary>
Public Class MonitorServices

    ''' <summary>
    ''' Status code of the last helper that wrote it. Zero means no error, and GetErrorByErrorCode
    ''' turns the other values into the text used in alert mails.
    ''' </summary>
    Private _intErrorCode As Integer = 0
    ''' <summary>
    ''' Apart from the property setter, only Initialise writes this field, and it sets it to False.
    ''' </summary>
    Private _blnCriticalError As Boolean = False
    ''' <summary>
    ''' Read from the SqlServerConnectionString entry. Every database call in this class uses it,
    ''' and GlobalSettings receives it before loading.
    ''' </summary>
    Private strConnect As String = String.Empty
    ''' <summary>
    ''' Has three slots, 0 to 2. Initialise fills slots 0 and 1 from global settings and slot 2
    ''' keeps Nothing. The whole array is passed to SendEmailObject by both mail senders.
    ''' </summary>
    Private strSMTPServers(2) As String
    Private intSMTPPort As Integer = 0
    Private intSMTPTimeout As Integer = 0
    Private intSMTPAuthenticationMode As Integer = 0
    ''' <summary>
    ''' Value passed to SendEmailObject as its retry count. It is the configured retries plus one,
    ''' or 1 when the configured value is zero or less.
    ''' </summary>
    Private intNumSMTPRetries As Integer = 0
    Private strSMTPAccount As String = String.Empty
    Private strSMTPPassword As String = String.Empty
    Private strSMTPDateHeaderFormat As String = String.Empty
    Private strSMTPDateHeaderTimeZone As String = String.Empty
    Private intSMTPSSLTLS As Integer = 0
    Private blnSMTPStartTLS As Boolean = False
    Private strMailFrom As String = String.Empty
    ''' <summary>
    ''' Folder searched for the monitored services' .bak log files when an alert is built. It ends
    ''' in a backslash whenever it is not empty.
    ''' </summary>
    Private strServicesLogFolder As String = String.Empty
    Private strLogFolder As String = String.Empty
    ''' <summary>
    ''' Full path of the monitor's own log file. When TempFolder is empty this is a bare file name,
    ''' resolved against the process's current directory.
    ''' </summary>
    Private strDebugLogFileName As String = String.Empty
    ''' <summary>
    ''' Path of the XML template file. When the file does not exist, the senders fall back to
    ''' EmailTemplates.xml in the application base directory.
    ''' </summary>
    Private strMailTemplate As String = String.Empty
    Private intLogRetentionDays As Integer = 0
    ''' <summary>
    ''' Polling interval. Initialise converts it to milliseconds before returning it.
    ''' </summary>
    Private intRefreshRate As Integer = 0
    Private intMaxFileSize As Integer = 0
    ''' <summary>
    ''' Age in seconds at which CheckTimeStamp calls a heartbeat stale. It defaults to 300.
    ''' </summary>
    Private intServiceThreshold As Integer = 0
    ''' <summary>
    ''' RestartService restarts through its first branch only while a service's error count, after
    ''' the increment, is below this value.
    ''' </summary>
    Private intMaxErrorThreshold As Integer = 0
    ''' <summary>
    ''' Number of healthy passes a service needs before its error count and final-restart mark are
    ''' cleared.
    ''' </summary>
    Private intErrorThresholdReset As Integer = 0
    ''' <summary>
    ''' Error count per service ID, with index 0 never used. RestartService increments it, a forced
    ''' restart sets it to zero, and enough healthy passes clear it.
    ''' </summary>
    Private intServiceErrors(8) As Integer
    ''' <summary>
    ''' Healthy passes per service ID since the last clear. Failures do not reset it; only reaching
    ''' the limit or Initialise does.
    ''' </summary>
    Private intServiceErrorsThresholdReset(8) As Integer
    ''' <summary>
    ''' Set to 1 once the one-off final restart has been made for a service ID. While it is 1,
    ''' RestartService makes no further restarts for that ID.
    ''' </summary>
    Private intFinalRestartStatus(8) As Integer
    ''' <summary>
    ''' Age in seconds after which one last restart is allowed beyond ErrorThreshold. It is -1 when
    ''' the setting is not numeric, and any value of zero or less turns the final restart off.
    ''' </summary>
    Private intFinalRestart As Integer = 0
    ''' <summary>
    ''' Initialise sets this to the start time, so the first statistics mail comes one interval
    ''' after start-up rather than on the first pass.
    ''' </summary>
    Private datStatisticsLastEmailed As Date = Nothing
    ''' <summary>
    ''' Statistics mail interval in seconds. Zero turns off both the mail and the collection of
    ''' lines into strStatisticsMessage.
    ''' </summary>
    Private intEmailStatistics As Integer = 0
    ''' <summary>
    ''' Log lines gathered during the current pass for the statistics mail. Process empties it at
    ''' the start of each pass.
    ''' </summary>
    Private strStatisticsMessage As String = String.Empty
    Private blnLogMemoryUsage As Boolean = False
    Private blnLogDiskUsage As Boolean = False
    ''' <summary>
    ''' True unless the setting is exactly "0". The same appSettings key also holds the
    ''' comma-separated list of pool names that ShowApplicationPoolUsage reports.
    ''' </summary>
    Private blnLogApplicationPoolUsage As Boolean = False
    ''' <summary>
    ''' Percentage of used space at or above which a disk is reported as WARNING. The critical
    ''' threshold on the next line is tested first.
    ''' </summary>
    Private dblDiskSpaceThresholdWarning As Double = 0
    Private dblDiskSpaceThresholdCritical As Double = 0
    ''' <summary>
    ''' Number of trailing lines of a service's log placed into a failure alert. Zero sends the
    ''' whole log as an attachment instead.
    ''' </summary>
    Private intNumLinesMessage As Integer = 0
    ''' <summary>
    ''' Guards against overlapping passes. Process sets it while a pass runs and clears it in
    ''' Finally.
    ''' </summary>
    Private blnServiceProcessState As Boolean = False

    ' Flag For Tracking Service State
    Private blnDalvaRiaFailed As Boolean = False
    ''' <summary>
    ''' Like the dalvaRia flag above, these per-service flags are set and cleared only inside
    ''' CheckServices, using the results of RestartService and SendEmailAlert.
    ''' </summary>
    Private blnObnoTiaFailed As Boolean = False
    Private blnCaldaLorFailed As Boolean = False
    Private blnVersaSRSReplicationFailed As Boolean = False

    Private blnVersaCRMMailInFailed As Boolean = False
    Private blnVersaCRMMailOutFailed As Boolean = False

    Private blnVersaAssetsAgentFailed As Boolean = False
    Private blnVersa3CXServerFailed As Boolean = False

    ' If versaSRS Service Doesn't Auto Recover Then Restart the Service
    Private blnRestartFailedService As Boolean = False
    ''' <summary>
    ''' Display names read from appSettings. When one is set, it replaces the built-in name both in
    ''' ServiceController and WMI matching and in mail text.
    ''' </summary>
    Private strdalvaRiaServiceName As String = String.Empty
    Private strobnoTiaServiceName As String = String.Empty
    Private strcaldaLorServiceName As String = String.Empty
    Private strversaCRMMailInServiceName As String = String.Empty
    Private strversaCRMMailOutServiceName As String = String.Empty

    Private strVersaAssetsAgentServiceName As String = String.Empty
    Private strVersa3CXServerServiceName As String = String.Empty

    ''' <summary>
    ''' Copied into DBTools.DBDateFormat during Initialise.
    ''' </summary>
    Private strAppDBDateFormat As String = String.Empty

    ''' <summary>
    ''' Shared by every instance of the class. LoadGlobalSettings fills it in Initialise, and
    ''' TempFolder, the log limits and the SMTP values are read from it.
    ''' </summary>
    Private Shared oGlobalSettings As New GlobalSettings

    Public ReadOnly Property AsmName() As String
        Get
            ' Reflection over the running assembly, so the value describes the assembly that
            ' contains this class, not the host program.
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Name.ToString
        End Get
    End Property

    Public ReadOnly Property AsmFQName() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.FullName.ToString
        End Get
    End Property

    Public ReadOnly Property CodeBase() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.CodeBase
        End Get
    End Property

    Public ReadOnly Property Copyright() As String
        Get
            ' Reads the first AssemblyCopyrightAttribute. Indexing attributes(0) throws
            ' IndexOutOfRangeException when the assembly carries none; Company, Description,
            ' Product and Title below work the same way.
            Dim attributes() As Object = _
                System.Reflection.Assembly.GetExecutingAssembly. _
                    GetCustomAttributes( _
                        GetType(System.Reflection.AssemblyCopyrightAttribute), False)
            With CType(attributes(0), System.Reflection.AssemblyCopyrightAttribute)
                Return .Copyright
            End With
        End Get
    End Property

    Public ReadOnly Property Company() As String
        Get
            Dim attributes() As Object = _
                System.Reflection.Assembly.GetExecutingAssembly. _
                    GetCustomAttributes( _
                        GetType(System.Reflection.AssemblyCompanyAttribute), False)
            With CType(attributes(0), System.Reflection.AssemblyCompanyAttribute)
                Return .Company
            End With
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Dim attributes() As Object = _
                System.Reflection.Assembly.GetExecutingAssembly. _
                    GetCustomAttributes( _
                        GetType(System.Reflection.AssemblyDescriptionAttribute), False)
            With CType(attributes(0), System.Reflection.AssemblyDescriptionAttribute)
                Return .Description
            End With
        End Get
    End Property

    Public ReadOnly Property Product() As String
        Get
            Dim attributes() As Object = _
                System.Reflection.Assembly.GetExecutingAssembly. _
                    GetCustomAttributes( _
                        GetType(System.Reflection.AssemblyProductAttribute), False)
            With CType(attributes(0), System.Reflection.AssemblyProductAttribute)
                Return .Product
            End With
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Dim attributes() As Object = _
                System.Reflection.Assembly.GetExecutingAssembly. _
                    GetCustomAttributes( _
                        GetType(System.Reflection.AssemblyTitleAttribute), False)
            With CType(attributes(0), System.Reflection.AssemblyTitleAttribute)
                Return .Title
            End With
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            ' Included in the start-up line that Initialise writes to the log.
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
        End Get
    End Property

    ''' <summary>
    ''' Because helpers overwrite the shared field, a read from outside reflects whichever helper
    ''' ran last.
    ''' </summary>
    Public Property ErrorCode() As Integer
        Get
            Return _intErrorCode
        End Get
        Set(ByVal Value As Integer)
            _intErrorCode = Value
        End Set
    End Property

    Public Property CriticalError() As Boolean
        Get
            Return _blnCriticalError
        End Get
        Set(ByVal Value As Boolean)
            _blnCriticalError = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads configuration and global settings, resets every per-service counter and returns the
    ''' refresh interval in milliseconds. AppSettingsReader.GetValue throws when a key is absent, so
    ''' this method throws unless all of these exist in appSettings: Refresh, RestartFailedService,
    ''' ErrorThreshold, ErrorThresholdReset, ServiceThreshold, FinalRestart, MailFrom, MailTemplate, EmailStatistics,
    ''' LogApplicationPoolUsage, LogDiskUsage, LogMemoryUsage and NumLinesMessage. The connection
    ''' string SqlServerConnectionString must also exist.
    ''' </summary>
    Public Function Initialise() As Integer

        'Load the settings from XML file
        Dim AppReader As New System.Configuration.AppSettingsReader

        ' Initialise - Get Settings
        strConnect = ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString
        ' The connection string must be in place before LoadGlobalSettings runs, because the
        ' folder, log and SMTP values read below come from the loaded object.
        oGlobalSettings.ConnectionString = strConnect
        oGlobalSettings.LoadGlobalSettings()

        ' A non-numeric value falls back to 60 and anything below 5 is raised to 5, then the
        ' result becomes milliseconds. For example, "2" gives 5000 and "30" gives 30000.
        If IsNumeric(CStr(AppReader.GetValue("Refresh", GetType(System.String)))) Then
            intRefreshRate = AppReader.GetValue("Refresh", GetType(System.String))
        Else
            intRefreshRate = 60
        End If
        If intRefreshRate < 5 Then
            intRefreshRate = 5
        End If
        intRefreshRate = intRefreshRate * 1000

        ' Load the DB Date Format from the config file
        ' If no date format is entered then use the following date format
        strAppDBDateFormat = ""
        Try
            ' AppSettings returns Nothing for a missing key, so Trim throws here. The Catch turns
            ' that into an empty string, and the empty string then takes the default format.
            strAppDBDateFormat = ConfigurationManager.AppSettings("DBDateFormat").Trim
        Catch ex As Exception
            strAppDBDateFormat = ""
        End Try
        If strAppDBDateFormat = "" Then
            strAppDBDateFormat = "yyyy/MM/dd HH:mm:ss"
        End If
        ' Set before Process runs, so the heartbeat SQL in UpdateDTStamp is built after the format
        ' is known.
        DBTools.DBDateFormat = strAppDBDateFormat

        ' If True - Check the Threshold of each VersaSRS Service

        blnRestartFailedService = False
        ' Only a numeric value equal to 1 turns restarts on. "0", "2" or "yes" all leave them off.
        If IsNumeric(CStr(AppReader.GetValue("RestartFailedService", GetType(System.String)))) Then
            If CInt(AppReader.GetValue("RestartFailedService", GetType(System.String))) = 1 Then
                blnRestartFailedService = True
            End If
        End If

        strServicesLogFolder = oGlobalSettings.TempFolder
        ' Len used as a condition is True for any non-zero length. The trailing backslash lets log
        ' file names be appended directly.
        If Len(strServicesLogFolder) Then
            If Mid(strServicesLogFolder, Len(strServicesLogFolder), 1) <> "\" Then
                strServicesLogFolder &= "\"
            End If
        End If
        If strServicesLogFolder = "" Then
            strServicesLogFolder = ""
        End If

        strLogFolder = oGlobalSettings.TempFolder
        If Len(strLogFolder) Then
            If Mid(strLogFolder, Len(strLogFolder), 1) <> "\" Then
                strLogFolder &= "\"
            End If
            ' CreateDirectory does nothing when the folder already exists, and it is not called
            ' when TempFolder is empty.
            Directory.CreateDirectory(strLogFolder)
        End If
        If strLogFolder = "" Then
            strLogFolder = ""
        End If
        ' The log file sits in the same TempFolder that is searched for service logs.
        strDebugLogFileName = strLogFolder & "VersaSRSServiceMonitorLog.txt"

        ' Passed to Logging.CreateLogFile and Logging.Check_LogFile for rotation and cleanup of
        ' the monitor's log.
        intMaxFileSize = oGlobalSettings.MaxLogFileSize
        intLogRetentionDays = oGlobalSettings.LogFilesRetentionDays

        intMaxErrorThreshold = 0
        ' Defaults to 0. With 0, the error count after the increment (at least 1) is never below
        ' the threshold, so only the final-restart branch of RestartService can restart a service.
        If IsNumeric(CStr(AppReader.GetValue("ErrorThreshold", GetType(System.String)))) Then
            intMaxErrorThreshold = AppReader.GetValue("ErrorThreshold", GetType(System.String))   ' Send Email When Threshold Is Exceeded
        End If

        ' Not reset before reading, so a missing numeric value leaves the field's initial 0. With
        ' 0, one healthy pass clears the counters; with 3, the fourth healthy pass does.
        If IsNumeric(CStr(AppReader.GetValue("ErrorThresholdReset", GetType(System.String)))) Then
            intErrorThresholdReset = AppReader.GetValue("ErrorThresholdReset", GetType(System.String))
        End If

        intServiceThreshold = 300
        ' Seconds. For example, 600 means a service is restarted once its stamp is ten minutes
        ' old.
        If IsNumeric(CStr(AppReader.GetValue("ServiceThreshold", GetType(System.String)))) Then
            intServiceThreshold = AppReader.GetValue("ServiceThreshold", GetType(System.String))
        End If

        dblDiskSpaceThresholdWarning = 0
        Try
            ' These two keys are optional because a missing key's exception is caught. Left at 0,
            ' both thresholds match any percentage, so every local disk is reported as CRITICAL.
            If IsNumeric(CStr(AppReader.GetValue("DiskSpaceThresholdWarning", GetType(System.String)))) Then
                dblDiskSpaceThresholdWarning = AppReader.GetValue("DiskSpaceThresholdWarning", GetType(System.String))
            End If
        Catch ex As Exception
            dblDiskSpaceThresholdWarning = 0
        End Try

        dblDiskSpaceThresholdCritical = 0
        Try
            If IsNumeric(CStr(AppReader.GetValue("DiskSpaceThresholdCritical", GetType(System.String)))) Then
                dblDiskSpaceThresholdCritical = AppReader.GetValue("DiskSpaceThresholdCritical", GetType(System.String))
            End If
        Catch ex As Exception
            dblDiskSpaceThresholdCritical = 0
        End Try

        ' Any non-numeric value, including an empty one, gives -1, which RestartService treats as
        ' "no final restart".
        If IsNumeric(CStr(AppReader.GetValue("FinalRestart", GetType(System.String)))) Then
            intFinalRestart = AppReader.GetValue("FinalRestart", GetType(System.String))
        Else
            intFinalRestart = -1
        End If

        ' SendEmailObject sends through slot 0.
        strSMTPServers(0) = oGlobalSettings.SMTPServer
        strSMTPServers(1) = oGlobalSettings.SMTPServer2

        intSMTPPort = oGlobalSettings.SMTPPort
        intSMTPTimeout = oGlobalSettings.MailServerTimeout
        intNumSMTPRetries = oGlobalSettings.SMTPRetries
        ' For example, SMTPRetries 2 passes 3, while 0 or -1 passes 1.
        If intNumSMTPRetries <= 0 Then
            intNumSMTPRetries = 1
        Else
            intNumSMTPRetries = intNumSMTPRetries + 1
        End If
        intSMTPAuthenticationMode = oGlobalSettings.SMTPAuthentication
        strSMTPAccount = oGlobalSettings.SMTPAccount
        strSMTPPassword = oGlobalSettings.SMTPPassword
        strSMTPDateHeaderFormat = oGlobalSettings.SMTPDateHeaderFormat
        strSMTPDateHeaderTimeZone = oGlobalSettings.SMTPDateHeaderTimeZone
        intSMTPSSLTLS = oGlobalSettings.SMTPSSLTLS
        blnSMTPStartTLS = oGlobalSettings.SMTPStartTLS

        ' An empty sender address stops both alert and statistics mails, because both senders
        ' require it.
        strMailFrom = CStr(AppReader.GetValue("MailFrom", GetType(System.String)))

        strMailTemplate = ""
        strMailTemplate = CStr(AppReader.GetValue("MailTemplate", GetType(System.String)))

        intEmailStatistics = 0
        ' A numeric string is converted on assignment, so "1.5" is rounded to 2. A value too large
        ' for Integer throws and is caught, which leaves statistics off.
        If IsNumeric(CStr(AppReader.GetValue("EmailStatistics", GetType(System.String)))) Then
            Try
                intEmailStatistics = AppReader.GetValue("EmailStatistics", GetType(System.String))
            Catch
                intEmailStatistics = 0
            End Try

        End If
        If intEmailStatistics < 0 Then intEmailStatistics = 0

        blnLogApplicationPoolUsage = True
        ' A pool list such as "DefaultAppPool,Api" is not numeric, so logging stays on and the
        ' list is used by ShowApplicationPoolUsage. Only "0" turns it off.
        If IsNumeric(CStr(AppReader.GetValue("LogApplicationPoolUsage", GetType(System.String)))) Then
            If CStr(AppReader.GetValue("LogApplicationPoolUsage", GetType(System.String))) = "0" Then
                blnLogApplicationPoolUsage = False
            End If
        End If

        blnLogDiskUsage = False
        If IsNumeric(CStr(AppReader.GetValue("LogDiskUsage", GetType(System.String)))) Then
            If CInt(AppReader.GetValue("LogDiskUsage", GetType(System.String))) = 1 Then
                blnLogDiskUsage = True
            End If
        End If

        blnLogMemoryUsage = False
        If IsNumeric(CStr(AppReader.GetValue("LogMemoryUsage", GetType(System.String)))) Then
            If CInt(AppReader.GetValue("LogMemoryUsage", GetType(System.String))) = 1 Then
                blnLogMemoryUsage = True
            End If
        End If

        ' Not reset before reading. The field keeps its earlier value, starting at 0, when the
        ' setting is not numeric.
        If IsNumeric(AppReader.GetValue("NumLinesMessage", GetType(System.String))) Then
            intNumLinesMessage = AppReader.GetValue("NumLinesMessage", GetType(System.String))
        End If

        ' Cleared first so that a partial read below leaves the unread names empty and the
        ' built-in names are used instead.
        strdalvaRiaServiceName = ""
        strobnoTiaServiceName = ""
        strcaldaLorServiceName = ""
        strversaCRMMailInServiceName = ""
        strversaCRMMailOutServiceName = ""
        strVersaAssetsAgentServiceName = ""
        strVersa3CXServerServiceName = ""

        ' Get versaSRS Service Names

        Try
            ' All five reads share one Try with an empty Catch. A missing key makes GetValue
            ' throw, so every name after it stays empty; for example, without obnoTiaServiceName,
            ' the caldaLor and mail names are not read even when present.
            If CStr(AppReader.GetValue("dalvaRiaServiceName", GetType(System.String))) <> "" Then
                strdalvaRiaServiceName = CStr(AppReader.GetValue("dalvaRiaServiceName", GetType(System.String)))
            End If
            If CStr(AppReader.GetValue("obnoTiaServiceName", GetType(System.String))) <> "" Then
                strobnoTiaServiceName = CStr(AppReader.GetValue("obnoTiaServiceName", GetType(System.String)))
            End If

            If CStr(AppReader.GetValue("caldaLorServiceName", GetType(System.String))) <> "" Then
                strcaldaLorServiceName = CStr(AppReader.GetValue("caldaLorServiceName", GetType(System.String)))
            End If

            If CStr(AppReader.GetValue("versaCRMMailInServiceName", GetType(System.String))) <> "" Then
                strversaCRMMailInServiceName = CStr(AppReader.GetValue("versaCRMMailInServiceName", GetType(System.String)))
            End If
            If CStr(AppReader.GetValue("versaCRMMailOutServiceName", GetType(System.String))) <> "" Then
                strversaCRMMailOutServiceName = CStr(AppReader.GetValue("versaCRMMailOutServiceName", GetType(System.String)))
            End If


        Catch ex As Exception

        End Try

        AppReader = Nothing

        Try

            ' When the log file cannot be created, the error goes to the Windows Application event
            ' log under the source versaSRSServiceMonitor, and start-up continues.
            Logging.CreateLogFile(strDebugLogFileName, intLogRetentionDays)

        Catch ex As Exception

            Logging.WriteToEventLog("Error creating log file: " & ex.Source & " - " & ex.Message, "versaSRSServiceMonitor", EventLogEntryType.Error, "Application")

        End Try

        ' Slots 1 to 8 of the three per-service arrays are cleared so that a second call to
        ' Initialise starts counting afresh.
        intServiceErrors(1) = 0
        intServiceErrors(2) = 0
        intServiceErrors(3) = 0
        intServiceErrors(4) = 0
        intServiceErrors(5) = 0
        intServiceErrors(6) = 0
        intServiceErrors(7) = 0
        intServiceErrors(8) = 0

        intServiceErrorsThresholdReset(1) = 0
        intServiceErrorsThresholdReset(2) = 0
        intServiceErrorsThresholdReset(3) = 0
        intServiceErrorsThresholdReset(4) = 0
        intServiceErrorsThresholdReset(5) = 0
        intServiceErrorsThresholdReset(6) = 0
        intServiceErrorsThresholdReset(7) = 0
        intServiceErrorsThresholdReset(8) = 0

        intFinalRestartStatus(1) = 0
        intFinalRestartStatus(2) = 0
        intFinalRestartStatus(3) = 0
        intFinalRestartStatus(4) = 0
        intFinalRestartStatus(5) = 0
        intFinalRestartStatus(6) = 0
        intFinalRestartStatus(7) = 0
        intFinalRestartStatus(8) = 0

        _blnCriticalError = False
        _intErrorCode = 0

        ' Version is the executing assembly's version, read through the property above.
        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> ---- versaSRSServiceMonitor " & Version & " Starting ----")

        ' Clears the guard so the first Process call runs a pass.
        blnServiceProcessState = False
        datStatisticsLastEmailed = Now()
        ' The caller receives milliseconds, after the 5-second minimum has been applied.
        Return intRefreshRate

    End Function

    ''' <summary>
    ''' Only logs the stop and clears the guard. A pass already running carries on, and a later
    ''' Process call still runs a full pass because the guard is False.
    ''' </summary>
    Public Sub StopProcessing()
        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> ---- versaSRSServiceMonitor Stopping ----")
        blnServiceProcessState = False
    End Sub

    Public Sub Process()
        ' A call that arrives while a pass is running returns at once without doing anything.
        If blnServiceProcessState = False Then
            ' Emptied on every pass. The statistics mail therefore carries only the stamps and
            ' memory lines of the pass that sends it, plus the pool and disk figures added just
            ' before sending.
            strStatisticsMessage = ""
            blnServiceProcessState = True
            ' The Try has no Catch, so an exception from a helper leaves Process and reaches the
            ' caller, while Finally still clears the guard.
            Try
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Checking size of log file")

            ' Rotates or trims the monitor's log according to MaxLogFileSize and
            ' LogFilesRetentionDays before the pass writes to it.
            Logging.Check_LogFile(strDebugLogFileName, intMaxFileSize, intLogRetentionDays)

            ' Call the Service Methods here
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> About to start processing")

            CheckServices()

            ' Runs after CheckServices even when the checks could not read the database, so the
            ' monitor's own heartbeat keeps moving while it runs.
            UpdateDTStamp()

            If intEmailStatistics > 0 Then
                ' Whole seconds since the last mail, compared with the interval. For example, with
                ' 3600 the first mail goes out on the first pass more than an hour after
                ' Initialise.
                If DateDiff(DateInterval.Second, datStatisticsLastEmailed, Now()) > intEmailStatistics Then
                    If blnLogApplicationPoolUsage Then ShowApplicationPoolUsage()
                    If blnLogDiskUsage Then ShowDiskUsage()
                    ' The mail body is HTML, so line breaks become <br /> tags. The disk section
                    ' already contains its own div markup.
                    strStatisticsMessage = Replace(strStatisticsMessage, vbCrLf, "<br />", 1, -1, CompareMethod.Text)
                    ' An exception here, such as an unreadable template, skips the next line. The
                    ' last-mailed time is then not updated, so the mail is tried again on the next
                    ' pass.
                    SendEmailStatistics()
                    ' Set even when sending returned False, so a failed send is not retried until
                    ' a full interval has passed again.
                    datStatisticsLastEmailed = Now()
                End If
            End If

            Finally
            blnServiceProcessState = False
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Handles IDs 1 to 3 from tbl_ServiceState and then IDs 5 and 6 from tbl_VCRMServiceState,
    ''' each in its own block. Each block: a disabled service is skipped; a NULL stamp is only
    ''' logged; a stale stamp leads to a restart; a fresh stamp for a service that is not running
    ''' leads to a restart with code 1009; a fresh, running service may get a recovery mail and
    ''' moves its counters toward reset. A pending forced-restart flag is then acted on when the
    ''' shared code is still 0.
    ''' </summary>
    Public Sub CheckServices()

        Dim i As Integer = 0

        Dim datDALVARIA As Date
        Dim blnDALVARIARestart As Boolean
        Dim datOBNOTIA As Date
        Dim blnOBNOTIARestart As Boolean
        Dim datCALDALOR As Date
        Dim blnCALDALORRestart As Boolean

        Dim datVERSACRMMAILIN As Date
        Dim blnVERSACRMMAILINRestart As Boolean
        Dim datVERSACRMMAILOUT As Date
        Dim blnVERSACRMMAILOUTRestart As Boolean

        ' Zero at the start of the check. GetSRSServicesDateTimeStamp clears it again on entry and
        ' sets it only on failure.
        _intErrorCode = 0
        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Checking versaSRS Services")

        Dim dtsServices As New DataSet

        ' On failure the returned DataSet has no tables, so the code test below must come before
        ' any use of Tables(0).
        dtsServices = GetSRSServicesDateTimeStamp()

        ' A failed SRS read also skips the mail-service check, because that check is nested inside
        ' this block.
        If _intErrorCode = 0 Then
            ' The query filters on RecID = 1, so this loop runs at most once. With no matching
            ' row, no service is checked.
            For i = 0 To dtsServices.Tables(0).Rows.Count - 1

                _intErrorCode = 0
                ' IsServiceDisabled returns -1 with code 1006 when WMI fails, so a failed lookup
                ' counts as enabled and the service is still checked. A disabled service also
                ' skips the forced-restart step.
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Monitoring dalvaRia - Started")
                ' dalvaRia

                If (IsServiceDisabled(1) = 1) Then
                    _intErrorCode = 0
                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> dalvaRia DISABLED")
                Else

                    ' If Date Time Stamp Is NULL Then Service Has Not Started Yet or It Is Stopped
                    If Not IsDBNull(dtsServices.Tables(0).Rows(i).Item("DalvaRia")) Then
                        datDALVARIA = CDate(dtsServices.Tables(0).Rows(i).Item("DalvaRia"))
                        ' The log line uses month-first while the statistics line below uses
                        ' year-first. Whichever branch follows, memory figures are logged for
                        ' every non-NULL stamp when LogMemoryUsage is on.
                        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> DateTime Stamp For dalvaRia: " & Format(datDALVARIA, "MM/dd/yyyy HH:mm:ss"))
                        If intEmailStatistics > 0 Then
                            strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> DateTime Stamp for dalvaRia: " & Format(datDALVARIA, "yyyy/MM/dd HH:mm:ss") & vbCrLf
                        End If

                        ' CheckTimeStamp clears the shared code on entry. If it fails, it returns
                        ' False with code 1001, and the running check in the Else branch then
                        ' clears the code again.
                        If (CheckTimeStamp(datDALVARIA) = True) Then
                            ' Service DateTime Stamp Is Outside Of Threshold - So Restart The Service Here
                            ' Use the CheckStatus flag to see if it Is Running
                            ' This will stop an already started service from being restarted
                            blnDalvaRiaFailed = False  ' Reset the flag here cos something is running - it might be started cleanly after a restart here
                            ' The flag was cleared on the line above, so this block runs on every
                            ' stale pass, and each stale pass calls RestartService, which adds one
                            ' to the error count.
                            If blnDalvaRiaFailed = False Then
                                blnDalvaRiaFailed = True
                                ' True means a service with a matching display name was found and
                                ' a stop and start were attempted. The code handed to the alert is
                                ' what RestartService left: 0 after a clean restart, or 1003 when
                                ' the start failed.
                                If RestartService(1, datDALVARIA) = True Then
                                    ' A False result (no template, a missing field or a failed
                                    ' send) clears the failed flag.
                                    If SendEmailAlert(1, _intErrorCode) = False Then
                                        blnDalvaRiaFailed = False
                                    End If
                                End If
                                ' If we get this error code the service is not installed so just kill the email alerts for this service
                                If _intErrorCode = 1002 Or _intErrorCode = 1003 Then
                                    blnDalvaRiaFailed = False
                                End If
                            End If
                        Else
                            ' Check the Service Status with dalvaRia.exe is running - PID
                            ' If IsServiceRunning = 0 Then service is not running - so restart the service
                            If IsServiceRunning(1) = 0 Then
                                ' Only 0, meaning a known service in any state other than Running,
                                ' leads here. A result of -1 (display name not found) falls into
                                ' the healthy branch below. Because 1009 is set after
                                ' IsServiceRunning cleared the code, RestartService restores it,
                                ' and the forced-restart step below is skipped this pass.
                                _intErrorCode = 1009
                                blnDalvaRiaFailed = True
                                If RestartService(1, datDALVARIA) = True Then
                                    If SendEmailAlert(1, _intErrorCode) = False Then
                                        blnDalvaRiaFailed = False
                                    End If
                                End If
                            Else
                            ' Date Time Stamp Is Inside Threshold and Service is running So Reset Flags
                            ' Send a notification that the service has auto recovered
                            If intServiceErrors(1) > 0 Then
                                ' Sent while errors are still counted, so [NUMERRORS] in the
                                ' recovery mail shows the count before it is cleared. It can go
                                ' out on several passes in a row; with ErrorThresholdReset 3 and
                                ' the healthy-pass counter at 0, it is sent on four consecutive
                                ' healthy passes.
                                SendEmailAlert(1, _intErrorCode, True)
                            End If
                            ' Reset The Service Flags Here
                            blnDalvaRiaFailed = False

                            ' Restart The Error Threshold Here
                            intServiceErrorsThresholdReset(1) = intServiceErrorsThresholdReset(1) + 1
                            ' After more than ErrorThresholdReset healthy passes the error count and
                            ' the final-restart mark are cleared.
                            If intServiceErrorsThresholdReset(1) > intErrorThresholdReset Then
                                ' Clearing the final-restart mark here is the only way, after
                                ' Initialise, for a service that used its final restart to become
                                ' eligible for restarts again.
                                intServiceErrorsThresholdReset(1) = 0
                                intServiceErrors(1) = 0
                                intFinalRestartStatus(1) = 0
                            End If
                            End If

                            ' Show the service memory usage
                            If blnLogMemoryUsage Then ShowProcessStats(1)

                        End If
                    Else
                        ' A NULL stamp triggers neither a restart nor a running check. datDALVARIA
                        ' then keeps its default Date value, which only the forced-restart step
                        ' below would pass on.
                        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> DateTime Stamp For dalvaRia: NULL")
                        If intEmailStatistics > 0 Then
                            strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> DateTime Stamp for dalvaRia: NULL" & vbCrLf
                        End If
                    End If

                    ' Runs after a stale restart that did not fail, after a healthy pass and after
                    ' a NULL stamp. It is skipped after a 1009 restart or any 100x failure left in
                    ' the shared code.
                    If _intErrorCode = 0 Then
                        If Not IsDBNull(dtsServices.Tables(0).Rows(i).Item("DalvaRiaRestart")) Then
                            ' CBool turns the column value into True or False; a DBNull value is
                            ' excluded by the check above.
                            blnDALVARIARestart = CBool(dtsServices.Tables(0).Rows(i).Item("DalvaRiaRestart"))
                            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Force Restart For dalvaRia: " & IIf(blnDALVARIARestart = True, "Yes", "No"))
                            If blnDALVARIARestart = True Then
                                ' Set before RestartService so that the code is restored on return
                                ' and appears as "Force Restart of Service" in the alert.
                                _intErrorCode = 1007
                                blnDalvaRiaFailed = False  ' Reset the flag here cos something is running - it might be started cleanly after a restart here
                                ' The count is cleared so the restart goes through
                                ' RestartService's first branch. For example, with ErrorThreshold
                                ' 3 the count becomes 1, which is below 3. With ErrorThreshold 1,
                                ' the count of 1 is not below it and only the final-restart rules
                                ' apply.
                                intServiceErrors(1) = 0
                                ' If the stamp was NULL, datDALVARIA holds the default Date value.
                                ' Its age in seconds is then very large, so RestartService's
                                ' final-restart time test passes.
                                If RestartService(1, datDALVARIA) = True Then
                                    If SendEmailAlert(1, _intErrorCode) = False Then
                                        blnDalvaRiaFailed = False
                                    End If
                                End If
                                ' If we get this error code the service is not installed so just kill the email alerts for this service
                                If _intErrorCode = 1002 Or _intErrorCode = 1003 Then
                                    blnDalvaRiaFailed = False
                                End If
                                ' The database flag is cleared whatever the restart outcome, so a
                                ' forced-restart request acts only once.
                                UpdateServiceRestart(1)
                            End If
                        End If
                    End If
                End If
                ' The blank line written next separates the log entries of one service from the
                ' next.
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Monitoring dalvaRia - Completed")
                Logging.WriteToLogFile(strDebugLogFileName, "")

                ' Same steps as dalvaRia above, for service ID 2.
                _intErrorCode = 0
                ' From here on, the obnoTia block differs from the dalvaRia block only in its
                ' columns, flag and service ID.
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Monitoring obnoTia - Started")
                ' obnoTia
                If (IsServiceDisabled(2) = 1) Then
                    _intErrorCode = 0
                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> obnoTia DISABLED")
                Else
                    ' If Date Time Stamp Is NULL Then Service Has Not Started Yet or It Is Stopped
                    If Not IsDBNull(dtsServices.Tables(0).Rows(i).Item("ObnoTia")) Then
                        datOBNOTIA = CDate(dtsServices.Tables(0).Rows(i).Item("ObnoTia"))
                        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> DateTime Stamp For obnoTia: " & Format(datOBNOTIA, "MM/dd/yyyy HH:mm:ss"))
                        If intEmailStatistics > 0 Then
                            strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> DateTime Stamp for obnoTia: " & Format(datOBNOTIA, "yyyy/MM/dd HH:mm:ss") & vbCrLf
                        End If

                        If (CheckTimeStamp(datOBNOTIA) = True) Then
                            ' Service DateTime Stamp Is Outside Of Threshold - So Restart The Service Here
                            ' Use the CheckStatus flag to see if it Is Running
                            ' This will stop an already started service from being restarted
                            blnObnoTiaFailed = False  ' Reset the flag here cos something is running - it might be started cleanly after a restart here
                            If blnObnoTiaFailed = False Then
                                blnObnoTiaFailed = True
                                If RestartService(2, datOBNOTIA) = True Then
                                    If SendEmailAlert(2, _intErrorCode) = False Then
                                        blnObnoTiaFailed = False
                                    End If
                                End If
                                ' If we get this error code the service is not installed so just kill the email alerts for this service
                                If _intErrorCode = 1002 Or _intErrorCode = 1003 Then
                                    blnObnoTiaFailed = False
                                End If
                            End If
                        Else
                            ' Check the Service Status with obnoTia.exe is running - PID
                            ' If IsServiceRunning = 0 Then service is not running - so restart the service
                            If IsServiceRunning(2) = 0 Then
                                _intErrorCode = 1009
                                blnObnoTiaFailed = True
                                If RestartService(2, datOBNOTIA) = True Then
                                    If SendEmailAlert(2, _intErrorCode) = False Then
                                        blnObnoTiaFailed = False
                                    End If
                                End If
                            Else
                            ' Date Time Stamp Is Inside Threshold and Service is running So Reset Flags
                            ' Send a notification that the service has auto recovered
                            If intServiceErrors(2) > 0 Then
                                SendEmailAlert(2, _intErrorCode, True)
                            End If
                            ' Reset The Service Flags Here
                            blnObnoTiaFailed = False

                            ' Restart The Error Threshold Here
                            intServiceErrorsThresholdReset(2) = intServiceErrorsThresholdReset(2) + 1
                            If intServiceErrorsThresholdReset(2) > intErrorThresholdReset Then
                                intServiceErrorsThresholdReset(2) = 0
                                intServiceErrors(2) = 0
                                intFinalRestartStatus(2) = 0
                            End If
                            End If

                            ' Show the service memory usage
                            If blnLogMemoryUsage Then ShowProcessStats(2)

                        End If
                    Else
                        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> DateTime Stamp For obnoTia: NULL")
                        If intEmailStatistics > 0 Then
                            strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> DateTime Stamp for obnoTia: NULL" & vbCrLf
                        End If
                    End If

                    If _intErrorCode = 0 Then
                        If Not IsDBNull(dtsServices.Tables(0).Rows(i).Item("ObnoTiaRestart")) Then
                            ' The query spells this column obnoTiaRestart. DataTable
                            ' column lookup by name ignores case, so both spellings match the same
                            ' column.
                            blnOBNOTIARestart = CBool(dtsServices.Tables(0).Rows(i).Item("ObnoTiaRestart"))
                            ' IIf evaluates both branches, which is harmless here because both are
                            ' string literals.
                            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Force Restart For obnoTia: " & IIf(blnOBNOTIARestart = True, "Yes", "No"))
                            If blnOBNOTIARestart = True Then
                                _intErrorCode = 1007
                                blnObnoTiaFailed = False  ' Reset the flag here cos something is running - it might be started cleanly after a restart here
                                intServiceErrors(2) = 0
                                If RestartService(2, datOBNOTIA) = True Then
                                    If SendEmailAlert(2, _intErrorCode) = False Then
                                        blnObnoTiaFailed = False
                                    End If
                                End If
                                ' If we get this error code the service is not installed so just kill the email alerts for this service
                                If _intErrorCode = 1002 Or _intErrorCode = 1003 Then
                                    blnObnoTiaFailed = False
                                End If
                                UpdateServiceRestart(2)
                            End If
                        End If
                    End If
                End If
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Monitoring obnoTia - Completed")
                Logging.WriteToLogFile(strDebugLogFileName, "")

                ' Same steps as dalvaRia above, for service ID 3.
                _intErrorCode = 0
                ' The caldaLor block repeats the same steps with ID 3 and the CaldaLor columns.
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Monitoring caldaLor - Started")
                ' caldaLor
                If (IsServiceDisabled(3) = 1) Then
                    _intErrorCode = 0
                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> caldaLor DISABLED")
                Else
                    ' If Date Time Stamp Is NULL Then Service Has Not Started Yet or It Is Stopped
                    If Not IsDBNull(dtsServices.Tables(0).Rows(i).Item("CaldaLor")) Then
                        datCALDALOR = CDate(dtsServices.Tables(0).Rows(i).Item("CaldaLor"))
                        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> DateTime Stamp For caldaLor: " & Format(datCALDALOR, "MM/dd/yyyy HH:mm:ss"))
                        If intEmailStatistics > 0 Then
                            strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> DateTime Stamp for caldaLor: " & Format(datCALDALOR, "yyyy/MM/dd HH:mm:ss") & vbCrLf
                        End If

                        If (CheckTimeStamp(datCALDALOR) = True) Then
                            ' Service DateTime Stamp Is Outside Of Threshold - So Restart The Service Here
                            ' Use the CheckStatus flag to see if it Is Running
                            ' This will stop an already started service from being restarted
                            blnCaldaLorFailed = False  ' Reset the flag here cos something is running - it might be started cleanly after a restart here
                            If blnCaldaLorFailed = False Then
                                blnCaldaLorFailed = True
                                If RestartService(3, datCALDALOR) = True Then
                                    If SendEmailAlert(3, _intErrorCode) = False Then
                                        blnCaldaLorFailed = False
                                    End If
                                End If
                                ' If we get this error code the service is not installed so just kill the email alerts for this service
                                If _intErrorCode = 1002 Or _intErrorCode = 1003 Then
                                    blnCaldaLorFailed = False
                                End If
                            End If
                        Else
                            ' Check the Service Status with caldaLor.exe is running - PID
                            ' If IsServiceRunning = 0 Then service is not running - so restart the service
                            If IsServiceRunning(3) = 0 Then
                                _intErrorCode = 1009
                                blnCaldaLorFailed = True
                                If RestartService(3, datCALDALOR) = True Then
                                    If SendEmailAlert(3, _intErrorCode) = False Then
                                        blnCaldaLorFailed = False
                                    End If
                                End If
                            Else
                            ' Date Time Stamp Is Inside Threshold and Service is running So Reset Flags
                            ' Send a notification that the service has auto recovered
                            If intServiceErrors(3) > 0 Then
                                SendEmailAlert(3, _intErrorCode, True)
                            End If
                            ' Reset The Service Flags Here
                            blnCaldaLorFailed = False

                            ' Restart The Error Threshold Here
                            intServiceErrorsThresholdReset(3) = intServiceErrorsThresholdReset(3) + 1
                            If intServiceErrorsThresholdReset(3) > intErrorThresholdReset Then
                                intServiceErrorsThresholdReset(3) = 0
                                intServiceErrors(3) = 0
                                intFinalRestartStatus(3) = 0
                            End If
                            End If

                            ' Show the service memory usage
                            If blnLogMemoryUsage Then ShowProcessStats(3)

                        End If
                    Else
                        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> DateTime Stamp For caldaLor: NULL")
                        If intEmailStatistics > 0 Then
                            strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> DateTime Stamp for caldaLor: NULL" & vbCrLf
                        End If
                    End If

                    If _intErrorCode = 0 Then
                        If Not IsDBNull(dtsServices.Tables(0).Rows(i).Item("CaldaLorRestart")) Then
                            blnCALDALORRestart = CBool(dtsServices.Tables(0).Rows(i).Item("CaldaLorRestart"))
                            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Force Restart For caldaLor: " & IIf(blnCALDALORRestart = True, "Yes", "No"))
                            If blnCALDALORRestart = True Then
                                _intErrorCode = 1007
                                blnCaldaLorFailed = False  ' Reset the flag here cos something is running - it might be started cleanly after a restart here
                                intServiceErrors(3) = 0
                                If RestartService(3, datCALDALOR) = True Then
                                    If SendEmailAlert(3, _intErrorCode) = False Then
                                        blnCaldaLorFailed = False
                                    End If
                                End If
                                ' If we get this error code the service is not installed so just kill the email alerts for this service
                                If _intErrorCode = 1002 Or _intErrorCode = 1003 Then
                                    blnCaldaLorFailed = False
                                End If
                                UpdateServiceRestart(3)
                            End If
                        End If
                    End If
                End If
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Monitoring caldaLor - Completed")
                Logging.WriteToLogFile(strDebugLogFileName, "")

            Next
            ' Released before the second query. dtsServices is assigned the CRM result below.
            dtsServices.Dispose()
            dtsServices = Nothing

            ' Check CRM Services Here
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Checking versaCRM Services")

            dtsServices = New DataSet

            ' Clears the shared code on entry, which also drops any code left by the caldaLor
            ' block. A failure here is recorded as 1000; unlike the SRS read, a SqlException is
            ' not reported as 1008.
            dtsServices = GetCRMServicesDateTimeStamp()

            If _intErrorCode = 0 Then
                ' Same single-row rule as above: this query also filters on RecID = 1.
                For i = 0 To dtsServices.Tables(0).Rows.Count - 1

                    ' Service ID 5 follows the same steps as dalvaRia, but it reads
                    ' tbl_VCRMServiceState columns and mails through the versaCRMMailIn template
                    ' element.
                    _intErrorCode = 0
                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Monitoring versaCRMMailIn - Started")
                    ' versaCRMMailIn

                    If (IsServiceDisabled(5) = 1) Then
                        _intErrorCode = 0
                        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> versaCRMMailIn DISABLED")
                    Else

                        ' If Date Time Stamp Is NULL Then Service Has Not Started Yet or It Is Stopped
                        If Not IsDBNull(dtsServices.Tables(0).Rows(i).Item("versaCRMMailIn")) Then
                            datVERSACRMMAILIN = CDate(dtsServices.Tables(0).Rows(i).Item("versaCRMMailIn"))
                            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> DateTime Stamp For versaCRMMailIn: " & Format(datVERSACRMMAILIN, "MM/dd/yyyy HH:mm:ss"))
                            If intEmailStatistics > 0 Then
                                strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> DateTime Stamp for versaCRMMailIn: " & Format(datVERSACRMMAILIN, "yyyy/MM/dd HH:mm:ss") & vbCrLf
                            End If

                            If (CheckTimeStamp(datVERSACRMMAILIN) = True) Then
                                ' Service DateTime Stamp Is Outside Of Threshold - So Restart The Service Here
                                ' Use the CheckStatus flag to see if it Is Running
                                ' This will stop an already started service from being restarted
                                blnVersaCRMMailInFailed = False  ' Reset the flag here cos something is running - it might be started cleanly after a restart here
                                If blnVersaCRMMailInFailed = False Then
                                    blnVersaCRMMailInFailed = True
                                    If RestartService(5, datVERSACRMMAILIN) = True Then
                                        If SendEmailAlert(5, _intErrorCode) = False Then
                                            blnVersaCRMMailInFailed = False
                                        End If
                                    End If
                                    ' If we get this error code the service is not installed so just kill the email alerts for this service
                                    If _intErrorCode = 1002 Or _intErrorCode = 1003 Then
                                        blnVersaCRMMailInFailed = False
                                    End If
                                End If
                            Else
                                ' Check the Service Status with versaCRMMailIn.exe is running - PID
                                ' If IsServiceRunning = 0 Then service is not running - so restart the service
                                If IsServiceRunning(5) = 0 Then
                                    _intErrorCode = 1009
                                    blnVersaCRMMailInFailed = True
                                    If RestartService(5, datVERSACRMMAILIN) = True Then
                                        If SendEmailAlert(5, _intErrorCode) = False Then
                                            blnVersaCRMMailInFailed = False
                                        End If
                                    End If
                                Else
                                ' Date Time Stamp Is Inside Threshold and Service is running So Reset Flags
                                ' Send a notification that the service has auto recovered
                                If intServiceErrors(5) > 0 Then
                                    SendEmailAlert(5, _intErrorCode, True)
                                End If
                                ' Reset The Service Flags Here
                                blnVersaCRMMailInFailed = False

                                ' Restart The Error Threshold Here
                                intServiceErrorsThresholdReset(5) = intServiceErrorsThresholdReset(5) + 1
                                If intServiceErrorsThresholdReset(5) > intErrorThresholdReset Then
                                    intServiceErrorsThresholdReset(5) = 0
                                    intServiceErrors(5) = 0
                                    intFinalRestartStatus(5) = 0
                                End If
                                End If

                                ' Show the service memory usage
                                If blnLogMemoryUsage Then ShowProcessStats(5)

                            End If
                        Else
                            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> DateTime Stamp For versaCRMMailIn: NULL")
                            If intEmailStatistics > 0 Then
                                strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> DateTime Stamp for versaCRMMailIn: NULL" & vbCrLf
                            End If
                        End If

                        If _intErrorCode = 0 Then
                            If Not IsDBNull(dtsServices.Tables(0).Rows(i).Item("VersaCRMMailInRestart")) Then
                                blnVERSACRMMAILINRestart = CBool(dtsServices.Tables(0).Rows(i).Item("VersaCRMMailInRestart"))
                                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Force Restart For versaCRMMailIn: " & IIf(blnVERSACRMMAILINRestart = True, "Yes", "No"))
                                If blnVERSACRMMAILINRestart = True Then
                                    ' Same as the dalvaRia forced restart: 1007 is restored by
                                    ' RestartService and shown in the alert, and the flag column
                                    ' is cleared afterwards.
                                    _intErrorCode = 1007
                                    blnVersaCRMMailInFailed = False  ' Reset the flag here cos something is running - it might be started cleanly after a restart here
                                    intServiceErrors(5) = 0
                                    If RestartService(5, datVERSACRMMAILIN) = True Then
                                        If SendEmailAlert(5, _intErrorCode) = False Then
                                            blnVersaCRMMailInFailed = False
                                        End If
                                    End If
                                    ' If we get this error code the service is not installed so just kill the email alerts for this service
                                    If _intErrorCode = 1002 Or _intErrorCode = 1003 Then
                                        blnVersaCRMMailInFailed = False
                                    End If
                                    UpdateServiceRestart(5)
                                End If
                            End If
                        End If
                    End If
                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Monitoring versaCRMMailIn - Completed")
                    Logging.WriteToLogFile(strDebugLogFileName, "")

                    _intErrorCode = 0
                    ' Service ID 6 repeats the same steps with the versaCRMMailOut columns and
                    ' template element.
                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Monitoring versaCRMMailOut - Started")
                    ' versaCRMMailOut
                    If (IsServiceDisabled(6) = 1) Then
                        _intErrorCode = 0
                        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> versaCRMMailOut DISABLED")
                    Else
                        ' If Date Time Stamp Is NULL Then Service Has Not Started Yet or It Is Stopped
                        If Not IsDBNull(dtsServices.Tables(0).Rows(i).Item("versaCRMMailOut")) Then
                            datVERSACRMMAILOUT = CDate(dtsServices.Tables(0).Rows(i).Item("versaCRMMailOut"))
                            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> DateTime Stamp For versaCRMMailOut: " & Format(datVERSACRMMAILOUT, "MM/dd/yyyy HH:mm:ss"))
                            If intEmailStatistics > 0 Then
                                strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> DateTime Stamp for versaCRMMailOut: " & Format(datVERSACRMMAILOUT, "yyyy/MM/dd HH:mm:ss") & vbCrLf
                            End If

                            If (CheckTimeStamp(datVERSACRMMAILOUT) = True) Then
                                ' Service DateTime Stamp Is Outside Of Threshold - So Restart The Service Here
                                ' Use the CheckStatus flag to see if it Is Running
                                ' This will stop an already started service from being restarted
                                blnVersaCRMMailOutFailed = False  ' Reset the flag here cos something is running - it might be started cleanly after a restart here
                                If blnVersaCRMMailOutFailed = False Then
                                    blnVersaCRMMailOutFailed = True
                                    If RestartService(6, datVERSACRMMAILOUT) = True Then
                                        If SendEmailAlert(6, _intErrorCode) = False Then
                                            blnVersaCRMMailOutFailed = False
                                        End If
                                    End If
                                    ' If we get this error code the service is not installed so just kill the email alerts for this service
                                    If _intErrorCode = 1002 Or _intErrorCode = 1003 Then
                                        blnVersaCRMMailOutFailed = False
                                    End If
                                End If
                            Else
                                ' Check the Service Status with versaCRMMailOut.exe is running - PID
                                ' If IsServiceRunning = 0 Then service is not running - so restart the service
                                If IsServiceRunning(6) = 0 Then
                                    _intErrorCode = 1009
                                    blnVersaCRMMailOutFailed = True
                                    If RestartService(6, datVERSACRMMAILOUT) = True Then
                                        If SendEmailAlert(6, _intErrorCode) = False Then
                                            blnVersaCRMMailOutFailed = False
                                        End If
                                    End If
                                Else
                                ' Date Time Stamp Is Inside Threshold and Service is running So Reset Flags
                                ' Send a notification that the service has auto recovered
                                If intServiceErrors(6) > 0 Then
                                    SendEmailAlert(6, _intErrorCode, True)
                                End If
                                ' Reset The Service Flags Here
                                blnVersaCRMMailOutFailed = False

                                ' Restart The Error Threshold Here
                                intServiceErrorsThresholdReset(6) = intServiceErrorsThresholdReset(6) + 1
                                If intServiceErrorsThresholdReset(6) > intErrorThresholdReset Then
                                    intServiceErrorsThresholdReset(6) = 0
                                    intServiceErrors(6) = 0
                                    intFinalRestartStatus(6) = 0
                                End If
                                End If

                                ' Show the service memory usage
                                If blnLogMemoryUsage Then ShowProcessStats(6)

                            End If
                        Else
                            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> DateTime Stamp For versaCRMMailOut: NULL")
                            If intEmailStatistics > 0 Then
                                strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> DateTime Stamp for versaCRMMailOut: NULL" & vbCrLf
                            End If
                        End If

                        If _intErrorCode = 0 Then
                            If Not IsDBNull(dtsServices.Tables(0).Rows(i).Item("VersaCRMMailOutRestart")) Then
                                blnVERSACRMMAILOUTRestart = CBool(dtsServices.Tables(0).Rows(i).Item("VersaCRMMailOutRestart"))
                                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Force Restart For versaCRMMailOut: " & IIf(blnVERSACRMMAILOUTRestart = True, "Yes", "No"))
                                If blnVERSACRMMAILOUTRestart = True Then
                                    _intErrorCode = 1007
                                    blnVersaCRMMailOutFailed = False  ' Reset the flag here cos something is running - it might be started cleanly after a restart here
                                    intServiceErrors(6) = 0
                                    If RestartService(6, datVERSACRMMAILOUT) = True Then
                                        If SendEmailAlert(6, _intErrorCode) = False Then
                                            blnVersaCRMMailOutFailed = False
                                        End If
                                    End If
                                    ' If we get this error code the service is not installed so just kill the email alerts for this service
                                    If _intErrorCode = 1002 Or _intErrorCode = 1003 Then
                                        blnVersaCRMMailOutFailed = False
                                    End If
                                    ' Clears versaCRMMailOutRestart in tbl_VCRMServiceState,
                                    ' whatever the restart outcome.
                                    UpdateServiceRestart(6)
                                End If
                            End If
                        End If
                    End If
                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Monitoring versaCRMMailOut - Completed")
                    Logging.WriteToLogFile(strDebugLogFileName, "")

                Next
                ' Disposed only when the CRM read succeeded; after a failed read the DataSet is
                ' left for the garbage collector.
                dtsServices.Dispose()
                dtsServices = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' The _intErrorCode parameter hides the field of the same name, so this method never changes
    ''' the shared code. It returns True only when SendEmailObject reports success, and False on
    ''' every template, validation or exception path. _blnSuccessEmail selects the recovery template
    ''' body and leaves out the log content.
    ''' </summary>
    Public Function SendEmailAlert(intServiceID As Integer, _intErrorCode As Integer, Optional _blnSuccessEmail As Boolean = False) As Boolean

        'Send Email Notification
        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> About to send notification email... ")
        Dim blnReturn As Boolean = False

        Try

            Dim strMailTo As String = String.Empty
            Dim strMailCc As String = String.Empty
            Dim strMailBcc As String = String.Empty
            Dim strMailSubject As String = String.Empty
            Dim strMailMessage As String = String.Empty
            Dim strServiceName As String = String.Empty
            Dim strCustomServiceName As String = String.Empty
            Dim strCustomLogName As String = String.Empty

            ' An ID outside 1 to 6 leaves all three names empty. LoadEmailTemplate then fails, and
            ' no mail is sent.
            Select Case intServiceID
                Case 1
                    strServiceName = "dalvaRia"
                    strCustomServiceName = strdalvaRiaServiceName
                    strCustomLogName = "dalvaRiaLog"
                Case 2
                    strServiceName = "obnoTia"
                    strCustomServiceName = strobnoTiaServiceName
                    strCustomLogName = "obnoTiaLog"
                Case 3
                    strServiceName = "caldaLor"
                    strCustomServiceName = strcaldaLorServiceName
                    strCustomLogName = "caldaLorLog"
                Case 4
                    strServiceName = "versaSRSReplication"
                    ' ID 4 has no configurable display name, so the built-in name is always used
                    ' for it.
                    strCustomServiceName = ""
                    strCustomLogName = "versaSRSReplicationLog"
                Case 5
                    strServiceName = "versaCRMMailIn"
                    strCustomServiceName = strversaCRMMailInServiceName
                    strCustomLogName = "versaCRMMailInLog"
                Case 6
                    strServiceName = "versaCRMMailOut"
                    strCustomServiceName = strversaCRMMailOutServiceName
                    strCustomLogName = "versaCRMMailOutLog"
            End Select

            ' Get the V3 service log file names
            If Directory.Exists(strServicesLogFolder) Then
                Dim dirLogFiles As New DirectoryInfo(strServicesLogFolder)
                Dim arrFiles As FileInfo()
                ' Finds the service's rotated logs by prefix; for example, dalvaRiaLog*.bak for ID
                ' 1.
                arrFiles = dirLogFiles.GetFiles(strCustomLogName & "*.bak")
                Dim strFilename As String = String.Empty
                ' A Date of 1000 ticks lies in year 1, so any real file time is later and the
                ' newest file wins. When two files share a time, the one listed first is kept.
                Dim datTime As New Date(1000)
                For Each fi As FileInfo In arrFiles
                    If fi.LastWriteTime > datTime Then
                        strFilename = fi.Name
                        datTime = fi.LastWriteTime
                    End If
                Next
                ' With an empty name, the tail read below is skipped and the alert goes out without
                ' log lines. When the folder does not exist, the bare prefix is used as the file name.
                strCustomLogName = strFilename
            End If

            ' Mails use the configured display name when there is one, matching what
            ' RestartService acted on.
            If strCustomServiceName <> "" Then
                strServiceName = strCustomServiceName
            End If

            ' The mail library's license keys are set each time, before any message object is
            ' created.
            Quiksoft.EasyMail.SMTP.License.Key = "YOUR-EASYMAIL-SMTP-LICENSE-KEY"
            Quiksoft.EasyMail.SSL.License.Key = "YOUR-EASYMAIL-SSL-LICENSE-KEY"

            Dim objMessage As New EmailMessage
            Dim objRecipient As New Recipient
            objMessage.Reset()
            objMessage.Recipients.Clear()
            objMessage.BodyParts.Clear()

            ' Fills the five template fields for this service. Failure or success wording is
            ' chosen by _blnSuccessEmail.
            If LoadEmailTemplate(strMailTemplate, intServiceID, strMailTo, strMailCc, strMailBcc, strMailSubject, strMailMessage, _blnSuccessEmail) = True Then

                ' To, Subject, Message and the sender must all be non-empty. Otherwise nothing is
                ' sent and the method returns False.
                If strMailTo <> "" And strMailSubject <> "" And strMailMessage <> "" And strMailFrom <> "" Then

                    Dim oMailOut As New MailOutUtils
                    oMailOut.LogFile = strDebugLogFileName

                    Dim strSubject As String = ""
                    Dim strMessage As String = ""

                    strSubject = strMailSubject
                    strMessage = strMailMessage

                    objMessage.From.Email = strMailFrom
                    ' Adds the template's To, Cc and Bcc values to the message.
                    Call oMailOut.AddRecipients(objMessage, strMailTo, strMailCc, strMailBcc)

                    ' Search and replace certain words in the Subject
                    objMessage.Subject = Replace(strSubject, "[SERVICENAME]", strServiceName, 1, -1, CompareMethod.Text)
                    ' CompareMethod.Text makes the tokens case-insensitive, so [numerrors] is
                    ' replaced too. The count already includes the increment made by
                    ' RestartService for this failure.
                    objMessage.Subject = Replace(objMessage.Subject, "[NUMERRORS]", intServiceErrors(intServiceID).ToString, 1, -1, CompareMethod.Text)
                    objMessage.Subject = Replace(objMessage.Subject, "[ERRORCODEID]", _intErrorCode.ToString, 1, -1, CompareMethod.Text)
                    ' An unknown code or 0 becomes "No Error Code".
                    objMessage.Subject = Replace(objMessage.Subject, "[ERRORCODE]", GetErrorByErrorCode(_intErrorCode), 1, -1, CompareMethod.Text)

                    ' Search and replace certain words in the Body
                    strMessage = Replace(strMessage, "[SERVICENAME]", strServiceName, 1, -1, CompareMethod.Text)
                    strMessage = Replace(strMessage, "[NUMERRORS]", intServiceErrors(intServiceID).ToString, 1, -1, CompareMethod.Text)
                    strMessage = Replace(strMessage, "[ERRORCODEID]", _intErrorCode.ToString, 1, -1, CompareMethod.Text)
                    strMessage = Replace(strMessage, "[ERRORCODE]", GetErrorByErrorCode(_intErrorCode), 1, -1, CompareMethod.Text)

                    ' Failure mails get log content, either as a tail or as an attachment.
                    ' Recovery mails go out with the template body alone.
                    If _blnSuccessEmail = False Then
                        If intNumLinesMessage > 0 Then

                            Dim strMessage1 As String = String.Empty
                            ' When no .bak file was found, strCustomLogName is empty and this test
                            ' is False. [ERRORMESSAGE] is then replaced with an empty string.
                            If File.Exists(strServicesLogFolder & strCustomLogName) Then
                            Using sr As StreamReader = New StreamReader((strServicesLogFolder & strCustomLogName))
                                Dim intLine As Integer = 0
                                Dim intChar As Integer
                                Dim intPosition As Long
                                ' Starts at the end of the file. The loop below seeks to each
                                ' earlier byte in turn.
                                sr.BaseStream.Seek(0, SeekOrigin.End)
                                intLine = 0
                                intPosition = -1
                                ' Walks back from the end one byte at a time and stops after
                                ' NumLinesMessage + 1 line feeds, counting the one that ends the
                                ' last line. With 5, it stops at the sixth LF from the end. A file
                                ' with fewer line feeds is read from its start.
                                Do While intLine < (intNumLinesMessage + 1) AndAlso -intPosition <= sr.BaseStream.Length
                                    sr.BaseStream.Seek(intPosition, SeekOrigin.End)
                                    intChar = sr.Read()
                                    ' Needed after each single-character read. Without it, the
                                    ' reader's buffer would keep returning data from the old
                                    ' position instead of the byte just sought.
                                    sr.DiscardBufferedData()
                                    If intChar = 10 Then intLine = intLine + 1
                                    intPosition = intPosition - 1
                                Loop
                                ' The loop leaves intPosition one byte before the line feed that
                                ' stopped it. For example, with NumLinesMessage 1 and a file
                                ' holding "ab", CRLF, "cd", CRLF, reading starts at the carriage
                                ' return before "cd" and yields "<br />cd<br />".
                                sr.BaseStream.Seek(Math.Max(intPosition, -sr.BaseStream.Length), SeekOrigin.End)
                                strMessage1 = sr.ReadToEnd
                                ' Only CRLF pairs become <br />. A lone LF stays as it is in the
                                ' HTML body.
                                strMessage1 = Replace(strMessage1, vbCrLf, "<br />", 1, -1, CompareMethod.Text)
                            End Using
                            End If
                            strMessage = Replace(strMessage, "[ERRORMESSAGE]", strMessage1, 1, -1, CompareMethod.Text)
                            objMessage.BodyParts.Add(strMessage, BodyPartFormat.HTML)
                        Else
                            ' With NumLinesMessage 0 the token is removed and the newest .bak log
                            ' is attached instead.
                            strMessage = Replace(strMessage, "[ERRORMESSAGE]", "", 1, -1, CompareMethod.Text)
                            objMessage.BodyParts.Add(strMessage, BodyPartFormat.HTML)
                            ' Add the associated log files to the email
                            ' Refer to the V3 log file here
                            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Attempting to add attachment log to email: " & strCustomLogName)
                            Try
                                ' A missing or unreadable attachment is logged and the mail is
                                ' still sent without it.
                                objMessage.Attachments.Add(strServicesLogFolder & strCustomLogName, strCustomLogName)
                            Catch ex As Exception
                                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Failed to add attachment log to email:" & ex.Message)
                            End Try

                        End If
                    Else
                        objMessage.BodyParts.Add(strMessage, BodyPartFormat.HTML)
                    End If

                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Ready to send email alert for: " & strServiceName & " (Number of errors: " & intServiceErrors(intServiceID).ToString & ")")
                    ' Both senders pass the same SMTP settings from Initialise. The retry count
                    ' includes the extra attempt added there.
                    blnReturn = oMailOut.SendEmailObject(objMessage, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, False, "", strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True)

                    If blnReturn = False Then
                        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Failed to send email alert: " & oMailOut.SendMailErrorMessage)
                    Else
                        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Email alert sent")
                    End If

                    oMailOut = Nothing

                End If
            End If

            objMessage = Nothing
            objRecipient = Nothing

        Catch ex As Exception
            ' Any exception, including one from the mail library, is logged and the method returns
            ' False.
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Failed to process email notification: " & ex.Message)
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' serviceDateTime is the service's heartbeat stamp and is only used for the final-restart
    ''' timing. The method returns True when a service with a matching display name was found in
    ''' either restart branch, even if its stop or start then failed.
    ''' </summary>
    Public Function RestartService(intServiceID As Integer, serviceDateTime As Date) As Boolean
        Dim serviceName As String = String.Empty
        Dim serviceRealName As String = String.Empty
        Dim blnReturn As Boolean = False
        ' Clears the shared error code on entry. On return it holds 1002 or 1003 on failure, and
        ' otherwise the code the caller had set before the call.
        Dim intCallerErrorCode As Integer = _intErrorCode
        _intErrorCode = 0
        ' With restarts turned off, the error count is not incremented either.
        If blnRestartFailedService = True Then

            Try

                Select Case intServiceID
                    Case 1
                        serviceName = "dalvaRia"
                        serviceRealName = strdalvaRiaServiceName
                    Case 2
                        serviceName = "obnoTia"
                        serviceRealName = strobnoTiaServiceName
                    Case 3
                        serviceName = "caldaLor"
                        serviceRealName = strcaldaLorServiceName
                    Case 4
                        serviceName = "versaSRSReplication"
                        serviceRealName = ""
                    Case 5
                        serviceName = "versaCRMMailIn"
                        serviceRealName = strversaCRMMailInServiceName
                    Case 6
                        serviceName = "versaCRMMailOut"
                        serviceRealName = strversaCRMMailOutServiceName
                End Select


                If serviceRealName <> "" Then
                    serviceName = serviceRealName
                End If

                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Restarting the service: " & serviceName)

                ' The count goes up before the threshold test. For example, with ErrorThreshold 3,
                ' the first and second calls restart and the third call moves to the final-restart
                ' branch.
                intServiceErrors(intServiceID) = intServiceErrors(intServiceID) + 1

                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Number of consecutive errors for " & serviceName & ": " & intServiceErrors(intServiceID).ToString)

                If intServiceErrors(intServiceID) < intMaxErrorThreshold Then

                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> About to restart the service: " & serviceName)

                    ' Matching is by display name, ignoring case. The first match is used and the
                    ' loop exits.
                    Dim services As ServiceController() = ServiceController.GetServices()
                    Dim intMain As Integer = 0
                    For intMain = 0 To services.Length - 1

                        If services(intMain).DisplayName.ToUpper = serviceName.ToUpper Then
                            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Attempting to Stop Service: " & serviceName)
                            Try
                                ' A failed stop is only logged. The wait below still runs and
                                ' decides whether a start is attempted.
                                services(intMain).Stop()
                            Catch exStop As Exception
                                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Failed To Stop Service: " & exStop.Source & " - " & exStop.Message)
                            End Try

                            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Waiting for service to report it has stopped")
                            ' WaitForStatus throws a TimeoutException when the service is not
                            ' Stopped within 60 seconds. The outer Catch then records 1002, and
                            ' the method returns False because the line that sets True is never
                            ' reached.
                            services(intMain).WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 60))
                            If services(intMain).Status = ServiceControllerStatus.Stopped Then
                                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Service has stopped successfully")
                                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Attempting to Start Service: " & serviceName)
                                Try
                                    services(intMain).Start()
                                    ' Waits for StartPending. A timeout throws, is caught just
                                    ' below and recorded as 1003, while the method still returns
                                    ' True.
                                    services(intMain).WaitForStatus(ServiceControllerStatus.StartPending, New TimeSpan(0, 0, 60))
                                    If services(intMain).Status = ServiceControllerStatus.StartPending Then
                                        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Service has started successfully")
                                    End If
                                Catch exSTart As Exception
                                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Failed To Start Service: " & exSTart.Source & " - " & exSTart.Message)
                                    _intErrorCode = 1003
                                End Try
                            Else
                                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Service has failed to stop")
                            End If
                            ' Reached whether or not the stop succeeded, so a service that failed
                            ' to stop still counts as handled and an alert is sent.
                            blnReturn = True
                            Exit For
                        End If
                    Next

                    services = Nothing

                ElseIf intFinalRestart > 0 And DateDiff(DateInterval.Second, serviceDateTime, Now()) >= intFinalRestart And intFinalRestartStatus(intServiceID) = 0 Then

                    ' Marked before the attempt, so the final restart happens at most once even if
                    ' it fails. For example, with FinalRestart 3600 it runs once the stamp is at
                    ' least an hour old.
                    intFinalRestartStatus(intServiceID) = 1

                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> About to restart the service the final time: " & serviceName)

                    Dim services1 As ServiceController() = ServiceController.GetServices()
                    Dim intMain1 As Integer = 0
                    For intMain1 = 0 To services1.Length - 1

                        If services1(intMain1).DisplayName.ToUpper = serviceName.ToUpper Then
                            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Attempting to Stop Service: " & serviceName)
                            Try
                                services1(intMain1).Stop()
                            Catch exStop As Exception
                                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Failed To Stop Service: " & exStop.Source & " - " & exStop.Message)
                            End Try

                            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Waiting for service to report it has stopped")
                            services1(intMain1).WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 60))
                            If services1(intMain1).Status = ServiceControllerStatus.Stopped Then
                                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Service has stopped successfully")
                                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Attempting to Start Service: " & serviceName)
                                Try
                                    services1(intMain1).Start()
                                    services1(intMain1).WaitForStatus(ServiceControllerStatus.StartPending, New TimeSpan(0, 0, 60))
                                    If services1(intMain1).Status = ServiceControllerStatus.StartPending Then
                                        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Service has started successfully")
                                    End If
                                Catch exSTart As Exception
                                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Failed To Start Service: " & exSTart.Source & " - " & exSTart.Message)
                                    _intErrorCode = 1003
                                End Try
                            Else
                                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Service has failed to stop")
                            End If
                            blnReturn = True
                            Exit For
                        End If
                    Next

                    services1 = Nothing

                ElseIf intFinalRestartStatus(intServiceID) = 0 Then
                    ' serviceDateTime is passed ByVal, so shifting it here only changes the time
                    ' shown in the log, not the caller's date.
                    serviceDateTime = DateAdd(DateInterval.Second, intFinalRestart, serviceDateTime)
                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Error threshold of " & intMaxErrorThreshold.ToString & " has been exceeded for " & serviceName & ". The service will not be restarted until " & Format(serviceDateTime, "MM/dd/yyyy HH:mm:ss") & ".")
                Else
                    ' After the final restart, no restart happens for this ID until healthy passes
                    ' in CheckServices clear intFinalRestartStatus, or Initialise runs again.
                    Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Error threshold of " & intMaxErrorThreshold.ToString & " has been exceeded for " & serviceName & ". The service will not be restarted.")
                End If

            Catch ex As Exception
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Method RestartService Failed: " & ex.Source & " - " & ex.Message)
                ' Reached when the restart logic throws, including a 60-second stop timeout.
                _intErrorCode = 1002
            End Try

        End If
        ' Restores the code the caller set, such as 1009 or 1007, whenever this method itself
        ' recorded no failure.
        If _intErrorCode = 0 Then _intErrorCode = intCallerErrorCode
        Return blnReturn
    End Function

    ''' <summary>
    ''' Returns 1 only for Running, 0 for any other state of a service with a matching display name,
    ''' and -1 when no name matches. Clears the shared code on entry and sets 1004 on failure.
    ''' </summary>
    Public Function IsServiceRunning(intServiceID As Integer) As Integer
        Dim serviceName As String = String.Empty
        Dim serviceRealName As String = String.Empty
        Dim intReturn As Integer = -1
        Dim strStatus As String = String.Empty
        Dim i As Integer = 0

        _intErrorCode = 0

        Select Case intServiceID
            Case 1
                serviceName = "dalvaRia"
                serviceRealName = strdalvaRiaServiceName
            Case 2
                serviceName = "obnoTia"
                serviceRealName = strobnoTiaServiceName
            Case 3
                serviceName = "caldaLor"
                serviceRealName = strcaldaLorServiceName
            Case 4
                serviceName = "versaSRSReplication"
                serviceRealName = ""
            Case 5
                serviceName = "versaCRMMailIn"
                serviceRealName = strversaCRMMailInServiceName
            Case 6
                serviceName = "versaCRMMailOut"
                serviceRealName = strversaCRMMailOutServiceName
        End Select

        If serviceRealName <> "" Then
            serviceName = serviceRealName
        End If

        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> IsServiceRunning for " & serviceName)

        Try

            ' Returns 0 - Service Not Running
            ' Returns 1 - Service Is Running
            ' Returns -1 - Service Not Found

            Dim services As ServiceController() = ServiceController.GetServices()
            ' There is no Exit For, so if two services share a display name, the last one listed
            ' decides the result.
            For i = 0 To services.Length - 1
                If services(i).DisplayName.ToUpper = serviceName.ToUpper Then
                    ' Pending and paused states all count as not running, so CheckServices
                    ' restarts a service caught in StartPending or StopPending.
                    Select Case services(i).Status
                        Case ServiceControllerStatus.ContinuePending
                            strStatus = "ContinuePending"
                            intReturn = 0
                        Case ServiceControllerStatus.Paused
                            strStatus = "Paused"
                            intReturn = 0
                        Case ServiceControllerStatus.PausePending
                            strStatus = "PausePending"
                            intReturn = 0
                        Case ServiceControllerStatus.Running
                            strStatus = "Running"
                            intReturn = 1
                        Case ServiceControllerStatus.StartPending
                            strStatus = "StartPending"
                            intReturn = 0
                        Case ServiceControllerStatus.Stopped
                            strStatus = "Stopped"
                            intReturn = 0
                        Case ServiceControllerStatus.StopPending
                            strStatus = "StopPending"
                            intReturn = 0
                    End Select
                End If
            Next
            ' strStatus is empty when no service matched, so the log line shows only a tab.
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> " & vbTab & strStatus)
            services = Nothing

        Catch ex As Exception
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Method IsServiceRunning Failed: " & ex.Source & " - " & ex.Message)
            ' After an exception the result stays -1, or keeps a value already set, and
            ' CheckServices then takes the healthy branch.
            _intErrorCode = 1004
        End Try

        Return intReturn

    End Function

    ''' <summary>
    ''' Returns 1 when WMI reports StartMode Disabled for the matching display name, and -1
    ''' otherwise, including when the service is not found or the query fails (code 1006).
    ''' </summary>
    Public Function IsServiceDisabled(intServiceID As Integer) As Integer

        Dim serviceName As String = String.Empty
        Dim serviceRealName As String = String.Empty
        Dim intReturn As Integer = -1
        _intErrorCode = 0

        Select Case intServiceID
            Case 1
                serviceName = "dalvaRia"
                serviceRealName = strdalvaRiaServiceName
            Case 2
                serviceName = "obnoTia"
                serviceRealName = strobnoTiaServiceName
            Case 3
                serviceName = "caldaLor"
                serviceRealName = strcaldaLorServiceName
            Case 4
                serviceName = "versaSRSReplication"
                serviceRealName = ""
            Case 5
                serviceName = "versaCRMMailIn"
                serviceRealName = strversaCRMMailInServiceName
            Case 6
                serviceName = "versaCRMMailOut"
                serviceRealName = strversaCRMMailOutServiceName
        End Select

        If serviceRealName <> "" Then
            serviceName = serviceRealName
        End If

        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> IsServiceDisabled for " & serviceName)

        Try
            ' Returns 1 - Service Disabled
            ' Returns -1 - Service Not Disabled

            Dim strQ As String = String.Empty
            ' Backslash and single quote are escaped because the name is placed inside a quoted
            ' WQL string literal.
            strQ = "SELECT StartMode FROM Win32_Service WHERE DisplayName = '" & serviceName.Replace("\", "\\").Replace("'", "\'") & "'"
            Using getServiceStartupType As New ManagementObjectSearcher(strQ)
            Using services As ManagementObjectCollection = getServiceStartupType.Get()

            For Each service As ManagementObject In services
                ' StartMode is compared in upper case, so any casing of "Disabled" matches.
                If CStr(service.Item("StartMode")).ToUpper = "DISABLED" Then
                    intReturn = 1
                End If
            Next
            End Using
            End Using
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> " & vbTab & If(intReturn = 1, "YES - Skip Service", "NO"))
        Catch ex As Exception
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Method IsServiceDisabled Failed: " & ex.Source & " - " & ex.Message)
            ' The caller still receives -1 here, so a WMI failure never skips a service.
            _intErrorCode = 1006
        End Try

        Return intReturn

    End Function

    ''' <summary>
    ''' Maps a shared error code to the text that replaces [ERRORCODE] in alerts. Zero and any
    ''' unlisted value give "No Error Code".
    ''' </summary>
    Public Function GetErrorByErrorCode(_intErrorCode As Integer) As String
        Dim strReturn As String = "No Error Code"
        Select Case _intErrorCode
            Case 1000
                strReturn = "Method GetServicesDateTimeStamp Failed"
            Case 1001
                strReturn = "Method CheckTimeStamp Failed"
            Case 1002
                strReturn = "Method RestartService Failed"
            Case 1003
                strReturn = "Failed To Start Service"
            Case 1004
                strReturn = "Method IsServiceRunning Failed"
            Case 1005
                strReturn = "Method GetServiceStartupType Failed"
            Case 1006
                strReturn = "Method IsServiceDisabled Failed"
            Case 1007
                strReturn = "Force Restart of Service"
            Case 1008
                strReturn = "Connection to SQL Server has failed"
            Case 1009
                strReturn = "Service Is Not Running - Force Restart"
        End Select
        Return strReturn
    End Function

    ''' <summary>
    ''' Clears the shared code on entry and returns True when the stamp is at least ServiceThreshold
    ''' seconds old. Stamps in the future count as fresh.
    ''' </summary>
    Public Function CheckTimeStamp(datServiceDateTimeStamp As Date) As Boolean

        Dim blnReturn As Boolean = False
        _intErrorCode = 0
        Try

            ' DateDiff(Now, stamp) is negative for a past stamp. With threshold 300, a stamp
            ' exactly 300 seconds old gives -300 and is stale, while one 299 seconds old gives
            ' -299 and is fresh.
            If DateDiff(DateInterval.Second, Now(), datServiceDateTimeStamp) <= (-1 * intServiceThreshold) Then
                ' Outside Of Threshold - Returning TRUE
                blnReturn = True
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> CheckTimeStamp: Outside Threshold")
            Else
                ' Inside Of Threshold - Returning FALSE
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> CheckTimeStamp: Inside Threshold")
            End If

        Catch ex As Exception
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Method CheckTimeStamp Failed: " & ex.Source & " - " & ex.Message)
            ' On failure the method returns False, so CheckServices goes on to the running check.
            _intErrorCode = 1001
        End Try

        Return blnReturn


    End Function

    ''' <summary>
    ''' Clears the forced-restart flag in row RecID 1 for IDs 1, 2, 3, 5 and 6. Any other ID leaves
    ''' strSQL empty and nothing is run.
    ''' </summary>
    Public Sub UpdateServiceRestart(ServiceID As Integer)
        Dim strSQL As String = String.Empty
        Dim strService As String = String.Empty

        Select Case ServiceID
            Case 1
                strSQL = "UPDATE tbl_ServiceState SET dalvaRiaRestart = 0 WHERE RecID = 1"
                strService = "dalvaRia"
            Case 2
                strSQL = "UPDATE tbl_ServiceState SET obnoTiaRestart = 0 WHERE RecID = 1"
                strService = "obnoTia"
            Case 3
                strSQL = "UPDATE tbl_ServiceState SET caldaLorRestart = 0 WHERE RecID = 1"
                strService = "caldaLor"
            Case 5
                strSQL = "UPDATE tbl_VCRMServiceState SET versaCRMMailInRestart = 0 WHERE RecID = 1"
                strService = "versaCRMMailIn"
            Case 6
                strSQL = "UPDATE tbl_VCRMServiceState SET versaCRMMailOutRestart = 0 WHERE RecID = 1"
                strService = "versaCRMMailOut"
        End Select

        If strSQL <> "" Then
            Dim db As Database
            Dim intNumRecs As Integer
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> About To Update " & strService & " Restart Status")
            Try

                db = New SqlDatabase(strConnect)
                ' The affected-row count is kept but not checked, so an update that matches no row
                ' is still logged as updated.
                intNumRecs = db.ExecuteNonQuery(CommandType.Text, strSQL)
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Restart Status Updated")

            Catch ex As Exception
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Failed To Update Service Restart Status. " & ex.Source & " - " & ex.Message)
            End Try

        End If

    End Sub


    ''' <summary>
    ''' Writes the monitor's own heartbeat into tbl_ServiceState row RecID 1 and returns the number
    ''' of rows affected, or 0 when the update fails.
    ''' </summary>
    Public Function UpdateDTStamp() As Integer

        Dim db As Database
        Dim strSQL As String = ""
        Dim intNumRecs As Integer = 0

        Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> About To update Date / Time Stamp for versaSRS Service Monitor ")
        intNumRecs = 0

        Try
            ' The date goes into the SQL as a quoted literal, formatted by
            ' DBTools.DBDateWriteFormat using the format set in Initialise.
            strSQL = "UPDATE tbl_ServiceState SET versaSRSServiceMonitor = '" & DBTools.DBDateWriteFormat(Now()) & "' WHERE RecID = 1"
            db = New SqlDatabase(strConnect)
            intNumRecs = db.ExecuteNonQuery(CommandType.Text, strSQL)

            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Date/Time Stamp Updated")

        Catch ex As Exception
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Failed to update Service Date/Time Stamp. " & ex.Source & " - " & ex.Message)
        End Try

        Return intNumRecs

    End Function

    ''' <summary>
    ''' Reads stamps and forced-restart flags for dalvaRia, obnoTia, caldaLor and replication from
    ''' row RecID 1. Clears the shared code on entry; on failure it returns an empty DataSet and
    ''' sets 1008 for SQL errors or 1000 for any other error.
    ''' </summary>
    Public Function GetSRSServicesDateTimeStamp() As DataSet

        Dim strSQL As String = String.Empty
        _intErrorCode = 0
        Dim dtsResults As New DataSet
        Try

            Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
            strSQL = "SELECT ObnoTia, obnoTiaRestart, DalvaRia, DalvaRiaRestart, CaldaLor, CaldaLorRestart, VersaSRSReplication, VersaSRSReplicationRestart FROM tbl_ServiceState WHERE RecID = 1"
            dtsResults = db.ExecuteDataSet(CommandType.Text, strSQL)
            ' Renaming the table to DTS does not affect CheckServices, which reads Tables(0) by
            ' position.
            dtsResults.Tables(0).TableName = "DTS"

        Catch ex As Data.SqlClient.SqlException
            ' The SqlException Catch comes before the general one, so database errors get the
            ' distinct code 1008.
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Method GetSRSServicesDateTimeStamp Failed with SQL Exception")
            _intErrorCode = 1008
        Catch ex As Exception
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Method GetSRSServicesDateTimeStamp Failed: " & ex.Source & " - " & ex.Message)
            _intErrorCode = 1000
        End Try

        Return dtsResults

    End Function

    ''' <summary>
    ''' Like the SRS read, but for the two mail services in tbl_VCRMServiceState. Every failure
    ''' gives 1000.
    ''' </summary>
    Public Function GetCRMServicesDateTimeStamp() As DataSet

        Dim strSQL As String = String.Empty
        _intErrorCode = 0

        Dim dtsResults As New DataSet
        Try

            Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
            strSQL = "SELECT versaCRMMailOut, versaCRMMailOutRestart, versaCRMMailIn, versaCRMMailInRestart FROM tbl_VCRMServiceState WHERE RecID = 1"
            dtsResults = db.ExecuteDataSet(CommandType.Text, strSQL)
            dtsResults.Tables(0).TableName = "DTS"

        Catch ex As Exception
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Method GetCRMServicesDateTimeStamp Failed: " & ex.Source & " - " & ex.Message)
            _intErrorCode = 1000
        End Try

        Return dtsResults

    End Function

    ''' <summary>
    ''' Fills the five ByRef fields from the template element named after the service ID and returns
    ''' False when the file cannot be loaded or read. SuccessEmail selects the successmessage child
    ''' instead of mailmessage.
    ''' </summary>
    Public Function LoadEmailTemplate(strMailTemplate As String, intServiceID As Integer, ByRef strMailTo As String, ByRef strMailCc As String, ByRef strMailBcc As String, ByRef strMailSubject As String, ByRef strMailMessage As String, Optional SuccessEmail As Boolean = False) As Boolean

        Dim blnReturn As Boolean = True
        Dim objXML As New XmlDocument
        Dim strLoadNode As String = String.Empty
        Dim strNodeargument As String = String.Empty

        ' Cleared first so that a failed load leaves empty values, which SendEmailAlert rejects.
        strMailTo = String.Empty
        strMailCc = String.Empty
        strMailBcc = String.Empty
        strMailSubject = String.Empty
        strMailMessage = String.Empty

        Try

            ' strMailTemplate is a ByVal parameter here, so the fallback path changes only this
            ' call, not the class field.
            If Not File.Exists(strMailTemplate) Then
                strMailTemplate = System.AppDomain.CurrentDomain.BaseDirectory
                If Mid(strMailTemplate, Len(strMailTemplate), 1) <> "\" Then
                    strMailTemplate &= "\"
                End If
                strMailTemplate &= "EmailTemplates.xml"
            End If

            ' A missing or malformed file throws, and the Catch below returns False.
            objXML.Load(strMailTemplate)

            Dim listTemplates As XmlNodeList

            ' IDs 4 and any unlisted value leave listTemplates as Nothing. The For Each then
            ' throws, and the method returns False.
            Select Case intServiceID
                Case 1
                    listTemplates = objXML.GetElementsByTagName("dalvaRia")
                Case 2
                    listTemplates = objXML.GetElementsByTagName("obnoTia")
                Case 3
                    listTemplates = objXML.GetElementsByTagName("caldaLor")
                Case 5
                    listTemplates = objXML.GetElementsByTagName("versaCRMMailIn")
                Case 6
                    listTemplates = objXML.GetElementsByTagName("versaCRMMailOut")
            End Select

            ' Every element with the tag is read in document order, so a later element's children
            ' override an earlier one's.
            For Each node As XmlNode In listTemplates
                Dim children As XmlNodeList = node.ChildNodes
                For Each subnode As XmlNode In children

                    strLoadNode = subnode.Name
                    strNodeargument = subnode.InnerText

                    If SuccessEmail = False Then
                        ' Child element names are compared in lower case, so MailTo and mailto
                        ' both match.
                        Select Case strLoadNode.ToLower
                            Case "mailto"
                                strMailTo = strNodeargument
                            Case "mailcc"
                                strMailCc = strNodeargument
                            Case "mailbcc"
                                strMailBcc = strNodeargument
                            Case "mailsubject"
                                strMailSubject = strNodeargument
                            Case "mailmessage"
                                strMailMessage = strNodeargument
                        End Select
                    Else
                        Select Case strLoadNode.ToLower
                            Case "mailto"
                                strMailTo = strNodeargument
                            Case "mailcc"
                                strMailCc = strNodeargument
                            Case "mailbcc"
                                strMailBcc = strNodeargument
                            Case "mailsubject"
                                strMailSubject = strNodeargument
                            Case "successmessage"
                                strMailMessage = strNodeargument
                        End Select
                    End If

                Next
            Next

        Catch ex As Exception
            blnReturn = False
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Failed to load email template: " & ex.Source & " - " & ex.Message)
        End Try

        objXML = Nothing

        Return blnReturn

    End Function

    ''' <summary>
    ''' Mails strStatisticsMessage through the versaSRSStatistics template element. It has no Try,
    ''' so a template load failure propagates to Process.
    ''' </summary>
    Public Function SendEmailStatistics() As Boolean

        Dim blnReturn As Boolean = False
        Dim strMailTo As String = String.Empty
        Dim strMailCc As String = String.Empty
        Dim strMailBcc As String = String.Empty
        Dim strMailSubject As String = String.Empty
        Dim strMailMessage As String = String.Empty

        Quiksoft.EasyMail.SMTP.License.Key = "YOUR-EASYMAIL-SMTP-LICENSE-KEY"
        Quiksoft.EasyMail.SSL.License.Key = "YOUR-EASYMAIL-SSL-LICENSE-KEY"

        Dim objMessage As New EmailMessage
        Dim objRecipient As New Recipient
        objMessage.Reset()
        objMessage.Recipients.Clear()
        objMessage.BodyParts.Clear()

        Dim objXML As New XmlDocument
        Dim strLoadNode As String = String.Empty
        Dim strNodeargument As String = String.Empty

        ' Unlike LoadEmailTemplate, this writes the fallback path into the class field, so later
        ' alerts and statistics mails use the fallback path directly.
        If Not File.Exists(strMailTemplate) Then
            strMailTemplate = System.AppDomain.CurrentDomain.BaseDirectory
            If Mid(strMailTemplate, Len(strMailTemplate), 1) <> "\" Then
                strMailTemplate &= "\"
            End If
            strMailTemplate &= "EmailTemplates.xml"
        End If

        objXML.Load(strMailTemplate)

        ' Children are read as in LoadEmailTemplate, with the same case-insensitive names and
        ' later elements overriding earlier ones.
        Dim listTemplates As XmlNodeList = objXML.GetElementsByTagName("versaSRSStatistics")
        For Each node As XmlNode In listTemplates
            Dim children As XmlNodeList = node.ChildNodes
            For Each subnode As XmlNode In children
                strLoadNode = subnode.Name
                strNodeargument = subnode.InnerText
                Select Case strLoadNode.ToLower
                    Case "mailto"
                        strMailTo = strNodeargument
                    Case "mailcc"
                        strMailCc = strNodeargument
                    Case "mailbcc"
                        strMailBcc = strNodeargument
                    Case "mailsubject"
                        strMailSubject = strNodeargument
                    Case "mailmessage"
                        strMailMessage = strNodeargument
                End Select
            Next
        Next

        ' The same four non-empty fields are required as for alerts. Otherwise the method returns
        ' False without sending.
        If strMailTo <> "" And strMailSubject <> "" And strMailMessage <> "" And strMailFrom <> "" Then

            Dim oMailOut As New MailOutUtils
            oMailOut.LogFile = strDebugLogFileName

            Dim strSubject As String = ""
            Dim strMessage As String = ""

            strSubject = strMailSubject
            strMessage = strMailMessage

            objMessage.From.Email = strMailFrom
            Call oMailOut.AddRecipients(objMessage, strMailTo, strMailCc, strMailBcc)

            ' Search and replace certain words in the Body
            strMessage = Replace(strMessage, "[STATISTICBODY]", strStatisticsMessage, 1, -1, CompareMethod.Text)

            objMessage.Subject = strSubject
            objMessage.BodyParts.Add(strMessage, BodyPartFormat.HTML)

            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> About to send email statistics")
            ' The same SMTP settings and server array are used as in SendEmailAlert.
            blnReturn = oMailOut.SendEmailObject(objMessage, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, False, "", strSMTPDateHeaderFormat, strSMTPDateHeaderTimeZone, intNumSMTPRetries, True)

            If blnReturn = False Then
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Failed to send email statistics: " & oMailOut.SendMailErrorMessage)
            Else
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Email statistics sent")
            End If

            oMailOut = Nothing

        End If

        objMessage = Nothing
        objRecipient = Nothing

        Return blnReturn

    End Function

    ''' <summary>
    ''' Logs the memory of the process named after the service's built-in name, and also adds the
    ''' figures to the statistics text when statistics are on. A configured display name is only
    ''' used to confirm through WMI that the service exists.
    ''' </summary>
    Private Sub ShowProcessStats(intServiceID As Integer)

        Dim Processes() As Process
        Dim intCount As Integer = 0
        Dim strProcessName As String = String.Empty
        Dim strServiceName As String = String.Empty
        Dim strMessage As String = String.Empty

        Select Case intServiceID
            Case 1
                strProcessName = "dalvaRia"
                strServiceName = strdalvaRiaServiceName
            Case 2
                strProcessName = "obnoTia"
                strServiceName = strobnoTiaServiceName
            Case 3
                strProcessName = "caldaLor"
                strServiceName = strcaldaLorServiceName
            Case 4
                strProcessName = "versaSRSReplication"
                strServiceName = ""
            Case 5
                strProcessName = "versaCRMMailIn"
                strServiceName = strversaCRMMailInServiceName
            Case 6
                strProcessName = "versaCRMMailOut"
                strServiceName = strversaCRMMailOutServiceName
        End Select

        ' Without a configured display name, the built-in name is also used as the WMI display
        ' name.
        If strServiceName = "" Then strServiceName = strProcessName

        Try

            Dim blnFoundService As Boolean = False
            ' Matches the process name without its .exe extension. No process at all is logged as
            ' an error and nothing is added to the statistics text.
            Processes = GetProcessesByName(strProcessName)
            If Processes Is Nothing OrElse Processes.Length = 0 Then
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> ERROR: Process is not running")
            Else
                Dim strQ As String = String.Empty
                For intCount = 0 To Processes.Length - 1

                    strQ = ""
                    ' The query does not depend on the current process, so when the service exists
                    ' the first process in the array is the one reported.
                    strQ = "SELECT DisplayName FROM Win32_Service WHERE DisplayName = '" & strServiceName.Replace("\", "\\").Replace("'", "\'") & "'"
                    Dim getServiceStartupType As New ManagementObjectSearcher(strQ)
                    Dim services As ManagementObjectCollection = getServiceStartupType.Get()
                    For Each service As ManagementObject In services
                        ' Compares ignoring case. service.Item is an Object, converted to String
                        ' for the comparison.
                        If String.Compare(service.Item("DisplayName"), strServiceName, True) = 0 Then
                            ' Sizes are divided by 1000, not 1024. For example, 52,428,800 bytes
                            ' is shown as 52,429 Kb.
                            strMessage = ">> Virtual Memory Size: " & Format(Processes(intCount).VirtualMemorySize64 / 1000, "#,##0") & " Kb" & vbCrLf & _
                                         ">> Private Memory Size: " & Format(Processes(intCount).PrivateMemorySize64 / 1000, "#,##0") & " Kb" & vbCrLf & _
                                         ">> Non Paged System Memory Size: " & Format(Processes(intCount).NonpagedSystemMemorySize64 / 1000, "#,##0") & " Kb" & vbCrLf & _
                                         ">> Paged Memory Size: " & Format(Processes(intCount).PagedMemorySize64 / 1000, "#,##0") & " Kb" & vbCrLf & _
                                         ">> Paged System Memory Size: " & Format(Processes(intCount).PagedSystemMemorySize64 / 1000, "#,##0") & " Kb" & vbCrLf & vbCrLf

                            blnFoundService = True
                            Exit For
                        End If
                    Next
                    If blnFoundService = True Then
                        Exit For
                    End If
                Next
                ' If WMI found no matching service, the heading is logged with an empty body.
                Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> " & strServiceName & " Memory Usage: " & vbCrLf & strMessage)
                If intEmailStatistics > 0 Then
                    strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> " & strServiceName & " Memory Usage: " & vbCrLf & strMessage
                End If
            End If

        Catch ex As Exception
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> ShowProcessStats Error: " & ex.Source & " - " & ex.Message)
            If intEmailStatistics > 0 Then
                strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> ShowProcessStats Error: " & ex.Source & " - " & ex.Message & vbCrLf
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Reports size, free space and used percentage for every local fixed disk. A plain-text
    ''' version goes to the log and an HTML version with a coloured bar goes to the statistics mail.
    ''' </summary>
    Private Sub ShowDiskUsage()

        Dim strQuery As String = String.Empty

        strQuery = "SELECT * FROM Win32_LogicalDisk"
        ' A Nothing scope gives a searcher on the local machine's default namespace. A Nothing
        ' result would make the Get call below throw inside the Try.
        Dim selectQuery As ManagementObjectSearcher = ManagementObjectSearchWithNotification(Nothing, strQuery)

        Dim strMessage As String = String.Empty
        Dim strMessageL As String = String.Empty

        Dim dblAvailableFreeSpace As Double = 0
        Dim dblTotalSize As Double = 0
        Dim dblPercentUsedSpace As Double = 0

        Try

            For Each System_Drive As ManagementObject In selectQuery.Get()
                ' DriveType 3 is a local disk, so network and removable drives are left out, and
                ' the Drive Type text below always reads Local Disk.
                If CInt(System_Drive("DriveType")) = 3 Then
                    ' Size and FreeSpace are bytes, converted to GB through three divisions by
                    ' 1024. For example, 536,870,912,000 bytes gives 500 GB.
                    dblTotalSize = Convert.ToDouble(Decimal.Parse(CStr(System_Drive("Size") / 1024 / 1024 / 1024)))
                    dblAvailableFreeSpace = Convert.ToDouble(Decimal.Parse(CStr(System_Drive("FreeSpace") / 1024 / 1024 / 1024)))
                    If dblTotalSize > 0 Then
                        ' For example, 500 GB total with 100 GB free gives 80% used.
                        dblPercentUsedSpace = Convert.ToDouble(Decimal.Parse(CStr(((dblTotalSize - dblAvailableFreeSpace) / dblTotalSize) * 100)))
                    Else
                        dblPercentUsedSpace = 0
                    End If
                    strMessage = strMessage & ">> Name: " & Clean(System_Drive("Name")) & vbCrLf & _
                                 ">> Volume Name: " & Clean(System_Drive("VolumeName")).ToString & vbCrLf & _
                                 ">> Drive Type: " & (IIf(CInt(System_Drive("DriveType")) = 3, "Local Disk", IIf(CInt(System_Drive("DriveType")) = 4, "Network Drive", "Unknown"))).ToString & vbCrLf & _
                                 ">> File System: " & Clean(System_Drive("FileSystem")).ToString & vbCrLf & _
                                 ">> Total Size: " & FormatNumber(dblTotalSize, 2).ToString & " GB" & vbCrLf & _
                                 ">> Free Space: " & FormatNumber(dblAvailableFreeSpace, 2).ToString & " GB" & vbCrLf
                    strMessageL = strMessageL & ">> Name: " & Clean(System_Drive("Name")) & vbCrLf & _
                                 ">> Volume Name: " & Clean(System_Drive("VolumeName")).ToString & vbCrLf & _
                                 ">> Drive Type: " & (IIf(CInt(System_Drive("DriveType")) = 3, "Local Disk", IIf(CInt(System_Drive("DriveType")) = 4, "Network Drive", "Unknown"))).ToString & vbCrLf & _
                                 ">> File System: " & Clean(System_Drive("FileSystem")).ToString & vbCrLf & _
                                 ">> Total Size: " & FormatNumber(dblTotalSize, 2).ToString & " GB" & vbCrLf & _
                                 ">> Free Space: " & FormatNumber(dblAvailableFreeSpace, 2).ToString & " GB" & vbCrLf
                    ' Critical is tested first. For example, with warning 80 and critical 90, 85%
                    ' is reported as WARNING and 92% as CRITICAL.
                    If dblPercentUsedSpace >= dblDiskSpaceThresholdCritical Then
                        strMessage = strMessage & ">> *** Disk space usage has reached CRITICAL state. Currently used " & FormatNumber(dblPercentUsedSpace, 1).ToString & "% ***" & vbCrLf
                        ' The bar is 600 px times the used fraction rounded to two places, minus 4
                        ' px of padding. For example, 80% gives 600 × 0.80 − 4 = 476 px.
                        strMessageL = strMessageL & ">> *** Disk space usage has reached CRITICAL state. Currently used " & FormatNumber(dblPercentUsedSpace, 1).ToString & "% ***" & vbCrLf & _
                                      "<div style=""position:relative; border: solid 1px #eeeeee; width: 600px; height: 26px; background-color: #eeeeee;""><div style=""position: absolute; padding: 2px; height: 22px; width: " & (CInt(600 * FormatNumber(dblPercentUsedSpace / 100, 2)) - 4).ToString & "px; background-color: #ff0000;"">" & FormatNumber(dblPercentUsedSpace, 1).ToString & "%</div></div>" & vbCrLf
                    ElseIf dblPercentUsedSpace >= dblDiskSpaceThresholdWarning Then
                        strMessage = strMessage & ">> *** WARNING! Disk space usage has reached " & FormatNumber(dblPercentUsedSpace, 1).ToString & "% ***" & vbCrLf
                        strMessageL = strMessageL & ">> *** WARNING! Disk space usage has reached " & FormatNumber(dblPercentUsedSpace, 1).ToString & "% ***" & vbCrLf & _
                                      "<div style=""position:relative; border: solid 1px #eeeeee; width: 600px; height: 26px; background-color: #eeeeee;""><div style=""position: absolute; padding: 2px; height: 22px; width: " & (CInt(600 * FormatNumber(dblPercentUsedSpace / 100, 2)) - 4).ToString & "px; background-color: #e48d44;"">" & FormatNumber(dblPercentUsedSpace, 1).ToString & "%</div></div>" & vbCrLf
                    Else
                        strMessage = strMessage & ">> Percentage Used: " & FormatNumber(dblPercentUsedSpace, 1).ToString & "%" & vbCrLf
                        strMessageL = strMessageL & ">> Percentage Used: " & FormatNumber(dblPercentUsedSpace, 1).ToString & "%" & vbCrLf & _
                                      "<div style=""position:relative; border: solid 1px #eeeeee; width: 600px; height: 26px; background-color: #eeeeee;""><div style=""position: absolute; padding: 2px; height: 22px; width: " & (CInt(600 * FormatNumber(dblPercentUsedSpace / 100, 2)) - 4).ToString & "px; background-color: #42c81b;"">" & FormatNumber(dblPercentUsedSpace, 1).ToString & "%</div></div>" & vbCrLf
                    End If
                    strMessage = strMessage & vbCrLf
                    strMessageL = strMessageL & vbCrLf
                End If
            Next
            ' Logged once after all disks, so a failure partway through loses the text built so
            ' far.
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Logical Disk Information: " & vbCrLf & strMessage)
            If intEmailStatistics > 0 Then
                strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> Logical Disk Information: " & vbCrLf & strMessageL
            End If

        Catch ex As Exception
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> ShowDiskUsage Error: " & ex.Source & " - " & ex.Message)
            If intEmailStatistics > 0 Then
                strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> ShowDiskUsage Error: " & ex.Source & " - " & ex.Message & vbCrLf
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Two independent Try blocks, so a failure while reading IIS pools still lets the SQL Server
    ''' section run.
    ''' </summary>
    Private Sub ShowApplicationPoolUsage()

        Try

            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> Application Pool Usage: ")
            If intEmailStatistics > 0 Then
                strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> Application Pool Usage: " & vbCrLf
            End If

            ' ServerManager reads the local IIS configuration. The Using block disposes it after
            ' the pools are read.
            Using manager As Microsoft.Web.Administration.ServerManager = New Microsoft.Web.Administration.ServerManager
            Dim collection As Microsoft.Web.Administration.ApplicationPoolCollection = manager.ApplicationPools
            Dim objAppPool As Microsoft.Web.Administration.ApplicationPool
            ' Split does not trim the entries. "DefaultAppPool, Api" yields " Api", which does not
            ' match a pool named Api.
            Dim arrAppPools() As String = Split(ConfigurationManager.AppSettings("LogApplicationPoolUsage"), ",")
            Dim blnAppPool As Boolean = False
            Dim intCount As Integer = 0
            Dim strMessage As String = String.Empty
            For Each objAppPool In collection
                blnAppPool = False
                For intCount = 0 To UBound(arrAppPools)
                    If String.Compare(objAppPool.Name, arrAppPools(intCount), True) = 0 Then
                        blnAppPool = True
                    End If
                Next
                If blnAppPool = True Then
                    ' State values 0 to 3 are shown as Starting, Running, Stopping and Stop;
                    ' anything else is shown as Unknown.
                    strMessage = strMessage & ">> Application Pool: " & objAppPool.Name & vbCrLf & _
                                 ">> Framework Version: " & objAppPool.ManagedRuntimeVersion & vbCrLf & _
                                 ">> State: " & IIf(objAppPool.State = "1", "Running", IIf(objAppPool.State = "2", "Stopping", IIf(objAppPool.State = "3", "Stop", IIf(objAppPool.State = "0", "Starting", "Unknown")))) & vbCrLf & _
                                 ">> Restart Time (Mins.): " & objAppPool.Recycling.PeriodicRestart.Time.ToString & vbCrLf & _
                                 ">> Restart Duration (Mins.): " & objAppPool.Recycling.PeriodicRestart.Time.Duration.TotalMinutes & vbCrLf

                    If objAppPool.WorkerProcesses.Count > 0 Then
                        For Each wp As Microsoft.Web.Administration.WorkerProcess In objAppPool.WorkerProcesses
                            ' GetProcessById throws when the worker process has already exited.
                            ' The Catch then ends the pool section and the text collected so far
                            ' is not logged.
                            Dim wProcess As Process = GetProcessById(wp.ProcessId)
                            ' Divided by 1024 here, unlike ShowProcessStats. For example,
                            ' 104,857,600 bytes shows as 102,400 KB.
                            strMessage = strMessage & ">> Virtual Memory: " & Format(wProcess.VirtualMemorySize64 / 1024, "#,##0") & " KB" & vbCrLf & _
                                                      ">> Private Memory: " & Format(wProcess.PrivateMemorySize64 / 1024, "#,##0") & " KB" & vbCrLf
                            wProcess.Dispose()
                        Next
                    Else
                        strMessage = strMessage & ">> No Worker Process for " & objAppPool.Name & vbCrLf
                    End If
                    strMessage = strMessage & vbCrLf
                End If
            Next

            Logging.WriteToLogFile(strDebugLogFileName, strMessage)
            If intEmailStatistics > 0 Then
                strStatisticsMessage = strStatisticsMessage & strMessage & vbCrLf
            End If
            End Using

        Catch ex As Exception
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> ShowApplicationPoolUsage Error: " & ex.Source & " - " & ex.Message)
            If intEmailStatistics > 0 Then
                strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> ShowApplicationPoolUsage Error: " & ex.Source & " - " & ex.Message & vbCrLf
            End If
        End Try

        Try

            Dim intCount As Integer = 0
            Dim Processes() As Process
            Dim strMessage As String = String.Empty

            ' Every sqlservr process is listed, numbered from 1, so each SQL Server instance on
            ' the machine gets its own entry.
            Processes = GetProcessesByName("sqlservr")
            If Processes Is Nothing OrElse Processes.Length = 0 Then
                strMessage = strMessage & strMessage & ">> SQL Server Not running." & vbCrLf
            Else
                For intCount = 0 To Processes.Length - 1
                    strMessage = strMessage & ">> SQL Server Process " & (intCount + 1).ToString & vbCrLf & _
                                 ">> Virtual Memory: " & Format(Processes(intCount).VirtualMemorySize64 / 1024, "#,##0") & " KB" & vbCrLf & _
                                 ">> Private Memory: " & Format(Processes(intCount).PrivateMemorySize64 / 1024, "#,##0") & " KB" & vbCrLf & vbCrLf
                Next
            End If
            Processes = Nothing
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> SQL Server Usage: " & vbCrLf & strMessage)
            If intEmailStatistics > 0 Then
                strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> SQL Server Usage: " & vbCrLf & strMessage
            End If
        Catch ex As Exception
            Logging.WriteToLogFile(strDebugLogFileName, "" & Now() & ">> ShowApplicationPoolUsage (SQL Server) Error: " & ex.Source & " - " & ex.Message & vbCrLf)
            If intEmailStatistics > 0 Then
                strStatisticsMessage = strStatisticsMessage & "" & Now() & ">> ShowApplicationPoolUsage (SQL Server) Error: " & ex.Source & " - " & ex.Message & vbCrLf
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Builds a WMI searcher, using the scope only when one is given. Any exception is swallowed
    ''' and Nothing is returned.
    ''' </summary>
    Private Function ManagementObjectSearchWithNotification(scope As System.Management.ManagementScope, queryString As String) As ManagementObjectSearcher

        Dim objSearcher As ManagementObjectSearcher = Nothing

        Try

            If scope Is Nothing Then
                objSearcher = New ManagementObjectSearcher(queryString)
            Else
                Dim query As ObjectQuery = New ObjectQuery(queryString)
                objSearcher = New ManagementObjectSearcher(scope, query)
            End If

        Catch ex As Exception

        End Try

        Return objSearcher

    End Function

    ''' <summary>
    ''' Returns a single space for Nothing or an empty value, so an unlabelled volume shows as blank
    ''' rather than failing the string concatenation.
    ''' </summary>
    Private Function Clean(strValue As String) As String
        Return IIf(String.IsNullOrEmpty(strValue), " ", strValue)
    End Function

End Class
