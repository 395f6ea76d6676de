' Reads the configuration and settings for a mail-processing service, and exposes its state and
' assembly details to the code that hosts it. The constructor chooses a database connection string
' and loads the shared global settings through it. It then works out where the local debug log
' goes and reads the app.config options and settings that start-up needs. OnStart must run after
' the constructor, because it reads the rest of the loaded settings and sets the library license
' keys. It also hands the connection string to every helper object. OnStop drops the object
' references and raises the shutdown flag that the host reads through ShutDownService.
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Configuration
Imports System.ServiceProcess
Imports System.Reflection
Imports AlreRen.belroLor.Library
Imports Microsoft.Exchange.WebServices.Data
Imports MailBee.Mime
Imports MailBee.Pop3
Imports MailBee.Imap4
Imports MailBee.SmtpMail
Imports MailBee.Security
Imports Quiksoft.EasyMail.POP3
Imports Quiksoft.EasyMail.Parse
Imports Quiksoft.EasyMail.SSL

Partial Public Class dalvaRia
	Private strSQL As String = String.Empty
	Private strConnect As String = String.Empty
	''' <summary>
	''' Holds a copy of the protocol read from settings (see OnStart's sibling assignment in the
	''' constructor), so intMailProtocol can be changed per mailbox and the default can still be
	''' recovered.
	''' </summary>
	Private intDefaultMailProtocol As Integer = 0
	Private intMailProtocol As Integer = 0
	Private strMailServer As String = String.Empty
	Private strMailServerProfile As String = String.Empty
	Private strMailServerPassword As String = String.Empty
	Private intMailServerPort As Integer = 0
	Private intMailServerTimeout As Integer = 0
	''' <summary>
	''' Starts as True, but OnStart overwrites it from the MailboxSSL setting.
	''' </summary>
	Private blnMailServerSSL As Boolean = True
	Private intMailAuthMode As Integer = 0
	''' <summary>
	''' Stays empty when an Azure storage connection string is configured, because only the
	''' local-storage branch of the constructor fills it.
	''' </summary>
	Private strTempFolder As String = String.Empty
	Private strErrorEmail As String = String.Empty
	Private intSiteID As Integer = 0
	Private intRegionID As Integer = 0
	Private intDefaultQueueID As Integer = 0
	Private intApplyDefaultQueue As Integer = 0
	Private intProcessMailBody As Integer = 0
	Private intMailboxQueueID As Integer = 0
	Private intMultiMailbox As Integer = 0
	Private intMaxDownloadRetries As Integer = 0
	Private intDownloadRetries As Integer = 0
	''' <summary>
	''' Each of these helper objects gets the connection string in OnStart, and only when it is
	''' non-empty. Until then they have no connection string from this class.
	''' </summary>
	Private oUtils As New AlreRen.belroLor.Library.utils1
	Private oCallDetails As New AlreRen.belroLor.Library.CallDetails
	Private oProblemDetails As New AlreRen.belroLor.Library.ProblemDetails
	Private oChangeRequestDetails As New AlreRen.belroLor.Library.ChangeRequestDetails
	Private oMailUtil As New AlreRen.belroLor.Library.MailUtil
	Private oActionDetails As New AlreRen.belroLor.Library.ActionDetails
	Private oProblemActionDetails As New AlreRen.belroLor.Library.ProblemActionDetails
	Private oChangeRequestActionDetails As New AlreRen.belroLor.Library.ChangeRequestActionDetails
	Private oTaskDetails1 As New AlreRen.belroLor.Library.TaskDetails
	Private oTaskDetails2 As New AlreRen.belroLor.Library.TaskDetails
	Private oSystemTools As New AlreRen.belroLor.Library.SystemTools
	Private oApplicationLicense As New AlreRen.belroLor.Library.ApplicationLicense
	Private objQDataSet As New System.Data.DataSet
	Private objGroupDataSet As New System.Data.DataSet
	Private objRBDataSet As New System.Data.DataSet
	Private objCTDataSet As New System.Data.DataSet
	Private objMailAccountsDataSet As New System.Data.DataSet
	Private objFileTypeDataSet As New System.Data.DataSet
	''' <summary>
	''' Cleared in OnStart and OnStop, and reported through IsProcessing.
	''' </summary>
	Private blnProcessing As Boolean = False
	Private blnUpdateDueDateOnEmailUpdate As Boolean = False
	Private blnReOpenClosed As Boolean = False
	Private blnAppendAction As Boolean = False
	Private blnEmailEmbeddedObjects As Boolean = False
	Private blnCheckEmailXML As Boolean = False
	Private blnApplyCustomRoutingRules As Boolean = False
	Private blnApplyTagRoutingRules As Boolean = False
	Private blnEnableDefaultTags As Boolean = False
	Private blnRouteCcAsTo As Boolean = False
	Private intAttMode As Integer = 0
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
	Private strDebugLogFilename As String = String.Empty
	Private intMaxFileSize As Integer = 0
	Private intLogRetentionDays As Integer = 0
	Private strRedirectTag As String = String.Empty
	Private intRedirectQueue As Integer = 0
	Private blnContactLookup As Boolean = False
	Private strContactLookupDSN As String = String.Empty
	Private strContactLookupQuery As String = String.Empty
	Private strDomainLookupQuery As String = String.Empty
	Private strDefaultInvalidSubject As String = String.Empty
	''' <summary>
	''' Reset in both the constructor and OnStart, and reported through IsCriticalError.
	''' </summary>
	Private blnCriticalError As Boolean = False
	Private strCriticalError As String = String.Empty
	''' <summary>
	''' Set only by OnStop, and read by the host through ShutDownService.
	''' </summary>
	Private blnShutDown As Boolean = False
	Private strCustomCallTagPrefix As String = String.Empty
	Private strCustomCallTagSuffix As String = String.Empty
	Private strCustomTaskTagPrefix As String = String.Empty
	Private strCustomTaskTagSuffix As String = String.Empty
	Private intEWSExchangeVersion As Integer = 0
	Private strEWSTimeZone As String = String.Empty
	Private blnTaskEmailUpdateParent As Boolean = False
	''' <summary>
	''' The initial 2 never survives construction, which always sets 0, 1 or the configured number.
	''' </summary>
	Private intVerboseLogging As Integer = 2
	Private intInlineImage As Integer = 0
	Private intRefreshRate As Integer = 0
	''' <summary>
	''' The value is -1 when reading the Debug setting throws, 0 when it is missing or not numeric,
	''' and the configured number otherwise. OnStart treats only 1 as debug mode.
	''' </summary>
	Private intDebug As Integer = -1
	Private strLogTable As String = String.Empty
	''' <summary>
	''' Decides where logging goes. When it is empty, a local debug log file sits under the temp
	''' folder; otherwise strDebugLogFilename is emptied and no local log file is created.
	''' </summary>
	Private storageConnectionString As String = String.Empty
	'Global settings (system defaults and local settings)
	Private Shared oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings

	Public ReadOnly Property IsProcessing() As Boolean
		Get
			IsProcessing = blnProcessing
		End Get
	End Property
	Public ReadOnly Property IsCriticalError() As Boolean
		Get
			IsCriticalError = blnCriticalError
		End Get
	End Property
	Public ReadOnly Property ShutDownService() As Boolean
		Get
			ShutDownService = blnShutDown
		End Get
	End Property
	''' <summary>
	''' This is in milliseconds once OnStart has run, and 0 before that.
	''' </summary>
	Public ReadOnly Property ServiceRefreshRate() As Integer
		Get
			ServiceRefreshRate = intRefreshRate
		End Get
	End Property
	Public ReadOnly Property AsmName() As String
		Get
			AsmName = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name.ToString
		End Get
	End Property
	Public ReadOnly Property AsmFQName() As String
		Get
			AsmFQName = System.Reflection.Assembly.GetExecutingAssembly().GetName().FullName.ToString
		End Get
	End Property
	Public ReadOnly Property CodeBase() As String
		Get
			CodeBase = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
		End Get
	End Property
	''' <summary>
	''' Each of these attribute properties indexes the first match with (0), so the assembly must
	''' carry the attribute or the getter throws.
	''' </summary>
	Public ReadOnly Property Copyright() As String
		Get
			Dim Attribute As System.Reflection.AssemblyCopyrightAttribute = CType( _
			   System.Reflection.Assembly.GetExecutingAssembly(). _
			   GetCustomAttributes( _
			   GetType(System.Reflection.AssemblyCopyrightAttribute), False)(0),  _
			   System.Reflection.AssemblyCopyrightAttribute)
			Return Attribute.Copyright
		End Get
	End Property
	Public ReadOnly Property Company() As String
		Get
			Dim Attribute As System.Reflection.AssemblyCompanyAttribute = CType( _
			   System.Reflection.Assembly.GetExecutingAssembly(). _
			   GetCustomAttributes( _
			   GetType(System.Reflection.AssemblyCompanyAttribute), False)(0),  _
			   System.Reflection.AssemblyCompanyAttribute)
			Return Attribute.Company
		End Get
	End Property
	Public ReadOnly Property Description() As String
		Get
			Dim Attribute As System.Reflection.AssemblyDescriptionAttribute = CType( _
			   System.Reflection.Assembly.GetExecutingAssembly(). _
			   GetCustomAttributes( _
			   GetType(System.Reflection.AssemblyDescriptionAttribute), False)(0),  _
			   System.Reflection.AssemblyDescriptionAttribute)
			Return Attribute.Description
		End Get
	End Property
	Public ReadOnly Property Product() As String
		Get
			Dim Attribute As System.Reflection.AssemblyProductAttribute = CType( _
			   System.Reflection.Assembly.GetExecutingAssembly(). _
			   GetCustomAttributes( _
			   GetType(System.Reflection.AssemblyProductAttribute), False)(0),  _
			   System.Reflection.AssemblyProductAttribute)
			Return Attribute.Product
		End Get
	End Property
	Public ReadOnly Property Title() As String
		Get
			Dim Attribute As System.Reflection.AssemblyTitleAttribute = CType( _
			   System.Reflection.Assembly.GetExecutingAssembly(). _
			   GetCustomAttributes( _
			   GetType(System.Reflection.AssemblyTitleAttribute), False)(0),  _
			   System.Reflection.AssemblyTitleAttribute)
			Return Attribute.Title
		End Get
	End Property
	Public ReadOnly Property Version() As String
		Get
			Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
		End Get
	End Property

	''' <summary>
	''' The order matters. The connection string is needed to load the global settings, the settings
	''' decide the log location, and the log file is created before the first banner line is
	''' written.
	''' </summary>
	Public Sub New()
		'Log file and log table names
		strDebugLogFilename = "dalvaRiaLog.txt"
		' The log table name is only stored here. The file name is later prefixed with the temp
		' folder.
		strLogTable = "dalvaRiaLog"

		' A missing key gives Nothing, which the IsNullOrEmpty check below turns into "dalvaRia".
		' The name is used as the event-log source and in the start and stop log lines.
		Try
			strCustomServiceName = ConfigurationManager.AppSettings("CustomServiceName")
		Catch ex As Exception
			strCustomServiceName = "dalvaRia"
		End Try
		If String.IsNullOrEmpty(strCustomServiceName) Then
			strCustomServiceName = "dalvaRia"
		End If
		Try
			strConnectionStringXML = ConfigurationManager.AppSettings("ConnectionStringXML")
		Catch ex As Exception
		End Try
		' A missing ConnectionStringXML key gives Nothing, which compares equal to "" in Visual
		' Basic, so the XML lookup is skipped. The app.config SqlServerConnectionString is used
		' only when this step yields an empty string.
		If strConnectionStringXML <> "" Then
			strConnect = GetXMLConnectionString(strConnectionStringXML)
		End If
		If strConnect = "" Then
			strConnect = ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString
		End If

           ' If loading fails, strConnect is emptied and Shutdown is called, but construction
           ' continues with whatever oGlobalSettings holds. OnStart then skips handing out the
           ' connection string, because strConnect is empty.
           Try
               'Load system defaults and local settings
               oGlobalSettings.ConnectionString = strConnect
               oGlobalSettings.LoadGlobalSettings()

           Catch ex As Exception
               strConnect = ""
               WriteToDebugLog(Now & ">> Error connecting to SQL Server - " & ex.Message)
               Shutdown()
           End Try
           'Populate the Azure storage connection string
           storageConnectionString = oGlobalSettings.AzureStorageConnectionString

           ' With no Azure storage string, a local temp folder holds the log file. For example,
           ' "C:\Temp" becomes "C:\Temp\", so the log path becomes "C:\Temp\dalvaRiaLog.txt".
           If storageConnectionString = "" Then
               strTempFolder = oGlobalSettings.TempFolder
               If Len(strTempFolder) <> 0 Then
                   'Ensure the folder ends with a separator
                   If Mid(strTempFolder, Len(strTempFolder), 1) <> "\" Then
                       strTempFolder = strTempFolder & "\"
                   End If
               End If

               ' A folder that does not exist is created, and the creation is written to the
               ' Windows Application event log under the service name.
               If strTempFolder <> "" AndAlso Not Directory.Exists(strTempFolder) Then
                   Directory.CreateDirectory(strTempFolder)
                   AlreRen.belroLor.Library.Logging.WriteToEventLog("Create log folder """ & strTempFolder & """", strCustomServiceName, EventLogEntryType.Information, "Application")
               End If
               ' With an empty temp folder this stays the relative name "dalvaRiaLog.txt".
               strDebugLogFilename = strTempFolder & strDebugLogFilename
           Else
               'No local debug log file
               strDebugLogFilename = ""
           End If

		blnContactLookup = oGlobalSettings.ContactLookup
		strContactLookupDSN = oGlobalSettings.ContactLookupDSN
		strContactLookupQuery = oGlobalSettings.ContactLookupQuery
		strDomainLookupQuery = oGlobalSettings.DomainLookupQuery
		blnEmailEmbeddedObjects = oGlobalSettings.EmailEmbeddedObjects
		blnCheckEmailXML = oGlobalSettings.CheckEmailXML
		intLogRetentionDays = oGlobalSettings.LogFilesRetentionDays
		intMaxDownloadRetries = oGlobalSettings.MaxDownloadRetries
		blnEnableDefaultTags = oGlobalSettings.EnableDefaultTags
		intAttMode = oGlobalSettings.AttMode
		strCulture = ""
		' A missing Culture key makes .Trim run on Nothing. That throws, and the Catch turns it
		' into "" before ChangeCulture is called.
		Try
			strCulture = ConfigurationManager.AppSettings("Culture").Trim
		Catch ex As Exception
			strCulture = ""
		End Try
		ChangeCulture(strCulture)
		'Get date format used in app DB
		strAppDBDateFormat = ""
		Try
			strAppDBDateFormat = ConfigurationManager.AppSettings("DBDateFormat").Trim
		Catch ex As Exception
			strAppDBDateFormat = ""
		End Try
		' The value is stored on the shared DBTools.DBDateFormat, so every library call that
		' formats dates for the database uses this pattern.
		If strAppDBDateFormat = "" Then
			strAppDBDateFormat = "yyyy/MM/dd HH:mm:ss"
		End If
		'Setup Database date format
		AlreRen.belroLor.Library.DBTools.DBDateFormat = strAppDBDateFormat

		'Verbose logging setting
		Try
			' A missing or non-numeric value gives 1, and only an exception gives 0. For example,
			' "3" gives 3, while "high" gives 1.
			If IsNumeric(ConfigurationManager.AppSettings("VerboseLogging")) = True Then
				intVerboseLogging = ConfigurationManager.AppSettings("VerboseLogging")
			Else
				intVerboseLogging = 1
			End If
		Catch ex As Exception
			intVerboseLogging = 0
		End Try

		'Inline image
		Try
			' Missing, non-numeric and failing reads all end up as 0.
			If IsNumeric(ConfigurationManager.AppSettings("InlineImage")) = True Then
				intInlineImage = ConfigurationManager.AppSettings("InlineImage")
			Else
				intInlineImage = 0
			End If
		Catch ex As Exception
			intInlineImage = 0
		End Try

		'Debug mode setting
		Try
			If IsNumeric(ConfigurationManager.AppSettings("Debug")) = True Then
				intDebug = ConfigurationManager.AppSettings("Debug")
			Else
				intDebug = 0
			End If
		Catch ex As Exception
			intDebug = -1
		End Try

		Try
			' Version 2 is used only if reading the property throws. A value that reads
			' successfully is kept as it is.
			intEWSExchangeVersion = oGlobalSettings.EWSExchangeVersion
		Catch ex As Exception
			intEWSExchangeVersion = 2
		End Try

		Try
			' An empty setting falls back to the local machine's standard time-zone name. A fixed
			' zone name is used only when reading throws.
			strEWSTimeZone = oGlobalSettings.EWSTimezone
			If strEWSTimeZone = "" Then
				strEWSTimeZone = System.TimeZoneInfo.Local.StandardName
			End If
		Catch ex As Exception
			strEWSTimeZone = "GMT Standard Time"
		End Try

		blnRouteCcAsTo = oGlobalSettings.RouteCcAsTo

		strCustomCallTagPrefix = oGlobalSettings.CustomCallTagPrefix
		strCustomCallTagSuffix = oGlobalSettings.CustomCallTagSuffix
		strCustomTaskTagPrefix = oGlobalSettings.CustomTaskTagPrefix
		strCustomTaskTagSuffix = oGlobalSettings.CustomTaskTagSuffix
		strDefaultInvalidSubject = oGlobalSettings.DefaultInvalidSubject
		If strDefaultInvalidSubject = "" Then
			strDefaultInvalidSubject = "versaSRS - Invalid Subject Field"
		End If

		' Both the working protocol and its default start from the same setting.
		intMailProtocol = oGlobalSettings.MailboxProtocol
		intDefaultMailProtocol = intMailProtocol

		intMailAuthMode = oGlobalSettings.MailboxAuthMode
		blnApplyTagRoutingRules = oGlobalSettings.EnableTagRoutingRules
		blnTaskEmailUpdateParent = oGlobalSettings.TaskEmailUpdateParent

		' Cleared here so the properties report no error before OnStart runs.
		blnCriticalError = False
		strCriticalError = ""
		'Create log files if required
		If strDebugLogFilename <> "" Then
			' The log file is created only when local logging applies, that is, when no Azure
			' storage string is set. The configured retention days are passed along with it.
			AlreRen.belroLor.Library.Logging.CreateLogFile(strDebugLogFilename, intLogRetentionDays)
		End If

		WriteToDebugLog(Now & " >> ---- " & Product & " Version " & Version & " Starting ----")

		' Logs the message left in strCultureError by the earlier ChangeCulture call.
		WriteToDebugLog(Now & " >> Setting Culture " & strCultureError)

	End Sub

	''' <summary>
	''' Reads the settings loaded by the constructor, so it must not run before construction
	''' finishes.
	''' </summary>
	Sub OnStart()
		' The refresh rate is clamped to at least 5 seconds and then converted to milliseconds.
		' For example, 3 becomes 5000 ms, and a non-numeric value becomes 60000 ms.
		If IsNumeric(oGlobalSettings.ServiceRefresh) Then
			intRefreshRate = oGlobalSettings.ServiceRefresh
		Else
			intRefreshRate = 60
		End If
		If intRefreshRate < 5 Then
			intRefreshRate = 5
		End If
		intRefreshRate = intRefreshRate * 1000 ' Convert refresh rate setting to milliSeconds

		strMailServer = oGlobalSettings.MailServer
		strMailServerProfile = oGlobalSettings.MailboxProfile
		strMailServerPassword = oGlobalSettings.MailboxPassword
		intMailServerPort = oGlobalSettings.MailboxPort
		blnMailServerSSL = oGlobalSettings.MailboxSSL
		intMailServerTimeout = oGlobalSettings.MailServerTimeout
		' A negative timeout is clamped to 0. Zero and positive values pass through unchanged.
		If intMailServerTimeout < 0 Then
			intMailServerTimeout = 0
		End If

		intMultiMailbox = 0
		' Boolean settings such as this one are stored as the integers 1 or 0.
		If oGlobalSettings.MultiMailbox = True Then
			intMultiMailbox = 1
		End If

		' A non-numeric site or region falls back to 1.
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

		strProxyURL = oGlobalSettings.ProxyURL
		strProxyPort = oGlobalSettings.ProxyPort
		strProxyUserName = oGlobalSettings.ProxyUsername
		strProxyPassword = oGlobalSettings.ProxyPassword
		strProxyDomain = oGlobalSettings.ProxyDomain
		strSysServiceURL = oGlobalSettings.SysServiceURL
		strSysServiceUserName = oGlobalSettings.SysServiceUserName
		strSysServicePassword = oGlobalSettings.SysServicePassword
		strSysServiceDomain = oGlobalSettings.SysServiceDomain
		' The mailbox, proxy and system-service passwords are decrypted only when UNPWDEncryption
		' is 1 or 2. Any other value leaves them exactly as they are stored.
		If oGlobalSettings.UNPWDEncryption = 1 Or oGlobalSettings.UNPWDEncryption = 2 Then
			strMailServerPassword = oUtils.DecryptString(strMailServerPassword, "")
			strProxyPassword = oUtils.DecryptString(strProxyPassword, "")
			strSysServicePassword = oUtils.DecryptString(strSysServicePassword, "")
		End If

           ' A non-numeric timeout falls back to 5000.
           If IsNumeric(oGlobalSettings.SysServiceTimeout) Then
               intSysServiceTimeout = oGlobalSettings.SysServiceTimeout
           Else
               intSysServiceTimeout = 5000
           End If

           strErrorEmail = oGlobalSettings.ErrorEmail

           ' A non-numeric default queue falls back to 0, and a non-numeric mail-body setting is
           ' handled the same way below.
           If IsNumeric(oGlobalSettings.DefaultQueue) Then
               intDefaultQueueID = oGlobalSettings.DefaultQueue
           Else
               intDefaultQueueID = 0
           End If

           If IsNumeric(oGlobalSettings.ProcessMailBody) Then
               intProcessMailBody = oGlobalSettings.ProcessMailBody
           Else
               intProcessMailBody = 0
           End If

           intApplyDefaultQueue = 0
           If oGlobalSettings.ApplyDefaultQueue = True Then
               intApplyDefaultQueue = 1
           End If
           blnUpdateDueDateOnEmailUpdate = False
           If oGlobalSettings.UpdateDueDateOnEmailUpdate = True Then
               blnUpdateDueDateOnEmailUpdate = True
           End If

           blnReOpenClosed = False
           If oGlobalSettings.ReOpenClosed = True Then
               blnReOpenClosed = True
           End If
           blnApplyCustomRoutingRules = False
           If oGlobalSettings.ApplyCustomRoutingRules = True Then
               blnApplyCustomRoutingRules = True
           End If

           ' A non-numeric, zero or negative maximum log size becomes 4096.
           If IsNumeric(oGlobalSettings.MaxLogFileSize) Then
               intMaxFileSize = oGlobalSettings.MaxLogFileSize
               If intMaxFileSize <= 0 Then
                   intMaxFileSize = 4096
               End If
           Else
               intMaxFileSize = 4096
           End If

           blnAppendAction = False
           If oGlobalSettings.AppendTask = True Then
               blnAppendAction = True
           End If

           strRedirectTag = oGlobalSettings.RedirectTag

           ' A non-numeric redirect queue becomes -1, which sets it apart from real queue numbers
           ' such as the default queue's 0.
           If IsNumeric(oGlobalSettings.RedirectQueue) Then
               intRedirectQueue = oGlobalSettings.RedirectQueue
           Else
               intRedirectQueue = -1
           End If
           ' Error and processing state is reset on every start, so a restart clears a critical
           ' error left by an earlier run.
           blnCriticalError = False

           strCriticalError = ""

           blnProcessing = False

           ' The license keys are set on the libraries' static properties before any mail object
           ' is used.
           WriteToDebugLog(">> Setting EasyMail License Keys")
           'EasyMail licensing
           Quiksoft.EasyMail.POP3.License.Key = "EASYMAIL-LICENSE-KEY"
           Quiksoft.EasyMail.IMAP4.License.Key = "EASYMAIL-LICENSE-KEY"
           Quiksoft.EasyMail.Parse.License.Key = "EASYMAIL-LICENSE-KEY"
           Quiksoft.EasyMail.SSL.License.Key = "EASYMAIL-SSL-LICENSE-KEY"
           'Mailbee license keys
           MailBee.Global.LicenseKey = "MAILBEE-LICENSE-KEY"

           'Assign connection string to all tools and libraries
           If strConnect <> "" Then
               ' Every helper object gets the same connection string. When loading the settings
               ' failed, strConnect is empty and this whole block, including the license checks,
               ' is skipped.
               WriteToDebugLog(">> Setting database connection string")
               oUtils.ConnectionString = strConnect
               oCallDetails.ConnectionString = strConnect
               oProblemDetails.ConnectionString = strConnect
               oChangeRequestDetails.ConnectionString = strConnect
               oMailUtil.ConnectionString = strConnect
               oTaskDetails1.ConnectionString = strConnect
               oTaskDetails2.ConnectionString = strConnect
               oActionDetails.ConnectionString = strConnect
               oProblemActionDetails.ConnectionString = strConnect
               oChangeRequestActionDetails.ConnectionString = strConnect
               oApplicationLicense.ConnectionString = strConnect
               ' Module restrictions apply only when the license key check passes. If it fails,
               ' the XML and tag-routing flags keep their values from settings.
               If oApplicationLicense.CheckLicenseKey("") Then
                   If oApplicationLicense.CheckModule(1) = False Then
                       blnCheckEmailXML = False
                       WriteToDebugLog(Now & " >> License Restriction: ""XML Call Logging"" Disabled")
                   End If
                   If oApplicationLicense.CheckModule(2) = False Then
                       blnApplyTagRoutingRules = False
                       WriteToDebugLog(Now & " >> License Restriction: ""Tag Routing Rules"" Disabled")
                   End If
               End If

               ' This only writes a warning. The POP3, IMAP4 and EWS values each get a message,
               ' and any other protocol value is silent. With Azure storage, strTempFolder is
               ' always empty, so this warning fires whenever the protocol is one of the three.
               If strMailServerProfile = "" Or strTempFolder = "" Then
                   Select Case intMailProtocol
                       Case MAILINPROTOCOL.POP3
                           WriteToDebugLog(">> POP3 profile and/or Tempfolder not defined")
                       Case MAILINPROTOCOL.IMAP4
                           WriteToDebugLog(">> IMAP profile and/or Tempfolder not defined")
                       Case MAILINPROTOCOL.EWS
                           WriteToDebugLog(">> EWS profile and/or Tempfolder not defined")
                   End Select
               End If
           End If

           ' Only a Debug value of 1 adds "(Debug Mode)". The values -1 and 0 log the plain start
           ' line.
           If intDebug = 1 Then
               WriteToDebugLog(">> " & Product & " (" & strCustomServiceName & ") service has started (Debug Mode)")
           Else
               WriteToDebugLog(">> " & Product & " (" & strCustomServiceName & ") service has started")
           End If
       End Sub

	''' <summary>
	''' oGlobalSettings is Shared, so setting it to Nothing clears it for every instance of the
	''' class, not just this one. The stop line is still written because the log file name is kept
	''' in a field. blnShutDown is set last, and the host reads it through ShutDownService.
	''' </summary>
	Sub OnStop()
		oTaskDetails1 = Nothing
		oTaskDetails2 = Nothing
		oCallDetails = Nothing
		objQDataSet = Nothing
		objGroupDataSet = Nothing
		objMailAccountsDataSet = Nothing
		objRBDataSet = Nothing
		objFileTypeDataSet = Nothing
		oGlobalSettings = Nothing

		WriteToDebugLog(">> ---- " & Product & " (" & strCustomServiceName & ") Stopping ----")
		blnProcessing = False
		blnShutDown = True
	End Sub

End Class
