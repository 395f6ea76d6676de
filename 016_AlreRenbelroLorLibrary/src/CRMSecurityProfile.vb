' Holds one security profile's permission flags and reads and writes them, along with
' record-to-profile links and user-to-profile links, in SQL Server through Enterprise Library's
' SqlDatabase. Each method builds its own SqlDatabase from ConnectionString, so that property must
' be set first. Methods keyed on a profile or a user read SecProfileID or UserID from the instance
' rather than from arguments. Get_Profile fills the flags from one profile row and Set_Profile
' writes them back, while UserInSecurityGroup merges flags from several profiles by OR. The
' record-link methods rebuild or list the profiles attached to a record, and the two Check methods
' answer per-record private-access questions entirely in SQL.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

Public Class CRMSecurityProfile

#Region "Declare Variables"

    ''' <summary>
    ''' Connection string handed to every new SqlDatabase created by the methods below.
    ''' </summary>
    Private strConnectionString As String

    ''' <summary>
    ''' Key for the user queries in UserHasSecurityGroup, UserInSecurityGroup and both Check
    ''' methods, so it must be set before any of them is called.
    ''' </summary>
    Private _intUserID As Integer
    ''' <summary>
    ''' Key for Get_Profile and Set_Profile, written into their SQL text as a number.
    ''' </summary>
    Private _intSecProfileID As Integer
    Private _strProfileName As String
    Private _strProfileDesc As String
    ''' <summary>
    ''' The ten permission flags start False on a new instance. Get_Profile overwrites each one
    ''' whose column is not NULL, while UserInSecurityGroup only ever raises them from False to
    ''' True.
    ''' </summary>
    Private _blnCanEditRecords As Boolean
    Private _blnCanViewCorrespondence As Boolean
    Private _blnCanEditNotes As Boolean
    Private _blnCanEditPrivate As Boolean
    Private _blnCanViewPrivate As Boolean
    Private _blnCanEditContracts As Boolean
    Private _blnCanViewContracts As Boolean
    Private _blnCanManageDocuments As Boolean
    Private _blnCanViewRecords As Boolean
    Private _blnCanManageFunctions As Boolean

    ''' <summary>
    ''' Comma list last built by UserHasSecurityGroup, which resets it to empty at the start of each
    ''' call.
    ''' </summary>
    Private _strUserSecurityProfiles As String

    ''' <summary>
    ''' SQL text shared by all methods; each one assigns it before use, so its value between calls
    ''' carries no meaning.
    ''' </summary>
    Private strSQL As String

#End Region

#Region "Properties"

    Public Property ConnectionString() As String
        Get
            Return Me.strConnectionString
        End Get
        Set(ByVal value As String)
            Me.strConnectionString = value
        End Set
    End Property

    Public Property UserID() As Integer
        Get
            Return Me._intUserID
        End Get
        Set(ByVal value As Integer)
            Me._intUserID = value
        End Set
    End Property

    Public Property SecProfileID() As Integer
        Get
            Return Me._intSecProfileID
        End Get
        Set(ByVal value As Integer)
            Me._intSecProfileID = value
        End Set
    End Property

    Public Property ProfileName() As String
        Get
            Return Me._strProfileName
        End Get
        Set(ByVal value As String)
            Me._strProfileName = value
        End Set
    End Property

    Public Property ProfileDesc() As String
        Get
            Return Me._strProfileDesc
        End Get
        Set(ByVal value As String)
            Me._strProfileDesc = value
        End Set
    End Property

    Public Property CanEditRecords() As Boolean
        Get
            Return Me._blnCanEditRecords
        End Get
        Set(ByVal value As Boolean)
            Me._blnCanEditRecords = value
        End Set
    End Property

    Public Property CanViewCorrespondence() As Boolean
        Get
            Return Me._blnCanViewCorrespondence
        End Get
        Set(ByVal value As Boolean)
            Me._blnCanViewCorrespondence = value
        End Set
    End Property

    Public Property CanEditNotes() As Boolean
        Get
            Return Me._blnCanEditNotes
        End Get
        Set(ByVal value As Boolean)
            Me._blnCanEditNotes = value
        End Set
    End Property

    Public Property CanEditPrivate() As Boolean
        Get
            Return Me._blnCanEditPrivate
        End Get
        Set(ByVal value As Boolean)
            Me._blnCanEditPrivate = value
        End Set
    End Property

    Public Property CanViewPrivate() As Boolean
        Get
            Return Me._blnCanViewPrivate
        End Get
        Set(ByVal value As Boolean)
            Me._blnCanViewPrivate = value
        End Set
    End Property

    Public Property CanEditContracts() As Boolean
        Get
            Return Me._blnCanEditContracts
        End Get
        Set(ByVal value As Boolean)
            Me._blnCanEditContracts = value
        End Set
    End Property

    Public Property CanViewContracts() As Boolean
        Get
            Return Me._blnCanViewContracts
        End Get
        Set(ByVal value As Boolean)
            Me._blnCanViewContracts = value
        End Set
    End Property

    Public Property CanManageDocuments() As Boolean
        Get
            Return Me._blnCanManageDocuments
        End Get
        Set(ByVal value As Boolean)
            Me._blnCanManageDocuments = value
        End Set
    End Property

    Public Property CanViewRecords() As Boolean
        Get
            Return Me._blnCanViewRecords
        End Get
        Set(ByVal value As Boolean)
            Me._blnCanViewRecords = value
        End Set
    End Property

    Public Property CanManageFunctions() As Boolean
        Get
            Return Me._blnCanManageFunctions
        End Get
        Set(ByVal value As Boolean)
            Me._blnCanManageFunctions = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Maps True to "1" and False to "0", so a flag read as True gives "1".
    ''' </summary>
    Public Function BConv(ByVal blnValue As Boolean) As String

        '*----------------------------------------------------------------------------
        '* Description: Stores input value as a string based bool value
        '*     Created: 25/11/2014
        '*----------------------------------------------------------------------------
        Dim strReturnVal As String = ""
        If blnValue Then
            strReturnVal = "1"
        Else
            strReturnVal = "0"
        End If
        Return strReturnVal
    End Function

    ''' <summary>
    ''' Writes all ten flags to the profile row named by SecProfileID, each as a bit parameter;
    ''' ProfileName and ProfileDesc are not written. An ID with no row updates nothing without an
    ''' error, and database errors propagate to the caller.
    ''' </summary>
    Public Sub Set_Profile()
        strSQL = "UPDATE tbl_VCRMSecurityProfiles SET CanViewRecords = @CanViewRecords, CanEditRecords = @CanEditRecords, " _
        & "CanViewCorrespondence = @CanViewCorrespondence, CanEditNotes = @CanEditNotes, CanEditPrivate = @CanEditPrivate, CanViewPrivate = @CanViewPrivate, CanEditContracts = @CanEditContracts, CanViewContracts = @CanViewContracts, CanManageDocuments = @CanManageDocuments, CanManageFunctions = @CanManageFunctions " _
        & "WHERE SecProfileID = " & _intSecProfileID.ToString

        '  Create Database, commands and datareader objects
        Dim objDB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnectionString)
        ' Parameter names below are given without the @ that the SQL text uses; SqlDatabase
        ' supplies the prefix, and each name must match its placeholder.
        Dim dbCommandWrapper As System.Data.Common.DbCommand = objDB.GetSqlStringCommand(strSQL)
        '  Add commandWrapper parameters
        objDB.AddInParameter(dbCommandWrapper, "CanViewRecords", SqlDbType.Bit, _blnCanViewRecords)
        objDB.AddInParameter(dbCommandWrapper, "CanEditRecords", SqlDbType.Bit, _blnCanEditRecords)
        objDB.AddInParameter(dbCommandWrapper, "CanViewCorrespondence", SqlDbType.Bit, _blnCanViewCorrespondence)
        objDB.AddInParameter(dbCommandWrapper, "CanEditNotes", SqlDbType.Bit, _blnCanEditNotes)
        objDB.AddInParameter(dbCommandWrapper, "CanEditPrivate", SqlDbType.Bit, _blnCanEditPrivate)
        objDB.AddInParameter(dbCommandWrapper, "CanViewPrivate", SqlDbType.Bit, _blnCanViewPrivate)
        objDB.AddInParameter(dbCommandWrapper, "CanEditContracts", SqlDbType.Bit, _blnCanEditContracts)
        objDB.AddInParameter(dbCommandWrapper, "CanViewContracts", SqlDbType.Bit, _blnCanViewContracts)
        objDB.AddInParameter(dbCommandWrapper, "CanManageDocuments", SqlDbType.Bit, _blnCanManageDocuments)
        objDB.AddInParameter(dbCommandWrapper, "CanManageFunctions", SqlDbType.Bit, _blnCanManageFunctions)

        ' The library opens a connection for this single call and closes it afterwards.
        objDB.ExecuteNonQuery(dbCommandWrapper)

    End Sub

    ''' <summary>
    ''' Loads name, description and flags for SecProfileID into the fields and returns True if a row
    ''' was found. On False every field keeps its earlier value, so a reused instance still holds
    ''' the previous profile's data.
    ''' </summary>
    Public Function Get_Profile() As Boolean

        Dim blnStatus As Boolean = False

        strSQL = "SELECT ProfileName, ProfileDesc, CanViewRecords, CanEditRecords, CanViewCorrespondence, " _
        & "CanEditNotes, CanEditPrivate, CanViewPrivate, CanEditContracts, CanViewContracts, CanManageDocuments, CanManageFunctions " _
        & "FROM tbl_VCRMSecurityProfiles WHERE SecProfileID = " & _intSecProfileID.ToString
        '  Create Reader for data fill
        Dim intRows As Integer
        ' ExecuteReader returns an IDataReader, and the cast to SqlDataReader holds because
        ' SqlDatabase runs through SqlClient.
        Dim dbReader As SqlDataReader = CType(New SqlDatabase(strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        '  Read data from database
        intRows = 0
        ' Only the first row is read, since SecProfileID is expected to select at most one.
        If dbReader.Read Then
            blnStatus = True
            intRows = intRows + 1
            ' Unlike the columns below, ProfileName is cast without a NULL check, so the row must
            ' have a name.
            _strProfileName = CType(dbReader.Item("ProfileName"), String)
            ' Here and for each flag below, a NULL column leaves the field's current value in
            ' place rather than resetting it.
            If Not IsDBNull(dbReader.Item("ProfileDesc")) Then _strProfileDesc = CType(dbReader.Item("ProfileDesc"), String)
            If Not IsDBNull(dbReader.Item("CanEditRecords")) Then _blnCanEditRecords = CType(dbReader.Item("CanEditRecords"), Boolean)
            If Not IsDBNull(dbReader.Item("CanViewCorrespondence")) Then _blnCanViewCorrespondence = CType(dbReader.Item("CanViewCorrespondence"), Boolean)
            If Not IsDBNull(dbReader.Item("CanEditNotes")) Then _blnCanEditNotes = CType(dbReader.Item("CanEditNotes"), Boolean)
            If Not IsDBNull(dbReader.Item("CanEditPrivate")) Then _blnCanEditPrivate = CType(dbReader.Item("CanEditPrivate"), Boolean)
            If Not IsDBNull(dbReader.Item("CanViewPrivate")) Then _blnCanViewPrivate = CType(dbReader.Item("CanViewPrivate"), Boolean)
            If Not IsDBNull(dbReader.Item("CanEditContracts")) Then _blnCanEditContracts = CType(dbReader.Item("CanEditContracts"), Boolean)
            If Not IsDBNull(dbReader.Item("CanViewContracts")) Then _blnCanViewContracts = CType(dbReader.Item("CanViewContracts"), Boolean)
            If Not IsDBNull(dbReader.Item("CanManageDocuments")) Then _blnCanManageDocuments = CType(dbReader.Item("CanManageDocuments"), Boolean)
            If Not IsDBNull(dbReader.Item("CanManageFunctions")) Then _blnCanManageFunctions = CType(dbReader.Item("CanManageFunctions"), Boolean)
            If Not IsDBNull(dbReader.Item("CanViewRecords")) Then _blnCanViewRecords = CType(dbReader.Item("CanViewRecords"), Boolean)
        End If
        '  Close reader and retrun status
        dbReader.Close()
        dbReader = Nothing

        Return blnStatus

    End Function

    ''' <summary>
    ''' Replaces the set of profiles attached to one record by deleting every link for the
    ''' ParentTypeID and ParentID pair, then inserting one row per numeric entry in SecProfileList.
    ''' For "3,x,7", rows for 3 and 7 are written and "x" is skipped. A repeated ID is inserted once
    ''' for each time it appears. An empty list, or one with no numeric entries, leaves the record
    ''' with no links.
    ''' </summary>
    Public Function SetCRMRecordSecurityProfile(ByVal ParentTypeID As Integer, ByVal ParentID As Guid, ByVal SecProfileList As String) As Boolean

        '---------------------------------------------------------------------------------------------------
        '* Input: ParentTypeID - integer, for the relevent include file list (e.g. Water Leak)
        '*      : ParentID     - guid value structured for the specific ParentTypeID (strore in 
        '*      : SecProfileList  - Security group ID list to be added (comma delimtter list of ints)
        '* Returns: Boolean status on update
        '*
        '* 1. Recreate the security group list for the specific record ID
        '*
        '* Written: 21/11/2014
        '-----------------------------------------------------------------------------------------------------
        Dim Status As Boolean = True

        ' Split of an empty string yields one empty element, which the IsNumeric test below skips.
        Dim SecProfiles As String() = Split(SecProfileList, ",")

        Try

            Dim i As Integer = 0
            Dim strField As String = ""
            Dim strValue As String = ""

            ' The old links are removed first, so the inserts below rebuild the list from scratch.
            strSQL = "DELETE FROM tbl_VCRMRecordSecurity WHERE ParentTypeID = " & ParentTypeID & " AND ParentID = '" & ParentID.ToString & "'"

            Dim objDB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Me.strConnectionString)

            objDB.ExecuteNonQuery(CommandType.Text, strSQL)

            Dim DBCommand As System.Data.Common.DbCommand

            For i = 0 To UBound(SecProfiles)

                ' Non-numeric entries are skipped, including the empty ones produced by doubled or
                ' trailing commas.
                If IsNumeric(SecProfiles(i)) Then

                    strField = "(SecProfileID, ParentTypeID, ParentID)"
                    strValue = "(@SecProfileID, @ParentTypeID, @ParentID)"

                    strSQL = "INSERT INTO tbl_VCRMRecordSecurity " & strField & " Values " & strValue

                    ' Each insert is a fresh command on the same SqlDatabase, carrying the profile
                    ' ID, record type and record GUID as typed parameters.
                    DBCommand = objDB.GetSqlStringCommand(strSQL)

                    objDB.AddInParameter(DBCommand, "SecProfileID", SqlDbType.Int, SecProfiles(i))
                    objDB.AddInParameter(DBCommand, "ParentTypeID", SqlDbType.Int, ParentTypeID)
                    objDB.AddInParameter(DBCommand, "ParentID", SqlDbType.UniqueIdentifier, ParentID)
                    objDB.ExecuteNonQuery(DBCommand)

                    ' Each command is disposed once it has run, before the next entry is
                    ' processed.
                    DBCommand.Dispose()
                    DBCommand = Nothing

                End If

            Next

        Catch ex As Exception
            ' A failure in the delete, in any insert or in a parameter conversion ends the loop
            ' here and returns False; links inserted before the failure remain in the table.
            Status = False
        End Try

        Return Status

    End Function

    ''' <summary>
    ''' Returns the IDs of profiles linked to the record as a comma list, so rows 3 and 7 give
    ''' "3,7", or an empty string when none are linked. This is the same format that
    ''' SetCRMRecordSecurityProfile and UserInSecurityGroup take as input.
    ''' </summary>
    Public Function GetCRMRecordSecurityProfiles(ByVal ParentTypeID As Integer, ByVal ParentID As Guid) As String

        '------------------------------------------------------------------------------------------------
        '* Input: ParentTypeID - integer: Record Type
        '*        ParentID     - unique identifier: Record ID
        '* Returns: List of secprofile id values, delimited by comma.
        '* 1. Get a list of all security groups corresponding to a record.
        '* Written: 21/11/2014
        '-----------------------------------------------------------------------------------------------
        Dim strRetVal As String = ""

        ' The query has no ORDER BY, so the list follows whatever row order the server returns.
        strSQL = "SELECT tbl_VCRMRecordSecurity.SecProfileID FROM tbl_VCRMRecordSecurity " _
                               & "WHERE ParentTypeID = " & ParentTypeID & " AND ParentID = '" & ParentID.ToString & "'"
        '  Create Reader for data fill
        Dim dbReader As SqlDataReader = CType(New SqlDatabase(strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        '  Read data from database
        Do While dbReader.Read
            ' Each ID gets a trailing comma, and the last one is trimmed after the loop.
            strRetVal = strRetVal & CType(dbReader.Item("SecProfileID"), String) & ","
        Loop

        '  Close reader and retrun status
        dbReader.Close()
        dbReader = Nothing

        If strRetVal <> "" Then
            ' Drops the final comma, so "3,7," becomes "3,7". The guard keeps Left from receiving
            ' a length of -1 when the result is empty.
            strRetVal = Left(strRetVal, Len(strRetVal) - 1)
        End If

        Return strRetVal

    End Function

    ''' <summary>
    ''' Lists every profile ID assigned to UserID as a comma list such as "2,5", stores it in
    ''' _strUserSecurityProfiles and returns it, or returns an empty string when the user has none.
    ''' It reads only the user link table and does not change the permission flags.
    ''' </summary>
    Public Function UserHasSecurityGroup() As String

        '*------------------------------------------------------------------------------------------------
        '* Input: UserID (set prior to calling function)
        '* Returns: Array of security profiles/rights linked to User
        '* 1. Create a list of all the items that are flagged true.
        '* Written: 21/11/2014
        '*------------------------------------------------------------------------------------------------

        '  Create Reader for data fill
        _strUserSecurityProfiles = ""

        strSQL = "Select SecProfileID From tbl_VCRMUserSecurityProfiles " _
            & " Where UserID = " & _intUserID

        Dim dbReader As SqlDataReader = CType(New SqlDatabase(strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        '  Read data from database
        Do While dbReader.Read
            _strUserSecurityProfiles = _strUserSecurityProfiles & CType(dbReader.Item("SecProfileID"), String) & ","
        Loop
        '  Close reader and retrun status
        dbReader.Close()
        dbReader = Nothing

        If _strUserSecurityProfiles <> "" Then
            ' Trims the trailing comma left by the loop, in the same way as
            ' GetCRMRecordSecurityProfiles.
            _strUserSecurityProfiles = Left(_strUserSecurityProfiles, Len(_strUserSecurityProfiles) - 1)
        End If

        Return _strUserSecurityProfiles

    End Function

    ''' <summary>
    ''' Returns True when UserID belongs to at least one of the listed profiles, and also ORs those
    ''' profiles' flags into this instance's fields. Flags that are already True stay True, so only
    ''' a fresh instance, or one whose flags were reset, ends up holding just the listed profiles'
    ''' rights.
    ''' </summary>
    Public Function UserInSecurityGroup(ByVal SecProfileIDList As String) As Boolean

        '*-------------------------------------------------------------------------------------------------
        '* Input: SecProfileID list (Comma delimeted list of SecProfile ID values).
        '*        UserID (set prior to calling function)
        '* Returns: boolean value to identify if user is in one of the listed groups
        '* 1. Create a list of all the items that are flagged true.
        '* Written: 21/11/2014
        '*--------------------------------------------------------------------------------------------------

        '  Create Reader for data fill
        Dim blnRetVal As Boolean = False

        ' An empty list returns False without running a query and leaves the flags untouched.
        If SecProfileIDList <> "" Then

            ' Only whole numbers are passed on to the query
            Dim strIDList As String = ""
            Dim intID As Integer
            ' Keeps only the entries that parse as integers after trimming, so " 4, x,7" becomes
            ' "4,7"; only this rebuilt list is placed in the IN clause.
            For Each strID As String In Split(SecProfileIDList, ",")
                If Integer.TryParse(Trim(strID), intID) Then
                    If strIDList <> "" Then strIDList = strIDList & ","
                    strIDList = strIDList & intID.ToString
                End If
            Next
            ' If no entry parsed, the method returns False before any query runs.
            If strIDList = "" Then Return blnRetVal

            ' The join keeps only profiles that appear in the rebuilt list and are also assigned
            ' to UserID.
            strSQL = "SELECT CanViewRecords, " _
            & "CanEditRecords, CanEditRecords, CanViewCorrespondence, CanEditNotes, " _
            & "CanViewPrivate, CanEditPrivate, CanEditContracts, CanViewContracts, " _
            & "CanManageDocuments, " _
            & "CanManageFunctions, tbl_VCRMSecurityProfiles.SecProfileID FROM tbl_VCRMUserSecurityProfiles " _
            & "INNER JOIN tbl_VCRMSecurityProfiles ON tbl_VCRMSecurityProfiles.SecProfileID = tbl_VCRMUserSecurityProfiles.SecProfileID  " _
            & "WHERE tbl_VCRMSecurityProfiles.SecProfileID IN (" & strIDList & ") " _
            & "AND UserID = " & _intUserID
            ' Each returned row is one listed profile that the user holds, so any row at all means
            ' membership.
            Dim dbReader As SqlDataReader = CType(New SqlDatabase(strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
            '  Read data from database
            Do While dbReader.Read
                blnRetVal = True

                ' Ensure any true flags remain as true (complete security group additive process).

                If Not _blnCanEditRecords Then
                    ' Each flag is read only while it is still False, so across rows it ends True
                    ' if any matching profile grants it, and a NULL column leaves it as it is. For
                    ' example, two profiles giving CanEditRecords False and then True yield True.
                    If Not IsDBNull(dbReader.Item("CanEditRecords")) Then _blnCanEditRecords = CType(dbReader.Item("CanEditRecords"), Boolean)
                End If

                If Not _blnCanViewCorrespondence Then
                    If Not IsDBNull(dbReader.Item("CanViewCorrespondence")) Then _blnCanViewCorrespondence = CType(dbReader.Item("CanViewCorrespondence"), Boolean)
                End If

                If Not _blnCanEditNotes Then
                    If Not IsDBNull(dbReader.Item("CanEditNotes")) Then _blnCanEditNotes = CType(dbReader.Item("CanEditNotes"), Boolean)
                End If

                If Not _blnCanEditPrivate Then
                    If Not IsDBNull(dbReader.Item("CanEditPrivate")) Then _blnCanEditPrivate = CType(dbReader.Item("CanEditPrivate"), Boolean)
                End If

                If Not _blnCanViewPrivate Then
                    If Not IsDBNull(dbReader.Item("CanViewPrivate")) Then _blnCanViewPrivate = CType(dbReader.Item("CanViewPrivate"), Boolean)
                End If

                If Not _blnCanEditContracts Then
                    If Not IsDBNull(dbReader.Item("CanEditContracts")) Then _blnCanEditContracts = CType(dbReader.Item("CanEditContracts"), Boolean)
                End If

                If Not _blnCanViewContracts Then
                    If Not IsDBNull(dbReader.Item("CanViewContracts")) Then _blnCanViewContracts = CType(dbReader.Item("CanViewContracts"), Boolean)
                End If

                If Not _blnCanManageDocuments Then
                    If Not IsDBNull(dbReader.Item("CanManageDocuments")) Then _blnCanManageDocuments = CType(dbReader.Item("CanManageDocuments"), Boolean)
                End If

                If Not _blnCanManageFunctions Then
                    If Not IsDBNull(dbReader.Item("CanManageFunctions")) Then _blnCanManageFunctions = CType(dbReader.Item("CanManageFunctions"), Boolean)
                End If

                If Not _blnCanViewRecords Then
                    If Not IsDBNull(dbReader.Item("CanViewRecords")) Then _blnCanViewRecords = CType(dbReader.Item("CanViewRecords"), Boolean)
                End If

            Loop

            '  Close reader and retrun status
            dbReader.Close()
            dbReader = Nothing

        End If

        Return blnRetVal

    End Function

    ''' <summary>
    ''' Returns True if the user holds any profile that is linked to this record and grants both
    ''' CanViewPrivate and CanViewRecords. The flags are tested in SQL and the instance's flag
    ''' fields are not read, so earlier calls do not change the answer.
    ''' </summary>
    Public Function CheckCanViewPrivate(ByVal ParentID As String, ByVal ParentTypeID As Integer) As Boolean

        '-----------------------------------------------------------------------------------------------
        '* Input: ParentID - record id
        '*        ParentTypeID - record type
        '*        UserID (set prior to calling function)
        '* Returns: boolean on view rights to private part of record.
        '* 1. Check all security groups that have view private rights,
        '*    View records rigts to access part of video
        '*    then check if user in any of them.
        '* Written: 21/11/2014
        '------------------------------------------------------------------------------------------------

        Dim blnRetVal As Boolean = False

        ' The joins tie the user's profiles to their flag rows and to the record's link rows, so a
        ' match needs the same profile in all three tables.
        strSQL = "SELECT ParentID FROM tbl_VCRMUserSecurityProfiles " _
            & "INNER JOIN tbl_VCRMSecurityProfiles ON tbl_VCRMUserSecurityProfiles.SecProfileID = tbl_VCRMSecurityProfiles.SecProfileID " _
            & "INNER JOIN tbl_VCRMRecordSecurity ON tbl_VCRMSecurityProfiles.SecProfileID = tbl_VCRMRecordSecurity.SecProfileID  " _
            & "Where ParentID = @ParentID And ParentTypeID = " & ParentTypeID _
            & " And CanViewPrivate = 1 AND CanViewRecords = 1" _
            & " AND tbl_VCRMUserSecurityProfiles.UserID = @UserID"

        Dim objDB As New SqlDatabase(strConnectionString)
        Dim dbCommand As System.Data.Common.DbCommand = objDB.GetSqlStringCommand(strSQL)
        ' ParentID arrives as a string and is sent as VarChar, while SetCRMRecordSecurityProfile
        ' stores it as a UniqueIdentifier, so the text must be a GUID the server can convert.
        objDB.AddInParameter(dbCommand, "ParentID", SqlDbType.VarChar, ParentID)
        objDB.AddInParameter(dbCommand, "UserID", SqlDbType.Int, _intUserID)

        Dim dbReader As SqlDataReader = CType(objDB.ExecuteReader(dbCommand), SqlDataReader)
        '  Read data from database
        If dbReader.Read Then
            ' One matching row is enough, and the rest are not read.
            blnRetVal = True
        End If

        '  Close reader and retrun status
        dbReader.Close()

        Return blnRetVal

    End Function

    ''' <summary>
    ''' Runs the same test as CheckCanViewPrivate but requires CanEditPrivate, CanViewRecords and
    ''' CanEditRecords in one profile. Rights split across profiles, such as one granting only
    ''' CanEditPrivate and another granting the record rights, do not count.
    ''' </summary>
    Public Function CheckCanEditPrivate(ByVal ParentID As String, ByVal ParentTypeID As Integer) As Boolean

        '*------------------------------------------------------------------------------------------
        '* Input: ParentID - record id
        '*        ParentTypeID - record type
        '*        UserID (set prior to calling function)
        '* Returns: boolean if user can update private fields.
        '* 1. Check all security groups that have view private and view/edit record rights
        '*    then check if user in any of them.
        '* Written: 21/11/2014
        '*-------------------------------------------------------------------------------------------

        Dim blnRetVal As Boolean = False

        strSQL = "SELECT ParentID FROM tbl_VCRMUserSecurityProfiles " _
            & "INNER JOIN tbl_VCRMSecurityProfiles ON tbl_VCRMUserSecurityProfiles.SecProfileID = tbl_VCRMSecurityProfiles.SecProfileID " _
            & "INNER JOIN tbl_VCRMRecordSecurity ON tbl_VCRMSecurityProfiles.SecProfileID = tbl_VCRMRecordSecurity.SecProfileID  " _
            & "Where ParentID = @ParentID And ParentTypeID = " & ParentTypeID _
            & " And CanEditPrivate = 1 AND CanViewRecords = 1 AND CanEditRecords = 1" _
            & " AND tbl_VCRMUserSecurityProfiles.UserID = @UserID"

        Dim objDB As New SqlDatabase(strConnectionString)
        Dim dbCommand As System.Data.Common.DbCommand = objDB.GetSqlStringCommand(strSQL)
        objDB.AddInParameter(dbCommand, "ParentID", SqlDbType.VarChar, ParentID)
        objDB.AddInParameter(dbCommand, "UserID", SqlDbType.Int, _intUserID)

        Dim dbReader As SqlDataReader = CType(objDB.ExecuteReader(dbCommand), SqlDataReader)
        '  Read data from database
        If dbReader.Read Then
            blnRetVal = True
        End If

        '  Close reader and retrun status
        dbReader.Close()

        Return blnRetVal

    End Function

End Class
