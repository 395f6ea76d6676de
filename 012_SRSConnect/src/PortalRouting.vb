' Matches an incoming call's AvailableTo, From and Subject values against routing rules stored in
' SQL Server, and when a rule has every condition met it rewrites the call's details from that
' rule. ApplyCustomRoutingRules reads all active rule-condition rows in one query and walks them,
' grouping rows by rule. It scores each condition with CheckRoutingCondition and decides each rule
' with RoutingRuleConditionStatus. The first rule to pass goes to RoutingRuleRoute, which copies
' either a call template's details or the rule's own columns into the ByRef call object.
' ConnectionString must be set before any call, since the rule query and the template load both
' use it, and caught failures surface only as text in ErrorMessage.
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

''' <summary>
''' Holds the connection string and the last error text between calls; nothing here clears the error
''' text on success, so it keeps the message of whichever routine failed last.
''' </summary>
Public Class PortalRouting
    ''' <summary>
    ''' Read by every database access in this class, including the template load in
    ''' RoutingRuleRoute; being public, callers may set it directly instead of through
    ''' ConnectionString.
    ''' </summary>
    Public strConnectionString As String
    Public intErrorCode As Integer = 0
    ''' <summary>
    ''' Overwritten by each catch block below with the routine name, the exception source and its
    ''' message.
    ''' </summary>
    Public strErrorMessage As String = String.Empty

    ''' <summary>
    ''' Wraps strConnectionString, so setting either one changes the connection used by every
    ''' routine in the class.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Check this after a False or unexpected result; because nothing resets it, the text may come
    ''' from an earlier call.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            Return strErrorMessage
        End Get
        Set(ByVal Value As String)
            strErrorMessage = Value
        End Set
    End Property

    Public Property ErrorCode() As Integer
        Get
            Return intErrorCode
        End Get
        Set(ByVal Value As Integer)
            intErrorCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when a rule matched and was routed; strRuleName, oNewCallDetails and
    ''' blnRouteOpenConfirmation are written only then and are otherwise left as passed in.
    ''' oNewCallDetails must already hold an object, because routing assigns its properties rather
    ''' than replacing it.
    ''' </summary>
    Public Function ApplyCustomRoutingRules(ByVal strFrom As String, ByVal strAvailableTo As String, ByVal strSubject As String, ByRef strRuleName As String, ByRef oNewCallDetails As AlreRen.belroLor.Library.CallDetails, ByRef blnRouteOpenConfirmation As Boolean) As Boolean
        ' ***********************************************************************************************************************
        ' Routine:  ApplyCustomRoutingRules
        ' Inputs :  strFrom, the From address of the incoming call, strAvailableTo, the AvailableTo address of the incoming call
        '           strSubject, the call's subject 
        ' Output :  Boolean (rule applied/not applied)
        ' Purpose:  This routine is used to check the details of the new call and attempt to match it against the routing rules 
        '           held in the routing rules tables.
        ' ***********************************************************************************************************************
        Dim dsRoutingRules As New DataSet
        Dim intRuleIndex As Integer = 0
        Dim intRuleID As Integer = 0
        Dim intRuleTypeID As Integer = 0
        Dim intRuleMatchIndex As Integer = 0
        Dim strRuleData As String = String.Empty
        Dim strSourceData As String = String.Empty
        ' RuleID of the rule whose conditions are being counted; 0 means no rule has been seen
        ' yet.
        Dim intChkRuleID As Integer = 0
        ' Condition rows seen and matched for the current rule, reset whenever the RuleID changes.
        Dim intNoConditions As Integer = 0
        Dim intNoMatches As Integer = 0
        Dim blnRuleApplied As Boolean = False
        Dim strSQL As String = String.Empty

        Try
            ' There is one row per condition of each active rule whose rule type is also active.
            ' Ordering by RuleOrder makes the first matching rule in that order win. The loop
            ' needs all rows of one rule to be adjacent; ordering next by RuleID keeps them
            ' together, also when rules share a RuleOrder.
            strSQL = "SELECT dbo.tbl_RoutingRules.RuleID, dbo.tbl_RoutingRules.RuleName, dbo.tbl_RoutingRules.TemplateID, dbo.tbl_RoutingRules.QueueID, dbo.tbl_RoutingRules.GroupID, dbo.tbl_RoutingRules.UserID, dbo.tbl_RoutingRules.Key1, dbo.tbl_RoutingRules.Key2, dbo.tbl_RoutingRules.Key3, dbo.tbl_RoutingRules.CallTypeID, dbo.tbl_RoutingRules.PriorityID, dbo.tbl_RoutingRules.UrgencyID, dbo.tbl_RoutingRules.RiskID, dbo.tbl_RoutingRules.ProductTypeID, dbo.tbl_RoutingRules.ProductID, dbo.tbl_RoutingRules.ImpactID, dbo.tbl_RoutingRules.ServiceAreaID, dbo.tbl_RoutingRules.SymptomCodeID, dbo.tbl_RoutingRules.CauseCodeID, dbo.tbl_RoutingRules.OpenConfirmation, dbo.tbl_RoutingRuleTypeData.RuleTypeID, dbo.tbl_RoutingRuleTypeData.RuleData " & _
                   "FROM dbo.tbl_RoutingRules INNER JOIN dbo.tbl_RoutingRuleTypeData ON dbo.tbl_RoutingRules.RuleID = dbo.tbl_RoutingRuleTypeData.RuleID INNER JOIN dbo.tbl_RoutingRuleTypes ON dbo.tbl_RoutingRuleTypeData.RuleTypeID = dbo.tbl_RoutingRuleTypes.RuleTypeID " & _
                   "WHERE (dbo.tbl_RoutingRules.Status = 1) AND (dbo.tbl_RoutingRuleTypes.Status = 1) " & _
                   "ORDER BY dbo.tbl_RoutingRules.RuleOrder, dbo.tbl_RoutingRules.RuleID, dbo.tbl_RoutingRuleTypeData.RuleTypeID"
            ' A bad or unset connection string throws here or in the query and lands in the Catch,
            ' which returns False.
            Dim db As New SqlDatabase(strConnectionString)
            dsRoutingRules = db.ExecuteDataSet(CommandType.Text, strSQL)
            ' The name is only a label; later access, including in RoutingRuleRoute, goes through
            ' Tables(0).
            dsRoutingRules.Tables(0).TableName = "RoutingRules"
            ' A rule is judged only when the loop reaches the first row of the next rule or the
            ' last row overall. Example with rows 0 and 1 for rule 4 and row 2 for rule 9: at row
            ' 2 the RuleID changes, rule 4's counts are checked, and if both matched the match
            ' index becomes 1 and the loop ends before rule 9 is counted. An empty result leaves
            ' the answer False.
            For intRuleIndex = 0 To dsRoutingRules.Tables(0).Rows.Count() - 1
                ' A row with a null RuleID is skipped entirely and counts toward no rule.
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("RuleID")) Then
                    intRuleID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("RuleID"))
                    If intRuleID <> intChkRuleID Then
                        ' Guards the first row, where there is no previous rule to judge.
                        If intChkRuleID <> 0 Then
                            If (RoutingRuleConditionStatus(intNoConditions, intNoMatches)) Then
                                ' Points at the previous row, the last one of the rule just
                                ' judged; RoutingRuleRoute reads only rule-level columns, so any
                                ' row of that rule gives the same routing.
                                intRuleMatchIndex = intRuleIndex - 1
                                blnRuleApplied = True
                                Exit For
                            End If
                        End If
                        ' Starts counting for the new rule; the current row is its first condition
                        ' and is counted just below.
                        intChkRuleID = intRuleID
                        intNoConditions = 0
                        intNoMatches = 0
                    End If
                    ' Counted before the check so that every condition row, matched or not, is
                    ' part of the total.
                    intNoConditions = intNoConditions + 1
                    If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("RuleTypeID")) Then
                        intRuleTypeID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("RuleTypeID"))
                    Else
                        intRuleTypeID = 0
                    End If
                    If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("RuleData")) Then
                        strRuleData = CStr(dsRoutingRules.Tables(0).Rows(intRuleIndex)("RuleData"))
                    Else
                        strRuleData = ""
                    End If
                    ' A null RuleTypeID, read as 0, skips the check while staying counted, so that
                    ' rule cannot pass; an unknown type does go through the check and gets 0
                    ' there.
                    If intRuleTypeID <> 0 Then
                        strSourceData = ""
                        ' Types 1, 2 and 3 select AvailableTo, From and Subject; any other type
                        ' keeps an empty source.
                        Select Case intRuleTypeID
                            Case 1
                                strSourceData = strAvailableTo
                            Case 2
                                strSourceData = strFrom
                            Case 3
                                strSourceData = strSubject
                        End Select
                        ' Only a return of exactly 1 counts as met; an error inside the check
                        ' returns 0, which fails this condition rather than stopping the search.
                        If (CheckRoutingCondition(intRuleTypeID, strSourceData, strRuleData) = 1) Then
                            intNoMatches = intNoMatches + 1
                        End If
                    End If
                    ' The last row has no following row to trigger the boundary check above, so
                    ' the final rule is judged here after its last condition has been counted, and
                    ' the current row becomes the match index.
                    If (intRuleIndex = dsRoutingRules.Tables(0).Rows.Count() - 1) Then
                        If (RoutingRuleConditionStatus(intNoConditions, intNoMatches)) Then
                            intRuleMatchIndex = intRuleIndex
                            blnRuleApplied = True
                        End If
                    End If
                End If
            Next
            ' Routing runs once, after the loop, with a row index from the winning rule.
            If blnRuleApplied Then
                RoutingRuleRoute(dsRoutingRules, intRuleMatchIndex, strRuleName, oNewCallDetails, blnRouteOpenConfirmation)
            End If
        Catch ex As Exception
            ' A failure in the query or the scan reports no rule applied; errors inside
            ' RoutingRuleRoute are caught there and leave this result True.
            blnRuleApplied = False
            ErrorMessage = "Error in ApplyCustomRoutingRules: " & ex.Source & " - " & ex.Message
        End Try

        ' Runs whether or not the Try failed; if ExecuteDataSet threw, the DataSet created at
        ' declaration is still there, so Dispose has an object.
        dsRoutingRules.Dispose()
        dsRoutingRules = Nothing

        Return blnRuleApplied
    End Function

    ''' <summary>
    ''' Copies routing values from one row of the rule dataset into the call. The result is True
    ''' even when an exception is caught part-way, so the call may then hold some new and some old
    ''' values, with the cause in ErrorMessage.
    ''' </summary>
    Public Function RoutingRuleRoute(ByVal dsRoutingRules As DataSet, ByVal intRuleIndex As Integer, ByRef strRuleName As String, ByRef oNewCallDetails As AlreRen.belroLor.Library.CallDetails, ByRef blnRouteOpenConfirmation As Boolean) As Boolean
        ' ***********************************************************************************************************************
        ' Routine:  RoutingRuleRoute
        ' Inputs :  dsRoutingRules, a dataset containing the details held in the routing rules tables
        '           intRuleIndex, row reference of the routing rule to be used to punch the new call from
        ' Output :  Boolean (always True)
        ' Purpose:  This routine is used to obtain the relevant details to change the new call details to.
        ' ***********************************************************************************************************************
        Try
            '------------------------------------------------------------------------
            ' Get rule name
            '------------------------------------------------------------------------
            If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("RuleName")) Then
                ' A null rule name is returned as an empty string so the caller always gets a
                ' value.
                strRuleName = CStr(dsRoutingRules.Tables(0).Rows(intRuleIndex)("RuleName"))
            Else
                strRuleName = ""
            End If

            ' A non-zero TemplateID wins outright: the call is filled from that template and the
            ' rule's own QueueID, GroupID and similar columns are ignored. A null or zero
            ' TemplateID falls to the Else branch.
            If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("TemplateID")) AndAlso CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("TemplateID")) <> 0 Then
                Dim oCTDs As New AlreRen.belroLor.Library.CallTemplateDetails
                ' The template is read with this object's connection string, so it comes from the
                ' same database as the rules.
                oCTDs.ConnectionString = strConnectionString
                oCTDs.TemplateID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("TemplateID"))
                Dim blnAns As Boolean = oCTDs.GetCallTemplateDetails()
                ' If the template cannot be loaded, the call details stay as they were, with no
                ' fallback to the rule's own columns, though the rule name and open-confirmation
                ' flag are still set.
                If blnAns Then
                    oNewCallDetails.Problem = oCTDs.Problem
                    oNewCallDetails.Description = oCTDs.Description
                    oNewCallDetails.CallTypeID = oCTDs.CallTypeID
                    oNewCallDetails.QueueID = oCTDs.QueueID
                    oNewCallDetails.SkillGroupID = oCTDs.SkillGroupID
                    oNewCallDetails.UserID = oCTDs.UserID
                    oNewCallDetails.Key1 = oCTDs.Key1
                    oNewCallDetails.Key2 = oCTDs.Key2
                    oNewCallDetails.Key3 = oCTDs.Key3
                    oNewCallDetails.PriorityID = oCTDs.PriorityID
                    oNewCallDetails.ProductTypeID = oCTDs.ProductTypeID
                    oNewCallDetails.ProductID = oCTDs.ProductID
                    oNewCallDetails.ImpactID = oCTDs.ImpactID
                    oNewCallDetails.ServiceAreaID = oCTDs.ServiceAreaID
                    oNewCallDetails.SymptomCodeID = oCTDs.SymptomCodeID
                    oNewCallDetails.CauseCodeID = oCTDs.CauseCodeID
                    '------------------------------------------------------------------------
                    ' Company Details
                    '------------------------------------------------------------------------
                    oNewCallDetails.CompanyID = oCTDs.CompanyID
                    oNewCallDetails.CompanyIDGUID = oCTDs.CompanyIDGUID
                    '------------------------------------------------------------------------
                    ' Contact Details
                    '------------------------------------------------------------------------
                    oNewCallDetails.ContactID = oCTDs.ContactID
                    oNewCallDetails.ContactIDGUID = oCTDs.ContactIDGUID
                    oNewCallDetails.CompanyName = oCTDs.CompanyName
                    oNewCallDetails.JobTitle = oCTDs.JobTitle
                    oNewCallDetails.FirstName = oCTDs.FirstName
                    oNewCallDetails.LastName = oCTDs.LastName
                    oNewCallDetails.Email = oCTDs.Email
                    oNewCallDetails.Phone = oCTDs.Phone
                    oNewCallDetails.Division = oCTDs.Division
                    oNewCallDetails.Department = oCTDs.Department
                    oNewCallDetails.Location = oCTDs.Location
                    oNewCallDetails.Computer = oCTDs.Computer
                    oNewCallDetails.Username = oCTDs.Username
                    '------------------------------------------------------------------------
                    ' Requestor Details
                    '------------------------------------------------------------------------
                    oNewCallDetails.ReqCompanyID = oCTDs.ReqCompanyID
                    oNewCallDetails.ReqCompanyIDGUID = oCTDs.ReqCompanyIDGUID
                    '------------------------------------------------------------------------
                    ' Contact Details
                    '------------------------------------------------------------------------
                    oNewCallDetails.ReqContactID = oCTDs.ReqContactID
                    oNewCallDetails.ReqContactIDGUID = oCTDs.ReqContactIDGUID
                    oNewCallDetails.ReqCompanyName = oCTDs.ReqCompanyName
                    oNewCallDetails.ReqJobTitle = oCTDs.ReqJobTitle
                    oNewCallDetails.ReqFirstName = oCTDs.ReqFirstName
                    oNewCallDetails.ReqLastName = oCTDs.ReqLastName
                    oNewCallDetails.ReqEmail = oCTDs.ReqEmail
                    oNewCallDetails.ReqPhone = oCTDs.ReqPhone
                    oNewCallDetails.ReqDivision = oCTDs.ReqDivision
                    oNewCallDetails.ReqDepartment = oCTDs.ReqDepartment
                    oNewCallDetails.ReqLocation = oCTDs.ReqLocation
                    oNewCallDetails.ReqComputer = oCTDs.ReqComputer
                    oNewCallDetails.ReqUsername = oCTDs.ReqUsername
                End If
                oCTDs = Nothing
            Else
                ' Each column overwrites its call field, and a null column sets the field to 0
                ' instead of keeping the call's existing value; for example a rule with only
                ' QueueID 7 filled gives QueueID 7, SkillGroupID 0, UserID 0 and so on. The rule's
                ' GroupID column feeds the call's SkillGroupID.
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("QueueID")) Then oNewCallDetails.QueueID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("QueueID")) Else oNewCallDetails.QueueID = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("GroupID")) Then oNewCallDetails.SkillGroupID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("GroupID")) Else oNewCallDetails.SkillGroupID = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("UserID")) Then oNewCallDetails.UserID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("UserID")) Else oNewCallDetails.UserID = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("Key1")) Then oNewCallDetails.Key1 = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("Key1")) Else oNewCallDetails.Key1 = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("Key2")) Then oNewCallDetails.Key2 = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("Key2")) Else oNewCallDetails.Key2 = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("Key3")) Then oNewCallDetails.Key3 = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("Key3")) Else oNewCallDetails.Key3 = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("CallTypeID")) Then oNewCallDetails.CallTypeID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("CallTypeID")) Else oNewCallDetails.CallTypeID = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("PriorityID")) Then oNewCallDetails.PriorityID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("PriorityID")) Else oNewCallDetails.PriorityID = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ProductTypeID")) Then oNewCallDetails.ProductTypeID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ProductTypeID")) Else oNewCallDetails.ProductTypeID = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ProductID")) Then oNewCallDetails.ProductID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ProductID")) Else oNewCallDetails.ProductID = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ImpactID")) Then oNewCallDetails.ImpactID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ImpactID")) Else oNewCallDetails.ImpactID = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ServiceAreaID")) Then oNewCallDetails.ServiceAreaID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("ServiceAreaID")) Else oNewCallDetails.ServiceAreaID = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("SymptomCodeID")) Then oNewCallDetails.SymptomCodeID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("SymptomCodeID")) Else oNewCallDetails.SymptomCodeID = 0
                If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("CauseCodeID")) Then oNewCallDetails.CauseCodeID = CInt(dsRoutingRules.Tables(0).Rows(intRuleIndex)("CauseCodeID")) Else oNewCallDetails.CauseCodeID = 0
            End If

            ' Set on both branches, so the open-confirmation flag always comes from the rule row
            ' and never from a template; null reads as False.
            If Not IsDBNull(dsRoutingRules.Tables(0).Rows(intRuleIndex)("OpenConfirmation")) Then
                blnRouteOpenConfirmation = CBool(dsRoutingRules.Tables(0).Rows(intRuleIndex)("OpenConfirmation"))
            Else
                blnRouteOpenConfirmation = False
            End If
        Catch ex As Exception
            ErrorMessage = "Error in RoutingRuleRoute: " & ex.Source & " - " & ex.Message
        End Try

        ' True is returned whatever happened above, so callers cannot use this value to detect a
        ' failed copy.
        Return True

    End Function

    ''' <summary>
    ''' A rule passes only when it had at least one condition and every condition matched: 3 of 3
    ''' gives True, 2 of 3 gives False, and 0 of 0 gives False.
    ''' </summary>
    Public Function RoutingRuleConditionStatus(ByVal intNumberOfConditions As Integer, ByVal intNumberOfMetConditions As Integer) As Boolean
        Dim exists As Boolean = False
        ' ***********************************************************************************************************************
        ' Routine:  RoutingRuleConditionStatus
        ' Inputs :  intNumberOfConditions, number of conditions
        '           intNumberOfMetConditions, number of conditions matched
        ' Output :  Boolean (all conditions met/not met)
        ' Purpose:  This routine is used to check whether all of a rule's conditions have been met
        ' ***********************************************************************************************************************
        If intNumberOfConditions = intNumberOfMetConditions And intNumberOfConditions > 0 Then exists = True
        Return exists
    End Function

    ''' <summary>
    ''' Returns 1 for a met condition and 0 otherwise, including for rule types other than 1 to 3
    ''' and when an exception is caught.
    ''' </summary>
    Public Function CheckRoutingCondition(ByVal intRuleTypeID As Integer, ByVal strSourceData As String, ByVal strRuleData As String) As Integer
        ' ***********************************************************************************************************************
        ' Routine:  CheckRoutingCondition
        ' Inputs :  intRuleTypeID, rule type ID
        '           strRuleData, rule data
        '           strSourceData, the source data to test against the rule data
        ' Output :  Integer (match=1, no match=0)
        ' Purpose:  This routine is used to check whether a given condition has been met
        ' ***********************************************************************************************************************
        Dim intResult As Integer = 0
        Dim iCtr As Integer = 0
        Dim strItems() As String
        Dim iUBound As Integer

        Try
            Select Case intRuleTypeID
                Case 1  'available to field (CONTAINS)
                    If InStr(strSourceData, strRuleData, CompareMethod.Text) Then
                        intResult = 1
                    End If
                Case 2  'from field (CONTAINS)
                    ' Same test as type 1, applied to the From value the caller passed.
                    If InStr(strSourceData, strRuleData, CompareMethod.Text) Then
                        intResult = 1
                    End If
                Case 3  'subject (CONTAINS)
                    iCtr = 0
                    ' The rule data is a comma-separated list, and a match on any one item is
                    ' enough. Each trimmed item is matched as a whole word and
                    ' case-sensitively, so "printer, VPN" matches "My printer jammed" but not
                    ' "printers" or "vpn".
                    strItems = Split(strRuleData, ",")
                    ' Items are tested in list order and the loop stops at the first one found, so
                    ' order affects only how many regex tests run, not the result.
                    iUBound = UBound(strItems)
                    For iCtr = 0 To iUBound
                        ' Items are matched literally, and as whole words also when they start or
                        ' end with a symbol, such as "[URGENT]". An empty item, as from "a,,b", is
                        ' skipped. A null subject throws and leaves the condition unmatched.
                        If strItems(iCtr).Trim() <> "" AndAlso System.Text.RegularExpressions.Regex.IsMatch(strSourceData, "(?<!\w)" & System.Text.RegularExpressions.Regex.Escape(strItems(iCtr).Trim()) & "(?!\w)") Then
                            intResult = 1
                            Exit For
                        End If
                    Next
            End Select
        Catch ex As Exception
            ' Resetting here makes a failure on any item read as unmet, since a match found
            ' earlier would already have left the loop; the message is kept for the caller.
            intResult = 0
            ErrorMessage = "Error in CheckRoutingCondition: " & ex.Source & " - " & ex.Message
        End Try

        Return intResult
    End Function
End Class
