Option Strict On
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common

''' <summary>
''' Holds one contact row of tbl_ClientAccess in private fields, each exposed through a plain
''' property. Get_ContactDetails fills the fields from the row whose RecNum equals ID.
''' Set_ContactDetails writes them back, either updating that row or inserting a new one under a
''' freshly drawn key. ConnectionString and ID must be set before calling either method, because
''' both read those two fields directly.
''' </summary>
Public Class VersaCATContacts

    ''' <summary>
    ''' Each method builds a new SqlDatabase from this value on every call, so changing it between
    ''' calls points later loads and saves at a different database.
    ''' </summary>
    Private strConnectionString As String	'Stores DB connection string
    ''' <summary>
    ''' Key matched against the RecNum column. Set_ContactDetails overwrites it with a counter value
    ''' when no row with this key exists, and returns the resulting key.
    ''' </summary>
    Private intID As Integer
    ''' <summary>
    ''' Written unquoted into SQL as an integer. On load, a zero or null CID is treated as "none"
    ''' and leaves TextCID empty.
    ''' </summary>
    Private intCID As Integer
    ''' <summary>
    ''' Filled only by Get_ContactDetails. Set_ContactDetails never writes this field; an insert
    ''' stores the current time instead.
    ''' </summary>
    Private datDateEntered As Date
    ''' <summary>
    ''' Also load-only. Every save stamps the LastUpdated column with the current time rather than
    ''' this value.
    ''' </summary>
    Private datLastUpdated As Date
    Private strUsername As String
    Private strPassword As String
    ''' <summary>
    ''' Text form of intCID, derived on load. Set_ContactDetails ignores it, so only CID reaches the
    ''' database.
    ''' </summary>
    Private strTextCID As String
    Private strTitle As String
    ''' <summary>
    ''' Built by Get_ContactDetails from the name parts and never written to the database.
    ''' </summary>
    Private strFullName As String
    Private strFirstName As String
    Private strMiddleName As String
    Private strSurname As String
    ''' <summary>
    ''' If the stored value is blank, Get_ContactDetails replaces it with the first name. A later
    ''' Set_ContactDetails then saves the first name into the KnownAs column.
    ''' </summary>
    Private strKnownAs As String
    Private strJobTitle As String
    Private strCompany As String
    Private strSite As String
    Private strCostCentre As String
    Private strEmployeeNumber As String
    ''' <summary>
    ''' BOrg1 to BOrg4 map to columns of the same names.
    ''' </summary>
    Private strBOrg1 As String
    Private strBOrg2 As String
    Private strBOrg3 As String
    Private strBOrg4 As String
    ''' <summary>
    ''' Maps to the BComputerNum column.
    ''' </summary>
    Private strComputerNum As String
    ''' <summary>
    ''' Phone to Zip map to the B-prefixed columns, for example strPhone to BPhone.
    ''' </summary>
    Private strPhone As String
    Private strFax As String
    Private strMobile As String
    Private strEmail As String
    Private strWeb As String
    Private strStreet As String
    Private strCity As String
    Private strState As String
    Private strCountry As String
    Private strZip As String
    ''' <summary>
    ''' The Home fields map to the H-prefixed columns, for example strHomePhone to HPhone.
    ''' </summary>
    Private strHomePhone As String
    Private strHomeFax As String
    Private strHomeMobile As String
    Private strHomeEmail As String
    Private strHomeWeb As String
    Private strHomeStreet As String
    Private strHomeCity As String
    Private strHomeState As String
    Private strHomeCountry As String
    Private strHomeZip As String
    Private strNotes As String
    Private strTCustom1 As String
    Private strTCustom2 As String
    Private strTCustom3 As String
    ''' <summary>
    ''' The four Boolean fields are stored as "1" or "0" through DBBoolean, and a null column loads
    ''' as False.
    ''' </summary>
    Private blnStatus As Boolean
    Private blnBCustom1 As Boolean
    Private blnBCustom2 As Boolean
    Private blnBCustom3 As Boolean

    ''' <summary>
    ''' Only stores the string; no connection is opened until a method runs.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return strConnectionString
        End Get
        Set(value As String)
            strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this has no effect on the database, because saves do not write DateEntered.
    ''' </summary>
    Public Property DateEntered As Date
        Get
            Return datDateEntered
        End Get
        Set(value As Date)
            datDateEntered = value
        End Set
    End Property

    ''' <summary>
    ''' A value set here is not saved. Set_ContactDetails always writes the current time to
    ''' LastUpdated.
    ''' </summary>
    Public Property LastUpdated As Date
        Get
            Return datLastUpdated
        End Get
        Set(value As Date)
            datLastUpdated = value
        End Set
    End Property

    Public Property Status As Boolean
        Get
            Return blnStatus
        End Get
        Set(value As Boolean)
            blnStatus = value
        End Set
    End Property

    Public Property BCustom1 As Boolean
        Get
            Return blnBCustom1
        End Get
        Set(value As Boolean)
            blnBCustom1 = value
        End Set
    End Property

    Public Property BCustom2 As Boolean
        Get
            Return blnBCustom2
        End Get
        Set(value As Boolean)
            blnBCustom2 = value
        End Set
    End Property

    Public Property BCustom3 As Boolean
        Get
            Return blnBCustom3
        End Get
        Set(value As Boolean)
            blnBCustom3 = value
        End Set
    End Property

    Public Property TCustom1 As String
        Get
            Return strTCustom1
        End Get
        Set(value As String)
            strTCustom1 = value
        End Set
    End Property

    Public Property TCustom2 As String
        Get
            Return strTCustom2
        End Get
        Set(value As String)
            strTCustom2 = value
        End Set
    End Property

    Public Property TCustom3 As String
        Get
            Return strTCustom3
        End Get
        Set(value As String)
            strTCustom3 = value
        End Set
    End Property

    Public Property Username As String
        Get
            Return strUsername
        End Get
        Set(value As String)
            strUsername = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return strPassword
        End Get
        Set(value As String)
            strPassword = value
        End Set
    End Property

    Public Property Notes As String
        Get
            Return strNotes
        End Get
        Set(value As String)
            strNotes = value
        End Set
    End Property

    Public Property Email As String
        Get
            Return strEmail
        End Get
        Set(value As String)
            strEmail = value
        End Set
    End Property

    Public Property Fax As String
        Get
            Return strFax
        End Get
        Set(value As String)
            strFax = value
        End Set
    End Property

    Public Property Mobile As String
        Get
            Return strMobile
        End Get
        Set(value As String)
            strMobile = value
        End Set
    End Property

    Public Property Phone As String
        Get
            Return strPhone
        End Get
        Set(value As String)
            strPhone = value
        End Set
    End Property

    Public Property Web As String
        Get
            Return strWeb
        End Get
        Set(value As String)
            strWeb = value
        End Set
    End Property

    Public Property HomeEmail As String
        Get
            Return strHomeEmail
        End Get
        Set(value As String)
            strHomeEmail = value
        End Set
    End Property

    Public Property HomeFax As String
        Get
            Return strHomeFax
        End Get
        Set(value As String)
            strHomeFax = value
        End Set
    End Property

    Public Property HomeMobile As String
        Get
            Return strHomeMobile
        End Get
        Set(value As String)
            strHomeMobile = value
        End Set
    End Property

    Public Property HomePhone As String
        Get
            Return strHomePhone
        End Get
        Set(value As String)
            strHomePhone = value
        End Set
    End Property

    Public Property HomeWeb As String
        Get
            Return strHomeWeb
        End Get
        Set(value As String)
            strHomeWeb = value
        End Set
    End Property

    Public Property Title As String
        Get
            Return strTitle
        End Get
        Set(value As String)
            strTitle = value
        End Set
    End Property

    ''' <summary>
    ''' A value set here is lost on the next Get_ContactDetails and is never saved.
    ''' </summary>
    Public Property FullName As String
        Get
            Return strFullName
        End Get
        Set(value As String)
            strFullName = value
        End Set
    End Property

    Public Property FirstName As String
        Get
            Return strFirstName
        End Get
        Set(value As String)
            strFirstName = value
        End Set
    End Property

    Public Property MiddleName As String
        Get
            Return strMiddleName
        End Get
        Set(value As String)
            strMiddleName = value
        End Set
    End Property

    Public Property Surname As String
        Get
            Return strSurname
        End Get
        Set(value As String)
            strSurname = value
        End Set
    End Property

    Public Property KnownAs As String
        Get
            Return strKnownAs
        End Get
        Set(value As String)
            strKnownAs = value
        End Set
    End Property

    Public Property JobTitle As String
        Get
            Return strJobTitle
        End Get
        Set(value As String)
            strJobTitle = value
        End Set
    End Property

    Public Property Company As String
        Get
            Return strCompany
        End Get
        Set(value As String)
            strCompany = value
        End Set
    End Property

    Public Property Site As String
        Get
            Return strSite
        End Get
        Set(value As String)
            strSite = value
        End Set
    End Property

    Public Property CostCentre As String
        Get
            Return strCostCentre
        End Get
        Set(value As String)
            strCostCentre = value
        End Set
    End Property

    Public Property EmployeeNumber As String
        Get
            Return strEmployeeNumber
        End Get
        Set(value As String)
            strEmployeeNumber = value
        End Set
    End Property

    Public Property BOrg1 As String
        Get
            Return strBOrg1
        End Get
        Set(value As String)
            strBOrg1 = value
        End Set
    End Property

    Public Property BOrg2 As String
        Get
            Return strBOrg2
        End Get
        Set(value As String)
            strBOrg2 = value
        End Set
    End Property

    Public Property BOrg3 As String
        Get
            Return strBOrg3
        End Get
        Set(value As String)
            strBOrg3 = value
        End Set
    End Property

    Public Property BOrg4 As String
        Get
            Return strBOrg4
        End Get
        Set(value As String)
            strBOrg4 = value
        End Set
    End Property

    Public Property ComputerNum As String
        Get
            Return strComputerNum
        End Get
        Set(value As String)
            strComputerNum = value
        End Set
    End Property

    Public Property Street As String
        Get
            Return strStreet
        End Get
        Set(value As String)
            strStreet = value
        End Set
    End Property

    Public Property City As String
        Get
            Return strCity
        End Get
        Set(value As String)
            strCity = value
        End Set
    End Property

    Public Property State As String
        Get
            Return strState
        End Get
        Set(value As String)
            strState = value
        End Set
    End Property

    Public Property Zip As String
        Get
            Return strZip
        End Get
        Set(value As String)
            strZip = value
        End Set
    End Property

    Public Property Country As String
        Get
            Return strCountry
        End Get
        Set(value As String)
            strCountry = value
        End Set
    End Property

    Public Property HomeStreet As String
        Get
            Return strHomeStreet
        End Get
        Set(value As String)
            strHomeStreet = value
        End Set
    End Property

    Public Property HomeCity As String
        Get
            Return strHomeCity
        End Get
        Set(value As String)
            strHomeCity = value
        End Set
    End Property

    Public Property HomeState As String
        Get
            Return strHomeState
        End Get
        Set(value As String)
            strHomeState = value
        End Set
    End Property

    Public Property HomeZip As String
        Get
            Return strHomeZip
        End Get
        Set(value As String)
            strHomeZip = value
        End Set
    End Property

    Public Property HomeCountry As String
        Get
            Return strHomeCountry
        End Get
        Set(value As String)
            strHomeCountry = value
        End Set
    End Property

    ''' <summary>
    ''' Set this before calling Get_ContactDetails or Set_ContactDetails. After a save that inserts,
    ''' it holds the new key.
    ''' </summary>
    Public Property ID As Integer
        Get
            Return intID
        End Get
        Set(value As Integer)
            intID = value
        End Set
    End Property

    ''' <summary>
    ''' CID is the value actually saved. TextCID is not updated when this changes.
    ''' </summary>
    Public Property CID As Integer
        Get
            Return intCID
        End Get
        Set(value As Integer)
            intCID = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not change CID; the two fall out of step until the next load.
    ''' </summary>
    Public Property TextCID As String
        Get
            Return strTextCID
        End Get
        Set(value As String)
            strTextCID = value
        End Set
    End Property

#Region "METHODS"

    ''' <summary>
    ''' Returns True and refreshes every field when a row with RecNum equal to ID exists. Otherwise
    ''' it returns False and leaves all fields as they were. For example, ID 42 produces the clause
    ''' "WHERE RecNum = 42". Null columns become "", False or Nothing, so the string properties hold
    ''' no Nothing after a successful load.
    ''' </summary>
    Public Function Get_ContactDetails() As Boolean

        Dim db As Database
        ' A fresh database object per call, so no connection state is kept between calls.
        db = New SqlDatabase(strConnectionString)
        Dim blnFound As Boolean = False
        Dim objDataRdr As SqlDataReader
        Dim strSQL As String

        ' Every column read by name below must appear in this list. Adding a field means changing
        ' both places, or the reader throws on the missing column.
        strSQL = "SELECT CID, DateEntered, LastUpdated, Username, Password, Title, FirstName, MiddleName, Surname, KnownAs, JobTitle, Company, Site, CostCentre, EmployeeNumber, BOrg1, BOrg2, BOrg3, BOrg4, BComputerNum, BPhone, BFax, BMobile, BEmail, BWeb, BStreet, BCity, BState, BZip, BCountry, HPhone, HFax, HMobile, HEmail, HWeb, HStreet, HCity, HState, HZip, HCountry, Notes, Status, bCustom1, bCustom2, bCustom3, tCustom1, tCustom2, tCustom3 FROM tbl_ClientAccess WHERE RecNum = " & intID.ToString

        ' The cast assumes SqlDatabase hands back a SqlDataReader; any other reader type would
        ' raise an InvalidCastException here.
        objDataRdr = DirectCast(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        ' Only the first returned row is read. Any further rows with the same RecNum are ignored.
        If objDataRdr.Read Then
            blnFound = True
            ' A null CID and a CID of 0 both end with intCID 0 and TextCID "". CID 17 gives
            ' TextCID "17".
            If Not IsDBNull(objDataRdr("CID")) Then
                intCID = CInt(objDataRdr("CID"))
                strTextCID = intCID.ToString
                If intCID = 0 Then
                    strTextCID = ""
                End If
            Else
                intCID = 0
                strTextCID = ""
            End If

            ' Assigning Nothing to a Date gives Date.MinValue, so callers see that value rather
            ' than a null for a missing date.
            If Not IsDBNull(objDataRdr("DateEntered")) Then
                datDateEntered = CDate(objDataRdr("DateEntered"))
            Else
                datDateEntered = Nothing
            End If

            If Not IsDBNull(objDataRdr("LastUpdated")) Then
                datLastUpdated = CDate(objDataRdr("LastUpdated"))
            Else
                datLastUpdated = Nothing
            End If

            ' Each text column follows the same pattern: DBNull becomes "", otherwise the value is
            ' converted with CStr.
            If Not IsDBNull(objDataRdr("Username")) Then
                strUsername = CStr(objDataRdr("Username"))
            Else
                strUsername = ""
            End If

            If Not IsDBNull(objDataRdr("Password")) Then
                strPassword = CStr(objDataRdr("Password"))
            Else
                strPassword = ""
            End If

            If Not IsDBNull(objDataRdr("Title")) Then
                strTitle = CStr(objDataRdr("Title"))
            Else
                strTitle = ""
            End If

            If Not IsDBNull(objDataRdr("FirstName")) Then
                strFirstName = CStr(objDataRdr("FirstName"))
            Else
                strFirstName = ""
            End If

            If Not IsDBNull(objDataRdr("MiddleName")) Then
                strMiddleName = CStr(objDataRdr("MiddleName"))
            Else
                strMiddleName = ""
            End If

            If Not IsDBNull(objDataRdr("Surname")) Then
                strSurname = CStr(objDataRdr("Surname"))
            Else
                strSurname = ""
            End If

            If Not IsDBNull(objDataRdr("KnownAs")) Then
                strKnownAs = CStr(objDataRdr("KnownAs"))
            Else
                strKnownAs = ""
            End If

            ' Reset first so that a previous load's name does not carry over. It is rebuilt from
            ' Title, then KnownAs or else FirstName, then MiddleName, then Surname, joined by
            ' single spaces and skipping blanks.
            strFullName = ""

            ' Title is always the first part when present.
            If strTitle <> "" Then strFullName = strTitle

            ' KnownAs takes precedence over FirstName, so only one of them appears. For example,
            ' Title "Dr", KnownAs "Sam", FirstName "Samuel" and Surname "Smith" gives "Dr Sam
            ' Smith".
            If strKnownAs <> "" Then
                If strFullName <> "" Then
                    strFullName &= " " & strKnownAs
                Else
                    strFullName = strKnownAs
                End If
            Else
                ' Used only when KnownAs is blank. Title "Dr", FirstName "Samuel", blank middle
                ' name and Surname "Smith" gives "Dr Samuel Smith".
                If strFirstName <> "" Then
                    If strFullName <> "" Then
                        strFullName &= " " & strFirstName
                    Else
                        strFullName = strFirstName
                    End If
                End If
            End If

            ' Each following part checks for an empty result, so no leading space appears when
            ' earlier parts were blank. MiddleName alone gives just that name.
            If strMiddleName <> "" Then
                If strFullName <> "" Then
                    strFullName &= " " & strMiddleName
                Else
                    strFullName = strMiddleName
                End If
            End If

            ' With every name part blank, FullName stays "".
            If strSurname <> "" Then
                If strFullName <> "" Then
                    strFullName &= " " & strSurname
                Else
                    strFullName = strSurname
                End If
            End If

            ' This runs after FullName is built and only copies the first name. KnownAs stays
            ' blank only when FirstName is blank too.
            If strKnownAs = "" Then
                strKnownAs = strFirstName
            End If

            ' The remaining columns need no particular order; each is read by name and mapped to
            ' its own field.
            If Not IsDBNull(objDataRdr("Company")) Then
                strCompany = CStr(objDataRdr("Company"))
            Else
                strCompany = ""
            End If

            If Not IsDBNull(objDataRdr("Site")) Then
                strSite = CStr(objDataRdr("Site"))
            Else
                strSite = ""
            End If

            If Not IsDBNull(objDataRdr("CostCentre")) Then
                strCostCentre = CStr(objDataRdr("CostCentre"))
            Else
                strCostCentre = ""
            End If

            If Not IsDBNull(objDataRdr("EmployeeNumber")) Then
                strEmployeeNumber = CStr(objDataRdr("EmployeeNumber"))
            Else
                strEmployeeNumber = ""
            End If

            If Not IsDBNull(objDataRdr("JobTitle")) Then
                strJobTitle = CStr(objDataRdr("JobTitle"))
            Else
                strJobTitle = ""
            End If

            If Not IsDBNull(objDataRdr("BOrg1")) Then
                strBOrg1 = CStr(objDataRdr("BOrg1"))
            Else
                strBOrg1 = ""
            End If

            If Not IsDBNull(objDataRdr("BOrg2")) Then
                strBOrg2 = CStr(objDataRdr("BOrg2"))
            Else
                strBOrg2 = ""
            End If

            If Not IsDBNull(objDataRdr("BOrg3")) Then
                strBOrg3 = CStr(objDataRdr("BOrg3"))
            Else
                strBOrg3 = ""
            End If

            If Not IsDBNull(objDataRdr("BOrg4")) Then
                strBOrg4 = CStr(objDataRdr("BOrg4"))
            Else
                strBOrg4 = ""
            End If

            ' BComputerNum is the one business column whose field drops the B prefix without a
            ' matching property name.
            If Not IsDBNull(objDataRdr("BComputerNum")) Then
                strComputerNum = CStr(objDataRdr("BComputerNum"))
            Else
                strComputerNum = ""
            End If

            ' The B-prefixed columns load into the business contact fields.
            If Not IsDBNull(objDataRdr("BPhone")) Then
                strPhone = CStr(objDataRdr("BPhone"))
            Else
                strPhone = ""
            End If

            If Not IsDBNull(objDataRdr("BFax")) Then
                strFax = CStr(objDataRdr("BFax"))
            Else
                strFax = ""
            End If

            If Not IsDBNull(objDataRdr("BMobile")) Then
                strMobile = CStr(objDataRdr("BMobile"))
            Else
                strMobile = ""
            End If

            If Not IsDBNull(objDataRdr("BEmail")) Then
                strEmail = CStr(objDataRdr("BEmail"))
            Else
                strEmail = ""
            End If

            If Not IsDBNull(objDataRdr("BWeb")) Then
                strWeb = CStr(objDataRdr("BWeb"))
            Else
                strWeb = ""
            End If

            If Not IsDBNull(objDataRdr("BStreet")) Then
                strStreet = CStr(objDataRdr("BStreet"))
            Else
                strStreet = ""
            End If

            If Not IsDBNull(objDataRdr("BCity")) Then
                strCity = CStr(objDataRdr("BCity"))
            Else
                strCity = ""
            End If

            If Not IsDBNull(objDataRdr("BState")) Then
                strState = CStr(objDataRdr("BState"))
            Else
                strState = ""
            End If

            If Not IsDBNull(objDataRdr("BZip")) Then
                strZip = CStr(objDataRdr("BZip"))
            Else
                strZip = ""
            End If

            If Not IsDBNull(objDataRdr("BCountry")) Then
                strCountry = CStr(objDataRdr("BCountry"))
            Else
                strCountry = ""
            End If

            ' The H-prefixed columns load into the Home fields.
            If Not IsDBNull(objDataRdr("HPhone")) Then
                strHomePhone = CStr(objDataRdr("HPhone"))
            Else
                strHomePhone = ""
            End If

            If Not IsDBNull(objDataRdr("HFax")) Then
                strHomeFax = CStr(objDataRdr("HFax"))
            Else
                strHomeFax = ""
            End If

            If Not IsDBNull(objDataRdr("HMobile")) Then
                strHomeMobile = CStr(objDataRdr("HMobile"))
            Else
                strHomeMobile = ""
            End If

            If Not IsDBNull(objDataRdr("HEmail")) Then
                strHomeEmail = CStr(objDataRdr("HEmail"))
            Else
                strHomeEmail = ""
            End If

            If Not IsDBNull(objDataRdr("HWeb")) Then
                strHomeWeb = CStr(objDataRdr("HWeb"))
            Else
                strHomeWeb = ""
            End If

            If Not IsDBNull(objDataRdr("HStreet")) Then
                strHomeStreet = CStr(objDataRdr("HStreet"))
            Else
                strHomeStreet = ""
            End If

            If Not IsDBNull(objDataRdr("HCity")) Then
                strHomeCity = CStr(objDataRdr("HCity"))
            Else
                strHomeCity = ""
            End If

            If Not IsDBNull(objDataRdr("HState")) Then
                strHomeState = CStr(objDataRdr("HState"))
            Else
                strHomeState = ""
            End If

            If Not IsDBNull(objDataRdr("HZip")) Then
                strHomeZip = CStr(objDataRdr("HZip"))
            Else
                strHomeZip = ""
            End If

            If Not IsDBNull(objDataRdr("HCountry")) Then
                strHomeCountry = CStr(objDataRdr("HCountry"))
            Else
                strHomeCountry = ""
            End If

            If Not IsDBNull(objDataRdr("Notes")) Then
                strNotes = CStr(objDataRdr("Notes"))
            Else
                strNotes = ""
            End If

            ' CBool turns the bit column into a Boolean. A null Status counts as False.
            If Not IsDBNull(objDataRdr("Status")) Then
                blnStatus = CBool(objDataRdr("Status"))
            Else
                blnStatus = False
            End If

            ' The bCustom columns follow the same null-to-False rule.
            If Not IsDBNull(objDataRdr("bCustom1")) Then
                blnBCustom1 = CBool(objDataRdr("bCustom1"))
            Else
                blnBCustom1 = False
            End If

            If Not IsDBNull(objDataRdr("bCustom2")) Then
                blnBCustom2 = CBool(objDataRdr("bCustom2"))
            Else
                blnBCustom2 = False
            End If

            If Not IsDBNull(objDataRdr("bCustom3")) Then
                blnBCustom3 = CBool(objDataRdr("bCustom3"))
            Else
                blnBCustom3 = False
            End If

            ' The tCustom columns follow the same null-to-"" rule as the other text columns.
            If Not IsDBNull(objDataRdr("tCustom1")) Then
                strTCustom1 = CStr(objDataRdr("tCustom1"))
            Else
                strTCustom1 = ""
            End If

            If Not IsDBNull(objDataRdr("tCustom2")) Then
                strTCustom2 = CStr(objDataRdr("tCustom2"))
            Else
                strTCustom2 = ""
            End If

            If Not IsDBNull(objDataRdr("tCustom3")) Then
                strTCustom3 = CStr(objDataRdr("tCustom3"))
            Else
                strTCustom3 = ""
            End If

        End If
        ' The reader is closed on both the found and not-found paths before the result is
        ' returned.
        objDataRdr.Close()
        objDataRdr = Nothing
        ' True only when the SELECT returned at least one row.
        Return blnFound

    End Function

    ''' <summary>
    ''' Counts the rows whose RecNum equals ID. If there are any, it updates them; if not, it draws
    ''' a new key from tbl_Counters and inserts a row. It returns intID, which is unchanged after an
    ''' update and holds the new key after an insert. TextCID, FullName and the two Date fields are
    ''' not written from the object.
    ''' </summary>
    Public Function Set_ContactDetails() As Integer

        Dim db As Database
        Dim objDataRdr As SqlDataReader
        Dim strSQL As String
        Dim intCounter As Integer
        Dim strFieldList As String = ""
        Dim strValueList As String = ""
        Dim intRecordCount As Integer

        db = New SqlDatabase(strConnectionString)

        'Check if Record exists
        Dim blnExists As Boolean = False

        ' COUNT(*) returns exactly one row even when nothing matches, so the check below reads 0
        ' rather than finding no row.
        strSQL = "SELECT COUNT(*) AS NumRec FROM tbl_ClientAccess WHERE RecNum = " & intID.ToString
        objDataRdr = DirectCast(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        ' intRecordCount starts at 0, so a failed Read counts as "not found" and leads to an
        ' insert.
        If objDataRdr.Read Then
            intRecordCount = CInt(objDataRdr("NumRec"))
        End If

        ' Any count above zero means update. Since the UPDATE filters on RecNum alone, every row
        ' sharing that key would be changed.
        If intRecordCount <> 0 Then blnExists = True
        ' Closed before the next command runs on the same database object.
        objDataRdr.Close()

        ' In the UPDATE, each text value is wrapped as N'...' with single quotes doubled, so
        ' O'Neil is sent as N'O''Neil'. CID and the DBBoolean results go in unquoted. LastUpdated
        ' gets Now in invariant-culture "yyyyMMdd HH:mm:ss" form, a layout SQL Server reads the
        ' same regardless of its date-order setting. DateEntered and RecNum are left unchanged.
        If blnExists Then
            'EXISTS ALREADY
            strSQL = "UPDATE tbl_ClientAccess Set CID = " & intCID.ToString & ", " & _
            "Title = N'" & Replace(strTitle, "'", "''") & "', " & _
            "FirstName = N'" & Replace(strFirstName, "'", "''") & "', " & _
            "MiddleName = N'" & Replace(strMiddleName, "'", "''") & "', " & _
            "Surname = N'" & Replace(strSurname, "'", "''") & "', " & _
            "KnownAs = N'" & Replace(strKnownAs, "'", "''") & "', " & _
            "JobTitle = N'" & Replace(strJobTitle, "'", "''") & "', " & _
            "Company = N'" & Replace(strCompany, "'", "''") & "', " & _
            "Site = N'" & Replace(strSite, "'", "''") & "', " & _
            "CostCentre = N'" & Replace(strCostCentre, "'", "''") & "', " & _
            "EmployeeNumber = N'" & Replace(strEmployeeNumber, "'", "''") & "', " & _
            "BOrg1 = N'" & Replace(strBOrg1, "'", "''") & "', " & _
            "BOrg2 = N'" & Replace(strBOrg2, "'", "''") & "', " & _
            "BOrg3 = N'" & Replace(strBOrg3, "'", "''") & "', " & _
            "BOrg4 = N'" & Replace(strBOrg4, "'", "''") & "', " & _
            "BComputerNum = N'" & Replace(strComputerNum, "'", "''") & "', " & _
            "Username = N'" & Replace(strUsername, "'", "''") & "', " & _
            "Password = N'" & Replace(strPassword, "'", "''") & "', " & _
            "BPhone = N'" & Replace(strPhone, "'", "''") & "', " & _
            "BFax = N'" & Replace(strFax, "'", "''") & "', " & _
            "BMobile = N'" & Replace(strMobile, "'", "''") & "', " & _
            "BEmail = N'" & Replace(strEmail, "'", "''") & "', " & _
            "BWeb = N'" & Replace(strWeb, "'", "''") & "', " & _
            "BStreet = N'" & Replace(strStreet, "'", "''") & "', " & _
            "BCity = N'" & Replace(strCity, "'", "''") & "', " & _
            "BState = N'" & Replace(strState, "'", "''") & "', " & _
            "BZip = N'" & Replace(strZip, "'", "''") & "', " & _
            "BCountry = N'" & Replace(strCountry, "'", "''") & "', " & _
            "HPhone = N'" & Replace(strHomePhone, "'", "''") & "', " & _
            "HFax = N'" & Replace(strHomeFax, "'", "''") & "', " & _
            "HMobile = N'" & Replace(strHomeMobile, "'", "''") & "', " & _
            "HEmail = N'" & Replace(strHomeEmail, "'", "''") & "', " & _
            "HWeb = N'" & Replace(strHomeWeb, "'", "''") & "', " & _
            "HStreet = N'" & Replace(strHomeStreet, "'", "''") & "', " & _
            "HCity = N'" & Replace(strHomeCity, "'", "''") & "', " & _
            "HState = N'" & Replace(strHomeState, "'", "''") & "', " & _
            "HZip = N'" & Replace(strHomeZip, "'", "''") & "', " & _
            "HCountry = N'" & Replace(strHomeCountry, "'", "''") & "', " & _
            "Notes = N'" & Replace(strNotes, "'", "''") & "', " & _
            "Status = " & DBBoolean(blnStatus) & ", " & _
            "bCustom1 = " & DBBoolean(blnBCustom1) & ", bCustom2 = " & DBBoolean(blnBCustom2) & ", bCustom3 = " & DBBoolean(blnBCustom3) & ", " & _
            "tCustom1 = N'" & Replace(strTCustom1, "'", "''") & "', tCustom2 = N'" & Replace(strTCustom2, "'", "''") & "', tCustom3 = N'" & Replace(strTCustom3, "'", "''") & "', " & _
            "LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' " & _
            "WHERE RecNum = " & intID.ToString

            ' The number of affected rows is not checked, so an update that changes nothing still
            ' returns the same ID.
            db.ExecuteNonQuery(CommandType.Text, strSQL)

            'End UPDATE
        Else
            'ADD NEW
            strSQL = "UPDATE tbl_Counters SET UnmanagedContacts = UnmanagedContacts - 1 OUTPUT INSERTED.UnmanagedContacts WHERE RecID=1"

            ' Decrements UnmanagedContacts in the tbl_Counters row with RecID 1 and returns the
            ' new value through OUTPUT INSERTED in the same statement. A counter of 100 becomes
            ' 99, and 99 is used as the new key. Because the change and the read form a single
            ' statement, two saves running at once each receive a different value.
            objDataRdr = DirectCast(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
            ' If no counter row with RecID 1 exists, Read fails, intCounter keeps its default 0,
            ' and the insert uses RecNum 0.
            If objDataRdr.Read Then
                intCounter = CInt(objDataRdr("UnmanagedContacts"))
            End If
            ' The caller's ID is replaced here. It was not found in the table, and the drawn value
            ' becomes both the inserted RecNum and the return value.
            intID = intCounter
            objDataRdr.Close()

            ' The columns are matched to strValueList purely by position, so adding or reordering
            ' a column means editing both strings in the same order.
            strFieldList = "(RecNum, CID, Title, FirstName, MiddleName, Surname, KnownAs, JobTitle, Company, Site, CostCentre, EmployeeNumber, BOrg1, BOrg2, BOrg3, BOrg4, BComputerNum, Username, Password, BPhone, BFax, BMobile, BEmail, BWeb, BStreet, BCity, BState, BZip, BCountry, HPhone, HFax, HMobile, HEmail, HWeb, HStreet, HCity, HState, HZip, HCountry, Notes, Status, bCustom1, bCustom2, bCustom3, tCustom1, tCustom2, tCustom3, DateEntered, LastUpdated)"

            ' The values follow the field list order exactly, using the same quoting as the
            ' UPDATE. DateEntered and LastUpdated each call Now separately, so the two can differ
            ' by a second if a second boundary falls between the calls.
            strValueList = "(" & (intID).ToString & _
            ", " & intCID.ToString & _
            ", N'" & Replace(strTitle, "'", "''") & "', " & _
            "N'" & Replace(strFirstName, "'", "''") & "', " & _
            "N'" & Replace(strMiddleName, "'", "''") & "', " & _
            "N'" & Replace(strSurname, "'", "''") & "', " & _
            "N'" & Replace(strKnownAs, "'", "''") & "', " & _
            "N'" & Replace(strJobTitle, "'", "''") & "', " & _
            "N'" & Replace(strCompany, "'", "''") & "', " & _
            "N'" & Replace(strSite, "'", "''") & "', " & _
            "N'" & Replace(strCostCentre, "'", "''") & "', " & _
            "N'" & Replace(strEmployeeNumber, "'", "''") & "', " & _
            "N'" & Replace(strBOrg1, "'", "''") & "', " & _
            "N'" & Replace(strBOrg2, "'", "''") & "', " & _
            "N'" & Replace(strBOrg3, "'", "''") & "', " & _
            "N'" & Replace(strBOrg4, "'", "''") & "', " & _
            "N'" & Replace(strComputerNum, "'", "''") & "', " & _
            "N'" & Replace(strUsername, "'", "''") & "', " & _
            "N'" & Replace(strPassword, "'", "''") & "', " & _
            "N'" & Replace(strPhone, "'", "''") & "', " & _
            "N'" & Replace(strFax, "'", "''") & "', " & _
            "N'" & Replace(strMobile, "'", "''") & "', " & _
            "N'" & Replace(strEmail, "'", "''") & "', " & _
            "N'" & Replace(strWeb, "'", "''") & "', " & _
            "N'" & Replace(strStreet, "'", "''") & "', " & _
            "N'" & Replace(strCity, "'", "''") & "', " & _
            "N'" & Replace(strState, "'", "''") & "', " & _
            "N'" & Replace(strZip, "'", "''") & "', " & _
            "N'" & Replace(strCountry, "'", "''") & "', " & _
            "N'" & Replace(strHomePhone, "'", "''") & "', " & _
            "N'" & Replace(strHomeFax, "'", "''") & "', " & _
            "N'" & Replace(strHomeMobile, "'", "''") & "', " & _
            "N'" & Replace(strHomeEmail, "'", "''") & "', " & _
            "N'" & Replace(strHomeWeb, "'", "''") & "', " & _
            "N'" & Replace(strHomeStreet, "'", "''") & "', " & _
            "N'" & Replace(strHomeCity, "'", "''") & "', " & _
            "N'" & Replace(strHomeState, "'", "''") & "', " & _
            "N'" & Replace(strHomeZip, "'", "''") & "', " & _
            "N'" & Replace(strHomeCountry, "'", "''") & "', " & _
            "N'" & Replace(strNotes, "'", "''") & "', " & _
            DBBoolean(blnStatus) & ", " & _
            DBBoolean(blnBCustom1) & ", " & DBBoolean(blnBCustom2) & ", " & DBBoolean(blnBCustom3) & ", " & _
            "N'" & Replace(strTCustom1, "'", "''") & "', N'" & Replace(strTCustom2, "'", "''") & "', N'" & Replace(strTCustom3, "'", "''") & "'" & _
            ", '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & _
            "', '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "')"

            ' Joins the column list and the value list into one INSERT statement.
            strSQL = "INSERT INTO tbl_ClientAccess " & _
            strFieldList & " VALUES " & strValueList

            ' Runs the insert. Its result is not checked, so intID is returned even if nothing was
            ' added.
            db.ExecuteNonQuery(CommandType.Text, strSQL)
            'End ADD NEW
        End If
        ' Releases the references. The reader was already closed on both branches.
        objDataRdr = Nothing
        db = Nothing
        ' Existing rows return the ID they were saved under; new rows return the value taken from
        ' the counter.
        Return intID
    End Function

    ''' <summary>
    ''' Maps True to "1" and False to "0". Both SQL statements place the result unquoted into the
    ''' bit columns Status and bCustom1 to bCustom3.
    ''' </summary>
    Public Function DBBoolean(ByVal blnIn As Boolean) As String
        'PURPOSE: Convert Boolean values to DB Boolean values
        If blnIn = True Then
            Return "1"
        Else
            Return "0"
        End If
    End Function

#End Region

End Class
