Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' Holds one contact row from tbl_VCRMContact as properties, reads it from SQL Server through the
''' Enterprise Library data block, and writes it back. ConnectionString must be set first, because
''' each method builds a new SqlDatabase from it. Get_ContactDetails loads nearly every field, plus
''' lookup names from joined tables, for the current ContactID. GetContactDetailsByName looks up a
''' contact by an email or name prefix and fills only the IDs and name parts. Set_ContactDetails
''' calls IsUpdateRecord to choose between UPDATE and INSERT, and on insert it generates a new
''' ContactID first; all methods reuse the shared strSQL field for their query text.
''' </summary>
Public Class ContactDetails
    ''' <summary>
    ''' Every database call builds its SqlDatabase from this value, so it must be assigned before
    ''' any Get, Set or IsUpdateRecord call; the empty default gives no usable connection.
    ''' </summary>
    Private _strConnectionString As String = ""
    Private _guidContactID As Guid
    ''' <summary>
    ''' Only Get_ContactDetails fills these two timestamps; Set_ContactDetails writes the current
    ''' time instead of reading them, so changing them here has no effect on save.
    ''' </summary>
    Private _datDateEntered As Date
    Private _datLastUpdated As Date
    Private _intCreatedBy As Integer
    ''' <summary>
    ''' Built by the query as the tbl_Users first and last name joined by a space; stays empty when
    ''' no user row matches CreatedBy.
    ''' </summary>
    Private _strCreatedByName As String = ""
    Private _intLastUpdatedBy As Integer
    Private _strLastUpdatedByName As String = ""
    Private _strUsername As String = ""
    Private _strPassword As String = ""
    Private _blnCanManageProfile As Boolean = False
    Private _blnCanLogon As Boolean = False
    Private _strSupportEmail As String = ""
    Private _strSupportSubject As String = ""
    Private _strSalutation As String = ""
    Private _strFirstName As String = ""
    Private _strMiddleName As String = ""
    Private _strLastName As String = ""
    Private _strKnownAs As String = ""
    Private _intGenderID As Integer
    ''' <summary>
    ''' Each of these name fields is filled only from a joined lookup table in Get_ContactDetails
    ''' and is never written back; save the matching ID field to change it.
    ''' </summary>
    Private _strGenderName As String = ""
    Private _intMaritalID As Integer
    Private _strMaritalStatus As String = ""
    Private _strPostnominals As String = ""
    Private _strSpousesName As String = ""
    ''' <summary>
    ''' A Date left at its default (year 1) means "no date": Set_ContactDetails stores NULL for it,
    ''' and Get_ContactDetails turns NULL back into that default.
    ''' </summary>
    Private _datAnniversary As Date
    Private _datBirthday As Date
    Private _strNotes As String = ""
    Private _intContactTypeID As Integer
    Private _strContactTypeName As String = ""
    Private _intContactMethodID As Integer
    Private _strContactMethodName As String = ""
    Private _blnDoNotPhone As Boolean = False
    Private _blnDoNotFax As Boolean = False
    Private _blnDoNotMail As Boolean = False
    Private _blnDoNotEmail As Boolean = False
    Private _intRatingID As Integer
    Private _strRatingName As String = ""
    Private _datScheduledMaintenance As Date
    Private _strMaintenanceNotes As String = ""
    Private _blnIsDisabled As Boolean = False
    Private _blnToBeDeleted As Boolean = False
    Private _blnTrackName As Boolean = False
    Private _blnTrackJob As Boolean = False
    ''' <summary>
    ''' Unlike the other string fields this one has no initializer, so it is Nothing until
    ''' GetContactDetailsByName assigns it.
    ''' </summary>
    Private _strOrganizationName As String
    ''' <summary>
    ''' Filled only by GetContactDetailsByName from the joined organization and address rows;
    ''' Set_ContactDetails does not write either ID.
    ''' </summary>
    Private _guidOrganizationID As Guid
    Private _guidAddressID As Guid
    Private _strTimezone As String = ""
    Private _strCulture As String = ""

    ''' <summary>
    ''' Scratch text for the SQL of whichever method runs last; Set_ContactDetails calls
    ''' IsUpdateRecord, which overwrites it before Set builds its own statement.
    ''' </summary>
    Private strSQL As String

    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(value As String)
            _strConnectionString = value
        End Set
    End Property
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

    Public Property ContactID() As Guid
        Get
            Return _guidContactID
        End Get
        Set(ByVal Value As Guid)
            _guidContactID = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only because it comes only from the stored row; a new object reports the default Date
    ''' until Get_ContactDetails succeeds.
    ''' </summary>
    Public ReadOnly Property DateEntered() As Date
        Get
            Return _datDateEntered
        End Get
    End Property

    Public ReadOnly Property LastUpdated() As Date
        Get
            Return _datLastUpdated
        End Get
    End Property

    ''' <summary>
    ''' Written to the database only on insert; the update path leaves the stored CreatedBy
    ''' unchanged.
    ''' </summary>
    Public Property CreatedBy() As Integer
        Get
            Return _intCreatedBy
        End Get
        Set(ByVal Value As Integer)
            _intCreatedBy = Value
        End Set
    End Property

    Public ReadOnly Property CreatedByName() As String
        Get
            Return _strCreatedByName
        End Get
    End Property

    ''' <summary>
    ''' Written on both insert and update, so the caller should set it before each
    ''' Set_ContactDetails call.
    ''' </summary>
    Public Property LastUpdatedBy() As Integer
        Get
            Return _intLastUpdatedBy
        End Get
        Set(ByVal Value As Integer)
            _intLastUpdatedBy = Value
        End Set
    End Property

    Public ReadOnly Property LastUpdatedByName() As String
        Get
            Return _strLastUpdatedByName
        End Get
    End Property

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

    Public Property CanManageProfile() As Boolean
        Get
            Return _blnCanManageProfile
        End Get
        Set(ByVal Value As Boolean)
            _blnCanManageProfile = Value
        End Set
    End Property

    Public Property CanLogon() As Boolean
        Get
            Return _blnCanLogon
        End Get
        Set(ByVal Value As Boolean)
            _blnCanLogon = Value
        End Set
    End Property

    Public Property SupportEmail() As String
        Get
            Return _strSupportEmail
        End Get
        Set(ByVal Value As String)
            _strSupportEmail = Value
        End Set
    End Property

    Public Property SupportSubject() As String
        Get
            Return _strSupportSubject
        End Get
        Set(ByVal Value As String)
            _strSupportSubject = Value
        End Set
    End Property

    Public Property Salutation() As String
        Get
            Return _strSalutation
        End Get
        Set(ByVal Value As String)
            _strSalutation = Value
        End Set
    End Property

    Public Property FirstName() As String
        Get
            Return _strFirstName
        End Get
        Set(ByVal Value As String)
            _strFirstName = Value
        End Set
    End Property

    Public Property MiddleName() As String
        Get
            Return _strMiddleName
        End Get
        Set(ByVal Value As String)
            _strMiddleName = Value
        End Set
    End Property

    Public Property LastName() As String
        Get
            Return _strLastName
        End Get
        Set(ByVal Value As String)
            _strLastName = Value
        End Set
    End Property

    ''' <summary>
    ''' After Get_ContactDetails this holds FirstName whenever the stored value is NULL or empty, so
    ''' saving a loaded contact writes that first name into the KnownAs column.
    ''' </summary>
    Public Property KnownAs() As String
        Get
            Return _strKnownAs
        End Get
        Set(ByVal Value As String)
            _strKnownAs = Value
        End Set
    End Property

    Public Property GenderID() As Integer
        Get
            Return _intGenderID
        End Get
        Set(ByVal Value As Integer)
            _intGenderID = Value
        End Set
    End Property

    Public ReadOnly Property GenderName() As String
        Get
            Return _strGenderName
        End Get
    End Property

    Public Property MaritalID() As Integer
        Get
            Return _intMaritalID
        End Get
        Set(ByVal Value As Integer)
            _intMaritalID = Value
        End Set
    End Property

    Public ReadOnly Property MaritalStatus() As String
        Get
            Return _strMaritalStatus
        End Get
    End Property

    Public Property Postnominals() As String
        Get
            Return _strPostnominals
        End Get
        Set(ByVal Value As String)
            _strPostnominals = Value
        End Set
    End Property

    Public Property SpousesName() As String
        Get
            Return _strSpousesName
        End Get
        Set(ByVal Value As String)
            _strSpousesName = Value
        End Set
    End Property

    ''' <summary>
    ''' Leave at the default Date to store NULL; any other value is passed to the DateTime parameter
    ''' as is.
    ''' </summary>
    Public Property Anniversary() As Date
        Get
            Return _datAnniversary
        End Get
        Set(ByVal Value As Date)
            _datAnniversary = Value
        End Set
    End Property

    Public Property Birthday() As Date
        Get
            Return _datBirthday
        End Get
        Set(ByVal Value As Date)
            _datBirthday = Value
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

    Public Property ContactTypeID() As Integer
        Get
            Return _intContactTypeID
        End Get
        Set(ByVal Value As Integer)
            _intContactTypeID = Value
        End Set
    End Property

    Public ReadOnly Property ContactTypeName() As String
        Get
            Return _strContactTypeName
        End Get
    End Property

    Public Property ContactMethodID() As Integer
        Get
            Return _intContactMethodID
        End Get
        Set(ByVal Value As Integer)
            _intContactMethodID = Value
        End Set
    End Property

    Public ReadOnly Property ContactMethodName() As String
        Get
            Return _strContactMethodName
        End Get
    End Property

    Public Property DoNotPhone() As Boolean
        Get
            Return _blnDoNotPhone
        End Get
        Set(ByVal Value As Boolean)
            _blnDoNotPhone = Value
        End Set
    End Property

    Public Property DoNotFax() As Boolean
        Get
            Return _blnDoNotFax
        End Get
        Set(ByVal Value As Boolean)
            _blnDoNotFax = Value
        End Set
    End Property

    Public Property DoNotMail() As Boolean
        Get
            Return _blnDoNotMail
        End Get
        Set(ByVal Value As Boolean)
            _blnDoNotMail = Value
        End Set
    End Property

    Public Property DoNotEMail() As Boolean
        Get
            Return _blnDoNotEmail
        End Get
        Set(ByVal Value As Boolean)
            _blnDoNotEmail = Value
        End Set
    End Property

    Public Property RatingID() As Integer
        Get
            Return _intRatingID
        End Get
        Set(ByVal Value As Integer)
            _intRatingID = Value
        End Set
    End Property

    Public ReadOnly Property RatingName() As String
        Get
            Return _strRatingName
        End Get
    End Property

    Public Property ScheduledMaintenance() As Date
        Get
            Return _datScheduledMaintenance
        End Get
        Set(ByVal Value As Date)
            _datScheduledMaintenance = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by the ScheduledMaintenanceNotes column, although the field is named
    ''' _strMaintenanceNotes.
    ''' </summary>
    Public Property ScheduledMaintenanceNotes() As String
        Get
            Return _strMaintenanceNotes
        End Get
        Set(ByVal Value As String)
            _strMaintenanceNotes = Value
        End Set
    End Property

    Public Property IsDisabled() As Boolean
        Get
            Return _blnIsDisabled
        End Get
        Set(ByVal Value As Boolean)
            _blnIsDisabled = Value
        End Set
    End Property
    ''' <summary>
    ''' Only the insert sends this flag; the update statement does not list ToBeDeleted, so changing
    ''' it on an existing contact is not saved.
    ''' </summary>
    Public Property ToBeDeleted() As Boolean
        Get
            Return _blnToBeDeleted
        End Get
        Set(ByVal Value As Boolean)
            _blnToBeDeleted = Value
        End Set
    End Property

    Public Property TrackName() As Boolean
        Get
            Return _blnTrackName
        End Get
        Set(ByVal Value As Boolean)
            _blnTrackName = Value
        End Set
    End Property

    Public Property TrackJob() As Boolean
        Get
            Return _blnTrackJob
        End Get
        Set(ByVal Value As Boolean)
            _blnTrackJob = Value
        End Set
    End Property

    ''' <summary>
    ''' Read from the Name1 column of the first organization joined in GetContactDetailsByName;
    ''' Get_ContactDetails does not touch it.
    ''' </summary>
    Public Property OrganizationName() As String
        Get
            Return _strOrganizationName
        End Get
        Set(ByVal value As String)
            _strOrganizationName = value
        End Set
    End Property

    Public Property OrganizationID() As Guid
        Get
            Return _guidOrganizationID
        End Get
        Set(ByVal value As Guid)
            _guidOrganizationID = value
        End Set
    End Property

    ''' <summary>
    ''' Set only by GetContactDetailsByName; when the matched contact has no address row it is
    ''' Guid.Empty.
    ''' </summary>
    Public Property AddressID() As Guid
        Get
            Return _guidAddressID
        End Get
        Set(ByVal value As Guid)
            _guidAddressID = value
        End Set
    End Property


    ''' <summary>
    ''' Returns True and fills ContactID, AddressID, OrganizationID, organization name and the three
    ''' name parts from the first row whose email or name begins with FullName; returns False and
    ''' leaves every field unchanged when nothing matches.
    ''' </summary>
    Public Function GetContactDetailsByName(ByVal FullName As String) As Boolean
        Dim blnRecord As Boolean = False

        ' Matches a prefix of any of the three email columns or of four name forms: "First Middle
        ' Last (Org)", "First Middle Last", "First Last (Org)" and "First Last". In SQL Server's
        ' default setting, a NULL part makes the whole joined string NULL, so a contact with a
        ' NULL MiddleName can only match through the forms without it. Example: with FirstName
        ' "Ann" and LastName "Leeds", the input "Ann Lee" matches "Ann Leeds". The LEFT JOINs keep
        ' contacts with no address or organization, and one contact can still produce several
        ' rows, one per address or organization.
        strSQL = "Select DISTINCT tbl_VCRMContact.ContactID, tbl_VCRMAddresses.AddressID, tbl_VCRMOrganization.OrganizationID, tbl_VCRMOrganization.Name1, FirstName, MiddleName, LastName " & _
        "FROM tbl_VCRMContact LEFT OUTER JOIN " & _
        "tbl_VCRMAddresses ON tbl_VCRMContact.ContactID = tbl_VCRMAddresses.ParentID LEFT OUTER JOIN " & _
        "tbl_VCRMContactOrganization ON tbl_VCRMContact.ContactID = tbl_VCRMContactOrganization.ContactID LEFT OUTER JOIN " & _
        "tbl_VCRMOrganization ON tbl_VCRMContactOrganization.OrganizationID = tbl_VCRMOrganization.OrganizationID " & _
        "WHERE ((EmailAddress1 LIKE @FullName + '%') OR (EmailAddress2 LIKE @FullName + '%') OR (EmailAddress3 LIKE @FullName + '%')) " & _
        " OR (CONVERT(nvarchar(4000), FirstName + ' ' + MiddleName + ' ' + LastName + ' (' + tbl_VCRMOrganization.Name1 + ')') LIKE @FullName + '%') " & _
        "OR (CONVERT(nvarchar(4000), FirstName + ' ' + MiddleName + ' ' + LastName) LIKE @FullName + '%') " & _
        "OR (CONVERT(nvarchar(4000), FirstName + ' ' + LastName + ' (' + tbl_VCRMOrganization.Name1 + ')') LIKE @FullName + '%') " & _
        "OR (CONVERT(nvarchar(4000), FirstName + ' ' + LastName) LIKE @FullName + '%')"

        Dim dr As SqlDataReader
        Dim db As Database = New SqlDatabase(_strConnectionString)
        Dim CMD As DbCommand = db.GetSqlStringCommand(strSQL)
        ' A Nothing argument becomes an empty string, so the pattern is just '%' and matches any
        ' row with a non-null email or name form. Any % or _ in the input also acts as a LIKE
        ' wildcard.
        db.AddInParameter(CMD, "FullName", DbType.String, If(FullName, ""))
        dr = db.ExecuteReader(CMD)

        ' Only the first row is read; the query has no ORDER BY, so when several rows match, which
        ' contact is used depends on the order in which the server returns them.
        If dr.Read() = True Then
            blnRecord = True
            ' A contact with no row in tbl_VCRMAddresses comes back with NULL here because of the
            ' LEFT JOIN, which is stored as Guid.Empty.
            If Not IsDBNull(dr.Item("AddressID")) Then
                _guidAddressID = CType(dr.Item("AddressID"), Guid)
            Else
                _guidAddressID = System.Guid.Empty
            End If

            ' NULL when the contact is linked to no organization; the empty string then replaces
            ' the Nothing the field started with.
            If Not IsDBNull(dr.Item("Name1")) Then
                _strOrganizationName = CType(dr.Item("Name1"), String)
            Else
                _strOrganizationName = ""
            End If

            If Not IsDBNull(dr.Item("OrganizationID")) Then
                _guidOrganizationID = CType(dr.Item("OrganizationID"), Guid)
            Else
                _guidOrganizationID = System.Guid.Empty
            End If

            If Not IsDBNull(dr.Item("ContactID")) Then
                _guidContactID = CType(dr.Item("ContactID"), Guid)
            Else
                _guidContactID = System.Guid.Empty
            End If

            If Not IsDBNull(dr.Item("FirstName")) Then
                _strFirstName = CType(dr.Item("FirstName"), String)
            Else
                _strFirstName = ""
            End If

            If Not IsDBNull(dr.Item("MiddleName")) Then
                _strMiddleName = CType(dr.Item("MiddleName"), String)
            Else
                _strMiddleName = ""
            End If

            If Not IsDBNull(dr.Item("LastName")) Then
                _strLastName = CType(dr.Item("LastName"), String)
            Else
                _strLastName = ""
            End If
        End If
        ' Closing the reader releases the connection that ExecuteReader opened for it.
        dr.Close()
        dr = Nothing

        Return blnRecord
    End Function

    ''' <summary>
    ''' Loads the row whose ContactID equals the ContactID property, so that property must be set
    ''' first; returns False and leaves every field unchanged when no row exists, which is the usual
    ''' case for Guid.Empty.
    ''' </summary>
    Public Function Get_ContactDetails() As Boolean
        Dim blnRecord As Boolean = False

        ' tbl_VCRMContact.* supplies the stored columns, and the LEFT JOINs add the text for each
        ' lookup ID. Each lookup name is NULL when its ID has no match. The two subqueries build
        ' "First Last" from tbl_Users for the creating and last updating user. The Guid is placed
        ' in the text in its hyphenated ToString form, which SQL Server converts for the
        ' comparison with the uniqueidentifier column.
        strSQL = "SELECT tbl_VCRMContact.*, tbl_VCRMContactType.ContactType, " & _
        "tbl_VCRMContactMethods.ContactMethod, tbl_VCRMGender.Gender, " & _
        "tbl_VCRMMaritalStatus.MaritalStatus, tbl_VCRMRating.Rating, " & _
        "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContact.CreatedBy) As CreatedByName, " & _
        "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContact.LastUpdatedBy) As LastUpdatedByName " & _
        "FROM tbl_VCRMContact LEFT OUTER JOIN " & _
        "tbl_VCRMContactType ON tbl_VCRMContactType.ContactTypeID = tbl_VCRMContact.ContactTypeID LEFT OUTER JOIN " & _
        "tbl_VCRMContactMethods ON tbl_VCRMContactMethods.ContactMethodID = tbl_VCRMContact.ContactMethodID LEFT OUTER JOIN " & _
        "tbl_VCRMGender ON tbl_VCRMGender.GenderID = tbl_VCRMContact.GenderID LEFT OUTER JOIN " & _
        "tbl_VCRMMaritalStatus ON tbl_VCRMMaritalStatus.MaritalID = tbl_VCRMContact.MaritalID LEFT OUTER JOIN " & _
        "tbl_VCRMRating ON tbl_VCRMRating.RatingID = tbl_VCRMContact.RatingID " & _
        "WHERE tbl_VCRMContact.ContactID = '" & _guidContactID.ToString & "'"

        Dim dr As SqlDataReader
        Dim db As Database = New SqlDatabase(_strConnectionString)
        ' The statement is run as plain text with no parameters; the reader keeps its connection
        ' open until it is closed below.
        dr = db.ExecuteReader(CommandType.Text, strSQL)

        ' The Finally closes the reader even when a cast fails or a column name is absent from the
        ' result, which raises an exception from dr.Item.
        Try
        If dr.Read() = True Then
            blnRecord = True
            ' A NULL date becomes New Date(), the year-1 default that Set_ContactDetails turns
            ' back into NULL, so loading and then saving keeps the column NULL.
            If Not IsDBNull(dr.Item("DateEntered")) Then
                _datDateEntered = CType(dr.Item("DateEntered"), Date)
            Else
                _datDateEntered = New Date()
            End If

            If Not IsDBNull(dr.Item("LastUpdated")) Then
                _datLastUpdated = CType(dr.Item("LastUpdated"), Date)
            Else
                _datLastUpdated = New Date()
            End If

            ' NULL integer columns become 0, which Set_ContactDetails later writes back as 0
            ' rather than NULL.
            If Not IsDBNull(dr.Item("CreatedBy")) Then
                _intCreatedBy = CType(dr.Item("CreatedBy"), Integer)
            Else
                _intCreatedBy = 0
            End If

            If Not IsDBNull(dr.Item("CreatedByName")) Then
                _strCreatedByName = CType(dr.Item("CreatedByName"), String)
            Else
                _strCreatedByName = ""
            End If

            If Not IsDBNull(dr.Item("LastUpdatedBy")) Then
                _intLastUpdatedBy = CType(dr.Item("LastUpdatedBy"), Integer)
            Else
                _intLastUpdatedBy = 0
            End If

            If Not IsDBNull(dr.Item("LastUpdatedByName")) Then
                _strLastUpdatedByName = CType(dr.Item("LastUpdatedByName"), String)
            Else
                _strLastUpdatedByName = ""
            End If

            If Not IsDBNull(dr.Item("Username")) Then
                _strUsername = CType(dr.Item("Username"), String)
            Else
                _strUsername = ""
            End If

            If Not IsDBNull(dr.Item("Password")) Then
                _strPassword = CType(dr.Item("Password"), String)
            Else
                _strPassword = ""
            End If

            If Not IsDBNull(dr.Item("CanManageProfile")) Then
                _blnCanManageProfile = CType(dr.Item("CanManageProfile"), Boolean)
            Else
                _blnCanManageProfile = False
            End If

            If Not IsDBNull(dr.Item("CanLogon")) Then
                _blnCanLogon = CType(dr.Item("CanLogon"), Boolean)
            Else
                _blnCanLogon = False
            End If

            If Not IsDBNull(dr.Item("SupportEmail")) Then
                _strSupportEmail = CType(dr.Item("SupportEmail"), String)
            Else
                _strSupportEmail = ""
            End If

            If Not IsDBNull(dr.Item("SupportSubject")) Then
                _strSupportSubject = CType(dr.Item("SupportSubject"), String)
            Else
                _strSupportSubject = ""
            End If

            If Not IsDBNull(dr.Item("Salutation")) Then
                _strSalutation = CType(dr.Item("Salutation"), String)
            Else
                _strSalutation = ""
            End If

            ' FirstName must be read before KnownAs, because the KnownAs fallback below copies
            ' _strFirstName.
            If Not IsDBNull(dr.Item("FirstName")) Then
                _strFirstName = CType(dr.Item("FirstName"), String)
            Else
                _strFirstName = ""
            End If

            If Not IsDBNull(dr.Item("MiddleName")) Then
                _strMiddleName = CType(dr.Item("MiddleName"), String)
            Else
                _strMiddleName = ""
            End If

            If Not IsDBNull(dr.Item("LastName")) Then
                _strLastName = CType(dr.Item("LastName"), String)
            Else
                _strLastName = ""
            End If

            ' Both an empty and a NULL KnownAs fall back to the first name; for example FirstName
            ' "Robert" with KnownAs "" gives KnownAs "Robert".
            If Not IsDBNull(dr.Item("KnownAs")) Then
                If CType(dr.Item("KnownAs"), String) = "" Then
                    _strKnownAs = _strFirstName
                Else
                    _strKnownAs = CType(dr.Item("KnownAs"), String)
                End If
            Else
                _strKnownAs = _strFirstName
            End If

            If Not IsDBNull(dr.Item("GenderID")) Then
                _intGenderID = CType(dr.Item("GenderID"), Integer)
            Else
                _intGenderID = 0
            End If

            ' Comes from tbl_VCRMGender through the join, not from tbl_VCRMContact, so an
            ' unmatched GenderID yields an empty name while GenderID keeps its number.
            If Not IsDBNull(dr.Item("Gender")) Then
                _strGenderName = CType(dr.Item("Gender"), String)
            Else
                _strGenderName = ""
            End If

            If Not IsDBNull(dr.Item("MaritalID")) Then
                _intMaritalID = CType(dr.Item("MaritalID"), Integer)
            Else
                _intMaritalID = 0
            End If

            If Not IsDBNull(dr.Item("MaritalStatus")) Then
                _strMaritalStatus = CType(dr.Item("MaritalStatus"), String)
            Else
                _strMaritalStatus = ""
            End If

            If Not IsDBNull(dr.Item("Postnominals")) Then
                _strPostnominals = CType(dr.Item("Postnominals"), String)
            Else
                _strPostnominals = ""
            End If

            If Not IsDBNull(dr.Item("SpousesName")) Then
                _strSpousesName = CType(dr.Item("SpousesName"), String)
            Else
                _strSpousesName = ""
            End If

            If Not IsDBNull(dr.Item("Anniversary")) Then
                _datAnniversary = CType(dr.Item("Anniversary"), Date)
            Else
                _datAnniversary = New Date()
            End If

            If Not IsDBNull(dr.Item("Birthday")) Then
                _datBirthday = CType(dr.Item("Birthday"), Date)
            Else
                _datBirthday = New Date()
            End If

            If Not IsDBNull(dr.Item("Notes")) Then
                _strNotes = CType(dr.Item("Notes"), String)
            Else
                _strNotes = ""
            End If

            If Not IsDBNull(dr.Item("ContactTypeID")) Then
                _intContactTypeID = CType(dr.Item("ContactTypeID"), Integer)
            Else
                _intContactTypeID = 0
            End If

            If Not IsDBNull(dr.Item("ContactType")) Then
                _strContactTypeName = CType(dr.Item("ContactType"), String)
            Else
                _strContactTypeName = ""
            End If

            If Not IsDBNull(dr.Item("ContactMethodID")) Then
                _intContactMethodID = CType(dr.Item("ContactMethodID"), Integer)
            Else
                _intContactMethodID = 0
            End If

            If Not IsDBNull(dr.Item("ContactMethod")) Then
                _strContactMethodName = CType(dr.Item("ContactMethod"), String)
            Else
                _strContactMethodName = ""
            End If

            ' NULL flags become False, which a later save stores as 0 rather than NULL.
            If Not IsDBNull(dr.Item("DoNotPhone")) Then
                _blnDoNotPhone = CType(dr.Item("DoNotPhone"), Boolean)
            Else
                _blnDoNotPhone = False
            End If

            If Not IsDBNull(dr.Item("DoNotFax")) Then
                _blnDoNotFax = CType(dr.Item("DoNotFax"), Boolean)
            Else
                _blnDoNotFax = False
            End If

            If Not IsDBNull(dr.Item("DoNotMail")) Then
                _blnDoNotMail = CType(dr.Item("DoNotMail"), Boolean)
            Else
                _blnDoNotMail = False
            End If

            If Not IsDBNull(dr.Item("DoNotEmail")) Then
                _blnDoNotEmail = CType(dr.Item("DoNotEmail"), Boolean)
            Else
                _blnDoNotEmail = False
            End If

            If Not IsDBNull(dr.Item("RatingID")) Then
                _intRatingID = CType(dr.Item("RatingID"), Integer)
            Else
                _intRatingID = 0
            End If

            If Not IsDBNull(dr.Item("Rating")) Then
                _strRatingName = CType(dr.Item("Rating"), String)
            Else
                _strRatingName = ""
            End If

            If Not IsDBNull(dr.Item("ScheduledMaintenance")) Then
                _datScheduledMaintenance = CType(dr.Item("ScheduledMaintenance"), Date)
            Else
                _datScheduledMaintenance = New Date()
            End If

            If Not IsDBNull(dr.Item("ScheduledMaintenanceNotes")) Then
                _strMaintenanceNotes = CType(dr.Item("ScheduledMaintenanceNotes"), String)
            Else
                _strMaintenanceNotes = ""
            End If

            If Not IsDBNull(dr.Item("IsDisabled")) Then
                _blnIsDisabled = CType(dr.Item("IsDisabled"), Boolean)
            Else
                _blnIsDisabled = False
            End If

            If Not IsDBNull(dr.Item("ToBeDeleted")) Then
                _blnToBeDeleted = CType(dr.Item("ToBeDeleted"), Boolean)
            Else
                _blnToBeDeleted = False
            End If

            If Not IsDBNull(dr.Item("TrackName")) Then
                _blnTrackName = CType(dr.Item("TrackName"), Boolean)
            Else
                _blnTrackName = False
            End If

            If Not IsDBNull(dr.Item("TrackJob")) Then
                _blnTrackJob = CType(dr.Item("TrackJob"), Boolean)
            Else
                _blnTrackJob = False
            End If

            ' Timezone and Culture are stored as free text and are returned unchanged, with no
            ' validation.
            If Not IsDBNull(dr.Item("Timezone")) Then
                _strTimezone = CType(dr.Item("Timezone"), String)
            Else
                _strTimezone = ""
            End If

            If Not IsDBNull(dr.Item("Culture")) Then
                _strCulture = CType(dr.Item("Culture"), String)
            Else
                _strCulture = ""
            End If
        End If

        Finally
        dr.Close()
        dr = Nothing
        End Try

        Return blnRecord
    End Function

    ''' <summary>
    ''' Writes every editable field back to tbl_VCRMContact. An existing ContactID is updated in
    ''' place; otherwise a new row is inserted under a newly generated ContactID, which is left in
    ''' the ContactID property afterwards. Exceptions from the database calls are not caught and
    ''' reach the caller.
    ''' </summary>
    Public Sub Set_ContactDetails()
        Dim strInsertValues As String
        Dim strInsertFields As String

        Dim db As SqlDatabase = New SqlDatabase(_strConnectionString)
        Dim CMD As DbCommand

        ' The existence check runs first, on its own connection, and it overwrites strSQL; the
        ' statement text is rebuilt after it.
        If IsUpdateRecord(_guidContactID) Then
            ' The update leaves DateEntered, CreatedBy and ToBeDeleted untouched. The ContactID is
            ' placed in the WHERE text in its hyphenated form, while every other value goes in as
            ' a named parameter.
            strSQL = "UPDATE tbl_VCRMContact Set LastUpdated = @LastUpdated, LastUpdatedBy = @LastUpdatedBy, Username = @Username, Password = @Password, CanManageProfile = @CanManageProfile, CanLogon = @CanLogon, SupportEmail = @SupportEmail, SupportSubject = @SupportSubject, Salutation = @Salutation, FirstName = @FirstName, MiddleName = @MiddleName, LastName = @LastName, KnownAs = @KnownAs, GenderID = @GenderID, Postnominals = @Postnominals, SpousesName = @SpousesName, Anniversary = @Anniversary, Birthday = @Birthday, Notes = @Notes, ContactMethodID = @ContactMethodID, DoNotPhone = @DoNotPhone, DoNotFax = @DoNotFax, DoNotMail = @DoNotMail, DoNotEmail = @DoNotEmail, RatingID = @RatingID, ScheduledMaintenance = @ScheduledMaintenance, ScheduledMaintenanceNotes = @ScheduledMaintenanceNotes, IsDisabled = @IsDisabled, MaritalID = @MaritalID, TrackName = @TrackName, TrackJob = @TrackJob, Timezone = @Timezone, Culture = @Culture, ContactTypeID = @ContactTypeID  Where ContactID = '" & _guidContactID.ToString & "'"
            CMD = db.GetSqlStringCommand(strSQL)
            ' The current local time is formatted to whole seconds and passed as text, so
            ' fractions of a second are dropped from LastUpdated.
            db.AddInParameter(CMD, "LastUpdated", SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(CMD, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            db.AddInParameter(CMD, "Username", SqlDbType.NVarChar, _strUsername)
            db.AddInParameter(CMD, "Password", SqlDbType.NVarChar, _strPassword)
            db.AddInParameter(CMD, "CanManageProfile", SqlDbType.Bit, _blnCanManageProfile)
            db.AddInParameter(CMD, "CanLogon", SqlDbType.Bit, _blnCanLogon)
            db.AddInParameter(CMD, "SupportEmail", SqlDbType.NVarChar, _strSupportEmail)
            db.AddInParameter(CMD, "SupportSubject", SqlDbType.NVarChar, _strSupportSubject)
            db.AddInParameter(CMD, "Salutation", SqlDbType.NVarChar, _strSalutation)
            db.AddInParameter(CMD, "FirstName", SqlDbType.NVarChar, _strFirstName)
            db.AddInParameter(CMD, "MiddleName", SqlDbType.NVarChar, _strMiddleName)
            db.AddInParameter(CMD, "LastName", SqlDbType.NVarChar, _strLastName)
            db.AddInParameter(CMD, "KnownAs", SqlDbType.NVarChar, _strKnownAs)
            db.AddInParameter(CMD, "GenderID", SqlDbType.Int, _intGenderID)
            db.AddInParameter(CMD, "Postnominals", SqlDbType.NVarChar, _strPostnominals)
            db.AddInParameter(CMD, "SpousesName", SqlDbType.NVarChar, _strSpousesName)
            ' Formatting the date as text catches the default Date at any time of day on that
            ' first day. Such a value is sent as NULL, since the SQL Server datetime type cannot
            ' hold year 1.
            If Format(_datAnniversary, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(CMD, "Anniversary", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(CMD, "Anniversary", SqlDbType.DateTime, _datAnniversary)
            End If
            If Format(_datBirthday, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(CMD, "Birthday", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(CMD, "Birthday", SqlDbType.DateTime, _datBirthday)
            End If
            db.AddInParameter(CMD, "Notes", SqlDbType.NVarChar, _strNotes)
            db.AddInParameter(CMD, "ContactMethodID", SqlDbType.Int, _intContactMethodID)
            db.AddInParameter(CMD, "DoNotPhone", SqlDbType.Bit, _blnDoNotPhone)
            db.AddInParameter(CMD, "DoNotFax", SqlDbType.Bit, _blnDoNotFax)
            db.AddInParameter(CMD, "DoNotMail", SqlDbType.Bit, _blnDoNotMail)
            db.AddInParameter(CMD, "DoNotEmail", SqlDbType.Bit, _blnDoNotEmail)
            db.AddInParameter(CMD, "RatingID", SqlDbType.Int, _intRatingID)
            If Format(_datScheduledMaintenance, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(CMD, "ScheduledMaintenance", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(CMD, "ScheduledMaintenance", SqlDbType.DateTime, _datScheduledMaintenance)
            End If
            db.AddInParameter(CMD, "ScheduledMaintenanceNotes", SqlDbType.NVarChar, _strMaintenanceNotes)
            db.AddInParameter(CMD, "IsDisabled", SqlDbType.Bit, _blnIsDisabled)
            db.AddInParameter(CMD, "MaritalID", SqlDbType.Int, _intMaritalID)
            db.AddInParameter(CMD, "TrackName", SqlDbType.Bit, _blnTrackName)
            db.AddInParameter(CMD, "TrackJob", SqlDbType.Bit, _blnTrackJob)
            db.AddInParameter(CMD, "Timezone", SqlDbType.NVarChar, _strTimezone)
            db.AddInParameter(CMD, "Culture", SqlDbType.NVarChar, _strCulture)
            db.AddInParameter(CMD, "ContactTypeID", SqlDbType.Int, _intContactTypeID)
        Else
            Dim objUtils As New utils1
            objUtils.ConnectionString = _strConnectionString
            ' The generator gets the same connection string, and its result goes through the Guid
            ' constructor; the new ID is stored in the field before the insert parameters are
            ' built.
            _guidContactID = New Guid(objUtils.GUIDGen())

            ' The field list and the value list must stay in the same order, with one @name for
            ' each column; a column added to one list and not the other makes the INSERT fail.
            strInsertFields = "(DateEntered, LastUpdated, CreatedBy, LastUpdatedBy, Username, Password, CanManageProfile, CanLogon, SupportEmail, SupportSubject, Salutation, FirstName, MiddleName, LastName, KnownAs, GenderID, Postnominals, SpousesName, Anniversary, Birthday, Notes, ContactMethodID, DoNotPhone, DoNotFax, DoNotMail, DoNotEmail, RatingID, ScheduledMaintenance, ScheduledMaintenanceNotes, IsDisabled, MaritalID, ToBeDeleted, TrackName, TrackJob, ContactID, Timezone, Culture, ContactTypeID)"
            strInsertValues = "(@DateEntered, @LastUpdated, @CreatedBy, @LastUpdatedBy, @Username, @Password, @CanManageProfile, @CanLogon, @SupportEmail, @SupportSubject, @Salutation, @FirstName, @MiddleName, @LastName, @KnownAs, @GenderID, @Postnominals, @SpousesName, @Anniversary, @Birthday, @Notes, @ContactMethodID, @DoNotPhone, @DoNotFax, @DoNotMail, @DoNotEmail, @RatingID, @ScheduledMaintenance, @ScheduledMaintenanceNotes, @IsDisabled, @MaritalID, @ToBeDeleted, @TrackName, @TrackJob, @ContactID, @Timezone, @Culture, @ContactTypeID)"
            strSQL = "Insert Into tbl_VCRMContact " & strInsertFields & " Values " & strInsertValues
            CMD = db.GetSqlStringCommand(strSQL)
            ' DateEntered and LastUpdated are each formatted from separate Now() calls, so they
            ' normally hold the same second but can differ by one if the clock ticks between them.
            db.AddInParameter(CMD, "DateEntered", SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(CMD, "LastUpdated", SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            ' Both CreatedBy and LastUpdatedBy are taken from their properties, so the caller sets
            ' both before inserting.
            db.AddInParameter(CMD, "CreatedBy", SqlDbType.Int, _intCreatedBy)
            db.AddInParameter(CMD, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            db.AddInParameter(CMD, "Username", SqlDbType.NVarChar, _strUsername)
            db.AddInParameter(CMD, "Password", SqlDbType.NVarChar, _strPassword)
            db.AddInParameter(CMD, "CanManageProfile", SqlDbType.Bit, _blnCanManageProfile)
            db.AddInParameter(CMD, "CanLogon", SqlDbType.Bit, _blnCanLogon)
            db.AddInParameter(CMD, "SupportEmail", SqlDbType.NVarChar, _strSupportEmail)
            db.AddInParameter(CMD, "SupportSubject", SqlDbType.NVarChar, _strSupportSubject)
            db.AddInParameter(CMD, "Salutation", SqlDbType.NVarChar, _strSalutation)
            db.AddInParameter(CMD, "FirstName", SqlDbType.NVarChar, _strFirstName)
            db.AddInParameter(CMD, "MiddleName", SqlDbType.NVarChar, _strMiddleName)
            db.AddInParameter(CMD, "LastName", SqlDbType.NVarChar, _strLastName)
            db.AddInParameter(CMD, "KnownAs", SqlDbType.NVarChar, _strKnownAs)
            db.AddInParameter(CMD, "GenderID", SqlDbType.Int, _intGenderID)
            db.AddInParameter(CMD, "Postnominals", SqlDbType.NVarChar, _strPostnominals)
            db.AddInParameter(CMD, "SpousesName", SqlDbType.NVarChar, _strSpousesName)
            If Format(_datAnniversary, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(CMD, "Anniversary", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(CMD, "Anniversary", SqlDbType.DateTime, _datAnniversary)
            End If
            If Format(_datBirthday, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(CMD, "Birthday", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(CMD, "Birthday", SqlDbType.DateTime, _datBirthday)
            End If
            db.AddInParameter(CMD, "Notes", SqlDbType.NVarChar, _strNotes)
            db.AddInParameter(CMD, "ContactMethodID", SqlDbType.Int, _intContactMethodID)
            db.AddInParameter(CMD, "DoNotPhone", SqlDbType.Bit, _blnDoNotPhone)
            db.AddInParameter(CMD, "DoNotFax", SqlDbType.Bit, _blnDoNotFax)
            db.AddInParameter(CMD, "DoNotMail", SqlDbType.Bit, _blnDoNotMail)
            db.AddInParameter(CMD, "DoNotEmail", SqlDbType.Bit, _blnDoNotEmail)
            db.AddInParameter(CMD, "RatingID", SqlDbType.Int, _intRatingID)
            If Format(_datScheduledMaintenance, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(CMD, "ScheduledMaintenance", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(CMD, "ScheduledMaintenance", SqlDbType.DateTime, _datScheduledMaintenance)
            End If
            db.AddInParameter(CMD, "ScheduledMaintenanceNotes", SqlDbType.NVarChar, _strMaintenanceNotes)
            db.AddInParameter(CMD, "IsDisabled", SqlDbType.Bit, _blnIsDisabled)
            db.AddInParameter(CMD, "MaritalID", SqlDbType.Int, _intMaritalID)
            db.AddInParameter(CMD, "ToBeDeleted", SqlDbType.Bit, _blnToBeDeleted)
            db.AddInParameter(CMD, "TrackName", SqlDbType.Bit, _blnTrackName)
            db.AddInParameter(CMD, "TrackJob", SqlDbType.Bit, _blnTrackJob)
            ' Unlike the update's WHERE clause, the new ID is passed as a parameter here.
            db.AddInParameter(CMD, "ContactID", SqlDbType.UniqueIdentifier, _guidContactID)
            db.AddInParameter(CMD, "Timezone", SqlDbType.NVarChar, _strTimezone)
            db.AddInParameter(CMD, "Culture", SqlDbType.NVarChar, _strCulture)
            db.AddInParameter(CMD, "ContactTypeID", SqlDbType.Int, _intContactTypeID)
        End If

        ' Runs the chosen UPDATE or INSERT; the number of affected rows is not checked.
        db.ExecuteNonQuery(CMD)

    End Sub

    ''' <summary>
    ''' Returns True only when a row with this ContactID already exists. Set_ContactDetails uses
    ''' this to choose between UPDATE and INSERT, and callers can use it to test an ID before
    ''' loading. Example: a new object whose ContactID was never set passes Guid.Empty, which
    ''' normally finds no row, so the result is False.
    ''' </summary>
    Public Function IsUpdateRecord(ByVal ContactID As Guid) As Boolean
        Dim blnUpdate As Boolean = False

        ' The ID is written into the text in its hyphenated form; only the presence of a row
        ' matters, not its values.
        strSQL = "Select ContactID From tbl_VCRMContact Where ContactID = '" & ContactID.ToString & "'"

        Dim dr As SqlDataReader
        Dim db As Database = New SqlDatabase(_strConnectionString)
        dr = db.ExecuteReader(CommandType.Text, strSQL)

        If dr.Read() = True Then
            blnUpdate = True
        End If
        ' Closing the reader releases its connection before returning, so the following insert or
        ' update in Set_ContactDetails opens a fresh one.
        dr.Close()

        Return blnUpdate
    End Function
End Class
