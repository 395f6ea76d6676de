' Reads, writes and looks up one address row in tbl_VCRMAddresses that belongs to a parent record,
' identified by ParentID together with ParentTypeID. A caller sets the connection string and the
' parent keys, then picks the row by AddressID, by AddressNumber, or by the IsMailingAddress flag.
' Get_AddressDetails copies that row into the private fields, and Set_AddressDetails writes the
' fields back. Set_AddressDetails asks IsUpdateRecord whether to UPDATE or INSERT, takes a number
' from Get_NextAddressNumber for new rows, and calls Clear_IsMailingAddress_Status first when the
' flag is set. Each data method opens its own SqlDatabase from the stored connection string and
' reuses the shared strSQL field for its command text.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

''' <summary>
''' A mutable record with no constructor: strings start as "", flags as False, numbers as 0 and
''' GUIDs as Guid.Empty until a load or a save fills them. The read-only name properties change only
''' through Get_AddressDetails, GetStateNameByID or GetCountryNameByID.
''' </summary>
Public Class AddressDetails
    ''' <summary>
    ''' Every data method passes this to New SqlDatabase, so it must be set before any of them is
    ''' called.
    ''' </summary>
    Private _strConnectionString As String
    ''' <summary>
    ''' Guid.Empty means the ID is not known yet; the lookup, update and existence checks then match
    ''' on AddressNumber instead, or on the mailing flag in Get_AddressDetails.
    ''' </summary>
    Private _guidAddressID As Guid
    ''' <summary>
    ''' Set only when a row is loaded; a save writes the current time to the database but leaves
    ''' this field and _datLastUpdated unchanged.
    ''' </summary>
    Private _datDateEntered As Date
    Private _datLastUpdated As Date
    ''' <summary>
    ''' User IDs. CreatedBy is written only on insert, while LastUpdatedBy is written on both insert
    ''' and update.
    ''' </summary>
    Private _intCreatedBy As Integer
    Private _intLastUpdatedBy As Integer
    ''' <summary>
    ''' Filled on load from a subquery that joins the user's FirstName and LastName with a space. A
    ''' missing user leaves the field as "".
    ''' </summary>
    Private _strCreatedByName As String = ""
    Private _strLastUpdatedByName As String = ""
    ''' <summary>
    ''' Every query and statement in the class filters on ParentID and ParentTypeID. The one
    ''' exception is Clear_IsMailingAddress_Status, which filters on ParentID alone.
    ''' </summary>
    Private _guidParentID As Guid
    Private _intParentTypeID As Integer
    ''' <summary>
    ''' Position of this address under its parent. A value of 0 at insert time is replaced with the
    ''' result of Get_NextAddressNumber.
    ''' </summary>
    Private _intAddressNumber As Integer
    Private _intAddressTypeID As Integer
    ''' <summary>
    ''' Filled on load from tbl_VCRMAddressTypes through a LEFT join, so it is "" when the type row
    ''' is missing.
    ''' </summary>
    Private _strAddressTypeName As String = ""
    Private _strAddressName As String = ""
    Private _strAddress1 As String = ""
    Private _strAddress2 As String = ""
    Private _strAddress3 As String = ""
    Private _strCity As String = ""
    Private _intStateID As Integer
    Private _strStateName As String = ""
    ''' <summary>
    ''' Read from the address row's own CountryID column. _strCountryName, by contrast, comes
    ''' through the state's country, so the two can disagree.
    ''' </summary>
    Private _intCountryID As Integer
    Private _strCountryName As String = ""
    Private _strZip As String = ""
    Private _strEmailAddress1 As String = ""
    Private _strEmailAddress2 As String = ""
    Private _strEmailAddress3 As String = ""
    Private _strTelephone1 As String = ""
    Private _strTelephone2 As String = ""
    Private _strTelephone3 As String = ""
    Private _strFax1 As String = ""
    Private _strFax2 As String = ""
    Private _strWebSiteURL As String = ""
    Private _strFTPSiteURL As String = ""
    Private _datScheduledMaintenance As Date
    Private _strMaintenanceNotes As String = ""
    Private _blnIsPrivate As Boolean = False
    ''' <summary>
    ''' Serves two roles: on load with an empty AddressID it chooses the mailing-address query, and
    ''' on save it triggers clearing the flag on the parent's other addresses.
    ''' </summary>
    Private _blnIsMailingAddress As Boolean = False
    Private _blnIsDisabled As Boolean = False
    Private _blnLinkToOrganization As Boolean = False
    ''' <summary>
    ''' Shared scratch text for the last command built; every data method overwrites it before
    ''' executing.
    ''' </summary>
    Private strSQL As String

    Public Property ConnectionString As String
        Get
            Return _strConnectionString
        End Get
        Set(value As String)
            _strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Leave this as Guid.Empty to look up or save by AddressNumber. After a successful load, after
    ''' an insert, or after an update by number, it holds the row's ID.
    ''' </summary>
    Public Property AddressID As Guid
        Get
            Return _guidAddressID
        End Get
        Set(value As Guid)
            _guidAddressID = value
        End Set
    End Property

    Public Property AddressTypeID As Integer
        Get
            Return _intAddressTypeID
        End Get
        Set(value As Integer)
            _intAddressTypeID = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only; set only by Get_AddressDetails.
    ''' </summary>
    Public ReadOnly Property AddressTypeName As String
        Get
            Return _strAddressTypeName
        End Get
    End Property

    ''' <summary>
    ''' Stays at the default Date (year 1) until a row with a non-NULL DateEntered has been loaded.
    ''' </summary>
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

    Public ReadOnly Property CreatedByName As String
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

    Public ReadOnly Property LastUpdatedByName As String
        Get
            Return _strLastUpdatedByName
        End Get
    End Property

    Public Property ParentID As Guid
        Get
            Return _guidParentID
        End Get
        Set(ByVal Value As Guid)
            _guidParentID = Value
        End Set
    End Property

    Public Property ParentTypeID As Integer
        Get
            Return _intParentTypeID
        End Get
        Set(ByVal Value As Integer)
            _intParentTypeID = Value
        End Set
    End Property

    ''' <summary>
    ''' Used as the key when AddressID is empty. When it is 0 at insert time, the number from
    ''' Get_NextAddressNumber is stored here and in the new row.
    ''' </summary>
    Public Property AddressNumber() As Integer
        Get
            Return _intAddressNumber
        End Get
        Set(ByVal Value As Integer)
            _intAddressNumber = Value
        End Set
    End Property

    Public Property AddressName As String
        Get
            Return _strAddressName
        End Get
        Set(value As String)
            _strAddressName = value
        End Set
    End Property

    Public Property Address1 As String
        Get
            Return _strAddress1
        End Get
        Set(value As String)
            _strAddress1 = value
        End Set
    End Property

    Public Property Address2 As String
        Get
            Return _strAddress2
        End Get
        Set(value As String)
            _strAddress2 = value
        End Set
    End Property

    Public Property Address3 As String
        Get
            Return _strAddress3
        End Get
        Set(value As String)
            _strAddress3 = value
        End Set
    End Property

    Public Property City As String
        Get
            Return _strCity
        End Get
        Set(value As String)
            _strCity = value
        End Set
    End Property

    Public Property StateID As Integer
        Get
            Return _intStateID
        End Get
        Set(value As Integer)
            _intStateID = value
        End Set
    End Property

    ''' <summary>
    ''' Setting StateID does not refresh this; call GetStateNameByID or reload to bring it into
    ''' line.
    ''' </summary>
    Public ReadOnly Property StateName As String
        Get
            Return _strStateName
        End Get
    End Property

    Public Property CountryID As Integer
        Get
            Return _intCountryID
        End Get
        Set(value As Integer)
            _intCountryID = value
        End Set
    End Property

    ''' <summary>
    ''' Setting CountryID does not refresh this; call GetCountryNameByID or reload to bring it into
    ''' line.
    ''' </summary>
    Public ReadOnly Property CountryName As String
        Get
            Return _strCountryName
        End Get
    End Property

    Public Property Zip As String
        Get
            Return _strZip
        End Get
        Set(value As String)
            _strZip = value
        End Set
    End Property

    Public Property EmailAddress1 As String
        Get
            Return _strEmailAddress1
        End Get
        Set(value As String)
            _strEmailAddress1 = value
        End Set
    End Property

    Public Property EmailAddress2 As String
        Get
            Return _strEmailAddress2
        End Get
        Set(value As String)
            _strEmailAddress2 = value
        End Set
    End Property

    Public Property EmailAddress3 As String
        Get
            Return _strEmailAddress3
        End Get
        Set(value As String)
            _strEmailAddress3 = value
        End Set
    End Property

    Public Property Telephone1 As String
        Get
            Return _strTelephone1
        End Get
        Set(value As String)
            _strTelephone1 = value
        End Set
    End Property

    Public Property Telephone2 As String
        Get
            Return _strTelephone2
        End Get
        Set(value As String)
            _strTelephone2 = value
        End Set
    End Property

    Public Property Telephone3 As String
        Get
            Return _strTelephone3
        End Get
        Set(value As String)
            _strTelephone3 = value
        End Set
    End Property

    Public Property Fax1 As String
        Get
            Return _strFax1
        End Get
        Set(value As String)
            _strFax1 = value
        End Set
    End Property

    Public Property Fax2 As String
        Get
            Return _strFax2
        End Get
        Set(value As String)
            _strFax2 = value
        End Set
    End Property

    Public Property WebSiteURL As String
        Get
            Return _strWebSiteURL
        End Get
        Set(value As String)
            _strWebSiteURL = value
        End Set
    End Property

    Public Property FTPSiteURL As String
        Get
            Return _strFTPSiteURL
        End Get
        Set(value As String)
            _strFTPSiteURL = value
        End Set
    End Property

    ''' <summary>
    ''' The default Date (year 1) is saved as NULL, and a NULL read back gives the default Date.
    ''' </summary>
    Public Property ScheduledMaintenance() As Date
        Get
            Return _datScheduledMaintenance
        End Get
        Set(value As Date)
            _datScheduledMaintenance = value
        End Set
    End Property

    Public Property MaintenanceNotes() As String
        Get
            Return _strMaintenanceNotes
        End Get
        Set(value As String)
            _strMaintenanceNotes = value
        End Set
    End Property

    Public Property IsPrivate() As Boolean
        Get
            Return _blnIsPrivate
        End Get
        Set(value As Boolean)
            _blnIsPrivate = value
        End Set
    End Property

    ''' <summary>
    ''' Besides being stored, a True value makes Set_AddressDetails first clear the mailing flag on
    ''' every address of the same ParentID.
    ''' </summary>
    Public Property IsMailingAddress() As Boolean
        Get
            Return _blnIsMailingAddress
        End Get
        Set(value As Boolean)
            _blnIsMailingAddress = value
        End Set
    End Property

    Public Property IsDisabled() As Boolean
        Get
            Return _blnIsDisabled
        End Get
        Set(value As Boolean)
            _blnIsDisabled = value
        End Set
    End Property

    Public Property LinkToOrganization() As Boolean
        Get
            Return _blnLinkToOrganization
        End Get
        Set(value As Boolean)
            _blnLinkToOrganization = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True and overwrites nearly every field when a row is found. With no match it returns
    ''' False and keeps the current field values. The key comes from the object's state: an empty
    ''' AddressID with IsMailingAddress False matches AddressNumber, an empty AddressID with
    ''' IsMailingAddress True matches the flagged row, and any other AddressID matches that ID. If
    ''' several rows match, only the first one read is used.
    ''' </summary>
    Public Function Get_AddressDetails() As Boolean
        Dim blnReturnValue As Boolean = False
        Dim drData As SqlDataReader

        ' Both sides are always evaluated because the operator is And, not AndAlso; that is
        ' harmless here since both are plain field tests.
        If _guidAddressID.Equals(Guid.Empty) And Not _blnIsMailingAddress Then
            ' The LEFT joins keep the address even when its state, country or type row is missing,
            ' and the CASE expressions turn missing names into ''. The country is joined through
            ' the state's CountryID, so an address with StateID 0 and no matching state row loads
            ' CountryName as "".
            strSQL = "SELECT tbl_VCRMAddresses.*, tbl_VCRMAddressTypes.AddressType, (CASE WHEN tbl_VCRMStateProvince.StateName IS NULL THEN '' ELSE tbl_VCRMStateProvince.StateName END) As StateName, " &
                "(CASE WHEN tbl_VCRMCountries.CountryName IS NULL THEN '' ELSE tbl_VCRMCountries.CountryName END) As CountryName, " &
                "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMAddresses.CreatedBy) As CreatedByName, " &
                "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMAddresses.LastUpdatedBy) As LastUpdatedByName " &
                "FROM tbl_VCRMAddresses LEFT OUTER JOIN tbl_VCRMStateProvince ON tbl_VCRMStateProvince.StateID = tbl_VCRMAddresses.StateID " &
                "LEFT OUTER JOIN tbl_VCRMCountries ON tbl_VCRMCountries.CountryID = tbl_VCRMStateProvince.CountryID " &
                "LEFT OUTER JOIN tbl_VCRMAddressTypes ON tbl_VCRMAddressTypes.AddressTypeID = tbl_VCRMAddresses.AddressTypeID " &
                "WHERE tbl_VCRMAddresses.ParentID = '" & _guidParentID.ToString & "' " &
                " AND tbl_VCRMAddresses.ParentTypeID = " & _intParentTypeID & " AND tbl_VCRMAddresses.AddressNumber = " & _intAddressNumber
        ElseIf _guidAddressID.Equals(Guid.Empty) And _blnIsMailingAddress Then
            ' The mailing-address branch ignores AddressNumber entirely and returns whichever row
            ' of the parent has IsMailingAddress = 1.
            strSQL = "SELECT tbl_VCRMAddresses.*, tbl_VCRMAddressTypes.AddressType, (CASE WHEN tbl_VCRMStateProvince.StateName IS NULL THEN '' ELSE tbl_VCRMStateProvince.StateName END) As StateName, " &
                "(CASE WHEN tbl_VCRMCountries.CountryName IS NULL THEN '' ELSE tbl_VCRMCountries.CountryName END) As CountryName, " &
                "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMAddresses.CreatedBy) As CreatedByName, " &
                "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMAddresses.LastUpdatedBy) As LastUpdatedByName " &
                "FROM tbl_VCRMAddresses LEFT OUTER JOIN tbl_VCRMStateProvince ON tbl_VCRMStateProvince.StateID = tbl_VCRMAddresses.StateID " &
                "LEFT OUTER JOIN tbl_VCRMCountries ON tbl_VCRMCountries.CountryID = tbl_VCRMStateProvince.CountryID " &
                "LEFT OUTER JOIN tbl_VCRMAddressTypes ON tbl_VCRMAddressTypes.AddressTypeID = tbl_VCRMAddresses.AddressTypeID " &
                "WHERE tbl_VCRMAddresses.ParentID = '" & _guidParentID.ToString & "' " &
                " AND tbl_VCRMAddresses.ParentTypeID = " & _intParentTypeID & " AND tbl_VCRMAddresses.IsMailingAddress = 1"
        Else
            ' Reached whenever AddressID is set, whatever IsMailingAddress holds, so a known ID
            ' always takes precedence over the other keys.
            strSQL = "SELECT tbl_VCRMAddresses.*, tbl_VCRMAddressTypes.AddressType, (CASE WHEN tbl_VCRMStateProvince.StateName IS NULL THEN '' ELSE tbl_VCRMStateProvince.StateName END) As StateName, " &
                "(CASE WHEN tbl_VCRMCountries.CountryName IS NULL THEN '' ELSE tbl_VCRMCountries.CountryName END) As CountryName, " &
                "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMAddresses.CreatedBy) As CreatedByName, " &
                "(SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMAddresses.LastUpdatedBy) As LastUpdatedByName " &
                "FROM tbl_VCRMAddresses LEFT OUTER JOIN tbl_VCRMStateProvince ON tbl_VCRMStateProvince.StateID = tbl_VCRMAddresses.StateID " &
                "LEFT OUTER JOIN tbl_VCRMCountries ON tbl_VCRMCountries.CountryID = tbl_VCRMStateProvince.CountryID " &
                "LEFT OUTER JOIN tbl_VCRMAddressTypes ON tbl_VCRMAddressTypes.AddressTypeID = tbl_VCRMAddresses.AddressTypeID " &
                "WHERE tbl_VCRMAddresses.ParentID = '" & _guidParentID.ToString & "' " &
                " AND tbl_VCRMAddresses.ParentTypeID = " & _intParentTypeID & " AND tbl_VCRMAddresses.AddressID = '" & _guidAddressID.ToString & "'"
        End If
        ' The SqlDataReader is cast from the value ExecuteReader returns; it stays open until the
        ' Close call at the end of the method.
        drData = CType(New SqlDatabase(_strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        If drData.Read Then
            blnReturnValue = True
            If Not IsDBNull(drData.Item("DateEntered")) Then
                _datDateEntered = CDate(drData.Item("DateEntered"))
            Else
                ' Nothing for a Date in Visual Basic is the default Date (year 1).
                _datDateEntered = Nothing
            End If
            If Not IsDBNull(drData.Item("LastUpdated")) Then
                _datLastUpdated = CDate(drData.Item("LastUpdated"))
            Else
                _datLastUpdated = Nothing
            End If
            If Not IsDBNull(drData.Item("CreatedBy")) Then
                _intCreatedBy = CInt(drData.Item("CreatedBy"))
            Else
                _intCreatedBy = 0
            End If
            If Not IsDBNull(drData.Item("CreatedByName")) Then
                _strCreatedByName = CStr(drData.Item("CreatedByName"))
            Else
                _strCreatedByName = ""
            End If
            If Not IsDBNull(drData.Item("LastUpdatedBy")) Then
                _intLastUpdatedBy = CInt(drData.Item("LastUpdatedBy"))
            Else
                _intLastUpdatedBy = 0
            End If
            If Not IsDBNull(drData.Item("LastUpdatedByName")) Then
                _strLastUpdatedByName = CStr(drData.Item("LastUpdatedByName"))
            Else
                _strLastUpdatedByName = ""
            End If
            ' AddressID and ParentID are assigned without a DBNull test, so a row is expected to
            ' have both. Loading by number or by mailing flag is what fills in a previously empty
            ' AddressID.
            _guidAddressID = drData.Item("AddressID")
            _guidParentID = drData.Item("ParentID")
            If Not IsDBNull(drData.Item("ParentTypeID")) Then
                _intParentTypeID = CInt(drData.Item("ParentTypeID"))
            Else
                _intParentTypeID = 0
            End If
            If Not IsDBNull(drData.Item("AddressNumber")) Then
                _intAddressNumber = CInt(drData.Item("AddressNumber"))
            Else
                _intAddressNumber = 0
            End If
            If Not IsDBNull(drData.Item("AddressTypeID")) Then
                _intAddressTypeID = CInt(drData.Item("AddressTypeID"))
            Else
                _intAddressTypeID = 0
            End If
            If Not IsDBNull(drData.Item("AddressType")) Then
                _strAddressTypeName = CStr(drData.Item("AddressType"))
            Else
                _strAddressTypeName = ""
            End If
            If Not IsDBNull(drData.Item("AddressName")) Then
                _strAddressName = CStr(drData.Item("AddressName"))
            Else
                _strAddressName = ""
            End If
            If Not IsDBNull(drData.Item("Address1")) Then
                _strAddress1 = CStr(drData.Item("Address1"))
            Else
                _strAddress1 = ""
            End If
            If Not IsDBNull(drData.Item("Address2")) Then
                _strAddress2 = CStr(drData.Item("Address2"))
            Else
                _strAddress2 = ""
            End If
            If Not IsDBNull(drData.Item("Address3")) Then
                _strAddress3 = CStr(drData.Item("Address3"))
            Else
                _strAddress3 = ""
            End If
            If Not IsDBNull(drData.Item("City")) Then
                _strCity = CStr(drData.Item("City"))
            Else
                _strCity = ""
            End If
            If Not IsDBNull(drData.Item("StateID")) Then
                _intStateID = CInt(drData.Item("StateID"))
            Else
                _intStateID = 0
            End If
            If Not IsDBNull(drData.Item("StateName")) Then
                _strStateName = CStr(drData.Item("StateName"))
            Else
                _strStateName = ""
            End If
            If Not IsDBNull(drData.Item("CountryID")) Then
                _intCountryID = CInt(drData.Item("CountryID"))
            Else
                _intCountryID = 0
            End If
            If Not IsDBNull(drData.Item("CountryName")) Then
                _strCountryName = CStr(drData.Item("CountryName"))
            Else
                _strCountryName = ""
            End If
            If Not IsDBNull(drData.Item("Zip")) Then
                _strZip = CStr(drData.Item("Zip"))
            Else
                _strZip = ""
            End If
            If Not IsDBNull(drData.Item("EmailAddress1")) Then
                _strEmailAddress1 = CStr(drData.Item("EmailAddress1"))
            Else
                _strEmailAddress1 = ""
            End If
            If Not IsDBNull(drData.Item("EmailAddress2")) Then
                _strEmailAddress2 = CStr(drData.Item("EmailAddress2"))
            Else
                _strEmailAddress2 = ""
            End If
            If Not IsDBNull(drData.Item("EmailAddress3")) Then
                _strEmailAddress3 = CStr(drData.Item("EmailAddress3"))
            Else
                _strEmailAddress3 = ""
            End If
            If Not IsDBNull(drData.Item("Telephone1")) Then
                _strTelephone1 = CStr(drData.Item("Telephone1"))
            Else
                _strTelephone1 = ""
            End If
            If Not IsDBNull(drData.Item("Telephone2")) Then
                _strTelephone2 = CStr(drData.Item("Telephone2"))
            Else
                _strTelephone2 = ""
            End If
            If Not IsDBNull(drData.Item("Telephone3")) Then
                _strTelephone3 = CStr(drData.Item("Telephone3"))
            Else
                _strTelephone3 = ""
            End If
            If Not IsDBNull(drData.Item("Fax1")) Then
                _strFax1 = CStr(drData.Item("Fax1"))
            Else
                _strFax1 = ""
            End If
            If Not IsDBNull(drData.Item("Fax2")) Then
                _strFax2 = CStr(drData.Item("Fax2"))
            Else
                _strFax2 = ""
            End If
            If Not IsDBNull(drData.Item("WebSiteURL")) Then
                If CStr(drData.Item("WebSiteURL")) <> "" Then
                    If InStr(CStr(drData.Item("WebSiteURL")), "http://") <> 0 Or InStr(CStr(drData.Item("WebSiteURL")), "https://") <> 0 Then
                        _strWebSiteURL = CStr(drData.Item("WebSiteURL"))
                    Else
                        _strWebSiteURL = "http://" & CStr(drData.Item("WebSiteURL"))
                    End If
                Else
                    _strWebSiteURL = ""
                End If
            Else
                _strWebSiteURL = ""
            End If
            If Not IsDBNull(drData.Item("FTPSiteURL")) Then
                _strFTPSiteURL = CStr(drData.Item("FTPSiteURL"))
            Else
                _strFTPSiteURL = ""
            End If
            ' A NULL resets the field to the default Date.
            If Not IsDBNull(drData.Item("ScheduledMaintenance")) Then
                _datScheduledMaintenance = CDate(drData.Item("ScheduledMaintenance"))
            Else
                _datScheduledMaintenance = New Date()
            End If
            ' The column is named ScheduledMaintenanceNotes, while the field and property are
            ' MaintenanceNotes.
            If Not IsDBNull(drData.Item("ScheduledMaintenanceNotes")) Then
                _strMaintenanceNotes = CStr(drData.Item("ScheduledMaintenanceNotes"))
            Else
                _strMaintenanceNotes = ""
            End If
            If Not IsDBNull(drData.Item("IsPrivate")) Then
                _blnIsPrivate = CBool(drData.Item("IsPrivate"))
            Else
                _blnIsPrivate = False
            End If
            ' This overwrites the flag that chose the query, so after a load it reflects the
            ' stored row rather than what the caller asked for.
            If Not IsDBNull(drData.Item("IsMailingAddress")) Then
                _blnIsMailingAddress = CBool(drData.Item("IsMailingAddress"))
            Else
                _blnIsMailingAddress = False
            End If
            If Not IsDBNull(drData.Item("IsDisabled")) Then
                _blnIsDisabled = CBool(drData.Item("IsDisabled"))
            Else
                _blnIsDisabled = False
            End If
            If Not IsDBNull(drData.Item("LinkToOrganization")) Then
                _blnLinkToOrganization = CBool(drData.Item("LinkToOrganization"))
            Else
                _blnLinkToOrganization = False
            End If
        End If
        ' The reader is closed whether or not a row was read.
        drData.Close()
        drData = Nothing
        Return blnReturnValue
    End Function

    ''' <summary>
    ''' Writes the fields to the database, choosing between UPDATE and INSERT through IsUpdateRecord
    ''' and using the same key rule: AddressNumber when AddressID is empty, otherwise AddressID. On
    ''' return, AddressID holds the row's ID in every path except an update by number that finds no
    ''' row to select back.
    ''' </summary>
    Public Sub Set_AddressDetails()
        ' This runs before the row is written and clears the flag on every address of this
        ' ParentID, whatever its ParentTypeID. The write that follows then sets the flag on this
        ' row, leaving it as the parent's only flagged address.
        If _blnIsMailingAddress Then
            Clear_IsMailingAddress_Status()
        End If
        Dim db As SqlDatabase
        Dim cmdQuery As Common.DbCommand
        Dim drData As SqlDataReader

        db = New SqlDatabase(_strConnectionString)
        ' Makes its own round trip; if it returns False for a non-empty AddressID, the insert
        ' branch discards that ID and generates a new one.
        If IsUpdateRecord() Then
            ' The UPDATE leaves DateEntered, CreatedBy, ParentID, ParentTypeID, AddressNumber and
            ' AddressID untouched; only the descriptive columns, flags and LastUpdated fields
            ' change.
            strSQL = "Update tbl_VCRMAddresses Set LastUpdated = @LastUpdated, LastUpdatedBy = @LastUpdatedBy, AddressTypeID = @AddressTypeID, " &
                "AddressName = @AddressName, Address1 = @Address1, Address2 = @Address2, Address3 = @Address3, City = @City, StateID = @StateID, " &
                "CountryID = @CountryID, Zip = @Zip, EmailAddress1 = @EmailAddress1, EmailAddress2 = @EmailAddress2, EmailAddress3 = @EmailAddress3, " &
                "Telephone1 = @Telephone1, Telephone2 = @Telephone2, Telephone3 = @Telephone3, Fax1 = @Fax1, Fax2 = @Fax2, WebSiteURL = @WebSiteURL, " &
                "FTPSiteURL = @FTPSiteURL, ScheduledMaintenance = @ScheduledMaintenance, ScheduledMaintenanceNotes = @ScheduledMaintenanceNotes, " &
                "IsPrivate = @IsPrivate, IsMailingAddress = @IsMailingAddress, IsDisabled = @IsDisabled, LinkToOrganization = @LinkToOrganization " &
                "Where ParentID = '" & _guidParentID.ToString & "' "
            ' When matching by number, a second SELECT is appended in the same batch. It returns
            ' the existing row's AddressID so the object learns the ID it did not have.
            If _guidAddressID.Equals(Guid.Empty) Then
                strSQL = strSQL & " And ParentTypeID = " & _intParentTypeID & " And AddressNumber = " & _intAddressNumber &
                         ";Select AddressID From tbl_VCRMAddresses Where ParentID = '" & _guidParentID.ToString & "' " &
                         " And ParentTypeID = " & _intParentTypeID & " And AddressNumber = " & _intAddressNumber
            Else
                ' When matching by ID, no SELECT is appended, so the reader below yields no rows
                ' and _guidAddressID stays as it was.
                strSQL = strSQL & " And ParentTypeID = " & _intParentTypeID & " And AddressID = '" & _guidAddressID.ToString & "'"
            End If
            cmdQuery = db.GetSqlStringCommand(strSQL)
            ' The current local time is sent as text formatted to whole seconds, in a
            ' DateTime-typed parameter.
            db.AddInParameter(cmdQuery, "LastUpdated", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(cmdQuery, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            db.AddInParameter(cmdQuery, "AddressTypeID", SqlDbType.Int, _intAddressTypeID)
            db.AddInParameter(cmdQuery, "AddressName", SqlDbType.NVarChar, _strAddressName)
            db.AddInParameter(cmdQuery, "Address1", SqlDbType.NVarChar, _strAddress1)
            db.AddInParameter(cmdQuery, "Address2", SqlDbType.NVarChar, _strAddress2)
            db.AddInParameter(cmdQuery, "Address3", SqlDbType.NVarChar, _strAddress3)
            db.AddInParameter(cmdQuery, "City", SqlDbType.NVarChar, _strCity)
            db.AddInParameter(cmdQuery, "StateID", SqlDbType.Int, _intStateID)
            db.AddInParameter(cmdQuery, "CountryID", SqlDbType.Int, _intCountryID)
            db.AddInParameter(cmdQuery, "Zip", SqlDbType.NVarChar, _strZip)
            db.AddInParameter(cmdQuery, "EmailAddress1", SqlDbType.NVarChar, _strEmailAddress1)
            db.AddInParameter(cmdQuery, "EmailAddress2", SqlDbType.NVarChar, _strEmailAddress2)
            db.AddInParameter(cmdQuery, "EmailAddress3", SqlDbType.NVarChar, _strEmailAddress3)
            db.AddInParameter(cmdQuery, "Telephone1", SqlDbType.NVarChar, _strTelephone1)
            db.AddInParameter(cmdQuery, "Telephone2", SqlDbType.NVarChar, _strTelephone2)
            db.AddInParameter(cmdQuery, "Telephone3", SqlDbType.NVarChar, _strTelephone3)
            db.AddInParameter(cmdQuery, "Fax1", SqlDbType.NVarChar, _strFax1)
            db.AddInParameter(cmdQuery, "Fax2", SqlDbType.NVarChar, _strFax2)
            db.AddInParameter(cmdQuery, "WebSiteURL", SqlDbType.NVarChar, Replace(_strWebSiteURL, "http://", ""))
            db.AddInParameter(cmdQuery, "FTPSiteURL", SqlDbType.NVarChar, _strFTPSiteURL)
            ' Only the default Date formats as 0001-01-01, so an unset maintenance date is stored
            ' as NULL rather than as year 1.
            If Format(_datScheduledMaintenance, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(cmdQuery, "ScheduledMaintenance", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(cmdQuery, "ScheduledMaintenance", SqlDbType.DateTime, _datScheduledMaintenance)
            End If
            db.AddInParameter(cmdQuery, "ScheduledMaintenanceNotes", SqlDbType.NVarChar, _strMaintenanceNotes)
            db.AddInParameter(cmdQuery, "IsPrivate", SqlDbType.Bit, _blnIsPrivate)
            db.AddInParameter(cmdQuery, "IsMailingAddress", SqlDbType.Bit, _blnIsMailingAddress)
            db.AddInParameter(cmdQuery, "IsDisabled", SqlDbType.Bit, _blnIsDisabled)
            db.AddInParameter(cmdQuery, "LinkToOrganization", SqlDbType.Bit, _blnLinkToOrganization)
            ' ExecuteReader is used instead of ExecuteNonQuery because of the optional trailing
            ' SELECT. The UPDATE itself returns no result set, so the first set read is the
            ' SELECT's.
            drData = CType(db.ExecuteReader(cmdQuery), SqlDataReader)
            If drData.Read Then
                _guidAddressID = drData.Item("AddressID")
            End If
            drData.Close()
            drData = Nothing
        Else
            ' The insert path, taken when IsUpdateRecord found no matching row.
            Dim objUTILS1 As New utils1
            Dim strColumns, strValues As String

            objUTILS1.ConnectionString = _strConnectionString
            ' A new ID is built from the text returned by utils1.GUIDGen before the insert. The
            ' object therefore holds the row's ID without reading it back, and any previous
            ' AddressID is replaced.
            _guidAddressID = New Guid(objUTILS1.GUIDGen)

            ' For example, for a parent of type 2 whose highest stored number is 4, the new row
            ' gets 5. A number set by the caller is kept as is, even if another row already uses
            ' it.
            If _intAddressNumber = 0 Then
                _intAddressNumber = Get_NextAddressNumber()
            End If

            strColumns = "(DateEntered, LastUpdated, CreatedBy, LastUpdatedBy, ParentID, ParentTypeID, AddressNumber, AddressTypeID, AddressName, Address1, " &
                                            "Address2, Address3, City, StateID, CountryID, Zip, EmailAddress1, EmailAddress2, EmailAddress3, Telephone1, " &
                                            "Telephone2, Telephone3, Fax1, Fax2, WebSiteURL, FTPSiteURL, ScheduledMaintenance, ScheduledMaintenanceNotes, " &
                                            "IsPrivate, IsMailingAddress, IsDisabled, AddressID, LinkToOrganization)"
            strValues = "(@DateEntered, @LastUpdated, @CreatedBy, @LastUpdatedBy, @ParentID, @ParentTypeID, @AddressNumber, @AddressTypeID, @AddressName, " &
                "@Address1, @Address2, @Address3, @City, @StateID, @CountryID, @Zip, @EmailAddress1, @EmailAddress2, @EmailAddress3, @Telephone1, @Telephone2, @Telephone3, " &
                "@Fax1, @Fax2, @WebSiteURL, @FTPSiteURL, @ScheduledMaintenance, @ScheduledMaintenanceNotes, @IsPrivate, @IsMailingAddress, @IsDisabled, @AddressID, @LinkToOrganization)"
            strSQL = "Insert Into tbl_VCRMAddresses " & strColumns & " Values " & strValues
            cmdQuery = db.GetSqlStringCommand(strSQL)
            ' DateEntered and LastUpdated both take the current time formatted to seconds; neither
            ' value is copied back into the object's fields.
            db.AddInParameter(cmdQuery, "DateEntered", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(cmdQuery, "LastUpdated", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(cmdQuery, "CreatedBy", SqlDbType.Int, _intCreatedBy)
            db.AddInParameter(cmdQuery, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            ' Unlike the WHERE clauses, which embed the GUID as quoted text, the insert passes
            ' ParentID and AddressID as uniqueidentifier parameters.
            db.AddInParameter(cmdQuery, "ParentID", SqlDbType.UniqueIdentifier, _guidParentID)
            db.AddInParameter(cmdQuery, "ParentTypeID", SqlDbType.Int, _intParentTypeID)
            db.AddInParameter(cmdQuery, "AddressNumber", SqlDbType.Int, _intAddressNumber)
            db.AddInParameter(cmdQuery, "AddressTypeID", SqlDbType.Int, _intAddressTypeID)
            db.AddInParameter(cmdQuery, "AddressName", SqlDbType.NVarChar, _strAddressName)
            db.AddInParameter(cmdQuery, "Address1", SqlDbType.NVarChar, _strAddress1)
            db.AddInParameter(cmdQuery, "Address2", SqlDbType.NVarChar, _strAddress2)
            db.AddInParameter(cmdQuery, "Address3", SqlDbType.NVarChar, _strAddress3)
            db.AddInParameter(cmdQuery, "City", SqlDbType.NVarChar, _strCity)
            db.AddInParameter(cmdQuery, "StateID", SqlDbType.Int, _intStateID)
            db.AddInParameter(cmdQuery, "CountryID", SqlDbType.Int, _intCountryID)
            db.AddInParameter(cmdQuery, "Zip", SqlDbType.NVarChar, _strZip)
            db.AddInParameter(cmdQuery, "EmailAddress1", SqlDbType.NVarChar, _strEmailAddress1)
            db.AddInParameter(cmdQuery, "EmailAddress2", SqlDbType.NVarChar, _strEmailAddress2)
            db.AddInParameter(cmdQuery, "EmailAddress3", SqlDbType.NVarChar, _strEmailAddress3)
            db.AddInParameter(cmdQuery, "Telephone1", SqlDbType.NVarChar, _strTelephone1)
            db.AddInParameter(cmdQuery, "Telephone2", SqlDbType.NVarChar, _strTelephone2)
            db.AddInParameter(cmdQuery, "Telephone3", SqlDbType.NVarChar, _strTelephone3)
            db.AddInParameter(cmdQuery, "Fax1", SqlDbType.NVarChar, _strFax1)
            db.AddInParameter(cmdQuery, "Fax2", SqlDbType.NVarChar, _strFax2)
            db.AddInParameter(cmdQuery, "WebSiteURL", SqlDbType.NVarChar, Replace(_strWebSiteURL, "http://", ""))
            db.AddInParameter(cmdQuery, "FTPSiteURL", SqlDbType.NVarChar, _strFTPSiteURL)
            ' Uses the same year-1 test as the update branch, so an unset date is stored as NULL
            ' on insert as well.
            If Format(_datScheduledMaintenance, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(cmdQuery, "ScheduledMaintenance", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(cmdQuery, "ScheduledMaintenance", SqlDbType.DateTime, _datScheduledMaintenance)
            End If
            db.AddInParameter(cmdQuery, "ScheduledMaintenanceNotes", SqlDbType.NVarChar, _strMaintenanceNotes)
            db.AddInParameter(cmdQuery, "IsPrivate", SqlDbType.Bit, _blnIsPrivate)
            db.AddInParameter(cmdQuery, "IsMailingAddress", SqlDbType.Bit, _blnIsMailingAddress)
            db.AddInParameter(cmdQuery, "IsDisabled", SqlDbType.Bit, _blnIsDisabled)
            db.AddInParameter(cmdQuery, "AddressID", SqlDbType.UniqueIdentifier, _guidAddressID)
            db.AddInParameter(cmdQuery, "LinkToOrganization", SqlDbType.Bit, _blnLinkToOrganization)
            ' No result is read, so CreatedByName, LastUpdatedByName and the lookup names stay as
            ' they were until the next load.
            db.ExecuteNonQuery(cmdQuery)
        End If
    End Sub

    ''' <summary>
    ''' Returns the number to give a new address under this parent. With no existing rows the answer
    ''' is 3 for any parent type. Otherwise it reads the highest stored number and adds one, with a
    ''' floor of 2 for ParentTypeID 1 and 3 for ParentTypeID 2. For example, a type 1 parent whose
    ''' highest number is 1 gets 2, and one whose highest is 5 gets 6. A type 2 parent whose highest
    ''' number is 1 gets 3. A type 7 parent whose highest number is 1 gets 2.
    ''' </summary>
    Public Function Get_NextAddressNumber() As Integer
        Dim intReturnValue As Integer = 3
        Dim drData As SqlDataReader
        ' Sorting descending with TOP 1 yields the highest AddressNumber for the parent, so gaps
        ' left by deleted rows are not reused.
        strSQL = "Select Top 1 AddressNumber From tbl_VCRMAddresses Where ParentID = '" & _guidParentID.ToString & "' " &
                 "And ParentTypeID = " & _intParentTypeID & " Order By AddressNumber DESC"
        drData = CType(New SqlDatabase(_strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        If drData.Read Then
            If _intParentTypeID = 1 Then
                If CInt(drData.Item("AddressNumber")) < 2 Then
                    intReturnValue = 2
                Else
                    intReturnValue = CInt(drData.Item("AddressNumber")) + 1
                End If
            ElseIf _intParentTypeID = 2 Then
                If CInt(drData.Item("AddressNumber")) < 3 Then
                    intReturnValue = 3
                Else
                    intReturnValue = CInt(drData.Item("AddressNumber")) + 1
                End If
            Else
                intReturnValue = CInt(drData.Item("AddressNumber")) + 1
            End If
        End If
        drData.Close()
        drData = Nothing
        Return intReturnValue
    End Function

    ''' <summary>
    ''' Sets IsMailingAddress to 0 on every row with this ParentID, regardless of ParentTypeID,
    ''' including the row about to be saved. Set_AddressDetails calls this before writing, so the
    ''' saved row ends up the only flagged one.
    ''' </summary>
    Public Sub Clear_IsMailingAddress_Status()
        strSQL = "Update tbl_VCRMAddresses Set IsMailingAddress = 0 Where ParentID = '" & _guidParentID.ToString & "'"
        Call New SqlDatabase(_strConnectionString).ExecuteNonQuery(CommandType.Text, strSQL)
    End Sub

    ''' <summary>
    ''' Answers whether a row already exists for the current key, using the same choice as
    ''' Set_AddressDetails: AddressNumber when AddressID is empty, otherwise AddressID, always
    ''' within ParentID and ParentTypeID. It returns True when at least one row matches.
    ''' </summary>
    Public Function IsUpdateRecord() As Boolean
        Dim blnReturnValue As Boolean = False
        Dim drData As SqlDataReader
        If _guidAddressID.Equals(Guid.Empty) Then
            strSQL = "Select AddressID From tbl_VCRMAddresses Where ParentID = '" & _guidParentID.ToString & "' " &
                " And ParentTypeID = " & _intParentTypeID & " And AddressNumber = " & _intAddressNumber
        Else
            strSQL = "Select AddressID From tbl_VCRMAddresses Where ParentID = '" & _guidParentID.ToString & "' " &
                " And ParentTypeID = " & _intParentTypeID & " And AddressID = '" & _guidAddressID.ToString & "'"
        End If
        drData = CType(New SqlDatabase(_strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        If drData.Read Then
            blnReturnValue = True
        End If
        ' Only existence matters here, so the AddressID column that was read is never used.
        drData.Close()
        Return blnReturnValue
    End Function

    ''' <summary>
    ''' Looks up the name for the current StateID and stores it in _strStateName. When no state row
    ''' matches, the previous name is left in place rather than cleared.
    ''' </summary>
    Public Sub GetStateNameByID()
        strSQL = "Select StateName From tbl_VCRMStateProvince Where StateID = " & _intStateID
        Dim drData As SqlDataReader = CType(New SqlDatabase(_strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        If drData.Read Then
            _strStateName = CStr(drData.Item("StateName"))
        End If
        drData.Close()
        drData = Nothing
    End Sub

    ''' <summary>
    ''' Looks up the name for the current CountryID and stores it in _strCountryName. This reads the
    ''' country directly by ID, whereas Get_AddressDetails reaches the country through the state;
    ''' with no match, the previous name is kept.
    ''' </summary>
    Public Sub GetCountryNameByID()
        strSQL = "Select CountryName From tbl_VCRMCountries Where CountryID = " & _intCountryID
        Dim drData As SqlDataReader = CType(New SqlDatabase(_strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        If drData.Read Then
            _strCountryName = CStr(drData.Item("CountryName"))
        End If
        drData.Close()
        drData = Nothing
    End Sub
End Class
