Imports AlreRen.belroLor.Library
Imports System.IO
Imports System.Configuration
Imports System.Reflection
Imports System.Xml
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Worker of the versaCRMMailOut service, the sending sibling of versaCRMMailIn: on each tick it
''' sends the CRM correspondence queued for sending (tbl_VCRMCorrespondence rows with SendMail = 1,
''' with their tbl_VCRMCorrespondenceAttachments) through the CRM SMTP settings, clears the flag,
''' and writes its heartbeat in tbl_VCRMServiceState.
''' </summary>
Public Class versaCRMMailOut

#Region "Declarations"

    Private Shared oGlobalSettings As GlobalSettings = New GlobalSettings
    Private strConnect As String = String.Empty
    Private strConnectionStringXML As String = String.Empty
    Private strCustomServiceName As String = String.Empty
    Private strTempFolder As String = String.Empty
    Private strDebugLogFileName As String = String.Empty
    Private intMaxFileSize As Integer = 0
    Private intLogRetentionDays As Integer = 0
    Private intRefreshRate As Integer = 0

    ' CRM SMTP Settings
    Private strSMTPAddress As String = String.Empty
    Private strSMTPServers(0) As String
    Private intSMTPPort As Integer = 25
    Private intSMTPTimeout As Integer = 0
    Private intSMTPRetries As Integer = 0
    Private intSMTPAuthenticationMode As Integer = 0
    Private strSMTPAccount As String = String.Empty
    Private strSMTPPassword As String = String.Empty
    Private intSMTPSSLTLS As Integer = 0
    Private blnSMTPStartTLS As Boolean = False

    'Test Mode
    Private blnTestMode As Boolean = False
    Private strTestEmail As String = String.Empty

    Private blnProcessing As Boolean = False
    Private blnCriticalError As Boolean = False
    Private strCriticalError As String = String.Empty
    Private blnShutDown As Boolean = False

    Private oMailOutUtils As New MailOutUtils
    Private oUtils As New utils1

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

    Public ReadOnly Property ServiceRefreshRate() As Integer
        Get
            Return intRefreshRate
        End Get
    End Property

    Public ReadOnly Property Product() As String
        Get
            Dim attrs As Object() = Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyProductAttribute), False)
            Return CType(attrs(0), AssemblyProductAttribute).Product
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
        strDebugLogFileName = "versaCRMMailOutLog.txt"
        Try
            strCustomServiceName = ConfigurationManager.AppSettings("CustomServiceName")
            If String.IsNullOrEmpty(strCustomServiceName) Then strCustomServiceName = "versaCRMMailOut"
        Catch ex As Exception
            strCustomServiceName = "versaCRMMailOut"
        End Try

        Try
            strConnectionStringXML = ConfigurationManager.AppSettings("ConnectionStringXML")
        Catch ex As Exception
        End Try
        If strConnectionStringXML <> "" Then
            strConnect = GetXMLConnectionString(strConnectionStringXML)
        End If
        If strConnect = "" Then
            strConnect = ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString
        End If

        Try
            oGlobalSettings.ConnectionString = strConnect
            oGlobalSettings.LoadGlobalSettings()
        Catch ex As Exception
            strCriticalError = "Could not load the global settings: " & ex.Message
            strConnect = ""
            Shutdown()
        End Try

        If oGlobalSettings.AzureStorageConnectionString = "" Then
            strTempFolder = oGlobalSettings.TempFolder
            If strTempFolder <> "" AndAlso Not strTempFolder.EndsWith("\") Then strTempFolder = strTempFolder & "\"
            If strTempFolder <> "" AndAlso Not Directory.Exists(strTempFolder) Then
                Directory.CreateDirectory(strTempFolder)
                Logging.WriteToEventLog("Create log folder """ & strTempFolder & """", strCustomServiceName, EventLogEntryType.Information, "Application")
            End If
            strDebugLogFileName = strTempFolder & strDebugLogFileName
        Else
            strDebugLogFileName = ""
        End If

        intLogRetentionDays = oGlobalSettings.LogFilesRetentionDays
        intMaxFileSize = oGlobalSettings.MaxLogFileSize
        If intMaxFileSize <= 0 Then intMaxFileSize = 4096

        Dim strAppDBDateFormat As String = ""
        Try
            strAppDBDateFormat = ConfigurationManager.AppSettings("DBDateFormat").Trim()
        Catch ex As Exception
        End Try
        If strAppDBDateFormat = "" Then strAppDBDateFormat = "yyyy/MM/dd HH:mm:ss"
        DBTools.DBDateFormat = strAppDBDateFormat

        strSMTPAddress = oGlobalSettings.CRMSMTPAddress
        strSMTPServers(0) = oGlobalSettings.CRMSMTPServer
        If oGlobalSettings.CRMSMTPPort > 0 Then intSMTPPort = oGlobalSettings.CRMSMTPPort
        If oGlobalSettings.CRMSMTPTimeout > 0 Then intSMTPTimeout = oGlobalSettings.CRMSMTPTimeout
        If oGlobalSettings.CRMSMTPRetries > 0 Then intSMTPRetries = oGlobalSettings.CRMSMTPRetries
        intSMTPAuthenticationMode = oGlobalSettings.CRMSMTPAuthentication
        strSMTPAccount = oGlobalSettings.CRMSMTPAccount
        strSMTPPassword = oGlobalSettings.CRMSMTPPassword
        If oGlobalSettings.UNPWDEncryption = 1 Or oGlobalSettings.UNPWDEncryption = 2 Then
            strSMTPPassword = oUtils.DecryptString(strSMTPPassword, "")
        End If
        intSMTPSSLTLS = oGlobalSettings.CRMSMTPSSLTLS
        blnSMTPStartTLS = oGlobalSettings.CRMSMTPStartTLS

        Try
            strTestEmail = ConfigurationManager.AppSettings("TestEmail").Trim()
        Catch ex As Exception
            strTestEmail = ""
        End Try
        blnTestMode = (strTestEmail <> "")

        oMailOutUtils.LogFilename = strDebugLogFileName

        If strDebugLogFileName <> "" Then Logging.CreateLogFile(strDebugLogFileName, intLogRetentionDays)
        WriteToDebugLog(Now() & " >> ---- " & Product & " Version " & Version & " Starting ----")
    End Sub

#End Region

#Region "Start and Stop Procedures"

    Public Sub OnStart()
        If IsNumeric(oGlobalSettings.ServiceRefresh) Then
            intRefreshRate = oGlobalSettings.ServiceRefresh
        Else
            intRefreshRate = 60
        End If
        If intRefreshRate < 5 Then intRefreshRate = 5
        intRefreshRate = intRefreshRate * 1000

        blnProcessing = False

        WriteToDebugLog(">> Setting EasyMail License Keys")
        Quiksoft.EasyMail.SMTP.License.Key = "<EASYMAIL_SMTP_LICENSE_KEY>"
        Quiksoft.EasyMail.SSL.License.Key = "<EASYMAIL_SSL_LICENSE_KEY>"

        If strTestEmail <> "" Then
            WriteToDebugLog(">> Test Mode. All outgoing emails will be directed to """ & strTestEmail & """")
        End If
        WriteToDebugLog(">> " & Product & " (" & strCustomServiceName & ") service has started")
    End Sub

    Public Sub OnStop()
        WriteToDebugLog(">> ---- " & Product & " (" & strCustomServiceName & ") Stopping ----")
        blnProcessing = False
        blnShutDown = True
    End Sub

#End Region

#Region "Process Routine"

    Public Sub Process()
        Try
            If blnProcessing = False Then
                blnProcessing = True
                If blnCriticalError = True Then
                    WriteToDebugLog(Now() & " >> The service will shutdown as a result of the following error / condition: ")
                    WriteToDebugLog(Now() & " >> " & strCriticalError)
                    Shutdown()
                Else
                    If strDebugLogFileName <> "" Then Logging.Check_LogFile(strDebugLogFileName, intMaxFileSize, intLogRetentionDays)
                    WriteToDebugLog(Now() & " >> About to start processing")
                    Process_Correspondence()
                    UpdateDTStamp()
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

    ''' <summary>
    ''' Sends every correspondence row flagged SendMail = 1. A sent row has its flag cleared; a
    ''' failed send stays flagged for the next tick.
    ''' </summary>
    Public Sub Process_Correspondence()
        Dim objDatabase As New SqlDatabase(strConnect)
        Dim objDataSet As DataSet = objDatabase.ExecuteDataSet(CommandType.Text, "SELECT CorrespondenceID, MailFrom, MailTo, MailCc, Subject, Message FROM tbl_VCRMCorrespondence WHERE SendMail = 1")
        Dim objMsg As New Quiksoft.EasyMail.SMTP.EmailMessage

        WriteToDebugLog(Now() & " >> " & objDataSet.Tables(0).Rows.Count & " correspondence mail(s) to send")
        For Each objRow As DataRow In objDataSet.Tables(0).Rows
            Dim guidCorrespondenceID As Guid = CType(objRow("CorrespondenceID"), Guid)
            Dim strFrom As String = If(IsDBNull(objRow("MailFrom")), "", CStr(objRow("MailFrom")))
            Dim strTo As String = If(IsDBNull(objRow("MailTo")), "", CStr(objRow("MailTo")))
            Dim strCc As String = If(IsDBNull(objRow("MailCc")), "", CStr(objRow("MailCc")))
            Dim blnSent As Boolean = False

            If strFrom = "" Then strFrom = strSMTPAddress
            objMsg.Reset()
            objMsg.Recipients.Clear()
            objMsg.BodyParts.Clear()
            objMsg.Attachments.Clear()
            objMsg.From.Email = oMailOutUtils.DecodeEmailAddress(strFrom, False)
            objMsg.From.Name = oMailOutUtils.DecodeEmailAddress(strFrom, True)
            oMailOutUtils.AddRecipients(objMsg, Nothing, strTo, strCc, "", blnTestMode, strTestEmail)
            objMsg.Subject = If(IsDBNull(objRow("Subject")), "", CStr(objRow("Subject")))
            objMsg.BodyParts.Add(If(IsDBNull(objRow("Message")), "", CStr(objRow("Message"))), Quiksoft.EasyMail.SMTP.BodyPartFormat.HTML)

            Dim objCommand As System.Data.Common.DbCommand = objDatabase.GetSqlStringCommand("SELECT Filename, FileObject FROM tbl_VCRMCorrespondenceAttachments WHERE CorrespondenceID = @CorrespondenceID ORDER BY SeqNum")
            objDatabase.AddInParameter(objCommand, "CorrespondenceID", SqlDbType.UniqueIdentifier, guidCorrespondenceID)
            For Each objAttRow As DataRow In objDatabase.ExecuteDataSet(objCommand).Tables(0).Rows
                objMsg.Attachments.Add(New MemoryStream(CType(objAttRow("FileObject"), Byte())), CStr(objAttRow("Filename")))
            Next

            blnSent = oMailOutUtils.SendEmailObject(objMsg, strSMTPServers, intSMTPTimeout, intSMTPPort, intSMTPAuthenticationMode, strSMTPAccount, strSMTPPassword, intSMTPSSLTLS, blnSMTPStartTLS, False, "", "", "", intSMTPRetries, True)
            If blnSent = False Then
                WriteToDebugLog(Now() & " >> Correspondence " & guidCorrespondenceID.ToString & " not sent: " & oMailOutUtils.SendMailErrorMessage)
            End If

            If blnSent Then
                Dim objUpdate As System.Data.Common.DbCommand = objDatabase.GetSqlStringCommand("UPDATE tbl_VCRMCorrespondence SET SendMail = 0 WHERE CorrespondenceID = @CorrespondenceID")
                objDatabase.AddInParameter(objUpdate, "CorrespondenceID", SqlDbType.UniqueIdentifier, guidCorrespondenceID)
                objDatabase.ExecuteNonQuery(objUpdate)
            End If
        Next
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Writes the heartbeat that the service monitor reads.
    ''' </summary>
    Public Sub UpdateDTStamp()
        Try
            Dim objDatabase As New SqlDatabase(strConnect)
            Dim objCommand As System.Data.Common.DbCommand = objDatabase.GetSqlStringCommand("UPDATE tbl_VCRMServiceState SET versaCRMMailOut = @Stamp WHERE RecID = 1")
            objDatabase.AddInParameter(objCommand, "Stamp", SqlDbType.DateTime, Now())
            objDatabase.ExecuteNonQuery(objCommand)
            WriteToDebugLog(Now() & " >> Date/Time Stamp Updated")
        Catch ex As Exception
            WriteToDebugLog(Now() & " >> Failed to update Service Date/Time Stamp")
        End Try
    End Sub

    ''' <summary>
    ''' Reads connectionStrings/add[@name='SqlServerConnectionString'] from the given XML file; a
    ''' path without "\" is taken relative to the service's folder.
    ''' </summary>
    Public Function GetXMLConnectionString(ByVal strFile As String) As String
        Try
            If InStr(strFile, "\") = 0 Then strFile = AppDomain.CurrentDomain.BaseDirectory & strFile
            Dim objXML As New XmlDocument
            objXML.Load(strFile)
            Dim objNode As XmlNode = objXML.SelectSingleNode("//connectionStrings/add[@name='SqlServerConnectionString']")
            If objNode IsNot Nothing Then Return objNode.Attributes("connectionString").Value
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Public Sub WriteToDebugLog(ByVal strMessage As String)
        If strDebugLogFileName <> "" Then Logging.WriteToLogFile(strDebugLogFileName, strMessage)
    End Sub

#End Region

End Class
