Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Holds one row of tbl_CallTemplates in private fields exposed through plain get/set properties,
''' and moves it to and from the database with two methods that build SQL text from those fields.
''' GetCallTemplateDetails fills the fields from the row chosen by TemplateID.
''' SetCallTemplateDetails writes them back, inserting when TemplateID is zero and updating
''' otherwise. Set ConnectionString before calling either method. Integer ID fields are paired with
''' text fields that only a load fills from lookup tables; a save writes the IDs and free text,
''' never those lookup texts.
''' </summary>
Public Class CallTemplateDetails

#Region "Global Variables"

    ''' <summary>
    ''' Read by both data methods, each of which builds a new SqlDatabase from it on every call, so
    ''' it must hold a usable SQL Server connection string before either one runs.
    ''' </summary>
    Private strConnectionString As String

    ''' <summary>
    ''' Key of the template row and the switch for saving. Zero makes SetCallTemplateDetails insert
    ''' a new row and then store the new identity here. Any other value makes it update the row with
    ''' that TemplateID. GetCallTemplateDetails reads it to pick the row to load and never changes
    ''' it.
    ''' </summary>
    Private intTemplateID As Integer
    Private strTemplateName As String

    ''' <summary>
    ''' The HD user ID is written to the HDUserID column only when a row is inserted, because the
    ''' update statement leaves that column out; changing it on an existing template is not saved.
    ''' The three name fields are filled only by GetCallTemplateDetails from tbl_Users.
    ''' </summary>
    Private intHDUserID As Integer
    Private strHDUserFirstName As String
    Private strHDUserLastName As String
    Private strHDUserFullName As String

    Private strSolution As String
    ''' <summary>
    ''' Saved into the columns CallType, ReceivedBy and PriorityID. The first two column names drop
    ''' the ID suffix, and the same names are used when reading them back.
    ''' </summary>
    Private intCallTypeID As Integer
    Private intReceivedByID As Integer
    Private intPriorityID As Integer

    ''' <summary>
    ''' Both IDs are loaded by GetCallTemplateDetails, but saving never writes their current values.
    ''' An insert stores the literal 1 in SolutionTypeID and in CallStatusID, and an update leaves
    ''' both columns unchanged. strCallStatus is display text resolved from tbl_CallStatus.
    ''' </summary>
    Private intSolutionTypeID As Integer
    Private intCallStatusID As Integer
    Private strCallStatus As String

    ''' <summary>
    ''' Filled only when loading. An insert takes DateEntered from the clock at save time instead of
    ''' from this field, and an update never touches that column. When the column is NULL this
    ''' becomes Nothing, which for a Date is the type's default value.
    ''' </summary>
    Private datDateEntered As Date

    ''' <summary>
    ''' Key1 to Key3 are saved as IDs. The matching texts come only from tbl_PrimaryKeys,
    ''' tbl_SecondaryKeys and tbl_TertiaryKeys on load, and are empty when the key is NULL or has no
    ''' lookup row.
    ''' </summary>
    Private intKey1 As Integer
    Private intKey2 As Integer
    Private intKey3 As Integer
    Private strKey1Text As String
    Private strKey2Text As String
    Private strKey3Text As String

    ''' <summary>
    ''' Each ID here is saved, and each paired text is load-only, resolved from its own lookup table
    ''' such as tbl_Risk or tbl_Urgency. Unlike the key and queue pairs, the text is read whether or
    ''' not the ID column was NULL. A NULL ID matches no lookup row, so the text still ends up
    ''' empty.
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
    ''' Assignment of the template to a queue, a skill group and an owning user. SkillGroupID is
    ''' stored in the column named GroupID. The names are load-only, and strUserFullName joins first
    ''' and last name with a space.
    ''' </summary>
    Private intQueueID As Integer
    Private intSkillGroupID As Integer
    Private intUserID As Integer
    Private strQueueName As String
    Private strSkillGroupName As String
    Private strUserFirstName As String
    Private strUserLastName As String
    Private strUserFullName As String

    ''' <summary>
    ''' Problem is stored in the Subject column and Description in Description. Both, like Solution,
    ''' are written as N'...' Unicode literals with apostrophes doubled.
    ''' </summary>
    Private strProblem As String
    Private strDescription As String

    ''' <summary>
    ''' Display texts for call type, received-by source and solution type. Only
    ''' GetCallTemplateDetails fills them, from their lookup tables, and saving ignores them.
    ''' </summary>
    Private strCallType As String
    Private strReceivedBy As String
    Private strSolutionType As String

    ''' <summary>
    ''' Contact details copied into the template. IDs are written as bare numbers. The two GUID
    ''' fields are written as quoted strings without the N prefix, while the other text fields use
    ''' N'...' literals.
    ''' </summary>
    Private intCompanyID As Integer
    Private intContactID As Integer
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
    ''' Requester copy of the contact block above. It uses the same column layout under a Req
    ''' prefix, the same quoting on save and the same NULL-to-empty handling on load.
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

#End Region

#Region "Methods"

    ''' <summary>
    ''' Consulted afresh by each call to the two data methods, so changing it between calls sends
    ''' the next call to the new database.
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
    ''' Setting this to zero before saving forces an insert even if the object was loaded from an
    ''' existing row. That writes a copy of the template under a new TemplateID.
    ''' </summary>
    Public Property TemplateID() As Integer
        Get
            Return intTemplateID
        End Get
        Set(ByVal Value As Integer)
            intTemplateID = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning this after the row exists does not change the saved row, because only the insert
    ''' writes HDUserID.
    ''' </summary>
    Public Property HDUserID() As Integer
        Get
            Return intHDUserID
        End Get
        Set(ByVal Value As Integer)
            intHDUserID = Value
        End Set
    End Property

    Public Property TemplateName() As String
        Get
            Return strTemplateName
        End Get
        Set(ByVal Value As String)
            strTemplateName = Value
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
    ''' Not computed on read. It holds whatever was last assigned, or the first-space-last join
    ''' built by GetCallTemplateDetails, so changing the first or last name afterwards leaves it
    ''' unchanged.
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
    ''' Maps to the Subject column in both the insert and the update, and is read back from Subject.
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

    ''' <summary>
    ''' Stored in and read from the column named CallType, not CallTypeID; its title text comes from
    ''' tbl_CallType.
    ''' </summary>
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

    ''' <summary>
    ''' Load-only text from tbl_Risk; what is saved is RiskID.
    ''' </summary>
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
    ''' Only a load sets this from the database. SetCallTemplateDetails writes the constant 1 on
    ''' insert and leaves the column out of its update, so a value assigned here is not saved.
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
    ''' Saved as a bare number into Key1; its text counterpart is Key1Text.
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

    ''' <summary>
    ''' Load-only text from tbl_PrimaryKeys for Key1; assigning it has no effect on the saved row.
    ''' </summary>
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

    ''' <summary>
    ''' Saved into QueueID; its name comes from tbl_Queues on load.
    ''' </summary>
    Public Property QueueID() As Integer
        Get
            Return intQueueID
        End Get
        Set(ByVal Value As Integer)
            intQueueID = Value
        End Set
    End Property

    ''' <summary>
    ''' Saved through the GroupID column; its name comes from tbl_Groups.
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

    Public Property UserFullName() As String
        Get
            Return strUserFullName
        End Get
        Set(ByVal Value As String)
            strUserFullName = Value
        End Set
    End Property

    ''' <summary>
    ''' Written as a bare integer on both insert and update; a NULL column loads as 0.
    ''' </summary>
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

    ''' <summary>
    ''' GUID kept as text. It is saved inside single quotes without the N prefix and without any
    ''' format check.
    ''' </summary>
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

    ''' <summary>
    ''' Requester company ID, written and read exactly like CompanyID but in the ReqCompanyID
    ''' column.
    ''' </summary>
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
    ''' Title text from tbl_CallType, filled on load; the saved value is CallTypeID.
    ''' </summary>
    Public Property CallType() As String
        Get
            Return strCallType
        End Get
        Set(ByVal Value As String)
            strCallType = Value
        End Set
    End Property

    ''' <summary>
    ''' Title text from tbl_ReceivedBy, filled on load; the saved value is ReceivedByID.
    ''' </summary>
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

    ''' <summary>
    ''' Loaded from the row, but an insert writes status 1 and an update does not change the column,
    ''' so assigning it has no effect on the database.
    ''' </summary>
    Public Property CallStatusID() As Integer
        Get
            Return intCallStatusID
        End Get
        Set(ByVal Value As Integer)
            intCallStatusID = Value
        End Set
    End Property

    ''' <summary>
    ''' Text from tbl_SolutionTypes, filled on load only.
    ''' </summary>
    Public Property SolutionType() As String
        Get
            Return strSolutionType
        End Get
        Set(ByVal Value As String)
            strSolutionType = Value
        End Set
    End Property

    ''' <summary>
    ''' Reflects the database only after a load; saving does not read it.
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
    ''' Saves the fields by building one SQL text string and running it, then returns the TemplateID
    ''' of the saved row. With TemplateID zero it inserts, reads the new identity back and keeps it
    ''' in the field, so a second call on the same object updates that row instead of inserting
    ''' again. With a non-zero TemplateID it updates the editable columns of that row and returns
    ''' the same ID. Text is escaped only by doubling apostrophes, so the value it's is sent as
    ''' N'it''s'.
    ''' </summary>
    Public Function SetCallTemplateDetails() As Integer
        Dim strFields As String
        Dim strValues As String
        Dim strSQL As String

        ' A new SqlDatabase is built from the connection string on each call, and the statements
        ' below are run through it.
        Dim Db As SqlDatabase = New SqlDatabase(strConnectionString)

        ' Zero is the only value treated as new. A negative or unknown ID goes to the update
        ' branch, and if no row has that ID, nothing changes.
        If intTemplateID = 0 Then
            ' Column list for the insert. Each name must stay at the same position as its value in
            ' strValues, because SQL pairs columns and values by position. The mapping is not
            ' one-to-one by name: Problem goes to Subject, CallTypeID to CallType, ReceivedByID to
            ' ReceivedBy and SkillGroupID to GroupID.
            strFields = "(TemplateName, HDUserID, DateEntered, LastUpdated, CallType, ReceivedBy, " & _
                    "CallStatusID, Subject, Description, " & _
                    "SolutionTypeID, Solution, PriorityID, " & _
                    "Key1, Key2, Key3, RiskID, " & _
                    "ProductTypeID, ProductID, ImpactID, UrgencyID, ServiceAreaID, SymptomCodeID, CauseCodeID, " & _
                    "QueueID, GroupID, UserID, " & _
                    "CompanyName, JobTitle, CompanyID, ContactID, CompanyIDGUID, ContactIDGUID, FirstName, LastName, Email, Username, Phone, Division, Department, Location, Computer, " & _
                    "ReqCompanyName, ReqJobTitle, ReqCompanyID, ReqContactID, ReqCompanyIDGUID, ReqContactIDGUID, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer)"

            ' Values in the same order as strFields. DateEntered and LastUpdated both get the
            ' current local time as yyyyMMdd HH:mm:ss under the invariant culture, a form SQL
            ' Server reads the same way whatever the session's language. Now is read twice, so the
            ' two can differ if a second boundary passes between the reads. The seventh value is
            ' the literal 1 for CallStatusID and the tenth is 1 for SolutionTypeID. Integers go in
            ' as bare numbers and text as N'...' with apostrophes doubled.
            strValues = "(N'" & Replace(strTemplateName, "'", "''") & "', " & intHDUserID.ToString & ", " & _
                "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                intCallTypeID.ToString & ", " & intReceivedByID.ToString & ", 1, " & _
                "N'" & Replace(strProblem, "'", "''") & "', " & _
                "N'" & Replace(strDescription, "'", "''") & "', " & _
                "1, N'" & Replace(strSolution, "'", "''") & "', " & intPriorityID.ToString & ", " & _
                intKey1.ToString & ", " & intKey2.ToString & ", " & intKey3.ToString & ", " & intRiskID.ToString & ", " & _
                intProductTypeID.ToString & ", " & intProductID.ToString & ", " & intImpactID.ToString & ", " & intUrgencyID.ToString & ", " & intServiceAreaID.ToString & ", " & intSymptomCodeID.ToString & ", " & intCauseCodeID.ToString & ", " & _
                intQueueID.ToString & ", " & intSkillGroupID.ToString & ", " & intUserID.ToString & ", " & _
                "N'" & Replace(strCompanyName, "'", "''") & "', " & _
                "N'" & Replace(strJobTitle, "'", "''") & "', " & intCompanyID.ToString & ", " & intContactID.ToString & ", '" & Replace(strCompanyIDGUID, "'", "''") & "', '" & Replace(strContactIDGUID, "'", "''") & "', " & _
                "N'" & Replace(strFirstName, "'", "''") & "', " & _
                "N'" & Replace(strLastName, "'", "''") & "', " & _
                "N'" & Replace(strEmail, "'", "''") & "', " & _
                "N'" & Replace(strUsername, "'", "''") & "', " & _
                "N'" & Replace(strPhone, "'", "''") & "', " & _
                "N'" & Replace(strDivision, "'", "''") & "', " & _
                "N'" & Replace(strDepartment, "'", "''") & "', " & _
                "N'" & Replace(strLocation, "'", "''") & "', " & _
                "N'" & Replace(strComputer, "'", "''") & "', " & _
                "N'" & Replace(strReqCompanyName, "'", "''") & "', " & _
                "N'" & Replace(strReqJobTitle, "'", "''") & "', " & intReqCompanyID.ToString & ", " & intReqContactID.ToString & ", '" & Replace(strReqCompanyIDGUID, "'", "''") & "', '" & Replace(strReqContactIDGUID, "'", "''") & "', " & _
                "N'" & Replace(strReqFirstName, "'", "''") & "', " & _
                "N'" & Replace(strReqLastName, "'", "''") & "', " & _
                "N'" & Replace(strReqEmail, "'", "''") & "', " & _
                "N'" & Replace(strReqUsername, "'", "''") & "', " & _
                "N'" & Replace(strReqPhone, "'", "''") & "', " & _
                "N'" & Replace(strReqDivision, "'", "''") & "', " & _
                "N'" & Replace(strReqDepartment, "'", "''") & "', " & _
                "N'" & Replace(strReqLocation, "'", "''") & "', " & _
                "N'" & Replace(strReqComputer, "'", "''") & "')"

            ' The insert and the identity lookup go in one batch, so the SELECT runs on the same
            ' connection right after the INSERT. @@IDENTITY is the last identity value produced on
            ' that connection, and that is how the new TemplateID is found.
            strSQL = "INSERT INTO tbl_CallTemplates " & strFields & " VALUES " & strValues & "; SELECT TemplateID FROM tbl_CallTemplates WHERE (TemplateID = @@IDENTITY)"

            Dim dtrReader As SqlDataReader
            ' The INSERT returns no rows, so the reader's first result set is the output of the
            ' trailing SELECT.
            dtrReader = CType(Db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
            ' If no row comes back, intTemplateID stays zero and zero is returned. A later save on
            ' the same object would then insert again.
            If dtrReader.Read Then
                intTemplateID = CType(dtrReader("TemplateID"), Integer)
            End If
            ' Closes the reader on the insert path before the method returns; the update path
            ' opens none.
            dtrReader.Close()
            dtrReader = Nothing

        Else
            ' Rewrites the editable columns of the row from the current fields. DateEntered,
            ' HDUserID, CallStatusID and SolutionTypeID are left out, so they keep the values
            ' written at insert. LastUpdated is set to the current time in the same invariant
            ' yyyyMMdd HH:mm:ss form. Text uses the same N'...' quoting and doubled apostrophes as
            ' the insert.
            strSQL = "UPDATE tbl_CallTemplates " & _
                "Set TemplateName = N'" & Replace(strTemplateName, "'", "''") & "', " & _
                "LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                "CallType = " & intCallTypeID.ToString & ", " & _
                "ReceivedBy = " & intReceivedByID.ToString & ", " & _
                "Subject = N'" & Replace(strProblem, "'", "''") & "', " & _
                "Description = N'" & Replace(strDescription, "'", "''") & "', " & _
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
                "CauseCodeID = " & intCauseCodeID.ToString & ", " & _
                "QueueID = " & intQueueID.ToString & ", " & _
                "GroupID = " & intSkillGroupID.ToString & ", " & _
                "UserID = " & intUserID.ToString & ", " & _
                "CompanyName = N'" & Replace(strCompanyName, "'", "''") & "', " & _
                "JobTitle = N'" & Replace(strJobTitle, "'", "''") & "', " & _
                "CompanyID = " & intCompanyID.ToString & ", " & _
                "ContactID = " & intContactID.ToString & ", " & _
                "CompanyIDGUID = '" & Replace(strCompanyIDGUID, "'", "''") & "', " & _
                "ContactIDGUID = '" & Replace(strContactIDGUID, "'", "''") & "', " & _
                "FirstName = N'" & Replace(strFirstName, "'", "''") & "', " & _
                "LastName = N'" & Replace(strLastName, "'", "''") & "', " & _
                "Email = N'" & Replace(strEmail, "'", "''") & "', " & _
                "Username = N'" & Replace(strUsername, "'", "''") & "', " & _
                "Phone = N'" & Replace(strPhone, "'", "''") & "', " & _
                "Division = N'" & Replace(strDivision, "'", "''") & "', " & _
                "Department = N'" & Replace(strDepartment, "'", "''") & "', " & _
                "Location = N'" & Replace(strLocation, "'", "''") & "', " & _
                "Computer = N'" & Replace(strComputer, "'", "''") & "', " & _
                "ReqCompanyName = N'" & Replace(strReqCompanyName, "'", "''") & "', " & _
                "ReqJobTitle = N'" & Replace(strReqJobTitle, "'", "''") & "', " & _
                "ReqCompanyID = " & intReqCompanyID.ToString & ", " & _
                "ReqContactID = " & intReqContactID.ToString & ", " & _
                "ReqCompanyIDGUID = '" & Replace(strReqCompanyIDGUID, "'", "''") & "', " & _
                "ReqContactIDGUID = '" & Replace(strReqContactIDGUID, "'", "''") & "', " & _
                "ReqFirstName = N'" & Replace(strReqFirstName, "'", "''") & "', " & _
                "ReqLastName = N'" & Replace(strReqLastName, "'", "''") & "', " & _
                "ReqEmail = N'" & Replace(strReqEmail, "'", "''") & "', " & _
                "ReqUsername = N'" & Replace(strReqUsername, "'", "''") & "', " & _
                "ReqPhone = N'" & Replace(strReqPhone, "'", "''") & "', " & _
                "ReqDivision = N'" & Replace(strReqDivision, "'", "''") & "', " & _
                "ReqDepartment = N'" & Replace(strReqDepartment, "'", "''") & "', " & _
                "ReqLocation = N'" & Replace(strReqLocation, "'", "''") & "', " & _
                "ReqComputer = N'" & Replace(strReqComputer, "'", "''") & "' " & _
                "WHERE TemplateID = " & intTemplateID.ToString

            ' The affected-row count is not checked. Updating a TemplateID with no matching row
            ' finishes without error, and the method still returns that ID.
            Db.ExecuteNonQuery(CommandType.Text, strSQL)
        End If

        Db = Nothing

        ' After an insert this is the new identity, or zero if none was read; after an update it
        ' is the ID the caller set.
        Return intTemplateID
    End Function

    ''' <summary>
    ''' Loads the row whose TemplateID equals the field into this object and returns True if such a
    ''' row exists. Lookup texts come in the same statement through correlated scalar subqueries,
    ''' one per text, so a missing lookup row only yields NULL instead of dropping the template row.
    ''' A NULL integer becomes 0 and a NULL string becomes empty. If no row is found, it returns
    ''' False and leaves every field as it was, including values from an earlier load.
    ''' </summary>
    Public Function GetCallTemplateDetails() As Boolean
        Dim Db As SqlDatabase = New SqlDatabase(strConnectionString)
        Dim blnSuccessful As Boolean = False

        ' Each subquery must return at most one value per template row. If a lookup table held two
        ' rows with the same ID, SQL Server would raise an error for the whole query. HDUserID and
        ' UserID are both looked up in tbl_Users under different aliases, HDFirstName versus
        ' OwnerFirstName, so the reader can tell them apart. Aliases such as Risk, ProductType and
        ' Product carry the lookup texts, while the ID columns keep their ID names.
        Dim strSQL As String = "SELECT TemplateID, TemplateName, DateEntered, CallStatusID, " & _
            "HDUserID, " & _
            "Subject, Description, Solution, SolutionTypeID, " & _
            "CallType, ReceivedBy, " & _
            "QueueID, GroupID, UserID, " & _
            "PriorityID, Key1, Key2, Key3, RiskID, ProductTypeID, ProductID, ImpactID, UrgencyID, ServiceAreaID, SymptomCodeID, CauseCodeID, " & _
            "CompanyName, JobTitle, CompanyID, ContactID, CompanyIDGUID, ContactIDGUID, FirstName, LastName, Email, Username, Phone, Division, Department, Location, Computer, " & _
            "ReqCompanyName, ReqJobTitle, ReqCompanyID, ReqContactID, ReqCompanyIDGUID, ReqContactIDGUID, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer, " & _
            "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_CallTemplates.HDUserID) AS HDFirstName, " & _
            "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_CallTemplates.HDUserID) AS HDLastName, " & _
            "(SELECT SolutionTypeText FROM tbl_SolutionTypes WHERE SolutionTypeID = tbl_CallTemplates.SolutionTypeID) AS SolutionTypeText, " & _
            "(SELECT CallTypeTitle FROM tbl_CallType WHERE CallTypeID = tbl_CallTemplates.CallType) AS CallTypeTitle, " & _
            "(SELECT ReceivedByTitle FROM tbl_ReceivedBy WHERE ReceivedByID = tbl_CallTemplates.ReceivedBy) AS ReceivedByTitle, " & _
            "(SELECT QueueName FROM tbl_Queues WHERE QueueID = tbl_CallTemplates.QueueID) AS QueueName, " & _
            "(SELECT GroupName FROM tbl_Groups WHERE GroupID = tbl_CallTemplates.GroupID) AS GroupName, " & _
            "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_CallTemplates.UserID) AS OwnerFirstName, " & _
            "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_CallTemplates.UserID) AS OwnerLastName, " & _
            "(SELECT CallStatusTitle FROM tbl_CallStatus WHERE CallStatusID = tbl_CallTemplates.CallStatusID) AS CallStatusTitle, " & _
            "(SELECT PrimaryKey FROM tbl_PrimaryKeys WHERE PrimaryKeyID = tbl_CallTemplates.Key1) AS PrimaryKey, " & _
            "(SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE SecondaryKeyID = tbl_CallTemplates.Key2) AS SecondaryKey, " & _
            "(SELECT TertiaryKey FROM tbl_TertiaryKeys WHERE TertiaryKeyID = tbl_CallTemplates.Key3) AS TertiaryKey, " & _
            "(SELECT Risk FROM tbl_Risk WHERE RiskID = tbl_CallTemplates.RiskID) AS Risk, " & _
            "(SELECT ProductType FROM tbl_ProductType WHERE ProductTypeID = tbl_CallTemplates.ProductTypeID) AS ProductType, " & _
            "(SELECT Product FROM tbl_Product WHERE ProductID = tbl_CallTemplates.ProductID) AS Product, " & _
            "(SELECT Impact FROM tbl_Impact WHERE ImpactID = tbl_CallTemplates.ImpactID) AS Impact, " & _
            "(SELECT Urgency FROM tbl_Urgency WHERE UrgencyID = tbl_CallTemplates.UrgencyID) AS Urgency, " & _
            "(SELECT ServiceArea FROM tbl_ServiceArea WHERE ServiceAreaID = tbl_CallTemplates.ServiceAreaID) AS ServiceArea, " & _
            "(SELECT SymptomCode FROM tbl_SymptomCode WHERE SymptomCodeID = tbl_CallTemplates.SymptomCodeID) AS SymptomCode, " & _
            "(SELECT CauseCode FROM tbl_CauseCode WHERE CauseCodeID = tbl_CallTemplates.CauseCodeID) AS CauseCode " & _
            "FROM tbl_CallTemplates " & _
            "WHERE TemplateID = " & intTemplateID.ToString
        Dim dtrReader As SqlDataReader
        dtrReader = CType(Db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        ' Only the first row is read, and nothing else is set unless that row exists.
        If dtrReader.Read Then
            blnSuccessful = True

            ' Each column is checked for DBNull before the cast, because a DBNull value cannot be
            ' cast to String or Integer. NULL text becomes an empty string, so a successful load
            ' sets every string field this method reads to a value other than Nothing.
            If Not IsDBNull(dtrReader("TemplateName")) Then
                strTemplateName = CType(dtrReader("TemplateName"), String)
            Else
                strTemplateName = ""
            End If

            ' The Subject column feeds the Problem field, matching how the save writes it.
            If Not IsDBNull(dtrReader("Subject")) Then
                strProblem = CType(dtrReader("Subject"), String)
            Else
                strProblem = ""
            End If

            If Not IsDBNull(dtrReader("Description")) Then
                strDescription = CType(dtrReader("Description"), String)
            Else
                strDescription = ""
            End If

            If Not IsDBNull(dtrReader("Solution")) Then
                strSolution = CType(dtrReader("Solution"), String)
            Else
                strSolution = ""
            End If

            ' The HD user's names are read only when HDUserID is not NULL. Otherwise all four
            ' fields are reset together, so no names from an earlier load remain next to a zero
            ' ID.
            If Not IsDBNull(dtrReader("HDUserID")) Then
                intHDUserID = CType(dtrReader("HDUserID"), Integer)

                If Not IsDBNull(dtrReader("HDFirstName")) Then
                    strHDUserFirstName = CType(dtrReader("HDFirstName"), String)
                Else
                    strHDUserFirstName = ""
                End If

                If Not IsDBNull(dtrReader("HDLastName")) Then
                    strHDUserLastName = CType(dtrReader("HDLastName"), String)
                Else
                    strHDUserLastName = ""
                End If

                ' Built rather than read: first name, a space, then last name. If a name is
                ' missing, the space remains, so first name X with no last name gives "X ".
                strHDUserFullName = strHDUserFirstName & " " & strHDUserLastName
            Else
                intHDUserID = 0
                strHDUserFirstName = ""
                strHDUserLastName = ""
                strHDUserFullName = ""
            End If

            ' A NULL date becomes Nothing, which for a Date field means the type's default value
            ' rather than a separate empty marker.
            If Not IsDBNull(dtrReader("DateEntered")) Then
                datDateEntered = CDate(dtrReader("DateEntered"))
            Else
                datDateEntered = Nothing
            End If

            ' Pattern used for each ID that has a lookup text. A NULL ID sets the ID to 0 and the
            ' text to empty. A non-NULL ID with no lookup row keeps the ID and sets only the text
            ' to empty. Here the ID comes from the CallType column and the text from the
            ' CallTypeTitle alias.
            If Not IsDBNull(dtrReader("CallType")) Then
                intCallTypeID = CType(dtrReader("CallType"), Integer)
                If Not IsDBNull(dtrReader("CallTypeTitle")) Then
                    strCallType = CType(dtrReader("CallTypeTitle"), String)
                Else
                    strCallType = ""
                End If
            Else
                intCallTypeID = 0
                strCallType = ""
            End If

            ' Same pattern: the ReceivedBy column gives the ID and ReceivedByTitle gives the text.
            If Not IsDBNull(dtrReader("ReceivedBy")) Then
                intReceivedByID = CType(dtrReader("ReceivedBy"), Integer)
                If Not IsDBNull(dtrReader("ReceivedByTitle")) Then
                    strReceivedBy = CType(dtrReader("ReceivedByTitle"), String)
                Else
                    strReceivedBy = ""
                End If
            Else
                intReceivedByID = 0
                strReceivedBy = ""
            End If

            ' Read here even though saving never writes this field's value, so a row inserted by
            ' this class loads with SolutionTypeID 1.
            If Not IsDBNull(dtrReader("SolutionTypeID")) Then
                intSolutionTypeID = CType(dtrReader("SolutionTypeID"), Integer)
                If Not IsDBNull(dtrReader("SolutionTypeText")) Then
                    strSolutionType = CType(dtrReader("SolutionTypeText"), String)
                Else
                    strSolutionType = ""
                End If
            Else
                intSolutionTypeID = 0
                strSolutionType = ""
            End If

            ' PriorityID has no text in the query, so only the number is loaded.
            If Not IsDBNull(dtrReader("PriorityID")) Then
                intPriorityID = CType(dtrReader("PriorityID"), Integer)
            Else
                intPriorityID = 0
            End If

            ' A row inserted by this class loads with status 1 and that status's title from
            ' tbl_CallStatus.
            If Not IsDBNull(dtrReader("CallStatusID")) Then
                intCallStatusID = CType(dtrReader("CallStatusID"), Integer)
                If Not IsDBNull(dtrReader("CallStatusTitle")) Then
                    strCallStatus = CType(dtrReader("CallStatusTitle"), String)
                Else
                    strCallStatus = ""
                End If
            Else
                intCallStatusID = 0
                strCallStatus = ""
            End If

            ' Queue ID and name follow the same ID-plus-text pattern, with the name from
            ' tbl_Queues.
            If Not IsDBNull(dtrReader("QueueID")) Then
                intQueueID = CType(dtrReader("QueueID"), Integer)
                If Not IsDBNull(dtrReader("QueueName")) Then
                    strQueueName = CType(dtrReader("QueueName"), String)
                Else
                    strQueueName = ""
                End If
            Else
                intQueueID = 0
                strQueueName = ""
            End If

            ' The GroupID column feeds SkillGroupID and GroupName feeds the skill group name.
            If Not IsDBNull(dtrReader("GroupID")) Then
                intSkillGroupID = CType(dtrReader("GroupID"), Integer)
                If Not IsDBNull(dtrReader("GroupName")) Then
                    strSkillGroupName = CType(dtrReader("GroupName"), String)
                Else
                    strSkillGroupName = ""
                End If
            Else
                intSkillGroupID = 0
                strSkillGroupName = ""
            End If

            ' Owner user, read through the OwnerFirstName and OwnerLastName aliases; the full name
            ' is joined the same way as the HD user's.
            If Not IsDBNull(dtrReader("UserID")) Then
                intUserID = CType(dtrReader("UserID"), Integer)
                If Not IsDBNull(dtrReader("OwnerFirstName")) Then
                    strUserFirstName = CType(dtrReader("OwnerFirstName"), String)
                Else
                    strUserFirstName = ""
                End If
                If Not IsDBNull(dtrReader("OwnerLastName")) Then
                    strUserLastName = CType(dtrReader("OwnerLastName"), String)
                Else
                    strUserLastName = ""
                End If
                strUserFullName = strUserFirstName & " " & strUserLastName
            Else
                intUserID = 0
                strUserFirstName = ""
                strUserLastName = ""
                strUserFullName = ""
            End If

            ' The three keys follow the ID-plus-text pattern, with texts from the PrimaryKey,
            ' SecondaryKey and TertiaryKey aliases.
            If Not IsDBNull(dtrReader("Key1")) Then
                intKey1 = CType(dtrReader("Key1"), Integer)
                If Not IsDBNull(dtrReader("PrimaryKey")) Then
                    strKey1Text = CType(dtrReader("PrimaryKey"), String)
                Else
                    strKey1Text = ""
                End If
            Else
                intKey1 = 0
                strKey1Text = ""
            End If

            If Not IsDBNull(dtrReader("Key2")) Then
                intKey2 = CType(dtrReader("Key2"), Integer)
                If Not IsDBNull(dtrReader("SecondaryKey")) Then
                    strKey2Text = CType(dtrReader("SecondaryKey"), String)
                Else
                    strKey2Text = ""
                End If
            Else
                intKey2 = 0
                strKey2Text = ""
            End If

            If Not IsDBNull(dtrReader("Key3")) Then
                intKey3 = CType(dtrReader("Key3"), Integer)
                If Not IsDBNull(dtrReader("TertiaryKey")) Then
                    strKey3Text = CType(dtrReader("TertiaryKey"), String)
                Else
                    strKey3Text = ""
                End If
            Else
                intKey3 = 0
                strKey3Text = ""
            End If

            ' These IDs are loaded on their own here. Their texts are read further down, after the
            ' contact blocks, from subquery aliases named like the lookup columns.
            If Not IsDBNull(dtrReader("RiskID")) Then
                intRiskID = CType(dtrReader("RiskID"), Integer)
            Else
                intRiskID = 0
            End If
            If Not IsDBNull(dtrReader("ProductTypeID")) Then
                intProductTypeID = CType(dtrReader("ProductTypeID"), Integer)
            Else
                intProductTypeID = 0
            End If
            If Not IsDBNull(dtrReader("ProductID")) Then
                intProductID = CType(dtrReader("ProductID"), Integer)
            Else
                intProductID = 0
            End If
            If Not IsDBNull(dtrReader("ImpactID")) Then
                intImpactID = CType(dtrReader("ImpactID"), Integer)
            Else
                intImpactID = 0
            End If
            If Not IsDBNull(dtrReader("UrgencyID")) Then
                intUrgencyID = CType(dtrReader("UrgencyID"), Integer)
            Else
                intUrgencyID = 0
            End If
            If Not IsDBNull(dtrReader("ServiceAreaID")) Then
                intServiceAreaID = CType(dtrReader("ServiceAreaID"), Integer)
            Else
                intServiceAreaID = 0
            End If
            If Not IsDBNull(dtrReader("SymptomCodeID")) Then
                intSymptomCodeID = CType(dtrReader("SymptomCodeID"), Integer)
            Else
                intSymptomCodeID = 0
            End If
            If Not IsDBNull(dtrReader("CauseCodeID")) Then
                intCauseCodeID = CType(dtrReader("CauseCodeID"), Integer)
            Else
                intCauseCodeID = 0
            End If

            ' Contact block: plain column-to-field copies with NULL mapped to 0 or an empty
            ' string, and no lookups.
            If Not IsDBNull(dtrReader("CompanyID")) Then
                intCompanyID = CType(dtrReader("CompanyID"), Integer)
            Else
                intCompanyID = 0
            End If
            If Not IsDBNull(dtrReader("ContactID")) Then
                intContactID = CType(dtrReader("ContactID"), Integer)
            Else
                intContactID = 0
            End If
            ' GUIDs are read back as strings, matching the quoted text they were saved as.
            If Not IsDBNull(dtrReader("CompanyIDGUID")) Then
                strCompanyIDGUID = CType(dtrReader("CompanyIDGUID"), String)
            Else
                strCompanyIDGUID = ""
            End If
            If Not IsDBNull(dtrReader("ContactIDGUID")) Then
                strContactIDGUID = CType(dtrReader("ContactIDGUID"), String)
            Else
                strContactIDGUID = ""
            End If
            If Not IsDBNull(dtrReader("CompanyName")) Then
                strCompanyName = CType(dtrReader("CompanyName"), String)
            Else
                strCompanyName = ""
            End If
            If Not IsDBNull(dtrReader("JobTitle")) Then
                strJobTitle = CType(dtrReader("JobTitle"), String)
            Else
                strJobTitle = ""
            End If
            If Not IsDBNull(dtrReader("FirstName")) Then
                strFirstName = CType(dtrReader("FirstName"), String)
            Else
                strFirstName = ""
            End If
            If Not IsDBNull(dtrReader("LastName")) Then
                strLastName = CType(dtrReader("LastName"), String)
            Else
                strLastName = ""
            End If
            If Not IsDBNull(dtrReader("Email")) Then
                strEmail = CType(dtrReader("Email"), String)
            Else
                strEmail = ""
            End If
            If Not IsDBNull(dtrReader("Username")) Then
                strUsername = CType(dtrReader("Username"), String)
            Else
                strUsername = ""
            End If
            If Not IsDBNull(dtrReader("Phone")) Then
                strPhone = CType(dtrReader("Phone"), String)
            Else
                strPhone = ""
            End If
            If Not IsDBNull(dtrReader("Division")) Then
                strDivision = CType(dtrReader("Division"), String)
            Else
                strDivision = ""
            End If
            If Not IsDBNull(dtrReader("Department")) Then
                strDepartment = CType(dtrReader("Department"), String)
            Else
                strDepartment = ""
            End If
            If Not IsDBNull(dtrReader("Location")) Then
                strLocation = CType(dtrReader("Location"), String)
            Else
                strLocation = ""
            End If
            If Not IsDBNull(dtrReader("Computer")) Then
                strComputer = CType(dtrReader("Computer"), String)
            Else
                strComputer = ""
            End If

            ' Requester block, with the same rules as the contact block above.
            If Not IsDBNull(dtrReader("ReqCompanyID")) Then
                intReqCompanyID = CType(dtrReader("ReqCompanyID"), Integer)
            Else
                intReqCompanyID = 0
            End If
            If Not IsDBNull(dtrReader("ReqContactID")) Then
                intReqContactID = CType(dtrReader("ReqContactID"), Integer)
            Else
                intReqContactID = 0
            End If
            If Not IsDBNull(dtrReader("ReqCompanyIDGUID")) Then
                strReqCompanyIDGUID = CType(dtrReader("ReqCompanyIDGUID"), String)
            Else
                strReqCompanyIDGUID = ""
            End If
            If Not IsDBNull(dtrReader("ReqContactIDGUID")) Then
                strReqContactIDGUID = CType(dtrReader("ReqContactIDGUID"), String)
            Else
                strReqContactIDGUID = ""
            End If
            If Not IsDBNull(dtrReader("ReqCompanyName")) Then
                strReqCompanyName = CType(dtrReader("ReqCompanyName"), String)
            Else
                strReqCompanyName = ""
            End If
            If Not IsDBNull(dtrReader("ReqJobTitle")) Then
                strReqJobTitle = CType(dtrReader("ReqJobTitle"), String)
            Else
                strReqJobTitle = ""
            End If
            If Not IsDBNull(dtrReader("ReqFirstName")) Then
                strReqFirstName = CType(dtrReader("ReqFirstName"), String)
            Else
                strReqFirstName = ""
            End If
            If Not IsDBNull(dtrReader("ReqLastName")) Then
                strReqLastName = CType(dtrReader("ReqLastName"), String)
            Else
                strReqLastName = ""
            End If
            If Not IsDBNull(dtrReader("ReqEmail")) Then
                strReqEmail = CType(dtrReader("ReqEmail"), String)
            Else
                strReqEmail = ""
            End If
            If Not IsDBNull(dtrReader("ReqUsername")) Then
                strReqUsername = CType(dtrReader("ReqUsername"), String)
            Else
                strReqUsername = ""
            End If
            If Not IsDBNull(dtrReader("ReqPhone")) Then
                strReqPhone = CType(dtrReader("ReqPhone"), String)
            Else
                strReqPhone = ""
            End If
            If Not IsDBNull(dtrReader("ReqDivision")) Then
                strReqDivision = CType(dtrReader("ReqDivision"), String)
            Else
                strReqDivision = ""
            End If
            If Not IsDBNull(dtrReader("ReqDepartment")) Then
                strReqDepartment = CType(dtrReader("ReqDepartment"), String)
            Else
                strReqDepartment = ""
            End If
            If Not IsDBNull(dtrReader("ReqLocation")) Then
                strReqLocation = CType(dtrReader("ReqLocation"), String)
            Else
                strReqLocation = ""
            End If
            If Not IsDBNull(dtrReader("ReqComputer")) Then
                strReqComputer = CType(dtrReader("ReqComputer"), String)
            Else
                strReqComputer = ""
            End If

            ' These texts are read without checking their IDs. A NULL or unmatched ID makes the
            ' subquery NULL, which is stored here as String.Empty.
            If Not IsDBNull(dtrReader("Risk")) Then
                strRisk = CType(dtrReader("Risk"), String)
            Else
                strRisk = String.Empty
            End If
            If Not IsDBNull(dtrReader("ProductType")) Then
                strProductType = CType(dtrReader("ProductType"), String)
            Else
                strProductType = String.Empty
            End If
            If Not IsDBNull(dtrReader("Product")) Then
                strProduct = CType(dtrReader("Product"), String)
            Else
                strProduct = String.Empty
            End If
            If Not IsDBNull(dtrReader("Impact")) Then
                strImpact = CType(dtrReader("Impact"), String)
            Else
                strImpact = String.Empty
            End If
            If Not IsDBNull(dtrReader("Urgency")) Then
                strUrgency = CType(dtrReader("Urgency"), String)
            Else
                strUrgency = String.Empty
            End If
            If Not IsDBNull(dtrReader("ServiceArea")) Then
                strServiceArea = CType(dtrReader("ServiceArea"), String)
            Else
                strServiceArea = String.Empty
            End If
            If Not IsDBNull(dtrReader("SymptomCode")) Then
                strSymptomCode = CType(dtrReader("SymptomCode"), String)
            Else
                strSymptomCode = String.Empty
            End If
            If Not IsDBNull(dtrReader("CauseCode")) Then
                strCauseCode = CType(dtrReader("CauseCode"), String)
            Else
                strCauseCode = String.Empty
            End If
        End If
        ' The reader is closed whether or not a row was found, before the result is returned.
        dtrReader.Close()
        dtrReader = Nothing

        ' True only when the SELECT returned a row. False means no field was touched.
        Return blnSuccessful
    End Function

#End Region

End Class
