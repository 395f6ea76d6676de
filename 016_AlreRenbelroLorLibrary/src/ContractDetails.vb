' Holds one contract row from tbl_VCRMContracts in private fields, exposes them as properties, and
' moves them to and from SQL Server through the Enterprise Library SqlDatabase wrapper.
' Get_ContractDetails fills the fields from the row whose key equals ContractID, together with
' display names from tbl_Users. Set_ContractDetails first asks IsUpdate whether that key exists
' and then runs an UPDATE or an INSERT built from the same fields. Get_Next_ContractID takes the
' next key from a counter table. Every method opens its own SqlDatabase from ConnectionString, so
' ConnectionString, and for all but the counter call ContractID, must be set before anything else
' is called.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' One instance carries one contract's state across calls: a load overwrites only some fields, and
''' a save writes every field as it stands. Reusing one instance for a second contract can therefore
''' carry values over from the first.
''' </summary>
Public Class ContractDetails

#Region " Private Members "
    ''' <summary>
    ''' Read by every method to build a new SqlDatabase. None of them checks it before use.
    ''' </summary>
    Private _strConnectionString As String
    ''' <summary>
    ''' Key of the record, used in the WHERE clause of the load, of IsUpdate and of the UPDATE, and
    ''' written as an explicit value by the INSERT.
    ''' </summary>
    Private _intContractID As Integer
    Private _strContractNum As String
    ''' <summary>
    ''' DateEntered and LastUpdated are filled only by Get_ContractDetails. Set_ContractDetails
    ''' sends its own timestamps instead of these fields, so after a save they keep their old values
    ''' until the record is loaded again.
    ''' </summary>
    Private _datDateEntered As Date
    Private _datLastUpdated As Date
    Private _intCreatedBy As Integer
    ''' <summary>
    ''' The four name fields come from subselects on tbl_Users in the load query and are read-only.
    ''' Changing an ID property does not change its matching name until the next load.
    ''' </summary>
    Private _strCreatedByName As String
    Private _intLastUpdatedBy As Integer
    Private _strLastUpdatedByName As String
    ''' <summary>
    ''' Guid fields default to Guid.Empty and are saved as that value; unlike the date fields, they
    ''' are never turned into NULL on save.
    ''' </summary>
    Private _guidContactID As Guid
    Private _guidOrganizationID As Guid
    Private _strContractTitle As String
    Private _intContractTypeID As Integer
    Private _strContractType As String
    Private _intContractStatusID As Integer
    Private _strContractStatus As String
    Private _strPONumber As String
    Private _strInvoiceNumber As String
    Private _datStartDate As Date
    Private _datEndDate As Date
    Private _intNotifyDays As Integer
    ''' <summary>
    ''' The three cost fields are Doubles in memory but are sent as SqlDbType.Money on save.
    ''' </summary>
    Private _dblContractAmount As Double
    Private _strContractRef As String
    Private _intOwnerID As Integer
    Private _strOwnerName As String
    Private _intSignedByID As Integer
    Private _strSignedByName As String
    Private _strDescription As String
    Private _strNotes As String
    Private _dblMonthlyCost As Double
    Private _dblCurrentCost As Double
    ''' <summary>
    ''' Sent as SqlDbType.Float on save, unlike the cost fields.
    ''' </summary>
    Private _dblDiscount As Double
    ''' <summary>
    ''' The review, price review and insurance certificate dates each pair with a day count. A date
    ''' left at its default value of 0001-01-01 is saved as NULL.
    ''' </summary>
    Private _datRevDate As Date
    Private _intRevNDays As Integer
    Private _datPriceRevDate As Date
    Private _intPriceRevNDays As Integer
    Private _datInsCertDate As Date
    Private _intInsCertNDays As Integer
    Private _strTerms As String
    Private _strTermination As String
    Private _strLicense As String
    Private _strOwnership As String
    Private _strWarranty As String
    Private _strConfidentiality As String
    Private _strIndemnification As String
#End Region

#Region " Public Properties "
    ''' <summary>
    ''' Must be set before any method runs, because each method builds its SqlDatabase from this
    ''' value at the moment it is called.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal value As String)
            _strConnectionString = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this reloads nothing. Call Get_ContractDetails afterwards to fill the other fields,
    ''' or Set_ContractDetails to write them under this key.
    ''' </summary>
    Public Property ContractID() As Integer
        Get
            Return _intContractID
        End Get
        Set(ByVal value As Integer)
            _intContractID = value
        End Set
    End Property
    Public Property ContractNum() As String
        Get
            Return _strContractNum
        End Get
        Set(ByVal value As String)
            _strContractNum = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only. On insert the stored value is the client's Now, not this field.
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
    ''' <summary>
    ''' Written only by the INSERT branch of Set_ContractDetails. An update never changes the stored
    ''' creator.
    ''' </summary>
    Public Property CreatedBy() As Integer
        Get
            Return _intCreatedBy
        End Get
        Set(ByVal value As Integer)
            _intCreatedBy = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only. Filled from the "CreatedByName" column of the load query, in the name order
    ''' chosen by NameDisplayMode.
    ''' </summary>
    Public ReadOnly Property CreatedByName() As String
        Get
            Return _strCreatedByName
        End Get
    End Property
    ''' <summary>
    ''' Written on both update and insert. If the caller does not set it before saving, the value
    ''' from the last load is written again.
    ''' </summary>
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
    ''' <summary>
    ''' Sent as SqlDbType.UniqueIdentifier. If this was never set or loaded, Guid.Empty is stored.
    ''' </summary>
    Public Property ContactID() As Guid
        Get
            Return _guidContactID
        End Get
        Set(ByVal value As Guid)
            _guidContactID = value
        End Set
    End Property
    Public Property OrganizationID() As Guid
        Get
            Return _guidOrganizationID
        End Get
        Set(ByVal value As Guid)
            _guidOrganizationID = value
        End Set
    End Property
    Public Property ContractTitle() As String
        Get
            Return _strContractTitle
        End Get
        Set(ByVal value As String)
            _strContractTitle = value
        End Set
    End Property
    ''' <summary>
    ''' Key into tbl_VCRMContractTypes. The load joins that table with LEFT OUTER JOIN, so the
    ''' contract row is still returned when the key has no match.
    ''' </summary>
    Public Property ContractTypeID() As Integer
        Get
            Return _intContractTypeID
        End Get
        Set(ByVal value As Integer)
            _intContractTypeID = value
        End Set
    End Property
    Public ReadOnly Property ContractType() As String
        Get
            Return _strContractType
        End Get
    End Property
    Public Property ContractStatusID() As Integer
        Get
            Return _intContractStatusID
        End Get
        Set(ByVal value As Integer)
            _intContractStatusID = value
        End Set
    End Property
    Public ReadOnly Property ContractStatus() As String
        Get
            Return _strContractStatus
        End Get
    End Property
    Public Property PONumber() As String
        Get
            Return _strPONumber
        End Get
        Set(ByVal value As String)
            _strPONumber = value
        End Set
    End Property
    Public Property InvoiceNumber() As String
        Get
            Return _strInvoiceNumber
        End Get
        Set(ByVal value As String)
            _strInvoiceNumber = value
        End Set
    End Property
    ''' <summary>
    ''' The default value (Date.MinValue, 0001-01-01) means no start date: Set_ContractDetails sends
    ''' NULL for any time on that day.
    ''' </summary>
    Public Property StartDate() As Date
        Get
            Return _datStartDate
        End Get
        Set(ByVal value As Date)
            _datStartDate = value
        End Set
    End Property
    Public Property EndDate() As Date
        Get
            Return _datEndDate
        End Get
        Set(ByVal value As Date)
            _datEndDate = value
        End Set
    End Property
    ''' <summary>
    ''' Saved as a plain Int. A value of 0 is stored as 0, not as NULL.
    ''' </summary>
    Public Property NotifyDays() As Integer
        Get
            Return _intNotifyDays
        End Get
        Set(ByVal value As Integer)
            _intNotifyDays = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as SqlDbType.Money, so precision beyond what that type keeps is not preserved.
    ''' </summary>
    Public Property ContractAmount() As Double
        Get
            Return _dblContractAmount
        End Get
        Set(ByVal value As Double)
            _dblContractAmount = value
        End Set
    End Property
    Public Property ContractRef() As String
        Get
            Return _strContractRef
        End Get
        Set(ByVal value As String)
            _strContractRef = value
        End Set
    End Property
    ''' <summary>
    ''' A load sets this to 0 when the column is NULL, and a save writes 0 back as the number 0, not
    ''' as NULL.
    ''' </summary>
    Public Property OwnerID() As Integer
        Get
            Return _intOwnerID
        End Get
        Set(ByVal value As Integer)
            _intOwnerID = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only. Set from the OwnerName subselect, which looks the user up by OwnerID.
    ''' </summary>
    Public ReadOnly Property OwnerName() As String
        Get
            Return _strOwnerName
        End Get
    End Property
    ''' <summary>
    ''' Handled like OwnerID: NULL loads as 0, and 0 is saved as 0.
    ''' </summary>
    Public Property SignedByID() As Integer
        Get
            Return _intSignedByID
        End Get
        Set(ByVal value As Integer)
            _intSignedByID = value
        End Set
    End Property
    Public ReadOnly Property SignedByName() As String
        Get
            Return _strSignedByName
        End Get
    End Property
    Public Property Description() As String
        Get
            Return _strDescription
        End Get
        Set(ByVal value As String)
            _strDescription = value
        End Set
    End Property
    Public Property Notes() As String
        Get
            Return _strNotes
        End Get
        Set(ByVal value As String)
            _strNotes = value
        End Set
    End Property
    Public Property MonthlyCost() As Double
        Get
            Return _dblMonthlyCost
        End Get
        Set(ByVal value As Double)
            _dblMonthlyCost = value
        End Set
    End Property
    Public Property CurrentCost() As Double
        Get
            Return _dblCurrentCost
        End Get
        Set(ByVal value As Double)
            _dblCurrentCost = value
        End Set
    End Property
    ''' <summary>
    ''' The only Double field sent as SqlDbType.Float rather than Money.
    ''' </summary>
    Public Property Discount() As Double
        Get
            Return _dblDiscount
        End Get
        Set(ByVal value As Double)
            _dblDiscount = value
        End Set
    End Property
    ''' <summary>
    ''' A default value is saved as NULL, while RevNDays is always saved as a number.
    ''' </summary>
    Public Property RevDate() As Date
        Get
            Return _datRevDate
        End Get
        Set(ByVal value As Date)
            _datRevDate = value
        End Set
    End Property
    Public Property RevNDays() As Integer
        Get
            Return _intRevNDays
        End Get
        Set(ByVal value As Integer)
            _intRevNDays = value
        End Set
    End Property
    Public Property PriceRevDate() As Date
        Get
            Return _datPriceRevDate
        End Get
        Set(ByVal value As Date)
            _datPriceRevDate = value
        End Set
    End Property
    Public Property PriceRevNDays() As Integer
        Get
            Return _intPriceRevNDays
        End Get
        Set(ByVal value As Integer)
            _intPriceRevNDays = value
        End Set
    End Property
    ''' <summary>
    ''' Like RevDate and PriceRevDate, a value on 0001-01-01 is written as NULL.
    ''' </summary>
    Public Property InsCertDate() As Date
        Get
            Return _datInsCertDate
        End Get
        Set(ByVal value As Date)
            _datInsCertDate = value
        End Set
    End Property
    Public Property InsCertNDays() As Integer
        Get
            Return _intInsCertNDays
        End Get
        Set(ByVal value As Integer)
            _intInsCertNDays = value
        End Set
    End Property
    ''' <summary>
    ''' Terms and the text clauses after it are sent as NVarChar with the field value unchanged.
    ''' </summary>
    Public Property Terms() As String
        Get
            Return _strTerms
        End Get
        Set(ByVal value As String)
            _strTerms = value
        End Set
    End Property
    Public Property Termination() As String
        Get
            Return _strTermination
        End Get
        Set(ByVal value As String)
            _strTermination = value
        End Set
    End Property
    Public Property License() As String
        Get
            Return _strLicense
        End Get
        Set(ByVal value As String)
            _strLicense = value
        End Set
    End Property
    Public Property Ownership() As String
        Get
            Return _strOwnership
        End Get
        Set(ByVal value As String)
            _strOwnership = value
        End Set
    End Property
    Public Property Warranty() As String
        Get
            Return _strWarranty
        End Get
        Set(ByVal value As String)
            _strWarranty = value
        End Set
    End Property
    Public Property Confidentiality() As String
        Get
            Return _strConfidentiality
        End Get
        Set(ByVal value As String)
            _strConfidentiality = value
        End Set
    End Property
    Public Property Indemnification() As String
        Get
            Return _strIndemnification
        End Get
        Set(ByVal value As String)
            _strIndemnification = value
        End Set
    End Property

#End Region

#Region " Procedures/Functions "
    ''' <summary>
    ''' Loads the record with key ContractID. Returns True when a row is found and False when none
    ''' is, in which case no field changes. NameDisplayMode picks how the four user names are built:
    ''' 1 gives "FirstName LastName", and any other value gives "LastName, FirstName". For a user
    ''' with FirstName F and LastName L, mode 1 yields "F L" and mode 0 or 2 yields "L, F".
    ''' </summary>
    Public Function Get_ContractDetails(ByVal NameDisplayMode As Integer) As Boolean
        Dim bReturn As Boolean = False
        Dim strSQL As String
        ' A new SqlDatabase is built on each call, so a change to ConnectionString takes effect on
        ' the next call.
        Dim db As New SqlDatabase(_strConnectionString)
        ' The two queries differ only in how the four subselects join first and last names. Any
        ' change to the joins or the WHERE clause has to be made in both.
        If NameDisplayMode = 1 Then
            ' Each name is a correlated subselect against tbl_Users. When no user matches the ID,
            ' or either name part is NULL (with SQL Server's default null concatenation), the
            ' column is NULL and the field is set to "".
            strSQL = "SELECT tbl_VCRMContracts.*, tbl_VCRMContractTypes.ContractType, tbl_VCRMContractStatus.ContractStatus, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContracts.CreatedBy) As CreatedByName, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContracts.LastUpdatedBy) As LastUpdatedByName, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContracts.OwnerID) As OwnerName, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContracts.SignedByID) As SignedByName " & _
                    "FROM tbl_VCRMContracts LEFT OUTER JOIN tbl_VCRMContractTypes ON tbl_VCRMContractTypes.ContractTypeID = tbl_VCRMContracts.ContractTypeID LEFT OUTER JOIN tbl_VCRMContractStatus ON tbl_VCRMContractStatus.ContractStatusID = tbl_VCRMContracts.ContractStatusID WHERE tbl_VCRMContracts.ContractID = " & _intContractID
        Else
            strSQL = "SELECT tbl_VCRMContracts.*, tbl_VCRMContractTypes.ContractType, tbl_VCRMContractStatus.ContractStatus, (SELECT tbl_Users.LastName + ', ' + tbl_Users.FirstName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContracts.CreatedBy) As CreatedByName, (SELECT tbl_Users.LastName + ', ' + tbl_Users.FirstName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContracts.LastUpdatedBy) As LastUpdatedByName, (SELECT tbl_Users.LastName + ', ' + tbl_Users.FirstName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContracts.OwnerID) As OwnerName, (SELECT tbl_Users.LastName + ', ' + tbl_Users.FirstName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContracts.SignedByID) As SignedByName " & _
                    "FROM tbl_VCRMContracts LEFT OUTER JOIN tbl_VCRMContractTypes ON tbl_VCRMContractTypes.ContractTypeID = tbl_VCRMContracts.ContractTypeID LEFT OUTER JOIN tbl_VCRMContractStatus ON tbl_VCRMContractStatus.ContractStatusID = tbl_VCRMContracts.ContractStatusID WHERE tbl_VCRMContracts.ContractID = " & _intContractID
        End If
        ' The reader is read once and closed at the end of the method. All values are copied into
        ' fields before it is closed.
        Dim dr As SqlClient.SqlDataReader = db.ExecuteReader(CommandType.Text, strSQL)

        ' Only the first row is used. The WHERE clause filters on ContractID alone.
        If dr.Read Then
            bReturn = True
            ' Columns are looked up by name, so each name used below must exist in
            ' tbl_VCRMContracts.* or among the aliased columns; otherwise the reader's indexer
            ' throws when that line runs.
            If Not IsDBNull(dr("ContractNum")) Then
                _strContractNum = CType(dr("ContractNum"), String)
            End If
            ' Only the audit dates, the creator, updater, owner and signer IDs, and their names
            ' are reset when the column is NULL. Every other field below is assigned only for non-NULL columns
            ' and otherwise keeps the value it held before this call.
            If Not IsDBNull(dr("DateEntered")) Then
                _datDateEntered = CType(dr("DateEntered"), Date)
            Else
                ' Nothing for a Date is Date.MinValue (0001-01-01 00:00:00). That is the same
                ' value the save logic treats as an empty date.
                _datDateEntered = Nothing
            End If
            If Not IsDBNull(dr("LastUpdated")) Then
                _datLastUpdated = CType(dr("LastUpdated"), Date)
            Else
                _datLastUpdated = Nothing
            End If
            If Not IsDBNull(dr("CreatedBy")) Then
                _intCreatedBy = CType(dr("CreatedBy"), Integer)
            Else
                ' 0 here stands for no user; the name field below becomes "" in the same case.
                _intCreatedBy = 0
            End If
            If Not IsDBNull(dr("CreatedByName")) Then
                _strCreatedByName = CType(dr("CreatedByName"), String)
            Else
                _strCreatedByName = ""
            End If
            If Not IsDBNull(dr("LastUpdatedBy")) Then
                _intLastUpdatedBy = CType(dr("LastUpdatedBy"), Integer)
            Else
                _intLastUpdatedBy = 0
            End If
            If Not IsDBNull(dr("LastUpdatedByName")) Then
                _strLastUpdatedByName = CType(dr("LastUpdatedByName"), String)
            Else
                _strLastUpdatedByName = ""
            End If
            If Not IsDBNull(dr("ContactID")) Then
                ' A uniqueidentifier column comes back from SqlDataReader as a Guid, so CType only
                ' unboxes it.
                _guidContactID = CType(dr("ContactID"), Guid)
            End If
            If Not IsDBNull(dr("OrganizationID")) Then
                _guidOrganizationID = CType(dr("OrganizationID"), Guid)
            End If
            If Not IsDBNull(dr("ContractTitle")) Then
                _strContractTitle = CType(dr("ContractTitle"), String)
            End If
            If Not IsDBNull(dr("ContractTypeID")) Then
                _intContractTypeID = CType(dr("ContractTypeID"), Integer)
            End If
            If Not IsDBNull(dr("ContractStatusID")) Then
                _intContractStatusID = CType(dr("ContractStatusID"), Integer)
            End If
            If Not IsDBNull(dr("PONumber")) Then
                _strPONumber = CType(dr("PONumber"), String)
            End If
            If Not IsDBNull(dr("InvoiceNumber")) Then
                _strInvoiceNumber = CType(dr("InvoiceNumber"), String)
            End If
            If Not IsDBNull(dr("StartDate")) Then
                _datStartDate = CType(dr("StartDate"), Date)
            End If
            If Not IsDBNull(dr("EndDate")) Then
                _datEndDate = CType(dr("EndDate"), Date)
            End If
            If Not IsDBNull(dr("NotifyDays")) Then
                _intNotifyDays = CType(dr("NotifyDays"), Integer)
            End If
            If Not IsDBNull(dr("ContractAmount")) Then
                ' VB's CType converts a boxed Decimal, which is how money and decimal columns come
                ' back, as well as a Double. The three cost fields and Discount load the same way.
                _dblContractAmount = CType(dr("ContractAmount"), Double)
            End If
            If Not IsDBNull(dr("ContractRef")) Then
                _strContractRef = CType(dr("ContractRef"), String)
            End If
            If Not IsDBNull(dr("OwnerID")) Then
                _intOwnerID = CType(dr("OwnerID"), Integer)
            Else
                _intOwnerID = 0
            End If
            ' A NULL owner or signer name is reset to empty, like CreatedByName and
            ' LastUpdatedByName.
            If Not IsDBNull(dr("OwnerName")) Then
                _strOwnerName = CType(dr("OwnerName"), String)
            Else
                _strOwnerName = ""
            End If
            If Not IsDBNull(dr("SignedByID")) Then
                _intSignedByID = CType(dr("SignedByID"), Integer)
            Else
                _intSignedByID = 0
            End If
            If Not IsDBNull(dr("SignedByName")) Then
                _strSignedByName = CType(dr("SignedByName"), String)
            Else
                _strSignedByName = ""
            End If
            If Not IsDBNull(dr("Description")) Then
                _strDescription = CType(dr("Description"), String)
            End If
            If Not IsDBNull(dr("Notes")) Then
                _strNotes = CType(dr("Notes"), String)
            End If
            If Not IsDBNull(dr("MonthlyCost")) Then
                _dblMonthlyCost = CType(dr("MonthlyCost"), Double)
            End If
            If Not IsDBNull(dr("CurrentCost")) Then
                _dblCurrentCost = CType(dr("CurrentCost"), Double)
            End If
            If Not IsDBNull(dr("Discount")) Then
                _dblDiscount = CType(dr("Discount"), Double)
            End If
            If Not IsDBNull(dr("RevDate")) Then
                _datRevDate = CType(dr("RevDate"), Date)
            End If
            If Not IsDBNull(dr("RevNDays")) Then
                _intRevNDays = CType(dr("RevNDays"), Integer)
            End If
            If Not IsDBNull(dr("PriceRevDate")) Then
                _datPriceRevDate = CType(dr("PriceRevDate"), Date)
            End If
            If Not IsDBNull(dr("PriceRevNDays")) Then
                ' This value is converted to a String first and then parsed as an Integer. A
                ' numeric or numeric-text column both load, and text that is not a number throws
                ' InvalidCastException.
                _intPriceRevNDays = CType(CType(dr("PriceRevNDays"), String), Integer)
            End If
            If Not IsDBNull(dr("InsCertDate")) Then
                _datInsCertDate = CType(dr("InsCertDate"), Date)
            End If
            If Not IsDBNull(dr("InsCertNDays")) Then
                _intInsCertNDays = CType(dr("InsCertNDays"), Integer)
            End If
            If Not IsDBNull(dr("Terms")) Then
                _strTerms = CType(dr("Terms"), String)
            End If
            If Not IsDBNull(dr("Termination")) Then
                _strTermination = CType(dr("Termination"), String)
            End If
            If Not IsDBNull(dr("License")) Then
                _strLicense = CType(dr("License"), String)
            End If
            If Not IsDBNull(dr("Ownership")) Then
                _strOwnership = CType(dr("Ownership"), String)
            End If
            If Not IsDBNull(dr("Warranty")) Then
                _strWarranty = CType(dr("Warranty"), String)
            End If
            If Not IsDBNull(dr("Confidentiality")) Then
                _strConfidentiality = CType(dr("Confidentiality"), String)
            End If
            If Not IsDBNull(dr("Indemnification")) Then
                _strIndemnification = CType(dr("Indemnification"), String)
            End If
        End If
        ' Closing the reader ends its use of the connection. Setting it to Nothing afterwards only
        ' drops the local reference.
        dr.Close()
        dr = Nothing
        Return bReturn
    End Function
    ''' <summary>
    ''' Writes every field back under the key in ContractID. IsUpdate runs first, as a separate
    ''' query, to choose between UPDATE and INSERT. On UPDATE, DateEntered and CreatedBy are left
    ''' untouched. On INSERT, both timestamps come from the client's clock. The read-only name and
    ''' lookup text properties are never written.
    ''' </summary>
    Public Sub Set_ContractDetails()
        Dim strSQL As String
        Dim strInsert1 As String
        Dim strInsert2 As String
        Dim db As New SqlDatabase(_strConnectionString)
        Dim cm As Common.DbCommand
        ' The existence check and the write are two separate round trips, each on its own
        ' SqlDatabase.
        If IsUpdate() Then
            ' The key is added to the SQL text as a number, while every other value goes through a
            ' parameter.
            strSQL = "Update tbl_VCRMContracts Set " & _
                     "ContractNum = @ContractNum, " & _
                     "ContactID = @ContactID, " & _
                     "OrganizationID = @OrganizationID, " & _
                     "ContractTitle = @ContractTitle, " & _
                     "ContractTypeID = @ContractTypeID, " & _
                     "ContractStatusID = @ContractStatusID, " & _
                     "PONumber = @PONumber, " & _
                     "InvoiceNumber = @InvoiceNumber, " & _
                     "StartDate = @StartDate, " & _
                     "EndDate = @EndDate, " & _
                     "NotifyDays = @NotifyDays, " & _
                     "ContractAmount = @ContractAmount, " & _
                     "ContractRef = @ContractRef, " & _
                     "OwnerID = @OwnerID, " & _
                     "SignedByID = @SignedByID, " & _
                     "Description = @Description, " & _
                     "Notes = @Notes, " & _
                     "MonthlyCost = @MonthlyCost, " & _
                     "CurrentCost = @CurrentCost, " & _
                     "Discount = @Discount, " & _
                     "RevDate = @RevDate, " & _
                     "RevNDays = @RevNDays, " & _
                     "PriceRevDate = @PriceRevDate, " & _
                     "PriceRevNDays = @PriceRevNDays, " & _
                     "InsCertDate = @InsCertDate, " & _
                     "InsCertNDays = @InsCertNDays, " & _
                     "Terms = @Terms, " & _
                     "Termination = @Termination, " & _
                     "License = @License, " & _
                     "Ownership = @Ownership, " & _
                     "Warranty = @Warranty, " & _
                     "Confidentiality = @Confidentiality, " & _
                     "Indemnification = @Indemnification, " & _
                     "LastUpdated = @LastUpdated, " & _
                     "LastUpdatedBy = @LastUpdatedBy " & _
                     " Where ContractID = " & ContractID
            ' Each @name placeholder in strSQL needs a parameter with the same name added below. A
            ' placeholder with no parameter makes the statement fail when it executes.
            cm = db.GetSqlStringCommand(strSQL)
            db.AddInParameter(cm, "ContractNum", SqlDbType.NVarChar, _strContractNum)
            ' Me.ContactID, Me.OrganizationID and Me.ContractTitle only return their fields, so
            ' these calls send the same values as the field reads around them.
            db.AddInParameter(cm, "ContactID", SqlDbType.UniqueIdentifier, Me.ContactID)
            db.AddInParameter(cm, "OrganizationID", SqlDbType.UniqueIdentifier, Me.OrganizationID)
            db.AddInParameter(cm, "ContractTitle", SqlDbType.NVarChar, Me.ContractTitle)
            db.AddInParameter(cm, "ContractTypeID", SqlDbType.Int, _intContractTypeID)
            db.AddInParameter(cm, "ContractStatusID", SqlDbType.Int, _intContractStatusID)
            db.AddInParameter(cm, "PONumber", SqlDbType.NVarChar, _strPONumber)
            db.AddInParameter(cm, "InvoiceNumber", SqlDbType.NVarChar, _strInvoiceNumber)
            ' Format with "yyyy-MM-dd" drops the time, so any value on 0001-01-01, the Date
            ' default and what a NULL audit date loads as, is sent as NULL. An unset StartDate
            ' therefore gives "0001-01-01" and sends DBNull.Value.
            If Format(_datStartDate, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(cm, "StartDate", SqlDbType.DateTime, System.DBNull.Value)
            Else
                ' The date goes as text with 24-hour time and no fractional seconds, so a value
                ' such as 14:05:09.750 is stored as 14:05:09. The same pattern repeats for each
                ' date below.
                db.AddInParameter(cm, "StartDate", SqlDbType.DateTime, Format(_datStartDate, "yyyy/MM/dd HH:mm:ss"))
            End If
            If Format(_datEndDate, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(cm, "EndDate", SqlDbType.DateTime, System.DBNull.Value)
            Else
                db.AddInParameter(cm, "EndDate", SqlDbType.DateTime, Format(_datEndDate, "yyyy/MM/dd HH:mm:ss"))
            End If
            db.AddInParameter(cm, "NotifyDays", SqlDbType.Int, _intNotifyDays)
            ' The Double is sent with SqlDbType.Money, so only as many decimal places as Money
            ' keeps survive a save and reload.
            db.AddInParameter(cm, "ContractAmount", SqlDbType.Money, _dblContractAmount)
            db.AddInParameter(cm, "ContractRef", SqlDbType.NVarChar, _strContractRef)
            db.AddInParameter(cm, "OwnerID", SqlDbType.Int, _intOwnerID)
            db.AddInParameter(cm, "SignedByID", SqlDbType.Int, _intSignedByID)
            db.AddInParameter(cm, "Description", SqlDbType.NVarChar, _strDescription)
            db.AddInParameter(cm, "Notes", SqlDbType.NVarChar, _strNotes)
            db.AddInParameter(cm, "MonthlyCost", SqlDbType.Money, _dblMonthlyCost)
            db.AddInParameter(cm, "CurrentCost", SqlDbType.Money, _dblCurrentCost)
            db.AddInParameter(cm, "Discount", SqlDbType.Float, _dblDiscount)
            If Format(_datRevDate, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(cm, "RevDate", SqlDbType.DateTime, System.DBNull.Value)
            Else
                db.AddInParameter(cm, "RevDate", SqlDbType.DateTime, Format(_datRevDate, "yyyy/MM/dd HH:mm:ss"))
            End If
            db.AddInParameter(cm, "RevNDays", SqlDbType.Int, _intRevNDays)
            If Format(_datPriceRevDate, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(cm, "PriceRevDate", SqlDbType.DateTime, System.DBNull.Value)
            Else
                db.AddInParameter(cm, "PriceRevDate", SqlDbType.DateTime, Format(_datPriceRevDate, "yyyy/MM/dd HH:mm:ss"))
            End If
            db.AddInParameter(cm, "PriceRevNDays", SqlDbType.Int, _intPriceRevNDays)
            If Format(_datInsCertDate, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(cm, "InsCertDate", SqlDbType.DateTime, System.DBNull.Value)
            Else
                db.AddInParameter(cm, "InsCertDate", SqlDbType.DateTime, Format(_datInsCertDate, "yyyy/MM/dd HH:mm:ss"))
            End If
            db.AddInParameter(cm, "InsCertNDays", SqlDbType.Int, _intInsCertNDays)
            db.AddInParameter(cm, "Terms", SqlDbType.NVarChar, _strTerms)
            db.AddInParameter(cm, "Termination", SqlDbType.NVarChar, _strTermination)
            db.AddInParameter(cm, "License", SqlDbType.NVarChar, _strLicense)
            db.AddInParameter(cm, "Ownership", SqlDbType.NVarChar, _strOwnership)
            db.AddInParameter(cm, "Warranty", SqlDbType.NVarChar, _strWarranty)
            db.AddInParameter(cm, "Confidentiality", SqlDbType.NVarChar, _strConfidentiality)
            db.AddInParameter(cm, "Indemnification", SqlDbType.NVarChar, _strIndemnification)
            ' LastUpdated comes from the clock of the machine running this code, not from the
            ' database server, and is always overwritten on update.
            db.AddInParameter(cm, "LastUpdated", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))

            ' LastUpdatedBy is the last parameter and pairs with the last assignment in the SET
            ' list. Nothing follows the WHERE clause built above.
            db.AddInParameter(cm, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)

        Else
            ' strInsert1 and strInsert2 list 38 columns and 38 placeholders in the same order;
            ' values match columns by position. A new column has to go into both lists at the same
            ' position and get its own AddInParameter call.
            strInsert1 = "(ContractID, ContractNum, ContactID, OrganizationID, ContractTitle, ContractTypeID, ContractStatusID, " & _
                    "PONumber, InvoiceNumber, StartDate, EndDate, NotifyDays, ContractAmount, ContractRef, OwnerID, SignedByID, " & _
                    "Description, Notes, MonthlyCost, CurrentCost, Discount, RevDate, RevNDays, PriceRevDate, PriceRevNDays, " & _
                    "InsCertDate, InsCertNDays, Terms, Termination, License, Ownership, Warranty, Confidentiality, Indemnification, " & _
                    "LastUpdated, LastUpdatedBy, DateEntered, CreatedBy)"
            strInsert2 = "(@ContractID, @ContractNum, @ContactID, @OrganizationID, @ContractTitle, @ContractTypeID, @ContractStatusID, " & _
                    "@PONumber, @InvoiceNumber, @StartDate, @EndDate, @NotifyDays, @ContractAmount, @ContractRef, @OwnerID, @SignedByID, " & _
                    "@Description, @Notes, @MonthlyCost, @CurrentCost, @Discount, @RevDate, @RevNDays, @PriceRevDate, @PriceRevNDays, " & _
                    "@InsCertDate, @InsCertNDays, @Terms, @Termination, @License, @Ownership, @Warranty, @Confidentiality, @Indemnification, " & _
                    "@LastUpdated, @LastUpdatedBy, @DateEntered, @CreatedBy)"

            strSQL = "Insert Into tbl_VCRMContracts " & strInsert1 & " Values " & strInsert2

            cm = db.GetSqlStringCommand(strSQL)
            ' The key is inserted explicitly from _intContractID. This method never calls
            ' Get_Next_ContractID, so the insert uses whatever ContractID holds, 0 included.
            db.AddInParameter(cm, "ContractID", SqlDbType.Int, _intContractID)
            db.AddInParameter(cm, "ContractNum", SqlDbType.NVarChar, _strContractNum)
            db.AddInParameter(cm, "ContactID", SqlDbType.UniqueIdentifier, Me.ContactID)
            db.AddInParameter(cm, "OrganizationID", SqlDbType.UniqueIdentifier, Me.OrganizationID)
            db.AddInParameter(cm, "ContractTitle", SqlDbType.NVarChar, Me.ContractTitle)
            db.AddInParameter(cm, "ContractTypeID", SqlDbType.Int, _intContractTypeID)
            db.AddInParameter(cm, "ContractStatusID", SqlDbType.Int, _intContractStatusID)
            db.AddInParameter(cm, "PONumber", SqlDbType.NVarChar, _strPONumber)
            db.AddInParameter(cm, "InvoiceNumber", SqlDbType.NVarChar, _strInvoiceNumber)
            If Format(_datStartDate, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(cm, "StartDate", SqlDbType.DateTime, System.DBNull.Value)
            Else
                db.AddInParameter(cm, "StartDate", SqlDbType.DateTime, Format(_datStartDate, "yyyy/MM/dd HH:mm:ss"))
            End If
            If Format(_datEndDate, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(cm, "EndDate", SqlDbType.DateTime, System.DBNull.Value)
            Else
                db.AddInParameter(cm, "EndDate", SqlDbType.DateTime, Format(_datEndDate, "yyyy/MM/dd HH:mm:ss"))
            End If
            db.AddInParameter(cm, "NotifyDays", SqlDbType.Int, _intNotifyDays)
            db.AddInParameter(cm, "ContractAmount", SqlDbType.Money, _dblContractAmount)
            db.AddInParameter(cm, "ContractRef", SqlDbType.NVarChar, _strContractRef)
            db.AddInParameter(cm, "OwnerID", SqlDbType.Int, _intOwnerID)
            db.AddInParameter(cm, "SignedByID", SqlDbType.Int, _intSignedByID)
            db.AddInParameter(cm, "Description", SqlDbType.NVarChar, _strDescription)
            db.AddInParameter(cm, "Notes", SqlDbType.NVarChar, _strNotes)
            db.AddInParameter(cm, "MonthlyCost", SqlDbType.Money, _dblMonthlyCost)
            db.AddInParameter(cm, "CurrentCost", SqlDbType.Money, _dblCurrentCost)
            db.AddInParameter(cm, "Discount", SqlDbType.Float, _dblDiscount)
            If Format(_datRevDate, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(cm, "RevDate", SqlDbType.DateTime, System.DBNull.Value)
            Else
                db.AddInParameter(cm, "RevDate", SqlDbType.DateTime, Format(_datRevDate, "yyyy/MM/dd HH:mm:ss"))
            End If
            db.AddInParameter(cm, "RevNDays", SqlDbType.Int, _intRevNDays)
            If Format(_datPriceRevDate, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(cm, "PriceRevDate", SqlDbType.DateTime, System.DBNull.Value)
            Else
                db.AddInParameter(cm, "PriceRevDate", SqlDbType.DateTime, Format(_datPriceRevDate, "yyyy/MM/dd HH:mm:ss"))
            End If
            db.AddInParameter(cm, "PriceRevNDays", SqlDbType.Int, _intPriceRevNDays)
            If Format(_datInsCertDate, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(cm, "InsCertDate", SqlDbType.DateTime, System.DBNull.Value)
            Else
                db.AddInParameter(cm, "InsCertDate", SqlDbType.DateTime, Format(_datInsCertDate, "yyyy/MM/dd HH:mm:ss"))
            End If
            db.AddInParameter(cm, "InsCertNDays", SqlDbType.Int, _intInsCertNDays)
            db.AddInParameter(cm, "Terms", SqlDbType.NVarChar, _strTerms)
            db.AddInParameter(cm, "Termination", SqlDbType.NVarChar, _strTermination)
            db.AddInParameter(cm, "License", SqlDbType.NVarChar, _strLicense)
            db.AddInParameter(cm, "Ownership", SqlDbType.NVarChar, _strOwnership)
            db.AddInParameter(cm, "Warranty", SqlDbType.NVarChar, _strWarranty)
            db.AddInParameter(cm, "Confidentiality", SqlDbType.NVarChar, _strConfidentiality)
            db.AddInParameter(cm, "Indemnification", SqlDbType.NVarChar, _strIndemnification)
            db.AddInParameter(cm, "LastUpdated", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(cm, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            ' Now is read separately for LastUpdated and DateEntered, so the two can differ by one
            ' second when the calls fall on either side of a second boundary.
            db.AddInParameter(cm, "DateEntered", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(cm, "CreatedBy", SqlDbType.Int, _intCreatedBy)
        End If
        ' Errors from the database come out as exceptions. The count of affected rows is not
        ' returned, so a caller cannot tell from this Sub whether an update or an insert took
        ' place.
        db.ExecuteNonQuery(cm)
    End Sub
    ''' <summary>
    ''' Returns True when a row with key ContractID exists and False otherwise. It reads only the
    ''' key column and changes no field, so it can be called before a save without side effects.
    ''' </summary>
    Public Function IsUpdate() As Boolean
        Dim bReturn As Boolean = False
        Dim strSQL As String
        Dim db As New SqlDatabase(_strConnectionString)
        strSQL = "SELECT ContractID FROM tbl_VCRMContracts WHERE ContractID = " & _intContractID
        Dim dr As SqlClient.SqlDataReader = db.ExecuteReader(CommandType.Text, strSQL)

        ' One row is enough to answer; the row's content is not read.
        If dr.Read Then
            bReturn = True
        End If
        dr.Close()
        Return bReturn
    End Function
    ''' <summary>
    ''' Returns a new key from the counter row. The result is not stored in ContractID; the caller
    ''' must assign it before Set_ContractDetails will insert under it. Every call uses up a number,
    ''' even when the result is never saved. For example, a stored counter of 41 becomes 42 and 42
    ''' is returned.
    ''' </summary>
    Public Function Get_Next_ContractID() As Integer
        Dim intReturn As Integer = 0
        Dim strSQL As String
        Dim db As New SqlDatabase(_strConnectionString)
        ' The UPDATE returns the value after the increment through its OUTPUT clause, in the same
        ' statement. Only the row with RecID = 1 is used as the counter.
        strSQL = "Update tbl_VCRMCounters SET ContractID = ContractID + 1 " & _
                 "OUTPUT INSERTED.ContractID WHERE RecID = 1"

        ' ExecuteReader is used instead of ExecuteNonQuery because the OUTPUT clause returns the
        ' new value as a result row.
        Dim dr As SqlClient.SqlDataReader = db.ExecuteReader(CommandType.Text, strSQL)

        ' If there is no counter row with RecID = 1, the UPDATE changes nothing and
        ' returns no row. The function then returns 0, which is not a usable contract ID.
        If dr.Read Then
            ' The OUTPUT column keeps the name ContractID, so it is read here by that name.
            intReturn = CType(dr("ContractID"), Integer)
        End If
        dr.Close()
        dr = Nothing
        Return intReturn
    End Function
#End Region

End Class
