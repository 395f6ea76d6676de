Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Math

''' <summary>
''' Holds one tbl_Problems row as properties and moves it between the database and callers.
''' GetProblemDetails reads the row keyed by ProblemID into the fields and resolves lookup IDs to
''' display text with scalar subqueries. SetProblemDetails counts rows with that ID and then either
''' inserts the problem plus a tbl_ProblemEscalations row, or updates the editable columns.
''' ConnectionString and ProblemID are shared state that every database method reads, so both must
''' be set first. GenerateAuditLogs compares two instances and logs each changed field, using the
''' Get...ByID lookups to name changed IDs.
''' </summary>
Public Class ProblemDetails

    ''' <summary>
    ''' Every database method passes this to a new SqlDatabase. It must therefore be set before
    ''' GetProblemDetails, SetProblemDetails, ResetProblemEscalationTriggerStatus or any Get...ByID
    ''' lookup runs. Clear does not touch it, so a cleared instance can go on working against the
    ''' same database.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' intProblemID is the key that every query in this class filters on. intSiteID feeds the
    ''' power-of-two SysReplication value that is computed on save. These integer IDs hold 0 after a
    ''' NULL column or after Clear, so throughout the class 0 also means "not set", including in the
    ''' audit comparisons.
    ''' </summary>
    Private intProblemID, intProblemPID, intSiteID, intResUserID, intClosureTypeID, intElapsedTime, intHotNewsID, intNotification, intSysReplication, intHDUserID As Integer
    ''' <summary>
    ''' Filled only when HDUserID is not NULL, from the HDFirstName and HDLastName subqueries
    ''' against tbl_Users. SetProblemDetails never writes these names back; they exist for display.
    ''' </summary>
    Private strHDUserFirstName, strHDUserLastName As String
    ''' <summary>
    ''' GetProblemDetails builds this as first name, one space and last name. A help desk user whose
    ''' names are both NULL therefore gets a single space rather than an empty string.
    ''' </summary>
    Private strHDUserFullName As String
    ''' <summary>
    ''' Stored in the Solution column. On save it is sent as a Unicode literal with its single
    ''' quotes doubled.
    ''' </summary>
    Private strSolution As String
    ''' <summary>
    ''' Foreign keys into lookup tables. Each ID has a display string declared below, which
    ''' GetProblemDetails fills from a subquery; on save only these IDs are written, never the
    ''' texts. Key1, Key2 and Key3 point at tbl_PrimaryKeys, tbl_SecondaryKeys and tbl_TertiaryKeys
    ''' in that order.
    ''' </summary>
    Private intProblemTypeID, intReceivedByID, intPriorityID, intSolutionTypeID, intProblemStatusID, intKey1, intKey2, intKey3, intRiskID, intUrgencyID, intServiceAreaID, intProductTypeID, intProductID, intImpactID, intSymptomCodeID, intCauseCodeID As Integer
    Private strClosureType As String
    ''' <summary>
    ''' Display texts for the IDs above, loaded but never saved. An empty value means either that
    ''' the ID column was NULL or that the lookup row had no text, because GetProblemDetails maps
    ''' both cases to String.Empty.
    ''' </summary>
    Private strKey1Text, strKey2Text, strKey3Text, strRisk, strUrgency, strServiceArea, strProductType, strProduct, strImpact, strSymptomCode, strCauseCode As String
    ''' <summary>
    ''' intSkillGroupID is read from and written to the GroupID column. intUserID is the UserID
    ''' column, whose names and email arrive through the OwnerFirstName, OwnerLastName and
    ''' OwnerEmail subqueries.
    ''' </summary>
    Private intQueueID, intSkillGroupID, intUserID As Integer
    ''' <summary>
    ''' Texts resolved by GetProblemDetails for the queue, group and user IDs. GenerateAuditLogs may
    ''' overwrite QueueName, SkillGroupName and UserFullName on the snapshots it is given, replacing
    ''' them with freshly looked-up names.
    ''' </summary>
    Private strQueueName, strSkillGroupName, strUserFirstName, strUserLastName, strUserFullName, strUserEmail As String
    ''' <summary>
    ''' strProblem maps to the Subject column. strProblemType, strReceivedBy and strSolutionType are
    ''' lookup texts that are loaded but not saved.
    ''' </summary>
    Private strProblem, strDescription, strProblemType, strReceivedBy, strSolutionType As String
    Private strProblemStatus As String
    ''' <summary>
    ''' DateTime.MinValue is the "no date" sentinel. GetProblemDetails stores it for a NULL column,
    ''' and SetProblemDetails turns it back into SQL NULL for every date it writes, so a missing
    ''' date survives a load and save round trip as NULL.
    ''' </summary>
    Private datDateEntered, datLastUpdated, datClosed, datPerformedOn, datDueDate, datEstSolDate, datDateStarted As DateTime
    Private intCompanyID, intContactID As Integer
    ''' <summary>
    ''' Primary requestor data kept as plain columns on the problem row, with no lookups involved.
    ''' On save the two GUID strings go out as plain quoted literals, while the other texts use the
    ''' N prefix.
    ''' </summary>
    Private strCompanyIDGUID, strContactIDGUID, strCompanyName, strJobTitle, strFirstName, strLastName, strEmail, strUsername, strPhone, strDivision, strDepartment, strLocation, strComputer As String
    Private intReqCompanyID, intReqContactID As Integer
    ''' <summary>
    ''' Requestor data of the same shape for a second person. GenerateAuditLogs reports changes to
    ''' these values as the Secondary Requestor.
    ''' </summary>
    Private strReqCompanyIDGUID, strReqContactIDGUID, strReqCompanyName, strReqJobTitle, strReqFirstName, strReqLastName, strReqEmail, strReqUsername, strReqPhone, strReqDivision, strReqDepartment, strReqLocation, strReqComputer As String
    Private strBusinessImpactAnalysis As String
    Private strBusinessProductivityLoss As String
    Private strTechnicalResources As String
    ''' <summary>
    ''' The known-error flag is converted for SQL through DBTools.DBBoolean when saved, and the date
    ''' follows the MinValue-as-NULL rule.
    ''' </summary>
    Private blnRootCauseKnownError As Boolean
    Private datRootCauseDateDetermined As DateTime
    Private intRootCauseDeterminedByID As Integer
    ''' <summary>
    ''' GetProblemDetails neither reads this nor does SetProblemDetails save it. Only
    ''' GenerateAuditLogs fills it, through GetUserFullNameByID, when the determining user changes.
    ''' </summary>
    Private strRootCauseDeterminedByFullName As String
    Private intRootCauseTimeSpent As Integer
    Private intRootCauseCodeID As Integer
    ''' <summary>
    ''' Like the name above, this is filled only during audit logging, by GetRootCauseCodeByID; the
    ''' row itself stores only the ID.
    ''' </summary>
    Private strRootCauseCode As String
    Private strRootCauseDetails As String
    ''' <summary>
    ''' The workaround fields mirror the root cause group. The date uses the MinValue convention,
    ''' the category is stored by ID, and the category text and creator name are resolved only
    ''' during audit logging.
    ''' </summary>
    Private datWorkaroundDateCreated As DateTime
    Private intWorkaroundCreatedByID As Integer
    Private strWorkaroundCreatedByFullName As String
    Private intWorkaroundTimeSpent As Integer
    Private intWorkaroundCategoryID As Integer
    Private strWorkaroundCategory As String
    Private strWorkaroundTitle As String
    Private strWorkaroundDetails As String
    ''' <summary>
    ''' Loaded from bit columns. An insert takes only ClosedOnCall, OpenNotificationOnLog and
    ''' CloseNotificationOnLog from these fields, and the update statement sets none of them.
    ''' </summary>
    Private blnEmailNotification As Boolean
    Private blnClosedOnCall As Boolean
    Private blnDueDateNotification As Boolean
    Private blnEstSolDateNotification As Boolean
    Private blnOpenNotificationOnLog As Boolean
    Private blnCloseNotificationOnLog As Boolean
    ''' <summary>
    ''' An Integer rather than a Boolean, loaded from ProblemLocked. SetProblemDetails inserts a
    ''' literal 0 for that column and the update leaves it as stored, so this value is never written
    ''' from here.
    ''' </summary>
    Private intProblemLocked As Integer

#Region "Properties"

    ''' <summary>
    ''' Has no default and no validation; every database call depends on it being set first.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal value As String)
            strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses which row GetProblemDetails reads and which row SetProblemDetails inserts or
    ''' updates. GetProblemDetails does not assign it, so it keeps the caller's value even when no
    ''' row is found.
    ''' </summary>
    Public Property ProblemID As Integer
        Get
            Return intProblemID
        End Get
        Set(ByVal value As Integer)
            intProblemID = value
        End Set
    End Property

    ''' <summary>
    ''' Written only by the insert; the update statement leaves the stored ProblemPID as it is.
    ''' </summary>
    Public Property ProblemPID As Integer
        Get
            Return intProblemPID
        End Get
        Set(ByVal value As Integer)
            intProblemPID = value
        End Set
    End Property

    ''' <summary>
    ''' SetProblemDetails and ResetProblemEscalationTriggerStatus both raise 2 to this value for
    ''' SysReplication, so SiteID 3 gives 8. The SiteID column itself is written only on insert.
    ''' </summary>
    Public Property SiteID As Integer
        Get
            Return intSiteID
        End Get
        Set(ByVal value As Integer)
            intSiteID = value
        End Set
    End Property

    Public Property ResUserID As Integer
        Get
            Return intResUserID
        End Get
        Set(ByVal value As Integer)
            intResUserID = value
        End Set
    End Property

    Public Property ClosureTypeID As Integer
        Get
            Return intClosureTypeID
        End Get
        Set(ByVal value As Integer)
            intClosureTypeID = value
        End Set
    End Property

    Public Property ClosureType As String
        Get
            Return strClosureType
        End Get
        Set(ByVal value As String)
            strClosureType = value
        End Set
    End Property

    Public Property ElapsedTime As Integer
        Get
            Return intElapsedTime
        End Get
        Set(ByVal value As Integer)
            intElapsedTime = value
        End Set
    End Property

    Public Property HotNewsID As Integer
        Get
            Return intHotNewsID
        End Get
        Set(ByVal value As Integer)
            intHotNewsID = value
        End Set
    End Property

    Public Property Notification As Integer
        Get
            Return intNotification
        End Get
        Set(ByVal value As Integer)
            intNotification = value
        End Set
    End Property

    Public Property SysReplication As Integer
        Get
            Return intSysReplication
        End Get
        Set(ByVal value As Integer)
            intSysReplication = value
        End Set
    End Property

    ''' <summary>
    ''' Saved only when a row is inserted. Setting this does not refresh the name properties, which
    ''' only GetProblemDetails fills.
    ''' </summary>
    Public Property HDUserID As Integer
        Get
            Return intHDUserID
        End Get
        Set(ByVal value As Integer)
            intHDUserID = value
        End Set
    End Property

    Public Property HDUserFirstName As String
        Get
            Return strHDUserFirstName
        End Get
        Set(ByVal value As String)
            strHDUserFirstName = value
        End Set
    End Property

    Public Property HDUserLastName As String
        Get
            Return strHDUserLastName
        End Get
        Set(ByVal value As String)
            strHDUserLastName = value
        End Set
    End Property

    ''' <summary>
    ''' Derived text with no column of its own; GetProblemDetails assembles it from the two names.
    ''' </summary>
    Public Property HDUserFullName As String
        Get
            Return strHDUserFullName
        End Get
        Set(ByVal value As String)
            strHDUserFullName = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by the Subject column of tbl_Problems.
    ''' </summary>
    Public Property Problem As String
        Get
            Return strProblem
        End Get
        Set(ByVal value As String)
            strProblem = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return strDescription
        End Get
        Set(ByVal value As String)
            strDescription = value
        End Set
    End Property

    Public Property Solution As String
        Get
            Return strSolution
        End Get
        Set(ByVal value As String)
            strSolution = value
        End Set
    End Property

    Public Property ProblemTypeID As Integer
        Get
            Return intProblemTypeID
        End Get
        Set(ByVal value As Integer)
            intProblemTypeID = value
        End Set
    End Property

    Public Property ReceivedByID As Integer
        Get
            Return intReceivedByID
        End Get
        Set(ByVal value As Integer)
            intReceivedByID = value
        End Set
    End Property

    ''' <summary>
    ''' No text for the priority is loaded, so GenerateAuditLogs reports a priority change as raw ID
    ''' numbers.
    ''' </summary>
    Public Property PriorityID As Integer
        Get
            Return intPriorityID
        End Get
        Set(ByVal value As Integer)
            intPriorityID = value
        End Set
    End Property

    Public Property RiskID As Integer
        Get
            Return intRiskID
        End Get
        Set(ByVal value As Integer)
            intRiskID = value
        End Set
    End Property

    Public Property Risk As String
        Get
            Return strRisk
        End Get
        Set(ByVal value As String)
            strRisk = value
        End Set
    End Property

    Public Property UrgencyID As Integer
        Get
            Return intUrgencyID
        End Get
        Set(ByVal value As Integer)
            intUrgencyID = value
        End Set
    End Property

    Public Property Urgency As String
        Get
            Return strUrgency
        End Get
        Set(ByVal value As String)
            strUrgency = value
        End Set
    End Property

    Public Property ServiceAreaID As Integer
        Get
            Return intServiceAreaID
        End Get
        Set(ByVal value As Integer)
            intServiceAreaID = value
        End Set
    End Property

    Public Property ServiceArea As String
        Get
            Return strServiceArea
        End Get
        Set(ByVal value As String)
            strServiceArea = value
        End Set
    End Property

    Public Property SolutionTypeID As Integer
        Get
            Return intSolutionTypeID
        End Get
        Set(ByVal value As Integer)
            intSolutionTypeID = value
        End Set
    End Property

    ''' <summary>
    ''' Key1 to Key3 hold IDs from three separate tier tables, which GetKeyByID resolves with levels
    ''' 1, 2 and 3.
    ''' </summary>
    Public Property Key1 As Integer
        Get
            Return intKey1
        End Get
        Set(ByVal value As Integer)
            intKey1 = value
        End Set
    End Property

    Public Property Key2 As Integer
        Get
            Return intKey2
        End Get
        Set(ByVal value As Integer)
            intKey2 = value
        End Set
    End Property

    Public Property Key3 As Integer
        Get
            Return intKey3
        End Get
        Set(ByVal value As Integer)
            intKey3 = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by GetProblemDetails and refreshed by GenerateAuditLogs through GetKeyByID, which
    ''' turns an ID of 0 into "Unassigned".
    ''' </summary>
    Public Property Key1Text As String
        Get
            Return strKey1Text
        End Get
        Set(ByVal value As String)
            strKey1Text = value
        End Set
    End Property

    Public Property Key2Text As String
        Get
            Return strKey2Text
        End Get
        Set(ByVal value As String)
            strKey2Text = value
        End Set
    End Property

    Public Property Key3Text As String
        Get
            Return strKey3Text
        End Get
        Set(ByVal value As String)
            strKey3Text = value
        End Set
    End Property

    Public Property ProductTypeID As Integer
        Get
            Return intProductTypeID
        End Get
        Set(ByVal value As Integer)
            intProductTypeID = value
        End Set
    End Property

    Public Property ProductType As String
        Get
            Return strProductType
        End Get
        Set(ByVal value As String)
            strProductType = value
        End Set
    End Property

    Public Property ProductID As Integer
        Get
            Return intProductID
        End Get
        Set(ByVal value As Integer)
            intProductID = value
        End Set
    End Property

    Public Property Product As String
        Get
            Return strProduct
        End Get
        Set(ByVal value As String)
            strProduct = value
        End Set
    End Property

    Public Property ImpactID As Integer
        Get
            Return intImpactID
        End Get
        Set(ByVal value As Integer)
            intImpactID = value
        End Set
    End Property

    Public Property Impact As String
        Get
            Return strImpact
        End Get
        Set(ByVal value As String)
            strImpact = value
        End Set
    End Property

    Public Property SymptomCodeID As Integer
        Get
            Return intSymptomCodeID
        End Get
        Set(ByVal value As Integer)
            intSymptomCodeID = value
        End Set
    End Property

    Public Property SymptomCode As String
        Get
            Return strSymptomCode
        End Get
        Set(ByVal value As String)
            strSymptomCode = value
        End Set
    End Property

    Public Property CauseCodeID As Integer
        Get
            Return intCauseCodeID
        End Get
        Set(ByVal value As Integer)
            intCauseCodeID = value
        End Set
    End Property

    Public Property CauseCode As String
        Get
            Return strCauseCode
        End Get
        Set(ByVal value As String)
            strCauseCode = value
        End Set
    End Property

    Public Property QueueID As Integer
        Get
            Return intQueueID
        End Get
        Set(ByVal value As Integer)
            intQueueID = value
        End Set
    End Property

    ''' <summary>
    ''' Saved to and read from the GroupID column.
    ''' </summary>
    Public Property SkillGroupID As Integer
        Get
            Return intSkillGroupID
        End Get
        Set(ByVal value As Integer)
            intSkillGroupID = value
        End Set
    End Property

    ''' <summary>
    ''' The owner name and email properties are derived from this ID by GetProblemDetails and are
    ''' not updated when it changes.
    ''' </summary>
    Public Property UserID As Integer
        Get
            Return intUserID
        End Get
        Set(ByVal value As Integer)
            intUserID = value
        End Set
    End Property

    Public Property QueueName As String
        Get
            Return strQueueName
        End Get
        Set(ByVal value As String)
            strQueueName = value
        End Set
    End Property

    Public Property SkillGroupName As String
        Get
            Return strSkillGroupName
        End Get
        Set(ByVal value As String)
            strSkillGroupName = value
        End Set
    End Property

    Public Property UserFirstName As String
        Get
            Return strUserFirstName
        End Get
        Set(ByVal value As String)
            strUserFirstName = value
        End Set
    End Property

    Public Property UserLastName As String
        Get
            Return strUserLastName
        End Get
        Set(ByVal value As String)
            strUserLastName = value
        End Set
    End Property

    ''' <summary>
    ''' "first last" as built by GetProblemDetails. It is empty only when UserID was NULL, and a
    ''' single space when both names were missing.
    ''' </summary>
    Public Property UserFullName As String
        Get
            Return strUserFullName
        End Get
        Set(ByVal value As String)
            strUserFullName = value
        End Set
    End Property

    Public Property UserEmail As String
        Get
            Return strUserEmail
        End Get
        Set(ByVal value As String)
            strUserEmail = value
        End Set
    End Property

    ''' <summary>
    ''' MinValue means no due date and is saved as NULL on both insert and update.
    ''' </summary>
    Public Property DueDate As DateTime
        Get
            Return datDueDate
        End Get
        Set(ByVal value As DateTime)
            datDueDate = value
        End Set
    End Property

    Public Property EstSolDate As DateTime
        Get
            Return datEstSolDate
        End Get
        Set(ByVal value As DateTime)
            datEstSolDate = value
        End Set
    End Property

    Public Property CompanyID As Integer
        Get
            Return intCompanyID
        End Get
        Set(ByVal value As Integer)
            intCompanyID = value
        End Set
    End Property

    Public Property ContactID As Integer
        Get
            Return intContactID
        End Get
        Set(ByVal value As Integer)
            intContactID = value
        End Set
    End Property

    Public Property CompanyIDGUID As String
        Get
            Return strCompanyIDGUID
        End Get
        Set(ByVal value As String)
            strCompanyIDGUID = value
        End Set
    End Property

    Public Property ContactIDGUID As String
        Get
            Return strContactIDGUID
        End Get
        Set(ByVal value As String)
            strContactIDGUID = value
        End Set
    End Property

    Public Property CompanyName As String
        Get
            Return strCompanyName
        End Get
        Set(ByVal value As String)
            strCompanyName = value
        End Set
    End Property

    Public Property JobTitle As String
        Get
            Return strJobTitle
        End Get
        Set(ByVal value As String)
            strJobTitle = value
        End Set
    End Property

    Public Property FirstName As String
        Get
            Return strFirstName
        End Get
        Set(ByVal value As String)
            strFirstName = value
        End Set
    End Property

    Public Property LastName As String
        Get
            Return strLastName
        End Get
        Set(ByVal value As String)
            strLastName = value
        End Set
    End Property

    Public Property Email As String
        Get
            Return strEmail
        End Get
        Set(ByVal value As String)
            strEmail = value
        End Set
    End Property

    Public Property Username As String
        Get
            Return strUsername
        End Get
        Set(ByVal value As String)
            strUsername = value
        End Set
    End Property

    Public Property Phone As String
        Get
            Return strPhone
        End Get
        Set(ByVal value As String)
            strPhone = value
        End Set
    End Property

    Public Property Division As String
        Get
            Return strDivision
        End Get
        Set(ByVal value As String)
            strDivision = value
        End Set
    End Property

    Public Property Department As String
        Get
            Return strDepartment
        End Get
        Set(ByVal value As String)
            strDepartment = value
        End Set
    End Property

    Public Property Location As String
        Get
            Return strLocation
        End Get
        Set(ByVal value As String)
            strLocation = value
        End Set
    End Property

    Public Property Computer As String
        Get
            Return strComputer
        End Get
        Set(ByVal value As String)
            strComputer = value
        End Set
    End Property

    Public Property ReqCompanyID As Integer
        Get
            Return intReqCompanyID
        End Get
        Set(ByVal value As Integer)
            intReqCompanyID = value
        End Set
    End Property

    Public Property ReqContactID As Integer
        Get
            Return intReqContactID
        End Get
        Set(ByVal value As Integer)
            intReqContactID = value
        End Set
    End Property

    Public Property ReqCompanyIDGUID As String
        Get
            Return strReqCompanyIDGUID
        End Get
        Set(ByVal value As String)
            strReqCompanyIDGUID = value
        End Set
    End Property

    Public Property ReqContactIDGUID As String
        Get
            Return strReqContactIDGUID
        End Get
        Set(ByVal value As String)
            strReqContactIDGUID = value
        End Set
    End Property

    Public Property ReqCompanyName As String
        Get
            Return strReqCompanyName
        End Get
        Set(ByVal value As String)
            strReqCompanyName = value
        End Set
    End Property

    Public Property ReqJobTitle As String
        Get
            Return strReqJobTitle
        End Get
        Set(ByVal value As String)
            strReqJobTitle = value
        End Set
    End Property

    Public Property ReqFirstName As String
        Get
            Return strReqFirstName
        End Get
        Set(ByVal value As String)
            strReqFirstName = value
        End Set
    End Property

    Public Property ReqLastName As String
        Get
            Return strReqLastName
        End Get
        Set(ByVal value As String)
            strReqLastName = value
        End Set
    End Property

    Public Property ReqEmail As String
        Get
            Return strReqEmail
        End Get
        Set(ByVal value As String)
            strReqEmail = value
        End Set
    End Property

    Public Property ReqUsername As String
        Get
            Return strReqUsername
        End Get
        Set(ByVal value As String)
            strReqUsername = value
        End Set
    End Property

    Public Property ReqPhone As String
        Get
            Return strReqPhone
        End Get
        Set(ByVal value As String)
            strReqPhone = value
        End Set
    End Property

    Public Property ReqDivision As String
        Get
            Return strReqDivision
        End Get
        Set(ByVal value As String)
            strReqDivision = value
        End Set
    End Property

    Public Property ReqDepartment As String
        Get
            Return strReqDepartment
        End Get
        Set(ByVal value As String)
            strReqDepartment = value
        End Set
    End Property

    Public Property ReqLocation As String
        Get
            Return strReqLocation
        End Get
        Set(ByVal value As String)
            strReqLocation = value
        End Set
    End Property

    Public Property ReqComputer As String
        Get
            Return strReqComputer
        End Get
        Set(ByVal value As String)
            strReqComputer = value
        End Set
    End Property

    Public Property ProblemType As String
        Get
            Return strProblemType
        End Get
        Set(ByVal value As String)
            strProblemType = value
        End Set
    End Property

    Public Property ReceivedBy As String
        Get
            Return strReceivedBy
        End Get
        Set(ByVal value As String)
            strReceivedBy = value
        End Set
    End Property

    Public Property ProblemStatus As String
        Get
            Return strProblemStatus
        End Get
        Set(ByVal value As String)
            strProblemStatus = value
        End Set
    End Property

    Public Property ProblemStatusID As Integer
        Get
            Return intProblemStatusID
        End Get
        Set(ByVal value As Integer)
            intProblemStatusID = value
        End Set
    End Property

    Public Property SolutionType As String
        Get
            Return strSolutionType
        End Get
        Set(ByVal value As String)
            strSolutionType = value
        End Set
    End Property

    Public Property DateEntered As DateTime
        Get
            Return datDateEntered
        End Get
        Set(ByVal value As DateTime)
            datDateEntered = value
        End Set
    End Property

    Public Property LastUpdated As DateTime
        Get
            Return datLastUpdated
        End Get
        Set(ByVal value As DateTime)
            datLastUpdated = value
        End Set
    End Property

    ''' <summary>
    ''' Written only by the insert, where MinValue becomes NULL; the update statement never sets
    ''' Closed.
    ''' </summary>
    Public Property Closed As DateTime
        Get
            Return datClosed
        End Get
        Set(ByVal value As DateTime)
            datClosed = value
        End Set
    End Property

    Public Property PerformedOn As DateTime
        Get
            Return datPerformedOn
        End Get
        Set(ByVal value As DateTime)
            datPerformedOn = value
        End Set
    End Property

    Public Property DateStarted As DateTime
        Get
            Return datDateStarted
        End Get
        Set(ByVal value As DateTime)
            datDateStarted = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the row but not saved from here: the insert writes a constant 0 for
    ''' EmailNotification and the update omits the column.
    ''' </summary>
    Public Property EmailNotification As Boolean
        Get
            Return blnEmailNotification
        End Get
        Set(ByVal value As Boolean)
            blnEmailNotification = value
        End Set
    End Property

    Public Property ClosedOnCall As Boolean
        Get
            Return blnClosedOnCall
        End Get
        Set(ByVal value As Boolean)
            blnClosedOnCall = value
        End Set
    End Property

    Public Property DueDateNotification As Boolean
        Get
            Return blnDueDateNotification
        End Get
        Set(ByVal value As Boolean)
            blnDueDateNotification = value
        End Set
    End Property

    Public Property EstSolDateNotification As Boolean
        Get
            Return blnEstSolDateNotification
        End Get
        Set(ByVal value As Boolean)
            blnEstSolDateNotification = value
        End Set
    End Property

    Public Property OpenNotificationOnLog As Boolean
        Get
            Return blnOpenNotificationOnLog
        End Get
        Set(ByVal value As Boolean)
            blnOpenNotificationOnLog = value
        End Set
    End Property

    Public Property CloseNotificationOnLog As Boolean
        Get
            Return blnCloseNotificationOnLog
        End Get
        Set(ByVal value As Boolean)
            blnCloseNotificationOnLog = value
        End Set
    End Property

    ''' <summary>
    ''' See the field note: the value is loaded, but the insert writes 0 and the update skips the
    ''' column.
    ''' </summary>
    Public Property ProblemLocked As Integer
        Get
            Return intProblemLocked
        End Get
        Set(ByVal value As Integer)
            intProblemLocked = value
        End Set
    End Property

    Public Property BusinessImpactAnalysis As String
        Get
            Return strBusinessImpactAnalysis
        End Get
        Set(ByVal value As String)
            strBusinessImpactAnalysis = value
        End Set
    End Property

    Public Property BusinessProductivityLoss As String
        Get
            Return strBusinessProductivityLoss
        End Get
        Set(ByVal value As String)
            strBusinessProductivityLoss = value
        End Set
    End Property

    Public Property TechnicalResources As String
        Get
            Return strTechnicalResources
        End Get
        Set(ByVal value As String)
            strTechnicalResources = value
        End Set
    End Property

    Public Property RootCauseKnownError As Boolean
        Get
            Return blnRootCauseKnownError
        End Get
        Set(ByVal value As Boolean)
            blnRootCauseKnownError = value
        End Set
    End Property

    ''' <summary>
    ''' Saved as NULL when MinValue. GenerateAuditLogs ignores a change whose new value is MinValue.
    ''' </summary>
    Public Property RootCauseDateDetermined As DateTime
        Get
            Return datRootCauseDateDetermined
        End Get
        Set(ByVal value As DateTime)
            datRootCauseDateDetermined = value
        End Set
    End Property

    Public Property RootCauseDeterminedByID As Integer
        Get
            Return intRootCauseDeterminedByID
        End Get
        Set(ByVal value As Integer)
            intRootCauseDeterminedByID = value
        End Set
    End Property

    Public Property RootCauseDeterminedByFullName As String
        Get
            Return strRootCauseDeterminedByFullName
        End Get
        Set(ByVal value As String)
            strRootCauseDeterminedByFullName = value
        End Set
    End Property

    Public Property RootCauseTimeSpent As Integer
        Get
            Return intRootCauseTimeSpent
        End Get
        Set(ByVal value As Integer)
            intRootCauseTimeSpent = value
        End Set
    End Property

    Public Property RootCauseCodeID As Integer
        Get
            Return intRootCauseCodeID
        End Get
        Set(ByVal value As Integer)
            intRootCauseCodeID = value
        End Set
    End Property

    Public Property RootCauseCode As String
        Get
            Return strRootCauseCode
        End Get
        Set(ByVal value As String)
            strRootCauseCode = value
        End Set
    End Property

    Public Property RootCauseDetails As String
        Get
            Return strRootCauseDetails
        End Get
        Set(ByVal value As String)
            strRootCauseDetails = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the MinValue-as-NULL rule on save. Audit logging skips a change whose new value is
    ''' MinValue.
    ''' </summary>
    Public Property WorkaroundDateCreated As DateTime
        Get
            Return datWorkaroundDateCreated
        End Get
        Set(ByVal value As DateTime)
            datWorkaroundDateCreated = value
        End Set
    End Property

    Public Property WorkaroundCreatedByID As Integer
        Get
            Return intWorkaroundCreatedByID
        End Get
        Set(ByVal value As Integer)
            intWorkaroundCreatedByID = value
        End Set
    End Property

    Public Property WorkaroundCreatedByFullName As String
        Get
            Return strWorkaroundCreatedByFullName
        End Get
        Set(ByVal value As String)
            strWorkaroundCreatedByFullName = value
        End Set
    End Property

    Public Property WorkaroundTimeSpent As Integer
        Get
            Return intWorkaroundTimeSpent
        End Get
        Set(ByVal value As Integer)
            intWorkaroundTimeSpent = value
        End Set
    End Property

    Public Property WorkaroundCategoryID As Integer
        Get
            Return intWorkaroundCategoryID
        End Get
        Set(ByVal value As Integer)
            intWorkaroundCategoryID = value
        End Set
    End Property

    Public Property WorkaroundCategory As String
        Get
            Return strWorkaroundCategory
        End Get
        Set(ByVal value As String)
            strWorkaroundCategory = value
        End Set
    End Property

    Public Property WorkaroundTitle As String
        Get
            Return strWorkaroundTitle
        End Get
        Set(ByVal value As String)
            strWorkaroundTitle = value
        End Set
    End Property

    Public Property WorkaroundDetails As String
        Get
            Return strWorkaroundDetails
        End Get
        Set(ByVal value As String)
            strWorkaroundDetails = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns the object to the state GetProblemDetails produces for NULL columns: IDs 0, strings
    ''' empty, dates DateTime.MinValue and flags False. It assigns through the public properties, so
    ''' any logic later added to a setter also runs here. ConnectionString is left alone, so the
    ''' instance can load or save again after clearing.
    ''' </summary>
    Public Function Clear() As Boolean

        'THIS PROCEDURE RESETS THE PROBLEM OBJECT'S INTERNAL VARIABLES

        'Clear Problem Object
        CauseCode = String.Empty
        CauseCodeID = 0
        ' These MinValue dates are exactly what SetProblemDetails later writes as NULL.
        Closed = DateTime.MinValue
        ClosedOnCall = False
        CloseNotificationOnLog = False
        ClosureTypeID = 0
        ClosureType = ""
        CompanyID = 0
        CompanyIDGUID = String.Empty
        CompanyName = String.Empty
        JobTitle = String.Empty
        Computer = String.Empty
        ContactID = 0
        ContactIDGUID = String.Empty
        DateEntered = DateTime.MinValue
        DateStarted = DateTime.MinValue
        Department = String.Empty
        Description = String.Empty
        Division = String.Empty
        DueDate = DateTime.MinValue
        DueDateNotification = False
        ElapsedTime = 0
        Email = String.Empty
        EmailNotification = False
        EstSolDate = DateTime.MinValue
        EstSolDateNotification = False
        FirstName = String.Empty
        HDUserFirstName = String.Empty
        HDUserFullName = String.Empty
        HDUserID = 0
        HDUserLastName = String.Empty
        HotNewsID = 0
        Impact = String.Empty
        ImpactID = 0
        Key1 = 0
        Key1Text = String.Empty
        Key2 = 0
        Key2Text = String.Empty
        Key3 = 0
        Key3Text = String.Empty
        LastName = String.Empty
        LastUpdated = DateTime.MinValue
        Location = String.Empty
        Notification = 0
        OpenNotificationOnLog = False
        PerformedOn = DateTime.MinValue
        Phone = String.Empty
        PriorityID = 0
        Problem = String.Empty
        ' With ProblemID back at 0, a later GetProblemDetails or SetProblemDetails works on
        ' ProblemID 0 unless the caller assigns a new ID first.
        ProblemID = 0
        ProblemLocked = 0
        ProblemPID = 0
        ProblemStatus = String.Empty
        ProblemStatusID = 0
        ProblemType = String.Empty
        ProblemTypeID = 0
        Product = String.Empty
        ProductID = 0
        ProductType = String.Empty
        ProductTypeID = 0
        QueueID = 0
        QueueName = String.Empty
        ReceivedBy = String.Empty
        ReceivedByID = 0
        ReqCompanyID = 0
        ReqCompanyIDGUID = String.Empty
        ReqCompanyName = String.Empty
        ReqJobTitle = String.Empty
        ReqComputer = String.Empty
        ReqContactID = 0
        ReqContactIDGUID = String.Empty
        ReqDepartment = String.Empty
        ReqDivision = String.Empty
        ReqEmail = String.Empty
        ReqFirstName = String.Empty
        ReqLastName = String.Empty
        ReqLocation = String.Empty
        ReqPhone = String.Empty
        ReqUsername = String.Empty
        ResUserID = 0
        Risk = String.Empty
        RiskID = 0
        ServiceArea = String.Empty
        ServiceAreaID = 0
        SiteID = 0
        SkillGroupID = 0
        SkillGroupName = String.Empty
        Solution = String.Empty
        SolutionType = String.Empty
        SolutionTypeID = 0
        SymptomCode = String.Empty
        SymptomCodeID = 0
        SysReplication = 0
        UrgencyID = 0
        Urgency = String.Empty
        BusinessImpactAnalysis = String.Empty
        BusinessProductivityLoss = String.Empty
        TechnicalResources = String.Empty
        RootCauseKnownError = False
        RootCauseDateDetermined = DateTime.MinValue
        RootCauseDeterminedByID = 0
        RootCauseTimeSpent = 0
        RootCauseCodeID = 0
        RootCauseDetails = String.Empty
        RootCauseDeterminedByFullName = String.Empty
        WorkaroundCreatedByID = 0
        WorkaroundTimeSpent = 0
        WorkaroundCategoryID = 0
        WorkaroundTitle = String.Empty
        WorkaroundDetails = String.Empty

        ' The result carries no information, because this is the only exit.
        Return True

    End Function

    ''' <summary>
    ''' Loads the row whose ProblemID equals the current ProblemID and returns True. If no such row
    ''' exists it returns False and leaves every field untouched. A single query brings back the row
    ''' and all display texts through scalar subqueries, so the lookups need no extra round trips. A
    ''' subquery whose lookup row is missing yields NULL, which is then stored as an empty string.
    ''' Each column is copied behind an IsDBNull test that maps NULL to 0, String.Empty,
    ''' DateTime.MinValue or False.
    ''' </summary>
    Public Function GetProblemDetails() As Boolean

        Dim strCommand As String = String.Empty
        Dim drProblemDetails As SqlDataReader = Nothing
        Dim oDatabase As SqlDatabase = Nothing
        Dim blnProblemExists As Boolean

        'INITIALIZE DATABASE ACCESS OBJECT
        oDatabase = New SqlDatabase(strConnectionString)
        ' Stays False unless Read finds a row, so an unknown ProblemID produces False rather than
        ' an exception.
        blnProblemExists = False

        ' The integer ProblemID is formatted straight into the WHERE clause. Names such as
        ' HDFirstName, OwnerEmail, PrimaryKey and GroupName exist only as subquery aliases, and
        ' the reader lookups below use those exact aliases, so renaming one here means renaming
        ' its lookup too.
        strCommand = "SELECT ProblemID, ProblemPID, SiteID, DateEntered, LastUpdated, Closed, PerformedOn, DateStarted, ResUserID, ClosureTypeID, ElapsedTime, ProblemStatusID, HDUserID, Subject, Description, HotNewsID, Solution, SolutionTypeID, ProblemTypeID, ReceivedByID, QueueID, GroupID, UserID, PriorityID, DueDate, EstSolDate, Notification, Key1, Key2, Key3, SysReplication, RiskID, ProductTypeID, ProductID, ImpactID, UrgencyID, ServiceAreaID, SymptomCodeID, CauseCodeID, " &
                        "EmailNotification, ClosedOnCall, DueDateNotification, EstSolDateNotification, OpenNotificationOnLog, CloseNotificationOnLog, ProblemLocked, " &
                        "CompanyName, JobTitle, CompanyID, ContactID, CompanyIDGUID, ContactIDGUID, FirstName, LastName, Email, Username, Phone, Division, Department, Location, Computer, " &
                        "ReqCompanyName, ReqJobTitle, ReqCompanyID, ReqContactID, ReqCompanyIDGUID, ReqContactIDGUID, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer, BusinessImpactAnalysis, BusinessProductivityLoss, TechnicalResources, " &
                        "RootCauseKnownError, RootCauseDateDetermined, RootCauseDeterminedByID, RootCauseTimeSpent, RootCauseCodeID, RootCauseDetails, WorkaroundDateCreated, WorkaroundCreatedByID, WorkaroundTimeSpent, WorkaroundCategoryID, WorkaroundTitle, WorkaroundDetails, " &
                        "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_Problems.HDUserID) AS HDFirstName, " &
                        "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_Problems.HDUserID) AS HDLastName, " &
                        "(SELECT SolutionTypeText FROM tbl_SolutionTypes WHERE SolutionTypeID = tbl_Problems.SolutionTypeID) AS SolutionTypeText, " &
                        "(SELECT ProblemTypeTitle FROM tbl_ProblemType WHERE ProblemTypeID = tbl_Problems.ProblemTypeID) AS ProblemTypeTitle, " &
                        "(SELECT ReceivedByTitle FROM tbl_ReceivedBy WHERE ReceivedByID = tbl_Problems.ReceivedByID) AS ReceivedByTitle, " &
                        "(SELECT QueueName FROM tbl_Queues WHERE QueueID = tbl_Problems.QueueID) AS QueueName, " &
                        "(SELECT GroupName FROM tbl_Groups WHERE GroupID = tbl_Problems.GroupID) AS GroupName, " &
                        "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_Problems.UserID) AS OwnerFirstName, " &
                        "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_Problems.UserID) AS OwnerLastName, " &
                        "(SELECT Email FROM tbl_Users WHERE UserID = tbl_Problems.UserID) AS OwnerEmail, " &
                        "(SELECT ClosureType FROM tbl_ClosureType WHERE ClosureTypeID = tbl_Problems.ClosureTypeID) AS ClosureType, " &
                        "(SELECT ProblemStatusTitle FROM tbl_ProblemStatus WHERE ProblemStatusID = tbl_Problems.ProblemStatusID) AS ProblemStatusTitle, " &
                        "(SELECT PrimaryKey FROM tbl_PrimaryKeys WHERE PrimaryKeyID = tbl_Problems.Key1) AS PrimaryKey, " &
                        "(SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE SecondaryKeyID = tbl_Problems.Key2) AS SecondaryKey, " &
                        "(SELECT TertiaryKey FROM tbl_TertiaryKeys WHERE TertiaryKeyID = tbl_Problems.Key3) AS TertiaryKey, " &
                        "(SELECT Risk FROM tbl_Risk WHERE RiskID = tbl_Problems.RiskID) AS Risk, " &
                        "(SELECT ProductType FROM tbl_ProductType WHERE ProductTypeID = tbl_Problems.ProductTypeID) AS ProductType, " &
                        "(SELECT Product FROM tbl_Product WHERE ProductID = tbl_Problems.ProductID) AS Product, " &
                        "(SELECT Impact FROM tbl_Impact WHERE ImpactID = tbl_Problems.ImpactID) AS Impact, " &
                        "(SELECT Urgency FROM tbl_Urgency WHERE UrgencyID = tbl_Problems.UrgencyID) AS Urgency, " &
                        "(SELECT ServiceArea FROM tbl_ServiceArea WHERE ServiceAreaID = tbl_Problems.ServiceAreaID) AS ServiceArea, " &
                        "(SELECT SymptomCode FROM tbl_SymptomCode WHERE SymptomCodeID = tbl_Problems.SymptomCodeID) AS SymptomCode, " &
                        "(SELECT CauseCode FROM tbl_CauseCode WHERE CauseCodeID = tbl_Problems.CauseCodeID) AS CauseCode " &
                        "FROM tbl_Problems " &
                        "WHERE ProblemID = " & intProblemID.ToString

        ' Columns are fetched by name, so their order in the SELECT does not matter. However,
        ' every name read below must appear in the list, or the reader throws when that name is
        ' requested.
        drProblemDetails = oDatabase.ExecuteReader(CommandType.Text, strCommand)

        ' Only the first row is read, which matches ProblemID being the row key.
        If drProblemDetails.Read Then

            blnProblemExists = True

            ' The reader returns Object, and the assignment relies on implicit conversion. Each
            ' column's SQL type must therefore convert to the field's type, or the assignment
            ' throws InvalidCastException.
            If Not IsDBNull(drProblemDetails("ProblemPID")) Then
                intProblemPID = drProblemDetails("ProblemPID")
            Else
                intProblemPID = 0
            End If

            If Not IsDBNull(drProblemDetails("SiteID")) Then
                intSiteID = drProblemDetails("SiteID")
            Else
                intSiteID = 0
            End If

            ' Subject feeds the field behind the Problem property.
            If Not IsDBNull(drProblemDetails("Subject")) Then
                strProblem = drProblemDetails("Subject")
            Else
                strProblem = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("Description")) Then
                strDescription = drProblemDetails("Description")
            Else
                strDescription = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("Solution")) Then
                strSolution = drProblemDetails("Solution")
            Else
                strSolution = String.Empty
            End If

            ' The names are read only when the ID column has a value. If HDUserID points at a user
            ' row that no longer exists, both subqueries return NULL and both names become empty.
            If Not IsDBNull(drProblemDetails("HDUserID")) Then
                intHDUserID = drProblemDetails("HDUserID")
                If Not IsDBNull(drProblemDetails("HDFirstName")) Then
                    strHDUserFirstName = drProblemDetails("HDFirstName")
                Else
                    strHDUserFirstName = String.Empty
                End If
                If Not IsDBNull(drProblemDetails("HDLastName")) Then
                    strHDUserLastName = drProblemDetails("HDLastName")
                Else
                    strHDUserLastName = String.Empty
                End If
                ' With both names empty the result is " ", a single space, so a caller testing for
                ' a missing name has to trim the value first.
                strHDUserFullName = strHDUserFirstName & " " & strHDUserLastName
            Else
                intHDUserID = 0
                strHDUserFirstName = String.Empty
                strHDUserLastName = String.Empty
                strHDUserFullName = String.Empty
            End If

            ' A DBNull date becomes DateTime.MinValue, the value SetProblemDetails recognises when
            ' it writes NULL.
            If Not IsDBNull(drProblemDetails("DateEntered")) Then
                datDateEntered = drProblemDetails("DateEntered")
            Else
                datDateEntered = DateTime.MinValue
            End If

            If Not IsDBNull(drProblemDetails("LastUpdated")) Then
                datLastUpdated = drProblemDetails("LastUpdated")
            Else
                datLastUpdated = DateTime.MinValue
            End If

            If Not IsDBNull(drProblemDetails("Closed")) Then
                datClosed = drProblemDetails("Closed")
            Else
                datClosed = DateTime.MinValue
            End If

            If Not IsDBNull(drProblemDetails("PerformedOn")) Then
                datPerformedOn = drProblemDetails("PerformedOn")
            Else
                datPerformedOn = DateTime.MinValue
            End If

            If Not IsDBNull(drProblemDetails("DateStarted")) Then
                datDateStarted = drProblemDetails("DateStarted")
            Else
                datDateStarted = DateTime.MinValue
            End If

            If Not IsDBNull(drProblemDetails("ResUserID")) Then
                intResUserID = drProblemDetails("ResUserID")
            Else
                intResUserID = 0
            End If

            ' ID and text are set as a pair. A NULL ID clears both, while a non-NULL ID with no
            ' lookup row keeps the ID and empties the text. For example, ClosureTypeID 4 with no
            ' tbl_ClosureType row 4 leaves ClosureTypeID at 4 and ClosureType as "".
            If Not IsDBNull(drProblemDetails("ClosureTypeID")) Then
                intClosureTypeID = drProblemDetails("ClosureTypeID")
                If Not IsDBNull(drProblemDetails("ClosureType")) Then
                    strClosureType = drProblemDetails("ClosureType")
                Else
                    strClosureType = ""
                End If
            Else
                intClosureTypeID = 0
                strClosureType = ""
            End If

            If Not IsDBNull(drProblemDetails("ElapsedTime")) Then
                intElapsedTime = drProblemDetails("ElapsedTime")
            Else
                intElapsedTime = 0
            End If

            If Not IsDBNull(drProblemDetails("HotNewsID")) Then
                intHotNewsID = drProblemDetails("HotNewsID")
            Else
                intHotNewsID = 0
            End If

            If Not IsDBNull(drProblemDetails("DueDate")) Then
                datDueDate = drProblemDetails("DueDate")
            Else
                datDueDate = DateTime.MinValue
            End If

            If Not IsDBNull(drProblemDetails("EstSolDate")) Then
                datEstSolDate = drProblemDetails("EstSolDate")
            Else
                datEstSolDate = DateTime.MinValue
            End If

            If Not IsDBNull(drProblemDetails("Notification")) Then
                intNotification = drProblemDetails("Notification")
            Else
                intNotification = 0
            End If

            If Not IsDBNull(drProblemDetails("ProblemTypeID")) Then
                intProblemTypeID = drProblemDetails("ProblemTypeID")
                If Not IsDBNull(drProblemDetails("ProblemTypeTitle")) Then
                    strProblemType = drProblemDetails("ProblemTypeTitle")
                Else
                    strProblemType = String.Empty
                End If
            Else
                intProblemTypeID = 0
                strProblemType = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReceivedByID")) Then
                intReceivedByID = drProblemDetails("ReceivedByID")
                If Not IsDBNull(drProblemDetails("ReceivedByTitle")) Then
                    strReceivedBy = drProblemDetails("ReceivedByTitle")
                Else
                    strReceivedBy = String.Empty
                End If
            Else
                intReceivedByID = 0
                strReceivedBy = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("SolutionTypeID")) Then
                intSolutionTypeID = drProblemDetails("SolutionTypeID")
                If Not IsDBNull(drProblemDetails("SolutionTypeText")) Then
                    strSolutionType = drProblemDetails("SolutionTypeText")
                Else
                    strSolutionType = String.Empty
                End If
            Else
                intSolutionTypeID = 0
                strSolutionType = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("PriorityID")) Then
                intPriorityID = drProblemDetails("PriorityID")
            Else
                intPriorityID = 0
            End If

            If Not IsDBNull(drProblemDetails("ProblemStatusID")) Then
                intProblemStatusID = drProblemDetails("ProblemStatusID")
                If Not IsDBNull(drProblemDetails("ProblemStatusTitle")) Then
                    strProblemStatus = drProblemDetails("ProblemStatusTitle")
                Else
                    strProblemStatus = String.Empty
                End If
            Else
                intProblemStatusID = 0
                strProblemStatus = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("QueueID")) Then
                intQueueID = drProblemDetails("QueueID")
                If Not IsDBNull(drProblemDetails("QueueName")) Then
                    strQueueName = drProblemDetails("QueueName")
                Else
                    strQueueName = String.Empty
                End If
            Else
                intQueueID = 0
                strQueueName = String.Empty
            End If

            ' The GroupID column and its GroupName alias from tbl_Groups fill the skill group
            ' properties.
            If Not IsDBNull(drProblemDetails("GroupID")) Then
                intSkillGroupID = drProblemDetails("GroupID")
                If Not IsDBNull(drProblemDetails("GroupName")) Then
                    strSkillGroupName = drProblemDetails("GroupName")
                Else
                    strSkillGroupName = String.Empty
                End If
            Else
                intSkillGroupID = 0
                strSkillGroupName = String.Empty
            End If

            ' The owner's first name, last name and email come from three separate subqueries on
            ' tbl_Users, each keyed by the UserID column.
            If Not IsDBNull(drProblemDetails("UserID")) Then
                intUserID = drProblemDetails("UserID")
                If Not IsDBNull(drProblemDetails("OwnerFirstName")) Then
                    strUserFirstName = drProblemDetails("OwnerFirstName")
                Else
                    strUserFirstName = ""
                End If
                If Not IsDBNull(drProblemDetails("OwnerLastName")) Then
                    strUserLastName = drProblemDetails("OwnerLastName")
                Else
                    strUserLastName = String.Empty
                End If
                If Not IsDBNull(drProblemDetails("OwnerEmail")) Then
                    strUserEmail = drProblemDetails("OwnerEmail")
                Else
                    strUserEmail = String.Empty
                End If
                ' Composed like the help desk name: "first last", or a single space when neither
                ' name is present.
                strUserFullName = strUserFirstName & " " & strUserLastName
            Else
                intUserID = 0
                strUserFirstName = String.Empty
                strUserLastName = String.Empty
                strUserFullName = String.Empty
                strUserEmail = String.Empty
            End If

            ' Key1, Key2 and Key3 resolve to the PrimaryKey, SecondaryKey and TertiaryKey aliases,
            ' matching levels 1 to 3 in GetKeyByID.
            If Not IsDBNull(drProblemDetails("Key1")) Then
                intKey1 = drProblemDetails("Key1")
                If Not IsDBNull(drProblemDetails("PrimaryKey")) Then
                    strKey1Text = drProblemDetails("PrimaryKey")
                Else
                    strKey1Text = String.Empty
                End If
            Else
                intKey1 = 0
                strKey1Text = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("Key2")) Then
                intKey2 = drProblemDetails("Key2")
                If Not IsDBNull(drProblemDetails("SecondaryKey")) Then
                    strKey2Text = drProblemDetails("SecondaryKey")
                Else
                    strKey2Text = String.Empty
                End If
            Else
                intKey2 = 0
                strKey2Text = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("Key3")) Then
                intKey3 = drProblemDetails("Key3")
                If Not IsDBNull(drProblemDetails("TertiaryKey")) Then
                    strKey3Text = drProblemDetails("TertiaryKey")
                Else
                    strKey3Text = String.Empty
                End If
            Else
                intKey3 = 0
                strKey3Text = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("RiskID")) Then
                intRiskID = drProblemDetails("RiskID")
                If Not IsDBNull(drProblemDetails("Risk")) Then
                    strRisk = drProblemDetails("Risk")
                Else
                    strRisk = String.Empty
                End If
            Else
                intRiskID = 0
                strRisk = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ProductTypeID")) Then
                intProductTypeID = drProblemDetails("ProductTypeID")
                If Not IsDBNull(drProblemDetails("ProductType")) Then
                    strProductType = drProblemDetails("ProductType")
                Else
                    strProductType = String.Empty
                End If
            Else
                intProductTypeID = 0
                strProductType = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ProductID")) Then
                intProductID = drProblemDetails("ProductID")
                If Not IsDBNull(drProblemDetails("Product")) Then
                    strProduct = drProblemDetails("Product")
                Else
                    strProduct = String.Empty
                End If
            Else
                intProductID = 0
                strProduct = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ImpactID")) Then
                intImpactID = drProblemDetails("ImpactID")
                If Not IsDBNull(drProblemDetails("Impact")) Then
                    strImpact = drProblemDetails("Impact")
                Else
                    strImpact = String.Empty
                End If
            Else
                intImpactID = 0
                strImpact = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("UrgencyID")) Then
                intUrgencyID = drProblemDetails("UrgencyID")
                If Not IsDBNull(drProblemDetails("Urgency")) Then
                    strUrgency = drProblemDetails("Urgency")
                Else
                    strUrgency = String.Empty
                End If
            Else
                intUrgencyID = 0
                strUrgency = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ServiceAreaID")) Then
                intServiceAreaID = drProblemDetails("ServiceAreaID")
                If Not IsDBNull(drProblemDetails("ServiceArea")) Then
                    strServiceArea = drProblemDetails("ServiceArea")
                Else
                    strServiceArea = String.Empty
                End If
            Else
                intServiceAreaID = 0
                strServiceArea = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("SymptomCodeID")) Then
                intSymptomCodeID = drProblemDetails("SymptomCodeID")
                If Not IsDBNull(drProblemDetails("SymptomCode")) Then
                    strSymptomCode = drProblemDetails("SymptomCode")
                Else
                    strSymptomCode = String.Empty
                End If
            Else
                intSymptomCodeID = 0
                strSymptomCode = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("CauseCodeID")) Then
                intCauseCodeID = drProblemDetails("CauseCodeID")
                If Not IsDBNull(drProblemDetails("CauseCode")) Then
                    strCauseCode = drProblemDetails("CauseCode")
                Else
                    strCauseCode = String.Empty
                End If
            Else
                intCauseCodeID = 0
                strCauseCode = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("BusinessImpactAnalysis")) Then
                strBusinessImpactAnalysis = drProblemDetails("BusinessImpactAnalysis")
            Else
                strBusinessImpactAnalysis = String.Empty
            End If
            If Not IsDBNull(drProblemDetails("BusinessProductivityLoss")) Then
                strBusinessProductivityLoss = drProblemDetails("BusinessProductivityLoss")
            Else
                strBusinessProductivityLoss = String.Empty
            End If
            If Not IsDBNull(drProblemDetails("TechnicalResources")) Then
                strTechnicalResources = drProblemDetails("TechnicalResources")
            Else
                strTechnicalResources = String.Empty
            End If

            ' The bit column converts to Boolean, and NULL becomes False, the same value Clear
            ' assigns.
            If Not IsDBNull(drProblemDetails("RootCauseKnownError")) Then
                blnRootCauseKnownError = drProblemDetails("RootCauseKnownError")
            Else
                blnRootCauseKnownError = False
            End If
            If Not IsDBNull(drProblemDetails("RootCauseDateDetermined")) Then
                datRootCauseDateDetermined = drProblemDetails("RootCauseDateDetermined")
            Else
                datRootCauseDateDetermined = DateTime.MinValue
            End If
            ' Only the ID is loaded here; the matching full name is filled later, by
            ' GenerateAuditLogs.
            If Not IsDBNull(drProblemDetails("RootCauseDeterminedByID")) Then
                intRootCauseDeterminedByID = drProblemDetails("RootCauseDeterminedByID")
            Else
                intRootCauseDeterminedByID = 0
            End If
            If Not IsDBNull(drProblemDetails("RootCauseTimeSpent")) Then
                intRootCauseTimeSpent = drProblemDetails("RootCauseTimeSpent")
            Else
                intRootCauseTimeSpent = 0
            End If
            If Not IsDBNull(drProblemDetails("RootCauseCodeID")) Then
                intRootCauseCodeID = drProblemDetails("RootCauseCodeID")
            Else
                intRootCauseCodeID = 0
            End If
            If Not IsDBNull(drProblemDetails("RootCauseDetails")) Then
                strRootCauseDetails = drProblemDetails("RootCauseDetails")
            Else
                strRootCauseDetails = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("WorkaroundDateCreated")) Then
                datWorkaroundDateCreated = drProblemDetails("WorkaroundDateCreated")
            Else
                datWorkaroundDateCreated = DateTime.MinValue
            End If
            If Not IsDBNull(drProblemDetails("WorkaroundCreatedByID")) Then
                intWorkaroundCreatedByID = drProblemDetails("WorkaroundCreatedByID")
            Else
                intWorkaroundCreatedByID = 0
            End If
            If Not IsDBNull(drProblemDetails("WorkaroundTimeSpent")) Then
                intWorkaroundTimeSpent = drProblemDetails("WorkaroundTimeSpent")
            Else
                intWorkaroundTimeSpent = 0
            End If
            If Not IsDBNull(drProblemDetails("WorkaroundCategoryID")) Then
                intWorkaroundCategoryID = drProblemDetails("WorkaroundCategoryID")
            Else
                intWorkaroundCategoryID = 0
            End If
            If Not IsDBNull(drProblemDetails("WorkaroundTitle")) Then
                strWorkaroundTitle = drProblemDetails("WorkaroundTitle")
            Else
                strWorkaroundTitle = String.Empty
            End If
            If Not IsDBNull(drProblemDetails("WorkaroundDetails")) Then
                strWorkaroundDetails = drProblemDetails("WorkaroundDetails")
            Else
                strWorkaroundDetails = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("SysReplication")) Then
                intSysReplication = drProblemDetails("SysReplication")
            Else
                intSysReplication = 0
            End If

            If Not IsDBNull(drProblemDetails("ProblemLocked")) Then
                intProblemLocked = drProblemDetails("ProblemLocked")
            Else
                intProblemLocked = 0
            End If

            ' Primary requestor values are plain columns, so NULL simply becomes 0 or an empty
            ' string with no lookup involved.
            If Not IsDBNull(drProblemDetails("CompanyID")) Then
                intCompanyID = drProblemDetails("CompanyID")
            Else
                intCompanyID = 0
            End If

            If Not IsDBNull(drProblemDetails("ContactID")) Then
                intContactID = drProblemDetails("ContactID")
            Else
                intContactID = 0
            End If

            If Not IsDBNull(drProblemDetails("CompanyIDGUID")) Then
                strCompanyIDGUID = drProblemDetails("CompanyIDGUID")
            Else
                strCompanyIDGUID = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ContactIDGUID")) Then
                strContactIDGUID = drProblemDetails("ContactIDGUID")
            Else
                strContactIDGUID = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("CompanyName")) Then
                strCompanyName = drProblemDetails("CompanyName")
            Else
                strCompanyName = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("JobTitle")) Then
                strJobTitle = drProblemDetails("JobTitle")
            Else
                strJobTitle = ""
            End If

            If Not IsDBNull(drProblemDetails("FirstName")) Then
                strFirstName = drProblemDetails("FirstName")
            Else
                strFirstName = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("LastName")) Then
                strLastName = drProblemDetails("LastName")
            Else
                strLastName = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("Email")) Then
                strEmail = drProblemDetails("Email")
            Else
                strEmail = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("Username")) Then
                strUsername = drProblemDetails("Username")
            Else
                strUsername = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("Phone")) Then
                strPhone = drProblemDetails("Phone")
            Else
                strPhone = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("Division")) Then
                strDivision = drProblemDetails("Division")
            Else
                strDivision = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("Department")) Then
                strDepartment = drProblemDetails("Department")
            Else
                strDepartment = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("Location")) Then
                strLocation = drProblemDetails("Location")
            Else
                strLocation = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("Computer")) Then
                strComputer = drProblemDetails("Computer")
            Else
                strComputer = String.Empty
            End If

            ' The secondary requestor is loaded the same way, from the Req-prefixed columns.
            If Not IsDBNull(drProblemDetails("ReqCompanyID")) Then
                intReqCompanyID = drProblemDetails("ReqCompanyID")
            Else
                intReqCompanyID = 0
            End If

            If Not IsDBNull(drProblemDetails("ReqContactID")) Then
                intReqContactID = drProblemDetails("ReqContactID")
            Else
                intReqContactID = 0
            End If

            If Not IsDBNull(drProblemDetails("ReqCompanyIDGUID")) Then
                strReqCompanyIDGUID = drProblemDetails("ReqCompanyIDGUID")
            Else
                strReqCompanyIDGUID = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReqContactIDGUID")) Then
                strReqContactIDGUID = drProblemDetails("ReqContactIDGUID")
            Else
                strReqContactIDGUID = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReqCompanyName")) Then
                strReqCompanyName = drProblemDetails("ReqCompanyName")
            Else
                strReqCompanyName = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReqJobTitle")) Then
                strReqJobTitle = drProblemDetails("ReqJobTitle")
            Else
                strReqJobTitle = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReqFirstName")) Then
                strReqFirstName = drProblemDetails("ReqFirstName")
            Else
                strReqFirstName = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReqLastName")) Then
                strReqLastName = drProblemDetails("ReqLastName")
            Else
                strReqLastName = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReqEmail")) Then
                strReqEmail = drProblemDetails("ReqEmail")
            Else
                strReqEmail = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReqUsername")) Then
                strReqUsername = drProblemDetails("ReqUsername")
            Else
                strReqUsername = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReqPhone")) Then
                strReqPhone = drProblemDetails("ReqPhone")
            Else
                strReqPhone = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReqDivision")) Then
                strReqDivision = drProblemDetails("ReqDivision")
            Else
                strReqDivision = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReqDepartment")) Then
                strReqDepartment = drProblemDetails("ReqDepartment")
            Else
                strReqDepartment = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReqLocation")) Then
                strReqLocation = drProblemDetails("ReqLocation")
            Else
                strReqLocation = String.Empty
            End If

            If Not IsDBNull(drProblemDetails("ReqComputer")) Then
                strReqComputer = drProblemDetails("ReqComputer")
            Else
                strReqComputer = String.Empty
            End If

            ' NULL notification bits become False.
            If Not IsDBNull(drProblemDetails("EmailNotification")) Then
                blnEmailNotification = drProblemDetails("EmailNotification")
            Else
                blnEmailNotification = False
            End If

            If Not IsDBNull(drProblemDetails("ClosedOnCall")) Then
                blnClosedOnCall = drProblemDetails("ClosedOnCall")
            Else
                blnClosedOnCall = False
            End If

            If Not IsDBNull(drProblemDetails("DueDateNotification")) Then
                blnDueDateNotification = drProblemDetails("DueDateNotification")
            Else
                blnDueDateNotification = False
            End If

            If Not IsDBNull(drProblemDetails("EstSolDateNotification")) Then
                blnEstSolDateNotification = drProblemDetails("EstSolDateNotification")
            Else
                blnEstSolDateNotification = False
            End If

            If Not IsDBNull(drProblemDetails("OpenNotificationOnLog")) Then
                blnOpenNotificationOnLog = drProblemDetails("OpenNotificationOnLog")
            Else
                blnOpenNotificationOnLog = False
            End If

            If Not IsDBNull(drProblemDetails("CloseNotificationOnLog")) Then
                blnCloseNotificationOnLog = drProblemDetails("CloseNotificationOnLog")
            Else
                blnCloseNotificationOnLog = False
            End If

        End If

        ' Runs on both the found and the not-found paths, releasing the reader before the method
        ' returns.
        drProblemDetails.Close()
        drProblemDetails = Nothing

        ' True only when Read returned a row.
        Return blnProblemExists

    End Function

    ''' <summary>
    ''' Saves the current field values to tbl_Problems. A count of rows with this ProblemID decides
    ''' the path. When the count is zero, it inserts a row with an explicit ProblemID and then a
    ''' tbl_ProblemEscalations row with ten NULL triggers. Otherwise it updates the editable
    ''' columns. Statements are built as plain text: integers formatted directly, strings
    ''' quote-doubled, dates in an invariant format. Returns True when the last statement executed
    ''' affected at least one row.
    ''' </summary>
    Public Function SetProblemDetails() As Boolean

        Dim strColumns As String = String.Empty
        Dim strValues As String = String.Empty
        Dim strCommand As String = String.Empty
        Dim intNumRowsAffected As Integer = 0
        Dim intNumRows As Integer = 0
        Dim blnUpdateOK As Boolean = False
        Dim blnInsert As Boolean = False
        Dim intXferSite As Integer = 0

        Dim oDatabase As SqlDatabase = Nothing
        Dim drResults As SqlDataReader

        blnUpdateOK = False
        ' Insert is the default and is switched off only when the count finds the ID. The
        ' replication value computed next is CInt(2 ^ SiteID), so SiteID 0 gives 1 and SiteID 5
        ' gives 32. SiteID 31 or more exceeds Integer and makes CInt throw OverflowException.
        ' Negative values round to 0; for example, 2 ^ -1 = 0.5 rounds to 0.
        blnInsert = True

        'ESTABLISH CORRECT SYS REPLICATION CODE
        intXferSite = CInt(Pow(2, Me.SiteID))

        oDatabase = New SqlDatabase(strConnectionString)

        'DETERMINE IF PROBLEM IS TO BE INSERTED OR UPDATED
        strCommand = "SELECT COUNT(ProblemID) AS NumRec FROM tbl_Problems WHERE ProblemID = " & intProblemID.ToString

        ' COUNT with no GROUP BY returns exactly one row, so Read succeeds whenever the query
        ' itself runs.
        drResults = oDatabase.ExecuteReader(CommandType.Text, strCommand)

        intNumRows = 0

        If drResults.Read Then
            intNumRows = drResults("NumRec")
        End If

        ' Any nonzero count takes the update path, and the update's WHERE then applies to every
        ' row carrying that ProblemID.
        If intNumRows <> 0 Then
            blnInsert = False
        End If

        ' The count reader is closed before the write statement runs.
        drResults.Close()
        drResults = Nothing

        If blnInsert Then

            'CONSTRUCT INSERT QUERY

            strColumns = "(ProblemID, ProblemPID, SiteID, SysReplication, HDUserID, DateEntered, LastUpdated, Closed, PerformedOn, ResUserID, ClosureTypeID, ElapsedTime, ProblemTypeID, ReceivedByID, ProblemStatusID, Subject, Description, SolutionTypeID, Solution, PriorityID, Key1, Key2, Key3, RiskID, ProductTypeID, ProductID, ImpactID, UrgencyID, ServiceAreaID, SymptomCodeID, CauseCodeID, DueDate, EstSolDate, QueueID, GroupID, UserID, CompanyID, ContactID, CompanyIDGUID, ContactIDGUID, CompanyName, JobTitle, FirstName, LastName, Email, Username, Phone, Division, Department, Location, Computer, ReqCompanyID, ReqContactID, ReqCompanyIDGUID, ReqContactIDGUID, ReqCompanyName, ReqJobTitle, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer, BusinessImpactAnalysis, BusinessProductivityLoss, TechnicalResources, RootCauseKnownError, RootCauseDateDetermined, RootCauseDeterminedByID, RootCauseTimeSpent, RootCauseCodeID, RootCauseDetails, WorkaroundDateCreated, WorkaroundCreatedByID, WorkaroundTimeSpent, WorkaroundCategoryID, WorkaroundTitle, WorkaroundDetails, Notification, EmailNotification, ClosedOnCall, OpenNotificationOnLog, CloseNotificationOnLog, ProblemLocked)"

            ' strColumns and this value list must line up one for one, so a new column needs its
            ' value inserted at the same position. DateEntered and LastUpdated both take Now in
            ' yyyyMMdd HH:mm:ss with the invariant culture. SQL Server reads that form the same
            ' way under any language setting. The two Now calls are separate, so the stamps can
            ' differ if a second passes between them.
            strValues = "(" & intProblemID.ToString & ", " & intProblemPID.ToString & ", " & intSiteID.ToString & ", " & intXferSite.ToString & ", " & HDUserID.ToString & ", '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "

            ' MinValue becomes the bare literal NULL, without quotes; any other date is sent as a
            ' quoted string.
            If datClosed = DateTime.MinValue Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datClosed.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If datPerformedOn = DateTime.MinValue Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datPerformedOn.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' Doubling single quotes keeps each text a single literal, so "it's" is sent as
            ' N'it''s'. The N prefix keeps non-ASCII characters intact.
            strValues = strValues & intResUserID.ToString & ", " & intClosureTypeID.ToString & ", " & intElapsedTime.ToString & ", " & intProblemTypeID.ToString & ", " & intReceivedByID.ToString & ", " & intProblemStatusID.ToString & ", " & "N'" & Replace(strProblem, "'", "''") & "', " & "N'" & Replace(strDescription, "'", "''") & "', " & intSolutionTypeID.ToString & ", N'" & Replace(strSolution, "'", "''") & "', " & intPriorityID.ToString & ", " & intKey1.ToString & ", " & intKey2.ToString & ", " & intKey3.ToString & ", " & intRiskID.ToString & ", " & intProductTypeID.ToString & ", " & intProductID.ToString & ", " & intImpactID.ToString & ", " & intUrgencyID.ToString & ", " & intServiceAreaID.ToString & ", " & intSymptomCodeID.ToString & ", " & intCauseCodeID.ToString & ", "

            ' DueDate and EstSolDate follow the same MinValue-to-NULL rule.
            If datDueDate = DateTime.MinValue Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datDueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If datEstSolDate = DateTime.MinValue Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datEstSolDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' The company and contact GUID strings are quoted without the N prefix. The
            ' known-error value is whatever text DBTools.DBBoolean produces.
            strValues = strValues & intQueueID.ToString & ", " & intSkillGroupID.ToString & ", " & intUserID.ToString & ", " & intCompanyID.ToString & ", " & intContactID.ToString & ", '" & Replace(strCompanyIDGUID, "'", "''") & "', '" & Replace(strContactIDGUID, "'", "''") & "', N'" & Replace(strCompanyName, "'", "''") & "', N'" & Replace(strJobTitle, "'", "''") & "', N'" & Replace(strFirstName, "'", "''") & "', N'" & Replace(strLastName, "'", "''") & "', N'" & Replace(strEmail, "'", "''") & "', N'" & Replace(strUsername, "'", "''") & "', N'" & Replace(strPhone, "'", "''") & "', N'" & Replace(strDivision, "'", "''") & "', N'" & Replace(strDepartment, "'", "''") & "', N'" & Replace(strLocation, "'", "''") & "', N'" & Replace(strComputer, "'", "''") & "', " & intReqCompanyID.ToString & ", " & intReqContactID.ToString & ", '" & Replace(strReqCompanyIDGUID, "'", "''") & "', '" & Replace(strReqContactIDGUID, "'", "''") & "', N'" & Replace(strReqCompanyName, "'", "''") & "', N'" & Replace(strReqJobTitle, "'", "''") & "', N'" & Replace(strReqFirstName, "'", "''") & "', N'" & Replace(strReqLastName, "'", "''") & "', N'" & Replace(strReqEmail, "'", "''") & "', N'" & Replace(strReqUsername, "'", "''") & "', N'" & Replace(strReqPhone, "'", "''") & "', N'" & Replace(strReqDivision, "'", "''") & "', N'" & Replace(strReqDepartment, "'", "''") & "', N'" & Replace(strReqLocation, "'", "''") & "', N'" & Replace(strReqComputer, "'", "''") & "', N'" & Replace(strBusinessImpactAnalysis, "'", "''") & "', N'" & Replace(strBusinessProductivityLoss, "'", "''") & "', N'" & Replace(strTechnicalResources, "'", "''") & "', " & DBTools.DBBoolean(blnRootCauseKnownError) & ", "

            If datRootCauseDateDetermined = DateTime.MinValue Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datRootCauseDateDetermined.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            strValues = strValues & intRootCauseDeterminedByID.ToString & ", " & intRootCauseTimeSpent.ToString & ", " & intRootCauseCodeID.ToString & ", N'" & Replace(strRootCauseDetails, "'", "''") & "', "

            If datWorkaroundDateCreated = DateTime.MinValue Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datWorkaroundDateCreated.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' The trailing 1 and 0 fill Notification and EmailNotification, so a new row gets
            ' these constants whatever the matching properties hold.
            strValues = strValues & intWorkaroundCreatedByID.ToString & ", " & intWorkaroundTimeSpent.ToString & ", " & intWorkaroundCategoryID.ToString & ", N'" & Replace(strWorkaroundTitle, "'", "''") & "', N'" & Replace(strWorkaroundDetails, "'", "''") & "', 1, 0"

            ' Flags are appended as 1 or 0 in column order: ClosedOnCall, then
            ' OpenNotificationOnLog, then CloseNotificationOnLog.
            If blnClosedOnCall Then
                strValues = strValues & ",1 "
            Else
                strValues = strValues & ",0 "
            End If

            If blnOpenNotificationOnLog Then
                strValues = strValues & ",1 "
            Else
                strValues = strValues & ",0 "
            End If

            If blnCloseNotificationOnLog Then
                strValues = strValues & ",1 "
            Else
                strValues = strValues & ",0 "
            End If

            ' The final 0 fills ProblemLocked and closes the value list.
            strValues = strValues & ",0)"

            ' The VALUES list is appended to the column list to form a single INSERT statement.
            strCommand = "INSERT INTO tbl_Problems " & strColumns & " VALUES " & strValues

        Else

            'CONSTRUCT UPDATE QUERY

            strCommand = "UPDATE tbl_Problems Set " & _
                         "SysReplication = " & intXferSite.ToString & ", " & _
                         "LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                         "ProblemTypeID = " & intProblemTypeID.ToString & ", " & _
                         "ReceivedByID = " & intReceivedByID.ToString & ", " & _
                         "ProblemStatusID = " & intProblemStatusID.ToString & ", " & _
                         "Subject = N'" & Replace(strProblem, "'", "''") & "', " & _
                         "Description = N'" & Replace(strDescription, "'", "''") & "', " & _
                         "SolutionTypeID = " & intSolutionTypeID.ToString & ", " & _
                         "Solution = N'" & Replace(strSolution, "'", "''") & "', " & _
                         "PriorityID = " & intPriorityID.ToString & ", " & _
                         "Key1 = " & intKey1.ToString & ", " & _
                         "Key2 = " & intKey2.ToString & ", " & _
                         "Key3 = " & intKey3.ToString & ", " & _
                         "RiskID = " & intRiskID.ToString & ", " & _
                         "ProductTypeID = " & intProductTypeID.ToString & ", " & _
                         "ProductID = " & intProductID.ToString & ", " & _
                         "ImpactID = " & intImpactID.ToString & ", " & _
                         "UrgencyID = " & intUrgencyID.ToString & ", " & _
                         "ServiceAreaID = " & intServiceAreaID.ToString & ", " & _
                         "SymptomCodeID = " & intSymptomCodeID.ToString & ", " & _
                         "CauseCodeID = " & intCauseCodeID.ToString & ", "

            ' An update can clear these dates, because MinValue sets the column to NULL. The
            ' update never names ProblemPID, SiteID, HDUserID, DateEntered, Closed, PerformedOn,
            ' DateStarted, ResUserID, ClosureTypeID, ElapsedTime or any flag column, so all of
            ' those keep their stored values.
            If datDueDate = DateTime.MinValue Then
                strCommand = strCommand & "DueDate = NULL, "
            Else
                strCommand = strCommand & "DueDate = '" & datDueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If datEstSolDate = DateTime.MinValue Then
                strCommand = strCommand & "EstSolDate = NULL, "
            Else
                strCommand = strCommand & "EstSolDate = '" & datEstSolDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' GroupID receives the skill group ID. The requestor columns use the same quoting
            ' rules as the insert.
            strCommand = strCommand & "QueueID = " & intQueueID.ToString & ", " & _
                         "GroupID = " & intSkillGroupID.ToString & ", " & _
                         "UserID = " & intUserID.ToString & ", " & _
                         "CompanyID = " & intCompanyID.ToString & ", " & _
                         "ContactID = " & intContactID.ToString & ", " & _
                         "CompanyIDGUID = '" & Replace(strCompanyIDGUID, "'", "''") & "', " & _
                         "ContactIDGUID = '" & Replace(strContactIDGUID, "'", "''") & "', " & _
                         "CompanyName = N'" & Replace(strCompanyName, "'", "''") & "', " & _
                         "JobTitle = N'" & Replace(strJobTitle, "'", "''") & "', " & _
                         "FirstName = N'" & Replace(strFirstName, "'", "''") & "', " & _
                         "LastName = N'" & Replace(strLastName, "'", "''") & "', " & _
                         "Email = N'" & Replace(strEmail, "'", "''") & "', " & _
                         "Username = N'" & Replace(strUsername, "'", "''") & "', " & _
                         "Phone = N'" & Replace(strPhone, "'", "''") & "', " & _
                         "Division = N'" & Replace(strDivision, "'", "''") & "', " & _
                         "Department = N'" & Replace(strDepartment, "'", "''") & "', " & _
                         "Location = N'" & Replace(strLocation, "'", "''") & "', " & _
                         "Computer = N'" & Replace(strComputer, "'", "''") & "', " & _
                         "ReqCompanyID = " & intReqCompanyID.ToString & ", " & _
                         "ReqContactID = " & intReqContactID.ToString & ", " & _
                         "ReqCompanyIDGUID = '" & Replace(strReqCompanyIDGUID, "'", "''") & "', " & _
                         "ReqContactIDGUID = '" & Replace(strReqContactIDGUID, "'", "''") & "', " & _
                         "ReqCompanyName = N'" & Replace(strReqCompanyName, "'", "''") & "', " & _
                         "ReqJobTitle = N'" & Replace(strReqJobTitle, "'", "''") & "', " & _
                         "ReqFirstName = N'" & Replace(strReqFirstName, "'", "''") & "', " & _
                         "ReqLastName = N'" & Replace(strReqLastName, "'", "''") & "', " & _
                         "ReqEmail = N'" & Replace(strReqEmail, "'", "''") & "', " & _
                         "ReqUsername = N'" & Replace(strReqUsername, "'", "''") & "', " & _
                         "ReqPhone = N'" & Replace(strReqPhone, "'", "''") & "', " & _
                         "ReqDivision = N'" & Replace(strReqDivision, "'", "''") & "', " & _
                         "ReqDepartment = N'" & Replace(strReqDepartment, "'", "''") & "', " & _
                         "ReqLocation = N'" & Replace(strReqLocation, "'", "''") & "', " & _
                         "ReqComputer = N'" & Replace(strReqComputer, "'", "''") & "', " & _
                         "BusinessImpactAnalysis = N'" & Replace(strBusinessImpactAnalysis, "'", "''") & "', " & _
                         "BusinessProductivityLoss = N'" & Replace(strBusinessProductivityLoss, "'", "''") & "', " & _
                         "TechnicalResources = N'" & Replace(strTechnicalResources, "'", "''") & "', " & _
                         "RootCauseKnownError = " & DBTools.DBBoolean(blnRootCauseKnownError) & ", "

            ' The root cause date uses the same MinValue-to-NULL rule.
            If datRootCauseDateDetermined = DateTime.MinValue Then
                strCommand = strCommand & "RootCauseDateDetermined = NULL, "
            Else
                strCommand = strCommand & "RootCauseDateDetermined = '" & datRootCauseDateDetermined.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            strCommand = strCommand & "RootCauseDeterminedByID = " & intRootCauseDeterminedByID.ToString & ", " & _
                         "RootCauseTimeSpent = " & intRootCauseTimeSpent.ToString & ", " & _
                         "RootCauseCodeID = " & intRootCauseCodeID.ToString & ", " & _
                         "RootCauseDetails = N'" & Replace(strRootCauseDetails, "'", "''") & "', "

            If datWorkaroundDateCreated = DateTime.MinValue Then
                strCommand = strCommand & "WorkaroundDateCreated = NULL, "
            Else
                strCommand = strCommand & "WorkaroundDateCreated = '" & datWorkaroundDateCreated.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' The WHERE clause comes last and uses the same ProblemID as the count query, so the
            ' update reaches whichever rows the count found.
            strCommand = strCommand & "WorkaroundCreatedByID = " & intWorkaroundCreatedByID.ToString & ", " & _
                         "WorkaroundTimeSpent = " & intWorkaroundTimeSpent.ToString & ", " & _
                         "WorkaroundCategoryID = " & intWorkaroundCategoryID.ToString & ", " & _
                         "WorkaroundTitle = N'" & Replace(strWorkaroundTitle, "'", "''") & "', " & _
                         "WorkaroundDetails = N'" & Replace(strWorkaroundDetails, "'", "''") & "' WHERE ProblemID = " & intProblemID.ToString

        End If

        intNumRowsAffected = 0
        ' ExecuteNonQuery returns the number of rows affected. On the update path this is the
        ' figure tested below.
        intNumRowsAffected = oDatabase.ExecuteNonQuery(CommandType.Text, strCommand)

        ' A newly inserted problem also gets one escalation row.
        If blnInsert Then

            strColumns = "(ProblemID, SiteID, Trigger1, Trigger2, Trigger3, Trigger4, Trigger5, Trigger6, Trigger7, Trigger8, Trigger9, Trigger10, SysReplication)"

            ' All ten triggers start as NULL. SysReplication here is the object's
            ' intSysReplication as currently held, which is separate from the intXferSite value
            ' written to the problem row.
            strValues = "(" & intProblemID.ToString & ", " & _
                           intSiteID.ToString & ", " & _
                           "NULL, " & _
                           "NULL, " & _
                           "NULL, " & _
                           "NULL, " & _
                           "NULL, " & _
                           "NULL, " & _
                           "NULL, " & _
                           "NULL, " & _
                           "NULL, " & _
                           "NULL, " & _
                           intSysReplication.ToString & ")"

            strCommand = "INSERT INTO tbl_ProblemEscalations " & strColumns & " VALUES " & strValues

            ' Reassigned here, so on the insert path the result reflects the escalation insert,
            ' not the problem insert.
            intNumRowsAffected = 0
            intNumRowsAffected = oDatabase.ExecuteNonQuery(CommandType.Text, strCommand)

        End If

        ' On the update path, 0 rows affected means no row matched at write time, and the method
        ' returns False.
        If intNumRowsAffected <> 0 Then blnUpdateOK = True

        oDatabase = Nothing

        Return blnUpdateOK

    End Function

    ''' <summary>
    ''' Sets Trigger1 through Trigger10 to 0 on the escalation row for the current ProblemID. It
    ''' also stamps SysReplication with 2 raised to SiteID. It returns False only when
    ''' ExecuteNonQuery throws. A ProblemID with no escalation row updates nothing but still returns
    ''' True, because the affected-row count is not checked.
    ''' </summary>
    Public Function ResetProblemEscalationTriggerStatus() As Boolean

        Dim strCommand As String = String.Empty
        ' This local hides the field of the same name, so this method leaves the SysReplication
        ' property unchanged.
        Dim intSysReplication As Integer = 0
        Dim oDatabase As SqlDatabase = Nothing
        Dim blnUpdateOK As Boolean = True

        ' Same calculation and overflow limit as SetProblemDetails; for example, SiteID 2 gives 4.
        intSysReplication = CInt(Pow(2, Me.SiteID))

        oDatabase = New SqlDatabase(strConnectionString)

        ' Resets the triggers to 0, whereas the insert in SetProblemDetails creates them as NULL.
        strCommand = "UPDATE tbl_ProblemEscalations Set " & _
                     "Trigger1 = 0, " & _
                     "Trigger2 = 0, " & _
                     "Trigger3 = 0, " & _
                     "Trigger4 = 0, " & _
                     "Trigger5 = 0, " & _
                     "Trigger6 = 0, " & _
                     "Trigger7 = 0, " & _
                     "Trigger8 = 0, " & _
                     "Trigger9 = 0, " & _
                     "Trigger10 = 0, " & _
                     "SysReplication = " & intSysReplication.ToString & " WHERE ProblemID = " & intProblemID.ToString

        ' Any exception is caught here, and callers see only the Boolean.
        Try
            oDatabase.ExecuteNonQuery(CommandType.Text, strCommand)
        Catch ex As Exception
            blnUpdateOK = False
        End Try

        oDatabase = Nothing

        Return blnUpdateOK

    End Function

    ''' <summary>
    ''' Compares an old and a new snapshot field by field and logs each difference through
    ''' oProblemActionDetails.Update_AuditLog. Each field has its own numeric action code, except
    ''' the three key tiers, which share 99. It writes nothing itself. Several branches first
    ''' refresh display names on both snapshots, so the objects passed in are modified. Each entry
    ''' uses this instance's SiteID. intHDUserID is the parameter, which hides the field of the same
    ''' name. Returns True once all checks finish.
    ''' </summary>
    Public Function GenerateAuditLogs(
        intHDUserID As Integer,
        oProblemDetailsOld As ProblemDetails,
        oProblemDetailsNew As ProblemDetails,
        oProblemActionDetails As ProblemActionDetails,
        oGlobalSettings As GlobalSettings,
        strAssignmentAlertComments As String,
        Optional strGeoLocation As String = ""
        ) As Boolean

        ' Reused for every entry; each branch overwrites it completely before use.
        Dim strTemp As String = String.Empty

        'THIS PROCEDURE CHECKS WHETHER ANY OF THE PROBLEM SCREEN FIELDS HAVE BEEN UPDATED & GENERATES THE NECESSARY AUDIT LOGS

        'Problem
        If oProblemDetailsNew.Problem <> oProblemDetailsOld.Problem Then
            ' The subject is HTML-encoded and separated with <br> tags, so a subject containing
            ' "<b>" is stored as "&lt;b&gt;". The leading label is fetched from
            ' oGlobalSettings.SysLabels by key.
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel33") & " updated from<br><br>" & System.Net.WebUtility.HtmlEncode(oProblemDetailsOld.Problem) & "<br><br>to<br><br>" & System.Net.WebUtility.HtmlEncode(oProblemDetailsNew.Problem)
            ' ProblemID and subject come from the new snapshot, so every entry carries the subject
            ' as it stands after the edit.
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 92, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Description
        If oProblemDetailsNew.Description <> oProblemDetailsOld.Description Then
            ' Uses the same <br> layout as the subject entry, with action code 93.
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel5") & " updated from<br><br>" & oProblemDetailsOld.Description & "<br><br>to<br><br>" & oProblemDetailsNew.Description
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 93, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Problem Type
        If oProblemDetailsNew.intProblemTypeID <> oProblemDetailsOld.intProblemTypeID Then
            ' Compares the private ID fields directly, which is allowed because both objects are
            ' ProblemDetails. The texts shown are the ProblemType values already held on each
            ' snapshot, so they are only as current as the loads that filled them.
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel35") & " updated from " & oProblemDetailsOld.ProblemType & " to " & oProblemDetailsNew.ProblemType
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 94, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Received By
        If oProblemDetailsNew.ReceivedByID <> oProblemDetailsOld.ReceivedByID Then
            ' SysLabel1 sits inside the sentence here, giving "The <label> Received By has been
            ' updated from X to Y".
            strTemp = "The " & oGlobalSettings.SysLabels.Item("SysLabel1") & " Received By has been updated from " & oProblemDetailsOld.ReceivedBy & " to " & oProblemDetailsNew.ReceivedBy
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 95, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Solution Type
        If oProblemDetailsNew.SolutionTypeID <> oProblemDetailsOld.SolutionTypeID Then
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel6") & " updated from " & oProblemDetailsOld.SolutionType & " to " & oProblemDetailsNew.SolutionType
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 96, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Solution
        If oProblemDetailsNew.Solution <> oProblemDetailsOld.Solution Then
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel7") & " updated from " & oProblemDetailsOld.Solution & " to " & oProblemDetailsNew.Solution
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 97, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Priority
        If oProblemDetailsNew.PriorityID <> oProblemDetailsOld.PriorityID Then
            ' Priority has no text property, so the entry shows raw IDs, for example "updated from
            ' 2 to 3".
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel11") & " updated from " & oProblemDetailsOld.PriorityID.ToString() & " to " & oProblemDetailsNew.PriorityID.ToString()
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 98, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        '1st Tier
        If oProblemDetailsNew.Key1 <> oProblemDetailsOld.Key1 Then
            ' Key texts are looked up afresh with GetKeyByID and stored on both snapshots before
            ' the entry is built. A tier ID of 0 appears as "Unassigned".
            oProblemDetailsOld.Key1Text = GetKeyByID(1, oProblemDetailsOld.Key1)
            oProblemDetailsNew.Key1Text = GetKeyByID(1, oProblemDetailsNew.Key1)
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel12") & " updated from " & oProblemDetailsOld.Key1Text & " to " & oProblemDetailsNew.Key1Text
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 99, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        '2nd Tier
        If oProblemDetailsNew.Key2 <> oProblemDetailsOld.Key2 Then
            ' Tier 2 uses lookup level 2 but the same action code 99 as tiers 1 and 3, so these
            ' entries differ only in their text.
            oProblemDetailsOld.Key2Text = GetKeyByID(2, oProblemDetailsOld.Key2)
            oProblemDetailsNew.Key2Text = GetKeyByID(2, oProblemDetailsNew.Key2)
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel13") & " updated from " & oProblemDetailsOld.Key2Text & " to " & oProblemDetailsNew.Key2Text
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 99, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        '3rd Tier
        If oProblemDetailsNew.Key3 <> oProblemDetailsOld.Key3 Then
            oProblemDetailsOld.Key3Text = GetKeyByID(3, oProblemDetailsOld.Key3)
            oProblemDetailsNew.Key3Text = GetKeyByID(3, oProblemDetailsNew.Key3)
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel14") & " updated from " & oProblemDetailsOld.Key3Text & " to " & oProblemDetailsNew.Key3Text
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 99, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Urgency
        If oProblemDetailsNew.UrgencyID <> oProblemDetailsOld.UrgencyID Then
            ' Urgency, risk, product type, product, impact, service area, symptom code and cause
            ' code use fixed English wording, the texts already loaded on each snapshot, and
            ' action codes 107 to 114 in that order.
            strTemp = "Urgency updated from " & oProblemDetailsOld.Urgency & " to " & oProblemDetailsNew.Urgency
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 107, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Risk
        If oProblemDetailsNew.RiskID <> oProblemDetailsOld.RiskID Then
            strTemp = "Risk updated from " & oProblemDetailsOld.Risk & " to " & oProblemDetailsNew.Risk
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 108, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Product Type
        If oProblemDetailsNew.ProductTypeID <> oProblemDetailsOld.ProductTypeID Then
            strTemp = "Product Type updated from " & oProblemDetailsOld.ProductType & " to " & oProblemDetailsNew.ProductType
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 109, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Product
        If oProblemDetailsNew.ProductID <> oProblemDetailsOld.ProductID Then
            strTemp = "Product updated from " & oProblemDetailsOld.Product & " to " & oProblemDetailsNew.Product
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 110, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Impact
        If oProblemDetailsNew.ImpactID <> oProblemDetailsOld.ImpactID Then
            strTemp = "Impact updated from " & oProblemDetailsOld.Impact & " to " & oProblemDetailsNew.Impact
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 111, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Service Area
        If oProblemDetailsNew.ServiceAreaID <> oProblemDetailsOld.ServiceAreaID Then
            strTemp = "Service Area updated from " & oProblemDetailsOld.ServiceArea & " to " & oProblemDetailsNew.ServiceArea
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 112, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Symptom Code
        If oProblemDetailsNew.SymptomCodeID <> oProblemDetailsOld.SymptomCodeID Then
            strTemp = "Symptom Code updated from " & oProblemDetailsOld.SymptomCode & " to " & oProblemDetailsNew.SymptomCode
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 113, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Cause Code
        If oProblemDetailsNew.CauseCodeID <> oProblemDetailsOld.CauseCodeID Then
            strTemp = "Cause Code updated from " & oProblemDetailsOld.CauseCode & " to " & oProblemDetailsNew.CauseCode
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 114, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Queue
        If oProblemDetailsNew.QueueID <> oProblemDetailsOld.QueueID Then
            ' Queue, group and user changes refresh their names through lookups and pass
            ' strAssignmentAlertComments as an extra argument, which every other entry leaves
            ' empty. A queue ID with no tbl_Queues row shows as "Not Assigned".
            oProblemDetailsOld.QueueName = GetQueueNameByID(oProblemDetailsOld.QueueID)
            oProblemDetailsNew.QueueName = GetQueueNameByID(oProblemDetailsNew.QueueID)
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel8") & " changed from " & oProblemDetailsOld.QueueName & " to " & oProblemDetailsNew.QueueName
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 100, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, strAssignmentAlertComments, "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Skill Group
        If oProblemDetailsNew.SkillGroupID <> oProblemDetailsOld.SkillGroupID Then
            oProblemDetailsOld.SkillGroupName = GetSkillGroupNameByID(oProblemDetailsOld.SkillGroupID)
            oProblemDetailsNew.SkillGroupName = GetSkillGroupNameByID(oProblemDetailsNew.SkillGroupID)
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel9") & " changed from " & oProblemDetailsOld.SkillGroupName & " to " & oProblemDetailsNew.SkillGroupName
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 101, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, strAssignmentAlertComments, "", 0, 0, 1, 1, strGeoLocation)
        End If

        'USER
        If oProblemDetailsNew.UserID <> oProblemDetailsOld.UserID Then
            ' GetUserFullNameByID returns "Not Assigned" when no user row matches. Changing UserID
            ' from 0 to a real user therefore logs "from Not Assigned to <name>" unless a user
            ' with ID 0 exists.
            oProblemDetailsOld.UserFullName = GetUserFullNameByID(oProblemDetailsOld.UserID)
            oProblemDetailsNew.UserFullName = GetUserFullNameByID(oProblemDetailsNew.UserID)
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel20") & " changed from " & oProblemDetailsOld.UserFullName & " to " & oProblemDetailsNew.UserFullName
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 102, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, strAssignmentAlertComments, "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Due Date
        If oProblemDetailsNew.DueDate <> DateTime.MinValue Then
            ' Logged only when the new date is not MinValue, so clearing a due date writes no
            ' entry while setting or changing one does. The dates appear in the text through
            ' DateTime.ToString with the current culture.
            If oProblemDetailsNew.DueDate <> oProblemDetailsOld.DueDate Then
                strTemp = "Due Date updated from " & oProblemDetailsOld.DueDate.ToString() & " to " & oProblemDetailsNew.DueDate.ToString()
                oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 103, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
            End If
        End If

        'Estimated Solution Date
        If oProblemDetailsNew.EstSolDate <> DateTime.MinValue Then
            ' The estimated solution date follows the same rule, so clearing it is not logged.
            If oProblemDetailsNew.EstSolDate <> oProblemDetailsOld.EstSolDate Then
                strTemp = "Estimated Solution Date updated from " & oProblemDetailsOld.EstSolDate.ToString() & " to " & oProblemDetailsNew.EstSolDate.ToString()
                oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 104, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
            End If
        End If

        'Requestor Details
        If oProblemDetailsNew.CompanyName <> oProblemDetailsOld.CompanyName Or oProblemDetailsNew.Username <> oProblemDetailsOld.Username Or oProblemDetailsNew.FirstName <> oProblemDetailsOld.FirstName Or oProblemDetailsNew.LastName <> oProblemDetailsOld.LastName _
            Or oProblemDetailsNew.Email <> oProblemDetailsOld.Email Or oProblemDetailsNew.Phone <> oProblemDetailsOld.Phone Or oProblemDetailsNew.Division <> oProblemDetailsOld.Division Or oProblemDetailsNew.Department <> oProblemDetailsOld.Department Or oProblemDetailsNew.Location <> oProblemDetailsOld.Location Or oProblemDetailsNew.Computer <> oProblemDetailsOld.Computer Then
            ' A single entry lists every old and every new primary requestor value, separated by
            ' vbCrLf line breaks instead of <br>. It is written when any compared contact field
            ' differs.
            strTemp = "The Primary Requestor has been updated from " & vbCrLf & vbCrLf & _
            "Company: " & oProblemDetailsOld.CompanyName & vbCrLf & _
            "JobTitle: " & oProblemDetailsOld.JobTitle & vbCrLf & _
            "First Name: " & oProblemDetailsOld.FirstName & vbCrLf & _
            "LastName: " & oProblemDetailsOld.LastName & vbCrLf & _
            "Email: " & oProblemDetailsOld.Email & vbCrLf & _
            "Phone: " & oProblemDetailsOld.Phone & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel15") & ": " & oProblemDetailsOld.Division & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel16") & ": " & oProblemDetailsOld.Department & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel17") & ": " & oProblemDetailsOld.Location & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel18") & ": " & oProblemDetailsOld.Computer & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel19") & ": " & oProblemDetailsOld.Username & vbCrLf & _
            vbCrLf & "To " & vbCrLf & vbCrLf & _
            "Company: " & oProblemDetailsNew.CompanyName & vbCrLf & _
            "JobTitle: " & oProblemDetailsNew.JobTitle & vbCrLf & _
            "First Name: " & oProblemDetailsNew.FirstName & vbCrLf & _
            "LastName: " & oProblemDetailsNew.LastName & vbCrLf & _
            "Email: " & oProblemDetailsNew.Email & vbCrLf & _
            "Phone: " & oProblemDetailsNew.Phone & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel15") & ": " & oProblemDetailsNew.Division & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel16") & ": " & oProblemDetailsNew.Department & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel17") & ": " & oProblemDetailsNew.Location & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel18") & ": " & oProblemDetailsNew.Computer & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel19") & ": " & oProblemDetailsNew.Username & vbCrLf
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 105, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Secondary Requestor Details
        If oProblemDetailsNew.ReqCompanyName <> oProblemDetailsOld.ReqCompanyName Or oProblemDetailsNew.ReqUsername <> oProblemDetailsOld.ReqUsername Or oProblemDetailsNew.ReqFirstName <> oProblemDetailsOld.ReqFirstName Or oProblemDetailsNew.ReqLastName <> oProblemDetailsOld.ReqLastName _
            Or oProblemDetailsNew.ReqEmail <> oProblemDetailsOld.ReqEmail Or oProblemDetailsNew.ReqPhone <> oProblemDetailsOld.ReqPhone Or oProblemDetailsNew.ReqDivision <> oProblemDetailsOld.ReqDivision Or oProblemDetailsNew.ReqDepartment <> oProblemDetailsOld.ReqDepartment Or oProblemDetailsNew.ReqLocation <> oProblemDetailsOld.ReqLocation Or oProblemDetailsNew.ReqComputer <> oProblemDetailsOld.ReqComputer Then
            ' The Req-prefixed secondary requestor gets the same layout, with action code 106.
            strTemp = "The Secondary Requestor has been updated from " & vbCrLf & vbCrLf & _
            "Company: " & oProblemDetailsOld.ReqCompanyName & vbCrLf & _
            "JobTitle: " & oProblemDetailsOld.ReqJobTitle & vbCrLf & _
            "First Name: " & oProblemDetailsOld.ReqFirstName & vbCrLf & _
            "LastName: " & oProblemDetailsOld.ReqLastName & vbCrLf & _
            "Email: " & oProblemDetailsOld.ReqEmail & vbCrLf & _
            "Phone: " & oProblemDetailsOld.ReqPhone & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel15") & ": " & oProblemDetailsOld.ReqDivision & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel16") & ": " & oProblemDetailsOld.ReqDepartment & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel17") & ": " & oProblemDetailsOld.ReqLocation & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel18") & ": " & oProblemDetailsOld.ReqComputer & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel19") & ": " & oProblemDetailsOld.ReqUsername & vbCrLf & _
            vbCrLf & "To " & vbCrLf & vbCrLf & _
            "Company: " & oProblemDetailsNew.ReqCompanyName & vbCrLf & _
            "JobTitle: " & oProblemDetailsNew.ReqJobTitle & vbCrLf & _
            "First Name: " & oProblemDetailsNew.ReqFirstName & vbCrLf & _
            "LastName: " & oProblemDetailsNew.ReqLastName & vbCrLf & _
            "Email: " & oProblemDetailsNew.ReqEmail & vbCrLf & _
            "Phone: " & oProblemDetailsNew.ReqPhone & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel15") & ": " & oProblemDetailsNew.ReqDivision & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel16") & ": " & oProblemDetailsNew.ReqDepartment & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel17") & ": " & oProblemDetailsNew.ReqLocation & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel18") & ": " & oProblemDetailsNew.ReqComputer & vbCrLf & _
            oGlobalSettings.SysLabels.Item("SysLabel19") & ": " & oProblemDetailsNew.ReqUsername & vbCrLf
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 106, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Business Impact Analysis
        If oProblemDetailsNew.BusinessImpactAnalysis <> oProblemDetailsOld.BusinessImpactAnalysis Then
            ' The three business analysis texts are HTML-encoded like the subject and use action
            ' codes 115, 116 and 117.
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel37") & " updated from<br><br>" & System.Net.WebUtility.HtmlEncode(oProblemDetailsOld.BusinessImpactAnalysis) & "<br><br>to<br><br>" & System.Net.WebUtility.HtmlEncode(oProblemDetailsNew.BusinessImpactAnalysis)
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 115, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Business Productivity Loss
        If oProblemDetailsNew.BusinessProductivityLoss <> oProblemDetailsOld.BusinessProductivityLoss Then
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel38") & " updated from<br><br>" & System.Net.WebUtility.HtmlEncode(oProblemDetailsOld.BusinessProductivityLoss) & "<br><br>to<br><br>" & System.Net.WebUtility.HtmlEncode(oProblemDetailsNew.BusinessProductivityLoss)
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 116, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Technical Resources
        If oProblemDetailsNew.TechnicalResources <> oProblemDetailsOld.TechnicalResources Then
            strTemp = oGlobalSettings.SysLabels.Item("SysLabel39") & " updated from<br><br>" & System.Net.WebUtility.HtmlEncode(oProblemDetailsOld.TechnicalResources) & "<br><br>to<br><br>" & System.Net.WebUtility.HtmlEncode(oProblemDetailsNew.TechnicalResources)
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 117, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Root Cause Date Determined
        If Not oProblemDetailsNew.datRootCauseDateDetermined = DateTime.MinValue Then
            ' Applies the same skip-when-MinValue rule as Due Date, reading the private date
            ' fields directly.
            If oProblemDetailsNew.datRootCauseDateDetermined <> oProblemDetailsOld.datRootCauseDateDetermined Then
                strTemp = "Root Cause Date Determined updated from " & oProblemDetailsOld.datRootCauseDateDetermined.ToString & " to " & oProblemDetailsNew.datRootCauseDateDetermined.ToString
                oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 118, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
            End If
        End If

        'Root Cause Determined By ID
        If oProblemDetailsNew.RootCauseDeterminedByID <> oProblemDetailsOld.RootCauseDeterminedByID Then
            ' The user's name is looked up and stored on both snapshots. Depending on which name
            ' columns are NULL, the result is "first last", the first name alone, a space followed
            ' by the last name, or "".
            oProblemDetailsOld.RootCauseDeterminedByFullName = GetUserFullNameByID(oProblemDetailsOld.RootCauseDeterminedByID)
            oProblemDetailsNew.RootCauseDeterminedByFullName = GetUserFullNameByID(oProblemDetailsNew.RootCauseDeterminedByID)
            strTemp = "Root Cause Determined By changed from " & oProblemDetailsOld.RootCauseDeterminedByFullName & " to " & oProblemDetailsNew.RootCauseDeterminedByFullName
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 119, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Root Cause Code ID
        If oProblemDetailsNew.RootCauseCodeID <> oProblemDetailsOld.RootCauseCodeID Then
            ' The code text is looked up from tbl_RootCauseCode; an ID with no row shows as "Not
            ' Assigned".
            oProblemDetailsOld.RootCauseCode = GetRootCauseCodeByID(oProblemDetailsOld.RootCauseCodeID)
            oProblemDetailsNew.RootCauseCode = GetRootCauseCodeByID(oProblemDetailsNew.RootCauseCodeID)
            strTemp = "Root Cause Code changed from " & oProblemDetailsOld.RootCauseCode & " to " & oProblemDetailsNew.RootCauseCode
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 120, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Root Cause Time Spent
        If oProblemDetailsNew.RootCauseTimeSpent <> oProblemDetailsOld.RootCauseTimeSpent Then
            ' Time spent is logged as a bare integer with no unit.
            strTemp = "Root Cause Time Spent changed from " & oProblemDetailsOld.RootCauseTimeSpent.ToString & " to " & oProblemDetailsNew.RootCauseTimeSpent.ToString
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 121, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Root Cause Known Error
        If oProblemDetailsNew.RootCauseKnownError <> oProblemDetailsOld.RootCauseKnownError Then
            ' Boolean.ToString puts "True" or "False" into the text.
            strTemp = "Root Cause Known Error changed from " & oProblemDetailsOld.RootCauseKnownError.ToString & " to " & oProblemDetailsNew.RootCauseKnownError.ToString
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 122, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Workaround Date Created
        If Not oProblemDetailsNew.datWorkaroundDateCreated = DateTime.MinValue Then
            ' The workaround date uses the same skip-when-MinValue rule as the other dates.
            If oProblemDetailsNew.datWorkaroundDateCreated <> oProblemDetailsOld.datWorkaroundDateCreated Then
                strTemp = "Workaround Date Created updated from " & oProblemDetailsOld.datWorkaroundDateCreated.ToString & " to " & oProblemDetailsNew.datWorkaroundDateCreated.ToString
                oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 123, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
            End If
        End If

        'Workaround Created By ID
        If oProblemDetailsNew.WorkaroundCreatedByID <> oProblemDetailsOld.WorkaroundCreatedByID Then
            oProblemDetailsOld.WorkaroundCreatedByFullName = GetUserFullNameByID(oProblemDetailsOld.WorkaroundCreatedByID)
            oProblemDetailsNew.WorkaroundCreatedByFullName = GetUserFullNameByID(oProblemDetailsNew.WorkaroundCreatedByID)
            strTemp = "Workaround Created By changed from " & oProblemDetailsOld.WorkaroundCreatedByFullName & " to " & oProblemDetailsNew.WorkaroundCreatedByFullName
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 124, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Workaround Category ID
        If oProblemDetailsNew.WorkaroundCategoryID <> oProblemDetailsOld.WorkaroundCategoryID Then
            ' Category names come from tbl_WorkaroundCategory through GetWorkaroundCategoryByID
            ' and are stored on both snapshots.
            oProblemDetailsOld.WorkaroundCategory = GetWorkaroundCategoryByID(oProblemDetailsOld.WorkaroundCategoryID)
            oProblemDetailsNew.WorkaroundCategory = GetWorkaroundCategoryByID(oProblemDetailsNew.WorkaroundCategoryID)
            strTemp = "Workaround Category changed from " & oProblemDetailsOld.WorkaroundCategory & " to " & oProblemDetailsNew.WorkaroundCategory
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 125, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        'Workaround Time Spent
        If oProblemDetailsNew.WorkaroundTimeSpent <> oProblemDetailsOld.WorkaroundTimeSpent Then
            strTemp = "Workaround Time Spent changed from " & oProblemDetailsOld.WorkaroundTimeSpent.ToString & " to " & oProblemDetailsNew.WorkaroundTimeSpent.ToString
            oProblemActionDetails.Update_AuditLog(oProblemDetailsNew.ProblemID, 0, intSiteID, 126, intHDUserID, strTemp, "", "", "", "", oProblemDetailsNew.Problem, "", "", 0, 0, 1, 1, strGeoLocation)
        End If

        ' No branch reports failure, so the result says nothing about whether any entry was
        ' written.
        Return True

    End Function

    ''' <summary>
    ''' Resolves a tier ID to its text. Level 1 reads tbl_PrimaryKeys, level 2 tbl_SecondaryKeys and
    ''' level 3 tbl_TertiaryKeys. An ID of 0 returns "Unassigned" without querying the database, and
    ''' an ID with no matching row also returns "Unassigned". The method opens its own SqlDatabase
    ''' from ConnectionString.
    ''' </summary>
    Public Function GetKeyByID(intKeyLevel As Integer, intKeyID As Integer) As String

        Dim strCommand As String = String.Empty
        Dim strKeyName As String = String.Empty
        Dim strColumn As String = String.Empty
        Dim drKeyDetails As SqlDataReader = Nothing
        Dim oDatabase As SqlDatabase = Nothing

        'SET DEFAULT RESULT
        strKeyName = "Unassigned"

        'CHECK IF RETRIEVING KEY IS NOT NULL
        If intKeyID = 0 Then Return strKeyName

        'INITIALIZE DATABASE ACCESS OBJECT
        oDatabase = New SqlDatabase(strConnectionString)

        ' A level other than 1, 2 or 3 matches no case and leaves strCommand and strColumn empty.
        Select Case intKeyLevel
            Case 1
                strCommand = "SELECT PrimaryKey FROM tbl_PrimaryKeys WHERE PrimaryKeyID = " & intKeyID.ToString
                strColumn = "PrimaryKey"
            Case 2
                strCommand = "SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE SecondaryKeyID = " & intKeyID.ToString
                strColumn = "SecondaryKey"
            Case 3
                strCommand = "SELECT TertiaryKey FROM tbl_TertiaryKeys WHERE TertiaryKeyID = " & intKeyID.ToString
                strColumn = "TertiaryKey"
        End Select

        drKeyDetails = oDatabase.ExecuteReader(CommandType.Text, strCommand)

        ' Only the first row is used, and the column read is the one chosen for the level.
        If drKeyDetails.Read Then
            strKeyName = drKeyDetails(strColumn)
        End If

        drKeyDetails.Close()
        drKeyDetails = Nothing

        Return strKeyName

    End Function

    ''' <summary>
    ''' Returns "Not Assigned" when no tbl_Queues row has the ID, "" when the row's QueueName is
    ''' NULL, and the name otherwise. Unlike GetKeyByID, an ID of 0 is queried like any other.
    ''' </summary>
    Public Function GetQueueNameByID(intQueueID As Integer) As String

        Dim strCommand As String = String.Empty
        Dim strQueueName As String = String.Empty
        Dim dtrResults As SqlDataReader = Nothing
        Dim oDatabase As SqlDatabase = Nothing

        'SET DEFAULT RESULT
        strQueueName = "Not Assigned"

        'INITIALIZE DATABASE ACCESS OBJECT
        oDatabase = New SqlDatabase(strConnectionString)

        strCommand = "SELECT QueueName From tbl_Queues Where QueueID = " & intQueueID.ToString

        dtrResults = oDatabase.ExecuteReader(CommandType.Text, strCommand)

        ' The nested test separates a missing row, which keeps "Not Assigned", from a NULL name,
        ' which gives "".
        If dtrResults.Read Then
            If Not IsDBNull(dtrResults("QueueName")) Then
                strQueueName = dtrResults("QueueName")
            Else
                strQueueName = ""
            End If
        End If

        dtrResults.Close()
        dtrResults = Nothing

        Return strQueueName

    End Function

    ''' <summary>
    ''' Same three outcomes as GetQueueNameByID, reading GroupName from tbl_Groups.
    ''' </summary>
    Public Function GetSkillGroupNameByID(intSkillGroupID As Integer) As String

        Dim strCommand As String = String.Empty
        Dim strSkillGroupName As String = String.Empty
        Dim dtrResults As SqlDataReader = Nothing
        Dim oDatabase As SqlDatabase = Nothing

        'SET DEFAULT RESULT
        strSkillGroupName = "Not Assigned"

        'INITIALIZE DATABASE ACCESS OBJECT
        oDatabase = New SqlDatabase(strConnectionString)

        strCommand = "SELECT GroupName From tbl_Groups Where GroupID = " & intSkillGroupID.ToString

        dtrResults = oDatabase.ExecuteReader(CommandType.Text, strCommand)

        If dtrResults.Read Then
            If Not IsDBNull(dtrResults("GroupName")) Then
                strSkillGroupName = dtrResults("GroupName")
            Else
                strSkillGroupName = ""
            End If
        End If

        dtrResults.Close()
        dtrResults = Nothing

        Return strSkillGroupName

    End Function

    ''' <summary>
    ''' Builds "FirstName LastName" from tbl_Users. A missing row gives "Not Assigned". A found row
    ''' starts from "", so both names NULL gives "", a first name alone gives just that name, and a
    ''' last name alone gives a leading space.
    ''' </summary>
    Public Function GetUserFullNameByID(intUserID As Integer) As String

        Dim strCommand As String = String.Empty
        Dim strName As String = String.Empty
        Const strNotAssigned As String = "Not Assigned"
        Dim dtrResults As SqlDataReader = Nothing
        Dim oDatabase As SqlDatabase = Nothing

        'SET DEFAULT RESULT
        strName = strNotAssigned

        'INITIALIZE DATABASE ACCESS OBJECT
        oDatabase = New SqlDatabase(strConnectionString)

        strCommand = "SELECT FirstName, LastName From tbl_Users Where UserID = " & intUserID.ToString

        dtrResults = oDatabase.ExecuteReader(CommandType.Text, strCommand)

        ' Clearing strName on a found row is what separates a user with no names from a user ID
        ' that does not exist.
        If dtrResults.Read Then
            strName = ""
            If Not IsDBNull(dtrResults("FirstName")) Then
                strName = dtrResults("FirstName")
            End If
            If Not IsDBNull(dtrResults("LastName")) Then
                ' The space is added only when a last name exists, so a first name alone gets no
                ' trailing space.
                strName = strName & " " & dtrResults("LastName")
            End If
        End If

        dtrResults.Close()
        dtrResults = Nothing

        Return strName

    End Function

    ''' <summary>
    ''' Reads RootCauseCode from tbl_RootCauseCode. A missing row gives "Not Assigned", a NULL value
    ''' gives "", and any other value is returned as stored.
    ''' </summary>
    Public Function GetRootCauseCodeByID(intRootCauseCodeID As Integer) As String

        Dim strCommand As String = String.Empty
        Dim strRootCauseCode As String = String.Empty
        Const strNotAssigned As String = "Not Assigned"
        Dim dtrResults As SqlDataReader = Nothing
        Dim oDatabase As SqlDatabase = Nothing

        'SET DEFAULT RESULT
        strRootCauseCode = strNotAssigned

        'INITIALIZE DATABASE ACCESS OBJECT
        oDatabase = New SqlDatabase(strConnectionString)

        strCommand = "SELECT RootCauseCode From tbl_RootCauseCode Where RootCauseCodeID = " & intRootCauseCodeID.ToString

        dtrResults = oDatabase.ExecuteReader(CommandType.Text, strCommand)

        ' Resetting to "" on a found row keeps a NULL code distinct from a missing row.
        If dtrResults.Read Then
            strRootCauseCode = ""
            If Not IsDBNull(dtrResults("RootCauseCode")) Then
                strRootCauseCode = dtrResults("RootCauseCode")
            End If
        End If

        dtrResults.Close()
        dtrResults = Nothing

        Return strRootCauseCode

    End Function

    ''' <summary>
    ''' Reads WorkaroundCategory from tbl_WorkaroundCategory, with the same outcomes: "Not Assigned"
    ''' for a missing row, "" for NULL, otherwise the stored text.
    ''' </summary>
    Public Function GetWorkaroundCategoryByID(intWorkaroundCategoryID As Integer) As String

        Dim strCommand As String = String.Empty
        Dim strWorkaroundCategory As String = String.Empty
        Const strNotAssigned As String = "Not Assigned"
        Dim dtrResults As SqlDataReader = Nothing
        Dim oDatabase As SqlDatabase = Nothing

        'SET DEFAULT RESULT
        strWorkaroundCategory = strNotAssigned

        'INITIALIZE DATABASE ACCESS OBJECT
        oDatabase = New SqlDatabase(strConnectionString)

        strCommand = "SELECT WorkaroundCategory From tbl_WorkaroundCategory Where WorkaroundCategoryID = " & intWorkaroundCategoryID.ToString

        dtrResults = oDatabase.ExecuteReader(CommandType.Text, strCommand)

        ' As in the other lookups, a found row first resets the result to "", so only a missing
        ' row keeps "Not Assigned".
        If dtrResults.Read Then
            strWorkaroundCategory = ""
            If Not IsDBNull(dtrResults("WorkaroundCategory")) Then
                strWorkaroundCategory = dtrResults("WorkaroundCategory")
            End If
        End If

        dtrResults.Close()
        dtrResults = Nothing

        Return strWorkaroundCategory

    End Function

End Class
