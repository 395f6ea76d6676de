' Reads, inserts and updates one note row in tbl_VCRMNotes through the Enterprise Library
' SqlDatabase wrapper. A caller sets ConnectionString and NoteID on an instance. It then calls
' GetNoteDetails to copy the stored row into the fields, or sets the editable properties and calls
' SetNoteDetails to save them. SetNoteDetails first calls IsUpdateRecord to choose between an
' UPDATE keyed by NoteID and an INSERT under a newly generated NoteID. Each method builds its own
' SqlDatabase from the connection string and writes its SQL text into the shared strSQL field.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data

Public Class NotesDetails


    ''' <summary>
    ''' Must be set before any database method is called, because every method creates a new
    ''' SqlDatabase from this value.
    ''' </summary>
    Private _strConnectionString As String

    ''' <summary>
    ''' Key for all three methods. Reads and the update put its string form into the WHERE text. An
    ''' insert replaces it with a newly generated value.
    ''' </summary>
    Private _guidNoteID As Guid
    Private _guidParentID As Guid
    Private _intParentTypeID As Integer
    Private _strSubject As String = ""
    Private _strBody As String = ""
    ''' <summary>
    ''' Only GetNoteDetails assigns the two dates. SetNoteDetails writes the current time to the
    ''' database but leaves these fields unchanged, so they are stale until the note is read again.
    ''' </summary>
    Private _datDateEntered As DateTime
    Private _datLastUpdated As DateTime
    Private _intCreatedBy As Integer
    ''' <summary>
    ''' Both name fields are filled only by GetNoteDetails, from the user subqueries.
    ''' </summary>
    Private _strCreatedByName As String
    Private _intLastUpdatedBy As Integer
    Private _strLastUpdatedByName As String
    Private _blnIsDisabled As Boolean = False

    ''' <summary>
    ''' Every method overwrites this field with the SQL it builds, so it only ever holds the text of
    ''' the most recent query.
    ''' </summary>
    Private strSQL As String

#Region "Properties"
    ''' <summary>
    ''' ConnectionString set by calling function
    ''' </summary>
    ''' <value>_strConnectionString = Value</value>
    ''' <returns>_strConnectionString</returns>
    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property NoteID() As Guid
        Get
            Return _guidNoteID
        End Get
        Set(ByVal value As Guid)
            _guidNoteID = value
        End Set
    End Property
    Public Property ParentID() As Guid
        Get
            Return _guidParentID
        End Get
        Set(ByVal value As Guid)
            _guidParentID = value
        End Set
    End Property
    Public Property ParentTypeID() As Integer
        Get
            Return _intParentTypeID
        End Get
        Set(ByVal value As Integer)
            _intParentTypeID = value
        End Set
    End Property
    Public Property Subject() As String
        Get
            Return _strSubject
        End Get
        Set(ByVal value As String)
            _strSubject = value
        End Set
    End Property
    Public Property Body() As String
        Get
            Return _strBody
        End Get
        Set(ByVal value As String)
            _strBody = value
        End Set
    End Property
    Public ReadOnly Property DateEntered() As DateTime
        Get
            Return _datDateEntered
        End Get
    End Property
    Public ReadOnly Property LastUpdated() As DateTime
        Get
            Return _datLastUpdated
        End Get
    End Property
    Public Property CreatedBy() As Integer
        Get
            Return _intCreatedBy
        End Get
        Set(ByVal value As Integer)
            _intCreatedBy = value
        End Set
    End Property
    Public ReadOnly Property CreatedByName() As String
        Get
            Return _strCreatedByName
        End Get
    End Property
    Public Property LastUpdatedBy() As Integer
        Get
            Return _intLastUpdatedBy
        End Get
        Set(ByVal value As Integer)
            _intLastUpdatedBy = value
        End Set
    End Property
    Public ReadOnly Property LastUpdatedByName() As String
        Get
            Return _strLastUpdatedByName
        End Get
    End Property
    Public Property IsDisabled() As Boolean
        Get
            Return _blnIsDisabled
        End Get
        Set(ByVal value As Boolean)
            _blnIsDisabled = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Get Note Details
    ''' </summary>
    ''' <returns>True, False: Boolean</returns>
    Public Function GetNoteDetails() As Boolean
        Dim results As Boolean = False
        ' The two correlated subqueries join a user's first and last name with a space, for the
        ' creator and the last updater. If no user row matches, the subquery yields NULL and the
        ' name later becomes "".
        strSQL = "SELECT tbl_VCRMNotes.*, " & _
        "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName" & _
        " FROM tbl_Users" & _
        " WHERE tbl_Users.UserID = tbl_VCRMNotes.CreatedBy) As CreatedByName, " & _
        "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName" & _
        " FROM tbl_Users" & _
        " WHERE tbl_Users.UserID = tbl_VCRMNotes.LastUpdatedBy) As LastUpdatedByName" & _
        " FROM tbl_VCRMNotes " & _
        " WHERE tbl_VCRMNotes.NoteID = '" + _guidNoteID.ToString() + "'"

        Dim dr As SqlDataReader = CType(New SqlDatabase(_strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        Try
        ' Only the first row is read. When no row matches, the method returns False and every
        ' field keeps its previous value.
        If dr.Read() Then
            results = True

            ' Each NULL column maps to a default: dates to Nothing (DateTime.MinValue), integers
            ' to 0, strings to "" and the flag to False.
            If Not (IsDBNull(dr("DateEntered"))) Then
                _datDateEntered = CType(dr("DateEntered"), Date)
            Else
                _datDateEntered = Nothing
            End If
            If Not (IsDBNull(dr("LastUpdated"))) Then
                _datLastUpdated = CType(dr("LastUpdated"), Date)
            Else
                _datLastUpdated = Nothing
            End If
            If Not (IsDBNull(dr("CreatedBy"))) Then
                ' The object from the reader is converted implicitly, so a value that doesn't fit
                ' an Integer throws here. The Finally block still closes the reader.
                _intCreatedBy = dr("CreatedBy")
            Else
                _intCreatedBy = 0
            End If
            If Not (IsDBNull(dr("CreatedByName"))) Then
                _strCreatedByName = CType(dr("CreatedByName"), String)
            Else
                _strCreatedByName = ""
            End If

            If Not (IsDBNull(dr("LastUpdatedBy"))) Then
                _intLastUpdatedBy = dr("LastUpdatedBy")
            Else
                _intLastUpdatedBy = 0
            End If
            If Not (IsDBNull(dr("LastUpdatedByName"))) Then
                _strLastUpdatedByName = CType(dr("LastUpdatedByName"), String)
            Else
                _strLastUpdatedByName = ""
            End If
            ' This branch has no Else, so a NULL ParentID leaves whatever Guid the instance
            ' already held instead of resetting it.
            If Not (IsDBNull(dr("ParentID"))) Then
                _guidParentID = dr("ParentID")
            End If
            If Not (IsDBNull(dr("ParentTypeID"))) Then
                _intParentTypeID = dr("ParentTypeID")
            Else
                _intParentTypeID = 0
            End If
            If Not (IsDBNull(dr("Subject"))) Then
                _strSubject = CType(dr("Subject"), String)
            Else
                _strSubject = ""
            End If
            If Not (IsDBNull(dr("Body"))) Then
                _strBody = CType(dr("Body"), String)
            Else
                _strBody = ""
            End If
            If Not (IsDBNull(dr("IsDisabled"))) Then
                _blnIsDisabled = CType(dr("IsDisabled"), Boolean)
            Else
                _blnIsDisabled = False
            End If
        End If
        Finally
            ' Closing the reader in Finally releases it even when a cast above throws.
            dr.Close()
        End Try
        dr = Nothing

        Return results
    End Function

    ''' <summary>
    ''' Insert or update Note
    ''' </summary>
    Public Sub SetNoteDetails()

        Dim sqlDB As New SqlDatabase(_strConnectionString)
        Dim strFields, strValues As String
        Dim cmd As System.Data.Common.DbCommand
        ' This is a separate round trip before the write. If NoteID is not found in the table,
        ' even when the caller set it, the else branch replaces it with a new key and inserts.
        If IsUpdateRecord() Then
            ' The update changes only Subject, Body, LastUpdated, LastUpdatedBy and IsDisabled.
            ' ParentID, ParentTypeID, CreatedBy and DateEntered keep their stored values.
            strSQL = "Update tbl_VCRMNotes " & _
            "Set Subject = @Subject, Body = @Body, LastUpdated = @LastUpdated, LastUpdatedBy = @LastUpdatedBy, IsDisabled = @IsDisabled " & _
            "Where NoteID = '" + _guidNoteID.ToString() + "'"
            cmd = sqlDB.GetSqlStringCommand(strSQL)

            sqlDB.AddInParameter(cmd, "Subject", SqlDbType.NVarChar, _strSubject)
            sqlDB.AddInParameter(cmd, "Body", SqlDbType.NChar, _strBody)

            ' The time is sent as a formatted string with whole seconds, so 14:05:09.750 is stored
            ' as 14:05:09.
            sqlDB.AddInParameter(cmd, "LastUpdated", SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            sqlDB.AddInParameter(cmd, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            sqlDB.AddInParameter(cmd, "IsDisabled", SqlDbType.Bit, _blnIsDisabled)
        Else
            'Insert new Note

            Dim objUtils As New utils1
            objUtils.ConnectionString = _strConnectionString

            ' The new key is kept in _guidNoteID, so the caller can read NoteID after the insert
            ' to find the new row.
            _guidNoteID = New Guid(objUtils.GUIDGen())

            strFields = "(ParentID, ParentTypeID, Subject, Body, DateEntered, LastUpdated, CreatedBy, LastUpdatedBy, IsDisabled, NoteID)"
            strValues = "(@ParentID, @ParentTypeID, @Subject, @Body, @DateEntered, @LastUpdated, @CreatedBy, @LastUpdatedBy, @IsDisabled, @NoteID)"
            strSQL = "Insert Into tbl_VCRMNotes " & strFields & " Values " & strValues
            cmd = sqlDB.GetSqlStringCommand(strSQL)

            sqlDB.AddInParameter(cmd, "ParentID", SqlDbType.UniqueIdentifier, _guidParentID)
            sqlDB.AddInParameter(cmd, "ParentTypeID", SqlDbType.Int, _intParentTypeID)
            sqlDB.AddInParameter(cmd, "Subject", SqlDbType.NVarChar, _strSubject)
            sqlDB.AddInParameter(cmd, "Body", SqlDbType.NChar, _strBody)

            ' DateEntered and LastUpdated each come from their own call to Now(), so the two
            ' values can differ by a second if the clock ticks over between the calls.
            sqlDB.AddInParameter(cmd, "DateEntered", SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            sqlDB.AddInParameter(cmd, "LastUpdated", SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            sqlDB.AddInParameter(cmd, "CreatedBy", SqlDbType.Int, _intCreatedBy)
            sqlDB.AddInParameter(cmd, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            sqlDB.AddInParameter(cmd, "IsDisabled", SqlDbType.Bit, _blnIsDisabled)
            sqlDB.AddInParameter(cmd, "NoteID", SqlDbType.UniqueIdentifier, _guidNoteID)

        End If
        ' Database errors from the write propagate to the caller. No transaction links this write
        ' to the existence check in IsUpdateRecord.
        sqlDB.ExecuteNonQuery(cmd)
    End Sub

    ''' <summary>
    ''' Checks if the note exists then returns True
    ''' </summary>
    ''' <returns>True, False</returns>
    Public Function IsUpdateRecord() As Boolean
        ' Returns True when at least one row with this NoteID exists. SetNoteDetails relies on
        ' this to choose UPDATE over INSERT.
        Dim results As Boolean = False
        strSQL = "Select NoteID " & _
        "From tbl_VCRMNotes " & _
        " Where NoteID = '" + _guidNoteID.ToString() + "'"

        Dim dr As SqlDataReader = CType(New SqlDatabase(_strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        Try
            ' Only whether a row exists matters here; the selected NoteID value is never read.
            If dr.Read() Then
                results = True
            End If
        Finally
            dr.Close()
        End Try

        Return results
    End Function

End Class
