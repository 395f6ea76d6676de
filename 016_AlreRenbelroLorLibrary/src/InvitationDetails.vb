' Loads and saves one invitation row, looked up by the correspondence ID it belongs to rather than
' by its own invitation ID. A caller sets ConnectionString and CorrespondenceID first.
' GetInvitationDetails then copies the matching row, the function name and the creator and updater
' names into the fields. SetInvitationDetails writes the fields back, and it calls IsUpdateRecord
' first to choose between UPDATE and INSERT. Every database method opens its own SqlDatabase from
' the stored connection string and reuses the shared strSQL field for its query text. The
' read-only properties change only when a row is loaded.
Option Explicit On
Imports Microsoft.Practices.EnterpriseLibrary.Data


Public Class InvitationDetails

    ''' <summary>
    ''' Used by all three database methods to build a new SqlDatabase each time, so it must be set
    ''' before any of them is called.
    ''' </summary>
    Private _strConnectionString As String
    Private _guidInvitationID As Guid
    Private _guidFunctionID As Guid
    Private _strFunctionName As String
    Private _guidAddressID As Guid
    Private _guidOrganizationID As Guid
    ''' <summary>
    ''' This is the key for the select, the update and the existence test, which all filter on
    ''' CorrespondenceID; InvitationID is never used to find a row.
    ''' </summary>
    Private _guidCorrespondenceID As Guid
    ''' <summary>
    ''' DateEntered and LastUpdated are set only by GetInvitationDetails; a save writes the current
    ''' time to the table but leaves these fields as they were.
    ''' </summary>
    Private _datDateEntered As Date
    Private _datLastUpdated As Date
    Private _intCreatedBy As Integer
    Private _strCreatedByName As String
    Private _intLastUpdatedBy As Integer
    Private _strLastUpdatedByName As String
    Private _blnUseSalutation As Boolean = False
    Private _blnUsePostnominals As Boolean = False
    Private _blnUseTitle As Boolean = False
    ''' <summary>
    ''' An unset Date holds 0001-01-01 (Nothing), which SetInvitationDetails treats as "not sent"
    ''' and writes as NULL; a NULL column loads back as Nothing, so the round trip keeps it NULL.
    ''' </summary>
    Private _datInvitationSent As Date
    Private _blnReplied As Boolean = False
    Private _blnPresent As Boolean = False
    Private _intAttendance As Integer
    ''' <summary>
    ''' Starts as an empty string, so a fresh instance saves "" rather than NULL unless the caller
    ''' assigns Nothing.
    ''' </summary>
    Private _strAttendingWith As String = ""

    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property InvitationID() As Guid
        Get
            Return _guidInvitationID
        End Get
        Set(ByVal Value As Guid)
            _guidInvitationID = Value
        End Set
    End Property

    Public Property FunctionID() As Guid
        Get
            Return _guidFunctionID
        End Get
        Set(ByVal Value As Guid)
            _guidFunctionID = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled only from the join with tbl_VCRMFunction on load.
    ''' </summary>
    Public ReadOnly Property FunctionName() As String
        Get
            Return _strFunctionName
        End Get
    End Property

    Public Property AddressID() As Guid
        Get
            Return _guidAddressID
        End Get
        Set(ByVal Value As Guid)
            _guidAddressID = Value
        End Set
    End Property

    Public Property OrganizationID() As Guid
        Get
            Return _guidOrganizationID
        End Get
        Set(ByVal Value As Guid)
            _guidOrganizationID = Value
        End Set
    End Property

    Public Property CorrespondenceID() As Guid
        Get
            Return _guidCorrespondenceID
        End Get
        Set(ByVal Value As Guid)
            _guidCorrespondenceID = Value
        End Set
    End Property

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

    Public Property CreatedBy() As Integer
        Get
            Return _intCreatedBy
        End Get
        Set(ByVal Value As Integer)
            _intCreatedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' Built by a subquery as FirstName + ' ' + LastName; when the subquery yields NULL (for
    ''' example, no user with that ID), the loader stores "".
    ''' </summary>
    Public ReadOnly Property CreatedByName() As String
        Get
            Return _strCreatedByName
        End Get
    End Property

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

    Public Property UseSalutation() As Boolean
        Get
            Return _blnUseSalutation
        End Get
        Set(ByVal Value As Boolean)
            _blnUseSalutation = Value
        End Set
    End Property

    Public Property UsePostnominals() As Boolean
        Get
            Return _blnUsePostnominals
        End Get
        Set(ByVal Value As Boolean)
            _blnUsePostnominals = Value
        End Set
    End Property

    Public Property UseTitle() As Boolean
        Get
            Return _blnUseTitle
        End Get
        Set(ByVal Value As Boolean)
            _blnUseTitle = Value
        End Set
    End Property

    Public Property InvitationSent() As Date
        Get
            Return _datInvitationSent
        End Get
        Set(ByVal Value As Date)
            _datInvitationSent = Value
        End Set
    End Property

    Public Property Replied() As Boolean
        Get
            Return _blnReplied
        End Get
        Set(ByVal Value As Boolean)
            _blnReplied = Value
        End Set
    End Property

    Public Property Present() As Boolean
        Get
            Return _blnPresent
        End Get
        Set(ByVal Value As Boolean)
            _blnPresent = Value
        End Set
    End Property

    Public Property Attendance() As Integer
        Get
            Return _intAttendance
        End Get
        Set(ByVal Value As Integer)
            _intAttendance = Value
        End Set
    End Property

    Public Property AttendingWith() As String
        Get
            Return _strAttendingWith
        End Get
        Set(ByVal Value As String)
            _strAttendingWith = Value
        End Set
    End Property

    ''' <summary>
    ''' Shared query text. SetInvitationDetails calls IsUpdateRecord, which overwrites it, and then
    ''' assigns its own statement, so each method must set it before it uses it.
    ''' </summary>
    Private strSQL As String

    ''' <summary>
    ''' Returns True only when a row is read. When it returns False, every field keeps its earlier
    ''' value. Because of the inner joins, an invitation whose FunctionID is NULL, or matches no
    ''' function or correspondence row, is not returned and gives False.
    ''' </summary>
    Public Function GetInvitationDetails() As Boolean
        GetInvitationDetails = False
        ' The GUID is placed in the text in its hyphenated ToString form, inside quotes, so SQL
        ' Server converts it back to uniqueidentifier for the comparison.
        strSQL = "SELECT tbl_VCRMInvitation.*, tbl_VCRMFunction.FunctionName, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMInvitation.CreatedBy) As CreatedByName, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMInvitation.LastUpdatedBy) As LastUpdatedByName FROM tbl_VCRMInvitation INNER JOIN tbl_VCRMCorrespondence ON tbl_VCRMCorrespondence.CorrespondenceID = tbl_VCRMInvitation.CorrespondenceID INNER JOIN tbl_VCRMFunction ON tbl_VCRMFunction.FunctionID = tbl_VCRMInvitation.FunctionID  Where tbl_VCRMInvitation.CorrespondenceID = '" & _guidCorrespondenceID.ToString() & "'"

        Dim dbInvitation As Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(_strConnectionString)
        ' ExecuteReader on a SqlDatabase returns a SqlDataReader, and the result is typed as one
        ' here so Read and Close can be called directly.
        Dim dr As SqlClient.SqlDataReader = dbInvitation.ExecuteReader(CommandType.Text, strSQL)

        ' Only the first matching row is read; if several invitations share the correspondence ID,
        ' the rest are ignored.
        If dr.Read Then
            GetInvitationDetails = True

            ' Each column is checked with IsDBNull before conversion, because CDate, CInt, CBool
            ' or CStr on DBNull would throw; NULL dates become Nothing, which is 0001-01-01.
            If Not IsDBNull(dr("DateEntered")) Then
                _datDateEntered = CDate(dr("DateEntered"))
            Else
                _datDateEntered = Nothing
            End If
            If Not IsDBNull(dr("LastUpdated")) Then
                _datLastUpdated = CDate(dr("LastUpdated"))
            Else
                _datLastUpdated = Nothing
            End If
            ' A NULL user ID becomes 0, so 0 is the "unknown user" value in these fields.
            If Not IsDBNull(dr("CreatedBy")) Then
                _intCreatedBy = CInt(dr("CreatedBy"))
            Else
                _intCreatedBy = 0
            End If
            If Not IsDBNull(dr("CreatedByName")) Then
                _strCreatedByName = CStr(dr("CreatedByName"))
            Else
                _strCreatedByName = ""
            End If
            If Not IsDBNull(dr("LastUpdatedBy")) Then
                _intLastUpdatedBy = CInt(dr("LastUpdatedBy"))
            Else
                _intLastUpdatedBy = 0
            End If
            If Not IsDBNull(dr("LastUpdatedByName")) Then
                _strLastUpdatedByName = CStr(dr("LastUpdatedByName"))
            Else
                _strLastUpdatedByName = ""
            End If

            ' Like the other fields, GUID fields are reset (to Guid.Empty) when the column is NULL,
            ' so a reused instance does not keep the earlier IDs.
            If Not IsDBNull(dr("InvitationID")) Then
                _guidInvitationID = CType(dr("InvitationID"), Guid)
            Else
                _guidInvitationID = Guid.Empty
            End If
            If Not IsDBNull(dr("FunctionID")) Then
                _guidFunctionID = CType(dr("FunctionID"), Guid)
            Else
                _guidFunctionID = Guid.Empty
            End If
            ' FunctionName comes from the joined table, so it is NULL here only when that column
            ' itself is NULL.
            If Not IsDBNull(dr("FunctionName")) Then
                _strFunctionName = CStr(dr("FunctionName"))
            Else
                _strFunctionName = ""
            End If
            If Not IsDBNull(dr("AddressID")) Then
                _guidAddressID = CType(dr("AddressID"), Guid)
            Else
                _guidAddressID = Guid.Empty
            End If
            If Not IsDBNull(dr("OrganizationID")) Then
                _guidOrganizationID = CType(dr("OrganizationID"), Guid)
            Else
                _guidOrganizationID = Guid.Empty
            End If
            If Not IsDBNull(dr("UseSalutation")) Then
                _blnUseSalutation = CBool(dr("UseSalutation"))
            Else
                _blnUseSalutation = False
            End If
            If Not IsDBNull(dr("UsePostnominals")) Then
                _blnUsePostnominals = CBool(dr("UsePostnominals"))
            Else
                _blnUsePostnominals = False
            End If
            If Not IsDBNull(dr("UseTitle")) Then
                _blnUseTitle = CBool(dr("UseTitle"))
            Else
                _blnUseTitle = False
            End If
            ' A NULL InvitationSent becomes Nothing, the value that SetInvitationDetails maps back
            ' to NULL.
            If Not IsDBNull(dr("InvitationSent")) Then
                _datInvitationSent = CDate(dr("InvitationSent"))
            Else
                _datInvitationSent = Nothing
            End If
            If Not IsDBNull(dr("Replied")) Then
                _blnReplied = CBool(dr("Replied"))
            Else
                _blnReplied = False
            End If
            If Not IsDBNull(dr("Present")) Then
                _blnPresent = CBool(dr("Present"))
            Else
                _blnPresent = False
            End If
            ' A NULL Attendance loads as 0 and is later saved back as 0, not NULL.
            If Not IsDBNull(dr("Attendance")) Then
                _intAttendance = CInt(dr("Attendance"))
            Else
                _intAttendance = 0
            End If
            If Not IsDBNull(dr("AttendingWith")) Then
                _strAttendingWith = CStr(dr("AttendingWith"))
            Else
                _strAttendingWith = ""
            End If
        End If
        ' The reader is closed whether or not a row was found.
        dr.Close()
        dr = Nothing
    End Function

    ''' <summary>
    ''' Saves the current fields under CorrespondenceID: it updates the existing invitation if
    ''' IsUpdateRecord finds one, otherwise it inserts a new row. Errors from ExecuteNonQuery reach
    ''' the caller, and nothing is returned.
    ''' </summary>
    Public Sub SetInvitationDetails()
        Dim cdbInvitation As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(_strConnectionString)
        Dim cmdInvitation As Common.DbCommand
        ' This runs a separate query on its own connection before the write command is built.
        If IsUpdateRecord() Then
            ' The update leaves CorrespondenceID, InvitationID, DateEntered and CreatedBy
            ' unchanged, so the creation details kept from the insert stay as they are.
            strSQL = "Update tbl_VCRMInvitation Set AddressID = @AddressID, OrganizationID = @OrganizationID, LastUpdated = @LastUpdated, LastUpdatedBy = @LastUpdatedBy, UseSalutation = @UseSalutation, UsePostnominals = @UsePostnominals, UseTitle = @UseTitle, InvitationSent = @InvitationSent, Replied = @Replied, Attendance = @Attendance, AttendingWith = @AttendingWith, FunctionID = @FunctionID, Present = @Present  Where CorrespondenceID = '" & _guidCorrespondenceID.ToString() & "'"
            cmdInvitation = cdbInvitation.GetSqlStringCommand(strSQL)
            ' Guid.Empty is the marker for "not set" and is written as NULL, matching the loader,
            ' which sets the field to Guid.Empty when the column is NULL.
            If _guidAddressID.Equals(Guid.Empty) Then
                cdbInvitation.AddInParameter(cmdInvitation, "AddressID", SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                cdbInvitation.AddInParameter(cmdInvitation, "AddressID", SqlDbType.UniqueIdentifier, _guidAddressID)
            End If
            If _guidOrganizationID.Equals(Guid.Empty) Then
                cdbInvitation.AddInParameter(cmdInvitation, "OrganizationID", SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                cdbInvitation.AddInParameter(cmdInvitation, "OrganizationID", SqlDbType.UniqueIdentifier, _guidOrganizationID)
            End If
            ' The current local time is passed as a string with whole seconds, for example
            ' 14:05:09 in the HH:mm:ss part, and converted to DateTime by the parameter. The
            ' in-memory LastUpdated field is not refreshed.
            cdbInvitation.AddInParameter(cmdInvitation, "LastUpdated", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            cdbInvitation.AddInParameter(cmdInvitation, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            cdbInvitation.AddInParameter(cmdInvitation, "UseSalutation", SqlDbType.Bit, _blnUseSalutation)
            cdbInvitation.AddInParameter(cmdInvitation, "UsePostnominals", SqlDbType.Bit, _blnUsePostnominals)
            cdbInvitation.AddInParameter(cmdInvitation, "UseTitle", SqlDbType.Bit, _blnUseTitle)
            ' The date is compared by its formatted day, so Nothing (0001-01-01 00:00:00) and any
            ' time on that day are all sent as NULL; every other date is written as it is.
            If Format(_datInvitationSent, "yyyy-MM-dd") = "0001-01-01" Then
                cdbInvitation.AddInParameter(cmdInvitation, "InvitationSent", SqlDbType.DateTime, DBNull.Value)
            Else
                cdbInvitation.AddInParameter(cmdInvitation, "InvitationSent", SqlDbType.DateTime, _datInvitationSent)
            End If
            cdbInvitation.AddInParameter(cmdInvitation, "Replied", SqlDbType.Bit, _blnReplied)
            cdbInvitation.AddInParameter(cmdInvitation, "Attendance", SqlDbType.Int, _intAttendance)
            ' An empty string is written as "" and a Nothing value as whatever the library sends
            ' for it; only the GUID and date fields are mapped to NULL here.
            cdbInvitation.AddInParameter(cmdInvitation, "AttendingWith", SqlDbType.NVarChar, _strAttendingWith)
            If _guidFunctionID.Equals(Guid.Empty) Then
                cdbInvitation.AddInParameter(cmdInvitation, "FunctionID", SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                cdbInvitation.AddInParameter(cmdInvitation, "FunctionID", SqlDbType.UniqueIdentifier, _guidFunctionID)
            End If

            ' The parameters are added in the same order as the placeholders in the statement, and
            ' they are matched by name.
            cdbInvitation.AddInParameter(cmdInvitation, "Present", SqlDbType.Bit, _blnPresent)
        Else
            ' Insert path: the invitation ID is always newly generated here, which replaces any
            ' value the caller set in InvitationID, so after the call the property holds the new
            ' row's ID.
            Dim utility1 As New utils1
            Dim strInsertFields As String
            Dim strInsertValues As String
            utility1.ConnectionString = _strConnectionString
            ' New Guid parses the string from GUIDGen and throws FormatException if it is not in a
            ' GUID format; in that case nothing is inserted.
            _guidInvitationID = New Guid(utility1.GUIDGen)
            strInsertFields = "(AddressID, OrganizationID, CorrespondenceID, DateEntered, LastUpdated, CreatedBy, LastUpdatedBy, UseSalutation, UsePostnominals, UseTitle, InvitationSent, Replied, Attendance, AttendingWith, FunctionID, InvitationID, Present)"
            strInsertValues = "(@AddressID, @OrganizationID, @CorrespondenceID, @DateEntered, @LastUpdated, @CreatedBy, @LastUpdatedBy, @UseSalutation, @UsePostnominals, @UseTitle, @InvitationSent, @Replied, @Attendance, @AttendingWith, @FunctionID, @InvitationID, @Present)"
            strSQL = "Insert Into tbl_VCRMInvitation " & strInsertFields & " Values " & strInsertValues
            cmdInvitation = cdbInvitation.GetSqlStringCommand(strSQL)
            If _guidAddressID.Equals(Guid.Empty) Then
                cdbInvitation.AddInParameter(cmdInvitation, "AddressID", SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                cdbInvitation.AddInParameter(cmdInvitation, "AddressID", SqlDbType.UniqueIdentifier, _guidAddressID)
            End If
            If _guidOrganizationID.Equals(Guid.Empty) Then
                cdbInvitation.AddInParameter(cmdInvitation, "OrganizationID", SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                cdbInvitation.AddInParameter(cmdInvitation, "OrganizationID", SqlDbType.UniqueIdentifier, _guidOrganizationID)
            End If
            ' An empty CorrespondenceID is stored as NULL, and such a row is not matched by the
            ' CorrespondenceID filters in GetInvitationDetails or IsUpdateRecord, since NULL never
            ' equals a compared value.
            If _guidCorrespondenceID.Equals(Guid.Empty) Then
                cdbInvitation.AddInParameter(cmdInvitation, "CorrespondenceID", SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                cdbInvitation.AddInParameter(cmdInvitation, "CorrespondenceID", SqlDbType.UniqueIdentifier, _guidCorrespondenceID)
            End If
            ' Now is read separately for DateEntered and LastUpdated, so when the calls fall on
            ' either side of a second boundary, the two stored times differ by one second.
            cdbInvitation.AddInParameter(cmdInvitation, "DateEntered", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            cdbInvitation.AddInParameter(cmdInvitation, "LastUpdated", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            ' CreatedBy is taken from the field as the caller set it; on the update path it is
            ' never sent.
            cdbInvitation.AddInParameter(cmdInvitation, "CreatedBy", SqlDbType.Int, _intCreatedBy)
            cdbInvitation.AddInParameter(cmdInvitation, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            cdbInvitation.AddInParameter(cmdInvitation, "UseSalutation", SqlDbType.Bit, _blnUseSalutation)
            cdbInvitation.AddInParameter(cmdInvitation, "UsePostnominals", SqlDbType.Bit, _blnUsePostnominals)
            cdbInvitation.AddInParameter(cmdInvitation, "UseTitle", SqlDbType.Bit, _blnUseTitle)
            If Format(_datInvitationSent, "yyyy-MM-dd") = "0001-01-01" Then
                cdbInvitation.AddInParameter(cmdInvitation, "InvitationSent", SqlDbType.DateTime, DBNull.Value)
            Else
                cdbInvitation.AddInParameter(cmdInvitation, "InvitationSent", SqlDbType.DateTime, _datInvitationSent)
            End If
            cdbInvitation.AddInParameter(cmdInvitation, "Replied", SqlDbType.Bit, _blnReplied)
            cdbInvitation.AddInParameter(cmdInvitation, "Attendance", SqlDbType.Int, _intAttendance)
            cdbInvitation.AddInParameter(cmdInvitation, "AttendingWith", SqlDbType.NVarChar, _strAttendingWith)
            If _guidFunctionID.Equals(Guid.Empty) Then
                cdbInvitation.AddInParameter(cmdInvitation, "FunctionID", SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                cdbInvitation.AddInParameter(cmdInvitation, "FunctionID", SqlDbType.UniqueIdentifier, _guidFunctionID)
            End If
            ' The generated ID is sent as a parameter and also kept in the field, so the object
            ' and the new row agree.
            cdbInvitation.AddInParameter(cmdInvitation, "InvitationID", SqlDbType.UniqueIdentifier, _guidInvitationID)
            cdbInvitation.AddInParameter(cmdInvitation, "Present", SqlDbType.Bit, _blnPresent)
        End If
        ' Runs whichever command the branch built; the number of affected rows is not checked, so
        ' an update that matches no row passes without notice.
        cdbInvitation.ExecuteNonQuery(cmdInvitation)
    End Sub

    ''' <summary>
    ''' Returns True when at least one invitation with this CorrespondenceID also has a matching
    ''' correspondence row, because of the inner join. An invitation without that correspondence row
    ''' gives False, and SetInvitationDetails would then insert another invitation.
    ''' </summary>
    Public Function IsUpdateRecord() As Boolean
        IsUpdateRecord = False
        ' Only InvitationID is selected, since just the existence of a row matters.
        strSQL = "Select InvitationID From tbl_VCRMInvitation INNER JOIN tbl_VCRMCorrespondence ON tbl_VCRMCorrespondence.CorrespondenceID = tbl_VCRMInvitation.CorrespondenceID  Where tbl_VCRMInvitation.CorrespondenceID = '" & _guidCorrespondenceID.ToString() & "'"
        Dim db1 As Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(_strConnectionString)
        Dim dr1 As SqlClient.SqlDataReader = db1.ExecuteReader(CommandType.Text, strSQL)
        If dr1.Read Then
            IsUpdateRecord = True
        End If
        ' The reader is closed on the normal path whether or not a row was found.
        dr1.Close()
    End Function

End Class
