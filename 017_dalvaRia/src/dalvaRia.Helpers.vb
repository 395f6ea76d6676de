Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Security
Imports System.Security.Principal
Imports System.Security.Permissions
Imports System.Threading
Imports Microsoft.Win32
Imports AlreRen.belroLor
Imports AlreRen.belroLor.Library
Imports AlreRen.belroLor.Library.BaseConverterLibrary
Imports AlreRen.belroLor.Library.Enumerations
Imports AlreRen.belroLor.Library.MessageFileHandler
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class dalvaRia

#Region "Public Functions and Procedures"

    Public Function GetXMLConnectionString(ByVal strCSXMLFile As String) As String

        Dim strDataConnect As String = String.Empty
        Dim oXMLDoc As XmlDocument
        Dim strCurrentDirectory As String

        ' Check To See if MailIn was passed with the filepath for the XML Connection String File.
        If InStr(strCSXMLFile, "\", CompareMethod.Text) = 0 Then

            ' MailIn was not passed with the filepath.
            ' Obtain the folder of the running app so that we can find the XML Connection String file.
            strCurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
            If Len(strCurrentDirectory) <> 0 Then
                If Mid(strCurrentDirectory, Len(strCurrentDirectory), 1) <> "\" Then
                    strCurrentDirectory = strCurrentDirectory & "\"
                End If
            End If
            strCSXMLFile = strCurrentDirectory & strCSXMLFile
        End If

        ' If Connection property strings were encrypted read through the WebConfig for the actual key that identifies the applications default connection string.
        ' For instance, the key may be called PRODConnectionString (added during the installation of the PRODUCTION instance).
        ' The value of the key will be the DSN that should be used to open the database connection string that is suitable for use with VersaSenti.
        ' If the Connection strings were -not- encrypted then we'll just use the ConfigurationSettings.AppSettings("ConnectionString")
        ' after reading the WebConfig file. This connection string will not be encrypted as the developer feels the default versaSENTI database values
        ' do not require secure protection

        oXMLDoc = New XmlDocument()
        Try

            oXMLDoc.Load(strCSXMLFile) ' Takes a fully qualified filename

            ' Read the ConfigSections in the XML Config file first - check for Property Encryption to resolve the Connection String...
            Dim oSectionNodes As XmlNodeList
            Dim oSectionAttributes As XmlAttributeCollection
            Dim oSectionAttribute As XmlAttribute
            Dim strcsName As String = String.Empty
            Dim strcsValue As String = String.Empty

            oSectionNodes = oXMLDoc.GetElementsByTagName("connectionStrings").Item(0).ChildNodes
            For Each oNode As XmlNode In oSectionNodes
                strcsName = String.Empty
                strcsValue = String.Empty
                oSectionAttributes = oNode.Attributes
                For Each oSectionAttribute In oSectionAttributes
                    If String.Compare(oSectionAttribute.Name, "name") = 0 Then
                        strcsName = oSectionAttribute.Value
                    End If
                    If String.Compare(oSectionAttribute.Name, "connectionString") = 0 Then
                        strcsValue = oSectionAttribute.Value
                    End If
                Next 'oSectionAttribute
                If strcsName.ToLower = "sqlserverconnectionstring" Then
                    strDataConnect = strcsValue
                End If
            Next 'oNode

        Catch oException As Exception
            ' Do nothing, return empty connection string
        End Try

        ' Clean up Memory, Release Interface from Object
        oXMLDoc = Nothing

        Return strDataConnect

    End Function

    Public Function Get_RecordTemplateForms(ByVal intTemplateID As Integer, ByVal intRecordTypeID As Integer) As DataSet

        WriteToDebugLog(Now & " >> Build A List Of Forms For The Record Template")

        Dim objRecordTemplateForms As New DataSet
        strSQL = "SELECT tbl_RecordTemplatesForms.TemplateID, tbl_RecordTemplatesForms.RecordTypeID, tbl_RecordTemplatesForms.FormID, tbl_RecordTemplatesForms.InstanceID, tbl_VFCTForms.FormName " & _
                "FROM tbl_RecordTemplatesForms " & _
                "INNER JOIN tbl_VFCTForms ON tbl_RecordTemplatesForms.FormID = tbl_VFCTForms.FormID " & _
                "WHERE(tbl_RecordTemplatesForms.RecordTypeID = " & intRecordTypeID.ToString & " AND tbl_RecordTemplatesForms.TemplateID = " & intTemplateID.ToString & ") " & _
                "ORDER BY tbl_VFCTForms.FormName, tbl_RecordTemplatesForms.InstanceID DESC"

        Try
            Dim db As Database = New SqlDatabase(strConnect)
            objRecordTemplateForms = db.ExecuteDataSet(CommandType.Text, strSQL)

            ' Name the table for easier reference
            objRecordTemplateForms.Tables(0).TableName = "RecordForms"

        Catch ex As Exception
            WriteToDebugLog(Now & " >> Failed to load Record Template Forms DataSet: " & ex.Source & " - " & ex.Message)
        Finally

        End Try

        Return objRecordTemplateForms

    End Function

    Public Function AddFormToRecord(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intFormID As Integer) As Boolean

        ' Add the Form to the Call using a tbl_RecordForms Record for both the Form Definition and the Form Instance Tables
        Dim intReturnCode As Integer
        Dim blnReturnCode As Boolean = False
        Dim intNextInstanceID As Integer = 0

        Try
            intReturnCode = 0
            Dim oFormDetails1 As New AlreRen.belroLor.Library.FormDetails
            oFormDetails1.ConnectionString = oGlobalSettings.FCTDSN

            ' Need the next instance id
            intNextInstanceID = oFormDetails1.GetNextInstanceID(intFormID)

            strSQL = "INSERT INTO tbl_RecordForms (RecordID, RecordTypeID, FormID, InstanceID) " & _
                "VALUES (" & intRecordID.ToString & ", " & intRecordTypeID.ToString & ", " & intFormID.ToString & ", " & intNextInstanceID.ToString & ")"

            Dim db As SqlDatabase = New SqlDatabase(oGlobalSettings.FCTDSN)
            Using oConnection As DbConnection = db.CreateConnection()
                oConnection.Open()
                Dim oTransaction As DbTransaction = oConnection.BeginTransaction()
                Try
                    intReturnCode = db.ExecuteNonQuery(oTransaction, CommandType.Text, strSQL)

                    strSQL = "INSERT INTO tbl_VFCTFormStatus (FormID, ResponseID, DateEntered, LastUpdated, InstanceID) " & _
                            "VALUES (" & intFormID.ToString & ", " & intRecordID & ", '" & AlreRen.belroLor.Library.DBTools.DBDateWriteFormat(Now) & "', '" & AlreRen.belroLor.Library.DBTools.DBDateWriteFormat(Now) & "', " & intNextInstanceID.ToString & ")"
                    Dim intStatusRows As Integer = db.ExecuteNonQuery(oTransaction, CommandType.Text, strSQL)

                    If intReturnCode > 0 AndAlso intStatusRows > 0 Then
                        oTransaction.Commit()
                        blnReturnCode = True
                    Else
                        oTransaction.Rollback()
                        blnReturnCode = False
                    End If
                Catch
                    oTransaction.Rollback()
                    Throw
                End Try
            End Using

            db = Nothing

        Catch ex As Exception
            WriteToDebugLog(Now & " >> Failed to add Form to Record: " & intRecordID.ToString & " RecordTypeID: " & intRecordTypeID.ToString & " " & ex.Source & " - " & ex.Message)
            blnReturnCode = False
        Finally
            ' Do Nothing
        End Try

        Return blnReturnCode
    End Function

    Private Function Get_RecordTemplateAssets(ByVal intTemplateID As Integer, ByVal intRecordTypeID As Integer) As DataSet

        WriteToDebugLog(Now & " >> Build A List Of Assets For The Record Template")

        Dim db As SqlDatabase = New SqlDatabase(strConnect)
        Dim strSQL As String = String.Empty
        Dim objRecordTemplateAssets As New DataSet

        ' Populate the Dataset
        strSQL = "SELECT tbl_RecordTemplatesAssets.AssetID " & _
                "FROM tbl_RecordTemplatesAssets " & _
                "WHERE tbl_RecordTemplatesAssets.TemplateID = " & intTemplateID.ToString & " AND tbl_RecordTemplatesAssets.RecordTypeID = " & intRecordTypeID.ToString & " " & _
                "ORDER BY AssetID"

        Try
            objRecordTemplateAssets = db.ExecuteDataSet(CommandType.Text, strSQL)
            objRecordTemplateAssets.DataSetName = "RecordTemplateAssets"

        Catch ex As Exception
            WriteToDebugLog(Now & " >> Failed to load Record Template Assets DataSet: " & ex.Source & " - " & ex.Message)
        Finally
            ' do nothing
        End Try
        db = Nothing

        Return objRecordTemplateAssets

    End Function

    Private Function Get_RecordTemplateSheets(ByVal intTemplateID As Integer, ByVal intRecordTypeID As Integer) As DataSet

        WriteToDebugLog(Now & " >> Build A List Of Sheets For The Record Template")

        Dim db As SqlDatabase = New SqlDatabase(strConnect)
        Dim strSQL As String = String.Empty
        Dim objRecordTemplateSheets As New DataSet

        ' Populate the Dataset
        strSQL = "SELECT tbl_RecordTemplatesSheets.SheetTemplateID, tbl_RecordTemplatesSheets.InstanceID " & _
                "FROM tbl_RecordTemplatesSheets " & _
                "WHERE tbl_RecordTemplatesSheets.TemplateID = " & intTemplateID.ToString & " AND tbl_RecordTemplatesSheets.RecordTypeID = " & intRecordTypeID.ToString & " " & _
                "ORDER BY SheetTemplateID, InstanceID"

        Try
            objRecordTemplateSheets = db.ExecuteDataSet(CommandType.Text, strSQL)
            objRecordTemplateSheets.DataSetName = "RecordTemplateSheets"

        Catch ex As Exception
            WriteToDebugLog(Now & " >> Failed to load Record Template Sheets DataSet: " & ex.Source & " - " & ex.Message)
        Finally
            ' do nothing
        End Try
        db = Nothing

        Return objRecordTemplateSheets

    End Function


    Public Function Get_CallTemplateTasks(ByVal intTemplateID As Integer) As DataSet

        WriteToDebugLog(Now & " >> Build A List Of Tasks For The Call Template")

        Dim objRecordTemplateTasks As New DataSet
        strSQL = "SELECT tbl_RecordTemplatesActions.TemplateID, tbl_RecordTemplatesActions.ActionTemplateID, tbl_RecordTemplatesActions.InstanceID, tbl_RecordTemplatesActions.LoggedRelativeToID, tbl_RecordTemplatesActions.LoggedRelativeToValue, " & _
                "tbl_RecordTemplatesActions.NotificationWhenLogged, tbl_RecordTemplatesActions.RelativeToID, tbl_RecordTemplatesActions.RelativeToValue, tbl_ActionTemplates.TemplateName, tbl_ActionTemplates.ActionTitle " & _
                "FROM tbl_RecordTemplatesActions " & _
                "INNER JOIN tbl_ActionTemplates ON tbl_RecordTemplatesActions.ActionTemplateID = tbl_ActionTemplates.TemplateID " & _
                "WHERE tbl_RecordTemplatesActions.TemplateID = " & intTemplateID.ToString & " " & _
                "ORDER BY ActionTitle, InstanceID"

        Try
            Dim db As Database = New SqlDatabase(strConnect)
            objRecordTemplateTasks = db.ExecuteDataSet(CommandType.Text, strSQL)

            ' Name the table for easier reference
            objRecordTemplateTasks.Tables(0).TableName = "ActionTemplates"

        Catch ex As Exception
            WriteToDebugLog(Now & " >> Failed to load Call Template Tasks DataSet: " & ex.Source & " - " & ex.Message)
        Finally

        End Try

        Return objRecordTemplateTasks

    End Function

    Public Function CreateTaskNotification(ByVal oTaskDetails1 As AlreRen.belroLor.Library.TaskDetails, ByVal intHDUserID As Integer, ByVal blnIncludeAttachments As Boolean) As Integer

        Dim oCallDetails1 As New AlreRen.belroLor.Library.CallDetails
        Dim oQueueDetails1 As New AlreRen.belroLor.Library.QueueDetails
        Dim oActionDetails1 As New AlreRen.belroLor.Library.ActionDetails
        Dim oMailUtil1 As New AlreRen.belroLor.Library.MailUtil
        Dim strEventLogDescription As String = String.Empty
        Dim strTo As String = String.Empty
        Dim strSubject As String = String.Empty
        Dim strMessage As String = String.Empty
        Dim intReturnCode As Integer = 0
        Dim intActiveAttachmentsCount As Integer = 0
        Dim strTargetGUID As String = String.Empty

        oCallDetails1.ConnectionString = strConnect
        oQueueDetails1.ConnectionString = strConnect
        oActionDetails1.ConnectionString = strConnect
        oMailUtil1.ConnectionString = strConnect

        ' Actions are run against a Call.  We need to first define what
        ' the Call is so we can find the appropriate Action to run ...
        oCallDetails1.CallID = oTaskDetails1.RecordID
        oCallDetails1.GetCallDetails()
        oQueueDetails1.QueueID = oCallDetails1.QueueID
        oQueueDetails1.GetQueueDetails()

        ' Call Update Notifications use the ANSubject and ANMessage
        strEventLogDescription = "Action Notification "
        strTo = oTaskDetails1.AssignedToEmail
        strSubject = oQueueDetails1.ANSubject & " " & oGlobalSettings.CallTagPrefix & oTaskDetails1.RecordID.ToString & oGlobalSettings.CallTagSuffix & " " & oGlobalSettings.TaskTagPrefix & oTaskDetails1.TaskID.ToString & oGlobalSettings.TaskTagSuffix
        strMessage = oQueueDetails1.ANMessage

        ' To parse the message we need to take the details of this escalation and expand the variables.
        ' First expand the Task fields and then the Call and Queue fields
        strSubject = oMailUtil.ParseActionMailText(oTaskDetails1, strSubject, intRegionID, 0, True)
        strMessage = oMailUtil.ParseActionMailText(oTaskDetails1, strMessage, intRegionID, 0, True)
        If oMailUtil1.GetCallDetails(oTaskDetails1.RecordID) = True Then
            strSubject = oMailUtil1.ParseMailText(strSubject, intRegionID, True)
            strMessage = oMailUtil1.ParseMailText(strMessage, intRegionID, True)
        End If

        ' Add the Email as an Action on the Call.
        ' This triggers the Action Exchange between the Client and the Call Center.
        Dim oTaskActionDetails As New AlreRen.belroLor.Library.TaskActionDetails
        oTaskActionDetails.ConnectionString = strConnect
        intReturnCode = oTaskActionDetails.Update_AuditLog(oTaskDetails1.TaskID, oTaskDetails1.RecordID, RECORDTYPE.Call, intSiteID, 74, intHDUserID, strEventLogDescription, "", strTo, "", "", strSubject, strMessage, "", 0, 0, 1, 0, "")

        'Copy the task's attachments to the notification
        If blnIncludeAttachments = True Then

            intActiveAttachmentsCount = oTaskDetails1.IsActionAttachmentsLog(oTaskDetails1.TaskID, oTaskDetails1.RecordID, RECORDTYPE.CallLog)

            strTargetGUID = oUtils.GUIDGen()

            CopyActionAttachments(oTaskDetails1.RecordID, intActiveAttachmentsCount, intReturnCode, strTargetGUID)

        End If


        ' Ensure the Records are Synchronized (the Middleware will create the Notification from VSR to P/Web)
        oActionDetails1.MarkForResend(intReturnCode, intSiteID)

        ' Clean Up
        oCallDetails1 = Nothing
        oQueueDetails1 = Nothing
        oActionDetails1 = Nothing
        oMailUtil1 = Nothing

        Return intReturnCode

    End Function

    Public Function CopyActionAttachments(ByVal _intSourceCallID As Integer, ByVal intSourceActionCount As Integer, ByVal intTargetActionCount As Integer, ByVal _strTargetUpdateGUID As String) As Integer

        Dim intFileCount As Integer = 0
        Dim intAllAttachments As Integer = 0
        Dim intTempID As Integer = 0
        Dim intSeqNum As Integer = 0

        Dim strAllAttachmentsSQL As String = String.Empty

        Dim db As SqlDatabase = New SqlDatabase(strConnect)
        strAllAttachmentsSQL = "SELECT SeqNum FROM tbl_CallAuditAttach WHERE CallID = " & _intSourceCallID.ToString & " AND ActionCount = " & intSourceActionCount.ToString & " ORDER BY SeqNum DESC"

        ' Need to see and handle the situation where the same file name
        ' is added to the database multiple times because the user (me)
        ' clicked the save button more than once.

        ' Get a list of files to guard against the multiple save click.
        ' The data set returns the list file names and sequence numbers
        ' forward by sequence number and the newest files first.
        Dim dsAllAttachments As New DataSet
        dsAllAttachments = db.ExecuteDataSet(CommandType.Text, strAllAttachmentsSQL)


        ' Set the loop counter
        intAllAttachments = dsAllAttachments.Tables(0).Rows.Count - 1

        For intTempID = 0 To intAllAttachments
            ' If the value is not null
            If Not IsDBNull(dsAllAttachments.Tables(0).Rows(intTempID)("SeqNum")) Then
                intFileCount = intFileCount + 1
                intSeqNum = CInt(dsAllAttachments.Tables(0).Rows(intTempID)("SeqNum"))

                Dim oCommand As DbCommand = db.GetStoredProcCommand("sp_CopyAttachment")

                db.AddInParameter(oCommand, "SourceCallID", SqlDbType.Int, _intSourceCallID)
                db.AddInParameter(oCommand, "SourceActionCount", SqlDbType.Int, intSourceActionCount)
                db.AddInParameter(oCommand, "SourceSeqNum", SqlDbType.Int, intSeqNum)
                db.AddInParameter(oCommand, "TargetCallID", SqlDbType.Int, _intSourceCallID)
                db.AddInParameter(oCommand, "TargetActionCount", SqlDbType.Int, intTargetActionCount)
                db.AddInParameter(oCommand, "TargetUpdateGUID", SqlDbType.NVarChar, _strTargetUpdateGUID)
                db.AddInParameter(oCommand, "TargetSysReplication", SqlDbType.Int, CInt(2 ^ intSiteID))
                db.AddOutParameter(oCommand, "RetVal", SqlDbType.Int, 4)

                Dim intRetVal As Integer = 0
                db.ExecuteNonQuery(oCommand)
                intRetVal = CInt(db.GetParameterValue(oCommand, "RetVal"))

                oCommand.Dispose()
                oCommand = Nothing
            End If
        Next

        dsAllAttachments.Dispose()
        dsAllAttachments = Nothing

        db = Nothing

        Return intFileCount

    End Function
    Public Function CalculateEscalationDate(ByVal intRelativeTo As Integer, ByVal intRelativeToValue As Integer, ByVal datTaskLoggedDate As Date, ByVal datTaskDueDate As Date) As Date

        Dim datLoggedDue As Date = Nothing

        ' Calculate the number of seconds either
        ' after the Task was Logged OR
        ' after the Task Due Date
        ' This determines the firing of the autoEscalation Rule
        Select Case intRelativeTo
            Case 3 ' After Task Logged
                datLoggedDue = DateAdd(DateInterval.Second, intRelativeToValue, datTaskLoggedDate)
            Case 4 ' After Due
                datLoggedDue = DateAdd(DateInterval.Second, intRelativeToValue, datTaskDueDate)
        End Select

        Return datLoggedDue

    End Function


    Public Function Get_TaskStatus(ByRef intActionStatusID As Integer) As String

        Dim strSQL As String = String.Empty
        Dim strTaskStatus As String = String.Empty

        ' Determine the Task Status
        strSQL = "SELECT ActionStatus FROM tbl_ActionStatus WHERE ActionStatusID = " & intActionStatusID.ToString

        Try
            Dim db As Database = New SqlDatabase(strConnect)
            Dim drTaskStatus As SqlDataReader = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

            If drTaskStatus.Read() = True Then
                If IsDBNull(drTaskStatus.Item("ActionStatus")) = False Then
                    strTaskStatus = CStr(drTaskStatus.Item("ActionStatus"))
                End If
            End If

            drTaskStatus.Close()
            drTaskStatus = Nothing

        Catch ex As Exception
            WriteToDebugLog(Now & " >> Failed to determine Task Status: " & ex.Source & " - " & ex.Message)
        Finally
            ' Do Nothing
        End Try

        Return strTaskStatus

    End Function

#Region "Process Message Content Functions"

    Public Function Get_FileType() As DataSet

        WriteToDebugLog(Now & " >> Populating the File Type dataset")
        Dim db As Database
        Dim dsFileType As New DataSet

        Try
            strSQL = "SELECT FileExtension, MimeType From tbl_FileTypes"
            db = New SqlDatabase(strConnect)
            dsFileType = db.ExecuteDataSet(CommandType.Text, strSQL)

            ' Name the table for easier reference
            dsFileType.Tables(0).TableName = "FileType"
        Catch
            WriteToDebugLog(Now & " >> Failed to load File Type DataSet")
        End Try

        Return dsFileType
    End Function

    Public Function CheckMimeType(ByVal MimeType As String) As String

        WriteToDebugLog("           Checking MimeType for Extension: " & MimeType)

        ' Set Variables
        Dim strFileExtension As String = String.Empty
        Dim intMimeCount As Integer = 0

        If objFileTypeDataSet.Tables("FileType").Rows.Count > 0 Then
            Dim intCount As Integer = 0
            For intCount = 0 To objFileTypeDataSet.Tables("FileType").Rows.Count - 1
                If IsDBNull(objFileTypeDataSet.Tables("FileType").Rows(intCount)("FileExtension")) = False Then
                    If IsDBNull(objFileTypeDataSet.Tables("FileType").Rows(intCount)("MimeType")) = False AndAlso CStr(objFileTypeDataSet.Tables("FileType").Rows(intCount)("MimeType")) = MimeType Then
                        intMimeCount = intMimeCount + 1
                        strFileExtension = CStr(objFileTypeDataSet.Tables("FileType").Rows(intCount)("FileExtension"))
                        strFileExtension = strFileExtension.ToLower
                    End If
                End If
            Next
        End If

        ' Check to make sure only 1 mimetype record exists
        ' if so return data else null string
        If intMimeCount > 1 Then
            strFileExtension = ""
        End If

        Return strFileExtension

    End Function

    Public Function CheckForScriptInjection(ByVal strMessageBody As String) As String

        ' Remove any <script>...</script> and <base> tags from the message body   
        Dim strTempMessageBody As String = strMessageBody
        Dim intStartIndex As Integer = -1
        Dim intEndIndex As Integer = -1
        Dim strReplacementText As String = String.Empty

        ' Remove Script tags
        Dim oRegExPattern As New Regex("(<script)", RegexOptions.IgnoreCase)
        For Each oMatch As Match In oRegExPattern.Matches(strTempMessageBody)
            ' Match positions start at 0, string functions start at 1
            intStartIndex = oMatch.Index() + 1
            intEndIndex = InStr(intStartIndex, strTempMessageBody, "</script>", CompareMethod.Text)
            If intEndIndex > 0 Then
                intEndIndex = intEndIndex + 9
                ' Strip out script inclusive of pointers
                strReplacementText = Mid(strTempMessageBody, intStartIndex, intEndIndex - intStartIndex)
                ' Replace the provided text with the empty string
                strMessageBody = Replace(strMessageBody, strReplacementText, "", 1, 1, CompareMethod.Text)
            End If
        Next

        ' Remove base tags
        oRegExPattern = New Regex("(<base)", RegexOptions.IgnoreCase)
        For Each oMatch As Match In oRegExPattern.Matches(strTempMessageBody)
            ' Match positions start at 0, string functions start at 1
            intStartIndex = oMatch.Index() + 1
            ' must find either </base> or <base ... />
            ' check for the three possible outcomes
            intEndIndex = InStr(intStartIndex, strTempMessageBody, "</base>", CompareMethod.Text) + 7
            If intEndIndex = 7 Then
                intEndIndex = InStr(intStartIndex, strTempMessageBody, "/>", CompareMethod.Text) + 2
            End If
            If intEndIndex = 2 Then
                intEndIndex = InStr(intStartIndex, strTempMessageBody, ">", CompareMethod.Text)
            End If
            If intEndIndex > 0 Then
                ' Strip out script inclusive of pointers
                strReplacementText = Mid(strTempMessageBody, intStartIndex, intEndIndex - intStartIndex)
                ' Replace the provided text with the empty string
                strMessageBody = Replace(strMessageBody, strReplacementText, "", 1, 1, CompareMethod.Text)
            End If
        Next

        Return strMessageBody

    End Function

#End Region


#End Region

#Region "helper Functions"

    Public Sub WriteToDebugLog(ByVal strMessage As String)
        ' If the Debug Log Filename is provided write the Message to the log file
        Try
            If Not strDebugLogFilename = "" Then
                AlreRen.belroLor.Library.Logging.WriteToLogFile(strDebugLogFilename, strMessage)
            End If
        Catch ex As Exception
            AlreRen.belroLor.Library.Logging.WriteToEventLog("Unable to write to log file... " & vbCrLf & _
            "Source: " & ex.Source & vbCrLf & "Error: " & ex.Message, _
            "VB.NET Application", EventLogEntryType.Error, "Application")
            blnCriticalError = True
            blnShutDown = True
            Shutdown()
        End Try
    End Sub



#End Region
    
End Class
