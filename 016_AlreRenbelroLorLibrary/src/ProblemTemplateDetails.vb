' Holds one problem template row as a flat set of fields and moves it to and from the
' tbl_ProblemTemplates table in SQL Server through the Enterprise Library SqlDatabase class. A
' caller sets ConnectionString first. To load, the caller sets TemplateID and calls
' GetProblemTemplateDetails, which reads the row together with the display text of its lookup IDs.
' To save, the caller fills the properties and calls SetProblemTemplateDetails, which inserts when
' TemplateID is 0 and updates otherwise. Clear resets the fields between uses. The remaining
' lookup functions each run at most one query for a single ID and return its text without changing
' the object.
Imports System.Data.Common
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Every field is reached through a plain property that reads or writes it with no checks. Pairs of
''' an ID and a text field, such as ProductID and Product, are kept in step only by
''' GetProblemTemplateDetails, which fills both from one result row. Setting an ID through its
''' property leaves the matching text as it was, and only the ID half of each pair is ever saved.
''' </summary>
Public Class ProblemTemplateDetails

#Region "Class Variables"

    ''' <summary>
    ''' Passed to each new SqlDatabase the methods create. No method assigns it, so it must be set
    ''' before any database call, and Clear leaves it in place so the same object can load or save
    ''' again.
    ''' </summary>
    Private strConnectionString As String

    ''' <summary>
    ''' Row key in tbl_ProblemTemplates. GetProblemTemplateDetails uses it as its only input and
    ''' never overwrites it. SetProblemTemplateDetails treats 0 as a row not yet saved and replaces
    ''' it with the new identity after the insert.
    ''' </summary>
    Private intTemplateID As Integer
    Private strTemplateName As String

    ''' <summary>
    ''' Saved in the HDUserID column by the insert only; the update leaves the stored value alone.
    ''' On load the first and last names come from tbl_Users by this ID, and the full name is built
    ''' from them.
    ''' </summary>
    Private intHDUserID As Integer
    Private strHDUserFirstName As String
    Private strHDUserLastName As String
    Private strHDUserFullName As String

    Private strSolution As String
    Private intProblemTypeID As Integer
    Private intReceivedByID As Integer
    Private intPriorityID As Integer
    Private intSolutionTypeID As Integer
    ''' <summary>
    ''' The status ID is saved by both insert and update. Its title is filled only on load, from
    ''' tbl_ProblemStatus.
    ''' </summary>
    Private intProblemStatusID As Integer
    Private strProblemStatus As String

    ''' <summary>
    ''' Both dates hold Date.MinValue after Clear and when the column is NULL on load. Neither field
    ''' is ever written to the database. The insert stamps the current local time into both columns,
    ''' and the update stamps it into LastUpdated only.
    ''' </summary>
    Private datDateEntered As DateTime
    Private datLastUpdated As DateTime

    ''' <summary>
    ''' Key1 to Key3 hold IDs into tbl_PrimaryKeys, tbl_SecondaryKeys and tbl_TertiaryKeys in that
    ''' order. GetKeyByID uses the same table order for its levels 1, 2 and 3.
    ''' </summary>
    Private intKey1 As Integer
    Private intKey2 As Integer
    Private intKey3 As Integer

    ''' <summary>
    ''' Display text for Key1 to Key3, filled only on load. It is empty when the key column is NULL
    ''' or when the key has no matching lookup row.
    ''' </summary>
    Private strKey1Text As String
    Private strKey2Text As String
    Private strKey3Text As String

    ''' <summary>
    ''' Each lookup below comes as an ID that is saved to the template row and a text that only
    ''' GetProblemTemplateDetails fills, from its own lookup table. On load, a NULL ID gives 0 and
    ''' an empty text.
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
    ''' Queue, skill group and owner assignment. intSkillGroupID is stored in the GroupID column and
    ''' its name comes from tbl_Groups. intUserID is stored in UserID, and its names and email come
    ''' from tbl_Users.
    ''' </summary>
    Private intQueueID As Integer
    Private intSkillGroupID As Integer
    Private intUserID As Integer
    Private strQueueName As String
    Private strSkillGroupName As String
    Private strUserFirstName As String
    Private strUserLastName As String
    ''' <summary>
    ''' Built on load as the first name, a space, then the last name. An owner whose ID is present
    ''' but who has no names on record therefore gives a single space, not an empty string.
    ''' </summary>
    Private strUserFullName As String
    Private strUserEmail As String

    ''' <summary>
    ''' strProblem is saved to and read from the Subject column; the table has no column named
    ''' Problem.
    ''' </summary>
    Private strProblem As String
    Private strDescription As String
    Private strProblemType As String
    Private strReceivedBy As String
    Private strSolutionType As String

    ''' <summary>
    ''' Company and contact details are copied into the template row as plain values, not looked up.
    ''' The two integer IDs go into the SQL text as numbers. The GUID strings and the other text go
    ''' in as parameters.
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
    ''' The Req-prefixed fields mirror the company and contact set above, one for one, but are
    ''' stored under their own Req columns.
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
    ''' Free-text fields with no ID. They are read on load and written through parameters by both
    ''' the insert and the update.
    ''' </summary>
    Private strBusinessImpactAnalysis As String
    Private strBusinessProductivityLoss As String
    Private strTechnicalResources As String

#End Region

#Region "Properties"

    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property

    Public Property TemplateID() As Integer
        Get
            Return intTemplateID
        End Get
        Set(ByVal Value As Integer)
            intTemplateID = Value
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
    ''' Setting this does not change the first or last name, and setting those does not rebuild it.
    ''' Only GetProblemTemplateDetails derives it from the two parts.
    ''' </summary>
    Public Property HDUserFullName() As String
        Get
            Return strHDUserFullName
        End Get
        Set(ByVal Value As String)
            strHDUserFullName = Value
        End Set
    End Property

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

    Public Property ProblemTypeID() As Integer
        Get
            Return intProblemTypeID
        End Get
        Set(ByVal Value As Integer)
            intProblemTypeID = Value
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

    Public Property SolutionTypeID() As Integer
        Get
            Return intSolutionTypeID
        End Get
        Set(ByVal Value As Integer)
            intSolutionTypeID = Value
        End Set
    End Property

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

    Public Property UserEmail() As String
        Get
            Return strUserEmail
        End Get
        Set(ByVal Value As String)
            strUserEmail = Value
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

    Public Property ProblemType() As String
        Get
            Return strProblemType
        End Get
        Set(ByVal Value As String)
            strProblemType = Value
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

    Public Property ProblemStatus() As String
        Get
            Return strProblemStatus
        End Get
        Set(ByVal Value As String)
            strProblemStatus = Value
        End Set
    End Property

    Public Property ProblemStatusID() As Integer
        Get
            Return intProblemStatusID
        End Get
        Set(Value As Integer)
            intProblemStatusID = Value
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

    Public Property DateEntered() As DateTime
        Get
            Return datDateEntered
        End Get
        Set(ByVal Value As DateTime)
            datDateEntered = Value
        End Set
    End Property

    Public Property LastUpdated() As DateTime
        Get
            Return datLastUpdated
        End Get
        Set(ByVal Value As DateTime)
            datLastUpdated = Value
        End Set
    End Property

    Public Property BusinessImpactAnalysis() As String
        Get
            Return strBusinessImpactAnalysis
        End Get
        Set(Value As String)
            strBusinessImpactAnalysis = Value
        End Set
    End Property

    Public Property BusinessProductivityLoss() As String
        Get
            Return strBusinessProductivityLoss
        End Get
        Set(Value As String)
            strBusinessProductivityLoss = Value
        End Set
    End Property

    Public Property TechnicalResources() As String
        Get
            Return strTechnicalResources
        End Get
        Set(Value As String)
            strTechnicalResources = Value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Resets the template fields through their property setters: integers to 0, strings to
    ''' String.Empty and both dates to Date.MinValue. These are the same values
    ''' GetProblemTemplateDetails assigns for NULL columns, so a cleared object and a loaded row of
    ''' NULLs look alike. There is no failure path, so the result is True on every call.
    ''' </summary>
    Public Function Clear() As Boolean
        '************************************************************
        ' Outputs: None
        ' Created: 4/24/2008
        '************************************************************

        CauseCode = String.Empty
        CauseCodeID = 0
        CompanyID = 0
        CompanyIDGUID = String.Empty
        CompanyName = String.Empty
        JobTitle = String.Empty
        Computer = String.Empty
        ContactID = 0
        ContactIDGUID = String.Empty

        DateEntered = Date.MinValue

        Department = String.Empty
        Description = String.Empty
        Division = String.Empty
        Email = String.Empty
        FirstName = String.Empty

        HDUserFirstName = String.Empty
        HDUserFullName = String.Empty
        HDUserID = 0
        HDUserLastName = String.Empty

        Impact = String.Empty
        ImpactID = 0

        Key1 = 0
        Key1Text = String.Empty
        Key2 = 0
        Key2Text = String.Empty
        Key3 = 0
        Key3Text = String.Empty

        LastName = String.Empty
        LastUpdated = Date.MinValue

        Location = String.Empty

        Phone = String.Empty
        PriorityID = 0
        Problem = String.Empty

        ' Resetting TemplateID to 0 also means that a later SetProblemTemplateDetails call inserts
        ' a new row instead of updating the one last loaded.
        TemplateID = 0
        TemplateName = String.Empty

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

        Risk = String.Empty
        RiskID = 0

        ServiceArea = String.Empty
        ServiceAreaID = 0

        SkillGroupID = 0
        SkillGroupName = String.Empty

        Solution = String.Empty
        SolutionType = String.Empty
        SolutionTypeID = 0

        SymptomCode = String.Empty
        SymptomCodeID = 0

        UrgencyID = 0
        Urgency = String.Empty

        BusinessImpactAnalysis = String.Empty
        BusinessProductivityLoss = String.Empty
        TechnicalResources = String.Empty

        Return True

    End Function

    ''' <summary>
    ''' Loads the row whose TemplateID equals intTemplateID into the fields and returns True. When
    ''' no row matches, it returns False and changes no field. A single query brings back both the
    ''' stored columns and, through scalar subqueries, the display text for each lookup ID, so one
    ''' round trip fills every ID and text pair.
    ''' </summary>
    Public Function GetProblemTemplateDetails() As Boolean
        '************************************************************
        ' Purpose: Get problem template details
        ' Inputs: TemplateID
        ' Created: 4/1/2008
        '************************************************************

        Dim blnSuccess As Boolean = False
        Dim strDBCommand As String = String.Empty
        ' A new SqlDatabase is built from the current connection string on each call, so a change
        ' to ConnectionString between calls takes effect on the next one.
        Dim objDatabase As SqlDatabase = New SqlDatabase(strConnectionString)
        Dim objDataReader As SqlDataReader

        blnSuccess = False
        ' Each scalar subquery looks up one text by the ID in the same row, and yields NULL when
        ' that ID is NULL or has no match. SQL Server raises an error if a lookup table holds more
        ' than one row for the ID. The aliases chosen here are the names the reader is indexed by
        ' below, so renaming one means changing both places. The key is appended as the decimal
        ' text of intTemplateID.
        strDBCommand = "SELECT " _
        & "TemplateID, " _
        & "TemplateName, " _
        & "DateEntered, " _
        & "LastUpdated, " _
        & "ProblemStatusID, " _
        & "HDUserID, " _
        & "Subject, " _
        & "Description, " _
        & "Solution, " _
        & "SolutionTypeID, " _
        & "ProblemTypeID, " _
        & "ReceivedByID, " _
        & "QueueID, " _
        & "GroupID, " _
        & "UserID, " _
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
        & "BusinessImpactAnalysis, " _
        & "BusinessProductivityLoss, " _
        & "TechnicalResources, " _
        & "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_ProblemTemplates.HDUserID) AS HDFirstName, " _
        & "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_ProblemTemplates.HDUserID) AS HDLastName, " _
        & "(SELECT SolutionTypeText FROM tbl_SolutionTypes WHERE SolutionTypeID = tbl_ProblemTemplates.SolutionTypeID) AS SolutionTypeText, " _
        & "(SELECT ProblemTypeTitle FROM tbl_ProblemType WHERE ProblemTypeID = tbl_ProblemTemplates.ProblemTypeID) AS ProblemTypeTitle, " _
        & "(SELECT ReceivedByTitle FROM tbl_ReceivedBy WHERE ReceivedByID = tbl_ProblemTemplates.ReceivedByID) AS ReceivedByTitle, " _
        & "(SELECT QueueName FROM tbl_Queues WHERE QueueID = tbl_ProblemTemplates.QueueID) AS QueueName, " _
        & "(SELECT GroupName FROM tbl_Groups WHERE GroupID = tbl_ProblemTemplates.GroupID) AS GroupName, " _
        & "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_ProblemTemplates.UserID) AS OwnerFirstName, " _
        & "(SELECT LastName FROM tbl_Users WHERE UserID = tbl_ProblemTemplates.UserID) AS OwnerLastName, " _
        & "(SELECT Email FROM tbl_Users WHERE UserID = tbl_ProblemTemplates.UserID) AS OwnerEmail, " _
        & "(SELECT ProblemStatusTitle FROM tbl_ProblemStatus WHERE ProblemStatusID = tbl_ProblemTemplates.ProblemStatusID) AS ProblemStatusTitle, " _
        & "(SELECT PrimaryKey FROM tbl_PrimaryKeys WHERE PrimaryKeyID = tbl_ProblemTemplates.Key1) AS PrimaryKey, " _
        & "(SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE SecondaryKeyID = tbl_ProblemTemplates.Key2) AS SecondaryKey, " _
        & "(SELECT TertiaryKey FROM tbl_TertiaryKeys WHERE TertiaryKeyID = tbl_ProblemTemplates.Key3) AS TertiaryKey, " _
        & "(SELECT Risk FROM tbl_Risk WHERE RiskID = tbl_ProblemTemplates.RiskID) AS Risk, " _
        & "(SELECT ProductType FROM tbl_ProductType WHERE ProductTypeID = tbl_ProblemTemplates.ProductTypeID) AS ProductType, " _
        & "(SELECT Product FROM tbl_Product WHERE ProductID = tbl_ProblemTemplates.ProductID) AS Product, " _
        & "(SELECT Impact FROM tbl_Impact WHERE ImpactID = tbl_ProblemTemplates.ImpactID) AS Impact, " _
        & "(SELECT Urgency FROM tbl_Urgency WHERE UrgencyID = tbl_ProblemTemplates.UrgencyID) AS Urgency, " _
        & "(SELECT ServiceArea FROM tbl_ServiceArea WHERE ServiceAreaID = tbl_ProblemTemplates.ServiceAreaID) AS ServiceArea, " _
        & "(SELECT SymptomCode FROM tbl_SymptomCode WHERE SymptomCodeID = tbl_ProblemTemplates.SymptomCodeID) AS SymptomCode, " _
        & "(SELECT CauseCode FROM tbl_CauseCode WHERE CauseCodeID = tbl_ProblemTemplates.CauseCodeID) AS CauseCode " _
        & "FROM " _
        & "tbl_ProblemTemplates " _
        & "WHERE " _
        & "TemplateID = " & intTemplateID.ToString()

        ' The reader is opened before Try, so a failing query leaves the method with no reader to
        ' close. Once the reader exists, Finally closes it even when a cast below throws.
        objDataReader = objDatabase.ExecuteReader(CommandType.Text, strDBCommand)
        Try
        ' Only the first row is read; any further rows are ignored.
        If (objDataReader.Read()) Then

            ' Success is set before any field is copied. A failed cast below still throws out of
            ' the method, so a half-filled object is never reported with True.
            blnSuccess = True

            ' template name
            If (Not IsDBNull(objDataReader("TemplateName"))) Then
                ' Every column follows the same rule: DBNull becomes String.Empty, 0 or
                ' Date.MinValue. After a successful load, no string field read here is Nothing.
                strTemplateName = CType(objDataReader("TemplateName"), String)
            Else
                strTemplateName = String.Empty
            End If

            ' subject
            If (Not IsDBNull(objDataReader("Subject"))) Then
                strProblem = CType(objDataReader("Subject"), String)
            Else
                strProblem = String.Empty
            End If

            ' Description
            If (Not IsDBNull(objDataReader("Description"))) Then
                strDescription = CType(objDataReader("Description"), String)
            Else
                strDescription = String.Empty
            End If

            ' Solution
            If (Not IsDBNull(objDataReader("Solution"))) Then
                strSolution = CType(objDataReader("Solution"), String)
            Else
                strSolution = String.Empty
            End If

            ' HD User
            If (Not IsDBNull(objDataReader("HDUserID"))) Then
                ' The names are read only when HDUserID is present. A NULL HDUserID clears the ID
                ' and all three name fields together in the Else branch.
                intHDUserID = CType(objDataReader("HDUserID"), Integer)

                If (Not IsDBNull(objDataReader("HDFirstName"))) Then
                    strHDUserFirstName = CType(objDataReader("HDFirstName"), String)
                Else
                    strHDUserFirstName = String.Empty
                End If

                If (Not IsDBNull(objDataReader("HDLastName"))) Then
                    strHDUserLastName = CType(objDataReader("HDLastName"), String)
                Else
                    strHDUserLastName = String.Empty
                End If

                ' The parts are joined even when one is empty. A first name X with a NULL last
                ' name gives "X " with a trailing space, and two NULL names give a single space.
                strHDUserFullName = strHDUserFirstName & " " & strHDUserLastName

            Else
                intHDUserID = 0
                strHDUserFirstName = String.Empty
                strHDUserLastName = String.Empty
                strHDUserFullName = String.Empty
            End If

            ' DateEntered
            If (Not IsDBNull(objDataReader("DateEntered"))) Then
                ' A NULL date loads as Date.MinValue, the same value Clear sets.
                datDateEntered = CType(objDataReader("DateEntered"), Date)
            Else
                datDateEntered = Date.MinValue
            End If

            ' LastUpdated
            If (Not IsDBNull(objDataReader("LastUpdated"))) Then
                datLastUpdated = CType(objDataReader("LastUpdated"), Date)
            Else
                datLastUpdated = Date.MinValue
            End If

            ' Problem Type ID
            If (Not IsDBNull(objDataReader("ProblemTypeID"))) Then
                ' For each ID-and-title pair, the ID column decides the branch. A stored ID with
                ' no matching lookup row keeps the ID but leaves the title empty. For example,
                ' ProblemTypeID 7 with no row 7 in tbl_ProblemType gives 7 and an empty
                ' ProblemType.
                intProblemTypeID = CType(objDataReader("ProblemTypeID"), Integer)

                If (Not IsDBNull(objDataReader("ProblemTypeTitle"))) Then
                    strProblemType = CType(objDataReader("ProblemTypeTitle"), String)
                Else
                    strProblemType = String.Empty
                End If
            Else
                intProblemTypeID = 0
                strProblemType = String.Empty
            End If

            ' Received By ID
            If (Not IsDBNull(objDataReader("ReceivedByID"))) Then
                intReceivedByID = CType(objDataReader("ReceivedByID"), Integer)

                If (Not IsDBNull(objDataReader("ReceivedByTitle"))) Then
                    strReceivedBy = CType(objDataReader("ReceivedByTitle"), String)
                Else
                    strReceivedBy = String.Empty
                End If
            Else
                intReceivedByID = 0
                strReceivedBy = String.Empty
            End If

            ' Solution Type ID
            If (Not IsDBNull(objDataReader("SolutionTypeID"))) Then
                intSolutionTypeID = CType(objDataReader("SolutionTypeID"), Integer)

                If (Not IsDBNull(objDataReader("SolutionTypeText"))) Then
                    strSolutionType = CType(objDataReader("SolutionTypeText"), String)
                Else
                    strSolutionType = String.Empty
                End If
            Else
                intSolutionTypeID = 0
                strSolutionType = String.Empty
            End If

            ' Priority ID
            If (Not IsDBNull(objDataReader("PriorityID"))) Then
                ' The query has no lookup text for PriorityID, so only the ID is kept.
                intPriorityID = CType(objDataReader("PriorityID"), Integer)
            Else
                intPriorityID = 0
            End If

            ' ProblemStatusID 
            If (Not IsDBNull(objDataReader("ProblemStatusID"))) Then
                intProblemStatusID = CType(objDataReader("ProblemStatusID"), Integer)

                If (Not IsDBNull(objDataReader("ProblemStatusTitle"))) Then
                    strProblemStatus = CType(objDataReader("ProblemStatusTitle"), String)
                Else
                    strProblemStatus = String.Empty
                End If
            Else
                intProblemStatusID = 0
                strProblemStatus = String.Empty
            End If

            ' Queue
            If (Not IsDBNull(objDataReader("QueueID"))) Then
                intQueueID = CType(objDataReader("QueueID"), Integer)

                If (Not IsDBNull(objDataReader("QueueName"))) Then
                    strQueueName = CType(objDataReader("QueueName"), String)
                Else
                    strQueueName = String.Empty
                End If
            Else
                intQueueID = 0
                strQueueName = String.Empty
            End If

            ' Skill Group
            If (Not IsDBNull(objDataReader("GroupID"))) Then
                ' The GroupID column feeds SkillGroupID, and the GroupName alias feeds
                ' SkillGroupName.
                intSkillGroupID = CType(objDataReader("GroupID"), Integer)

                If (Not IsDBNull(objDataReader("GroupName"))) Then
                    strSkillGroupName = CType(objDataReader("GroupName"), String)
                Else
                    strSkillGroupName = String.Empty
                End If
            Else
                intSkillGroupID = 0
                strSkillGroupName = String.Empty
            End If

            ' User
            If (Not IsDBNull(objDataReader("UserID"))) Then

                ' Owner names come from the OwnerFirstName and OwnerLastName aliases. FirstName
                ' and LastName in this result are the template's own contact columns, so reading
                ' those here would return the contact instead of the owner. The help desk names
                ' use HD aliases for the same reason.
                intUserID = CType(objDataReader("UserID"), Integer)

                If (Not IsDBNull(objDataReader("OwnerFirstName"))) Then
                    strUserFirstName = CType(objDataReader("OwnerFirstName"), String)
                Else
                    strUserFirstName = ""
                End If

                If (Not IsDBNull(objDataReader("OwnerLastName"))) Then
                    strUserLastName = CType(objDataReader("OwnerLastName"), String)
                Else
                    strUserLastName = String.Empty
                End If

                ' The owner's email from tbl_Users goes to UserEmail. The template's own Email
                ' column is read separately into Email further down.
                If (Not IsDBNull(objDataReader("OwnerEmail"))) Then
                    strUserEmail = CType(objDataReader("OwnerEmail"), String)
                Else
                    strUserEmail = String.Empty
                End If

                strUserFullName = strUserFirstName & " " & strUserLastName
            Else

                intUserID = 0
                strUserFirstName = String.Empty
                strUserLastName = String.Empty
                strUserFullName = String.Empty
                strUserEmail = String.Empty

            End If

            ' Key 1
            If (Not IsDBNull(objDataReader("Key1"))) Then
                ' The save path writes 0, not NULL, for a key that was never set. Such a key lands
                ' in this branch, and its text comes back empty unless a lookup row has ID 0. The
                ' same holds for every lookup ID below.
                intKey1 = CType(objDataReader("Key1"), Integer)

                If (Not IsDBNull(objDataReader("PrimaryKey"))) Then
                    strKey1Text = CType(objDataReader("PrimaryKey"), String)
                Else
                    strKey1Text = String.Empty
                End If
            Else
                intKey1 = 0
                strKey1Text = String.Empty
            End If

            ' Key 2
            If (Not IsDBNull(objDataReader("Key2"))) Then
                intKey2 = CType(objDataReader("Key2"), Integer)

                If (Not IsDBNull(objDataReader("SecondaryKey"))) Then
                    strKey2Text = CType(objDataReader("SecondaryKey"), String)
                Else
                    strKey2Text = String.Empty
                End If
            Else
                intKey2 = 0
                strKey2Text = String.Empty
            End If

            ' Key 3 
            If (Not IsDBNull(objDataReader("Key3"))) Then
                intKey3 = CType(objDataReader("Key3"), Integer)

                If (Not IsDBNull(objDataReader("TertiaryKey"))) Then
                    strKey3Text = CType(objDataReader("TertiaryKey"), String)
                Else
                    strKey3Text = String.Empty
                End If
            Else
                intKey3 = 0
                strKey3Text = String.Empty
            End If

            ' Risk ID
            If (Not IsDBNull(objDataReader("RiskID"))) Then
                intRiskID = CType(objDataReader("RiskID"), Integer)

                If (Not IsDBNull(objDataReader("Risk"))) Then
                    strRisk = CType(objDataReader("Risk"), String)
                Else
                    strRisk = String.Empty
                End If
            Else
                intRiskID = 0
                strRisk = String.Empty
            End If

            ' Product Type ID
            If (Not IsDBNull(objDataReader("ProductTypeID"))) Then
                intProductTypeID = CType(objDataReader("ProductTypeID"), Integer)

                If (Not IsDBNull(objDataReader("ProductType"))) Then
                    strProductType = CType(objDataReader("ProductType"), String)
                Else
                    strProductType = String.Empty
                End If
            Else
                intProductTypeID = 0
                strProductType = String.Empty
            End If

            ' Product ID
            If (Not IsDBNull(objDataReader("ProductID"))) Then
                intProductID = CType(objDataReader("ProductID"), Integer)

                If (Not IsDBNull(objDataReader("Product"))) Then
                    strProduct = CType(objDataReader("Product"), String)
                Else
                    strProduct = String.Empty
                End If
            Else
                intProductID = 0
                strProduct = String.Empty
            End If

            ' Impact ID
            If (Not IsDBNull(objDataReader("ImpactID"))) Then
                intImpactID = CType(objDataReader("ImpactID"), Integer)

                If (Not IsDBNull(objDataReader("Impact"))) Then
                    strImpact = CType(objDataReader("Impact"), String)
                Else
                    strImpact = String.Empty
                End If
            Else
                intImpactID = 0
                strImpact = String.Empty
            End If

            ' Urgency ID
            If (Not IsDBNull(objDataReader("UrgencyID"))) Then
                intUrgencyID = CType(objDataReader("UrgencyID"), Integer)

                If (Not IsDBNull(objDataReader("Urgency"))) Then
                    strUrgency = CType(objDataReader("Urgency"), String)
                Else
                    strUrgency = String.Empty
                End If
            Else
                intUrgencyID = 0
                strUrgency = String.Empty
            End If

            ' Service Area ID
            If (Not IsDBNull(objDataReader("ServiceAreaID"))) Then
                intServiceAreaID = CType(objDataReader("ServiceAreaID"), Integer)

                If (Not IsDBNull(objDataReader("ServiceArea"))) Then
                    strServiceArea = CType(objDataReader("ServiceArea"), String)
                Else
                    strServiceArea = String.Empty
                End If
            Else
                intServiceAreaID = 0
                strServiceArea = String.Empty
            End If

            ' Symptom Code ID
            If (Not IsDBNull(objDataReader("SymptomCodeID"))) Then
                intSymptomCodeID = CType(objDataReader("SymptomCodeID"), Integer)

                If (Not IsDBNull(objDataReader("SymptomCode"))) Then
                    strSymptomCode = CType(objDataReader("SymptomCode"), String)
                Else
                    strSymptomCode = String.Empty
                End If
            Else
                intSymptomCodeID = 0
                strSymptomCode = String.Empty
            End If

            ' Cause Code ID
            If (Not IsDBNull(objDataReader("CauseCodeID"))) Then
                intCauseCodeID = CType(objDataReader("CauseCodeID"), Integer)

                If (Not IsDBNull(objDataReader("CauseCode"))) Then
                    strCauseCode = CType(objDataReader("CauseCode"), String)
                Else
                    strCauseCode = String.Empty
                End If
            Else
                intCauseCodeID = 0
                strCauseCode = String.Empty
            End If

            ' Business Impact Analysis
            If (Not IsDBNull(objDataReader("BusinessImpactAnalysis"))) Then
                ' These three text fields have no ID and are copied straight across, with NULL
                ' read as empty.
                strBusinessImpactAnalysis = CType(objDataReader("BusinessImpactAnalysis"), String)
            Else
                strBusinessImpactAnalysis = String.Empty
            End If

            ' Business Productivity Loss
            If (Not IsDBNull(objDataReader("BusinessProductivityLoss"))) Then
                strBusinessProductivityLoss = CType(objDataReader("BusinessProductivityLoss"), String)
            Else
                strBusinessProductivityLoss = String.Empty
            End If

            ' Technical Resources
            If (Not IsDBNull(objDataReader("TechnicalResources"))) Then
                strTechnicalResources = CType(objDataReader("TechnicalResources"), String)
            Else
                strTechnicalResources = String.Empty
            End If

            ' CompanyID
            If (Not IsDBNull(objDataReader("CompanyID"))) Then
                ' Company and contact values are plain columns of the template row, so each one is
                ' copied alone with no paired text.
                intCompanyID = CType(objDataReader("CompanyID"), Integer)
            Else
                intCompanyID = 0
            End If

            ' ContactID
            If (Not IsDBNull(objDataReader("ContactID"))) Then
                intContactID = CType(objDataReader("ContactID"), Integer)
            Else
                intContactID = 0
            End If

            ' CompanyIDGUID
            If (Not IsDBNull(objDataReader("CompanyIDGUID"))) Then
                strCompanyIDGUID = CType(objDataReader("CompanyIDGUID"), String)
            Else
                strCompanyIDGUID = String.Empty
            End If

            ' ContactIDGUID
            If (Not IsDBNull(objDataReader("ContactIDGUID"))) Then
                strContactIDGUID = CType(objDataReader("ContactIDGUID"), String)
            Else
                strContactIDGUID = String.Empty
            End If

            ' CompanyName
            If (Not IsDBNull(objDataReader("CompanyName"))) Then
                strCompanyName = CType(objDataReader("CompanyName"), String)
            Else
                strCompanyName = String.Empty
            End If

            ' JobTitle
            If (Not IsDBNull(objDataReader("JobTitle"))) Then
                strJobTitle = CType(objDataReader("JobTitle"), String)
            Else
                strJobTitle = ""
            End If

            ' FirstName
            If (Not IsDBNull(objDataReader("FirstName"))) Then
                strFirstName = CType(objDataReader("FirstName"), String)
            Else
                strFirstName = String.Empty
            End If

            ' LastName
            If (Not IsDBNull(objDataReader("LastName"))) Then
                strLastName = CType(objDataReader("LastName"), String)
            Else
                strLastName = String.Empty
            End If

            ' Email
            If (Not IsDBNull(objDataReader("Email"))) Then
                strEmail = CType(objDataReader("Email"), String)
            Else
                strEmail = String.Empty
            End If

            ' Username
            If (Not IsDBNull(objDataReader("Username"))) Then
                strUsername = CType(objDataReader("Username"), String)
            Else
                strUsername = String.Empty
            End If

            ' Phone
            If (Not IsDBNull(objDataReader("Phone"))) Then
                strPhone = CType(objDataReader("Phone"), String)
            Else
                strPhone = String.Empty
            End If

            ' Division
            If (Not IsDBNull(objDataReader("Division"))) Then
                strDivision = CType(objDataReader("Division"), String)
            Else
                strDivision = String.Empty
            End If

            ' Department
            If (Not IsDBNull(objDataReader("Department"))) Then
                strDepartment = CType(objDataReader("Department"), String)
            Else
                strDepartment = String.Empty
            End If

            ' Location
            If (Not IsDBNull(objDataReader("Location"))) Then
                strLocation = CType(objDataReader("Location"), String)
            Else
                strLocation = String.Empty
            End If

            ' Computer
            If (Not IsDBNull(objDataReader("Computer"))) Then
                strComputer = CType(objDataReader("Computer"), String)
            Else
                strComputer = String.Empty
            End If

            ' ReqCompanyID
            If (Not IsDBNull(objDataReader("ReqCompanyID"))) Then
                ' The Req columns follow the same copy rule as the contact columns above.
                intReqCompanyID = CType(objDataReader("ReqCompanyID"), Integer)
            Else
                intReqCompanyID = 0
            End If

            ' ReqContactID
            If (Not IsDBNull(objDataReader("ReqContactID"))) Then
                intReqContactID = CType(objDataReader("ReqContactID"), Integer)
            Else
                intReqContactID = 0
            End If

            ' ReqCompanyIDGUID
            If (Not IsDBNull(objDataReader("ReqCompanyIDGUID"))) Then
                strReqCompanyIDGUID = CType(objDataReader("ReqCompanyIDGUID"), String)
            Else
                strReqCompanyIDGUID = String.Empty
            End If

            ' ReqContactIDGUID
            If (Not IsDBNull(objDataReader("ReqContactIDGUID"))) Then
                strReqContactIDGUID = CType(objDataReader("ReqContactIDGUID"), String)
            Else
                strReqContactIDGUID = String.Empty
            End If

            ' ReqCompanyName
            If (Not IsDBNull(objDataReader("ReqCompanyName"))) Then
                strReqCompanyName = CType(objDataReader("ReqCompanyName"), String)
            Else
                strReqCompanyName = String.Empty
            End If

            ' ReqJobTitle
            If (Not IsDBNull(objDataReader("ReqJobTitle"))) Then
                strReqJobTitle = CType(objDataReader("ReqJobTitle"), String)
            Else
                strReqJobTitle = String.Empty
            End If

            ' ReqFirstName
            If (Not IsDBNull(objDataReader("ReqFirstName"))) Then
                strReqFirstName = CType(objDataReader("ReqFirstName"), String)
            Else
                strReqFirstName = String.Empty
            End If

            ' ReqLastName
            If (Not IsDBNull(objDataReader("ReqLastName"))) Then
                strReqLastName = CType(objDataReader("ReqLastName"), String)
            Else
                strReqLastName = String.Empty
            End If

            ' ReqEmail
            If (Not IsDBNull(objDataReader("ReqEmail"))) Then
                strReqEmail = CType(objDataReader("ReqEmail"), String)
            Else
                strReqEmail = String.Empty
            End If

            ' ReqUsername
            If (Not IsDBNull(objDataReader("ReqUsername"))) Then
                strReqUsername = CType(objDataReader("ReqUsername"), String)
            Else
                strReqUsername = String.Empty
            End If

            ' ReqPhone
            If (Not IsDBNull(objDataReader("ReqPhone"))) Then
                strReqPhone = CType(objDataReader("ReqPhone"), String)
            Else
                strReqPhone = String.Empty
            End If

            ' ReqDivision
            If (Not IsDBNull(objDataReader("ReqDivision"))) Then
                strReqDivision = CType(objDataReader("ReqDivision"), String)
            Else
                strReqDivision = String.Empty
            End If

            ' ReqDepartment
            If (Not IsDBNull(objDataReader("ReqDepartment"))) Then
                strReqDepartment = CType(objDataReader("ReqDepartment"), String)
            Else
                strReqDepartment = String.Empty
            End If

            ' ReqLocation
            If (Not IsDBNull(objDataReader("ReqLocation"))) Then
                strReqLocation = CType(objDataReader("ReqLocation"), String)
            Else
                strReqLocation = String.Empty
            End If

            ' ReqComputer
            If (Not IsDBNull(objDataReader("ReqComputer"))) Then
                strReqComputer = CType(objDataReader("ReqComputer"), String)
            Else
                strReqComputer = String.Empty
            End If

        End If

        Finally
            objDataReader.Close()
        End Try
        objDataReader = Nothing

        ' False means only that no row had this TemplateID. Database or cast failures surface as
        ' exceptions instead.
        Return blnSuccess

    End Function

    ''' <summary>
    ''' Saves the fields to tbl_ProblemTemplates and returns the template ID, inserting a new row
    ''' when intTemplateID is 0 and otherwise updating the row with that ID. Integer fields are
    ''' written into the SQL text as numbers. Text fields travel as the 32 parameters
    ''' AddTextParameters adds, so both statements must use exactly those parameter names. The
    ''' result is the new identity after an insert, or 0 if the insert's follow-up SELECT found no
    ''' row. After an update it is the unchanged ID, even when no row matched.
    ''' </summary>
    Public Function SetProblemTemplateDetails() As Integer
        '************************************************************
        ' Purpose: set problem template details
        ' Inputs: TemplateID
        ' Created: 9/19/2009
        '************************************************************

        Dim strDBCommandField As String = String.Empty
        Dim strDBCommandValue As String = String.Empty
        Dim strDBCommand As String = String.Empty
        Dim objDatabase As SqlDatabase = New SqlDatabase(strConnectionString)
        Dim objDBCommand As DbCommand
        Dim objDatareader As SqlDataReader

        ' 0 is the only value that selects the insert. Any other value, negative ones included,
        ' goes to the UPDATE.
        If (intTemplateID = 0) Then

            ' The column list and the value list below are matched by position, so adding a column
            ' means adding its value at the same place in both. HDUserID and DateEntered appear
            ' only in the insert, so they are set once, when the template is created.
            strDBCommandField = "(TemplateName, " _
            & "HDUserID, " _
            & "DateEntered, " _
            & "LastUpdated, " _
            & "ProblemTypeID, " _
            & "ReceivedByID, " _
            & "ProblemStatusID, " _
            & "Subject, " _
            & "Description, " _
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
            & "BusinessImpactAnalysis, " _
            & "BusinessProductivityLoss, " _
            & "TechnicalResources)"

            ' Integer fields are written into the SQL text as numbers. Text fields go in as @
            ' parameters that AddTextParameters fills. DateEntered and LastUpdated both take
            ' the local time from Now, formatted as "yyyyMMdd HH:mm:ss". Now is read twice,
            ' so the two values can differ when the clock ticks between the reads.
            strDBCommandValue = "(" _
            & "@TemplateName, " _
            & HDUserID.ToString() & ", " _
            & "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " _
            & "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " _
            & intProblemTypeID.ToString() & ", " _
            & intReceivedByID.ToString() & ", " _
            & intProblemStatusID.ToString() & ", " _
            & "@Subject, " _
            & "@Description, " _
            & intPriorityID.ToString() & ", " _
            & intKey1.ToString() & ", " _
            & intKey2.ToString() & ", " _
            & intKey3.ToString() & ", " _
            & intRiskID.ToString() & ", " _
            & intProductTypeID.ToString() & ", " _
            & intProductID.ToString() & ", " _
            & intImpactID.ToString() & ", " _
            & intUrgencyID.ToString() & ", " _
            & intServiceAreaID.ToString() & ", " _
            & intSymptomCodeID.ToString() & ", " _
            & intCauseCodeID.ToString() & ", " _
            & intQueueID.ToString() & ", " _
            & intSkillGroupID.ToString() & ", " _
            & intUserID.ToString() & ", " _
            & intCompanyID.ToString() & ", " _
            & intContactID.ToString() & ", " _
            & "@CompanyIDGUID, " _
            & "@ContactIDGUID, " _
            & "@CompanyName, " _
            & "@JobTitle, " _
            & "@FirstName, " _
            & "@LastName, " _
            & "@Email, " _
            & "@Username, " _
            & "@Phone, " _
            & "@Division, " _
            & "@Department, " _
            & "@Location, " _
            & "@Computer, " _
            & intReqCompanyID.ToString() & ", " _
            & intReqContactID.ToString() & ", " _
            & "@ReqCompanyIDGUID, " _
            & "@ReqContactIDGUID, " _
            & "@ReqCompanyName, " _
            & "@ReqJobTitle, " _
            & "@ReqFirstName, " _
            & "@ReqLastName, " _
            & "@ReqEmail, " _
            & "@ReqUsername, " _
            & "@ReqPhone, " _
            & "@ReqDivision, " _
            & "@ReqDepartment, " _
            & "@ReqLocation, " _
            & "@ReqComputer, " _
            & "@BusinessImpactAnalysis, " _
            & "@BusinessProductivityLoss, " _
            & "@TechnicalResources)"

            ' The batch runs the INSERT and then selects the row whose TemplateID equals
            ' @@IDENTITY, the last identity value created on this connection. The reader's first
            ' result set therefore carries the new ID.
            strDBCommand = "INSERT INTO tbl_ProblemTemplates " _
            & strDBCommandField & " VALUES " _
            & strDBCommandValue _
            & "; SELECT TemplateID FROM tbl_ProblemTemplates " _
            & "WHERE (TemplateID = @@IDENTITY)"

            objDBCommand = objDatabase.GetSqlStringCommand(strDBCommand)
            ' The parameters must be added before execution, because the command text refers to
            ' every @ name that AddTextParameters supplies.
            AddTextParameters(objDatabase, objDBCommand)

            objDatareader = objDatabase.ExecuteReader(objDBCommand)

            ' If no row comes back, intTemplateID keeps 0, so the caller receives 0 and a later
            ' save would insert again.
            If (objDatareader.Read()) Then
                intTemplateID = CType(objDatareader("TemplateID"), Integer)
            End If

            objDatareader.Close()
            objDatareader = Nothing

        Else

            ' Only LastUpdated is stamped with Now; DateEntered and HDUserID keep their stored
            ' values. The WHERE clause uses intTemplateID as a number. The row count from
            ' ExecuteNonQuery is not read, so updating an ID that has no row changes nothing and
            ' still returns that ID.
            strDBCommand = "UPDATE tbl_ProblemTemplates" _
            & " Set " _
            & "TemplateName = @TemplateName, " _
            & "LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " _
            & "ProblemTypeID = " & intProblemTypeID.ToString() & ", " _
            & "ReceivedByID = " & intReceivedByID.ToString() & ", " _
            & "ProblemStatusID = " & intProblemStatusID.ToString() & ", " _
            & "Subject = @Subject, " _
            & "Description = @Description, " _
            & "PriorityID = " & intPriorityID.ToString() & ", " _
            & "Key1 = " & intKey1.ToString() & ", " _
            & "Key2 = " & intKey2.ToString() & ", " _
            & "Key3 = " & intKey3.ToString() & ", " _
            & "RiskID = " & intRiskID.ToString() & ", " _
            & "ProductTypeID = " & intProductTypeID.ToString() & ", " _
            & "ProductID = " & intProductID.ToString() & ", " _
            & "ImpactID = " & intImpactID.ToString() & ", " _
            & "UrgencyID = " & intUrgencyID.ToString() & ", " _
            & "ServiceAreaID = " & intServiceAreaID.ToString() & ", " _
            & "SymptomCodeID = " & intSymptomCodeID.ToString() & ", " _
            & "CauseCodeID = " & intCauseCodeID.ToString() & ", " _
            & "QueueID = " & intQueueID.ToString() & ", " _
            & "GroupID = " & intSkillGroupID.ToString() & ", " _
            & "UserID = " & intUserID.ToString() & ", " _
            & "CompanyID = " & intCompanyID.ToString() & ", " _
            & "ContactID = " & intContactID.ToString() & ", " _
            & "CompanyIDGUID = @CompanyIDGUID, " _
            & "ContactIDGUID = @ContactIDGUID, " _
            & "CompanyName = @CompanyName, " _
            & "JobTitle = @JobTitle, " _
            & "FirstName = @FirstName, " _
            & "LastName = @LastName, " _
            & "Email = @Email, " _
            & "Username = @Username, " _
            & "Phone = @Phone, " _
            & "Division = @Division, " _
            & "Department = @Department, " _
            & "Location = @Location, " _
            & "Computer = @Computer, " _
            & "ReqCompanyID = " & intReqCompanyID.ToString() & ", " _
            & "ReqContactID = " & intReqContactID.ToString() & ", " _
            & "ReqCompanyIDGUID = @ReqCompanyIDGUID, " _
            & "ReqContactIDGUID = @ReqContactIDGUID, " _
            & "ReqCompanyName = @ReqCompanyName, " _
            & "ReqJobTitle = @ReqJobTitle, " _
            & "ReqFirstName = @ReqFirstName, " _
            & "ReqLastName = @ReqLastName, " _
            & "ReqEmail = @ReqEmail, " _
            & "ReqUsername = @ReqUsername, " _
            & "ReqPhone = @ReqPhone, " _
            & "ReqDivision = @ReqDivision, " _
            & "ReqDepartment = @ReqDepartment, " _
            & "ReqLocation = @ReqLocation, " _
            & "ReqComputer = @ReqComputer, " _
            & "BusinessImpactAnalysis = @BusinessImpactAnalysis, " _
            & "BusinessProductivityLoss = @BusinessProductivityLoss, " _
            & "TechnicalResources = @TechnicalResources" _
            & " WHERE TemplateID = " & intTemplateID.ToString()

            objDBCommand = objDatabase.GetSqlStringCommand(strDBCommand)
            AddTextParameters(objDatabase, objDBCommand)

            objDatabase.ExecuteNonQuery(objDBCommand)

        End If

        objDatabase = Nothing

        Return intTemplateID

    End Function

    ''' <summary>
    ''' Adds one input parameter for each text field that both statements in
    ''' SetProblemTemplateDetails use, 32 in all. If(field, String.Empty) swaps a Nothing field for
    ''' an empty string. A field never set by Clear or by a load is therefore saved as an empty
    ''' string rather than NULL.
    ''' </summary>
    Private Sub AddTextParameters(ByVal objDatabase As SqlDatabase, ByVal objDBCommand As DbCommand)
        '************************************************************
        ' Purpose: Add the text values of the template as parameters
        ' Inputs: objDatabase, objDBCommand
        '************************************************************

        objDatabase.AddInParameter(objDBCommand, "@TemplateName", DbType.String, If(strTemplateName, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@Subject", DbType.String, If(strProblem, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@Description", DbType.String, If(strDescription, String.Empty))
        ' The four GUID strings go as AnsiString, which SqlClient sends as varchar. All other text
        ' goes as String, which is sent as nvarchar.
        objDatabase.AddInParameter(objDBCommand, "@CompanyIDGUID", DbType.AnsiString, If(strCompanyIDGUID, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ContactIDGUID", DbType.AnsiString, If(strContactIDGUID, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@CompanyName", DbType.String, If(strCompanyName, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@JobTitle", DbType.String, If(strJobTitle, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@FirstName", DbType.String, If(strFirstName, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@LastName", DbType.String, If(strLastName, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@Email", DbType.String, If(strEmail, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@Username", DbType.String, If(strUsername, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@Phone", DbType.String, If(strPhone, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@Division", DbType.String, If(strDivision, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@Department", DbType.String, If(strDepartment, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@Location", DbType.String, If(strLocation, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@Computer", DbType.String, If(strComputer, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqCompanyIDGUID", DbType.AnsiString, If(strReqCompanyIDGUID, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqContactIDGUID", DbType.AnsiString, If(strReqContactIDGUID, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqCompanyName", DbType.String, If(strReqCompanyName, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqJobTitle", DbType.String, If(strReqJobTitle, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqFirstName", DbType.String, If(strReqFirstName, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqLastName", DbType.String, If(strReqLastName, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqEmail", DbType.String, If(strReqEmail, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqUsername", DbType.String, If(strReqUsername, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqPhone", DbType.String, If(strReqPhone, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqDivision", DbType.String, If(strReqDivision, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqDepartment", DbType.String, If(strReqDepartment, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqLocation", DbType.String, If(strReqLocation, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@ReqComputer", DbType.String, If(strReqComputer, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@BusinessImpactAnalysis", DbType.String, If(strBusinessImpactAnalysis, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@BusinessProductivityLoss", DbType.String, If(strBusinessProductivityLoss, String.Empty))
        objDatabase.AddInParameter(objDBCommand, "@TechnicalResources", DbType.String, If(strTechnicalResources, String.Empty))

    End Sub

    ''' <summary>
    ''' Returns the text of one classification key without touching the object's fields. Level 1, 2
    ''' or 3 picks tbl_PrimaryKeys, tbl_SecondaryKeys or tbl_TertiaryKeys, the same tables the load
    ''' query uses for Key1 to Key3. An ID of 0 returns "Unassigned" with no query, and so does an
    ''' ID with no matching row. This text differs from the "Not Assigned" that the other lookups
    ''' return.
    ''' </summary>
    Public Function GetKeyByID(ByVal intKeyLevel As Integer, _
                               ByVal intKeyID As Integer) As String
        '************************************************************
        ' Purpose: Get key by ID
        ' Inputs: intKeyLevel, intKeyID
        ' Outputs: strKey
        ' Created: 4/25/2008
        '************************************************************

        Dim strDBCommand As String = String.Empty
        Dim strKey As String = String.Empty
        Dim strField As String = String.Empty
        Dim objDatabase As SqlDatabase
        Dim objDataReader As SqlDataReader

        strKey = "Unassigned"

        ' Zero is treated as no key, matching the 0 that Clear sets and that the save path writes
        ' for an unset key.
        If (intKeyID <> 0) Then

            ' Only levels 1 to 3 set strDBCommand and strField, and the query below needs both.
            Select Case intKeyLevel

                Case 1

                    strDBCommand = "SELECT PrimaryKey FROM tbl_PrimaryKeys WHERE PrimaryKeyID = " & intKeyID.ToString()
                    strField = "PrimaryKey"

                Case 2

                    strDBCommand = "SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE SecondaryKeyID = " & intKeyID.ToString()
                    strField = "SecondaryKey"

                Case 3

                    strDBCommand = "SELECT TertiaryKey FROM tbl_TertiaryKeys WHERE TertiaryKeyID = " & intKeyID.ToString()
                    strField = "TertiaryKey"

            End Select


            ' A SqlDatabase is created only when a query will run, so an ID of 0 returns without
            ' any connection.
            objDatabase = New SqlDatabase(strConnectionString)
            objDataReader = objDatabase.ExecuteReader(CommandType.Text, strDBCommand)
            Try
            If (objDataReader.Read()) Then
                ' Example: level 2 with ID 5 runs SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE
                ' SecondaryKeyID = 5 and returns that row's SecondaryKey.
                strKey = CType(objDataReader.Item(strField), String)
            End If
            Finally
                objDataReader.Close()
            End Try
            objDataReader = Nothing

        End If

        Return strKey

    End Function

    ''' <summary>
    ''' Returns the name of any queue by ID. The parameter and the local strQueueName share their
    ''' names with class fields and hide them inside this method, so the object's QueueID and
    ''' QueueName are neither read nor changed. No matching row gives "Not Assigned", a row with a
    ''' NULL name gives an empty string, and otherwise the result is the name.
    ''' </summary>
    Public Function GetQueueNameByID(ByVal intQueueID As Integer) As String
        '************************************************************
        ' Purpose: Get Queue Name by ID
        ' Inputs:  QueueID
        ' Outputs: QueueName
        ' Created: 4/4/2008
        '************************************************************

        Dim strQueueName As String = String.Empty
        Dim strDBCommand As String = String.Empty

        strQueueName = "Not Assigned"

        Dim objDatabase As SqlDatabase = New SqlDatabase(strConnectionString)

        ' Unlike GetKeyByID, there is no early return for 0, so the query runs for every ID.
        strDBCommand = "SELECT QueueName From tbl_Queues Where QueueID = " & intQueueID.ToString()

        Dim objDatareader As SqlDataReader = objDatabase.ExecuteReader(CommandType.Text, strDBCommand)

        ' A NULL name in an existing row becomes an empty string, which keeps it distinct from the
        ' "Not Assigned" returned for a missing queue.
        If (objDatareader.Read()) Then
            If (Not IsDBNull(objDatareader("QueueName"))) Then
                strQueueName = CType(objDatareader("QueueName"), String)
            Else
                strQueueName = ""
            End If
        End If

        objDatareader.Close()
        objDatareader = Nothing

        Return strQueueName

    End Function

    ''' <summary>
    ''' Reads tbl_Groups, the same table the load query uses for GroupName, and returns the same
    ''' three kinds of result as GetQueueNameByID. The parameter and the local hide the fields
    ''' intSkillGroupID and strSkillGroupName, so the object stays unchanged.
    ''' </summary>
    Public Function GetSkillGroupNameByID(ByVal intSkillGroupID As Integer) As String
        '************************************************************
        ' Purpose: Get Skill Group Name by ID
        ' Inputs:  SkillGroupID
        ' Outputs: SkillGroupName
        ' Created: 4/4/2008
        '************************************************************

        Dim strSkillGroupName As String = String.Empty
        Dim strDBCommand As String = String.Empty

        strSkillGroupName = "Not Assigned"

        Dim objDatabase As SqlDatabase = New SqlDatabase(strConnectionString)

        strDBCommand = "SELECT GroupName From tbl_Groups Where GroupID = " & intSkillGroupID.ToString()

        Dim objDatareader As SqlDataReader = objDatabase.ExecuteReader(CommandType.Text, strDBCommand)

        If objDatareader.Read Then
            If Not IsDBNull(objDatareader("GroupName")) Then
                strSkillGroupName = CType(objDatareader("GroupName"), String)
            Else
                strSkillGroupName = ""
            End If
        End If

        objDatareader.Close()
        objDatareader = Nothing

        Return strSkillGroupName

    End Function

    ''' <summary>
    ''' Builds a user's name differently from the load. It starts from an empty string, adds the
    ''' first name if present, then adds a space and the last name if present. So first X and last Y
    ''' give "X Y", a NULL first name with last Y gives " Y", and first X with a NULL last name
    ''' gives "X" with no trailing space. No matching user gives "Not Assigned", and the parameter
    ''' and local hide the fields of the same names.
    ''' </summary>
    Public Function GetUserFullNameByID(ByVal intUserID As Integer) As String
        '************************************************************
        ' Purpose: Get User Full Name by ID
        ' Inputs:  UserID
        ' Outputs: UserFullName
        ' Created: 4/4/2008
        '************************************************************

        Dim strUserFullName As String = String.Empty
        Dim strDBCommand As String = String.Empty

        strUserFullName = "Not Assigned"

        Dim objDatabase As SqlDatabase = New SqlDatabase(strConnectionString)

        strDBCommand = "SELECT FirstName, LastName From tbl_Users Where UserID = " & intUserID.ToString()

        Dim objDatareader As SqlDataReader = objDatabase.ExecuteReader(CommandType.Text, strDBCommand)

        If objDatareader.Read Then
            ' The result is reset from "Not Assigned" once a row exists, so a found user with both
            ' names NULL yields an empty string.
            strUserFullName = ""

            If Not IsDBNull(objDatareader("FirstName")) Then
                strUserFullName = CType(objDatareader("FirstName"), String)
            End If

            If Not IsDBNull(objDatareader("LastName")) Then
                strUserFullName = strUserFullName & " " & CType(objDatareader("LastName"), String)
            End If

        End If

        objDatareader.Close()
        objDatareader = Nothing

        Return strUserFullName

    End Function

    ''' <summary>
    ''' Reads tbl_RootCauseCode, a different table from the tbl_CauseCode lookup that fills
    ''' CauseCode on load, and returns its text without changing any field. No row gives "Not
    ''' Assigned", and a row with a NULL code gives an empty string.
    ''' </summary>
    Public Function GetRootCauseCodeByID(ByVal intRootCauseCodeID As Integer) As String
        '************************************************************
        ' Purpose: Get Root Cause Code By ID
        ' Inputs:  RootCauseCodeID
        ' Outputs: RootCauseCode
        ' Created: 4/4/2008
        '************************************************************

        Dim strRootCauseCode As String = String.Empty
        Dim strDBCommand As String = String.Empty

        strRootCauseCode = "Not Assigned"

        Dim objDatabase As SqlDatabase = New SqlDatabase(strConnectionString)

        strDBCommand = "SELECT RootCauseCode From tbl_RootCauseCode Where RootCauseCodeID = " & intRootCauseCodeID.ToString()

        Dim objDatareader As SqlDataReader = objDatabase.ExecuteReader(CommandType.Text, strDBCommand)

        If objDatareader.Read Then
            strRootCauseCode = ""

            If Not IsDBNull(objDatareader("RootCauseCode")) Then
                strRootCauseCode = CType(objDatareader("RootCauseCode"), String)
            End If

        End If

        objDatareader.Close()
        objDatareader = Nothing

        Return strRootCauseCode

    End Function

    ''' <summary>
    ''' Returns the same three kinds of result as GetRootCauseCodeByID, read from
    ''' tbl_WorkaroundCategory. No field of this class stores the result.
    ''' </summary>
    Public Function GetWorkaroundCategoryByID(ByVal intWorkaroundCategoryID As Integer) As String
        '************************************************************
        ' Purpose: Get Workaround Category by ID
        ' Inputs:  WorkaroundCategoryID
        ' Outputs: WorkaroundCategory
        ' Created: 4/4/2008
        '************************************************************

        Dim strWorkaroundCategory As String = String.Empty
        Dim strDBCommand As String = String.Empty

        strWorkaroundCategory = "Not Assigned"

        Dim objDatabase As SqlDatabase = New SqlDatabase(strConnectionString)

        strDBCommand = "SELECT WorkaroundCategory From tbl_WorkaroundCategory Where WorkaroundCategoryID = " & intWorkaroundCategoryID.ToString()

        Dim objDatareader As SqlDataReader = objDatabase.ExecuteReader(CommandType.Text, strDBCommand)

        If objDatareader.Read Then
            strWorkaroundCategory = ""

            If Not IsDBNull(objDatareader("WorkaroundCategory")) Then
                strWorkaroundCategory = CType(objDatareader("WorkaroundCategory"), String)
            End If

        End If

        objDatareader.Close()
        objDatareader = Nothing

        Return strWorkaroundCategory

    End Function

#End Region

End Class
