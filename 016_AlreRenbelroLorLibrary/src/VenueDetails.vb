' Loads and saves one venue row of tbl_VCRMVenue through the Enterprise Library SqlDatabase
' wrapper. Callers set ConnectionString and VenueID, then call GetVenueDetails to fill the backing
' fields from the venue row, its joined address row and the names of the users who created and
' last updated it. SetVenueDetails writes the fields back, first calling IsUpdateRecord to choose
' between an UPDATE of the existing row and an INSERT under a newly generated VenueID. All three
' methods share the private strSQL field, and each one overwrites it with its own statement.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.SqlClient

Public Class VenueDetails

#Region "Properties"

    ''' <summary>
    ''' Must be set before any method runs, because each method builds its own SqlDatabase from this
    ''' string.
    ''' </summary>
    Private _strConnectionString As String
    Public Property ConnectionString As String
        Get
            Return _strConnectionString
        End Get
        Set(value As String)
            _strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Key used in every WHERE clause; SetVenueDetails replaces it with a generated value when it
    ''' inserts.
    ''' </summary>
    Private _guidVenueID As Guid
    Public Property VenueID As Guid
        Get
            Return _guidVenueID
        End Get
        Set(value As Guid)
            _guidVenueID = value
        End Set
    End Property

    ''' <summary>
    ''' The string fields start as "", so an object that was never loaded writes empty strings
    ''' rather than NULL to the NVarChar columns.
    ''' </summary>
    Private _strName1 As String = ""
    Public Property Name1 As String
        Get
            Return _strName1
        End Get
        Set(value As String)
            _strName1 = value
        End Set
    End Property

    Private _strName2 As String = ""
    Public Property Name2 As String
        Get
            Return _strName2
        End Get
        Set(value As String)
            _strName2 = value
        End Set
    End Property

    Private _strLocation1 As String = ""
    Public Property Location1 As String
        Get
            Return _strLocation1
        End Get
        Set(value As String)
            _strLocation1 = value
        End Set
    End Property

    Private _strLocation2 As String = ""
    Public Property Location2 As String
        Get
            Return _strLocation2
        End Get
        Set(value As String)
            _strLocation2 = value
        End Set
    End Property

    Private _strLocation3 As String = ""
    Public Property Location3 As String
        Get
            Return _strLocation3
        End Get
        Set(value As String)
            _strLocation3 = value
        End Set
    End Property

    Private _strLocation4 As String = ""
    Public Property Location4 As String
        Get
            Return _strLocation4
        End Get
        Set(value As String)
            _strLocation4 = value
        End Set
    End Property

    ''' <summary>
    ''' Filled only from the joined tbl_VCRMAddresses row; SetVenueDetails never writes it.
    ''' </summary>
    Private _guidAddressID As Guid
    Public Property AddressID As Guid
        Get
            Return _guidAddressID
        End Get
        Set(value As Guid)
            _guidAddressID = value
        End Set
    End Property

    ''' <summary>
    ''' Read back by GetVenueDetails, but an insert stamps DateEntered from Now and ignores this
    ''' property.
    ''' </summary>
    Private _datDateEntered As Date
    Public Property DateEntered As DateTime
        Get
            Return _datDateEntered
        End Get
        Set(value As DateTime)
            _datDateEntered = value
        End Set
    End Property

    Private _datLastUpdated As Date
    Public Property LastUpdated As DateTime
        Get
            Return _datLastUpdated
        End Get
        Set(value As DateTime)
            _datLastUpdated = value
        End Set
    End Property

    ''' <summary>
    ''' Sent only on insert; the UPDATE statement leaves the stored creator unchanged.
    ''' </summary>
    Private _intCreatedBy As Integer
    Public Property CreatedBy As Integer
        Get
            Return _intCreatedBy
        End Get
        Set(value As Integer)
            _intCreatedBy = value
        End Set
    End Property

    ''' <summary>
    ''' No setter and never saved: only GetVenueDetails fills it, from a subquery on tbl_Users keyed
    ''' by CreatedBy.
    ''' </summary>
    Private _strCreatedByName As String = ""
    Public ReadOnly Property CreatedByName As String
        Get
            Return _strCreatedByName
        End Get
    End Property

    ''' <summary>
    ''' Sent on both the insert and the update path, so set it before calling SetVenueDetails.
    ''' </summary>
    Private _intLastUpdatedBy As Integer
    Public Property LastUpdatedBy As Integer
        Get
            Return _intLastUpdatedBy
        End Get
        Set(value As Integer)
            _intLastUpdatedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Filled only by GetVenueDetails, from the same kind of tbl_Users subquery keyed by
    ''' LastUpdatedBy.
    ''' </summary>
    Private _strLastUpdatedByName As String = ""
    Public ReadOnly Property LastUpdatedByName As String
        Get
            Return _strLastUpdatedByName
        End Get
    End Property

    ''' <summary>
    ''' The default Date value (0001-01-01) means no maintenance is scheduled, and SetVenueDetails
    ''' saves it as NULL.
    ''' </summary>
    Private _datScheduledMaintenance As Date
    Public Property ScheduledMaintenance As DateTime
        Get
            Return _datScheduledMaintenance
        End Get
        Set(value As DateTime)
            _datScheduledMaintenance = value
        End Set
    End Property

    Private _strMaintenanceNotes As String = ""
    Public Property MaintenanceNotes As String
        Get
            Return _strMaintenanceNotes
        End Get
        Set(value As String)
            _strMaintenanceNotes = value
        End Set
    End Property

    ''' <summary>
    ''' Only stored in a bit column; nothing in this class removes rows.
    ''' </summary>
    Private _blnToBeDeleted As Boolean = False
    Public Property ToBeDeleted As Boolean
        Get
            Return _blnToBeDeleted
        End Get
        Set(value As Boolean)
            _blnToBeDeleted = value
        End Set
    End Property

#End Region

#Region "Methods"

    Private intRegion As Integer
    ''' <summary>
    ''' Shared by all three methods, so its value is only meaningful right after the method that
    ''' assigned it.
    ''' </summary>
    Private strSQL As String
    ''' <summary>
    ''' Returns True when a venue row matched VenueID and the fields were filled. Returns False when
    ''' nothing matched, and in that case every field keeps its previous value.
    ''' </summary>
    Public Function GetVenueDetails() As Boolean
        Dim blnHasRecords As Boolean = False
        ' Because of the INNER JOIN, a venue with no matching tbl_VCRMAddresses row returns no
        ' rows and the method returns False. If several address rows match, only the first row
        ' read is used.
        strSQL = "SELECT tbl_VCRMVenue.*, tbl_VCRMAddresses.AddressID, " & _
                        "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMVenue.CreatedBy) As CreatedByName, " & _
                        "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMVenue.LastUpdatedBy) As LastUpdatedByName " & _
                        "FROM tbl_VCRMVenue " & _
                        "INNER JOIN tbl_VCRMAddresses ON tbl_VCRMAddresses.ParentID = tbl_VCRMVenue.VenueID " & _
                        "WHERE tbl_VCRMVenue.VenueID = '" & _guidVenueID.ToString & "'"

        Dim db As Database = New SqlDatabase(_strConnectionString)
        Dim dbReader As SqlDataReader = db.ExecuteReader(CommandType.Text, strSQL)
        If dbReader.Read Then
            blnHasRecords = True
            ' Assigning Nothing gives a Date the value 0001-01-01 and an Integer the value 0. NULL
            ' columns therefore load as those defaults, which SetVenueDetails recognises for
            ' ScheduledMaintenance.
            If Not IsDBNull(dbReader("DateEntered")) Then _datDateEntered = dbReader("DateEntered") Else _datDateEntered = Nothing
            If Not IsDBNull(dbReader("LastUpdated")) Then _datLastUpdated = dbReader("LastUpdated") Else _datLastUpdated = Nothing
            If Not IsDBNull(dbReader("CreatedBy")) Then _intCreatedBy = dbReader("CreatedBy") Else _intCreatedBy = Nothing
            If Not IsDBNull(dbReader("CreatedByName")) Then _strCreatedByName = dbReader("CreatedByName") Else _strCreatedByName = ""
            If Not IsDBNull(dbReader("LastUpdatedBy")) Then _intLastUpdatedBy = dbReader("LastUpdatedBy") Else _intLastUpdatedBy = Nothing
            If Not IsDBNull(dbReader("LastUpdatedByName")) Then _strLastUpdatedByName = dbReader("LastUpdatedByName") Else _strLastUpdatedByName = ""
            If Not IsDBNull(dbReader("VenueName1")) Then _strName1 = dbReader("VenueName1") Else _strName1 = ""
            If Not IsDBNull(dbReader("VenueName2")) Then _strName2 = dbReader("VenueName2") Else _strName2 = ""
            If Not IsDBNull(dbReader("VenueLocation1")) Then _strLocation1 = dbReader("VenueLocation1") Else _strLocation1 = ""
            If Not IsDBNull(dbReader("VenueLocation2")) Then _strLocation2 = dbReader("VenueLocation2") Else _strLocation2 = ""
            If Not IsDBNull(dbReader("VenueLocation3")) Then _strLocation3 = dbReader("VenueLocation3") Else _strLocation3 = ""
            If Not IsDBNull(dbReader("VenueLocation4")) Then _strLocation4 = dbReader("VenueLocation4") Else _strLocation4 = ""
            If Not IsDBNull(dbReader("AddressID")) Then _guidAddressID = dbReader("AddressID")
            If Not IsDBNull(dbReader("ScheduledMaintenance")) Then _datScheduledMaintenance = dbReader("ScheduledMaintenance") Else _datScheduledMaintenance = Nothing
            If Not IsDBNull(dbReader("ScheduledMaintenanceNotes")) Then _strMaintenanceNotes = dbReader("ScheduledMaintenanceNotes") Else _strMaintenanceNotes = ""
            If Not IsDBNull(dbReader("ToBeDeleted")) Then _blnToBeDeleted = dbReader("ToBeDeleted") Else _blnToBeDeleted = False
        End If
        ' The reader is closed on both the found and the not-found paths before the result is
        ' returned.
        dbReader.Close()
        dbReader = Nothing
        GetVenueDetails = blnHasRecords
    End Function

    ''' <summary>
    ''' Saves the current field values. The row is updated when VenueID already exists in
    ''' tbl_VCRMVenue; otherwise a new row is inserted and VenueID is replaced.
    ''' </summary>
    Public Sub SetVenueDetails()
        Dim flds, vals As String
        Dim db As SqlDatabase = New SqlDatabase(_strConnectionString)
        Dim dbCommand As System.Data.Common.DbCommand
        ' IsUpdateRecord overwrites strSQL, so each branch must assign its own statement text
        ' after this call, as both branches do.
        If IsUpdateRecord() Then
            ' The update leaves DateEntered, CreatedBy and VenueID as stored and rewrites every
            ' other column from the fields.
            strSQL = "Update tbl_VCRMVenue " & _
                     "Set VenueName1 = @VenueName1, " & _
                     "VenueName2 = @VenueName2, " & _
                     "VenueLocation1 = @VenueLocation1, " & _
                     "VenueLocation2 = @VenueLocation2, " & _
                     "VenueLocation3 = @VenueLocation3, " & _
                     "VenueLocation4 = @VenueLocation4, " & _
                     "LastUpdated = @LastUpdated, " & _
                     "LastUpdatedBy = @LastUpdatedBy, " & _
                     "ScheduledMaintenance = @ScheduledMaintenance, " & _
                     "ScheduledMaintenanceNotes = @ScheduledMaintenanceNotes, " & _
                     "ToBeDeleted = @ToBeDeleted " & _
                     " Where VenueID = '" & _guidVenueID.ToString & "'"
            dbCommand = db.GetSqlStringCommand(strSQL)
            db.AddInParameter(dbCommand, "VenueName1", SqlDbType.NVarChar, _strName1)
            db.AddInParameter(dbCommand, "VenueName2", SqlDbType.NVarChar, _strName2)
            db.AddInParameter(dbCommand, "VenueLocation1", SqlDbType.NVarChar, _strLocation1)
            db.AddInParameter(dbCommand, "VenueLocation2", SqlDbType.NVarChar, _strLocation2)
            db.AddInParameter(dbCommand, "VenueLocation3", SqlDbType.NVarChar, _strLocation3)
            db.AddInParameter(dbCommand, "VenueLocation4", SqlDbType.NVarChar, _strLocation4)
            ' The timestamp comes from Now at save time, formatted to whole seconds; the
            ' LastUpdated property is not used.
            db.AddInParameter(dbCommand, "LastUpdated", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(dbCommand, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            ' An unset date, or one loaded from a NULL column, is DateTime.MinValue and formats as
            ' "0001-01-01", so the column receives DBNull. The SQL DateTime type cannot hold year
            ' 1, and any other value is passed through unchanged.
            If Format(_datScheduledMaintenance, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(dbCommand, "ScheduledMaintenance", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(dbCommand, "ScheduledMaintenance", SqlDbType.DateTime, _datScheduledMaintenance)
            End If
            db.AddInParameter(dbCommand, "ScheduledMaintenanceNotes", SqlDbType.NVarChar, _strMaintenanceNotes)
            db.AddInParameter(dbCommand, "ToBeDeleted", SqlDbType.Bit, _blnToBeDeleted)
        Else
            ' The Guid constructor parses the string from GUIDGen, so that string must be in a
            ' GUID format or the constructor throws. The new key stays in _guidVenueID, so later
            ' calls on this object address the inserted row.
            Dim utils As New utils1
            utils.ConnectionString = _strConnectionString
            _guidVenueID = New Guid(utils.GUIDGen)
            ' The column list and the value list pair up by position, so a column added to one
            ' must be added to the other at the same place.
            flds = "(VenueName1, " & _
                    "VenueName2, " & _
                    "VenueLocation1, " & _
                    "VenueLocation2, " & _
                    "VenueLocation3, " & _
                    "VenueLocation4, " & _
                    "DateEntered, " & _
                    "LastUpdated, " & _
                    "CreatedBy, " & _
                    "LastUpdatedBy, " & _
                    "ScheduledMaintenance, " & _
                    "ScheduledMaintenanceNotes, " & _
                    "ToBeDeleted, " & _
                    "VenueID)"
            vals = "(@VenueName1, " & _
                   "@VenueName2, " & _
                   "@VenueLocation1, " & _
                   "@VenueLocation2, " & _
                   "@VenueLocation3, " & _
                   "@VenueLocation4, " & _
                   "@DateEntered, " & _
                   "@LastUpdated, " & _
                   "@CreatedBy, " & _
                   "@LastUpdatedBy, " & _
                   "@ScheduledMaintenance, " & _
                   "@ScheduledMaintenanceNotes, " & _
                   "@ToBeDeleted, " & _
                   "@VenueID)"
            strSQL = "Insert Into tbl_VCRMVenue " & flds & " Values " & vals
            dbCommand = db.GetSqlStringCommand(strSQL)
            db.AddInParameter(dbCommand, "VenueName1", SqlDbType.NVarChar, _strName1)
            db.AddInParameter(dbCommand, "VenueName2", SqlDbType.NVarChar, _strName2)
            db.AddInParameter(dbCommand, "VenueLocation1", SqlDbType.NVarChar, _strLocation1)
            db.AddInParameter(dbCommand, "VenueLocation2", SqlDbType.NVarChar, _strLocation2)
            db.AddInParameter(dbCommand, "VenueLocation3", SqlDbType.NVarChar, _strLocation3)
            db.AddInParameter(dbCommand, "VenueLocation4", SqlDbType.NVarChar, _strLocation4)
            ' DateEntered and LastUpdated both come from Now, so a new row starts with both set to
            ' its creation time.
            db.AddInParameter(dbCommand, "DateEntered", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(dbCommand, "LastUpdated", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(dbCommand, "CreatedBy", SqlDbType.Int, _intCreatedBy)
            db.AddInParameter(dbCommand, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            ' Same rule as the update path: the year-1 default is stored as NULL.
            If Format(_datScheduledMaintenance, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(dbCommand, "ScheduledMaintenance", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(dbCommand, "ScheduledMaintenance", SqlDbType.DateTime, _datScheduledMaintenance)
            End If
            db.AddInParameter(dbCommand, "ScheduledMaintenanceNotes", SqlDbType.NVarChar, _strMaintenanceNotes)
            db.AddInParameter(dbCommand, "ToBeDeleted", SqlDbType.Bit, _blnToBeDeleted)
            ' The key travels as a UniqueIdentifier parameter here, unlike the WHERE clauses,
            ' which embed it as text.
            db.AddInParameter(dbCommand, "VenueID", SqlDbType.UniqueIdentifier, _guidVenueID)
        End If
        ' Runs the one statement built by whichever branch was taken; the affected-row count is
        ' not checked.
        db.ExecuteNonQuery(dbCommand)
    End Sub

    ''' <summary>
    ''' Returns True when a row with the current VenueID exists. SetVenueDetails uses it to pick
    ''' UPDATE over INSERT, and callers may also call it on its own.
    ''' </summary>
    Public Function IsUpdateRecord() As Boolean
        Dim blnIsUpdateRecord As Boolean = False
        Dim dbReader As SqlDataReader
        Dim db As Database
        strSQL = "Select VenueID From tbl_VCRMVenue Where VenueID = '" & _guidVenueID.ToString & "'"
        db = New SqlDatabase(_strConnectionString)
        dbReader = db.ExecuteReader(CommandType.Text, strSQL)
        ' Only the presence of a row matters; the value read back is never examined.
        If dbReader.Read Then
            blnIsUpdateRecord = True
        End If
        ' Closing the reader ends this lookup before SetVenueDetails opens its own command.
        dbReader.Close()
        IsUpdateRecord = blnIsUpdateRecord
    End Function

#End Region

End Class
