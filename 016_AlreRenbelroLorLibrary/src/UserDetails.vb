' Holds one row of tbl_Users in memory and moves it to and from SQL Server through the Enterprise
' Library SqlDatabase wrapper. A caller sets ConnectionString and UserID, then calls
' GetUserDetails. That fills every field from the row, puts defaults where columns are NULL, and
' checks the default queue against tbl_QueueUsers. After editing properties, the caller passes
' SetUserDetails a user id; it counts rows with that id and then either runs an UPDATE or takes an
' INSERT branch that returns the new identity. IsUserExists maps a username to its UserID. Each
' data method builds its own SqlDatabase from the shared connection string, and the encryption
' flag on GetUserDetails and SetUserDetails governs how Username and Password are stored and read
' back.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

''' <summary>
''' In-memory copy of one tbl_Users row; the properties only read and write the private fields, and
''' the database is touched only by GetUserDetails, SetUserDetails and IsUserExists.
''' </summary>
Public Class UserDetails
    'ConnectionString
    Dim _strConnectionString As String
    'User Details
    Dim _intUserID As Integer
    Dim _intUserType As Integer
    Dim _strUserFirstName As String
    Dim _strUserLastName As String
    Dim _strUserCode As String
    Dim _strUsername As String
    ''' <summary>
    ''' Holds the Password column text exactly as read; it becomes plain text only when
    ''' GetUserDetails(True) decrypts it after the read.
    ''' </summary>
    Dim _strPassword As String
    Dim _strTitle As String
    Dim _strJobTitle As String
    Dim _strOrganisation As String
    Dim _strAddress As String
    Dim _strCity As String
    Dim _strState As String
    Dim _strZip As String
    Dim _strCountry As String
    Dim _strHome As String
    Dim _strWork As String
    Dim _strMobile As String
    Dim _strPage As String
    Dim _strEmail As String
    Dim _strSignature As String
    Dim _strNotes As String
    Dim _blnLogonStatus As Boolean
    Dim _blnCanBeAssignedJobs As Boolean
    Dim _blnCallLookup As Boolean
    ''' <summary>
    ''' Set to -1 when the column is NULL or the user has no tbl_QueueUsers row for that queue, so
    ''' callers can treat any value below 1 as no usable default queue.
    ''' </summary>
    Dim _intDefaultQueueID As Integer
    Dim _blnCanRunReports As Boolean
    Dim _blnCanRunAdminReports As Boolean
    Dim _blnCannotChangePassword As Boolean
    Dim _blnMustChangePassword As Boolean
    Dim _blnCanManageAssets As Boolean
    Dim _blnCanManageLibrary As Boolean
    Dim _strAliasUsername As String
    Dim _blnPasswordNeverExpires As Boolean
    ''' <summary>
    ''' Set to Date.MinValue when the column is NULL, so callers must test for that value rather
    ''' than for Nothing.
    ''' </summary>
    Dim _datPasswordLastUpdated As Date
    Dim _blnTerminalServices As Boolean
    Dim _blnIsArchived As Boolean
    Dim _strUserTheme As String
    Dim _strUserTimezone As String
    Dim _strUserRegion As String
    ''' <summary>
    ''' Filled only by GetUserDetails and exposed read-only; SetUserDetails never writes it back.
    ''' </summary>
    Dim _strAuthenticationToken As String

    ''' <summary>
    ''' Read-only. The value is the column text after it passes through
    ''' utilities.SimpleEncryptDecrypt in GetUserDetails, or an empty string when the column is
    ''' NULL.
    ''' </summary>
    Public ReadOnly Property AuthenticationToken() As String
        Get
            Return _strAuthenticationToken
        End Get
    End Property

    ''' <summary>
    ''' Needed by every data method; changing it between a read and a write makes the write go to
    ''' whatever database the new string names.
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
    ''' Used as the WHERE key by GetUserDetails. SetUserDetails takes its own id argument, so this
    ''' property and that argument can disagree.
    ''' </summary>
    Public Property UserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set
    End Property

    Public Property UserType() As Integer
        Get
            Return _intUserType
        End Get
        Set(ByVal Value As Integer)
            _intUserType = Value
        End Set
    End Property

    ''' <summary>
    ''' GetUserDetails sets "Default" here when the column is NULL, unlike the other text fields,
    ''' which fall back to an empty string.
    ''' </summary>
    Public Property UserTheme() As String
        Get
            Return _strUserTheme
        End Get
        Set(ByVal Value As String)
            _strUserTheme = Value
        End Set
    End Property

    Public Property UserTimezone() As String
        Get
            Return _strUserTimezone
        End Get
        Set(ByVal Value As String)
            _strUserTimezone = Value
        End Set
    End Property

    Public Property UserRegion() As String
        Get
            Return _strUserRegion
        End Get
        Set(ByVal Value As String)
            _strUserRegion = Value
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

    Public Property UserCode() As String
        Get
            Return _strUserCode
        End Get
        Set(ByVal Value As String)
            _strUserCode = Value
        End Set
    End Property

    ''' <summary>
    ''' After GetUserDetails(False) this holds the stored column text, which may be encrypted.
    ''' GetUserDetails(True) replaces it with the decrypted form.
    ''' </summary>
    Public Property Username() As String
        Get
            Return _strUsername
        End Get
        Set(ByVal Value As String)
            _strUsername = Value
        End Set
    End Property

    ''' <summary>
    ''' The same storage rule as Username applies. SetUserDetails writes this value only on update
    ''' when blnUpdatePassword is True.
    ''' </summary>
    Public Property Password() As String
        Get
            Return _strPassword
        End Get
        Set(ByVal Value As String)
            _strPassword = Value
        End Set
    End Property

    Public Property AliasUsername() As String
        Get
            Return _strAliasUsername
        End Get
        Set(ByVal Value As String)
            _strAliasUsername = Value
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

    Public Property LogonStatus() As Boolean
        Get
            Return _blnLogonStatus
        End Get
        Set(ByVal Value As Boolean)
            _blnLogonStatus = Value
        End Set
    End Property

    Public Property CanBeAssignedJobs() As Boolean
        Get
            Return _blnCanBeAssignedJobs
        End Get
        Set(ByVal Value As Boolean)
            _blnCanBeAssignedJobs = Value
        End Set
    End Property

    ''' <summary>
    ''' Read from the column by GetUserDetails, but SetUserDetails always writes 0 to CallLookup
    ''' whatever this property holds.
    ''' </summary>
    Public Property CallLookup() As Boolean
        Get
            Return _blnCallLookup
        End Get
        Set(ByVal Value As Boolean)
            _blnCallLookup = Value
        End Set
    End Property

    ''' <summary>
    ''' -1 after a load means NULL or no matching queue membership; SetUserDetails writes the number
    ''' back exactly as it stands.
    ''' </summary>
    Public Property DefaultQueueID() As Integer
        Get
            Return _intDefaultQueueID
        End Get
        Set(ByVal Value As Integer)
            _intDefaultQueueID = Value
        End Set
    End Property

    Public Property CanRunReports() As Boolean
        Get
            Return _blnCanRunReports
        End Get
        Set(ByVal Value As Boolean)
            _blnCanRunReports = Value
        End Set
    End Property

    Public Property CanRunAdminReports() As Boolean
        Get
            Return _blnCanRunAdminReports
        End Get
        Set(ByVal Value As Boolean)
            _blnCanRunAdminReports = Value
        End Set
    End Property

    Public Property CannotChangePassword() As Boolean
        Get
            Return _blnCannotChangePassword
        End Get
        Set(ByVal Value As Boolean)
            _blnCannotChangePassword = Value
        End Set
    End Property

    Public Property MustChangePassword() As Boolean
        Get
            Return _blnMustChangePassword
        End Get
        Set(ByVal Value As Boolean)
            _blnMustChangePassword = Value
        End Set
    End Property

    Public Property CanManageAssets() As Boolean
        Get
            Return _blnCanManageAssets
        End Get
        Set(ByVal Value As Boolean)
            _blnCanManageAssets = Value
        End Set
    End Property

    Public Property CanManageLibrary() As Boolean
        Get
            Return _blnCanManageLibrary
        End Get
        Set(ByVal Value As Boolean)
            _blnCanManageLibrary = Value
        End Set
    End Property

    Public Property PasswordNeverExpires() As Boolean
        Get
            Return _blnPasswordNeverExpires
        End Get
        Set(ByVal Value As Boolean)
            _blnPasswordNeverExpires = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the row; SetUserDetails ignores this property and stamps GETDATE() instead when
    ''' it writes a password.
    ''' </summary>
    Public Property PasswordLastUpdated() As Date
        Get
            Return _datPasswordLastUpdated
        End Get
        Set(ByVal Value As Date)
            _datPasswordLastUpdated = Value
        End Set
    End Property

    Public Property TerminalServices() As Boolean
        Get
            Return _blnTerminalServices
        End Get
        Set(ByVal Value As Boolean)
            _blnTerminalServices = Value
        End Set
    End Property

    Public Property IsArchived() As Boolean
        Get
            Return _blnIsArchived
        End Get
        Set(ByVal Value As Boolean)
            _blnIsArchived = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads the row without decrypting Username and Password, so both keep the exact stored column
    ''' text.
    ''' </summary>
    Public Function GetUserDetails() As Boolean
        Return GetUserDetails(False)
    End Function

    ''' <summary>
    ''' Fills every field from the tbl_Users row whose UserID equals _intUserID. It then checks the
    ''' default queue and, when blnUNPWDEncryption is True, decrypts Username and Password. Returns
    ''' True only when a row was found. ConnectionString and UserID must be set first.
    ''' </summary>
    Public Function GetUserDetails(ByVal blnUNPWDEncryption As Boolean) As Boolean
        Dim utilities As New utils1
        Dim sqlDB As SqlDatabase
        Dim dataReader As SqlDataReader
        Dim blnReturn As Boolean
        Dim strSql As String
        Dim intLoops As Integer

        ' A fresh SqlDatabase per call; no connection is held between method calls.
        sqlDB = New SqlDatabase(_strConnectionString)
        blnReturn = False
        ' The id is an Integer turned into text, so only digits and a minus sign can enter the
        ' query here.
        strSql = "SELECT * From tbl_Users Where UserID = " & _intUserID.ToString
        dataReader = sqlDB.ExecuteReader(CommandType.Text, strSql)
        intLoops = 0
        ' Only the first row is read. When no row matches, every field keeps its previous value
        ' and the method returns False, yet the queue check and decryption below still run on
        ' those old values.
        If dataReader.Read = True Then
            blnReturn = True
            intLoops = intLoops + 1

            'UserType
            _intUserType = CType(dataReader.Item("UserType"), Integer)

            'UserTheme
            If IsDBNull(dataReader.Item("UserTheme")) = False Then
                ' Each text column follows the same pattern: use the value when present, otherwise
                ' store a default, so no string field is left Nothing after a successful read.
                _strUserTheme = CType(dataReader.Item("UserTheme"), String)
            Else
                _strUserTheme = "Default"
            End If

            'UserTimezone
            If IsDBNull(dataReader.Item("UserTimezone")) = False Then
                _strUserTimezone = CType(dataReader.Item("UserTimezone"), String)
            Else
                _strUserTimezone = ""
            End If

            'UserRegion
            If IsDBNull(dataReader.Item("UserRegion")) = False Then
                _strUserRegion = CType(dataReader.Item("UserRegion"), String)
            Else
                _strUserRegion = ""
            End If

            'AliasUsername
            If IsDBNull(dataReader.Item("AliasUsername")) = False Then
                _strAliasUsername = CType(dataReader.Item("AliasUsername"), String)
            Else
                _strAliasUsername = ""
            End If

            'UserCode
            If IsDBNull(dataReader.Item("UserCode")) = False Then
                _strUserCode = CType(dataReader.Item("UserCode"), String)
            Else
                _strUserCode = ""
            End If

            'Username
            If IsDBNull(dataReader.Item("Username")) = False Then
                _strUsername = CType(dataReader.Item("Username"), String)
            Else
                _strUsername = ""
            End If

            'Password
            If IsDBNull(dataReader.Item("Password")) = False Then
                _strPassword = CType(dataReader.Item("Password"), String)
            Else
                _strPassword = ""
            End If

            'Title
            If IsDBNull(dataReader.Item("Title")) = False Then
                _strTitle = CType(dataReader.Item("Title"), String)
            Else
                _strTitle = ""
            End If

            'FirstName
            If IsDBNull(dataReader.Item("FirstName")) = False Then
                _strUserFirstName = CType(dataReader.Item("FirstName"), String)
            Else
                _strUserFirstName = ""
            End If

            'LastName
            If IsDBNull(dataReader.Item("LastName")) = False Then
                _strUserLastName = CType(dataReader.Item("LastName"), String)
            Else
                _strUserLastName = ""
            End If

            'JobTitle
            If IsDBNull(dataReader.Item("JobTitle")) = False Then
                _strJobTitle = CType(dataReader.Item("JobTitle"), String)
            Else
                _strJobTitle = ""
            End If

            'Organisation
            If IsDBNull(dataReader.Item("Organisation")) = False Then
                _strOrganisation = CType(dataReader.Item("Organisation"), String)
            Else
                _strOrganisation = ""
            End If

            'Address1
            If IsDBNull(dataReader.Item("Address1")) = False Then
                _strAddress = CType(dataReader.Item("Address1"), String)
            Else
                _strAddress = ""
            End If

            'City
            If IsDBNull(dataReader.Item("City")) = False Then
                _strCity = CType(dataReader.Item("City"), String)
            Else
                _strCity = ""
            End If

            'State
            If IsDBNull(dataReader.Item("State")) = False Then
                _strState = CType(dataReader.Item("State"), String)
            Else
                _strState = ""
            End If

            'Zip
            If IsDBNull(dataReader.Item("Zip")) = False Then
                _strZip = CType(dataReader.Item("Zip"), String)
            Else
                _strZip = ""
            End If

            'Country
            If IsDBNull(dataReader.Item("Country")) = False Then
                _strCountry = CType(dataReader.Item("Country"), String)
            Else
                _strCountry = ""
            End If

            'Home
            If IsDBNull(dataReader.Item("Home")) = False Then
                _strHome = CType(dataReader.Item("Home"), String)
            Else
                _strHome = ""
            End If

            'Work
            If IsDBNull(dataReader.Item("Work")) = False Then
                _strWork = CType(dataReader.Item("Work"), String)
            Else
                _strWork = ""
            End If

            'Mobile
            If IsDBNull(dataReader.Item("Mobile")) = False Then
                _strMobile = CType(dataReader.Item("Mobile"), String)
            Else
                _strMobile = ""
            End If

            'Page
            If IsDBNull(dataReader.Item("Page")) = False Then
                _strPage = CType(dataReader.Item("Page"), String)
            Else
                _strPage = ""
            End If

            'Email
            If IsDBNull(dataReader.Item("Email")) = False Then
                _strEmail = CType(dataReader.Item("Email"), String)
            Else
                _strEmail = ""
            End If

            'Signature
            If IsDBNull(dataReader.Item("Signature")) = False Then
                _strSignature = CType(dataReader.Item("Signature"), String)
            Else
                _strSignature = ""
            End If

            'Notes
            If IsDBNull(dataReader.Item("Notes")) = False Then
                _strNotes = CType(dataReader.Item("Notes"), String)
            Else
                _strNotes = ""
            End If

            'LogonStatus
            If IsDBNull(dataReader.Item("LogonStatus")) = False Then
                ' Bit columns become Boolean through CType; NULL is read as False for every flag
                ' in this block.
                _blnLogonStatus = CType(dataReader.Item("LogonStatus"), Boolean)
            Else
                _blnLogonStatus = False
            End If

            'PasswordNeverExpires
            If IsDBNull(dataReader.Item("PasswordNeverExpires")) = False Then
                _blnPasswordNeverExpires = CType(dataReader.Item("PasswordNeverExpires"), Boolean)
            Else
                _blnPasswordNeverExpires = False
            End If

            'PasswordLastUpdated
            If IsDBNull(dataReader.Item("PasswordLastUpdated")) = False Then
                _datPasswordLastUpdated = CType(dataReader.Item("PasswordLastUpdated"), Date)
            Else
                ' CType(Nothing, Date) yields Date.MinValue, the default of the Date type.
                _datPasswordLastUpdated = CType(Nothing, Date)
            End If

            'CanBeAssignedJobs
            If IsDBNull(dataReader.Item("CanBeAssignedJobs")) = False Then
                _blnCanBeAssignedJobs = CType(dataReader.Item("CanBeAssignedJobs"), Boolean)
            Else
                _blnCanBeAssignedJobs = False
            End If

            'Call Lookup
            If IsDBNull(dataReader.Item("CallLookup")) = False Then
                _blnCallLookup = CType(dataReader.Item("CallLookup"), Boolean)
            Else
                _blnCallLookup = False
            End If

            'DefaultQueueID
            If IsDBNull(dataReader.Item("DefaultQueueID")) = False Then
                ' A stored number is kept as is here; the check after the reader closes may still
                ' reset it to -1.
                _intDefaultQueueID = CType(dataReader.Item("DefaultQueueID"), Integer)
            Else
                ' -1 marks a NULL default queue, and it also makes the membership query below
                ' skip, since that query needs a value above 0.
                _intDefaultQueueID = -1
            End If

            'CanRunReports
            If IsDBNull(dataReader.Item("CanRunReports")) = False Then
                _blnCanRunReports = CType(dataReader.Item("CanRunReports"), Boolean)
            Else
                _blnCanRunReports = False
            End If

            'CanRunAdminReports
            If IsDBNull(dataReader.Item("CanRunAdminReports")) = False Then
                _blnCanRunAdminReports = CType(dataReader.Item("CanRunAdminReports"), Boolean)
            Else
                _blnCanRunAdminReports = False
            End If

            'Cannot change password
            If IsDBNull(dataReader.Item("CannotChangePassword")) = False Then
                _blnCannotChangePassword = CType(dataReader.Item("CannotChangePassword"), Boolean)
            Else
                _blnCannotChangePassword = False
            End If

            'Must change password
            If IsDBNull(dataReader.Item("MustChangePassword")) = False Then
                _blnMustChangePassword = CType(dataReader.Item("MustChangePassword"), Boolean)
            Else
                _blnMustChangePassword = False
            End If

            'CanManageAssets
            If IsDBNull(dataReader.Item("CanManageAssets")) = False Then
                _blnCanManageAssets = CType(dataReader.Item("CanManageAssets"), Boolean)
            Else
                _blnCanManageAssets = False
            End If

            'CanManageLibrary
            If IsDBNull(dataReader.Item("CanManageLibrary")) = False Then
                _blnCanManageLibrary = CType(dataReader.Item("CanManageLibrary"), Boolean)
            Else
                _blnCanManageLibrary = False
            End If

            'IsArchived
            If IsDBNull(dataReader.Item("Archived")) = False Then
                ' The table column is named Archived while the field and property are named
                ' IsArchived.
                _blnIsArchived = CType(dataReader.Item("Archived"), Boolean)
            Else
                _blnIsArchived = False
            End If

            'AuthenticationToken
            If IsDBNull(dataReader.Item("AuthenticationToken")) = False Then
                ' The token column passes through utilities.SimpleEncryptDecrypt with these fixed
                ' arguments before it is stored; the property returns only this transformed text.
                _strAuthenticationToken = utilities.SimpleEncryptDecrypt(CType(dataReader.Item("AuthenticationToken"), String), 18, 1)
            Else
                _strAuthenticationToken = ""
            End If
        End If
        ' The first reader is closed before the second query, so only one reader is open on this
        ' SqlDatabase at a time.
        dataReader.Close()
        ' Example: DefaultQueueID 5 for UserID 12 runs the query with QueueID = 5 AND UserID = 12.
        ' If tbl_QueueUsers has no such row, the field becomes -1. Values of 0 or below skip the
        ' query and stay as they are.
        If _intDefaultQueueID > 0 Then
            strSql = "SELECT SecProfileID From tbl_QueueUsers WHERE QueueID = " & _intDefaultQueueID.ToString & " AND UserID = " & _intUserID.ToString
            dataReader = sqlDB.ExecuteReader(CommandType.Text, strSql)
            ' Only whether a row exists matters here; the SecProfileID that the query selects is
            ' not read.
            If dataReader.Read = False Then
                _intDefaultQueueID = -1
            End If
            dataReader.Close()
        End If

        ' Decryption happens after all reads, on whatever text the fields hold. An empty column
        ' stays empty only if DecryptString returns an empty string for empty input.
        If blnUNPWDEncryption = True Then
            ' Goes through the property setters, which write the same _strUsername and
            ' _strPassword fields that were just read.
            Me.Username = utilities.DecryptString(_strUsername, "")
            Me.Password = utilities.DecryptString(_strPassword, "")
        End If

        dataReader = Nothing
        sqlDB = Nothing
        utilities = Nothing

        ' True means the row existed. Fields may have changed even when it is False, because of
        ' the queue reset and decryption above.
        Return blnReturn
    End Function

    ''' <summary>
    ''' Writes the record for intUserID without changing the stored password and without encrypting
    ''' the username.
    ''' </summary>
    Public Function SetUserDetails(ByVal intUserID As Integer) As Boolean
        Return SetUserDetails(intUserID, False, False)
    End Function

    ''' <summary>
    ''' Lets the caller choose whether the password is written, again with no encryption of Username
    ''' or Password.
    ''' </summary>
    Public Function SetUserDetails(ByVal intUserID As Integer, ByVal blnUpdatePassword As Boolean) As Boolean
        Return SetUserDetails(intUserID, blnUpdatePassword, False)
    End Function

    ''' <summary>
    ''' Counts rows for intUserID, then either builds an INSERT that reads back the new identity or
    ''' an UPDATE keyed on intUserID. Returns True when the insert returned a UserID or the update
    ''' changed at least one row. blnUpdatePassword decides whether the UPDATE writes Password and
    ''' PasswordLastUpdated; blnUNPWDEncryption encrypts Username and Password before they are
    ''' written.
    ''' </summary>
    Public Function SetUserDetails(ByVal intUserID As Integer, ByVal blnUpdatePassword As Boolean, ByVal blnUNPWDEncryption As Boolean) As Boolean
        Dim intRows As Integer
        Dim blnNewRecord As Boolean
        Dim sqlDB As SqlDatabase
        Dim dataReader As SqlDataReader
        Dim strSQL As String
        Dim strSQLFieldList As String
        Dim strSQLValues As String
        Dim strUsername As String
        Dim strPassword As String
        Dim blnReturn As Boolean

        blnReturn = False
        ' Works on local copies, so encrypting below leaves the Username and Password properties
        ' holding the caller's values.
        strUsername = Me.Username()
        strPassword = Me.Password()
        If blnUNPWDEncryption = True Then
            Dim utilities As New utils1
            ' Both values are encrypted even when only the username will be written, as in an
            ' update with blnUpdatePassword False.
            strUsername = utilities.EncryptString(strUsername, "")
            strPassword = utilities.EncryptString(strPassword, "")
        End If

        sqlDB = New SqlDatabase(_strConnectionString)

        ' COUNT always returns one row, so NumRec is 0 for an unknown id and 1 or more when
        ' matching rows exist.
        strSQL = "SELECT COUNT(UserID) AS NumRec FROM tbl_Users WHERE UserID = " & intUserID.ToString
        dataReader = sqlDB.ExecuteReader(CommandType.Text, strSQL)
        intRows = 0
        If dataReader.Read() = True Then
            intRows = CType(dataReader.Item("NumRec"), Integer)
        End If
        ' A nonzero count is what selects the UPDATE branch below.
        If intRows <> 0 Then ' existing user
            blnNewRecord = False
        End If
        dataReader.Close()

        ' The INSERT branch runs only when blnNewRecord is True; otherwise the UPDATE branch runs
        ' against intUserID.
        If blnNewRecord = True Then ' new record
            ' Column order here must match the order in which strSQLValues is built below, because
            ' the INSERT pairs them by position.
            strSQLFieldList = "(UserType, UserTheme, UserTimezone, UserRegion, AliasUsername, UserCode, Username, Password, Title, FirstName, LastName, JobTitle, Organisation, Address1, City, State, Zip, Country, Home, Work, Mobile, Page, Email, Signature, Notes, PasswordLastUpdated, LogonStatus, CanBeAssignedJobs, CallLookup, CanRunReports, CanRunAdminReports, CannotChangePassword, MustChangePassword, PasswordNeverExpires, CanManageAssets, CanManageLibrary, DefaultQueueID,Archived)"
            ' Each text value is wrapped as an N'...' Unicode literal with apostrophes doubled.
            ' Example: a last name of O'Brien becomes N'O''Brien'. The password date comes from
            ' the server clock through GETDATE() rather than from PasswordLastUpdated.
            strSQLValues = "(" & Me.UserType.ToString() & ", N'" & Replace(Me.UserTheme, "'", "''") & "', N'" & Replace(Me.UserTimezone, "'", "''") & "', N'" & Replace(Me.UserRegion, "'", "''") & "', N'" & Replace(Me.AliasUsername, "'", "''") & "', N'" & Replace(Me.UserCode, "'", "''") & "', N'" & Replace(strUsername, "'", "''") & "', N'" & Replace(strPassword, "'", "''") & "', N'" & Replace(Me.Title, "'", "''") & "', N'" & Replace(Me.UserFirstName, "'", "''") & "', N'" & Replace(Me.UserLastName, "'", "''") & "', N'" & Replace(Me.JobTitle, "'", "''") & "', N'" & Replace(Me.Organisation, "'", "''") & "', N'" & Replace(Me.Address, "'", "''") & "', N'" & Replace(Me.City, "'", "''") & "', N'" & Replace(Me.State, "'", "''") & "', N'" & Replace(Me.Zip, "'", "''") & "', N'" & Replace(Me.Country, "'", "''") & "', N'" & Replace(Me.Home, "'", "''") & "', N'" & Replace(Me.Work, "'", "''") & "', N'" & Replace(Me.Mobile, "'", "''") & "', N'" & Replace(Me.Page, "'", "''") & "', N'" & Replace(Me.Email, "'", "''") & "', N'" & Replace(Me.Signature, "'", "''") & "', N'" & Replace(Me.Notes, "'", "''") & "', GETDATE(), "
            If Me.LogonStatus = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            If Me.CanBeAssignedJobs = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            ' This 0 sits in the CallLookup position, so new rows get 0 whatever the CallLookup
            ' property holds.
            strSQLValues = strSQLValues & "0, "
            If Me.CanRunReports = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            If Me.CanRunAdminReports = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            If Me.CannotChangePassword = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            If Me.MustChangePassword = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            If Me.PasswordNeverExpires = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            If Me.CanManageAssets = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            If Me.CanManageLibrary = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            ' DefaultQueueID is written unquoted as a number; -1 goes in as -1.
            strSQLValues = strSQLValues & Me.DefaultQueueID.ToString
            If Me.IsArchived = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            strSQLValues = strSQLValues & ")"
            ' The appended SELECT reads @@IDENTITY in the same batch, so the reader's first result
            ' is the id the insert just created.
            strSQL = "INSERT INTO tbl_Users " & strSQLFieldList & " VALUES " & strSQLValues & "; SELECT UserID FROM tbl_Users WHERE (UserID = @@IDENTITY)"
            dataReader = sqlDB.ExecuteReader(CommandType.Text, strSQL)
            If dataReader.Read() = True Then
                If IsDBNull(dataReader.Item("UserID")) = False Then
                    blnReturn = True
                    ' Only after a successful insert does the object learn its own new UserID; a
                    ' later GetUserDetails then loads this row.
                    Me.UserID = CType(dataReader.Item("UserID"), Integer)
                End If
            End If
            ' On this path blnReturn stays False when the SELECT returned no row or a NULL id.
            dataReader.Close()
        Else
            ' The WHERE clause at the end uses intUserID, not Me.UserID, so the caller's argument
            ' decides which row is changed. Username is always written, encrypted or plain
            ' according to the flag.
            strSQL = "UPDATE tbl_Users Set UserType = " & UserType.ToString & ", UserTheme = N'" & Replace(Me.UserTheme, "'", "''") & "', UserTimezone = N'" & Replace(Me.UserTimezone, "'", "''") & "', UserRegion = N'" & Replace(Me.UserRegion, "'", "''") & "', AliasUsername = N'" & Replace(Me.AliasUsername, "'", "''") & "', UserCode = N'" & Replace(Me.UserCode, "'", "''") & "', Username = N'" & Replace(strUsername, "'", "''") & "', "
            ' Without this flag the stored Password and PasswordLastUpdated columns are left
            ' untouched, even if the Password property was changed.
            If blnUpdatePassword = True Then
                strSQL = strSQL & "Password = N'" & Replace(strPassword, "'", "''") & "', "
                ' The timestamp comes from the database server clock, not from the
                ' PasswordLastUpdated property.
                strSQL = strSQL & "PasswordLastUpdated = GETDATE(), "
            End If
            strSQL = strSQL & "Title = N'" & Replace(Me.Title, "'", "''") & "', FirstName = N'" & Replace(Me.UserFirstName, "'", "''") & "', LastName = N'" & Replace(Me.UserLastName, "'", "''") & "', JobTitle = N'" & Replace(Me.JobTitle, "'", "''") & "', Organisation = N'" & Replace(Me.Organisation, "'", "''") & "', Address1 = N'" & Replace(Me.Address, "'", "''") & "', City = N'" & Replace(Me.City, "'", "''") & "', State = N'" & Replace(Me.State, "'", "''") & "', Zip = N'" & Replace(Me.Zip, "'", "''") & "', Country = N'" & Replace(Me.Country, "'", "''") & "', Home = N'" & Replace(Me.Home, "'", "''") & "', Work = N'" & Replace(Me.Work, "'", "''") & "', Mobile = N'" & Replace(Me.Mobile, "'", "''") & "', Page = N'" & Replace(Me.Page, "'", "''") & "', Email = N'" & Replace(Me.Email, "'", "''") & "', Signature = N'" & Replace(Me.Signature, "'", "''") & "', Notes = N'" & Replace(Me.Notes, "'", "''") & "', "
            If Me.LogonStatus = True Then
                strSQL = strSQL & "LogonStatus = 1, "
            Else
                strSQL = strSQL & "LogonStatus = 0, "
            End If
            If Me.CanBeAssignedJobs = True Then
                strSQL = strSQL & "CanBeAssignedJobs = 1, "
            Else
                strSQL = strSQL & "CanBeAssignedJobs = 0, "
            End If
            ' CallLookup is reset to 0 on every update whatever the CallLookup property holds.
            strSQL = strSQL & "CallLookup = 0, "
            If Me.CanRunReports = True Then
                strSQL = strSQL & "CanRunReports = 1, "
            Else
                strSQL = strSQL & "CanRunReports = 0, "
            End If
            If Me.CanRunAdminReports = True Then
                strSQL = strSQL & "CanRunAdminReports = 1, "
            Else
                strSQL = strSQL & "CanRunAdminReports = 0, "
            End If
            If Me.CannotChangePassword = True Then
                strSQL = strSQL & "CannotChangePassword = 1, "
            Else
                strSQL = strSQL & "CannotChangePassword = 0, "
            End If
            If Me.MustChangePassword = True Then
                strSQL = strSQL & "MustChangePassword = 1, "
            Else
                strSQL = strSQL & "MustChangePassword = 0, "
            End If
            If Me.PasswordNeverExpires = True Then
                strSQL = strSQL & "PasswordNeverExpires = 1, "
            Else
                strSQL = strSQL & "PasswordNeverExpires = 0, "
            End If
            If Me.CanManageAssets = True Then
                strSQL = strSQL & "CanManageAssets = 1, "
            Else
                strSQL = strSQL & "CanManageAssets = 0, "
            End If
            If Me.CanManageLibrary = True Then
                strSQL = strSQL & "CanManageLibrary = 1, "
            Else
                strSQL = strSQL & "CanManageLibrary = 0, "
            End If
            If Me.IsArchived = True Then
                strSQL = strSQL & "Archived = 1, "
            Else
                strSQL = strSQL & "Archived = 0, "
            End If
            ' DefaultQueueID is the last SET item, so it carries no trailing comma before WHERE.
            strSQL = strSQL & "DefaultQueueID = " & Me.DefaultQueueID.ToString & " WHERE UserID = " & intUserID.ToString
            ' ExecuteNonQuery returns the number of affected rows. If no row has intUserID, the
            ' result is 0 and the method returns False.
            If sqlDB.ExecuteNonQuery(CommandType.Text, strSQL) > 0 Then
                blnReturn = True
            Else
                blnReturn = False
            End If
        End If

        dataReader = Nothing
        sqlDB = Nothing

        ' dataReader is Nothing on the update path, since only the count reader was used and it
        ' was closed above.
        Return blnReturn
    End Function

    ''' <summary>
    ''' Returns the UserID of a row whose Username column equals strUsername, or -1 when none
    ''' matches or the id is NULL. Only ConnectionString needs to be set.
    ''' </summary>
    Public Function IsUserExists(ByVal strUsername As String) As Integer
        Dim sqlDB As SqlDatabase
        Dim dataReader As SqlDataReader
        Dim strSQL As String
        Dim intReturn As Integer

        intReturn = -1
        sqlDB = New SqlDatabase(_strConnectionString)
        ' The match is against the stored column text. Rows saved with the encryption flag hold
        ' encrypted usernames, so a plain name does not match them. Apostrophes are doubled as in
        ' SetUserDetails.
        strSQL = "SELECT UserID FROM tbl_Users WHERE Username = '" & Replace(strUsername, "'", "''") & "'"
        dataReader = sqlDB.ExecuteReader(CommandType.Text, strSQL)
        ' Only the first row is read, so when several rows share a username the id returned is
        ' whichever row SQL Server lists first.
        If dataReader.Read() = True Then
            If IsDBNull(dataReader.Item("UserID")) = False Then
                intReturn = CType(dataReader.Item("UserID"), Integer)
            End If
        End If
        dataReader.Close()

        dataReader = Nothing

        ' -1 doubles as the not-found answer, so callers compare against -1 rather than 0.
        Return intReturn
    End Function
End Class
