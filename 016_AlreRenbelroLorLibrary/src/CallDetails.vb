' Loads one call record from the SQL Server table tbl_Calls into private fields behind plain
' properties, and saves it back through Enterprise Library's SqlDatabase. GetCallDetails selects
' the row whose CallID matches the CallID property and turns each lookup ID into its text with
' scalar subqueries. SetCallDetails counts rows with that CallID and then either inserts a new
' call plus a matching tbl_CallEscalations row, or updates the existing row. Clear resets the
' record fields so one instance can be reused for another call. ConnectionString and CallID must
' be set before either database method runs, and DateTime's default value stands for a NULL date
' in both directions.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' One instance holds one tbl_Calls row plus the display text looked up for it. The three methods
''' share state only through the private fields below. Calling GetCallDetails, changing properties,
''' then calling SetCallDetails writes the edited row back. Fields that no SQL column maps to keep
''' their values across all three calls.
''' </summary>
Public Class CallDetails
	'Connection string
	Private strConnectionString As String
	'Db fields
	Private intCallID As Integer
	''' <summary>
	''' Read from and inserted into the CallPID column. The UPDATE statement does not name CallPID,
	''' so changing it on an existing call changes nothing in the database.
	''' </summary>
	Private intCallPID As Integer
	''' <summary>
	''' Written to the SiteID column only when a call is inserted. SetCallDetails also raises 2 to
	''' this power to get the SysReplication value, so SiteID 3 gives 8.
	''' </summary>
	Private intSiteID As Integer
	''' <summary>
	''' Inserted with a new call and read back, but the UPDATE leaves the ResUserID column as
	''' stored.
	''' </summary>
	Private intResUserID As Integer
	''' <summary>
	''' The ID is inserted with a new call and not updated afterwards. The ClosureType text is
	''' filled only by GetCallDetails from tbl_ClosureType and is never written.
	''' </summary>
	Private intClosureTypeID As Integer
	Private strClosureType As String
	''' <summary>
	''' Inserted with a new call only; the UPDATE does not touch ElapsedTime.
	''' </summary>
	Private intElapsedTime As Integer
	''' <summary>
	''' Filled only by GetCallDetails. Neither the INSERT nor the UPDATE names the HotNewsID column.
	''' </summary>
	Private intHotNewsID As Integer
	''' <summary>
	''' Loaded by GetCallDetails. The INSERT writes the literal 1 to the Notification column instead
	''' of this value, and the UPDATE leaves that column alone.
	''' </summary>
	Private intNotification As Integer
	''' <summary>
	''' GetCallDetails loads the stored value here. SetCallDetails never reads this field and
	''' computes its own value from SiteID instead.
	''' </summary>
	Private intSysReplication As Integer
	''' <summary>
	''' The INSERT reads it through the HDUserID property. GetCallDetails uses the same ID to fetch
	''' the first and last name from tbl_Users.
	''' </summary>
	Private intHDUserID As Integer
	Private strHDUserFirstName As String
	Private strHDUserLastName As String
	''' <summary>
	''' GetCallDetails joins the first and last name with one space. It is left empty when HDUserID
	''' is NULL.
	''' </summary>
	Private strHDUserFullName As String
	''' <summary>
	''' Written on both insert and update as a Unicode literal.
	''' </summary>
	Private strSolution As String
	''' <summary>
	''' Maps to the tbl_Calls column named CallType, which holds an ID. Its title comes from
	''' tbl_CallType into strCallType.
	''' </summary>
	Private intCallTypeID As Integer
	''' <summary>
	''' Maps to the ReceivedBy column, which holds an ID. Its title comes from tbl_ReceivedBy into
	''' strReceivedBy.
	''' </summary>
	Private intReceivedByID As Integer
	''' <summary>
	''' Stored and read as a bare number; no text lookup is made for priority.
	''' </summary>
	Private intPriorityID As Integer
	Private intSolutionTypeID As Integer
	''' <summary>
	''' Written on both insert and update. The matching title from tbl_CallStatus lands in
	''' strCallStatus on read.
	''' </summary>
	Private intCallStatusID As Integer
	Private strCallStatus As String
	''' <summary>
	''' None of the three methods reads or writes the five Display strings, and Clear leaves them as
	''' they are. Whatever is assigned here survives loads and saves.
	''' </summary>
	Private strDisplayDateEntered As String
	Private strDisplayDueDate As String
	Private strDisplayClosedDate As String
	Private strDisplayPerformedOn As String
	Private strDisplayDateStarted As String
	''' <summary>
	''' For every Date field, DateTime's default value (midnight of the first day of year 1) stands
	''' for a NULL column. GetCallDetails stores NULL as that value, and SetCallDetails writes NULL
	''' for it in Closed, PerformedOn, DueDate and EstSolDate. DateEntered itself is only read: the
	''' INSERT stamps the current local time instead.
	''' </summary>
	Private datDateEntered As Date
	''' <summary>
	''' Every save stamps the LastUpdated column with the local clock, but that time is not copied
	''' back here until the next GetCallDetails.
	''' </summary>
	Private datLastUpdated As Date
	Private datClosed As Date
	Private datPerformedOn As Date
	''' <summary>
	''' Only filled by GetCallDetails. Neither SQL statement in SetCallDetails writes DateStarted.
	''' </summary>
	Private datDateStarted As Date
	''' <summary>
	''' The three keys index tbl_PrimaryKeys, tbl_SecondaryKeys and tbl_TertiaryKeys in that order.
	''' GetCallDetails puts the text it finds into strKey1Text to strKey3Text.
	''' </summary>
	Private intKey1 As Integer
	Private intKey2 As Integer
	Private intKey3 As Integer
	Private strKey1Text As String
	Private strKey2Text As String
	Private strKey3Text As String
	''' <summary>
	''' Eight classification IDs follow: risk, urgency, service area, product type, product, impact,
	''' symptom code and cause code. Each ID is written on insert and update. Its text partner is
	''' only looked up on read.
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
	''' Written on insert and update. The queue's name comes from tbl_Queues on read.
	''' </summary>
	Private intQueueID As Integer
	''' <summary>
	''' Stored in the GroupID column, and its name comes from tbl_Groups.GroupName, so the field
	''' name and column name differ.
	''' </summary>
	Private intSkillGroupID As Integer
	''' <summary>
	''' GetCallDetails reads this user's first name, last name and email from tbl_Users into the
	''' strUser fields, as OwnerFirstName, OwnerLastName and OwnerEmail.
	''' </summary>
	Private intUserID As Integer
	Private strQueueName As String
	Private strSkillGroupName As String
	Private strUserFirstName As String
	Private strUserLastName As String
	Private strUserFullName As String
	Private strUserEmail As String
	''' <summary>
	''' Held in the Subject column of tbl_Calls; the Problem property is the only name for it in
	''' this class.
	''' </summary>
	Private strProblem As String
	Private strDescription As String
	Private strCallType As String
	Private strReceivedBy As String
	Private strSolutionType As String
	Private datDueDate As Date
	Private datEstSolDate As Date
	''' <summary>
	''' This contact block is written on both insert and update with the same column names as the
	''' fields.
	''' </summary>
	Private intCompanyID As Integer
	Private intContactID As Integer
	''' <summary>
	''' Both GUID strings are written as plain quoted literals without the N prefix that the name
	''' fields get.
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
	''' The requester block mirrors the contact block column for column, with a Req prefix on each
	''' column name.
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
	'Notifications
	Private blnEmailNotification As Boolean
	''' <summary>
	''' ClosedOnCall is inserted as 1 or 0 from this flag. The INSERT always writes 0 to
	''' EmailNotification whatever blnEmailNotification holds, and the UPDATE writes neither column.
	''' </summary>
	Private blnClosedOnCall As Boolean
	''' <summary>
	''' Both date-notification flags are only loaded by GetCallDetails; neither SQL statement in
	''' SetCallDetails names those columns.
	''' </summary>
	Private blnDueDateNotification As Boolean
	Private blnEstSolDateNotification As Boolean
	''' <summary>
	''' The two log-notification flags are inserted as 1 or 0 with a new call and are not written by
	''' the UPDATE.
	''' </summary>
	Private blnOpenNotificationOnLog As Boolean
	Private blnCloseNotificationOnLog As Boolean
	''' <summary>
	''' Loaded by GetCallDetails. The INSERT writes the literal 0 to CallLocked, and the UPDATE
	''' leaves it unchanged.
	''' </summary>
	Private intCallLocked As Integer


	''' <summary>
	''' Both database methods build their SqlDatabase from this value when called, so it must be set
	''' first. Clear does not reset it, so a cleared instance can still reach the database.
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
	''' The only key the class uses. GetCallDetails selects by it, and SetCallDetails counts rows
	''' with it to choose between INSERT and UPDATE. A value with no row makes GetCallDetails return
	''' False and SetCallDetails insert a new call.
	''' </summary>
	Public Property CallID() As Integer
		Get
			Return intCallID
		End Get
		Set(ByVal Value As Integer)
			intCallID = Value
		End Set
	End Property

	Public Property CallPID() As Integer
		Get
			Return intCallPID
		End Get
		Set(ByVal Value As Integer)
			intCallPID = Value
		End Set
	End Property

	''' <summary>
	''' SetCallDetails converts 2 ^ SiteID with CInt. SiteID 31 or above exceeds Integer and raises
	''' OverflowException before any SQL runs. A negative SiteID gives 0, because 0.5 and smaller
	''' fractions round to 0.
	''' </summary>
	Public Property SiteID() As Integer
		Get
			Return intSiteID
		End Get
		Set(ByVal Value As Integer)
			intSiteID = Value
		End Set
	End Property

	Public Property ResUserID() As Integer
		Get
			Return intResUserID
		End Get
		Set(ByVal Value As Integer)
			intResUserID = Value
		End Set
	End Property

	Public Property ClosureTypeID() As Integer
		Get
			Return intClosureTypeID
		End Get
		Set(ByVal Value As Integer)
			intClosureTypeID = Value
		End Set
	End Property

	Public Property ClosureType() As String
		Get
			Return strClosureType
		End Get
		Set(ByVal Value As String)
			strClosureType = Value
		End Set
	End Property

	''' <summary>
	''' Only reaches the database when a call is first inserted.
	''' </summary>
	Public Property ElapsedTime() As Integer
		Get
			Return intElapsedTime
		End Get
		Set(ByVal Value As Integer)
			intElapsedTime = Value
		End Set
	End Property

	Public Property HotNewsID() As Integer
		Get
			Return intHotNewsID
		End Get
		Set(ByVal Value As Integer)
			intHotNewsID = Value
		End Set
	End Property

	Public Property Notification() As Integer
		Get
			Return intNotification
		End Get
		Set(ByVal Value As Integer)
			intNotification = Value
		End Set
	End Property

	''' <summary>
	''' SetCallDetails replaces this on the call row with 2 ^ SiteID. The escalation row for a
	''' new call takes the same 2 ^ SiteID value.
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
	''' SetCallDetails reads this property rather than the field when building the INSERT; both
	''' return the same value.
	''' </summary>
	Public Property HDUserID() As Integer
		Get
			Return intHDUserID
		End Get
		Set(ByVal Value As Integer)
			intHDUserID = Value
		End Set
	End Property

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
	''' Built only by GetCallDetails. A found user with both names NULL yields a single space, while
	''' a NULL HDUserID yields an empty string.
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
	''' Maps to the Subject column in both directions.
	''' </summary>
	Public Property Problem() As String
		Get
			Return strProblem
		End Get
		Set(ByVal Value As String)
			strProblem = Value
		End Set
	End Property

	Public Property Description() As String
		Get
			Return strDescription
		End Get
		Set(ByVal Value As String)
			strDescription = Value
		End Set
	End Property

	Public Property Solution() As String
		Get
			Return strSolution
		End Get
		Set(ByVal Value As String)
			strSolution = Value
		End Set
	End Property

	Public Property CallTypeID() As Integer
		Get
			Return intCallTypeID
		End Get
		Set(ByVal Value As Integer)
			intCallTypeID = Value
		End Set
	End Property

	Public Property ReceivedByID() As Integer
		Get
			Return intReceivedByID
		End Get
		Set(ByVal Value As Integer)
			intReceivedByID = Value
		End Set
	End Property

	Public Property PriorityID() As Integer
		Get
			Return intPriorityID
		End Get
		Set(ByVal Value As Integer)
			intPriorityID = Value
		End Set
	End Property

	Public Property RiskID() As Integer
		Get
			Return intRiskID
		End Get
		Set(ByVal Value As Integer)
			intRiskID = Value
		End Set
	End Property

	Public Property Risk() As String
		Get
			Return strRisk
		End Get
		Set(ByVal Value As String)
			strRisk = Value
		End Set
	End Property

	Public Property UrgencyID() As Integer
		Get
			Return intUrgencyID
		End Get
		Set(ByVal Value As Integer)
			intUrgencyID = Value
		End Set
	End Property

	Public Property Urgency() As String
		Get
			Return strUrgency
		End Get
		Set(ByVal Value As String)
			strUrgency = Value
		End Set
	End Property

	Public Property ServiceAreaID() As Integer
		Get
			Return intServiceAreaID
		End Get
		Set(ByVal Value As Integer)
			intServiceAreaID = Value
		End Set
	End Property

	Public Property ServiceArea() As String
		Get
			Return strServiceArea
		End Get
		Set(ByVal Value As String)
			strServiceArea = Value
		End Set
	End Property

	''' <summary>
	''' Written only on insert; the text from tbl_SolutionTypes arrives in SolutionType on read.
	''' </summary>
	Public Property SolutionTypeID() As Integer
		Get
			Return intSolutionTypeID
		End Get
		Set(ByVal Value As Integer)
			intSolutionTypeID = Value
		End Set
	End Property

	''' <summary>
	''' The three Key IDs are written on insert and update. Their text properties are filled only by
	''' GetCallDetails.
	''' </summary>
	Public Property Key1() As Integer
		Get
			Return intKey1
		End Get
		Set(ByVal Value As Integer)
			intKey1 = Value
		End Set
	End Property

	Public Property Key2() As Integer
		Get
			Return intKey2
		End Get
		Set(ByVal Value As Integer)
			intKey2 = Value
		End Set
	End Property

	Public Property Key3() As Integer
		Get
			Return intKey3
		End Get
		Set(ByVal Value As Integer)
			intKey3 = Value
		End Set
	End Property

	Public Property Key1Text() As String
		Get
			Return strKey1Text
		End Get
		Set(ByVal Value As String)
			strKey1Text = Value
		End Set
	End Property

	Public Property Key2Text() As String
		Get
			Return strKey2Text
		End Get
		Set(ByVal Value As String)
			strKey2Text = Value
		End Set
	End Property

	Public Property Key3Text() As String
		Get
			Return strKey3Text
		End Get
		Set(ByVal Value As String)
			strKey3Text = Value
		End Set
	End Property

	Public Property ProductTypeID() As Integer
		Get
			Return intProductTypeID
		End Get
		Set(ByVal Value As Integer)
			intProductTypeID = Value
		End Set
	End Property

	Public Property ProductType() As String
		Get
			Return strProductType
		End Get
		Set(ByVal Value As String)
			strProductType = Value
		End Set
	End Property

	Public Property ProductID() As Integer
		Get
			Return intProductID
		End Get
		Set(ByVal Value As Integer)
			intProductID = Value
		End Set
	End Property

	Public Property Product() As String
		Get
			Return strProduct
		End Get
		Set(ByVal Value As String)
			strProduct = Value
		End Set
	End Property

	Public Property ImpactID() As Integer
		Get
			Return intImpactID
		End Get
		Set(ByVal Value As Integer)
			intImpactID = Value
		End Set
	End Property

	Public Property Impact() As String
		Get
			Return strImpact
		End Get
		Set(ByVal Value As String)
			strImpact = Value
		End Set
	End Property

	Public Property SymptomCodeID() As Integer
		Get
			Return intSymptomCodeID
		End Get
		Set(ByVal Value As Integer)
			intSymptomCodeID = Value
		End Set
	End Property

	Public Property SymptomCode() As String
		Get
			Return strSymptomCode
		End Get
		Set(ByVal Value As String)
			strSymptomCode = Value
		End Set
	End Property

	Public Property CauseCodeID() As Integer
		Get
			Return intCauseCodeID
		End Get
		Set(ByVal Value As Integer)
			intCauseCodeID = Value
		End Set
	End Property

	Public Property CauseCode() As String
		Get
			Return strCauseCode
		End Get
		Set(ByVal Value As String)
			strCauseCode = Value
		End Set
	End Property


	Public Property QueueID() As Integer
		Get
			Return intQueueID
		End Get
		Set(ByVal Value As Integer)
			intQueueID = Value
		End Set
	End Property

	''' <summary>
	''' Stored in the GroupID column of tbl_Calls.
	''' </summary>
	Public Property SkillGroupID() As Integer
		Get
			Return intSkillGroupID
		End Get
		Set(ByVal Value As Integer)
			intSkillGroupID = Value
		End Set
	End Property

	Public Property UserID() As Integer
		Get
			Return intUserID
		End Get
		Set(ByVal Value As Integer)
			intUserID = Value
		End Set
	End Property

	Public Property QueueName() As String
		Get
			Return strQueueName
		End Get
		Set(ByVal Value As String)
			strQueueName = Value
		End Set
	End Property

	Public Property SkillGroupName() As String
		Get
			Return strSkillGroupName
		End Get
		Set(ByVal Value As String)
			strSkillGroupName = Value
		End Set
	End Property

	Public Property UserFirstName() As String
		Get
			Return strUserFirstName
		End Get
		Set(ByVal Value As String)
			strUserFirstName = Value
		End Set
	End Property

	Public Property UserLastName() As String
		Get
			Return strUserLastName
		End Get
		Set(ByVal Value As String)
			strUserLastName = Value
		End Set
	End Property

	''' <summary>
	''' Built like HDUserFullName: "First" and "Last" give "First Last", and it is cleared when
	''' UserID is NULL.
	''' </summary>
	Public Property UserFullName() As String
		Get
			Return strUserFullName
		End Get
		Set(ByVal Value As String)
			strUserFullName = Value
		End Set
	End Property

	Public Property UserEmail() As String
		Get
			Return strUserEmail
		End Get
		Set(ByVal Value As String)
			strUserEmail = Value
		End Set
	End Property

	''' <summary>
	''' Leave at DateTime's default to save a NULL due date. Any other value is written as a quoted
	''' date-time literal.
	''' </summary>
	Public Property DueDate() As Date
		Get
			Return datDueDate
		End Get
		Set(ByVal Value As Date)
			datDueDate = Value
		End Set
	End Property

	Public Property EstSolDate() As Date
		Get
			Return datEstSolDate
		End Get
		Set(ByVal Value As Date)
			datEstSolDate = Value
		End Set
	End Property

	Public Property CompanyID() As Integer
		Get
			Return intCompanyID
		End Get
		Set(ByVal Value As Integer)
			intCompanyID = Value
		End Set
	End Property

	Public Property ContactID() As Integer
		Get
			Return intContactID
		End Get
		Set(ByVal Value As Integer)
			intContactID = Value
		End Set
	End Property

	Public Property CompanyIDGUID() As String
		Get
			Return strCompanyIDGUID
		End Get
		Set(ByVal Value As String)
			strCompanyIDGUID = Value
		End Set
	End Property

	Public Property ContactIDGUID() As String
		Get
			Return strContactIDGUID
		End Get
		Set(ByVal Value As String)
			strContactIDGUID = Value
		End Set
	End Property

	Public Property CompanyName() As String
		Get
			Return strCompanyName
		End Get
		Set(ByVal Value As String)
			strCompanyName = Value
		End Set
	End Property

	Public Property JobTitle() As String
		Get
			Return strJobTitle
		End Get
		Set(ByVal Value As String)
			strJobTitle = Value
		End Set
	End Property

	Public Property FirstName() As String
		Get
			Return strFirstName
		End Get
		Set(ByVal Value As String)
			strFirstName = Value
		End Set
	End Property

	Public Property LastName() As String
		Get
			Return strLastName
		End Get
		Set(ByVal Value As String)
			strLastName = Value
		End Set
	End Property

	Public Property Email() As String
		Get
			Return strEmail
		End Get
		Set(ByVal Value As String)
			strEmail = Value
		End Set
	End Property

	Public Property Username() As String
		Get
			Return strUsername
		End Get
		Set(ByVal Value As String)
			strUsername = Value
		End Set
	End Property

	Public Property Phone() As String
		Get
			Return strPhone
		End Get
		Set(ByVal Value As String)
			strPhone = Value
		End Set
	End Property

	Public Property Division() As String
		Get
			Return strDivision
		End Get
		Set(ByVal Value As String)
			strDivision = Value
		End Set
	End Property

	Public Property Department() As String
		Get
			Return strDepartment
		End Get
		Set(ByVal Value As String)
			strDepartment = Value
		End Set
	End Property

	Public Property Location() As String
		Get
			Return strLocation
		End Get
		Set(ByVal Value As String)
			strLocation = Value
		End Set
	End Property

	Public Property Computer() As String
		Get
			Return strComputer
		End Get
		Set(ByVal Value As String)
			strComputer = Value
		End Set
	End Property


	Public Property ReqCompanyID() As Integer
		Get
			Return intReqCompanyID
		End Get
		Set(ByVal Value As Integer)
			intReqCompanyID = Value
		End Set
	End Property

	Public Property ReqContactID() As Integer
		Get
			Return intReqContactID
		End Get
		Set(ByVal Value As Integer)
			intReqContactID = Value
		End Set
	End Property

	Public Property ReqCompanyIDGUID() As String
		Get
			Return strReqCompanyIDGUID
		End Get
		Set(ByVal Value As String)
			strReqCompanyIDGUID = Value
		End Set
	End Property

	Public Property ReqContactIDGUID() As String
		Get
			Return strReqContactIDGUID
		End Get
		Set(ByVal Value As String)
			strReqContactIDGUID = Value
		End Set
	End Property

	Public Property ReqCompanyName() As String
		Get
			Return strReqCompanyName
		End Get
		Set(ByVal Value As String)
			strReqCompanyName = Value
		End Set
	End Property

	Public Property ReqJobTitle() As String
		Get
			Return strReqJobTitle
		End Get
		Set(ByVal Value As String)
			strReqJobTitle = Value
		End Set
	End Property

	Public Property ReqFirstName() As String
		Get
			Return strReqFirstName
		End Get
		Set(ByVal Value As String)
			strReqFirstName = Value
		End Set
	End Property

	Public Property ReqLastName() As String
		Get
			Return strReqLastName
		End Get
		Set(ByVal Value As String)
			strReqLastName = Value
		End Set
	End Property

	Public Property ReqEmail() As String
		Get
			Return strReqEmail
		End Get
		Set(ByVal Value As String)
			strReqEmail = Value
		End Set
	End Property

	Public Property ReqUsername() As String
		Get
			Return strReqUsername
		End Get
		Set(ByVal Value As String)
			strReqUsername = Value
		End Set
	End Property

	Public Property ReqPhone() As String
		Get
			Return strReqPhone
		End Get
		Set(ByVal Value As String)
			strReqPhone = Value
		End Set
	End Property

	Public Property ReqDivision() As String
		Get
			Return strReqDivision
		End Get
		Set(ByVal Value As String)
			strReqDivision = Value
		End Set
	End Property

	Public Property ReqDepartment() As String
		Get
			Return strReqDepartment
		End Get
		Set(ByVal Value As String)
			strReqDepartment = Value
		End Set
	End Property

	Public Property ReqLocation() As String
		Get
			Return strReqLocation
		End Get
		Set(ByVal Value As String)
			strReqLocation = Value
		End Set
	End Property

	Public Property ReqComputer() As String
		Get
			Return strReqComputer
		End Get
		Set(ByVal Value As String)
			strReqComputer = Value
		End Set
	End Property


	''' <summary>
	''' Title text looked up from tbl_CallType on read. Setting it does not change what
	''' SetCallDetails writes, which uses CallTypeID.
	''' </summary>
	Public Property CallType() As String
		Get
			Return strCallType
		End Get
		Set(ByVal Value As String)
			strCallType = Value
		End Set
	End Property

	Public Property ReceivedBy() As String
		Get
			Return strReceivedBy
		End Get
		Set(ByVal Value As String)
			strReceivedBy = Value
		End Set
	End Property

	Public Property CallStatus() As String
		Get
			Return strCallStatus
		End Get
		Set(ByVal Value As String)
			strCallStatus = Value
		End Set
	End Property

	Public Property CallStatusID() As Integer
		Get
			Return intCallStatusID
		End Get
		Set(ByVal Value As Integer)
			intCallStatusID = Value
		End Set
	End Property

	Public Property SolutionType() As String
		Get
			Return strSolutionType
		End Get
		Set(ByVal Value As String)
			strSolutionType = Value
		End Set
	End Property

	''' <summary>
	''' Setting this before an insert has no effect, because the INSERT stamps DateEntered with the
	''' current local time.
	''' </summary>
	Public Property DateEntered() As Date
		Get
			Return datDateEntered
		End Get
		Set(ByVal Value As Date)
			datDateEntered = Value
		End Set
	End Property

	Public Property LastUpdated() As Date
		Get
			Return datLastUpdated
		End Get
		Set(ByVal Value As Date)
			datLastUpdated = Value
		End Set
	End Property

	''' <summary>
	''' At DateTime's default, the INSERT writes NULL. The UPDATE never writes Closed, so closing an
	''' existing call through this property does not persist.
	''' </summary>
	Public Property Closed() As Date
		Get
			Return datClosed
		End Get
		Set(ByVal Value As Date)
			datClosed = Value
		End Set
	End Property

	Public Property PerformedOn() As Date
		Get
			Return datPerformedOn
		End Get
		Set(ByVal Value As Date)
			datPerformedOn = Value
		End Set
	End Property

	Public Property DateStarted() As Date
		Get
			Return datDateStarted
		End Get
		Set(ByVal Value As Date)
			datDateStarted = Value
		End Set
	End Property

	Public Property EmailNotification() As Boolean
		Get
			Return blnEmailNotification
		End Get
		Set(ByVal Value As Boolean)
			blnEmailNotification = Value
		End Set
	End Property

	Public Property ClosedOnCall() As Boolean
		Get
			Return blnClosedOnCall
		End Get
		Set(ByVal Value As Boolean)
			blnClosedOnCall = Value
		End Set
	End Property

	Public Property DueDateNotification() As Boolean
		Get
			Return blnDueDateNotification
		End Get
		Set(ByVal Value As Boolean)
			blnDueDateNotification = Value
		End Set
	End Property

	Public Property EstSolDateNotification() As Boolean
		Get
			Return blnEstSolDateNotification
		End Get
		Set(ByVal Value As Boolean)
			blnEstSolDateNotification = Value
		End Set
	End Property

	Public Property OpenNotificationOnLog() As Boolean
		Get
			Return blnOpenNotificationOnLog
		End Get
		Set(ByVal Value As Boolean)
			blnOpenNotificationOnLog = Value
		End Set
	End Property

	Public Property CloseNotificationOnLog() As Boolean
		Get
			Return blnCloseNotificationOnLog
		End Get
		Set(ByVal Value As Boolean)
			blnCloseNotificationOnLog = Value
		End Set
	End Property

	''' <summary>
	''' Loaded from the database. Saves insert 0 and updates leave the stored value, so setting this
	''' does not persist.
	''' </summary>
	Public Property CallLocked() As Integer
		Get
			Return intCallLocked
		End Get
		Set(ByVal Value As Integer)
			intCallLocked = Value
		End Set
	End Property

	''' <summary>
	''' Not touched by Clear or the database methods; callers own these five display strings.
	''' </summary>
	Public Property DisplayDateEntered() As String
		Get
			Return strDisplayDateEntered
		End Get
		Set(ByVal Value As String)
			strDisplayDateEntered = Value
		End Set
	End Property

	Public Property DisplayDueDate() As String
		Get
			Return strDisplayDueDate
		End Get
		Set(ByVal Value As String)
			strDisplayDueDate = Value
		End Set
	End Property

	Public Property DisplayClosedDate() As String
		Get
			Return strDisplayClosedDate
		End Get
		Set(ByVal Value As String)
			strDisplayClosedDate = Value
		End Set
	End Property

	Public Property DisplayPerformedOn() As String
		Get
			Return strDisplayPerformedOn
		End Get
		Set(ByVal Value As String)
			strDisplayPerformedOn = Value
		End Set
	End Property

	Public Property DisplayDateStarted() As String
		Get
			Return strDisplayDateStarted
		End Get
		Set(ByVal Value As String)
			strDisplayDateStarted = Value
		End Set
	End Property

	''' <summary>
	''' Resets every record field to 0, empty string, False or DateTime's default, and always
	''' returns True. ConnectionString and the five Display strings are left as they are, so the
	''' same instance can load or save another call right away.
	''' </summary>
	Public Function Clear() As Boolean

		intCallID = 0
		intCallPID = 0
		intSiteID = 0
		intResUserID = 0
		intClosureTypeID = 0
		strClosureType = ""
		intElapsedTime = 0
		intHotNewsID = 0
		intNotification = 0
		intSysReplication = 0
		intHDUserID = 0
		strHDUserFirstName = ""
		strHDUserLastName = ""
		strHDUserFullName = ""
		strSolution = ""
		intCallTypeID = 0
		intReceivedByID = 0
		intPriorityID = 0
		intSolutionTypeID = 0
		intCallStatusID = 0
		strCallStatus = ""
		' New DateTime is the value both database methods treat as NULL, so a cleared record saves
		' these dates as NULL.
		datDateEntered = New DateTime
		datLastUpdated = New DateTime
		datClosed = New DateTime
		datPerformedOn = New DateTime
		datDateStarted = New DateTime
		intKey1 = 0
		intKey2 = 0
		intKey3 = 0
		strKey1Text = ""
		strKey2Text = ""
		strKey3Text = ""
		intQueueID = 0
		intSkillGroupID = 0
		intUserID = 0
		strQueueName = ""
		strSkillGroupName = ""
		strUserFirstName = ""
		strUserLastName = ""
		strUserFullName = ""
		strUserEmail = ""
		strProblem = ""
		strDescription = ""
		strCallType = ""
		strReceivedBy = ""
		strSolutionType = ""
		datDueDate = New DateTime
		datEstSolDate = New DateTime
		intCompanyID = 0
		intContactID = 0
		strCompanyIDGUID = ""
		strContactIDGUID = ""
		strCompanyName = ""
		strJobTitle = ""
		strFirstName = ""
		strLastName = ""
		strEmail = ""
		strUsername = ""
		strPhone = ""
		strDivision = ""
		strDepartment = ""
		strLocation = ""
		strComputer = ""
		intReqCompanyID = 0
		intReqContactID = 0
		strReqCompanyIDGUID = ""
		strReqContactIDGUID = ""
		strReqCompanyName = ""
		strReqJobTitle = ""
		strReqFirstName = ""
		strReqLastName = ""
		strReqEmail = ""
		strReqUsername = ""
		strReqPhone = ""
		strReqDivision = ""
		strReqDepartment = ""
		strReqLocation = ""
		strReqComputer = ""
		blnEmailNotification = False
		blnClosedOnCall = False
		blnDueDateNotification = False
		blnEstSolDateNotification = False
		blnOpenNotificationOnLog = False
		blnCloseNotificationOnLog = False
		intCallLocked = 0

		' These eight pairs are reset through their properties rather than their fields. Each
		' setter only assigns its backing field, so the effect matches the direct assignments
		' above.
		CauseCode = String.Empty
		CauseCodeID = 0
		Impact = String.Empty
		ImpactID = 0
		Product = String.Empty
		ProductID = 0
		ProductType = String.Empty
		ProductTypeID = 0
		Risk = String.Empty
		RiskID = 0
		ServiceArea = String.Empty
		ServiceAreaID = 0
		SymptomCode = String.Empty
		SymptomCodeID = 0
		UrgencyID = 0
		Urgency = String.Empty

		' Nothing above can fail short of an exception, so the True result carries no information
		' beyond completion.
		Clear = True

		Exit Function

	End Function


	''' <summary>
	''' Returns True only when a row with the current CallID exists. When no row is found, no field
	''' changes, so values from an earlier load or Clear remain. Connection or SQL errors are not
	''' caught here and reach the caller.
	''' </summary>
	Public Function GetCallDetails() As Boolean

		'Connection string must be set
		Dim dbCallDetails As New SqlDatabase(strConnectionString)
		Dim dtrCallDetails As SqlDataReader
		Dim strSQLString As String
		' Stays False unless Read finds a row below.
		GetCallDetails = False

		' Each text column is a scalar subquery keyed by an ID column of the same tbl_Calls row. A
		' missing match gives NULL, and the reads below turn that into an empty string. CallID is
		' an Integer, so its ToString adds only digits and possibly a minus sign to the statement.
		strSQLString = "SELECT " _
		& "CallID, " _
		& "CallPID, " _
		& "SiteID, " _
		& "DateEntered, " _
		& "LastUpdated, " _
		& "Closed, " _
		& "PerformedOn, " _
		& "DateStarted, " _
		& "ResUserID, " _
		& "ClosureTypeID, " _
		& "ElapsedTime, " _
		& "CallStatusID, " _
		& "HDUserID, " _
		& "Subject, " _
		& "Description, " _
		& "HotNewsID, " _
		& "Solution, " _
		& "SolutionTypeID, " _
		& "CallType, " _
		& "ReceivedBy, " _
		& "QueueID, " _
		& "GroupID, " _
		& "UserID, " _
		& "PriorityID, " _
		& "DueDate, " _
		& "EstSolDate, " _
		& "Notification, " _
		& "Key1, " _
		& "Key2, " _
		& "Key3, " _
		& "SysReplication, " _
		& "RiskID, " _
		& "ProductTypeID, " _
		& "ProductID, " _
		& "ImpactID, " _
		& "UrgencyID, " _
		& "ServiceAreaID, " _
		& "SymptomCodeID, " _
		& "CauseCodeID, " _
		& "EmailNotification, " _
		& "ClosedOnCall, " _
		& "DueDateNotification, " _
		& "EstSolDateNotification, " _
		& "OpenNotificationOnLog, " _
		& "CloseNotificationOnLog, " _
		& "CallLocked, " _
		& "CompanyName, " _
		& "JobTitle, " _
		& "CompanyID, " _
		& "ContactID, " _
		& "CompanyIDGUID, " _
		& "ContactIDGUID, " _
		& "FirstName, " _
		& "LastName, " _
		& "Email, " _
		& "Username, " _
		& "Phone, " _
		& "Division, " _
		& "Department, " _
		& "Location, " _
		& "Computer, " _
		& "ReqCompanyName, " _
		& "ReqJobTitle, " _
		& "ReqCompanyID, " _
		& "ReqContactID, " _
		& "ReqCompanyIDGUID, " _
		& "ReqContactIDGUID, " _
		& "ReqFirstName, " _
		& "ReqLastName, " _
		& "ReqEmail, " _
		& "ReqUsername, " _
		& "ReqPhone, " _
		& "ReqDivision, " _
		& "ReqDepartment, " _
		& "ReqLocation, " _
		& "ReqComputer, " _
		& "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_Calls.HDUserID) AS HDFirstName, " _
		& "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_Calls.HDUserID) AS HDLastName, " _
		& "(SELECT SolutionTypeText FROM tbl_SolutionTypes WHERE SolutionTypeID = tbl_Calls.SolutionTypeID) AS SolutionTypeText, " _
		& "(SELECT CallTypeTitle FROM tbl_CallType WHERE CallTypeID = tbl_Calls.CallType) AS CallTypeTitle, " _
		& "(SELECT ReceivedByTitle FROM tbl_ReceivedBy WHERE ReceivedByID = tbl_Calls.ReceivedBy) AS ReceivedByTitle, " _
		& "(SELECT QueueName FROM tbl_Queues WHERE QueueID = tbl_Calls.QueueID) AS QueueName, " _
		& "(SELECT GroupName FROM tbl_Groups WHERE GroupID = tbl_Calls.GroupID) AS GroupName, " _
		& "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_Calls.UserID) AS OwnerFirstName, " _
		& "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_Calls.UserID) AS OwnerLastName, " _
		& "(SELECT Email FROM tbl_Users WHERE UserID = tbl_Calls.UserID) AS OwnerEmail, " _
		& "(SELECT ClosureType FROM tbl_ClosureType WHERE ClosureTypeID = tbl_Calls.ClosureTypeID) AS ClosureType, " _
		& "(SELECT CallStatusTitle FROM tbl_CallStatus WHERE CallStatusID = tbl_Calls.CallStatusID) AS CallStatusTitle, " _
		& "(SELECT PrimaryKey FROM tbl_PrimaryKeys WHERE PrimaryKeyID = tbl_Calls.Key1) AS PrimaryKey, " _
		& "(SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE SecondaryKeyID = tbl_Calls.Key2) AS SecondaryKey, " _
		& "(SELECT TertiaryKey FROM tbl_TertiaryKeys WHERE TertiaryKeyID = tbl_Calls.Key3) AS TertiaryKey, " _
		& "(SELECT Risk FROM tbl_Risk WHERE RiskID = tbl_Calls.RiskID) AS Risk, " _
		& "(SELECT ProductType FROM tbl_ProductType WHERE ProductTypeID = tbl_Calls.ProductTypeID) AS ProductType, " _
		& "(SELECT Product FROM tbl_Product WHERE ProductID = tbl_Calls.ProductID) AS Product, " _
		& "(SELECT Impact FROM tbl_Impact WHERE ImpactID = tbl_Calls.ImpactID) AS Impact, " _
		& "(SELECT Urgency FROM tbl_Urgency WHERE UrgencyID = tbl_Calls.UrgencyID) AS Urgency, " _
		& "(SELECT ServiceArea FROM tbl_ServiceArea WHERE ServiceAreaID = tbl_Calls.ServiceAreaID) AS ServiceArea, " _
		& "(SELECT SymptomCode FROM tbl_SymptomCode WHERE SymptomCodeID = tbl_Calls.SymptomCodeID) AS SymptomCode, " _
		& "(SELECT CauseCode FROM tbl_CauseCode WHERE CauseCodeID = tbl_Calls.CauseCodeID) AS CauseCode " _
		& "FROM tbl_Calls WHERE CallID = " & intCallID.ToString

		' Runs the SELECT as plain text. The reader then serves at most the one row that Read
		' fetches below.
		dtrCallDetails = CType(dbCallDetails.ExecuteReader(CommandType.Text, strSQLString), SqlDataReader)

		' Read returns False when no row has this CallID, which skips every assignment and leaves
		' the result False. Only the first row is read.
		If dtrCallDetails.Read = True Then

			'Success
			GetCallDetails = True

			' Every column is tested with IsDBNull before conversion, because CInt, CStr, CDate
			' and CBool throw InvalidCastException on DBNull. NULL becomes 0, an empty string,
			' False or DateTime's default.
			If IsDBNull(dtrCallDetails("CallPID")) = False Then

				intCallPID = CInt(dtrCallDetails("CallPID"))

			Else

				intCallPID = 0

			End If

			If IsDBNull(dtrCallDetails("SiteID")) = False Then

				intSiteID = CInt(dtrCallDetails("SiteID"))

			Else

				intSiteID = 0

			End If

			' The Subject column feeds the Problem property.
			If IsDBNull(dtrCallDetails("Subject")) = False Then

				strProblem = CStr(dtrCallDetails("Subject"))

			Else

				strProblem = ""

			End If

			If IsDBNull(dtrCallDetails("Description")) = False Then

				strDescription = CStr(dtrCallDetails("Description"))

			Else

				strDescription = ""

			End If

			If IsDBNull(dtrCallDetails("Solution")) = False Then

				strSolution = CStr(dtrCallDetails("Solution"))

			Else

				strSolution = ""

			End If

			' When HDUserID is NULL, intHDUserID and the three HD name fields are reset to 0
			' or empty.
			If IsDBNull(dtrCallDetails("HDUserID")) = False Then

				intHDUserID = CInt(dtrCallDetails("HDUserID"))

				' Name parts are read only when HDUserID is present. Each missing part becomes an
				' empty string, so the full name still has its joining space.
				If IsDBNull(dtrCallDetails("HDFirstName")) = False Then

					strHDUserFirstName = CStr(dtrCallDetails("HDFirstName"))

				Else

					strHDUserFirstName = ""

				End If

				If IsDBNull(dtrCallDetails("HDLastName")) = False Then

					strHDUserLastName = CStr(dtrCallDetails("HDLastName"))

				Else

					strHDUserLastName = ""

				End If

				' "First" and "Last" give "First Last". Two missing names give a single space, not
				' an empty string.
				strHDUserFullName = strHDUserFirstName & " " & strHDUserLastName

			Else

				intHDUserID = 0
				strHDUserFirstName = ""
				strHDUserLastName = ""
				strHDUserFullName = ""

			End If

			' A NULL date becomes DateTime's default, which SetCallDetails later turns back into
			' NULL for the dates it writes.
			If IsDBNull(dtrCallDetails("DateEntered")) = False Then

				datDateEntered = CDate(dtrCallDetails("DateEntered"))

			Else

				datDateEntered = New DateTime

			End If

			If IsDBNull(dtrCallDetails("LastUpdated")) = False Then

				datLastUpdated = CDate(dtrCallDetails("LastUpdated"))

			Else

				datLastUpdated = New DateTime

			End If

			If IsDBNull(dtrCallDetails("Closed")) = False Then

				datClosed = CDate(dtrCallDetails("Closed"))

			Else

				datClosed = New DateTime

			End If

			If IsDBNull(dtrCallDetails("PerformedOn")) = False Then

				datPerformedOn = CDate(dtrCallDetails("PerformedOn"))

			Else

				datPerformedOn = New DateTime

			End If

			If IsDBNull(dtrCallDetails("DateStarted")) = False Then

				datDateStarted = CDate(dtrCallDetails("DateStarted"))

			Else

				datDateStarted = New DateTime

			End If

			If IsDBNull(dtrCallDetails("ResUserID")) = False Then

				intResUserID = CInt(dtrCallDetails("ResUserID"))

			Else

				intResUserID = 0

			End If

			' When the ID is NULL, the text is cleared without reading the subquery column. The
			' subquery would be NULL anyway, since it compares against a NULL ID.
			If IsDBNull(dtrCallDetails("ClosureTypeID")) = False Then

				intClosureTypeID = CInt(dtrCallDetails("ClosureTypeID"))

				If IsDBNull(dtrCallDetails("ClosureType")) = False Then

					strClosureType = CStr(dtrCallDetails("ClosureType"))

				Else

					strClosureType = ""

				End If

			Else

				intClosureTypeID = 0
				strClosureType = ""

			End If

			If IsDBNull(dtrCallDetails("ElapsedTime")) = False Then

				intElapsedTime = CInt(dtrCallDetails("ElapsedTime"))

			Else

				intElapsedTime = 0

			End If

			If IsDBNull(dtrCallDetails("HotNewsID")) = False Then

				intHotNewsID = CInt(dtrCallDetails("HotNewsID"))

			Else

				intHotNewsID = 0

			End If

			If IsDBNull(dtrCallDetails("DueDate")) = False Then

				datDueDate = CDate(dtrCallDetails("DueDate"))

			Else

				datDueDate = New DateTime

			End If

			If IsDBNull(dtrCallDetails("EstSolDate")) = False Then

				datEstSolDate = CDate(dtrCallDetails("EstSolDate"))

			Else

				datEstSolDate = New DateTime

			End If

			If IsDBNull(dtrCallDetails("Notification")) = False Then

				intNotification = CInt(dtrCallDetails("Notification"))

			Else

				intNotification = 0

			End If

			' The CallType column holds the ID. Its readable title comes from the CallTypeTitle
			' subquery.
			If IsDBNull(dtrCallDetails("CallType")) = False Then

				intCallTypeID = CInt(dtrCallDetails("CallType"))

				If IsDBNull(dtrCallDetails("CallTypeTitle")) = False Then

					strCallType = CStr(dtrCallDetails("CallTypeTitle"))

				Else

					strCallType = ""

				End If

			Else

				intCallTypeID = 0
				strCallType = ""

			End If

			' Same nested pattern as CallType: the ReceivedBy column holds the ID, and
			' ReceivedByTitle holds the text.
			If IsDBNull(dtrCallDetails("ReceivedBy")) = False Then

				intReceivedByID = CInt(dtrCallDetails("ReceivedBy"))

				If IsDBNull(dtrCallDetails("ReceivedByTitle")) = False Then

					strReceivedBy = CStr(dtrCallDetails("ReceivedByTitle"))

				Else

					strReceivedBy = ""

				End If

			Else

				intReceivedByID = 0
				strReceivedBy = ""

			End If

			If IsDBNull(dtrCallDetails("SolutionTypeID")) = False Then

				intSolutionTypeID = CInt(dtrCallDetails("SolutionTypeID"))

				If IsDBNull(dtrCallDetails("SolutionTypeText")) = False Then

					strSolutionType = CStr(dtrCallDetails("SolutionTypeText"))

				Else

					strSolutionType = ""

				End If

			Else

				intSolutionTypeID = 0
				strSolutionType = ""

			End If

			If IsDBNull(dtrCallDetails("PriorityID")) = False Then

				intPriorityID = CInt(dtrCallDetails("PriorityID"))

			Else

				intPriorityID = 0

			End If

			' A status ID with no match in tbl_CallStatus still loads the ID but leaves
			' strCallStatus empty.
			If IsDBNull(dtrCallDetails("CallStatusID")) = False Then

				intCallStatusID = CInt(dtrCallDetails("CallStatusID"))

				If IsDBNull(dtrCallDetails("CallStatusTitle")) = False Then

					strCallStatus = CStr(dtrCallDetails("CallStatusTitle"))

				Else

					strCallStatus = ""

				End If

			Else

				intCallStatusID = 0
				strCallStatus = ""

			End If

			If IsDBNull(dtrCallDetails("QueueID")) = False Then

				intQueueID = CInt(dtrCallDetails("QueueID"))

				If IsDBNull(dtrCallDetails("QueueName")) = False Then

					strQueueName = CStr(dtrCallDetails("QueueName"))

				Else

					strQueueName = ""

				End If

			Else

				intQueueID = 0
				strQueueName = ""

			End If

			' The GroupID column fills intSkillGroupID, and GroupName fills strSkillGroupName.
			If IsDBNull(dtrCallDetails("GroupID")) = False Then

				intSkillGroupID = CInt(dtrCallDetails("GroupID"))

				If IsDBNull(dtrCallDetails("GroupName")) = False Then

					strSkillGroupName = CStr(dtrCallDetails("GroupName"))

				Else

					strSkillGroupName = ""

				End If

			Else

				intSkillGroupID = 0
				strSkillGroupName = ""

			End If

			' Owner fields come from three separate subqueries on tbl_Users. A UserID with no user
			' row gives empty names, a single-space full name and an empty email.
			If IsDBNull(dtrCallDetails("UserID")) = False Then

				intUserID = CInt(dtrCallDetails("UserID"))

				If IsDBNull(dtrCallDetails("OwnerFirstName")) = False Then

					strUserFirstName = CStr(dtrCallDetails("OwnerFirstName"))

				Else

					strUserFirstName = ""

				End If

				If IsDBNull(dtrCallDetails("OwnerLastName")) = False Then

					strUserLastName = CStr(dtrCallDetails("OwnerLastName"))

				Else

					strUserLastName = ""

				End If

				If IsDBNull(dtrCallDetails("OwnerEmail")) = False Then

					strUserEmail = CStr(dtrCallDetails("OwnerEmail"))

				Else

					strUserEmail = ""

				End If

				strUserFullName = strUserFirstName & " " & strUserLastName

			Else

				intUserID = 0
				strUserFirstName = ""
				strUserLastName = ""
				strUserFullName = ""
				strUserEmail = ""

			End If

			' The three keys follow the nested ID-then-text pattern, each against its own key
			' table.
			If IsDBNull(dtrCallDetails("Key1")) = False Then

				intKey1 = CInt(dtrCallDetails("Key1"))

				If IsDBNull(dtrCallDetails("PrimaryKey")) = False Then

					strKey1Text = CStr(dtrCallDetails("PrimaryKey"))

				Else

					strKey1Text = ""

				End If

			Else

				intKey1 = 0
				strKey1Text = ""

			End If

			If IsDBNull(dtrCallDetails("Key2")) = False Then

				intKey2 = CInt(dtrCallDetails("Key2"))

				If IsDBNull(dtrCallDetails("SecondaryKey")) = False Then

					strKey2Text = CStr(dtrCallDetails("SecondaryKey"))

				Else

					strKey2Text = ""

				End If

			Else

				intKey2 = 0
				strKey2Text = ""

			End If

			If IsDBNull(dtrCallDetails("Key3")) = False Then

				intKey3 = CInt(dtrCallDetails("Key3"))

				If IsDBNull(dtrCallDetails("TertiaryKey")) = False Then

					strKey3Text = CStr(dtrCallDetails("TertiaryKey"))

				Else

					strKey3Text = ""

				End If

			Else

				intKey3 = 0
				strKey3Text = ""

			End If

			' These eight IDs are read apart from their text, which is read further down. A NULL
			' ID also makes its subquery NULL, so the text ends up empty either way.
			If IsDBNull(dtrCallDetails("RiskID")) = False Then

				intRiskID = CInt(dtrCallDetails("RiskID"))

			Else

				intRiskID = 0

			End If

			If IsDBNull(dtrCallDetails("ProductTypeID")) = False Then

				intProductTypeID = CInt(dtrCallDetails("ProductTypeID"))

			Else

				intProductTypeID = 0

			End If

			If IsDBNull(dtrCallDetails("ProductID")) = False Then

				intProductID = CInt(dtrCallDetails("ProductID"))

			Else

				intProductID = 0

			End If

			If IsDBNull(dtrCallDetails("ImpactID")) = False Then

				intImpactID = CInt(dtrCallDetails("ImpactID"))

			Else

				intImpactID = 0

			End If

			If IsDBNull(dtrCallDetails("UrgencyID")) = False Then

				intUrgencyID = CInt(dtrCallDetails("UrgencyID"))

			Else

				intUrgencyID = 0

			End If

			If IsDBNull(dtrCallDetails("ServiceAreaID")) = False Then

				intServiceAreaID = CInt(dtrCallDetails("ServiceAreaID"))

			Else

				intServiceAreaID = 0

			End If

			If IsDBNull(dtrCallDetails("SymptomCodeID")) = False Then

				intSymptomCodeID = CInt(dtrCallDetails("SymptomCodeID"))

			Else

				intSymptomCodeID = 0

			End If

			If IsDBNull(dtrCallDetails("CauseCodeID")) = False Then

				intCauseCodeID = CInt(dtrCallDetails("CauseCodeID"))

			Else

				intCauseCodeID = 0

			End If

			' The stored value is loaded as is; SetCallDetails recomputes it rather than reusing
			' this field.
			If IsDBNull(dtrCallDetails("SysReplication")) = False Then

				intSysReplication = CInt(dtrCallDetails("SysReplication"))

			Else

				intSysReplication = 0

			End If

			If IsDBNull(dtrCallDetails("CallLocked")) = False Then

				intCallLocked = CInt(dtrCallDetails("CallLocked"))

			Else

				intCallLocked = 0

			End If

			' The contact and requester columns are copied one to one, with NULL becoming 0 or an
			' empty string.
			If IsDBNull(dtrCallDetails("CompanyID")) = False Then

				intCompanyID = CInt(dtrCallDetails("CompanyID"))

			Else

				intCompanyID = 0

			End If


			If IsDBNull(dtrCallDetails("ContactID")) = False Then

				intContactID = CInt(dtrCallDetails("ContactID"))

			Else

				intContactID = 0

			End If

			If IsDBNull(dtrCallDetails("CompanyIDGUID")) = False Then

				strCompanyIDGUID = CStr(dtrCallDetails("CompanyIDGUID"))

			Else

				strCompanyIDGUID = ""

			End If

			If IsDBNull(dtrCallDetails("ContactIDGUID")) = False Then

				strContactIDGUID = CStr(dtrCallDetails("ContactIDGUID"))

			Else

				strContactIDGUID = ""

			End If

			If IsDBNull(dtrCallDetails("CompanyName")) = False Then

				strCompanyName = CStr(dtrCallDetails("CompanyName"))

			Else

				strCompanyName = ""

			End If

			If IsDBNull(dtrCallDetails("JobTitle")) = False Then

				strJobTitle = CStr(dtrCallDetails("JobTitle"))

			Else

				strJobTitle = ""

			End If

			If IsDBNull(dtrCallDetails("FirstName")) = False Then

				strFirstName = CStr(dtrCallDetails("FirstName"))

			Else

				strFirstName = ""

			End If

			If IsDBNull(dtrCallDetails("LastName")) = False Then

				strLastName = CStr(dtrCallDetails("LastName"))

			Else

				strLastName = ""

			End If

			If IsDBNull(dtrCallDetails("Email")) = False Then

				strEmail = CStr(dtrCallDetails("Email"))

			Else

				strEmail = ""

			End If

			If IsDBNull(dtrCallDetails("Username")) = False Then

				strUsername = CStr(dtrCallDetails("Username"))

			Else

				strUsername = ""

			End If

			If IsDBNull(dtrCallDetails("Phone")) = False Then

				strPhone = CStr(dtrCallDetails("Phone"))

			Else

				strPhone = ""

			End If

			If IsDBNull(dtrCallDetails("Division")) = False Then

				strDivision = CStr(dtrCallDetails("Division"))

			Else

				strDivision = ""

			End If

			If IsDBNull(dtrCallDetails("Department")) = False Then

				strDepartment = CStr(dtrCallDetails("Department"))

			Else

				strDepartment = ""

			End If

			If IsDBNull(dtrCallDetails("Location")) = False Then

				strLocation = CStr(dtrCallDetails("Location"))

			Else

				strLocation = ""

			End If

			If IsDBNull(dtrCallDetails("Computer")) = False Then

				strComputer = CStr(dtrCallDetails("Computer"))

			Else

				strComputer = ""

			End If

			If IsDBNull(dtrCallDetails("ReqCompanyID")) = False Then

				intReqCompanyID = CInt(dtrCallDetails("ReqCompanyID"))

			Else

				intReqCompanyID = 0

			End If

			If IsDBNull(dtrCallDetails("ReqContactID")) = False Then

				intReqContactID = CInt(dtrCallDetails("ReqContactID"))

			Else

				intReqContactID = 0

			End If

			If IsDBNull(dtrCallDetails("ReqCompanyIDGUID")) = False Then

				strReqCompanyIDGUID = CStr(dtrCallDetails("ReqCompanyIDGUID"))

			Else

				strReqCompanyIDGUID = ""

			End If

			If IsDBNull(dtrCallDetails("ReqContactIDGUID")) = False Then

				strReqContactIDGUID = CStr(dtrCallDetails("ReqContactIDGUID"))

			Else

				strReqContactIDGUID = ""

			End If

			If IsDBNull(dtrCallDetails("ReqCompanyName")) = False Then

				strReqCompanyName = CStr(dtrCallDetails("ReqCompanyName"))

			Else

				strReqCompanyName = ""

			End If

			If IsDBNull(dtrCallDetails("ReqJobTitle")) = False Then

				strReqJobTitle = CStr(dtrCallDetails("ReqJobTitle"))

			Else

				strReqJobTitle = ""

			End If

			If IsDBNull(dtrCallDetails("ReqFirstName")) = False Then

				strReqFirstName = CStr(dtrCallDetails("ReqFirstName"))

			Else

				strReqFirstName = ""

			End If

			If IsDBNull(dtrCallDetails("ReqLastName")) = False Then

				strReqLastName = CStr(dtrCallDetails("ReqLastName"))

			Else

				strReqLastName = ""

			End If

			If IsDBNull(dtrCallDetails("ReqEmail")) = False Then

				strReqEmail = CStr(dtrCallDetails("ReqEmail"))

			Else

				strReqEmail = ""

			End If

			If IsDBNull(dtrCallDetails("ReqUsername")) = False Then

				strReqUsername = CStr(dtrCallDetails("ReqUsername"))

			Else

				strReqUsername = ""

			End If

			If IsDBNull(dtrCallDetails("ReqPhone")) = False Then

				strReqPhone = CStr(dtrCallDetails("ReqPhone"))

			Else

				strReqPhone = ""

			End If

			If IsDBNull(dtrCallDetails("ReqDivision")) = False Then

				strReqDivision = CStr(dtrCallDetails("ReqDivision"))

			Else

				strReqDivision = ""

			End If

			If IsDBNull(dtrCallDetails("ReqDepartment")) = False Then

				strReqDepartment = CStr(dtrCallDetails("ReqDepartment"))

			Else

				strReqDepartment = ""

			End If

			If IsDBNull(dtrCallDetails("ReqLocation")) = False Then

				strReqLocation = CStr(dtrCallDetails("ReqLocation"))

			Else

				strReqLocation = ""

			End If

			If IsDBNull(dtrCallDetails("ReqComputer")) = False Then

				strReqComputer = CStr(dtrCallDetails("ReqComputer"))

			Else

				strReqComputer = ""

			End If

			' CBool turns any nonzero stored value into True and zero into False.
			If IsDBNull(dtrCallDetails("EmailNotification")) = False Then

				blnEmailNotification = CBool(dtrCallDetails("EmailNotification"))

			Else

				blnEmailNotification = False

			End If

			If IsDBNull(dtrCallDetails("ClosedOnCall")) = False Then

				blnClosedOnCall = CBool(dtrCallDetails("ClosedOnCall"))

			Else

				blnClosedOnCall = False

			End If

			If IsDBNull(dtrCallDetails("DueDateNotification")) = False Then

				blnDueDateNotification = CBool(dtrCallDetails("DueDateNotification"))

			Else

				blnDueDateNotification = False

			End If

			If IsDBNull(dtrCallDetails("EstSolDateNotification")) = False Then

				blnEstSolDateNotification = CBool(dtrCallDetails("EstSolDateNotification"))

			Else

				blnEstSolDateNotification = False

			End If

			If IsDBNull(dtrCallDetails("OpenNotificationOnLog")) = False Then

				blnOpenNotificationOnLog = CBool(dtrCallDetails("OpenNotificationOnLog"))

			Else

				blnOpenNotificationOnLog = False

			End If

			If IsDBNull(dtrCallDetails("CloseNotificationOnLog")) = False Then

				blnCloseNotificationOnLog = CBool(dtrCallDetails("CloseNotificationOnLog"))

			Else

				blnCloseNotificationOnLog = False

			End If

			' Text for the eight classification IDs, read whether or not the ID was NULL.
			If IsDBNull(dtrCallDetails("Risk")) = False Then

				strRisk = CStr(dtrCallDetails("Risk"))

			Else

				strRisk = String.Empty

			End If

			If IsDBNull(dtrCallDetails("ProductType")) = False Then

				strProductType = CStr(dtrCallDetails("ProductType"))

			Else

				strProductType = String.Empty

			End If

			If IsDBNull(dtrCallDetails("Product")) = False Then

				strProduct = CStr(dtrCallDetails("Product"))

			Else

				strProduct = String.Empty

			End If

			If IsDBNull(dtrCallDetails("Impact")) = False Then

				strImpact = CStr(dtrCallDetails("Impact"))

			Else

				strImpact = String.Empty

			End If

			If IsDBNull(dtrCallDetails("Urgency")) = False Then

				strUrgency = CStr(dtrCallDetails("Urgency"))

			Else

				strUrgency = String.Empty

			End If

			If IsDBNull(dtrCallDetails("ServiceArea")) = False Then

				strServiceArea = CStr(dtrCallDetails("ServiceArea"))

			Else

				strServiceArea = String.Empty

			End If

			If IsDBNull(dtrCallDetails("SymptomCode")) = False Then

				strSymptomCode = CStr(dtrCallDetails("SymptomCode"))

			Else

				strSymptomCode = String.Empty

			End If

			If IsDBNull(dtrCallDetails("CauseCode")) = False Then

				strCauseCode = CStr(dtrCallDetails("CauseCode"))

			Else

				strCauseCode = String.Empty

			End If

		End If

		' Reached on both the found and the not-found path, so the reader is closed before the
		' method returns normally.
		dtrCallDetails.Close()
		dtrCallDetails = Nothing

		Exit Function

	End Function


	''' <summary>
	''' Chooses INSERT or UPDATE by counting rows with the current CallID. A new call also gets a
	''' tbl_CallEscalations row. Returns True when the last statement run affected at least one row.
	''' Database errors are not caught and reach the caller.
	''' </summary>
	Public Function SetCallDetails() As Boolean

		'Variables
		Dim strFields As String
		Dim strData, strSQLString As String
		' lngNumRecs holds the row count for CallID, and lngRows holds the affected-row count of
		' the most recent ExecuteNonQuery.
		Dim lngRows, lngNumRecs As Integer

		Dim blnNewCall As Boolean
		' Will hold 2 ^ SiteID. The ^ operator yields a Double, which CInt converts: SiteID 0
		' gives 1, 3 gives 8 and 10 gives 1024. The same value goes into SysReplication on the
		' call row and the escalation row.
		Dim intSiteIDValue As Integer

		'Set return status
		SetCallDetails = False
		' A provisional value; the row count below always sets it again.
		blnNewCall = True

		'DB replication info
		intSiteIDValue = CInt(2 ^ intSiteID)

		'Connection string must be set
		Dim dbSetCallDetails As New SqlDatabase(strConnectionString)
		Dim dtrSetCallDetails As SqlDataReader

		'See if it's an existing call
		strSQLString = "SELECT COUNT(CallID) AS NumRec FROM tbl_Calls WHERE CallID = " & intCallID.ToString
		' COUNT returns one row even when nothing matches, so Read normally succeeds and NumRec is
		' 0 for an unknown CallID.
		dtrSetCallDetails = CType(dbSetCallDetails.ExecuteReader(CommandType.Text, strSQLString), SqlDataReader)
		' Stays 0 if Read fails, which then counts as a new call.
		lngNumRecs = 0

		If dtrSetCallDetails.Read = True Then

			lngNumRecs = CInt(dtrSetCallDetails("NumRec"))

		End If

		' A count of 0 means insert. Any other count means update, and the UPDATE would change
		' every row with this CallID.
		If lngNumRecs = 0 Then
			'New Call
			blnNewCall = True
		Else
			'Existing Call
			blnNewCall = False
		End If

		' The reader is closed before the INSERT or UPDATE runs on the same SqlDatabase.
		dtrSetCallDetails.Close()
		dtrSetCallDetails = Nothing

		If blnNewCall = True Then

			' The column order here must match the value order built in strData exactly. Adding a
			' column means adding a value at the same position below.
			strFields = "(" _
			& "CallID, " _
			& "CallPID, " _
			& "SiteID, " _
			& "SysReplication, " _
			& "HDUserID, " _
			& "DateEntered, " _
			& "LastUpdated, " _
			& "Closed, " _
			& "PerformedOn, " _
			& "ResUserID, " _
			& "ClosureTypeID, " _
			& "ElapsedTime, " _
			& "CallType, " _
			& "ReceivedBy, " _
			& "CallStatusID, " _
			& "Subject, " _
			& "Description, " _
			& "SolutionTypeID, " _
			& "Solution, " _
			& "PriorityID, " _
			& "Key1, " _
			& "Key2, " _
			& "Key3, " _
			& "RiskID, " _
			& "ProductTypeID, " _
			& "ProductID, " _
			& "ImpactID, " _
			& "UrgencyID, " _
			& "ServiceAreaID, " _
			& "SymptomCodeID, " _
			& "CauseCodeID, " _
			& "DueDate, " _
			& "EstSolDate, " _
			& "QueueID, " _
			& "GroupID, " _
			& "UserID, " _
			& "CompanyID, " _
			& "ContactID, " _
			& "CompanyIDGUID, " _
			& "ContactIDGUID, " _
			& "CompanyName, " _
			& "JobTitle, " _
			& "FirstName, " _
			& "LastName, " _
			& "Email, " _
			& "Username, " _
			& "Phone, " _
			& "Division, " _
			& "Department, " _
			& "Location, " _
			& "Computer, " _
			& "ReqCompanyID, " _
			& "ReqContactID, " _
			& "ReqCompanyIDGUID, " _
			& "ReqContactIDGUID, " _
			& "ReqCompanyName, " _
			& "ReqJobTitle, " _
			& "ReqFirstName, " _
			& "ReqLastName, " _
			& "ReqEmail, " _
			& "ReqUsername, " _
			& "ReqPhone, " _
			& "ReqDivision, " _
			& "ReqDepartment, " _
			& "ReqLocation, " _
			& "ReqComputer, " _
			& "Notification, " _
			& "EmailNotification, " _
			& "ClosedOnCall, " _
			& "OpenNotificationOnLog, " _
			& "CloseNotificationOnLog, " _
			& "CallLocked" _
			& ")"

			' DateEntered and LastUpdated both get the current local time, ignoring
			' datDateEntered. Invariant culture keeps the text free of the thread's culture
			' settings. The unseparated year-month-day form followed by 24-hour time is read by
			' SQL Server the same way under any language or date-format setting.
			strData = "(" _
			& intCallID.ToString & ", " _
			& intCallPID.ToString & ", " _
			& intSiteID.ToString & ", " _
			& intSiteIDValue.ToString & ", " _
			& HDUserID.ToString & ", '" _
			& Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', '" _
			& Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "

			' The default DateTime is written as an unquoted NULL. Any other value is written as a
			' quoted literal in the same format.
			If datClosed = New DateTime Then

				strData = strData & "NULL, "

			Else

				strData = strData & "'" & datClosed.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "

			End If

			If datPerformedOn = New DateTime Then

				strData = strData & "NULL, "

			Else

				strData = strData & "'" & datPerformedOn.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "

			End If

			' Replace doubles each single quote so the text stays inside its literal: it's becomes
			' N'it''s'. The N prefix makes each literal Unicode, so non-ASCII characters survive.
			strData = strData & intResUserID.ToString & ", " _
			& intClosureTypeID.ToString & ", " _
			& intElapsedTime.ToString & ", " _
			& intCallTypeID.ToString & ", " _
			& intReceivedByID.ToString & ", " _
			& intCallStatusID.ToString & ", " _
			& "N'" & Replace(strProblem, "'", "''") & "', " _
			& "N'" & Replace(strDescription, "'", "''") & "', " _
			& intSolutionTypeID.ToString & ", " _
			& "N'" & Replace(strSolution, "'", "''") & "', " _
			& intPriorityID.ToString & ", " _
			& intKey1.ToString & ", " _
			& intKey2.ToString & ", " _
			& intKey3.ToString & ", " _
			& intRiskID.ToString & ", " _
			& intProductTypeID.ToString & ", " _
			& intProductID.ToString & ", " _
			& intImpactID.ToString & ", " _
			& intUrgencyID.ToString & ", " _
			& intServiceAreaID.ToString & ", " _
			& intSymptomCodeID.ToString & ", " _
			& intCauseCodeID.ToString & ", "

			' The due and estimated-solution dates use the same NULL rule as Closed and
			' PerformedOn.
			If datDueDate = New DateTime Then

				strData = strData & "NULL, "

			Else

				strData = strData & "'" & datDueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "

			End If

			If datEstSolDate = New DateTime Then

				strData = strData & "NULL, "

			Else

				strData = strData & "'" & datEstSolDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "

			End If

			' After the dates come queue, group and owner IDs, then the contact and requester
			' blocks. The GUID values are not given the N prefix.
			strData = strData & intQueueID.ToString & ", " _
			& intSkillGroupID.ToString & ", " _
			& intUserID.ToString & ", " _
			& intCompanyID.ToString & ", " _
			& intContactID.ToString & ", " _
			& "'" & Replace(strCompanyIDGUID, "'", "''") & "', " _
			& "'" & Replace(strContactIDGUID, "'", "''") & "', " _
			& "N'" & Replace(strCompanyName, "'", "''") & "', " _
			& "N'" & Replace(strJobTitle, "'", "''") & "', " _
			& "N'" & Replace(strFirstName, "'", "''") & "', " _
			& "N'" & Replace(strLastName, "'", "''") & "', " _
			& "N'" & Replace(strEmail, "'", "''") & "', " _
			& "N'" & Replace(strUsername, "'", "''") & "', " _
			& "N'" & Replace(strPhone, "'", "''") & "', " _
			& "N'" & Replace(strDivision, "'", "''") & "', " _
			& "N'" & Replace(strDepartment, "'", "''") & "', " _
			& "N'" & Replace(strLocation, "'", "''") & "', " _
			& "N'" & Replace(strComputer, "'", "''") & "', " _
			& intReqCompanyID.ToString & ", " _
			& intReqContactID.ToString & ", " _
			& "'" & Replace(strReqCompanyIDGUID, "'", "''") & "', " _
			& "'" & Replace(strReqContactIDGUID, "'", "''") & "', " _
			& "N'" & Replace(strReqCompanyName, "'", "''") & "', " _
			& "N'" & Replace(strReqJobTitle, "'", "''") & "', " _
			& "N'" & Replace(strReqFirstName, "'", "''") & "', " _
			& "N'" & Replace(strReqLastName, "'", "''") & "', " _
			& "N'" & Replace(strReqEmail, "'", "''") & "', " _
			& "N'" & Replace(strReqUsername, "'", "''") & "', " _
			& "N'" & Replace(strReqPhone, "'", "''") & "', " _
			& "N'" & Replace(strReqDivision, "'", "''") & "', " _
			& "N'" & Replace(strReqDepartment, "'", "''") & "', " _
			& "N'" & Replace(strReqLocation, "'", "''") & "', " _
			& "N'" & Replace(strReqComputer, "'", "''") & "', " _
			& "1, 0"

			' The literal "1, 0" just above fills Notification and EmailNotification. These three
			' branches fill ClosedOnCall, OpenNotificationOnLog and CloseNotificationOnLog with 1
			' or 0, each with a leading comma.
			If blnClosedOnCall = True Then
				strData = strData & ",1 "
			Else
				strData = strData & ",0 "
			End If

			If blnOpenNotificationOnLog = True Then
				strData = strData & ",1 "
			Else
				strData = strData & ",0 "
			End If

			If blnCloseNotificationOnLog = True Then
				strData = strData & ",1 "
			Else
				strData = strData & ",0 "
			End If

			' The final 0 fills CallLocked and closes the value list.
			strData = strData & ",0)"

			strSQLString = "INSERT INTO tbl_Calls " & strFields & " VALUES " & strData

		Else

			' The UPDATE writes only this set of columns. CallPID, SiteID, HDUserID, DateEntered,
			' Closed, PerformedOn, ResUserID, ClosureTypeID, ElapsedTime, SolutionTypeID, and the
			' notification and lock flags keep their stored values. SysReplication is reset to 2 ^
			' SiteID on every save.
			strSQLString = "UPDATE tbl_Calls SET " _
			& "SysReplication = " & intSiteIDValue.ToString & ", " _
			& "LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " _
			& "CallType = " & intCallTypeID.ToString & ", " _
			& "ReceivedBy = " & intReceivedByID.ToString & ", " _
			& "CallStatusID = " & intCallStatusID.ToString & ", " _
			& "Subject = N'" & Replace(strProblem, "'", "''") & "', " _
			& "Description = N'" & Replace(strDescription, "'", "''") & "', " _
			& "Solution = N'" & Replace(strSolution, "'", "''") & "', " _
			& "PriorityID = " & intPriorityID.ToString & ", " _
			& "Key1 = " & intKey1.ToString & ", " _
			& "Key2 = " & intKey2.ToString & ", " _
			& "Key3 = " & intKey3.ToString & ", " _
			& "RiskID = " & intRiskID.ToString & ", " _
			& "ProductTypeID = " & intProductTypeID.ToString & ", " _
			& "ProductID = " & intProductID.ToString & ", " _
			& "ImpactID = " & intImpactID.ToString & ", " _
			& "UrgencyID = " & intUrgencyID.ToString & ", " _
			& "ServiceAreaID = " & intServiceAreaID.ToString & ", " _
			& "SymptomCodeID = " & intSymptomCodeID.ToString & ", " _
			& "CauseCodeID = " & intCauseCodeID.ToString & ", "

			' Same rule as the INSERT: the default date clears the column to NULL.
			If datDueDate = New DateTime Then

				strSQLString = strSQLString & "DueDate = NULL, "

			Else

				strSQLString = strSQLString & "DueDate = '" & datDueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "

			End If

			If datEstSolDate = New DateTime Then

				strSQLString = strSQLString & "EstSolDate = NULL, "

			Else

				strSQLString = strSQLString & "EstSolDate = '" & datEstSolDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "

			End If

			' The last assignment ends without a comma so the WHERE clause follows a valid SET
			' list.
			strSQLString = strSQLString & "QueueID = " & intQueueID.ToString & ", " _
			& "GroupID = " & intSkillGroupID.ToString & ", " _
			& "UserID = " & intUserID.ToString & ", " _
			& "CompanyID = " & intCompanyID.ToString & ", " _
			& "ContactID = " & intContactID.ToString & ", " _
			& "CompanyIDGUID = '" & Replace(strCompanyIDGUID, "'", "''") & "', " _
			& "ContactIDGUID = '" & Replace(strContactIDGUID, "'", "''") & "', " _
			& "CompanyName = N'" & Replace(strCompanyName, "'", "''") & "', " _
			& "JobTitle = N'" & Replace(strJobTitle, "'", "''") & "', " _
			& "FirstName = N'" & Replace(strFirstName, "'", "''") & "', " _
			& "LastName = N'" & Replace(strLastName, "'", "''") & "', " _
			& "Email = N'" & Replace(strEmail, "'", "''") & "', " _
			& "Username = N'" & Replace(strUsername, "'", "''") & "', " _
			& "Phone = N'" & Replace(strPhone, "'", "''") & "', " _
			& "Division = N'" & Replace(strDivision, "'", "''") & "', " _
			& "Department = N'" & Replace(strDepartment, "'", "''") & "', " _
			& "Location = N'" & Replace(strLocation, "'", "''") & "', " _
			& "Computer = N'" & Replace(strComputer, "'", "''") & "', " _
			& "ReqCompanyID = " & intReqCompanyID.ToString & ", " _
			& "ReqContactID = " & intReqContactID.ToString & ", " _
			& "ReqCompanyIDGUID = '" & Replace(strReqCompanyIDGUID, "'", "''") & "', " _
			& "ReqContactIDGUID = '" & Replace(strReqContactIDGUID, "'", "''") & "', " _
			& "ReqCompanyName = N'" & Replace(strReqCompanyName, "'", "''") & "', " _
			& "ReqJobTitle = N'" & Replace(strReqJobTitle, "'", "''") & "', " _
			& "ReqFirstName = N'" & Replace(strReqFirstName, "'", "''") & "', " _
			& "ReqLastName = N'" & Replace(strReqLastName, "'", "''") & "', " _
			& "ReqEmail = N'" & Replace(strReqEmail, "'", "''") & "', " _
			& "ReqUsername = N'" & Replace(strReqUsername, "'", "''") & "', " _
			& "ReqPhone = N'" & Replace(strReqPhone, "'", "''") & "', " _
			& "ReqDivision = N'" & Replace(strReqDivision, "'", "''") & "', " _
			& "ReqDepartment = N'" & Replace(strReqDepartment, "'", "''") & "', " _
			& "ReqLocation = N'" & Replace(strReqLocation, "'", "''") & "', " _
			& "ReqComputer = N'" & Replace(strReqComputer, "'", "''") & "' " _
			& "WHERE CallID = " & intCallID.ToString

		End If

		lngRows = 0
		' ExecuteNonQuery returns the number of rows the INSERT or UPDATE affected.
		lngRows = dbSetCallDetails.ExecuteNonQuery(CommandType.Text, strSQLString)

		' Only a newly inserted call gets an escalation row; updates never touch
		' tbl_CallEscalations.
		If blnNewCall = True Then


			' Ten trigger columns are listed between SiteID and SysReplication, and each is
			' inserted as NULL below.
			strFields = "(" _
			& "CallID, " _
			& "SiteID, " _
			& "Trigger1, " _
			& "Trigger2, " _
			& "Trigger3, " _
			& "Trigger4, " _
			& "Trigger5, " _
			& "Trigger6, " _
			& "Trigger7, " _
			& "Trigger8, " _
			& "Trigger9, " _
			& "Trigger10, " _
			& "SysReplication" _
			& ")"

			' The escalation row takes the same 2 ^ SiteID SysReplication value written to
			' the call row just before, so the two rows carry the same value.
			strData = "(" _
			& intCallID.ToString & ", " _
			& intSiteID.ToString & ", " _
			& "NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, " _
			& intSiteIDValue.ToString _
			& ")"

			strSQLString = "INSERT INTO tbl_CallEscalations " & strFields & " VALUES " & strData
			lngRows = 0
			' Overwrites the call INSERT's row count, so the result below reflects the escalation
			' insert for a new call.
			lngRows = dbSetCallDetails.ExecuteNonQuery(CommandType.Text, strSQLString)

		End If

		' For an update, 0 rows means no row matched CallID, and the method returns False. For a
		' new call, True depends on the escalation insert adding its row.
		If lngRows <> 0 Then

			SetCallDetails = True

		End If


		' Drops this method's reference to the SqlDatabase; the class keeps no database object
		' between calls.
		dbSetCallDetails = Nothing

	End Function

End Class
