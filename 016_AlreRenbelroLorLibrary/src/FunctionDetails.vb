' Loads and saves one function record in tbl_VCRMFunction through Enterprise Library's
' SqlDatabase. GetFunctionDetails reads the row for FunctionID, together with its venue, its
' category and the names of the users who created and last updated it, into private fields that
' the properties expose. SetFunctionDetails writes the editable fields back. It first calls
' IsUpdateRecord to choose between an UPDATE of the existing row and an INSERT under a newly
' generated key. ConnectionString must be set before any of the three methods runs, because each
' one builds its own SqlDatabase from it. The shared strSQL field is overwritten by every call.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class FunctionDetails
    ''' <summary>
    ''' Read by every database method to build a fresh SqlDatabase, so it must be assigned before
    ''' the first call.
    ''' </summary>
    Private _strConnectionString As String
    ''' <summary>
    ''' FunctionID is the row key used in each WHERE clause and defaults to Guid.Empty. VenueID is
    ''' written back as NULL when it is Guid.Empty.
    ''' </summary>
    Private _guidFunctionID, _guidVenueID As Guid
    ''' <summary>
    ''' The venue name and location fields are filled only by GetFunctionDetails from the joined
    ''' venue row. SetFunctionDetails never writes them.
    ''' </summary>
    Private _strVenueName1 As String = ""
    Private _strVenueName2 As String = ""
    Private _strVenueLocation1 As String = ""
    Private _strVenueLocation2 As String = ""
    Private _strVenueLocation3 As String = ""
    Private _strVenueLocation4 As String = ""
    Private _strFunctionName As String = ""
    Private _strFunctionDescription As String = ""
    ''' <summary>
    ''' A NULL category loads as 0, and 0 is saved back as 0 rather than NULL.
    ''' </summary>
    Private _intFunctionCategoryID As Integer
    Private _strFunctionCategoryName As String = ""
    ''' <summary>
    ''' The default Date value (0001-01-01) stands for "no date". SetFunctionDetails sends it to the
    ''' database as NULL.
    ''' </summary>
    Private _datFunctionDate As Date
    Private _strFunctionNotes As String = ""
    Private _blnFunctionGuests As Boolean = False
    ''' <summary>
    ''' Filled only by GetFunctionDetails. Saves stamp these columns with the current time instead
    ''' of using these fields.
    ''' </summary>
    Private _datDateEntered, _datLastUpdated As Date
    ''' <summary>
    ''' CreatedBy is written only when inserting. LastUpdatedBy is written on both insert and
    ''' update.
    ''' </summary>
    Private _intCreatedBy As Integer
    Private _strCreatedByName As String = ""
    Private _intLastUpdatedBy As Integer
    Private _strLastUpdatedByName As String = ""
    ''' <summary>
    ''' Sent only by the insert branch. Updates leave the stored column alone, and
    ''' GetFunctionDetails does not read it back.
    ''' </summary>
    Private _blnToBeDeleted As Boolean = False

    ''' <summary>
    ''' Holds the text of the last statement built by whichever method ran most recently.
    ''' </summary>
    Private strSQL As String

    Public Property ConnectionString() As String
        Get
            ConnectionString = _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property FunctionID() As Guid
        Get
            FunctionID = _guidFunctionID
        End Get
        Set(ByVal Value As Guid)
            _guidFunctionID = Value
        End Set
    End Property

    Public Property VenueID() As Guid
        Get
            VenueID = _guidVenueID
        End Get
        Set(ByVal Value As Guid)
            _guidVenueID = Value
        End Set
    End Property

    Public ReadOnly Property VenueName1() As String
        Get
            VenueName1 = _strVenueName1
        End Get
    End Property

    Public ReadOnly Property VenueName2() As String
        Get
            VenueName2 = _strVenueName2
        End Get
    End Property

    Public ReadOnly Property VenueLocation1() As String
        Get
            VenueLocation1 = _strVenueLocation1
        End Get
    End Property

    Public ReadOnly Property VenueLocation2() As String
        Get
            VenueLocation2 = _strVenueLocation2
        End Get
    End Property

    Public ReadOnly Property VenueLocation3() As String
        Get
            VenueLocation3 = _strVenueLocation3
        End Get
    End Property

    Public ReadOnly Property VenueLocation4() As String
        Get
            VenueLocation4 = _strVenueLocation4
        End Get
    End Property

    Public Property FunctionName() As String
        Get
            FunctionName = _strFunctionName
        End Get
        Set(ByVal Value As String)
            _strFunctionName = Value
        End Set
    End Property

    Public Property FunctionDescription() As String
        Get
            FunctionDescription = _strFunctionDescription
        End Get
        Set(ByVal Value As String)
            _strFunctionDescription = Value
        End Set
    End Property

    Public Property FunctionCategoryID() As Integer
        Get
            FunctionCategoryID = _intFunctionCategoryID
        End Get
        Set(ByVal Value As Integer)
            _intFunctionCategoryID = Value
        End Set
    End Property

    ''' <summary>
    ''' Empty when the LEFT OUTER JOIN finds no category row, for example when FunctionCategoryID is
    ''' 0.
    ''' </summary>
    Public ReadOnly Property FunctionCategoryName() As String
        Get
            FunctionCategoryName = _strFunctionCategoryName
        End Get
    End Property

    Public Property FunctionDate() As Date
        Get
            FunctionDate = _datFunctionDate
        End Get
        Set(ByVal Value As Date)
            _datFunctionDate = Value
        End Set
    End Property

    Public Property FunctionNotes() As String
        Get
            FunctionNotes = _strFunctionNotes
        End Get
        Set(ByVal Value As String)
            _strFunctionNotes = Value
        End Set
    End Property

    Public Property FunctionGuests() As Boolean
        Get
            FunctionGuests = _blnFunctionGuests
        End Get
        Set(ByVal Value As Boolean)
            _blnFunctionGuests = Value
        End Set
    End Property

    Public ReadOnly Property DateEntered() As Date
        Get
            DateEntered = _datDateEntered
        End Get
    End Property

    Public ReadOnly Property LastUpdated() As Date
        Get
            LastUpdated = _datLastUpdated
        End Get
    End Property

    Public Property CreatedBy() As Integer
        Get
            CreatedBy = _intCreatedBy
        End Get
        Set(ByVal Value As Integer)
            _intCreatedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' Built in SQL as FirstName + ' ' + LastName. A NULL result, such as when no user matches
    ''' CreatedBy, becomes "".
    ''' </summary>
    Public ReadOnly Property CreatedByName() As String
        Get
            CreatedByName = _strCreatedByName
        End Get
    End Property

    Public Property LastUpdatedBy() As Integer
        Get
            LastUpdatedBy = _intLastUpdatedBy
        End Get
        Set(ByVal Value As Integer)
            _intLastUpdatedBy = Value
        End Set
    End Property

    Public ReadOnly Property LastUpdatedByName() As String
        Get
            LastUpdatedByName = _strLastUpdatedByName
        End Get
    End Property

    Public Property ToBeDeleted() As Boolean
        Get
            ToBeDeleted = _blnToBeDeleted
        End Get
        Set(ByVal Value As Boolean)
            _blnToBeDeleted = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when a row is found and copies its columns into the fields. When nothing is
    ''' found it returns False and leaves every field unchanged. Because the venue is joined with
    ''' INNER JOIN, a function whose VenueID is NULL or has no matching venue is reported as not
    ''' found, even though IsUpdateRecord would see it.
    ''' </summary>
    Public Function GetFunctionDetails() As Boolean
        Dim blnFound As Boolean = False
        strSQL = "SELECT tbl_VCRMFunction.*, tbl_VCRMVenue.VenueName1, tbl_VCRMVenue.VenueName2, tbl_VCRMVenue.VenueLocation1, tbl_VCRMVenue.VenueLocation2, tbl_VCRMVenue.VenueLocation3, tbl_VCRMVenue.VenueLocation4, tbl_VCRMFunctionCategory.FunctionCategory, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMFunction.CreatedBy) As CreatedByName, " & _
                "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMFunction.LastUpdatedBy) As LastUpdatedByName " & _
                "FROM tbl_VCRMFunction INNER JOIN tbl_VCRMVenue on tbl_VCRMVenue.VenueID = tbl_VCRMFunction.VenueID " & _
                "LEFT OUTER JOIN tbl_VCRMFunctionCategory ON tbl_VCRMFunctionCategory.FunctionCategoryID = tbl_VCRMFunction.FunctionCategoryID " & _
                " WHERE tbl_VCRMFunction.FunctionID = '" & _guidFunctionID.ToString & "'"
        ' The reader is opened outside the Try, so a failure here propagates with nothing to
        ' close.
        Dim drFunction As SqlDataReader = New SqlDatabase(_strConnectionString).ExecuteReader(CommandType.Text, strSQL)

        Try
        ' Only the first row is consumed. FunctionID is the lookup key, so at most one row is
        ' expected.
        If drFunction.Read() Then
            blnFound = True

            ' Each column is tested with IsDBNull before it is assigned. Assigning DBNull directly
            ' to a Date, Integer or String field would throw an InvalidCastException.
            If Not IsDBNull(drFunction.Item("DateEntered")) Then
                _datDateEntered = drFunction.Item("DateEntered")
            Else
                _datDateEntered = Nothing
            End If

            If Not IsDBNull(drFunction.Item("LastUpdated")) Then
                _datLastUpdated = drFunction.Item("LastUpdated")
            Else
                _datLastUpdated = Nothing
            End If

            ' NULL user IDs become 0.
            If Not IsDBNull(drFunction.Item("CreatedBy")) Then
                _intCreatedBy = drFunction.Item("CreatedBy")
            Else
                _intCreatedBy = 0
            End If

            If Not IsDBNull(drFunction.Item("CreatedByName")) Then
                _strCreatedByName = drFunction.Item("CreatedByName")
            Else
                _strCreatedByName = ""
            End If

            If Not IsDBNull(drFunction.Item("LastUpdatedBy")) Then
                _intLastUpdatedBy = drFunction.Item("LastUpdatedBy")
            Else
                _intLastUpdatedBy = 0
            End If

            If Not IsDBNull(drFunction.Item("LastUpdatedByName")) Then
                _strLastUpdatedByName = drFunction.Item("LastUpdatedByName")
            Else
                _strLastUpdatedByName = ""
            End If

            ' This branch has no Else, but the INNER JOIN only returns rows whose VenueID equals a
            ' venue's VenueID. A returned VenueID is therefore never NULL, so a stale value cannot
            ' survive here.
            If Not IsDBNull(drFunction.Item("VenueID")) Then
                _guidVenueID = drFunction.Item("VenueID")
            End If

            If Not IsDBNull(drFunction.Item("VenueName1")) Then
                _strVenueName1 = drFunction.Item("VenueName1")
            Else
                _strVenueName1 = ""
            End If

            If Not IsDBNull(drFunction.Item("VenueName2")) Then
                _strVenueName2 = drFunction.Item("VenueName2")
            Else
                _strVenueName2 = ""
            End If

            If Not IsDBNull(drFunction.Item("VenueLocation1")) Then
                _strVenueLocation1 = drFunction.Item("VenueLocation1")
            Else
                _strVenueLocation1 = ""
            End If

            If Not IsDBNull(drFunction.Item("VenueLocation2")) Then
                _strVenueLocation2 = drFunction.Item("VenueLocation2")
            Else
                _strVenueLocation2 = ""
            End If

            If Not IsDBNull(drFunction.Item("VenueLocation3")) Then
                _strVenueLocation3 = drFunction.Item("VenueLocation3")
            Else
                _strVenueLocation3 = ""
            End If

            If Not IsDBNull(drFunction.Item("VenueLocation4")) Then
                _strVenueLocation4 = drFunction.Item("VenueLocation4")
            Else
                _strVenueLocation4 = ""
            End If

            If Not IsDBNull(drFunction.Item("FunctionName")) Then
                _strFunctionName = drFunction.Item("FunctionName")
            Else
                _strFunctionName = ""
            End If

            If Not IsDBNull(drFunction.Item("FunctionDescription")) Then
                _strFunctionDescription = drFunction.Item("FunctionDescription")
            Else
                _strFunctionDescription = ""
            End If

            ' A NULL category becomes 0, which matches the value SetFunctionDetails sends when no
            ' category was chosen.
            If Not IsDBNull(drFunction.Item("FunctionCategoryID")) Then
                _intFunctionCategoryID = drFunction.Item("FunctionCategoryID")
            Else
                _intFunctionCategoryID = 0
            End If

            If Not IsDBNull(drFunction.Item("FunctionCategory")) Then
                _strFunctionCategoryName = drFunction.Item("FunctionCategory")
            Else
                _strFunctionCategoryName = ""
            End If

            ' A NULL date becomes Nothing, which is Date.MinValue (0001-01-01 00:00:00).
            ' SetFunctionDetails turns that back into NULL, so an empty date round-trips as NULL.
            If Not IsDBNull(drFunction.Item("FunctionDate")) Then
                _datFunctionDate = drFunction.Item("FunctionDate")
            Else
                _datFunctionDate = Nothing
            End If

            If Not IsDBNull(drFunction.Item("FunctionNotes")) Then
                _strFunctionNotes = drFunction.Item("FunctionNotes")
            Else
                _strFunctionNotes = ""
            End If

            ' The bit column arrives as a Boolean and is copied directly.
            If Not IsDBNull(drFunction.Item("FunctionGuests")) Then
                _blnFunctionGuests = drFunction.Item("FunctionGuests")
            Else
                _blnFunctionGuests = False
            End If

        End If

        Finally
        ' Runs even when a column cast above throws, so the reader and its connection are released
        ' on every path once the reader is open.
        drFunction.Close()
        drFunction = Nothing
        End Try

        GetFunctionDetails = blnFound
    End Function

    ''' <summary>
    ''' Saves the current field values. When IsUpdateRecord finds FunctionID, the existing row is
    ''' updated. Otherwise a new FunctionID is generated and a row is inserted, so any unsaved key
    ''' the caller set is replaced. After an insert, the FunctionID property holds the new key.
    ''' Database errors from ExecuteNonQuery propagate to the caller.
    ''' </summary>
    Public Sub SetFunctionDetails()
        Dim strFields As String
        Dim strValues As String

        Dim oDb As SqlDatabase = New SqlDatabase(_strConnectionString)
        Dim oCmd As DbCommand

        ' A fresh object still has FunctionID = Guid.Empty, which normally matches no row and so
        ' leads to an insert.
        If IsUpdateRecord() Then
            ' Only the editable columns and the update stamp are set. DateEntered, CreatedBy and
            ' ToBeDeleted keep their stored values.
            strSQL = "Update tbl_VCRMFunction Set VenueID = @VenueID, FunctionName = @FunctionName, FunctionDescription = @FunctionDescription, " & _
                "FunctionCategoryID = @FunctionCategoryID, FunctionDate = @FunctionDate, FunctionNotes = @FunctionNotes, FunctionGuests = @FunctionGuests, " & _
                "LastUpdated = @LastUpdated, LastUpdatedBy = @LastUpdatedBy  Where FunctionID = '" & _guidFunctionID.ToString & "'"
            oCmd = oDb.GetSqlStringCommand(strSQL)

            ' Guid.Empty is saved as NULL. GetFunctionDetails's INNER JOIN will then no longer
            ' find this record.
            If _guidVenueID.Equals(Guid.Empty) Then
                oDb.AddInParameter(oCmd, "VenueID", SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                oDb.AddInParameter(oCmd, "VenueID", SqlDbType.UniqueIdentifier, _guidVenueID)
            End If
            oDb.AddInParameter(oCmd, "FunctionName", SqlDbType.NVarChar, _strFunctionName)
            oDb.AddInParameter(oCmd, "FunctionDescription", SqlDbType.NVarChar, _strFunctionDescription)
            ' Sent as-is, so 0 is stored as 0 and the category join later yields an empty name.
            oDb.AddInParameter(oCmd, "FunctionCategoryID", SqlDbType.Int, _intFunctionCategoryID)
            ' Only the date part is compared. For example, Date.MinValue formats as "0001-01-01"
            ' and is sent as NULL. SQL Server's datetime type cannot hold a year earlier than
            ' 1753, so that value could not be stored anyway.
            If Format(_datFunctionDate, "yyyy-MM-dd") = "0001-01-01" Then
                oDb.AddInParameter(oCmd, "FunctionDate", SqlDbType.DateTime, DBNull.Value)
            Else
                oDb.AddInParameter(oCmd, "FunctionDate", SqlDbType.DateTime, _datFunctionDate)
            End If
            oDb.AddInParameter(oCmd, "FunctionNotes", SqlDbType.NVarChar, _strFunctionNotes)
            oDb.AddInParameter(oCmd, "FunctionGuests", SqlDbType.Bit, _blnFunctionGuests)
            ' The current local time is passed as text formatted "yyyy/MM/dd HH:mm:ss" for a
            ' DateTime parameter, so fractions of a second are dropped.
            oDb.AddInParameter(oCmd, "LastUpdated", SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            ' The caller must set LastUpdatedBy before saving. Otherwise the value loaded by
            ' GetFunctionDetails, or 0, is recorded.
            oDb.AddInParameter(oCmd, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
        Else
            ' The new key comes from utils1.GUIDGen. Its string result must be in a format the
            ' Guid constructor accepts, or a FormatException is raised before anything is written.
            Dim objUniqueID As New utils1
            objUniqueID.ConnectionString = _strConnectionString
            ' The field is replaced before the INSERT runs, so if the insert fails the object
            ' still carries the new, unsaved key.
            _guidFunctionID = New Guid(objUniqueID.GUIDGen())

            ' The column list and the parameter list are matched by position and must stay in the
            ' same order.
            strFields = "(VenueID, FunctionName, FunctionDescription, FunctionCategoryID, FunctionDate, FunctionNotes, FunctionGuests, DateEntered, LastUpdated, CreatedBy, LastUpdatedBy, ToBeDeleted, FunctionID)"
            strValues = "(@VenueID, @FunctionName, @FunctionDescription, @FunctionCategoryID, @FunctionDate, @FunctionNotes, @FunctionGuests, @DateEntered, @LastUpdated, @CreatedBy, @LastUpdatedBy, @ToBeDeleted, @FunctionID)"
            strSQL = "Insert Into tbl_VCRMFunction " & strFields & " Values " & strValues
            oCmd = oDb.GetSqlStringCommand(strSQL)

            ' Same NULL mapping for an empty VenueID as in the update branch.
            If _guidVenueID.Equals(Guid.Empty) Then
                oDb.AddInParameter(oCmd, "VenueID", SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                oDb.AddInParameter(oCmd, "VenueID", SqlDbType.UniqueIdentifier, _guidVenueID)
            End If
            oDb.AddInParameter(oCmd, "FunctionName", SqlDbType.NVarChar, _strFunctionName)
            oDb.AddInParameter(oCmd, "FunctionDescription", SqlDbType.NVarChar, _strFunctionDescription)
            oDb.AddInParameter(oCmd, "FunctionCategoryID", SqlDbType.Int, _intFunctionCategoryID)
            ' Same date-to-NULL rule as in the update branch, for example Date.MinValue → NULL.
            If Format(_datFunctionDate, "yyyy-MM-dd") = "0001-01-01" Then
                oDb.AddInParameter(oCmd, "FunctionDate", SqlDbType.DateTime, DBNull.Value)
            Else
                oDb.AddInParameter(oCmd, "FunctionDate", SqlDbType.DateTime, _datFunctionDate)
            End If
            oDb.AddInParameter(oCmd, "FunctionNotes", SqlDbType.NVarChar, _strFunctionNotes)
            oDb.AddInParameter(oCmd, "FunctionGuests", SqlDbType.Bit, _blnFunctionGuests)
            ' DateEntered and LastUpdated each call Now() separately. If a second boundary falls
            ' between the two calls, they can differ by one second.
            oDb.AddInParameter(oCmd, "DateEntered", SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            oDb.AddInParameter(oCmd, "LastUpdated", SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            ' CreatedBy is written only here, so it is fixed at insert time.
            oDb.AddInParameter(oCmd, "CreatedBy", SqlDbType.Int, _intCreatedBy)
            oDb.AddInParameter(oCmd, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            ' ToBeDeleted is sent only on insert.
            oDb.AddInParameter(oCmd, "ToBeDeleted", SqlDbType.Bit, _blnToBeDeleted)
            oDb.AddInParameter(oCmd, "FunctionID", SqlDbType.UniqueIdentifier, _guidFunctionID)
        End If

        ' The command is the UPDATE or INSERT built above, with its parameters attached.
        oDb.ExecuteNonQuery(oCmd)
    End Sub

    ''' <summary>
    ''' Returns True when any row with this FunctionID exists. Unlike GetFunctionDetails there is no
    ''' join, so rows without a matching venue still count as existing. It also overwrites strSQL.
    ''' </summary>
    Public Function IsUpdateRecord() As Boolean
        Dim blnFound As Boolean = False
        strSQL = "Select FunctionID From tbl_VCRMFunction " & _
                " Where FunctionID = '" & _guidFunctionID.ToString & "'"
        Dim drFunction As SqlDataReader = New SqlDatabase(_strConnectionString).ExecuteReader(CommandType.Text, strSQL)

        ' One Read is enough, because a single row proves the key exists.
        If drFunction.Read() Then
            blnFound = True
        End If

        ' Closes the reader and releases its connection before the result is returned.
        drFunction.Close()
        IsUpdateRecord = blnFound
    End Function

End Class
