' Reads and updates help-desk record data in SQL Server through Enterprise Library's SqlDatabase
' for a Windows service. The numeric record type selects the table: 1 for calls, 2 for actions, 4
' for problems, 8 for change requests, and 3 for divisions, which have no watchers or audit logs.
' Most methods build their SQL in the shared strSQL field and open a new SqlDatabase on strConnect
' for each call. They catch every exception, log it through WriteToDebugLog and return an empty or
' False result instead of throwing. Audit rows already loaded into objDataSet feed
' ReplaceAuditTags, and the ActionCount and SeqNum pairs that GetAttachmentDetails lists are what
' GetAttachmentFromDB needs to fetch each file.
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.Common
Imports System.Text
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports System.ServiceProcess
Imports Microsoft.Exchange.WebServices
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports AlreRen.belroLor.Library
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class obnoTia
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Returns a DataSet whose table is renamed "Watchers" and holds an Email column for the
    ''' record. If the query fails, the DataSet created here is returned with no tables, so callers
    ''' that index Tables("Watchers") must allow for that.
    ''' </summary>
    Public Function GetRecordWatchers(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer) As DataSet
        Dim dsWatchers As New DataSet

        ''<section>
        ''<date>17-12-2013</date>
        ''<summary>
        '' Included the Distribution Group members for Actions
        ''</summary>
        ''</section>
        Select Case intRecordTypeID
            Case 1
                'Call Watchers
                strSQL = "SELECT Email FROM tbl_CallWatchers WHERE CallID = " & intRecordID.ToString
            Case 2
                'Action Watchers Individual and Distribution List Members
                strSQL = "SELECT AssignedToEmail As Email FROM tbl_Actions WHERE TaskID = " & intRecordID.ToString & " UNION " & _
                "SELECT DISTINCT EmailAddress1 As Email FROM tbl_VCRMAddresses INNER JOIN tbl_VCRMContact ON (tbl_VCRMContact.ContactID = tbl_VCRMAddresses.ParentID AND tbl_VCRMAddresses.ParentTypeID = 2 AND tbl_VCRMAddresses.AddressNumber = 1) " & _
                "INNER JOIN tbl_VCRMDistributionGroupMembers ON tbl_VCRMDistributionGroupMembers.ContactID = tbl_VCRMContact.ContactID " & _
                "INNER JOIN tbl_Actions ON tbl_Actions.DistributionGroupID = tbl_VCRMDistributionGroupMembers.DistributionGroupID  WHERE tbl_Actions.TaskID = " & intRecordID.ToString
            Case 4
                strSQL = "SELECT Email FROM tbl_ProblemWatchers WHERE ProblemID = " & intRecordID.ToString
            Case 8
                strSQL = "SELECT Email FROM tbl_ChangeRequestWatchers WHERE ChangeRequestID = " & intRecordID.ToString
            Case 3
                'Divisions don't have Watchers
                dsWatchers.Tables.Add("Watchers").Columns.Add("Email", GetType(String))
                Return dsWatchers
        End Select

        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
        Database = New SqlDatabase(strConnect)

        Try
            dsWatchers = Database.ExecuteDataSet(CommandType.Text, strSQL)
            ' The query returns an unnamed first table, and renaming it lets callers look it up by
            ' the same name in every case.
            dsWatchers.Tables(0).TableName = "Watchers"

        Catch excError As Exception
            WriteToDebugLog(Now.ToString & ">> Failed to load Call Watcher DataSet: " & excError.Source & " - " & excError.Message)

        End Try

        Return dsWatchers
    End Function

    ''' <summary>
    ''' Fills placeholders in a template with values from row intIndex of the "AuditLog" table in
    ''' the shared objDataSet, which must already be loaded. CompareMethod.Text makes the matching
    ''' case-insensitive, so "[callid]" is replaced as well as "[CALLID]". Because strText is
    ''' reassigned after each step, an exception part way through returns the text with the
    ''' replacements made so far.
    ''' </summary>
    Public Function ReplaceAuditTags(ByVal strText As String, ByVal intIndex As Integer, ByVal intRecordTypeID As Integer) As String

        Try

            Select Case intRecordTypeID

                Case 1 'Call

                    strText = Replace(strText, "[CALLID]", objDataSet.Tables("AuditLog").Rows(intIndex).Item("CallID").ToString, , , CompareMethod.Text)

                Case 2 'Action

                    ' An action's parent can be a call, a problem or a change request, so the
                    ' single RecordID column fills all three parent tags.
                    strText = Replace(strText, "[CALLID]", objDataSet.Tables("AuditLog").Rows(intIndex).Item("RecordID").ToString, , , CompareMethod.Text)
                    strText = Replace(strText, "[PROBLEMID]", objDataSet.Tables("AuditLog").Rows(intIndex).Item("RecordID").ToString, , , CompareMethod.Text)
                    strText = Replace(strText, "[CHANGEREQUESTID]", objDataSet.Tables("AuditLog").Rows(intIndex).Item("RecordID").ToString, , , CompareMethod.Text)
                    strText = Replace(strText, "[TASKID]", objDataSet.Tables("AuditLog").Rows(intIndex).Item("TaskID").ToString, , , CompareMethod.Text)

                Case 4 'Problem

                    strText = Replace(strText, "[PROBLEMID]", objDataSet.Tables("AuditLog").Rows(intIndex).Item("ProblemID").ToString, , , CompareMethod.Text)

                Case 8 ' Change Request

                    strText = Replace(strText, "[CHANGEREQUESTID]", objDataSet.Tables("AuditLog").Rows(intIndex).Item("ChangeRequestID").ToString, , , CompareMethod.Text)

                Case 3 'Divisions don't have Audit Logs

            End Select

            ' Tags common to every record type are replaced after the type-specific ones. For
            ' example, "Update on [CALLID]: [AUDITLOGSUBJECT]" for a call with CallID 42 and
            ' Subject "Reassigned" becomes "Update on 42: Reassigned".
            strText = Replace(strText, "[AUDITLOGSUBJECT]", objDataSet.Tables("AuditLog").Rows(intIndex).Item("Subject").ToString, , , CompareMethod.Text)
            strText = Replace(strText, "[AUDITLOGACTION]", objDataSet.Tables("AuditLog").Rows(intIndex).Item("Description").ToString, , , CompareMethod.Text)
            strText = Replace(strText, "[AUDITLOGDETAILS]", objDataSet.Tables("AuditLog").Rows(intIndex).Item("Notes").ToString, , , CompareMethod.Text)

            ' [TASKID] is blanked only after the type-specific step, so for actions it already
            ' holds the TaskID, and for every other type it is removed instead of being left in
            ' the text.
            strText = Replace(strText, "[TASKID]", "", , , CompareMethod.Text)
            strText = Replace(strText, "[ACTIONCOUNT]", objDataSet.Tables("AuditLog").Rows(intIndex).Item("ActionCount").ToString, , , CompareMethod.Text)

        Catch excError As Exception
            WriteToDebugLog(Now.ToString & ">> Failed to replace Audit Tags: " & excError.Source & " - " & excError.Message)

        End Try

        Return strText
    End Function

    ''' <summary>
    ''' Lists the ActionCount, UpdateGUID and SeqNum of each attachment on one audit entry, using
    ''' the attachment table for the record type, in a table renamed "Attachments". If the query
    ''' fails, an empty DataSet with no tables is returned.
    ''' </summary>
    Public Function GetAttachmentDetails(ByVal intActionCount As Integer, ByVal intRecordTypeID As Integer) As DataSet
        Dim dsAttachments As New DataSet

        Select Case intRecordTypeID

            Case 1 'Call

                strSQL = "SELECT ActionCount, UpdateGUID, SeqNum FROM tbl_CallAuditAttach WHERE ActionCount = " & intActionCount.ToString

            Case 2 'Action

                strSQL = "SELECT ActionCount, UpdateGUID, SeqNum FROM tbl_ActionAuditAttach WHERE ActionCount = " & intActionCount.ToString

            Case 4 'Problem

                strSQL = "SELECT ActionCount, UpdateGUID, SeqNum FROM tbl_ProblemAuditAttach WHERE ActionCount = " & intActionCount.ToString

            Case 8 'Change Request

                strSQL = "SELECT ActionCount, UpdateGUID, SeqNum FROM tbl_ChangeRequestAuditAttach WHERE ActionCount = " & intActionCount.ToString

            Case 3 'Divisions don't have Audit Logs

        End Select

        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
        Database = New SqlDatabase(strConnect)

        Try
            dsAttachments = Database.ExecuteDataSet(CommandType.Text, strSQL)
            dsAttachments.Tables(0).TableName = "Attachments"

        Catch excError As Exception
            WriteToDebugLog(Now.ToString & ">> Failed to load Attachment DataSet: " & excError.Source & " - " & excError.Message)

        End Try

        Return dsAttachments
    End Function

    ''' <summary>
    ''' Loads one attachment, chosen by ActionCount and SeqNum, from the type's attachment table. It
    ''' writes the file to strTempAttachFolder or, when that folder is empty, into a new
    ''' MemoryStream returned through oAttMemoryStream. The outputs are cleared first, so divisions,
    ''' a missing row or an error all leave strFileName and strSafeFilename empty.
    ''' </summary>
    Public Sub GetAttachmentFromDB(ByVal strTempAttachFolder As String, ByVal intActionCount As Integer, ByVal intRecordTypeID As Integer, ByVal intSeqNum As Integer, ByRef oAttMemoryStream As MemoryStream, ByRef strSafeFilename As String, ByRef strFileName As String)
        Dim strExtension As String = ""
        Dim oFileStream As FileStream = Nothing
        Dim oBinaryWriter As BinaryWriter = Nothing

        strFileName = ""
        strSafeFilename = ""

        Select Case intRecordTypeID

            Case 1 'Call

                strSQL = "Select FileName, FileObject, FileSize From tbl_CallAuditAttach Where ActionCount=" & intActionCount.ToString & " AND SeqNum=" & intSeqNum.ToString

            Case 2 'Action

                strSQL = "Select FileName, FileObject, FileSize From tbl_ActionAuditAttach Where ActionCount=" & intActionCount.ToString & " AND SeqNum=" & intSeqNum.ToString

            Case 4 'Problem

                strSQL = "Select FileName, FileObject, FileSize From tbl_ProblemAuditAttach Where ActionCount=" & intActionCount.ToString & " AND SeqNum=" & intSeqNum.ToString

            Case 8 'Change Request

                strSQL = "Select FileName, FileObject, FileSize From tbl_ChangeRequestAuditAttach Where ActionCount=" & intActionCount.ToString & " AND SeqNum=" & intSeqNum.ToString

            Case 3 'Divisions don't have Audit Logs
                Exit Sub

        End Select

        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
        Database = New SqlDatabase(strConnect)

        Dim drAtt As SqlDataReader = Nothing

        Try
            drAtt = DirectCast(Database.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

            While drAtt.Read
                strFileName = drAtt.GetString(0)

                strExtension = ".tmp"
                ' The name on disk comes from the keys, not the stored file name. For example,
                ' folder "C:\Temp", ActionCount 17 and SeqNum 2 give "C:\Temp\HD_17_2.tmp".
                strSafeFilename = "HD_" & intActionCount.ToString & "_" & intSeqNum.ToString & strExtension
                strSafeFilename = strTempAttachFolder & "\" & strSafeFilename

                If strTempAttachFolder <> "" Then
                    oFileStream = New FileStream(strSafeFilename, FileMode.Create, FileAccess.Write)
                    oBinaryWriter = New BinaryWriter(oFileStream)
                Else
                    ' In memory mode strFileName is cleared, yet strSafeFilename still holds the
                    ' joined path, which for an empty folder starts with a backslash, as in
                    ' "\HD_17_2.tmp".
                    strFileName = ""
                    oAttMemoryStream = New MemoryStream
                    oBinaryWriter = New BinaryWriter(oAttMemoryStream)
                End If

                Dim intFileSize As Long = CInt(drAtt.Item("FileSize"))
                ' A VB array bound is the highest index, so FileSize 100 gives 101 elements (0 to
                ' 100). GetBytes then copies at most 100 bytes into it.
                Dim arrFileContent(intFileSize) As Byte

                drAtt.GetBytes(drAtt.GetOrdinal("FileObject"), 0, arrFileContent, 0, CInt(intFileSize))

                ' intAttCodeBase picks how many bytes to write. When it is 0, one byte fewer than
                ' FileSize is written, so 99 of 100; otherwise the full 100 are written.
                If intAttCodeBase = 0 Then
                    'Access Database
                    oBinaryWriter.Write(arrFileContent, 0, CInt(intFileSize - 1))
                Else
                    'SQL Database
                    oBinaryWriter.Write(arrFileContent, 0, CInt(intFileSize))
                End If

                oBinaryWriter.Flush()
                ' Closing the BinaryWriter also closes the stream under it. In memory mode the
                ' returned MemoryStream is therefore closed, but its contents can still be read
                ' with ToArray.
                oBinaryWriter.Close()

                If strTempAttachFolder <> "" Then
                    oFileStream.Close()
                End If

            End While

            drAtt.Close()
            drAtt = Nothing

        Catch excError As Exception
            ' Both names are cleared on failure, so callers can treat an empty name as "no
            ' attachment".
            strFileName = ""
            strSafeFilename = ""
            WriteToDebugLog(Now.ToString & ">> Failed to retrieve attachment from database: " & excError.Source & " - " & excError.Message)
        Finally
            ' The Finally block closes the reader, writer and file stream on the error path too.
            ' Close on objects that are already closed has no effect for these types, so the extra
            ' calls after a normal run do nothing.
            If drAtt IsNot Nothing Then drAtt.Close()
            If oBinaryWriter IsNot Nothing Then oBinaryWriter.Close()
            If oFileStream IsNot Nothing Then oFileStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Saves the given text as an .htm file in strTempFaxFolder, named
    ''' HD_&lt;ActionCount&gt;_&lt;SeqNum&gt;.htm in the same way as attachments, and replaces any
    ''' existing file because append is False. If the write fails, strSafeFileName comes back empty.
    ''' </summary>
    Public Sub FaxToFile(ByVal strFileText As String, ByVal strTempFaxFolder As String, ByVal intActionCount As Integer, ByVal intSeqNum As Integer, ByRef strSafeFileName As String)
        Dim strExtension As String = ""

        strSafeFileName = ""

        Try
            strExtension = ".htm"
            strSafeFileName = "HD_" & intActionCount.ToString & "_" & intSeqNum.ToString & strExtension
            strSafeFileName = strTempFaxFolder & "\" & strSafeFileName

            Dim oSW As New StreamWriter(strSafeFileName, False)
            oSW.Write(strFileText)
            oSW.Close()

        Catch excError As Exception
            strSafeFileName = ""
            WriteToDebugLog(Now.ToString & ">> FaxToFile Failed: " & excError.Source & " - " & excError.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Runs the stored procedure sp_guidgen1 and reads the uniqueidentifier it returns in the
    ''' output parameter "myid". Guid.ToString gives the standard 36-character hyphenated form, and
    ''' any failure returns String.Empty.
    ''' </summary>
    Public Function GUIDGen() As String
        Dim strNewGUID As String = String.Empty

        Try

            Dim Database As SqlDatabase = New SqlDatabase(strConnect)

            Dim com As DbCommand = Database.GetStoredProcCommand("sp_guidgen1")

            Database.AddOutParameter(com, "myid", SqlDbType.UniqueIdentifier, 16)

            Database.ExecuteNonQuery(com)

            strNewGUID = DirectCast(Database.GetParameterValue(com, "myid"), System.Guid).ToString()

            com.Dispose()
            com = Nothing

        Catch excError As Exception
            WriteToDebugLog(Now.ToString & ">> Failed to generate GUID: " & excError.Source & " - " & excError.Message)

        End Try

        Return strNewGUID
    End Function

    ''' <summary>
    ''' Sets one notification flag on a call and stamps SysReplication, returning True only when the
    ''' update runs without error. Flag 1 sets the due-date notification and flag 2 the
    ''' estimated-solution notification. strSQL is reset to "" first, so any other flag value runs
    ''' nothing and returns False.
    ''' </summary>
    Public Function UpdateCallFlag(ByVal intCallID As Integer, ByVal intFlagID As Integer) As Boolean
        Dim blnSuccess As Boolean = False
        Dim strFlagName As String = String.Empty
        Dim intSysReplication As Integer = 0

        ' Each site owns one bit of SysReplication: intSiteID 3 gives 2^3 = 8. The ^ operator
        ' yields a Double, which CInt converts back. A site ID of 31 or more exceeds the Integer
        ' range, and CInt then throws outside the Try.
        intSysReplication = CInt(2 ^ intSiteID)

        strSQL = ""
        Select Case intFlagID
            Case 1
                strSQL = "UPDATE tbl_Calls SET DueDateNotification = 1, SysReplication = " & intSysReplication.ToString & " WHERE CallID=" & intCallID.ToString
                strFlagName = "Due Date"
            Case 2
                strSQL = "UPDATE tbl_Calls SET EstSolDateNotification = 1, SysReplication = " & intSysReplication.ToString & " WHERE CallID=" & intCallID.ToString
                strFlagName = "Estimated Solution Date"
        End Select
        If strSQL <> "" Then
            Try
                Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
                Database = New SqlDatabase(strConnect)
                Database.ExecuteNonQuery(CommandType.Text, strSQL)

                blnSuccess = True

            Catch excError As Exception
                WriteToDebugLog(Now.ToString & ">> Failed to update " & strFlagName & " flag for " & oGlobalSettings.SysLabels("SysLabel2") & " " & intCallID.ToString & ": " & excError.Source & " - " & excError.Message)

            End Try
        End If

        Return blnSuccess
    End Function

    ''' <summary>
    ''' The escalation level becomes part of the column name, so level 2 updates Trigger2. A level
    ''' with no matching column makes the statement fail, which is logged and returns False.
    ''' </summary>
    Public Function UpdateCallEscalationStatus(ByVal intCallID As Integer, ByVal intEscalationLevel As Integer) As Boolean
        Dim blnSuccess As Boolean = False
        Dim intSysReplication As Integer = 0

        intSysReplication = CInt(2 ^ intSiteID)

        strSQL = "UPDATE tbl_CallEscalations SET Trigger" & intEscalationLevel.ToString & " = 1, SysReplication = " & intSysReplication.ToString & " WHERE CallID=" & intCallID.ToString

        Try
            Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
            Database = New SqlDatabase(strConnect)
            Database.ExecuteNonQuery(CommandType.Text, strSQL)

            blnSuccess = True

        Catch excError As Exception
            WriteToDebugLog(Now.ToString & ">> Failed to update Escalation Status (level " & intEscalationLevel.ToString & ") for " & oGlobalSettings.SysLabels("SysLabel2") & " " & intCallID.ToString & ": " & excError.Source & " - " & excError.Message)

        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Same pattern as for calls, except that the column is TriggerStatusN in
    ''' tbl_ActionEscalations, keyed by TaskID.
    ''' </summary>
    Public Function UpdateTaskEscalationStatus(ByVal intTaskID As Integer, ByVal intEscalationLevel As Integer) As Boolean
        Dim blnSuccess As Boolean = False
        Dim intSysReplication As Integer = 0

        intSysReplication = CInt(2 ^ intSiteID)

        strSQL = "UPDATE tbl_ActionEscalations SET TriggerStatus" & intEscalationLevel.ToString & " = 1, SysReplication = " & intSysReplication.ToString & " WHERE TaskID=" & intTaskID.ToString

        Try
            Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
            Database = New SqlDatabase(strConnect)
            Database.ExecuteNonQuery(CommandType.Text, strSQL)

            blnSuccess = True

        Catch excError As Exception
            WriteToDebugLog(Now.ToString & ">> Failed to update Action Escalation Status (level " & intEscalationLevel.ToString & ") for Task " & intTaskID.ToString & ": " & excError.Source & " - " & excError.Message)

        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Clears SendMail on one audit entry so it is not mailed again. It returns True only when at
    ''' least one row changed, so an unknown ActionCount returns False. Divisions return False
    ''' without touching the database.
    ''' </summary>
    Public Function UpdateSendMailFlag(ByVal intActionCount As Integer, ByVal intRecordTypeID As Integer) As Boolean
        Dim intRet As Integer = 0
        Dim blnSuccess As Boolean = False

        Select Case intRecordTypeID

            Case 1 'Call

                strSQL = "UPDATE tbl_CallAudit SET SendMail = 0 WHERE ActionCount=" & intActionCount.ToString

            Case 2 'Action

                strSQL = "UPDATE tbl_ActionAudit SET SendMail = 0 WHERE ActionCount=" & intActionCount.ToString

            Case 4 'Problem

                strSQL = "UPDATE tbl_ProblemAudit SET SendMail = 0 WHERE ActionCount=" & intActionCount.ToString

            Case 8 'Change Request

                strSQL = "UPDATE tbl_ChangeRequestAudit SET SendMail = 0 WHERE ActionCount=" & intActionCount.ToString

            Case 3 'Divisions don't have Audit Logs
                Return blnSuccess

        End Select

        Try
            Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
            Database = New SqlDatabase(strConnect)
            intRet = Database.ExecuteNonQuery(CommandType.Text, strSQL)

        Catch excError As Exception
            WriteToDebugLog(Now.ToString & ">> Failed to set Send Mail flag for audit log item: " & excError.Source & " - " & excError.Message)

        End Try

        If intRet > 0 Then
            blnSuccess = True
        End If

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Clears SendMail on a watcher notification log entry. As above, success means at least one
    ''' row was affected, so a failed update and an unknown NotificationID both return False.
    ''' </summary>
    Public Function UpdateWatcherNotificationSendMailFlag(ByVal intNotificationID As Integer) As Boolean
        Dim intRet As Integer = 0
        Dim blnSuccess As Boolean = False

        strSQL = "UPDATE tbl_WatcherNotificationsLog SET SendMail = 0 WHERE NotificationID = " & intNotificationID.ToString

        Try
            Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
            Database = New SqlDatabase(strConnect)
            intRet = Database.ExecuteNonQuery(CommandType.Text, strSQL)

        Catch excError As Exception
            WriteToDebugLog(Now.ToString & ">> Failed to set Send Mail flag for Watcher Notification audit log item " & intNotificationID.ToString & ": " & excError.Source & " - " & excError.Message)

        End Try

        If intRet > 0 Then
            blnSuccess = True
        End If

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Rebuilds the shared colWatcherActions, adding one WatcherActions per system action for the
    ''' given queue. The LEFT JOIN keeps every system action and attaches a template whose QueueID
    ''' is this queue or NULL. If one action has both kinds of template, its ActionID appears in two
    ''' rows. The second Add with the same key then throws, so the load returns False with the
    ''' collection only partly filled.
    ''' </summary>
    Public Function Load_WatcherActions(ByVal intQueueID As Integer) As Boolean
        Dim blnSuccess As Boolean = False
        Dim drWatcherActions As SqlDataReader = Nothing

        colWatcherActions.Clear()

        strSQL = "SELECT tbl_SystemActions.ActionID, tbl_SystemActions.Watchers, " & _
                        "tbl_SystemActionTemplates.TemplateID, tbl_SystemActionTemplates.Watchers AS QueueWatchers, tbl_SystemActionTemplates.PrimaryIsWatcher AS QueuePrimaryIsWatcher, tbl_SystemActionTemplates.SecondaryIsWatcher AS QueueSecondaryIsWatcher, tbl_SystemActionTemplates.QueueID " & _
                        "FROM tbl_SystemActions LEFT OUTER JOIN tbl_SystemActionTemplates ON tbl_SystemActions.ActionID = tbl_SystemActionTemplates.ActionID AND (tbl_SystemActionTemplates.QueueID = " & intQueueID.ToString & " OR tbl_SystemActionTemplates.QueueID IS NULL) " & _
                        "ORDER BY tbl_SystemActions.ActionID"

        WriteToDebugLog(Now.ToString & ">> Loading Watcher Actions For Queue ID: " & intQueueID.ToString)
        Try
            Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
            Database = New SqlDatabase(strConnect)
            drWatcherActions = DirectCast(Database.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

            While drWatcherActions.Read
                Dim oSystemAction As New WatcherActions

                If Not IsDBNull(drWatcherActions.Item("ActionID")) Then
                    oSystemAction.ActionID = CInt(drWatcherActions.Item("ActionID"))
                Else
                    oSystemAction.ActionID = 0
                End If
                If Not IsDBNull(drWatcherActions.Item("Watchers")) Then
                    oSystemAction.Watchers = CBool(drWatcherActions.Item("Watchers"))
                Else
                    oSystemAction.Watchers = False
                End If

                ' These defaults stand when no template row joined. Watchers then keeps the system
                ' action's own value, and TemplateID 0 means "no template".
                oSystemAction.PrimaryIsWatcher = False 'No Default template at System level
                oSystemAction.SecondaryIsWatcher = False 'No Default template at System level
                oSystemAction.TemplateID = 0 'No Default template at System level

                ' A non-null template column means a template matched, and its Watchers value
                ' replaces the system-level one.
                If Not IsDBNull(drWatcherActions.Item("QueueWatchers")) Then
                    'A Template exists in tbl_SystemActionTemplates so it's settings take priority
                    oSystemAction.Watchers = CBool(drWatcherActions.Item("QueueWatchers"))

                End If
                If Not IsDBNull(drWatcherActions.Item("QueuePrimaryIsWatcher")) Then
                    'A Template exists in tbl_SystemActionTemplates so it's settings take priority
                    oSystemAction.PrimaryIsWatcher = CBool(drWatcherActions.Item("QueuePrimaryIsWatcher"))

                End If
                If Not IsDBNull(drWatcherActions.Item("QueueSecondaryIsWatcher")) Then
                    'A Template exists in tbl_SystemActionTemplates so it's settings take priority
                    oSystemAction.SecondaryIsWatcher = CBool(drWatcherActions.Item("QueueSecondaryIsWatcher"))

                End If
                If Not IsDBNull(drWatcherActions.Item("TemplateID")) Then
                    'Has the correct template been retrieved
                    oSystemAction.TemplateID = CInt(drWatcherActions.Item("TemplateID"))
                End If

                ' Items are keyed by ActionID as a string, so ActionID 5 is looked up with the key
                ' "5".
                colWatcherActions.Add(oSystemAction, oSystemAction.ActionID.ToString)

            End While

            drWatcherActions.Close()
            drWatcherActions = Nothing

            blnSuccess = True

        Catch excError As Exception
            WriteToDebugLog(Now.ToString & ">> Failed to load Watcher Actions: " & excError.Source & " - " & excError.Message)

        Finally
            If drWatcherActions IsNot Nothing Then drWatcherActions.Close()
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Writes the current time into this service's column of row RecID 1 in tbl_ServiceState and
    ''' returns the number of rows affected. Service IDs 1 to 4 choose the column. Any other ID, or
    ''' a failure, returns 0. The local strSQL hides the shared field, so this method leaves the
    ''' shared query text unchanged.
    ''' </summary>
    Public Function UpdateDTStamp(ByVal intServiceID As Integer) As Integer
        Dim strSQL As String = String.Empty
        Dim intRetcode As Integer = 0

        WriteToDebugLog(Now.ToString & ">> About To update Date / Time Stamp For Service ID: " & intServiceID.ToString)

        intRetcode = 0

        Try

            Select Case intServiceID
                Case 1 'dalvaRia
                    strSQL = "UPDATE tbl_ServiceState SET DalvaRia = '" & DBTools.DBDateWriteFormat(Now()) & "' WHERE RecID = 1"
                Case 2 'obnoTia
                    strSQL = "UPDATE tbl_ServiceState SET ObnoTia = '" & DBTools.DBDateWriteFormat(Now()) & "' WHERE RecID = 1"
                Case 3 'caldaLor
                    strSQL = "UPDATE tbl_ServiceState SET CaldaLor = '" & DBTools.DBDateWriteFormat(Now()) & "' WHERE RecID = 1"
                Case 4 'versaSRSReplication
                    strSQL = "UPDATE tbl_ServiceState SET VersaSRSReplication = '" & DBTools.DBDateWriteFormat(Now()) & "' WHERE RecID = 1"
            End Select

            If strSQL <> "" Then
                Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database
                Database = New SqlDatabase(strConnect)
                intRetcode = Database.ExecuteNonQuery(CommandType.Text, strSQL)

                WriteToDebugLog(Now.ToString & ">> Date/Time Stamp Updated")
            End If

        Catch excError As Exception
            ' Unlike the other handlers, this one logs no exception details, and intRetcode stays
            ' 0.
            WriteToDebugLog(Now.ToString & ">> Failed to update Service Date/Time Stamp")

        End Try

        Return intRetcode
    End Function

End Class
