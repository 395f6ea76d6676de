Imports AlreRen.belroLor.Library.Logging
Imports AlreRen.belroLor.Library.DBTools
Imports AlreRen.belroLor.Library.MailConstants
Imports AlreRen.belroLor.Library.StringEncryption
Imports AlreRen.belroLor.Library.ActiveDirectoryFunctions
Imports AlreRen.belroLor.Library.EmailToCallProcessing
Imports System.Web.Services
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.IO
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports AlreRen.belroLor.Library

Partial Public Class caldaLor
    ''' <summary>
    ''' Settings below are read once in the constructor; strSQL is shared and overwritten by
    ''' each query method.
    ''' </summary>
    Private strSQL As String = String.Empty
    Private strConnect As String = String.Empty
    Private intSiteID As Integer = 0
    Private intRegionID As Integer = 0
    Private strTempFolder As String = String.Empty
    Private strCustomServiceName As String = String.Empty
    Private strConnectionStringXML As String = String.Empty
    Private strCulture As String = String.Empty
    Private strCultureError As String = String.Empty
    Private strAppDBDateFormat As String = String.Empty
    Private strProxyURL As String = String.Empty
    Private strProxyPort As String = String.Empty
    Private strProxyUserName As String = String.Empty
    Private strProxyPassword As String = String.Empty
    Private strProxyDomain As String = String.Empty
    Private strSysServiceURL As String = String.Empty
    Private strSysServiceUserName As String = String.Empty
    Private strSysServicePassword As String = String.Empty
    Private strSysServiceDomain As String = String.Empty
    Private intSysServiceTimeout As Integer = 0
    Private intNumSMTPRetries As Integer = 0
    Private strSMTPLogFileName As String = String.Empty
    ''' <summary>
    ''' The upper bound is 1, so this array holds two servers, index 0 and index 1.
    ''' </summary>
    Private strSMTPServers(1) As String
    Private intSMTPTimeout As Integer = 0
    Private intSMTPPort As Integer = 0
    Private intSMTPAuthenticationMode As Integer = 0
    Private strSMTPAccount As String = String.Empty
    Private strSMTPPassword As String = String.Empty
    Private intSMTPSSLTLS As Integer = 0
    Private blnSMTPStartTLS As Boolean = False
    Private strSMTPDateHeaderFormat As String = String.Empty
    Private strSMTPDateHeaderTimeZone As String = String.Empty
    Private strDebugLogFilename As String = String.Empty
    Private intMaxFileSize As Integer = 0
    Private intLogRetentionDays As Integer = 0

    Private oCallTemplateDetails As New CallTemplateDetails
    Private oCallDetails As New CallDetails
    Private oCallUpdateTemplateDetails As New CallUpdateTemplateDetails
    Private oActionDetails As New ActionDetails
    Private oTaskActionDetails As New TaskActionDetails
    Private oMailUtil As New MailUtil
    Private oQueueDetails As New QueueDetails
    Private oSystemTools As New SystemTools

    Private blnProcessing As Boolean = False
    Private blnCriticalError As Boolean = False
    Private strCriticalError As String = String.Empty
    Private intRefreshRate As Integer = 0
    Private blnShutDown As Boolean = False
    Private strReportBaseURL As String = String.Empty
    Private intReportUpdateTemplateID As Integer = 0
    Private intEWSExchangeVersion As Integer = 0
    Private strEWSTimezone As String = String.Empty
    Private intMailOutProtocol As Integer = 0
    Private strLogTable As String = String.Empty
    Private storageConnectionString As String = String.Empty
    ''' <summary>
    ''' Shared across all instances, so each constructor call reloads the same settings object.
    ''' </summary>
    Private Shared oGlobalSettings As GlobalSettings = New GlobalSettings

    Public ReadOnly Property IsProcessing As Boolean
        Get
            Return blnProcessing
        End Get
    End Property

    Public ReadOnly Property IsCriticalError As Boolean
        Get
            Return blnCriticalError
        End Get
    End Property

    Public ReadOnly Property ShutDownService As Boolean
        Get
            Return blnShutDown
        End Get
    End Property

    Public ReadOnly Property ServiceRefreshRate As Integer
        Get
            Return intRefreshRate
        End Get
    End Property

    Public ReadOnly Property AsmName() As String
        Get
            Return [System].Reflection.Assembly.GetExecutingAssembly.GetName().Name.ToString
        End Get
    End Property

    Public ReadOnly Property AsmFQName() As String
        Get
            Return [System].Reflection.Assembly.GetExecutingAssembly.GetName().FullName.ToString
        End Get
    End Property

    Public ReadOnly Property CodeBase As String
        Get
            Return [System].Reflection.Assembly.GetExecutingAssembly.CodeBase
        End Get
    End Property

    Public ReadOnly Property Copyright() As String
        Get
            ' Index (0) throws if the assembly carries no such attribute, so the assembly must
            ' declare it; the same holds for Company, Description, Product and Title.
            Return CType([System].Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType([System].Reflection.AssemblyCopyrightAttribute), False)(0), [System].Reflection.AssemblyCopyrightAttribute).Copyright
        End Get
    End Property

    Public ReadOnly Property Company() As String
        Get
            Return CType([System].Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType([System].Reflection.AssemblyCompanyAttribute), False)(0), [System].Reflection.AssemblyCompanyAttribute).Company
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return CType([System].Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType([System].Reflection.AssemblyDescriptionAttribute), False)(0), [System].Reflection.AssemblyDescriptionAttribute).Description
        End Get
    End Property

    Public ReadOnly Property Product() As String
        Get
            Return CType([System].Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType([System].Reflection.AssemblyProductAttribute), False)(0), [System].Reflection.AssemblyProductAttribute).Product
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Return CType([System].Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType([System].Reflection.AssemblyTitleAttribute), False)(0), [System].Reflection.AssemblyTitleAttribute).Title
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return [System].Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString
        End Get
    End Property

    ''' <summary>
    ''' Loads configuration and global settings, applying a default to every value that is
    ''' missing or non-numeric, then opens the file log.
    ''' </summary>
    Public Sub New()

        strDebugLogFilename = "caldaLorLog.txt"
        strLogTable = "caldaLorLog"

        Try
            strCustomServiceName = System.Configuration.ConfigurationManager.AppSettings("CustomServiceName")
            If String.IsNullOrEmpty(strCustomServiceName) Then strCustomServiceName = "caldaLor"
        Catch ex As Exception
            strCustomServiceName = "caldaLor"
        End Try

        Try
            strConnectionStringXML = System.Configuration.ConfigurationManager.AppSettings("ConnectionStringXML")
        Catch ex As Exception
        End Try

        ' A connection string from the XML file takes precedence; the
        ' SqlServerConnectionString entry is used only when that yields nothing.
        If strConnectionStringXML <> "" Then strConnect = GetXMLConnectionString(strConnectionStringXML)

        If strConnect = "" Then
            strConnect = System.Configuration.ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString
        End If

        Try
            oGlobalSettings.ConnectionString = strConnect
            oGlobalSettings.LoadGlobalSettings()
        Catch ex As Exception
            ' strConnect is cleared so that Process later finds no connection string and stops
            ' the service.
            blnCriticalError = True
            strConnect = ""
            Shutdown()
        End Try

        storageConnectionString = oGlobalSettings.AzureStorageConnectionString

        ' A storage connection string turns off the file log; strDebugLogFilename is left
        ' empty and every file log step is skipped.
        If storageConnectionString = "" Then

            strTempFolder = oGlobalSettings.TempFolder

            ' A trailing backslash is added so the file name can be appended, e.g. C:\Temp
            ' becomes C:\Temp\caldaLorLog.txt.
            If Len(strTempFolder) <> 0 Then
                If Mid(strTempFolder, (Len(strTempFolder)), 1) <> "\" Then
                    strTempFolder = strTempFolder & "\"
                End If
            End If

            If strTempFolder <> "" AndAlso Not IO.Directory.Exists(strTempFolder) Then
                WriteToEventLog("Create log folder """ & strTempFolder & """", strCustomServiceName, EventLogEntryType.Information, "Application")
                IO.Directory.CreateDirectory(strTempFolder)
            End If

            strDebugLogFilename = strTempFolder & strDebugLogFilename

        Else

            strDebugLogFilename = ""

        End If

        intLogRetentionDays = oGlobalSettings.LogFilesRetentionDays

        strCulture = ""
        Try
            ' A missing key returns Nothing, so Trim throws and the catch leaves the culture
            ' empty.
            strCulture = System.Configuration.ConfigurationManager.AppSettings("Culture").Trim
        Catch ex As Exception
            strCulture = ""
        End Try

        ChangeCulture(strCulture)
        strAppDBDateFormat = ""

        Try
            strAppDBDateFormat = System.Configuration.ConfigurationManager.AppSettings("DBDateFormat").Trim
        Catch ex As Exception
            strAppDBDateFormat = ""
        End Try

        ' This default applies when the key is missing or blank; the value goes into
        ' DBTools.DBDateFormat, which is shared.
        If strAppDBDateFormat = "" Then strAppDBDateFormat = "yyyy/MM/dd HH:mm:ss"

        AlreRen.belroLor.Library.DBTools.DBDateFormat = strAppDBDateFormat

        Try
            intEWSExchangeVersion = oGlobalSettings.EWSExchangeVersion
        Catch ex As Exception
            intEWSExchangeVersion = 2
        End Try

        Try
            strEWSTimezone = oGlobalSettings.EWSTimezone
            ' A blank timezone falls back to the local standard time name.
            If strEWSTimezone = "" Then strEWSTimezone = TimeZoneInfo.Local.StandardName
        Catch ex As Exception
            strEWSTimezone = "GMT Standard Time"
        End Try

        ' Trim has no guard here, so a missing ReportURL key throws out of the constructor.
        strReportBaseURL = System.Configuration.ConfigurationManager.AppSettings("ReportURL").Trim
        intReportUpdateTemplateID = 0

        ' A non-numeric or missing value leaves the template ID at 0.
        If IsNumeric(System.Configuration.ConfigurationManager.AppSettings("ReportCallUpdateTemplateID")) Then
            intReportUpdateTemplateID = System.Configuration.ConfigurationManager.AppSettings("ReportCallUpdateTemplateID")
        End If

        If IsNumeric(oGlobalSettings.ServiceRefresh) Then
            intRefreshRate = oGlobalSettings.ServiceRefresh
        Else
            intRefreshRate = 60
        End If

        ' The 5-second floor is applied before the value becomes milliseconds, so the rate is
        ' never below 5000 ms.
        If intRefreshRate < 5 Then intRefreshRate = 5

        If IsNumeric(oGlobalSettings.SiteID) Then
            intSiteID = oGlobalSettings.SiteID
        Else
            intSiteID = 0
        End If

        If IsNumeric(oGlobalSettings.Region) Then
            intRegionID = oGlobalSettings.Region
        Else
            intRegionID = 1
        End If

        If IsNumeric(oGlobalSettings.MaxLogFileSize) Then
            intMaxFileSize = oGlobalSettings.MaxLogFileSize
            ' A non-numeric, zero or negative size falls back to 4096.
            If intMaxFileSize <= 0 Then intMaxFileSize = 4096
        Else
            intMaxFileSize = 4096
        End If

        strProxyURL = oGlobalSettings.ProxyURL
        strProxyPort = oGlobalSettings.ProxyPort
        strProxyUserName = oGlobalSettings.ProxyUsername
        strProxyPassword = oGlobalSettings.ProxyPassword
        strProxyDomain = oGlobalSettings.ProxyDomain
        strSysServiceURL = oGlobalSettings.SysServiceURL
        strSysServiceUserName = oGlobalSettings.SysServiceUserName
        strSysServicePassword = oGlobalSettings.SysServicePassword
        strSysServiceDomain = oGlobalSettings.SysServiceDomain

        If IsNumeric(oGlobalSettings.SysServiceTimeout) Then
            intSysServiceTimeout = oGlobalSettings.SysServiceTimeout
        Else
            intSysServiceTimeout = 5000
        End If

        ' Seconds become milliseconds here, e.g. a refresh of 60 gives 60000; the default is
        ' 60 and the floor is 5.
        intRefreshRate = intRefreshRate * 1000

        strSMTPServers(0) = oGlobalSettings.SMTPServer
        ' Both SMTP servers default to localhost when blank.
        If strSMTPServers(0) = "" Then strSMTPServers(0) = "localhost"

        strSMTPServers(1) = oGlobalSettings.SMTPServer2
        If strSMTPServers(1) = "" Then strSMTPServers(1) = "localhost"

        intSMTPTimeout = 0
        ' The timeout stays 0 unless the setting is positive.
        If oGlobalSettings.MailServerTimeout > 0 Then
            intSMTPTimeout = oGlobalSettings.MailServerTimeout
        End If

        intSMTPPort = 25
        If IsNumeric(oGlobalSettings.SMTPPort) Then
            intSMTPPort = oGlobalSettings.SMTPPort
        End If

        intNumSMTPRetries = 0
        If IsNumeric(oGlobalSettings.SMTPRetries) Then
            intNumSMTPRetries = oGlobalSettings.SMTPRetries
        End If

        ' Negative retry counts are clamped to 0.
        If intNumSMTPRetries < 0 Then intNumSMTPRetries = 0

        If IsNumeric(oGlobalSettings.SMTPAuthentication) Then
            intSMTPAuthenticationMode = oGlobalSettings.SMTPAuthentication
        Else
            intSMTPAuthenticationMode = 0
        End If

        strSMTPAccount = oGlobalSettings.SMTPAccount
        strSMTPPassword = oGlobalSettings.SMTPPassword
        strSMTPDateHeaderFormat = oGlobalSettings.SMTPDateHeaderFormat
        strSMTPDateHeaderTimeZone = oGlobalSettings.SMTPDateHeaderTimeZone
        intSMTPSSLTLS = oGlobalSettings.SMTPSSLTLS
        blnSMTPStartTLS = oGlobalSettings.SMTPStartTLS
        intMailOutProtocol = oGlobalSettings.MailOutProtocol
        ' A protocol of 0 is treated as 1.
        If intMailOutProtocol = 0 Then intMailOutProtocol = 1

        blnProcessing = False
        blnCriticalError = False
        strCriticalError = ""

        If strDebugLogFilename <> "" Then
            CreateLogFile(strDebugLogFilename, intLogRetentionDays)
        End If

        WriteToDebugLog(DateAndTime.Now & ">> ---- " & Product & " Version " & Version & " Starting ----")
        WriteToDebugLog(DateAndTime.Now & ">> Setting Culture " & strCultureError)

    End Sub

    ''' <summary>
    ''' Clears the busy flag so the first Process call is not skipped.
    ''' </summary>
    Public Sub OnStart()
        blnProcessing = False
        WriteToDebugLog(">> ---- " & Product & " (" & strCustomServiceName & ") service has started")
    End Sub

    Public Sub OnStop()
        WriteToDebugLog(">> ---- " & Product & " (" & strCustomServiceName & ") Stopping ----")
        blnProcessing = False
        ' The stop request is only recorded here and exposed through ShutDownService.
        blnShutDown = True
    End Sub

    Public Sub Shutdown()
        blnProcessing = False
        blnCriticalError = True
        WriteToDebugLog(">> ---- " & Product & " (" & strCustomServiceName & ") Shutting Down ----")
    End Sub

    ''' <summary>
    ''' Runs one cycle: scheduled calls, dormant calls, dormant tasks, then scheduled reports.
    ''' </summary>
    Public Sub Process()
        ' The culture is set again at the start of every cycle, not only in the constructor.
        ChangeCulture(strCulture)

        Try
            ' A cycle that starts while another is still running does nothing.
            If (blnProcessing = False) Then
                blnProcessing = True

                If blnCriticalError = True Then
                    If strCriticalError <> "" Then
                        WriteToDebugLog(DateAndTime.Now & ">> The service will shutdown as a result of the following error / condition:")
                        WriteToDebugLog(DateAndTime.Now & ">> " & strCriticalError)
                    End If
                    Shutdown()
                Else

                    WriteToDebugLog(DateAndTime.Now & ">> Cleanup log data older than " & intLogRetentionDays & " day(s)")

                    If strDebugLogFilename <> "" Then Check_LogFile(strDebugLogFilename, intMaxFileSize, intLogRetentionDays)

                    WriteToDebugLog(DateAndTime.Now & ">> About to start processing")

                    ' An empty connection string, including one cleared when global settings
                    ' failed to load, sets the critical error; the shutdown message and
                    ' Shutdown follow on the next cycle.
                    If strConnect <> "" Then

                        ' The helper objects get the connection string again on every cycle
                        ' before they are used.
                        oQueueDetails.ConnectionString = strConnect
                        oCallDetails.ConnectionString = strConnect
                        oCallTemplateDetails.ConnectionString = strConnect
                        oMailUtil.ConnectionString = strConnect
                        oActionDetails.ConnectionString = strConnect
                        oTaskActionDetails.ConnectionString = strConnect
                        oCallUpdateTemplateDetails.ConnectionString = strConnect

                        Process_ScheduledCalls()
                        Process_DormantCalls()
                        Process_DormantTasks()

                        Process_ScheduledReports()

                    Else
                        blnCriticalError = True
                        strCriticalError = "Critical Error! SQL Connection String not defined. Service Stopping..."
                    End If

                    blnProcessing = False
                End If
            End If
        Catch ex As Exception
            WriteToDebugLog(DateAndTime.Now & ">> Service Stopping - Unhandled Critical Error")
            WriteToDebugLog(DateAndTime.Now & ">> " & ex.Source & " - " & ex.Message & vbNewLine & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Reopens calls in status 8 whose DateEntered has been reached, sets each to status 1 and
    ''' writes an audit entry.
    ''' </summary>
    Public Sub Process_DormantCalls()

        Dim strLogDate As String = String.Empty
        Dim strLogData As String = String.Empty
        Dim lngDormantCallID As Integer = 0
        Dim intDormantCalls_Idx As Integer = 0
        Dim lngAuditLogTypeID As Integer = 0
        Dim dsDormantCalls As New DataSet

        WriteToDebugLog(DateAndTime.Now & ">> Checking For Dormant Calls")

        strLogDate = Format(DateAndTime.Now, "yyyy-MM-dd HH:mm:ss")

        Try
            ' DateDiff in minutes from now to DateEntered is zero or less when DateEntered
            ' falls in the current minute or earlier, so a call dated later in the same minute
            ' also qualifies.
            strSQL = "SELECT CallID FROM tbl_Calls WHERE ((DateDiff([Minute], '" & strLogDate & "', DateEntered) <= 0) AND CallStatusID = 8) ORDER BY CallID"

            dsDormantCalls = New SqlDatabase(strConnect).ExecuteDataSet(CommandType.Text, strSQL)
            ' The table is renamed so that the loop below can address it by name.
            dsDormantCalls.Tables(0).TableName = "DormantCalls"

            For intDormantCalls_Idx = 0 To dsDormantCalls.Tables("DormantCalls").Rows.Count - 1

                ' A null CallID becomes 0, and that row is skipped.
                If Not IsDBNull(dsDormantCalls.Tables("DormantCalls").Rows(intDormantCalls_Idx).Item("CallID")) Then
                    lngDormantCallID = dsDormantCalls.Tables("DormantCalls").Rows(intDormantCalls_Idx).Item("CallID")
                Else
                    lngDormantCallID = 0
                End If

                If Not lngDormantCallID = 0 Then
                    WriteToDebugLog(DateAndTime.Now & ">> Processing Call (Call Id: " & lngDormantCallID.ToString & ")")

                    ' A new CallDetails is used for each call so that no loaded state carries
                    ' over from the previous row.
                    Dim objCallDetails As New CallDetails

                    objCallDetails.ConnectionString = strConnect
                    objCallDetails.CallID = lngDormantCallID

                    If objCallDetails.GetCallDetails = True Then
                        objCallDetails.CallStatusID = 1

                        ' The audit entry is written only after the new status has been saved;
                        ' if loading or saving fails, the call is passed over without a log
                        ' line.
                        If objCallDetails.SetCallDetails = True Then

                            strLogData = oGlobalSettings.SysLabels("SysLabel1") & " Status changed from " & Get_CallStatus(8) & " to " & Get_CallStatus(1)
                            lngAuditLogTypeID = 17 'Call Status Changed

                            oActionDetails.Update_AuditLog(lngDormantCallID, 0, intSiteID, lngAuditLogTypeID, 1, strLogData, "", "", "", "", "", "", "", 0, 0, 1, 1, "")

                        End If
                    End If
                    objCallDetails = Nothing
                End If
            Next

            dsDormantCalls.Clear()
            dsDormantCalls.Dispose()
            dsDormantCalls = Nothing

        Catch ex As Exception
            ' An exception ends the whole batch, so calls after the failing row wait for the
            ' next cycle.
            WriteToDebugLog(DateAndTime.Now & ">> Failed When Processing Dormant Calls: " & ex.Source & " - " & ex.Message)
        End Try

        ' Outside the Try, so the stamp is updated even when processing failed.
        UpdateDTStamp(3)

    End Sub

    ''' <summary>
    ''' Reopens tasks in status 9 whose DateEntered has been reached, sets each to status 4,
    ''' audits it and raises a notification where one was requested.
    ''' </summary>
    Public Sub Process_DormantTasks()

        Dim strLogDate As String = String.Empty
        Dim strLogData As String = String.Empty
        Dim lngDormantTaskID As Integer = 0
        Dim intDormantTasks_Idx As Integer = 0
        Dim lngAuditLogTypeID As Integer = 0
        Dim blnAddTaskNotification As Boolean = False
        Dim dsDormantTasks As New DataSet

        WriteToDebugLog(DateAndTime.Now & ">> Checking For Dormant Tasks")

        strLogDate = Format(DateAndTime.Now, "yyyy-MM-dd HH:mm:ss")

        Try
            ' Uses the same minute-level DateDiff test as dormant calls.
            strSQL = "SELECT TaskID, NotificationWhenLogged FROM tbl_Actions WHERE ((DateDiff([Minute], '" & strLogDate & "', DateEntered) <= 0) AND ActionStatusID = 9) ORDER BY TaskID"

            dsDormantTasks = New SqlDatabase(strConnect).ExecuteDataSet(CommandType.Text, strSQL)
            dsDormantTasks.Tables(0).TableName = "DormantTasks"

            For intDormantTasks_Idx = 0 To dsDormantTasks.Tables("DormantTasks").Rows.Count - 1

                If Not IsDBNull(dsDormantTasks.Tables("DormantTasks").Rows(intDormantTasks_Idx).Item("TaskID")) Then
                    lngDormantTaskID = dsDormantTasks.Tables("DormantTasks").Rows(intDormantTasks_Idx).Item("TaskID")
                Else
                    lngDormantTaskID = 0
                End If

                ' A null notification flag is treated as no notification requested.
                If Not IsDBNull(dsDormantTasks.Tables("DormantTasks").Rows(intDormantTasks_Idx).Item("NotificationWhenLogged")) Then
                    blnAddTaskNotification = dsDormantTasks.Tables("DormantTasks").Rows(intDormantTasks_Idx).Item("NotificationWhenLogged")
                Else
                    blnAddTaskNotification = False
                End If

                If Not lngDormantTaskID = 0 Then
                    WriteToDebugLog(DateAndTime.Now & ">> Processing Task (Task Id: " & lngDormantTaskID.ToString & ")")

                    Dim objTaskDetails As New TaskDetails

                    objTaskDetails.ConnectionString = strConnect
                    objTaskDetails.TaskID = lngDormantTaskID

                    If objTaskDetails.GetTaskDetails = True Then
                        objTaskDetails.ActionStatusID = 4

                        If objTaskDetails.SetTaskDetails = True Then

                            strLogData = oGlobalSettings.SysLabels("SysLabel32") & " Status changed from " & Get_TaskStatus(9) & " to " & Get_TaskStatus(4)
                            lngAuditLogTypeID = 55 'Task Status Changed

                            oTaskActionDetails.Update_AuditLog(objTaskDetails.TaskID, objTaskDetails.RecordID, 1, intSiteID, lngAuditLogTypeID, 1, strLogData, "", "", "", "", "", "", "", 0, 0, 1, 1, "")

                        Else
                            WriteToDebugLog(DateAndTime.Now & ">> Failed to update Task status")
                        End If

                        ' The notification is attempted whenever the task loaded, whether or
                        ' not the status save succeeded.
                        If blnAddTaskNotification = True Then
                            ' A result greater than 0 counts as created; only then is
                            ' NotificationWhenLogged cleared.
                            If CreateTaskNotification(objTaskDetails, 1, False) > 0 Then
                                WriteToDebugLog(DateAndTime.Now & ">> Task notification created")
                                ClearTaskNotificationWhenLogged(objTaskDetails.TaskID)
                            Else
                                WriteToDebugLog(DateAndTime.Now & ">> Failed to create Task notification")
                            End If
                        End If

                    End If
                    objTaskDetails = Nothing
                End If
            Next

            dsDormantTasks.Clear()
            dsDormantTasks.Dispose()
            dsDormantTasks = Nothing

        Catch ex As Exception
            ' An exception ends the whole batch, so tasks after the failing row wait for the
            ' next cycle.
            WriteToDebugLog(DateAndTime.Now & ">> Failed When Processing Dormant Tasks: " & ex.Source & " - " & ex.Message)
        End Try

        ' Outside the Try, so the stamp is updated even when processing failed.
        UpdateDTStamp(3)

    End Sub

End Class
