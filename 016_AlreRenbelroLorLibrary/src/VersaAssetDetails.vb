' Loads, saves and audits one asset row of tbl_VersaAssets, and manages that asset's links to
' records and record templates, through the Enterprise Library SqlDatabase with SQL text assembled
' from the field values. A caller sets ConnectionString and AssetID, calls GetAssetDetails to copy
' the row into the private fields, changes values through the properties, then calls
' SetAssetDetails to insert or update the row. GenerateAuditLogs takes two such instances, an old
' and a new one, and hands an HTML description of each changed field or group to a
' VersaAsset_AuditLog object. It turns lookup IDs into names with the Get... lookup functions of
' the instance it is called on. Every database method builds its own SqlDatabase from
' strConnectionString, so no connection or transaction is shared between calls; that string is the
' one piece of state they all read.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports AlreRen.VersaEnums.VersaSuite
Imports AlreRen.VersaEnums.VersaSRS
Imports AlreRen.GenericEnums
Imports System.Data.SqlClient

''' <summary>
''' Each instance is a mutable snapshot of one asset row. The fields start at their type defaults
''' (0, Nothing, False and the zero Date) and keep whatever the last load, save or property setter
''' left in them. Reusing an instance for another AssetID can therefore carry over text and date
''' values that the next GetAssetDetails does not overwrite.
''' </summary>
Public Class VersaAssetDetails
    ''' <summary>
    ''' Every database method builds a new SqlDatabase from this string, so it has to be set through
    ''' ConnectionString before any of them runs. That includes the lookup functions that
    ''' GenerateAuditLogs calls.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' Key of the row in tbl_VersaAssets. GetAssetDetails, SetSMSID and SetAssetDetails put it in
    ''' their WHERE clause, and the INSERT in SetAssetDetails writes it as the AssetID column. The
    ''' key is therefore supplied by the caller, not produced by the database.
    ''' </summary>
    Private intAssetID As Integer
    Private intAssetPID As Integer
    Private intSMSID As Integer
    Private intAssetTypeID As Integer
    ''' <summary>
    ''' Filled only by GetAssetDetails, from a subquery on tbl_VersaAssetTypes for the row's
    ''' AssetTypeID. It has no setter and SetAssetDetails never writes it, so after AssetTypeID
    ''' changes this value stays stale until the asset is loaded again.
    ''' </summary>
    Private intModuleTypeID As Integer
    Private intAssetManufacturerID As Integer
    Private intAssetStatusID As Integer
    Private intSupplierID As Integer
    Private intWarrantyTypeID As Integer
    Private intSoldToID As Integer
    Private intQuantity As Integer
    Private intSMSQuantity As Integer
    Private intSiteID As Integer
    ''' <summary>
    ''' Written unchanged to the SysReplication column by SetAssetDetails. AddAssetToRecord and
    ''' RemoveAssetFromRecord do not use this field; they compute their own value from a site ID.
    ''' </summary>
    Private intSysReplication As Integer
    Private strAssetDisplayID As String
    Private strAssetTag As String
    Private strSerialNumber As String
    Private strModel As String
    Private strConfiguration As String
    Private strComputerName As String
    Private strPurchaseInvoice As String
    Private strSupplier As String
    Private strSaleInvoice As String
    Private strSoldTo As String
    ''' <summary>
    ''' Holds the asset's own Location column. strLocation further down holds the contact's
    ''' BLocation column, so the AssetLocation and Location properties feed different columns and
    ''' must not be swapped in the SQL.
    ''' </summary>
    Private strAssetLocation As String
    Private strNotes As String
    Private strWarrantyDetails As String
    Private strLeasedFrom As String
    Private strLeaseSchedule As String
    ''' <summary>
    ''' A Date left at its default (the #12:00:00 AM# literal, which equals Date's default) means no
    ''' value. SetAssetDetails writes NULL for the six optional dates in that state, while
    ''' DateEntered and LastUpdated are always stamped with Now. GetAssetDetails leaves a date
    ''' untouched when its column is NULL, so on a fresh instance a NULL round-trips as the default.
    ''' </summary>
    Private datDateEntered As Date
    Private datLastUpdated As Date
    Private datPurchaseDate As Date
    Private datSaleDate As Date
    Private datWarrantyStartDate As Date
    Private datWarrantyExpiryDate As Date
    Private datLeaseStartDate As Date
    Private datLeaseExpiryDate As Date
    ''' <summary>
    ''' Money amounts. SetAssetDetails writes them inside CONVERT(money, ...) using
    ''' invariant-culture text, and GetAssetDetails turns a NULL column into 0.
    ''' </summary>
    Private decPurchasePrice As Decimal
    Private decSalePrice As Decimal
    Private decCurrentValue As Decimal
    Private decTotalServiceCost As Decimal
    Private decTotalDepreciation As Decimal
    ''' <summary>
    ''' Stored as the literals 1 or 0, and read back with NULL treated as False.
    ''' </summary>
    Private blnIsComputer As Boolean
    Private blnIsUnderWarranty As Boolean
    Private blnIsBeingServiced As Boolean
    Private intCompanyID As Integer
    Private intContactID As Integer
    ''' <summary>
    ''' The GUIDs are held as text. GetAssetDetails sets them to an empty string when the column is
    ''' NULL, and SetAssetDetails writes them as plain quoted literals without the N prefix it uses
    ''' for the other text columns.
    ''' </summary>
    Private strCompanyIDGUID As String
    Private strContactIDGUID As String
    Private strTitle As String
    ''' <summary>
    ''' Not a column. GetAssetDetails rebuilds it from the title and name parts on each successful
    ''' load, and neither branch of SetAssetDetails writes it.
    ''' </summary>
    Private strFullName As String
    Private strFirstName As String
    Private strMiddleName As String
    Private strSurname As String
    Private strKnownAs As String
    Private strCompany As String
    ''' <summary>
    ''' Holds the JobTitle column; every read and write in the SQL uses the JobTitle name.
    ''' </summary>
    Private strPosition As String
    ''' <summary>
    ''' strOrg1 to strOrg4 hold BOrg1 to BOrg4. GetAssetDetails reads all four, but SetAssetDetails
    ''' writes only BOrg1 and BOrg2, and GenerateAuditLogs compares only Org1 and Org2.
    ''' </summary>
    Private strOrg1 As String
    Private strOrg2 As String
    Private strOrg3 As String
    Private strOrg4 As String
    Private strLocation As String
    Private strPhone As String
    Private strExtension As String
    Private strFax As String
    Private strMobile As String
    Private strEmail As String
    Private strLastLoggedOnUser As String

    Public Property ConnectionString() As String
        Get
            ConnectionString = strConnectionString
        End Get
        Set(ByVal value As String)
            strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Setting AssetID only chooses which row the next GetAssetDetails, SetSMSID or SetAssetDetails
    ''' call works on. It does not reload or clear any other field.
    ''' </summary>
    Public Property AssetID() As Integer
        Get
            AssetID = intAssetID
        End Get
        Set(ByVal value As Integer)
            intAssetID = value
        End Set
    End Property

    Public Property AssetPID() As Integer
        Get
            AssetPID = intAssetPID
        End Get
        Set(ByVal value As Integer)
            intAssetPID = value
        End Set
    End Property

    ''' <summary>
    ''' The setter changes only the in-memory value. For an asset that already exists,
    ''' SetAssetDetails replaces it with the stored SMSID before updating, so SetSMSID is the way to
    ''' change SMSID on an existing row.
    ''' </summary>
    Public Property SMSID() As Integer
        Get
            SMSID = intSMSID
        End Get
        Set(ByVal value As Integer)
            intSMSID = value
        End Set
    End Property

    Public Property AssetTypeID() As Integer
        Get
            AssetTypeID = intAssetTypeID
        End Get
        Set(ByVal value As Integer)
            intAssetTypeID = value
        End Set
    End Property

    Public ReadOnly Property ModuleTypeID() As Integer
        Get
            ModuleTypeID = intModuleTypeID
        End Get
    End Property

    Public Property AssetManufacturerID() As Integer
        Get
            AssetManufacturerID = intAssetManufacturerID
        End Get
        Set(ByVal value As Integer)
            intAssetManufacturerID = value
        End Set
    End Property

    Public Property AssetStatusID() As Integer
        Get
            AssetStatusID = intAssetStatusID
        End Get
        Set(ByVal value As Integer)
            intAssetStatusID = value
        End Set
    End Property

    Public Property SupplierID() As Integer
        Get
            SupplierID = intSupplierID
        End Get
        Set(ByVal value As Integer)
            intSupplierID = value
        End Set
    End Property

    Public Property WarrantyTypeID() As Integer
        Get
            WarrantyTypeID = intWarrantyTypeID
        End Get
        Set(ByVal value As Integer)
            intWarrantyTypeID = value
        End Set
    End Property

    Public Property SoldToID() As Integer
        Get
            SoldToID = intSoldToID
        End Get
        Set(ByVal value As Integer)
            intSoldToID = value
        End Set
    End Property

    Public Property Quantity() As Integer
        Get
            Quantity = intQuantity
        End Get
        Set(ByVal value As Integer)
            intQuantity = value
        End Set
    End Property

    Public Property SMSQuantity() As Integer
        Get
            SMSQuantity = intSMSQuantity
        End Get
        Set(ByVal value As Integer)
            intSMSQuantity = value
        End Set
    End Property

    Public Property SiteID() As Integer
        Get
            SiteID = intSiteID
        End Get
        Set(ByVal value As Integer)
            intSiteID = value
        End Set
    End Property

    Public Property SysReplication() As Integer
        Get
            SysReplication = intSysReplication
        End Get
        Set(ByVal value As Integer)
            intSysReplication = value
        End Set
    End Property

    Public Property AssetDisplayID() As String
        Get
            AssetDisplayID = strAssetDisplayID
        End Get
        Set(ByVal value As String)
            strAssetDisplayID = value
        End Set
    End Property

    Public Property AssetTag() As String
        Get
            AssetTag = strAssetTag
        End Get
        Set(ByVal value As String)
            strAssetTag = value
        End Set
    End Property

    Public Property AssetLocation() As String
        Get
            AssetLocation = strAssetLocation
        End Get
        Set(ByVal value As String)
            strAssetLocation = value
        End Set
    End Property

    Public Property SerialNumber() As String
        Get
            SerialNumber = strSerialNumber
        End Get
        Set(ByVal value As String)
            strSerialNumber = value
        End Set
    End Property

    Public Property Model() As String
        Get
            Model = strModel
        End Get
        Set(ByVal value As String)
            strModel = value
        End Set
    End Property

    Public Property Configuration() As String
        Get
            Configuration = strConfiguration
        End Get
        Set(ByVal value As String)
            strConfiguration = value
        End Set
    End Property

    Public Property ComputerName() As String
        Get
            ComputerName = strComputerName
        End Get
        Set(ByVal value As String)
            strComputerName = value
        End Set
    End Property

    Public Property Supplier() As String
        Get
            Supplier = strSupplier
        End Get
        Set(ByVal value As String)
            strSupplier = value
        End Set
    End Property

    Public Property PurchaseInvoice() As String
        Get
            PurchaseInvoice = strPurchaseInvoice
        End Get
        Set(ByVal value As String)
            strPurchaseInvoice = value
        End Set
    End Property

    Public Property SaleInvoice() As String
        Get
            SaleInvoice = strSaleInvoice
        End Get
        Set(ByVal value As String)
            strSaleInvoice = value
        End Set
    End Property

    Public Property SoldTo() As String
        Get
            SoldTo = strSoldTo
        End Get
        Set(ByVal value As String)
            strSoldTo = value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Notes = strNotes
        End Get
        Set(ByVal value As String)
            strNotes = value
        End Set
    End Property

    Public Property WarrantyDetails() As String
        Get
            WarrantyDetails = strWarrantyDetails
        End Get
        Set(ByVal value As String)
            strWarrantyDetails = value
        End Set
    End Property

    Public Property LeasedFrom() As String
        Get
            LeasedFrom = strLeasedFrom
        End Get
        Set(ByVal value As String)
            strLeasedFrom = value
        End Set
    End Property

    Public Property LeaseSchedule() As String
        Get
            LeaseSchedule = strLeaseSchedule
        End Get
        Set(ByVal value As String)
            strLeaseSchedule = value
        End Set
    End Property

    Public Property PurchasePrice() As Decimal
        Get
            PurchasePrice = decPurchasePrice
        End Get
        Set(ByVal value As Decimal)
            decPurchasePrice = value
        End Set
    End Property

    Public Property SalePrice() As Decimal
        Get
            SalePrice = decSalePrice
        End Get
        Set(ByVal value As Decimal)
            decSalePrice = value
        End Set
    End Property

    Public Property CurrentValue() As Decimal
        Get
            CurrentValue = decCurrentValue
        End Get
        Set(ByVal value As Decimal)
            decCurrentValue = value
        End Set
    End Property

    Public Property TotalServiceCost() As Decimal
        Get
            TotalServiceCost = decTotalServiceCost
        End Get
        Set(ByVal value As Decimal)
            decTotalServiceCost = value
        End Set
    End Property

    Public Property TotalDepreciation() As Decimal
        Get
            TotalDepreciation = decTotalDepreciation
        End Get
        Set(ByVal value As Decimal)
            decTotalDepreciation = value
        End Set
    End Property

    ''' <summary>
    ''' A value set here is not saved. SetAssetDetails stamps DateEntered with the current time on
    ''' insert and leaves it out of the update.
    ''' </summary>
    Public Property DateEntered() As Date
        Get
            DateEntered = datDateEntered
        End Get
        Set(ByVal value As Date)
            datDateEntered = value
        End Set
    End Property

    ''' <summary>
    ''' Also not saved as assigned: both the INSERT and the UPDATE write the current local time to
    ''' LastUpdated.
    ''' </summary>
    Public Property LastUpdated() As Date
        Get
            LastUpdated = datLastUpdated
        End Get
        Set(ByVal value As Date)
            datLastUpdated = value
        End Set
    End Property

    Public Property PurchaseDate() As Date
        Get
            PurchaseDate = datPurchaseDate
        End Get
        Set(ByVal value As Date)
            datPurchaseDate = value
        End Set
    End Property

    Public Property SaleDate() As Date
        Get
            SaleDate = datSaleDate
        End Get
        Set(ByVal value As Date)
            datSaleDate = value
        End Set
    End Property

    Public Property WarrantyStartDate() As Date
        Get
            WarrantyStartDate = datWarrantyStartDate
        End Get
        Set(ByVal value As Date)
            datWarrantyStartDate = value
        End Set
    End Property

    Public Property WarrantyExpiryDate() As Date
        Get
            WarrantyExpiryDate = datWarrantyExpiryDate
        End Get
        Set(ByVal value As Date)
            datWarrantyExpiryDate = value
        End Set
    End Property

    Public Property LeaseStartDate() As Date
        Get
            LeaseStartDate = datLeaseStartDate
        End Get
        Set(ByVal value As Date)
            datLeaseStartDate = value
        End Set
    End Property

    Public Property LeaseExpiryDate() As Date
        Get
            LeaseExpiryDate = datLeaseExpiryDate
        End Get
        Set(ByVal value As Date)
            datLeaseExpiryDate = value
        End Set
    End Property

    Public Property IsComputer() As Boolean
        Get
            IsComputer = blnIsComputer
        End Get
        Set(ByVal value As Boolean)
            blnIsComputer = value
        End Set
    End Property

    Public Property IsUnderWarranty() As Boolean
        Get
            IsUnderWarranty = blnIsUnderWarranty
        End Get
        Set(ByVal value As Boolean)
            blnIsUnderWarranty = value
        End Set
    End Property

    Public Property IsBeingServiced() As Boolean
        Get
            IsBeingServiced = blnIsBeingServiced
        End Get
        Set(ByVal value As Boolean)
            blnIsBeingServiced = value
        End Set
    End Property

    Public Property CompanyID() As Integer
        Get
            CompanyID = intCompanyID
        End Get
        Set(ByVal value As Integer)
            intCompanyID = value
        End Set
    End Property

    Public Property ContactID() As Integer
        Get
            ContactID = intContactID
        End Get
        Set(ByVal value As Integer)
            intContactID = value
        End Set
    End Property

    Public Property CompanyIDGUID() As String
        Get
            CompanyIDGUID = strCompanyIDGUID
        End Get
        Set(ByVal value As String)
            strCompanyIDGUID = value
        End Set
    End Property

    Public Property ContactIDGUID() As String
        Get
            ContactIDGUID = strContactIDGUID
        End Get
        Set(ByVal value As String)
            strContactIDGUID = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Email = strEmail
        End Get
        Set(ByVal value As String)
            strEmail = value
        End Set
    End Property

    Public Property Fax() As String
        Get
            Fax = strFax
        End Get
        Set(ByVal value As String)
            strFax = value
        End Set
    End Property

    Public Property Mobile() As String
        Get
            Mobile = strMobile
        End Get
        Set(ByVal value As String)
            strMobile = value
        End Set
    End Property

    Public Property Phone() As String
        Get
            Phone = strPhone
        End Get
        Set(ByVal value As String)
            strPhone = value
        End Set
    End Property

    Public Property Extension() As String
        Get
            Extension = strExtension
        End Get
        Set(ByVal value As String)
            strExtension = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Title = strTitle
        End Get
        Set(ByVal value As String)
            strTitle = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning FullName changes only the in-memory text; the next successful GetAssetDetails
    ''' replaces it with a name joined from the parts.
    ''' </summary>
    Public Property FullName() As String
        Get
            FullName = strFullName
        End Get
        Set(ByVal value As String)
            strFullName = value
        End Set
    End Property

    Public Property FirstName() As String
        Get
            FirstName = strFirstName
        End Get
        Set(ByVal value As String)
            strFirstName = value
        End Set
    End Property

    Public Property MiddleName() As String
        Get
            MiddleName = strMiddleName
        End Get
        Set(ByVal value As String)
            strMiddleName = value
        End Set
    End Property

    Public Property Surname() As String
        Get
            Surname = strSurname
        End Get
        Set(ByVal value As String)
            strSurname = value
        End Set
    End Property

    Public Property KnownAs() As String
        Get
            KnownAs = strKnownAs
        End Get
        Set(ByVal value As String)
            strKnownAs = value
        End Set
    End Property

    Public Property Company() As String
        Get
            Company = strCompany
        End Get
        Set(ByVal value As String)
            strCompany = value
        End Set
    End Property

    Public Property Position() As String
        Get
            Position = strPosition
        End Get
        Set(ByVal value As String)
            strPosition = value
        End Set
    End Property

    Public Property Org1() As String
        Get
            Org1 = strOrg1
        End Get
        Set(ByVal value As String)
            strOrg1 = value
        End Set
    End Property

    Public Property Org2() As String
        Get
            Org2 = strOrg2
        End Get
        Set(ByVal value As String)
            strOrg2 = value
        End Set
    End Property

    Public Property Org3() As String
        Get
            Org3 = strOrg3
        End Get
        Set(ByVal value As String)
            strOrg3 = value
        End Set
    End Property

    Public Property Org4() As String
        Get
            Org4 = strOrg4
        End Get
        Set(ByVal value As String)
            strOrg4 = value
        End Set
    End Property

    Public Property Location() As String
        Get
            Location = strLocation
        End Get
        Set(ByVal value As String)
            strLocation = value
        End Set
    End Property

    Public Property LastLoggedOnUser() As String
        Get
            LastLoggedOnUser = strLastLoggedOnUser
        End Get
        Set(ByVal value As String)
            strLastLoggedOnUser = value
        End Set
    End Property

    ''' <summary>
    ''' Copies the row whose AssetID matches the field into the private fields and returns True. It
    ''' returns False and changes nothing when no row matches. Integer, decimal, boolean and GUID
    ''' columns are reset to 0, False or an empty string when NULL. Dates and the other text columns
    ''' keep their previous value when NULL, so only a fresh instance shows those as default or
    ''' Nothing.
    ''' </summary>
    Public Function GetAssetDetails() As Boolean
        Dim oVersaAssetDetailsDataReader As SqlDataReader
        Dim strSQL As String

        GetAssetDetails = False

        ' A new SqlDatabase is built for this call only; the instance keeps no connection between
        ' calls.
        Dim db As New SqlDatabase(strConnectionString)
        ' One row holds both the asset columns and the assigned contact's columns, so a single
        ' select fills every field. The correlated subquery supplies ModuleTypeID from
        ' tbl_VersaAssetTypes; it yields NULL, read below as 0, when the AssetTypeID has no
        ' matching type row.
        strSQL = "SELECT AssetPID, SMSID, DateEntered, LastUpdated, AssetDisplayID, AssetTag, AssetTypeID, " & _
                        "AssetManufacturerID, AssetStatusID, Quantity, SMSQuantity, SerialNumber, Model, Location, Configuration, IsComputer, " & _
                        "LastLoggedOnUser, ComputerName, PurchaseDate, PurchasePrice, " & _
                        "PurchaseInvoice, Supplier, SupplierID, SaleDate, SalePrice, SaleInvoice, SoldTo, SoldToID, " & _
                        "CurrentValue, TotalServiceCost, TotalDepreciation, Notes, IsUnderWarranty, WarrantyStartDate, " & _
                        "WarrantyExpiryDate, WarrantyDetails, WarrantyTypeID, IsBeingServiced, LeasedFrom, LeaseSchedule, LeaseStartDate, LeaseExpiryDate, " & _
                        "CompanyID, ContactID, CompanyIDGUID, ContactIDGUID, Title, FirstName, MiddleName, Surname, KnownAs, JobTitle, Company, BOrg1, BOrg2, " & _
                        "BOrg3, BOrg4, BLocation, BExtension, BPhone, BFax, BMobile, BEmail, SiteID, SysReplication, " & _
                        "(select ModuleTypeID from tbl_VersaAssetTypes where AssetTypeID = tbl_VersaAssets.AssetTypeID) AS ModuleTypeID " & _
                        "FROM tbl_VersaAssets WHERE AssetID = " & intAssetID.ToString
        ' ExecuteReader with CommandType.Text runs the assembled string as written. The reader
        ' stays open through all the field reads below and is closed at the end of the method.
        oVersaAssetDetailsDataReader = db.ExecuteReader(CommandType.Text, strSQL)
        ' Only the first row is read. If more than one row matched, the rest would be ignored.
        If oVersaAssetDetailsDataReader.Read Then
            GetAssetDetails = True
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("AssetPID")) Then
                ' Item returns Object, and the assignment converts it to the field's type at run
                ' time. A column whose value cannot convert to Integer throws an
                ' InvalidCastException here instead of falling back to 0.
                intAssetPID = oVersaAssetDetailsDataReader.Item("AssetPID")
            Else
                intAssetPID = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("SMSID")) Then
                intSMSID = oVersaAssetDetailsDataReader.Item("SMSID")
            Else
                intSMSID = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("SiteID")) Then
                intSiteID = oVersaAssetDetailsDataReader.Item("SiteID")
            Else
                intSiteID = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("SysReplication")) Then
                intSysReplication = oVersaAssetDetailsDataReader.Item("SysReplication")
            Else
                intSysReplication = 0
            End If
            ' There is no Else branch. A NULL date leaves the field as it was, which on a fresh
            ' instance is the zero Date that SetAssetDetails turns back into NULL.
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("DateEntered")) Then
                datDateEntered = oVersaAssetDetailsDataReader.Item("DateEntered")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("LastUpdated")) Then
                datLastUpdated = oVersaAssetDetailsDataReader.Item("LastUpdated")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("PurchaseDate")) Then
                datPurchaseDate = oVersaAssetDetailsDataReader.Item("PurchaseDate")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("SaleDate")) Then
                datSaleDate = oVersaAssetDetailsDataReader.Item("SaleDate")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("WarrantyStartDate")) Then
                datWarrantyStartDate = oVersaAssetDetailsDataReader.Item("WarrantyStartDate")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("WarrantyExpiryDate")) Then
                datWarrantyExpiryDate = oVersaAssetDetailsDataReader.Item("WarrantyExpiryDate")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("LeaseStartDate")) Then
                datLeaseStartDate = oVersaAssetDetailsDataReader.Item("LeaseStartDate")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("LeaseExpiryDate")) Then
                datLeaseExpiryDate = oVersaAssetDetailsDataReader.Item("LeaseExpiryDate")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("AssetTypeID")) Then
                intAssetTypeID = oVersaAssetDetailsDataReader.Item("AssetTypeID")
            Else
                intAssetTypeID = 0
            End If
            ' ModuleTypeID comes from the subquery, not from tbl_VersaAssets, and this load is the
            ' only place the field is set.
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("ModuleTypeID")) Then
                intModuleTypeID = oVersaAssetDetailsDataReader.Item("ModuleTypeID")
            Else
                intModuleTypeID = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("AssetManufacturerID")) Then
                intAssetManufacturerID = oVersaAssetDetailsDataReader.Item("AssetManufacturerID")
            Else
                intAssetManufacturerID = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("AssetStatusID")) Then
                intAssetStatusID = oVersaAssetDetailsDataReader.Item("AssetStatusID")
            Else
                intAssetStatusID = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("Quantity")) Then
                intQuantity = oVersaAssetDetailsDataReader.Item("Quantity")
            Else
                intQuantity = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("SMSQuantity")) Then
                intSMSQuantity = oVersaAssetDetailsDataReader.Item("SMSQuantity")
            Else
                intSMSQuantity = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("SupplierID")) Then
                intSupplierID = oVersaAssetDetailsDataReader.Item("SupplierID")
            Else
                intSupplierID = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("SoldToID")) Then
                intSoldToID = oVersaAssetDetailsDataReader.Item("SoldToID")
            Else
                intSoldToID = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("WarrantyTypeID")) Then
                intWarrantyTypeID = oVersaAssetDetailsDataReader.Item("WarrantyTypeID")
            Else
                intWarrantyTypeID = 0
            End If
            ' Text columns also have no Else, so on a fresh instance a NULL leaves the field
            ' Nothing. VB's = comparisons in this class treat Nothing and an empty string as
            ' equal.
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("AssetDisplayID")) Then
                strAssetDisplayID = oVersaAssetDetailsDataReader.Item("AssetDisplayID")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("AssetTag")) Then
                strAssetTag = oVersaAssetDetailsDataReader.Item("AssetTag")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("SerialNumber")) Then
                strSerialNumber = oVersaAssetDetailsDataReader.Item("SerialNumber")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("Model")) Then
                strModel = oVersaAssetDetailsDataReader.Item("Model")
            End If
            ' The asset's Location column goes to AssetLocation; the contact's BLocation is read
            ' into Location further down.
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("Location")) Then
                strAssetLocation = oVersaAssetDetailsDataReader.Item("Location")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("Configuration")) Then
                strConfiguration = oVersaAssetDetailsDataReader.Item("Configuration")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("ComputerName")) Then
                strComputerName = oVersaAssetDetailsDataReader.Item("ComputerName")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("LastLoggedOnUser")) Then
                strLastLoggedOnUser = oVersaAssetDetailsDataReader.Item("LastLoggedOnUser")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("Supplier")) Then
                strSupplier = oVersaAssetDetailsDataReader.Item("Supplier")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("PurchaseInvoice")) Then
                strPurchaseInvoice = oVersaAssetDetailsDataReader.Item("PurchaseInvoice")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("SaleInvoice")) Then
                strSaleInvoice = oVersaAssetDetailsDataReader.Item("SaleInvoice")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("SoldTo")) Then
                strSoldTo = oVersaAssetDetailsDataReader.Item("SoldTo")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("Notes")) Then
                strNotes = oVersaAssetDetailsDataReader.Item("Notes")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("WarrantyDetails")) Then
                strWarrantyDetails = oVersaAssetDetailsDataReader.Item("WarrantyDetails")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("LeasedFrom")) Then
                strLeasedFrom = oVersaAssetDetailsDataReader.Item("LeasedFrom")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("LeaseSchedule")) Then
                strLeaseSchedule = oVersaAssetDetailsDataReader.Item("LeaseSchedule")
            End If
            ' Amounts default to 0 on NULL, so a missing price and a real zero price look the same
            ' once loaded.
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("PurchasePrice")) Then
                decPurchasePrice = oVersaAssetDetailsDataReader.Item("PurchasePrice")
            Else
                decPurchasePrice = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("SalePrice")) Then
                decSalePrice = oVersaAssetDetailsDataReader.Item("SalePrice")
            Else
                decSalePrice = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("CurrentValue")) Then
                decCurrentValue = oVersaAssetDetailsDataReader.Item("CurrentValue")
            Else
                decCurrentValue = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("TotalServiceCost")) Then
                decTotalServiceCost = oVersaAssetDetailsDataReader.Item("TotalServiceCost")
            Else
                decTotalServiceCost = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("TotalDepreciation")) Then
                decTotalDepreciation = oVersaAssetDetailsDataReader.Item("TotalDepreciation")
            Else
                decTotalDepreciation = 0
            End If
            ' Flags default to False on NULL, which SetAssetDetails would then save as 0.
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("IsComputer")) Then
                blnIsComputer = oVersaAssetDetailsDataReader.Item("IsComputer")
            Else
                blnIsComputer = False
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("IsUnderWarranty")) Then
                blnIsUnderWarranty = oVersaAssetDetailsDataReader.Item("IsUnderWarranty")
            Else
                blnIsUnderWarranty = False
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("IsBeingServiced")) Then
                blnIsBeingServiced = oVersaAssetDetailsDataReader.Item("IsBeingServiced")
            Else
                blnIsBeingServiced = False
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("CompanyID")) Then
                intCompanyID = oVersaAssetDetailsDataReader.Item("CompanyID")
            Else
                intCompanyID = 0
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("ContactID")) Then
                intContactID = oVersaAssetDetailsDataReader.Item("ContactID")
            Else
                intContactID = 0
            End If
            ' Unlike the other text columns, the GUIDs are forced to an empty string on NULL, so a
            ' value left from an earlier load never survives here.
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("CompanyIDGUID")) Then
                strCompanyIDGUID = oVersaAssetDetailsDataReader.Item("CompanyIDGUID")
            Else
                strCompanyIDGUID = ""
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("ContactIDGUID")) Then
                strContactIDGUID = oVersaAssetDetailsDataReader.Item("ContactIDGUID")
            Else
                strContactIDGUID = ""
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("Title")) Then
                strTitle = oVersaAssetDetailsDataReader.Item("Title")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("FirstName")) Then
                strFirstName = oVersaAssetDetailsDataReader.Item("FirstName")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("MiddleName")) Then
                strMiddleName = oVersaAssetDetailsDataReader.Item("MiddleName")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("Surname")) Then
                strSurname = oVersaAssetDetailsDataReader.Item("Surname")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("KnownAs")) Then
                strKnownAs = oVersaAssetDetailsDataReader.Item("KnownAs")
            End If
            ' The name is joined with single spaces and empty parts are skipped. A part that is
            ' Nothing also counts as empty, because VB's string = treats Nothing as "". For
            ' example, Title "T", an empty FirstName, MiddleName Nothing and Surname "S" give "T
            ' S", with no doubled spaces. Only the four name fields are used, so reading them
            ' before the company columns is enough.
            strFullName = ""
            If Not strTitle = "" Then
                strFullName = strTitle
            End If
            If Not strFirstName = "" Then
                If Not strFullName = "" Then
                    strFullName = strFullName & " " & strFirstName
                Else
                    strFullName = strFirstName
                End If
            End If
            If Not strMiddleName = "" Then
                If Not strFullName = "" Then
                    strFullName = strFullName & " " & strMiddleName
                Else
                    strFullName = strMiddleName
                End If
            End If
            If Not strSurname = "" Then
                If Not strFullName = "" Then
                    strFullName = strFullName & " " & strSurname
                Else
                    strFullName = strSurname
                End If
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("Company")) Then
                strCompany = oVersaAssetDetailsDataReader.Item("Company")
            End If
            ' The JobTitle column lands in strPosition, which the Position property exposes.
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("JobTitle")) Then
                strPosition = oVersaAssetDetailsDataReader.Item("JobTitle")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("BOrg1")) Then
                strOrg1 = oVersaAssetDetailsDataReader.Item("BOrg1")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("BOrg2")) Then
                strOrg2 = oVersaAssetDetailsDataReader.Item("BOrg2")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("BOrg3")) Then
                strOrg3 = oVersaAssetDetailsDataReader.Item("BOrg3")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("BOrg4")) Then
                strOrg4 = oVersaAssetDetailsDataReader.Item("BOrg4")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("BLocation")) Then
                strLocation = oVersaAssetDetailsDataReader.Item("BLocation")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("BPhone")) Then
                strPhone = oVersaAssetDetailsDataReader.Item("BPhone")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("BExtension")) Then
                strExtension = oVersaAssetDetailsDataReader.Item("BExtension")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("BFax")) Then
                strFax = oVersaAssetDetailsDataReader.Item("BFax")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("BMobile")) Then
                strMobile = oVersaAssetDetailsDataReader.Item("BMobile")
            End If
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("BEmail")) Then
                strEmail = oVersaAssetDetailsDataReader.Item("BEmail")
            End If
        End If

        ' The reader is closed after both the found and the not-found paths, so the method always
        ' ends with the result set finished.
        oVersaAssetDetailsDataReader.Close()
        oVersaAssetDetailsDataReader = Nothing
    End Function

    ''' <summary>
    ''' Writes a new SMSID straight to the row for the AssetID field. Returns True when at least one
    ''' row changed and False when no row has that AssetID. The SMSID field is not updated, so the
    ''' instance shows the old value until GetAssetDetails runs again.
    ''' </summary>
    Public Function SetSMSID(ByVal intNewSMSID As Integer) As Boolean
        Dim strSQL As String
        Dim intNumRowsAffected As Integer

        Dim db As New SqlDatabase(strConnectionString)
        strSQL = "UPDATE tbl_VersaAssets SET SMSID = " & intNewSMSID.ToString & " WHERE AssetID = " & intAssetID.ToString
        intNumRowsAffected = db.ExecuteNonQuery(CommandType.Text, strSQL)
        If intNumRowsAffected > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Saves the fields with an INSERT or an UPDATE, depending on whether a row with this AssetID
    ''' already exists. Returns True when that statement affected at least one row. The existence
    ''' check reads the stored SMSID into the instance first, so an UPDATE always keeps the SMSID
    ''' already in the database.
    ''' </summary>
    Public Function SetAssetDetails() As Boolean
        Dim strSQL As String
        Dim strSQLColumns As String
        Dim strSQLValues As String
        Dim strSQLUpdate As String
        Dim intNumRowsAffected As Integer
        Dim blnRecordExists As Boolean
        Dim oVersaAssetDetailsDataReader As SqlDataReader

        SetAssetDetails = False

        Dim db As New SqlDatabase(strConnectionString)
        ' The probe selects only AssetID and SMSID. Finding a row both picks the UPDATE branch and
        ' refreshes intSMSID.
        strSQL = "SELECT AssetID, SMSID FROM tbl_VersaAssets WHERE AssetID = " & intAssetID.ToString
        oVersaAssetDetailsDataReader = db.ExecuteReader(CommandType.Text, strSQL)
        blnRecordExists = False
        If oVersaAssetDetailsDataReader.Read Then
            ' This early True does not survive: the row-count check at the end sets the final
            ' result from the INSERT or UPDATE alone.
            SetAssetDetails = True
            blnRecordExists = True
            ' Loading SMSID here means the UPDATE below writes back the stored value, so anything
            ' set through the SMSID property is discarded for an existing asset.
            If Not IsDBNull(oVersaAssetDetailsDataReader.Item("SMSID")) Then
                intSMSID = oVersaAssetDetailsDataReader.Item("SMSID")
            Else
                intSMSID = 0
            End If
        End If
        ' The probe's outcome lives on only in blnRecordExists once the reader is closed.
        oVersaAssetDetailsDataReader.Close()
        oVersaAssetDetailsDataReader = Nothing

        If Not blnRecordExists Then
            ' The column list and the value list below match by position. A column added, removed
            ' or moved here needs the same change at the same place in strSQLValues; for example,
            ' Notes sits between Configuration and IsComputer in both. BOrg3, BOrg4 and
            ' ModuleTypeID are not among the columns.
            strSQLColumns = "(AssetID, AssetPID, SMSID, SiteID, DateEntered, LastUpdated, AssetDisplayID, AssetTag, AssetTypeID, " & _
                            "AssetManufacturerID, AssetStatusID, Quantity, SMSQuantity, SerialNumber, Model, Location, Configuration, Notes, IsComputer, " & _
                            "LastLoggedOnUser, ComputerName, PurchaseDate, PurchasePrice, " & _
                            "PurchaseInvoice, Supplier, SupplierID, SaleDate, SalePrice, SaleInvoice, SoldTo, SoldToID, " & _
                            "CurrentValue, TotalServiceCost, TotalDepreciation, IsUnderWarranty, WarrantyStartDate, " & _
                            "WarrantyExpiryDate, WarrantyTypeID, WarrantyDetails, LeasedFrom, LeaseSchedule, LeaseStartDate, LeaseExpiryDate, " & _
                            "CompanyID, ContactID, CompanyIDGUID, ContactIDGUID, Title, " & _
                            "FirstName, MiddleName, Surname, KnownAs, JobTitle, Company, BOrg1, BOrg2, BLocation, BPhone, " & _
                            "BExtension, BFax, BMobile, BEmail, IsBeingServiced, SysReplication)"
            ' AssetID is taken from the field. DateEntered and LastUpdated both get the current
            ' local time as yyyyMMdd HH:mm:ss with the invariant culture, an unseparated form that
            ' SQL Server reads the same way whatever its language or date-format setting.
            strSQLValues = "(" & intAssetID.ToString & ", " & _
                            intAssetPID.ToString & ", " & _
                            intSMSID.ToString & ", " & _
                            intSiteID.ToString & ", " & _
                            "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                            "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                            "N'" & Replace(strAssetDisplayID, "'", "''") & "', " & _
                            "N'" & Replace(strAssetTag, "'", "''") & "', " & _
                            intAssetTypeID.ToString & ", " & _
                            intAssetManufacturerID.ToString & ", " & _
                            intAssetStatusID.ToString & ", " & _
                            intQuantity.ToString & ", " & _
                            intSMSQuantity.ToString & ", " & _
                            "N'" & Replace(strSerialNumber, "'", "''") & "', " & _
                            "N'" & Replace(strModel, "'", "''") & "', " & _
                            "N'" & Replace(strAssetLocation, "'", "''") & "', " & _
                            "N'" & Replace(strConfiguration, "'", "''") & "', " & _
                            "N'" & Replace(strNotes, "'", "''") & "', "
            ' Booleans become the bare literals 1 or 0, each followed by the comma that separates
            ' it from the next value.
            If blnIsComputer = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            ' Text values are wrapped as N'...' Unicode literals with each single quote doubled,
            ' so it's becomes N'it''s'. A string that is Nothing joins as empty and is stored as
            ' N'' rather than NULL.
            strSQLValues = strSQLValues & _
                            "N'" & Replace(strLastLoggedOnUser, "'", "''") & "', " & _
                            "N'" & Replace(strComputerName, "'", "''") & "', "
            ' A date still at the zero Date is written as NULL. Any other date is written as a
            ' quoted literal in the same invariant yyyyMMdd HH:mm:ss form used for the timestamps.
            If datPurchaseDate = #12:00:00 AM# Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & _
                                "'" & datPurchaseDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            ' Amounts use the invariant culture, so the decimal separator is always a point.
            ' 1234.5 becomes CONVERT(money, 1234.5) even under a culture that writes 1234,5, which
            ' here would split into two values and misalign the list.
            strSQLValues = strSQLValues & _
                            "CONVERT(money, " & decPurchasePrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                            "N'" & Replace(strPurchaseInvoice, "'", "''") & "', " & _
                            "N'" & Replace(strSupplier, "'", "''") & "', " & _
                            intSupplierID.ToString & ", "
            If datSaleDate = #12:00:00 AM# Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & _
                                "'" & datSaleDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strSQLValues = strSQLValues & _
                            "CONVERT(money, " & decSalePrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                            "N'" & Replace(strSaleInvoice, "'", "''") & "', " & _
                            "N'" & Replace(strSoldTo, "'", "''") & "', " & _
                            intSoldToID.ToString & ", " & _
                            "CONVERT(money, " & decCurrentValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                            "CONVERT(money, " & decTotalServiceCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                            "CONVERT(money, " & decTotalDepreciation.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), "
            ' IsUnderWarranty is written from the flag alone and is not compared with the warranty
            ' dates.
            If blnIsUnderWarranty = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            ' Each warranty and lease date is tested on its own, so a start date can be saved
            ' while its expiry stays NULL.
            If datWarrantyStartDate = #12:00:00 AM# Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & _
                                "'" & datWarrantyStartDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            If datWarrantyExpiryDate = #12:00:00 AM# Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & _
                                "'" & datWarrantyExpiryDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            ' WarrantyTypeID and WarrantyDetails follow the two warranty dates, matching their
            ' order in the column list.
            strSQLValues = strSQLValues & _
                            intWarrantyTypeID.ToString & ", " & _
                            "N'" & Replace(strWarrantyDetails, "'", "''") & "', " & _
                            "N'" & Replace(strLeasedFrom, "'", "''") & "', " & _
                            "N'" & Replace(strLeaseSchedule, "'", "''") & "', "
            If datLeaseStartDate = #12:00:00 AM# Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & _
                                "'" & datLeaseStartDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            If datLeaseExpiryDate = #12:00:00 AM# Then
                strSQLValues = strSQLValues & "NULL, "
            Else
                strSQLValues = strSQLValues & _
                                "'" & datLeaseExpiryDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            ' The two GUIDs use plain quoted literals without N, while the name and contact fields
            ' after them use N like the rest.
            strSQLValues = strSQLValues & _
                            intCompanyID.ToString & ", " & _
                            intContactID.ToString & ", " & _
                            "'" & Replace(strCompanyIDGUID, "'", "''") & "', " & _
                            "'" & Replace(strContactIDGUID, "'", "''") & "', " & _
                            "N'" & Replace(strTitle, "'", "''") & "', " & _
                            "N'" & Replace(strFirstName, "'", "''") & "', " & _
                            "N'" & Replace(strMiddleName, "'", "''") & "', " & _
                            "N'" & Replace(strSurname, "'", "''") & "', " & _
                            "N'" & Replace(strKnownAs, "'", "''") & "', " & _
                            "N'" & Replace(strPosition, "'", "''") & "', " & _
                            "N'" & Replace(strCompany, "'", "''") & "', " & _
                            "N'" & Replace(strOrg1, "'", "''") & "', " & _
                            "N'" & Replace(strOrg2, "'", "''") & "', " & _
                            "N'" & Replace(strLocation, "'", "''") & "', " & _
                            "N'" & Replace(strPhone, "'", "''") & "', " & _
                            "N'" & Replace(strExtension, "'", "''") & "', " & _
                            "N'" & Replace(strFax, "'", "''") & "', " & _
                            "N'" & Replace(strMobile, "'", "''") & "', " & _
                            "N'" & Replace(strEmail, "'", "''") & "', "
            ' IsBeingServiced comes second to last, just before SysReplication, matching the end
            ' of the column list.
            If blnIsBeingServiced = True Then
                strSQLValues = strSQLValues & "1, "
            Else
                strSQLValues = strSQLValues & "0, "
            End If
            ' This closing parenthesis ends the value list. The number of values must equal the
            ' number of columns above, or SQL Server rejects the INSERT.
            strSQLValues = strSQLValues & _
                            intSysReplication.ToString & ")"
            strSQL = "INSERT INTO tbl_VersaAssets " & strSQLColumns & " VALUES " & strSQLValues
        Else
            ' The UPDATE sets the same columns as the INSERT except AssetID, SiteID and
            ' DateEntered, which keep the values they were inserted with. LastUpdated is stamped
            ' with the current time on every save.
            strSQLUpdate = "UPDATE tbl_VersaAssets Set AssetPID = " & intAssetPID.ToString & ", " & _
                            "SMSID = " & intSMSID.ToString & ", " & _
                            "LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                            "AssetDisplayID = N'" & Replace(strAssetDisplayID, "'", "''") & "', " & _
                            "AssetTag = N'" & Replace(strAssetTag, "'", "''") & "', " & _
                            "AssetTypeID = " & intAssetTypeID.ToString & ", " & _
                            "AssetManufacturerID = " & intAssetManufacturerID.ToString & ", " & _
                            "AssetStatusID = " & intAssetStatusID.ToString & ", " & _
                            "Quantity = " & intQuantity.ToString & ", " & _
                            "SMSQuantity = " & intSMSQuantity.ToString & ", " & _
                            "SerialNumber = N'" & Replace(strSerialNumber, "'", "''") & "', " & _
                            "Model = N'" & Replace(strModel, "'", "''") & "', " & _
                            "Location = N'" & Replace(strAssetLocation, "'", "''") & "', " & _
                            "Configuration = N'" & Replace(strConfiguration, "'", "''") & "', " & _
                            "Notes = N'" & Replace(strNotes, "'", "''") & "', "
            If blnIsComputer = True Then
                strSQLUpdate = strSQLUpdate & "IsComputer = 1, "
            Else
                strSQLUpdate = strSQLUpdate & "IsComputer = 0, "
            End If
            strSQLUpdate = strSQLUpdate & "LastLoggedOnUser = N'" & Replace(strLastLoggedOnUser, "'", "''") & "', " & _
                            "ComputerName = N'" & Replace(strComputerName, "'", "''") & "', "
            ' Each optional date is set to NULL while it holds the zero Date, so resetting a date
            ' on the instance clears it in the row.
            If datPurchaseDate = #12:00:00 AM# Then
                strSQLUpdate = strSQLUpdate & "PurchaseDate = NULL, "
            Else
                strSQLUpdate = strSQLUpdate & _
                                "PurchaseDate = '" & datPurchaseDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strSQLUpdate = strSQLUpdate & _
                            "PurchasePrice = CONVERT(money, " & decPurchasePrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                            "PurchaseInvoice = N'" & Replace(strPurchaseInvoice, "'", "''") & "', " & _
                            "Supplier = N'" & Replace(strSupplier, "'", "''") & "', " & _
                            "SupplierID = " & intSupplierID.ToString & ", "
            If datSaleDate = #12:00:00 AM# Then
                strSQLUpdate = strSQLUpdate & "SaleDate = NULL, "
            Else
                strSQLUpdate = strSQLUpdate & _
                                "SaleDate = '" & datSaleDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            strSQLUpdate = strSQLUpdate & _
                            "SalePrice = CONVERT(money, " & decSalePrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                            "SaleInvoice = N'" & Replace(strSaleInvoice, "'", "''") & "', " & _
                            "SoldTo = N'" & Replace(strSoldTo, "'", "''") & "', " & _
                            "SoldToID = " & intSoldToID.ToString & ", " & _
                            "CurrentValue = CONVERT(money, " & decCurrentValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                            "TotalServiceCost = CONVERT(money, " & decTotalServiceCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                            "TotalDepreciation = CONVERT(money, " & decTotalDepreciation.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), "
            If blnIsUnderWarranty = True Then
                strSQLUpdate = strSQLUpdate & "IsUnderWarranty = 1, "
            Else
                strSQLUpdate = strSQLUpdate & "IsUnderWarranty = 0, "
            End If
            If datWarrantyStartDate = #12:00:00 AM# Then
                strSQLUpdate = strSQLUpdate & "WarrantyStartDate = NULL, "
            Else
                strSQLUpdate = strSQLUpdate & _
                                "WarrantyStartDate = '" & datWarrantyStartDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            If datWarrantyExpiryDate = #12:00:00 AM# Then
                strSQLUpdate = strSQLUpdate & "WarrantyExpiryDate = NULL, "
            Else
                strSQLUpdate = strSQLUpdate & _
                                "WarrantyExpiryDate = '" & datWarrantyExpiryDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            If datLeaseStartDate = #12:00:00 AM# Then
                strSQLUpdate = strSQLUpdate & "LeaseStartDate = NULL, "
            Else
                strSQLUpdate = strSQLUpdate & _
                                "LeaseStartDate = '" & datLeaseStartDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            If datLeaseExpiryDate = #12:00:00 AM# Then
                strSQLUpdate = strSQLUpdate & "LeaseExpiryDate = NULL, "
            Else
                strSQLUpdate = strSQLUpdate & _
                                "LeaseExpiryDate = '" & datLeaseExpiryDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            ' In the UPDATE each value is paired with its column name, so the order of these SET
            ' items need not match anything, unlike the INSERT's positional lists.
            strSQLUpdate = strSQLUpdate & _
                            "WarrantyTypeID = " & intWarrantyTypeID.ToString & ", " & _
                            "WarrantyDetails = N'" & Replace(strWarrantyDetails, "'", "''") & "', " & _
                            "LeasedFrom = N'" & Replace(strLeasedFrom, "'", "''") & "', " & _
                            "LeaseSchedule = N'" & Replace(strLeaseSchedule, "'", "''") & "', " & _
                            "CompanyID = " & intCompanyID.ToString & ", " & _
                            "ContactID = " & intContactID.ToString & ", " & _
                            "CompanyIDGUID = '" & Replace(strCompanyIDGUID, "'", "''") & "', " & _
                            "ContactIDGUID = '" & Replace(strContactIDGUID, "'", "''") & "', " & _
                            "Title = N'" & Replace(strTitle, "'", "''") & "', " & _
                            "FirstName = N'" & Replace(strFirstName, "'", "''") & "', " & _
                            "MiddleName = N'" & Replace(strMiddleName, "'", "''") & "', " & _
                            "Surname = N'" & Replace(strSurname, "'", "''") & "', " & _
                            "KnownAs = N'" & Replace(strKnownAs, "'", "''") & "', " & _
                            "JobTitle = N'" & Replace(strPosition, "'", "''") & "', " & _
                            "Company = N'" & Replace(strCompany, "'", "''") & "', " & _
                            "BOrg1 = N'" & Replace(strOrg1, "'", "''") & "', " & _
                            "BOrg2 = N'" & Replace(strOrg2, "'", "''") & "', " & _
                            "BLocation = N'" & Replace(strLocation, "'", "''") & "', " & _
                            "BPhone = N'" & Replace(strPhone, "'", "''") & "', " & _
                            "BExtension = N'" & Replace(strExtension, "'", "''") & "', " & _
                            "BFax = N'" & Replace(strFax, "'", "''") & "', " & _
                            "BMobile = N'" & Replace(strMobile, "'", "''") & "', " & _
                            "BEmail = N'" & Replace(strEmail, "'", "''") & "', "
            If blnIsBeingServiced = True Then
                strSQLUpdate = strSQLUpdate & "IsBeingServiced = 1, "
            Else
                strSQLUpdate = strSQLUpdate & "IsBeingServiced = 0, "
            End If
            ' The WHERE clause follows the last SET item. Every item before it ends with a comma
            ' and a space, and the SysReplication item must not.
            strSQLUpdate = strSQLUpdate & _
                            "SysReplication = " & intSysReplication.ToString & " " & _
                            "WHERE AssetID = " & intAssetID.ToString
            strSQL = strSQLUpdate
        End If
        ' Both branches run through this one call. An UPDATE that matches no row, for example
        ' because the row was deleted after the probe, affects 0 rows and so returns False.
        intNumRowsAffected = db.ExecuteNonQuery(CommandType.Text, strSQL)
        If intNumRowsAffected > 0 Then
            SetAssetDetails = True
        Else
            SetAssetDetails = False
        End If

        db = Nothing
    End Function

    ''' <summary>
    ''' Links an asset to a record in tbl_RecordAssets, or revives an existing link, and returns the
    ''' number of rows written. The intAssetID and intSiteID parameters and the intSysReplication
    ''' local shadow the class fields of the same names. The method therefore works only from its
    ''' arguments and leaves the instance's loaded asset untouched.
    ''' </summary>
    Public Function AddAssetToRecord(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intAssetID As Integer, ByVal intSiteID As Integer) As Integer
        Dim strSQL As String
        Dim intNumRowsAffected As Integer
        Dim intSysReplication As Integer
        Dim blnRecordExists As Boolean

        AddAssetToRecord = 0

        ' blnRecordExists starts True and becomes False when a matching link row is found. Below,
        ' True selects the INSERT and False selects the UPDATE of the existing row.
        blnRecordExists = True
        strSQL = String.Empty
        Dim db As New SqlDatabase(strConnectionString)
        ' The lookup ignores the Removed column, so a link that RemoveAssetFromRecord marked as
        ' removed is found here and revived, not duplicated.
        strSQL = "SELECT AssetID FROM tbl_RecordAssets WHERE RecordID = " & intRecordID.ToString & _
            " AND RecordTypeID = " & intRecordTypeID.ToString & _
            " AND AssetID = " & intAssetID.ToString
        Dim reader As SqlDataReader
        reader = db.ExecuteReader(CommandType.Text, strSQL)
        If reader.Read Then
            blnRecordExists = False
        End If
        reader.Close()

        ' Each site gets one bit: SysReplication is 2 raised to the site ID, so site 0 gives 1 and
        ' site 3 gives 8. The ^ operator yields a Double and CInt converts it. From site 31 upward
        ' the value passes Integer.MaxValue and CInt throws an OverflowException; a negative site
        ' ID rounds to 0.
        intSysReplication = CInt(2 ^ intSiteID)

        If blnRecordExists Then
            ' A new link is inserted with Removed = 0 and this site's bit as its SysReplication.
            strSQL = "INSERT INTO tbl_RecordAssets (RecordID, RecordTypeID, SiteID, AssetID, Removed, SysReplication) VALUES (" & intRecordID.ToString & ", " & intRecordTypeID.ToString & ", " & intSiteID.ToString & ", " & intAssetID.ToString & ", 0, " & intSysReplication.ToString & ")"
        Else
            ' Reviving sets Removed back to 0 and replaces SysReplication with this site's bit
            ' alone, without combining it with the old value. The WHERE clause repeats the same
            ' three keys as the lookup.
            strSQL = "UPDATE tbl_RecordAssets SET Removed = 0, SysReplication = " & intSysReplication.ToString & " WHERE AssetID = " & intAssetID.ToString & " AND RecordID = " & intRecordID.ToString & " AND RecordTypeID = " & intRecordTypeID.ToString
        End If
        intNumRowsAffected = db.ExecuteNonQuery(CommandType.Text, strSQL)
        ' The row count goes straight to the caller: 1 for a new link, or the number of matching
        ' link rows for a revive.
        AddAssetToRecord = intNumRowsAffected

        db = Nothing
    End Function

    ''' <summary>
    ''' Marks an asset's link to a record as removed instead of deleting it, so AddAssetToRecord can
    ''' later find and revive the same row. Returns the number of rows changed, which is 0 when no
    ''' such link exists. As in AddAssetToRecord, the parameters shadow the class fields of the same
    ''' names.
    ''' </summary>
    Public Function RemoveAssetFromRecord(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intAssetID As Integer, ByVal intSiteID As Integer) As Integer
        Dim strSQL As String
        Dim intSysReplication As Integer
        Dim intNumRowsAffected As Integer

        RemoveAssetFromRecord = 0
        strSQL = String.Empty

        Dim db As New SqlDatabase(strConnectionString)
        ' The same per-site bit as in AddAssetToRecord: for site 2 the row gets SysReplication =
        ' 4, replacing whatever it held before.
        intSysReplication = CInt(2 ^ intSiteID)

        strSQL = "UPDATE tbl_RecordAssets SET Removed = 1, SysReplication = " & intSysReplication.ToString & " WHERE AssetID = " & intAssetID.ToString & " AND RecordID = " & intRecordID.ToString & " AND RecordTypeID = " & intRecordTypeID.ToString
        intNumRowsAffected = db.ExecuteNonQuery(CommandType.Text, strSQL)
        RemoveAssetFromRecord = intNumRowsAffected

        db = Nothing
    End Function

    ''' <summary>
    ''' Leaves exactly one link row for the template, record type and asset in
    ''' tbl_RecordTemplatesAssets by deleting any matches and then inserting, so calling it twice
    ''' still leaves one row. The result is the INSERT's row count; the count from the delete is
    ''' discarded.
    ''' </summary>
    Public Function AddAssetToRecordTemplate(ByVal intTemplateID As Integer, ByVal intRecordTypeID As Integer, ByVal intAssetID As Integer) As Integer
        Dim strSQL As String
        Dim intNumRowsAffected As Integer

        AddAssetToRecordTemplate = 0
        strSQL = String.Empty

        Dim db As New SqlDatabase(strConnectionString)
        ' The delete has to run before the insert; in the other order it would remove the row just
        ' added along with any older copies.
        RemoveAssetFromRecordTemplate(intTemplateID, intRecordTypeID, intAssetID)
        strSQL = "INSERT INTO tbl_RecordTemplatesAssets (TemplateID, RecordTypeID, AssetID) VALUES (" & intTemplateID.ToString & ", " & intRecordTypeID.ToString & ", " & intAssetID.ToString & ")"
        intNumRowsAffected = db.ExecuteNonQuery(CommandType.Text, strSQL)
        AddAssetToRecordTemplate = intNumRowsAffected

        db = Nothing
    End Function

    ''' <summary>
    ''' Deletes every row that matches all three keys outright, unlike record links, which are kept
    ''' with a Removed flag. Returns how many rows were deleted, so 0 means nothing matched.
    ''' </summary>
    Public Function RemoveAssetFromRecordTemplate(ByVal intTemplateID As Integer, ByVal intRecordTypeID As Integer, ByVal intAssetID As Integer) As Integer
        Dim strSQL As String
        Dim intNumRowsAffected As Integer

        RemoveAssetFromRecordTemplate = 0
        strSQL = String.Empty

        Dim db As New SqlDatabase(strConnectionString)
        strSQL = "DELETE FROM tbl_RecordTemplatesAssets WHERE TemplateID = " & intTemplateID.ToString & " AND RecordTypeID = " & intRecordTypeID.ToString & " AND AssetID = " & intAssetID.ToString
        intNumRowsAffected = db.ExecuteNonQuery(CommandType.Text, strSQL)
        RemoveAssetFromRecordTemplate = intNumRowsAffected

        db = Nothing
    End Function

    ''' <summary>
    ''' Writes one audit entry for each changed field or group by comparing an old and a new
    ''' snapshot, and returns True when it finishes. Entry text is HTML: user text is passed through
    ''' HtmlText and lines are separated by &lt;br&gt; tags. Entries use the new snapshot's AssetID.
    ''' The ID-to-name lookups run on this instance's connection string, so the instance it is
    ''' called on needs ConnectionString set as well.
    ''' </summary>
    Public Function GenerateAuditLogs(ByVal oVersaAssetDetailsOld As VersaAssetDetails, ByVal oVersaAssetDetailsNew As VersaAssetDetails, ByVal oVersaAssetAuditLog As VersaAsset_AuditLog, ByVal intSiteID As Integer, ByVal intLoggedByID As Integer, oGlobalSettings As GlobalSettings) As Boolean
        Dim strDescription As String

        ' String fields are compared with VB's = operator, so Nothing and "" count as equal and
        ' produce no entry. A Model that goes from Nothing to "" is not logged.
        If Not oVersaAssetDetailsNew.AssetDisplayID = oVersaAssetDetailsOld.AssetDisplayID Then
            strDescription = "Asset Display ID changed from<br><br>" & _
                                HtmlText(oVersaAssetDetailsOld.AssetDisplayID) & "<br><br>to<br><br>" & _
                                HtmlText(oVersaAssetDetailsNew.AssetDisplayID)
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetDisplayID, intLoggedByID, strDescription)
        End If
        If Not oVersaAssetDetailsNew.AssetTag = oVersaAssetDetailsOld.AssetTag Then
            strDescription = "Asset Tag changed from<br><br>" & _
                                HtmlText(oVersaAssetDetailsOld.AssetTag) & "<br><br>to<br><br>" & _
                                HtmlText(oVersaAssetDetailsNew.AssetTag)
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetTag, intLoggedByID, strDescription)
        End If
        ' IDs are compared as numbers but logged as names, with one lookup for each side. A change
        ' from 0 to 5 therefore costs two queries, and an ID with no matching row shows as
        ' Unassigned.
        If oVersaAssetDetailsNew.AssetTypeID <> oVersaAssetDetailsOld.AssetTypeID Then
            strDescription = "Asset Type changed from<br><br>" & _
                                HtmlText(GetAssetType(oVersaAssetDetailsOld.AssetTypeID)) & "<br><br>to<br><br>" & _
                                HtmlText(GetAssetType(oVersaAssetDetailsNew.AssetTypeID))
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetType, intLoggedByID, strDescription)
        End If
        If oVersaAssetDetailsNew.AssetManufacturerID <> oVersaAssetDetailsOld.AssetManufacturerID Then
            strDescription = "Asset Manufacturer changed from<br><br>" & _
                                HtmlText(GetAssetManufacturer(oVersaAssetDetailsOld.AssetManufacturerID)) & "<br><br>to<br><br>" & _
                                HtmlText(GetAssetManufacturer(oVersaAssetDetailsNew.AssetManufacturerID))
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetManufacturer, intLoggedByID, strDescription)
        End If
        If oVersaAssetDetailsNew.AssetStatusID <> oVersaAssetDetailsOld.AssetStatusID Then
            strDescription = "Asset Status changed from<br><br>" & _
                                HtmlText(GetAssetStatus(oVersaAssetDetailsOld.AssetStatusID)) & "<br><br>to<br><br>" & _
                                HtmlText(GetAssetStatus(oVersaAssetDetailsNew.AssetStatusID))
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetStatus, intLoggedByID, strDescription)
        End If
        ' Quantities are integers, so they go into the text through ToString without HTML
        ' encoding.
        If oVersaAssetDetailsNew.Quantity <> oVersaAssetDetailsOld.Quantity Then
            strDescription = "Asset Quantity changed from<br><br>" & _
                                oVersaAssetDetailsOld.Quantity.ToString & "<br><br>to<br><br>" & _
                                oVersaAssetDetailsNew.Quantity.ToString
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetQuantity, intLoggedByID, strDescription)
        End If
        If oVersaAssetDetailsNew.SMSQuantity <> oVersaAssetDetailsOld.SMSQuantity Then
            strDescription = "Asset SMS Quantity changed from<br><br>" & _
                                oVersaAssetDetailsOld.SMSQuantity.ToString & "<br><br>to<br><br>" & _
                                oVersaAssetDetailsNew.SMSQuantity.ToString
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetSMSQuantity, intLoggedByID, strDescription)
        End If
        If Not oVersaAssetDetailsNew.SerialNumber = oVersaAssetDetailsOld.SerialNumber Then
            strDescription = "Asset Serial Number changed from<br><br>" & _
                                HtmlText(oVersaAssetDetailsOld.SerialNumber) & "<br><br>to<br><br>" & _
                                HtmlText(oVersaAssetDetailsNew.SerialNumber)
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetSerialNumber, intLoggedByID, strDescription)
        End If
        If Not oVersaAssetDetailsNew.Model = oVersaAssetDetailsOld.Model Then
            strDescription = "Asset Model changed from<br><br>" & _
                                HtmlText(oVersaAssetDetailsOld.Model) & "<br><br>to<br><br>" & _
                                HtmlText(oVersaAssetDetailsNew.Model)
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetModel, intLoggedByID, strDescription)
        End If
        If Not oVersaAssetDetailsNew.AssetLocation = oVersaAssetDetailsOld.AssetLocation Then
            strDescription = "Asset Location changed from<br><br>" & _
                                HtmlText(oVersaAssetDetailsOld.AssetLocation) & "<br><br>to<br><br>" & _
                                HtmlText(oVersaAssetDetailsNew.AssetLocation)
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetLocation, intLoggedByID, strDescription)
        End If
        If Not oVersaAssetDetailsNew.Configuration = oVersaAssetDetailsOld.Configuration Then
            strDescription = "Asset Configuration changed from<br><br>" & _
                                HtmlText(oVersaAssetDetailsOld.Configuration) & "<br><br>to<br><br>" & _
                                HtmlText(oVersaAssetDetailsNew.Configuration)
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetConfiguration, intLoggedByID, strDescription)
        End If
        If Not oVersaAssetDetailsNew.Notes = oVersaAssetDetailsOld.Notes Then
            strDescription = "Asset Notes changed from<br><br>" & _
                                HtmlText(oVersaAssetDetailsOld.Notes) & "<br><br>to<br><br>" & _
                                HtmlText(oVersaAssetDetailsNew.Notes)
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetNotes, intLoggedByID, strDescription)
        End If
        If Not oVersaAssetDetailsNew.ComputerName = oVersaAssetDetailsOld.ComputerName Then
            strDescription = "Asset Computer Name changed from<br><br>" & _
                                HtmlText(oVersaAssetDetailsOld.ComputerName) & "<br><br>to<br><br>" & _
                                HtmlText(oVersaAssetDetailsNew.ComputerName)
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetComputerName, intLoggedByID, strDescription)
        End If

        ' Purchase and sale values are logged as one group: a change to any of the eight compared
        ' values writes one entry listing all of them before and after. Supplier and SoldTo are
        ' compared by ID only, so editing just the Supplier or SoldTo text writes no entry.
        If Not oVersaAssetDetailsNew.PurchaseDate = oVersaAssetDetailsOld.PurchaseDate Or Not oVersaAssetDetailsNew.PurchasePrice = oVersaAssetDetailsOld.PurchasePrice Or Not oVersaAssetDetailsNew.SaleDate = oVersaAssetDetailsOld.SaleDate Or Not oVersaAssetDetailsNew.SalePrice = oVersaAssetDetailsOld.SalePrice Or Not oVersaAssetDetailsNew.SupplierID = oVersaAssetDetailsOld.SupplierID Or Not oVersaAssetDetailsNew.PurchaseInvoice = oVersaAssetDetailsOld.PurchaseInvoice Or Not oVersaAssetDetailsNew.SoldToID = oVersaAssetDetailsOld.SoldToID Or Not oVersaAssetDetailsNew.SaleInvoice = oVersaAssetDetailsOld.SaleInvoice Then
            ' Dates and amounts are converted with the current culture, and an unset date shows as
            ' the zero Date's text, not as a blank. User text and looked-up names are
            ' HTML-encoded, while the dates and numbers are not.
            strDescription = "Asset Purchase / Sale Details changed from<br><br>" & _
                                "Purchase Date: " & oVersaAssetDetailsOld.PurchaseDate.ToString & "<br>" & _
                                "Purchase Price: " & oVersaAssetDetailsOld.PurchasePrice.ToString & "<br>" & _
                                "Supplier: " & HtmlText(GetSupplier(oVersaAssetDetailsOld.SupplierID)) & "<br>" & _
                                "Purchase Invoice: " & HtmlText(oVersaAssetDetailsOld.PurchaseInvoice) & "<br>" & _
                                "Sale Date: " & oVersaAssetDetailsOld.SaleDate & "<br>" & _
                                "Sale Price: " & oVersaAssetDetailsOld.SalePrice.ToString & "<br>" & _
                                "Sold To: " & HtmlText(GetSoldTo(oVersaAssetDetailsOld.SoldToID)) & "<br>" & _
                                "Invoice: " & HtmlText(oVersaAssetDetailsOld.SaleInvoice) & "<br><br><br>to<br><br>" & _
                                "Purchase Date: " & oVersaAssetDetailsNew.PurchaseDate.ToString & "<br>" & _
                                "Purchase Price: " & oVersaAssetDetailsNew.PurchasePrice.ToString & "<br>" & _
                                "Supplier: " & HtmlText(GetSupplier(oVersaAssetDetailsNew.SupplierID)) & "<br>" & _
                                "Purchase Invoice: " & HtmlText(oVersaAssetDetailsNew.PurchaseInvoice) & "<br>" & _
                                "Sale Date: " & oVersaAssetDetailsNew.SaleDate & "<br>" & _
                                "Sale Price: " & oVersaAssetDetailsNew.SalePrice.ToString & "<br>" & _
                                "Sold To: " & HtmlText(GetSoldTo(oVersaAssetDetailsNew.SoldToID)) & "<br>" & _
                                "Invoice: " & HtmlText(oVersaAssetDetailsNew.SaleInvoice)
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetPurchaseSaleDetails, intLoggedByID, strDescription)
        End If
        ' The three financial amounts form their own group. They are joined as Decimal, so the
        ' separator follows the current culture: 1234.5 may appear as 1234,5.
        If Not oVersaAssetDetailsNew.CurrentValue = oVersaAssetDetailsOld.CurrentValue Or Not oVersaAssetDetailsNew.TotalServiceCost = oVersaAssetDetailsOld.TotalServiceCost Or Not oVersaAssetDetailsNew.TotalDepreciation = oVersaAssetDetailsOld.TotalDepreciation Then
            strDescription = "Asset Financial Details changed from<br><br>" & _
                                "Current Value: " & oVersaAssetDetailsOld.CurrentValue & "<br>" & _
                                "Total Service Cost: " & oVersaAssetDetailsOld.TotalServiceCost & "<br>" & _
                                "Total Depreciation: " & oVersaAssetDetailsOld.TotalDepreciation & "<br><br><br>to<br><br>" & _
                                "Current Value: " & oVersaAssetDetailsNew.CurrentValue & "<br>" & _
                                "Total Service Cost: " & oVersaAssetDetailsNew.TotalServiceCost & "<br>" & _
                                "Total Depreciation: " & oVersaAssetDetailsNew.TotalDepreciation
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetFinancialValues, intLoggedByID, strDescription)
        End If
        ' Lease text is encoded and lease dates are not; a change to any of the four lease values
        ' logs all four.
        If Not oVersaAssetDetailsNew.LeasedFrom = oVersaAssetDetailsOld.LeasedFrom Or Not oVersaAssetDetailsNew.LeaseSchedule = oVersaAssetDetailsOld.LeaseSchedule Or Not oVersaAssetDetailsNew.LeaseStartDate = oVersaAssetDetailsOld.LeaseStartDate Or Not oVersaAssetDetailsNew.LeaseExpiryDate = oVersaAssetDetailsOld.LeaseExpiryDate Then
            strDescription = "Asset Leasing Details changed from<br><br>" & _
                                "Leased From: " & HtmlText(oVersaAssetDetailsOld.LeasedFrom) & "<br>" & _
                                "Schedule: " & HtmlText(oVersaAssetDetailsOld.LeaseSchedule) & "<br>" & _
                                "Start Date: " & oVersaAssetDetailsOld.LeaseStartDate & "<br>" & _
                                "Expiry Date: " & oVersaAssetDetailsOld.LeaseExpiryDate & "<br><br><br>to<br><br>" & _
                                "Leased From: " & HtmlText(oVersaAssetDetailsNew.LeasedFrom) & "<br>" & _
                                "Schedule: " & HtmlText(oVersaAssetDetailsNew.LeaseSchedule) & "<br>" & _
                                "Start Date: " & oVersaAssetDetailsNew.LeaseStartDate & "<br>" & _
                                "Expiry Date: " & oVersaAssetDetailsNew.LeaseExpiryDate
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetLeaseDetails, intLoggedByID, strDescription)
        End If
        ' Warranty values form one group of five. IsUnderWarranty is joined as a Boolean, which VB
        ' renders as True or False, and the warranty type is shown by name through
        ' GetWarrantyType.
        If Not oVersaAssetDetailsNew.WarrantyTypeID = oVersaAssetDetailsOld.WarrantyTypeID Or Not oVersaAssetDetailsNew.IsUnderWarranty = oVersaAssetDetailsOld.IsUnderWarranty Or Not oVersaAssetDetailsNew.WarrantyStartDate = oVersaAssetDetailsOld.WarrantyStartDate Or Not oVersaAssetDetailsNew.WarrantyExpiryDate = oVersaAssetDetailsOld.WarrantyExpiryDate Or Not oVersaAssetDetailsNew.WarrantyDetails = oVersaAssetDetailsOld.WarrantyDetails Then
            strDescription = "Asset Warranty Details changed from<br><br>" & _
                                "Warranty Type: " & HtmlText(GetWarrantyType(oVersaAssetDetailsOld.WarrantyTypeID)) & "<br>" & _
                                "Under Warranty: " & oVersaAssetDetailsOld.IsUnderWarranty & "<br>" & _
                                "Start Date: " & oVersaAssetDetailsOld.WarrantyStartDate & "<br>" & _
                                "Expiry Date: " & oVersaAssetDetailsOld.WarrantyExpiryDate & "<br>" & _
                                "Warranty Details: " & HtmlText(oVersaAssetDetailsOld.WarrantyDetails) & "<br><br><br>to<br><br>" & _
                                "Warranty Type: " & HtmlText(GetWarrantyType(oVersaAssetDetailsNew.WarrantyTypeID)) & "<br>" & _
                                "Under Warranty: " & oVersaAssetDetailsNew.IsUnderWarranty & "<br>" & _
                                "Start Date: " & oVersaAssetDetailsNew.WarrantyStartDate & "<br>" & _
                                "Expiry Date: " & oVersaAssetDetailsNew.WarrantyExpiryDate & "<br>" & _
                                "Warranty Details: " & HtmlText(oVersaAssetDetailsNew.WarrantyDetails)
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetWarrantyDetails, intLoggedByID, strDescription)
        End If
        ' The assigned-to group compares seventeen values: the two IDs, the five name parts,
        ' company, position, Org1, Org2, Location, the four phone fields and email. It does not
        ' compare the GUIDs, Org3 or Org4, so a change to only those writes no entry.
        If Not oVersaAssetDetailsNew.ContactID = oVersaAssetDetailsOld.ContactID Or Not oVersaAssetDetailsNew.CompanyID = oVersaAssetDetailsOld.CompanyID Or Not oVersaAssetDetailsNew.Title = oVersaAssetDetailsOld.Title Or Not oVersaAssetDetailsNew.FirstName = oVersaAssetDetailsOld.FirstName Or Not oVersaAssetDetailsNew.Surname = oVersaAssetDetailsOld.Surname Or Not oVersaAssetDetailsNew.MiddleName = oVersaAssetDetailsOld.MiddleName Or Not oVersaAssetDetailsNew.KnownAs = oVersaAssetDetailsOld.KnownAs Or Not oVersaAssetDetailsNew.Company = oVersaAssetDetailsOld.Company Or Not oVersaAssetDetailsNew.Position = oVersaAssetDetailsOld.Position Or Not oVersaAssetDetailsNew.Org1 = oVersaAssetDetailsOld.Org1 Or Not oVersaAssetDetailsNew.Org2 = oVersaAssetDetailsOld.Org2 Or Not oVersaAssetDetailsNew.Location = oVersaAssetDetailsOld.Location Or Not oVersaAssetDetailsNew.Phone = oVersaAssetDetailsOld.Phone Or Not oVersaAssetDetailsNew.Fax = oVersaAssetDetailsOld.Fax Or Not oVersaAssetDetailsNew.Mobile = oVersaAssetDetailsOld.Mobile Or Not oVersaAssetDetailsNew.Extension = oVersaAssetDetailsOld.Extension Or Not oVersaAssetDetailsNew.Email = oVersaAssetDetailsOld.Email Then
            ' The captions for Org1, Org2 and Location come from oGlobalSettings.SysLabels under
            ' the keys SysLabel28, SysLabel29 and SysLabel30. The entry shows whatever labels that
            ' object holds, and those captions are not HTML-encoded.
            strDescription = "Asset Assigned To changed from<br><br>" & _
                    "Title: " & HtmlText(oVersaAssetDetailsOld.Title) & "<br>" & _
                    "First: " & HtmlText(oVersaAssetDetailsOld.FirstName) & "<br>" & _
                    "Middle: " & HtmlText(oVersaAssetDetailsOld.MiddleName) & "<br>" & _
                    "Last: " & HtmlText(oVersaAssetDetailsOld.Surname) & "<br>" & _
                    "Known As: " & HtmlText(oVersaAssetDetailsOld.KnownAs) & "<br>" & _
                    "Company: " & HtmlText(oVersaAssetDetailsOld.Company) & "<br>" & _
                    "Position: " & HtmlText(oVersaAssetDetailsOld.Position) & "<br>" & _
                    oGlobalSettings.SysLabels("SysLabel28") & ": " & HtmlText(oVersaAssetDetailsOld.Org1) & "<br>" & _
                    oGlobalSettings.SysLabels("SysLabel29") & ": " & HtmlText(oVersaAssetDetailsOld.Org2) & "<br>" & _
                    oGlobalSettings.SysLabels("SysLabel30") & ": " & HtmlText(oVersaAssetDetailsOld.Location) & "<br>" & _
                    "Phone: " & HtmlText(oVersaAssetDetailsOld.Phone) & "<br>" & _
                    "Extension: " & HtmlText(oVersaAssetDetailsOld.Extension) & "<br>" & _
                    "Fax: " & HtmlText(oVersaAssetDetailsOld.Fax) & "<br>" & _
                    "Mobile: " & HtmlText(oVersaAssetDetailsOld.Mobile) & "<br>" & _
                    "Email: " & HtmlText(oVersaAssetDetailsOld.Email) & "<br><br><br>" & _
                    "to<br><br>Title: " & HtmlText(oVersaAssetDetailsNew.Title) & "<br>" & _
                    "First: " & HtmlText(oVersaAssetDetailsNew.FirstName) & "<br>" & _
                    "Middle: " & HtmlText(oVersaAssetDetailsNew.MiddleName) & "<br>" & _
                    "Last: " & HtmlText(oVersaAssetDetailsNew.Surname) & "<br>" & _
                    "Known As: " & HtmlText(oVersaAssetDetailsNew.KnownAs) & "<br>" & _
                    "Company: " & HtmlText(oVersaAssetDetailsNew.Company) & "<br>" & _
                    "Position: " & HtmlText(oVersaAssetDetailsNew.Position) & "<br>" & _
                    oGlobalSettings.SysLabels("SysLabel28") & ": " & HtmlText(oVersaAssetDetailsNew.Org1) & "<br>" & _
                    oGlobalSettings.SysLabels("SysLabel29") & ": " & HtmlText(oVersaAssetDetailsNew.Org2) & "<br>" & _
                    oGlobalSettings.SysLabels("SysLabel30") & ": " & HtmlText(oVersaAssetDetailsNew.Location) & "<br>" & _
                    "Phone: " & HtmlText(oVersaAssetDetailsNew.Phone) & "<br>" & _
                    "Extension: " & HtmlText(oVersaAssetDetailsNew.Extension) & "<br>" & _
                    "Fax: " & HtmlText(oVersaAssetDetailsNew.Fax) & "<br>" & _
                    "Mobile: " & HtmlText(oVersaAssetDetailsNew.Mobile) & "<br>" & _
                    "Email: " & HtmlText(oVersaAssetDetailsNew.Email)
            oVersaAssetAuditLog.Update_AuditLog(oVersaAssetDetailsNew.AssetID, intSiteID, eVersaSRSAssetsAuditLogType.AssetAssignedTo, intLoggedByID, strDescription)
        End If
        ' The result does not depend on the Update_AuditLog calls; it is True whenever the method
        ' gets this far without an exception.
        Return True
    End Function

    ''' <summary>
    ''' Encodes text for the HTML audit descriptions so markup characters in stored values show as
    ''' text: &lt;b&gt; becomes &amp;lt;b&amp;gt; and &amp; becomes &amp;amp;.
    ''' </summary>
    Private Shared Function HtmlText(ByVal value As String) As String
        Return System.Net.WebUtility.HtmlEncode(value)
    End Function

    ''' <summary>
    ''' Returns the name of an asset type by ID. The result is Unassigned when no row has that ID,
    ''' an empty string when the row exists but its name is NULL, and the stored name otherwise.
    ''' GenerateAuditLogs uses it to show readable values on both sides of a type change.
    ''' </summary>
    Public Function GetAssetType(ByVal intKeyID As Integer) As String
        Dim strSQL As String
        Dim reader As SqlDataReader

        ' The default stands when the reader finds no row. An ID of 0, which GetAssetDetails
        ' stores for a NULL AssetTypeID, shows as Unassigned unless a type row with ID 0 exists.
        GetAssetType = "Unassigned"

        Dim db As New SqlDatabase(strConnectionString)
        strSQL = "SELECT AssetType FROM tbl_VersaAssetTypes WHERE AssetTypeID = " & intKeyID.ToString
        reader = db.ExecuteReader(CommandType.Text, strSQL)
        If reader.Read Then
            If Not IsDBNull(reader.Item("AssetType")) Then
                ' The Object from Item is converted to the String result at run time.
                GetAssetType = reader.Item("AssetType")
            Else
                GetAssetType = ""
            End If
        End If
        reader.Close()
        reader = Nothing
    End Function

    ''' <summary>
    ''' Same three-way result as GetAssetType, read from tbl_VersaAssetManufacturer: Unassigned for
    ''' no row, "" for a NULL name, otherwise the name.
    ''' </summary>
    Public Function GetAssetManufacturer(ByVal intKeyID As Integer) As String
        Dim strSQL As String
        Dim reader As SqlDataReader

        GetAssetManufacturer = "Unassigned"

        Dim db As New SqlDatabase(strConnectionString)
        strSQL = "SELECT AssetManufacturer FROM tbl_VersaAssetManufacturer WHERE AssetManufacturerID = " & intKeyID.ToString
        reader = db.ExecuteReader(CommandType.Text, strSQL)
        If reader.Read Then
            If Not IsDBNull(reader.Item("AssetManufacturer")) Then
                GetAssetManufacturer = reader.Item("AssetManufacturer")
            Else
                GetAssetManufacturer = ""
            End If
        End If
        reader.Close()
        reader = Nothing

    End Function

    ''' <summary>
    ''' Same pattern for statuses in tbl_VersaAssetStatus. GenerateAuditLogs calls it twice per
    ''' status change, once for the old ID and once for the new one.
    ''' </summary>
    Public Function GetAssetStatus(ByVal intKeyID As Integer) As String
        Dim strSQL As String
        Dim reader As SqlDataReader

        GetAssetStatus = "Unassigned"

        Dim db As New SqlDatabase(strConnectionString)
        strSQL = "SELECT AssetStatus FROM tbl_VersaAssetStatus WHERE AssetStatusID = " & intKeyID.ToString
        reader = db.ExecuteReader(CommandType.Text, strSQL)
        If reader.Read Then
            If Not IsDBNull(reader.Item("AssetStatus")) Then
                GetAssetStatus = reader.Item("AssetStatus")
            Else
                GetAssetStatus = ""
            End If
        End If
        reader.Close()
        reader = Nothing

    End Function

    ''' <summary>
    ''' Looks up a supplier name by SupplierID in tbl_VersaAssetSupplier with the same Unassigned
    ''' and empty-string defaults. The audit log shows this name, not the free-text Supplier field.
    ''' </summary>
    Public Function GetSupplier(ByVal intKeyID As Integer) As String
        Dim strSQL As String
        Dim reader As SqlDataReader

        GetSupplier = "Unassigned"

        Dim db As New SqlDatabase(strConnectionString)
        strSQL = "SELECT Supplier FROM tbl_VersaAssetSupplier WHERE SupplierID = " & intKeyID.ToString
        reader = db.ExecuteReader(CommandType.Text, strSQL)
        If reader.Read Then
            If Not IsDBNull(reader.Item("Supplier")) Then
                GetSupplier = reader.Item("Supplier")
            Else
                GetSupplier = ""
            End If
        End If
        reader.Close()
        reader = Nothing

    End Function

    ''' <summary>
    ''' Looks up the SoldTo name by ID in tbl_VersaAssetSoldTo with the same defaults. Like
    ''' GetSupplier, it feeds the purchase and sale audit entry in place of the SoldTo text field.
    ''' </summary>
    Public Function GetSoldTo(ByVal intKeyID As Integer) As String
        Dim strSQL As String
        Dim reader As SqlDataReader

        GetSoldTo = "Unassigned"

        Dim db As New SqlDatabase(strConnectionString)
        strSQL = "SELECT SoldTo FROM tbl_VersaAssetSoldTo WHERE SoldToID = " & intKeyID.ToString
        reader = db.ExecuteReader(CommandType.Text, strSQL)
        If reader.Read Then
            If Not IsDBNull(reader.Item("SoldTo")) Then
                GetSoldTo = reader.Item("SoldTo")
            Else
                GetSoldTo = ""
            End If
        End If
        reader.Close()
        reader = Nothing

    End Function

    ''' <summary>
    ''' Returns the warranty type name from tbl_VersaAssetWarrantyTypes: Unassigned for no row, ""
    ''' for a NULL name, otherwise the stored name.
    ''' </summary>
    Public Function GetWarrantyType(ByVal intKeyID As Integer) As String
        Dim strSQL As String
        Dim reader As SqlDataReader

        GetWarrantyType = "Unassigned"

        Dim db As New SqlDatabase(strConnectionString)
        strSQL = "SELECT WarrantyType FROM tbl_VersaAssetWarrantyTypes WHERE WarrantyTypeID = " & intKeyID.ToString
        reader = db.ExecuteReader(CommandType.Text, strSQL)
        If reader.Read Then
            If Not IsDBNull(reader.Item("WarrantyType")) Then
                GetWarrantyType = reader.Item("WarrantyType")
            Else
                GetWarrantyType = ""
            End If
        End If
        reader.Close()
        reader = Nothing
    End Function

End Class
