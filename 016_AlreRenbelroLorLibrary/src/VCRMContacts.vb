' Loads one contact's name, organisation, address, e-mail, phone and web details from the
' vew_VCRMCompanyAndContactDetails view into private fields exposed as read/write properties. A
' caller sets ConnectionString and the contact ID, plus either the company GUID or the company
' number, then calls Get_ContactDetails. That method chooses its filter by whether the company
' GUID is empty, reads the first matching row, and copies each column into its field, turning
' database nulls into empty strings. The properties only store and return values, so changing them
' touches nothing in the database, and a later successful load overwrites them.
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class VCRMContacts

    ''' <summary>
    ''' Must be set before Get_ContactDetails, which builds a new SqlDatabase from it on every call.
    ''' </summary>
    Private strConnectionString As String
    Private intCompanyNumber As Integer
    ''' <summary>
    ''' A non-empty value switches the lookup to OrganizationID. VB's = treats Nothing as equal to
    ''' "", so both Nothing and "" take the company-number path.
    ''' </summary>
    Private strGUIDCompanyID As String
    Private strGUIDContactID As String

    ''' <summary>
    ''' These fields and the ones below are written by Get_ContactDetails only when a row is found.
    ''' After a miss they keep their earlier values, which is Nothing on a fresh instance.
    ''' </summary>
    Private strSalutation As String
    Private strFirstName As String
    Private strMiddleName As String
    Private strSurname As String
    Private strKnownAs As String
    Private strCompanyName As String
    Private strJobTitle As String
    Private strEmployeeID As String
    Private strOrganizationLevel1 As String
    Private strOrganizationLevel2 As String
    Private strOrganizationLevel3 As String
    Private strOrganizationLevel4 As String
    Private strAssistantName As String
    Private strAssistantPhone As String
    Private strManagerName As String
    Private strManagerPhone As String

    Private strAddressName As String
    Private strAddress1 As String
    Private strAddress2 As String
    Private strAddress3 As String
    Private strCity As String
    Private strState As String
    Private strCountry As String
    Private strZip As String

    Private strEmailAddress1 As String
    Private strEmailAddress2 As String
    Private strEmailAddress3 As String

    Private strTelephone1 As String
    Private strTelephone2 As String
    Private strTelephone3 As String
    Private strFax1 As String
    Private strFax2 As String
    Private strWebSiteURL As String


    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property

    Public Property CompanyNumber() As Integer
        Get
            Return intCompanyNumber
        End Get
        Set(ByVal Value As Integer)
            intCompanyNumber = Value
        End Set
    End Property

    Public Property GUIDCompanyID() As String
        Get
            Return strGUIDCompanyID
        End Get
        Set(ByVal Value As String)
            strGUIDCompanyID = Value
        End Set
    End Property

    Public Property GUIDContactID() As String
        Get
            Return strGUIDContactID
        End Get
        Set(ByVal Value As String)
            strGUIDContactID = Value
        End Set
    End Property

    Public Property Salutation() As String
        Get
            Return strSalutation
        End Get
        Set(ByVal Value As String)
            strSalutation = Value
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

    Public Property MiddleName() As String
        Get
            Return strMiddleName
        End Get
        Set(ByVal Value As String)
            strMiddleName = Value
        End Set
    End Property

    Public Property Surname() As String
        Get
            Return strSurname
        End Get
        Set(ByVal Value As String)
            strSurname = Value
        End Set
    End Property

    Public Property KnownAs() As String
        Get
            Return strKnownAs
        End Get
        Set(ByVal Value As String)
            strKnownAs = Value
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

    Public Property EmployeeID() As String
        Get
            Return strEmployeeID
        End Get
        Set(ByVal Value As String)
            strEmployeeID = Value
        End Set
    End Property

    Public Property OrganizationLevel1() As String
        Get
            Return strOrganizationLevel1
        End Get
        Set(ByVal Value As String)
            strOrganizationLevel1 = Value
        End Set
    End Property

    Public Property OrganizationLevel2() As String
        Get
            Return strOrganizationLevel2
        End Get
        Set(ByVal Value As String)
            strOrganizationLevel2 = Value
        End Set
    End Property

    Public Property OrganizationLevel3() As String
        Get
            Return strOrganizationLevel3
        End Get
        Set(ByVal Value As String)
            strOrganizationLevel3 = Value
        End Set
    End Property

    Public Property OrganizationLevel4() As String
        Get
            Return strOrganizationLevel4
        End Get
        Set(ByVal Value As String)
            strOrganizationLevel4 = Value
        End Set
    End Property

    Public Property AssistantName() As String
        Get
            Return strAssistantName
        End Get
        Set(ByVal Value As String)
            strAssistantName = Value
        End Set
    End Property

    Public Property AssistantPhone() As String
        Get
            Return strAssistantPhone
        End Get
        Set(ByVal Value As String)
            strAssistantPhone = Value
        End Set
    End Property

    Public Property ManagerName() As String
        Get
            Return strManagerName
        End Get
        Set(ByVal Value As String)
            strManagerName = Value
        End Set
    End Property

    Public Property ManagerPhone() As String
        Get
            Return strManagerPhone
        End Get
        Set(ByVal Value As String)
            strManagerPhone = Value
        End Set
    End Property

    Public Property AddressName() As String
        Get
            Return strAddressName
        End Get
        Set(ByVal Value As String)
            strAddressName = Value
        End Set
    End Property

    Public Property Address1() As String
        Get
            Return strAddress1
        End Get
        Set(ByVal Value As String)
            strAddress1 = Value
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return strAddress2
        End Get
        Set(ByVal Value As String)
            strAddress2 = Value
        End Set
    End Property

    Public Property Address3() As String
        Get
            Return strAddress3
        End Get
        Set(ByVal Value As String)
            strAddress3 = Value
        End Set
    End Property

    Public Property City() As String
        Get
            Return strCity
        End Get
        Set(ByVal Value As String)
            strCity = Value
        End Set
    End Property

    Public Property State() As String
        Get
            Return strState
        End Get
        Set(ByVal Value As String)
            strState = Value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return strCountry
        End Get
        Set(ByVal Value As String)
            strCountry = Value
        End Set
    End Property

    Public Property Zip() As String
        Get
            Return strZip
        End Get
        Set(ByVal Value As String)
            strZip = Value
        End Set
    End Property

    Public Property EmailAddress1() As String
        Get
            Return strEmailAddress1
        End Get
        Set(ByVal Value As String)
            strEmailAddress1 = Value
        End Set
    End Property

    Public Property EmailAddress2() As String
        Get
            Return strEmailAddress2
        End Get
        Set(ByVal Value As String)
            strEmailAddress2 = Value
        End Set
    End Property

    Public Property EmailAddress3() As String
        Get
            Return strEmailAddress3
        End Get
        Set(ByVal Value As String)
            strEmailAddress3 = Value
        End Set
    End Property

    Public Property Telephone1() As String
        Get
            Return strTelephone1
        End Get
        Set(ByVal Value As String)
            strTelephone1 = Value
        End Set
    End Property

    Public Property Telephone2() As String
        Get
            Return strTelephone2
        End Get
        Set(ByVal Value As String)
            strTelephone2 = Value
        End Set
    End Property

    Public Property Telephone3() As String
        Get
            Return strTelephone3
        End Get
        Set(ByVal Value As String)
            strTelephone3 = Value
        End Set
    End Property

    Public Property Fax1() As String
        Get
            Return strFax1
        End Get
        Set(ByVal Value As String)
            strFax1 = Value
        End Set
    End Property

    Public Property Fax2() As String
        Get
            Return strFax2
        End Get
        Set(ByVal Value As String)
            strFax2 = Value
        End Set
    End Property

    Public Property WebSiteURL() As String
        Get
            Return strWebSiteURL
        End Get
        Set(ByVal Value As String)
            strWebSiteURL = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the view has a row for the contact and copies that row into the fields;
    ''' returns False and leaves every field unchanged when there is no row. The connection string
    ''' and lookup keys must already be set.
    ''' </summary>
    Public Function Get_ContactDetails() As Boolean
        Dim sdrVCRMConatcts As SqlDataReader
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim cmdVCRMContacts As DbCommand
        Dim blnFound As Boolean
        Dim strSQL As String

        ' A fresh database object per call means no connection state carries over between loads.
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnectionString)

        ' Stays False unless Read below yields a row, so the return value alone tells the caller
        ' whether the properties were refreshed.
        blnFound = False

        ' Several view columns have different names from the properties: LastName feeds Surname,
        ' OrgName feeds CompanyName, StateName feeds State and CountryName feeds Country. The
        ' WHERE clause is completed by the branch below.
        strSQL = "SELECT Salutation, FirstName, MiddleName, LastName, KnownAs, OrgName, JobTitle, EmployeeID, OrganizationLevel1, OrganizationLevel2, OrganizationLevel3, OrganizationLevel4, AssistantName, AssistantPhone, ManagerName, ManagerPhone, AddressName, Address1, Address2, Address2, Address3, City, StateName, CountryName, Zip, EmailAddress1, EmailAddress2, EmailAddress3, Telephone1, Telephone2, Telephone3, Fax1, Fax2, WebSiteURL FROM vew_VCRMCompanyAndContactDetails WHERE "
        ' For example, with GUIDCompanyID left as Nothing and CompanyNumber = 12, the query
        ' filters on OrganizationNumber = 12; with GUIDCompanyID set, CompanyNumber plays no part.
        If strGUIDCompanyID = "" Then
            strSQL = strSQL & "OrganizationNumber = @OrganizationNumber AND ContactID = @ContactID"
            cmdVCRMContacts = db.GetSqlStringCommand(strSQL)
            db.AddInParameter(cmdVCRMContacts, "@OrganizationNumber", DbType.Int32, intCompanyNumber)
            ' If(…, "") replaces a Nothing contact ID with an empty string, so the parameter never
            ' carries a null value.
            db.AddInParameter(cmdVCRMContacts, "@ContactID", DbType.String, If(strGUIDContactID, ""))
        Else
            strSQL = strSQL & "OrganizationID = @OrganizationID AND ContactID = @ContactID"
            cmdVCRMContacts = db.GetSqlStringCommand(strSQL)
            db.AddInParameter(cmdVCRMContacts, "@OrganizationID", DbType.String, strGUIDCompanyID)
            db.AddInParameter(cmdVCRMContacts, "@ContactID", DbType.String, If(strGUIDContactID, ""))
        End If

        ' DirectCast requires the reader returned by the library to be a SqlDataReader; any other
        ' reader type would throw InvalidCastException here.
        sdrVCRMConatcts = DirectCast(db.ExecuteReader(cmdVCRMContacts), SqlDataReader)

        ' Only the first row is read. If the filter matches several rows, the rest are ignored,
        ' and which row comes first is not fixed because the query has no ORDER BY.
        If sdrVCRMConatcts.Read Then
            blnFound = True
            ' Prefixing "" & makes VB string concatenation turn a DBNull column into "" and turn
            ' any non-string value into its text, so these fields never hold Nothing after a
            ' successful read.
            strSalutation = "" & sdrVCRMConatcts("Salutation")
            strFirstName = "" & sdrVCRMConatcts("FirstName")
            strMiddleName = "" & sdrVCRMConatcts("MiddleName")
            strSurname = "" & sdrVCRMConatcts("LastName")
            strKnownAs = "" & sdrVCRMConatcts("KnownAs")
            ' KnownAs falls back to the first name. For example, a null KnownAs with FirstName
            ' "Sam" gives KnownAs "Sam". If both are empty, KnownAs stays "".
            If strKnownAs = "" Then
                strKnownAs = strFirstName
            End If
            ' OrgName from the view becomes the CompanyName property.
            strCompanyName = "" & sdrVCRMConatcts("OrgName")
            strJobTitle = "" & sdrVCRMConatcts("JobTitle")
            strEmployeeID = "" & sdrVCRMConatcts("EmployeeID")
            strOrganizationLevel1 = "" & sdrVCRMConatcts("OrganizationLevel1")
            strOrganizationLevel2 = "" & sdrVCRMConatcts("OrganizationLevel2")
            strOrganizationLevel3 = "" & sdrVCRMConatcts("OrganizationLevel3")
            strOrganizationLevel4 = "" & sdrVCRMConatcts("OrganizationLevel4")
            strAssistantName = "" & sdrVCRMConatcts("AssistantName")
            strAssistantPhone = "" & sdrVCRMConatcts("AssistantPhone")
            strManagerName = "" & sdrVCRMConatcts("ManagerName")
            strManagerPhone = "" & sdrVCRMConatcts("ManagerPhone")

            strAddressName = "" & sdrVCRMConatcts("AddressName")
            strAddress1 = "" & sdrVCRMConatcts("Address1")
            strAddress2 = "" & sdrVCRMConatcts("Address2")
            strAddress3 = "" & sdrVCRMConatcts("Address3")
            strCity = "" & sdrVCRMConatcts("City")
            ' The view's StateName and CountryName columns fill State and Country.
            strState = "" & sdrVCRMConatcts("StateName")
            strZip = "" & sdrVCRMConatcts("Zip")
            strCountry = "" & sdrVCRMConatcts("CountryName")

            strEmailAddress1 = "" & sdrVCRMConatcts("EmailAddress1")
            strEmailAddress2 = "" & sdrVCRMConatcts("EmailAddress2")
            strEmailAddress3 = "" & sdrVCRMConatcts("EmailAddress3")

            strTelephone1 = "" & sdrVCRMConatcts("Telephone1")
            strTelephone2 = "" & sdrVCRMConatcts("Telephone2")
            strTelephone3 = "" & sdrVCRMConatcts("Telephone3")
            strFax1 = "" & sdrVCRMConatcts("Fax1")
            strFax2 = "" & sdrVCRMConatcts("Fax2")
            strWebSiteURL = "" & sdrVCRMConatcts("WebSiteURL")
        End If

        ' The values have already been copied into string fields, so closing the reader here loses
        ' nothing the properties depend on.
        sdrVCRMConatcts.Close()
        sdrVCRMConatcts = Nothing
        db = Nothing

        ' True only when the branch above ran; the caller should check this before trusting the
        ' properties.
        Return blnFound
    End Function

End Class
