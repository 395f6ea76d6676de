' Supports routing of incoming messages. ReCalcDueDateFromStalledDate moves a due date forward by
' the time passed since a record's latest audit entry of a fixed ActionID. Get_QueueIDByAddress
' and Get_CountQueueIDByAddress match a recipient address against the PrimaryAddress column of a
' queue DataSet. ApplyCustomRoutingRules loads the active rules and their conditions in one query
' and tests each condition with CheckRoutingCondition. It judges each rule with
' RoutingRuleConditionStatus, and RoutingRuleRoute copies the first fully matching rule's targets
' into the caller's ByRef variables. Queries use the shared strConnect, and every failure is
' written through WriteToDebugLog rather than thrown.
Imports Parse.Mime
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports SR = AlreRen.belroLor.Library
Imports AlreRen.belroLor.Library

Partial Public Class dalvaRia

#Region "General Functions"

#Region "Stalled Due Date"

    ''' <summary>
    ''' Returns the due date shifted by the time elapsed since the record's newest audit row of the
    ''' ActionID chosen per record type. For example, a due date of 10:00, an audit ActionDate of
    ''' 08:00 and Now of 09:30 give 5400 seconds, so the result is 11:30. With no row, a null
    ''' ActionDate or any error, the result is Nothing, the default Date value, so callers must test
    ''' for it.
    ''' </summary>
    Public Function ReCalcDueDateFromStalledDate(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal datDueDate As Date) As Date
        Dim datNewDate As Date = Nothing
        Dim datStalledDate As Date = Nothing

        ' Only the three listed record types assign the strSQL declared outside this method; any
        ' other value leaves whatever text it already holds.
        Select Case intRecordTypeID
            Case RECORDTYPE.Call
                strSQL = "SELECT TOP 1 ActionDate FROM tbl_CallAudit " & _
                         "WHERE CallID = " & intRecordID.ToString & " AND ActionID = 17 ORDER BY ActionDate DESC"
            Case RECORDTYPE.Problem
                strSQL = "SELECT TOP 1 ActionDate FROM tbl_ProblemAudit " & _
                         "WHERE ProblemID = " & intRecordID.ToString & " AND ActionID = 130 ORDER BY ActionDate DESC"
            Case RECORDTYPE.ChangeRequest
                strSQL = "SELECT TOP 1 ActionDate FROM tbl_ChangeRequestAudit " & _
                         "WHERE ChangeRequestID = " & intRecordID.ToString & " AND ActionID = 239 ORDER BY ActionDate DESC"
        End Select

        Try
            Dim db As Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
            Dim drFields As SqlDataReader = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

            datNewDate = Nothing

            ' Only the first row is read. The query's ORDER BY ActionDate DESC makes that the
            ' latest matching audit entry.
            If drFields.Read = True Then
                If Not IsDBNull(drFields("ActionDate")) Then
                    datStalledDate = CDate(drFields("ActionDate"))
                    ' The gap is measured in whole seconds from the audit date to Now and added to
                    ' the passed due date. A later audit date gives a smaller shift, and an audit
                    ' date after Now moves the due date earlier.
                    datNewDate = DateAdd(DateInterval.Second, DateDiff(DateInterval.Second, datStalledDate, Now), datDueDate)
                    WriteToDebugLog(Now & " >> " & "Stalled Date: " & datStalledDate.ToString)
                    WriteToDebugLog(Now & " >> " & "New Due Date: " & datNewDate.ToString)
                End If
            End If

            ' Close releases the reader's connection. It is skipped when an exception is raised
            ' after ExecuteReader.
            drFields.Close()
            drFields = Nothing
        Catch ex As Exception
            WriteToDebugLog(Now & " >> " & "Failed to Recalculate Due Date From Stalled Date: " & ex.Source & " - " & ex.Message)
        End Try

        Return datNewDate
    End Function

#End Region

#Region "Determine Address Details"

    ''' <summary>
    ''' Returns the row index, not a queue ID, of the first row in table 0 whose address matches
    ''' strRecipientEmail, ignoring case. It returns -1 when no row matches or the table is empty.
    ''' Rows with a null PrimaryAddress are skipped.
    ''' </summary>
    Public Function Get_QueueIDByAddress(ByVal dsQueueDetails As DataSet, ByVal strRecipientEmail As String) As Integer
        Dim intCount As Integer
        Dim intQueueIndex As Integer = -1
        Dim intStartPos As Integer
        Dim intLength As Integer
        Dim strPrimaryAddress As String

        For intCount = 0 To (dsQueueDetails.Tables(0).Rows.Count - 1)
            If Not IsDBNull(dsQueueDetails.Tables(0).Rows(intCount)("PrimaryAddress")) Then
                strPrimaryAddress = CStr(dsQueueDetails.Tables(0).Rows(intCount)("PrimaryAddress"))
                intStartPos = InStr(strPrimaryAddress, "<") 'get email address between "<>"
                intLength = InStr(strPrimaryAddress, ">")
                ' InStr returns 0 when a character is absent, and Nothing equals 0 for Integer, so
                ' the address is narrowed only when both brackets are present. Otherwise the whole
                ' stored value is compared.
                If intStartPos <> Nothing And intLength <> Nothing Then
                    intLength = intLength - (intStartPos + 1)
                    strPrimaryAddress = (Trim(Mid(strPrimaryAddress, intStartPos + 1, intLength)))
                End If
                ' Only the stored value is reduced to its bracketed part. strRecipientEmail is
                ' compared exactly as passed, apart from case.
                If strPrimaryAddress.ToLower = strRecipientEmail.ToLower Then
                    intQueueIndex = intCount
                    Exit For
                End If
            End If
        Next

        Return intQueueIndex

    End Function

    ''' <summary>
    ''' Uses the same address extraction and comparison as Get_QueueIDByAddress, but scans every row
    ''' and returns how many match. A result above 1 means several rows share the address, and 0
    ''' means none.
    ''' </summary>
    Public Function Get_CountQueueIDByAddress(ByVal dsQueueDetails As DataSet, ByVal strRecipientEmail As String) As Integer
        Dim intCount As Integer
        Dim intQueueCount As Integer = 0
        Dim intStartPos As Integer
        Dim intLength As Integer
        Dim strPrimaryAddress As String

        For intCount = 0 To (dsQueueDetails.Tables(0).Rows.Count - 1)
            If Not IsDBNull(dsQueueDetails.Tables(0).Rows(intCount)("PrimaryAddress")) Then
                strPrimaryAddress = CStr(dsQueueDetails.Tables(0).Rows(intCount)("PrimaryAddress"))
                intStartPos = InStr(strPrimaryAddress, "<") 'get email address between "<>"
                intLength = InStr(strPrimaryAddress, ">")
                If intStartPos <> Nothing And intLength <> Nothing Then
                    intLength = intLength - (intStartPos + 1)
                    strPrimaryAddress = (Trim(Mid(strPrimaryAddress, intStartPos + 1, intLength)))
                End If
                If strPrimaryAddress.ToLower = strRecipientEmail.ToLower Then
                    intQueueCount = intQueueCount + 1
                End If
            End If
        Next

        Return intQueueCount

    End Function

#End Region

#Region "Custom Routing Rules"
    ''' <summary>
    ''' Finds the first active rule whose conditions all hold for the message's To, From and Subject
    ''' text. It returns True and fills the ByRef outputs through RoutingRuleRoute when one is
    ''' found. Outputs are left untouched when no rule matches, and the result is False on any
    ''' error.
    ''' </summary>
    Public Function ApplyCustomRoutingRules( _
    ByVal strFrom As String, _
    ByVal strAvailableTo As String, _
    ByVal strSubject As String, _
    ByRef strRuleName As String, _
    ByRef intRouteQueueID As Integer, _
    ByRef intRouteGroupID As Integer, _
    ByRef intRouteUserID As Integer, _
    ByRef intRouteKey1 As Integer, _
    ByRef intRouteKey2 As Integer, _
    ByRef intRouteKey3 As Integer, _
    ByRef intRouteCallTypeID As Integer, _
    ByRef intRoutePriorityID As Integer, _
    ByRef intRouteUrgencyID As Integer, _
    ByRef intRouteRiskID As Integer, _
    ByRef intRouteProductTypeID As Integer, _
    ByRef intRouteProductID As Integer, _
    ByRef intRouteImpactID As Integer, _
    ByRef intRouteServiceAreaID As Integer, _
    ByRef intRouteSymptomCodeID As Integer, _
    ByRef intRouteCauseCodeID As Integer, _
    ByRef blnRouteOpenConfirmation As Boolean _
    ) As Boolean
        Dim dsRoutingRules As DataSet = New DataSet
        Dim intCount As Integer = 0
        ' RuleID of the row being read; intCurrentRule holds the RuleID of the group being
        ' counted, with 0 meaning no group started yet.
        Dim intCurrentRuleID As Integer = 0
        Dim intCurrentRuleTypeID As Integer = 0
        ' Index of a row belonging to the winning rule. Any row of that rule serves, because every
        ' row repeats the rule-level columns.
        Dim intCheckRuleIndex As Integer = 0
        Dim strCheckRuleData As String = String.Empty
        Dim strSourceData As String = String.Empty
        Dim intCurrentRule As Integer = 0
        Dim intCountConditions As Integer = 0
        Dim intCountMetConditions As Integer = 0
        Dim blnRuleFound As Boolean = False
        Dim strSQL As String = String.Empty

        Try
            ' This returns one row per condition, and every row repeats the rule-level columns.
            ' The loop needs all rows of one rule to be adjacent. Ordering by RuleOrder and then
            ' RuleID keeps them together, also when rules share a RuleOrder.
            strSQL = "SELECT tbl_RoutingRules.RuleID, tbl_RoutingRules.RuleName, tbl_RoutingRules.TemplateID, tbl_RoutingRules.QueueID, tbl_RoutingRules.GroupID, tbl_RoutingRules.UserID, tbl_RoutingRules.Key1, tbl_RoutingRules.Key2, tbl_RoutingRules.Key3, tbl_RoutingRules.CallTypeID, " & _
                    "tbl_RoutingRules.PriorityID, tbl_RoutingRules.UrgencyID, tbl_RoutingRules.RiskID, tbl_RoutingRules.ProductTypeID, tbl_RoutingRules.ProductID, tbl_RoutingRules.ImpactID, tbl_RoutingRules.ServiceAreaID, tbl_RoutingRules.SymptomCodeID, tbl_RoutingRules.CauseCodeID, tbl_RoutingRules.OpenConfirmation, tbl_RoutingRuleTypeData.RuleTypeID, tbl_RoutingRuleTypeData.RuleData " & _
                    "FROM tbl_RoutingRules LEFT OUTER JOIN " & _
                    "tbl_CallTemplates ON tbl_CallTemplates.TemplateID = tbl_RoutingRules.TemplateID INNER JOIN " & _
                    "tbl_Queues ON ((tbl_Queues.QueueID = tbl_RoutingRules.QueueID AND tbl_Queues.QueueStatus = 1) OR " & _
                    "(tbl_Queues.QueueID = tbl_CallTemplates.QueueID AND tbl_Queues.QueueStatus = 1)) INNER JOIN " & _
                    "tbl_RoutingRuleTypeData ON tbl_RoutingRules.RuleID = tbl_RoutingRuleTypeData.RuleID INNER JOIN " & _
                    "tbl_RoutingRuleTypes ON tbl_RoutingRuleTypeData.RuleTypeID = tbl_RoutingRuleTypes.RuleTypeID " & _
                    "WHERE (tbl_RoutingRules.Status = 1) AND (tbl_RoutingRuleTypes.Status = 1) " & _
                    "ORDER BY tbl_RoutingRules.RuleOrder, tbl_RoutingRules.RuleID, tbl_RoutingRuleTypeData.RuleTypeID"

            Dim db As Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
            dsRoutingRules = db.ExecuteDataSet(CommandType.Text, strSQL)

            dsRoutingRules.Tables(0).TableName = "RoutingRules"

            ' Rows are consumed as runs of one RuleID. A rule is judged when the next rule's first
            ' row arrives, or at the final row.
            For intCount = 0 To dsRoutingRules.Tables(0).Rows.Count - 1
                ' A row with a null RuleID is ignored entirely and counts toward no rule.
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intCount)("RuleID")) Then
                    intCurrentRuleID = CInt(dsRoutingRules.Tables(0).Rows(intCount)("RuleID"))

                    ' Example rows of rule 5 (two conditions) then rule 7 (one condition): at row
                    ' 2 the RuleID changes, so rule 5 is judged. If both its conditions were met,
                    ' row 1 is chosen and the loop ends before rule 7 is read.
                    If intCurrentRuleID <> intCurrentRule Then 'new rule
                        If intCurrentRule <> 0 Then 'not the first rule
                            If RoutingRuleConditionStatus(intCountConditions, intCountMetConditions) = True Then
                                ' intCount already points at the new rule's first row, so the
                                ' previous row is the last one of the rule just judged.
                                intCheckRuleIndex = intCount - 1
                                blnRuleFound = True
                                Exit For
                            End If
                        End If
                        intCurrentRule = intCurrentRuleID
                        intCountConditions = 0
                        intCountMetConditions = 0
                    End If

                    ' Every condition row is counted, including ones whose type cannot be tested.
                    ' A rule holding such a condition can never have all its conditions met.
                    intCountConditions = intCountConditions + 1

                    If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intCount)("RuleTypeID")) Then
                        intCurrentRuleTypeID = CInt(dsRoutingRules.Tables(0).Rows(intCount)("RuleTypeID"))
                    Else
                        intCurrentRuleTypeID = 0
                    End If

                    If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intCount)("RuleData")) Then
                        strCheckRuleData = CStr(dsRoutingRules.Tables(0).Rows(intCount)("RuleData"))
                    Else
                        strCheckRuleData = ""
                    End If

                    ' Type 0, also used for a null RuleTypeID, is counted but never tested, so it
                    ' blocks the rule from matching.
                    If intCurrentRuleTypeID <> 0 Then
                        strSourceData = ""
                        ' Types 1, 2 and 3 test the available-To text, the From text and the
                        ' Subject. Any other type is still passed on with an empty source.
                        Select Case intCurrentRuleTypeID
                            Case 1
                                strSourceData = strAvailableTo
                            Case 2
                                strSourceData = strFrom
                            Case 3
                                strSourceData = strSubject
                            Case Else
                        End Select

                        ' CheckRoutingCondition returns 1 for a met condition and 0 otherwise,
                        ' including on its own errors.
                        If CheckRoutingCondition(intCurrentRuleTypeID, strSourceData, strCheckRuleData) = 1 Then
                            intCountMetConditions = intCountMetConditions + 1
                        End If
                    End If

                    ' The last rule has no following row to trigger its check, so it is judged
                    ' here after its final condition is counted.
                    If intCount = (dsRoutingRules.Tables(0).Rows.Count - 1) Then 'check rule if last condition
                        If RoutingRuleConditionStatus(intCountConditions, intCountMetConditions) = True Then
                            intCheckRuleIndex = intCount
                            blnRuleFound = True
                        End If
                    End If
                End If
            Next

            ' Only a found rule writes to the ByRef outputs, so callers keep their own defaults
            ' when no rule matches.
            If blnRuleFound = True Then
                RoutingRuleRoute(dsRoutingRules, intCheckRuleIndex, strRuleName, intRouteQueueID, intRouteGroupID, intRouteUserID, intRouteKey1, intRouteKey2, intRouteKey3, _
                                    intRouteCallTypeID, intRoutePriorityID, intRouteUrgencyID, intRouteRiskID, intRouteProductTypeID, _
                                    intRouteProductID, intRouteImpactID, intRouteServiceAreaID, intRouteSymptomCodeID, intRouteCauseCodeID, _
                                    blnRouteOpenConfirmation)
            End If

        Catch ex As Exception
            ' An error after a rule was found, such as inside RoutingRuleRoute's call, also turns
            ' the result into False. Outputs may already be partly written by then.
            blnRuleFound = False
            WriteToDebugLog(Now & " >> " & "Error in ApplyCustomRoutingRules: " & ex.Source & " - " & ex.Message)
        End Try

        ' This runs after the Try block, so the DataSet is disposed on success and on failure.
        dsRoutingRules.Dispose()
        dsRoutingRules = Nothing

        Return blnRuleFound

    End Function

    ''' <summary>
    ''' Copies the routing targets of the row at intRuleIndex into the ByRef outputs. It always
    ''' returns True, even when an exception was caught and logged partway through, so some outputs
    ''' may keep their earlier values.
    ''' </summary>
    Public Function RoutingRuleRoute( _
    ByVal dsRoutingRules As DataSet, _
    ByVal intRuleIndex As Integer, _
    ByRef strRuleName As String, _
    ByRef intRouteQueueID As Integer, _
    ByRef intRouteGroupID As Integer, _
    ByRef intRouteUserID As Integer, _
    ByRef intRouteKey1 As Integer, _
    ByRef intRouteKey2 As Integer, _
    ByRef intRouteKey3 As Integer, _
    ByRef intRouteCallTypeID As Integer, _
    ByRef intRoutePriorityID As Integer, _
    ByRef intRouteUrgencyID As Integer, _
    ByRef intRouteRiskID As Integer, _
    ByRef intRouteProductTypeID As Integer, _
    ByRef intRouteProductID As Integer, _
    ByRef intRouteImpactID As Integer, _
    ByRef intRouteServiceAreaID As Integer, _
    ByRef intRouteSymptomCodeID As Integer, _
    ByRef intRouteCauseCodeID As Integer, _
    ByRef blnRouteOpenConfirmation As Boolean _
    ) As Boolean
        Try
            If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("RuleName")) Then
                strRuleName = CStr(dsRoutingRules.Tables(0).Rows(intRuleIndex)("RuleName"))
            Else
                strRuleName = ""
            End If

            ' A non-null, non-zero TemplateID makes the call template the source of all sixteen
            ' targets. The rule's own target columns are then ignored.
            If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("TemplateID")) AndAlso CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("TemplateID")) <> 0 Then 'use template

                Dim objCallTemplateDetails As New SR.CallTemplateDetails
                objCallTemplateDetails.ConnectionString = strConnect
                objCallTemplateDetails.TemplateID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("TemplateID"))

                ' If the template cannot be loaded, every target output keeps the value it had on
                ' entry. Only the rule name and open-confirmation flag are set.
                If objCallTemplateDetails.GetCallTemplateDetails Then

                    intRouteCallTypeID = objCallTemplateDetails.CallTypeID
                    intRouteQueueID = objCallTemplateDetails.QueueID
                    intRouteGroupID = objCallTemplateDetails.SkillGroupID
                    intRouteUserID = objCallTemplateDetails.UserID
                    intRouteKey1 = objCallTemplateDetails.Key1
                    intRouteKey2 = objCallTemplateDetails.Key2
                    intRouteKey3 = objCallTemplateDetails.Key3
                    intRoutePriorityID = objCallTemplateDetails.PriorityID
                    intRouteUrgencyID = objCallTemplateDetails.UrgencyID
                    intRouteRiskID = objCallTemplateDetails.RiskID
                    intRouteProductTypeID = objCallTemplateDetails.ProductTypeID
                    intRouteProductID = objCallTemplateDetails.ProductID
                    intRouteImpactID = objCallTemplateDetails.ImpactID
                    intRouteServiceAreaID = objCallTemplateDetails.ServiceAreaID
                    intRouteSymptomCodeID = objCallTemplateDetails.SymptomCodeID
                    intRouteCauseCodeID = objCallTemplateDetails.CauseCodeID

                End If

                objCallTemplateDetails = Nothing

            Else 'use routing rules

                ' On this path each null column becomes 0, so every target output is always
                ' overwritten.
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("QueueID")) Then
                    intRouteQueueID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("QueueID"))
                Else
                    intRouteQueueID = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("GroupID")) Then
                    intRouteGroupID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("GroupID"))
                Else
                    intRouteGroupID = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("UserID")) Then
                    intRouteUserID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("UserID"))
                Else
                    intRouteUserID = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("Key1")) Then
                    intRouteKey1 = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("Key1"))
                Else
                    intRouteKey1 = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("Key2")) Then
                    intRouteKey2 = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("Key2"))
                Else
                    intRouteKey2 = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("Key3")) Then
                    intRouteKey3 = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("Key3"))
                Else
                    intRouteKey3 = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("CallTypeID")) Then
                    intRouteCallTypeID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("CallTypeID"))
                Else
                    intRouteCallTypeID = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("PriorityID")) Then
                    intRoutePriorityID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("PriorityID"))
                Else
                    intRoutePriorityID = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("UrgencyID")) Then
                    intRouteUrgencyID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("UrgencyID"))
                Else
                    intRouteUrgencyID = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("RiskID")) Then
                    intRouteRiskID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("RiskID"))
                Else
                    intRouteRiskID = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ProductTypeID")) Then
                    intRouteProductTypeID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ProductTypeID"))
                Else
                    intRouteProductTypeID = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ProductID")) Then
                    intRouteProductID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ProductID"))
                Else
                    intRouteProductID = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ImpactID")) Then
                    intRouteImpactID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ImpactID"))
                Else
                    intRouteImpactID = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ServiceAreaID")) Then
                    intRouteServiceAreaID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ServiceAreaID"))
                Else
                    intRouteServiceAreaID = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("SymptomCodeID")) Then
                    intRouteSymptomCodeID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("SymptomCodeID"))
                Else
                    intRouteSymptomCodeID = 0
                End If

                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("CauseCodeID")) Then
                    intRouteCauseCodeID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("CauseCodeID"))
                Else
                    intRouteCauseCodeID = 0
                End If

            End If

            ' The open-confirmation flag always comes from the rule row, whichever path supplied
            ' the other targets.
            If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("OpenConfirmation")) Then
                blnRouteOpenConfirmation = CBool(dsRoutingRules.Tables(0).Rows(intRuleIndex)("OpenConfirmation"))
            Else
                blnRouteOpenConfirmation = False
            End If

        Catch ex As Exception
            WriteToDebugLog(Now & " >> " & "Error in RoutingRuleRoute: " & ex.Source & " - " & ex.Message)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' A rule passes only when it has at least one condition and every one was met. With zero
    ''' conditions the result is False, even though both counts are equal.
    ''' </summary>
    Public Function RoutingRuleConditionStatus(ByVal intNumberOfConditions As Integer, ByVal intNumberOfMetConditions As Integer) As Boolean
        Dim blnCheckStatus As Boolean = False

        If intNumberOfConditions = intNumberOfMetConditions And intNumberOfConditions > 0 Then
            blnCheckStatus = True
        End If

        Return blnCheckStatus

    End Function

    ''' <summary>
    ''' Returns 1 when strSourceData satisfies the rule text for the given type, else 0. An unknown
    ''' type or an exception, for example a Nothing source reaching Regex.IsMatch, gives 0.
    ''' </summary>
    Public Function CheckRoutingCondition(ByVal intRuleTypeID As Integer, ByVal strSourceData As String, ByVal strRuleData As String) As Integer
        Dim intStatus As Integer = 0
        Dim intWordIndex As Integer = 0
        Dim arrWords() As String
        Dim intCount As Integer

        Try

            Select Case intRuleTypeID
                Case 1, 2 'From / To
                    ' Plain substring test with CompareMethod.Text, so case is ignored. For
                    ' example, rule text "billing" matches any From or To text containing
                    ' "BILLING".
                    If InStr(strSourceData, strRuleData, CompareMethod.Text) <> 0 Then
                        intStatus = 1
                    End If
                Case 3 'Subject
                    intWordIndex = 0
                    ' Subject rule text is a comma-separated list of patterns. The first pattern
                    ' that matches sets the result, and later patterns are not tried.
                    arrWords = Split(strRuleData, ",")
                    Dim intMaxIndex As Integer = UBound(arrWords)
                    Dim strFirstChr As String = String.Empty
                    Dim strLastChr As String = String.Empty
                    For intCount = 0 To intMaxIndex
                        arrWords(intCount) = arrWords(intCount).Trim
                        ' An empty entry, such as one left by a trailing comma or an empty
                        ' RuleData, is skipped and the remaining entries are still tried.
                        If arrWords(intCount) = "" Then Continue For
                        ' A leading and a trailing * choose the kind of match. Both give contains,
                        ' only leading gives ends with, only trailing gives begins with, and
                        ' neither gives whole word.
                        strFirstChr = Mid(arrWords(intCount), 1, 1)
                        strLastChr = Mid(arrWords(intCount), Len(arrWords(intCount)), 1)
                        ' Every * is removed, not only the outer ones, so "a*b" is tested as "ab".
                        ' The first and last characters are read after trimming, so in "x, *y" the
                        ' second entry is matched as ending with "y". The remaining text is
                        ' matched literally.
                        arrWords(intCount) = Regex.Escape(Replace(arrWords(intCount).Trim, "*", "", 1, -1, CompareMethod.Text))
                        ' Examples: "*invoice*" matches "Re: Invoice 12", "*done" matches "Task
                        ' DONE", and "ref*" matches "REF-44 update". All matching ignores case.
                        If strFirstChr = "*" Then
                            If strLastChr = "*" Then 'contains
                                If Regex.IsMatch(strSourceData, arrWords(intCount), RegexOptions.IgnoreCase) Then
                                    intStatus = 1
                                    Exit For
                                End If
                            Else 'ends with
                                ' Anchoring with $ forces the escaped text to sit at the very end
                                ' of the subject.
                                If Regex.IsMatch(strSourceData, arrWords(intCount) & "$", RegexOptions.IgnoreCase) Then
                                    intStatus = 1
                                    Exit For
                                End If
                            End If
                        Else
                            If strLastChr = "*" Then 'begins with
                                ' Anchoring with ^ forces the escaped text to sit at the very
                                ' start of the subject.
                                If Regex.IsMatch(strSourceData, "^" & arrWords(intCount), RegexOptions.IgnoreCase) Then
                                    intStatus = 1
                                    Exit For
                                End If
                            Else 'is
                                ' Whole word; unlike \b this also holds for a word that starts or ends
                                ' with a symbol, such as "[URGENT]".
                                If Regex.IsMatch(strSourceData, "(?<!\w)" & arrWords(intCount).Trim & "(?!\w)", RegexOptions.IgnoreCase) Then
                                    intStatus = 1
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                ' Types other than 1, 2 and 3 leave the status at 0, so such a condition never
                ' counts as met.
                Case Else
            End Select

        Catch ex As Exception
            ' A failure inside the subject loop discards a match found earlier only if the
            ' exception arises before Exit For. Whatever the cause, the caller sees 0.
            intStatus = 0
            WriteToDebugLog(Now & " >> " & "Error in CheckRoutingCondition: " & ex.Source & " - " & ex.Message)
        End Try

        Return intStatus

    End Function

#End Region

#End Region

End Class
