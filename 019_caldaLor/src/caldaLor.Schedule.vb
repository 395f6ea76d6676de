Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Xml
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports AlreRen.belroLor.Library

''' <summary>
''' Next-date calculation for schedules, call logging from a template, status titles, task
''' notifications, the heartbeat and the log and culture helpers of the scheduler.
''' </summary>
Partial Public Class caldaLor

    Private oUtils As New utils1

    ''' <summary>
    ''' Next run of a daily schedule: every intEvery days (at least 1), or with blnWeekdays the next
    ''' Monday to Friday.
    ''' </summary>
    Public Function Calculate_Daily_NextDate(ByVal datDate As Date, ByVal intEvery As Integer, ByVal blnWeekdays As Boolean) As Date
        If blnWeekdays = True Then
            Dim datNext As Date = datDate.AddDays(1)
            Do While datNext.DayOfWeek = DayOfWeek.Saturday Or datNext.DayOfWeek = DayOfWeek.Sunday
                datNext = datNext.AddDays(1)
            Loop
            Return datNext
        End If
        If intEvery < 1 Then intEvery = 1
        Return datDate.AddDays(intEvery)
    End Function

    ''' <summary>
    ''' Next run of a weekly schedule: the next ticked day (blnDays(1) Sunday to blnDays(7)
    ''' Saturday) later in the same week, else the first ticked day intEvery weeks on.
    ''' blnCanLog tells whether datDate itself falls on a ticked day.
    ''' </summary>
    Public Sub Calculate_Weekly_NextDate(ByVal datDate As Date, ByRef datNextDate As Date, ByVal intEvery As Integer, ByVal blnDays() As Boolean, ByRef blnCanLog As Boolean)
        Dim intDay As Integer = datDate.DayOfWeek + 1
        If intEvery < 1 Then intEvery = 1
        blnCanLog = blnDays(intDay)
        For i As Integer = intDay + 1 To 7
            If blnDays(i) Then
                datNextDate = datDate.AddDays(i - intDay)
                Exit Sub
            End If
        Next
        ' Sunday of the week intEvery weeks on, then its first ticked day
        datNextDate = datDate.AddDays(7 * intEvery - (intDay - 1))
        For i As Integer = 1 To 7
            If blnDays(i) Then
                datNextDate = datNextDate.AddDays(i - 1)
                Exit Sub
            End If
        Next
        datNextDate = datDate.AddDays(7 * intEvery)
    End Sub

    ''' <summary>
    ''' Next run of a monthly schedule, intEvery months on: day intDayNum of the month, or when
    ''' intDayNum is 0 the intWeekOfMonth-th (5 = last) weekday intDayOfWeek (1 Sunday to 7
    ''' Saturday). blnCanLog tells whether datDate itself is such a day.
    ''' </summary>
    Public Sub Calculate_Monthly_NextDate(ByVal datDate As Date, ByRef datNextDate As Date, ByVal intWeekOfMonth As Integer, ByVal intDayOfWeek As Integer, ByVal intEvery As Integer, ByVal intDayNum As Integer, ByRef blnCanLog As Boolean)
        If intEvery < 1 Then intEvery = 1
        Dim datMonth As Date = New Date(datDate.Year, datDate.Month, 1).AddMonths(intEvery)
        If intDayNum > 0 Then
            blnCanLog = (datDate.Day = Math.Min(intDayNum, Date.DaysInMonth(datDate.Year, datDate.Month)))
            datNextDate = datMonth.AddDays(Math.Min(intDayNum, Date.DaysInMonth(datMonth.Year, datMonth.Month)) - 1).Add(datDate.TimeOfDay)
        ElseIf intWeekOfMonth > 0 And intDayOfWeek > 0 Then
            blnCanLog = (datDate.Date = WeekdayOfMonth(datDate, intWeekOfMonth, intDayOfWeek))
            datNextDate = WeekdayOfMonth(datMonth, intWeekOfMonth, intDayOfWeek).Add(datDate.TimeOfDay)
        Else
            blnCanLog = True
            datNextDate = datDate.AddMonths(intEvery)
        End If
    End Sub

    Private Function WeekdayOfMonth(ByVal datMonth As Date, ByVal intWeekOfMonth As Integer, ByVal intDayOfWeek As Integer) As Date
        Dim datFirst As Date = New Date(datMonth.Year, datMonth.Month, 1)
        Dim datDay As Date = datFirst.AddDays((intDayOfWeek - 1 - datFirst.DayOfWeek + 7) Mod 7)
        datDay = datDay.AddDays(7 * (Math.Min(intWeekOfMonth, 5) - 1))
        If datDay.Month <> datFirst.Month Then datDay = datDay.AddDays(-7)
        Return datDay
    End Function

    ''' <summary>
    ''' Logs a new call from the call template intTemplateID (tbl_CallTemplates) with its own call
    ''' number, the queue's due date and an audit entry. Returns the new CallID, or 0.
    ''' </summary>
    Public Function Log_Call(ByVal intTemplateID As Integer) As Integer
        Dim oTemplate As New CallTemplateDetails
        Dim oNewCall As New CallDetails

        oTemplate.ConnectionString = strConnect
        oTemplate.TemplateID = intTemplateID
        If oTemplate.GetCallTemplateDetails() = False Then
            WriteToDebugLog(Now & ">> Call template " & intTemplateID.ToString & " not found")
            Return 0
        End If

        For Each strField As String In New String() {"HDUserID", "Problem", "Description", "Solution", "CallTypeID", "ReceivedByID", "PriorityID", "RiskID", "UrgencyID", "ServiceAreaID", "SolutionTypeID", "Key1", "Key2", "Key3", "ProductTypeID", "ProductID", "ImpactID", "SymptomCodeID", "CauseCodeID", "QueueID", "SkillGroupID", "UserID", "CallStatusID",
                                                      "CompanyID", "ContactID", "CompanyIDGUID", "ContactIDGUID", "CompanyName", "JobTitle", "FirstName", "LastName", "Email", "Username", "Phone", "Division", "Department", "Location", "Computer",
                                                      "ReqCompanyID", "ReqContactID", "ReqCompanyIDGUID", "ReqContactIDGUID", "ReqCompanyName", "ReqJobTitle", "ReqFirstName", "ReqLastName", "ReqEmail", "ReqUsername", "ReqPhone", "ReqDivision", "ReqDepartment", "ReqLocation", "ReqComputer"}
            CallByName(oNewCall, strField, CallType.Let, CallByName(oTemplate, strField, CallType.Get))
        Next

        oSystemTools.ConnectionString = strConnect
        oNewCall.ConnectionString = strConnect
        oNewCall.CallID = oSystemTools.Get_NewCall(oGlobalSettings.UseMasterCounters)
        oNewCall.SiteID = intSiteID
        oNewCall.DateEntered = Now()
        oNewCall.LastUpdated = Now()
        If oNewCall.CallStatusID = 0 Then oNewCall.CallStatusID = 1
        oNewCall.DueDate = Now()

        Dim db As New SqlDatabase(strConnect)
        Dim cmdDueDate As DbCommand = db.GetSqlStringCommand("SELECT NumMins FROM tbl_QueueDueDates WHERE QueueID = @QueueID AND PriorityID = @PriorityID")
        db.AddInParameter(cmdDueDate, "@QueueID", DbType.Int32, oNewCall.QueueID)
        db.AddInParameter(cmdDueDate, "@PriorityID", DbType.Int32, oNewCall.PriorityID)
        Dim objMins As Object = db.ExecuteScalar(cmdDueDate)
        If objMins IsNot Nothing AndAlso Not IsDBNull(objMins) Then oNewCall.DueDate = Now().AddMinutes(CInt(objMins))

        If oNewCall.SetCallDetails() = False Then
            WriteToDebugLog(Now & ">> Failed to log the call of template " & intTemplateID.ToString)
            Return 0
        End If

        WriteToDebugLog(Now & ">> Call logged (Call Id: " & oNewCall.CallID.ToString & ")")
        oActionDetails.Update_AuditLog(oNewCall.CallID, 0, intSiteID, 1, 1, "Scheduled " & oGlobalSettings.SysLabels("SysLabel1") & " logged from template " & oTemplate.TemplateName, "", "", "", "", oNewCall.Problem, oNewCall.Description, "", 0, 0, 0, 1, "")
        Return oNewCall.CallID
    End Function

    Public Function Get_CallStatus(ByVal intCallStatusID As Integer) As String
        Dim db As New SqlDatabase(strConnect)
        Dim cmdStatus As DbCommand = db.GetSqlStringCommand("SELECT CallStatusTitle FROM tbl_CallStatus WHERE CallStatusID = @CallStatusID")
        db.AddInParameter(cmdStatus, "@CallStatusID", DbType.Int32, intCallStatusID)
        Return "" & db.ExecuteScalar(cmdStatus)
    End Function

    Public Function Get_TaskStatus(ByVal intActionStatusID As Integer) As String
        Dim db As New SqlDatabase(strConnect)
        Dim cmdStatus As DbCommand = db.GetSqlStringCommand("SELECT ActionStatus FROM tbl_ActionStatus WHERE ActionStatusID = @ActionStatusID")
        db.AddInParameter(cmdStatus, "@ActionStatusID", DbType.Int32, intActionStatusID)
        Return "" & db.ExecuteScalar(cmdStatus)
    End Function

    ''' <summary>
    ''' The task's notification has gone out: the "notify when logged" flag is cleared.
    ''' </summary>
    Public Sub ClearTaskNotificationWhenLogged(ByVal intTaskID As Integer)
        Dim db As New SqlDatabase(strConnect)
        Dim cmdClear As DbCommand = db.GetSqlStringCommand("UPDATE tbl_Actions SET NotificationWhenLogged = 0 WHERE TaskID = @TaskID")
        db.AddInParameter(cmdClear, "@TaskID", DbType.Int32, intTaskID)
        db.ExecuteNonQuery(cmdClear)
    End Sub

    ''' <summary>
    ''' Queues the queue's task notification (AN template) to the task's assignee as audit 74 of
    ''' the task, for obnoTia to send. Returns the new action count.
    ''' </summary>
    Public Function CreateTaskNotification(ByVal oTaskDetails1 As TaskDetails, ByVal intHDUserID As Integer, ByVal blnIncludeAttachments As Boolean) As Integer

        Dim oCallDetails1 As New CallDetails
        Dim oQueueDetails1 As New QueueDetails
        Dim oActionDetails1 As New ActionDetails
        Dim oMailUtil1 As New MailUtil
        Dim strTo As String = String.Empty
        Dim strSubject As String = String.Empty
        Dim strMessage As String = String.Empty
        Dim intReturnCode As Integer = 0

        oCallDetails1.ConnectionString = strConnect
        oQueueDetails1.ConnectionString = strConnect
        oActionDetails1.ConnectionString = strConnect
        oMailUtil1.ConnectionString = strConnect

        oCallDetails1.CallID = oTaskDetails1.RecordID
        oCallDetails1.GetCallDetails()
        oQueueDetails1.QueueID = oCallDetails1.QueueID
        oQueueDetails1.GetQueueDetails()

        strTo = oTaskDetails1.AssignedToEmail
        strSubject = oQueueDetails1.ANSubject & " " & oGlobalSettings.CallTagPrefix & oTaskDetails1.RecordID.ToString & oGlobalSettings.CallTagSuffix & " " & oGlobalSettings.TaskTagPrefix & oTaskDetails1.TaskID.ToString & oGlobalSettings.TaskTagSuffix
        strMessage = oQueueDetails1.ANMessage

        strSubject = oMailUtil.ParseActionMailText(oTaskDetails1, strSubject, intRegionID, 0, True)
        strMessage = oMailUtil.ParseActionMailText(oTaskDetails1, strMessage, intRegionID, 0, True)
        If oMailUtil1.GetCallDetails(oTaskDetails1.RecordID) = True Then
            strSubject = oMailUtil1.ParseMailText(strSubject, intRegionID, True)
            strMessage = oMailUtil1.ParseMailText(strMessage, intRegionID, True)
        End If

        intReturnCode = oTaskActionDetails.Update_AuditLog(oTaskDetails1.TaskID, oTaskDetails1.RecordID, 1, intSiteID, 74, intHDUserID, "Action Notification ", "", strTo, "", "", strSubject, strMessage, "", 0, 0, 1, 0, "")

        If blnIncludeAttachments = True Then
            CopyActionAttachments(oTaskDetails1.RecordID, oTaskDetails1.IsActionAttachmentsLog(oTaskDetails1.TaskID, oTaskDetails1.RecordID, 1), intReturnCode, oUtils.GUIDGen())
        End If

        oActionDetails1.MarkForResend(intReturnCode, intSiteID)

        Return intReturnCode

    End Function

    Public Function CopyActionAttachments(ByVal intSourceCallID As Integer, ByVal intSourceActionCount As Integer, ByVal intTargetActionCount As Integer, ByVal strTargetUpdateGUID As String) As Integer
        Dim intFileCount As Integer = 0
        Dim db As SqlDatabase = New SqlDatabase(strConnect)
        Dim cmdList As DbCommand = db.GetSqlStringCommand("SELECT SeqNum FROM tbl_CallAuditAttach WHERE ActionCount = @ActionCount ORDER BY SeqNum DESC")
        db.AddInParameter(cmdList, "@ActionCount", DbType.Int32, intSourceActionCount)
        Dim dsAttachments As DataSet = db.ExecuteDataSet(cmdList)

        For Each drAttachment As DataRow In dsAttachments.Tables(0).Rows
            If Not IsDBNull(drAttachment("SeqNum")) Then
                intFileCount = intFileCount + 1
                Dim oCommand As DbCommand = db.GetStoredProcCommand("sp_CopyAttachment")
                db.AddInParameter(oCommand, "SourceCallID", SqlDbType.Int, intSourceCallID)
                db.AddInParameter(oCommand, "SourceActionCount", SqlDbType.Int, intSourceActionCount)
                db.AddInParameter(oCommand, "SourceSeqNum", SqlDbType.Int, CInt(drAttachment("SeqNum")))
                db.AddInParameter(oCommand, "TargetCallID", SqlDbType.Int, intSourceCallID)
                db.AddInParameter(oCommand, "TargetActionCount", SqlDbType.Int, intTargetActionCount)
                db.AddInParameter(oCommand, "TargetUpdateGUID", SqlDbType.NVarChar, strTargetUpdateGUID)
                db.AddInParameter(oCommand, "TargetSysReplication", SqlDbType.Int, CInt(2 ^ intSiteID))
                db.AddOutParameter(oCommand, "RetVal", SqlDbType.Int, 4)
                db.ExecuteNonQuery(oCommand)
                oCommand.Dispose()
            End If
        Next

        Return intFileCount
    End Function

    ''' <summary>
    ''' Writes the heartbeat of service intServiceID (3 = CaldaLor) into row RecID 1 of
    ''' tbl_ServiceState, which the service monitor reads.
    ''' </summary>
    Public Function UpdateDTStamp(ByVal intServiceID As Integer) As Integer
        Dim strColumn As String = String.Empty
        Dim intQueryResult As Integer = 0

        Select Case intServiceID
            Case 1
                strColumn = "DalvaRia"
            Case 2
                strColumn = "ObnoTia"
            Case 3
                strColumn = "CaldaLor"
            Case 4
                strColumn = "VersaSRSReplication"
        End Select

        Try
            If strColumn <> "" Then
                Dim db As New SqlDatabase(strConnect)
                Dim cmdStamp As DbCommand = db.GetSqlStringCommand("UPDATE tbl_ServiceState SET " & strColumn & " = @Stamp WHERE RecID = 1")
                db.AddInParameter(cmdStamp, "@Stamp", DbType.DateTime, Now)
                intQueryResult = db.ExecuteNonQuery(cmdStamp)
                WriteToDebugLog(Now & ">> Date/Time Stamp Updated")
            End If
        Catch ex As Exception
            WriteToDebugLog(Now & ">> Failed to update Service Date/Time Stamp")
        End Try

        Return intQueryResult
    End Function

    Public Function GetXMLConnectionString(ByVal strCSXMLFile As String) As String
        Dim strCSValue As String = String.Empty

        If InStr(strCSXMLFile, "\", CompareMethod.Text) = 0 Then
            Dim strBaseDir As String = AppDomain.CurrentDomain.BaseDirectory
            If Len(strBaseDir) <> 0 Then
                If Mid(strBaseDir, Len(strBaseDir), 1) <> "\" Then strBaseDir = strBaseDir & "\"
            End If
            strCSXMLFile = strBaseDir & strCSXMLFile
        End If

        Try
            Dim objXMLDoc As New XmlDocument
            objXMLDoc.Load(strCSXMLFile)
            For Each objXMLNode As XmlNode In objXMLDoc.GetElementsByTagName("connectionStrings").Item(0).ChildNodes
                If objXMLNode.Attributes IsNot Nothing AndAlso objXMLNode.Attributes("name") IsNot Nothing AndAlso objXMLNode.Attributes("name").Value.ToLower = "sqlserverconnectionstring" Then
                    strCSValue = objXMLNode.Attributes("connectionString").Value
                End If
            Next
        Catch ex As Exception
        End Try

        Return strCSValue
    End Function

    Public Function ChangeCulture(ByVal strCulture As String) As Boolean
        If strCulture <> "" Then
            strCultureError = ""
            Try
                System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(strCulture, False)
                System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(strCulture, False)
            Catch ex As Exception
                strCultureError = ex.Source & " - " & ex.Message & " - " & ex.StackTrace
            End Try
        End If
        Return True
    End Function

    Public Sub WriteToDebugLog(ByVal strMessage As String)
        Try
            If strDebugLogFilename <> "" Then
                Logging.WriteToLogFile(strDebugLogFilename, strMessage)
            End If
        Catch ex As Exception
            Logging.WriteToEventLog("Unable to write to log file... " & vbNewLine & "Source: " & ex.Source & vbNewLine & "Error: " & ex.Message, "VB.NET Application", EventLogEntryType.Error, "Application")
            blnCriticalError = True
            blnShutDown = True
            Shutdown()
        End Try
    End Sub

End Class
