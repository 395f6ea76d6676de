Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.VisualBasic

''' <summary>
''' Holds one tbl_Actions row together with its tbl_ActionEscalations row and its workflow links.
''' Each method builds its own SqlDatabase from ConnectionString, and nothing is cached between
''' calls.
''' </summary>
Public Class TaskDetails

    ''' <summary>
    ''' Read by every database method, and copied into each helper object that CheckTaskWorkflow,
    ''' Update_TaskAuditLog and IsActionAttachmentsLog create. A single value here therefore reaches
    ''' all of them, so a cleared instance can be reused against the same database without setting
    ''' it again.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' The key in every WHERE clause of the load and save methods. Update_TaskAuditLog,
    ''' IsActionAttachmentsLog and IsInWorkflow each take a parameter spelled intTaskID, which hides
    ''' this field inside them, so code there reads the argument and not this value.
    ''' </summary>
    Private intTaskID As Integer
    Private intRecordID As Integer
    Private intRecordTypeID As Integer
    ''' <summary>
    ''' Feeds the replication mask 2 ^ SiteID in both save methods. It is also the site on every
    ''' audit entry this instance writes, including entries about other tasks written from
    ''' CheckTaskWorkflow. Two loads write it, GetTaskDetails from tbl_Actions and
    ''' GetTaskEscalations from tbl_ActionEscalations, and whichever runs later decides the value.
    ''' </summary>
    Private intSiteID As Integer
    Private intActionTypeID As Integer
    Private intActionStatusID As Integer
    Private intPercentComplete As Integer
    Private intActionCustom1ID As Integer
    Private intActionCustom2ID As Integer
    Private intActionCustom3ID As Integer

    Private intRiskID As Integer
    ''' <summary>
    ''' Filled by both loads and zeroed by Clear, and otherwise reachable only through the property.
    ''' No SQL statement in this class reads this field; the saves compute their own mask from
    ''' SiteID.
    ''' </summary>
    Private intSysReplication As Integer
    Private datDateEntered As Date
    Private datLastUpdated As Date
    Private datDateStarted As Date
    Private datDueDate As Date
    Private datDateCompleted As Date
    ''' <summary>
    ''' The first of five trigger dates. Each is paired by number with a recipients string and a
    ''' trigger status. DateTime.MinValue marks a trigger with no date and matches a NULL column.
    ''' </summary>
    Private datTrigger1 As Date
    Private datTrigger2 As Date
    Private datTrigger3 As Date
    Private datTrigger4 As Date
    Private datTrigger5 As Date
    ''' <summary>
    ''' The recipient text for trigger 1, stored as the caller wrote it. Nothing in this class
    ''' splits it or checks its parts.
    ''' </summary>
    Private strRecipients1 As String
    Private strRecipients2 As String
    Private strRecipients3 As String
    Private strRecipients4 As String
    Private strRecipients5 As String
    ''' <summary>
    ''' The status number for trigger 1. It is loaded and saved with the escalation row, but
    ''' GenerateAuditLogs compares no status field, so changing one writes no audit entry.
    ''' </summary>
    Private intTriggerStatus1 As Integer
    Private intTriggerStatus2 As Integer
    Private intTriggerStatus3 As Integer
    Private intTriggerStatus4 As Integer
    Private intTriggerStatus5 As Integer

    ''' <summary>
    ''' The user on every audit entry this instance writes through GenerateAuditLogs and
    ''' CheckTaskWorkflow, whichever task the entry is about. Only the first INSERT stores it in
    ''' tbl_Actions.
    ''' </summary>
    Private intHDUserID As Integer
    Private strHDUserFirstName As String
    Private strHDUserLastName As String
    ''' <summary>
    ''' Built by GetTaskDetails from the two name fields. Setting the first or last name later does
    ''' not rebuild it.
    ''' </summary>
    Private strHDUserFullName As String
    Private strActionTitle As String
    Private strActionDescription As String
    Private strNotes As String
    Private strResolution As String
    Private strActionType As String
    Private strActionStatus As String
    Private strActionCustom1 As String
    Private strActionCustom2 As String
    Private strActionCustom3 As String
    Private strRisk As String
    ''' <summary>
    ''' Exactly zero makes GetAssignedToRecipients use AssignedToEmail, and any other value,
    ''' negative included, makes it query the group members. Only a value above zero makes
    ''' SetTaskDetails blank the individual assignee fields.
    ''' </summary>
    Private intDistributionGroupID As Integer
    Private intAssignedToCompanyID As Integer
    Private intAssignedToContactID As Integer
    ''' <summary>
    ''' Copied from tbl_ActionWorkflows by IsInWorkflow. CheckTaskWorkflow does not read this field;
    ''' it queries the workflow row again for the task it is given.
    ''' </summary>
    Private intWorkflowPredecessorID As Integer
    Private intWorkflowSuccessorID As Integer
    Private strAssignedToCompanyIDGUID As String
    Private strAssignedToContactIDGUID As String
    ''' <summary>
    ''' The group's name from tbl_VCRMDistributionGroups, read only through the lookup subquery in
    ''' GetTaskDetails. It appears in the assignment audit text but no statement saves it.
    ''' </summary>
    Private strAssignedToDistributionGroup As String
    Private strAssignedToCompanyName As String
    Private strAssignedToJobTitle As String
    Private strAssignedToFirstName As String
    Private strAssignedToLastName As String
    Private strAssignedToEmail As String
    Private strAssignedToUsername As String
    Private strAssignedToPhone As String
    Private strAssignedToDivision As String
    Private strAssignedToDepartment As String
    Private strAssignedToLocation As String
    Private strAssignedToComputer As String
    ''' <summary>
    ''' Set only by callers; no query in this class reads or writes it. The text of a predecessor's
    ''' rejection notice comes from the instance that runs CheckTaskWorkflow.
    ''' </summary>
    Private strReasonForRejection As String
    Private blnActionCheck1 As Boolean

    ''' <summary>
    ''' Every database method builds a new SqlDatabase from this value, so it must be set before any
    ''' of them, including the lookups and the workflow calls.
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
    ''' Setting TaskID loads nothing. GetTaskDetails, GetTaskEscalations and both save methods use
    ''' whatever value it holds at call time, and if a tbl_Actions row already has this ID,
    ''' SetTaskDetails updates that row instead of inserting one.
    ''' </summary>
    Public Property TaskID() As Integer
        Get
            Return intTaskID
        End Get
        Set(ByVal Value As Integer)
            intTaskID = Value
        End Set
    End Property
    ''' <summary>
    ''' Only the INSERT writes this to tbl_Actions. CheckTaskWorkflow passes it as the CallID,
    ''' ProblemID or ChangeRequestID of the parent record, chosen by RecordTypeID.
    ''' </summary>
    Public Property RecordID() As Integer
        Get
            Return intRecordID
        End Get
        Set(ByVal Value As Integer)
            intRecordID = Value
        End Set
    End Property
    ''' <summary>
    ''' Chooses the parent record kind in CheckTaskWorkflow by matching ModuleEnums.Record.Incident,
    ''' Problem or ChangeRequest. As with RecordID, only the INSERT stores it.
    ''' </summary>
    Public Property RecordTypeID() As Integer
        Get
            Return intRecordTypeID
        End Get
        Set(ByVal Value As Integer)
            intRecordTypeID = Value
        End Set
    End Property
    ''' <summary>
    ''' Drives the replication mask written on every save and must stay within 0 to 30.
    ''' GetTaskEscalations overwrites it from the escalation row.
    ''' </summary>
    Public Property SiteID() As Integer
        Get
            ' Besides the mask, this value is the site of every audit entry this instance writes.
            ' CheckTaskWorkflow also passes it to MarkForResend for each neighbour notice.
            Return intSiteID
        End Get
        Set(ByVal Value As Integer)
            intSiteID = Value
        End Set
    End Property
    ''' <summary>
    ''' Only the INSERT writes this. A NULL column loads as 0, and a 0 here is saved as 0, not as
    ''' NULL.
    ''' </summary>
    Public Property HDUserID() As Integer
        Get
            Return intHDUserID
        End Get
        Set(ByVal Value As Integer)
            intHDUserID = Value
        End Set
    End Property
    ''' <summary>
    ''' Filled only by GetTaskDetails from tbl_Users through a subquery. No save method writes it,
    ''' and the same holds for the last name.
    ''' </summary>
    Public Property HDUserFirstName() As String
        Get
            Return strHDUserFirstName
        End Get
        Set(ByVal Value As String)
            strHDUserFirstName = Value
        End Set
    End Property
    Public Property HDUserLastName() As String
        Get
            Return strHDUserLastName
        End Get
        Set(ByVal Value As String)
            strHDUserLastName = Value
        End Set
    End Property
    ''' <summary>
    ''' Set by GetTaskDetails, and only when HDUserID is not NULL. Never saved.
    ''' </summary>
    Public Property HDUserFullName() As String
        Get
            Return strHDUserFullName
        End Get
        Set(ByVal Value As String)
            strHDUserFullName = Value
        End Set
    End Property
    ''' <summary>
    ''' The ID is what gets saved and what GenerateAuditLogs compares. The name in ActionType is
    ''' only loaded alongside it, so setting the ID alone leaves ActionType holding the old name
    ''' until the next load.
    ''' </summary>
    Public Property ActionTypeID() As Integer
        Get
            Return intActionTypeID
        End Get
        Set(ByVal Value As Integer)
            intActionTypeID = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved by both paths. A change is audited as action 60, and the names on both sides come from
    ''' GetCustom1.
    ''' </summary>
    Public Property ActionCustom1ID() As Integer
        Get
            Return intActionCustom1ID
        End Get
        Set(ByVal Value As Integer)
            intActionCustom1ID = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved by both paths. A change is audited as action 61, and the names come from GetCustom2.
    ''' </summary>
    Public Property ActionCustom2ID() As Integer
        Get
            Return intActionCustom2ID
        End Get
        Set(ByVal Value As Integer)
            intActionCustom2ID = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved by both paths. A change is audited as action 77 with names from GetCustom3, while 62
    ''' goes to ActionCheck1.
    ''' </summary>
    Public Property ActionCustom3ID() As Integer
        Get
            Return intActionCustom3ID
        End Get
        Set(ByVal Value As Integer)
            intActionCustom3ID = Value
        End Set
    End Property
    ''' <summary>
    ''' GenerateAuditLogs treats a change to 1, 7 or 10 as a workflow step, and CheckTaskWorkflow
    ''' sets a neighbour to 3 or 11. This class gives these numbers no names of its own; GetStatus
    ''' reads a name from tbl_ActionStatus.
    ''' </summary>
    Public Property ActionStatusID() As Integer
        Get
            Return intActionStatusID
        End Get
        Set(ByVal Value As Integer)
            intActionStatusID = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as a plain integer in both save paths. Nothing here limits it to 0 to 100, and
    ''' GenerateAuditLogs logs any change as action 56.
    ''' </summary>
    Public Property PercentComplete() As Integer
        Get
            Return intPercentComplete
        End Get
        Set(ByVal Value As Integer)
            intPercentComplete = Value
        End Set
    End Property
    ''' <summary>
    ''' Its name comes from tbl_ActionRisk through GetRisk, and a change is audited as action 57.
    ''' </summary>
    Public Property RiskID() As Integer
        Get
            Return intRiskID
        End Get
        Set(ByVal Value As Integer)
            intRiskID = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the value last loaded by GetTaskDetails or GetTaskEscalations. The save methods ignore
    ''' it and write 2 ^ SiteID instead.
    ''' </summary>
    Public Property SysReplication() As Integer
        Get
            Return intSysReplication
        End Get
        Set(ByVal Value As Integer)
            intSysReplication = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved as 1 or 0. A NULL column loads as False.
    ''' </summary>
    Public Property ActionCheck1() As Boolean
        Get
            Return blnActionCheck1
        End Get
        Set(ByVal Value As Boolean)
            blnActionCheck1 = Value
        End Set
    End Property
    ''' <summary>
    ''' Also the subject of every audit entry GenerateAuditLogs writes, and HTML-encoded in the
    ''' title-change text.
    ''' </summary>
    Public Property ActionTitle() As String
        Get
            Return strActionTitle
        End Get
        Set(ByVal Value As String)
            strActionTitle = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved as a Unicode literal. In the action 51 audit text it appears as it stands, without the
    ''' HtmlText encoding that the title gets.
    ''' </summary>
    Public Property ActionDescription() As String
        Get
            Return strActionDescription
        End Get
        Set(ByVal Value As String)
            strActionDescription = Value
        End Set
    End Property
    ''' <summary>
    ''' Written by both paths. The action 52 entry places the old and new notes in the text as they
    ''' stand.
    ''' </summary>
    Public Property Notes() As String
        Get
            Return strNotes
        End Get
        Set(ByVal Value As String)
            strNotes = Value
        End Set
    End Property
    ''' <summary>
    ''' Written by both paths and audited as action 53 when it changes.
    ''' </summary>
    Public Property Resolution() As String
        Get
            Return strResolution
        End Get
        Set(ByVal Value As String)
            strResolution = Value
        End Set
    End Property
    ''' <summary>
    ''' A display name from tbl_ActionTypes, filled by GetTaskDetails and emptied by Clear. No
    ''' statement writes it to the database.
    ''' </summary>
    Public Property ActionType() As String
        Get
            Return strActionType
        End Get
        Set(ByVal Value As String)
            strActionType = Value
        End Set
    End Property
    ''' <summary>
    ''' Display only, loaded from tbl_ActionStatus. CheckTaskWorkflow changes ActionStatusID on
    ''' neighbours without touching this name.
    ''' </summary>
    Public Property ActionStatus() As String
        Get
            Return strActionStatus
        End Get
        Set(ByVal Value As String)
            strActionStatus = Value
        End Set
    End Property
    ''' <summary>
    ''' Display only, loaded through a subquery on tbl_ActionCustom1. Custom2 and Custom3 follow the
    ''' same rule with their own tables.
    ''' </summary>
    Public Property ActionCustom1() As String
        Get
            Return strActionCustom1
        End Get
        Set(ByVal Value As String)
            strActionCustom1 = Value
        End Set
    End Property
    Public Property ActionCustom2() As String
        Get
            Return strActionCustom2
        End Get
        Set(ByVal Value As String)
            strActionCustom2 = Value
        End Set
    End Property
    Public Property ActionCustom3() As String
        Get
            Return strActionCustom3
        End Get
        Set(ByVal Value As String)
            strActionCustom3 = Value
        End Set
    End Property
    ''' <summary>
    ''' Display only, loaded from tbl_ActionRisk; the saves write RiskID instead.
    ''' </summary>
    Public Property Risk() As String
        Get
            Return strRisk
        End Get
        Set(ByVal Value As String)
            strRisk = Value
        End Set
    End Property
    ''' <summary>
    ''' The first insert writes local Now; this property's value is never written.
    ''' </summary>
    Public Property DateEntered() As Date
        Get
            Return datDateEntered
        End Get
        Set(ByVal Value As Date)
            datDateEntered = Value
        End Set
    End Property
    ''' <summary>
    ''' Every save writes local Now; this property's value is never written back.
    ''' </summary>
    Public Property LastUpdated() As Date
        Get
            Return datLastUpdated
        End Get
        Set(ByVal Value As Date)
            datLastUpdated = Value
        End Set
    End Property
    ''' <summary>
    ''' MinValue is saved as NULL. GenerateAuditLogs does not compare this date, so changing the
    ''' start date writes no audit entry.
    ''' </summary>
    Public Property DateStarted() As Date
        Get
            Return datDateStarted
        End Get
        Set(ByVal Value As Date)
            datDateStarted = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved as NULL when MinValue, otherwise as invariant text. A change is audited as action 58.
    ''' </summary>
    Public Property DueDate() As Date
        Get
            Return datDueDate
        End Get
        Set(ByVal Value As Date)
            datDueDate = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved in both paths as yyyyMMdd HH:mm:ss text, or NULL when MinValue. A change is audited as
    ''' action 59.
    ''' </summary>
    Public Property DateCompleted() As Date
        Get
            Return datDateCompleted
        End Get
        Set(ByVal Value As Date)
            datDateCompleted = Value
        End Set
    End Property
    ''' <summary>
    ''' A value above 0 blanks the individual assignee fields on save, and makes
    ''' GetAssignedToRecipients send to the group's members.
    ''' </summary>
    Public Property DistributionGroupID() As Integer
        Get
            Return intDistributionGroupID
        End Get
        Set(ByVal Value As Integer)
            intDistributionGroupID = Value
        End Set
    End Property
    ''' <summary>
    ''' Reset to 0 by SetTaskDetails when a distribution group is set, along with the contact ID and
    ''' the other assignee fields.
    ''' </summary>
    Public Property AssignedToCompanyID() As Integer
        Get
            Return intAssignedToCompanyID
        End Get
        Set(ByVal Value As Integer)
            intAssignedToCompanyID = Value
        End Set
    End Property
    Public Property AssignedToContactID() As Integer
        Get
            Return intAssignedToContactID
        End Get
        Set(ByVal Value As Integer)
            intAssignedToContactID = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved as a non-Unicode literal, unlike the other text fields.
    ''' </summary>
    Public Property AssignedToCompanyIDGUID() As String
        Get
            Return strAssignedToCompanyIDGUID
        End Get
        Set(ByVal Value As String)
            strAssignedToCompanyIDGUID = Value
        End Set
    End Property
    ''' <summary>
    ''' Like the company GUID, this is written as a non-Unicode literal with its single quotes
    ''' doubled, and it is blanked when a group is assigned.
    ''' </summary>
    Public Property AssignedToContactIDGUID() As String
        Get
            Return strAssignedToContactIDGUID
        End Get
        Set(ByVal Value As String)
            strAssignedToContactIDGUID = Value
        End Set
    End Property
    ''' <summary>
    ''' The display name for DistributionGroupID. If only the ID is changed, this still holds the
    ''' name loaded earlier, and the assignment audit text shows that earlier name for the new
    ''' object.
    ''' </summary>
    Public Property AssignedToDistributionGroup() As String
        Get
            Return strAssignedToDistributionGroup
        End Get
        Set(ByVal Value As String)
            strAssignedToDistributionGroup = Value
        End Set
    End Property
    Public Property AssignedToCompanyName() As String
        Get
            Return strAssignedToCompanyName
        End Get
        Set(ByVal Value As String)
            strAssignedToCompanyName = Value
        End Set
    End Property
    ''' <summary>
    ''' Shown on both sides of the assignment audit text.
    ''' </summary>
    Public Property AssignedToJobTitle() As String
        Get
            Return strAssignedToJobTitle
        End Get
        Set(ByVal Value As String)
            strAssignedToJobTitle = Value
        End Set
    End Property
    Public Property AssignedToFirstName() As String
        Get
            Return strAssignedToFirstName
        End Get
        Set(ByVal Value As String)
            strAssignedToFirstName = Value
        End Set
    End Property
    Public Property AssignedToLastName() As String
        Get
            Return strAssignedToLastName
        End Get
        Set(ByVal Value As String)
            strAssignedToLastName = Value
        End Set
    End Property
    ''' <summary>
    ''' With DistributionGroupID at 0, GetAssignedToRecipients returns this value unchanged, so a
    ''' workflow notice to an individual goes to exactly this text.
    ''' </summary>
    Public Property AssignedToEmail() As String
        Get
            Return strAssignedToEmail
        End Get
        Set(ByVal Value As String)
            strAssignedToEmail = Value
        End Set
    End Property
    ''' <summary>
    ''' Shown in the assignment audit text under the label from the SysLabel19 setting.
    ''' </summary>
    Public Property AssignedToUsername() As String
        Get
            Return strAssignedToUsername
        End Get
        Set(ByVal Value As String)
            strAssignedToUsername = Value
        End Set
    End Property
    Public Property AssignedToPhone() As String
        Get
            Return strAssignedToPhone
        End Get
        Set(ByVal Value As String)
            strAssignedToPhone = Value
        End Set
    End Property
    ''' <summary>
    ''' Shown in the assignment text under the SysLabel15 label. Department, Location and Computer
    ''' use SysLabel16, SysLabel17 and SysLabel18 in that order.
    ''' </summary>
    Public Property AssignedToDivision() As String
        Get
            Return strAssignedToDivision
        End Get
        Set(ByVal Value As String)
            strAssignedToDivision = Value
        End Set
    End Property
    Public Property AssignedToDepartment() As String
        Get
            Return strAssignedToDepartment
        End Get
        Set(ByVal Value As String)
            strAssignedToDepartment = Value
        End Set
    End Property
    Public Property AssignedToLocation() As String
        Get
            Return strAssignedToLocation
        End Get
        Set(ByVal Value As String)
            strAssignedToLocation = Value
        End Set
    End Property
    Public Property AssignedToComputer() As String
        Get
            Return strAssignedToComputer
        End Get
        Set(ByVal Value As String)
            strAssignedToComputer = Value
        End Set
    End Property
    ''' <summary>
    ''' Not loaded or saved with the task. GenerateAuditLogs logs the new object's value, while
    ''' CheckTaskWorkflow puts this instance's value into the predecessor's notice.
    ''' </summary>
    Public Property ReasonForRejection() As String
        Get
            Return strReasonForRejection
        End Get
        Set(ByVal Value As String)
            strReasonForRejection = Value
        End Set
    End Property
    ''' <summary>
    ''' Nothing (DateTime.MinValue) means no trigger and is stored as NULL. The same holds for
    ''' Trigger2 to Trigger5.
    ''' </summary>
    Public Property Trigger1() As Date
        Get
            Return datTrigger1
        End Get
        Set(ByVal Value As Date)
            datTrigger1 = Value
        End Set
    End Property
    ''' <summary>
    ''' A change is audited as action 65. Trigger1 uses 64, and 66 to 68 follow for Triggers 3 to 5.
    ''' </summary>
    Public Property Trigger2() As Date
        Get
            Return datTrigger2
        End Get
        Set(ByVal Value As Date)
            datTrigger2 = Value
        End Set
    End Property
    Public Property Trigger3() As Date
        Get
            Return datTrigger3
        End Get
        Set(ByVal Value As Date)
            datTrigger3 = Value
        End Set
    End Property
    Public Property Trigger4() As Date
        Get
            Return datTrigger4
        End Get
        Set(ByVal Value As Date)
            datTrigger4 = Value
        End Set
    End Property
    Public Property Trigger5() As Date
        Get
            Return datTrigger5
        End Get
        Set(ByVal Value As Date)
            datTrigger5 = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved as a Unicode literal. A change is audited as action 69 with old and new values
    ''' HTML-encoded, and Recipients2 to Recipients5 follow with actions 70 to 73.
    ''' </summary>
    Public Property Recipients1() As String
        Get
            Return strRecipients1
        End Get
        Set(ByVal Value As String)
            strRecipients1 = Value
        End Set
    End Property
    Public Property Recipients2() As String
        Get
            Return strRecipients2
        End Get
        Set(ByVal Value As String)
            strRecipients2 = Value
        End Set
    End Property
    Public Property Recipients3() As String
        Get
            Return strRecipients3
        End Get
        Set(ByVal Value As String)
            strRecipients3 = Value
        End Set
    End Property
    Public Property Recipients4() As String
        Get
            Return strRecipients4
        End Get
        Set(ByVal Value As String)
            strRecipients4 = Value
        End Set
    End Property
    Public Property Recipients5() As String
        Get
            Return strRecipients5
        End Get
        Set(ByVal Value As String)
            strRecipients5 = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved with the escalation row as a plain integer, and a NULL column loads as 0. The same
    ''' holds for TriggerStatus2 to TriggerStatus5.
    ''' </summary>
    Public Property TriggerStatus1() As Integer
        Get
            Return intTriggerStatus1
        End Get
        Set(ByVal Value As Integer)
            intTriggerStatus1 = Value
        End Set
    End Property
    Public Property TriggerStatus2() As Integer
        Get
            Return intTriggerStatus2
        End Get
        Set(ByVal Value As Integer)
            intTriggerStatus2 = Value
        End Set
    End Property
    Public Property TriggerStatus3() As Integer
        Get
            Return intTriggerStatus3
        End Get
        Set(ByVal Value As Integer)
            intTriggerStatus3 = Value
        End Set
    End Property
    Public Property TriggerStatus4() As Integer
        Get
            Return intTriggerStatus4
        End Get
        Set(ByVal Value As Integer)
            intTriggerStatus4 = Value
        End Set
    End Property
    Public Property TriggerStatus5() As Integer
        Get
            Return intTriggerStatus5
        End Get
        Set(ByVal Value As Integer)
            intTriggerStatus5 = Value
        End Set
    End Property
    ''' <summary>
    ''' Set by IsInWorkflow, which GetTaskDetails always calls. The value is 0 when the task has no
    ''' workflow row, and Clear resets it.
    ''' </summary>
    Public ReadOnly Property WorkflowPredecessorID() As Integer
        Get
            Return intWorkflowPredecessorID
        End Get
    End Property
    ''' <summary>
    ''' Read-only from outside. Only IsInWorkflow and Clear change it.
    ''' </summary>
    Public ReadOnly Property WorkflowSuccessorID() As Integer
        Get
            Return intWorkflowSuccessorID
        End Get
    End Property

    ''' <summary>
    ''' Loads the tbl_Actions row for TaskID into this instance and returns True when the row
    ''' exists. If no row matches, every task field keeps its previous value, but the workflow IDs
    ''' are still refreshed. TaskID and ConnectionString must be set first.
    ''' </summary>
    Public Function GetTaskDetails() As Boolean
        ' Stays False unless the reader returns a row.
        Dim blnAns As Boolean = False

        Dim strSQL As String = String.Empty
        Dim datasource As SqlDatabase

        ' A new SqlDatabase on each call; nothing stays open between calls.
        datasource = New SqlDatabase(strConnectionString)
        blnAns = False

        ' Lookup names come from correlated subqueries. An ID with no matching lookup row yields
        ' NULL here, and so an empty string below. Each subquery must return at most one row,
        ' otherwise SQL Server fails the whole statement.
        strSQL = "SELECT " & _
                 "RecordID, RecordTypeID, SiteID, HDUserID, ActionTitle, ActionDescription, ActionTypeID, ActionCustom1ID, ActionCustom2ID, ActionCustom3ID, Notes, ActionStatusID, PercentComplete, " & _
                 "DateEntered, LastUpdated, DateStarted, DueDate, DateCompleted, RiskID, ActionCheck1, Resolution, SysReplication, " & _
                 "DistributionGroupID, AssignedToCompanyName, AssignedToJobTitle, AssignedToCompanyID, AssignedToContactID, AssignedToCompanyIDGUID, AssignedToContactIDGUID, " & _
                 "AssignedToFirstName, AssignedToLastName, AssignedToEmail, AssignedToUsername, AssignedToPhone, " & _
                 "AssignedToDivision, AssignedToDepartment, AssignedToLocation, AssignedToComputer, " & _
                 "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_Actions.HDUserID) AS HDFirstName, " & _
                 "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_Actions.HDUserID) AS HDLastName, " & _
                 "(SELECT ActionType FROM tbl_ActionTypes WHERE ActionTypeID = tbl_Actions.ActionTypeID) AS ActionType, " & _
                 "(SELECT ActionStatus FROM tbl_ActionStatus WHERE ActionStatusID = tbl_Actions.ActionStatusID) AS ActionStatus, " & _
                 "(SELECT Risk FROM tbl_ActionRisk WHERE RiskID = tbl_Actions.RiskID) AS Risk, " & _
                 "(SELECT ActionCustom1 FROM tbl_ActionCustom1 WHERE ActionCustom1ID = tbl_Actions.ActionCustom1ID) AS ActionCustom1, " & _
                 "(SELECT ActionCustom2 FROM tbl_ActionCustom2 WHERE ActionCustom2ID = tbl_Actions.ActionCustom2ID) AS ActionCustom2, " & _
                 "(SELECT ActionCustom3 FROM tbl_ActionCustom3 WHERE ActionCustom3ID = tbl_Actions.ActionCustom3ID) AS ActionCustom3, " & _
                 "(SELECT DistributionGroup FROM tbl_VCRMDistributionGroups WHERE DistributionGroupID = tbl_Actions.DistributionGroupID) As DistributionGroup " & _
                 "FROM tbl_Actions WHERE TaskID = " & _
                 intTaskID.ToString

        ' TaskID is an Integer, so its text is digits with an optional minus sign. If more than
        ' one row has this TaskID, only the first row the reader returns is loaded.
        Dim drReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)

        If drReader.Read() Then
            blnAns = True

            ' Every column follows one pattern: a value is converted with CInt, CStr or CDate, and
            ' a NULL becomes 0, an empty string or Nothing. So once a row is found, no loaded
            ' field keeps a value from before the call.
            If Not IsDBNull(drReader.Item("RecordID")) Then
                intRecordID = CInt(drReader.Item("RecordID"))
            Else
                intRecordID = 0
            End If
            If Not IsDBNull(drReader.Item("RecordTypeID")) Then
                intRecordTypeID = CInt(drReader.Item("RecordTypeID"))
            Else
                intRecordTypeID = 0
            End If
            If Not IsDBNull(drReader.Item("SiteID")) Then
                intSiteID = CInt(drReader.Item("SiteID"))
            Else
                intSiteID = 0
            End If
            If Not IsDBNull(drReader.Item("ActionTypeID")) Then
                intActionTypeID = CInt(drReader.Item("ActionTypeID"))
            Else
                intActionTypeID = 0
            End If
            If Not IsDBNull(drReader.Item("ActionCustom1ID")) Then
                intActionCustom1ID = CInt(drReader.Item("ActionCustom1ID"))
            Else
                intActionCustom1ID = 0
            End If
            If Not IsDBNull(drReader.Item("ActionCustom2ID")) Then
                intActionCustom2ID = CInt(drReader.Item("ActionCustom2ID"))
            Else
                intActionCustom2ID = 0
            End If
            If Not IsDBNull(drReader.Item("ActionCustom3ID")) Then
                intActionCustom3ID = CInt(drReader.Item("ActionCustom3ID"))
            Else
                intActionCustom3ID = 0
            End If
            If Not IsDBNull(drReader.Item("ActionStatusID")) Then
                intActionStatusID = CInt(drReader.Item("ActionStatusID"))
            Else
                intActionStatusID = 0
            End If
            If Not IsDBNull(drReader.Item("PercentComplete")) Then
                intPercentComplete = CInt(drReader.Item("PercentComplete"))
            Else
                intPercentComplete = 0
            End If
            If Not IsDBNull(drReader.Item("RiskID")) Then
                intRiskID = CInt(drReader.Item("RiskID"))
            Else
                intRiskID = 0
            End If
            If Not IsDBNull(drReader.Item("ActionTitle")) Then
                strActionTitle = CStr(drReader.Item("ActionTitle"))
            Else
                strActionTitle = ""
            End If
            If Not IsDBNull(drReader.Item("ActionDescription")) Then
                strActionDescription = CStr(drReader.Item("ActionDescription"))
            Else
                strActionDescription = ""
            End If
            If Not IsDBNull(drReader.Item("Notes")) Then
                strNotes = CStr(drReader.Item("Notes"))
            Else
                strNotes = ""
            End If
            If Not IsDBNull(drReader.Item("Resolution")) Then
                strResolution = CStr(drReader.Item("Resolution"))
            Else
                strResolution = ""
            End If
            ' The two name subqueries are read only when HDUserID is present. A NULL HDUserID
            ' clears all four user fields instead.
            If Not IsDBNull(drReader.Item("HDUserID")) Then
                intHDUserID = CInt(drReader.Item("HDUserID"))
                If Not IsDBNull(drReader.Item("HDFirstName")) Then
                    strHDUserFirstName = CStr(drReader.Item("HDFirstName"))
                Else
                    strHDUserFirstName = ""
                End If
                If Not IsDBNull(drReader.Item("HDLastName")) Then
                    strHDUserLastName = CStr(drReader.Item("HDLastName"))
                Else
                    strHDUserLastName = ""
                End If
                ' First and last name are joined by one space. "Ann" and "Lee" give "Ann Lee"; two
                ' empty names give a single space.
                strHDUserFullName = strHDUserFirstName + " " + strHDUserLastName
            Else
                intHDUserID = 0
                strHDUserFirstName = ""
                strHDUserLastName = ""
                strHDUserFullName = ""
            End If
            ' A NULL date becomes Nothing, that is DateTime.MinValue. The save methods write
            ' MinValue back as NULL, so a NULL read in is stored again as NULL.
            If Not IsDBNull(drReader.Item("DateEntered")) Then
                datDateEntered = CDate(drReader.Item("DateEntered"))
            Else
                datDateEntered = Nothing
            End If
            If Not IsDBNull(drReader.Item("LastUpdated")) Then
                datLastUpdated = CDate(drReader.Item("LastUpdated"))
            Else
                datLastUpdated = Nothing
            End If
            If Not IsDBNull(drReader.Item("DateStarted")) Then
                datDateStarted = CDate(drReader.Item("DateStarted"))
            Else
                datDateStarted = Nothing
            End If
            If Not IsDBNull(drReader.Item("DueDate")) Then
                datDueDate = CDate(drReader.Item("DueDate"))
            Else
                datDueDate = Nothing
            End If
            If Not IsDBNull(drReader.Item("DateCompleted")) Then
                datDateCompleted = CDate(drReader.Item("DateCompleted"))
            Else
                datDateCompleted = Nothing
            End If
            ' Loaded for callers only. Both save methods compute their own mask and never read
            ' this value.
            If Not IsDBNull(drReader.Item("SysReplication")) Then
                intSysReplication = CInt(drReader.Item("SysReplication"))
            Else
                intSysReplication = 0
            End If
            If Not IsDBNull(drReader.Item("DistributionGroupID")) Then
                intDistributionGroupID = CInt(drReader.Item("DistributionGroupID"))
            Else
                intDistributionGroupID = 0
            End If
            ' DistributionGroup is the subquery alias. Its value lands in
            ' AssignedToDistributionGroup, which no save method writes back.
            If Not IsDBNull(drReader.Item("DistributionGroup")) Then
                strAssignedToDistributionGroup = CStr(drReader.Item("DistributionGroup"))
            Else
                strAssignedToDistributionGroup = ""
            End If
            If Not IsDBNull(drReader.Item("AssignedToCompanyID")) Then
                intAssignedToCompanyID = CInt(drReader.Item("AssignedToCompanyID"))
            Else
                intAssignedToCompanyID = 0
            End If
            If Not IsDBNull(drReader.Item("AssignedToContactID")) Then
                intAssignedToContactID = CInt(drReader.Item("AssignedToContactID"))
            Else
                intAssignedToContactID = 0
            End If
            If Not IsDBNull(drReader.Item("AssignedToCompanyIDGUID")) Then
                strAssignedToCompanyIDGUID = CStr(drReader.Item("AssignedToCompanyIDGUID"))
            Else
                strAssignedToCompanyIDGUID = ""
            End If
            If Not IsDBNull(drReader.Item("AssignedToContactIDGUID")) Then
                strAssignedToContactIDGUID = CStr(drReader.Item("AssignedToContactIDGUID"))
            Else
                strAssignedToContactIDGUID = ""
            End If

            ' These names come from the correlated subqueries. Only this method and Clear change
            ' them.
            If Not IsDBNull(drReader.Item("ActionType")) Then
                strActionType = CStr(drReader.Item("ActionType"))
            Else
                strActionType = ""
            End If
            If Not IsDBNull(drReader.Item("ActionCustom1")) Then
                strActionCustom1 = CStr(drReader.Item("ActionCustom1"))
            Else
                strActionCustom1 = ""
            End If
            If Not IsDBNull(drReader.Item("ActionCustom2")) Then
                strActionCustom2 = CStr(drReader.Item("ActionCustom2"))
            Else
                strActionCustom2 = ""
            End If
            If Not IsDBNull(drReader.Item("ActionCustom3")) Then
                strActionCustom3 = CStr(drReader.Item("ActionCustom3"))
            Else
                strActionCustom3 = ""
            End If
            If Not IsDBNull(drReader.Item("ActionStatus")) Then
                strActionStatus = CStr(drReader.Item("ActionStatus"))
            Else
                strActionStatus = ""
            End If
            If Not IsDBNull(drReader.Item("Risk")) Then
                strRisk = CStr(drReader.Item("Risk"))
            Else
                strRisk = ""
            End If
            ' A NULL ActionCheck1 reads as False, so a later save stores 0 in place of the NULL.
            If Not IsDBNull(drReader.Item("ActionCheck1")) Then
                ' CBool turns the column value into True or False. A non-NULL value that is true
                ' sets the flag, and anything else clears it.
                If CBool(drReader.Item("ActionCheck1")) = True Then
                    blnActionCheck1 = True
                Else
                    blnActionCheck1 = False
                End If
            Else
                blnActionCheck1 = False
            End If
            If Not IsDBNull(drReader.Item("AssignedToCompanyName")) Then
                strAssignedToCompanyName = CStr(drReader.Item("AssignedToCompanyName"))
            Else
                strAssignedToCompanyName = ""
            End If
            If Not IsDBNull(drReader.Item("AssignedToJobTitle")) Then
                strAssignedToJobTitle = CStr(drReader.Item("AssignedToJobTitle"))
            Else
                strAssignedToJobTitle = ""
            End If
            If Not IsDBNull(drReader.Item("AssignedToFirstName")) Then
                strAssignedToFirstName = CStr(drReader.Item("AssignedToFirstName"))
            Else
                strAssignedToFirstName = ""
            End If
            If Not IsDBNull(drReader.Item("AssignedToLastName")) Then
                strAssignedToLastName = CStr(drReader.Item("AssignedToLastName"))
            Else
                strAssignedToLastName = ""
            End If
            If Not IsDBNull(drReader.Item("AssignedToEmail")) Then
                strAssignedToEmail = CStr(drReader.Item("AssignedToEmail"))
            Else
                strAssignedToEmail = ""
            End If
            If Not IsDBNull(drReader.Item("AssignedToUsername")) Then
                strAssignedToUsername = CStr(drReader.Item("AssignedToUsername"))
            Else
                strAssignedToUsername = ""
            End If
            If Not IsDBNull(drReader.Item("AssignedToPhone")) Then
                strAssignedToPhone = CStr(drReader.Item("AssignedToPhone"))
            Else
                strAssignedToPhone = ""
            End If
            If Not IsDBNull(drReader.Item("AssignedToDivision")) Then
                strAssignedToDivision = CStr(drReader.Item("AssignedToDivision"))
            Else
                strAssignedToDivision = ""
            End If
            If Not IsDBNull(drReader.Item("AssignedToDepartment")) Then
                strAssignedToDepartment = CStr(drReader.Item("AssignedToDepartment"))
            Else
                strAssignedToDepartment = ""
            End If
            If Not IsDBNull(drReader.Item("AssignedToLocation")) Then
                strAssignedToLocation = CStr(drReader.Item("AssignedToLocation"))
            Else
                strAssignedToLocation = ""
            End If
            If Not IsDBNull(drReader.Item("AssignedToComputer")) Then
                strAssignedToComputer = CStr(drReader.Item("AssignedToComputer"))
            Else
                strAssignedToComputer = ""
            End If
        End If

        ' Closes the reader before the workflow query runs through its own new SqlDatabase.
        drReader.Close()
        drReader = Nothing

        ' This runs even when no row was found, so WorkflowPredecessorID and WorkflowSuccessorID
        ' always match tbl_ActionWorkflows for this TaskID, or are 0 when there is no workflow
        ' row.
        IsInWorkflow(intTaskID)

        ' True only when the tbl_Actions row was found. The workflow IDs were refreshed either
        ' way.
        Return blnAns
    End Function

    ''' <summary>
    ''' Saves this instance to tbl_Actions. A COUNT on TaskID chooses between INSERT and UPDATE, the
    ''' statement text is built from the fields, and the result is True when ExecuteNonQuery reports
    ''' at least one affected row. ConnectionString and TaskID must be set first, and SiteID must
    ''' keep the mask within Integer range.
    ''' </summary>
    Public Function SetTaskDetails() As Boolean
        Dim strInsert As String = String.Empty
        Dim strValues As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim intCount As Integer = 0
        Dim blnAns As Boolean = False
        Dim blnNewRecord As Boolean = False
        Dim intSysRep As Integer = 0

        blnAns = False
        ' Assumed new until the count below finds an existing row.
        blnNewRecord = True

        ' The replication mask is 2 raised to SiteID: SiteID 0 gives 1, SiteID 3 gives 8. The
        ' Double from ^ is narrowed to Integer, so SiteID must stay within 0 to 30; 31 or more
        ' overflows and throws. The SysReplication value loaded earlier is not used; every save
        ' writes this mask.
        intSysRep = 2 ^ intSiteID

        Dim strConn As String = strConnectionString
        Dim datasource As SqlDatabase

        datasource = New SqlDatabase(strConnectionString)

        ' This count decides between INSERT and UPDATE. Any non-zero count, duplicates included,
        ' takes the UPDATE path, which then changes every row with this TaskID.
        strSQL = "SELECT COUNT(TaskID) AS NumRec FROM tbl_Actions WHERE TaskID = " & _
                 intTaskID.ToString

        ' COUNT returns exactly one row, so Read succeeds and intCount stays 0 only when no row
        ' has this TaskID. For example, an existing task gives NumRec 1, so blnNewRecord becomes
        ' False and the UPDATE is built.
        Dim drReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)

        intCount = 0
        If drReader.Read() Then
            intCount = CInt(drReader.Item("NumRec"))
        End If
        If intCount <> 0 Then
            blnNewRecord = False
        End If

        ' The count reader is closed before the INSERT or UPDATE is sent.
        drReader.Close()
        drReader = Nothing

        ' A distribution group takes precedence over an individual assignee. The individual fields
        ' are blanked on this object itself, not just in the SQL, so later reads and audit
        ' comparisons see the blanks. AssignedToJobTitle is not among them and is saved as set.
        If DistributionGroupID > 0 Then
            AssignedToCompanyID = 0
            AssignedToContactID = 0
            AssignedToCompanyIDGUID = ""
            AssignedToContactIDGUID = ""
            AssignedToCompanyName = ""
            AssignedToFirstName = ""
            AssignedToLastName = ""
            AssignedToEmail = ""
            AssignedToPhone = ""
            AssignedToDivision = ""
            AssignedToDepartment = ""
            AssignedToLocation = ""
            AssignedToComputer = ""
            AssignedToUsername = ""
        End If

        ' Only the INSERT writes TaskID, RecordID, RecordTypeID, SiteID, HDUserID and DateEntered.
        ' The UPDATE leaves these as first saved, so changing them on an existing task does not
        ' reach tbl_Actions.
        If blnNewRecord = True Then
            strInsert = "(TaskID, RecordID, RecordTypeID, SiteID, HDUserID, ActionTitle, ActionDescription, ActionTypeID, " & _
                         "ActionCustom1ID, ActionCustom2ID, ActionCustom3ID, Notes, ActionStatusID, PercentComplete, " & _
                         "DateEntered, LastUpdated, DateStarted, DueDate, DateCompleted, RiskID, ActionCheck1, " & _
                         "Resolution, DistributionGroupID, AssignedToCompanyID, AssignedToContactID, AssignedToCompanyIDGUID, AssignedToContactIDGUID, AssignedToCompanyName, AssignedToJobTitle, " & _
                         "AssignedToFirstName, AssignedToLastName, AssignedToEmail, AssignedToUsername, AssignedToPhone, " & _
                         "AssignedToDivision, AssignedToDepartment, AssignedToLocation, AssignedToComputer, " & _
                         "SysReplication)"

            ' Every text value has its single quotes doubled so it stays one SQL literal, and the
            ' N prefix makes it a Unicode literal. A string property never set is Nothing; Replace
            ' and & turn it into an empty literal, so unset text is stored as an empty string, not
            ' NULL.
            strValues = "(" & _
                         intTaskID.ToString & ", " & _
                         intRecordID.ToString & ", " & _
                         intRecordTypeID.ToString & ", " & _
                         intSiteID.ToString & ", " & _
                         HDUserID.ToString & ", " & _
                         "N'" & Replace(strActionTitle, "'", "''") & "', " & _
                         "N'" & Replace(strActionDescription, "'", "''") & "', " & _
                         intActionTypeID.ToString & ", " & _
                         intActionCustom1ID.ToString & ", " & _
                         intActionCustom2ID.ToString & ", " & _
                         intActionCustom3ID.ToString & ", " & _
                         "N'" & Replace(strNotes, "'", "''") & "', " & _
                         intActionStatusID.ToString & ", " & _
                         intPercentComplete.ToString & ", " & _
                         "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                         "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            ' Nothing for a Date is DateTime.MinValue, the value GetTaskDetails uses for a NULL
            ' column. Mapping it back to NULL keeps unset dates as NULL in the table.
            If datDateStarted = Nothing Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datDateStarted.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            If datDueDate = Nothing Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datDueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            If datDateCompleted = Nothing Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datDateCompleted.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strValues = strValues & _
                         intRiskID.ToString & ", "
            ' ActionCheck1 is written as the number 1 or 0, not as a literal.
            If blnActionCheck1 Then
                strValues = strValues & "1, "
            Else
                strValues = strValues & "0, "
            End If
            ' The two GUID values are written without the N prefix, while every other text value
            ' in this list has it.
            strValues = strValues & _
                         "N'" & Replace(strResolution, "'", "''") & "', " & _
                         intDistributionGroupID.ToString & ", " & _
                         intAssignedToCompanyID.ToString & ", " & _
                         intAssignedToContactID.ToString & ", " & _
                         "'" & Replace(strAssignedToCompanyIDGUID, "'", "''") & "', " & _
                         "'" & Replace(strAssignedToContactIDGUID, "'", "''") & "', " & _
                         "N'" & Replace(strAssignedToCompanyName, "'", "''") & "', " & _
                         "N'" & Replace(strAssignedToJobTitle, "'", "''") & "', " & _
                         "N'" & Replace(strAssignedToFirstName, "'", "''") & "', " & _
                         "N'" & Replace(strAssignedToLastName, "'", "''") & "', " & _
                         "N'" & Replace(strAssignedToEmail, "'", "''") & "', " & _
                         "N'" & Replace(strAssignedToUsername, "'", "''") & "', " & _
                         "N'" & Replace(strAssignedToPhone, "'", "''") & "', " & _
                         "N'" & Replace(strAssignedToDivision, "'", "''") & "', " & _
                         "N'" & Replace(strAssignedToDepartment, "'", "''") & "', " & _
                         "N'" & Replace(strAssignedToLocation, "'", "''") & "', " & _
                         "N'" & Replace(strAssignedToComputer, "'", "''") & "', " & _
                         intSysRep.ToString & ")"
            ' The column list and the value list are built separately and must stay in the same
            ' order. Adding a column means adding it to both, in the same position.
            strSQL = "INSERT INTO tbl_Actions " & strInsert & " VALUES " & strValues
        Else
            ' LastUpdated is stamped with local Now on every save, even when no field changed.
            ' SysReplication is rewritten from the SiteID mask even though SiteID itself is not.
            strSQL = "UPDATE tbl_Actions Set " & _
                    "SysReplication = " & intSysRep.ToString & ", " & _
                    "LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                    "ActionTitle = N'" & Replace(strActionTitle, "'", "''") & "', " & _
                    "ActionDescription = N'" & Replace(strActionDescription, "'", "''") & "', " & _
                    "ActionTypeID = " & intActionTypeID.ToString & ", " & _
                    "ActionCustom1ID = " & intActionCustom1ID.ToString & ", " & _
                    "ActionCustom2ID = " & intActionCustom2ID.ToString & ", " & _
                    "ActionCustom3ID = " & intActionCustom3ID.ToString & ", " & _
                    "Notes = N'" & Replace(strNotes, "'", "''") & "', " & _
                    "Resolution = N'" & Replace(strResolution, "'", "''") & "', " & _
                    "ActionStatusID = " & intActionStatusID.ToString & ", " & _
                    "PercentComplete = " & intPercentComplete.ToString & ", " & _
                    "RiskID = " & intRiskID.ToString & ", "
            ' Dates in the UPDATE follow the INSERT's rule: MinValue becomes NULL, and any other
            ' value becomes invariant text with an eight-digit year-month-day, a space and a
            ' 24-hour time. SQL Server reads that unseparated date form the same way whatever its
            ' language setting.
            If datDateStarted = Nothing Then
                strSQL = strSQL & "DateStarted = NULL, "
            Else
                strSQL = strSQL & "DateStarted = '" & datDateStarted.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            If datDueDate = Nothing Then
                strSQL = strSQL & "DueDate = NULL, "
            Else
                strSQL = strSQL & "DueDate = '" & datDueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            If datDateCompleted = Nothing Then
                strSQL = strSQL & "DateCompleted = NULL, "
            Else
                strSQL = strSQL & "DateCompleted = '" & datDateCompleted.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            ' Written as 1 or 0, as in the INSERT.
            If blnActionCheck1 Then
                strSQL = strSQL & "ActionCheck1 = 1, "
            Else
                strSQL = strSQL & "ActionCheck1 = 0, "
            End If
            ' The last assignment ends without a comma and leads straight into the WHERE clause. A
            ' column added after AssignedToComputer needs a comma inserted before it.
            strSQL = strSQL & _
                    "DistributionGroupID = " & intDistributionGroupID.ToString & ", " & _
                    "AssignedToCompanyID = " & intAssignedToCompanyID.ToString & ", " & _
                    "AssignedToContactID = " & intAssignedToContactID.ToString & ", " & _
                    "AssignedToCompanyIDGUID = '" & Replace(strAssignedToCompanyIDGUID, "'", "''") & "', " & _
                    "AssignedToContactIDGUID = '" & Replace(strAssignedToContactIDGUID, "'", "''") & "', " & _
                    "AssignedToCompanyName = N'" & Replace(strAssignedToCompanyName, "'", "''") & "', " & _
                    "AssignedToJobTitle = N'" & Replace(strAssignedToJobTitle, "'", "''") & "', " & _
                    "AssignedToFirstName = N'" & Replace(strAssignedToFirstName, "'", "''") & "', " & _
                    "AssignedToLastName = N'" & Replace(strAssignedToLastName, "'", "''") & "', " & _
                    "AssignedToEmail = N'" & Replace(strAssignedToEmail, "'", "''") & "', " & _
                    "AssignedToUsername = N'" & Replace(strAssignedToUsername, "'", "''") & "', " & _
                    "AssignedToPhone = N'" & Replace(strAssignedToPhone, "'", "''") & "', " & _
                    "AssignedToDivision = N'" & Replace(strAssignedToDivision, "'", "''") & "', " & _
                    "AssignedToDepartment = N'" & Replace(strAssignedToDepartment, "'", "''") & "', " & _
                    "AssignedToLocation = N'" & Replace(strAssignedToLocation, "'", "''") & "', " & _
                    "AssignedToComputer = N'" & Replace(strAssignedToComputer, "'", "''") & "' " & _
                    "WHERE TaskID = " & intTaskID.ToString
        End If
        ' Returns True when at least one row was affected. A failing statement throws from
        ' ExecuteNonQuery rather than returning False.
        If datasource.ExecuteNonQuery(CommandType.Text, strSQL) <> 0 Then
            blnAns = True
        End If

        datasource = Nothing

        ' False when ExecuteNonQuery reported no affected rows.
        Return blnAns
    End Function

    ''' <summary>
    ''' Loads the tbl_ActionEscalations row for TaskID. It also overwrites SiteID and SysReplication
    ''' with that row's values, so calling it after GetTaskDetails can change the SiteID that later
    ''' saves and audit entries use. If no row matches, every field keeps its value and the result
    ''' is False.
    ''' </summary>
    Public Function GetTaskEscalations() As Boolean
        Dim blnAns As Boolean = False

        Dim strSQL As String = String.Empty
        Dim datasource As SqlDatabase

        ' A new SqlDatabase per call, as in GetTaskDetails.
        datasource = New SqlDatabase(strConnectionString)
        blnAns = False

        ' SiteID and SysReplication are read from the escalation row here, not from tbl_Actions.
        strSQL = "SELECT SiteID, SysReplication, Trigger1, Recipients1, TriggerStatus1, Trigger2, Recipients2, TriggerStatus2, Trigger3, " & _
                    "Recipients3, TriggerStatus3, Trigger4, Recipients4, TriggerStatus4, Trigger5, Recipients5, TriggerStatus5 " & _
                    "FROM tbl_ActionEscalations WHERE TaskID = " & _
                 intTaskID.ToString

        Dim drReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)

        ' Only the first matching row is used, and each column follows the same NULL-to-default
        ' rule as GetTaskDetails.
        If drReader.Read() Then
            blnAns = True

            If Not IsDBNull(drReader.Item("SiteID")) Then
                intSiteID = CInt(drReader.Item("SiteID"))
            Else
                intSiteID = 0
            End If
            If Not IsDBNull(drReader.Item("SysReplication")) Then
                intSysReplication = CInt(drReader.Item("SysReplication"))
            Else
                intSysReplication = 0
            End If
            ' A NULL trigger becomes Nothing, that is MinValue, which SetTaskEscalations writes
            ' back as NULL.
            If Not IsDBNull(drReader.Item("Trigger1")) Then
                datTrigger1 = CDate(drReader.Item("Trigger1"))
            Else
                datTrigger1 = Nothing
            End If
            If Not IsDBNull(drReader.Item("Recipients1")) Then
                strRecipients1 = CStr(drReader.Item("Recipients1"))
            Else
                strRecipients1 = ""
            End If
            If Not IsDBNull(drReader.Item("TriggerStatus1")) Then
                intTriggerStatus1 = CInt(drReader.Item("TriggerStatus1"))
            Else
                intTriggerStatus1 = 0
            End If
            If Not IsDBNull(drReader.Item("Trigger2")) Then
                datTrigger2 = CDate(drReader.Item("Trigger2"))
            Else
                datTrigger2 = Nothing
            End If
            If Not IsDBNull(drReader.Item("Recipients2")) Then
                strRecipients2 = CStr(drReader.Item("Recipients2"))
            Else
                strRecipients2 = ""
            End If
            If Not IsDBNull(drReader.Item("TriggerStatus2")) Then
                intTriggerStatus2 = CInt(drReader.Item("TriggerStatus2"))
            Else
                intTriggerStatus2 = 0
            End If
            If Not IsDBNull(drReader.Item("Trigger3")) Then
                datTrigger3 = CDate(drReader.Item("Trigger3"))
            Else
                datTrigger3 = Nothing
            End If
            If Not IsDBNull(drReader.Item("Recipients3")) Then
                strRecipients3 = CStr(drReader.Item("Recipients3"))
            Else
                strRecipients3 = ""
            End If
            If Not IsDBNull(drReader.Item("TriggerStatus3")) Then
                intTriggerStatus3 = CInt(drReader.Item("TriggerStatus3"))
            Else
                intTriggerStatus3 = 0
            End If

            If Not IsDBNull(drReader.Item("Trigger4")) Then
                datTrigger4 = CDate(drReader.Item("Trigger4"))
            Else
                datTrigger4 = Nothing
            End If
            If Not IsDBNull(drReader.Item("Recipients4")) Then
                strRecipients4 = CStr(drReader.Item("Recipients4"))
            Else
                strRecipients4 = ""
            End If
            If Not IsDBNull(drReader.Item("TriggerStatus4")) Then
                intTriggerStatus4 = CInt(drReader.Item("TriggerStatus4"))
            Else
                intTriggerStatus4 = 0
            End If

            If Not IsDBNull(drReader.Item("Trigger5")) Then
                datTrigger5 = CDate(drReader.Item("Trigger5"))
            Else
                datTrigger5 = Nothing
            End If
            If Not IsDBNull(drReader.Item("Recipients5")) Then
                strRecipients5 = CStr(drReader.Item("Recipients5"))
            Else
                strRecipients5 = ""
            End If
            If Not IsDBNull(drReader.Item("TriggerStatus5")) Then
                intTriggerStatus5 = CInt(drReader.Item("TriggerStatus5"))
            Else
                intTriggerStatus5 = 0
            End If
        End If

        drReader.Close()
        drReader = Nothing

        ' True only when an escalation row was found.
        Return blnAns
    End Function

    ''' <summary>
    ''' Inserts or updates the single escalation row for TaskID, choosing between them by a COUNT
    ''' check as SetTaskDetails does. The UPDATE leaves SiteID as first inserted. Unset trigger
    ''' dates (MinValue) are stored as NULL, and unset recipients as an empty string.
    ''' </summary>
    Public Function SetTaskEscalations() As Boolean
        Dim strInsert As String = String.Empty
        Dim strValues As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim intCount As Integer = 0
        Dim blnAns As Boolean = False
        Dim blnNewRecord As Boolean = False
        Dim intSysRep As Integer = 0

        blnAns = False
        blnNewRecord = True

        ' The same mask as in SetTaskDetails, 2 ^ SiteID narrowed to Integer. SiteID 4 gives 16,
        ' and SiteID 31 or more throws before any query runs.
        intSysRep = 2 ^ intSiteID
        Dim strConn As String = strConnectionString
        Dim datasource As SqlDatabase

        datasource = New SqlDatabase(strConn)

        ' Any non-zero count takes the UPDATE path, whose WHERE clause matches every row with this
        ' TaskID.
        strSQL = "SELECT COUNT(TaskID) AS NumRec FROM tbl_ActionEscalations WHERE TaskID = " & _
                 intTaskID.ToString

        Dim drReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)

        intCount = 0
        If drReader.Read() Then
            intCount = CInt(drReader.Item("NumRec"))
        End If
        If intCount <> 0 Then
            blnNewRecord = False
        End If

        drReader.Close()
        drReader = Nothing

        If blnNewRecord = True Then
            ' The column list and the value list must stay in the same order, as in
            ' SetTaskDetails. The mask goes last in both.
            strInsert = "(TaskID, SiteID, Trigger1, Recipients1, TriggerStatus1, Trigger2, Recipients2, TriggerStatus2, Trigger3, Recipients3, TriggerStatus3, Trigger4, Recipients4, TriggerStatus4, Trigger5, Recipients5, TriggerStatus5, SysReplication)"
            ' TaskID and SiteID are written only here, on insert.
            strValues = "(" & _
                         intTaskID.ToString & ", " & _
                         intSiteID.ToString & ", "
            ' Each trigger group adds three values in order: NULL or the invariant date text, the
            ' recipients as a Unicode literal with quotes doubled, and the status as a number.
            If datTrigger1 = Nothing Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datTrigger1.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strValues = strValues & _
                        "N'" & Replace(strRecipients1, "'", "''") & "', " & _
                        intTriggerStatus1.ToString & ", "
            If datTrigger2 = Nothing Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datTrigger2.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strValues = strValues & _
                        "N'" & Replace(strRecipients2, "'", "''") & "', " & _
                        intTriggerStatus2.ToString & ", "
            If datTrigger3 = Nothing Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datTrigger3.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strValues = strValues & _
                        "N'" & Replace(strRecipients3, "'", "''") & "', " & _
                        intTriggerStatus3.ToString & ", "
            If datTrigger4 = Nothing Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datTrigger4.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strValues = strValues & _
                        "N'" & Replace(strRecipients4, "'", "''") & "', " & _
                        intTriggerStatus4.ToString & ", "
            If datTrigger5 = Nothing Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datTrigger5.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strValues = strValues & _
                        "N'" & Replace(strRecipients5, "'", "''") & "', " & _
                        intTriggerStatus5.ToString & ", "
            ' Closes the value list with the mask, matching the last entry of the column list.
            strValues = strValues & _
                        intSysRep.ToString & ")"
            strSQL = "INSERT INTO tbl_ActionEscalations " & strInsert & " VALUES " & strValues
        Else
            ' SysReplication is refreshed from the current SiteID mask even though this UPDATE
            ' does not rewrite SiteID.
            strSQL = "UPDATE tbl_ActionEscalations Set " & _
                    "SysReplication = " & intSysRep.ToString & ", "
            If datTrigger1 = Nothing Then
                strSQL = strSQL & "Trigger1 = NULL, "
            Else
                strSQL = strSQL & "Trigger1 = '" & datTrigger1.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strSQL = strSQL & _
                    "Recipients1 = N'" & Replace(strRecipients1, "'", "''") & "', " & _
                    "TriggerStatus1 = " & intTriggerStatus1.ToString & ", "
            If datTrigger2 = Nothing Then
                strSQL = strSQL & "Trigger2 = NULL, "
            Else
                strSQL = strSQL & "Trigger2 = '" & datTrigger2.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strSQL = strSQL & _
                    "Recipients2 = N'" & Replace(strRecipients2, "'", "''") & "', " & _
                    "TriggerStatus2 = " & intTriggerStatus2.ToString & ", "
            If datTrigger3 = Nothing Then
                strSQL = strSQL & "Trigger3 = NULL, "
            Else
                strSQL = strSQL & "Trigger3 = '" & datTrigger3.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strSQL = strSQL & _
                    "Recipients3 = N'" & Replace(strRecipients3, "'", "''") & "', " & _
                    "TriggerStatus3 = " & intTriggerStatus3.ToString & ", "
            If datTrigger4 = Nothing Then
                strSQL = strSQL & "Trigger4 = NULL, "
            Else
                strSQL = strSQL & "Trigger4 = '" & datTrigger4.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strSQL = strSQL & _
                    "Recipients4 = N'" & Replace(strRecipients4, "'", "''") & "', " & _
                    "TriggerStatus4 = " & intTriggerStatus4.ToString & ", "
            If datTrigger5 = Nothing Then
                strSQL = strSQL & "Trigger5 = NULL, "
            Else
                strSQL = strSQL & "Trigger5 = '" & datTrigger5.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            ' The last assignment carries the WHERE clause directly. A column added after
            ' TriggerStatus5 needs a comma before it, and the WHERE must stay at the end.
            strSQL = strSQL & _
                    "Recipients5 = N'" & Replace(strRecipients5, "'", "''") & "', " & _
                    "TriggerStatus5 = " & intTriggerStatus5.ToString & " WHERE TaskID = " & intTaskID.ToString


        End If

        ' True when at least one row changed. A failing statement throws instead of returning
        ' False.
        If datasource.ExecuteNonQuery(CommandType.Text, strSQL) <> 0 Then
            blnAns = True
        End If

        datasource = Nothing

        Return blnAns
    End Function

    ''' <summary>
    ''' Returns the ActionType name for an ID: "Unassigned" when no row matches, an empty string
    ''' when the row's name is NULL. The result is set through the function name, so there is no
    ''' Return statement.
    ''' </summary>
    Public Function GetTaskType(ByVal intKeyID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim dbname As String = String.Empty
        Dim strConn As String = strConnectionString
        Dim datasource As SqlDatabase

        datasource = New SqlDatabase(strConn)

        ' This default survives when Read finds no row, for example for an ID with no lookup row.
        GetTaskType = "Unassigned"
        ' The ID is added as digits, and only the first matching row is read.
        strSQL = "SELECT ActionType FROM tbl_ActionTypes WHERE ActionTypeID = " & intKeyID.ToString

        Dim drReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)

        If drReader.Read() Then
            If Not IsDBNull(drReader.Item("ActionType")) Then
                GetTaskType = CStr(drReader.Item("ActionType"))
            Else
                GetTaskType = ""
            End If
        End If

        ' The function value is already set through the function name, so closing the reader is
        ' the last step.
        drReader.Close()
        drReader = Nothing

    End Function

    ''' <summary>
    ''' Reads the stored status of any task without touching this instance. Returns 0 for a missing
    ''' row or a NULL status.
    ''' </summary>
    Public Function GetStatusIDByTaskID(ByVal TaskID As Integer) As Integer
        Dim strSQL As String = String.Empty
        Dim dbname As String = String.Empty
        Dim strConn As String = strConnectionString
        Dim datasource As SqlDatabase
        ' Stays 0 when no row is found.
        Dim intAns As Integer = 0

        datasource = New SqlDatabase(strConn)

        ' The parameter TaskID hides the TaskID property, so this query uses the argument, not
        ' this instance's task.
        strSQL = "SELECT ActionStatusID FROM tbl_Actions WHERE TaskID = " & TaskID.ToString

        Dim drReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)

        If drReader.Read() Then
            If Not IsDBNull(drReader.Item("ActionStatusID")) Then
                intAns = CInt(drReader.Item("ActionStatusID"))
            Else
                intAns = 0
            End If
        End If

        drReader.Close()
        drReader = Nothing

        ' This instance's fields are not touched, so the result can be compared with a loaded
        ' ActionStatusID to see whether the stored status differs.
        Return intAns

    End Function


    ''' <summary>
    ''' Same contract as GetTaskType, for tbl_ActionStatus: "Unassigned" when no row matches, an
    ''' empty string for a NULL name.
    ''' </summary>
    Public Function GetStatus(ByVal intKeyID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim dbname As String = String.Empty
        Dim strConn As String = strConnectionString
        Dim datasource As SqlDatabase

        datasource = New SqlDatabase(strConn)

        ' Returned as it stands when no tbl_ActionStatus row matches the ID.
        GetStatus = "Unassigned"
        strSQL = "SELECT ActionStatus FROM tbl_ActionStatus WHERE ActionStatusID = " & intKeyID.ToString

        Dim drReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)

        ' A found row with a NULL name replaces the default with an empty string.
        If drReader.Read() Then
            If Not IsDBNull(drReader.Item("ActionStatus")) Then
                GetStatus = CStr(drReader.Item("ActionStatus"))
            Else
                GetStatus = ""
            End If
        End If

        drReader.Close()
        drReader = Nothing

    End Function
    ''' <summary>
    ''' Same contract as GetTaskType, for tbl_ActionRisk.
    ''' </summary>
    Public Function GetRisk(ByVal intKeyID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim dbname As String = String.Empty
        Dim strConn As String = strConnectionString
        Dim datasource As SqlDatabase

        datasource = New SqlDatabase(strConn)

        ' Returned when no tbl_ActionRisk row matches the ID.
        GetRisk = "Unassigned"
        strSQL = "SELECT Risk FROM tbl_ActionRisk WHERE RiskID = " & intKeyID.ToString

        Dim drReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)

        If drReader.Read() Then
            If Not IsDBNull(drReader.Item("Risk")) Then
                GetRisk = CStr(drReader.Item("Risk"))
            Else
                GetRisk = ""
            End If
        End If

        drReader.Close()
        drReader = Nothing
    End Function

    ''' <summary>
    ''' Same contract as GetTaskType, for tbl_ActionCustom1.
    ''' </summary>
    Public Function GetCustom1(ByVal intKeyID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim dbname As String = String.Empty
        Dim strConn As String = strConnectionString
        Dim datasource As SqlDatabase

        datasource = New SqlDatabase(strConn)

        ' Returned when no tbl_ActionCustom1 row matches the ID.
        GetCustom1 = "Unassigned"
        strSQL = "SELECT ActionCustom1 FROM tbl_ActionCustom1 WHERE ActionCustom1ID = " & intKeyID.ToString

        Dim drReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)

        If drReader.Read() Then
            If Not IsDBNull(drReader.Item("ActionCustom1")) Then
                GetCustom1 = CStr(drReader.Item("ActionCustom1"))
            Else
                GetCustom1 = ""
            End If
        End If

        drReader.Close()
        drReader = Nothing
    End Function

    ''' <summary>
    ''' Same contract as GetTaskType, for tbl_ActionCustom2.
    ''' </summary>
    Public Function GetCustom2(ByVal intKeyID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim dbname As String = String.Empty
        Dim strConn As String = strConnectionString
        Dim datasource As SqlDatabase

        datasource = New SqlDatabase(strConn)

        ' Returned when no tbl_ActionCustom2 row matches the ID.
        GetCustom2 = "Unassigned"
        strSQL = "SELECT ActionCustom2 FROM tbl_ActionCustom2 WHERE ActionCustom2ID = " & intKeyID.ToString

        Dim drReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)

        If drReader.Read() Then
            If Not IsDBNull(drReader.Item("ActionCustom2")) Then
                GetCustom2 = CStr(drReader.Item("ActionCustom2"))
            Else
                GetCustom2 = ""
            End If
        End If

        drReader.Close()
        drReader = Nothing
    End Function

    ''' <summary>
    ''' Same contract as GetTaskType, for tbl_ActionCustom3.
    ''' </summary>
    Public Function GetCustom3(ByVal intKeyID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim dbname As String = String.Empty
        Dim strConn As String = strConnectionString
        Dim datasource As SqlDatabase

        datasource = New SqlDatabase(strConn)

        ' Returned when no tbl_ActionCustom3 row matches the ID.
        GetCustom3 = "Unassigned"
        strSQL = "SELECT ActionCustom3 FROM tbl_ActionCustom3 WHERE ActionCustom3ID = " & intKeyID.ToString

        Dim drReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)

        If drReader.Read() Then
            If Not IsDBNull(drReader.Item("ActionCustom3")) Then
                GetCustom3 = CStr(drReader.Item("ActionCustom3"))
            Else
                GetCustom3 = ""
            End If
        End If

        drReader.Close()
        drReader = Nothing
    End Function

    ''' <summary>
    ''' Resets every loaded and saved field to 0, an empty string or Nothing, the workflow IDs
    ''' included. ConnectionString, AssignedToDistributionGroup and ReasonForRejection keep their
    ''' values. Always returns True.
    ''' </summary>
    Public Function Clear() As Boolean

        ' TaskID becomes 0 as well, so a save right after Clear counts, and then inserts or
        ' updates, rows with TaskID 0.
        intTaskID = 0
        intRecordID = 0
        intRecordTypeID = 0
        intSiteID = 0
        intSysReplication = 0
        intHDUserID = 0
        intActionTypeID = 0
        intActionStatusID = 0
        intPercentComplete = 0
        intActionCustom1ID = 0
        intActionCustom2ID = 0
        intActionCustom3ID = 0
        intRiskID = 0
        intTriggerStatus1 = 0
        intTriggerStatus2 = 0
        intTriggerStatus3 = 0
        intTriggerStatus4 = 0
        intTriggerStatus5 = 0
        intDistributionGroupID = 0
        ' Text fields become empty strings. A save writes these as empty literals.
        strHDUserFirstName = ""
        strHDUserLastName = ""
        strHDUserFullName = ""
        strActionTitle = ""
        strActionDescription = ""
        strNotes = ""
        strResolution = ""
        strActionType = ""
        strActionStatus = ""
        strActionCustom1 = ""
        strActionCustom2 = ""
        strActionCustom3 = ""
        strRisk = ""
        strRecipients1 = ""
        strRecipients2 = ""
        strRecipients3 = ""
        strRecipients4 = ""
        strRecipients5 = ""
        ' Dates become Nothing, which both save methods write as NULL.
        datDateEntered = Nothing
        datLastUpdated = Nothing
        datDateStarted = Nothing
        datDueDate = Nothing
        datDateCompleted = Nothing
        datTrigger1 = Nothing
        datTrigger2 = Nothing
        datTrigger3 = Nothing
        datTrigger4 = Nothing
        datTrigger5 = Nothing
        intAssignedToCompanyID = 0
        intAssignedToContactID = 0
        strAssignedToCompanyIDGUID = ""
        strAssignedToContactIDGUID = ""
        strAssignedToCompanyName = ""
        strAssignedToJobTitle = ""
        strAssignedToFirstName = ""
        strAssignedToLastName = ""
        strAssignedToEmail = ""
        strAssignedToUsername = ""
        strAssignedToPhone = ""
        strAssignedToDivision = ""
        strAssignedToDepartment = ""
        strAssignedToLocation = ""
        strAssignedToComputer = ""
        ' Reset directly here, since the properties are read-only and only IsInWorkflow sets them
        ' otherwise.
        intWorkflowPredecessorID = 0
        intWorkflowSuccessorID = 0
        blnActionCheck1 = False

        Return True

    End Function

    ''' <summary>
    ''' Forwards to TaskActionDetails.Update_AuditLog with this instance's ConnectionString and
    ''' returns its result. Elsewhere in this class that result is used as the entry's ActionCount.
    ''' The parameters hide the fields of the same names, so intTaskID, intSiteID and intHDUserID
    ''' here are the arguments.
    ''' </summary>
    Public Function Update_TaskAuditLog( _
        ByVal intTaskID As Integer, _
        ByVal intRecordID As Integer, _
        ByVal intRecordTypeID As Integer, _
        ByVal intSiteID As Integer, _
        ByVal intActionID As Integer, _
        ByVal intHDUserID As Integer, _
        ByVal strActionDesc As String, _
        ByVal strMailFrom As String, _
        ByVal strMailTo As String, _
        ByVal strMailCc As String, _
        ByVal strMailBcc As String, _
        ByVal strSubject As String, _
        ByVal strBodyText As String, _
        ByVal strPerformedOn As String, _
        ByVal intTotalSecs As Integer, _
        ByVal intResolvedByID As Integer, _
        ByVal intSendMail As Integer, _
        ByVal intIsUnread As Integer, _
        Optional ByVal strGeoLocation As String = "") As Integer

        ' A new TaskActionDetails on each call, so no state is shared between entries.
        Dim myTaskAuditLog As New TaskActionDetails

        myTaskAuditLog.ConnectionString = strConnectionString

        ' Every argument passes through in the same order, and strGeoLocation defaults to an empty
        ' string.
        Return myTaskAuditLog.Update_AuditLog( _
            intTaskID, _
            intRecordID, _
            intRecordTypeID, _
            intSiteID, _
            intActionID, _
            intHDUserID, _
            strActionDesc, _
            strMailFrom, _
            strMailTo, _
            strMailCc, _
            strMailBcc, _
            strSubject, _
            strBodyText, _
            strPerformedOn, _
            intTotalSecs, _
            intResolvedByID, _
            intSendMail, _
            intIsUnread, _
            strGeoLocation)

    End Function

    ''' <summary>
    ''' Writes one audit entry, each with its own action ID, for every field that differs between
    ''' oTaskDetailsOld and oTaskDetailsNew. It always returns True. Site and user come from this
    ''' instance's SiteID and HDUserID, not from either argument. Lookup names for changed IDs are
    ''' fetched through oTaskDetailsNew, so its ConnectionString must be set. The entries up to Date
    ''' Completed carry strMailFrom; the assignment, trigger and recipient entries pass an empty
    ''' sender.
    ''' </summary>
    Public Function GenerateAuditLogs( _
        ByVal oTaskDetailsOld As TaskDetails, _
        ByVal oTaskDetailsNew As TaskDetails, _
        ByVal oGlobalSettings As GlobalSettings, _
        Optional ByVal strGeoLocation As String = "", _
        Optional ByVal strMailFrom As String = "") As Boolean

        ' Reused for each entry. Every branch builds it fully before it is used.
        Dim strAuditDesc As String = String.Empty

        ' VB string = treats Nothing and "" as equal, so a field going from unset to empty logs
        ' nothing.
        If Not oTaskDetailsNew.ActionTitle = oTaskDetailsOld.ActionTitle Then
            ' The title goes through HtmlText on both sides, so "A & B" appears as "A &amp; B" in
            ' the text. The subject argument below still gets the raw title.
            strAuditDesc = "Task Title changed from" & "<br><br>" & HtmlText(oTaskDetailsOld.ActionTitle) & "<br><br>" & "to" & "<br><br>" & HtmlText(oTaskDetailsNew.ActionTitle)
            ' The arguments after the description are, in order: mail from, to, cc, bcc, subject,
            ' body text, performed-on, total seconds, resolved-by, SendMail and IsUnread. Each
            ' field entry here passes the new title as subject, empty recipients, SendMail 1 and
            ' IsUnread 1.
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                50, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.ActionDescription = oTaskDetailsOld.ActionDescription Then
            ' The old and new descriptions are joined into the text as they stand.
            strAuditDesc = "Task Details changed from" & "<br><br>" & oTaskDetailsOld.ActionDescription & "<br><br>" & "to" & "<br><br>" & oTaskDetailsNew.ActionDescription
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                51, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.Notes = oTaskDetailsOld.Notes Then
            ' Same entry shape with action 52, with the notes placed in the text unencoded.
            strAuditDesc = "Task Notes changed from" & "<br><br>" & oTaskDetailsOld.Notes & "<br><br>" & "to" & "<br><br>" & oTaskDetailsNew.Notes
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                52, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.Resolution = oTaskDetailsOld.Resolution Then
            ' Same entry shape with action 53.
            strAuditDesc = "Task Resolution changed from" & "<br><br>" & oTaskDetailsOld.Resolution & "<br><br>" & "to" & "<br><br>" & oTaskDetailsNew.Resolution
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                53, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        ' Old and new type names are looked up separately, each with its own query. An ID with no
        ' lookup row shows as Unassigned in the text.
        If Not oTaskDetailsNew.ActionTypeID = oTaskDetailsOld.ActionTypeID Then
            ' Both names are read through oTaskDetailsNew, which runs one query per side. For
            ' example, a change from ID 2 to ID 5 queries tbl_ActionTypes for 2 and then for 5.
            strAuditDesc = "Task Type changed from" & "<br><br>" & oTaskDetailsNew.GetTaskType(oTaskDetailsOld.ActionTypeID) & "<br><br>" & "to" & "<br><br>" & oTaskDetailsNew.GetTaskType(oTaskDetailsNew.ActionTypeID)
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                54, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        ' The status entry is written first, then the completion stamp and the workflow step. All
        ' of these happen before the remaining field comparisons.
        If Not oTaskDetailsNew.ActionStatusID = oTaskDetailsOld.ActionStatusID Then
            ' Status names come from GetStatus. An old status with no lookup row, for example 0,
            ' shows as "Unassigned".
            strAuditDesc = "Task Status changed from" & "<br><br>" & oTaskDetailsNew.GetStatus(oTaskDetailsOld.ActionStatusID) & "<br><br>" & "to" & "<br><br>" & oTaskDetailsNew.GetStatus(oTaskDetailsNew.ActionStatusID)
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                55, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
            ' This runs before the DateCompleted comparison further down, so the stamp set here is
            ' also logged as a Date Completed change. It changes only the object passed in. This
            ' method never writes tbl_Actions, so the stamp reaches the database only if the
            ' caller saves oTaskDetailsNew afterwards.
            If oTaskDetailsNew.ActionStatusID = 1 Then
                ' Assigned through the private field, which code in this class may reach on
                ' another instance. The value is the local clock time.
                oTaskDetailsNew.datDateCompleted = Now
            End If
            'Handle completed or rejected task workflow
            If oTaskDetailsNew.ActionStatusID = 1 Or _
               oTaskDetailsNew.ActionStatusID = 7 Or _
               oTaskDetailsNew.ActionStatusID = 10 Then

                ' A rejection reason is logged (action 270) only when the status changes to 1, 7
                ' or 10 and the reason is not empty. A reason set without such a status change is
                ' not logged.
                If Not oTaskDetailsNew.ReasonForRejection = "" Then
                    strAuditDesc = "Reason For Rejection"
                    ' The reason travels as the body text argument, with the fixed description
                    ' "Reason For Rejection" and the new title as subject.
                    Update_TaskAuditLog( _
                        oTaskDetailsNew.TaskID, _
                        oTaskDetailsNew.RecordID, _
                        oTaskDetailsNew.RecordTypeID, _
                        intSiteID, _
                        270, _
                        intHDUserID, _
                        strAuditDesc, _
                        strMailFrom, _
                        "", _
                        "", _
                        "", _
                        oTaskDetailsNew.ActionTitle, _
                        oTaskDetailsNew.ReasonForRejection, _
                        "", _
                        0, _
                        0, _
                        1, _
                        1, _
                        strGeoLocation)
                End If

                ' CheckTaskWorkflow runs on this instance, not on oTaskDetailsNew. So this
                ' instance's ReasonForRejection, SiteID and HDUserID go into the neighbour's
                ' notice. The nested GenerateAuditLogs it runs sets the neighbour's status to 3 or
                ' 11. Neither is 1, 7 or 10, so CheckTaskWorkflow is not entered again, and a
                ' chain moves only one task per status change.
                CheckTaskWorkflow(oTaskDetailsNew, strGeoLocation)
            End If
        End If
        If Not oTaskDetailsNew.PercentComplete = oTaskDetailsOld.PercentComplete Then
            ' The text shows the plain numbers, for example a change from 20 to 50 reads "from
            ' <br><br>20<br><br>to<br><br>50".
            strAuditDesc = "Task Percent Complete changed from" & "<br><br>" & oTaskDetailsOld.PercentComplete.ToString & "<br><br>" & "to" & "<br><br>" & oTaskDetailsNew.PercentComplete.ToString
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                56, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        ' Risk names on both sides come from GetRisk, which gives "Unassigned" for an ID with no
        ' row.
        If Not oTaskDetailsNew.RiskID = oTaskDetailsOld.RiskID Then
            strAuditDesc = "Task Risk changed from" & "<br><br>" & oTaskDetailsNew.GetRisk(oTaskDetailsOld.RiskID) & "<br><br>" & "to" & "<br><br>" & oTaskDetailsNew.GetRisk(oTaskDetailsNew.RiskID)
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                57, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.ActionCustom1ID = oTaskDetailsOld.ActionCustom1ID Then
            ' The field's display name comes from the SysLabels setting. SysLabel24 to SysLabel27
            ' name Custom1, Custom2, Custom3 and ActionCheck1.
            strAuditDesc = "Task " & oGlobalSettings.SysLabels("SysLabel24") & " changed from" & "<br><br>" & oTaskDetailsNew.GetCustom1(oTaskDetailsOld.ActionCustom1ID) & "<br><br>" & "to" & "<br><br>" & oTaskDetailsNew.GetCustom1(oTaskDetailsNew.ActionCustom1ID)
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                60, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        ' The display name comes from the SysLabel25 setting, and the entry is action 61.
        If Not oTaskDetailsNew.ActionCustom2ID = oTaskDetailsOld.ActionCustom2ID Then
            strAuditDesc = "Task " & oGlobalSettings.SysLabels("SysLabel25") & " changed from" & "<br><br>" & oTaskDetailsNew.GetCustom2(oTaskDetailsOld.ActionCustom2ID) & "<br><br>" & "to" & "<br><br>" & oTaskDetailsNew.GetCustom2(oTaskDetailsNew.ActionCustom2ID)
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                61, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.ActionCustom3ID = oTaskDetailsOld.ActionCustom3ID Then
            ' The display name comes from the SysLabel26 setting, and the names on both sides come
            ' from GetCustom3.
            strAuditDesc = "Task " & oGlobalSettings.SysLabels("SysLabel26") & " changed from" & "<br><br>" & oTaskDetailsNew.GetCustom3(oTaskDetailsOld.ActionCustom3ID) & "<br><br>" & "to" & "<br><br>" & oTaskDetailsNew.GetCustom3(oTaskDetailsNew.ActionCustom3ID)
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                77, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        ' Boolean ToString puts True or False into the text.
        If Not oTaskDetailsNew.ActionCheck1 = oTaskDetailsOld.ActionCheck1 Then
            strAuditDesc = "Task " & oGlobalSettings.SysLabels("SysLabel27") & " changed from" & "<br><br>" & oTaskDetailsOld.ActionCheck1.ToString & "<br><br>" & "to" & "<br><br>" & oTaskDetailsNew.ActionCheck1.ToString
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                62, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        ' An unset date is DateTime.MinValue, so clearing a date logs MinValue as text, formatted
        ' by the current culture.
        If Not oTaskDetailsNew.DueDate = oTaskDetailsOld.DueDate Then
            strAuditDesc = "Task Due Date updated from " & oTaskDetailsOld.DueDate.ToString & " to " & oTaskDetailsNew.DueDate.ToString
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                58, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.DateCompleted = oTaskDetailsOld.DateCompleted Then
            ' When the status branch above stamped DateCompleted, this comparison sees the new
            ' time. A change to status 1 therefore yields both entry 55 and entry 59.
            strAuditDesc = "Task Date Completed updated from " & oTaskDetailsOld.DateCompleted.ToString & " to " & oTaskDetailsNew.DateCompleted.ToString
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                59, _
                intHDUserID, _
                strAuditDesc, _
                strMailFrom, _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        ' Only the distribution group ID and these text fields trigger the entry. A change to job
        ' title, company or contact ID, or either GUID on its own writes nothing. This description
        ' is split with line breaks, where the other entries use <br><br>.
        If Not oTaskDetailsNew.DistributionGroupID = oTaskDetailsOld.DistributionGroupID Or _
           Not oTaskDetailsNew.AssignedToCompanyName = oTaskDetailsOld.AssignedToCompanyName Or _
           Not oTaskDetailsNew.AssignedToUsername = oTaskDetailsOld.AssignedToUsername Or _
           Not oTaskDetailsNew.AssignedToFirstName = oTaskDetailsOld.AssignedToFirstName Or _
           Not oTaskDetailsNew.AssignedToLastName = oTaskDetailsOld.AssignedToLastName Or _
           Not oTaskDetailsNew.AssignedToEmail = oTaskDetailsOld.AssignedToEmail Or _
           Not oTaskDetailsNew.AssignedToPhone = oTaskDetailsOld.AssignedToPhone Or _
           Not oTaskDetailsNew.AssignedToDivision = oTaskDetailsOld.AssignedToDivision Or _
           Not oTaskDetailsNew.AssignedToDepartment = oTaskDetailsOld.AssignedToDepartment Or _
           Not oTaskDetailsNew.AssignedToLocation = oTaskDetailsOld.AssignedToLocation Or _
           Not oTaskDetailsNew.AssignedToComputer = oTaskDetailsOld.AssignedToComputer Then

            ' One entry holds the full before and after picture, twelve labelled lines per side,
            ' five of them labelled from the SysLabel15 to SysLabel19 settings. So even a single
            ' changed field shows every assignee field.
            strAuditDesc = "The Assigned To has been updated from " & vbCrLf & vbCrLf & _
                "Distribution Group: " & oTaskDetailsOld.AssignedToDistributionGroup & vbCrLf & _
                "Company: " & oTaskDetailsOld.AssignedToCompanyName & vbCrLf & _
                "JobTitle: " & oTaskDetailsOld.AssignedToJobTitle & vbCrLf & _
                "First Name: " & oTaskDetailsOld.AssignedToFirstName & vbCrLf & _
                "LastName: " & oTaskDetailsOld.AssignedToLastName & vbCrLf & _
                "Email: " & oTaskDetailsOld.AssignedToEmail & vbCrLf & _
                "Phone: " & oTaskDetailsOld.AssignedToPhone & vbCrLf & _
                CStr(oGlobalSettings.SysLabels("SysLabel15")) & ": " & oTaskDetailsOld.AssignedToDivision & vbCrLf & _
                CStr(oGlobalSettings.SysLabels("SysLabel16")) & ": " & oTaskDetailsOld.AssignedToDepartment & vbCrLf & _
                CStr(oGlobalSettings.SysLabels("SysLabel17")) & ": " & oTaskDetailsOld.AssignedToLocation & vbCrLf & _
                CStr(oGlobalSettings.SysLabels("SysLabel18")) & ": " & oTaskDetailsOld.AssignedToComputer & vbCrLf & _
                CStr(oGlobalSettings.SysLabels("SysLabel19")) & ": " & oTaskDetailsOld.AssignedToUsername & vbCrLf & vbCrLf & _
                "To " & vbCrLf & vbCrLf & _
                "Distribution Group: " & oTaskDetailsNew.AssignedToDistributionGroup & vbCrLf & _
                "Company: " & oTaskDetailsNew.AssignedToCompanyName & vbCrLf & _
                "JobTitle: " & oTaskDetailsNew.AssignedToJobTitle & vbCrLf & _
                "First Name: " & oTaskDetailsNew.AssignedToFirstName & vbCrLf & _
                "LastName: " & oTaskDetailsNew.AssignedToLastName & vbCrLf & _
                "Email: " & oTaskDetailsNew.AssignedToEmail & vbCrLf & _
                "Phone: " & oTaskDetailsNew.AssignedToPhone & vbCrLf & _
                CStr(oGlobalSettings.SysLabels("SysLabel15")) & ": " & oTaskDetailsNew.AssignedToDivision & vbCrLf & _
                CStr(oGlobalSettings.SysLabels("SysLabel16")) & ": " & oTaskDetailsNew.AssignedToDepartment & vbCrLf & _
                CStr(oGlobalSettings.SysLabels("SysLabel17")) & ": " & oTaskDetailsNew.AssignedToLocation & vbCrLf & _
                CStr(oGlobalSettings.SysLabels("SysLabel18")) & ": " & oTaskDetailsNew.AssignedToComputer & vbCrLf & _
                CStr(oGlobalSettings.SysLabels("SysLabel19")) & ": " & oTaskDetailsNew.AssignedToUsername & vbCrLf
            ' The subject is still the new title, and SendMail and IsUnread are 1 as in the field
            ' entries.
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                63, _
                intHDUserID, _
                strAuditDesc, _
                "", _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        ' Trigger and recipient entries pass an empty sender, unlike the field entries above.
        If Not oTaskDetailsNew.Trigger1 = oTaskDetailsOld.Trigger1 Then
            ' Action IDs 64 to 68 follow the trigger number. The text shows each date through
            ' Date.ToString.
            strAuditDesc = "Task Trigger 1 updated from " & oTaskDetailsOld.Trigger1.ToString & " to " & oTaskDetailsNew.Trigger1.ToString
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                64, _
                intHDUserID, _
                strAuditDesc, _
                "", _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.Trigger2 = oTaskDetailsOld.Trigger2 Then
            strAuditDesc = "Task Trigger 2 updated from " & oTaskDetailsOld.Trigger2.ToString & " to " & oTaskDetailsNew.Trigger2.ToString
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                65, _
                intHDUserID, _
                strAuditDesc, _
                "", _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.Trigger3 = oTaskDetailsOld.Trigger3 Then
            strAuditDesc = "Task Trigger 3 updated from " & oTaskDetailsOld.Trigger3.ToString & " to " & oTaskDetailsNew.Trigger3.ToString
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                66, _
                intHDUserID, _
                strAuditDesc, _
                "", _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.Trigger4 = oTaskDetailsOld.Trigger4 Then
            strAuditDesc = "Task Trigger 4 updated from " & oTaskDetailsOld.Trigger4.ToString & " to " & oTaskDetailsNew.Trigger4.ToString
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                67, _
                intHDUserID, _
                strAuditDesc, _
                "", _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.Trigger5 = oTaskDetailsOld.Trigger5 Then
            strAuditDesc = "Task Trigger 5 updated from " & oTaskDetailsOld.Trigger5.ToString & " to " & oTaskDetailsNew.Trigger5.ToString
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                68, _
                intHDUserID, _
                strAuditDesc, _
                "", _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.Recipients1 = oTaskDetailsOld.Recipients1 Then
            ' The recipients are HTML-encoded, so an entry such as "<x>" appears as "&lt;x&gt;".
            strAuditDesc = "Task Recipients 1 changed from" & "<br><br>" & HtmlText(oTaskDetailsOld.Recipients1) & "<br><br>" & "to" & "<br><br>" & HtmlText(oTaskDetailsNew.Recipients1)
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                69, _
                intHDUserID, _
                strAuditDesc, _
                "", _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.Recipients2 = oTaskDetailsOld.Recipients2 Then
            strAuditDesc = "Task Recipients 2 changed from" & "<br><br>" & HtmlText(oTaskDetailsOld.Recipients2) & "<br><br>" & "to" & "<br><br>" & HtmlText(oTaskDetailsNew.Recipients2)
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                70, _
                intHDUserID, _
                strAuditDesc, _
                "", _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.Recipients3 = oTaskDetailsOld.Recipients3 Then
            strAuditDesc = "Task Recipients 3 changed from" & "<br><br>" & HtmlText(oTaskDetailsOld.Recipients3) & "<br><br>" & "to" & "<br><br>" & HtmlText(oTaskDetailsNew.Recipients3)
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                71, _
                intHDUserID, _
                strAuditDesc, _
                "", _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.Recipients4 = oTaskDetailsOld.Recipients4 Then
            strAuditDesc = "Task Recipients 4 changed from" & "<br><br>" & HtmlText(oTaskDetailsOld.Recipients4) & "<br><br>" & "to" & "<br><br>" & HtmlText(oTaskDetailsNew.Recipients4)
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                72, _
                intHDUserID, _
                strAuditDesc, _
                "", _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If
        If Not oTaskDetailsNew.Recipients5 = oTaskDetailsOld.Recipients5 Then
            strAuditDesc = "Task Recipients 5 changed from" & "<br><br>" & HtmlText(oTaskDetailsOld.Recipients5) & "<br><br>" & "to" & "<br><br>" & HtmlText(oTaskDetailsNew.Recipients5)
            Update_TaskAuditLog( _
                oTaskDetailsNew.TaskID, _
                oTaskDetailsNew.RecordID, _
                oTaskDetailsNew.RecordTypeID, _
                intSiteID, _
                73, _
                intHDUserID, _
                strAuditDesc, _
                "", _
                "", _
                "", _
                "", _
                oTaskDetailsNew.ActionTitle, _
                "", _
                "", _
                0, _
                0, _
                1, _
                1, _
                strGeoLocation)
        End If

        ' True however many entries were written and whatever the audit calls returned.
        Return True

    End Function

    ''' <summary>
    ''' HTML-encodes plain-text values (title, recipients) for the HTML audit entries.
    ''' </summary>
    Private Shared Function HtmlText(ByVal value As String) As String
        ' HtmlEncode replaces HTML-special characters with entities, for example "x < y & z"
        ' becomes "x &lt; y &amp; z".
        Return System.Net.WebUtility.HtmlEncode(value)
    End Function

    ''' <summary>
    ''' Returns the ActionCount of the task's attachments entry (action ID 83), creating that entry
    ''' first when none is found. intTaskID, intRecordID and intRecordTypeID are parameters.
    ''' intSiteID is not a parameter, so both the lookup and the new entry use this instance's
    ''' SiteID field.
    ''' </summary>
    Public Function IsActionAttachmentsLog(ByVal intTaskID As Integer, ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer) As Integer
        Dim strSQL As String = String.Empty
        ' Stays 0 unless a row with a non-NULL count is found.
        Dim intActionCount As Integer = 0

        ' A new SqlDatabase built from this instance's ConnectionString, whichever task is asked
        ' about.
        Dim datasource As New SqlDatabase(strConnectionString)
        ' If several rows match, only the first one the reader returns is used.
        strSQL = "SELECT ActionCount FROM tbl_ActionAudit WHERE TaskID = " & intTaskID.ToString & " AND ActionID = 83 AND SiteID = " & intSiteID.ToString

        Dim objReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)

        ' A NULL ActionCount leaves intActionCount at 0, which the test below treats like a
        ' missing row.
        If objReader.Read() Then
            If Not IsDBNull(objReader.Item("ActionCount")) Then
                intActionCount = CInt(objReader.Item("ActionCount"))
            End If
        End If
        objReader.Close()
        objReader = Nothing

        ' The only condition is a zero ActionCount: a missing row and a NULL ActionCount both give
        ' 0 and add a new entry. The new entry uses user ID 1 and SendMail 0, and its returned
        ' value is returned in place of a stored count.
        If intActionCount = 0 Then ' Insert a Task Log if it has not been created yet and there are attachments
            Dim myTaskAuditLog As New TaskActionDetails
            myTaskAuditLog.ConnectionString = strConnectionString

            ' The new entry is action 83 with description "Task Attachments", IsUnread 0, empty
            ' mail fields, zero times and no geolocation.
            Return myTaskAuditLog.Update_AuditLog( _
                intTaskID, _
                intRecordID, _
                intRecordTypeID, _
                intSiteID, _
                83, _
                1, _
                "Task Attachments", _
                "", _
                "", _
                "", _
                "", _
                "", _
                "", _
                "", _
                0, _
                0, _
                0, _
                0, _
                "")
        End If

        ' The stored count of the existing entry. Later calls for the same task and site keep
        ' returning it without adding entries.
        Return intActionCount

    End Function

    ''' <summary>
    ''' Reads the task's row in tbl_ActionWorkflows and stores its PredecessorID and SuccessorID on
    ''' this instance, using 0 for a missing row or a NULL. The parameter hides the TaskID field, so
    ''' any task can be checked, but the result always lands in this instance's workflow properties.
    ''' </summary>
    Public Function IsInWorkflow(ByVal intTaskID As Integer) As Boolean
        ' Stays False unless both IDs are non-zero.
        Dim blnAns As Boolean = False
        Dim datasource As SqlDatabase

        datasource = New SqlDatabase(strConnectionString)
        Dim strSQL As String = String.Empty
        Dim intPredecessorID As Integer = 0
        Dim intSuccessorID As Integer = 0

        ' Only the first row is read if several match.
        strSQL = "SELECT PredecessorID, SuccessorID FROM tbl_ActionWorkflows WHERE TaskID = " & intTaskID.ToString
        Dim drReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)
        If drReader.Read() Then
            If Not IsDBNull(drReader.Item("PredecessorID")) Then
                intPredecessorID = CInt(drReader.Item("PredecessorID"))
            End If
            If Not IsDBNull(drReader.Item("SuccessorID")) Then
                intSuccessorID = CInt(drReader.Item("SuccessorID"))
            End If
        End If
        drReader.Close()
        drReader = Nothing
        ' Written even when no row exists, which resets IDs from an earlier call to 0.
        intWorkflowPredecessorID = intPredecessorID
        intWorkflowSuccessorID = intSuccessorID
        ' A row with 0 or NULL on either side returns False, even though the other ID is still
        ' stored.
        If intPredecessorID <> 0 And intSuccessorID <> 0 Then
            blnAns = True
        End If

        ' Negative IDs count as non-zero here, so they can make the result True.
        Return blnAns
    End Function

    ''' <summary>
    ''' Acts only when the task's workflow row has a non-zero PredecessorID and a non-zero
    ''' SuccessorID. It first notifies the parent record (RecordTypeID 1, 4 or 8). Then status 1 or
    ''' 7 moves the successor to status 3, and status 10 moves the predecessor to status 11. It
    ''' always returns True, even when nothing was found or sent.
    ''' </summary>
    Public Function CheckTaskWorkflow(ByVal oTaskDetails As TaskDetails, Optional ByVal strGeoLocation As String = "") As Boolean
        ' The query runs through this instance's ConnectionString; the passed task's
        ' ConnectionString is not used here.
        Dim datasource As New SqlDatabase(strConnectionString)
        Dim strSQL As String = String.Empty
        Dim intPredecessorID As Integer = 0
        Dim intSuccessorID As Integer = 0

        ' Read fresh from tbl_ActionWorkflows for the passed task. So the workflow properties
        ' stored on either object do not affect this method.
        strSQL = "SELECT PredecessorID, SuccessorID FROM tbl_ActionWorkflows WHERE TaskID = " & oTaskDetails.TaskID.ToString
        Dim objReader As SqlClient.SqlDataReader = datasource.ExecuteReader(CommandType.Text, strSQL)
        If objReader.Read() Then
            If Not IsDBNull(objReader.Item("PredecessorID")) Then
                intPredecessorID = CInt(objReader.Item("PredecessorID"))
            End If
            If Not IsDBNull(objReader.Item("SuccessorID")) Then
                intSuccessorID = CInt(objReader.Item("SuccessorID"))
            End If
        End If
        objReader.Close()
        objReader = Nothing

        ' Both IDs must be non-zero. A negative ID passes this test, but the successor and
        ' predecessor steps below need a value greater than 0.
        If intPredecessorID <> 0 And intSuccessorID <> 0 Then
            Dim intRegion As Integer = 0, intActionCount As Integer = 0
            Dim strSubject As String = String.Empty
            Dim strActionDesc As String = String.Empty
            Dim strPlainText As String = String.Empty
            Dim strHTMLText As String = String.Empty
            Dim strConn As String = strConnectionString
            ' Settings are loaded on each call that passes the ID test. The record and task tag
            ' prefixes and suffixes come from them.
            Dim oGS As New GlobalSettings

            oGS.ConnectionString = strConn
            oGS.LoadGlobalSettings()
            ' intRegion holds the Region setting here. It is passed as the third argument of every
            ' Parse call in this method.
            intRegion = oGS.Region

            'Get the associated parent record
            Dim oQueueDetails As New QueueDetails
            ' One QueueDetails object serves the parent notice and then each neighbour notice,
            ' reloaded with a new QueueID each time.
            oQueueDetails.ConnectionString = strConn

            ' MailUtil fills placeholders in each subject and body, first with task values and
            ' then with record values.
            Dim oMailUtil As New MailUtil
            oMailUtil.ConnectionString = strConn

            Dim oAuditDetails As New TaskActionDetails
            oAuditDetails.ConnectionString = strConn

            ' RecordTypeID 1, 4 and 8 load the call, problem or change request to find its queue.
            ' Any other type skips the parent notification but still reaches the successor and
            ' predecessor steps below. Those steps act only on neighbours of type 1, 4 or 8.
            Select Case oTaskDetails.RecordTypeID

                ' The call is loaded by ID to find its QueueID. The queue then supplies the sender
                ' address, the subject prefix and the message template.
                Case ModuleEnums.Record.Incident
                    Dim oCallDetails As New CallDetails
                    oCallDetails.ConnectionString = strConn
                    oCallDetails.CallID = oTaskDetails.RecordID
                    oCallDetails.GetCallDetails()
                    oQueueDetails.QueueID = oCallDetails.QueueID
                    oQueueDetails.GetQueueDetails()

                    strActionDesc = "Task Update to Parent - Workflow Parent Notification"
                    strPlainText = ""
                    ' The subject is the queue's AWPNSubject, then the record tag, then the task
                    ' tag, separated by spaces. For RecordID 120 and TaskID 45 that is
                    ' AWPNSubject, CallTagPrefix & 120 & CallTagSuffix, then TaskTagPrefix & 45 &
                    ' TaskTagSuffix. strSubject carries this subject text from here on.
                    strSubject = oQueueDetails.AWPNSubject & " " & oGS.CallTagPrefix & oTaskDetails.RecordID.ToString & oGS.CallTagSuffix & " " & oGS.TaskTagPrefix & oTaskDetails.TaskID.ToString & oGS.TaskTagSuffix
                    ' The body template is the queue's AWPNMessage.
                    strHTMLText = oQueueDetails.AWPNMessage
                    ' Task placeholders are replaced first. Record placeholders are replaced only
                    ' when MailUtil can load the record; otherwise they stay in the text as
                    ' written.
                    strSubject = oMailUtil.ParseActionMailText(oTaskDetails, strSubject, intRegion, 0, True)
                    strHTMLText = oMailUtil.ParseActionMailText(oTaskDetails, strHTMLText, intRegion, 0, True)

                    If oMailUtil.GetCallDetails(oTaskDetails.RecordID) Then
                        strSubject = oMailUtil.ParseMailText(strSubject, intRegion, True)
                        strHTMLText = oMailUtil.ParseMailText(strHTMLText, intRegion, True)
                    End If

                    ' The parent notification is logged twice. It goes on the task (action 262,
                    ' with the task's SiteID) and then on the parent record's own log (263 for
                    ' calls), which uses this instance's SiteID. Both are written with SendMail 1.
                    intActionCount = oAuditDetails.Update_AuditLog( _
                            oTaskDetails.TaskID, _
                            oTaskDetails.intRecordID, _
                            oTaskDetails.RecordTypeID, _
                            oTaskDetails.SiteID, _
                            262, _
                            1, _
                            strActionDesc, _
                            oQueueDetails.PrimaryAddress, _
                            "", _
                            "", _
                            "", _
                            strSubject, _
                            strHTMLText, _
                            "", _
                            0, _
                            0, _
                            1, _
                            1, _
                            strGeoLocation)

                    ' The parent-side entry takes the RecordID as its first argument and 0 where
                    ' the task entry has RecordID; problems use 264, change requests 265.
                    intActionCount = (New ActionDetails() With {.ConnectionString = strConn}).Update_AuditLog(oTaskDetails.RecordID, _
                                                                                                     0, _
                                                                                                     intSiteID, _
                                                                                                     263, _
                                                                                                     1, _
                                                                                                     strActionDesc, _
                                                                                                     oQueueDetails.PrimaryAddress, _
                                                                                                     "", _
                                                                                                     "", _
                                                                                                     "", _
                                                                                                     strSubject, _
                                                                                                     strHTMLText, _
                                                                                                     "", _
                                                                                                     0, _
                                                                                                     0, _
                                                                                                     1, _
                                                                                                     1, _
                                                                                                     strGeoLocation)


                    oCallDetails = Nothing
                ' The same steps as the call branch, using ProblemDetails, the problem tag prefix
                ' and suffix, and ParseProblemMailText.
                Case ModuleEnums.Record.Problem
                    Dim oProblemDetails As New ProblemDetails
                    oProblemDetails.ConnectionString = strConn
                    oProblemDetails.ProblemID = oTaskDetails.RecordID
                    oProblemDetails.GetProblemDetails()
                    oQueueDetails.QueueID = oProblemDetails.QueueID
                    oQueueDetails.GetQueueDetails()

                    strActionDesc = "Task Update to Parent - Workflow Parent Notification"
                    strPlainText = ""
                    strSubject = oQueueDetails.AWPNSubject & " " & oGS.ProblemTagPrefix & oTaskDetails.RecordID.ToString & oGS.ProblemTagSuffix & " " & oGS.TaskTagPrefix & oTaskDetails.TaskID.ToString & oGS.TaskTagSuffix
                    strHTMLText = oQueueDetails.AWPNMessage
                    strSubject = oMailUtil.ParseActionMailText(oTaskDetails, strSubject, intRegion, 0, True)
                    strHTMLText = oMailUtil.ParseActionMailText(oTaskDetails, strHTMLText, intRegion, 0, True)

                    If oMailUtil.GetProblemDetails(oTaskDetails.RecordID) Then
                        strSubject = oMailUtil.ParseProblemMailText(strSubject, intRegion, True)
                        strHTMLText = oMailUtil.ParseProblemMailText(strHTMLText, intRegion, True)
                    End If

                    intActionCount = oAuditDetails.Update_AuditLog( _
                            oTaskDetails.TaskID, _
                            oTaskDetails.intRecordID, _
                            oTaskDetails.RecordTypeID, _
                            oTaskDetails.SiteID, _
                            262, _
                            1, _
                            strActionDesc, _
                            oQueueDetails.PrimaryAddress, _
                            "", _
                            "", _
                            "", _
                            strSubject, _
                            strHTMLText, _
                            "", _
                            0, _
                            0, _
                            1, _
                            1, _
                            strGeoLocation)
                    intActionCount = (New ProblemActionDetails() With {.ConnectionString = strConn}).Update_AuditLog(oTaskDetails.RecordID, _
                                                                                                            0, _
                                                                                                            intSiteID, _
                                                                                                            264, _
                                                                                                            1, _
                                                                                                            strActionDesc, _
                                                                                                            oQueueDetails.PrimaryAddress, _
                                                                                                            "", _
                                                                                                            "", _
                                                                                                            "", _
                                                                                                            strSubject, _
                                                                                                            strHTMLText, _
                                                                                                            "", _
                                                                                                            0, _
                                                                                                            0, _
                                                                                                            1, _
                                                                                                            1, _
                                                                                                            strGeoLocation)
                    oProblemDetails = Nothing

                ' The same steps again, using ChangeRequestDetails, the change-request tags,
                ' ParseChangeRequestMailText and ChangeRequestActionDetails for the parent-side
                ' entry.
                Case ModuleEnums.Record.ChangeRequest

                    Dim oChangeRequestDetails As New ChangeRequestDetails
                    oChangeRequestDetails.ConnectionString = strConn
                    oChangeRequestDetails.ChangeRequestID = oTaskDetails.RecordID
                    oChangeRequestDetails.GetChangeRequestDetails()
                    oQueueDetails.QueueID = oChangeRequestDetails.QueueID
                    oQueueDetails.GetQueueDetails()

                    strActionDesc = "Task Update to Parent - Workflow Parent Notification"
                    strPlainText = ""
                    strSubject = oQueueDetails.AWPNSubject & " " & oGS.ChangeRequestTagPrefix & oTaskDetails.RecordID.ToString & oGS.ChangeRequestTagSuffix & " " & oGS.TaskTagPrefix & oTaskDetails.TaskID.ToString & oGS.TaskTagSuffix
                    strHTMLText = oQueueDetails.AWPNMessage
                    strSubject = oMailUtil.ParseActionMailText(oTaskDetails, strSubject, intRegion, 0, True)
                    strHTMLText = oMailUtil.ParseActionMailText(oTaskDetails, strHTMLText, intRegion, 0, True)

                    If oMailUtil.GetChangeRequestDetails(oTaskDetails.RecordID) Then
                        strSubject = oMailUtil.ParseChangeRequestMailText(strSubject, intRegion, True)
                        strHTMLText = oMailUtil.ParseChangeRequestMailText(strHTMLText, intRegion, True)
                    End If

                    intActionCount = oAuditDetails.Update_AuditLog( _
                            oTaskDetails.TaskID, _
                            oTaskDetails.intRecordID, _
                            oTaskDetails.RecordTypeID, _
                            oTaskDetails.SiteID, _
                            262, _
                            1, _
                            strActionDesc, _
                            oQueueDetails.PrimaryAddress, _
                            "", _
                            "", _
                            "", _
                            strSubject, _
                            strHTMLText, _
                            "", _
                            0, _
                            0, _
                            1, _
                            1, _
                            strGeoLocation)
                    intActionCount = (New ChangeRequestActionDetails() With {.ConnectionString = strConn}).Update_AuditLog(oTaskDetails.RecordID, _
                                                                                                                 0, _
                                                                                                                 intSiteID, _
                                                                                                                 265, _
                                                                                                                 1, _
                                                                                                                 strActionDesc, _
                                                                                                                 oQueueDetails.PrimaryAddress, _
                                                                                                                 "", _
                                                                                                                 "", _
                                                                                                                 "", _
                                                                                                                 strSubject, _
                                                                                                                 strHTMLText, _
                                                                                                                 "", _
                                                                                                                 0, _
                                                                                                                 0, _
                                                                                                                 1, _
                                                                                                                 1, _
                                                                                                                 strGeoLocation)
                    oChangeRequestDetails = Nothing

            End Select

            ' The parent step is finished here. Each neighbour branch below creates its own
            ' TaskActionDetails.
            oAuditDetails = Nothing

            ' Status 1 or 7 on the passed task moves the successor, and status 10 moves the
            ' predecessor. A task at any other status gets only the parent notice above.
            If oTaskDetails.ActionStatusID = 1 Or oTaskDetails.ActionStatusID = 7 Then 'Completed or Rejected set Successor to In Progress
                If intSuccessorID > 0 Then
                    'Hop over to the successor if it exists and make it active, send appropriate notification(s)
                    Dim TaskDetails As New TaskDetails
                    ' Inside this block TaskDetails names the local instance, which hides the type
                    ' name of the same spelling.
                    TaskDetails.ConnectionString = strConn
                    ' The successor is loaded into a new object, so this instance's own fields
                    ' stay as they are.
                    TaskDetails.TaskID = intSuccessorID
                    ' A second copy of the same task serves as the before-image, so
                    ' GenerateAuditLogs can log the status change made below.
                    Dim TaskDetailsOld As New TaskDetails
                    TaskDetailsOld.ConnectionString = strConn
                    TaskDetailsOld.TaskID = intSuccessorID
                    ' If the successor has no tbl_Actions row, nothing is sent or changed. The
                    ' before-image is loaded only after the main copy succeeds.
                    If TaskDetails.GetTaskDetails Then
                        ' Both copies are loaded before any change. GenerateAuditLogs then sees
                        ' the status change made below, plus any assignee fields that the save
                        ' blanks because of a distribution group.
                        TaskDetailsOld.GetTaskDetails()
                        ' A successor already at status 9 is left untouched and gets no
                        ' notification.
                        If TaskDetails.ActionStatusID = 9 Then
                        Else
                            ' Only a successor whose parent is a call, problem or change request
                            ' is notified and moved. Any other RecordTypeID leaves it unchanged.
                            Select Case TaskDetails.RecordTypeID

                                Case ModuleEnums.Record.Incident
                                    Dim oCallDetails As New CallDetails
                                    Dim oNextAuditDetails As New TaskActionDetails
                                    oCallDetails.ConnectionString = strConn
                                    oNextAuditDetails.ConnectionString = strConn
                                    oCallDetails.CallID = TaskDetails.RecordID
                                    oCallDetails.GetCallDetails()
                                    ' oQueueDetails is reused: it is pointed at the successor's
                                    ' parent queue, replacing the queue used for the parent
                                    ' notification above.
                                    oQueueDetails.QueueID = oCallDetails.QueueID
                                    oQueueDetails.GetQueueDetails()
                                    strActionDesc = "Action Notification"
                                    ' The recipients come from the successor's assignee: its own
                                    ' email, or the emails of its group's members.
                                    Dim strSendTo As String = GetAssignedToRecipients(TaskDetails)

                                    strPlainText = ""
                                    ' The successor notice uses the queue's ANSubject and
                                    ' ANMessage, tagged with the successor's own record and task
                                    ' IDs.
                                    strSubject = oQueueDetails.ANSubject & " " & oGS.CallTagPrefix & TaskDetails.RecordID.ToString & oGS.CallTagSuffix & " " & oGS.TaskTagPrefix & TaskDetails.TaskID.ToString & oGS.TaskTagSuffix
                                    strHTMLText = oQueueDetails.ANMessage
                                    strSubject = oMailUtil.ParseActionMailText(TaskDetails, strSubject, intRegion, 0, True)
                                    strHTMLText = oMailUtil.ParseActionMailText(TaskDetails, strHTMLText, intRegion, 0, True)
                                    If oMailUtil.GetCallDetails(TaskDetails.RecordID) Then
                                        strSubject = oMailUtil.ParseMailText(strSubject, intRegion, True)
                                        strHTMLText = oMailUtil.ParseMailText(strHTMLText, intRegion, True)
                                    End If
                                    ' Logged as action 74 with SendMail 0, from the queue's
                                    ' PrimaryAddress to the assignee list. The value returned is
                                    ' then passed to MarkForResend as the entry's ActionCount,
                                    ' together with this instance's SiteID.
                                    intActionCount = oNextAuditDetails.Update_AuditLog( _
                                        TaskDetails.TaskID, _
                                        TaskDetails.RecordID, _
                                        TaskDetails.RecordTypeID, _
                                        intSiteID, _
                                        74, _
                                        intHDUserID, _
                                        strActionDesc, _
                                        oQueueDetails.PrimaryAddress, _
                                        strSendTo, _
                                        "", _
                                        "", _
                                        strSubject, _
                                        strHTMLText, _
                                        "", _
                                        0, _
                                        0, _
                                        0, _
                                        1, _
                                        strGeoLocation)
                                    oNextAuditDetails.MarkForResend(intActionCount, intSiteID)

                                    ' SetTaskDetails rewrites every column from the freshly loaded
                                    ' values. It therefore also applies the distribution-group
                                    ' blanking and the SiteID replication mask to the successor.
                                    ' GenerateAuditLogs then runs on the successor instance, so
                                    ' its entries use the successor's SiteID and HDUserID.
                                    TaskDetails.ActionStatusID = 3
                                    TaskDetails.SetTaskDetails()
                                    ' The empty last argument gives the successor's entries an
                                    ' empty sender. Comparing the before-image with the changed
                                    ' copy writes action 55 for the status.
                                    TaskDetails.GenerateAuditLogs(TaskDetailsOld, TaskDetails, oGS, strGeoLocation, "")

                                    oCallDetails = Nothing
                                    oNextAuditDetails = Nothing
                                ' Mirrors the call branch with problem tags, ParseProblemMailText
                                ' and the problem's queue.
                                Case ModuleEnums.Record.Problem
                                    Dim oProblemDetails As New ProblemDetails
                                    Dim oNextAuditDetails As New TaskActionDetails
                                    oProblemDetails.ConnectionString = strConn
                                    oNextAuditDetails.ConnectionString = strConn
                                    oProblemDetails.ProblemID = TaskDetails.RecordID
                                    oProblemDetails.GetProblemDetails()
                                    oQueueDetails.QueueID = oProblemDetails.QueueID
                                    oQueueDetails.GetQueueDetails()
                                    strActionDesc = "Action Notification"
                                    Dim strSendTo As String = GetAssignedToRecipients(TaskDetails)
                                    strPlainText = ""
                                    strSubject = oQueueDetails.ANSubject & " " & oGS.ProblemTagPrefix & TaskDetails.RecordID.ToString & oGS.ProblemTagSuffix & " " & oGS.TaskTagPrefix & TaskDetails.TaskID.ToString & oGS.TaskTagSuffix
                                    strHTMLText = oQueueDetails.ANMessage
                                    strSubject = oMailUtil.ParseActionMailText(TaskDetails, strSubject, intRegion, 0, True)
                                    strHTMLText = oMailUtil.ParseActionMailText(TaskDetails, strHTMLText, intRegion, 0, True)
                                    If oMailUtil.GetProblemDetails(TaskDetails.RecordID) Then
                                        strSubject = oMailUtil.ParseProblemMailText(strSubject, intRegion, True)
                                        strHTMLText = oMailUtil.ParseProblemMailText(strHTMLText, intRegion, True)
                                    End If
                                    ' Same arguments as the call branch: action 74, this
                                    ' instance's site and user, SendMail 0 and IsUnread 1.
                                    intActionCount = oNextAuditDetails.Update_AuditLog(TaskDetails.TaskID, TaskDetails.RecordID, TaskDetails.RecordTypeID, intSiteID, 74, intHDUserID, strActionDesc, oQueueDetails.PrimaryAddress, strSendTo, "", "", strSubject, strHTMLText, "", 0, 0, 0, 1, strGeoLocation)
                                    oNextAuditDetails.MarkForResend(intActionCount, intSiteID)

                                    TaskDetails.ActionStatusID = 3
                                    TaskDetails.SetTaskDetails()
                                    TaskDetails.GenerateAuditLogs(TaskDetailsOld, TaskDetails, oGS, strGeoLocation, "")

                                    oProblemDetails = Nothing
                                    oNextAuditDetails = Nothing
                                ' Mirrors the call branch with change-request tags and
                                ' ParseChangeRequestMailText.
                                Case ModuleEnums.Record.ChangeRequest
                                    Dim oChangeRequestDetails As New ChangeRequestDetails
                                    Dim oNextAuditDetails As New TaskActionDetails
                                    oChangeRequestDetails.ConnectionString = strConn
                                    oNextAuditDetails.ConnectionString = strConn
                                    oChangeRequestDetails.ChangeRequestID = TaskDetails.RecordID
                                    oChangeRequestDetails.GetChangeRequestDetails()
                                    oQueueDetails.QueueID = oChangeRequestDetails.QueueID
                                    oQueueDetails.GetQueueDetails()
                                    strActionDesc = "Action Notification"
                                    Dim strSendTo As String = GetAssignedToRecipients(TaskDetails)
                                    strPlainText = ""
                                    strSubject = oQueueDetails.ANSubject & " " & oGS.ChangeRequestTagPrefix & TaskDetails.RecordID.ToString & oGS.ChangeRequestTagSuffix & " " & oGS.TaskTagPrefix & TaskDetails.TaskID.ToString & oGS.TaskTagSuffix
                                    strHTMLText = oQueueDetails.ANMessage
                                    strSubject = oMailUtil.ParseActionMailText(TaskDetails, strSubject, intRegion, 0, True)
                                    strHTMLText = oMailUtil.ParseActionMailText(TaskDetails, strHTMLText, intRegion, 0, True)
                                    If oMailUtil.GetChangeRequestDetails(TaskDetails.RecordID) Then
                                        strSubject = oMailUtil.ParseChangeRequestMailText(strSubject, intRegion, True)
                                        strHTMLText = oMailUtil.ParseChangeRequestMailText(strHTMLText, intRegion, True)
                                    End If
                                    intActionCount = oNextAuditDetails.Update_AuditLog(TaskDetails.TaskID, TaskDetails.RecordID, TaskDetails.RecordTypeID, intSiteID, 74, intHDUserID, strActionDesc, oQueueDetails.PrimaryAddress, strSendTo, "", "", strSubject, strHTMLText, "", 0, 0, 0, 1, strGeoLocation)
                                    oNextAuditDetails.MarkForResend(intActionCount, intSiteID)

                                    TaskDetails.ActionStatusID = 3
                                    TaskDetails.SetTaskDetails()
                                    TaskDetails.GenerateAuditLogs(TaskDetailsOld, TaskDetails, oGS, strGeoLocation, "")

                                    oChangeRequestDetails = Nothing
                                    oNextAuditDetails = Nothing
                            End Select
                        End If
                    End If
                    ' Both copies are dropped whether or not the successor was found.
                    TaskDetailsOld = Nothing
                    TaskDetails = Nothing
                End If
            End If

            ' Status 10 reaches the predecessor, which gets a rejection notice (action 269) and
            ' then status 11. Unlike the successor step, no status keeps it unchanged.
            If oTaskDetails.ActionStatusID = 10 Then 'Rejected set Predecessor to Rejected
                ' Only a positive predecessor ID is followed.
                If intPredecessorID > 0 Then
                    'Hop over to the Predecessor if it exists and make it active, send appropriate notification(s)
                    Dim TaskDetails As New TaskDetails
                    TaskDetails.ConnectionString = strConn
                    TaskDetails.TaskID = intPredecessorID
                    Dim TaskDetailsOld As New TaskDetails
                    TaskDetailsOld.ConnectionString = strConn
                    TaskDetailsOld.TaskID = intPredecessorID
                    ' The predecessor must have a tbl_Actions row; otherwise nothing is sent or
                    ' changed.
                    If TaskDetails.GetTaskDetails Then
                        TaskDetailsOld.GetTaskDetails()
                        ' The same record-type rule as the successor step: only calls, problems
                        ' and change requests are notified and moved.
                        Select Case TaskDetails.RecordTypeID

                            Case ModuleEnums.Record.Incident
                                Dim oCallDetails As New CallDetails
                                Dim oPrevAuditDetails As New TaskActionDetails
                                oCallDetails.ConnectionString = strConn
                                oPrevAuditDetails.ConnectionString = strConn
                                oCallDetails.CallID = TaskDetails.RecordID
                                oCallDetails.GetCallDetails()
                                oQueueDetails.QueueID = oCallDetails.QueueID
                                oQueueDetails.GetQueueDetails()
                                strActionDesc = "Action Notification - Workflow Predecessor Rejection"
                                ' The predecessor's assignee, or its group's member emails,
                                ' receive the rejection notice.
                                Dim strSendTo As String = GetAssignedToRecipients(TaskDetails)
                                strPlainText = ""
                                ' The queue's AWRPNSubject and AWRPNMessage are used here instead
                                ' of ANSubject and ANMessage.
                                strSubject = oQueueDetails.AWRPNSubject & " " & oGS.CallTagPrefix & TaskDetails.RecordID.ToString & oGS.CallTagSuffix & " " & oGS.TaskTagPrefix & TaskDetails.TaskID.ToString & oGS.TaskTagSuffix
                                strHTMLText = oQueueDetails.AWRPNMessage
                                strSubject = oMailUtil.ParseActionMailText(TaskDetails, strSubject, intRegion, 0, True)
                                strHTMLText = oMailUtil.ParseActionMailText(TaskDetails, strHTMLText, intRegion, 0, True)
                                ' Only the body goes through this replacement; the subject does
                                ' not. Matching ignores case, starts at character 1 and replaces
                                ' every occurrence (count -1). The reason is read from Me, not
                                ' from oTaskDetails or the predecessor, so the instance running
                                ' CheckTaskWorkflow must hold it.
                                strHTMLText = Replace(strHTMLText, "[TASKREASONFORREJECTION]", Me.ReasonForRejection, 1, -1, CompareMethod.Text)
                                If oMailUtil.GetCallDetails(TaskDetails.RecordID) Then
                                    strSubject = oMailUtil.ParseMailText(strSubject, intRegion, True)
                                    strHTMLText = oMailUtil.ParseMailText(strHTMLText, intRegion, True)
                                End If
                                ' Logged as action 269 from the queue's PrimaryAddress to the
                                ' predecessor's assignees, with SendMail 0, and then passed to
                                ' MarkForResend with its ActionCount.
                                intActionCount = oPrevAuditDetails.Update_AuditLog(TaskDetails.TaskID, TaskDetails.RecordID, TaskDetails.RecordTypeID, intSiteID, 269, intHDUserID, strActionDesc, oQueueDetails.PrimaryAddress, strSendTo, "", "", strSubject, strHTMLText, "", 0, 0, 0, 1, strGeoLocation)
                                oPrevAuditDetails.MarkForResend(intActionCount, intSiteID)

                                ' The predecessor is set to 11 whatever its current status, then
                                ' saved and audited against its before-image.
                                TaskDetails.ActionStatusID = 11
                                TaskDetails.SetTaskDetails()
                                TaskDetails.GenerateAuditLogs(TaskDetailsOld, TaskDetails, oGS, strGeoLocation, "")

                                oCallDetails = Nothing
                                oPrevAuditDetails = Nothing
                            ' Mirrors the call branch for a predecessor under a problem.
                            Case ModuleEnums.Record.Problem
                                Dim oProblemDetails As New ProblemDetails
                                Dim oPrevAuditDetails As New TaskActionDetails
                                oProblemDetails.ConnectionString = strConn
                                oPrevAuditDetails.ConnectionString = strConn
                                oProblemDetails.ProblemID = TaskDetails.RecordID
                                oProblemDetails.GetProblemDetails()
                                oQueueDetails.QueueID = oProblemDetails.QueueID
                                oQueueDetails.GetQueueDetails()
                                strActionDesc = "Action Notification - Workflow Predecessor Rejection"
                                Dim strSendTo As String = GetAssignedToRecipients(TaskDetails)
                                strPlainText = ""
                                strSubject = oQueueDetails.AWRPNSubject & " " & oGS.ProblemTagPrefix & TaskDetails.RecordID.ToString & oGS.ProblemTagSuffix & " " & oGS.TaskTagPrefix & TaskDetails.TaskID.ToString & oGS.TaskTagSuffix
                                strHTMLText = oQueueDetails.AWRPNMessage
                                strSubject = oMailUtil.ParseActionMailText(TaskDetails, strSubject, intRegion, 0, True)
                                strHTMLText = oMailUtil.ParseActionMailText(TaskDetails, strHTMLText, intRegion, 0, True)
                                strHTMLText = Replace(strHTMLText, "[TASKREASONFORREJECTION]", Me.ReasonForRejection, 1, -1, CompareMethod.Text)
                                If oMailUtil.GetProblemDetails(TaskDetails.RecordID) Then
                                    strSubject = oMailUtil.ParseProblemMailText(strSubject, intRegion, True)
                                    strHTMLText = oMailUtil.ParseProblemMailText(strHTMLText, intRegion, True)
                                End If
                                intActionCount = oPrevAuditDetails.Update_AuditLog(TaskDetails.TaskID, TaskDetails.RecordID, TaskDetails.RecordTypeID, intSiteID, 269, intHDUserID, strActionDesc, oQueueDetails.PrimaryAddress, strSendTo, "", "", strSubject, strHTMLText, "", 0, 0, 0, 1, strGeoLocation)
                                oPrevAuditDetails.MarkForResend(intActionCount, intSiteID)

                                ' After this save, the predecessor's status is 11. That is outside
                                ' 1, 7 and 10, so its own GenerateAuditLogs does not move the
                                ' chain further back.
                                TaskDetails.ActionStatusID = 11
                                TaskDetails.SetTaskDetails()
                                TaskDetails.GenerateAuditLogs(TaskDetailsOld, TaskDetails, oGS, strGeoLocation, "")

                                oProblemDetails = Nothing
                                oPrevAuditDetails = Nothing
                            ' Mirrors the call branch for a predecessor under a change request.
                            Case ModuleEnums.Record.ChangeRequest
                                Dim oChangeRequestDetails As New ChangeRequestDetails
                                Dim oPrevAuditDetails As New TaskActionDetails
                                oChangeRequestDetails.ConnectionString = strConn
                                oPrevAuditDetails.ConnectionString = strConn
                                oChangeRequestDetails.ChangeRequestID = TaskDetails.RecordID
                                oChangeRequestDetails.GetChangeRequestDetails()
                                oQueueDetails.QueueID = oChangeRequestDetails.QueueID
                                oQueueDetails.GetQueueDetails()
                                strActionDesc = "Action Notification - Workflow Predecessor Rejection"
                                Dim strSendTo As String = GetAssignedToRecipients(TaskDetails)
                                strPlainText = ""
                                strSubject = oQueueDetails.AWRPNSubject & " " & oGS.ChangeRequestTagPrefix & TaskDetails.RecordID.ToString & oGS.ChangeRequestTagSuffix & " " & oGS.TaskTagPrefix & TaskDetails.TaskID.ToString & oGS.TaskTagSuffix
                                strHTMLText = oQueueDetails.AWRPNMessage
                                strSubject = oMailUtil.ParseActionMailText(TaskDetails, strSubject, intRegion, 0, True)
                                strHTMLText = oMailUtil.ParseActionMailText(TaskDetails, strHTMLText, intRegion, 0, True)
                                strHTMLText = Replace(strHTMLText, "[TASKREASONFORREJECTION]", Me.ReasonForRejection, 1, -1, CompareMethod.Text)
                                If oMailUtil.GetChangeRequestDetails(TaskDetails.RecordID) Then
                                    strSubject = oMailUtil.ParseChangeRequestMailText(strSubject, intRegion, True)
                                    strHTMLText = oMailUtil.ParseChangeRequestMailText(strHTMLText, intRegion, True)
                                End If
                                intActionCount = oPrevAuditDetails.Update_AuditLog(TaskDetails.TaskID, TaskDetails.RecordID, TaskDetails.RecordTypeID, intSiteID, 269, intHDUserID, strActionDesc, oQueueDetails.PrimaryAddress, strSendTo, "", "", strSubject, strHTMLText, "", 0, 0, 0, 1, strGeoLocation)
                                oPrevAuditDetails.MarkForResend(intActionCount, intSiteID)

                                TaskDetails.ActionStatusID = 11
                                TaskDetails.SetTaskDetails()
                                TaskDetails.GenerateAuditLogs(TaskDetailsOld, TaskDetails, oGS, strGeoLocation, "")

                                oChangeRequestDetails = Nothing
                                oPrevAuditDetails = Nothing
                        End Select
                    End If
                    ' Both copies are dropped whether or not the predecessor was found.
                    TaskDetailsOld = Nothing
                    TaskDetails = Nothing
                End If
            End If


            ' oMailUtil, oQueueDetails and oGS exist only inside this branch.
            oMailUtil = Nothing
            oQueueDetails = Nothing
            oGS = Nothing

        End If


        ' True in every case, including when no workflow row was found.
        Return True
    End Function

    ''' <summary>
    ''' Returns the address list for a task's assignee. When DistributionGroupID is 0, that is the
    ''' individual AssignedToEmail, which may be empty. Otherwise it is every member email of that
    ''' group, joined with "; ". The query uses this instance's ConnectionString, not the passed
    ''' task's.
    ''' </summary>
    Public Function GetAssignedToRecipients(ByVal oTaskDetails As TaskDetails) As String
        ' Stays empty when a group has no member with an email, or when the individual email is
        ' empty.
        Dim strSendTo As String = String.Empty
        Dim strSQL As String = String.Empty

        ' Only exactly 0 takes the individual path; any other value, negative included, runs the
        ' member query.
        If oTaskDetails.DistributionGroupID = 0 Then
            strSendTo = oTaskDetails.AssignedToEmail
        Else
            Dim datasource As New SqlDatabase(strConnectionString)
            Dim intCount As Integer = 0
            Dim ds As New DataSet
            Dim strFirstName As String = String.Empty
            Dim strLastName As String = String.Empty
            Dim strEmail As String = String.Empty

            ' The WHERE clause tests address columns, so despite the outer joins, members without
            ' an address row having ParentTypeID 2 and AddressNumber 1 are not returned.
            strSQL = "SELECT tbl_VCRMDistributionGroupMembers.ContactID, " &
                    "tbl_VCRMContact.FirstName, tbl_VCRMContact.LastName, " &
                    "tbl_VCRMAddresses.EmailAddress1 AS Email " &
                    "FROM tbl_VCRMAddresses RIGHT OUTER JOIN " &
                    "tbl_VCRMContact ON tbl_VCRMAddresses.ParentID = tbl_VCRMContact.ContactID RIGHT OUTER JOIN " &
                    "tbl_VCRMDistributionGroupMembers ON tbl_VCRMContact.ContactID = tbl_VCRMDistributionGroupMembers.ContactID " &
                    "WHERE (tbl_VCRMDistributionGroupMembers.DistributionGroupID = " & oTaskDetails.DistributionGroupID.ToString & ") AND " &
                    "(tbl_VCRMAddresses.ParentTypeID = 2) AND (tbl_VCRMAddresses.AddressNumber = 1)"
            ' ExecuteDataSet loads all matching rows at once, and Tables(0) holds the query
            ' result.
            ds = datasource.ExecuteDataSet(CommandType.Text, strSQL)
            ' Emails are joined in the order the query returns the rows. The query has no ORDER
            ' BY, so that order is not fixed.
            For intCount = 0 To ds.Tables(0).Rows.Count - 1
                If Not IsDBNull(ds.Tables(0).Rows(intCount).Item("FirstName")) Then
                    strFirstName = CType(ds.Tables(0).Rows(intCount).Item("FirstName"), String)
                End If
                If Not IsDBNull(ds.Tables(0).Rows(intCount).Item("LastName")) Then
                    strLastName = CType(ds.Tables(0).Rows(intCount).Item("LastName"), String)
                End If
                ' A NULL email becomes empty, so the row is skipped below.
                If Not IsDBNull(ds.Tables(0).Rows(intCount).Item("Email")) Then
                    strEmail = CType(ds.Tables(0).Rows(intCount).Item("Email"), String)
                Else
                    strEmail = ""
                End If
                ' Rows without an email are skipped. Emails E1 and E2 give "E1; E2", and a group
                ' with no emails gives an empty string.
                If strEmail <> "" Then
                    If strSendTo = "" Then
                        strSendTo = strEmail
                    Else
                        strSendTo = strSendTo & "; " & strEmail
                    End If
                End If
            Next
            ds.Dispose()
            ds = Nothing
        End If

        Return strSendTo
    End Function
    ''' <summary>
    ''' Sets SendMail to 1 and refreshes SysReplication on the audit entry with this ActionCount.
    ''' Returns True when at least one row changed.
    ''' </summary>
    Public Function MarkForResend(ByVal intActionCount As Integer, ByVal intSiteID As Integer) As Boolean
        ' Stays False unless the UPDATE changes a row. An exception also leaves it False.
        Dim blnAns As Boolean = False
        Dim strConn As String = strConnectionString
        Dim strSQL As String = String.Empty
        Dim intErr As Integer = 0
        Dim intSysRep As Integer = 0
        Dim datasource As SqlDatabase

        ' This is computed outside the Try block. A SiteID of 31 or more therefore throws its
        ' overflow to the caller instead of returning False. SiteID 2 gives 4. The intSiteID here
        ' is the parameter, which hides the field of the same name.
        intSysRep = 2 ^ intSiteID

        ' The match is on ActionCount alone, with no TaskID or SiteID filter, so every audit row
        ' with that count is flagged.
        strSQL = "UPDATE tbl_ActionAudit SET SendMail = 1, SysReplication = " & intSysRep.ToString & " WHERE ActionCount = " & intActionCount.ToString
        ' Any database error is caught here and reported only as a False return.
        Try
            ' The SqlDatabase is built inside Try, so a failure there is reported as False too.
            datasource = New SqlDatabase(strConn)
            ' The row count from the UPDATE, which is 0 when no audit entry has this ActionCount.
            intErr = datasource.ExecuteNonQuery(CommandType.Text, strSQL)
            If intErr > 0 Then
                blnAns = True
            End If
        Catch ex As Exception

        End Try

        ' False covers two cases: no matching row, and a caught exception.
        Return blnAns
    End Function
End Class
