Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OleDb.OleDbDataAdapter
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' One change request with its lookup texts, its requestors, its work item and policy fields, and
''' the helper queries used to build audit text. ConnectionString must be set before calling any
''' database method.
''' </summary>
Public Class ChangeRequestDetails
#Region "Local Variables"
	''' <summary>
	''' Integer IDs use 0 for "none", strings use "" and dates use Nothing (DateTime.MinValue).
	''' SetChangeRequestDetails relies on Nothing to write date columns as NULL.
	''' </summary>
	Private strConnectionString As String
    ''' <summary>
    ''' The record key. Every query and statement in this class selects or matches on it, so it must
    ''' be set before GetChangeRequestDetails or SetChangeRequestDetails. The load never reads this
    ''' column back, so the field keeps the caller's value even when no row is found.
    ''' </summary>
    Private intChangeRequestID As Integer
    ''' <summary>
    ''' Read from ChangeRequestPID on load and written only by the insert. The update statement
    ''' never sets this column, so changing the field after the record exists does not reach the
    ''' table.
    ''' </summary>
    Private intChangeRequestPID As Integer
	''' <summary>
	''' Drives two things. The first is the replication bit, computed as 2 raised to this value on
	''' every save and on the escalation reset. The second is the site number passed with every
	''' audit entry that GenerateAuditLogs writes through this instance. The SiteID column itself is
	''' written only on insert.
	''' </summary>
	Private intSiteID As Integer
	''' <summary>
	''' Loaded from ResUserID and written only by the insert. The update leaves the stored value as
	''' it is.
	''' </summary>
	Private intResUserID As Integer
    Private intClosureTypeID As Integer
    ''' <summary>
    ''' Lookup text for ClosureTypeID. It is filled from the subquery only when the ID column is not
    ''' NULL. It is never written back, because the table keeps only the ID.
    ''' </summary>
    Private strClosureType As String
	''' <summary>
	''' Loaded, and inserted as a plain integer. The update statement does not list ElapsedTime, so
	''' later changes stay in memory only.
	''' </summary>
	Private intElapsedTime As Integer
	''' <summary>
	''' Read on load, but absent from both the insert column list and the update. A value set here
	''' therefore never reaches tbl_ChangeRequests from this class.
	''' </summary>
	Private intHotNewsID As Integer
    ''' <summary>
    ''' Loaded from the Notification column. The insert writes a fixed 1 into that column instead of
    ''' this value, and the update leaves the column alone.
    ''' </summary>
    Private intNotification As Integer
	Private intSysReplication As Integer
    ''' <summary>
    ''' The HDUserID column. The insert writes it and the update does not. On load, this user's
    ''' first and last names come from two scalar subqueries against tbl_Users.
    ''' </summary>
    Private intHDUserID As Integer
    Private strHDUserFirstName As String
    Private strHDUserLastName As String
    ''' <summary>
    ''' Built on load from the two HD user name fields. It is empty when HDUserID is NULL, and no
    ''' statement in this class stores it.
    ''' </summary>
    Private strHDUserFullName As String
    ''' <summary>
    ''' Free text kept in PostImplementationReview. Both statements write it as an N'...' literal
    ''' with single quotes doubled, and audit logging compares it as a whole string.
    ''' </summary>
    Private strPostImplementationReview As String
    ''' <summary>
    ''' Change type ID. It is paired with strChangeRequestType, which holds the title from
    ''' tbl_ChangeRequestType. Only the ID is saved.
    ''' </summary>
    Private intChangeRequestTypeID As Integer
    Private intReceivedByID As Integer
    ''' <summary>
    ''' Written by both insert and update. No priority text is loaded anywhere in this class, so
    ''' audit entries print this number itself.
    ''' </summary>
    Private intPriorityID As Integer
    ''' <summary>
    ''' Status ID. The matching title in strChangeRequestStatus comes from tbl_ChangeRequestStatus
    ''' only when this column is not NULL. A status ID with no lookup row loads with an empty title.
    ''' </summary>
    Private intChangeRequestStatusID As Integer
    Private strChangeRequestStatus As String
    ''' <summary>
    ''' Stage ID from the StageID column. Its text in strStage is looked up in
    ''' tbl_ChangeRequestStage, and it is read even when this ID is NULL.
    ''' </summary>
    Private intStageID As Integer
    Private strStage As String
    ''' <summary>
    ''' Approval status ID. Its text in strApprovalStatus is looked up in
    ''' tbl_ChangeRequestApprovalStatus and, like the stage text, is read independently of the ID.
    ''' </summary>
    Private intApprovalStatusID As Integer
    Private strApprovalStatus As String

	''' <summary>
	''' Loaded from the row, but neither statement writes this field. The insert stamps DateEntered
	''' with the server clock at save time, and the update never sets the column.
	''' </summary>
	Private datDateEntered As DateTime
	''' <summary>
	''' Also loaded but never written from the field. The insert and the update both stamp
	''' LastUpdated with the current clock, so after a save this field holds the old value until the
	''' row is loaded again.
	''' </summary>
	Private datLastUpdated As DateTime
    ''' <summary>
    ''' The insert writes Closed, or NULL when this equals Nothing. The update leaves the column
    ''' unchanged, so closing an existing record needs a different path.
    ''' </summary>
    Private datClosed As DateTime
    ''' <summary>
    ''' Follows the same rule as Closed: it is written only on insert, with Nothing stored as NULL.
    ''' </summary>
    Private datPerformedOn As DateTime
    ''' <summary>
    ''' Loaded from DateStarted, but no statement in this class writes that column on insert or
    ''' update.
    ''' </summary>
    Private datDateStarted As DateTime

    ''' <summary>
    ''' IDs for the three key levels, matched against tbl_PrimaryKeys, tbl_SecondaryKeys and
    ''' tbl_TertiaryKeys in that order. Insert and update both write all three, and 0 stands for no
    ''' key.
    ''' </summary>
    Private intKey1 As Integer
    Private intKey2 As Integer
    Private intKey3 As Integer

    ''' <summary>
    ''' Texts for the three keys. On load they come from scalar subqueries. When a key ID differs
    ''' between snapshots, GenerateAuditLogs overwrites them through GetKeyByID, which turns ID 0
    ''' into "Unassigned".
    ''' </summary>
    Private strKey1Text As String
    Private strKey2Text As String
    Private strKey3Text As String

    ''' <summary>
    ''' Each ID and text pair from here down to the cause code follows one load rule. A NULL ID sets
    ''' the ID to 0 and the text to "", and a non-NULL ID takes its text from its own scalar
    ''' subquery. Only the IDs are saved.
    ''' </summary>
    Private intRiskID As Integer
    Private strRisk As String
    Private intUrgencyID As Integer
    Private strUrgency As String
    Private intServiceAreaID As Integer
    Private strServiceArea As String
    Private intProductTypeID As Integer
    Private strProductType As String
    Private intProductID As Integer
    Private strProduct As String
    Private intImpactID As Integer
    Private strImpact As String
    Private intSymptomCodeID As Integer
    Private strSymptomCode As String
    Private intCauseCodeID As Integer
    Private strCauseCode As String

	''' <summary>
	''' Queue, group and owner assignment IDs. All three are written on insert and update, and the
	''' group ID goes to the GroupID column.
	''' </summary>
	Private intQueueID As Integer
    Private intSkillGroupID As Integer
    ''' <summary>
    ''' Owner user ID, taken from the UserID column. Clear leaves it and the owner name and email
    ''' fields below untouched, so they carry over when an instance is reused.
    ''' </summary>
    Private intUserID As Integer
    ''' <summary>
    ''' The assignment names are filled on load. GenerateAuditLogs replaces them with fresh lookups
    ''' when the matching ID differs between the old and new snapshot.
    ''' </summary>
    Private strQueueName As String
    Private strSkillGroupName As String
    Private strUserFirstName As String
    Private strUserLastName As String
    Private strUserFullName As String
    ''' <summary>
    ''' Owner email from tbl_Users. It is loaded only and never saved with the change request row.
    ''' </summary>
    Private strUserEmail As String

    ''' <summary>
    ''' Held under this name, but stored in and read from the Subject column.
    ''' </summary>
    Private strChangeRequest As String
    Private strDescription As String
    Private strChangeRequestType As String
    Private strReceivedBy As String

    ''' <summary>
    ''' Due and estimated solution dates. Both statements write them, and each becomes SQL NULL when
    ''' it equals Nothing.
    ''' </summary>
    Private datDueDate As DateTime
    Private datEstSolDate As DateTime

    ''' <summary>
    ''' Primary requestor fields. All are copied straight from the row on load and written back by
    ''' both insert and update. None of them is looked up in another table.
    ''' </summary>
    Private intCompanyID As Integer
    Private intContactID As Integer
    ''' <summary>
    ''' GUIDs kept as text. Both statements write them as plain quoted literals with quotes doubled,
    ''' without the N prefix that the name fields use.
    ''' </summary>
    Private strCompanyIDGUID As String
    Private strContactIDGUID As String
    Private strCompanyName As String
    Private strJobTitle As String
    Private strFirstName As String
    Private strLastName As String
    Private strEmail As String
    Private strUsername As String
    Private strPhone As String
    Private strDivision As String
    Private strDepartment As String
    Private strLocation As String
    Private strComputer As String

    ''' <summary>
    ''' Secondary requestor fields. They mirror the primary block column for column, each with a Req
    ''' prefix, under the same load and save rules.
    ''' </summary>
    Private intReqCompanyID As Integer
    Private intReqContactID As Integer
    Private strReqCompanyIDGUID As String
    Private strReqContactIDGUID As String
    Private strReqCompanyName As String
    Private strReqJobTitle As String
    Private strReqFirstName As String
    Private strReqLastName As String
    Private strReqEmail As String
    Private strReqUsername As String
    Private strReqPhone As String
    Private strReqDivision As String
    Private strReqDepartment As String
    Private strReqLocation As String
    Private strReqComputer As String

    ''' <summary>
    ''' Work item dates. Insert and update both write them, with Nothing stored as NULL.
    ''' GenerateAuditLogs logs a change only when the new value is set.
    ''' </summary>
    Private datPlanStart As DateTime
    Private datPlanEnd As DateTime
    Private datActualStart As DateTime
    Private datActualEnd As DateTime
    ''' <summary>
    ''' Whole-number times. They are inserted, updated and compared in audits as integers, and a
    ''' NULL column loads as 0.
    ''' </summary>
    Private intEstimatedTime As integer
    Private intActualTime As integer
    ''' <summary>
    ''' Costs are read as Decimal. The server receives them wrapped in CONVERT(money, ...) and
    ''' formatted with the invariant culture, so the decimal separator is always a point.
    ''' </summary>
    Private decEstimatedCost As Decimal
    Private decActualCost As Decimal
    Private strBusinessImpactAnalysis As String
    Private strBusinessProductivityLoss As String
    Private strTechnicalResources As String
    ''' <summary>
    ''' Justification code ID, saved on both paths. Its text in strJustificationCode is read from
    ''' the subquery whether or not the ID is NULL.
    ''' </summary>
    Private intJustificationCodeID As Integer
    Private strJustificationCode As String
    Private strJustification As String
    ''' <summary>
    ''' Notification flags read from the row. Only OpenNotificationOnLog feeds the insert.
    ''' DueDateNotification and EstSolDateNotification are read but never written by this class.
    ''' </summary>
    Private blnEmailNotification As Boolean
    Private blnDueDateNotification As Boolean
    Private blnEstSolDateNotification As Boolean
    Private blnOpenNotificationOnLog As Boolean

    Private intChangeRequestLocked As Integer

    ''' <summary>
    ''' Policy fields stored directly on the change request row. PolicyName is a column of its own,
    ''' not a lookup, and all five are written on insert and update.
    ''' </summary>
    Private intPolicyID As Integer
    Private strPolicyName As String
    Private intPolicyType As Integer
    Private datPolicyDecisionDueDate As DateTime
    Private datPolicyDecisionCompletedDate As DateTime

    ''' <summary>
    ''' Minimum approver count, saved to MinNumApprovers on both paths. No code here compares it
    ''' with the number of approvers in the list.
    ''' </summary>
    Private intMinNumApprovers As Integer

    ''' <summary>
    ''' The list starts empty and is never filled by GetChangeRequestDetails. It is stored only
    ''' through SetChangeRequestApprovers, which receives a list as its argument.
    ''' </summary>
    Private colChangeRequestApprovers As New List(Of ChangeRequestApprover)
#End Region

#Region "Properties"

	''' <summary>
	''' Every database method builds a new SqlDatabase from this string at the start of the call. A
	''' change therefore takes effect on the next call, and nothing here checks that the string was
	''' set.
	''' </summary>
	Property ConnectionString() As String
		Get
			Return strConnectionString
		End Get
		Set(ByVal strNewValue As String)
			strConnectionString = strNewValue
		End Set
	End Property

    ''' <summary>
    ''' Setting this chooses the record to load or save. SetChangeRequestDetails inserts a new row
    ''' under this ID when no row holds it yet, so the caller owns ID allocation.
    ''' </summary>
    Property ChangeRequestID() As Integer
        Get
            Return intChangeRequestID
        End Get
        Set(ByVal intNewValue As Integer)
            intChangeRequestID = intNewValue
        End Set
    End Property

    Property ChangeRequestPID() As Integer
        Get
            Return intChangeRequestPID
        End Get
        Set(ByVal intNewValue As Integer)
            intChangeRequestPID = intNewValue
        End Set
    End Property

    ''' <summary>
    ''' Changing SiteID changes the replication bit written on the next save. Values of 31 or more
    ''' make the save throw before any SQL runs.
    ''' </summary>
    Property SiteID() As Integer
        Get
            Return intSiteID
        End Get
        Set(ByVal intNewValue As Integer)
            intSiteID = intNewValue
        End Set
    End Property

    Property ResUserID() As Integer
        Get
            Return intResUserID
        End Get
        Set(ByVal intNewValue As Integer)
            intResUserID = intNewValue
        End Set
    End Property

    Property ClosureTypeID() As Integer
        Get
            Return intClosureTypeID
        End Get
        Set(ByVal intNewValue As Integer)
            intClosureTypeID = intNewValue
        End Set
    End Property

    Property ClosureType() As String
        Get
            Return strClosureType
        End Get
        Set(ByVal strNewValue As String)
            strClosureType = strNewValue
        End Set
    End Property

    Property ElapsedTime() As Integer
        Get
            Return intElapsedTime
        End Get
        Set(ByVal intNewValue As Integer)
            intElapsedTime = intNewValue
        End Set
    End Property

    Property HotNewsID() As Integer
        Get
            Return intHotNewsID
        End Get
        Set(ByVal intNewValue As Integer)
            intHotNewsID = intNewValue
        End Set
    End Property

    Property Notification() As Integer
        Get
            Return intNotification
        End Get
        Set(ByVal intNewValue As Integer)
            intNotification = intNewValue
        End Set
    End Property

    ''' <summary>
    ''' This is loaded from the row. On save, the main row gets the computed site bit instead, while
    ''' the escalation insert uses this value as it stands.
    ''' </summary>
    Property SysReplication() As Integer
        Get
            Return intSysReplication
        End Get
        Set(ByVal intNewValue As Integer)
            intSysReplication = intNewValue
        End Set
    End Property

    Property HDUserID() As Integer
        Get
            Return intHDUserID
        End Get
        Set(ByVal intNewValue As Integer)
            intHDUserID = intNewValue
        End Set
    End Property

    Property HDUserFirstName() As String
        Get
            Return strHDUserFirstName
        End Get
        Set(ByVal strNewValue As String)
            strHDUserFirstName = strNewValue
        End Set
    End Property

    Property HDUserLastName() As String
        Get
            Return strHDUserLastName
        End Get
        Set(ByVal strNewValue As String)
            strHDUserLastName = strNewValue
        End Set
    End Property

	''' <summary>
	''' Set on load from the HD user's names. Nothing recomputes it when HDUserFirstName or
	''' HDUserLastName change afterwards.
	''' </summary>
	Property HDUserFullName() As String
		Get
			Return strHDUserFullName
		End Get
		Set(ByVal strNewValue As String)
			strHDUserFullName = strNewValue
		End Set
    End Property

    ''' <summary>
    ''' GenerateAuditLogs passes the new snapshot's value of this property with every audit entry it
    ''' writes, whichever field changed.
    ''' </summary>
    Property ChangeRequest() As String
        Get
            Return strChangeRequest
        End Get
        Set(ByVal strNewValue As String)
            strChangeRequest = strNewValue
        End Set
    End Property

    Property Description() As String
        Get
            Return strDescription
        End Get
        Set(ByVal strNewValue As String)
            strDescription = strNewValue
        End Set
    End Property

    Property PostImplementationReview() As String
        Get
            Return strPostImplementationReview
        End Get
        Set(ByVal strNewValue As String)
            strPostImplementationReview = strNewValue
        End Set
    End Property

    Property ChangeRequestTypeID() As Integer
        Get
            Return intChangeRequestTypeID
        End Get
        Set(ByVal intNewValue As Integer)
            intChangeRequestTypeID = intNewValue
        End Set
    End Property

    ''' <summary>
    ''' Paired with ReceivedBy. Audit logging compares this ID but prints the ReceivedBy texts as
    ''' they stand in each snapshot.
    ''' </summary>
    Property ReceivedByID() As Integer
        Get
            Return intReceivedByID
        End Get
        Set(ByVal intNewValue As Integer)
            intReceivedByID = intNewValue
        End Set
    End Property

    ''' <summary>
    ''' Audit logging compares and prints this number directly, because the class holds no priority
    ''' text.
    ''' </summary>
    Property PriorityID() As Integer
        Get
            Return intPriorityID
        End Get
        Set(ByVal intNewValue As Integer)
            intPriorityID = intNewValue
        End Set
    End Property

    Property RiskID() As Integer
        Get
            Return intRiskID
        End Get
        Set(ByVal intNewValue As Integer)
            intRiskID = intNewValue
        End Set
    End Property

    Property Risk() As String
        Get
            Return strRisk
        End Get
        Set(ByVal strNewValue As String)
            strRisk = strNewValue
        End Set
    End Property

    Property UrgencyID() As Integer
        Get
            Return intUrgencyID
        End Get
        Set(ByVal intNewValue As Integer)
            intUrgencyID = intNewValue
        End Set
    End Property

    Property Urgency() As String
        Get
            Return strUrgency
        End Get
        Set(ByVal strNewValue As String)
            strUrgency = strNewValue
        End Set
    End Property

    Property ServiceAreaID() As Integer
        Get
            Return intServiceAreaID
        End Get
        Set(ByVal intNewValue As Integer)
            intServiceAreaID = intNewValue
        End Set
    End Property

    Property ServiceArea() As String
        Get
            Return strServiceArea
        End Get
        Set(ByVal strNewValue As String)
            strServiceArea = strNewValue
        End Set
    End Property

    ''' <summary>
    ''' A Key ID of 0 means no key. GetKeyByID turns 0 into "Unassigned", while a load with a NULL
    ''' key leaves Key1Text as "".
    ''' </summary>
    Property Key1() As Integer
        Get
            Return intKey1
        End Get
        Set(ByVal intNewValue As Integer)
            intKey1 = intNewValue
        End Set
    End Property

    Property Key2() As Integer
        Get
            Return intKey2
        End Get
        Set(ByVal intNewValue As Integer)
            intKey2 = intNewValue
        End Set
    End Property

    Property Key3() As Integer
        Get
            Return intKey3
        End Get
        Set(ByVal intNewValue As Integer)
            intKey3 = intNewValue
        End Set
    End Property

    Property Key1Text() As String
        Get
            Return strKey1Text
        End Get
        Set(ByVal strNewValue As String)
            strKey1Text = strNewValue
        End Set
    End Property

    Property Key2Text() As String
        Get
            Return strKey2Text
        End Get
        Set(ByVal strNewValue As String)
            strKey2Text = strNewValue
        End Set
    End Property

    Property Key3Text() As String
        Get
            Return strKey3Text
        End Get
        Set(ByVal strNewValue As String)
            strKey3Text = strNewValue
        End Set
    End Property

    Property ProductTypeID() As Integer
        Get
            Return intProductTypeID
        End Get
        Set(ByVal intNewValue As Integer)
            intProductTypeID = intNewValue
        End Set
    End Property

    Property ProductType() As String
        Get
            Return strProductType
        End Get
        Set(ByVal strNewValue As String)
            strProductType = strNewValue
        End Set
    End Property

    Property ProductID() As Integer
        Get
            Return intProductID
        End Get
        Set(ByVal intNewValue As Integer)
            intProductID = intNewValue
        End Set
    End Property

    Property Product() As String
        Get
            Return strProduct
        End Get
        Set(ByVal strNewValue As String)
            strProduct = strNewValue
        End Set
    End Property

    Property ImpactID() As Integer
        Get
            Return intImpactID
        End Get
        Set(ByVal intNewValue As Integer)
            intImpactID = intNewValue
        End Set
    End Property

    Property Impact() As String
        Get
            Return strImpact
        End Get
        Set(ByVal strNewValue As String)
            strImpact = strNewValue
        End Set
    End Property

    Property SymptomCodeID() As Integer
        Get
            Return intSymptomCodeID
        End Get
        Set(ByVal intNewValue As Integer)
            intSymptomCodeID = intNewValue
        End Set
    End Property

    Property SymptomCode() As String
        Get
            Return strSymptomCode
        End Get
        Set(ByVal strNewValue As String)
            strSymptomCode = strNewValue
        End Set
    End Property

    Property CauseCodeID() As Integer
        Get
            Return intCauseCodeID
        End Get
        Set(ByVal intNewValue As Integer)
            intCauseCodeID = intNewValue
        End Set
    End Property

    Property CauseCode() As String
        Get
            Return strCauseCode
        End Get
        Set(ByVal strNewValue As String)
            strCauseCode = strNewValue
        End Set
    End Property

    Property QueueID() As Integer
        Get
            Return intQueueID
        End Get
        Set(ByVal intNewValue As Integer)
            intQueueID = intNewValue
        End Set
    End Property

    Property SkillGroupID() As Integer
        Get
            Return intSkillGroupID
        End Get
        Set(ByVal intNewValue As Integer)
            intSkillGroupID = intNewValue
        End Set
    End Property

    ''' <summary>
    ''' The owner ID. GenerateAuditLogs compares it between snapshots and, when it differs, replaces
    ''' UserFullName on both snapshots with a fresh lookup.
    ''' </summary>
    Property UserID() As Integer
        Get
            Return intUserID
        End Get
        Set(ByVal intNewValue As Integer)
            intUserID = intNewValue
        End Set
    End Property

    ''' <summary>
    ''' Holds the loaded name. It may become "Not Assigned" after GenerateAuditLogs if the queue ID
    ''' has no row in tbl_Queues.
    ''' </summary>
    Property QueueName() As String
        Get
            Return strQueueName
        End Get
        Set(ByVal strNewValue As String)
            strQueueName = strNewValue
        End Set
    End Property

    Property SkillGroupName() As String
        Get
            Return strSkillGroupName
        End Get
        Set(ByVal strNewValue As String)
            strSkillGroupName = strNewValue
        End Set
    End Property

    Property UserFirstName() As String
        Get
            Return strUserFirstName
        End Get
        Set(ByVal strNewValue As String)
            strUserFirstName = strNewValue
        End Set
    End Property

    Property UserLastName() As String
        Get
            Return strUserLastName
        End Get
        Set(ByVal strNewValue As String)
            strUserLastName = strNewValue
        End Set
    End Property

    ''' <summary>
    ''' On load this is first name, a space, then last name. After GenerateAuditLogs it may hold the
    ''' lookup form instead, which omits the space when the last name is NULL, or "Not Assigned".
    ''' </summary>
    Property UserFullName() As String
        Get
            Return strUserFullName
        End Get
        Set(ByVal strNewValue As String)
            strUserFullName = strNewValue
        End Set
    End Property

    Property UserEmail() As String
        Get
            Return strUserEmail
        End Get
        Set(ByVal strNewValue As String)
            strUserEmail = strNewValue
        End Set
    End Property

    ''' <summary>
    ''' Nothing (DateTime.MinValue) means no due date and is stored as NULL. Audit logging ignores a
    ''' change back to Nothing.
    ''' </summary>
    Property DueDate() As DateTime
        Get
            Return datDueDate
        End Get
        Set(ByVal datNewValue As DateTime)
            datDueDate = datNewValue
        End Set
    End Property

    ''' <summary>
    ''' Same rules as DueDate: Nothing is stored as NULL, and audit logging skips a change back to
    ''' Nothing.
    ''' </summary>
    Property EstSolDate() As DateTime
        Get
            Return datEstSolDate
        End Get
        Set(ByVal datNewValue As DateTime)
            datEstSolDate = datNewValue
        End Set
    End Property

    Property CompanyID() As Integer
        Get
            Return intCompanyID
        End Get
        Set(ByVal intNewValue As Integer)
            intCompanyID = intNewValue
        End Set
    End Property

    Property ContactID() As Integer
        Get
            Return intContactID
        End Get
        Set(ByVal intNewValue As Integer)
            intContactID = intNewValue
        End Set
    End Property

    Property CompanyIDGUID() As String
        Get
            Return strCompanyIDGUID
        End Get
        Set(ByVal strNewValue As String)
            strCompanyIDGUID = strNewValue
        End Set
    End Property

    Property ContactIDGUID() As String
        Get
            Return strContactIDGUID
        End Get
        Set(ByVal strNewValue As String)
            strContactIDGUID = strNewValue
        End Set
    End Property

    Property CompanyName() As String
        Get
            Return strCompanyName
        End Get
        Set(ByVal strNewValue As String)
            strCompanyName = strNewValue
        End Set
    End Property

    Property JobTitle() As String
        Get
            Return strJobTitle
        End Get
        Set(ByVal strNewValue As String)
            strJobTitle = strNewValue
        End Set
    End Property

    Property FirstName() As String
        Get
            Return strFirstName
        End Get
        Set(ByVal strNewValue As String)
            strFirstName = strNewValue
        End Set
    End Property

    Property LastName() As String
        Get
            Return strLastName
        End Get
        Set(ByVal strNewValue As String)
            strLastName = strNewValue
        End Set
    End Property

    Property Email() As String
        Get
            Return strEmail
        End Get
        Set(ByVal strNewValue As String)
            strEmail = strNewValue
        End Set
    End Property

    Property Username() As String
        Get
            Return strUsername
        End Get
        Set(ByVal strNewValue As String)
            strUsername = strNewValue
        End Set
    End Property

    Property Phone() As String
        Get
            Return strPhone
        End Get
        Set(ByVal strNewValue As String)
            strPhone = strNewValue
        End Set
    End Property

    Property Division() As String
        Get
            Return strDivision
        End Get
        Set(ByVal strNewValue As String)
            strDivision = strNewValue
        End Set
    End Property

    Property Department() As String
        Get
            Return strDepartment
        End Get
        Set(ByVal strNewValue As String)
            strDepartment = strNewValue
        End Set
    End Property

    Property Location() As String
        Get
            Return strLocation
        End Get
        Set(ByVal strNewValue As String)
            strLocation = strNewValue
        End Set
    End Property

    Property Computer() As String
        Get
            Return strComputer
        End Get
        Set(ByVal strNewValue As String)
            strComputer = strNewValue
        End Set
    End Property

    Property ReqCompanyID() As Integer
        Get
            Return intReqCompanyID
        End Get
        Set(ByVal intNewValue As Integer)
            intReqCompanyID = intNewValue
        End Set
    End Property

    Property ReqContactID() As Integer
        Get
            Return intReqContactID
        End Get
        Set(ByVal intNewValue As Integer)
            intReqContactID = intNewValue
        End Set
    End Property

    Property ReqCompanyIDGUID() As String
        Get
            Return strReqCompanyIDGUID
        End Get
        Set(ByVal strNewValue As String)
            strReqCompanyIDGUID = strNewValue
        End Set
    End Property

    Property ReqContactIDGUID() As String
        Get
            Return strReqContactIDGUID
        End Get
        Set(ByVal strNewValue As String)
            strReqContactIDGUID = strNewValue
        End Set
    End Property

    Property ReqCompanyName() As String
        Get
            Return strReqCompanyName
        End Get
        Set(ByVal strNewValue As String)
            strReqCompanyName = strNewValue
        End Set
    End Property

    Property ReqJobTitle() As String
        Get
            Return strReqJobTitle
        End Get
        Set(ByVal strNewValue As String)
            strReqJobTitle = strNewValue
        End Set
    End Property

    Property ReqFirstName() As String
        Get
            Return strReqFirstName
        End Get
        Set(ByVal strNewValue As String)
            strReqFirstName = strNewValue
        End Set
    End Property

    Property ReqLastName() As String
        Get
            Return strReqLastName
        End Get
        Set(ByVal strNewValue As String)
            strReqLastName = strNewValue
        End Set
    End Property

    Property ReqEmail() As String
        Get
            Return strReqEmail
        End Get
        Set(ByVal strNewValue As String)
            strReqEmail = strNewValue
        End Set
    End Property

    Property ReqUsername() As String
        Get
            Return strReqUsername
        End Get
        Set(ByVal strNewValue As String)
            strReqUsername = strNewValue
        End Set
    End Property

    Property ReqPhone() As String
        Get
            Return strReqPhone
        End Get
        Set(ByVal strNewValue As String)
            strReqPhone = strNewValue
        End Set
    End Property

    Property ReqDivision() As String
        Get
            Return strReqDivision
        End Get
        Set(ByVal strNewValue As String)
            strReqDivision = strNewValue
        End Set
    End Property

    Property ReqDepartment() As String
        Get
            Return strReqDepartment
        End Get
        Set(ByVal strNewValue As String)
            strReqDepartment = strNewValue
        End Set
    End Property

    Property ReqLocation() As String
        Get
            Return strReqLocation
        End Get
        Set(ByVal strNewValue As String)
            strReqLocation = strNewValue
        End Set
    End Property

    Property ReqComputer() As String
        Get
            Return strReqComputer
        End Get
        Set(ByVal strNewValue As String)
            strReqComputer = strNewValue
        End Set
    End Property

    Property ChangeRequestType() As String
        Get
            Return strChangeRequestType
        End Get
        Set(ByVal strNewValue As String)
            strChangeRequestType = strNewValue
        End Set
    End Property

    Property ReceivedBy() As String
        Get
            Return strReceivedBy
        End Get
        Set(ByVal strNewValue As String)
            strReceivedBy = strNewValue
        End Set
    End Property

    Property ChangeRequestStatus() As String
        Get
            Return strChangeRequestStatus
        End Get
        Set(ByVal strNewValue As String)
            strChangeRequestStatus = strNewValue
        End Set
    End Property

    Property ChangeRequestStatusID() As Integer
        Get
            Return intChangeRequestStatusID
        End Get
        Set(ByVal intNewValue As Integer)
            intChangeRequestStatusID = intNewValue
        End Set
    End Property

    Property Stage() As String
        Get
            Return strStage
        End Get
        Set(ByVal strNewValue As String)
            strStage = strNewValue
        End Set
    End Property

    Property StageID() As Integer
        Get
            Return intStageID
        End Get
        Set(ByVal intNewValue As Integer)
            intStageID = intNewValue
        End Set
    End Property

    Property ApprovalStatus() As String
        Get
            Return strApprovalStatus
        End Get
        Set(ByVal strNewValue As String)
            strApprovalStatus = strNewValue
        End Set
    End Property

    Property ApprovalStatusID() As Integer
        Get
            Return intApprovalStatusID
        End Get
        Set(ByVal intNewValue As Integer)
            intApprovalStatusID = intNewValue
        End Set
    End Property

	''' <summary>
	''' Reflects the stored value only after a load. The insert ignores this property and stamps the
	''' current time.
	''' </summary>
	Property DateEntered() As DateTime
		Get
			Return datDateEntered
		End Get
		Set(ByVal datNewValue As DateTime)
			datDateEntered = datNewValue
		End Set
	End Property

	''' <summary>
	''' After a save this keeps its previous value, while the stored column receives the time at
	''' which the SQL text was built.
	''' </summary>
	Property LastUpdated() As DateTime
		Get
			Return datLastUpdated
		End Get
		Set(ByVal datNewValue As DateTime)
			datLastUpdated = datNewValue
        End Set
    End Property

    Property Closed() As DateTime
        Get
            Return datClosed
        End Get
        Set(ByVal datNewValue As DateTime)
            datClosed = datNewValue
        End Set
    End Property

    Property PerformedOn() As DateTime
        Get
            Return datPerformedOn
        End Get
        Set(ByVal datNewValue As DateTime)
            datPerformedOn = datNewValue
        End Set
    End Property

    ''' <summary>
    ''' Only loaded. No statement in this class writes DateStarted.
    ''' </summary>
    Property DateStarted() As DateTime
        Get
            Return datDateStarted
        End Get
        Set(ByVal datNewValue As DateTime)
            datDateStarted = datNewValue
        End Set
    End Property

    ''' <summary>
    ''' This is loaded from the row, but the insert stores EmailNotification as 0 regardless, and
    ''' the update does not write it.
    ''' </summary>
    Property EmailNotification() As Boolean
        Get
            Return blnEmailNotification
        End Get
        Set(ByVal blnNewValue As Boolean)
            blnEmailNotification = blnNewValue
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the row but left out of both the insert and the update.
    ''' </summary>
    Property DueDateNotification() As Boolean
        Get
            Return blnDueDateNotification
        End Get
        Set(ByVal blnNewValue As Boolean)
            blnDueDateNotification = blnNewValue
        End Set
    End Property

    Property EstSolDateNotification() As Boolean
        Get
            Return blnEstSolDateNotification
        End Get
        Set(ByVal blnNewValue As Boolean)
            blnEstSolDateNotification = blnNewValue
        End Set
    End Property

    ''' <summary>
    ''' OpenNotificationOnLog is the only notification flag whose value the insert honours, writing
    ''' 1 for True and 0 for False.
    ''' </summary>
    Property OpenNotificationOnLog() As Boolean
        Get
            Return blnOpenNotificationOnLog
        End Get
        Set(ByVal blnNewValue As Boolean)
            blnOpenNotificationOnLog = blnNewValue
        End Set
    End Property

    ''' <summary>
    ''' This is loaded from the row, but the insert always stores 0 and the update leaves the column
    ''' unchanged.
    ''' </summary>
    Property ChangeRequestLocked() As Integer
        Get
            Return intChangeRequestLocked
        End Get
        Set(ByVal intNewValue As Integer)
            intChangeRequestLocked = intNewValue
        End Set
    End Property

    ''' <summary>
    ''' Audit logging reports a change here only when the new value is not Nothing.
    ''' </summary>
    Property PlanStart() As DateTime
        Get
            Return datPlanStart
        End Get
        Set(ByVal datNewValue As DateTime)
            datPlanStart = datNewValue
        End Set
    End Property

    Property PlanEnd() As DateTime
        Get
            Return datPlanEnd
        End Get
        Set(ByVal datNewValue As DateTime)
            datPlanEnd = datNewValue
        End Set
    End Property

    Property ActualStart() As DateTime
        Get
            Return datActualStart
        End Get
        Set(ByVal datNewValue As DateTime)
            datActualStart = datNewValue
        End Set
    End Property

    Property ActualEnd() As DateTime
        Get
            Return datActualEnd
        End Get
        Set(ByVal datNewValue As DateTime)
            datActualEnd = datNewValue
        End Set
    End Property

    Property EstimatedTime() As Integer
        Get
            Return intEstimatedTime
        End Get
        Set(ByVal intNewValue As Integer)
            intEstimatedTime = intNewValue
        End Set
    End Property

    Property ActualTime() As Integer
        Get
            Return intActualTime
        End Get
        Set(ByVal intNewValue As Integer)
            intActualTime = intNewValue
        End Set
    End Property

    ''' <summary>
    ''' This is sent as CONVERT(money, ...) on insert only. The update leaves the stored cost as it
    ''' was.
    ''' </summary>
    Property EstimatedCost() As Decimal
        Get
            Return decEstimatedCost
        End Get
        Set(ByVal decNewValue As Decimal)
            decEstimatedCost = decNewValue
        End Set
    End Property

    ''' <summary>
    ''' Sent as CONVERT(money, ...) by both the insert and the update statement, using the invariant
    ''' culture.
    ''' </summary>
    Property ActualCost() As Decimal
        Get
            Return decActualCost
        End Get
        Set(ByVal decNewValue As Decimal)
            decActualCost = decNewValue
        End Set
    End Property

    Property BusinessImpactAnalysis() As String
        Get
            Return strBusinessImpactAnalysis
        End Get
        Set(ByVal strNewValue As String)
            strBusinessImpactAnalysis = strNewValue
        End Set
    End Property

    Property BusinessProductivityLoss() As String
        Get
            Return strBusinessProductivityLoss
        End Get
        Set(ByVal strNewValue As String)
            strBusinessProductivityLoss = strNewValue
        End Set
    End Property

    Property TechnicalResources() As String
        Get
            Return strTechnicalResources
        End Get
        Set(ByVal strNewValue As String)
            strTechnicalResources = strNewValue
        End Set
    End Property

    Property JustificationCodeID() As Integer
        Get
            Return intJustificationCodeID
        End Get
        Set(ByVal intNewValue As Integer)
            intJustificationCodeID = intNewValue
        End Set
    End Property

    Property JustificationCode() As String
        Get
            Return strJustificationCode
        End Get
        Set(ByVal strNewValue As String)
            strJustificationCode = strNewValue
        End Set
    End Property

    Property Justification() As String
        Get
            Return strJustification
        End Get
        Set(ByVal strNewValue As String)
            strJustification = strNewValue
        End Set
    End Property

    ''' <summary>
    ''' Saved on both paths. No policy lookup is performed in this class; the policy name is stored
    ''' alongside the ID.
    ''' </summary>
    Property PolicyID() As Integer
        Get
            Return intPolicyID
        End Get
        Set(ByVal intNewValue As Integer)
            intPolicyID = intNewValue
        End Set
    End Property

    Property PolicyName() As String
        Get
            Return strPolicyName
        End Get
        Set(ByVal strNewValue As String)
            strPolicyName = strNewValue
        End Set
    End Property

    Property PolicyType() As Integer
        Get
            Return intPolicyType
        End Get
        Set(ByVal intNewValue As Integer)
            intPolicyType = intNewValue
        End Set
    End Property

    Property PolicyDecisionDueDate() As DateTime
        Get
            Return datPolicyDecisionDueDate
        End Get
        Set(ByVal datNewValue As DateTime)
            datPolicyDecisionDueDate = datNewValue
        End Set
    End Property

    Property PolicyDecisionCompletedDate() As DateTime
        Get
            Return datPolicyDecisionCompletedDate
        End Get
        Set(ByVal datNewValue As DateTime)
            datPolicyDecisionCompletedDate = datNewValue
        End Set
    End Property

    ''' <summary>
    ''' Backed by intMinNumApprovers and written to the MinNumApprovers column.
    ''' </summary>
    Property MinNumberApprovers() As Integer
        Get
            Return intMinNumApprovers
        End Get
        Set(ByVal intNewValue As Integer)
            intMinNumApprovers = intNewValue
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the list reference. Neither GetChangeRequestDetails nor
    ''' SetChangeRequestDetails reads or writes this list.
    ''' </summary>
    Property ChangeRequestApprovers() As List(Of ChangeRequestApprover)
        Get
            Return colChangeRequestApprovers
        End Get
        Set(ByVal colNewValue As List(Of ChangeRequestApprover))
            colChangeRequestApprovers = colNewValue
        End Set
    End Property
#End Region

#Region "Subs/Functions"
    ''' <summary>
    ''' This resets fields to 0, "", False or Nothing so the object can be reused for another
    ''' record, and always returns True. It leaves the following untouched: ConnectionString, the
    ''' approver list, UserID and the owner name and email fields, Username and ReqJobTitle.
    ''' </summary>
    Function Clear() As Boolean
        ' Every reset here goes through a property setter that only assigns its field, so the
        ' order of these assignments does not matter.
        Me.CauseCode = String.Empty
        Me.CauseCodeID = 0
        ' Nothing here becomes DateTime.MinValue, which the save treats as NULL.
        Me.Closed = Nothing
        Me.ClosureTypeID = 0
        Me.ClosureType = String.Empty
        Me.CompanyID = 0
        Me.CompanyIDGUID = String.Empty
        Me.CompanyName = String.Empty
        Me.JobTitle = String.Empty
        Me.Computer = String.Empty
        Me.ContactID = 0
        Me.ContactIDGUID = String.Empty
        Me.DateEntered = Nothing
        Me.DateStarted = Nothing
        Me.Department = String.Empty
        Me.Description = String.Empty
        Me.PostImplementationReview = String.Empty
        Me.Division = String.Empty
        Me.DueDate = Nothing
        Me.DueDateNotification = False
        Me.ElapsedTime = 0
        Me.Email = String.Empty
        Me.EmailNotification = False
        Me.EstSolDate = Nothing
        Me.EstSolDateNotification = False
        Me.FirstName = String.Empty
        Me.HDUserFirstName = String.Empty
        Me.HDUserFullName = String.Empty
        Me.HDUserID = 0
        Me.HDUserLastName = String.Empty
        Me.HotNewsID = 0
        Me.Impact = String.Empty
        Me.ImpactID = 0
        Me.Key1 = 0
        Me.Key1Text = String.Empty
        Me.Key2 = 0
        Me.Key2Text = String.Empty
        Me.Key3 = 0
        Me.Key3Text = String.Empty
        Me.LastName = String.Empty
        Me.LastUpdated = Nothing
        Me.Location = String.Empty
        Me.Notification = 0
        Me.OpenNotificationOnLog = False
        Me.PerformedOn = Nothing
        Me.Phone = String.Empty
        Me.PriorityID = 0
        Me.ChangeRequest = String.Empty
        ' With the ID back at 0, a following GetChangeRequestDetails queries ID 0. A following
        ' SetChangeRequestDetails inserts a row with ID 0 unless one already exists.
        Me.ChangeRequestID = 0
        Me.ChangeRequestLocked = 0
        Me.ChangeRequestPID = 0
        Me.ChangeRequestStatus = String.Empty
        Me.ChangeRequestStatusID = 0
        Me.ChangeRequestType = String.Empty
        Me.ChangeRequestTypeID = 0
        Me.Product = String.Empty
        Me.ProductID = 0
        Me.ProductType = String.Empty
        Me.ProductTypeID = 0
        Me.QueueID = 0
        Me.QueueName = String.Empty
        Me.ReceivedBy = String.Empty
        Me.ReceivedByID = 0
        Me.ReqCompanyID = 0
        Me.ReqCompanyIDGUID = String.Empty
        Me.ReqCompanyName = String.Empty
        Me.ReqComputer = String.Empty
        Me.ReqContactID = 0
        Me.ReqContactIDGUID = String.Empty
        Me.ReqDepartment = String.Empty
        Me.ReqDivision = String.Empty
        Me.ReqEmail = String.Empty
        Me.ReqFirstName = String.Empty
        Me.ReqLastName = String.Empty
        Me.ReqLocation = String.Empty
        Me.ReqPhone = String.Empty
        Me.ReqUsername = String.Empty
        Me.ResUserID = 0
        Me.Risk = String.Empty
        Me.RiskID = 0
        Me.ServiceArea = String.Empty
        Me.ServiceAreaID = 0
        Me.SiteID = 0
        Me.SkillGroupID = 0
        Me.SkillGroupName = String.Empty
        Me.SymptomCode = String.Empty
        Me.SymptomCodeID = 0
        ' Resetting this also makes a later escalation insert store SysReplication 0, unless the
        ' caller sets the property again or reloads.
        Me.SysReplication = 0
        Me.UrgencyID = 0
        Me.Urgency = String.Empty
        Me.PlanStart = Nothing
        Me.PlanEnd = Nothing
        Me.ActualStart = Nothing
        Me.ActualEnd = Nothing
        Me.EstimatedTime = 0
        Me.ActualTime = 0
        ' A Decimal 0 here is sent as CONVERT(money, 0) on the next save.
        Me.EstimatedCost = 0
        Me.ActualCost = 0
        Me.BusinessImpactAnalysis = String.Empty
        Me.BusinessProductivityLoss = String.Empty
        Me.TechnicalResources = String.Empty
        Me.Justification = String.Empty
        Me.JustificationCode = String.Empty
        Me.JustificationCodeID = 0
        Me.Stage = String.Empty
        Me.StageID = 0
        Me.ApprovalStatus = String.Empty
        Me.ApprovalStatusID = 0
        Me.PolicyID = 0
        Me.PolicyName = String.Empty
        Me.PolicyType = 0
        Me.PolicyDecisionDueDate = Nothing
        Me.PolicyDecisionCompletedDate = Nothing
        ' MinNumberApprovers stores to the MinNumApprovers column.
        Me.MinNumberApprovers = 0
        ' No step in this method can fail, so the result carries no information beyond completion.
        Return True
    End Function

    ''' <summary>
    ''' This loads the row for ChangeRequestID into the fields and returns False if no row exists.
    ''' In that case no field is changed. Every NULL column maps to 0, "" or Nothing, so that
    ''' SetChangeRequestDetails writes the same row back. The approver list is not loaded here.
    ''' </summary>
    Function GetChangeRequestDetails() As Boolean
        ' Stays False unless the reader returns a row. It is the function's only result.
        Dim blnSuccess As Boolean = False
        Dim strSQL As String = String.Empty
        Dim oDB As SqlDatabase
        Dim oDR As SqlDataReader

        ' A fresh database object is created for each call, so the connection string must already
        ' be set when this runs.
        oDB = New SqlDatabase(Me.strConnectionString)

        blnSuccess = False

        ' Each lookup text comes from its own scalar subquery rather than a join. A missing lookup
        ' row therefore yields NULL text instead of dropping the change request row. A lookup
        ' table holding two rows for one ID makes the subquery fail.
        strSQL = "SELECT ChangeRequestID, ChangeRequestPID, SiteID, DateEntered, LastUpdated, Closed, PerformedOn, DateStarted, ResUserID, ClosureTypeID, ElapsedTime, ChangeRequestStatusID, HDUserID, Subject, Description, HotNewsID, PostImplementationReview, ChangeRequestTypeID, ReceivedByID, QueueID, GroupID, UserID, PriorityID, DueDate, EstSolDate, Notification, Key1, Key2, Key3, StageID, ApprovalStatusID, SysReplication, RiskID, ProductTypeID, ProductID, ImpactID, UrgencyID, ServiceAreaID, SymptomCodeID, CauseCodeID, EmailNotification, DueDateNotification, EstSolDateNotification, OpenNotificationOnLog, ChangeRequestLocked, CompanyName, JobTitle, CompanyID, ContactID, CompanyIDGUID, ContactIDGUID, FirstName, LastName, Email, Username, Phone, Division, Department, Location, Computer, ReqCompanyName, ReqJobTitle, ReqCompanyID, ReqContactID, ReqCompanyIDGUID, ReqContactIDGUID, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer, PlanStart, PlanEnd, ActualStart, ActualEnd, EstimatedTime, ActualTime, EstimatedCost, ActualCost, BusinessImpactAnalysis, BusinessProductivityLoss, TechnicalResources, JustificationCodeID, Justification, PolicyID, PolicyName, PolicyType, PolicyDecisionDueDate, PolicyDecisionCompletedDate, MinNumApprovers, " & _
                    "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_ChangeRequests.HDUserID) AS HDFirstName, " & _
                    "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_ChangeRequests.HDUserID) AS HDLastName, " & _
                    "(SELECT ChangeRequestTypeTitle FROM tbl_ChangeRequestType WHERE ChangeRequestTypeID = tbl_ChangeRequests.ChangeRequestTypeID) AS ChangeRequestTypeTitle, " & _
                    "(SELECT ReceivedByTitle FROM tbl_ReceivedBy WHERE ReceivedByID = tbl_ChangeRequests.ReceivedByID) AS ReceivedByTitle, " & _
                    "(SELECT QueueName FROM tbl_Queues WHERE QueueID = tbl_ChangeRequests.QueueID) AS QueueName, " & _
                    "(SELECT GroupName FROM tbl_Groups WHERE GroupID = tbl_ChangeRequests.GroupID) AS GroupName, " & _
                    "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_ChangeRequests.UserID) AS OwnerFirstName, " & _
                    "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_ChangeRequests.UserID) AS OwnerLastName, " & _
                    "(SELECT Email FROM tbl_Users WHERE UserID = tbl_ChangeRequests.UserID) AS OwnerEmail, " & _
                    "(SELECT ClosureType FROM tbl_ClosureType WHERE ClosureTypeID = tbl_ChangeRequests.ClosureTypeID) AS ClosureType, " & _
                    "(SELECT ChangeRequestStatusTitle FROM tbl_ChangeRequestStatus WHERE ChangeRequestStatusID = tbl_ChangeRequests.ChangeRequestStatusID) AS ChangeRequestStatusTitle, " & _
                    "(SELECT PrimaryKey FROM tbl_PrimaryKeys WHERE PrimaryKeyID = tbl_ChangeRequests.Key1) AS PrimaryKey, " & _
                    "(SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE SecondaryKeyID = tbl_ChangeRequests.Key2) AS SecondaryKey, " & _
                    "(SELECT TertiaryKey FROM tbl_TertiaryKeys WHERE TertiaryKeyID = tbl_ChangeRequests.Key3) AS TertiaryKey, " & _
                    "(SELECT Risk FROM tbl_Risk WHERE RiskID = tbl_ChangeRequests.RiskID) AS Risk, " & _
                    "(SELECT ProductType FROM tbl_ProductType WHERE ProductTypeID = tbl_ChangeRequests.ProductTypeID) AS ProductType, " & _
                    "(SELECT Product FROM tbl_Product WHERE ProductID = tbl_ChangeRequests.ProductID) AS Product, " & _
                    "(SELECT Impact FROM tbl_Impact WHERE ImpactID = tbl_ChangeRequests.ImpactID) AS Impact, " & _
                    "(SELECT Urgency FROM tbl_Urgency WHERE UrgencyID = tbl_ChangeRequests.UrgencyID) AS Urgency, " & _
                    "(SELECT ServiceArea FROM tbl_ServiceArea WHERE ServiceAreaID = tbl_ChangeRequests.ServiceAreaID) AS ServiceArea, " & _
                    "(SELECT SymptomCode FROM tbl_SymptomCode WHERE SymptomCodeID = tbl_ChangeRequests.SymptomCodeID) AS SymptomCode, " & _
                    "(SELECT CauseCode FROM tbl_CauseCode WHERE CauseCodeID = tbl_ChangeRequests.CauseCodeID) AS CauseCode, " & _
                    "(SELECT ChangeRequestStage FROM tbl_ChangeRequestStage WHERE ChangeRequestStageID = tbl_ChangeRequests.StageID) AS Stage, " & _
                    "(SELECT ChangeRequestApprovalStatus FROM tbl_ChangeRequestApprovalStatus WHERE ChangeRequestApprovalStatusID = tbl_ChangeRequests.ApprovalStatusID) AS ApprovalStatus, " & _
                    "(SELECT ChangeRequestJustificationCode FROM tbl_ChangeRequestJustificationCode WHERE ChangeRequestJustificationCodeID = tbl_ChangeRequests.JustificationCodeID) AS JustificationCode " & _
                    "FROM tbl_ChangeRequests WHERE ChangeRequestID = " & Me.intChangeRequestID.ToString
        ' The ID is appended as an Integer's text, so only a plain whole number reaches the WHERE
        ' clause. At most one row is expected; only the first row read is used.
        oDR = oDB.ExecuteReader(CommandType.Text, strSQL)

        ' ChangeRequestID is selected but not read back, because the field already holds the value
        ' used in the WHERE clause.
        If oDR.Read Then
            ' Set as soon as a row exists and before any column is read. A conversion failure
            ' below throws to the caller instead of returning False.
            blnSuccess = True

            If Not IsDBNull(oDR("ChangeRequestPID")) Then
                ' Assigning the reader's Object straight into an Integer relies on Visual Basic's
                ' late conversion, so the file must compile with Option Strict Off. A value that
                ' cannot convert throws InvalidCastException.
                Me.intChangeRequestPID = oDR("ChangeRequestPID")
            Else
                Me.intChangeRequestPID = 0
            End If

            ' The loaded SiteID becomes the base of the replication bit on the next save, and it
            ' is the site passed to audit entries written through this instance.
            If Not IsDBNull(oDR("SiteID")) Then
                Me.intSiteID = oDR("SiteID")
            Else
                Me.intSiteID = 0
            End If

            ' The Subject column maps to the ChangeRequest property.
            If Not IsDBNull(oDR("Subject")) Then
                ' Assigned through the same late conversion to String.
                Me.strChangeRequest = oDR("Subject")
            Else
                Me.strChangeRequest = String.Empty
            End If

            If Not IsDBNull(oDR("Description")) Then
                Me.strDescription = oDR("Description")
            Else
                Me.strDescription = String.Empty
            End If

            If Not IsDBNull(oDR("PostImplementationReview")) Then
                Me.strPostImplementationReview = oDR("PostImplementationReview")
            Else
                Me.strPostImplementationReview = ""
            End If

            If Not IsDBNull(oDR("HDUserID")) Then
                ' The HD user's names are read only when the ID is present, so a NULL HDUserID
                ' never leaves names from an earlier load behind.
                Me.intHDUserID = oDR("HDUserID")

                If Not IsDBNull(oDR("HDFirstName")) Then
                    Me.strHDUserFirstName = oDR("HDFirstName")
                Else
                    Me.strHDUserFirstName = String.Empty
                End If

                ' Example: HDUserID 7 with no tbl_Users row gives both names as "", and the full
                ' name built below becomes a single space.
                If Not IsDBNull(oDR("HDLastName")) Then
                    Me.strHDUserLastName = oDR("HDLastName")
                Else
                    Me.strHDUserLastName = String.Empty
                End If

                ' The full name is always first + space + last. For example, "Ann" with an empty
                ' last name gives "Ann " with a trailing space.
                Me.strHDUserFullName = Me.strHDUserFirstName + " " + Me.strHDUserLastName
            Else
                Me.intHDUserID = 0
                Me.strHDUserFirstName = String.Empty
                Me.strHDUserLastName = String.Empty
                Me.strHDUserFullName = String.Empty
            End If

            ' Each NULL date loads as Nothing, which is DateTime.MinValue, the value the save
            ' treats as NULL.
            If Not IsDBNull(oDR("DateEntered")) Then
                Me.datDateEntered = oDR("DateEntered")
            Else
                Me.datDateEntered = Nothing
            End If

            If Not IsDBNull(oDR("LastUpdated")) Then
                Me.datLastUpdated = oDR("LastUpdated")
            Else
                Me.datLastUpdated = Nothing
            End If

            If Not IsDBNull(oDR("Closed")) Then
                Me.datClosed = oDR("Closed")
            Else
                Me.datClosed = Nothing
            End If

            If Not IsDBNull(oDR("PerformedOn")) Then
                Me.datPerformedOn = oDR("PerformedOn")
            Else
                Me.datPerformedOn = Nothing
            End If

            If Not IsDBNull(oDR("DateStarted")) Then
                Me.datDateStarted = oDR("DateStarted")
            Else
                Me.datDateStarted = Nothing
            End If

            If Not IsDBNull(oDR("ResUserID")) Then
                Me.intResUserID = oDR("ResUserID")
            Else
                Me.intResUserID = 0
            End If

            ' The closure type text is used only when its ID column is set. A NULL ID clears both
            ' the ID and the text.
            If Not IsDBNull(oDR("ClosureTypeID")) Then
                Me.intClosureTypeID = oDR("ClosureTypeID")

                If Not IsDBNull(oDR("ClosureType")) Then
                    Me.strClosureType = oDR("ClosureType")
                Else
                    Me.strClosureType = ""
                End If
            Else
                Me.intClosureTypeID = 0
                Me.strClosureType = ""
            End If

            If Not IsDBNull(oDR("ElapsedTime")) Then
                Me.intElapsedTime = oDR("ElapsedTime")
            Else
                Me.intElapsedTime = 0
            End If

            If Not IsDBNull(oDR("HotNewsID")) Then
                Me.intHotNewsID = oDR("HotNewsID")
            Else
                Me.intHotNewsID = 0
            End If

            ' A NULL due date loads as Nothing. The next save writes it back as NULL, not as a
            ' minimum date.
            If Not IsDBNull(oDR("DueDate")) Then
                Me.datDueDate = oDR("DueDate")
            Else
                Me.datDueDate = Nothing
            End If

            If Not IsDBNull(oDR("EstSolDate")) Then
                Me.datEstSolDate = oDR("EstSolDate")
            Else
                Me.datEstSolDate = Nothing
            End If

            ' Loaded here, yet the insert writes a constant 1 into this column and the update
            ' never touches it.
            If Not IsDBNull(oDR("Notification")) Then
                Me.intNotification = oDR("Notification")
            Else
                Me.intNotification = 0
            End If

            ' Type title from its subquery. A type ID with no lookup row gives "" here.
            If Not IsDBNull(oDR("ChangeRequestTypeID")) Then
                Me.intChangeRequestTypeID = oDR("ChangeRequestTypeID")

                If Not IsDBNull(oDR("ChangeRequestTypeTitle")) Then
                    Me.strChangeRequestType = oDR("ChangeRequestTypeTitle")
                Else
                    Me.strChangeRequestType = String.Empty
                End If
            Else
                Me.intChangeRequestTypeID = 0
                Me.strChangeRequestType = String.Empty
            End If

            If Not IsDBNull(oDR("ReceivedByID")) Then
                Me.intReceivedByID = oDR("ReceivedByID")

                If Not IsDBNull(oDR("ReceivedByTitle")) Then
                    Me.strReceivedBy = oDR("ReceivedByTitle")
                Else
                    Me.strReceivedBy = String.Empty
                End If
            Else
                Me.intReceivedByID = 0
                Me.strReceivedBy = String.Empty
            End If

            ' The query has no priority lookup, so only the ID is loaded.
            If Not IsDBNull(oDR("PriorityID")) Then
                Me.intPriorityID = oDR("PriorityID")
            Else
                Me.intPriorityID = 0
            End If

            If Not IsDBNull(oDR("ChangeRequestStatusID")) Then
                Me.intChangeRequestStatusID = oDR("ChangeRequestStatusID")

                If Not IsDBNull(oDR("ChangeRequestStatusTitle")) Then
                    Me.strChangeRequestStatus = oDR("ChangeRequestStatusTitle")
                Else
                    Me.strChangeRequestStatus = String.Empty
                End If
            Else
                Me.intChangeRequestStatusID = 0
                Me.strChangeRequestStatus = String.Empty
            End If

            ' Example: a queue ID whose row is missing loads its name as "" here, while
            ' GetQueueNameByID returns "Not Assigned" for the same ID.
            If Not IsDBNull(oDR("QueueID")) Then
                Me.intQueueID = oDR("QueueID")

                If Not IsDBNull(oDR("QueueName")) Then
                    Me.strQueueName = oDR("QueueName")
                Else
                    Me.strQueueName = String.Empty
                End If
            Else
                Me.intQueueID = 0
                Me.strQueueName = String.Empty
            End If

            ' The GroupID column maps to the SkillGroupID property, and GroupName to
            ' SkillGroupName.
            If Not IsDBNull(oDR("GroupID")) Then
                Me.intSkillGroupID = oDR("GroupID")

                If Not IsDBNull(oDR("GroupName")) Then
                    Me.strSkillGroupName = oDR("GroupName")
                Else
                    Me.strSkillGroupName = String.Empty
                End If
            Else
                Me.intSkillGroupID = 0
                Me.strSkillGroupName = String.Empty
            End If

            ' When UserID is NULL, all the owner fields are reset to empty, including the full
            ' name, rather than keeping older values.
            If Not IsDBNull(oDR("UserID")) Then
                ' The owner's email is read here as well, unlike the HD user, for whom only names
                ' are loaded.
                Me.intUserID = oDR("UserID")

                If Not IsDBNull(oDR("OwnerFirstName")) Then
                    Me.strUserFirstName = oDR("OwnerFirstName")
                Else
                    Me.strUserFirstName = ""
                End If

                If Not IsDBNull(oDR("OwnerLastName")) Then
                    Me.strUserLastName = oDR("OwnerLastName")
                Else
                    Me.strUserLastName = String.Empty
                End If

                If Not IsDBNull(oDR("OwnerEmail")) Then
                    Me.strUserEmail = oDR("OwnerEmail")
                Else
                    Me.strUserEmail = String.Empty
                End If

                ' Uses the same first, space, last rule as the HD user. An owner with both names
                ' NULL gets a single space.
                Me.strUserFullName = Me.strUserFirstName + " " + Me.strUserLastName
            Else
                Me.intUserID = 0
                Me.strUserFirstName = String.Empty
                Me.strUserLastName = String.Empty
                Me.strUserFullName = String.Empty
                Me.strUserEmail = String.Empty
            End If

            ' Example: Key1 5 with no row in tbl_PrimaryKeys loads Key1Text as "" here, while
            ' GetKeyByID(1, 5) would return "Unassigned".
            If Not IsDBNull(oDR("Key1")) Then
                Me.intKey1 = oDR("Key1")

                If Not IsDBNull(oDR("PrimaryKey")) Then
                    Me.strKey1Text = oDR("PrimaryKey")
                Else
                    Me.strKey1Text = String.Empty
                End If
            Else
                Me.intKey1 = 0
                Me.strKey1Text = String.Empty
            End If

            If Not IsDBNull(oDR("Key2")) Then
                Me.intKey2 = oDR("Key2")

                If Not IsDBNull(oDR("SecondaryKey")) Then
                    Me.strKey2Text = oDR("SecondaryKey")
                Else
                    Me.strKey2Text = String.Empty
                End If
            Else
                Me.intKey2 = 0
                Me.strKey2Text = String.Empty
            End If

            If Not IsDBNull(oDR("Key3")) Then
                Me.intKey3 = oDR("Key3")

                If Not IsDBNull(oDR("TertiaryKey")) Then
                    Me.strKey3Text = oDR("TertiaryKey")
                Else
                    Me.strKey3Text = String.Empty
                End If
            Else
                Me.intKey3 = 0
                Me.strKey3Text = String.Empty
            End If

            ' StageID is read on its own. Its text is handled separately below.
            If Not IsDBNull(oDR("StageID")) Then
                Me.intStageID = oDR("StageID")
            Else
                Me.intStageID = 0
            End If

            ' Stage and ApprovalStatus texts are read independently of their IDs. Unlike the other
            ' lookups, a NULL ID here does not force the text to "".
            If Not IsDBNull(oDR("Stage")) Then
                Me.strStage = oDR("Stage")
            Else
                Me.strStage = String.Empty
            End If

            ' ApprovalStatusID is read on its own, like StageID.
            If Not IsDBNull(oDR("ApprovalStatusID")) Then
                Me.intApprovalStatusID = oDR("ApprovalStatusID")
            Else
                Me.intApprovalStatusID = 0
            End If

            If Not IsDBNull(oDR("ApprovalStatus")) Then
                Me.strApprovalStatus = oDR("ApprovalStatus")
            Else
                Me.strApprovalStatus = String.Empty
            End If

            ' Risk, product type, product, impact, urgency, service area, symptom code and cause
            ' code all use the ID-gated pattern: the text is read only when the ID column is not
            ' NULL.
            If Not IsDBNull(oDR("RiskID")) Then
                Me.intRiskID = oDR("RiskID")

                If Not IsDBNull(oDR("Risk")) Then
                    Me.strRisk = oDR("Risk")
                Else
                    Me.strRisk = String.Empty
                End If
            Else
                Me.intRiskID = 0
                Me.strRisk = String.Empty
            End If

            If Not IsDBNull(oDR("ProductTypeID")) Then
                Me.intProductTypeID = oDR("ProductTypeID")

                If Not IsDBNull(oDR("ProductType")) Then
                    Me.strProductType = oDR("ProductType")
                Else
                    Me.strProductType = String.Empty
                End If
            Else
                Me.intProductTypeID = 0
                Me.strProductType = String.Empty
            End If

            If Not IsDBNull(oDR("ProductID")) Then
                Me.intProductID = oDR("ProductID")

                If Not IsDBNull(oDR("Product")) Then
                    Me.strProduct = oDR("Product")
                Else
                    Me.strProduct = String.Empty
                End If
            Else
                Me.intProductID = 0
                Me.strProduct = String.Empty
            End If

            If Not IsDBNull(oDR("ImpactID")) Then
                Me.intImpactID = oDR("ImpactID")

                If Not IsDBNull(oDR("Impact")) Then
                    Me.strImpact = oDR("Impact")
                Else
                    Me.strImpact = String.Empty
                End If
            Else
                Me.intImpactID = 0
                Me.strImpact = String.Empty
            End If

            If Not IsDBNull(oDR("UrgencyID")) Then
                Me.intUrgencyID = oDR("UrgencyID")

                If Not IsDBNull(oDR("Urgency")) Then
                    Me.strUrgency = oDR("Urgency")
                Else
                    Me.strUrgency = String.Empty
                End If
            Else
                Me.intUrgencyID = 0
                Me.strUrgency = String.Empty
            End If

            If Not IsDBNull(oDR("ServiceAreaID")) Then
                Me.intServiceAreaID = oDR("ServiceAreaID")

                If Not IsDBNull(oDR("ServiceArea")) Then
                    Me.strServiceArea = oDR("ServiceArea")
                Else
                    Me.strServiceArea = String.Empty
                End If
            Else
                Me.intServiceAreaID = 0
                Me.strServiceArea = String.Empty
            End If

            If Not IsDBNull(oDR("SymptomCodeID")) Then
                Me.intSymptomCodeID = oDR("SymptomCodeID")

                If Not IsDBNull(oDR("SymptomCode")) Then
                    Me.strSymptomCode = oDR("SymptomCode")
                Else
                    Me.strSymptomCode = String.Empty
                End If
            Else
                Me.intSymptomCodeID = 0
                Me.strSymptomCode = String.Empty
            End If

            If Not IsDBNull(oDR("CauseCodeID")) Then
                Me.intCauseCodeID = oDR("CauseCodeID")

                If Not IsDBNull(oDR("CauseCode")) Then
                    Me.strCauseCode = oDR("CauseCode")
                Else
                    Me.strCauseCode = String.Empty
                End If
            Else
                Me.intCauseCodeID = 0
                Me.strCauseCode = String.Empty
            End If

            'WORK ITEM DETAILS
            If Not IsDBNull(oDR("PlanStart")) Then
                ' The work item dates follow the date rule: NULL becomes Nothing and is saved back
                ' as NULL.
                Me.datPlanStart = oDR("PlanStart")
            Else
                Me.datPlanStart = Nothing
            End If

            If Not IsDBNull(oDR("PlanEnd")) Then
                Me.datPlanEnd = oDR("PlanEnd")
            Else
                Me.datPlanEnd = Nothing
            End If

            If Not IsDBNull(oDR("ActualStart")) Then
                Me.datActualStart = oDR("ActualStart")
            Else
                Me.datActualStart = Nothing
            End If

            If Not IsDBNull(oDR("ActualEnd")) Then
                Me.datActualEnd = oDR("ActualEnd")
            Else
                Me.datActualEnd = Nothing
            End If

            ' A NULL time loads as 0. The next save then writes 0, because integers have no
            ' "unset" marker in this class.
            If Not IsDBNull(oDR("EstimatedTime")) Then
                Me.intEstimatedTime = oDR("EstimatedTime")
            Else
                Me.intEstimatedTime = 0
            End If

            If Not IsDBNull(oDR("ActualTime")) Then
                Me.intActualTime = oDR("ActualTime")
            Else
                Me.intActualTime = 0
            End If

            ' The money column arrives as Decimal and converts directly. NULL becomes 0.
            If Not IsDBNull(oDR("EstimatedCost")) Then
                Me.decEstimatedCost = oDR("EstimatedCost")
            Else
                Me.decEstimatedCost = 0
            End If

            If Not IsDBNull(oDR("ActualCost")) Then
                Me.decActualCost = oDR("ActualCost")
            Else
                Me.decActualCost = 0
            End If

            If Not IsDBNull(oDR("BusinessImpactAnalysis")) Then
                Me.strBusinessImpactAnalysis = oDR("BusinessImpactAnalysis")
            Else
                Me.strBusinessImpactAnalysis = String.Empty
            End If

            If Not IsDBNull(oDR("BusinessProductivityLoss")) Then
                Me.strBusinessProductivityLoss = oDR("BusinessProductivityLoss")
            Else
                Me.strBusinessProductivityLoss = String.Empty
            End If

            If Not IsDBNull(oDR("TechnicalResources")) Then
                Me.strTechnicalResources = oDR("TechnicalResources")
            Else
                Me.strTechnicalResources = String.Empty
            End If

            If Not IsDBNull(oDR("Justification")) Then
                Me.strJustification = oDR("Justification")
            Else
                Me.strJustification = String.Empty
            End If

            ' JustificationCodeID is loaded on its own. The text follows below and, like Stage, is
            ' read regardless of the ID.
            If Not IsDBNull(oDR("JustificationCodeID")) Then
                Me.intJustificationCodeID = oDR("JustificationCodeID")
            Else
                Me.intJustificationCodeID = 0
            End If

            If Not IsDBNull(oDR("JustificationCode")) Then
                Me.strJustificationCode = oDR("JustificationCode")
            Else
                Me.strJustificationCode = String.Empty
            End If

            ' The policy values come straight from the row, with no lookup tables involved.
            If Not IsDBNull(oDR("PolicyID")) Then
                Me.intPolicyID = oDR("PolicyID")
            Else
                Me.intPolicyID = 0
            End If

            If Not IsDBNull(oDR("PolicyName")) Then
                Me.strPolicyName = oDR("PolicyName")
            Else
                Me.strPolicyName = String.Empty
            End If

            If Not IsDBNull(oDR("PolicyType")) Then
                Me.intPolicyType = oDR("PolicyType")
            Else
                Me.intPolicyType = 0
            End If

            If Not IsDBNull(oDR("PolicyDecisionDueDate")) Then
                Me.datPolicyDecisionDueDate = oDR("PolicyDecisionDueDate")
            Else
                Me.datPolicyDecisionDueDate = Nothing
            End If

            If Not IsDBNull(oDR("PolicyDecisionCompletedDate")) Then
                Me.datPolicyDecisionCompletedDate = oDR("PolicyDecisionCompletedDate")
            Else
                Me.datPolicyDecisionCompletedDate = Nothing
            End If

            ' A NULL count loads as 0, which the next save writes back as 0.
            If Not IsDBNull(oDR("MinNumApprovers")) Then
                Me.intMinNumApprovers = oDR("MinNumApprovers")
            Else
                Me.intMinNumApprovers = 0
            End If

            ' This loaded value is the one the escalation insert uses on a later save, while the
            ' main row receives the computed site bit instead.
            If Not IsDBNull(oDR("SysReplication")) Then
                Me.intSysReplication = oDR("SysReplication")
            Else
                Me.intSysReplication = 0
            End If


            ' Loaded from the row, but the insert always writes 0 here and the update leaves the
            ' column as it is.
            If Not IsDBNull(oDR("ChangeRequestLocked")) Then
                Me.intChangeRequestLocked = oDR("ChangeRequestLocked")
            Else
                Me.intChangeRequestLocked = 0
            End If


            ' The primary requestor IDs and texts are copied straight from the row. NULL becomes 0
            ' or "".
            If Not IsDBNull(oDR("CompanyID")) Then
                Me.intCompanyID = oDR("CompanyID")
            Else
                Me.intCompanyID = 0
            End If

            If Not IsDBNull(oDR("ContactID")) Then
                Me.intContactID = oDR("ContactID")
            Else
                Me.intContactID = 0
            End If

            ' GUID columns are held as text, and NULL becomes "".
            If Not IsDBNull(oDR("CompanyIDGUID")) Then
                Me.strCompanyIDGUID = oDR("CompanyIDGUID")
            Else
                Me.strCompanyIDGUID = ""
            End If

            If Not IsDBNull(oDR("ContactIDGUID")) Then
                Me.strContactIDGUID = oDR("ContactIDGUID")
            Else
                Me.strContactIDGUID = ""
            End If

            If Not IsDBNull(oDR("CompanyName")) Then
                Me.strCompanyName = oDR("CompanyName")
            Else
                Me.strCompanyName = String.Empty
            End If

            If Not IsDBNull(oDR("JobTitle")) Then
                Me.strJobTitle = oDR("JobTitle")
            Else
                Me.strJobTitle = String.Empty
            End If

            If Not IsDBNull(oDR("FirstName")) Then
                Me.strFirstName = oDR("FirstName")
            Else
                Me.strFirstName = String.Empty
            End If

            If Not IsDBNull(oDR("LastName")) Then
                Me.strLastName = oDR("LastName")
            Else
                Me.strLastName = String.Empty
            End If

            If Not IsDBNull(oDR("Email")) Then
                Me.strEmail = oDR("Email")
            Else
                Me.strEmail = String.Empty
            End If

            If Not IsDBNull(oDR("Username")) Then
                Me.strUsername = oDR("Username")
            Else
                Me.strUsername = String.Empty
            End If

            If Not IsDBNull(oDR("Phone")) Then
                Me.strPhone = oDR("Phone")
            Else
                Me.strPhone = String.Empty
            End If

            If Not IsDBNull(oDR("Division")) Then
                Me.strDivision = oDR("Division")
            Else
                Me.strDivision = String.Empty
            End If

            If Not IsDBNull(oDR("Department")) Then
                Me.strDepartment = oDR("Department")
            Else
                Me.strDepartment = String.Empty
            End If

            If Not IsDBNull(oDR("Location")) Then
                Me.strLocation = oDR("Location")
            Else
                Me.strLocation = String.Empty
            End If

            If Not IsDBNull(oDR("Computer")) Then
                Me.strComputer = oDR("Computer")
            Else
                Me.strComputer = String.Empty
            End If

            ' The secondary requestor block repeats the primary block's rules column for column.
            If Not IsDBNull(oDR("ReqCompanyID")) Then
                Me.intReqCompanyID = oDR("ReqCompanyID")
            Else
                Me.intReqCompanyID = 0
            End If

            If Not IsDBNull(oDR("ReqContactID")) Then
                Me.intReqContactID = oDR("ReqContactID")
            Else
                Me.intReqContactID = 0
            End If

            If Not IsDBNull(oDR("ReqCompanyIDGUID")) Then
                Me.strReqCompanyIDGUID = oDR("ReqCompanyIDGUID")
            Else
                Me.strReqCompanyIDGUID = String.Empty
            End If

            If Not IsDBNull(oDR("ReqContactIDGUID")) Then
                Me.strReqContactIDGUID = oDR("ReqContactIDGUID")
            Else
                Me.strReqContactIDGUID = String.Empty
            End If

            If Not IsDBNull(oDR("ReqCompanyName")) Then
                Me.strReqCompanyName = oDR("ReqCompanyName")
            Else
                Me.strReqCompanyName = String.Empty
            End If

            If Not IsDBNull(oDR("ReqJobTitle")) Then
                Me.strReqJobTitle = oDR("ReqJobTitle")
            Else
                Me.strReqJobTitle = String.Empty
            End If

            If Not IsDBNull(oDR("ReqFirstName")) Then
                Me.strReqFirstName = oDR("ReqFirstName")
            Else
                Me.strReqFirstName = String.Empty
            End If

            If Not IsDBNull(oDR("ReqLastName")) Then
                Me.strReqLastName = oDR("ReqLastName")
            Else
                Me.strReqLastName = String.Empty
            End If

            If Not IsDBNull(oDR("ReqEmail")) Then
                Me.strReqEmail = oDR("ReqEmail")
            Else
                Me.strReqEmail = String.Empty
            End If

            If Not IsDBNull(oDR("ReqUsername")) Then
                Me.strReqUsername = oDR("ReqUsername")
            Else
                Me.strReqUsername = String.Empty
            End If

            If Not IsDBNull(oDR("ReqPhone")) Then
                Me.strReqPhone = oDR("ReqPhone")
            Else
                Me.strReqPhone = String.Empty
            End If

            If Not IsDBNull(oDR("ReqDivision")) Then
                Me.strReqDivision = oDR("ReqDivision")
            Else
                Me.strReqDivision = String.Empty
            End If

            If Not IsDBNull(oDR("ReqDepartment")) Then
                Me.strReqDepartment = oDR("ReqDepartment")
            Else
                Me.strReqDepartment = String.Empty
            End If

            If Not IsDBNull(oDR("ReqLocation")) Then
                Me.strReqLocation = oDR("ReqLocation")
            Else
                Me.strReqLocation = String.Empty
            End If

            If Not IsDBNull(oDR("ReqComputer")) Then
                Me.strReqComputer = oDR("ReqComputer")
            Else
                Me.strReqComputer = String.Empty
            End If

            ' Bit columns convert to Boolean through late conversion, and NULL becomes False.
            If Not IsDBNull(oDR("EmailNotification")) Then
                Me.blnEmailNotification = oDR("EmailNotification")
            Else
                Me.blnEmailNotification = False
            End If

            If Not IsDBNull(oDR("DueDateNotification")) Then
                Me.blnDueDateNotification = oDR("DueDateNotification")
            Else
                Me.blnDueDateNotification = False
            End If

            If Not IsDBNull(oDR("EstSolDateNotification")) Then
                Me.blnEstSolDateNotification = oDR("EstSolDateNotification")
            Else
                Me.blnEstSolDateNotification = False
            End If

            If Not IsDBNull(oDR("OpenNotificationOnLog")) Then
                Me.blnOpenNotificationOnLog = oDR("OpenNotificationOnLog")
            Else
                Me.blnOpenNotificationOnLog = False
            End If
        End If

        ' The reader is closed only after every column is read. The named columns are looked up
        ' while it is open.
        oDR.Close()
        ' Drops the reference once the reader is closed, so the object holds no open reader
        ' between calls.
        oDR = Nothing

        ' True only when the row for ChangeRequestID existed at the time of the query.
        GetChangeRequestDetails = blnSuccess
    End Function

	''' <summary>
	''' Saves the fields as one row of tbl_ChangeRequests and chooses insert or update by whether
	''' ChangeRequestID already exists. It first counts rows with the ID, then builds one SQL string
	''' with literal values and runs it. On the insert path it also adds an escalation row. The
	''' update writes every listed column from the current fields, including defaults, so load with
	''' GetChangeRequestDetails first when changing an existing record. Database errors throw to the
	''' caller.
	''' </summary>
	Function SetChangeRequestDetails() As Boolean
		Dim strSQLFields As String = String.Empty
		Dim strSQLValues As String = String.Empty
		Dim strSQL As String = String.Empty
		Dim oDB As SqlDatabase
		Dim oDR As SqlDataReader
        Dim intRowsAffected As Integer = 0
        Dim intRecordCount As Integer = 0
        Dim blnSuccess As Boolean = False
        ' Starts as insert below and flips to update only when the count finds the ID.
        Dim blnAddRecord As Boolean = False
        ' Holds the site bit. The same value goes into the main row's SysReplication on both the
        ' insert and the update path.
        Dim intSysRepVal As Integer = 0

        blnSuccess = False
        blnAddRecord = True
        ' The replication value is a single bit chosen by SiteID, computed as 2 raised to SiteID.
        ' SiteID 0 gives 1, SiteID 3 gives 8, and SiteID 30 gives 1073741824. From SiteID 31
        ' upward the result no longer fits in an Integer, so CInt throws an OverflowException
        ' before any SQL runs. A negative SiteID yields a fraction that CInt rounds to 0.
        intSysRepVal = CInt(2 ^ Me.intSiteID)

        ' One database object serves the count, the main statement and the escalation insert in
        ' turn. Each runs as its own command.
        oDB = New SqlDatabase(Me.strConnectionString)

        ' Whether to insert or update is decided by counting rows with this ChangeRequestID. Any
        ' non-zero count means update, so the caller supplies the ID in both cases; nothing here
        ' generates one.
        strSQL = "SELECT COUNT(ChangeRequestID) AS NumRec FROM tbl_ChangeRequests WHERE ChangeRequestID = " & Me.intChangeRequestID.ToString
        ' The count reader is read and closed before the main statement is executed.
        oDR = oDB.ExecuteReader(CommandType.Text, strSQL)

        intRecordCount = 0

        If oDR.Read Then
            ' COUNT without GROUP BY always returns exactly one row, so Read succeeds whenever the
            ' query runs. A value of 0 selects the insert path.
            intRecordCount = oDR("NumRec")
        End If

        ' Two rows sharing one ID would also lead to the update path, which then changes both and
        ' reports 2.
        If intRecordCount <> 0 Then
            blnAddRecord = False
        End If

        ' Closed before any other command runs on this database object.
        oDR.Close()
        oDR = Nothing

        ' Insert path. A new row is created under the caller's ChangeRequestID.
        If blnAddRecord = True Then
            ' The insert writes ChangeRequestID explicitly. The values built below must follow
            ' this column list one for one; adding a column means adding its value at the matching
            ' position.
            strSQLFields = "(ChangeRequestID, ChangeRequestPID, SiteID, SysReplication, HDUserID, DateEntered, LastUpdated, Closed, PerformedOn, ResUserID, ClosureTypeID, ElapsedTime, ChangeRequestTypeID, ReceivedByID, ChangeRequestStatusID, Subject, Description, PostImplementationReview, PriorityID, Key1, Key2, Key3, StageID, ApprovalStatusID, RiskID, ProductTypeID, ProductID, ImpactID, UrgencyID, ServiceAreaID, SymptomCodeID, CauseCodeID, DueDate, EstSolDate, QueueID, GroupID, UserID, CompanyID, ContactID, CompanyIDGUID, ContactIDGUID, CompanyName, JobTitle, FirstName, LastName, Email, Username, Phone, Division, Department, Location, Computer, ReqCompanyID, ReqContactID, ReqCompanyIDGUID, ReqContactIDGUID, ReqCompanyName, ReqJobTitle, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer, PlanStart, PlanEnd, ActualStart, ActualEnd, EstimatedTime, ActualTime, EstimatedCost, ActualCost, BusinessImpactAnalysis, BusinessProductivityLoss, TechnicalResources, JustificationCodeID, Justification, Notification, EmailNotification, OpenNotificationOnLog, ChangeRequestLocked, PolicyID, PolicyName, PolicyType, PolicyDecisionDueDate, PolicyDecisionCompletedDate, MinNumApprovers)"
            ' DateEntered and LastUpdated both get the local server clock at the moment the SQL is
            ' built, formatted as year/month/day with a 24-hour time. DateStarted,
            ' DueDateNotification and EstSolDateNotification are not part of the insert.
            strSQLValues = "(" & Me.intChangeRequestID.ToString & ", " & Me.intChangeRequestPID.ToString & ", " & Me.intSiteID.ToString & ", " & intSysRepVal.ToString & ", " & Me.HDUserID.ToString & ", '" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "

            ' A DateTime left as Nothing equals DateTime.MinValue. That value is written as SQL
            ' NULL, which is how GetChangeRequestDetails represents a NULL column, so an unset
            ' date survives a load and save unchanged.
            If Me.datClosed = Nothing Then
                ' The literal NULL keeps an unset date out of the table.
                strSQLValues = strSQLValues & "NULL, "
            Else
                ' The date literal is year, month and day with no separators, then a 24-hour time
                ' to the second. SQL Server reads this unseparated form the same way under any
                ' language or date-format setting. Milliseconds are dropped.
                strSQLValues = strSQLValues & "'" & Me.datClosed.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If Me.datPerformedOn = Nothing Then
                ' PerformedOn follows the same rule as Closed, and both are written only here on
                ' insert.
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & "'" & Me.datPerformedOn.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' Each text value has its single quotes doubled so it stays inside its N'...' literal.
            ' The N prefix keeps non-ASCII characters as Unicode. The ID values are plain integers
            ' and are written without quotes.
            strSQLValues = strSQLValues & Me.ResUserID.ToString & ", " & Me.ClosureTypeID.ToString & ", " & Me.ElapsedTime.ToString & ", " & Me.ChangeRequestTypeID.ToString & ", " & Me.ReceivedByID.ToString & ", " & Me.ChangeRequestStatusID.ToString & ", N'" & Replace(Me.strChangeRequest, "'", "''") & "', N'" & Replace(Me.strDescription, "'", "''") & "', N'" & Replace(Me.strPostImplementationReview, "'", "''") & "', " & Me.intPriorityID.ToString & ", " & Me.intKey1.ToString & ", " & Me.intKey2.ToString & ", " & Me.intKey3.ToString & ", " & Me.intStageID.ToString & ", " & Me.intApprovalStatusID.ToString & ", " & Me.intRiskID.ToString & ", " & Me.intProductTypeID.ToString & ", " & Me.intProductID.ToString & ", " & Me.intImpactID.ToString & ", " & Me.intUrgencyID.ToString & ", " & Me.intServiceAreaID.ToString & ", " & Me.intSymptomCodeID.ToString & ", " & Me.intCauseCodeID.ToString & ", "

            ' DueDate uses the same NULL-or-literal choice, and so does every later date.
            If Me.datDueDate = Nothing Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                ' Uses the same invariant format as the other dates, so the thread culture cannot
                ' change digits or separators.
                strSQLValues = strSQLValues & "'" & Me.datDueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If Me.datEstSolDate = Nothing Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & "'" & Me.datEstSolDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' The GUID columns are written as plain '...' literals without the N prefix, unlike
            ' the name and address text around them.
            strSQLValues = strSQLValues & Me.intQueueID.ToString & ", " & Me.intSkillGroupID.ToString & ", " & Me.intUserID.ToString & ", " & Me.intCompanyID.ToString & ", " & Me.intContactID.ToString & ", '" & Replace(Me.strCompanyIDGUID, "'", "''") & "', '" & Replace(Me.strContactIDGUID, "'", "''") & "', N'" & Replace(Me.strCompanyName, "'", "''") & "', N'" & Replace(Me.strJobTitle, "'", "''") & "', N'" & Replace(Me.strFirstName, "'", "''") & "', N'" & Replace(Me.strLastName, "'", "''") & "', N'" & Replace(Me.strEmail, "'", "''") & "', N'" & Replace(Me.strUsername, "'", "''") & "', N'" & Replace(Me.strPhone, "'", "''") & "', N'" & Replace(Me.strDivision, "'", "''") & "', N'" & Replace(Me.strDepartment, "'", "''") & "', N'" & Replace(Me.strLocation, "'", "''") & "', N'" & Replace(Me.strComputer, "'", "''") & "', " & Me.intReqCompanyID.ToString & ", " & Me.intReqContactID.ToString & ", '" & Replace(Me.strReqCompanyIDGUID, "'", "''") & "', '" & Replace(Me.strReqContactIDGUID, "'", "''") & "', N'" & Replace(Me.strReqCompanyName, "'", "''") & "', N'" & Replace(Me.strReqJobTitle, "'", "''") & "', N'" & Replace(Me.strReqFirstName, "'", "''") & "', N'" & Replace(Me.strReqLastName, "'", "''") & "', N'" & Replace(Me.strReqEmail, "'", "''") & "', N'" & Replace(Me.strReqUsername, "'", "''") & "', N'" & Replace(Me.strReqPhone, "'", "''") & "', N'" & Replace(Me.strReqDivision, "'", "''") & "', N'" & Replace(Me.strReqDepartment, "'", "''") & "', N'" & Replace(Me.strReqLocation, "'", "''") & "', N'" & Replace(Me.strReqComputer, "'", "''") & "', "

            ' The four work item dates are written in column order: PlanStart, PlanEnd,
            ' ActualStart, ActualEnd.
            If Me.datPlanStart = Nothing Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & "'" & Me.datPlanStart.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If Me.datPlanEnd = Nothing Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & "'" & Me.datPlanEnd.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If Me.datActualStart = Nothing Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & "'" & Me.datActualStart.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If Me.datActualEnd = Nothing Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & "'" & Me.datActualEnd.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' After Justification, the values are fixed literals. Notification is always inserted
            ' as 1 and EmailNotification as 0, whatever the EmailNotification and Notification
            ' properties hold. They must stay in the same positions as those columns in
            ' strSQLFields.
            strSQLValues = strSQLValues & Me.intEstimatedTime.ToString & ", " & Me.intActualTime.ToString & ", CONVERT(money, " & Me.decEstimatedCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), CONVERT(money, " & Me.decActualCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), N'" & Replace(Me.strBusinessImpactAnalysis, "'", "''") & "', N'" & Replace(Me.strBusinessProductivityLoss, "'", "''") & "', N'" & Replace(Me.strTechnicalResources, "'", "''") & "', " & Me.intJustificationCodeID.ToString & ", N'" & Replace(Me.strJustification, "'", "''") & "', 1, 0 "

            ' The only notification flag taken from a property. True writes 1 and False writes 0.
            If blnOpenNotificationOnLog = True Then
                strSQLValues = strSQLValues & ",1 "
            Else
                ' The comma comes first here because the fixed values just before end without one.
                strSQLValues = strSQLValues & ",0 "
            End If

            ' The leading 0 is ChangeRequestLocked, so every new record starts unlocked regardless
            ' of the ChangeRequestLocked property.
            strSQLValues = strSQLValues & ", 0, " & Me.intPolicyID.ToString & ", N'" & Replace(Me.strPolicyName, "'", "''") & "', " & Me.intPolicyType.ToString & ", "

            ' The policy decision dates use the same NULL-or-literal rule.
            If Me.datPolicyDecisionDueDate = Nothing Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & "'" & Me.datPolicyDecisionDueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If Me.datPolicyDecisionCompletedDate = Nothing Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & "'" & Me.datPolicyDecisionCompletedDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' MinNumApprovers is the last column, so the closing parenthesis follows it directly.
            strSQLValues = strSQLValues & Me.intMinNumApprovers.ToString & ")"

            ' Assembles the column list and value list into one INSERT statement.
            strSQL = "INSERT INTO tbl_ChangeRequests " & strSQLFields & " VALUES " & strSQLValues
        Else
            ' The UPDATE writes only the columns listed here. It leaves the following as they are
            ' in the table: ChangeRequestPID, SiteID, HDUserID, DateEntered, Closed, PerformedOn,
            ' DateStarted, ResUserID, ClosureTypeID, ElapsedTime, HotNewsID, the notification flags
            ' and ChangeRequestLocked. Those columns are only ever set by the INSERT, or not at all
            ' from this class.
            strSQL = "UPDATE tbl_ChangeRequests Set SysReplication = " & intSysRepVal.ToString & ", LastUpdated = '" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', ChangeRequestTypeID = " & Me.intChangeRequestTypeID.ToString & ", ReceivedByID = " & Me.intReceivedByID.ToString & ", ChangeRequestStatusID = " & Me.intChangeRequestStatusID.ToString & ", Subject = N'" & Replace(Me.strChangeRequest, "'", "''") & "', Description = N'" & Replace(Me.strDescription, "'", "''") & "', PostImplementationReview = N'" & Replace(Me.strPostImplementationReview, "'", "''") & "', PriorityID = " & Me.intPriorityID.ToString & ", Key1 = " & Me.intKey1.ToString & ", Key2 = " & Me.intKey2.ToString & ", Key3 = " & Me.intKey3.ToString & ", StageID = " & Me.intStageID.ToString & ", ApprovalStatusID = " & Me.intApprovalStatusID.ToString & ", RiskID = " & Me.intRiskID.ToString & ", ProductTypeID = " & Me.intProductTypeID.ToString & ", ProductID = " & Me.intProductID.ToString & ", ImpactID = " & Me.intImpactID.ToString & ", UrgencyID = " & Me.intUrgencyID.ToString & ", ServiceAreaID = " & Me.intServiceAreaID.ToString & ", SymptomCodeID = " & Me.intSymptomCodeID.ToString & ", CauseCodeID = " & Me.intCauseCodeID.ToString & ", "

            ' The update path applies the same Nothing-as-NULL rule to each date it sets.
            If Me.datDueDate = Nothing Then
                strSQL = strSQL & "DueDate = NULL, "
            Else
                strSQL = strSQL & "DueDate = '" & Me.datDueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If Me.datEstSolDate = Nothing Then
                strSQL = strSQL & "EstSolDate = NULL, "
            Else
                strSQL = strSQL & "EstSolDate = '" & Me.datEstSolDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' The work item dates are updated in the same order as on insert.
            If Me.datPlanStart = Nothing Then
                strSQL = strSQL & "PlanStart = NULL, "
            Else
                strSQL = strSQL & "PlanStart = '" & Me.datPlanStart.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If Me.datPlanEnd = Nothing Then
                strSQL = strSQL & "PlanEnd = NULL, "
            Else
                strSQL = strSQL & "PlanEnd = '" & Me.datPlanEnd.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If Me.datActualStart = Nothing Then
                strSQL = strSQL & "ActualStart = NULL, "
            Else
                strSQL = strSQL & "ActualStart = '" & Me.datActualStart.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If Me.datActualEnd = Nothing Then
                strSQL = strSQL & "ActualEnd = NULL, "
            Else
                strSQL = strSQL & "ActualEnd = '" & Me.datActualEnd.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' The update also rewrites both costs through CONVERT(money, ...) with invariant
            ' formatting. For example, 1234.5 becomes CONVERT(money, 1234.5).
            strSQL = strSQL & "EstimatedTime = " & Me.intEstimatedTime.ToString & ", ActualTime = " & Me.intActualTime.ToString & ", EstimatedCost = CONVERT(money, " & Me.decEstimatedCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), ActualCost = CONVERT(money, " & Me.decActualCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), "

            ' Assignment, requestor, business text and policy columns. Quotes are doubled as on
            ' insert: a subject it's done becomes N'it''s done'.
            strSQL = strSQL & "QueueID = " & Me.intQueueID.ToString & ", GroupID = " & Me.intSkillGroupID.ToString & ", UserID = " & Me.intUserID.ToString & ", CompanyID = " & Me.intCompanyID.ToString & ", ContactID = " & Me.intContactID.ToString & ", CompanyIDGUID = '" & Replace(Me.strCompanyIDGUID, "'", "''") & "', ContactIDGUID = '" & Replace(Me.strContactIDGUID, "'", "''") & "', CompanyName = N'" & Replace(Me.strCompanyName, "'", "''") & "', JobTitle = N'" & Replace(Me.strJobTitle, "'", "''") & "', FirstName = N'" & Replace(Me.strFirstName, "'", "''") & "', LastName = N'" & Replace(Me.strLastName, "'", "''") & "', Email = N'" & Replace(Me.strEmail, "'", "''") & "', Username = N'" & Replace(Me.strUsername, "'", "''") & "', Phone = N'" & Replace(Me.strPhone, "'", "''") & "', Division = N'" & Replace(Me.strDivision, "'", "''") & "', Department = N'" & Replace(Me.strDepartment, "'", "''") & "', Location = N'" & Replace(Me.strLocation, "'", "''") & "', Computer = N'" & Replace(Me.strComputer, "'", "''") & "', ReqCompanyID = " & Me.intReqCompanyID.ToString & ", ReqContactID = " & Me.intReqContactID.ToString & ", ReqCompanyIDGUID = '" & Replace(Me.strReqCompanyIDGUID, "'", "''") & "', ReqContactIDGUID = '" & Replace(Me.strReqContactIDGUID, "'", "''") & "', ReqCompanyName = N'" & Replace(Me.strReqCompanyName, "'", "''") & "', ReqJobTitle = N'" & Replace(Me.strReqJobTitle, "'", "''") & "', ReqFirstName = N'" & Replace(Me.strReqFirstName, "'", "''") & "', ReqLastName = N'" & Replace(Me.strReqLastName, "'", "''") & "', ReqEmail = N'" & Replace(Me.strReqEmail, "'", "''") & "', ReqUsername = N'" & Replace(Me.strReqUsername, "'", "''") & "', ReqPhone = N'" & Replace(Me.strReqPhone, "'", "''") & "', ReqDivision = N'" & Replace(Me.strReqDivision, "'", "''") & "', ReqDepartment = N'" & Replace(Me.strReqDepartment, "'", "''") & "', ReqLocation = N'" & Replace(Me.strReqLocation, "'", "''") & "', ReqComputer = N'" & Replace(Me.strReqComputer, "'", "''") & "', BusinessImpactAnalysis = N'" & Replace(Me.strBusinessImpactAnalysis, "'", "''") & "', BusinessProductivityLoss = N'" & Replace(Me.strBusinessProductivityLoss, "'", "''") & "', TechnicalResources = N'" & Replace(Me.strTechnicalResources, "'", "''") & "', JustificationCodeID = " & Me.intJustificationCodeID.ToString & ", Justification = N'" & Replace(Me.strJustification, "'", "''") & "', PolicyID = " & Me.intPolicyID.ToString & ", PolicyName = N'" & Replace(Me.strPolicyName, "'", "''") & "', PolicyType = " & Me.intPolicyType.ToString & ", "

            ' The policy dates come last before MinNumApprovers.
            If Me.datPolicyDecisionDueDate = Nothing Then
                strSQL = strSQL & "PolicyDecisionDueDate = NULL, "
            Else
                strSQL = strSQL & "PolicyDecisionDueDate = '" & Me.datPolicyDecisionDueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If Me.datPolicyDecisionCompletedDate = Nothing Then
                strSQL = strSQL & "PolicyDecisionCompletedDate = NULL, "
            Else
                strSQL = strSQL & "PolicyDecisionCompletedDate = '" & Me.datPolicyDecisionCompletedDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' The WHERE clause matches on ChangeRequestID only, so the update touches at most the
            ' rows carrying that ID.
            strSQL = strSQL & "MinNumApprovers = " & Me.intMinNumApprovers.ToString & " WHERE ChangeRequestID = " & Me.intChangeRequestID.ToString
        End If

        ' Reset before the main statement runs, and its count then becomes the basis of the
        ' result.
        intRowsAffected = 0
        ' The main row statement runs before the escalation insert. A failure here throws, and
        ' then no escalation row is written.
        intRowsAffected = oDB.ExecuteNonQuery(CommandType.Text, strSQL)

        ' Each new change request also gets one escalation row, with all ten triggers NULL. This
        ' row is written only on the insert path, so an existing record never gets a second one
        ' from this method.
        If blnAddRecord = True Then
            ' Escalation columns. The ten triggers are written as explicit NULLs.
            strSQLFields = "(ChangeRequestID, SiteID, Trigger1, Trigger2, Trigger3, Trigger4, Trigger5, Trigger6, Trigger7, Trigger8, Trigger9, Trigger10, SysReplication)"
            ' The escalation row takes SysReplication from the property as it stands. It does not
            ' use the site bit computed into intSysRepVal.
            strSQLValues = "(" & Me.intChangeRequestID.ToString & ", " & Me.intSiteID.ToString & ", NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, " & Me.intSysReplication.ToString & ")"
            ' Built only after the main statement has run without throwing.
            strSQL = "INSERT INTO tbl_ChangeRequestEscalations " & strSQLFields & " VALUES " & strSQLValues
            intRowsAffected = 0
            ' Its count replaces the main statement's count as the value that decides the result.
            intRowsAffected = oDB.ExecuteNonQuery(CommandType.Text, strSQL)
        End If

        ' For a new record this reflects only the escalation insert, because intRowsAffected was
        ' overwritten there. For an existing record it reflects the UPDATE. That UPDATE returns 0,
        ' and so False, when no row with this ChangeRequestID exists at the time it runs.
        If intRowsAffected <> 0 Then
            ' Example: a new record whose escalation insert reports 1 gives True. An update that
            ' matched one row also gives True.
            blnSuccess = True
        Else
            blnSuccess = False
        End If

        'clean up
        oDB = Nothing

        ' Returns the success flag to the caller.
        SetChangeRequestDetails = blnSuccess
    End Function

    ''' <summary>
    ''' All ten escalation triggers are set to 0, not NULL as on insert, and the row is stamped with
    ''' this site's replication bit. The method returns False only when the statement throws. A
    ''' ChangeRequestID with no escalation row updates nothing and still returns True.
    ''' </summary>
    Function ResetChangeRequestEscalationTriggerStatus() As Boolean
        ' Holds the single UPDATE statement for the escalation row.
        Dim strSQL As String = String.Empty
        Dim oDB As SqlDatabase
        ' Starts True, and only the Catch below sets it to False.
        Dim blnSuccess As Boolean = True
        Dim intRowsAffected As Integer = 0
        Dim intSysRepVal As Integer = 0

        ' This uses the same site bit rule as SetChangeRequestDetails: SiteID 2 gives 4, and
        ' SiteID 31 or above throws in CInt.
        intSysRepVal = CInt(2 ^ Me.intSiteID)

        ' A fresh database object for this one statement.
        oDB = New SqlDatabase(Me.strConnectionString)

        ' SysReplication is overwritten with this site's bit, the same way SetChangeRequestDetails
        ' stamps the main row.
        strSQL = "UPDATE tbl_ChangeRequestEscalations Set Trigger1 = 0, Trigger2 = 0, Trigger3 = 0, Trigger4 = 0, Trigger5 = 0, Trigger6 = 0, Trigger7 = 0, Trigger8 = 0, Trigger9 = 0, Trigger10 = 0, SysReplication = " & intSysRepVal.ToString & " WHERE ChangeRequestID = " & Me.intChangeRequestID.ToString

        ' Only the statement is inside the Try. The site-bit computation above is outside it, so
        ' SiteID 31 or more still throws to the caller instead of returning False.
        Try
            ' The affected-row count is discarded, which is why a missing escalation row still
            ' yields True.
            oDB.ExecuteNonQuery(CommandType.Text, strSQL)
        Catch
            ' A Catch with no exception type catches every failure, including connection errors,
            ' and reports each one only as False.
            blnSuccess = False
        End Try

        'clean up
        oDB = Nothing

        ' True unless the statement threw.
        Return blnSuccess
    End Function

    ''' <summary>
    ''' This loads one approval log row into a new approver. If no row matches ApprovalLogID, the
    ''' approver comes back with default values, and ChangeRequestID 0 is the only sign of that.
    ''' </summary>
    Function GetChangeRequestApproverByApprovalLogID(ByVal ApprovalLogID As Integer) As ChangeRequestApprover
        ' A new approver per call. If no row matches, its string properties remain Nothing rather
        ' than "", and numbers and IsMandatory keep their type defaults.
        Dim objApprover As New ChangeRequestApprover
        ' Uses this instance's connection string, not anything on the approver.
        Dim oDB As New SqlDatabase(Me.strConnectionString)
        Dim oDR As SqlDataReader
        Dim strSQL As String = String.Empty

        ' DateEntered and LastUpdated are selected but never copied, because the approver exposes
        ' them read-only. ApprovalLogID is not copied either.
        strSQL = "SELECT ChangeRequestID, DateEntered, LastUpdated, SeqNum, ContactID, FirstName, LastName, Email, IsMandatory, ApprovalStatusID FROM tbl_ChangeRequestApprovalLog " & _
                 "WHERE ApprovalLogID = " & ApprovalLogID.ToString

        ' The log ID is appended as a plain integer. Only the first row read is used.
        oDR = oDB.ExecuteReader(CommandType.Text, strSQL)

        If oDR.Read Then
            If Not IsDBNull(oDR("ChangeRequestID")) Then
                ' A NULL ChangeRequestID also becomes 0, the same value a missing row leaves, so 0
                ' alone cannot tell the two cases apart.
                objApprover.ChangeRequestID = oDR("ChangeRequestID")
            Else
                objApprover.ChangeRequestID = 0
            End If

            If Not IsDBNull(oDR("ContactID")) Then
                ' ContactID must come back as a uniqueidentifier. DirectCast to Guid throws
                ' InvalidCastException for any other column type. A NULL ContactID becomes "",
                ' which SetChangeRequestApprovers writes back as NULL.
                objApprover.ContactID = DirectCast(oDR("ContactID"), Guid).ToString
            Else
                objApprover.ContactID = ""
            End If

            If Not IsDBNull(oDR("SeqNum")) Then
                ' SeqNum is copied as stored. A NULL becomes 0.
                objApprover.SeqNum = oDR("SeqNum")
            Else
                objApprover.SeqNum = 0
            End If

            If Not IsDBNull(oDR("FirstName")) Then
                ' Names and email turn NULL into "" here, unlike the no-row case, which leaves
                ' them Nothing.
                objApprover.FirstName = oDR("FirstName")
            Else
                objApprover.FirstName = ""
            End If

            If Not IsDBNull(oDR("LastName")) Then
                objApprover.LastName = oDR("LastName")
            Else
                objApprover.LastName = ""
            End If

            If Not IsDBNull(oDR("Email")) Then
                objApprover.Email = oDR("Email")
            Else
                objApprover.Email = ""
            End If

            If Not IsDBNull(oDR("IsMandatory")) Then
                ' The bit column converts to Boolean, and NULL becomes False.
                objApprover.IsMandatory = oDR("IsMandatory")
            Else
                objApprover.IsMandatory = False
            End If

            If Not IsDBNull(oDR("ApprovalStatusID")) Then
                ' A NULL status becomes 0.
                objApprover.ApprovalStatusID = oDR("ApprovalStatusID")
            Else
                objApprover.ApprovalStatusID = 0
            End If
        End If

        ' The reader is closed whether or not a row was found, and the approver is returned in
        ' either case.
        oDR.Close()
        ' The reference is dropped after closing, as in the other readers here.
        oDR = Nothing

        ' The caller receives the approver whether or not a row was found.
        Return objApprover
    End Function

    ''' <summary>
    ''' This replaces the whole approver list for Me.ChangeRequestID with the given list. An empty
    ''' list removes all approvers. The delete and each insert run as separate statements. If an
    ''' insert throws, approvers already deleted are not restored and the remaining ones are not
    ''' written. The method returns True whenever it does not throw.
    ''' </summary>
    Function SetChangeRequestApprovers(ByVal ChangeRequestApprovers As List(Of ChangeRequestApprover)) As Boolean
        ' Index into the caller's list. Approvers are written in this index order.
        Dim i As Integer = 0
        ' One database object serves the delete and every insert.
        Dim oDB As New SqlDatabase(Me.strConnectionString)
        Dim strSQL As String = String.Empty
        Dim strSQLFields As String
        Dim strSQLValues As String
        ' Holds the current approver's command. It is rebuilt and disposed for each list entry.
        Dim oCMD As System.Data.Common.DbCommand

        'first - remove all existing approvers
        strSQL = "DELETE FROM tbl_ChangeRequestApprovalLog WHERE ChangeRequestID = " & Me.ChangeRequestID.ToString
        ' This delete runs before the list is touched. A Nothing list therefore still removes the
        ' stored approvers, and then fails on .Count.
        oDB.ExecuteNonQuery(CommandType.Text, strSQL)

        'second - add the approvers
        For i = 0 To ChangeRequestApprovers.Count - 1
            ' Each approver is inserted with its own parameterised command in list order. SeqNum
            ' comes from the caller and is not renumbered here. DateEntered and LastUpdated take
            ' the clock at the time of each insert.
            strSQLFields = "(ChangeRequestID, DateEntered, LastUpdated, SeqNum, ContactID, FirstName, LastName, Email, IsMandatory, ApprovalStatusID)"
            ' Placeholders follow the column list one for one, and each name must match an
            ' AddInParameter call below.
            strSQLValues = "(@ChangeRequestID, @DateEntered, @LastUpdated, @SeqNum, @ContactID, @FirstName, @LastName, @Email, @IsMandatory, @ApprovalStatusID)"
            strSQL = "INSERT INTO tbl_ChangeRequestApprovalLog " & strSQLFields & " VALUES " & strSQLValues
            ' Creates a text command from the INSERT statement. The parameters are then attached
            ' to it one by one.
            oCMD = oDB.GetSqlStringCommand(strSQL)
            ' Uses Me.ChangeRequestID, not the approver's own ChangeRequestID, so approvers loaded
            ' from another request are saved under this one.
            oDB.AddInParameter(oCMD, "@ChangeRequestID", System.Data.SqlDbType.Int, Me.ChangeRequestID)
            ' Now() is read separately for each timestamp, so DateEntered and LastUpdated can
            ' differ by a few ticks.
            oDB.AddInParameter(oCMD, "@DateEntered", System.Data.SqlDbType.DateTime, Now())
            oDB.AddInParameter(oCMD, "@LastUpdated", System.Data.SqlDbType.DateTime, Now())
            ' SeqNum is passed exactly as given. Duplicates or gaps are stored as they are.
            oDB.AddInParameter(oCMD, "@SeqNum", System.Data.SqlDbType.Int, ChangeRequestApprovers(i).SeqNum)
            ' An empty ContactID, and also Nothing, since VB compares Nothing equal to "", is
            ' stored as NULL. Any other value must parse as a GUID, or New Guid throws a
            ' FormatException after earlier approvers are already written.
            If ChangeRequestApprovers(i).ContactID = "" Then
                ' DBNull.Value is how ADO.NET sends SQL NULL.
                oDB.AddInParameter(oCMD, "@ContactID", System.Data.SqlDbType.UniqueIdentifier, System.DBNull.Value)
            Else
                ' New Guid accepts the standard text forms, such as 32 hex digits with or without
                ' hyphens or braces.
                oDB.AddInParameter(oCMD, "@ContactID", System.Data.SqlDbType.UniqueIdentifier, New Guid(ChangeRequestApprovers(i).ContactID))
            End If
            ' Names and email go as NVarChar parameters, so quotes need no doubling here, unlike
            ' in the row statements.
            oDB.AddInParameter(oCMD, "@FirstName", System.Data.SqlDbType.NVarChar, ChangeRequestApprovers(i).FirstName)
            oDB.AddInParameter(oCMD, "@LastName", System.Data.SqlDbType.NVarChar, ChangeRequestApprovers(i).LastName)
            oDB.AddInParameter(oCMD, "@Email", System.Data.SqlDbType.NVarChar, ChangeRequestApprovers(i).Email)
            ' The Boolean is sent as a bit.
            oDB.AddInParameter(oCMD, "@IsMandatory", System.Data.SqlDbType.Bit, ChangeRequestApprovers(i).IsMandatory)
            ' The status ID is sent as an integer, with no check against a lookup table.
            oDB.AddInParameter(oCMD, "@ApprovalStatusID", System.Data.SqlDbType.Int, ChangeRequestApprovers(i).ApprovalStatusID)
            ' Each command is executed, then disposed before the next approver is prepared.
            oDB.ExecuteNonQuery(oCMD)
            ' Each command is disposed before the next approver's command is created.
            oCMD.Dispose()
            oCMD = Nothing
        Next i

        'clean up
        oDB = Nothing

        ' No row counts are checked, so True means only that nothing threw.
        Return True
    End Function

    ''' <summary>
    ''' This compares an old and a new snapshot field by field and writes one audit entry per
    ''' changed field through oChangeRequestActionDetails. Each entry uses Me.intSiteID, not the
    ''' SiteID of either snapshot. It also overwrites the key, queue, group and owner text fields on
    ''' both snapshots with fresh lookups. It always returns True.
    ''' </summary>
    Function GenerateAuditLogs(ByVal intHDUserID As Integer, ByVal oChangeRequestDetailsOld As ChangeRequestDetails, ByVal oChangeRequestDetailsNew As ChangeRequestDetails, ByVal oChangeRequestActionDetails As ChangeRequestActionDetails, ByVal oGlobalSettings As GlobalSettings, ByVal strAssignmentAlertComments As String, Optional ByVal strGeoLocation As String = "") As Boolean
        ' Reused for each entry. Every block overwrites it before passing it on.
        Dim strLogEntry As String = String.Empty

        'generate audit logs 
        If oChangeRequestDetailsNew.ChangeRequest <> oChangeRequestDetailsOld.ChangeRequest Then
            ' The multi-line text fields are logged with <br /> line breaks. The requestor blocks
            ' further down use vbCrLf, so the two kinds of entry render differently.
            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel41")) & " updated from<br /><br />" & System.Net.WebUtility.HtmlEncode(oChangeRequestDetailsOld.ChangeRequest) & "<br /><br />to<br /><br />" & System.Net.WebUtility.HtmlEncode(oChangeRequestDetailsNew.ChangeRequest)

            ' The audit call receives the new snapshot's ID, this instance's site, a numeric code
            ' for the field (200 here), the acting user, the entry text, the new subject and
            ' strGeoLocation. The other arguments are the same constants in every call, except
            ' that the three assignment entries pass strAssignmentAlertComments.
            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 200, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.Description <> oChangeRequestDetailsOld.Description Then
            ' Uses the same before-and-after layout with <br /> breaks as the subject, under code
            ' 201 and the SysLabel5 label.
            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel5")) & " updated from<br /><br />" & oChangeRequestDetailsOld.Description & "<br /><br />to<br /><br />" & oChangeRequestDetailsNew.Description

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 201, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' The private fields of the other instances are read directly. This is allowed because
        ' they are the same class.
        If oChangeRequestDetailsNew.intChangeRequestTypeID <> oChangeRequestDetailsOld.intChangeRequestTypeID Then
            ' Compared by ID but printed with the texts each snapshot already holds. Unlike the
            ' keys, nothing is fetched again, so the caller must keep each title in step with its
            ' ID.
            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel43")) & " updated from " & oChangeRequestDetailsOld.ChangeRequestType & " to " & oChangeRequestDetailsNew.ChangeRequestType

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 202, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.ReceivedByID <> oChangeRequestDetailsOld.ReceivedByID Then
            ' Follows the same rule: compared by ID, printed with the snapshot texts. The
            ' SysLabel1 label sits inside a fixed sentence.
            strLogEntry = "The " & CStr(oGlobalSettings.SysLabels("SysLabel1")) & " Received By has been updated from " & oChangeRequestDetailsOld.ReceivedBy & " to " & oChangeRequestDetailsNew.ReceivedBy

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 203, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' Priority is logged by its numeric IDs, because this class loads no priority text.
        If oChangeRequestDetailsNew.PriorityID <> oChangeRequestDetailsOld.PriorityID Then
            ' Example: PriorityID 2 changing to 3 logs the SysLabel11 label followed by " updated
            ' from 2 to 3".
            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel11")) & " updated from " & oChangeRequestDetailsOld.PriorityID.ToString & " to " & oChangeRequestDetailsNew.PriorityID.ToString

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 204, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' The key texts are looked up again by ID rather than taken from the loaded Key1Text. An
        ' ID of 0 shows as "Unassigned". The lookup results are written back into both snapshots.
        If oChangeRequestDetailsNew.Key1 <> oChangeRequestDetailsOld.Key1 Then
            ' One GetKeyByID call per snapshot. Each queries the database unless its ID is 0.
            oChangeRequestDetailsOld.Key1Text = GetKeyByID(1, oChangeRequestDetailsOld.Key1)
            oChangeRequestDetailsNew.Key1Text = GetKeyByID(1, oChangeRequestDetailsNew.Key1)

            ' Example: Key1 going from 0 to 5 logs "Unassigned" as the old text and the
            ' tbl_PrimaryKeys value for 5 as the new one.
            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel12")) & " updated from " & oChangeRequestDetailsOld.Key1Text & " to " & oChangeRequestDetailsNew.Key1Text

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 205, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.Key2 <> oChangeRequestDetailsOld.Key2 Then
            ' Key2 uses level 2, so its texts come from tbl_SecondaryKeys.
            oChangeRequestDetailsOld.Key2Text = GetKeyByID(2, oChangeRequestDetailsOld.Key2)
            oChangeRequestDetailsNew.Key2Text = GetKeyByID(2, oChangeRequestDetailsNew.Key2)

            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel13")) & " updated from " & oChangeRequestDetailsOld.Key2Text & " to " & oChangeRequestDetailsNew.Key2Text

            ' Key2 and Key3 are logged under the same code as Key1, 205. Only the label and text
            ' tell the three apart.
            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 205, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.Key3 <> oChangeRequestDetailsOld.Key3 Then
            ' Key3 uses level 3, so its texts come from tbl_TertiaryKeys.
            oChangeRequestDetailsOld.Key3Text = GetKeyByID(3, oChangeRequestDetailsOld.Key3)
            oChangeRequestDetailsNew.Key3Text = GetKeyByID(3, oChangeRequestDetailsNew.Key3)

            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel14")) & " updated from " & oChangeRequestDetailsOld.Key3Text & " to " & oChangeRequestDetailsNew.Key3Text

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 205, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.UrgencyID <> oChangeRequestDetailsOld.UrgencyID Then
            ' The label is literal text, not a SysLabels entry, and the texts come from the
            ' snapshots as loaded. Urgency uses code 213.
            strLogEntry = "Urgency updated from " & oChangeRequestDetailsOld.Urgency & " to " & oChangeRequestDetailsNew.Urgency

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 213, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If


        ' Risk uses code 214. The blocks from here to cause code run through codes 214 to 220 in
        ' order, each comparing IDs and printing the snapshot texts.
        If oChangeRequestDetailsNew.RiskID <> oChangeRequestDetailsOld.RiskID Then
            strLogEntry = "Risk updated from " & oChangeRequestDetailsOld.Risk & " to " & oChangeRequestDetailsNew.Risk

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 214, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.ProductTypeID <> oChangeRequestDetailsOld.ProductTypeID Then
            strLogEntry = "Product Type updated from " & oChangeRequestDetailsOld.ProductType & " to " & oChangeRequestDetailsNew.ProductType

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 215, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.ProductID <> oChangeRequestDetailsOld.ProductID Then
            strLogEntry = "Product updated from " & oChangeRequestDetailsOld.Product & " to " & oChangeRequestDetailsNew.Product

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 216, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.ImpactID <> oChangeRequestDetailsOld.ImpactID Then
            strLogEntry = "Impact updated from " & oChangeRequestDetailsOld.Impact & " to " & oChangeRequestDetailsNew.Impact

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 217, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.ServiceAreaID <> oChangeRequestDetailsOld.ServiceAreaID Then
            strLogEntry = "Service Area updated from " & oChangeRequestDetailsOld.ServiceArea & " to " & oChangeRequestDetailsNew.ServiceArea

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 218, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.SymptomCodeID <> oChangeRequestDetailsOld.SymptomCodeID Then
            strLogEntry = "Symptom Code updated from " & oChangeRequestDetailsOld.SymptomCode & " to " & oChangeRequestDetailsNew.SymptomCode

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 219, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.CauseCodeID <> oChangeRequestDetailsOld.CauseCodeID Then
            strLogEntry = "Cause Code updated from " & oChangeRequestDetailsOld.CauseCode & " to " & oChangeRequestDetailsNew.CauseCode

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 220, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' Stage uses code 232. The stage texts come from the snapshots, which load them even when
        ' the ID is NULL.
        If oChangeRequestDetailsNew.StageID <> oChangeRequestDetailsOld.StageID Then
            strLogEntry = "Stage updated from " & oChangeRequestDetailsOld.Stage & " to " & oChangeRequestDetailsNew.Stage

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 232, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' Approval status uses code 233 under the same ID-compare, text-print rule.
        If oChangeRequestDetailsNew.ApprovalStatusID <> oChangeRequestDetailsOld.ApprovalStatusID Then
            strLogEntry = "Approval Status updated from " & oChangeRequestDetailsOld.ApprovalStatus & " to " & oChangeRequestDetailsNew.ApprovalStatus

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 233, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' Queue, group and owner changes carry strAssignmentAlertComments into the audit entry. No
        ' other field passes it. The names are fetched again, so an ID with no matching row shows
        ' as "Not Assigned".
        If oChangeRequestDetailsNew.QueueID <> oChangeRequestDetailsOld.QueueID Then
            ' Both snapshots are overwritten, so after this call the caller's objects hold the
            ' freshly looked-up queue names.
            oChangeRequestDetailsOld.QueueName = GetQueueNameByID(oChangeRequestDetailsOld.QueueID)
            oChangeRequestDetailsNew.QueueName = GetQueueNameByID(oChangeRequestDetailsNew.QueueID)

            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel8")) & " changed from " & oChangeRequestDetailsOld.QueueName & " to " & oChangeRequestDetailsNew.QueueName

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 206, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, strAssignmentAlertComments, "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.SkillGroupID <> oChangeRequestDetailsOld.SkillGroupID Then
            ' The group names are fetched again in the same way, from tbl_Groups by GroupID.
            oChangeRequestDetailsOld.SkillGroupName = GetSkillGroupNameByID(oChangeRequestDetailsOld.SkillGroupID)
            oChangeRequestDetailsNew.SkillGroupName = GetSkillGroupNameByID(oChangeRequestDetailsNew.SkillGroupID)

            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel9")) & " changed from " & oChangeRequestDetailsOld.SkillGroupName & " to " & oChangeRequestDetailsNew.SkillGroupName

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 207, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, strAssignmentAlertComments, "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.UserID <> oChangeRequestDetailsOld.UserID Then
            ' GetUserFullNameByID builds names without a trailing space. For example, first name
            ' "Ann" with a NULL last name gives "Ann", where the load would have given "Ann ".
            oChangeRequestDetailsOld.UserFullName = GetUserFullNameByID(oChangeRequestDetailsOld.UserID)
            oChangeRequestDetailsNew.UserFullName = GetUserFullNameByID(oChangeRequestDetailsNew.UserID)

            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel20")) & " changed from " & oChangeRequestDetailsOld.UserFullName & " to " & oChangeRequestDetailsNew.UserFullName

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 208, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, strAssignmentAlertComments, "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' A date change is logged only when the new value is set. Clearing a date back to Nothing
        ' writes no entry. An old value of Nothing prints as DateTime.MinValue.ToString.
        If oChangeRequestDetailsNew.DueDate <> Nothing AndAlso oChangeRequestDetailsNew.DueDate <> oChangeRequestDetailsOld.DueDate Then
            ' DateTime.ToString with no format uses the current thread culture, so the date layout
            ' in this entry depends on the culture of the request.
            strLogEntry = "Due Date updated from " & oChangeRequestDetailsOld.DueDate.ToString & " to " & oChangeRequestDetailsNew.DueDate.ToString

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 209, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' EstSolDate uses code 210 under the same rule as DueDate.
        If oChangeRequestDetailsNew.EstSolDate <> Nothing AndAlso oChangeRequestDetailsNew.EstSolDate <> oChangeRequestDetailsOld.EstSolDate Then
            strLogEntry = "Estimated Solution Date updated from " & oChangeRequestDetailsOld.EstSolDate.ToString & " to " & oChangeRequestDetailsNew.EstSolDate.ToString

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 210, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' Any change among these ten requestor fields logs the whole before-and-after block.
        ' JobTitle is printed but is not part of the test, so a change to JobTitle alone writes no
        ' entry.
        If oChangeRequestDetailsNew.CompanyName <> oChangeRequestDetailsOld.CompanyName Or oChangeRequestDetailsNew.Username <> oChangeRequestDetailsOld.Username Or oChangeRequestDetailsNew.FirstName <> oChangeRequestDetailsOld.FirstName Or oChangeRequestDetailsNew.LastName <> oChangeRequestDetailsOld.LastName Or oChangeRequestDetailsNew.Email <> oChangeRequestDetailsOld.Email Or oChangeRequestDetailsNew.Phone <> oChangeRequestDetailsOld.Phone Or oChangeRequestDetailsNew.Division <> oChangeRequestDetailsOld.Division Or oChangeRequestDetailsNew.Department <> oChangeRequestDetailsOld.Department Or oChangeRequestDetailsNew.Location <> oChangeRequestDetailsOld.Location Or oChangeRequestDetailsNew.Computer <> oChangeRequestDetailsOld.Computer Then
            ' The entry prints eleven lines per side, JobTitle included. The Division to Username
            ' labels come from SysLabel15 to SysLabel19, and the other labels are literal.
            strLogEntry = "The Primary Requestor has been updated from " & vbCrLf & vbCrLf & "Company: " & oChangeRequestDetailsOld.CompanyName & vbCrLf & "JobTitle: " & oChangeRequestDetailsOld.JobTitle & vbCrLf & "First Name: " & oChangeRequestDetailsOld.FirstName & vbCrLf & "LastName: " & oChangeRequestDetailsOld.LastName & vbCrLf & "Email: " & oChangeRequestDetailsOld.Email & vbCrLf & "Phone: " & oChangeRequestDetailsOld.Phone & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel15")) & ": " & oChangeRequestDetailsOld.Division & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel16")) & ": " & oChangeRequestDetailsOld.Department & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel17")) & ": " & oChangeRequestDetailsOld.Location & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel18")) & ": " & oChangeRequestDetailsOld.Computer & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel19")) & ": " & oChangeRequestDetailsOld.Username & vbCrLf & vbCrLf & "To " & vbCrLf & vbCrLf & "Company: " & oChangeRequestDetailsNew.CompanyName & vbCrLf & "JobTitle: " & oChangeRequestDetailsNew.JobTitle & vbCrLf & "First Name: " & oChangeRequestDetailsNew.FirstName & vbCrLf & "LastName: " & oChangeRequestDetailsNew.LastName & vbCrLf & "Email: " & oChangeRequestDetailsNew.Email & vbCrLf & "Phone: " & oChangeRequestDetailsNew.Phone & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel15")) & ": " & oChangeRequestDetailsNew.Division & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel16")) & ": " & oChangeRequestDetailsNew.Department & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel17")) & ": " & oChangeRequestDetailsNew.Location & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel18")) & ": " & oChangeRequestDetailsNew.Computer & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel19")) & ": " & oChangeRequestDetailsNew.Username & vbCrLf

            ' The primary requestor entry uses code 211.
            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 211, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' The secondary requestor follows the same rule as the primary one. ReqJobTitle appears in
        ' the text but does not trigger an entry on its own.
        If oChangeRequestDetailsNew.ReqCompanyName <> oChangeRequestDetailsOld.ReqCompanyName Or oChangeRequestDetailsNew.ReqUsername <> oChangeRequestDetailsOld.ReqUsername Or oChangeRequestDetailsNew.ReqFirstName <> oChangeRequestDetailsOld.ReqFirstName Or oChangeRequestDetailsNew.ReqLastName <> oChangeRequestDetailsOld.ReqLastName Or oChangeRequestDetailsNew.ReqEmail <> oChangeRequestDetailsOld.ReqEmail Or oChangeRequestDetailsNew.ReqPhone <> oChangeRequestDetailsOld.ReqPhone Or oChangeRequestDetailsNew.ReqDivision <> oChangeRequestDetailsOld.ReqDivision Or oChangeRequestDetailsNew.ReqDepartment <> oChangeRequestDetailsOld.ReqDepartment Or oChangeRequestDetailsNew.ReqLocation <> oChangeRequestDetailsOld.ReqLocation Or oChangeRequestDetailsNew.ReqComputer <> oChangeRequestDetailsOld.ReqComputer Then
            strLogEntry = "The Secondary Requestor has been updated from " & vbCrLf & vbCrLf & "Company: " & oChangeRequestDetailsOld.ReqCompanyName & vbCrLf & "JobTitle: " & oChangeRequestDetailsOld.ReqJobTitle & vbCrLf & "First Name: " & oChangeRequestDetailsOld.ReqFirstName & vbCrLf & "LastName: " & oChangeRequestDetailsOld.ReqLastName & vbCrLf & "Email: " & oChangeRequestDetailsOld.ReqEmail & vbCrLf & "Phone: " & oChangeRequestDetailsOld.ReqPhone & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel15")) & ": " & oChangeRequestDetailsOld.ReqDivision & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel16")) & ": " & oChangeRequestDetailsOld.ReqDepartment & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel17")) & ": " & oChangeRequestDetailsOld.ReqLocation & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel18")) & ": " & oChangeRequestDetailsOld.ReqComputer & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel19")) & ": " & oChangeRequestDetailsOld.ReqUsername & vbCrLf & vbCrLf & "To " & vbCrLf & vbCrLf & "Company: " & oChangeRequestDetailsNew.ReqCompanyName & vbCrLf & "JobTitle: " & oChangeRequestDetailsNew.ReqJobTitle & vbCrLf & "First Name: " & oChangeRequestDetailsNew.ReqFirstName & vbCrLf & "LastName: " & oChangeRequestDetailsNew.ReqLastName & vbCrLf & "Email: " & oChangeRequestDetailsNew.ReqEmail & vbCrLf & "Phone: " & oChangeRequestDetailsNew.ReqPhone & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel15")) & ": " & oChangeRequestDetailsNew.ReqDivision & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel16")) & ": " & oChangeRequestDetailsNew.ReqDepartment & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel17")) & ": " & oChangeRequestDetailsNew.ReqLocation & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel18")) & ": " & oChangeRequestDetailsNew.ReqComputer & vbCrLf & CStr(oGlobalSettings.SysLabels("SysLabel19")) & ": " & oChangeRequestDetailsNew.ReqUsername & vbCrLf

            ' The secondary requestor entry uses code 212.
            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 212, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' The four work item dates use codes 221 to 224 and skip a change back to Nothing, as the
        ' due date does.
        If oChangeRequestDetailsNew.PlanStart <> Nothing AndAlso oChangeRequestDetailsNew.PlanStart <> oChangeRequestDetailsOld.PlanStart Then
            strLogEntry = "Plan Start Date updated from " & oChangeRequestDetailsOld.PlanStart.ToString & " to " & oChangeRequestDetailsNew.PlanStart.ToString

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 221, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.PlanEnd <> Nothing AndAlso oChangeRequestDetailsNew.PlanEnd <> oChangeRequestDetailsOld.PlanEnd Then
            strLogEntry = "Plan End Date updated from " & oChangeRequestDetailsOld.PlanEnd.ToString & " to " & oChangeRequestDetailsNew.PlanEnd.ToString

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 222, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.ActualStart <> Nothing AndAlso oChangeRequestDetailsNew.ActualStart <> oChangeRequestDetailsOld.ActualStart Then
            strLogEntry = "Actual Start Date updated from " & oChangeRequestDetailsOld.ActualStart.ToString & " to " & oChangeRequestDetailsNew.ActualStart.ToString

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 223, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.ActualEnd <> Nothing AndAlso oChangeRequestDetailsNew.ActualEnd <> oChangeRequestDetailsOld.ActualEnd Then
            strLogEntry = "Actual End Date updated from " & oChangeRequestDetailsOld.ActualEnd.ToString & " to " & oChangeRequestDetailsNew.ActualEnd.ToString

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 224, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' Time and cost changes are compared as plain numbers. Decimal 10 and 10.00 are equal, so
        ' a change of scale alone writes no entry.
        If oChangeRequestDetailsNew.EstimatedTime <> oChangeRequestDetailsOld.EstimatedTime Then
            ' Estimated and actual time use codes 225 and 226 and print the integers as they are.
            strLogEntry = "Estimated Time updated from " & oChangeRequestDetailsOld.EstimatedTime.ToString & " to " & oChangeRequestDetailsNew.EstimatedTime.ToString

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 225, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.ActualTime <> oChangeRequestDetailsOld.ActualTime Then
            strLogEntry = "Actual Time updated from " & oChangeRequestDetailsOld.ActualTime.ToString & " to " & oChangeRequestDetailsNew.ActualTime.ToString

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 226, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' Decimal ToString uses the current culture, so an amount such as 12.5 may print with a
        ' comma in some cultures. The cost entries use codes 227 and 228.
        If oChangeRequestDetailsNew.EstimatedCost <> oChangeRequestDetailsOld.EstimatedCost Then
            strLogEntry = "Estimated Cost updated from " & oChangeRequestDetailsOld.EstimatedCost.ToString & " to " & oChangeRequestDetailsNew.EstimatedCost.ToString

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 227, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.ActualCost <> oChangeRequestDetailsOld.ActualCost Then
            strLogEntry = "Actual Cost updated from " & oChangeRequestDetailsOld.ActualCost.ToString & " to " & oChangeRequestDetailsNew.ActualCost.ToString

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 228, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.BusinessImpactAnalysis <> oChangeRequestDetailsOld.BusinessImpactAnalysis Then
            ' The business analysis texts are HTML-encoded under SysLabel37 and code 229. The next
            ' two blocks follow with SysLabel38 and SysLabel39, under codes 230 and 231.
            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel37")) & " updated from<br /><br />" & System.Net.WebUtility.HtmlEncode(oChangeRequestDetailsOld.BusinessImpactAnalysis) & "<br /><br />to<br /><br />" & System.Net.WebUtility.HtmlEncode(oChangeRequestDetailsNew.BusinessImpactAnalysis)

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 229, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.BusinessProductivityLoss <> oChangeRequestDetailsOld.BusinessProductivityLoss Then
            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel38")) & " updated from<br /><br />" & System.Net.WebUtility.HtmlEncode(oChangeRequestDetailsOld.BusinessProductivityLoss) & "<br /><br />to<br /><br />" & System.Net.WebUtility.HtmlEncode(oChangeRequestDetailsNew.BusinessProductivityLoss)

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 230, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.TechnicalResources <> oChangeRequestDetailsOld.TechnicalResources Then
            strLogEntry = CStr(oGlobalSettings.SysLabels("SysLabel39")) & " updated from<br /><br />" & System.Net.WebUtility.HtmlEncode(oChangeRequestDetailsOld.TechnicalResources) & "<br /><br />to<br /><br />" & System.Net.WebUtility.HtmlEncode(oChangeRequestDetailsNew.TechnicalResources)

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 231, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.JustificationCodeID <> oChangeRequestDetailsOld.JustificationCodeID Then
            ' Compared by ID, and printed with the justification code texts each snapshot holds.
            ' This entry uses code 234.
            strLogEntry = "Justification Code updated from " & oChangeRequestDetailsOld.JustificationCode & " to " & oChangeRequestDetailsNew.JustificationCode

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 234, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.Justification <> oChangeRequestDetailsOld.Justification Then
            ' Justification text uses code 235 and the same <br /> layout as the other long texts.
            strLogEntry = "Justification updated from <br /><br />" & oChangeRequestDetailsOld.Justification & "<br /><br />to<br /><br />" & oChangeRequestDetailsNew.Justification

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 235, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        If oChangeRequestDetailsNew.PostImplementationReview <> oChangeRequestDetailsOld.PostImplementationReview Then
            ' Post implementation review uses code 267, outside the 200 to 235 range used above.
            strLogEntry = "Post Implementation Review updated from<br /><br />" & oChangeRequestDetailsOld.PostImplementationReview & "<br /><br />to<br /><br />" & oChangeRequestDetailsNew.PostImplementationReview

            oChangeRequestActionDetails.Update_AuditLog(oChangeRequestDetailsNew.ChangeRequestID, 0, Me.intSiteID, 267, intHDUserID, strLogEntry, "", "", "", "", oChangeRequestDetailsNew.ChangeRequest, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' There is no early exit. Every changed field writes its entry in the order of the checks
        ' above.
        Return True
    End Function

    ''' <summary>
    ''' intKeyLevel picks the table: 1 for primary, 2 for secondary, 3 for tertiary. Any other level
    ''' leaves strSQL empty. Key ID 0 returns "Unassigned" without touching the database.
    ''' </summary>
    Function GetKeyByID(ByVal intKeyLevel As Integer, ByVal intKeyID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim strKeyText As String = String.Empty
        Dim strReturnField As String = String.Empty
        Dim oDB As SqlDatabase
        Dim oDR As SqlDataReader

        ' This default covers both ID 0 and an ID with no matching row.
        strKeyText = "Unassigned"

        ' ID 0 skips the query entirely and opens no connection.
        If intKeyID <> 0 Then
            ' The level picks both the table and the column name read back below.
            Select Case intKeyLevel
                Case 1
                    strSQL = "SELECT PrimaryKey FROM tbl_PrimaryKeys WHERE PrimaryKeyID = " & intKeyID.ToString
                    strReturnField = "PrimaryKey"
                Case 2
                    strSQL = "SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE SecondaryKeyID = " & intKeyID.ToString
                    strReturnField = "SecondaryKey"
                Case 3
                    strSQL = "SELECT TertiaryKey FROM tbl_TertiaryKeys WHERE TertiaryKeyID = " & intKeyID.ToString
                    strReturnField = "TertiaryKey"
            End Select

            ' A new database object is created only when a query is needed.
            oDB = New SqlDatabase(Me.strConnectionString)
            ' The key ID is appended as a plain integer.
            oDR = oDB.ExecuteReader(CommandType.Text, strSQL)

            ' An ID with no matching row also returns "Unassigned", the same as ID 0.
            If oDR.Read Then
                ' Reads the column named for the level. Only the first row is used.
                strKeyText = oDR(strReturnField)
            End If

            ' Closed inside the branch, because no reader exists when the ID is 0.
            oDR.Close()
            oDR = Nothing
        End If

        ' Returns either the looked-up text or "Unassigned".
        GetKeyByID = strKeyText
    End Function

    ''' <summary>
    ''' Unlike GetKeyByID, this queries even for ID 0. "Not Assigned" means no row matched, and ""
    ''' means the row exists with a NULL name.
    ''' </summary>
    Function GetQueueNameByID(ByVal intQueueID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim strQueueName As String = String.Empty
        Dim oDB As SqlDatabase
        Dim oDR As SqlDataReader

        ' Stays as "Not Assigned" only if the query returns no row.
        strQueueName = "Not Assigned"


        ' Uses this instance's connection string, whichever snapshot the ID came from.
        oDB = New SqlDatabase(Me.strConnectionString)
        ' Even ID 0 is queried here. It yields "Not Assigned" unless a queue row with ID 0 exists.
        strSQL = "SELECT QueueName FROM tbl_Queues WHERE QueueID = " & intQueueID.ToString
        oDR = oDB.ExecuteReader(CommandType.Text, strSQL)

        If oDR.Read Then
            If Not IsDBNull(oDR("QueueName")) Then
                strQueueName = oDR("QueueName")
            Else
                ' Distinguishes a row with a NULL name ("") from no row at all ("Not Assigned").
                strQueueName = ""
            End If
        End If

        oDR.Close()
        oDR = Nothing

        ' Returns the resolved queue name.
        Return strQueueName
    End Function

    ''' <summary>
    ''' This follows the same rules as GetQueueNameByID, with GroupID as the key: "Not Assigned" for
    ''' no row, "" for a NULL name.
    ''' </summary>
    Function GetSkillGroupNameByID(ByVal intSkillGroupID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim strSkillGroupName As String = String.Empty
        Dim oDB As SqlDatabase
        Dim oDR As SqlDataReader

        ' Stays as "Not Assigned" when no group row matches.
        strSkillGroupName = "Not Assigned"

        oDB = New SqlDatabase(Me.strConnectionString)
        ' Looks the name up in tbl_Groups by GroupID, the column behind SkillGroupID.
        strSQL = "SELECT GroupName FROM tbl_Groups WHERE GroupID = " & intSkillGroupID.ToString
        oDR = oDB.ExecuteReader(CommandType.Text, strSQL)

        If oDR.Read Then
            ' A NULL group name gives "", as for queues.
            If Not IsDBNull(oDR("GroupName")) Then
                strSkillGroupName = oDR("GroupName")
            Else
                strSkillGroupName = ""
            End If
        End If

        oDR.Close()
        oDR = Nothing

        ' Returns the resolved group name.
        Return strSkillGroupName
    End Function

    ''' <summary>
    ''' "Not Assigned" means no user row. Otherwise the name is built from whichever parts are not
    ''' NULL. First "Ann" with last NULL gives "Ann", and first NULL with last "Lee" gives " Lee"
    ''' with a leading space.
    ''' </summary>
    Function GetUserFullNameByID(ByVal intUserID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim strFullName As String = String.Empty
        Dim oDB As SqlDatabase
        Dim oDR As SqlDataReader

        ' Stays as "Not Assigned" when no user row matches.
        strFullName = "Not Assigned"

        oDB = New SqlDatabase(Me.strConnectionString)
        ' Reads both name parts from tbl_Users in a single query.
        strSQL = "SELECT FirstName, LastName FROM tbl_Users WHERE UserID = " & intUserID.ToString
        oDR = oDB.ExecuteReader(CommandType.Text, strSQL)

        If oDR.Read Then
            ' A found row first resets the result to "", so an all-NULL user returns "".
            strFullName = ""

            If Not IsDBNull(oDR("FirstName")) Then
                ' The first name, when present, starts the result.
                strFullName = oDR("FirstName")
            End If

            If Not IsDBNull(oDR("LastName")) Then
                ' The space is added before the last name even when the first name was NULL, which
                ' gives the leading-space case.
                strFullName = strFullName & " " & CStr(oDR("LastName"))
            End If
        End If

        oDR.Close()
        oDR = Nothing

        ' Returns the composed name, "" or "Not Assigned".
        Return strFullName
    End Function

    ''' <summary>
    ''' "Not Assigned" is returned only when no row matches. A matching row with a NULL code gives
    ''' "".
    ''' </summary>
    Function GetRootCauseCodeByID(ByVal intRootCauseCodeID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim strRootCauseCode As String = String.Empty
        Dim oDB As SqlDatabase
        Dim oDR As SqlDataReader

        ' Stays as "Not Assigned" only when no row matches.
        strRootCauseCode = "Not Assigned"

        oDB = New SqlDatabase(Me.strConnectionString)
        ' Queries tbl_RootCauseCode by its ID. Nothing else in this class calls this method.
        strSQL = "SELECT RootCauseCode FROM tbl_RootCauseCode WHERE RootCauseCodeID = " & intRootCauseCodeID.ToString
        oDR = oDB.ExecuteReader(CommandType.Text, strSQL)

        If oDR.Read Then
            ' A found row resets the result to "" before the NULL check.
            strRootCauseCode = ""

            If Not IsDBNull(oDR("RootCauseCode")) Then
                strRootCauseCode = oDR("RootCauseCode")
            End If
        End If

        oDR.Close()
        oDR = Nothing

        Return strRootCauseCode
    End Function

    ''' <summary>
    ''' This follows the same rules as GetRootCauseCodeByID: "Not Assigned" for no row, "" for a
    ''' NULL category.
    ''' </summary>
    Function GetWorkaroundCategoryByID(ByVal intWorkaroundCategoryID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim strWorkaroundCategory As String = String.Empty
        Dim oDB As SqlDatabase
        Dim oDR As SqlDataReader

        ' Stays as "Not Assigned" only when no row matches.
        strWorkaroundCategory = "Not Assigned"

        oDB = New SqlDatabase(Me.strConnectionString)
        ' Queries tbl_WorkaroundCategory by its ID.
        strSQL = "SELECT WorkaroundCategory FROM tbl_WorkaroundCategory WHERE WorkaroundCategoryID = " & intWorkaroundCategoryID.ToString
        oDR = oDB.ExecuteReader(CommandType.Text, strSQL)

        If oDR.Read Then
            strWorkaroundCategory = ""

            If Not IsDBNull(oDR("WorkaroundCategory")) Then
                strWorkaroundCategory = oDR("WorkaroundCategory")
            End If
        End If

        oDR.Close()
        oDR = Nothing

        Return strWorkaroundCategory
    End Function

    ''' <summary>
    ''' This follows the same rules: "Not Assigned" for no row, "" for a NULL stage text.
    ''' </summary>
    Function GetStageByID(ByVal intStageID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim strStage As String = String.Empty
        Dim oDB As SqlDatabase
        Dim oDR As SqlDataReader

        ' Stays as "Not Assigned" when no stage row matches, unlike the load, which leaves the
        ' stage text "".
        strStage = "Not Assigned"

        oDB = New SqlDatabase(Me.strConnectionString)
        ' Reads from the same table and column that the load's stage subquery uses.
        strSQL = "SELECT ChangeRequestStage FROM tbl_ChangeRequestStage WHERE ChangeRequestStageID = " & intStageID.ToString
        oDR = oDB.ExecuteReader(CommandType.Text, strSQL)

        If oDR.Read Then
            strStage = ""

            If Not IsDBNull(oDR("ChangeRequestStage")) Then
                strStage = oDR("ChangeRequestStage")
            End If
        End If

        oDR.Close()
        oDR = Nothing

        Return strStage
    End Function

    ''' <summary>
    ''' This follows the same rules: "Not Assigned" for no row, "" for a NULL status text.
    ''' </summary>
    Function GetApprovalStatusByID(ByVal intApprovalStatusID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim strApprovalStatus As String = String.Empty
        Dim oDB As SqlDatabase
        Dim oDR As SqlDataReader

        ' Stays as "Not Assigned" when no status row matches.
        strApprovalStatus = "Not Assigned"

        oDB = New SqlDatabase(Me.strConnectionString)
        ' Reads from the same table and column that the load's approval status subquery uses.
        strSQL = "SELECT ChangeRequestApprovalStatus FROM tbl_ChangeRequestApprovalStatus WHERE ChangeRequestApprovalStatusID = " & intApprovalStatusID.ToString
        oDR = oDB.ExecuteReader(CommandType.Text, strSQL)

        If oDR.Read Then
            strApprovalStatus = ""

            If Not IsDBNull(oDR("ChangeRequestApprovalStatus")) Then
                strApprovalStatus = oDR("ChangeRequestApprovalStatus")
            End If
        End If

        oDR.Close()
        oDR = Nothing

        Return strApprovalStatus
    End Function

    ''' <summary>
    ''' This follows the same rules: "Not Assigned" for no row, "" for a NULL code text.
    ''' </summary>
    Function GetJustificationCodeByID(ByVal intJustificationCodeID As Integer) As String
        Dim strSQL As String = String.Empty
        Dim strJustificationCode As String = String.Empty
        Dim oDB As SqlDatabase
        Dim oDR As SqlDataReader

        ' Stays as "Not Assigned" when no code row matches.
        strJustificationCode = "Not Assigned"

        oDB = New SqlDatabase(Me.strConnectionString)
        ' Reads from the same table and column that the load's justification subquery uses.
        strSQL = "SELECT ChangeRequestJustificationCode FROM tbl_ChangeRequestJustificationCode WHERE ChangeRequestJustificationCodeID = " & intJustificationCodeID.ToString
        oDR = oDB.ExecuteReader(CommandType.Text, strSQL)

        If oDR.Read Then
            strJustificationCode = ""

            If Not IsDBNull(oDR("ChangeRequestJustificationCode")) Then
                strJustificationCode = oDR("ChangeRequestJustificationCode")
            End If
        End If

        oDR.Close()
        oDR = Nothing

        Return strJustificationCode
    End Function
#End Region

#Region "Nested Classes"
    ''' <summary>
    ''' This holds one approver row of tbl_ChangeRequestApprovalLog. ContactID holds the GUID as
    ''' text, with "" meaning none.
    ''' </summary>
    Public Class ChangeRequestApprover
        ''' <summary>
        ''' Backs the read-only ApprovalLogID. No code in this class assigns it.
        ''' </summary>
        Private m_ApprovalLogID As Integer
        Private m_ChangeRequestID As Integer
        ''' <summary>
        ''' GUID as text. SetChangeRequestApprovers writes "" or Nothing as NULL and parses anything
        ''' else with New Guid.
        ''' </summary>
        Private m_ContactID As String
        Private m_FirstName As String
        Private m_LastName As String
        Private m_Email As String
        Private m_IsMandatory As Boolean
        ''' <summary>
        ''' Order position supplied by the caller and stored as it is.
        ''' </summary>
        Private m_SeqNum As Integer
        ''' <summary>
        ''' Status ID stored per approver, separate from the change request's own approval status.
        ''' </summary>
        Private m_ApprovalStatusID As Integer
        ''' <summary>
        ''' Backing fields for the read-only timestamps. No code in this class assigns them.
        ''' </summary>
        Private m_DateEntered As DateTime
        Private m_LastUpdated As DateTime

        ''' <summary>
        ''' No code in this class assigns m_ApprovalLogID, and it has no setter, so it is always 0.
        ''' </summary>
        Public ReadOnly Property ApprovalLogID() As Integer
            Get
                Return Me.m_ApprovalLogID
            End Get
        End Property

        ''' <summary>
        ''' Filled when an approver is loaded. SetChangeRequestApprovers ignores it and uses the
        ''' owning change request's ID.
        ''' </summary>
        Property ChangeRequestID() As Integer
            Get
                Return Me.m_ChangeRequestID
            End Get
            Set(ByVal value As Integer)
                Me.m_ChangeRequestID = value
            End Set
        End Property

        ''' <summary>
        ''' Must be "", Nothing or a parsable GUID string when saved, or the save throws
        ''' FormatException partway through the list.
        ''' </summary>
        Property ContactID() As String
            Get
                Return Me.m_ContactID
            End Get
            Set(ByVal value As String)
                Me.m_ContactID = value
            End Set
        End Property

        Property FirstName() As String
            Get
                Return Me.m_FirstName
            End Get
            Set(ByVal value As String)
                Me.m_FirstName = value
            End Set
        End Property

        Property LastName() As String
            Get
                Return Me.m_LastName
            End Get
            Set(ByVal value As String)
                Me.m_LastName = value
            End Set
        End Property

        Property Email() As String
            Get
                Return Me.m_Email
            End Get
            Set(ByVal value As String)
                Me.m_Email = value
            End Set
        End Property

        ''' <summary>
        ''' Sent as a bit when saved. A NULL column loads as False.
        ''' </summary>
        Property IsMandatory() As Boolean
            Get
                Return Me.m_IsMandatory
            End Get
            Set(ByVal value As Boolean)
                Me.m_IsMandatory = value
            End Set
        End Property

        ''' <summary>
        ''' Taken as given by SetChangeRequestApprovers. Nothing here renumbers or sorts by it.
        ''' </summary>
        Property SeqNum() As Integer
            Get
                Return Me.m_SeqNum
            End Get
            Set(ByVal value As Integer)
                Me.m_SeqNum = value
            End Set
        End Property

        ''' <summary>
        ''' Saved as an integer parameter. A NULL column loads as 0.
        ''' </summary>
        Property ApprovalStatusID() As Integer
            Get
                Return Me.m_ApprovalStatusID
            End Get
            Set(ByVal value As Integer)
                Me.m_ApprovalStatusID = value
            End Set
        End Property

        ''' <summary>
        ''' No code in this class assigns m_DateEntered or m_LastUpdated, so both always read as
        ''' DateTime.MinValue. The timestamps stored in the table are set by
        ''' SetChangeRequestApprovers.
        ''' </summary>
        Public ReadOnly Property DateEntered() As DateTime
            Get
                Return Me.m_DateEntered
            End Get
        End Property

        Public ReadOnly Property LastUpdated() As DateTime
            Get
                Return Me.m_LastUpdated
            End Get
        End Property
    End Class
#End Region
End Class
