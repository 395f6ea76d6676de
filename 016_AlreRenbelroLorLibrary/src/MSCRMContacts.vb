' Reads one contact row over SQL Server and copies its name, organization, address, email, phone,
' fax and web columns into string properties. A caller sets ConnectionString and GUIDContactID,
' calls Get_ContactDetails, and on a True result reads the other properties. The row is chosen by
' a ContactID parameter, and only the first returned row is copied. Nothing is reset before a
' call, so properties keep earlier values when no row is found or a column is skipped.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' Loads one contact's details from the vew_AlreRenMSCRMContactDetails view into these properties.
''' The contact is selected by GUIDContactID.
''' </summary>
Public Class MSCRMContacts

#Region "MSCRMContacts Member Variables"
    ' Here are the private instance variables that will back the public properties.
    '
    Private strConnectionString As String
    ''' <summary>
    ''' Not read or written by Get_ContactDetails; it only holds what a caller assigns.
    ''' </summary>
    Private intCompanyNumber As Integer
    ''' <summary>
    ''' Filled from the OrganizationID column as the Guid's string form, and left unchanged when
    ''' that column is null.
    ''' </summary>
    Private strGUIDCompanyID As String
    Private strGUIDContactID As String
    Private strSalutation As String
    Private strFirstName As String
    Private strMiddleName As String
    ''' <summary>
    ''' Filled from the view's LastName column.
    ''' </summary>
    Private strSurname As String
    ''' <summary>
    ''' Falls back to the first name when the view returns a null or empty KnownAs.
    ''' </summary>
    Private strKnownAs As String
    ''' <summary>
    ''' Filled from the view's OrgName column.
    ''' </summary>
    Private strCompanyName As String
    Private strJobTitle As String
    Private strEmployeeID As String
    Private strOrganizationLevel1 As String
    Private strOrganizationLevel2 As String
    Private strOrganizationLevel3 As String
    Private strOrganizationLevel4 As String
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
#End Region

#Region "MSCRMContacts Members"
    ''' <summary>
    ''' Read when Get_ContactDetails constructs its SqlDatabase, so set it before that call.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return (strConnectionString)
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property
    Public Property CompanyNumber() As Integer
        Get
            Return (intCompanyNumber)
        End Get
        Set(ByVal Value As Integer)
            intCompanyNumber = Value
        End Set
    End Property
    Public Property GUIDCompanyID() As String
        Get
            Return (strGUIDCompanyID)
        End Get
        Set(ByVal Value As String)
            strGUIDCompanyID = Value
        End Set
    End Property
    ''' <summary>
    ''' Set this before calling Get_ContactDetails; a Nothing value is sent to the query as an empty
    ''' string.
    ''' </summary>
    Public Property GUIDContactID() As String
        Get
            Return (strGUIDContactID)
        End Get
        Set(ByVal Value As String)
            strGUIDContactID = Value
        End Set
    End Property
    Public Property Salutation() As String
        Get
            Return (strSalutation)
        End Get
        Set(ByVal Value As String)
            strSalutation = Value
        End Set
    End Property
    Public Property FirstName() As String
        Get
            Return (strFirstName)
        End Get
        Set(ByVal Value As String)
            strFirstName = Value
        End Set
    End Property
    Public Property MiddleName() As String
        Get
            Return (strMiddleName)
        End Get
        Set(ByVal Value As String)
            strMiddleName = Value
        End Set
    End Property
    Public Property Surname() As String
        Get
            Return (strSurname)
        End Get
        Set(ByVal Value As String)
            strSurname = Value
        End Set
    End Property
    Public Property KnownAs() As String
        Get
            Return (strKnownAs)
        End Get
        Set(ByVal Value As String)
            strKnownAs = Value
        End Set
    End Property
    Public Property CompanyName() As String
        Get
            Return (strCompanyName)
        End Get
        Set(ByVal Value As String)
            strCompanyName = Value
        End Set
    End Property
    Public Property JobTitle() As String
        Get
            Return (strJobTitle)
        End Get
        Set(ByVal Value As String)
            strJobTitle = Value
        End Set
    End Property
    Public Property EmployeeID() As String
        Get
            Return (strEmployeeID)
        End Get
        Set(ByVal Value As String)
            strEmployeeID = Value
        End Set
    End Property
    Public Property OrganizationLevel1() As String
        Get
            Return (strOrganizationLevel1)
        End Get
        Set(ByVal Value As String)
            strOrganizationLevel1 = Value
        End Set
    End Property
    Public Property OrganizationLevel2() As String
        Get
            Return (strOrganizationLevel2)
        End Get
        Set(ByVal Value As String)
            strOrganizationLevel2 = Value
        End Set
    End Property
    Public Property OrganizationLevel3() As String
        Get
            Return (strOrganizationLevel3)
        End Get
        Set(ByVal Value As String)
            strOrganizationLevel3 = Value
        End Set
    End Property
    Public Property OrganizationLevel4() As String
        Get
            Return (strOrganizationLevel4)
        End Get
        Set(ByVal Value As String)
            strOrganizationLevel4 = Value
        End Set
    End Property
    Public Property AddressName() As String
        Get
            Return (strAddressName)
        End Get
        Set(ByVal Value As String)
            strAddressName = Value
        End Set
    End Property
    Public Property Address1() As String
        Get
            Return (strAddress1)
        End Get
        Set(ByVal Value As String)
            strAddress1 = Value
        End Set
    End Property
    Public Property Address2() As String
        Get
            Return (strAddress2)
        End Get
        Set(ByVal Value As String)
            strAddress2 = Value
        End Set
    End Property
    Public Property Address3() As String
        Get
            Return (strAddress3)
        End Get
        Set(ByVal Value As String)
            strAddress3 = Value
        End Set
    End Property
    Public Property City() As String
        Get
            Return (strCity)
        End Get
        Set(ByVal Value As String)
            strCity = Value
        End Set
    End Property
    Public Property State() As String
        Get
            Return (strState)
        End Get
        Set(ByVal Value As String)
            strState = Value
        End Set
    End Property
    Public Property Country() As String
        Get
            Return (strCountry)
        End Get
        Set(ByVal Value As String)
            strCountry = Value
        End Set
    End Property
    Public Property Zip() As String
        Get
            Return (strZip)
        End Get
        Set(ByVal Value As String)
            strZip = Value
        End Set
    End Property
    Public Property EmailAddress1() As String
        Get
            Return (strEmailAddress1)
        End Get
        Set(ByVal Value As String)
            strEmailAddress1 = Value
        End Set
    End Property
    Public Property EmailAddress2() As String
        Get
            Return (strEmailAddress2)
        End Get
        Set(ByVal Value As String)
            strEmailAddress2 = Value
        End Set
    End Property
    Public Property EmailAddress3() As String
        Get
            Return (strEmailAddress3)
        End Get
        Set(ByVal Value As String)
            strEmailAddress3 = Value
        End Set
    End Property
    Public Property Telephone1() As String
        Get
            Return (strTelephone1)
        End Get
        Set(ByVal Value As String)
            strTelephone1 = Value
        End Set
    End Property
    Public Property Telephone2() As String
        Get
            Return (strTelephone2)
        End Get
        Set(ByVal Value As String)
            strTelephone2 = Value
        End Set
    End Property
    Public Property Telephone3() As String
        Get
            Return (strTelephone3)
        End Get
        Set(ByVal Value As String)
            strTelephone3 = Value
        End Set
    End Property
    Public Property Fax1() As String
        Get
            Return (strFax1)
        End Get
        Set(ByVal Value As String)
            strFax1 = Value
        End Set
    End Property
    Public Property Fax2() As String
        Get
            Return (strFax2)
        End Get
        Set(ByVal Value As String)
            strFax2 = Value
        End Set
    End Property
    Public Property WebSiteURL() As String
        Get
            Return (strWebSiteURL)
        End Get
        Set(ByVal Value As String)
            strWebSiteURL = Value
        End Set
    End Property

#End Region

#Region "Get_ContactDetails Method"

    ''' <summary>
    ''' Returns True only when the view returns a row for GUIDContactID. With no row it returns
    ''' False and leaves every property as it was, and database errors are not caught here, so they
    ''' reach the caller.
    ''' </summary>
    Public Function Get_ContactDetails() As Boolean
        ' A new SqlDatabase is built on each call from the current connection string, so no
        ' connection state is kept between calls.
        Dim db As New SqlDatabase(strConnectionString)
        Dim sqlDR As System.Data.SqlClient.SqlDataReader

        Dim blnResult As Boolean = False
        ' Column names follow the view, and several differ from the properties they fill, such as
        ' LastName for Surname, OrgName for CompanyName, and StateName and CountryName for State
        ' and Country.
        Dim strSQL As String = "SELECT OrganizationID, Salutation, FirstName, MiddleName, LastName, KnownAs, OrgName, JobTitle, EmployeeID, OrganizationLevel1, OrganizationLevel2, OrganizationLevel3, OrganizationLevel4, AddressName, Address1, Address2, Address2, Address3, City, StateName, CountryName, Zip, EmailAddress1, EmailAddress2, EmailAddress3, Telephone1, Telephone2, Telephone3, Fax1, Fax2, WebSiteURL FROM vew_AlreRenMSCRMContactDetails WHERE ContactID = @ContactID"
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        ' Prefixing with an empty string turns a Nothing id into an empty string, so the parameter
        ' always gets a String.
        db.AddInParameter(cmd, "@ContactID", DbType.String, "" & strGUIDContactID)

        ' ExecuteReader runs before the Try, so if it throws there is no reader to close and the
        ' exception goes straight to the caller.
        sqlDR = db.ExecuteReader(cmd)
        Try
        ' Uses If rather than While, so only the first row is copied even if several match this
        ' ContactID.
        If sqlDR.Read() Then
            blnResult = True

            ' CType to Guid throws on a null value, so the DBNull check lets a contact with no
            ' OrganizationID load and leaves GUIDCompanyID at its earlier value.
            If IsDBNull(sqlDR("OrganizationID")) <> True Then
                strGUIDCompanyID = CType(sqlDR("OrganizationID"), Guid).ToString()
            End If
            ' Each "" & reader value turns a DBNull column into an empty string and any other
            ' value into its string form, so these properties are never Nothing after a successful
            ' read.
            strSalutation = "" & sqlDR("Salutation")
            strFirstName = "" & sqlDR("FirstName")
            strMiddleName = "" & sqlDR("MiddleName")
            strSurname = "" & sqlDR("LastName")
            strKnownAs = "" & sqlDR("KnownAs")
            ' With a null or empty KnownAs this copies FirstName's value, which works only because
            ' strFirstName is assigned above; moving this line earlier would copy the previous
            ' contact's first name.
            If strKnownAs = "" Then strKnownAs = strFirstName
            strCompanyName = "" & sqlDR("OrgName")
            strJobTitle = "" & sqlDR("JobTitle")
            strEmployeeID = "" & sqlDR("EmployeeID")
            strOrganizationLevel1 = "" & sqlDR("OrganizationLevel1")
            strOrganizationLevel2 = "" & sqlDR("OrganizationLevel2")
            strOrganizationLevel3 = "" & sqlDR("OrganizationLevel3")
            strOrganizationLevel4 = "" & sqlDR("OrganizationLevel4")
            strAddressName = "" & sqlDR("AddressName")
            strAddress1 = "" & sqlDR("Address1")
            strAddress2 = "" & sqlDR("Address2")
            strAddress3 = "" & sqlDR("Address3")
            strCity = "" & sqlDR("City")
            strState = "" & sqlDR("StateName")
            strZip = "" & sqlDR("Zip")
            strCountry = "" & sqlDR("CountryName")
            strEmailAddress1 = "" & sqlDR("EmailAddress1")
            strEmailAddress2 = "" & sqlDR("EmailAddress2")
            strEmailAddress3 = "" & sqlDR("EmailAddress3")
            strTelephone1 = "" & sqlDR("Telephone1")
            strTelephone2 = "" & sqlDR("Telephone2")
            strTelephone3 = "" & sqlDR("Telephone3")
            strFax1 = "" & sqlDR("Fax1")
            strFax2 = "" & sqlDR("Fax2")
            strWebSiteURL = "" & sqlDR("WebSiteURL")
        End If

        Finally
        ' Closing in Finally releases the reader even when a cast above throws, and that exception
        ' then continues to the caller.
        sqlDR.Close()
        sqlDR = Nothing
        End Try

        Get_ContactDetails = blnResult
    End Function

#End Region

End Class
