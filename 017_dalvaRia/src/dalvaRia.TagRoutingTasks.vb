' Turns tagged sections of an incoming email into tasks on a call, and lets the current thread's
' culture be switched. ApplyTagRoutingTasks works in two passes. First it reads the Task
' definitions under the TaskTags elements of the routing XML into an in-memory table. Then, for
' each definition whose start tag comes before its end tag in the email body, it loads the action
' template, fills a TaskDetails from it, works out a due date and five escalation dates, saves the
' task and its escalations, and adds the template's assets, sheets and forms, all keyed on the new
' task number. Class state such as strConnect, intSiteID, intRegionID, oSystemTools and
' oGlobalSettings supplies the connection and site values. ChangeCulture sets the thread culture,
' which governs how this same thread parses numbers from the XML and formats dates in the log.
Imports System.Threading
Imports System.IO.Compression

Imports System.Globalization
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl

Imports AlreRen.belroLor.Library
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Exchange.WebServices.Data

Partial Public Class dalvaRia

    ''' <summary>
    ''' Only reads oEmailCallDetails (its DateEntered and DueDate), even though it is ByRef. Nothing
    ''' is returned, and results are reported only through WriteToDebugLog. Any exception not caught
    ''' by an inner Try ends the whole run, so tags after the failing one are not processed.
    ''' </summary>
    Public Sub ApplyTagRoutingTasks(ByVal intCallID As Integer, ByVal strEmailBody As String, ByVal strXmlRouteData As String, ByRef oEmailCallDetails As CallDetails)

        Try

            Dim xdoc As New XmlDocument
            ' LoadXml throws on malformed XML, which goes straight to the outer Catch, so no tag
            ' is processed and only the debug log records it.
            xdoc.LoadXml(strXmlRouteData)

            Dim xNodes, xNode As XmlNodeList
            Dim xItem As XmlNode
            Dim strNode, strNodeValue, strAttribute As String
            Dim xAttributes As XmlAttributeCollection
            Dim xAttribute As XmlAttribute

            ' The DataSet and its single table only hold the parsed definitions between the parse
            ' pass and the match pass. The column names here must match those read back in the
            ' second loop.
            Dim dsTaskTags As New DataSet
            Dim dtTaskTags As New DataTable
            dtTaskTags.TableName = "TaskTags"
            dtTaskTags.Columns.Add("id", Type.GetType("System.Int32"))
            dtTaskTags.Columns.Add("TagStart", Type.GetType("System.String"))
            dtTaskTags.Columns.Add("TagEnd", Type.GetType("System.String"))
            dtTaskTags.Columns.Add("RepeaterStart", Type.GetType("System.String"))
            dtTaskTags.Columns.Add("RepeaterEnd", Type.GetType("System.String"))
            dtTaskTags.Columns.Add("TaskTemplate", Type.GetType("System.Int32"))
            dtTaskTags.Columns.Add("RelativeTo", Type.GetType("System.Int32"))
            dtTaskTags.Columns.Add("RelativeTime", Type.GetType("System.Int32"))

            dsTaskTags.Tables.Clear()
            dsTaskTags.Tables.Add(dtTaskTags)

            ' GetElementsByTagName searches the whole document with a case-sensitive name, so
            ' TaskTags elements at any depth are read and their definitions merged into one list
            ' in document order.
            xNodes = xdoc.GetElementsByTagName("TaskTags")
            For Each xTagsNode As XmlNode In xNodes
                xNode = xTagsNode.ChildNodes
                ' ChildNodes includes every node type, such as comments and text; only elements
                ' named Task reach the Case below, and all others are ignored.
                For Each xItem In xNode

                    Dim strSourceText As String = String.Empty
                    Dim strCodePageType As String = String.Empty

                    ' Upper-casing the element name makes Task, task and TASK all match, while the
                    ' child element and attribute names read below stay case-sensitive.
                    strNode = xItem.Name.ToUpper

                    Select Case strNode

                        Case "TASK"

                            ' Get id

                            Dim intNTaskId As Integer = 0

                            ' Only an attribute named exactly id counts. IsNumeric accepts
                            ' decimals and CInt rounds to even, so id="2.5" becomes 2 and id="3.5"
                            ' becomes 4. A number beyond Int32 range passes IsNumeric but makes
                            ' CInt throw into the outer Catch. Both calls follow the thread
                            ' culture, so the decimal separator depends on ChangeCulture.
                            xAttributes = xItem.Attributes
                            For Each xAttribute In xAttributes
                                If String.Compare(xAttribute.Name, "id") = 0 Then
                                    If IsNumeric(xAttribute.InnerXml.ToString) Then
                                        intNTaskId = CInt(xAttribute.InnerXml.ToString)
                                    Else
                                        intNTaskId = 0
                                    End If
                                End If
                            Next

                            Dim strNTagStart As String = String.Empty
                            Dim strNTagEnd As String = String.Empty

                            Dim strNRepeaterStart As String = String.Empty
                            Dim strNRepeaterEnd As String = String.Empty

                            Dim intNTaskTemplate As Integer = 0
                            Dim intNRelativeTo As Integer = 0
                            Dim intNRelativeTime As Integer = 0

                            Dim xFNode As XmlNode

                            ' Each missing child keeps its default of empty text or 0. InnerText
                            ' keeps surrounding whitespace, so spaces or line breaks around a tag
                            ' in the XML become part of the text searched for in the email.
                            xFNode = xItem.SelectSingleNode("TagStart")
                            If xFNode IsNot Nothing Then
                                strNTagStart = xFNode.InnerText
                            End If

                            xFNode = xItem.SelectSingleNode("TagEnd")
                            If xFNode IsNot Nothing Then
                                strNTagEnd = xFNode.InnerText
                            End If

                            xFNode = xItem.SelectSingleNode("RepeaterStart")
                            If xFNode IsNot Nothing Then
                                strNRepeaterStart = xFNode.InnerText
                            End If

                            xFNode = xItem.SelectSingleNode("RepeaterEnd")
                            If xFNode IsNot Nothing Then
                                strNRepeaterEnd = xFNode.InnerText
                            End If

                            ' A non-numeric or missing TaskTemplate stays 0, which later excludes
                            ' the whole definition.
                            xFNode = xItem.SelectSingleNode("TaskTemplate")
                            If xFNode IsNot Nothing Then
                                If IsNumeric(xFNode.InnerText) Then
                                    intNTaskTemplate = CInt(xFNode.InnerText)
                                End If
                            End If

                            ' The due-date rule lives in attributes of TaskDueDate, not in child
                            ' elements: relativeto selects the base date (1, 2 or 3 in the match
                            ' pass) and relativetime is the offset in seconds added to it.
                            xFNode = xItem.SelectSingleNode("TaskDueDate")
                            If xFNode IsNot Nothing Then
                                xAttributes = xFNode.Attributes
                                For Each xAttribute In xAttributes
                                    If String.Compare(xAttribute.Name, "relativeto") = 0 Then
                                        If IsNumeric(xAttribute.InnerXml.ToString) Then
                                            intNRelativeTo = CInt(xAttribute.InnerXml.ToString)
                                        Else
                                            intNRelativeTo = 0
                                        End If
                                    End If
                                    If String.Compare(xAttribute.Name, "relativetime") = 0 Then
                                        If IsNumeric(xAttribute.InnerXml.ToString) Then
                                            intNRelativeTime = CInt(xAttribute.InnerXml.ToString)
                                        Else
                                            intNRelativeTime = 0
                                        End If
                                    End If
                                Next
                                xAttribute = Nothing
                                xAttributes = Nothing
                            End If

                            ' A definition is kept only with a non-zero id, both tags, a non-zero
                            ' template and a non-zero relativeto; relativetime may be 0 and the
                            ' repeater tags may be empty. Definitions sharing an id are all kept,
                            ' and each can create its own task.
                            If intNTaskId <> 0 And strNTagStart <> "" And strNTagEnd <> "" And intNTaskTemplate <> 0 And intNRelativeTo <> 0 Then

                                Dim dsrNewRow As DataRow
                                ' Rows are added in document order, which is also the order in
                                ' which tasks are created below.
                                dsrNewRow = dsTaskTags.Tables(0).NewRow
                                dsrNewRow("id") = intNTaskId
                                dsrNewRow("TagStart") = strNTagStart
                                dsrNewRow("TagEnd") = strNTagEnd
                                dsrNewRow("RepeaterStart") = strNRepeaterStart
                                dsrNewRow("RepeaterEnd") = strNRepeaterEnd
                                dsrNewRow("TaskTemplate") = intNTaskTemplate
                                dsrNewRow("RelativeTo") = intNRelativeTo
                                dsrNewRow("RelativeTime") = intNRelativeTime
                                dsTaskTags.Tables(0).Rows.Add(dsrNewRow)

                            End If

                    End Select
                Next
            Next

            WriteToDebugLog(Now & " >> Checking email for Task tags (TagRoute)")
            WriteToDebugLog(Now & " >> Number of Task tags defined: " & dsTaskTags.Tables(0).Rows.Count.ToString)

            Dim intTaskId As Integer = 0
            Dim strTagStart As String = String.Empty
            Dim strTagEnd As String = String.Empty
            Dim strTagData As String = String.Empty
            Dim intTagStart As Integer = 0
            Dim intTagEnd As Integer = 0

            Dim strRepeaterStart As String = String.Empty
            Dim strRepeaterEnd As String = String.Empty
            Dim strRepeaterData As String = String.Empty
            Dim intRepeaterStart As Integer = 0
            Dim intRepeaterEnd As Integer = 0

            Dim intTaskTemplate As Integer = 0
            Dim intRelativeTo As Integer = 0
            Dim intRelativeTime As Integer = 0

            ' Declared outside the loop, so a RelativeTo value other than 1, 2 or 3 leaves the due
            ' date of the previously created task, or Date's default value if no task has been
            ' created yet.
            Dim dtTaskBaseDate As Date = Nothing

            Dim intTagCounter As Integer = 0

            For intTagCounter = 0 To dsTaskTags.Tables(0).Rows.Count - 1

                ' The parse pass sets all eight columns on every row, so none of these Item reads
                ' meets DBNull; each Object value is converted implicitly to String or Integer.
                strTagStart = dsTaskTags.Tables(0).Rows(intTagCounter).Item("TagStart")
                strTagEnd = dsTaskTags.Tables(0).Rows(intTagCounter).Item("TagEnd")

                ' InStr is 1-based, returns 0 when the text is not found and, with
                ' CompareMethod.Text, ignores case. Both tags are searched from the start of the
                ' body, so only the first occurrence of each counts. If the end tag also appears
                ' before the first start tag, the pair fails even when a later pair would match.
                intTagStart = InStr(strEmailBody, strTagStart, CompareMethod.Text)
                intTagEnd = InStr(strEmailBody, strTagEnd, CompareMethod.Text)

                strRepeaterStart = dsTaskTags.Tables(0).Rows(intTagCounter).Item("RepeaterStart")
                strRepeaterEnd = dsTaskTags.Tables(0).Rows(intTagCounter).Item("RepeaterEnd")

                ' An empty repeater tag is found at position 1 of any non-empty body, so both
                ' positions are 1, the start-before-end test fails and the repeater text stays
                ' empty.
                intRepeaterStart = InStr(strEmailBody, strRepeaterStart, CompareMethod.Text)
                intRepeaterEnd = InStr(strEmailBody, strRepeaterEnd, CompareMethod.Text)

                intTaskId = dsTaskTags.Tables(0).Rows(intTagCounter).Item("id")
                intTaskTemplate = dsTaskTags.Tables(0).Rows(intTagCounter).Item("TaskTemplate")
                intRelativeTo = dsTaskTags.Tables(0).Rows(intTagCounter).Item("RelativeTo")
                intRelativeTime = dsTaskTags.Tables(0).Rows(intTagCounter).Item("RelativeTime")

                ' The raw start position is compared here, before the tag length is added. If the
                ' end tag is found inside the start tag's own span, the length computed below goes
                ' negative, and Mid then throws into the outer Catch.
                If intTagStart > 0 And intTagEnd > 0 And intTagStart < intTagEnd Then

                    WriteToDebugLog(Now & " >> Detected Task request. Task id = " & intTaskId.ToString & ", Task Template = " & intTaskTemplate.ToString & ", RelativeTime = " & intRelativeTime.ToString)

                    ' Worked example: body "abc<T>hello</T>" with TagStart "<T>" and TagEnd "</T>"
                    ' gives positions 4 and 12. The start moves to 4+3=7, and Mid(body, 7, 12-7)
                    ' returns "hello", the text between the tags without the tags themselves.
                    intTagStart = intTagStart + strTagStart.Length
                    strTagData = Mid(strEmailBody, intTagStart, intTagEnd - intTagStart)

                    ' The repeater block is optional and independent of the task block. Its text
                    ' is cut out in the same way and replaces [TASK_TAG_REPEATER] in the
                    ' description.
                    If intRepeaterStart > 0 And intRepeaterEnd > 0 And intRepeaterStart < intRepeaterEnd Then
                        intRepeaterStart = intRepeaterStart + strRepeaterStart.Length
                        strRepeaterData = Mid(strEmailBody, intRepeaterStart, intRepeaterEnd - intRepeaterStart)
                    Else
                        strRepeaterData = ""
                    End If

                    Dim strActionDescription As String = String.Empty

                    Dim oActionTemplate As New ActionTemplateDetails
                    oActionTemplate.ConnectionString = strConnect
                    oActionTemplate.TemplateID = intTaskTemplate

                    ' GetActionTemplateDetails loads the template by TemplateID over strConnect.
                    ' When it does not return True, no task is created and only a log line records
                    ' the template id.
                    If oActionTemplate.GetActionTemplateDetails() = True Then

                        WriteToDebugLog(Now & " >> Log New Task")
                        ' The new task number is obtained before anything is saved, and every
                        ' later step (save, escalations, attachments, notification, assets,
                        ' sheets, forms) refers to it through oTaskDetails.TaskID.
                        Dim intNewTaskID As Integer = oSystemTools.Get_NewTask(oGlobalSettings.UseMasterCounters)
                        Dim oTaskDetails As New TaskDetails
                        oTaskDetails.ConnectionString = strConnect
                        oTaskDetails.SiteID = intSiteID
                        oTaskDetails.TaskID = intNewTaskID
                        ' RecordID and RecordTypeID link the new task to the incoming call.
                        oTaskDetails.RecordID = intCallID
                        oTaskDetails.RecordTypeID = RECORDTYPE.Call ' Calls
                        oTaskDetails.HDUserID = 1

                        oTaskDetails.ActionTypeID = oActionTemplate.ActionTypeID
                        oTaskDetails.ActionStatusID = oActionTemplate.ActionStatusID
                        oTaskDetails.PercentComplete = oActionTemplate.PercentComplete
                        oTaskDetails.RiskID = oActionTemplate.RiskID

                        oTaskDetails.ActionCustom1ID = oActionTemplate.ActionCustom1ID
                        oTaskDetails.ActionCustom2ID = oActionTemplate.ActionCustom2ID
                        oTaskDetails.ActionCustom3ID = oActionTemplate.ActionCustom3ID
                        oTaskDetails.ActionCheck1 = oActionTemplate.ActionCheck1

                        oTaskDetails.ActionTitle = oActionTemplate.ActionTitle

                        ' Placeholders in the template description are replaced with text cut from
                        ' the email, repeater first and then details. Replace is case-sensitive by
                        ' default, so other spellings stay as they are. Because the repeater text
                        ' goes in first, a literal [TASK_TAG_DETAILS] inside it is also replaced
                        ' by the tag text.
                        strActionDescription = oActionTemplate.ActionDescription
                        strActionDescription = Replace(strActionDescription, "[TASK_TAG_REPEATER]", strRepeaterData)
                        strActionDescription = Replace(strActionDescription, "[TASK_TAG_DETAILS]", strTagData)
                        oTaskDetails.ActionDescription = strActionDescription

                        oTaskDetails.Notes = oActionTemplate.Notes
                        oTaskDetails.Resolution = oActionTemplate.Resolution
                        ' DateEntered and LastUpdated come from two separate Now() calls, so they
                        ' can differ by a moment.
                        oTaskDetails.DateEntered = Now()
                        oTaskDetails.LastUpdated = Now()

                        oTaskDetails.AssignedToContactID = oActionTemplate.AssignedToContactID
                        oTaskDetails.AssignedToContactIDGUID = oActionTemplate.AssignedToContactIDGUID
                        oTaskDetails.AssignedToCompanyID = oActionTemplate.AssignedToCompanyID
                        oTaskDetails.AssignedToCompanyIDGUID = oActionTemplate.AssignedToCompanyIDGUID
                        oTaskDetails.AssignedToCompanyName = oActionTemplate.AssignedToCompanyName
                        oTaskDetails.AssignedToFirstName = oActionTemplate.AssignedToFirstName
                        oTaskDetails.AssignedToLastName = oActionTemplate.AssignedToLastName
                        oTaskDetails.AssignedToEmail = oActionTemplate.AssignedToEmail
                        oTaskDetails.AssignedToPhone = oActionTemplate.AssignedToPhone
                        oTaskDetails.AssignedToComputer = oActionTemplate.AssignedToComputer
                        oTaskDetails.AssignedToDivision = oActionTemplate.AssignedToDivision
                        oTaskDetails.AssignedToDepartment = oActionTemplate.AssignedToDepartment
                        oTaskDetails.AssignedToLocation = oActionTemplate.AssignedToLocation
                        oTaskDetails.AssignedToUsername = oActionTemplate.AssignedToUsername

                        ' The due date is the chosen base plus RelativeTime seconds. For example,
                        ' RelativeTo 1 with RelativeTime 3600 and a call logged at 10:00 gives
                        ' 11:00, and RelativeTo 3 with RelativeTime -900 gives a quarter of an
                        ' hour before now.
                        Select Case intRelativeTo
                            Case 1 ' Date Call Logged
                                dtTaskBaseDate = DateAdd(DateInterval.Second, intRelativeTime, oEmailCallDetails.DateEntered)
                            Case 2 ' Call Due Date
                                dtTaskBaseDate = DateAdd(DateInterval.Second, intRelativeTime, oEmailCallDetails.DueDate)
                            Case 3 ' Date Now
                                dtTaskBaseDate = DateAdd(DateInterval.Second, intRelativeTime, Now())
                        End Select

                        ' In a custom format pattern, "/" is the current culture's date separator,
                        ' so the logged text depends on the thread culture set by ChangeCulture.
                        WriteToDebugLog(Now & " >> TaskDueDate: " & Format(dtTaskBaseDate, "dd/MM/yyyy HH:mm:ss"))

                        oTaskDetails.DueDate = dtTaskBaseDate

                        Dim strProcess As String = String.Empty

                        Dim strSQL As String = String.Empty

                        Dim intTrigger1RelTo As Integer = 0
                        Dim intTrigger2RelTo As Integer = 0
                        Dim intTrigger3RelTo As Integer = 0
                        Dim intTrigger4RelTo As Integer = 0
                        Dim intTrigger5RelTo As Integer = 0

                        Dim intTrigger1RelTime As Integer = 0
                        Dim intTrigger2RelTime As Integer = 0
                        Dim intTrigger3RelTime As Integer = 0
                        Dim intTrigger4RelTime As Integer = 0
                        Dim intTrigger5RelTime As Integer = 0

                        Dim strEmail1Recipients As String = String.Empty
                        Dim strEmail2Recipients As String = String.Empty
                        Dim strEmail3Recipients As String = String.Empty
                        Dim strEmail4Recipients As String = String.Empty
                        Dim strEmail5Recipients As String = String.Empty

                        Dim datEscDate1 As Date = Nothing
                        Dim datEscDate2 As Date = Nothing
                        Dim datEscDate3 As Date = Nothing
                        Dim datEscDate4 As Date = Nothing
                        Dim datEscDate5 As Date = Nothing

                        ' The reader below is closed right after the first row is read, so it is
                        ' not held open through the rest of the task creation.
                        Dim db As Database = New SqlDatabase(strConnect)
                        Dim dr As SqlDataReader

                        ' Update Escalation;
                        strSQL = "SELECT Trigger1RelativeTo, Trigger1RelativeTime, Recipients1, Trigger2RelativeTo, Trigger2RelativeTime, Recipients2, Trigger3RelativeTo, Trigger3RelativeTime, Recipients3, Trigger4RelativeTo, Trigger4RelativeTime, Recipients4, Trigger5RelativeTo, Trigger5RelativeTime, Recipients5 " & _
                            "FROM tbl_ActionTemplatesEscalations " & _
                            "WHERE TemplateID = " & intTaskTemplate.ToString
                        ' Only the first row for the template is read. If there is none, all five
                        ' triggers keep relative-to and time values of 0 and empty recipients, and
                        ' those zeros are still passed to CalculateEscalationDate.
                        dr = db.ExecuteReader(CommandType.Text, strSQL)

                        If dr.Read() Then

                            ' Each of the fifteen columns is mapped the same way: DBNull becomes 0
                            ' or an empty string, and any other value is converted with CInt or
                            ' assigned as text.
                            If IsDBNull(dr("Trigger1RelativeTo")) = False Then
                                intTrigger1RelTo = CInt(dr("Trigger1RelativeTo"))
                            Else
                                intTrigger1RelTo = 0
                            End If

                            If IsDBNull(dr("Trigger1RelativeTime")) = False Then
                                intTrigger1RelTime = CInt(dr("Trigger1RelativeTime"))
                            Else
                                intTrigger1RelTime = 0
                            End If

                            If IsDBNull(dr("Recipients1")) = False Then
                                strEmail1Recipients = dr("Recipients1")
                            Else
                                strEmail1Recipients = ""
                            End If

                            If IsDBNull(dr("Trigger2RelativeTo")) = False Then
                                intTrigger2RelTo = CInt(dr("Trigger2RelativeTo"))
                            Else
                                intTrigger2RelTo = 0
                            End If

                            If IsDBNull(dr("Trigger2RelativeTime")) = False Then
                                intTrigger2RelTime = CInt(dr("Trigger2RelativeTime"))
                            Else
                                intTrigger2RelTime = 0
                            End If

                            If IsDBNull(dr("Recipients2")) = False Then
                                strEmail2Recipients = dr("Recipients2")
                            Else
                                strEmail2Recipients = ""
                            End If

                            If IsDBNull(dr("Trigger3RelativeTo")) = False Then
                                intTrigger3RelTo = CInt(dr("Trigger3RelativeTo"))
                            Else
                                intTrigger3RelTo = 0
                            End If

                            If IsDBNull(dr("Trigger3RelativeTime")) = False Then
                                intTrigger3RelTime = CInt(dr("Trigger3RelativeTime"))
                            Else
                                intTrigger3RelTime = 0
                            End If

                            If IsDBNull(dr("Recipients3")) = False Then
                                strEmail3Recipients = dr("Recipients3")
                            Else
                                strEmail3Recipients = ""
                            End If

                            If IsDBNull(dr("Trigger4RelativeTo")) = False Then
                                intTrigger4RelTo = CInt(dr("Trigger4RelativeTo"))
                            Else
                                intTrigger4RelTo = 0
                            End If

                            If IsDBNull(dr("Trigger4RelativeTime")) = False Then
                                intTrigger4RelTime = CInt(dr("Trigger4RelativeTime"))
                            Else
                                intTrigger4RelTime = 0
                            End If

                            If IsDBNull(dr("Recipients4")) = False Then
                                strEmail4Recipients = dr("Recipients4")
                            Else
                                strEmail4Recipients = ""
                            End If

                            If IsDBNull(dr("Trigger5RelativeTo")) = False Then
                                intTrigger5RelTo = CInt(dr("Trigger5RelativeTo"))
                            Else
                                intTrigger5RelTo = 0
                            End If

                            If IsDBNull(dr("Trigger5RelativeTime")) = False Then
                                intTrigger5RelTime = CInt(dr("Trigger5RelativeTime"))
                            Else
                                intTrigger5RelTime = 0
                            End If

                            If IsDBNull(dr("Recipients5")) = False Then
                                strEmail5Recipients = dr("Recipients5")
                            Else
                                strEmail5Recipients = ""
                            End If

                        End If
                        dr.Close()
                        dr = Nothing

                        datEscDate1 = Nothing
                        datEscDate2 = Nothing
                        datEscDate3 = Nothing
                        datEscDate4 = Nothing
                        datEscDate5 = Nothing

                        ' Each trigger passes its own rule (a relative-to code and a number of
                        ' seconds) together with two candidate bases: the current time and the
                        ' task due date worked out above. Which base a rule uses is decided inside
                        ' CalculateEscalationDate.
                        datEscDate1 = Me.CalculateEscalationDate(intTrigger1RelTo, intTrigger1RelTime, Now(), dtTaskBaseDate)
                        datEscDate2 = Me.CalculateEscalationDate(intTrigger2RelTo, intTrigger2RelTime, Now(), dtTaskBaseDate)
                        datEscDate3 = Me.CalculateEscalationDate(intTrigger3RelTo, intTrigger3RelTime, Now(), dtTaskBaseDate)
                        datEscDate4 = Me.CalculateEscalationDate(intTrigger4RelTo, intTrigger4RelTime, Now(), dtTaskBaseDate)
                        datEscDate5 = Me.CalculateEscalationDate(intTrigger5RelTo, intTrigger5RelTime, Now(), dtTaskBaseDate)

                        oTaskDetails.Trigger1 = datEscDate1
                        oTaskDetails.Trigger2 = datEscDate2
                        oTaskDetails.Trigger3 = datEscDate3
                        oTaskDetails.Trigger4 = datEscDate4
                        oTaskDetails.Trigger5 = datEscDate5

                        oTaskDetails.Recipients1 = strEmail1Recipients
                        oTaskDetails.Recipients2 = strEmail2Recipients
                        oTaskDetails.Recipients3 = strEmail3Recipients
                        oTaskDetails.Recipients4 = strEmail4Recipients
                        oTaskDetails.Recipients5 = strEmail5Recipients

                        ' SetTaskDetails runs before SetTaskEscalations, and both run before the
                        ' attachment, notification, asset, sheet and form steps that refer to the
                        ' same TaskID.
                        oTaskDetails.SetTaskDetails()
                        oTaskDetails.SetTaskEscalations()

                        ' Copy attachments associated with the incoming record to this Task.

                        oTaskDetails.IsActionAttachmentsLog(intTaskId, intCallID, RecordType.CallLog)
                        ' A return value above 0 is logged as success. Either way, processing goes
                        ' on to the assets.
                        If Me.CreateTaskNotification(oTaskDetails, 1, False) > 0 Then
                            WriteToDebugLog(Now & " >> Task notification created")
                        Else
                            WriteToDebugLog(Now & " >> Failed to create Task notification")
                        End If

                        ' Add Assets associated with the Task template

                        WriteToDebugLog(Now & " >> Checking For Task Template Assets")

                        Dim dsTaskTemplateAssets As New DataSet

                        ' Tables.Count is checked before Tables(0) is read; a DataSet with no
                        ' table is logged as having no assets.
                        dsTaskTemplateAssets = Get_RecordTemplateAssets(intTaskTemplate, RecordType.TaskLog)

                        If dsTaskTemplateAssets.Tables.Count <> 0 Then

                            WriteToDebugLog(Now & " >> No. Of Task Assets: " & dsTaskTemplateAssets.Tables(0).Rows.Count.ToString)

                            Dim intTaskTemplateAssetCounter As Integer = 0
                            Dim intTaskTemplateAssetTemplateID As Integer = 0

                            Dim oAsset As New VersaAssetDetails
                            oAsset.ConnectionString = strConnect

                            ' Rows with a DBNull AssetID are skipped. Each add runs in its own
                            ' Try, so one failing asset is logged and the remaining ones are still
                            ' added. A single oAsset object is reused for every row.
                            For intTaskTemplateAssetCounter = 0 To dsTaskTemplateAssets.Tables(0).Rows.Count - 1

                                If IsDBNull(dsTaskTemplateAssets.Tables(0).Rows(intTaskTemplateAssetCounter).Item("AssetID")) = False Then
                                    intTaskTemplateAssetTemplateID = CInt(dsTaskTemplateAssets.Tables(0).Rows(intTaskTemplateAssetCounter).Item("AssetID"))
                                    Try
                                        oAsset.AddAssetToRecord(oTaskDetails.TaskID, RecordType.TaskLog, intTaskTemplateAssetTemplateID, intSiteID)
                                    Catch ex As Exception
                                        WriteToDebugLog(Now & " >> Failed to add Asset to Task: " & ex.Source & " - " & ex.Message)
                                    End Try
                                End If

                            Next
                            oAsset = Nothing

                        Else
                            WriteToDebugLog(Now & " >> No Task Assets")
                        End If

                        ' Disposed whether or not the DataSet had tables.
                        dsTaskTemplateAssets.Dispose()
                        dsTaskTemplateAssets = Nothing

                        ' Add Sheets associated with the Task template

                        WriteToDebugLog(Now & " >> Checking For Task Template Sheets")

                        Dim dsTaskTemplateSheets As New DataSet

                        ' Same pattern as the assets: a DataSet without tables means no sheets.
                        dsTaskTemplateSheets = Get_RecordTemplateSheets(intTaskTemplate, RecordType.TaskLog)

                        If dsTaskTemplateSheets.Tables.Count <> 0 Then
                            WriteToDebugLog(Now & " >> No. Of Task Sheets: " & dsTaskTemplateSheets.Tables(0).Rows.Count.ToString)

                            Dim intTaskTemplateSheetCounter As Integer = 0
                            Dim intTaskSheetTemplateID As Integer = 0
                            Dim intTaskTemplateSheetInstanceID As Integer = 0

                            Dim oSheetTemplate As New versaSheetTemplateDetails
                            oSheetTemplate.ConnectionString = strConnect

                            For intTaskTemplateSheetCounter = 0 To dsTaskTemplateSheets.Tables(0).Rows.Count - 1

                                ' Both ids are reset for each row, so a null value in one row
                                ' cannot carry over the previous row's number.
                                intTaskSheetTemplateID = 0
                                intTaskTemplateSheetInstanceID = 0

                                If IsDBNull(dsTaskTemplateSheets.Tables(0).Rows(intTaskTemplateSheetCounter).Item("SheetTemplateID")) = False Then
                                    intTaskSheetTemplateID = CInt(dsTaskTemplateSheets.Tables(0).Rows(intTaskTemplateSheetCounter).Item("SheetTemplateID"))
                                End If

                                If IsDBNull(dsTaskTemplateSheets.Tables(0).Rows(intTaskTemplateSheetCounter).Item("InstanceID")) = False Then
                                    intTaskTemplateSheetInstanceID = CInt(dsTaskTemplateSheets.Tables(0).Rows(intTaskTemplateSheetCounter).Item("InstanceID"))
                                End If

                                ' A sheet is added only when both ids are non-zero. The instance
                                ' id only gates the add; Add_Sheet receives the sheet template id,
                                ' 0, 1 and the class's intRegionID.
                                If intTaskSheetTemplateID <> 0 And intTaskTemplateSheetInstanceID <> 0 Then

                                    Try
                                        ' Each sheet uses a new versaSheetDetails inside its own
                                        ' Try, so a failure is logged and the loop continues.
                                        Dim oTaskSheets As New versaSheetDetails
                                        oTaskSheets.ConnectionString = strConnect
                                        oTaskSheets.Add_Sheet(oTaskDetails.TaskID, RecordType.TaskLog, intTaskSheetTemplateID, 0, 1, intRegionID)
                                    Catch ex As Exception
                                        WriteToDebugLog(Now & " >> Failed to add Sheet to Task: " & ex.Source & " - " & ex.Message)
                                    End Try

                                End If

                            Next
                        Else
                            WriteToDebugLog(Now & " >> No Task Sheets")
                        End If

                        dsTaskTemplateSheets.Dispose()
                        dsTaskTemplateSheets = Nothing

                        ' Add Forms associated with the Task template
                        WriteToDebugLog(Now & " >> Checking For Task Template Forms")

                        Dim dsTaskTemplateForms As New DataSet
                        dsTaskTemplateForms = Get_RecordTemplateForms(intTaskTemplate, RecordType.TaskLog)

                        If dsTaskTemplateForms.Tables.Count <> 0 Then

                            WriteToDebugLog(Now & " >> No. Of Task Forms: " & dsTaskTemplateForms.Tables(0).Rows.Count.ToString)
                            Dim intTaskTemplateFormCounter As Integer = 0
                            Dim intTaskFormTemplateID As Integer = 0

                            For intTaskTemplateFormCounter = 0 To dsTaskTemplateForms.Tables(0).Rows.Count - 1

                                intTaskFormTemplateID = 0

                                ' Rows with a DBNull FormID are skipped. There is no per-row Try
                                ' here, so an exception from AddFormToRecord reaches the outer
                                ' Catch and ends processing of the remaining forms and of any
                                ' later tags.
                                If IsDBNull(dsTaskTemplateForms.Tables(0).Rows(intTaskTemplateFormCounter).Item("FormID")) = False Then
                                    intTaskFormTemplateID = CInt(dsTaskTemplateForms.Tables(0).Rows(intTaskTemplateFormCounter).Item("FormID"))
                                    Me.AddFormToRecord(oTaskDetails.TaskID, RecordType.TaskLog, intTaskFormTemplateID)
                                End If

                            Next
                        Else
                            WriteToDebugLog(Now & " >> No Task Forms")
                        End If

                        dsTaskTemplateForms.Dispose()
                        dsTaskTemplateForms = Nothing

                        oTaskDetails = Nothing

                    Else
                        WriteToDebugLog(Now & " >> Invalid Task Template (TemplateId = " & intTaskTemplate.ToString & ")")
                    End If
                    oActionTemplate = Nothing

                Else
                    ' Logged when the start/end pair is missing or out of order; later definitions
                    ' can still match.
                    WriteToDebugLog(Now & " >> Task id = " & intTaskId.ToString & " was not detected")
                End If

            Next

            ' Disposal happens only on the normal path, because an exception jumps past it to the
            ' Catch.
            dtTaskTags.Dispose()
            dtTaskTags = Nothing

            dsTaskTags.Dispose()
            dsTaskTags = Nothing

        Catch ex As Exception
            ' Only the message and source are logged, and no exception escapes this method.
            WriteToDebugLog(Now & " >> Error in ApplyTagRoutingTasks " & ex.Message & " - " & ex.Source)
        End Try

    End Sub

    ''' <summary>
    ''' Sets both the formatting culture and the UI culture of the calling thread, so later number
    ''' parsing and date formatting on that thread follow it. It always returns True, so callers
    ''' learn of a failure only through strCultureError, which is cleared before each attempt and
    ''' filled on failure. An empty culture name changes nothing and leaves strCultureError as it
    ''' was.
    ''' </summary>
    Public Function ChangeCulture(ByVal strCulture As String) As Boolean

        ' TO change culture
        ' =================

        ' * Create new instance of the culture info for the selected culture
        ' * Associates this culture with the current thread
        If strCulture <> "" Then

            strCultureError = ""

            Try
                ' Passing False for useUserOverride makes the culture use its standard settings
                ' instead of any user overrides in the operating system. An unknown name makes the
                ' constructor throw before the first assignment, so the thread keeps its previous
                ' culture.
                System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo(strCulture, False)
                System.Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo(strCulture, False)
            Catch ex As Exception
                strCultureError = ex.Source & " - " & ex.Message & " - " & ex.StackTrace
            End Try

        End If

        Return True

    End Function

End Class
