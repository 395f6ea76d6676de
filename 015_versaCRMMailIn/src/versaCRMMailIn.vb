Imports AlreRen.belroLor.Library
Imports Quiksoft.EasyMail
Imports Quiksoft.EasyMail.transport
Imports Quiksoft.EasyMail.POP3
Imports Quiksoft.EasyMail.IMAP4
Imports Quiksoft.EasyMail.Parse
Imports Quiksoft.EasyMail.Base64
Imports Quiksoft.EasyMail.QuotedPrintable
Imports MailBee.Mime

Imports System
Imports System.IO
Imports System.Configuration

Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Threading

Imports System.Xml

Imports System.Data
Imports System.Data.DBNull
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Reflection
Imports Microsoft.Exchange.WebServices.Data
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public Class versaCRMMailIn

#Region "Declarations"

    Private Shared oGlobalSettings As GlobalSettings = New GlobalSettings
    Private strSQL As String = String.Empty
    Private strConnect As String = String.Empty

    Private intMailProtocol As Integer = 0
    Private strMailServer As String = String.Empty
    Private strMailServerProfile As String = String.Empty
    Private strMailServerPassword As String = String.Empty

    Private intMailServerPort As Integer = 0
    Private intMailTimeoutSetting As Integer = 0
    Private blnMailServerSSL As Boolean = True

    Private intMailAuthMode As Integer = 0
    Private strTempFolder As String = String.Empty
    Private strErrorEmail As String = String.Empty
    Private intRegionID As Integer = 0
    Private intProcessMailBody As Integer = 0
    Private intMaxDownloadRetries As Integer = 0
    Private intDownloadRetries As Integer = 0
    Private objFileTypeDataSet As DataSet = New DataSet
    Private blnProcessing As Boolean = False
    Private blnEmailEmbeddedObjects As Boolean = False
    Private blnEnableDefaultTags As Boolean = False
    Private intAttMode As Integer = 0
    Private strRegistryKeyName As String = String.Empty
    Private strCustomServiceName As String = String.Empty
    Private strConnectionStringXML As String = String.Empty
    Private strCulture As String = String.Empty
    Private strCultureError As String = String.Empty
    Private strAppDBDateFormat As String = String.Empty

    Private strDebugLogFileName As String = String.Empty

    'Proxy Settings
    Private strProxyURL As String = String.Empty, strProxyPort As String = String.Empty, strProxyUserName As String = String.Empty
    Private strProxyPassword As String = String.Empty, strProxyDomain As String = String.Empty
    'SysService Settings
    Private strSysServiceURL As String = String.Empty, strSysServiceUserName As String = String.Empty
    Private strSysServicePassword As String = String.Empty, strSysServiceDomain As String = String.Empty
    Private intSysServiceTimeout As Integer = 0
    Private intMaxFileSize As Integer = 0
    Private intLogRetentionDays As Integer = 0
    Private strDefaultInvalidSubject As String = String.Empty

    Public ReadOnly Property IsProcessing() As Boolean
        Get
            Return blnProcessing
        End Get
    End Property

    'Critical Error Handling
    Private blnCriticalError As Boolean = False
    Private strCriticalError As String = String.Empty
    Private blnShutDown As Boolean = False

    'Exchange 2007 Attributes
    Dim EWSExchangeVersion As Integer = 0
    Dim EWSTimeZone As String = String.Empty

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

    Private intRefreshRate As Integer = 0

    Public ReadOnly Property ServiceRefreshRate() As Integer
        Get
            Return intRefreshRate
        End Get
    End Property

    'Logging
    Private strLogTable As String = String.Empty

    'Azure Blob Storage
    Private storageConnectionString As String = String.Empty

    Private oUtils As New utils1

#End Region

#Region "Assembly Attributes"

    Public ReadOnly Property AsmName() As String
        Get
            Return Assembly.GetExecutingAssembly().GetName().Name
        End Get
    End Property

    Public ReadOnly Property AsmFQName() As String
        Get
            Return Assembly.GetExecutingAssembly().GetName().FullName
        End Get
    End Property

    Public ReadOnly Property CodeBase() As String
        Get
            Return Assembly.GetExecutingAssembly().CodeBase
        End Get
    End Property

    Public ReadOnly Property Copyright() As String
        Get
            Dim attrType As Type = GetType(AssemblyCopyrightAttribute)
            Dim attrs As Object() = Assembly.GetExecutingAssembly().GetCustomAttributes(attrType, False)
            Dim attr As AssemblyCopyrightAttribute = CType(attrs(0), AssemblyCopyrightAttribute)
            Return attr.Copyright
        End Get
    End Property

    Public ReadOnly Property Company() As String
        Get
            Dim attrType As Type = GetType(AssemblyCompanyAttribute)
            Dim attrs As Object() = Assembly.GetExecutingAssembly().GetCustomAttributes(attrType, False)
            Dim attr As AssemblyCompanyAttribute = CType(attrs(0), AssemblyCompanyAttribute)
            Return attr.Company
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Dim attrType As Type = GetType(AssemblyDescriptionAttribute)
            Dim attrs As Object() = Assembly.GetExecutingAssembly().GetCustomAttributes(attrType, False)
            Dim attr As AssemblyDescriptionAttribute = CType(attrs(0), AssemblyDescriptionAttribute)
            Return attr.Description
        End Get
    End Property

    Public ReadOnly Property Product() As String
        Get
            Dim attrType As Type = GetType(AssemblyProductAttribute)
            Dim attrs As Object() = Assembly.GetExecutingAssembly().GetCustomAttributes(attrType, False)
            Dim attr As AssemblyProductAttribute = CType(attrs(0), AssemblyProductAttribute)
            Return attr.Product
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Dim attrType As Type = GetType(AssemblyTitleAttribute)
            Dim attrs As Object() = Assembly.GetExecutingAssembly().GetCustomAttributes(attrType, False)
            Dim attr As AssemblyTitleAttribute = CType(attrs(0), AssemblyTitleAttribute)
            Return attr.Title
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return Assembly.GetExecutingAssembly().GetName().Version.ToString
        End Get
    End Property

#End Region

#Region "New Method"

    Public Sub New()
        'Get the Debug Log File Name
        strDebugLogFileName = "versaCRMMailInLog.txt"
        strLogTable = "versaCRMMailInLog"
        Try
            strCustomServiceName = ConfigurationManager.AppSettings("CustomServiceName")
            If String.IsNullOrEmpty(strCustomServiceName) Then strCustomServiceName = "versaCRMMailIn"
        Catch ex As Exception
            strCustomServiceName = "versaCRMMailIn"
        End Try

        'SQL Authentication Improvement
        'Read the setting from app.config
        Try
            strConnectionStringXML = ConfigurationManager.AppSettings("ConnectionStringXML")
        Catch ex As Exception

        End Try

        If strConnectionStringXML <> "" Then
            '16th Sep 2013 - if connection string xml file path is not fully specified , find out the path based on the class library location
            strConnect = GetXMLConnectionString(strConnectionStringXML)
        End If


        If strConnect = "" Then
            strConnect = ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString
        End If

        Try
            oGlobalSettings.ConnectionString = strConnect
            oGlobalSettings.LoadGlobalSettings()
        Catch ex As Exception
            blnCriticalError = True
            strConnect = ""
            Shutdown()
        End Try

        'Get the Azure Storage Connection String
        storageConnectionString = oGlobalSettings.AzureStorageConnectionString
        If storageConnectionString = "" Then
            'Get the Temp Folder
            strTempFolder = oGlobalSettings.TempFolder
            If Len(strTempFolder) Then
                If Mid(strTempFolder, Len(strTempFolder), 1) <> "\" Then
                    strTempFolder = strTempFolder & "\"
                End If
            End If

            If strTempFolder <> "" AndAlso Not System.IO.Directory.Exists(strTempFolder) Then
                Directory.CreateDirectory(strTempFolder)
                Logging.WriteToEventLog("Create log folder """ & strTempFolder & """", strCustomServiceName, EventLogEntryType.Information, "Application")
            End If

            strDebugLogFileName = strTempFolder & strDebugLogFileName
        Else
            strDebugLogFileName = ""
        End If

        'Log File Retention Days
        intLogRetentionDays = oGlobalSettings.LogFilesRetentionDays

        If IsNumeric(oGlobalSettings.MaxLogFileSize) Then
            intMaxFileSize = oGlobalSettings.MaxLogFileSize
            If intMaxFileSize <= 0 Then
                intMaxFileSize = 4096
            End If
        Else
            intMaxFileSize = 4096
        End If

        'Get DB value for Max Retries
        intMaxDownloadRetries = oGlobalSettings.MaxDownloadRetries

        'Get the Attachment Mode (0 = Clean, 1 = Strict)
        intAttMode = oGlobalSettings.AttMode

        'Email Embedded Objects as Attachments
        blnEmailEmbeddedObjects = oGlobalSettings.EmailEmbeddedObjects

        'Determine the Culture
        strCulture = ""
        strCultureError = ""
        Try
            strCulture = ConfigurationManager.AppSettings("Culture").Trim()
        Catch ex As Exception
            strCulture = ""
            strCultureError = ex.Message + vbCrLf + ex.Source + vbCrLf
        End Try
        ChangeCulture(strCulture)

        'Determine the Database Date Format
        strAppDBDateFormat = ""
        Try
            strAppDBDateFormat = ConfigurationManager.AppSettings("DBDateFormat").Trim()
        Catch ex As Exception
            strAppDBDateFormat = ""
        End Try

        If strAppDBDateFormat = "" Then
            strAppDBDateFormat = "yyyy/MM/dd HH:mm:ss"
        End If
        DBTools.DBDateFormat = strAppDBDateFormat

        'Get EWS Attributes
        Try
            EWSExchangeVersion = oGlobalSettings.EWSExchangeVersion
        Catch ex As Exception
            EWSExchangeVersion = 2
        End Try

        Try
            EWSTimeZone = oGlobalSettings.EWSTimezone
            If EWSTimeZone = "" Then
                EWSTimeZone = "GMT Standard Time"
            End If
        Catch ex As Exception
            EWSTimeZone = "GMT Standard Time"
        End Try

        'Default Invalid Mail Subject
        strDefaultInvalidSubject = "versaCRM - Invalid Subject Field"
        Try
            strDefaultInvalidSubject = ConfigurationManager.AppSettings("DefaultInvalidSubject")
        Catch ex As Exception
            strDefaultInvalidSubject = "versaCRM - Invalid Subject Field"
        End Try
        If strDefaultInvalidSubject = "" Then
            strDefaultInvalidSubject = "versaCRM - Invalid Subject Field"
        End If

        '-- 20th May 2009 --- Utilise Database value if available
        'Get the Mail Protocol Type : POP3 / IMAP4 / EWS. 1 = POP3, 2 = IMAP, 3 = EWS
        intMailProtocol = oGlobalSettings.MailboxProtocol

        '-- 20th May 2009 --- Utilise Database value if available
        intMailAuthMode = oGlobalSettings.CRMMailAuthentication
        strMailServer = oGlobalSettings.CRMMailServer
        strMailServerProfile = oGlobalSettings.CRMMailboxAccount
        strMailServerPassword = oGlobalSettings.CRMMailboxPassword
        intMailServerPort = oGlobalSettings.CRMMailPort
        blnMailServerSSL = oGlobalSettings.CRMMailSSL
        intMailTimeoutSetting = oGlobalSettings.CRMMailTimeout

        If intMailTimeoutSetting < 0 Then
            intMailTimeoutSetting = 10
        End If

        'Determine the Region
        If IsNumeric(oGlobalSettings.Region) Then
            intRegionID = oGlobalSettings.Region
        Else
            intRegionID = 1
        End If

        'Get the Proxy Details
        strProxyURL = oGlobalSettings.ProxyURL
        strProxyPort = oGlobalSettings.ProxyPort
        strProxyUserName = oGlobalSettings.ProxyUsername
        strProxyPassword = oGlobalSettings.ProxyPassword
        strProxyDomain = oGlobalSettings.ProxyDomain

        'Get the SysService Details
        strSysServiceURL = oGlobalSettings.SysServiceURL
        strSysServiceUserName = oGlobalSettings.SysServiceUserName
        strSysServicePassword = oGlobalSettings.SysServicePassword
        strSysServiceDomain = oGlobalSettings.SysServiceDomain

        'Decrypt passwords
        If oGlobalSettings.UNPWDEncryption = 1 Or oGlobalSettings.UNPWDEncryption = 2 Then
            strMailServerPassword = oUtils.DecryptString(strMailServerPassword, "")
            strProxyPassword = oUtils.DecryptString(strProxyPassword, "")
            strSysServicePassword = oUtils.DecryptString(strSysServicePassword, "")
        End If

        'SysService Timeout
        If IsNumeric(oGlobalSettings.SysServiceTimeout) Then
            intSysServiceTimeout = oGlobalSettings.SysServiceTimeout
        Else
            intSysServiceTimeout = 5000
        End If

        'Get the Error Email Address
        strErrorEmail = oGlobalSettings.ErrorEmail

        '10th May 2010 - Process the body of the mail message, default to HTML
        If IsNumeric(oGlobalSettings.ProcessMailBody) Then
            intProcessMailBody = oGlobalSettings.ProcessMailBody
        Else
            intProcessMailBody = 0
        End If

        'Logging Stuff
        blnCriticalError = False
        strCriticalError = ""

        'Create the log file
        If strDebugLogFileName <> "" Then Logging.CreateLogFile(strDebugLogFileName, intLogRetentionDays)

        'Write to the Error Log File that the Service is Starting
        WriteToDebugLog(Now() & " >> ---- " & Product & " Version " & Version & " Starting ----")
        WriteToDebugLog(Now() & " >> Setting Culture " & strCultureError)
    End Sub

#End Region

#Region "Start and Stop Procedures"

    '---- Start and Stop routines for the service container ----

    Public Sub OnStart()

        'Service Refresh Rate
        If IsNumeric(oGlobalSettings.ServiceRefresh) Then
            intRefreshRate = oGlobalSettings.ServiceRefresh
        Else
            intRefreshRate = 60
        End If

        'All refresh values below 5 seconds will be reset to 5 seconds
        If intRefreshRate < 5 Then
            intRefreshRate = 5
        End If
        intRefreshRate = intRefreshRate * 1000


        blnProcessing = False

        'Set the Component License Keys
        WriteToDebugLog(">> Setting EasyMail License Keys")
        Quiksoft.EasyMail.POP3.License.Key = "<EASYMAIL_LICENSE_KEY>"
        Quiksoft.EasyMail.IMAP4.License.Key = "<EASYMAIL_LICENSE_KEY>"
        Quiksoft.EasyMail.Parse.License.Key = "<EASYMAIL_LICENSE_KEY>"
        Quiksoft.EasyMail.SSL.License.Key = "<EASYMAIL_SSL_LICENSE_KEY>"

        'Service Starting
        If strConnect <> "" Then
            If strMailServerProfile = "" Or strTempFolder = "" Then
                Select Case intMailProtocol
                    Case 1
                        WriteToDebugLog(">> POP3 profile and/or Tempfolder not defined")
                    Case 2
                        WriteToDebugLog(">> IMAP profile and/or Tempfolder not defined")
                    Case 3
                        WriteToDebugLog(">> EWS profile and/or Tempfolder not defined")
                End Select
            End If
        End If

        WriteToDebugLog(">> " & Product & " (" & strCustomServiceName & ") service has started")
    End Sub

    Public Sub OnStop()
        objFileTypeDataSet = Nothing
        oGlobalSettings = Nothing
        WriteToDebugLog(">> ---- " & Product & " (" & strCustomServiceName & ") Stopping ----")
        blnProcessing = False
        blnShutDown = True
    End Sub

#End Region

#Region "Process Routine"

    Public Sub Process()
        ChangeCulture(strCulture)
        Try
            If blnProcessing = False Then
                blnProcessing = True

                If blnCriticalError = True Then
                    WriteToDebugLog(Now() & " >> The service will shutdown as a result of the following error / condition: ")
                    WriteToDebugLog(Now() & " >> " & strCriticalError)
                    Shutdown()
                Else
                    'Cleanup Until Log File Retention
                    WriteToDebugLog(Now() & " >> Cleanup log data older than " & intLogRetentionDays & " day(s)")
                    If strDebugLogFileName <> "" Then
                        Logging.Check_LogFile(strDebugLogFileName, intMaxFileSize, intLogRetentionDays)
                    Else

                    End If

                    WriteToDebugLog(Now() & " >> About to start processing")

                    Process_Email(intMailProtocol, strMailServer, strMailServerProfile, strMailServerPassword,
                                  intMailTimeoutSetting, intMailAuthMode, intMailServerPort, blnMailServerSSL, strTempFolder, strErrorEmail)
                    blnProcessing = False
                End If
            End If
        Catch ex As Exception
            WriteToDebugLog(Now() & " >> Service Stopping - Unhandled Critical Error")
            WriteToDebugLog(Now() & " >> " & ex.Source & " - " & ex.Message & vbCrLf & ex.StackTrace)
            Shutdown()
        End Try
    End Sub

    Public Sub Shutdown()
        blnProcessing = False
        blnCriticalError = True
        WriteToDebugLog(">> ---- " & Product & " (" & strCustomServiceName & ") Shutting Down ----")
    End Sub

#End Region

#Region "Process Main Emails"

    Public Sub Process_Email(intMailProtocol As Integer, ByVal strMailServer As String, ByVal strMailProfile As String,
                                ByVal strMailPassword As String,
                                ByVal intMailServerTimeOut As Integer, ByVal intMailAuthMode As Integer,
                                ByVal intMailServerPort As Integer, ByVal blnMailServerSSL As Boolean,
                                ByVal strTempFolder As String, ByVal strErrorEmail As String)

        Dim oPOP As New POP3.POP3
        Dim oIMAP As New IMAP4.IMAP4
        Dim oSSL As New SSL.SSL

        Dim EWSExchangeService As ExchangeService = Nothing
        Dim EWSFindResults As FindItemsResults(Of Item) = Nothing
        Dim EWSEmailMessage As Microsoft.Exchange.WebServices.Data.EmailMessage = Nothing
        Dim objMail As Quiksoft.EasyMail.Parse.EmailMessage = Nothing

        Dim intTotalMessageCount As Integer = 0
        Dim intMailCount As Integer = 0
        Dim intNumOfAtts As Integer = 0
        Dim blnCanSleep As Boolean = False
        Dim blnContinue As Boolean = False
        Dim blnReadyForNext As Boolean = False
        Dim blnProcessEmail As Boolean = False
        Dim blnError As Boolean = False
        Dim blnRequireWait As Boolean = False
        Dim blnPopConnect As Boolean = False
        Dim strCurrentMessageID As String = String.Empty
        Dim strPreviousMessageID As String = String.Empty
        Dim strMailUser As String = String.Empty
        Dim strIncomingMailPath As String = String.Empty
        Dim strMailUserPassword As String = String.Empty
        Dim intMailTimeOut As Integer = 0
        Dim strFilename As String = String.Empty

        Dim strFromAddress As String = String.Empty

        Dim intMailPort As Integer = 0
        Dim strSubjectStart As String = String.Empty
        Dim strSystemMessage As String = String.Empty
        Dim strAlternativeSubject As String = String.Empty

        Dim oMsg As New MailBee.Mime.MailMessage

        strIncomingMailPath = strMailServer
        strMailUser = strMailProfile
        strMailUserPassword = strMailPassword
        intMailPort = intMailServerPort
        intMailTimeOut = intMailServerTimeOut
        strFromAddress = strTempFolder
        strSystemMessage = strErrorEmail

        blnPopConnect = False
        blnContinue = True
        Select Case intMailProtocol
            Case 1
                If intMailPort = 0 Then
                    intMailPort = 110
                End If
            Case 2
                If intMailPort = 0 Then
                    intMailPort = 143
                End If
            Case 3
                If intMailPort = 0 Then
                    intMailPort = 443
                End If
        End Select

        blnError = False

        'Get the File Extension list
        objFileTypeDataSet.Clear()
        objFileTypeDataSet = Get_FileType()

        If blnCriticalError = True Then
            Shutdown()
            Exit Sub
        End If

        blnContinue = True

        Do While blnContinue = True
            'Logon to the appropriate Email Server

            '------------------------------------------------------------------
            Select Case intMailProtocol
                Case 1
                    '------------------------------------
                    'Login to the POP3 Server
                    '------------------------------------

                    WriteToDebugLog(Now() & " >> Logging on to POP3 Server " & strMailProfile & ", Port " & intMailPort.ToString)

                    Try
                        'EasyMail SSL 5.1
                        oPOP.TimeOut = intMailServerTimeOut
                        If blnMailServerSSL = False Then
                            oPOP.Connect(strIncomingMailPath, intMailPort)
                        Else
                            oPOP.Connect(strIncomingMailPath, intMailPort, oSSL.GetInterface)
                        End If
                        WriteToDebugLog(Now() & " >> POP3 server connected successfully")

                        Dim intAuthMode As Quiksoft.EasyMail.POP3.AuthMode = Nothing
                        Select Case intMailAuthMode
                            Case 1
                                intAuthMode = Quiksoft.EasyMail.POP3.AuthMode.POP3AuthUSERPASS
                            Case 2
                                intAuthMode = Quiksoft.EasyMail.POP3.AuthMode.POP3AuthAPOP
                            Case 3
                                intAuthMode = Quiksoft.EasyMail.POP3.AuthMode.POP3AuthAPOP
                            Case 4
                                intAuthMode = Quiksoft.EasyMail.POP3.AuthMode.POP3AuthSASL
                            Case 8
                                intAuthMode = Quiksoft.EasyMail.POP3.AuthMode.POP3AuthMD5
                            Case Else
                                intAuthMode = Quiksoft.EasyMail.POP3.AuthMode.POP3AuthAPOP
                        End Select

                        oPOP.Login(strMailUser, strMailUserPassword, intAuthMode)
                        intAuthMode = Nothing

                        WriteToDebugLog(Now() & " >> POP3 server logged on successfully")
                    Catch ex As Exception
                        blnError = True
                        blnContinue = False
                        WriteToDebugLog(Now() & " >> Unable to logon to POP3 server: " & ex.Source & " - " & ex.Message)
                    End Try
                Case 2
                    '------------------------------------
                    'Login to the IMAP Server
                    '------------------------------------
                    WriteToDebugLog(Now() & " >> Logging on to IMAP Server " & strMailProfile & ", Port " & intMailPort.ToString)

                    Try

                        oIMAP.TimeOut = intMailServerTimeOut
                        If blnMailServerSSL = False Then
                            oIMAP.Connect(strIncomingMailPath, intMailPort)
                        Else
                            oIMAP.Connect(strIncomingMailPath, intMailPort, oSSL.GetInterface)
                        End If
                        WriteToDebugLog(Now() & " >> IMAP server connected successfully")

                        Dim intAuthMode As Quiksoft.EasyMail.IMAP4.IMAP4AuthMode = Nothing
                        Select Case intMailAuthMode
                            Case 1
                                intAuthMode = Quiksoft.EasyMail.IMAP4.IMAP4AuthMode.IMAP4AuthUSERPASS
                            Case 2
                                intAuthMode = Quiksoft.EasyMail.IMAP4.IMAP4AuthMode.IMAP4AuthLOGIN
                            Case 4
                                intAuthMode = Quiksoft.EasyMail.IMAP4.IMAP4AuthMode.IMAP4AuthSASL
                            Case Else
                                intAuthMode = Quiksoft.EasyMail.IMAP4.IMAP4AuthMode.IMAP4AuthUSERPASS
                        End Select

                        oIMAP.Login(strMailUser, strMailUserPassword, intAuthMode)
                        intAuthMode = Nothing

                        WriteToDebugLog(Now() & " >> IMAP server logged on successfully")
                    Catch ex As Exception
                        blnError = True
                        blnContinue = False
                        WriteToDebugLog(Now() & " >> Unable to logon to IMAP server: " & ex.Source & " - " & ex.Message)
                    End Try
                Case 3
                    '------------------------------------
                    'Login to the Exchange Web Service Enabled Server - EWS
                    '------------------------------------
                    WriteToDebugLog(Now() & " >> Logging on to EWS Server " & strMailServer)

                    'Get the EWS Mailbox Account Name and Domain
                    Dim strEWSDomain As String = String.Empty
                    Dim strEWSDomainUser As String = String.Empty
                    Dim intDomainIndex As Integer = 0
                    If strMailProfile <> "" Then
                        intDomainIndex = InStrRev(strMailProfile, "\", , vbTextCompare)
                        If intDomainIndex > 0 And strMailProfile.Length <> intDomainIndex Then
                            strEWSDomainUser = Mid(strMailProfile, intDomainIndex + 1, strMailProfile.Length - intDomainIndex + 1)
                            strEWSDomain = Mid(strMailProfile, 1, intDomainIndex - 1)
                        Else
                            strEWSDomainUser = strMailProfile
                            strEWSDomain = ""
                        End If
                    End If
                    WriteToDebugLog(Now() & " >> EWS Server Domain: " & strEWSDomain)
                    WriteToDebugLog(Now() & " >> EWS Server Username: " & strEWSDomainUser)

                    Try
                        'Set the EWS Exchange Version
                        'Using exchange web services we shall bind to a specific version

                        Select Case EWSExchangeVersion
                            Case 1
                                EWSExchangeService = New ExchangeService(ExchangeVersion.Exchange2007_SP1, TimeZoneInfo.FindSystemTimeZoneById(EWSTimeZone))
                            Case 2
                                EWSExchangeService = New ExchangeService(ExchangeVersion.Exchange2010, TimeZoneInfo.FindSystemTimeZoneById(EWSTimeZone))
                            Case 3
                                EWSExchangeService = New ExchangeService(ExchangeVersion.Exchange2010_SP1, TimeZoneInfo.FindSystemTimeZoneById(EWSTimeZone))
                            Case 4
                                EWSExchangeService = New ExchangeService(ExchangeVersion.Exchange2010_SP2, TimeZoneInfo.FindSystemTimeZoneById(EWSTimeZone))
                            Case 5
                                EWSExchangeService = New ExchangeService(ExchangeVersion.Exchange2013, TimeZoneInfo.FindSystemTimeZoneById(EWSTimeZone))
                            Case Else
                                EWSExchangeService = New ExchangeService(ExchangeVersion.Exchange2013, TimeZoneInfo.FindSystemTimeZoneById(EWSTimeZone))
                        End Select

                        EWSExchangeService.Credentials = New WebCredentials(strEWSDomainUser, strMailUserPassword, strEWSDomain)
                        EWSExchangeService.Url = New Uri(strMailServer)

                        'Set the EWS Service Item Timeout
                        If intMailServerTimeOut > 0 Then
                            EWSExchangeService.Timeout = intMailServerTimeOut * 1000
                        End If

                        'Validate the server certificate
                        ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(Function(sender As Object, certificate As X509Certificate, chain As X509Chain, policyErrors As SslPolicyErrors) policyErrors = SslPolicyErrors.None)

                    Catch ex As Exception
                        blnError = True
                        blnContinue = False
                        WriteToDebugLog(Now() & " >> Unable to logon to EWS server: " & ex.Source & " - " & ex.Message)
                    End Try

            End Select
            'Logon Successfull

            'Login Successful? If no errors continue to process email
            If blnError = False Then

                '------------------------------------------------------------------
                'Determine Total Number of Messages and if possible emails to read
                intTotalMessageCount = 0
                Try
                    Select Case intMailProtocol
                        Case 1
                            intTotalMessageCount = oPOP.GetMessageCount()
                        Case 2
                            oIMAP.SelectMailbox("Inbox")
                            intTotalMessageCount = oIMAP.MessageCount
                        Case 3
                            'EWS Version of Determine Total Number of Messages and if possible emails to read
                            EWSFindResults = EWSExchangeService.FindItems(WellKnownFolderName.Inbox, New ItemView(Integer.MaxValue))
                            intTotalMessageCount = EWSFindResults.TotalCount
                    End Select
                    If intTotalMessageCount < 1 Then
                        blnContinue = False
                    End If

                    WriteToDebugLog(Now() & " >> " & intTotalMessageCount.ToString & " email(s) from server waiting to be processed")
                Catch ex As Exception
                    WriteToDebugLog(Now() & " >> Unable to determine number of emails: " & ex.Source & " - " & ex.Message)
                    blnError = True
                    blnContinue = False
                End Try

                '------------------------------------------------------------------
            Else
                WriteToDebugLog(Now() & " >> Sleeping...")
            End If
            'Test for any errors following the server logon attempt - was it successful?

            ''--------------------------------------------------------------------------------

            ''Process Records
            If blnError = False And blnContinue = True Then
                WriteToDebugLog(Now() & " >> Process available mail messages")

                blnReadyForNext = True

                'Get strCurrentMessageID and check if valid, 
                Select Case intMailProtocol
                    Case 1
                        'Get the ID of the first Message 
                        Try
                            strCurrentMessageID = oPOP.GetMessageID(1)
                        Catch ex As Exception
                            blnError = True
                            blnContinue = False
                            WriteToDebugLog(Now() & " >> Unable to process mail on POP3 server: " & ex.Source & " - " & ex.Message)
                        End Try
                    Case 2
                        Try
                            Dim myEnvelopeCollection As EnvelopeCollection = Nothing
                            Dim myEnvelope As Envelope
                            myEnvelopeCollection = oIMAP.GetEnvelopes("1", Quiksoft.EasyMail.IMAP4.MessageID.SequenceNumber)
                            For Each myEnvelope In myEnvelopeCollection
                                myEnvelope.From.MoveNext()
                                strCurrentMessageID = myEnvelope.UniqueID.ToString  '- USE UID, IT PERSISTS
                            Next
                        Catch ex As Exception
                            blnError = True
                            blnContinue = False
                            WriteToDebugLog(Now() & " >> Unable to process mail on IMAP server: " & ex.Source & " - " & ex.Message)
                        End Try
                    Case 3
                        'EWS Version of getting the ID of the first Message 
                        Try
                            Dim views As New ItemView(1)
                            views.OrderBy.Add(ItemSchema.DateTimeReceived, SortDirection.Ascending)
                            EWSFindResults.Items.Clear()
                            EWSFindResults = EWSExchangeService.FindItems(WellKnownFolderName.Inbox, views)

                            If EWSFindResults.Items.Count > 0 Then
                                strCurrentMessageID = EWSFindResults.Items(0).Id.UniqueId
                            End If

                        Catch ex As Exception
                            blnError = True
                            blnContinue = False
                            WriteToDebugLog(Now() & " >> Unable to process mail on EWS server: " & ex.Source & " - " & ex.Message)
                        End Try
                End Select

                If strPreviousMessageID = strCurrentMessageID And blnError = False Then
                    blnReadyForNext = False
                    blnContinue = False
                    WriteToDebugLog(Now() & " >> Detected previous message id: " & strPreviousMessageID)
                Else
                    WriteToDebugLog(Now() & " >> Detected new message id: " & strCurrentMessageID)
                    strPreviousMessageID = strCurrentMessageID
                End If

                If blnReadyForNext = True Then

                    blnProcessEmail = True
                    strSystemMessage = ""

                    WriteToDebugLog(Now() & " >> Start processing mail " & strCurrentMessageID)

                    Dim outs As New System.IO.MemoryStream

                    Try
                        WriteToDebugLog(Now() & " >> Downloading email")

                        If intMailProtocol = 1 Or intMailProtocol = 2 Then

                            Select Case intMailProtocol
                                Case 1
                                    oPOP.DownloadMessage(1, outs)
                                Case 2
                                    oIMAP.DownloadMessage("1", Quiksoft.EasyMail.IMAP4.MessageID.SequenceNumber, outs)
                            End Select

                            outs.Position = 0

                            '------------------------------------------------------------------------
                            'Set Attachment File
                            objMail = New Quiksoft.EasyMail.Parse.EmailMessage(outs)

                            Dim tempOutstream As System.IO.MemoryStream
                            Try
                                outs.Position = 0
                                oMsg.Reset()
                                oMsg.LoadMessage(outs)
                                strAlternativeSubject = oMsg.Subject
                            Catch ex As Exception
                                WriteToDebugLog(Now() & " >> Error determining alternative subject: " & ex.Source & " - " & ex.Message)
                            End Try

                            strFilename = Correct_Filename("message_" + strCurrentMessageID + ".eml")
                            tempOutstream = New System.IO.MemoryStream
                            outs.WriteTo(tempOutstream)
                            tempOutstream.Dispose()
                            tempOutstream = Nothing

                        Else
                            'Return Stream
                            EWSEmailMessage = CType(EWSFindResults.Items(0), Microsoft.Exchange.WebServices.Data.EmailMessage)

                            'Load the Email
                            EWSEmailMessage.Load()

                            '------------------------------------------------------------------------

                        End If

                    Catch ex As Exception
                        blnProcessEmail = False
                        blnContinue = False
                        WriteToDebugLog(Now() & " >> Unable to download message " & strCurrentMessageID)
                        WriteToDebugLog(Now() & " >> " & ex.Source & " - " & ex.Message)
                        intDownloadRetries = intDownloadRetries + 1
                        WriteToDebugLog(Now() & " >> Download Attempt No. " & intDownloadRetries.ToString)
                        If intDownloadRetries >= intMaxDownloadRetries Then
                            blnCriticalError = True
                            strCriticalError = "Reached maximum number of message download retries - Service Will Be Stopped"
                        End If
                    End Try

                    'Download Successful
                    If blnProcessEmail Then

                        'Download Successfull. Reset Count
                        intDownloadRetries = 0

                        WriteToDebugLog(Now() & " >> Message " & strCurrentMessageID & " has been downloaded. Checking fields")

                        Dim strGetMailSubject As String = String.Empty
                        Select Case intMailProtocol
                            Case 1, 2

                                'SelectedTickets Identified Stuff in Subject
                                If strAlternativeSubject <> "" Then
                                    strGetMailSubject = strAlternativeSubject
                                    WriteToDebugLog(Now() & " >> Using alternative subject")
                                Else
                                    strGetMailSubject = objMail.Subject
                                    WriteToDebugLog(Now() & " >> Using default subject")
                                End If

                            Case 3
                                strGetMailSubject = EWSEmailMessage.Subject
                        End Select

                        If strGetMailSubject Is Nothing Then
                            strGetMailSubject = ""
                        End If

                        strGetMailSubject = Replace(strGetMailSubject, Chr(9), " ")

                        WriteToDebugLog(Now() & " >> Mail Subject: " & strGetMailSubject)

                        Dim blnJunkMail As Boolean = False
                        strSubjectStart = ""
                        Try
                            If strGetMailSubject.Length < 14 Then
                            Else
                                strSubjectStart = Trim(Mid(strGetMailSubject, 1, 14))

                            End If
                        Catch ex As Exception
                            WriteToDebugLog(Now() & " >> Error when determining length of subject: " & ex.Source & " - " & ex.Message)
                            strGetMailSubject = strDefaultInvalidSubject
                        End Try

                        If strSubjectStart = "Undeliverable:" Then
                            blnJunkMail = True
                            WriteToDebugLog(Now() & " >> This is junk mail and does not need processing!")
                        Else
                            'Standard Mail Processing
                            '---------------------------
                            Process_StandardMail(objMail, EWSEmailMessage, _
                                            strTempFolder, strGetMailSubject, blnJunkMail)

                        End If

                    End If

                    WriteToDebugLog(Now() & " >> About to delete the email from the mail server")

                    Select Case intMailProtocol
                        Case 1
                            Try
                                'Delete the Mail the email
                                oPOP.DeleteMessage(1)
                                WriteToDebugLog(Now() & " >> Current email has been processed and deleted from the POP3 server")
                            Catch ex As Exception
                                WriteToDebugLog(Now() & " >> Failed to delete the email from the POP3 server: " & ex.Source & " - " & ex.Message)
                            End Try
                        Case 2
                            Try
                                'Delete the Mail the email
                                oIMAP.DeleteMessages(strCurrentMessageID, Quiksoft.EasyMail.IMAP4.MessageID.UniqueID)
                                oIMAP.Expunge()
                                WriteToDebugLog(Now() & " >> Current email has been processed and deleted from the IMAP server")
                            Catch ex As Exception
                                WriteToDebugLog(Now() & " >> Failed to delete the email from the IMAP server: " & ex.Source & " - " & ex.Message)
                            End Try
                        Case 3
                            Try
                                'Delete the Mail the email
                                EWSEmailMessage.Delete(DeleteMode.HardDelete)
                                WriteToDebugLog(Now() & " >> Current email has been processed and deleted from the EWS enabled server")
                            Catch ex As Exception
                                WriteToDebugLog(Now() & " >> Failed to delete the email from the EWS enabled server: " & ex.Source & " - " & ex.Message)
                            End Try
                    End Select

                    'Delete the temp file
                    'Check for File Existence
                    Try
                        Do While File.Exists(strTempFolder + strFilename) = True
                            WriteToDebugLog(Now() & " >> File " & strTempFolder + strFilename & " still exists")
                            File.Delete(strTempFolder + strFilename)
                        Loop
                        WriteToDebugLog(Now() & " >> Temporary file has been deleted")
                    Catch ex As Exception
                        WriteToDebugLog(Now() & " >> Failed to delete temporary file: " & ex.Source & " - " & ex.Message)
                    End Try

                    outs.Dispose()
                    outs = Nothing

                End If

            End If

            Select Case intMailProtocol
                Case 1
                    Try
                        'Disconnect the POP3 Server
                        oPOP.Disconnect()
                        WriteToDebugLog(Now() & " >> Disconnect from the POP3 server")
                    Catch ex As Exception
                        WriteToDebugLog(Now() & " >> Error disconnecting from POP3 server: " & ex.Source & " - " & ex.Message)
                    End Try
                Case 2
                    Try
                        'Disconnect the IMAP Server
                        oIMAP.Logout()
                        WriteToDebugLog(Now() & " >> Disconnect from the IMAP server")
                    Catch ex As Exception
                        WriteToDebugLog(Now() & " >> Error disconnecting from IMAP server: " & ex.Source & " - " & ex.Message)
                    End Try
                Case 3
                    Try
                        'Disconnect the Exchange Web Service Enabled Server - EWS
                        ServicePointManager.ServerCertificateValidationCallback = Nothing
                        WriteToDebugLog(Now() & " >> Disconnect from the EWS enabled server")
                    Catch ex As Exception
                        WriteToDebugLog(Now() & " >> Error disconnecting from EWS enabled server: " & ex.Source & " - " & ex.Message)
                    End Try
            End Select

        Loop

        oSSL = Nothing
        oPOP = Nothing
        oIMAP = Nothing
        oMsg.Dispose()
        oMsg = Nothing

        'EWS
        EWSExchangeService = Nothing
        EWSFindResults = Nothing
        EWSEmailMessage = Nothing

        'Update the Date / Time Stamp
        UpdateDTStamp(1)

    End Sub

    Private Sub Process_StandardMail(objMail As Quiksoft.EasyMail.Parse.EmailMessage, ByRef EWSEmailMessage As Microsoft.Exchange.WebServices.Data.EmailMessage, ByVal strTempAttFolder As String, ByVal strSubject As String, ByVal blnUndeliverable As Boolean)
        Dim bpc As Quiksoft.EasyMail.Parse.BodyPartCollection

        Dim strFromEmail As String = String.Empty
        Dim strFirstName As String = String.Empty
        Dim strLastName As String = String.Empty
        Dim guidContactID As Guid = Guid.Empty
        Dim guidOrganizationID As Guid = Guid.Empty

        Dim strMailCharset As String = String.Empty
        Dim strToAddress As String = String.Empty
        Dim strCcAddress As String = String.Empty
        Dim strBccAddress As String = String.Empty
        Dim strMessageBody As String = String.Empty

        Dim strHTMLBody As String = String.Empty
        Dim strTextBody As String = String.Empty
        Dim strRTFBody As String = String.Empty
        Dim strRichTextEnrichedBody As String = String.Empty
        Dim strRichTextXMLBody As String = String.Empty
        Dim strBody As String = String.Empty
        Dim strBodyUnknown As String = String.Empty
        Dim strWarning As String = String.Empty

        Dim intToRecipientCount As Integer = 0
        Dim intRecipientCount As Integer = 0
        Dim intcCRecipientCount As Integer = 0
        Dim intbccRecipientCount As Integer = 0
        Dim strCorrespondenceID As String = Guid.NewGuid.ToString
        Dim intLoopCount As Integer = 0
        Dim intAttNum As Integer = 0
        Dim intAttStartNum As Integer = 0
        Dim intMissedAttachment As Integer = 0
        Dim intBodyPartNo As Integer = 0
        Dim intSead As Integer = 0

        Dim strUnbindTSType As String = String.Empty

        With New DateFormatTools(strConnect, 1)
            .Region = oGlobalSettings.Region

            WriteToDebugLog(Now() & " >> Starting to process Standard Mail")

            strToAddress = ""
            Select Case intMailProtocol
                Case 1, 2
                    intToRecipientCount = objMail.To.Count
                    If intToRecipientCount <> 0 Then
                        For intRecipientCount = 0 To intToRecipientCount - 1
                            If intRecipientCount = 0 Then
                                strToAddress = strToAddress & objMail.To.Item(intRecipientCount).EmailAddress
                            Else
                                strToAddress = strToAddress & "; " & objMail.To.Item(intRecipientCount).EmailAddress
                            End If
                        Next
                        WriteToDebugLog(Now() & " >> Message is To:" & strToAddress)
                    Else
                        strToAddress = ""
                        WriteToDebugLog(Now() & " >> Message has no To Address")
                    End If
                Case 3
                    intToRecipientCount = EWSEmailMessage.ToRecipients.Count
                    If intToRecipientCount <> 0 Then
                        For intRecipientCount = 0 To intToRecipientCount - 1
                            If intRecipientCount = 0 Then
                                strToAddress = strToAddress & EWSEmailMessage.ToRecipients.Item(intRecipientCount).Address
                            Else
                                strToAddress = strToAddress & "; " & EWSEmailMessage.ToRecipients.Item(intRecipientCount).Address
                            End If
                        Next
                        WriteToDebugLog(Now() & " >> Message is To:" & strToAddress)
                    Else
                        strToAddress = ""
                        WriteToDebugLog(Now() & " >> Message has no To Address")
                    End If
            End Select

            strCcAddress = ""
            Select Case intMailProtocol
                Case 1, 2
                    intcCRecipientCount = objMail.CC.Count
                    If intcCRecipientCount <> 0 Then
                        For intRecipientCount = 0 To intcCRecipientCount - 1
                            If intRecipientCount = 0 Then
                                strCcAddress = strCcAddress & objMail.CC.Item(intRecipientCount).EmailAddress
                            Else
                                strCcAddress = strCcAddress & "; " & objMail.CC.Item(intRecipientCount).EmailAddress
                            End If
                        Next
                        WriteToDebugLog(Now() & " >> Message Cc Recipients:" & strCcAddress)
                    Else
                        WriteToDebugLog(Now() & " >> Message has no Cc Recipients")
                    End If
                Case 3
                    intcCRecipientCount = EWSEmailMessage.CcRecipients.Count
                    If intcCRecipientCount <> 0 Then
                        For intRecipientCount = 0 To intcCRecipientCount - 1
                            If intRecipientCount = 0 Then
                                strCcAddress = strCcAddress & EWSEmailMessage.CcRecipients.Item(intRecipientCount).Address
                            Else
                                strCcAddress = strCcAddress & "; " & EWSEmailMessage.CcRecipients.Item(intRecipientCount).Address
                            End If
                        Next
                        WriteToDebugLog(Now() & " >> Message Cc Recipients:" & strCcAddress)
                    Else
                        WriteToDebugLog(Now() & " >> Message has no Cc Recipients")
                    End If
            End Select

            strMessageBody = ""
            strBody = ""
            strHTMLBody = ""
            strTextBody = ""
            strRTFBody = ""
            strRichTextEnrichedBody = ""
            strRichTextXMLBody = ""
            strWarning = ""
            strBodyUnknown = ""
            Select Case intMailProtocol
                Case 1, 2
                    bpc = objMail.BodyParts
                    WriteToDebugLog(Now() & " >> Message has " & bpc.Count.ToString & " body parts")

                    ''---------------------------------------------------------------------------

                    For intBodyPartNo = 0 To bpc.Count - 1

                        Select Case bpc.Item(intBodyPartNo).Format
                            Case BodyPartFormat.HTML
                                WriteToDebugLog(Now() & " >>>> Message part " & (intBodyPartNo + 1).ToString & " is HTML")
                                strHTMLBody = objMail.BodyParts.GetBodyPart(BodyPartFormat.HTML).BodyText
                            Case BodyPartFormat.Text
                                WriteToDebugLog(Now() & " >>>> Message part " & (intBodyPartNo + 1).ToString & " is TEXT - Converting to HTML")
                                strTextBody = Replace(oUtils.ConvertToSpecialChars(objMail.BodyParts.GetBodyPart(BodyPartFormat.Text).BodyText), vbCr, "<br />")
                                strBody = objMail.BodyParts.GetBodyPart(BodyPartFormat.Text).BodyText

                            Case BodyPartFormat.RichTextEnriched
                                WriteToDebugLog(Now() & " >>>> Message part " & (intBodyPartNo + 1).ToString & " is ENRICHED")
                                strRichTextEnrichedBody = "<br /><b>Enriched Email Body Format Not Supported:</b><br />Set your mail server to deliver HTML or Plain Text<br />" & objMail.BodyParts.GetBodyPart(BodyPartFormat.RichTextEnriched).BodyText
                            Case BodyPartFormat.RichTextRTF
                                WriteToDebugLog(Now() & " >>>> Message part " & (intBodyPartNo + 1).ToString & " is RTF")
                                strRTFBody = "<br /><b>RTF Email Body Format Not Supported:</b><br />Set your mail server to deliver HTML or Plain Text<br />" & objMail.BodyParts.GetBodyPart(BodyPartFormat.RichTextRTF).BodyText
                            Case BodyPartFormat.RichTextXML
                                WriteToDebugLog(Now() & " >>>> Message part " & (intBodyPartNo + 1).ToString & " is XML")
                                strRichTextXMLBody = "<br /><b>XML Email Body Format Not Supported:</b><br />Set your mail server to deliver HTML or Plain Text<br />" & objMail.BodyParts.GetBodyPart(BodyPartFormat.RichTextXML).BodyText
                            Case BodyPartFormat.Unknown
                                strBodyUnknown = "<br /><b>Unknown Email Body Format Not Supported:</b><br />Set your mail server to deliver HTML or Plain Text<br />" & objMail.BodyParts.GetBodyPart(BodyPartFormat.Unknown).BodyText
                            Case Else
                                strWarning = "<br /><b>Error Determining Email Body Format Not Supported:</b><br />Set your POP3 server to deliver HTML or Plain Text<br />"
                        End Select
                    Next


                Case 3
                    'Determine if the body object is HTML or Text or Rich Text ?
                    If EWSEmailMessage.Body.BodyType = BodyType.HTML Then
                        'Process HTML Body
                        strHTMLBody = EWSEmailMessage.Body.Text
                    End If
                    If EWSEmailMessage.Body.BodyType = BodyType.Text Then
                        'Process Text Body
                        strTextBody = oUtils.ConvertToSpecialChars(EWSEmailMessage.Body.Text)
                        strTextBody = Replace(strTextBody, vbCr, "<br />")
                        strBody = EWSEmailMessage.Body.Text
                    End If
                    Try
                        If EWSExchangeVersion >= 5 Then
                            strTextBody = oUtils.ConvertToSpecialChars(EWSEmailMessage.TextBody.Text)
                            strTextBody = Replace(strTextBody, vbCr, "<br />")
                            strBody = EWSEmailMessage.TextBody.Text
                        End If
                    Catch ex As Exception

                    End Try
            End Select

            Select Case intProcessMailBody
                Case 0
                    strMessageBody = strHTMLBody & strTextBody
                Case 1
                    strMessageBody = strHTMLBody
                Case 2
                    strMessageBody = strTextBody
                Case 3

                    If strHTMLBody <> "" And strTextBody <> "" Then
                        strMessageBody = strHTMLBody
                    Else
                        If strHTMLBody <> "" Then
                            strMessageBody = strHTMLBody
                        End If
                        If strTextBody <> "" Then
                            strMessageBody = strTextBody

                        End If
                    End If
                Case Else
                    strMessageBody = strHTMLBody & strTextBody
            End Select

            'Add the Rich Text Bodies
            strMessageBody = strMessageBody & strRichTextEnrichedBody & strRTFBody & strRichTextXMLBody & strBodyUnknown & strWarning

            'Now check posting for security / malicious code
            'Check for jscript injection

            strMessageBody = CheckForScriptInjection(strMessageBody)

            Select Case intMailProtocol
                Case 1, 2
                    Try
                        strFromEmail = objMail.From.Item(0).EmailAddress
                    Catch ex As Exception
                        strFromEmail = ""
                    End Try
                Case 3
                    Try
                        strFromEmail = EWSEmailMessage.Sender.Address
                    Catch ex As Exception
                        strFromEmail = ""
                    End Try
            End Select

            WriteToDebugLog(Now() & " >> Email From: " & strFromEmail)
            If Len(strFromEmail) > 100 Then
                strFromEmail = Mid(strFromEmail, 1, 100)
            End If
            'Determine Contact Details from Email Address
            Try
                Select Case intMailProtocol
                    Case 1, 2
                        strFirstName = objMail.From.Item(0).Name
                        strLastName = ""
                        If strFirstName = "" Then
                            strFirstName = strFromEmail
                        End If
                    Case 3
                        strFirstName = EWSEmailMessage.Sender.Name
                        strLastName = ""
                        If strFirstName = "" Then
                            strFirstName = strFromEmail
                        End If
                End Select

            Catch ex As Exception
                strFirstName = ""
            End Try

            'Determine if Contact / Organization is linked to correspondence
            WriteToDebugLog(Now() & " >> Determine which contact / organization to log correspondence against")
            guidContactID = Guid.Empty
            guidOrganizationID = Guid.Empty

            FindContactID(strFromEmail, strFirstName, strLastName, guidContactID, guidOrganizationID)
            If guidContactID.Equals(Guid.Empty) Then
                WriteToDebugLog(Now() & " >> No matching contact record found in database for """ & strFromEmail & """")
                WriteToDebugLog(Now() & " >> Log new correspondence against Contact """ & strFromEmail & """")
            Else
                WriteToDebugLog(Now() & " >> Log new correspondence against Contact """ & strFirstName & " " & strLastName & """")
            End If


            'Add Correspondence Mail
            '-------------------------
            'Get Correspondence ID
            Dim strUpdateGUID As String
            strUpdateGUID = Guid.NewGuid.ToString

            'Embedded Image stuff
            Dim intSeqNum As Integer
            intSeqNum = 0

            If blnEmailEmbeddedObjects = True Then
                WriteToDebugLog(Now() & " >> Checking for embedded email objects")
                Dim strBodyEmbedded As String = ""
                Select Case intMailProtocol
                    Case 1, 2
                        strBodyEmbedded = Process_EmbeddedObjects(strCorrespondenceID, strUpdateGUID, objMail, intSeqNum)
                        If strBodyEmbedded <> "" Then
                            WriteToDebugLog(Now() & " >> Embedded email objects detected")
                            strMessageBody = strBodyEmbedded
                        End If
                    Case 3
                        strBodyEmbedded = Process_EWSEmbeddedObjects(strCorrespondenceID, strUpdateGUID, EWSEmailMessage, intSeqNum)
                        If strBodyEmbedded <> "" Then
                            WriteToDebugLog(Now() & " >> Embedded email objects detected")
                            strMessageBody = strBodyEmbedded
                        End If

                End Select
            End If

            Dim objCorrespondence As New CorrespondenceDetails
            With objCorrespondence
                .ConnectionString = strConnect
                .CorrespondenceID = New Guid(strCorrespondenceID)
                .ContactID = guidContactID
                .OrganizationID = guidOrganizationID
                .MailFrom = strFromEmail
                .MailTo = strToAddress
                .MailCc = strCcAddress
                .Subject = strSubject
                .Message = strMessageBody
                .SendMail = False
                .IsUnread = True
                .CorrespondenceActionID = 2  'Incoming Mail
                .CreatedBy = 1
                .LastUpdatedBy = 1
                .PerformedOn = Date.Now
                .SetCorrepondenceDetails()
                strCorrespondenceID = .CorrespondenceID.ToString
            End With
            objCorrespondence = Nothing

            'Check the Attachments and Create the Document Objects from Them
            Process_Attachments(objMail, EWSEmailMessage, strCorrespondenceID, strUpdateGUID, strTempAttFolder, intSeqNum)

            WriteToDebugLog(Now() & " >> Finished processing standard mail")
        End With
    End Sub

    Public Sub FindContactID(ByVal FromEmail As String, ByRef FirstName As String, ByRef LastName As String,
                                ByRef guidContactID As Guid, ByRef guidOrganizationID As Guid)
        strSQL = "SELECT FirstName, LastName, OrganizationID, ContactID " &
                    "FROM vew_VCRMCompanyAndContactDetails " &
                    "WHERE (IsDisabled IS NULL OR IsDisabled = 0) AND (ToBeDeleted IS NULL OR ToBeDeleted = 0) AND (EmailAddress1 = @FromEmail OR EmailAddress2 = @FromEmail OR EmailAddress3 = @FromEmail)"

        Dim objDataReader As SqlDataReader, objDatabase As New SqlDatabase(strConnect)
        Dim objDbCommand As System.Data.Common.DbCommand = objDatabase.GetSqlStringCommand(strSQL)
        objDatabase.AddInParameter(objDbCommand, "FromEmail", SqlDbType.NVarChar, If(FromEmail, ""))
        objDataReader = objDatabase.ExecuteReader(objDbCommand)
        If objDataReader.Read Then
            If Not IsDBNull(objDataReader.Item("FirstName")) Then FirstName = objDataReader.Item("FirstName")
            If Not IsDBNull(objDataReader.Item("LastName")) Then LastName = objDataReader.Item("LastName")
            If Not IsDBNull(objDataReader.Item("OrganizationID")) Then guidOrganizationID = objDataReader.Item("OrganizationID")
            If Not IsDBNull(objDataReader.Item("ContactID")) Then guidContactID = objDataReader.Item("ContactID")
        End If
        objDataReader.Close()
        objDataReader = Nothing
        objDbCommand.Dispose()
        objDatabase = Nothing
    End Sub

    Public Function Process_Attachments(ByVal objMail As Quiksoft.EasyMail.Parse.EmailMessage, ByRef EWSEmailMessage As Microsoft.Exchange.WebServices.Data.EmailMessage, ByVal strCorrespondenceID As String, ByVal strUpdateGUID As String, ByVal strTempAttFolder As String, ByVal attStartNum As Integer) As Integer
        WriteToDebugLog(Now() & " >> Checking for email attachments")

        Dim aAttachment As Quiksoft.EasyMail.Parse.Attachment
        Dim EWSAttachment As Microsoft.Exchange.WebServices.Data.Attachment

        Dim intAttachmentCounter As Integer = 0

        Dim intFileCounter As Integer = 0

        Dim blnError As Boolean = False
        Dim strExtension As String = String.Empty

        blnError = False
        intFileCounter = 0

        Select Case intMailProtocol
            Case 1, 2
                If objMail.Attachments.Count > 0 Then
                    Dim intNumAttachments As Integer = objMail.Attachments.Count
                    intFileCounter = 1
                    Do While intFileCounter <= intNumAttachments

                        WriteToDebugLog(Now() & " >> Process attachment number " & _
                                            intFileCounter.ToString & " of " & _
                                            objMail.Attachments.Count.ToString)
                        intAttachmentCounter = attStartNum + intFileCounter
                        aAttachment = objMail.Attachments(intFileCounter - 1)

                        'Figure out the attachment filename and save it
                        Dim strFilename As String = String.Empty
                        Dim strTempFilename As String = String.Empty
                        Dim intFileSize As Long = 0
                        Dim strContentType As String = String.Empty
                        Dim intContentLen As Long = 0

                        Try
                            If intAttMode = 0 Then
                                strFilename = Correct_Filename(aAttachment.Filename)
                            Else
                                'Choose Safe FileName
                                strFilename = Correct_Filename(aAttachment.GetValidFileName())
                            End If
                            If strFilename = "" Then
                                strFilename = "Msg_" & strCorrespondenceID & "_Att_" & intFileCounter & ".txt"
                            End If
                            WriteToDebugLog(Now() & " >> Attachment: " & strFilename)

                            strContentType = aAttachment.EmailMessagePart.ContentType
                            intContentLen = aAttachment.EmailMessagePart.Length

                            WriteToDebugLog(Now() & " >> Content Type: " & strContentType)
                            WriteToDebugLog(Now() & " >> Content Id: " & aAttachment.EmailMessagePart.ContentID)
                            WriteToDebugLog(Now() & " >> Content Size: " & intContentLen)

                            strExtension = ".tmp"
                            Try
                                If strFilename.Length > 0 Then
                                    If InStrRev(strFilename, ".", , vbTextCompare) > 0 Then
                                        strExtension = Mid(strFilename, InStrRev(strFilename, ".", , vbTextCompare), strFilename.Length - InStrRev(strFilename, ".", , vbTextCompare) + 1)
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                            WriteToDebugLog(Now() & " >> Extension: " & strExtension)


                            'Get the attachment to add to database
                            Dim strmAtt As New IO.MemoryStream
                            aAttachment.Save(strmAtt)

                            intFileSize = strmAtt.Length

                            'Then add it to the document attachment no matter of extension
                            Add_Attachment(strFilename, intFileSize, strmAtt.ToArray, strCorrespondenceID, strUpdateGUID, intAttachmentCounter)


                            strmAtt.Dispose()
                            WriteToDebugLog(Now() & " >> Attachment added to database successfully")
                        Catch ex As Exception
                            WriteToDebugLog(Now() & " >> Process_Attachments Failed: " & ex.Source & " - " & ex.Message)
                            blnError = True
                        End Try

                        intAttachmentCounter = intAttachmentCounter + 1
                        intFileCounter = intFileCounter + 1
                    Loop

                End If
            Case 3
                'EWS VERSION of Process_Attachments

                'Extract the attachments
                If EWSEmailMessage.HasAttachments Then
                    Dim intNumAttachments As Integer = EWSEmailMessage.Attachments.Count
                    intFileCounter = 1
                    Do While intFileCounter <= intNumAttachments

                        WriteToDebugLog(Now() & " >> Process attachment number " & intFileCounter.ToString)

                        intAttachmentCounter = attStartNum + intFileCounter


                        EWSAttachment = EWSEmailMessage.Attachments(intFileCounter - 1)

                        'Figure out the attachment filename and save it

                        Dim strFilename As String = String.Empty
                        Dim strTempFilename As String = String.Empty
                        Dim intFileSize As Long = 0

                        Dim intContentLen As Integer = 0

                        Try
                            If intAttMode = 0 Then
                                strFilename = Correct_Filename(EWSAttachment.Name)
                            Else
                                'Choose Safe FileName
                                strFilename = Correct_Filename(EWSAttachment.Name)
                            End If
                            If strFilename = "" Then
                                strFilename = "Msg_" & strCorrespondenceID & "_Att_" & intFileCounter.ToString & ".txt"
                            End If

                            strExtension = ".tmp"
                            Dim oItemAttachment As ItemAttachment
                            Dim oFileAttachment As FileAttachment
                            Dim mstream As System.IO.MemoryStream = Nothing

                            If TypeOf EWSAttachment Is Microsoft.Exchange.WebServices.Data.FileAttachment Then

                                oFileAttachment = CType(EWSAttachment, FileAttachment)

                                'STEP 1: Load FileAttachment's Content
                                oFileAttachment.Load()
                                mstream = New System.IO.MemoryStream(oFileAttachment.Content)

                                WriteToDebugLog(Now() & " >> Processing FileAttachment: " & oFileAttachment.Name)

                            ElseIf TypeOf EWSAttachment Is Microsoft.Exchange.WebServices.Data.ItemAttachment Then

                                'Item Attachment

                                Try

                                    oItemAttachment = CType(EWSAttachment, ItemAttachment)

                                    'STEP 1:
                                    'Load Attachment Object (calls internally load mime content for email attachment)
                                    EWSEmailMessage.Load(New PropertySet(ItemSchema.MimeContent))

                                    'STEP 2A: Get the FileName, Extension 
                                    strFilename = Correct_Filename(oItemAttachment.Name)

                                    WriteToDebugLog(Now() & " >> Processing ItemAttachment: " & strFilename)

                                    'Get the file info
                                    strExtension = CheckMimeType(oItemAttachment.ContentType)
                                    intContentLen = oItemAttachment.Size

                                    WriteToDebugLog("           Extension: " & strExtension)
                                    WriteToDebugLog("           ContentType: " & oItemAttachment.ContentType)
                                    WriteToDebugLog("           ContentId: " & oItemAttachment.ContentId)
                                    WriteToDebugLog("           Content Size: " & intContentLen)


                                    If TypeOf oItemAttachment.Item Is Microsoft.Exchange.WebServices.Data.EmailMessage Then


                                        WriteToDebugLog(Now() & " >> Email message detected...")

                                        strFilename = strFilename & "." & strExtension

                                    ElseIf TypeOf oItemAttachment.Item Is Microsoft.Exchange.WebServices.Data.Contact Then

                                        WriteToDebugLog(Now() & " >> Email Contact detected...")

                                        strFilename = strFilename & "." & strExtension

                                    ElseIf TypeOf oItemAttachment.Item Is Microsoft.Exchange.WebServices.Data.Appointment Then

                                        WriteToDebugLog(Now() & " >> Email Appointment detected...")

                                        strFilename = strFilename & "." & strExtension

                                    Else
                                        If Not strFilename.LastIndexOf(".") > -1 Then
                                            Try
                                                WriteToDebugLog(Now() & " >> Filename Has No Extension - ContentType: " & oItemAttachment.ContentType)

                                                If strExtension <> "" Then
                                                    strFilename = strFilename & "." & strExtension
                                                Else
                                                    strFilename = strFilename & ".txt"
                                                    WriteToDebugLog(Now() & " >> Processing Unknown / Unsupported ItemAttachment")
                                                    WriteToDebugLog(Now() & " >> ContentType: " & oItemAttachment.ContentType)
                                                    WriteToDebugLog(Now() & " >> Temp FileName: " & strFilename)
                                                End If
                                            Catch ex As Exception
                                                strFilename = strFilename & ".eml"
                                                WriteToDebugLog(Now() & " >> Cannot Determine ItemAttachment Content Type. Error Message: " & ex.Message)
                                                WriteToDebugLog(Now() & " >> Default to EML")
                                            End Try
                                        Else
                                            WriteToDebugLog(Now() & " >> ContentType: " & oItemAttachment.ContentType)
                                        End If

                                    End If

                                    Try
                                        Dim content As MimeContent = EWSEmailMessage.MimeContent
                                        mstream = New System.IO.MemoryStream
                                        mstream.Write(content.Content, 0, content.Content.Length)
                                    Catch ex As Exception
                                        WriteToDebugLog(Now() & " >> Error saving content to file: " & ex.Source & " - " & ex.Message)
                                    End Try

                                Catch ex As Exception

                                    WriteToDebugLog(Now() & " >> Cannot Load Content Type. Error Message: " & ex.Source & " - " & ex.Message)

                                    If (Not strFilename.LastIndexOf(".") > -1) Then
                                        strFilename = strFilename & ".unk"
                                        WriteToDebugLog(Now() & " >> Default to UNK (Unknown Extension)")
                                    End If
                                End Try


                            End If
                            intFileSize = mstream.Length
                            Add_Attachment(strFilename, intFileSize, mstream.ToArray(), strCorrespondenceID, strUpdateGUID, intAttachmentCounter)
                            mstream.Dispose()

                            oItemAttachment = Nothing
                            oFileAttachment = Nothing

                            WriteToDebugLog(Now() & " >> Attachment added to database successfully")

                        Catch ex As Exception

                            WriteToDebugLog(Now() & " >> Process_Attachments Failed: " & ex.Source & " - " & ex.Message)
                            blnError = True

                        End Try

                        intFileCounter = intFileCounter + 1

                    Loop

                End If

        End Select

        WriteToDebugLog(Now() & " >> Finished checking attachments")

        Process_Attachments = intFileCounter

    End Function

    Public Function Add_Attachment(ByVal strFilename As String, ByVal intFileLen As Long, ByVal bytearray As System.Array, ByVal strCorrespondenceID As String, ByVal strUpdateGUID As String, ByVal intSeqNum As Integer) As Integer

        With New DateFormatTools(strConnect, 1)
            .Region = oGlobalSettings.Region

            WriteToDebugLog(Now() & " >> Proceed to add the attachment")
            Dim intNumOfRecords As Integer = 0

            Dim objDatabase As New SqlDatabase(strConnect)
            Dim objDbCommand As System.Data.Common.DbCommand

            Dim strColumnList As String = ""
            Dim strValueList As String = ""

            'Need to find the filetype from the MIME type?
            strColumnList = "(CorrespondenceID, SeqNum, Filename, FileSize, FileObject, UpdateGUID, DateEntered)"
            strValueList = "(@CorrespondenceID, @SeqNum, @Filename, @FileSize, @FileObject, @UpdateGUID, @DateEntered)"
            strSQL = "INSERT INTO tbl_VCRMCorrespondenceAttachments " & strColumnList & " Values " & strValueList

            objDbCommand = objDatabase.GetSqlStringCommand(strSQL)
            objDatabase.AddInParameter(objDbCommand, "CorrespondenceID", SqlDbType.UniqueIdentifier, New Guid(strCorrespondenceID))
            objDatabase.AddInParameter(objDbCommand, "SeqNum", SqlDbType.Int, intSeqNum)
            objDatabase.AddInParameter(objDbCommand, "Filename", SqlDbType.NVarChar, strFilename)
            objDatabase.AddInParameter(objDbCommand, "FileSize", SqlDbType.Int, intFileLen)
            objDatabase.AddInParameter(objDbCommand, "FileObject", SqlDbType.VarBinary, bytearray)
            objDatabase.AddInParameter(objDbCommand, "UpdateGUID", SqlDbType.NVarChar, strUpdateGUID)
            objDatabase.AddInParameter(objDbCommand, "DateEntered", SqlDbType.DateTime, .CorrectFormat(CStr(Date.Now), True))
            intNumOfRecords = objDatabase.ExecuteNonQuery(objDbCommand)
            objDbCommand.Dispose()
            objDbCommand = Nothing
            objDatabase = Nothing
            WriteToDebugLog(Now() & " >> Finished adding the attachment")

            Return intNumOfRecords

        End With
    End Function

    Public Function Correct_Filename(ByVal strFilename As String) As String
        WriteToDebugLog(Now() & " >> Remove special characters from the filename")

        strFilename = Replace(strFilename, "/", "")
        strFilename = Replace(strFilename, "\", "")
        strFilename = Replace(strFilename, ":", "")
        strFilename = Replace(strFilename, "*", "")
        strFilename = Replace(strFilename, "?", "")
        strFilename = Replace(strFilename, Chr(34), "")
        strFilename = Replace(strFilename, "<", "")
        strFilename = Replace(strFilename, ">", "")
        strFilename = Replace(strFilename, "|", "")
        Correct_Filename = strFilename

    End Function

    Public Function UpdateDTStamp(ByVal intServiceID As Integer) As Integer

        Dim strSQL As String = "", intReturnValue As Integer = 0
        WriteToDebugLog(Now() & " >> About To update Date / Time Stamp For Service ID: " & intServiceID.ToString)

        intReturnValue = 0

        Try
            Select Case intServiceID
                Case 1
                    strSQL = "UPDATE tbl_VCRMServiceState " _
                                & "SET versaCRMMailIn = '" _
                                & DBTools.DBDateWriteFormat(Now()) & "' WHERE RecID = 1"
                Case 2
                    strSQL = "UPDATE tbl_VCRMServiceState " _
                                & "SET versaCRMMailOut = '" _
                                & DBTools.DBDateWriteFormat(Now()) & "' WHERE RecID = 1"
            End Select
            If strSQL <> "" Then
                Dim objDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
                intReturnValue = objDatabase.ExecuteNonQuery(CommandType.Text, strSQL)
                objDatabase = Nothing
                WriteToDebugLog(Now() & " >> Date/Time Stamp Updated")
            End If
        Catch ex As Exception
            WriteToDebugLog(Now() & " >> Failed to update Service Date/Time Stamp")
        End Try


        Return intReturnValue

    End Function

    Public Function Process_EmbeddedObjects(ByVal strCorrespondenceID As String, ByVal strUpdateGuid As String, ByVal msg As Quiksoft.EasyMail.Parse.EmailMessage, ByRef intNumAtt As Integer) As String


        Dim strBody As String = ""
        Dim intLoop As Integer = 0
        Try
            If msg.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.HTML) IsNot Nothing Then


                Dim strAppBasePath As String = String.Empty

                'Logic to process embedded images
                Dim v As New Quiksoft.EasyMail.Parse.HTMLStreamView(msg, strAppBasePath & "getcrmstream.aspx?index=")
                Dim s() As System.IO.Stream = v.Streams 'Each item in the array is an embedded image

                'If there are embedded images, then process them
                If s.Length > 1 Then
                    intNumAtt = s.Length
                    Dim i As Integer

                    Dim strBefore As String, strAfter As String

                    'Save each image into an array
                    For i = 1 To s.Length - 1
                        Dim ms As System.IO.MemoryStream = s(i)
                        'Save the Embedded Attachments
                        ExtractEmbeddedObjects(strCorrespondenceID, strUpdateGuid, i, ms)

                    Next i

                    'Logic to replace the embedded image src tag to a proper image url
                    strBody = v.Body 'The body text is automatically updated
                    For i = 1 To s.Length - 1

                        strBefore = strAppBasePath + "getcrmstream.aspx?index=" & i.ToString

                        strAfter = strAppBasePath + "getcrmstream.aspx?correspondenceid=" + strCorrespondenceID + "&seqnum=" & i.ToString + "&updateguid=" + strUpdateGuid

                        strBody = Replace(strBody, strBefore, strAfter)

                    Next i
                End If
                s = Nothing
            End If
        Catch ex As Exception

            strBody = ""
            WriteToDebugLog(Now() & " >> Error Processing Embedded Objects For Contact "": " & ex.Source & " - " & ex.Message)
        End Try

        Return strBody

    End Function

    Public Function Process_EWSEmbeddedObjects(ByVal strCorrespondenceID As String, ByVal strUpdateGuid As String, ByRef EWSEmailMessage As Microsoft.Exchange.WebServices.Data.EmailMessage, ByRef intNumAtt As Integer) As String

        Dim intAttachmentCounter As Integer = 0
        Dim strBody As String = String.Empty
        Dim strFilename As String = String.Empty
        Dim strAppBasePath As String = String.Empty

        Dim intImgNo As Integer = 0
        Dim strMimeType As String = String.Empty
        Dim strExtension As String = String.Empty

        Dim strAttMimeContentID As String = String.Empty
        Dim strExtensionName As String = String.Empty
        Dim strValidAttMimeContentID As String = String.Empty
        Dim strValidExtensionName As String = String.Empty
        Dim blnExtendedObjectHasBody As Boolean = False

        Dim strEmbeddedBefore As String = String.Empty, strEmbeddedAfter As String = String.Empty, strEmbeddedAttachmentName As String = String.Empty

        Try
            'Get the HTML Body, and embedded attachments
            If EWSEmailMessage.Body.BodyType = BodyType.HTML Then

                strBody = EWSEmailMessage.Body.Text

                For intAttachmentCounter = 0 To EWSEmailMessage.Attachments.Count - 1

                    'Get image/gif, image/png
                    strExtensionName = ""
                    blnExtendedObjectHasBody = False
                    If TypeOf EWSEmailMessage.Attachments(intAttachmentCounter) Is Microsoft.Exchange.WebServices.Data.FileAttachment Then
                        Dim oFileAttachment As Microsoft.Exchange.WebServices.Data.FileAttachment = CType(EWSEmailMessage.Attachments(intAttachmentCounter), Microsoft.Exchange.WebServices.Data.FileAttachment)

                        If Me.EWSExchangeVersion = 1 Then
                            blnExtendedObjectHasBody = True
                        Else 'Version 2010 and beyond
                            If oFileAttachment.IsInline = True Then
                                blnExtendedObjectHasBody = True
                            End If
                        End If


                        If blnExtendedObjectHasBody = True Then
                            Select Case oFileAttachment.ContentType.ToString
                                Case "image/png"
                                    strExtensionName = "png"
                                Case "image/gif"
                                    strExtensionName = "gif"
                                Case "image/jpg"
                                    strExtensionName = "jpg"
                                Case "image/jpeg"
                                    strExtensionName = "jpg"
                                Case "image/swf"
                                    strExtensionName = "swf"
                                Case Else
                                    strExtensionName = ""
                            End Select
                            intImgNo = intImgNo + 1

                            strEmbeddedAttachmentName = String.Empty
                            Dim intAttachmentLen As Integer = 0
                            Dim mstreamAtt As System.IO.MemoryStream = New System.IO.MemoryStream()

                            'Load the image in the System.IO.MemoryStream
                            oFileAttachment.Load(mstreamAtt)
                            'Add this Embedded Attachment to the Database

                            strEmbeddedAttachmentName = strCorrespondenceID & "_" & intImgNo.ToString

                            If strExtensionName <> "" Then
                                WriteToDebugLog(Now() & " >> Embedded Attachment Content Type:" & oFileAttachment.ContentType.ToString)
                                WriteToDebugLog(Now() & " >> Embedded Attachment Content ID:" & oFileAttachment.ContentId.ToString)
                                strEmbeddedAttachmentName = strEmbeddedAttachmentName & "." & strExtensionName
                                intAttachmentLen = mstreamAtt.Length
                                Call Add_EmbeddedAttachment(strEmbeddedAttachmentName, intAttachmentLen, mstreamAtt.ToArray, strCorrespondenceID, strUpdateGuid, intImgNo)

                                strEmbeddedBefore = "cid:" & oFileAttachment.ContentId.ToString
                                strEmbeddedAfter = strAppBasePath & "getcrmstream.aspx?correspondenceid=" + strCorrespondenceID + "&seqnum=" & intImgNo.ToString + "&updateguid=" + strUpdateGuid

                                strBody = Replace(strBody, strEmbeddedBefore, strEmbeddedAfter, , , CompareMethod.Text)

                            End If
                            mstreamAtt = Nothing

                            oFileAttachment = Nothing
                        End If
                    End If
                Next
                intNumAtt = intImgNo


            End If


        Catch ex As Exception

            strBody = ""
            WriteToDebugLog(Now() & " >> Error Processing Embedded Objects For Contact "": " & ex.Source & " - " & ex.Message)

        End Try

        'WORK AROUND CODE: Rich Text Image Support
        Try
            'Rich Text Image Support
            If strBody <> "" Then
                If strBody.IndexOf("rtfimage:") <> -1 Then
                    Dim intRTFImageIndex As Integer = strBody.IndexOf("rtfimage:")
                    Dim intBegin As Integer = 0
                    Dim intEnd As Integer = 0
                    intBegin = InStrRev(strBody, "<", intRTFImageIndex, CompareMethod.Text)
                    intEnd = InStr(Mid(strBody, intRTFImageIndex, 250), ">", CompareMethod.Text) + intRTFImageIndex
                    Dim strRTFImage As String = Mid(strBody, intBegin, intEnd - intBegin)
                    strBody = Replace(strBody, strRTFImage, "<hr />", , , CompareMethod.Text)
                End If
            End If
        Catch ex As Exception
            WriteToDebugLog(Now() & " >> Error Processing Embedded Objects (Rich Text Support) For Contact "": " & ex.Source & " - " & ex.Message)
        End Try

        Return strBody
    End Function

    Public Function ExtractEmbeddedObjects(ByVal strCorrespondenceID As String, ByVal strUpdateGUID As String, ByVal intEmbeddedSeqNum As Integer, ByVal ms As System.IO.MemoryStream) As Boolean
        Dim strEmbeddedImageName As String = ""
        Dim strEmbeddedExtension As String = ""
        Dim lngEmbeddedImageFileSize As Integer = 0

        If ms IsNot Nothing Then

            If ms.GetBuffer()(0) = 70 And ms.GetBuffer()(1) = 87 And ms.GetBuffer()(2) = 83 Then
                strEmbeddedExtension = "swf"            'Flash
            ElseIf ms.GetBuffer()(6) = 74 And ms.GetBuffer()(7) = 70 And ms.GetBuffer()(8) = 73 Then
                strEmbeddedExtension = "jpg"          'jpeg
            ElseIf ms.GetBuffer()(0) = 71 And ms.GetBuffer()(1) = 73 And ms.GetBuffer()(2) = 70 Then
                strEmbeddedExtension = "gif"
            ElseIf ms.GetBuffer()(0) = 66 And ms.GetBuffer()(1) = 77 Then
                strEmbeddedExtension = "bmp"
            Else
                strEmbeddedExtension = ""
            End If

            strEmbeddedImageName = "embedded_image_" & intEmbeddedSeqNum.ToString
            If strEmbeddedExtension <> "" Then
                strEmbeddedImageName = strEmbeddedImageName & "." & strEmbeddedExtension
            End If
            lngEmbeddedImageFileSize = ms.Length

            Call Add_EmbeddedAttachment(strEmbeddedImageName, lngEmbeddedImageFileSize, ms.ToArray, strCorrespondenceID, strUpdateGUID, intEmbeddedSeqNum)
        End If
        Return True
    End Function

    Public Function Add_EmbeddedAttachment(ByVal strFilename As String, ByVal intFileLen As Integer, ByVal bytearray As System.Array, ByVal strCorrespondenceID As String, ByVal strUpdateGUID As String, ByVal intSeqNum As Integer) As Integer

        With New DateFormatTools(strConnect, 1)
            .Region = oGlobalSettings.Region

            WriteToDebugLog(Now() & " >> Proceed to add the embedded attachment")
            Dim intNumOfRecords As Integer = 0

            Dim objDatabase As New SqlDatabase(strConnect)
            Dim objDbCommand As System.Data.Common.DbCommand

            Dim strColumnList As String = ""
            Dim strValueList As String = ""

            'Need to find the filetype from the MIME type?
            strColumnList = "(CorrespondenceID, SeqNum, Filename, FileSize, FileObject, UpdateGUID, DateEntered)"
            strValueList = "(@CorrespondenceID, @SeqNum, @Filename, @FileSize, @FileObject, @UpdateGUID, @DateEntered)"
            strSQL = "INSERT INTO tbl_VCRMCorrespondenceAttachments " & strColumnList & " Values " & strValueList

            objDbCommand = objDatabase.GetSqlStringCommand(strSQL)

            objDatabase.AddInParameter(objDbCommand, "CorrespondenceID", SqlDbType.UniqueIdentifier, New Guid(strCorrespondenceID))
            objDatabase.AddInParameter(objDbCommand, "SeqNum", SqlDbType.Int, intSeqNum)
            objDatabase.AddInParameter(objDbCommand, "Filename", SqlDbType.NVarChar, strFilename)
            objDatabase.AddInParameter(objDbCommand, "FileSize", SqlDbType.Int, intFileLen)
            objDatabase.AddInParameter(objDbCommand, "FileObject", SqlDbType.VarBinary, bytearray)
            objDatabase.AddInParameter(objDbCommand, "UpdateGUID", SqlDbType.NVarChar, strUpdateGUID)
            objDatabase.AddInParameter(objDbCommand, "DateEntered", SqlDbType.DateTime, .CorrectFormat(CStr(Date.Now), True))
            intNumOfRecords = objDatabase.ExecuteNonQuery(objDbCommand)
            objDbCommand.Dispose()
            objDbCommand = Nothing
            objDatabase = Nothing
            WriteToDebugLog(Now() & " >> Finished adding the embedded attachment")

            Return intNumOfRecords

        End With
    End Function

#End Region

#Region "Other Misc Functions"

    Public Function ChangeCulture(ByVal strCulture As String) As Boolean
        If strCulture <> "" Then
            strCultureError = ""
            Try
                Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(strCulture, False)
                Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(strCulture, False)

            Catch ex As Exception
                strCultureError = ex.Source & " - " & ex.Message & " - " & ex.StackTrace
            End Try

        End If

        Return True
    End Function

    Public Function GetXMLConnectionString(ByVal strCSXMLFile As String) As String
        Dim strCSString As String = String.Empty

        'Check if strCSXMLFile contains file path , If it is not , find out the file path based on the class library location

        If InStr(strCSXMLFile, "\", vbTextCompare) = 0 Then
            Dim strModulePath As String = AppDomain.CurrentDomain.BaseDirectory
            If Len(strModulePath) Then
                If Mid(strModulePath, Len(strModulePath), 1) <> "\" Then
                    strModulePath = strModulePath & "\"
                End If
            End If
            strCSXMLFile = strModulePath & strCSXMLFile
        End If

        Dim objXMLConnectionFile As New XmlDocument
        Try

            objXMLConnectionFile.Load(strCSXMLFile)

            Dim objConnectionStringsNode As XmlNode = objXMLConnectionFile.GetElementsByTagName("connectionStrings").Item(0)
            Dim objConfigList As XmlNodeList = objConnectionStringsNode.ChildNodes
            Dim objCS As XmlNode
            Dim objAttributes As XmlAttributeCollection
            Dim objAttribute As XmlAttribute
            Dim strCSName As String = String.Empty
            Dim strCS As String = String.Empty
            For Each objCS In objConfigList
                strCSName = String.Empty
                strCS = String.Empty
                objAttributes = objCS.Attributes
                For Each objAttribute In objAttributes
                    If String.Compare(objAttribute.Name, "name") = 0 Then
                        strCSName = objAttribute.Value
                    End If
                    If String.Compare(objAttribute.Name, "connectionString") = 0 Then
                        strCS = objAttribute.Value
                    End If
                Next
                If strCSName.ToLower = "sqlserverconnectionstring" Then
                    strCSString = strCS
                End If
            Next
        Catch ex As Exception

        End Try
        objXMLConnectionFile = Nothing

        Return strCSString
    End Function

    Public Function Get_FileType() As DataSet
        WriteToDebugLog(Now() & " >> Populating the File Type dataset")
        Dim objDataSet As New DataSet
        Try


            strSQL = "SELECT FileExtension, MimeType From tbl_FileTypes"

            Dim objDatabase As New SqlDatabase(strConnect)
            objDataSet = objDatabase.ExecuteDataSet(CommandType.Text, strSQL)
            objDataSet.Tables(0).TableName = "FileType"
            objDatabase = Nothing

        Catch ex As Exception
            WriteToDebugLog(Now() & " >> Failed to load File Type DataSet")
        End Try
        Return objDataSet
    End Function

    Public Function CheckMimeType(ByVal MimeType As String) As String
        WriteToDebugLog(Now() & " >> Checking MimeType: " & MimeType)
        Dim strFileExtension As String = String.Empty
        Dim intCount As Integer = 0
        If objFileTypeDataSet.Tables("FileType").Rows.Count > 0 Then
            Dim i As Integer = 0

            For i = 0 To objFileTypeDataSet.Tables("FileType").Rows.Count - 1
                If Not IsDBNull(objFileTypeDataSet.Tables("FileType").Rows(i).Item("FileExtension")) AndAlso String.Compare(objFileTypeDataSet.Tables("FileType").Rows(i).Item("MimeType").ToString, MimeType, True) = 0 Then
                    intCount = intCount + 1
                    strFileExtension = CStr(objFileTypeDataSet.Tables("FileType").Rows(i).Item("FileExtension")).ToLower
                End If
            Next i
        End If

        If intCount > 1 Then
            strFileExtension = ""
        End If

        CheckMimeType = strFileExtension
    End Function

    Public Function CheckForScriptInjection(ByVal strMessageBody As String) As String
        'Do Script Tags first
        Dim strValue As String = strMessageBody

        Dim intIndex As Integer = -1
        Dim intEndIndex As Integer = -1
        Dim strSubString As String = String.Empty

        'Find all the <script> tags
        Dim regEx As Regex = New Regex("(<script)", RegexOptions.IgnoreCase)
        For Each mat As Match In regEx.Matches(strValue)
            intIndex = mat.Index + 1
            intEndIndex = InStr(intIndex, strValue, "</script>", CompareMethod.Text)
            If intEndIndex > 0 Then
                intEndIndex = intEndIndex + 9
                strSubString = Mid(strValue, intIndex, intEndIndex - intIndex)
                strMessageBody = Replace(strMessageBody, strSubString, "", 1, 1, CompareMethod.Text)
            End If
        Next

        'Base Tags
        regEx = New Regex("(<base)", RegexOptions.IgnoreCase)
        For Each mat As Match In regEx.Matches(strValue)
            intIndex = mat.Index + 1
            intEndIndex = InStr(intIndex, strValue, "</base>", CompareMethod.Text) + 7
            If intEndIndex = 7 Then
                'Base Tag is a self closing base tag, find next ">"
                intEndIndex = InStr(intIndex, strValue, "/>", CompareMethod.Text) + 2
            End If


            If intEndIndex = 2 Then
                intEndIndex = InStr(intIndex, strValue, ">", CompareMethod.Text)
            End If


            If intEndIndex > 0 Then
                strSubString = Mid(strValue, intIndex, intEndIndex - intIndex)
                strMessageBody = Replace(strMessageBody, strSubString, "", 1, 1, CompareMethod.Text)
            End If
        Next

        Return strMessageBody
    End Function

    Public Sub WriteToDebugLog(ByVal strMessage As String)
        Try
            If strDebugLogFileName <> "" Then
                Logging.WriteToLogFile(strDebugLogFileName, strMessage)
            Else

            End If
        Catch ex As Exception
            Logging.WriteToEventLog("Unable to write to log file... " & vbCrLf & "Source: " & ex.Source & vbCrLf & "Error: " & ex.Message, "VB.NET Application", Diagnostics.EventLogEntryType.Error, "Application")
            blnCriticalError = True
            Shutdown()
        End Try
    End Sub

#End Region

End Class
