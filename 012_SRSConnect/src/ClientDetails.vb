''' <summary>
''' Holds one client record as a set of independent read-write properties, each backed by a private
''' field and passing values through unchanged, with no validation, trimming or cross-field checks.
''' No property reads or derives another, so callers can fill and read them in any order. Every
''' string field except the auth token starts as Nothing until assigned, the two Boolean flags start
''' False, and the numeric user ID starts at 0.
''' </summary>
Public Class ClientDetails
    ''' <summary>
    ''' The value is stored only; no member of this class opens, parses or checks it.
    ''' </summary>
    Private _strConnectionString As String
    ''' <summary>
    ''' This is the only field given an initial value, so a new instance's AuthToken returns an
    ''' empty string rather than Nothing. In Visual Basic both compare equal to String.Empty with =,
    ''' but only the empty string can have its members called without a null reference error.
    ''' </summary>
    Private _strAuthToken As String = String.Empty
    Private _strClientID As String
    Private _strCompanyID As String
    Private _strUserFirstName As String
    Private _strUserLastName As String
    Private _strUsername As String
    Private _strPassword As String
    Private _strTitle As String
    Private _strJobTitle As String
    Private _strOrganisation As String
    Private _strAddress As String
    Private _strCity As String
    Private _strState As String
    Private _strZip As String
    Private _strCountry As String
    Private _strHome As String
    Private _strWork As String
    Private _strMobile As String
    Private _strPage As String
    Private _strEmail As String
    Private _strAliasEmail As String
    Private _strSignature As String
    Private _strNotes As String
    ''' <summary>
    ''' Starts False, and nothing in this class changes it unless a caller assigns it.
    ''' </summary>
    Private _blnLogonStatus As Boolean
    Private _blnCanManageProfile As Boolean
    ''' <summary>
    ''' Starts at 0, so an unset ID reads the same as an assigned ID of 0.
    ''' </summary>
    Private _intSystemUserID As Integer
    Private _strTimezone As String
    Private _strCulture As String
    Private _strGeoLocation As String

#Region "Public Property Getters & Setters"
    ''' <summary>
    ''' The setter accepts Nothing or any string, and the getter returns exactly the last value
    ''' assigned.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property
    ''' <summary>
    ''' Assigning Nothing here replaces the empty-string default, so AuthToken is free of Nothing
    ''' only until such an assignment.
    ''' </summary>
    Public Property AuthToken() As String
        Get
            Return _strAuthToken
        End Get
        Set(ByVal Value As String)
            _strAuthToken = Value
        End Set
    End Property
    ''' <summary>
    ''' CompanyID and ClientID are strings, so comparisons are textual: "7" and "07" are different
    ''' values.
    ''' </summary>
    Public Property CompanyID() As String
        Get
            Return _strCompanyID
        End Get
        Set(ByVal Value As String)
            _strCompanyID = Value
        End Set
    End Property
    Public Property ClientID() As String
        Get
            Return _strClientID
        End Get
        Set(ByVal Value As String)
            _strClientID = Value
        End Set
    End Property
    Public Property UserFirstName() As String
        Get
            Return _strUserFirstName
        End Get
        Set(ByVal Value As String)
            _strUserFirstName = Value
        End Set
    End Property
    Public Property UserLastName() As String
        Get
            Return _strUserLastName
        End Get
        Set(ByVal Value As String)
            _strUserLastName = Value
        End Set
    End Property
    ''' <summary>
    ''' Username and Password are returned exactly as assigned; the class does not transform,
    ''' compare or check them.
    ''' </summary>
    Public Property Username() As String
        Get
            Return _strUsername
        End Get
        Set(ByVal Value As String)
            _strUsername = Value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return _strPassword
        End Get
        Set(ByVal Value As String)
            _strPassword = Value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return _strTitle
        End Get
        Set(ByVal Value As String)
            _strTitle = Value
        End Set
    End Property
    Public Property JobTitle() As String
        Get
            Return _strJobTitle
        End Get
        Set(ByVal Value As String)
            _strJobTitle = Value
        End Set
    End Property
    Public Property Organisation() As String
        Get
            Return _strOrganisation
        End Get
        Set(ByVal Value As String)
            _strOrganisation = Value
        End Set
    End Property
    Public Property Address() As String
        Get
            Return _strAddress
        End Get
        Set(ByVal Value As String)
            _strAddress = Value
        End Set
    End Property
    Public Property City() As String
        Get
            Return _strCity
        End Get
        Set(ByVal Value As String)
            _strCity = Value
        End Set
    End Property
    Public Property State() As String
        Get
            Return _strState
        End Get
        Set(ByVal Value As String)
            _strState = Value
        End Set
    End Property
    ''' <summary>
    ''' Zip is a string, so leading zeros such as those in "01234" are kept, which a numeric type
    ''' would drop.
    ''' </summary>
    Public Property Zip() As String
        Get
            Return _strZip
        End Get
        Set(ByVal Value As String)
            _strZip = Value
        End Set
    End Property
    Public Property Country() As String
        Get
            Return _strCountry
        End Get
        Set(ByVal Value As String)
            _strCountry = Value
        End Set
    End Property
    ''' <summary>
    ''' Home, Work, Mobile and Page are free text with no format check.
    ''' </summary>
    Public Property Home() As String
        Get
            Return _strHome
        End Get
        Set(ByVal Value As String)
            _strHome = Value
        End Set
    End Property
    Public Property Work() As String
        Get
            Return _strWork
        End Get
        Set(ByVal Value As String)
            _strWork = Value
        End Set
    End Property
    Public Property Mobile() As String
        Get
            Return _strMobile
        End Get
        Set(ByVal Value As String)
            _strMobile = Value
        End Set
    End Property
    Public Property Page() As String
        Get
            Return _strPage
        End Get
        Set(ByVal Value As String)
            _strPage = Value
        End Set
    End Property
    Public Property Email() As String
        Get
            Return _strEmail
        End Get
        Set(ByVal Value As String)
            _strEmail = Value
        End Set
    End Property
    Public Property AliasEmail() As String
        Get
            Return _strAliasEmail
        End Get
        Set(ByVal Value As String)
            _strAliasEmail = Value
        End Set
    End Property
    Public Property Signature() As String
        Get
            Return _strSignature
        End Get
        Set(ByVal Value As String)
            _strSignature = Value
        End Set
    End Property
    Public Property Notes() As String
        Get
            Return _strNotes
        End Get
        Set(ByVal Value As String)
            _strNotes = Value
        End Set
    End Property
    ''' <summary>
    ''' This flag has no link to AuthToken, so setting it True neither needs nor produces a token.
    ''' </summary>
    Public Property LogonStatus() As Boolean
        Get
            Return _blnLogonStatus
        End Get
        Set(ByVal Value As Boolean)
            _blnLogonStatus = Value
        End Set
    End Property
    ''' <summary>
    ''' No member here reads this flag before allowing other properties to change.
    ''' </summary>
    Public Property CanManageProfile() As Boolean
        Get
            Return _blnCanManageProfile
        End Get
        Set(ByVal Value As Boolean)
            _blnCanManageProfile = Value
        End Set
    End Property
    ''' <summary>
    ''' Any Integer is accepted, including negatives and 0.
    ''' </summary>
    Public Property SystemUserID() As Integer
        Get
            Return _intSystemUserID
        End Get
        Set(ByVal Value As Integer)
            _intSystemUserID = Value
        End Set
    End Property
    ''' <summary>
    ''' Timezone, Culture and GeoLocation are free text; nothing here parses them, so any string is
    ''' accepted, including a name that is not a valid zone or culture.
    ''' </summary>
    Public Property Timezone() As String
        Get
            Return _strTimezone
        End Get
        Set(ByVal Value As String)
            _strTimezone = Value
        End Set
    End Property
    Public Property Culture() As String
        Get
            Return _strCulture
        End Get
        Set(ByVal Value As String)
            _strCulture = Value
        End Set
    End Property
    ''' <summary>
    ''' Like the other properties, this raises no change notification, so code holding the object
    ''' sees updates only by reading the property again.
    ''' </summary>
    Public Property GeoLocation() As String
        Get
            Return _strGeoLocation
        End Get
        Set(ByVal Value As String)
            _strGeoLocation = Value
        End Set
    End Property
#End Region
End Class
