' Holds one organization row from tbl_VCRMOrganization and moves it between the database and the
' object's fields. Callers set ConnectionString and OrganizationID, then call
' Get_OrganizationDetails to fill the fields from a query that joins the lookup tables and user
' names. When the row has a primary contact, that load also calls Get_PrimaryContactName for the
' contact's full name. Set_OrganizationDetails writes the fields back, calling
' OrganizationIsUpdate first to choose UPDATE for an existing ID or INSERT under a newly generated
' ID. NULL columns load as 0, "", False, the zero date or Guid.Empty, and on save the zero date
' and Guid.Empty go back as NULL.
Option Explicit On
Option Strict Off
Imports System.Data.sqlclient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' There is no constructor, so each field holds its type default or the initializer shown until a
''' load overwrites it; an ID of 0, a False flag and a zero date are therefore the same as "nothing
''' loaded".
''' </summary>
Public Class OrganizationDetails
    ''' <summary>
    ''' Every database method builds a new SqlDatabase from this value, and the insert path also
    ''' hands it to utils1, so it must be set before any of them is called.
    ''' </summary>
    Private _strConnectionString As String
    ''' <summary>
    ''' Key for loads, updates and the existence check; the insert path replaces it with a freshly
    ''' generated Guid before the row is written.
    ''' </summary>
    Private _guidOrganizationID As Guid
    Private _strName1 As String = ""
    Private _strName2 As String = ""
    ''' <summary>
    ''' Filled only by Get_OrganizationDetails and exposed read-only; a NULL column or no load
    ''' leaves the zero date, 0001-01-01 00:00:00.
    ''' </summary>
    Private _datDateEntered As Date
    Private _datLastUpdated As Date
    Private _intCreatedBy As Integer
    ''' <summary>
    ''' This and the other *Name fields are display text taken from joined tables or subqueries on
    ''' load; they are read-only and never saved.
    ''' </summary>
    Private _strCreatedByName As String = ""
    Private _intLastUpdatedBy As Integer
    Private _strLastUpdatedByName As String = ""
    Private _strDescription As String = ""
    ''' <summary>
    ''' Guid.Empty means no contact: a NULL column loads as Guid.Empty, and Set_OrganizationDetails
    ''' writes Guid.Empty back as NULL.
    ''' </summary>
    Private _guidPrimaryContactID As Guid
    ''' <summary>
    ''' Refilled on each load from the contact table through Get_PrimaryContactName;
    ''' Set_OrganizationDetails never writes it, so setting PrimaryContact alone changes nothing in
    ''' the database.
    ''' </summary>
    Private _strPrimaryContact As String = ""
    Private _intAccountManagerID As Integer
    ''' <summary>
    ''' Unlike the other name fields this has no "" initializer, so AccountManagerName returns
    ''' Nothing until a load has run.
    ''' </summary>
    Private _strAccountMangerName As String
    Private _intLeadSourceID As Integer
    Private _strLeadSourceName As String = ""
    Private _intOrganizationTypeID As Integer
    Private _strOrganizationTypeName As String = ""
    Private _intIndustryID As Integer
    Private _strIndustryName As String = ""
    Private _intRelationshipID As Integer
    Private _strRelationshipName As String = ""
    Private _intContactMethodID As Integer
    Private _strContactMethodName As String = ""
    Private _blnDoNotPhone As Boolean = False
    Private _blnDoNotFax As Boolean = False
    Private _blnDoNotMail As Boolean = False
    Private _blnDoNotEmail As Boolean = False
    Private _intRatingID As Integer
    Private _strRatingName As String = ""
    Private _intPrimaryCategoryID As Integer
    Private _strPrimaryCategoryName As String = ""
    Private _intSecondaryCategoryID As Integer
    Private _strSecondaryCategoryName As String = ""
    ''' <summary>
    ''' The zero date stands for "no maintenance scheduled"; a load maps NULL to it and a save maps
    ''' it back to NULL.
    ''' </summary>
    Private _datScheduledMaintenance As Date
    Private _strMaintenanceNotes As String = ""
    Private _blnIsDisabled As Boolean = False
    ''' <summary>
    ''' Written only by the INSERT path and never read by Get_OrganizationDetails, so it keeps
    ''' whatever the caller set.
    ''' </summary>
    Private _blnToBeDeleted As Boolean = False
    ''' <summary>
    ''' Query text shared by Get_OrganizationDetails, Set_OrganizationDetails and
    ''' OrganizationIsUpdate; each overwrites it before use, so it holds nothing a later call can
    ''' rely on.
    ''' </summary>
    Private strSQL As String

    Public Property ConnectionString As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal value As String)
            _strConnectionString = value
        End Set
    End Property
    Public Property OrganizationID As Guid
        Get
            Return _guidOrganizationID
        End Get
        Set(ByVal value As Guid)
            _guidOrganizationID = value
        End Set
    End Property
    Public Property Name1 As String
        Get
            Return _strName1
        End Get
        Set(ByVal value As String)
            _strName1 = value
        End Set
    End Property
    Public Property Name2 As String
        Get
            Return _strName2
        End Get
        Set(ByVal value As String)
            _strName2 = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only because only the insert path stamps it, from the clock, and only a load brings the
    ''' stored value back into the object.
    ''' </summary>
    Public ReadOnly Property DateEntered As Date
        Get
            Return _datDateEntered
        End Get
    End Property
    Public ReadOnly Property LastUpdated As Date
        Get
            Return _datLastUpdated
        End Get
    End Property
    ''' <summary>
    ''' Saved only when Set_OrganizationDetails inserts a new row; the UPDATE statement leaves the
    ''' stored creator unchanged.
    ''' </summary>
    Public Property CreatedBy As Integer
        Get
            Return _intCreatedBy
        End Get
        Set(ByVal value As Integer)
            _intCreatedBy = value
        End Set
    End Property
    Public ReadOnly Property CreatedByName As String
        Get
            Return _strCreatedByName
        End Get
    End Property
    ''' <summary>
    ''' Set this before each save: both the UPDATE and INSERT paths write it alongside the current
    ''' time.
    ''' </summary>
    Public Property LastUpdatedBy As Integer
        Get
            Return _intLastUpdatedBy
        End Get
        Set(ByVal value As Integer)
            _intLastUpdatedBy = value
        End Set
    End Property
    Public ReadOnly Property LastUpdatedByName As String
        Get
            Return _strLastUpdatedByName
        End Get
    End Property
    Public Property Description As String
        Get
            Return _strDescription
        End Get
        Set(ByVal value As String)
            _strDescription = value
        End Set
    End Property
    Public Property AccountManagerID As Integer
        Get
            Return _intAccountManagerID
        End Get
        Set(ByVal value As Integer)
            _intAccountManagerID = value
        End Set
    End Property
    Public ReadOnly Property AccountManagerName As String
        Get
            Return _strAccountMangerName
        End Get
    End Property
    Public Property PrimaryContactID As Guid
        Get
            Return _guidPrimaryContactID
        End Get
        Set(ByVal value As Guid)
            _guidPrimaryContactID = value
        End Set
    End Property
    ''' <summary>
    ''' Setter exists, but the value is not persisted; the next Get_OrganizationDetails replaces it
    ''' with the name looked up from PrimaryContactID.
    ''' </summary>
    Public Property PrimaryContact As String
        Get
            Return _strPrimaryContact
        End Get
        Set(ByVal value As String)
            _strPrimaryContact = value
        End Set
    End Property
    Public Property LeadSourceID As Integer
        Get
            Return _intLeadSourceID
        End Get
        Set(ByVal value As Integer)
            _intLeadSourceID = value
        End Set
    End Property
    Public ReadOnly Property LeadSourceName As String
        Get
            Return _strLeadSourceName
        End Get
    End Property
    Public Property OrganizationTypeID As Integer
        Get
            Return _intOrganizationTypeID
        End Get
        Set(ByVal value As Integer)
            _intOrganizationTypeID = value
        End Set
    End Property
    Public ReadOnly Property OrganizationTypeName As String
        Get
            Return _strOrganizationTypeName
        End Get
    End Property
    Public Property IndustryID As Integer
        Get
            Return _intIndustryID
        End Get
        Set(ByVal value As Integer)
            _intIndustryID = value
        End Set
    End Property
    Public ReadOnly Property IndustryName As String
        Get
            Return _strIndustryName
        End Get
    End Property
    Public Property RelationshipID As Integer
        Get
            Return _intRelationshipID
        End Get
        Set(ByVal value As Integer)
            _intRelationshipID = value
        End Set
    End Property
    Public ReadOnly Property RelationshipName As String
        Get
            Return _strRelationshipName
        End Get
    End Property
    Public Property ContactMethodID As Integer
        Get
            Return _intContactMethodID
        End Get
        Set(ByVal value As Integer)
            _intContactMethodID = value
        End Set
    End Property
    Public ReadOnly Property ContactMethodName As String
        Get
            Return _strContactMethodName
        End Get
    End Property
    Public Property DoNotPhone As Boolean
        Get
            Return _blnDoNotPhone
        End Get
        Set(ByVal value As Boolean)
            _blnDoNotPhone = value
        End Set
    End Property
    Public Property DoNotFax As Boolean
        Get
            Return _blnDoNotFax
        End Get
        Set(ByVal value As Boolean)
            _blnDoNotFax = value
        End Set
    End Property
    Public Property DoNotMail As Boolean
        Get
            Return _blnDoNotMail
        End Get
        Set(ByVal value As Boolean)
            _blnDoNotMail = value
        End Set
    End Property
    Public Property DoNotEMail As Boolean
        Get
            Return _blnDoNotEmail
        End Get
        Set(ByVal value As Boolean)
            _blnDoNotEmail = value
        End Set
    End Property
    Public Property RatingID As Integer
        Get
            Return _intRatingID
        End Get
        Set(ByVal value As Integer)
            _intRatingID = value
        End Set
    End Property
    Public ReadOnly Property RatingName As String
        Get
            Return _strRatingName
        End Get
    End Property
    ''' <summary>
    ''' Leaving this at its default, or assigning Nothing, stores NULL on save because the save
    ''' compares the formatted date with the zero date.
    ''' </summary>
    Public Property ScheduledMaintenance As Date
        Get
            Return _datScheduledMaintenance
        End Get
        Set(ByVal value As Date)
            _datScheduledMaintenance = value
        End Set
    End Property
    Public Property ScheduledMaintenanceNotes As String
        Get
            Return _strMaintenanceNotes
        End Get
        Set(ByVal value As String)
            _strMaintenanceNotes = value
        End Set
    End Property
    Public Property IsDisabled As Boolean
        Get
            Return _blnIsDisabled
        End Get
        Set(ByVal value As Boolean)
            _blnIsDisabled = value
        End Set
    End Property
    ''' <summary>
    ''' Has effect only on the first save of a new organization; later updates and loads ignore it.
    ''' </summary>
    Public Property ToBeDeleted As Boolean
        Get
            Return _blnToBeDeleted
        End Get
        Set(ByVal value As Boolean)
            _blnToBeDeleted = value
        End Set
    End Property
    ''' <summary>
    ''' Uses the _guidPrimaryContactID field rather than a parameter, so that field must be set
    ''' first, as Get_OrganizationDetails does just before calling it. Only the return value carries
    ''' the name; no field is changed here.
    ''' </summary>
    Public Function Get_PrimaryContactName() As String
        Dim strName As String = ""

        Dim strSQLValue As String
        ' The name is FirstName, MiddleName (left out when NULL) and LastName joined by single
        ' spaces and cut to 300 characters. If no contact row matches, the method returns "".
        strSQLValue = "Select Convert(nvarchar(300), FirstName + ' ' + ISNULL(MiddleName + ' ', '') + LastName) As FullName  From tbl_VCRMContact Where ContactID = '" & _guidPrimaryContactID.ToString & "'"
        Dim db As Database = New SqlDatabase(_strConnectionString)
        Dim dr As SqlDataReader
        dr = CType(db.ExecuteReader(CommandType.Text, strSQLValue), SqlDataReader)
        If dr.Read() Then
            strName = dr("FullName")
        End If
        dr.Close()
        dr = Nothing

        Return strName
    End Function
    ''' <summary>
    ''' Loads the row whose OrganizationID equals _guidOrganizationID and returns True when one is
    ''' found. On False no field is touched, so the object keeps whatever it held before, including
    ''' values from an earlier load.
    ''' </summary>
    Public Function Get_OrganizationDetails(ByVal NameDisplayMode As Integer) As Boolean
        Dim blnFound As Boolean = False
        ' Only the value 1 gives first-name-first; any other value gives last-name-first. A user
        ' with FirstName A and LastName B appears as "A B" in mode 1 and "B, A" otherwise, for the
        ' account manager, creator and last updater. A user ID with no match in tbl_Users yields
        ' NULL, which loads as "".
        If NameDisplayMode = 1 Then
            ' The LEFT OUTER JOINs keep the organization row even when a lookup ID has no matching
            ' lookup row; the lookup name is then NULL and loads as "" while the ID itself is
            ' still loaded.
            strSQL = "SELECT tbl_VCRMOrganization.*, tbl_VCRMLeadSource.LeadSource, tbl_VCRMOrganizationType.OrganizationType, tbl_VCRMIndustry.Industry, tbl_VCRMRelationships.Relationship, tbl_VCRMContactMethods.ContactMethod, tbl_VCRMRating.Rating, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMOrganization.AccountManagerID) As AccountManagerName, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMOrganization.CreatedBy) As CreatedByName, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMOrganization.LastUpdatedBy) As LastUpdatedByName, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMOrganization.RecordLockedBy) As RecordLockedByName FROM tbl_VCRMOrganization LEFT OUTER JOIN tbl_VCRMLeadSource ON tbl_VCRMLeadSource.LeadSourceID = tbl_VCRMOrganization.LeadSourceID LEFT OUTER JOIN tbl_VCRMOrganizationType ON tbl_VCRMOrganizationType.OrganizationTypeID = tbl_VCRMOrganization.OrganizationTypeID LEFT OUTER JOIN tbl_VCRMIndustry ON tbl_VCRMIndustry.IndustryID = tbl_VCRMOrganization.IndustryID LEFT OUTER JOIN tbl_VCRMRelationships ON tbl_VCRMRelationships.RelationshipID = tbl_VCRMOrganization.RelationshipID LEFT OUTER JOIN tbl_VCRMContactMethods ON tbl_VCRMContactMethods.ContactMethodID = tbl_VCRMOrganization.ContactMethodID LEFT OUTER JOIN tbl_VCRMRating ON tbl_VCRMRating.RatingID = tbl_VCRMOrganization.RatingID WHERE tbl_VCRMOrganization.OrganizationID = '" & _guidOrganizationID.ToString & "'"
        Else
            strSQL = "SELECT tbl_VCRMOrganization.*, tbl_VCRMLeadSource.LeadSource, tbl_VCRMOrganizationType.OrganizationType, tbl_VCRMIndustry.Industry, tbl_VCRMRelationships.Relationship, tbl_VCRMContactMethods.ContactMethod, tbl_VCRMRating.Rating, (SELECT tbl_Users.LastName + ', ' + tbl_Users.FirstName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMOrganization.AccountManagerID) As AccountManagerName, (SELECT tbl_Users.LastName + ', ' + tbl_Users.FirstName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMOrganization.CreatedBy) As CreatedByName, (SELECT tbl_Users.LastName + ', ' + tbl_Users.FirstName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMOrganization.LastUpdatedBy) As LastUpdatedByName, (SELECT tbl_Users.LastName + ', ' + tbl_Users.FirstName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMOrganization.RecordLockedBy) As RecordLockedByName FROM tbl_VCRMOrganization LEFT OUTER JOIN tbl_VCRMLeadSource ON tbl_VCRMLeadSource.LeadSourceID = tbl_VCRMOrganization.LeadSourceID LEFT OUTER JOIN tbl_VCRMOrganizationType ON tbl_VCRMOrganizationType.OrganizationTypeID = tbl_VCRMOrganization.OrganizationTypeID LEFT OUTER JOIN tbl_VCRMIndustry ON tbl_VCRMIndustry.IndustryID = tbl_VCRMOrganization.IndustryID LEFT OUTER JOIN tbl_VCRMRelationships ON tbl_VCRMRelationships.RelationshipID = tbl_VCRMOrganization.RelationshipID LEFT OUTER JOIN tbl_VCRMContactMethods ON tbl_VCRMContactMethods.ContactMethodID = tbl_VCRMOrganization.ContactMethodID LEFT OUTER JOIN tbl_VCRMRating ON tbl_VCRMRating.RatingID = tbl_VCRMOrganization.RatingID WHERE tbl_VCRMOrganization.OrganizationID = '" & _guidOrganizationID.ToString & "'"

        End If
        Dim db As Database = New SqlDatabase(_strConnectionString)
        Dim dr As SqlDataReader
        ' The reader is opened before the Try, so a failing query throws straight to the caller
        ' with no reader to close.
        dr = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        Try
        ' Only the first row is read; the ID filter is expected to match at most one row.
        If dr.Read() Then
            blnFound = True
            ' Each column follows the same pattern of mapping NULL to an empty value, so a value
            ' from an earlier load cannot survive into this one.
            If Not IsDBNull(dr("DateEntered")) Then
                _datDateEntered = CDate(dr("DateEntered"))
            Else
                ' Nothing for a Date is 0001-01-01 00:00:00, the same value
                ' Set_OrganizationDetails treats as "no date".
                _datDateEntered = Nothing
            End If
            If Not IsDBNull(dr("LastUpdated")) Then
                _datLastUpdated = CDate(dr("LastUpdated"))
            Else
                _datLastUpdated = Nothing
            End If
            If Not IsDBNull(dr("CreatedBy")) Then
                _intCreatedBy = CInt(dr("CreatedBy"))
            Else
                _intCreatedBy = 0
            End If
            If Not IsDBNull(dr("CreatedByName")) Then
                _strCreatedByName = dr("CreatedByName")
            Else
                _strCreatedByName = ""
            End If
            If Not IsDBNull(dr("LastUpdatedBy")) Then
                _intLastUpdatedBy = CInt(dr("LastUpdatedBy"))
            Else
                _intLastUpdatedBy = 0
            End If
            If Not IsDBNull(dr("LastUpdatedByName")) Then
                _strLastUpdatedByName = dr("LastUpdatedByName")
            Else
                _strLastUpdatedByName = ""
            End If
            If Not IsDBNull(dr("Name1")) Then
                _strName1 = dr("Name1")
            Else
                _strName1 = ""
            End If
            If Not IsDBNull(dr("Name2")) Then
                _strName2 = dr("Name2")
            Else
                _strName2 = ""
            End If
            If Not IsDBNull(dr("Description")) Then
                _strDescription = dr("Description")
            Else
                _strDescription = ""
            End If
            If Not IsDBNull(dr("AccountManagerID")) Then
                _intAccountManagerID = CInt(dr("AccountManagerID"))
            Else
                _intAccountManagerID = 0
            End If
            If Not IsDBNull(dr("AccountManagerName")) Then
                _strAccountMangerName = dr("AccountManagerName")
            Else
                _strAccountMangerName = ""
            End If
            ' The contact name needs a second query; Get_PrimaryContactName reads the field
            ' assigned on the next line, so the assignment must come first. That query runs
            ' through its own Database object while this reader is still open.
            If Not IsDBNull(dr("PrimaryContactID")) Then
                ' Option Strict Off lets the Object returned by the reader convert to Guid without
                ' an explicit cast.
                _guidPrimaryContactID = dr("PrimaryContactID")
                _strPrimaryContact = Get_PrimaryContactName()
            Else
                _guidPrimaryContactID = Guid.Empty
                _strPrimaryContact = ""
            End If
            If Not IsDBNull(dr("RelationshipID")) Then
                _intRelationshipID = CInt(dr("RelationshipID"))
            Else
                _intRelationshipID = 0
            End If
            If Not IsDBNull(dr("Relationship")) Then
                _strRelationshipName = dr("Relationship")
            Else
                _strRelationshipName = ""
            End If
            If Not IsDBNull(dr("LeadSourceID")) Then
                _intLeadSourceID = CInt(dr("LeadSourceID"))
            Else
                _intLeadSourceID = 0
            End If
            If Not IsDBNull(dr("LeadSource")) Then
                _strLeadSourceName = dr("LeadSource")
            Else
                _strLeadSourceName = ""
            End If
            If Not IsDBNull(dr("OrganizationTypeID")) Then
                _intOrganizationTypeID = CInt(dr("OrganizationTypeID"))
            Else
                _intOrganizationTypeID = 0
            End If
            If Not IsDBNull(dr("OrganizationType")) Then
                _strOrganizationTypeName = dr("OrganizationType")
            Else
                _strOrganizationTypeName = ""
            End If
            If Not IsDBNull(dr("IndustryID")) Then
                _intIndustryID = CInt(dr("IndustryID"))
            Else
                _intIndustryID = 0
            End If
            If Not IsDBNull(dr("Industry")) Then
                _strIndustryName = dr("Industry")
            Else
                _strIndustryName = ""
            End If
            If Not IsDBNull(dr("ContactMethodID")) Then
                _intContactMethodID = CInt(dr("ContactMethodID"))
            Else
                _intContactMethodID = 0
            End If
            If Not IsDBNull(dr("ContactMethod")) Then
                _strContactMethodName = dr("ContactMethod")
            Else
                _strContactMethodName = ""
            End If
            If Not IsDBNull(dr("DoNotPhone")) Then
                _blnDoNotPhone = CBool(dr("DoNotPhone"))
            Else
                _blnDoNotPhone = False
            End If
            If Not IsDBNull(dr("DoNotFax")) Then
                _blnDoNotFax = CBool(dr("DoNotFax"))
            Else
                _blnDoNotFax = False
            End If
            If Not IsDBNull(dr("DoNotMail")) Then
                _blnDoNotMail = CBool(dr("DoNotMail"))
            Else
                _blnDoNotMail = False
            End If
            If Not IsDBNull(dr("DoNotEmail")) Then
                _blnDoNotEmail = CBool(dr("DoNotEmail"))
            Else
                _blnDoNotEmail = False
            End If
            If Not IsDBNull(dr("RatingID")) Then
                ' Unlike the other ID columns this one has no CInt and relies on Option Strict
                ' Off's implicit conversion to Integer.
                _intRatingID = dr("RatingID")
            Else
                _intRatingID = 0
            End If
            If Not IsDBNull(dr("Rating")) Then
                _strRatingName = dr("Rating")
            Else
                _strRatingName = ""
            End If
            If Not IsDBNull(dr("ScheduledMaintenance")) Then
                _datScheduledMaintenance = CDate(dr("ScheduledMaintenance"))
            Else
                ' Round trip: a NULL column becomes the zero date here, which formats as
                ' "0001-01-01" on save and is written back as NULL, so an unscheduled organization
                ' stays unscheduled.
                _datScheduledMaintenance = Nothing
            End If
            If Not IsDBNull(dr("ScheduledMaintenanceNotes")) Then
                _strMaintenanceNotes = dr("ScheduledMaintenanceNotes")
            Else
                _strMaintenanceNotes = ""
            End If
            ' ToBeDeleted is not among the columns read, so its field keeps the caller's value
            ' after a load.
            If Not IsDBNull(dr("IsDisabled")) Then
                _blnIsDisabled = CBool(dr("IsDisabled"))
            Else
                _blnIsDisabled = False
            End If

        End If
        Finally
        ' Closing in Finally releases the reader even when a conversion such as CDate throws
        ' midway; fields assigned before the exception stay changed.
        dr.Close()
        dr = Nothing
        End Try
        Return blnFound
    End Function
    ''' <summary>
    ''' Writes every savable field to the database, updating the existing row or inserting a new
    ''' one. Errors from ExecuteNonQuery reach the caller unchanged.
    ''' </summary>
    Public Sub Set_OrganizationDetails()
        Dim strSQL2 As String
        Dim strSQL3 As String

        Dim db As SqlDatabase = New SqlDatabase(_strConnectionString)
        Dim dbCommand As System.Data.Common.DbCommand

        ' OrganizationIsUpdate overwrites the shared strSQL, so strSQL is assigned only after it
        ' returns.
        If OrganizationIsUpdate(_guidOrganizationID) = True Then
            ' The UPDATE leaves DateEntered, CreatedBy and ToBeDeleted as stored. It sets
            ' LastUpdated from the clock rather than from _datLastUpdated, and that field is not
            ' refreshed, so LastUpdated shows the old time until the next load.
            strSQL = "UPDATE tbl_VCRMOrganization Set Name1 = @Name1, Name2 = @Name2, LastUpdated = @LastUpdated, LastUpdatedBy = @LastUpdatedBy, Description = @Description, PrimaryContactID = @PrimaryContactID, RelationshipID = @RelationshipID, ContactMethodID = @ContactMethodID, DoNotPhone = @DoNotPhone, DoNotFax = @DoNotFax, DoNotMail = @DoNotMail, DoNotEmail = @DoNotEmail, RatingID = @RatingID, ScheduledMaintenance = @ScheduledMaintenance, ScheduledMaintenanceNotes = @ScheduledMaintenanceNotes, IsDisabled = @IsDisabled, LeadSourceID = @LeadSourceID, OrganizationTypeID = @OrganizationTypeID, IndustryID = @IndustryID, AccountManagerID = @AccountManagerID  Where OrganizationID = '" & _guidOrganizationID.ToString & "'"
            dbCommand = db.GetSqlStringCommand(strSQL)

            db.AddInParameter(dbCommand, "Name1", SqlDbType.NVarChar, _strName1)
            db.AddInParameter(dbCommand, "Name2", SqlDbType.NVarChar, _strName2)
            ' The timestamp is sent as text in year/month/day order with whole seconds, so
            ' fractions of a second are dropped.
            db.AddInParameter(dbCommand, "LastUpdated", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(dbCommand, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            db.AddInParameter(dbCommand, "Description", SqlDbType.NVarChar, _strDescription)
            ' An unset contact ID (Guid.Empty, the field's default) is stored as NULL rather than
            ' as a Guid value.
            If _guidPrimaryContactID.Equals(Guid.Empty) = True Then
                db.AddInParameter(dbCommand, "PrimaryContactID", SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                db.AddInParameter(dbCommand, "PrimaryContactID", SqlDbType.UniqueIdentifier, _guidPrimaryContactID)
            End If
            db.AddInParameter(dbCommand, "RelationshipID", SqlDbType.Int, _intRelationshipID)
            db.AddInParameter(dbCommand, "ContactMethodID", SqlDbType.Int, _intContactMethodID)
            db.AddInParameter(dbCommand, "DoNotPhone", SqlDbType.Bit, _blnDoNotPhone)
            db.AddInParameter(dbCommand, "DoNotFax", SqlDbType.Bit, _blnDoNotFax)
            db.AddInParameter(dbCommand, "DoNotMail", SqlDbType.Bit, _blnDoNotMail)
            db.AddInParameter(dbCommand, "DoNotEmail", SqlDbType.Bit, _blnDoNotEmail)
            db.AddInParameter(dbCommand, "RatingID", SqlDbType.Int, _intRatingID)
            ' Only the date part is compared: the default Date formats as "0001-01-01" and is
            ' stored as NULL, while any other value is sent with its time. SQL Server's datetime
            ' type cannot hold dates before 1753, so other very early dates would be rejected by
            ' the server.
            If Format(_datScheduledMaintenance, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(dbCommand, "ScheduledMaintenance", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(dbCommand, "ScheduledMaintenance", SqlDbType.DateTime, _datScheduledMaintenance)
            End If
            db.AddInParameter(dbCommand, "ScheduledMaintenanceNotes", SqlDbType.NVarChar, _strMaintenanceNotes)
            db.AddInParameter(dbCommand, "IsDisabled", SqlDbType.Bit, _blnIsDisabled)
            db.AddInParameter(dbCommand, "LeadSourceID", SqlDbType.Int, _intLeadSourceID)
            db.AddInParameter(dbCommand, "OrganizationTypeID", SqlDbType.Int, _intOrganizationTypeID)
            db.AddInParameter(dbCommand, "IndustryID", SqlDbType.Int, _intIndustryID)
            db.AddInParameter(dbCommand, "AccountManagerID", SqlDbType.Int, _intAccountManagerID)
        Else
            ' Insert path: a new key is needed, and utils1 receives the same connection string
            ' before GUIDGen is called.
            Dim util1 As New AlreRen.BelroLor.Library.utils1
            util1.ConnectionString = _strConnectionString

            ' The GUIDGen result goes through the Guid constructor, so it must be text in a format
            ' Guid accepts. The field is overwritten, so after a successful insert the object
            ' holds the new ID and a second Set_OrganizationDetails call finds the row and takes
            ' the UPDATE path.
            _guidOrganizationID = New Guid(util1.GUIDGen)

            ' The column list and the parameter list below must stay in the same order and count,
            ' 24 entries each, since VALUES matches them by position.
            strSQL2 = "(Name1, Name2, DateEntered, LastUpdated, CreatedBy, LastUpdatedBy, Description, PrimaryContactID, RelationshipID, ContactMethodID, DoNotPhone, DoNotFax, DoNotMail, DoNotEmail, RatingID, ScheduledMaintenance, ScheduledMaintenanceNotes, IsDisabled, ToBeDeleted, OrganizationID, LeadSourceID, OrganizationTypeID, IndustryID, AccountManagerID)"
            strSQL3 = "(@Name1, @Name2, @DateEntered, @LastUpdated, @CreatedBy, @LastUpdatedBy, @Description, @PrimaryContactID, @RelationshipID, @ContactMethodID, @DoNotPhone, @DoNotFax, @DoNotMail, @DoNotEmail, @RatingID, @ScheduledMaintenance, @ScheduledMaintenanceNotes, @IsDisabled, @ToBeDeleted, @OrganizationID, @LeadSourceID, @OrganizationTypeID, @IndustryID, @AccountManagerID)"
            strSQL = "Insert Into tbl_VCRMOrganization " & strSQL2 & " Values " & strSQL3
            dbCommand = db.GetSqlStringCommand(strSQL)

            db.AddInParameter(dbCommand, "Name1", SqlDbType.NVarChar, _strName1)
            db.AddInParameter(dbCommand, "Name2", SqlDbType.NVarChar, _strName2)
            ' DateEntered and LastUpdated each call Now separately, so on a new row the two can
            ' differ when a second boundary passes between the calls.
            db.AddInParameter(dbCommand, "DateEntered", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(dbCommand, "LastUpdated", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(dbCommand, "CreatedBy", SqlDbType.Int, _intCreatedBy)
            db.AddInParameter(dbCommand, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            db.AddInParameter(dbCommand, "Description", SqlDbType.NVarChar, _strDescription)
            If _guidPrimaryContactID.Equals(Guid.Empty) = True Then
                db.AddInParameter(dbCommand, "PrimaryContactID", SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                db.AddInParameter(dbCommand, "PrimaryContactID", SqlDbType.UniqueIdentifier, _guidPrimaryContactID)
            End If
            db.AddInParameter(dbCommand, "RelationshipID", SqlDbType.Int, _intRelationshipID)
            db.AddInParameter(dbCommand, "ContactMethodID", SqlDbType.Int, _intContactMethodID)
            db.AddInParameter(dbCommand, "DoNotPhone", SqlDbType.Bit, _blnDoNotPhone)
            db.AddInParameter(dbCommand, "DoNotFax", SqlDbType.Bit, _blnDoNotFax)
            db.AddInParameter(dbCommand, "DoNotMail", SqlDbType.Bit, _blnDoNotMail)
            db.AddInParameter(dbCommand, "DoNotEmail", SqlDbType.Bit, _blnDoNotEmail)
            db.AddInParameter(dbCommand, "RatingID", SqlDbType.Int, _intRatingID)
            If Format(_datScheduledMaintenance, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(dbCommand, "ScheduledMaintenance", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(dbCommand, "ScheduledMaintenance", SqlDbType.DateTime, _datScheduledMaintenance)
            End If
            db.AddInParameter(dbCommand, "ScheduledMaintenanceNotes", SqlDbType.NVarChar, _strMaintenanceNotes)
            db.AddInParameter(dbCommand, "IsDisabled", SqlDbType.Bit, _blnIsDisabled)
            ' ToBeDeleted is written only here; the UPDATE statement has no such column.
            db.AddInParameter(dbCommand, "ToBeDeleted", SqlDbType.Bit, _blnToBeDeleted)
            db.AddInParameter(dbCommand, "OrganizationID", SqlDbType.UniqueIdentifier, _guidOrganizationID)
            db.AddInParameter(dbCommand, "LeadSourceID", SqlDbType.Int, _intLeadSourceID)
            db.AddInParameter(dbCommand, "OrganizationTypeID", SqlDbType.Int, _intOrganizationTypeID)
            db.AddInParameter(dbCommand, "IndustryID", SqlDbType.Int, _intIndustryID)
            db.AddInParameter(dbCommand, "AccountManagerID", SqlDbType.Int, _intAccountManagerID)
        End If
        ' One statement with no transaction. On the insert path the new ID is already in
        ' _guidOrganizationID, so if this fails the object holds an ID with no row, and the next
        ' save finds no row and generates yet another ID.
        db.ExecuteNonQuery(dbCommand)
    End Sub
    ''' <summary>
    ''' Returns True when any row with the given ID exists. It takes the ID as a parameter rather
    ''' than reading the field, and it overwrites the shared strSQL.
    ''' </summary>
    Public Function OrganizationIsUpdate(ByVal OrganizationID As Guid) As Boolean
        Dim blnIsUpdate As Boolean = False

        If OrganizationID.ToString <> "" Then
            strSQL = "Select Name1 From tbl_VCRMOrganization Where OrganizationID = '" & OrganizationID.ToString & "'"
            Dim db As Database = New SqlDatabase(_strConnectionString)
            Dim dr As SqlDataReader
            dr = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
            ' Any returned row counts; the Name1 value is never read, so a row whose Name1 is NULL
            ' still counts as existing.
            If dr.Read Then blnIsUpdate = True
            dr.Close()
        End If
        Return blnIsUpdate
    End Function
End Class
