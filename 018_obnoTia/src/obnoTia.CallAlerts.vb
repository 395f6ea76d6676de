' Sends due-date and estimated-solution-date alerts by making two passes over the same system
' queue rows, one per date type. For each queue it loads that queue's subject and message
' templates and selects open calls whose date is within the queue's alert window and that have not
' yet been notified. For each selected call, MailUtil fills in the templates for that call,
' UpdateCallFlag marks the call, and Update_AuditLog records the filled-in text. It relies on
' class-level state: strConnect, intSiteID, intRegionID, strSQL and oGlobalSettings.
Imports System
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Security.Cryptography

Partial Public Class obnoTia

#Region "Private Variables"

#End Region

    ''' <summary>
    ''' Checks for calls that have breached or are about to breach due date or estimated solution date,
    ''' parses the appropriate queue template, flags the call and records the notification in the audit log
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CheckCalls()
        'data structures and objects
        Dim oCallDataSet As New DataSet
        Dim oQueueDataSet As New DataSet
        Dim intQueueLoopCount As Integer = 0
        Dim intCallLoopCount As Integer = 0
        Dim intQueueCount As Integer = 0
        Dim intCallID As Integer = 0
        Dim intActionSubType As Integer = 0
        Dim intQueueId As Integer = 0
        Dim strMailSubject As String = String.Empty
        Dim strMailBody As String = String.Empty
        Dim oCallDetails As New AlreRen.belroLor.Library.CallDetails
        Dim oMailUtil As New AlreRen.belroLor.Library.MailUtil
        Dim oAuditLog As New AlreRen.belroLor.Library.ActionDetails
        Dim intAuditActionTypeId As Integer = 0
        Dim strAuditActionDesc As String = String.Empty

        'set connection strings
        oCallDetails.ConnectionString = strConnect
        ' These helper objects are created once and reused for every call in both passes, so each
        ' GetCallDetails call replaces the previously loaded call.
        oMailUtil.ConnectionString = strConnect
        oAuditLog.ConnectionString = strConnect

        'extract the system queues
        oQueueDataSet = GetSystemQueues()
        ' Only the first table of the queue result is read. If it has no rows, both loops are
        ' skipped and nothing is sent.
        intQueueCount = oQueueDataSet.Tables(0).Rows.Count
        intQueueLoopCount = 0
        'due date
        For intQueueLoopCount = 0 To intQueueCount - 1
            'initialise variables
            Dim intDDAlertTime As Integer = 0

            'get details for queue
            intQueueId = oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("QueueID")

            ' A null DDAlert leaves the window at 0. The query then needs DATEDIFF below 0, which
            ' selects only calls whose due date has already passed.
            If Not IsDBNull(oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("DDAlert")) Then
                intDDAlertTime = oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("DDAlert")
            End If
            Dim strPrimaryAddress As String = String.Empty
            If Not IsDBNull(oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("PrimaryAddress")) Then
                strPrimaryAddress = oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("PrimaryAddress").ToString
            End If
            Dim strSecondaryAddress As String = String.Empty
            If Not IsDBNull(oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("SecondaryAddress")) Then
                strSecondaryAddress = oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("SecondaryAddress").ToString
            End If

            ' The Try covers one queue only, so a failure is logged and the next queue is still
            ' processed. Errors from GetQueueDetails are inside it.
            Try
                ' A new QueueDetails object is built for each queue, so one queue's templates
                ' never carry over to the next.
                Dim oQueueDetails As New AlreRen.belroLor.Library.QueueDetails
                oQueueDetails.ConnectionString = strConnect
                oQueueDetails.QueueID = intQueueId
                oQueueDetails.GetQueueDetails()
                strMailSubject = oQueueDetails.DDSubject
                strMailBody = oQueueDetails.DDMessage

                'get all calls that have overdue support and have not yet been actioned
                oCallDataSet.Clear()
                ' Selects calls in statuses 1, 2, 4 or 7 whose due date is less than the alert
                ' window in minutes from now. With DDAlert 60, a call due in 30 minutes gives 30 <
                ' 60 and is selected, while one due in 90 minutes is not. "Now" is written in
                ' yyyyMMdd HH:mm:ss with the invariant culture, so SQL Server reads it the same
                ' way whatever the local culture, but the time comes from the clock of the machine
                ' running this code. The notification flag test (0 or NULL) excludes calls that a
                ' previous run has already flagged.
                strSQL = "SELECT CallID, DueDate, DueDateNotification " & _
                           "FROM tbl_Calls " & _
                           "WHERE (QueueID = " & intQueueId.ToString & ") AND (SiteID = " & intSiteID.ToString & ") AND " & _
                            "(CallStatusID = 1 OR CallStatusID = 2 Or CallStatusID = 4 Or CallStatusID = 7) AND " & _
                           "(DATEDIFF([Minute], '" & DateTime.Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', DueDate) < " & intDDAlertTime.ToString & ") AND " & _
                           "(DueDateNotification = 0 OR DueDateNotification IS NULL)"
                ' The query result replaces the dataset from the previous queue, so the earlier
                ' Clear only empties the old instance.
                Dim oDB As Database = New SqlDatabase(strConnect)
                oCallDataSet = oDB.ExecuteDataSet(CommandType.Text, strSQL)
                'rename the calls table
                oCallDataSet.Tables(0).TableName = "Calls"
                ' The table is renamed to "Calls" first, so the name lookup here and below always
                ' finds it.
                For intCallLoopCount = 0 To oCallDataSet.Tables("Calls").Rows.Count - 1
                    intCallID = oCallDataSet.Tables("Calls").Rows(intCallLoopCount).Item("CallID")
                    oCallDetails.CallID = intCallID
                    oCallDetails.GetCallDetails()

                    'parse the notification templates
                    Dim strSubject As String = ""
                    Dim strBody As String = ""
                    ' If GetCallDetails returns False, the call is skipped without being flagged
                    ' or audited.
                    If oMailUtil.GetCallDetails(intCallID) Then
                        ' Both templates are parsed against the call that MailUtil has just
                        ' loaded, using the class-level region ID.
                        strSubject = oMailUtil.ParseMailText(strMailSubject, intRegionID, True)
                        strBody = oMailUtil.ParseMailText(strMailBody, intRegionID, True)
                    Else
                        Continue For
                    End If
                    ' Only the body goes through ReplaceBaseURL; the subject is used as parsed.
                    strBody = ReplaceBaseURL(strBody)
                    'update the call table so we flag that the notification has been handled
                    UpdateCallFlag(intCallID, 1)

                    'update the system audit with the action
                    intAuditActionTypeId = 23
                    ' Audit type 23 marks due date alerts and 24 marks estimated solution date
                    ' alerts. The description starts with the SysLabel1 text from the global
                    ' settings.
                    strAuditActionDesc = oGlobalSettings.SysLabels("SysLabel1") & " due date notification"
                    intActionSubType = 1
                    ' The parsed subject and body are stored in the audit record, which keeps the
                    ' rendered alert text for each call.
                    oAuditLog.Update_AuditLog(intCallID, 0, intSiteID, intAuditActionTypeId, intActionSubType, strAuditActionDesc, "", "", "", "", strSubject, _
                    strBody, "", 0, 0, 1, 1, "")
                Next
            Catch ex As Exception
                ' The message includes the time and the exception source, so a failure can be
                ' traced to its queue pass even though processing continues.
                WriteToDebugLog(Now() & ">> Error Determining Calls Requiring Due Date Alert: " & ex.Source & " - " & ex.Message)
            End Try
        Next

        'estimated solution date
        For intQueueLoopCount = 0 To intQueueCount - 1
            'initialise variables
            Dim intESDAlertTime As Integer = 0

            'get details for queue
            intQueueId = oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("QueueID")
            ' As with DDAlert, a null ESDAlert gives a window of 0, so only calls whose estimated
            ' solution date has already passed are selected.
            If Not IsDBNull(oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("ESDAlert")) Then
                intESDAlertTime = oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("ESDAlert")
            End If
            Dim strPrimaryAddress As String = String.Empty
            If Not IsDBNull(oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("PrimaryAddress")) Then
                strPrimaryAddress = oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("PrimaryAddress").ToString
            End If
            Dim strSecondaryAddress As String = String.Empty
            If Not IsDBNull(oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("SecondaryAddress")) Then
                strSecondaryAddress = oQueueDataSet.Tables(0).Rows(intQueueLoopCount).Item("SecondaryAddress").ToString
            End If

            Try
                Dim oQueueDetails As New AlreRen.belroLor.Library.QueueDetails
                oQueueDetails.ConnectionString = strConnect
                oQueueDetails.QueueID = intQueueId
                oQueueDetails.GetQueueDetails()
                ' The ESD templates are separate from the due date ones, and they overwrite the
                ' shared subject and message variables for this queue.
                strMailSubject = oQueueDetails.ESDSubject
                strMailBody = oQueueDetails.ESDMessage

                'get all calls that have overdue support and have not yet been actioned
                oCallDataSet.Clear()
                ' Same selection as the due date pass, but it tests EstSolDate and
                ' EstSolDateNotification. A call can therefore get both kinds of alert, each only
                ' once.
                strSQL = "SELECT CallID, EstSolDate, EstSolDateNotification " & _
                           "FROM tbl_Calls " & _
                           "WHERE (QueueID = " & intQueueId.ToString & ") AND (SiteID = " & intSiteID.ToString & ") AND " & _
                           "(CallStatusID = 1 OR CallStatusID = 2 Or CallStatusID = 4 Or CallStatusID = 7) AND " & _
                           "(DATEDIFF([Minute], '" & DateTime.Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', EstSolDate) < " & intESDAlertTime.ToString & ") AND " & _
                           "(EstSolDateNotification = 0 OR EstSolDateNotification IS NULL)"

                Dim oDB As Database = New SqlDatabase(strConnect)
                oCallDataSet = oDB.ExecuteDataSet(CommandType.Text, strSQL)
                'rename the calls table
                oCallDataSet.Tables(0).TableName = "Calls"
                For intCallLoopCount = 0 To oCallDataSet.Tables("Calls").Rows.Count - 1
                    intCallID = oCallDataSet.Tables("Calls").Rows(intCallLoopCount).Item("CallID")
                    oCallDetails.CallID = intCallID
                    oCallDetails.GetCallDetails()

                    'parse the notification templates
                    Dim strSubject As String = ""

                    Dim strBody As String = ""

                    ' As in the first pass, a call whose details MailUtil cannot load is skipped
                    ' without a flag or an audit entry, so it is tried again on the next run.
                    If oMailUtil.GetCallDetails(intCallID) Then
                        strSubject = oMailUtil.ParseMailText(strMailSubject, intRegionID, True)
                        strBody = oMailUtil.ParseMailText(strMailBody, intRegionID, True)
                    Else
                        Continue For
                    End If
                    strBody = ReplaceBaseURL(strBody)
                    'update the call table so we flag that the notification has been handled
                    UpdateCallFlag(intCallID, 2)

                    'update the system audit with the action
                    intAuditActionTypeId = 24
                    strAuditActionDesc = oGlobalSettings.SysLabels("SysLabel1") & " estimated solution date notification"
                    intActionSubType = 1
                    oAuditLog.Update_AuditLog(intCallID, 0, intSiteID, intAuditActionTypeId, intActionSubType, strAuditActionDesc, "", "", "", "", strSubject, _
                    strBody, "", 0, 0, 1, 1, "")
                Next
            Catch ex As Exception
                ' As in the first pass, an error stops only the current queue; the loop carries on
                ' with the next queue.
                WriteToDebugLog(Now() & ">> Error Determining Calls Requiring Estimated Solution Date Alert: " & ex.Source & " - " & ex.Message)
            End Try
        Next

        'clean up
        oCallDataSet = Nothing
        oQueueDataSet = Nothing
    End Sub

End Class
