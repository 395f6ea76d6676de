' Holds one contact's name, business details, home details and three text and three flag custom
' slots, and loads or saves them against the tbl_Contacts table through Enterprise Library's
' SqlDatabase. ConnectionString must be set, and ID set to the row's RecNum, before either
' database method is called. Get_ContactDetails copies every selected column into the fields,
' turning NULLs into empty strings, zero, False or the Date default, and derives FullName and a
' fallback KnownAs. Set_ContactDetails first counts rows with that RecNum: if any exist it updates
' them, otherwise it picks a new RecNum from a counter table or from the current maximum and
' inserts. Only a subset of the fields is written back by either path.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class SRSContacts

    ''' <summary>
    ''' Passed to each SqlDatabase built here and to GlobalSettings in Set_ContactDetails, so it
    ''' must be assigned before either database method runs.
    ''' </summary>
    Private strConnectionString As String

    ''' <summary>
    ''' Row key matched against the RecNum column in every WHERE clause; Set_ContactDetails replaces
    ''' it with the newly chosen number when it inserts.
    ''' </summary>
    Dim intID As Integer
    ''' <summary>
    ''' Filled from the CID column on load, but Set_ContactDetails writes the literal 0 to CID on
    ''' both update and insert and never reads this field.
    ''' </summary>
    Dim intCID As Integer

    ''' <summary>
    ''' Only ever filled by Get_ContactDetails; saving writes the current time to these columns
    ''' instead of these values.
    ''' </summary>
    Dim datDateEntered As Date
    Dim datLastUpdated As Date

    ''' <summary>
    ''' After a successful load each of these strings holds the column text, or "" when the column
    ''' was NULL, so string comparisons with "" work without a Nothing check.
    ''' </summary>
    Dim strUsername As String
    Dim strTextCID As String
    Dim strTitle As String
    ''' <summary>
    ''' Not a column; rebuilt from Title, KnownAs or FirstName, MiddleName and Surname on each load
    ''' and never saved.
    ''' </summary>
    Dim strFullName As String
    Dim strFirstName As String
    Dim strMiddleName As String
    Dim strSurname As String
    Dim strKnownAs As String
    Dim strJobTitle As String
    Dim strCompany As String
    Dim strSite As String
    Dim strCostCentre As String
    ''' <summary>
    ''' Division through Country are read from the columns with a B prefix (BDivision, BDepartment
    ''' and so on); the prefix is dropped in the field and property names.
    ''' </summary>
    Dim strDivision As String
    Dim strDepartment As String
    Dim strLocation As String
    Dim strComputerNum As String
    Dim strPhone As String
    Dim strFax As String
    Dim strMobile As String
    Dim strEmail As String
    Dim strWeb As String
    Dim strStreet As String
    Dim strCity As String
    Dim strState As String
    Dim strCountry As String
    Dim strZip As String
    ''' <summary>
    ''' The home fields map to the H-prefixed columns (HPhone, HStreet and so on); they are loaded
    ''' but never written by Set_ContactDetails.
    ''' </summary>
    Dim strHomePhone As String
    Dim strHomeFax As String
    Dim strHomeMobile As String
    Dim strHomeEmail As String
    Dim strHomeWeb As String
    Dim strHomeStreet As String
    Dim strHomeCity As String
    Dim strHomeState As String
    Dim strHomeCountry As String
    Dim strHomeZip As String
    Dim strNotes As String

    ''' <summary>
    ''' Map to the tCustom1 to tCustom3 columns, which are both loaded and saved.
    ''' </summary>
    Dim strTCustom1 As String
    Dim strTCustom2 As String
    Dim strTCustom3 As String

    ''' <summary>
    ''' Loaded by converting the column value to Boolean, with NULL read as False; none of these
    ''' four flags is written back on save.
    ''' </summary>
    Dim blnStatus As Boolean
    Dim blnBCustom1 As Boolean
    Dim blnBCustom2 As Boolean
    Dim blnBCustom3 As Boolean

    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property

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

    Public Property Status() As Boolean
        Get
            Return blnStatus
        End Get
        Set(ByVal Value As Boolean)
            blnStatus = Value
        End Set
    End Property

    Public Property BCustom1() As Boolean
        Get
            Return blnBCustom1
        End Get
        Set(ByVal Value As Boolean)
            blnBCustom1 = Value
        End Set
    End Property

    Public Property BCustom2() As Boolean
        Get
            Return blnBCustom2
        End Get
        Set(ByVal Value As Boolean)
            blnBCustom2 = Value
        End Set
    End Property

    Public Property BCustom3() As Boolean
        Get
            Return blnBCustom3
        End Get
        Set(ByVal Value As Boolean)
            blnBCustom3 = Value
        End Set
    End Property

    Public Property TCustom1() As String
        Get
            Return strTCustom1
        End Get
        Set(ByVal Value As String)
            strTCustom1 = Value
        End Set
    End Property

    Public Property TCustom2() As String
        Get
            Return strTCustom2
        End Get
        Set(ByVal Value As String)
            strTCustom2 = Value
        End Set
    End Property

    Public Property TCustom3() As String
        Get
            Return strTCustom3
        End Get
        Set(ByVal Value As String)
            strTCustom3 = Value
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

    Public Property Notes() As String
        Get
            Return strNotes
        End Get
        Set(ByVal Value As String)
            strNotes = Value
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

    Public Property Fax() As String
        Get
            Return strFax
        End Get
        Set(ByVal Value As String)
            strFax = Value
        End Set
    End Property

    Public Property Mobile() As String
        Get
            Return strMobile
        End Get
        Set(ByVal Value As String)
            strMobile = Value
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

    Public Property Web() As String
        Get
            Return strWeb
        End Get
        Set(ByVal Value As String)
            strWeb = Value
        End Set
    End Property

    Public Property HomeEmail() As String
        Get
            Return strHomeEmail
        End Get
        Set(ByVal Value As String)
            strHomeEmail = Value
        End Set
    End Property

    Public Property HomeFax() As String
        Get
            Return strHomeFax
        End Get
        Set(ByVal Value As String)
            strHomeFax = Value
        End Set
    End Property

    Public Property HomeMobile() As String
        Get
            Return strHomeMobile
        End Get
        Set(ByVal Value As String)
            strHomeMobile = Value
        End Set
    End Property

    Public Property HomePhone() As String
        Get
            Return strHomePhone
        End Get
        Set(ByVal Value As String)
            strHomePhone = Value
        End Set
    End Property

    Public Property HomeWeb() As String
        Get
            Return strHomeWeb
        End Get
        Set(ByVal Value As String)
            strHomeWeb = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return strTitle
        End Get
        Set(ByVal Value As String)
            strTitle = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter only changes the in-memory value; the next Get_ContactDetails rebuilds it from
    ''' the name parts.
    ''' </summary>
    Public Property FullName() As String
        Get
            Return strFullName
        End Get
        Set(ByVal Value As String)
            strFullName = Value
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

    ''' <summary>
    ''' After a load this returns FirstName whenever the stored KnownAs was NULL or empty.
    ''' </summary>
    Public Property KnownAs() As String
        Get
            Return strKnownAs
        End Get
        Set(ByVal Value As String)
            strKnownAs = Value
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

    Public Property Company() As String
        Get
            Return strCompany
        End Get
        Set(ByVal Value As String)
            strCompany = Value
        End Set
    End Property

    Public Property Site() As String
        Get
            Return strSite
        End Get
        Set(ByVal Value As String)
            strSite = Value
        End Set
    End Property

    Public Property CostCentre() As String
        Get
            Return strCostCentre
        End Get
        Set(ByVal Value As String)
            strCostCentre = Value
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

    Public Property Division() As String
        Get
            Return strDivision
        End Get
        Set(ByVal Value As String)
            strDivision = Value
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

    Public Property ComputerNum() As String
        Get
            Return strComputerNum
        End Get
        Set(ByVal Value As String)
            strComputerNum = Value
        End Set
    End Property

    Public Property Street() As String
        Get
            Return strStreet
        End Get
        Set(ByVal Value As String)
            strStreet = Value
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

    Public Property Zip() As String
        Get
            Return strZip
        End Get
        Set(ByVal Value As String)
            strZip = Value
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

    Public Property HomeStreet() As String
        Get
            Return strHomeStreet
        End Get
        Set(ByVal Value As String)
            strHomeStreet = Value
        End Set
    End Property

    Public Property HomeCity() As String
        Get
            Return strHomeCity
        End Get
        Set(ByVal Value As String)
            strHomeCity = Value
        End Set
    End Property

    Public Property HomeState() As String
        Get
            Return strHomeState
        End Get
        Set(ByVal Value As String)
            strHomeState = Value
        End Set
    End Property

    Public Property HomeZip() As String
        Get
            Return strHomeZip
        End Get
        Set(ByVal Value As String)
            strHomeZip = Value
        End Set
    End Property

    Public Property HomeCountry() As String
        Get
            Return strHomeCountry
        End Get
        Set(ByVal Value As String)
            strHomeCountry = Value
        End Set
    End Property

    ''' <summary>
    ''' Set before calling Get_ContactDetails or Set_ContactDetails; after an insert it holds the
    ''' RecNum that was assigned.
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return intID
        End Get
        Set(ByVal Value As Integer)
            intID = Value
        End Set
    End Property

    Public Property CID() As Integer
        Get
            Return intCID
        End Get
        Set(ByVal Value As Integer)
            intCID = Value
        End Set
    End Property

    ''' <summary>
    ''' Text form of CID, with 0 and NULL both shown as "" rather than "0".
    ''' </summary>
    Public Property TextCID() As String
        Get
            Return strTextCID
        End Get
        Set(ByVal Value As String)
            strTextCID = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the single row whose RecNum equals ID and copies it into the fields, returning True
    ''' only when a row was found. When nothing matches, it returns False and leaves every field
    ''' holding whatever it held before the call.
    ''' </summary>
    Public Function Get_ContactDetails() As Boolean

        Dim myDatabase As New SqlDatabase(strConnectionString)
        Dim dtrPlainRecords As SqlDataReader
        Dim blnResult As Boolean = False
        Dim strSQLString As String

        ' The key is appended as the integer's text, so the WHERE clause is a plain numeric
        ' comparison; the column list must include every name read below, or the reader throws on
        ' lookup.
        strSQLString = "SELECT CID, DateEntered, LastUpdated, Username, Title, FirstName, MiddleName, Surname, KnownAs, JobTitle, Company, " _
            & "Site, CostCentre, BDivision, BDepartment, BLocation, BComputerNum, BPhone, BFax, BMobile, BEmail, BWeb, BStreet, BCity, BState, BZip, BCountry, " _
            & "HPhone, HFax, HMobile, HEmail, HWeb, HStreet, HCity, HState, HZip, HCountry, Notes, Status, bCustom1, bCustom2, bCustom3, " _
            & "tCustom1, tCustom2, tCustom3 " _
            & "FROM tbl_Contacts WHERE RecNum = " & intID.ToString
        dtrPlainRecords = myDatabase.ExecuteReader(CommandType.Text, strSQLString)

        ' Only the first row is read; any further rows with the same RecNum are ignored.
        If dtrPlainRecords.Read Then

            blnResult = True

            ' A stored CID of 42 gives CID 42 and TextCID "42"; a stored 0 gives CID 0 and TextCID
            ' "".
            If Not IsDBNull(dtrPlainRecords("CID")) Then
                intCID = CType(dtrPlainRecords("CID"), Integer)
                strTextCID = intCID.ToString
                If intCID = 0 Then
                    strTextCID = ""
                End If
            Else
                ' Nothing assigned to an Integer is 0, so a NULL CID ends the same as a stored 0.
                intCID = Nothing
                strTextCID = ""
            End If

            If Not IsDBNull(dtrPlainRecords("DateEntered")) Then
                ' The Object from the reader is converted implicitly to Date here and for
                ' LastUpdated.
                datDateEntered = dtrPlainRecords("DateEntered")
            Else
                ' Nothing assigned to a Date gives the Date default (MinValue), which callers see
                ' in place of a missing value.
                datDateEntered = Nothing
            End If

            If Not IsDBNull(dtrPlainRecords("LastUpdated")) Then
                datLastUpdated = dtrPlainRecords("LastUpdated")
            Else
                datLastUpdated = Nothing
            End If

            If Not IsDBNull(dtrPlainRecords("Username")) Then
                strUsername = dtrPlainRecords("Username")
            Else
                strUsername = ""
            End If

            If Not IsDBNull(dtrPlainRecords("Title")) Then
                strTitle = dtrPlainRecords("Title")
            Else
                strTitle = ""
            End If

            If Not IsDBNull(dtrPlainRecords("FirstName")) Then
                strFirstName = dtrPlainRecords("FirstName")
            Else
                strFirstName = ""
            End If

            If Not IsDBNull(dtrPlainRecords("MiddleName")) Then
                strMiddleName = dtrPlainRecords("MiddleName")
            Else
                strMiddleName = ""
            End If

            If Not IsDBNull(dtrPlainRecords("Surname")) Then
                strSurname = dtrPlainRecords("Surname")
            Else
                strSurname = ""
            End If

            If Not IsDBNull(dtrPlainRecords("KnownAs")) Then
                strKnownAs = dtrPlainRecords("KnownAs")
            Else
                strKnownAs = ""
            End If

            ' FullName joins, with single spaces and skipping empty parts, Title, then KnownAs if
            ' present or else FirstName, then MiddleName, then Surname. For example Title "Dr",
            ' KnownAs "", FirstName "Sam", MiddleName "", Surname "Lee" gives "Dr Sam Lee"; with
            ' KnownAs "Sammy" it gives "Dr Sammy Lee".
            strFullName = ""
            If strTitle <> "" Then
                strFullName = strTitle
            End If
            If strKnownAs <> "" Then
                If strFullName <> "" Then
                    strFullName = strFullName & " " & strKnownAs
                Else
                    strFullName = strKnownAs
                End If
            Else
                If strFirstName <> "" Then
                    If strFullName <> "" Then
                        strFullName = strFullName & " " & strFirstName
                    Else
                        strFullName = strFirstName
                    End If
                End If
            End If
            If strMiddleName <> "" Then
                If strFullName <> "" Then
                    strFullName = strFullName & " " & strMiddleName
                Else
                    strFullName = strMiddleName
                End If
            End If
            If strSurname <> "" Then
                If strFullName <> "" Then
                    strFullName = strFullName & " " & strSurname
                Else
                    strFullName = strSurname
                End If
            End If

            ' Filling KnownAs from FirstName does not change FullName, since that already fell
            ' back to FirstName. Because Set_ContactDetails saves KnownAs, though, loading and
            ' then saving writes FirstName into a KnownAs column that was empty.
            If strKnownAs = "" Then
                strKnownAs = strFirstName
            End If

            ' Columns are looked up by name, so reading them in a different order from the SELECT
            ' list is harmless.
            If Not IsDBNull(dtrPlainRecords("Company")) Then
                strCompany = dtrPlainRecords("Company")
            Else
                strCompany = ""
            End If

            If Not IsDBNull(dtrPlainRecords("Site")) Then
                strSite = dtrPlainRecords("Site")
            Else
                strSite = ""
            End If

            If Not IsDBNull(dtrPlainRecords("CostCentre")) Then
                strCostCentre = dtrPlainRecords("CostCentre")
            Else
                strCostCentre = ""
            End If

            If Not IsDBNull(dtrPlainRecords("JobTitle")) Then
                strJobTitle = dtrPlainRecords("JobTitle")
            Else
                strJobTitle = ""
            End If

            ' The B-prefixed business columns land in fields without the prefix; Department and
            ' Division are read in swapped order compared with the SELECT list, which has no
            ' effect.
            If Not IsDBNull(dtrPlainRecords("BDepartment")) Then
                strDepartment = dtrPlainRecords("BDepartment")
            Else
                strDepartment = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BDivision")) Then
                strDivision = dtrPlainRecords("BDivision")
            Else
                strDivision = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BLocation")) Then
                strLocation = dtrPlainRecords("BLocation")
            Else
                strLocation = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BComputerNum")) Then
                strComputerNum = dtrPlainRecords("BComputerNum")
            Else
                strComputerNum = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BPhone")) Then
                strPhone = dtrPlainRecords("BPhone")
            Else
                strPhone = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BFax")) Then
                strFax = dtrPlainRecords("BFax")
            Else
                strFax = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BMobile")) Then
                strMobile = dtrPlainRecords("BMobile")
            Else
                strMobile = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BEmail")) Then
                strEmail = dtrPlainRecords("BEmail")
            Else
                strEmail = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BWeb")) Then
                strWeb = dtrPlainRecords("BWeb")
            Else
                strWeb = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BStreet")) Then
                strStreet = dtrPlainRecords("BStreet")
            Else
                strStreet = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BCity")) Then
                strCity = dtrPlainRecords("BCity")
            Else
                strCity = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BState")) Then
                strState = dtrPlainRecords("BState")
            Else
                strState = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BZip")) Then
                strZip = dtrPlainRecords("BZip")
            Else
                strZip = ""
            End If

            If Not IsDBNull(dtrPlainRecords("BCountry")) Then
                strCountry = dtrPlainRecords("BCountry")
            Else
                strCountry = ""
            End If


            ' Home details come from the H-prefixed columns.
            If Not IsDBNull(dtrPlainRecords("HPhone")) Then
                strHomePhone = dtrPlainRecords("HPhone")
            Else
                strHomePhone = ""
            End If

            If Not IsDBNull(dtrPlainRecords("HFax")) Then
                strHomeFax = dtrPlainRecords("HFax")
            Else
                strHomeFax = ""
            End If

            If Not IsDBNull(dtrPlainRecords("HMobile")) Then
                strHomeMobile = dtrPlainRecords("HMobile")
            Else
                strHomeMobile = ""
            End If

            If Not IsDBNull(dtrPlainRecords("HEmail")) Then
                strHomeEmail = dtrPlainRecords("HEmail")
            Else
                strHomeEmail = ""
            End If

            If Not IsDBNull(dtrPlainRecords("HWeb")) Then
                strHomeWeb = dtrPlainRecords("HWeb")
            Else
                strHomeWeb = ""
            End If

            If Not IsDBNull(dtrPlainRecords("HStreet")) Then
                strHomeStreet = dtrPlainRecords("HStreet")
            Else
                strHomeStreet = ""
            End If

            If Not IsDBNull(dtrPlainRecords("HCity")) Then
                strHomeCity = dtrPlainRecords("HCity")
            Else
                strHomeCity = ""
            End If

            If Not IsDBNull(dtrPlainRecords("HState")) Then
                strHomeState = dtrPlainRecords("HState")
            Else
                strHomeState = ""
            End If

            If Not IsDBNull(dtrPlainRecords("HZip")) Then
                strHomeZip = dtrPlainRecords("HZip")
            Else
                strHomeZip = ""
            End If

            If Not IsDBNull(dtrPlainRecords("HCountry")) Then
                strHomeCountry = dtrPlainRecords("HCountry")
            Else
                strHomeCountry = ""
            End If

            If Not IsDBNull(dtrPlainRecords("Notes")) Then
                strNotes = dtrPlainRecords("Notes")
            Else
                strNotes = ""
            End If

            ' A bit column converts to True or False directly; a NULL Status or custom flag is
            ' treated as False.
            If Not IsDBNull(dtrPlainRecords("Status")) Then
                blnStatus = CType(dtrPlainRecords("Status"), Boolean)
            Else
                blnStatus = False
            End If

            If Not IsDBNull(dtrPlainRecords("bCustom1")) Then
                blnBCustom1 = CType(dtrPlainRecords("bCustom1"), Boolean)
            Else
                blnBCustom1 = False
            End If

            If Not IsDBNull(dtrPlainRecords("bCustom2")) Then
                blnBCustom2 = CType(dtrPlainRecords("bCustom2"), Boolean)
            Else
                blnBCustom2 = False
            End If

            If Not IsDBNull(dtrPlainRecords("bCustom3")) Then
                blnBCustom3 = CType(dtrPlainRecords("bCustom3"), Boolean)
            Else
                blnBCustom3 = False
            End If

            ' The text custom slots follow the same NULL-to-"" rule as the other strings.
            If Not IsDBNull(dtrPlainRecords("tCustom1")) Then
                strTCustom1 = dtrPlainRecords("tCustom1")
            Else
                strTCustom1 = ""
            End If

            If Not IsDBNull(dtrPlainRecords("tCustom2")) Then
                strTCustom2 = dtrPlainRecords("tCustom2")
            Else
                strTCustom2 = ""
            End If

            If Not IsDBNull(dtrPlainRecords("tCustom3")) Then
                strTCustom3 = dtrPlainRecords("tCustom3")
            Else
                strTCustom3 = ""
            End If
        End If

        ' The reader is closed on both the found and not-found paths before the result is
        ' returned.
        dtrPlainRecords.Close()
        dtrPlainRecords = Nothing

        Return blnResult

    End Function

    ''' <summary>
    ''' Saves the fields to tbl_Contacts and returns the RecNum used. If a row with RecNum = ID
    ''' exists, it is updated in place and ID is returned unchanged. Otherwise a new number is
    ''' chosen, stored in ID and inserted. IsManagedContacts selects how the new number is chosen:
    ''' False draws from a decrementing counter, True takes the table maximum plus one.
    ''' </summary>
    Public Function Set_ContactDetails(Optional ByVal IsManagedContacts As Boolean = False) As Integer

        ' Settings are loaded through the same connection string before any SQL runs; only
        ' UseMasterCounters is consulted, and only on the unmanaged insert path.
        Dim objGlobalSettings As New GlobalSettings
        objGlobalSettings.ConnectionString = strConnectionString
        objGlobalSettings.LoadGlobalSettings()

        Dim strFields As String = ""
        Dim strValues As String = ""
        Dim strSQLString As String
        Dim intNewID As Integer
        Dim intCount As Integer

        Dim myDatabase As New SqlDatabase(strConnectionString)
        Dim dtrPlainRecords As SqlDataReader
        Dim blnUpdate As Boolean = False

        ' Existence test by row count; intNewID receives the count, not an ID, and any count above
        ' zero, including duplicates, selects the update path.
        strSQLString = "SELECT COUNT(*) AS NumRec FROM tbl_Contacts WHERE RecNum = " & intID.ToString
        dtrPlainRecords = myDatabase.ExecuteReader(CommandType.Text, strSQLString)
        If dtrPlainRecords.Read Then

            intNewID = dtrPlainRecords("NumRec")

        End If
        If intNewID <> 0 Then
            blnUpdate = True
        End If

        ' The counting reader is closed here so the later command or reader on the same database
        ' object starts cleanly.
        dtrPlainRecords.Close()

        If blnUpdate = True Then

            ' Single quotes in each value are doubled and the value is wrapped in an N-prefixed
            ' Unicode literal, so "it's" is sent as N'it''s'. LastUpdated uses the invariant
            ' pattern yyyyMMdd HH:mm:ss, an unseparated date followed by 24-hour time, which SQL
            ' Server reads the same regardless of language settings.
            strSQLString = "UPDATE tbl_Contacts Set CID = 0, Title = N'" & Replace(strTitle, "'", "''") _
                & "', FirstName = N'" & Replace(strFirstName, "'", "''") _
                & "', MiddleName = N'" & Replace(strMiddleName, "'", "''") _
                & "', Surname = N'" & Replace(strSurname, "'", "''") _
                & "', KnownAs = N'" & Replace(strKnownAs, "'", "''") _
                & "', JobTitle = N'" & Replace(strJobTitle, "'", "''") _
                & "', Company = N'" & Replace(strCompany, "'", "''") _
                & "', BDivision = N'" & Replace(strDivision, "'", "''") _
                & "', BDepartment = N'" & Replace(strDepartment, "'", "''") _
                & "', BLocation = N'" & Replace(strLocation, "'", "''") _
                & "', BComputerNum = N'" & Replace(strComputerNum, "'", "''") _
                & "', Username = N'" & Replace(strUsername, "'", "''") _
                & "', BPhone = N'" & Replace(strPhone, "'", "''") _
                & "', BFax = N'" & Replace(strFax, "'", "''") _
                & "', BMobile = N'" & Replace(strMobile, "'", "''") _
                & "', BEmail = N'" & Replace(strEmail, "'", "''") _
                & "', tCustom1 = N'" & Replace(strTCustom1, "'", "''") _
                & "', tCustom2 = N'" & Replace(strTCustom2, "'", "''") _
                & "', tCustom3 = N'" & Replace(strTCustom3, "'", "''") _
                & "', LastUpdated = '" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) _
                & "' WHERE RecNum = " & intID.ToString
            ' DateEntered and the columns not listed above keep their stored values on update;
            ' only CID, the name, job, company, business contact, username, text custom and
            ' LastUpdated columns change.
            myDatabase.ExecuteNonQuery(CommandType.Text, strSQLString)

        Else

            ' Unmanaged contacts take numbers from a counter that only goes down, while managed
            ' contacts continue upward from the highest RecNum, so the two kinds occupy separate
            ' ranges of RecNum.
            If IsManagedContacts = False Then
                ' The flag from GlobalSettings chooses between two counter tables; both use the
                ' row with RecID = 1.
                If objGlobalSettings.UseMasterCounters Then
                    strSQLString = "UPDATE tbl_CountersMasterSite SET UnmanagedContacts = UnmanagedContacts - 1 OUTPUT INSERTED.UnmanagedContacts Where RecID=1"
                Else
                    strSQLString = "UPDATE tbl_Counters SET UnmanagedContacts = UnmanagedContacts - 1 OUTPUT INSERTED.UnmanagedContacts Where RecID=1"
                End If
                ' The OUTPUT clause makes the UPDATE return the counter's new value as a result
                ' set, which is why it runs through ExecuteReader rather than ExecuteNonQuery.
                dtrPlainRecords = myDatabase.ExecuteReader(CommandType.Text, strSQLString)
                If dtrPlainRecords.Read Then
                    intCount = dtrPlainRecords("UnmanagedContacts")
                End If
                intID = intCount
                ' The decremented counter is written back to the table it was read from, in one
                ' statement with the read. Each unmanaged insert takes the stored value
                ' minus one, so successive unmanaged
                ' contacts get descending record numbers; if the counter row is missing, intCount
                ' stays 0 and the new contact is numbered 0.
            Else
                ' MAX over an empty table returns one row with NULL, so intCount stays 0 and the
                ' first managed contact gets RecNum 1; with a current maximum of 57 the new
                ' contact gets 58.
                strSQLString = "SELECT MAX(RecNum) As RecNum FROM tbl_Contacts"
                dtrPlainRecords = myDatabase.ExecuteReader(CommandType.Text, strSQLString)
                If dtrPlainRecords.Read Then
                    If Not IsDBNull(dtrPlainRecords("RecNum")) Then
                        intCount = dtrPlainRecords("RecNum")
                    End If
                    ' The aggregate query always returns one row, so this increment runs on every
                    ' managed insert.
                    intCount = intCount + 1
                End If
                intID = intCount
            End If

            ' Closes whichever reader the chosen numbering branch opened.
            dtrPlainRecords.Close()

            ' The insert writes CID as 0 and sets both DateEntered and LastUpdated to the current
            ' time. Home details, web, street address, site, cost centre, notes, status and the
            ' Boolean customs are left to the table's defaults.
            strFields = "(RecNum, CID, Title, FirstName, MiddleName, Surname, KnownAs, JobTitle, " _
                & "Company, BDepartment, BDivision, BLocation, BComputerNum, Username, BPhone, BFax, BMobile, BEmail, " _
                & "tCustom1, tCustom2, tCustom3, " _
                & "DateEntered, LastUpdated)"

            ' Values must stay in the same order as the column list above; each text value uses
            ' the same quote doubling and N prefix as the update.
            strValues = "(" & intID.ToString & ", 0" _
                & ", N'" & Replace(strTitle, "'", "''") _
                & "', N'" & Replace(strFirstName, "'", "''") _
                & "', N'" & Replace(strMiddleName, "'", "''") _
                & "', N'" & Replace(strSurname, "'", "''") _
                & "', N'" & Replace(strKnownAs, "'", "''") _
                & "', N'" & Replace(strJobTitle, "'", "''") _
                & "', N'" & Replace(strCompany, "'", "''") _
                & "', N'" & Replace(strDepartment, "'", "''") _
                & "', N'" & Replace(strDivision, "'", "''") _
                & "', N'" & Replace(strLocation, "'", "''") _
                & "', N'" & Replace(strComputerNum, "'", "''") _
                & "', N'" & Replace(strUsername, "'", "''") _
                & "', N'" & Replace(strPhone, "'", "''") _
                & "', N'" & Replace(strFax, "'", "''") _
                & "', N'" & Replace(strMobile, "'", "''") _
                & "', N'" & Replace(strEmail, "'", "''") _
                & "', N'" & Replace(strTCustom1, "'", "''") _
                & "', N'" & Replace(strTCustom2, "'", "''") _
                & "', N'" & Replace(strTCustom3, "'", "''") _
                & "', '" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) _
                & "', '" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "')"

            strSQLString = "INSERT INTO tbl_Contacts " & strFields & " VALUES " & strValues
            myDatabase.ExecuteNonQuery(CommandType.Text, strSQLString)

        End If

        ' On the update path this reader was already closed after the count, so clearing it here
        ' needs no further close.
        dtrPlainRecords = Nothing
        myDatabase = Nothing

        ' Returns the key of the row just written, which on an unmanaged insert is the decremented
        ' counter value and can be zero or negative.
        Return intID

    End Function

End Class
