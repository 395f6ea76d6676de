' Loads and saves one contact's link to an organization, stored as a row in
' tbl_VCRMContactOrganization and keyed by ContactID plus OrganizationNumber. Callers set
' ConnectionString, ContactID and OrganizationNumber. They then call GetContactOrganization to
' fill the fields from that row, or set the properties and call SetContactOrganization to write
' them back. Saving first asks IsUpdateRecord whether the key exists, then runs an UPDATE or an
' INSERT, and moves the primary flag through UpdatePrimaryOrganization when it is set. When the
' row references a managed organization, GetManagedOrgInfo replaces the stored names with that
' organization's names. Each database method opens its own SqlDatabase from the connection string
' and builds its text in the shared strSQL field.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


Public Class BusinessDetails

#Region "Objects and Declarations"

    ''' <summary>
    ''' Every database method builds a new SqlDatabase from this value, so it must be set before any
    ''' of them is called.
    ''' </summary>
    Private _strConnectionString As String
    ''' <summary>
    ''' Half of the row key. Every query here filters on it, and UpdatePrimaryOrganization clears
    ''' the primary flag across all rows that share it.
    ''' </summary>
    Private _guidContactID As Guid
    ''' <summary>
    ''' Other half of the row key. On insert, any value other than 1 is replaced by
    ''' Get_NextOrganizationNumber, so after saving a new row this field holds the number actually
    ''' written.
    ''' </summary>
    Private _intOrganizationNumber As Integer
    ''' <summary>
    ''' Guid.Empty, the default, is written to the database as NULL. A non-empty value makes
    ''' GetContactOrganization take the names from tbl_VCRMOrganization.
    ''' </summary>
    Private _guidOrganizationID As Guid
    Private _strName1 As String = ""
    Private _strName2 As String = ""
    Private _guidAddressID As Guid
    ''' <summary>
    ''' Filled only by GetContactOrganization; SetContactOrganization writes the current time to the
    ''' database but does not refresh this field or LastUpdated.
    ''' </summary>
    Private _datDateEntered As DateTime
    Private _datLastUpdated As DateTime
    Private _intCreatedBy As Integer
    ''' <summary>
    ''' Built by the load query from tbl_Users as FirstName + space + LastName. It stays Nothing
    ''' until a row has been loaded.
    ''' </summary>
    Private _strCreatedByName As String
    Private _intLastUpdatedBy As Integer
    Private _strLastUpdatedByName As String
    ''' <summary>
    ''' SetContactOrganization acts on this only when it is True; saving with False does not clear
    ''' an existing primary flag in the database.
    ''' </summary>
    Private _blnIsPrimaryOrganization As Boolean = False
    Private _strNotes As String = ""
    Private _strJobTitle As String = ""
    Private _strEmployeeID As String = ""
    Private _strOrganizationLevel1 As String = ""
    Private _strOrganizationLevel2 As String = ""
    Private _strOrganizationLevel3 As String = ""
    Private _strOrganizationLevel4 As String = ""
    Private _strAssistantName As String = ""
    Private _strAssistantPhone As String = ""
    Private _strManagerName As String = ""
    Private _strManagerPhone As String = ""
    ''' <summary>
    ''' Left at its default DateTime.MinValue, this saves as NULL, because the save code treats any
    ''' value dated 0001-01-01 as no date.
    ''' </summary>
    Private _datScheduledMaintenance As DateTime
    Private _strMaintenanceNotes As String = ""

    Dim intRegion As Integer
    ''' <summary>
    ''' Shared scratch text that each method overwrites with its own query, so it holds only the
    ''' most recently built statement.
    ''' </summary>
    Dim strSQL As String

#End Region

#Region "Properties"

    Public Property ConnectionString() As String
        Get

            Return _strConnectionString

        End Get
        Set(ByVal Value As String)

            _strConnectionString = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts ID.
    ''' </summary>
    Public Property ContactID() As Guid
        Get

            Return _guidContactID

        End Get
        Set(ByVal Value As Guid)

            _guidContactID = Value

        End Set
    End Property


    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization Number.
    ''' </summary>
    Public Property OrganizationNumber() As Integer
        Get

            Return _intOrganizationNumber

        End Get
        Set(ByVal Value As Integer)

            ' Changing this after a load points later saves and IsUpdateRecord at a different row
            ' for the same contact.
            _intOrganizationNumber = Value

        End Set
    End Property

  
    ''' <summary>
    ''' Gets / Sets the Contacts Organization ID.
    ''' </summary>
    Public Property OrganizationID() As Guid
        Get

            Return _guidOrganizationID

        End Get
        Set(ByVal Value As Guid)

            _guidOrganizationID = Value

        End Set
    End Property
  
    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization Name1.
    ''' </summary>
    Public Property Name1() As String
        Get

            ' When OrganizationID is non-empty, a load overwrites this and Name2 with the managed
            ' organization's names, so values set here are replaced on the next load.
            Return _strName1

        End Get
        Set(ByVal Value As String)

            _strName1 = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization Name2.
    ''' </summary>
    Public Property Name2() As String
        Get

            Return _strName2

        End Get
        Set(ByVal Value As String)

            _strName2 = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts OrganizationAddressID.
    ''' </summary>
    Public Property AddressID() As Guid
        Get

            Return _guidAddressID

        End Get
        Set(ByVal Value As Guid)

            _guidAddressID = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets the selected Contacts Organization DateEntered.
    ''' </summary>
    Public ReadOnly Property DateEntered() As DateTime
        Get

            ' DateTime.MinValue here means the column was NULL or nothing has been loaded.
            Return _datDateEntered

        End Get
    End Property

    ''' <summary>
    ''' Gets the selected Contacts Organization LastUpdate date.
    ''' </summary>
    Public ReadOnly Property LastUpdated() As DateTime
        Get

            Return _datLastUpdated

        End Get
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization CreatedBy.
    ''' </summary>
    Public Property CreatedBy() As Integer
        Get

            Return _intCreatedBy

        End Get
        Set(ByVal Value As Integer)

            ' Written to the database only by the INSERT path; an UPDATE leaves the stored creator
            ' unchanged.
            _intCreatedBy = Value

        End Set
    End Property

    ''' <summary>
    ''' Returns the Full Name of Person that created the record in the Organization Role.
    ''' </summary>
    Public ReadOnly Property CreatedByName() As String
        Get

            Return _strCreatedByName

        End Get
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization LastupdateBy ID.
    ''' </summary>
    Public Property LastUpdatedBy() As Integer
        Get

            Return _intLastUpdatedBy

        End Get
        Set(ByVal Value As Integer)

            ' Sent on both INSERT and UPDATE, so callers should set it before every save.
            _intLastUpdatedBy = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets the selected Contacts Organization LastupdateBy First & Last Name.
    ''' </summary>
    Public ReadOnly Property LastUpdatedByName() As String
        Get

            Return _strLastUpdatedByName

        End Get
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Primary Organization state.
    ''' </summary>
    Public Property IsPrimaryOrganization() As Boolean
        Get

            Return _blnIsPrimaryOrganization

        End Get
        Set(ByVal Value As Boolean)

            ' Setting this to True and saving clears the flag on the contact's other rows and sets
            ' it on this one.
            _blnIsPrimaryOrganization = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Notes.
    ''' </summary>
    Public Property Notes() As String
        Get

            Return _strNotes

        End Get
        Set(ByVal Value As String)

            _strNotes = Value

        End Set
    End Property
     
    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization JobTitle.
    ''' </summary>
    Public Property [JobTitle]() As String
        Get

            Return _strJobTitle

        End Get
        Set(ByVal Value As String)

            _strJobTitle = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization EmployeeID.
    ''' </summary>
    Public Property EmployeeID() As String
        Get

            Return _strEmployeeID

        End Get
        Set(ByVal Value As String)

            _strEmployeeID = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organizational Level 1.
    ''' </summary>
    Public Property OrganizationLevel1() As String
        Get

            Return _strOrganizationLevel1

        End Get
        Set(ByVal Value As String)

            _strOrganizationLevel1 = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organizational Level 2.
    ''' </summary>
    Public Property OrganizationLevel2() As String
        Get

            Return _strOrganizationLevel2

        End Get
        Set(ByVal Value As String)

            _strOrganizationLevel2 = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organizational Level 3.
    ''' </summary>
    Public Property OrganizationLevel3() As String
        Get

            Return _strOrganizationLevel3

        End Get
        Set(ByVal Value As String)

            _strOrganizationLevel3 = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organizational Level 4.
    ''' </summary>
    Public Property OrganizationLevel4() As String
        Get

            Return _strOrganizationLevel4

        End Get
        Set(ByVal Value As String)

            _strOrganizationLevel4 = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization AssistantName.
    ''' </summary>
    Public Property AssistantName() As String
        Get

            Return _strAssistantName

        End Get
        Set(ByVal Value As String)

            _strAssistantName = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization AssistantPhone.
    ''' </summary>
    Public Property AssistantPhone() As String
        Get

            Return _strAssistantPhone

        End Get
        Set(ByVal Value As String)

            _strAssistantPhone = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization ManagerName.
    ''' </summary>
    Public Property ManagerName() As String
        Get

            Return _strManagerName

        End Get
        Set(ByVal Value As String)

            _strManagerName = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization ManagerPhone.
    ''' </summary>
    Public Property ManagerPhone() As String
        Get

            Return _strManagerPhone

        End Get
        Set(ByVal Value As String)

            _strManagerPhone = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization Scheduled Maintenance Date.
    ''' </summary>
    Public Property ScheduledMaintenance() As DateTime
        Get

            Return _datScheduledMaintenance

        End Get
        Set(ByVal Value As DateTime)

            ' Only the date part is checked when saving: any time on 0001-01-01 is sent as NULL,
            ' and any other value is sent as given.
            _datScheduledMaintenance = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets / Sets the selected Contacts Organization Scheduled Maintenance Notes.
    ''' </summary>
    Public Property ScheduledMaintenanceNotes() As String
        Get

            Return _strMaintenanceNotes

        End Get
        Set(ByVal Value As String)

            _strMaintenanceNotes = Value

        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' This function loads the current Contacts Organization.
    ''' </summary>
    ''' <returns>Boolean which tells whether the Contacts Organization was found.</returns>
    Public Function GetContactOrganization() As Boolean
        ' Stays False when no row matches, and then every field keeps its previous value.
        Dim blnRecordFound As Boolean = False
        Dim objReader As SqlDataReader
        Dim objSql As SqlDatabase

        ' The two correlated subqueries turn the CreatedBy and LastUpdatedBy user IDs into display
        ' names in the same round trip; a user ID with no match in tbl_Users yields NULL, which
        ' becomes "" below.
        strSQL = "SELECT tbl_VCRMContactOrganization.*, " & _
                 "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContactOrganization.CreatedBy) As CreatedByName, " & _
                 "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContactOrganization.LastUpdatedBy) As LastUpdatedByName  " & _
                 "FROM tbl_VCRMContactOrganization WHERE tbl_VCRMContactOrganization.ContactID = '" & _guidContactID.ToString() & "' AND tbl_VCRMContactOrganization.OrganizationNumber = " & _intOrganizationNumber.ToString()

        ' The reader is opened before the Try, so an error while connecting or executing
        ' propagates without reaching the Finally block.
        objSql = New SqlDatabase(_strConnectionString)
        objReader = objSql.ExecuteReader(CommandType.Text, strSQL)
        Try

        ' Only the first matching row is read; ContactID plus OrganizationNumber is expected to
        ' identify at most one.
        If objReader.Read() Then
            blnRecordFound = True

            ' Each column is tested with IsDBNull before assignment, because assigning DBNull to a
            ' typed field throws; NULLs become MinValue, 0, "" or False.
            If Not IsDBNull(objReader("DateEntered")) Then
                _datDateEntered = objReader("DateEntered")
            Else
                _datDateEntered = DateTime.MinValue
            End If
            If Not IsDBNull(objReader("LastUpdated")) Then
                _datLastUpdated = objReader("LastUpdated")
            Else
                _datLastUpdated = DateTime.MinValue
            End If
            If Not IsDBNull(objReader("CreatedBy")) Then
                _intCreatedBy = objReader("CreatedBy")
            Else
                _intCreatedBy = 0
            End If
            ' CreatedByName and LastUpdatedByName exist only as aliases in this query, and nothing
            ' else in the class fills them.
            If Not IsDBNull(objReader("CreatedByName")) Then
                _strCreatedByName = objReader("CreatedByName")
            Else
                _strCreatedByName = ""
            End If
            If Not IsDBNull(objReader("LastUpdatedBy")) Then
                _intLastUpdatedBy = objReader("LastUpdatedBy")
            Else
                _intLastUpdatedBy = 0
            End If
            If Not IsDBNull(objReader("LastUpdatedByName")) Then
                _strLastUpdatedByName = objReader("LastUpdatedByName")
            Else
                _strLastUpdatedByName = ""
            End If
            ' A linked organization takes precedence: its ID is kept and the names come from
            ' tbl_VCRMOrganization rather than from this row. When the column is NULL,
            ' _guidOrganizationID is not reset and keeps whatever it held before.
            If Not IsDBNull(objReader("OrganizationID")) Then
                _guidOrganizationID = objReader("OrganizationID")

                ' Runs a second query through a separate SqlDatabase while this reader is still
                ' open. It overwrites strSQL, which is harmless here because this query has
                ' already been executed.
                GetManagedOrgInfo()
            Else
                ' Only rows without an organization link use their own Name1 and Name2 columns.
                If Not IsDBNull(objReader("Name1")) Then
                    _strName1 = objReader("Name1")
                Else
                    _strName1 = ""
                End If
                If Not IsDBNull(objReader("Name2")) Then
                    _strName2 = objReader("Name2")
                Else
                    _strName2 = ""
                End If
            End If
            ' There is no Else branch, so a NULL AddressID leaves _guidAddressID at its prior
            ' value, which is Guid.Empty on a fresh instance.
            If Not IsDBNull(objReader("AddressID")) Then
                _guidAddressID = objReader("AddressID")
            End If
            ' The database value is copied to the field, but this method never writes it back;
            ' only UpdatePrimaryOrganization changes the stored flag.
            If Not IsDBNull(objReader("IsPrimaryOrganization")) Then
                _blnIsPrimaryOrganization = objReader("IsPrimaryOrganization")
            Else
                _blnIsPrimaryOrganization = False
            End If
            If Not IsDBNull(objReader("Notes")) Then
                _strNotes = objReader("Notes")
            Else
                _strNotes = ""
            End If
            If Not IsDBNull(objReader("JobTitle")) Then
                _strJobTitle = objReader("JobTitle")
            Else
                _strJobTitle = ""
            End If
            If Not IsDBNull(objReader("EmployeeID")) Then
                _strEmployeeID = objReader("EmployeeID")
            Else
                _strEmployeeID = ""
            End If
            If Not IsDBNull(objReader("OrganizationLevel1")) Then
                _strOrganizationLevel1 = objReader("OrganizationLevel1")
            Else
                _strOrganizationLevel1 = ""
            End If
            If Not IsDBNull(objReader("OrganizationLevel2")) Then
                _strOrganizationLevel2 = objReader("OrganizationLevel2")
            Else
                _strOrganizationLevel2 = ""
            End If
            If Not IsDBNull(objReader("OrganizationLevel3")) Then
                _strOrganizationLevel3 = objReader("OrganizationLevel3")
            Else
                _strOrganizationLevel3 = ""
            End If
            If Not IsDBNull(objReader("OrganizationLevel4")) Then
                _strOrganizationLevel4 = objReader("OrganizationLevel4")
            Else
                _strOrganizationLevel4 = ""
            End If
            If Not IsDBNull(objReader("AssistantName")) Then
                _strAssistantName = objReader("AssistantName")
            Else
                _strAssistantName = ""
            End If
            If Not IsDBNull(objReader("AssistantPhone")) Then
                _strAssistantPhone = objReader("AssistantPhone")
            Else
                _strAssistantPhone = ""
            End If
            If Not IsDBNull(objReader("ManagerName")) Then
                _strManagerName = objReader("ManagerName")
            Else
                _strManagerName = ""
            End If
            If Not IsDBNull(objReader("ManagerPhone")) Then
                _strManagerPhone = objReader("ManagerPhone")
            Else
                _strManagerPhone = ""
            End If
            ' A NULL gives DateTime.MinValue, which Set treats as unset.
            If Not IsDBNull(objReader("ScheduledMaintenance")) Then
                _datScheduledMaintenance = objReader("ScheduledMaintenance")
            Else
                _datScheduledMaintenance = DateTime.MinValue
            End If
            If Not IsDBNull(objReader("ScheduledMaintenanceNotes")) Then
                _strMaintenanceNotes = objReader("ScheduledMaintenanceNotes")
            Else
                _strMaintenanceNotes = ""
            End If
        End If

        Finally
        ' Closing in Finally releases the reader, and the connection it holds, even when a
        ' conversion above throws.
        objReader.Close()
        objReader = Nothing
        End Try

        ' True means a row was found and the fields now reflect it, apart from AddressID and
        ' OrganizationID when those columns are NULL.
        Return blnRecordFound


    End Function

    ''' <summary>
    ''' This sub will insert or update the selected Contacts Organization.
    ''' </summary>
    Public Sub SetContactOrganization()

        Dim objHandler As SqlDatabase
        Dim cmdToExecute As System.Data.Common.DbCommand
        Dim _strInsertList As String
        Dim _strValuesList As String

        ' One SqlDatabase serves whichever command is built below; IsUpdateRecord and
        ' Get_NextOrganizationNumber open their own.
        objHandler = New SqlDatabase(_strConnectionString)

        ' Existence is checked by the current ContactID and OrganizationNumber. The check and the
        ' later write are separate statements with no transaction between them.
        If IsUpdateRecord(_guidContactID) Then
            ' The UPDATE leaves ContactID, OrganizationNumber, DateEntered, CreatedBy and
            ' IsPrimaryOrganization untouched; the primary flag is handled after the write.
            strSQL = "Update tbl_VCRMContactOrganization Set OrganizationID = @OrganizationID, Name1 = @Name1, " & _
                     "Name2 = @Name2, AddressID = @AddressID, LastUpdated = @LastUpdated, LastUpdatedBy = @LastUpdatedBy, " & _
                     "JobTitle = @JobTitle, EmployeeID = @EmployeeID, AssistantName = @AssistantName, " & _
                     "AssistantPhone = @AssistantPhone, ManagerName = @ManagerName, ManagerPhone = @ManagerPhone, " & _
                     "OrganizationLevel1 = @OrganizationLevel1, OrganizationLevel2 = @OrganizationLevel2, " & _
                     "OrganizationLevel3 = @OrganizationLevel3, OrganizationLevel4 = @OrganizationLevel4, " & _
                     "ScheduledMaintenance = @ScheduledMaintenance, ScheduledMaintenanceNotes = @ScheduledMaintenanceNotes, " & _
                     "Notes = @Notes " & _
                     "Where ContactID = '" & _guidContactID.ToString() & "' And OrganizationNumber = " & _intOrganizationNumber.ToString()

            'create database command object
            cmdToExecute = objHandler.GetSqlStringCommand(strSQL)

            ' Guid.Empty stands for no link and is stored as NULL, which GetContactOrganization
            ' reads back as taking names from the row itself.
            If _guidOrganizationID.Equals(Guid.Empty) Then
                objHandler.AddInParameter(cmdToExecute, "OrganizationID", System.Data.SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                objHandler.AddInParameter(cmdToExecute, "OrganizationID", System.Data.SqlDbType.UniqueIdentifier, _guidOrganizationID)
            End If
            objHandler.AddInParameter(cmdToExecute, "Name1", System.Data.SqlDbType.NVarChar, _strName1)
            objHandler.AddInParameter(cmdToExecute, "Name2", System.Data.SqlDbType.NVarChar, _strName2)
            If _guidAddressID.Equals(Guid.Empty) Then
                objHandler.AddInParameter(cmdToExecute, "AddressID", System.Data.SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                objHandler.AddInParameter(cmdToExecute, "AddressID", System.Data.SqlDbType.UniqueIdentifier, _guidAddressID)
            End If
            ' The current local time is passed as a formatted string with whole seconds; the
            ' provider converts it to the DateTime parameter.
            objHandler.AddInParameter(cmdToExecute, "LastUpdated", System.Data.SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            objHandler.AddInParameter(cmdToExecute, "LastUpdatedBy", System.Data.SqlDbType.Int, _intLastUpdatedBy)
            objHandler.AddInParameter(cmdToExecute, "JobTitle", System.Data.SqlDbType.NVarChar, _strJobTitle)
            objHandler.AddInParameter(cmdToExecute, "EmployeeID", System.Data.SqlDbType.NVarChar, _strEmployeeID)
            objHandler.AddInParameter(cmdToExecute, "AssistantName", System.Data.SqlDbType.NVarChar, _strAssistantName)
            objHandler.AddInParameter(cmdToExecute, "AssistantPhone", System.Data.SqlDbType.NVarChar, _strAssistantPhone)
            objHandler.AddInParameter(cmdToExecute, "ManagerName", System.Data.SqlDbType.NVarChar, _strManagerName)
            objHandler.AddInParameter(cmdToExecute, "ManagerPhone", System.Data.SqlDbType.NVarChar, _strManagerPhone)
            objHandler.AddInParameter(cmdToExecute, "OrganizationLevel1", System.Data.SqlDbType.NVarChar, _strOrganizationLevel1)
            objHandler.AddInParameter(cmdToExecute, "OrganizationLevel2", System.Data.SqlDbType.NVarChar, _strOrganizationLevel2)
            objHandler.AddInParameter(cmdToExecute, "OrganizationLevel3", System.Data.SqlDbType.NVarChar, _strOrganizationLevel3)
            objHandler.AddInParameter(cmdToExecute, "OrganizationLevel4", System.Data.SqlDbType.NVarChar, _strOrganizationLevel4)
            ' Formatting to a date string means DateTime.MinValue, and any time on its date, is
            ' sent as NULL instead of a date.
            If Format(_datScheduledMaintenance, "yyyy-MM-dd") = "0001-01-01" Then
                objHandler.AddInParameter(cmdToExecute, "ScheduledMaintenance", System.Data.SqlDbType.DateTime, DBNull.Value)
            Else
                objHandler.AddInParameter(cmdToExecute, "ScheduledMaintenance", System.Data.SqlDbType.DateTime, _datScheduledMaintenance)
            End If
            objHandler.AddInParameter(cmdToExecute, "ScheduledMaintenanceNotes", System.Data.SqlDbType.NVarChar, _strMaintenanceNotes)
            objHandler.AddInParameter(cmdToExecute, "Notes", System.Data.SqlDbType.NVarChar, _strNotes)
        Else

            ' Number 1 is kept as given; every other value, including the default 0, is replaced
            ' with the next free number. For example, a contact whose rows are numbered 1 and 3
            ' gets 4, and a contact with no rows gets 2.
            If _intOrganizationNumber <> 1 Then
                _intOrganizationNumber = Get_NextOrganizationNumber()
            End If

            ' The column list and the parameter list must stay in the same order and have the same
            ' length; IsPrimaryOrganization is not among them, so a new row gets the table's
            ' default until UpdatePrimaryOrganization runs.
            _strInsertList = "(ContactID, OrganizationNumber, OrganizationID, Name1, Name2, AddressID, DateEntered, " & _
                             "LastUpdated, CreatedBy, LastUpdatedBy, JobTitle, EmployeeID, AssistantName, AssistantPhone, " & _
                             "ManagerName, ManagerPhone, OrganizationLevel1, OrganizationLevel2, OrganizationLevel3, " & _
                             "OrganizationLevel4, ScheduledMaintenance, ScheduledMaintenanceNotes, Notes)"
           
            _strValuesList = "(@ContactID, @OrganizationNumber, @OrganizationID, @Name1, @Name2, @AddressID, @DateEntered, " & _
                             "@LastUpdated, @CreatedBy, @LastUpdatedBy, @JobTitle, @EmployeeID, @AssistantName, @AssistantPhone, " & _
                             "@ManagerName, @ManagerPhone, @OrganizationLevel1, @OrganizationLevel2, @OrganizationLevel3, " & _
                             "@OrganizationLevel4, @ScheduledMaintenance, @ScheduledMaintenanceNotes, @Notes)"

            strSQL = "Insert Into tbl_VCRMContactOrganization " & _strInsertList & " Values " & _strValuesList
            'create database command object

            cmdToExecute = objHandler.GetSqlStringCommand(strSQL)

            ' Only the INSERT passes ContactID as a parameter; the UPDATE puts it in its WHERE
            ' clause.
            objHandler.AddInParameter(cmdToExecute, "ContactID", System.Data.SqlDbType.UniqueIdentifier, _guidContactID)
            objHandler.AddInParameter(cmdToExecute, "OrganizationNumber", System.Data.SqlDbType.Int, _intOrganizationNumber)
            If _guidOrganizationID.Equals(Guid.Empty) Then
                objHandler.AddInParameter(cmdToExecute, "OrganizationID", System.Data.SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                objHandler.AddInParameter(cmdToExecute, "OrganizationID", System.Data.SqlDbType.UniqueIdentifier, _guidOrganizationID)
            End If
            objHandler.AddInParameter(cmdToExecute, "Name1", System.Data.SqlDbType.NVarChar, _strName1)
            objHandler.AddInParameter(cmdToExecute, "Name2", System.Data.SqlDbType.NVarChar, _strName2)
            If _guidAddressID.Equals(Guid.Empty) Then
                objHandler.AddInParameter(cmdToExecute, "AddressID", System.Data.SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                objHandler.AddInParameter(cmdToExecute, "AddressID", System.Data.SqlDbType.UniqueIdentifier, _guidAddressID)
            End If
            ' DateEntered and LastUpdated come from two separate Now() calls, so they can differ
            ' by a second when the clock ticks between them.
            objHandler.AddInParameter(cmdToExecute, "DateEntered", System.Data.SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            objHandler.AddInParameter(cmdToExecute, "LastUpdated", System.Data.SqlDbType.DateTime, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
            ' CreatedBy is written only here, so a record's creator is fixed when the row is first
            ' inserted.
            objHandler.AddInParameter(cmdToExecute, "CreatedBy", System.Data.SqlDbType.Int, _intCreatedBy)
            objHandler.AddInParameter(cmdToExecute, "LastUpdatedBy", System.Data.SqlDbType.Int, _intLastUpdatedBy)
            objHandler.AddInParameter(cmdToExecute, "JobTitle", System.Data.SqlDbType.NVarChar, _strJobTitle)
            objHandler.AddInParameter(cmdToExecute, "EmployeeID", System.Data.SqlDbType.NVarChar, _strEmployeeID)
            objHandler.AddInParameter(cmdToExecute, "AssistantName", System.Data.SqlDbType.NVarChar, _strAssistantName)
            objHandler.AddInParameter(cmdToExecute, "AssistantPhone", System.Data.SqlDbType.NVarChar, _strAssistantPhone)
            objHandler.AddInParameter(cmdToExecute, "ManagerName", System.Data.SqlDbType.NVarChar, _strManagerName)
            objHandler.AddInParameter(cmdToExecute, "ManagerPhone", System.Data.SqlDbType.NVarChar, _strManagerPhone)
            objHandler.AddInParameter(cmdToExecute, "OrganizationLevel1", System.Data.SqlDbType.NVarChar, _strOrganizationLevel1)
            objHandler.AddInParameter(cmdToExecute, "OrganizationLevel2", System.Data.SqlDbType.NVarChar, _strOrganizationLevel2)
            objHandler.AddInParameter(cmdToExecute, "OrganizationLevel3", System.Data.SqlDbType.NVarChar, _strOrganizationLevel3)
            objHandler.AddInParameter(cmdToExecute, "OrganizationLevel4", System.Data.SqlDbType.NVarChar, _strOrganizationLevel4)
            If Format(_datScheduledMaintenance, "yyyy-MM-dd") = "0001-01-01" Then
                objHandler.AddInParameter(cmdToExecute, "ScheduledMaintenance", System.Data.SqlDbType.DateTime, DBNull.Value)
            Else
                objHandler.AddInParameter(cmdToExecute, "ScheduledMaintenance", System.Data.SqlDbType.DateTime, _datScheduledMaintenance)
            End If
            objHandler.AddInParameter(cmdToExecute, "ScheduledMaintenanceNotes", System.Data.SqlDbType.NVarChar, _strMaintenanceNotes)
            objHandler.AddInParameter(cmdToExecute, "Notes", System.Data.SqlDbType.NVarChar, _strNotes)
        End If

        ' The row must be written before the primary flag is moved, because
        ' UpdatePrimaryOrganization sets the flag on the row with this key and would find nothing
        ' for a new record.
        objHandler.ExecuteNonQuery(cmdToExecute)

        ' Update Primary if Selected.
        If _blnIsPrimaryOrganization Then
            ' Runs only when the flag is True; saving with False leaves the contact's existing
            ' primary row as it was.
            UpdatePrimaryOrganization()
        End If
    End Sub

    ''' <summary>
    ''' This subroutine will load the current Contacts Organization name.
    ''' </summary>
    Public Sub GetManagedOrgInfo()
        Dim objReader As SqlDataReader
        Dim objSql As SqlDatabase

        ' Looks up the organization by _guidOrganizationID, which must already be set, as
        ' GetContactOrganization does before calling this.
        strSQL = "Select Name1, Name2 From tbl_VCRMOrganization Where OrganizationID = '" & _guidOrganizationID.ToString() & "'"

        objSql = New SqlDatabase(_strConnectionString)
        objReader = objSql.ExecuteReader(CommandType.Text, strSQL)

        ' When no organization matches, Name1 and Name2 keep their current values.
        If objReader.Read() Then
            ' ToString turns a DBNull column into an empty string, so no IsDBNull check is needed
            ' here.
            _strName1 = objReader("Name1").ToString()
            _strName2 = objReader("Name2").ToString()
        End If
        ' There is no Try/Finally here, so an exception while reading skips this Close.
        objReader.Close()
        objReader = Nothing
    End Sub

    ''' <summary>
    ''' This subroutine will update the Contacts Primary Organization.
    ''' </summary>
    Public Sub UpdatePrimaryOrganization()
        ' Two separate statements run on this database with no transaction between them, so
        ' between the first and second no row for the contact is marked primary.
        Dim objSql As SqlDatabase = New SqlDatabase(_strConnectionString)

        ' Clearing is skipped when the flag is False, so calling this method directly in that
        ' state only sets the current row without touching the others.
        If _blnIsPrimaryOrganization = True Then
            ' Clears the flag on every organization row for the contact, including the current
            ' one, which the next statement sets again.
            strSQL = "Update tbl_VCRMContactOrganization Set IsPrimaryOrganization = 0 " & _
                     "Where ContactID = '" & _guidContactID.ToString() & "'"
            objSql.ExecuteNonQuery(CommandType.Text, strSQL)
        End If
        ' Marks only the row for the current ContactID and OrganizationNumber; if that row does
        ' not exist, nothing is updated and no error is raised.
        strSQL = "Update tbl_VCRMContactOrganization Set IsPrimaryOrganization = 1 " & _
                 "Where ContactID = '" & _guidContactID.ToString() & "' And " & _
                  "OrganizationNumber = " & _intOrganizationNumber

        objSql.ExecuteNonQuery(CommandType.Text, strSQL)
    End Sub

    ''' <summary>
    ''' Takes the contact ID as a parameter but uses the instance's _intOrganizationNumber for the
    ''' other half of the key.
    ''' </summary>
    Public Function IsUpdateRecord(ByVal ContactID As Guid) As Boolean
        Dim blnIsUpdateRecord As Boolean = False
        Dim objReader As SqlDataReader
        Dim objSql As SqlDatabase

        objSql = New SqlDatabase(_strConnectionString)

        ' EmployeeID is selected only so that a row comes back; any matching row counts, even one
        ' whose EmployeeID is NULL.
        strSQL = "Select EmployeeID From tbl_VCRMContactOrganization " & _
                 "Where ContactID = '" & ContactID.ToString() & "' And " & _
                 "OrganizationNumber = " & _intOrganizationNumber

        objReader = objSql.ExecuteReader(CommandType.Text, strSQL)

        ' Any returned row means the key is taken and SetContactOrganization will UPDATE it rather
        ' than INSERT.
        If objReader.Read() Then
            blnIsUpdateRecord = True
        End If
        objReader.Close()

        Return blnIsUpdateRecord
    End Function


    ''' <summary>
    ''' This function returns the next Contacts Organization Number.
    ''' </summary>
    ''' <returns>Integer which represents the Next Contacts Organization number that will be used to link multiple organizations to a contact.</returns>
    Public Function Get_NextOrganizationNumber() As Integer
        ' Starting at 2 means a contact with no rows yet gets number 2, leaving 1 for callers that
        ' set it explicitly.
        Dim intNextOrganizationNumber As Integer = 2
        Dim objReader As SqlDataReader
        Dim objSql As SqlDatabase

        objSql = New SqlDatabase(_strConnectionString)

        ' Sorting descending and taking the top row yields the highest number in use for this
        ' contact; gaps below it are never reused.
        strSQL = "Select Top 1 OrganizationNumber From tbl_VCRMContactOrganization " & _
                 "Where ContactID = '" & _guidContactID.ToString() & "' Order By OrganizationNumber DESC"

        objReader = objSql.ExecuteReader(CommandType.Text, strSQL)

        If objReader.Read() Then
            ' Adds one to the highest existing number; for example, a contact whose highest number
            ' is 5 gets 6.
            intNextOrganizationNumber = CInt(objReader("OrganizationNumber")) + 1
        End If
        objReader.Close()
        objReader = Nothing

        Return intNextOrganizationNumber

    End Function

#End Region

End Class
