' Builds a service object's working configuration and reports its lifecycle state to a host. The
' constructor resolves the database connection string, loads the shared GlobalSettings object with
' it, and copies those values and several appSettings entries into private fields, applying
' defaults and limits along the way. It also decides whether debug logs go to a file under the
' temp folder or to a storage account, and creates the log files. OnStart runs after construction:
' it sets mail library keys and may turn off escalations after a licence check. OnStop raises the
' shutdown flag that the host reads through ShutDownService.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml

Imports Microsoft.Exchange
Imports Microsoft.Exchange.WebServices


Imports Quiksoft.EasyMail.SMTP
Imports AlreRen.belroLor.Library
Imports AlreRen.belroLor.Library.Logging
Imports System.Net.Mail
Imports System.Configuration
Imports System.Reflection
Imports Microsoft.Exchange.WebServices.Data

Partial Public Class obnoTia

    Private strSQL As String = String.Empty
    Private objDataSet As New DataSet
    Private objWDataSet As New DataSet

    ''' <summary>
    ''' Filled first from the XML connection file, then from the config connection string; the
    ''' constructor clears it again if the global settings cannot be loaded.
    ''' </summary>
    Private strConnect As String = String.Empty
    Private intMailFormat As Integer = 0 ' Global Setting table
    Private intSiteID As Integer = 0 ' Global Setting table
    Private intRegionID As Integer = 0 ' Global Setting table
    Private intCodeBase As Integer = 0
    Private strLoggingBCCAddress As String = String.Empty
    Private strErrorEmail As String = String.Empty
    Private strTempFolder As String = String.Empty
    Private blnOwnerIsCallWatcher As Boolean = False


    Private intEmailResolveAndClose As Integer = 0
    Private blnNotifyOwnerOnEmailUpdateFromRequestor As Boolean
    Private blnCallEscalation As Boolean = False
    Private blnCallActionEscalation As Boolean = False
    Private blnExtendedLogging As Boolean = False
    Private blnCheckBodyForHTML As Boolean = False
    Private blnPriorityEscalation As Boolean = False
    Private blnReOpenClosed As Boolean = False

    ''' <summary>
    ''' Exposed through IsProcessing; OnStart and OnStop both set it back to False.
    ''' </summary>
    Private blnProcessing As Boolean = False
    Private blnSMTPLog As Boolean = False
    Private blnBranding As Boolean = False
    ''' <summary>
    ''' Set to True in this class only when the licence check in OnStart fails with a SqlException,
    ''' and exposed through IsCriticalError.
    ''' </summary>
    Private blnCriticalError As Boolean = False
    Private strCriticalError As String = String.Empty
    ''' <summary>
    ''' Becomes True only in OnStop and is exposed through ShutDownService.
    ''' </summary>
    Private blnShutDown As Boolean = False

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

    Private strCustomServiceName As String = String.Empty

    Private strConnectionStringXML As String = String.Empty

    Private strCulture As String = String.Empty
    Private strCultureError As String = String.Empty

    Private strAppDBDateFormat As String = String.Empty

    ' SMTP Settings
    Private intNumSMTPRetries As Integer = 0
    Private strSMTPLogFileName As String = String.Empty
    ''' <summary>
    ''' A VB upper bound of 1 gives two slots, a primary and a secondary server; the constructor
    ''' fills each one and uses "localhost" for any that is empty.
    ''' </summary>
    Private strSMTPServers(1) As String
    Private intSMTPTimeout As Integer = 0
    Private intSMTPPort As Integer = 0
    Private intSMTPAuthenticationMode As Integer = 0
    Private strSMTPAccount As String = String.Empty
    Private strSMTPPassword As String = String.Empty
    Private intSMTPSSLTLS As Integer = 0
    Private blnSMTPStartTLS As Boolean = False
    Private intFAXSMTPSSLTLS As Integer = 0
    Private blnFAXSMTPStartTLS As Boolean = False

    Private strSMTPDateHeaderFormat As String = String.Empty
    Private strSMTPDateHeaderTimeZone As String = String.Empty

    ' Fax SMTP Settings
    Private strFaxSMTPServer As String = String.Empty
    Private intFaxSMTPTimeout As Integer = 0
    Private intFaxSMTPPort As Integer = 0
    Private strFaxSMTPAccount As String = String.Empty
    Private strFaxSMTPPassword As String = String.Empty
    Private strFaxAddressPrefix As String = String.Empty
    Private strFaxAddressSuffix As String = String.Empty
    Private strFaxSMTPFrom As String = String.Empty
    Private intFaxSMTPAuthentication As Integer = 0
    Private intFaxFormat As Integer = 0
    Private intFaxEncoding As Integer = 0
    Private blnFaxSendAsAttachment As Boolean = False       ' Global Settings Table
    Private intFaxCodeBase As Integer = 0
    Private strFaxCodeBaseText As String = String.Empty


    'Test Mode
    Private blnTestMode As Boolean = False
    Private strTestEmail As String = String.Empty

    ' To hold the watcher email actions
    Private colWatcherActions As New collection

    Private strVersaSRSImageViewerURL As String = String.Empty
    Private strVersaSRSBaseURL As String = String.Empty
    Private intAttCodeBase As Integer = 0

    Private strDebugLogFilename As String = String.Empty
    Private intMaxFileSize As Integer = 0
    Private intLogRetentionDays As Integer = 0
    Private intEmailRequestors As Integer = 0

    ''' <summary>
    ''' Holds seconds while it is being read, then milliseconds once the constructor has converted
    ''' it; ServiceRefreshRate returns the millisecond value.
    ''' </summary>
    Private intRefreshRate As Integer = 0 'Global Settings Table

    ' EWS 
    Private intEWSExchangeVersion As Integer = 0
    Private strEWSTimezone As String = String.Empty

    ''' <summary>
    ''' Never 0 after construction, because 0 is raised to 1; OnStart logs 2 as EWS and any other
    ''' value as SMTP.
    ''' </summary>
    Private intMailOutProtocol As Integer = 0

    Dim oUtils1 As New utils1
    Private oMailOutUtils As New MailOutUtils

    ''' <summary>
    ''' Log table name passed to oMailOutUtils together with the file name and storage connection
    ''' string.
    ''' </summary>
    Private strLogTable As String = String.Empty
    ''' <summary>
    ''' When this is non-empty, the constructor turns off file-based debug logging by clearing
    ''' strDebugLogFilename.
    ''' </summary>
    Private storageConnectionString As String = String.Empty

    ''' <summary>
    ''' Shared, so every instance uses one settings object, and each new instance reloads it with
    ''' its own connection string.
    ''' </summary>
    Private Shared oGlobalSettings As New GlobalSettings
    Public ReadOnly Property IsProcessing() As Boolean
        Get
            Return blnProcessing
        End Get
    End Property
    Public ReadOnly Property IsCriticalError() As Boolean
        Get
            Return blnCriticalError
        End Get
    End Property
    Public ReadOnly Property ShutDownService() As Boolean
        Get
            Return blnShutDown
        End Get
    End Property
    ''' <summary>
    ''' Returns milliseconds, with a floor of 5000 set in the constructor.
    ''' </summary>
    Public ReadOnly Property ServiceRefreshRate() As Integer
        Get
            Return intRefreshRate
        End Get
    End Property
    Public ReadOnly Property AsmName As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Name.ToString
        End Get
    End Property

    Public ReadOnly Property AsmFQName As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.FullName.ToString
        End Get
    End Property

    Public ReadOnly Property CodeBase As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.CodeBase
        End Get
    End Property
    Public ReadOnly Property Copyright As String
        Get
            Dim oAttributes() As Object
            Dim oCopyright As AssemblyCopyrightAttribute

            oAttributes = System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(AssemblyCopyrightAttribute), False)
            oCopyright = CType(oAttributes(0), AssemblyCopyrightAttribute)
            Return oCopyright.Copyright
        End Get
    End Property

    Public ReadOnly Property Company As String
        Get
            Dim oAttributes() As Object
            Dim oCompany As AssemblyCompanyAttribute

            oAttributes = System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(AssemblyCompanyAttribute), False)
            oCompany = CType(oAttributes(0), AssemblyCompanyAttribute)
            Return oCompany.Company
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Dim oAttributes() As Object
            Dim oDescription As AssemblyDescriptionAttribute

            oAttributes = System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(AssemblyDescriptionAttribute), False)
            oDescription = CType(oAttributes(0), AssemblyDescriptionAttribute)
            Return oDescription.Description
        End Get
    End Property

    Public ReadOnly Property Product As String
        Get
            Dim adata() As Object = System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(System.Reflection.AssemblyProductAttribute), False)
            Dim oProduct As System.Reflection.AssemblyProductAttribute = CType(adata(0), System.Reflection.AssemblyProductAttribute)
            Return oProduct.Product
        End Get
    End Property

    Public ReadOnly Property Title As String
        Get
            Dim adata() As Object = System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(System.Reflection.AssemblyTitleAttribute), False)
            Dim oTitle As System.Reflection.AssemblyTitleAttribute = CType(adata(0), System.Reflection.AssemblyTitleAttribute)
            Return oTitle.Title
        End Get
    End Property
    Public ReadOnly Property Version As String

        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
        End Get

    End Property

    ''' <summary>
    ''' Order matters here: the connection string must exist before the global settings load, the
    ''' settings must load before their values are copied, and the log file name must be final
    ''' before the logs are created and first written to.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' Check if we have an XML Connection String
        strLogTable = "obnoTiaLog"
        strDebugLogFilename = "obnoTiaLog.txt"

        Try
            strCustomServiceName = ConfigurationManager.AppSettings("CustomServiceName")
            ' Both a missing key and an empty value fall back to the default name, which is also
            ' the event log source used below.
            If String.IsNullOrEmpty(strCustomServiceName) Then strCustomServiceName = "obnoTia"

        Catch ex As Exception
            strCustomServiceName = "obnoTia"
        End Try

        Try
            strConnectionStringXML = ConfigurationManager.AppSettings("ConnectionStringXML")
        Catch ex As Exception
        End Try

        ' The XML file is only consulted when its path is configured; an empty result from it
        ' still falls through to the config connection string.
        If strConnectionStringXML <> "" Then
            ' Get the database connection string from the XML Text file
            strConnect = GetXMLConnectionString(strConnectionStringXML)
        End If

        If strConnect = "" Then
            ' Get the database connection string from the config file.
            strConnect = ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString

        End If


        ' Get all our global settings
        Try
            ' If loading fails, the catch clears strConnect and calls Shutdown, and execution then
            ' goes on reading from oGlobalSettings.
            oGlobalSettings.ConnectionString = strConnect
            oGlobalSettings.LoadGlobalSettings()
        Catch ex As Exception
            strConnect = ""
            ' cannot continue without connection string
            Shutdown()
        End Try

        ' This value chooses the logging target: empty means a local log file, anything else means
        ' no debug log file name.
        storageConnectionString = oGlobalSettings.AzureStorageConnectionString

        If storageConnectionString = "" Then
            strTempFolder = oGlobalSettings.TempFolder
            ' A non-zero length counts as True here. The trailing backslash lets file names be
            ' appended directly, e.g. "C:\Temp" becomes "C:\Temp\", giving
            ' "C:\Temp\obnoTiaLog.txt".
            If Len(strTempFolder) Then
                If Mid(strTempFolder, Len(strTempFolder), 1) <> "\" Then strTempFolder = strTempFolder & "\"
            End If
            'Check to see if the folder exists
            If strTempFolder <> "" AndAlso Not Directory.Exists(strTempFolder) Then
                'Create the folder
                Directory.CreateDirectory(strTempFolder)
                ' The creation of the folder is recorded in the Windows Application event log
                ' under the service name.
                Logging.WriteToEventLog("Create log folder """ & strTempFolder & """", strCustomServiceName, EventLogEntryType.Information, "Application")
            End If

            ' With an empty temp folder this stays the bare file name "obnoTiaLog.txt", so it
            ' resolves against the process working directory.
            strDebugLogFilename = strTempFolder & strDebugLogFilename
        Else
            strDebugLogFilename = ""
        End If

        intLogRetentionDays = oGlobalSettings.LogFilesRetentionDays

        Try
            ' A missing or non-numeric setting makes CInt throw, and the catch turns that into 0.
            intAttCodeBase = CInt(ConfigurationManager.AppSettings("AttCodeBase"))
        Catch ex As Exception
            intAttCodeBase = 0
        End Try

        ' Example: a setting of 2 becomes 5 after the floor and 5000 ms after conversion; a
        ' non-numeric setting becomes 60 and then 60000 ms.
        If IsNumeric(oGlobalSettings.ServiceRefresh) Then
            intRefreshRate = oGlobalSettings.ServiceRefresh
        Else
            ' Set default interval to 1 minute
            intRefreshRate = 60
        End If
        ' Minimum of 5 seconds
        If intRefreshRate < 5 Then intRefreshRate = 5

        ' Convert to milliseconds
        intRefreshRate = intRefreshRate * 1000

        ' Handle Culture
        strCulture = ""
        Try
            ' A missing key yields Nothing, so Trim throws and the catch leaves the culture empty
            ' before ChangeCulture is called.
            strCulture = ConfigurationManager.AppSettings("Culture").Trim()
        Catch ex As Exception
            strCulture = ""
        End Try
        ChangeCulture(strCulture)


        ' DB date Format
        strAppDBDateFormat = ""
        Try
            strAppDBDateFormat = ConfigurationManager.AppSettings("DBDateFormat").Trim()
        Catch ex As Exception
            strAppDBDateFormat = ""
        End Try

        If strAppDBDateFormat = "" Then
            strAppDBDateFormat = "yyyy/MM/dd HH:mm:ss"
        End If

        ' Set on the library's shared DBTools, so this format applies to every caller of that
        ' library in the process, not just this instance.
        AlreRen.belroLor.Library.DBTools.DBDateFormat = strAppDBDateFormat

        ' Intialise Global Setting Variables   =============================================
        ' Extended Logging Flag (0 or 1)
        blnExtendedLogging = False
        Try
            ' Only a value equal to 1 turns logging on; "true", 2 or a missing key all leave it
            ' off.
            If IsNumeric(ConfigurationManager.AppSettings("ExtendedLogging")) Then
                If CInt(ConfigurationManager.AppSettings("ExtendedLogging")) = 1 Then blnExtendedLogging = True
            End If
        Catch ex As Exception
            blnExtendedLogging = False
        End Try

        blnPriorityEscalation = oGlobalSettings.PriorityEscalation
        blnReOpenClosed = oGlobalSettings.ReOpenClosed

        blnCheckBodyForHTML = False

        Try
            ' Accepts "TRUE" in any letter case, or "1" with surrounding spaces; a missing key
            ' throws and is caught as False.
            If ConfigurationManager.AppSettings("CheckBodyForHTML").ToUpper = "TRUE" Or ConfigurationManager.AppSettings("CheckBodyForHTML").Trim = "1" Then blnCheckBodyForHTML = True
        Catch ex As Exception
            blnCheckBodyForHTML = False
        End Try


        strFaxCodeBaseText = ""
        Try
            strFaxCodeBaseText = ConfigurationManager.AppSettings("FaxCodeBaseText").Trim()
        Catch ex As Exception
            strFaxCodeBaseText = ""
        End Try


        If IsNumeric(oGlobalSettings.MailFormat) Then
            intMailFormat = oGlobalSettings.MailFormat
        Else
            intMailFormat = 0 ' Default Text
        End If


        If IsNumeric(oGlobalSettings.SiteID) Then
            intSiteID = oGlobalSettings.SiteID
        Else
            intSiteID = 1
        End If


        If IsNumeric(oGlobalSettings.Region) Then
            intRegionID = oGlobalSettings.Region
        Else
            intRegionID = 1
        End If

        ' Branding is off only when CodeBase is numeric and zero or more. Example: -1 keeps
        ' branding on, 3 turns it off, and a non-numeric value sets intCodeBase to 0 but leaves
        ' branding on.
        blnBranding = True
        If IsNumeric(oGlobalSettings.CodeBase) Then
            intCodeBase = oGlobalSettings.CodeBase
            If intCodeBase >= 0 Then blnBranding = False

        Else
            intCodeBase = 0
        End If

        strLoggingBCCAddress = oGlobalSettings.BccAddress

        strErrorEmail = oGlobalSettings.ErrorEmail


        strSMTPServers(0) = oGlobalSettings.SMTPServer
        If strSMTPServers(0) = "" Then strSMTPServers(0) = "localhost"

        strSMTPServers(1) = oGlobalSettings.SMTPServer2
        If strSMTPServers(1) = "" Then strSMTPServers(1) = "localhost"


        intSMTPTimeout = 0

        ' Zero or negative timeouts are ignored, leaving 0 in place; the fax timeout below copies
        ' the raw value without this check.
        If oGlobalSettings.MailServerTimeout > 0 Then
            intSMTPTimeout = oGlobalSettings.MailServerTimeout
        End If

        ' Port 25 stays only when the setting is not numeric.
        intSMTPPort = 25

        If IsNumeric(oGlobalSettings.SMTPPort) Then
            intSMTPPort = oGlobalSettings.SMTPPort
        End If

        intNumSMTPRetries = 0
        If IsNumeric(oGlobalSettings.SMTPRetries) Then
            intNumSMTPRetries = oGlobalSettings.SMTPRetries
        End If
        ' A negative retry count is raised to 0, so at least one attempt is implied.
        If intNumSMTPRetries < 0 Then intNumSMTPRetries = 0

        If IsNumeric(oGlobalSettings.SMTPAuthentication) Then
            intSMTPAuthenticationMode = oGlobalSettings.SMTPAuthentication
        Else
            intSMTPAuthenticationMode = 0
        End If

        strSMTPAccount = oGlobalSettings.SMTPAccount
        strSMTPPassword = oGlobalSettings.SMTPPassword
        intMailOutProtocol = oGlobalSettings.MailOutProtocol
        If intMailOutProtocol = 0 Then
            intMailOutProtocol = 1 ' Cannot be less than 1
        End If

        blnOwnerIsCallWatcher = False
        If oGlobalSettings.OwnerIsCallWatcher = True Then
            blnOwnerIsCallWatcher = True
        End If

        blnNotifyOwnerOnEmailUpdateFromRequestor = False
        If oGlobalSettings.NotifyOwnerOnEmailUpdateFromRequestor = True Then
            blnNotifyOwnerOnEmailUpdateFromRequestor = True
        End If

        intEmailResolveAndClose = oGlobalSettings.EmailResolveAndClose

        blnCallEscalation = False
        If oGlobalSettings.CallEscalation = True Then
            blnCallEscalation = True
        End If

        blnCallActionEscalation = False
        If oGlobalSettings.TaskEscalation = True Then
            blnCallActionEscalation = True
        End If

        ' Default of 1. A numeric value is kept only when it lies between -3 and 3, so 5 or -4
        ' both become 1.
        intEmailRequestors = 1
        If IsNumeric(oGlobalSettings.EmailRequestors) Then
            intEmailRequestors = oGlobalSettings.EmailRequestors
            If Math.Abs(intEmailRequestors) > 3 Then intEmailRequestors = 1
        End If


        ' Read again without the folder-exists check and regardless of the storage setting, so the
        ' SMTP log path below uses this folder even when debug logs go to storage.
        strTempFolder = oGlobalSettings.TempFolder
        If strTempFolder <> "" Then
            If Mid(strTempFolder, Len(strTempFolder), 1) <> "\" Then strTempFolder = strTempFolder & "\"
        End If

        If IsNumeric(oGlobalSettings.MaxLogFileSize) Then
            intMaxFileSize = oGlobalSettings.MaxLogFileSize
            ' Zero or negative sizes are replaced by 4096 bytes; positive values are kept as they
            ' are, even if small.
            If intMaxFileSize <= 0 Then intMaxFileSize = 4096 ' force minimum setting of 4096 bytes
        Else
            intMaxFileSize = 4096 ' Default Setting
        End If

        strSMTPLogFileName = ""
        blnSMTPLog = False

        If oGlobalSettings.SMTPLog = True Then
            blnSMTPLog = True
            ' With an empty temp folder, this becomes a relative file name in the working
            ' directory.
            strSMTPLogFileName = strTempFolder & "obnoTiaSMTPLog.txt"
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

        ' Defaults to 5000 when the setting is not numeric.
        If IsNumeric(oGlobalSettings.SysServiceTimeout) Then
            intSysServiceTimeout = oGlobalSettings.SysServiceTimeout
        Else
            intSysServiceTimeout = 5000
        End If

        strFaxSMTPServer = oGlobalSettings.FaxSMTPServer
        ' The fax path shares the mail server timeout instead of having a setting of its own.
        intFaxSMTPTimeout = oGlobalSettings.MailServerTimeout
        strFaxSMTPAccount = oGlobalSettings.FaxSMTPAccount
        strFaxSMTPPassword = oGlobalSettings.FaxSMTPPassword
        intFaxSMTPPort = oGlobalSettings.FaxSMTPPort
        intFaxCodeBase = oGlobalSettings.FaxCodeBase
        intFaxSMTPAuthentication = oGlobalSettings.FaxSMTPAuthentication
        intFaxFormat = oGlobalSettings.FaxFormat
        intFaxEncoding = oGlobalSettings.FaxEncoding

        strFaxAddressPrefix = oGlobalSettings.FaxAddressPrefix
        strFaxAddressSuffix = oGlobalSettings.FaxAddressSuffix

        strFaxSMTPFrom = oGlobalSettings.FaxSMTPFrom
        blnFaxSendAsAttachment = oGlobalSettings.FaxSendAsAttachment

        strSMTPDateHeaderFormat = oGlobalSettings.SMTPDateHeaderFormat
        strSMTPDateHeaderTimeZone = oGlobalSettings.SMTPDateHeaderTimeZone
        intFAXSMTPSSLTLS = oGlobalSettings.FaxSMTPSSLTLS
        blnFAXSMTPStartTLS = oGlobalSettings.FaxSMTPStartTLS

        strVersaSRSImageViewerURL = oGlobalSettings.VersaSRSImageViewerURL
        strVersaSRSBaseURL = oGlobalSettings.versaSRSURL

        Try
            ' Any exception while reading the version leaves 2.
            intEWSExchangeVersion = oGlobalSettings.EWSExchangeVersion
        Catch ex As Exception
            intEWSExchangeVersion = 2
        End Try


        Try
            strEWSTimezone = oGlobalSettings.EWSTimezone
            If strEWSTimezone = "" Then
                ' An empty setting uses the machine's local standard time zone name; an exception
                ' while reading falls back to "GMT Standard Time".
                strEWSTimezone = TimeZoneInfo.Local.StandardName
            End If
        Catch ex As Exception
            strEWSTimezone = "GMT Standard Time"
        End Try


        intSMTPSSLTLS = oGlobalSettings.SMTPSSLTLS
        blnSMTPStartTLS = oGlobalSettings.SMTPStartTLS

        'Test Mode
        strTestEmail = ""
        blnTestMode = False
        Try
            strTestEmail = ConfigurationManager.AppSettings("TestEmail").Trim()
        Catch ex As Exception
            strTestEmail = ""
        End Try

        ' Any non-empty TestEmail turns on test mode; OnStart logs that all outgoing mail is
        ' redirected to it.
        If strTestEmail <> "" Then
            blnTestMode = True
        End If

        ' Passes on the final log targets, so the file name here is already empty when storage
        ' logging is used.
        oMailOutUtils.LogFilename = strDebugLogFilename
        oMailOutUtils.LogTable = strLogTable
        oMailOutUtils.StorageConnectionString = storageConnectionString


        blnCriticalError = False
        strCriticalError = ""

        ' Log files are only created for names that are set, each using the same retention period
        ' in days.
        If strDebugLogFilename <> "" Then
            AlreRen.belroLor.Library.Logging.CreateLogFile(strDebugLogFilename, intLogRetentionDays)
        End If

        If strSMTPLogFileName <> "" Then
            AlreRen.belroLor.Library.Logging.CreateLogFile(strSMTPLogFileName, intLogRetentionDays)
        End If

        ' Uses Product, which reads index 0 of the attribute array, so a missing product attribute
        ' would throw at the end of construction.
        WriteToDebugLog(Now & ">> ---- " & Product & " Version " & Version & " Starting ----")
        WriteToDebugLog(Now & ">> Setting Culture " & strCultureError)

    End Sub


    ''' <summary>
    ''' Call after the constructor: it depends on strConnect and the escalation flags set there, and
    ''' it can only disable escalations, never enable them.
    ''' </summary>
    Public Sub OnStart()

        WriteToDebugLog(">> Setting EasyMail License Keys")
        Quiksoft.EasyMail.SMTP.License.Key = "<EASYMAIL_SMTP_LICENSE_KEY>"
        Quiksoft.EasyMail.SSL.License.Key = "<EASYMAIL_SSL_LICENSE_KEY>"

        If blnBranding = True Then
            WriteToDebugLog(Now & ">> Branding Enabled")
        Else
            WriteToDebugLog(Now & ">> Branding Disabled")
        End If

        ' Starts every run in the not-processing state, the same state OnStop leaves behind.
        blnProcessing = False
        WriteToDebugLog(">> obnoTia (" & strCustomServiceName & ") service has started")
        WriteToDebugLog(">> MailOut Protocol: " & If(intMailOutProtocol = 2, "EWS", "SMTP"))

        Try
            Dim olic As New AlreRen.belroLor.Library.ApplicationLicense
            olic.ConnectionString = strConnect
            ' When the licence key check fails, nothing changes and the escalation flags keep
            ' their global-setting values.
            If olic.CheckLicenseKey("").Equals(True) Then
                ' When module 7 is not licensed, both escalation flags are cleared no matter what
                ' the global settings say.
                If olic.CheckModule(7) = False Then
                    WriteToDebugLog(Now & ">> License Check - System Escalations Disabled")
                    blnCallEscalation = False
                    blnCallActionEscalation = False
                Else
                    WriteToDebugLog(Now & ">> License Check - System Escalations Enabled Subject To Global Settings")
                End If
            End If
            olic = Nothing
        Catch ex1 As SqlException
            WriteToDebugLog(Now & ">> Application License SQL Error - " & ex1.Message)
            blnCriticalError = True
        Catch ex As Exception
            WriteToDebugLog(Now & ">> Failed To Check Application License: " & ex.Source & " " & ex.Message)
        End Try

        If strTestEmail <> "" Then
            WriteToDebugLog(">> Test Mode. All outgoing emails will be directed to """ & strTestEmail & """")
        End If

    End Sub


    ''' <summary>
    ''' Clears processing and raises the shutdown flag without releasing any resources, so the host
    ''' must poll ShutDownService to stop its work loop.
    ''' </summary>
    Public Sub OnStop()
        blnProcessing = False
        blnShutDown = True
        WriteToDebugLog(Now & ">> ---- " & Product & " Stopping ----")

    End Sub

End Class
