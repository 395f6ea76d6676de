Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports AlreRen.belroLor.Library

''' <summary>
''' Lets a signed-in portal user view and edit their own contact profile: name, job title, time
''' zone, culture, and a business and a home address. Page_Load checks access and looks up the
''' single active ContactID for the session username. On first load it fills the controls through
''' the Get_, Setup_ and Display methods. On postback it writes the form back through
''' UpdateContactDetails and redirects to close.aspx. Get_ContactDetails must fill the shared
''' objContactDetails before DisplayTimezones and DisplayRegions read its Timezone and Culture, and
''' addresses use number and type 1 for business and 2 for home.
''' </summary>
Public Class MyProfile
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Replaced in Page_Load with oGlobalSettings.SysLabels before Page.DataBind runs; it is public
    ''' so the page markup can reach it.
    ''' </summary>
    Public hshSystemLabels As Hashtable = New Hashtable
    Private oGlobalSettings As New GlobalSettings
    Private oPortalSettings As New PortalGlobalSettings
    ''' <summary>
    ''' Read from oGlobalSettings when the page object is built, which works because oGlobalSettings
    ''' is declared, and so initialized, above it. Only DisplayTimezones and DisplayRegions use this
    ''' connection; the contact data uses the portal connection instead.
    ''' </summary>
    Private strConnect As String = oGlobalSettings.ConnectionString
    ''' <summary>
    ''' Shared across methods within one request: Get_ContactDetails loads it, DisplayTimezones and
    ''' DisplayRegions read its Timezone and Culture, and UpdateContactDetails reloads and saves it
    ''' on postback.
    ''' </summary>
    Private objContactDetails As New ContactDetails
    ''' <summary>
    ''' Loaded for organization number 1 by Get_ContactOrganizationInfo on first load, and again by
    ''' UpdateContactDetails before the job title is saved.
    ''' </summary>
    Private objBusinessDetails As New BusinessDetails
    ''' <summary>
    ''' Starts False and becomes True only when the security check passes, the portal-wide
    ''' CanManageProfile setting is on and the session user's own CanManageProfile is True; every
    ''' other case ends in DenyAccess.
    ''' </summary>
    Private blnCanManageProfile As Boolean = False
    Public oClientSecurityCheck As New ClientSecurityTools

    ''' <summary>
    ''' Server.Transfer and Response.Redirect both end the current response, so each branch that
    ''' calls them stops the rest of this method; Page.DataBind is reached only on a first load.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        '*************************************************************************************
        '*  SUBROUTINE:     Page_Load
        '*
        '*  PURPOSE:        Setup and Validate Security
        '*                  Display screen data if not a postback, else perform data updates
        '*
        '*************************************************************************************

        Dim blnSecure As Boolean = False
        ' Becomes True only when the hidden pwdupdate field posts the number 1, and
        ' UpdateContactDetails then replaces the stored password.
        Dim blnPasswordAttempt As Boolean = False
        Dim strUsername As String = String.Empty
        Dim strPortal_CRMDSN As String = String.Empty
        Dim strQuery As String = String.Empty
        ' Counts rows returned for the username; only 0, 1 or 2 matter, since the loop stops at
        ' the second row.
        Dim imatchedrecords As Integer = 0

        '** SECURITY **
        '** Checks:
        '** - Client SRS Management Role
        '** - Logged In
        '** - Denied From Page

        If oClientSecurityCheck.RunCheck Then
            blnSecure = True
            ' When the portal turns profile management off, this block is skipped and
            ' blnCanManageProfile stays False, so every user is sent to DenyAccess.
            If oPortalSettings.CanManageProfile Then
                ' The SYSTEM_USER session entry is cast to ClientDetails; CType throws if another
                ' type is stored there.
                blnCanManageProfile = CType(Session.Item("SYSTEM_USER"), ClientDetails).CanManageProfile
            End If
        End If

        If blnSecure = False Then
            ' Server.Transfer ends processing of this request, so nothing below runs for a user
            ' who fails the check.
            Server.Transfer("portalmain.aspx")
        End If

        If blnCanManageProfile = False Then
            ' DenyAccess also transfers and ends the request, so only users allowed to manage
            ' their profile reach the database code below.
            DenyAccess()
        End If

        '****************************
        '** Get System Level Labels
        '****************************

        hshSystemLabels = oGlobalSettings.SysLabels

        '***************************************
        '** This is for the logged in user
        '***************************************

        strUsername = CType(Session.Item("SYSTEM_USER"), ClientDetails).Username

        ' The portal's CRM connection; every contact, organization, address, country and state
        ' query on this page uses it, passed down as CRMDSN.
        strPortal_CRMDSN = oPortalSettings.ConnectionString


        '****************************************
        '** Get Contact ID by Username
        '****************************************

        strQuery = "SELECT dbo.tbl_VCRMContact.ContactID " & _
                   "FROM dbo.tbl_VCRMContact " & _
                   "WHERE (dbo.tbl_VCRMContact.Username = @Username)  AND (dbo.tbl_VCRMContact.ToBeDeleted = 0 OR dbo.tbl_VCRMContact.ToBeDeleted IS NULL)  AND (dbo.tbl_VCRMContact.IsDisabled = 0 OR dbo.tbl_VCRMContact.IsDisabled IS NULL)"


        ' The query skips contacts marked ToBeDeleted or IsDisabled and treats NULL in either
        ' column as 0, so only active contacts with this username are counted.
        Dim edr As SqlDataReader
        Dim edb As Database
        Dim esds As New SqlDatabase(strPortal_CRMDSN)
        edb = esds
        Dim ecmd As DbCommand = edb.GetSqlStringCommand(strQuery)
        ' The username always goes in as a parameter rather than as query text; a Nothing username
        ' is sent as an empty string.
        edb.AddInParameter(ecmd, "@Username", DbType.String, If(strUsername, String.Empty))
        edr = edb.ExecuteReader(ecmd)

        ' Left as Guid.Empty when no row matches, and the methods below then run with Guid.Empty
        ' as the contact ID.
        Dim gcid As Guid
        While edr.Read()

            ' A NULL ContactID leaves gcid as Guid.Empty, because Nothing assigned to a Guid gives
            ' its default value.
            If Not IsDBNull(edr("ContactID")) Then
                gcid = CType(edr("ContactID"), Guid)
            Else
                gcid = Nothing
            End If
            ' Counting stops at the second row because two rows already show the username is
            ' ambiguous; for example, two active contacts with the same username give 2 and the
            ' request is denied.
            imatchedrecords = imatchedrecords + 1
            If imatchedrecords > 1 Then
                Exit While
            End If
        End While
        ' The reader is closed as soon as counting ends, before the later methods open readers of
        ' their own.
        edr.Close()
        edr = Nothing

        ' Only an ambiguous username is denied here; zero matches carry on with Guid.Empty.
        If imatchedrecords > 1 Then
            DenyAccess()
        End If

        ' The load calls must keep this order: Get_ContactDetails fills objContactDetails before
        ' DisplayTimezones and DisplayRegions compare their rows against its Timezone and Culture.
        If Not Page.IsPostBack Then
            Get_ContactDetails(gcid, strPortal_CRMDSN)
            GetOrganizationName(gcid, strPortal_CRMDSN)
            Get_ContactOrganizationInfo(gcid, strPortal_CRMDSN)
            Get_BusinessAddress(gcid, strPortal_CRMDSN)
            Get_HomeAddress(gcid, strPortal_CRMDSN)
            DisplayTimezones()
            DisplayRegions()

        Else
            ' A non-numeric value, or any number other than 1, leaves blnPasswordAttempt False and
            ' the stored password unchanged.
            If IsNumeric(pwdupdate.Value) Then
                If CType(pwdupdate.Value, Integer) = 1 Then
                    blnPasswordAttempt = True
                End If
            End If
            ' The Boolean result is not checked, so the redirect happens whether or not the
            ' contact could be loaded.
            UpdateContactDetails(gcid, blnPasswordAttempt, strPortal_CRMDSN)
            ' Response.Redirect ends the response, so Page.DataBind below never runs on a
            ' postback.
            Response.Redirect("close.aspx")
        End If

        Page.DataBind()

    End Sub

    ''' <summary>
    ''' Loads each stored record first and overlays the screen values, so columns without a control
    ''' on this page keep their stored values when saved. Saves run in this order: contact,
    ''' organization 1, business address, home address. Returns False only when the contact itself
    ''' cannot be loaded, and then nothing is written; the results of the organization and address
    ''' saves are not checked.
    ''' </summary>
    Public Function UpdateContactDetails(ByVal guidContactID As Guid, ByVal ChangePassword As Boolean, ByVal CRMDSN As String) As Boolean

        '*************************************************************************************
        '*  FUNCTION:       UpdateContactDetails
        '*
        '*  PURPOSE:        Update the contact details
        '*
        '*************************************************************************************

        Dim blnSuccess As Boolean = True
        Dim objAddressDetails As AddressDetails

        '***************************************************
        '** Gather Contact Details Into Data Access Object
        '***************************************************

        objContactDetails.ConnectionString = CRMDSN
        objContactDetails.ContactID = guidContactID

        '*******************************************************
        '** Retrieve Contact Details from the database 1st
        '*******************************************************

        If (objContactDetails.Get_ContactDetails) Then

            ' The same LastUpdatedBy value is given to the organization and both addresses saved
            ' below.
            objContactDetails.LastUpdatedBy = 1 ' It's the system

            '*************************************
            '** Gather Details from screen
            '*************************************

            objContactDetails.Salutation = txtSalutation.Value
            objContactDetails.FirstName = txtFirstName.Value
            objContactDetails.MiddleName = txtMiddleName.Value
            objContactDetails.LastName = txtLastName.Value
            objContactDetails.KnownAs = txtKnownAs.Value
            objContactDetails.Postnominals = txtPostnominals.Value
            ' The list values are time zone names and culture names filled by DisplayTimezones and
            ' DisplayRegions; choosing the placeholder posts an empty string, which is stored as
            ' is.
            objContactDetails.Timezone = lstTimezone.SelectedValue
            objContactDetails.Culture = lstRegion.SelectedValue

            ' Without the flag, Password keeps the value loaded from the database, so the
            ' placeholder shown in txtPassword is never saved.
            If ChangePassword = True Then
                Dim objSys As New utils1
                ' The new password from txtNewPassword is stored only in the form that
                ' utils1.EncryptString returns.
                objContactDetails.Password = objSys.EncryptString(txtNewPassword.Text, "")
                objSys = Nothing
            End If

            ' The contact is saved before the organization and addresses, so an exception further
            ' down leaves these contact changes already written.
            objContactDetails.Set_ContactDetails()


            '*****************************************************
            '** Gather Contact Organization Details into DAO
            '*****************************************************

            objBusinessDetails.ConnectionString = CRMDSN
            objBusinessDetails.ContactID = guidContactID
            ' Organization number 1 matches what Get_ContactOrganizationInfo displayed, so the job
            ' title goes back to the same record.
            objBusinessDetails.OrganizationNumber = 1

            '***********************************************************
            '** Then pick up the Organization
            '***********************************************************

            objBusinessDetails.GetContactOrganization()

            '***********************************************************
            '** Now gather and set any changes
            '***********************************************************

            objBusinessDetails.LastUpdatedBy = 1 ' It's the system
            ' JobTitle is the only organization field taken from the screen; the rest is saved as
            ' GetContactOrganization loaded it.
            objBusinessDetails.JobTitle = txtJobTitle.Value
            objBusinessDetails.SetContactOrganization()

            '************************************************************************
            '** Gather Business Address Details into DAO
            '************************************************************************

            objAddressDetails = New AddressDetails
            objAddressDetails.ConnectionString = CRMDSN
            objAddressDetails.ParentID = guidContactID
            objAddressDetails.ParentTypeID = SystemData.Modules.Contacts
            ' Number 1 and type 1 select the business address, the same pair Get_BusinessAddress
            ' reads.
            objAddressDetails.AddressNumber = 1
            objAddressDetails.AddressTypeID = 1
            ' Loading first keeps the address columns that have no control here.
            objAddressDetails.Get_AddressDetails()

            '*******************************************************
            '** Gather Business Address Details from screen into DAO
            '*******************************************************

            objAddressDetails.LastUpdatedBy = 1 ' It's the system

            ' Each field is assigned only when the screen value differs from the stored one;
            ' either way the value saved equals the screen value.
            If objAddressDetails.Address1 <> txtBStreet1.Value Then objAddressDetails.Address1 = txtBStreet1.Value
            If objAddressDetails.Address2 <> txtBStreet2.Value Then objAddressDetails.Address2 = txtBStreet2.Value
            If objAddressDetails.Address3 <> txtBStreet3.Value Then objAddressDetails.Address3 = txtBStreet3.Value
            If objAddressDetails.City <> txtBCity.Value Then objAddressDetails.City = txtBCity.Value
            ' The state comes from the raw posted form field, not from a server control. A missing
            ' field converts to 0, while non-numeric text makes CInt throw.
            If objAddressDetails.StateID <> CInt(Request.Form("selBStates")) Then objAddressDetails.StateID = CInt(Request.Form("selBStates"))
            If objAddressDetails.Zip <> txtBPCode.Value Then objAddressDetails.Zip = txtBPCode.Value
            ' The country is read from the item at SelectedIndex; the "{Select Below}" entry at
            ' index 0 gives CountryID 0.
            If objAddressDetails.CountryID <> CInt(selBCountries.Items(selBCountries.SelectedIndex).Value) Then objAddressDetails.CountryID = CInt(selBCountries.Items(selBCountries.SelectedIndex).Value)
            If objAddressDetails.Telephone1 <> txtBPhone1.Value Then objAddressDetails.Telephone1 = txtBPhone1.Value
            If objAddressDetails.Telephone2 <> txtBPhone2.Value Then objAddressDetails.Telephone2 = txtBPhone2.Value
            If objAddressDetails.Telephone3 <> txtBPhone3.Value Then objAddressDetails.Telephone3 = txtBPhone3.Value
            If objAddressDetails.Fax1 <> txtBFax1.Value Then objAddressDetails.Fax1 = txtBFax1.Value
            If objAddressDetails.Fax2 <> txtBFax2.Value Then objAddressDetails.Fax2 = txtBFax2.Value
            ' No screen value is written to EmailAddress1 for the business address, so it is saved
            ' with the value loaded above, unlike the home block below.
            If objAddressDetails.EmailAddress2 <> txtBEmail2.Value Then objAddressDetails.EmailAddress2 = txtBEmail2.Value
            If objAddressDetails.WebSiteURL <> txtBWebURL.Value Then objAddressDetails.WebSiteURL = txtBWebURL.Value
            If objAddressDetails.FTPSiteURL <> txtBFTP.Value Then objAddressDetails.FTPSiteURL = txtBFTP.Value

            objAddressDetails.Set_AddressDetails()

            objAddressDetails = Nothing

            '**********************************************************
            '** Gather Home Address Details into Data Access Object
            '**********************************************************

            objAddressDetails = New AddressDetails
            objAddressDetails.ConnectionString = CRMDSN
            objAddressDetails.ParentID = guidContactID
            objAddressDetails.ParentTypeID = SystemData.Modules.Contacts
            ' Number 2 and type 2 select the home address, the pair Get_HomeAddress reads.
            objAddressDetails.AddressNumber = 2
            objAddressDetails.AddressTypeID = 2
            objAddressDetails.Get_AddressDetails()

            '*******************************************************
            '** Gather Home Address Details from screen into DAO
            '*******************************************************

            objAddressDetails.LastUpdatedBy = 1 ' It's the system

            ' Same compare-then-assign pattern as the business block, using the home controls and
            ' including both e-mail fields.
            If objAddressDetails.Address1 <> txtHStreet1.Value Then objAddressDetails.Address1 = txtHStreet1.Value
            If objAddressDetails.Address2 <> txtHStreet2.Value Then objAddressDetails.Address2 = txtHStreet2.Value
            If objAddressDetails.Address3 <> txtHStreet3.Value Then objAddressDetails.Address3 = txtHStreet3.Value
            If objAddressDetails.City <> txtHCity.Value Then objAddressDetails.City = txtHCity.Value
            ' The home state also comes from the raw selHStates form field, with the same CInt
            ' conversion as the business state.
            If objAddressDetails.StateID <> CInt(Request.Form("selHStates")) Then objAddressDetails.StateID = CInt(Request.Form("selHStates"))
            If objAddressDetails.Zip <> txtHPCode.Value Then objAddressDetails.Zip = txtHPCode.Value
            If objAddressDetails.CountryID <> CInt(selHCountries.Items(selHCountries.SelectedIndex).Value) Then objAddressDetails.CountryID = CInt(selHCountries.Items(selHCountries.SelectedIndex).Value)
            If objAddressDetails.Telephone1 <> txtHPhone1.Value Then objAddressDetails.Telephone1 = txtHPhone1.Value
            If objAddressDetails.Telephone2 <> txtHPhone2.Value Then objAddressDetails.Telephone2 = txtHPhone2.Value
            If objAddressDetails.Telephone3 <> txtHPhone3.Value Then objAddressDetails.Telephone3 = txtHPhone3.Value
            If objAddressDetails.Fax1 <> txtHFax1.Value Then objAddressDetails.Fax1 = txtHFax1.Value
            If objAddressDetails.Fax2 <> txtHFax2.Value Then objAddressDetails.Fax2 = txtHFax2.Value
            If objAddressDetails.EmailAddress1 <> txtHEmail1.Value Then objAddressDetails.EmailAddress1 = txtHEmail1.Value
            If objAddressDetails.EmailAddress2 <> txtHEmail2.Value Then objAddressDetails.EmailAddress2 = txtHEmail2.Value
            If objAddressDetails.WebSiteURL <> txtHWebURL.Value Then objAddressDetails.WebSiteURL = txtHWebURL.Value
            If objAddressDetails.FTPSiteURL <> txtHFTP.Value Then objAddressDetails.FTPSiteURL = txtHFTP.Value

            objAddressDetails.Set_AddressDetails()

            objAddressDetails = Nothing


        Else
            ' Reached only when the contact cannot be loaded, before anything has been written.
            blnSuccess = False
        End If

        Return blnSuccess

    End Function

    ''' <summary>
    ''' The controls are filled even when the load returns False. The Timezone and Region values set
    ''' here are assigned before DisplayTimezones and DisplayRegions fill those lists, and those
    ''' methods mark the selection themselves from the same object.
    ''' </summary>
    Public Function Get_ContactDetails(ByVal guidContactID As Guid, ByVal CRMDSN As String) As Boolean

        '*************************************************************************************
        '*  FUNCTION:       Get_ContactDetails
        '*
        '*  PURPOSE:        Get and Display the contact details
        '*
        '*  PARAMETERS:     guidContactID   - ID of the contact to get
        '*                  CRMDSN          - Connection string
        '*
        '*  RETURNS:        Boolean     - True:  Completed Successfully
        '*                                False: Error Occurred
        '*
        '*  CREATED:        8th October 2005
        '*************************************************************************************

        Dim blnSuccess As Boolean

        objContactDetails.ConnectionString = CRMDSN
        objContactDetails.ContactID = guidContactID

        blnSuccess = objContactDetails.Get_ContactDetails

        txtUsername.Text = objContactDetails.Username
        ' The stored password is not copied to any control; a fixed placeholder fills the box, and
        ' a new password is taken from txtNewPassword instead.
        txtPassword.Text = "dummypassword"
        txtSalutation.Value = objContactDetails.Salutation
        txtFirstName.Value = objContactDetails.FirstName
        txtMiddleName.Value = objContactDetails.MiddleName
        txtLastName.Value = objContactDetails.LastName
        txtKnownAs.Value = objContactDetails.KnownAs
        txtPostnominals.Value = objContactDetails.Postnominals
        lstTimezone.SelectedValue = objContactDetails.Timezone
        lstRegion.SelectedValue = objContactDetails.Culture

        Return blnSuccess

    End Function

    Public Sub GetOrganizationName(ByVal guidContactID As Guid, ByVal CRMDSN As String)

        '*************************************************************************************
        '*  SUBROUTINE:     GetOrganizationName
        '*
        '*  PURPOSE:        Get the organization name associated with the contact. 
        '*
        '*  PARAMETERS:     guidContactID   - ID of the contact whose data should be retrieved
        '*                  CRMDSN          - Connection string
        '*
        '*  RETURNS:        Nothing
        '*
        '*  CREATED:        17 August 2005
        '*************************************************************************************

        Dim strQuery As String = String.Empty

        ' Only the contact's primary organization row is used. When that row has no
        ' OrganizationID, its own Name1 is shown; otherwise the LEFT OUTER JOIN supplies the
        ' linked organization's Name1.
        strQuery = "SELECT (CASE WHEN tbl_VCRMContactOrganization.OrganizationID IS NULL THEN tbl_VCRMContactOrganization.Name1 ELSE tbl_VCRMOrganization.Name1 END) AS Organization " & _
                   "FROM dbo.tbl_VCRMContactOrganization LEFT OUTER JOIN dbo.tbl_VCRMOrganization ON dbo.tbl_VCRMContactOrganization.OrganizationID = dbo.tbl_VCRMOrganization.OrganizationID " & _
                   "WHERE(dbo.tbl_VCRMContactOrganization.IsPrimaryOrganization = 1) and tbl_VCRMContactOrganization.ContactID = @ContactID"


        Dim dr As SqlDataReader
        Dim db As Database
        Dim sds As New SqlDatabase(CRMDSN)

        db = sds
        Dim cmd As DbCommand = db.GetSqlStringCommand(strQuery)
        db.AddInParameter(cmd, "@ContactID", DbType.Guid, guidContactID)
        dr = db.ExecuteReader(cmd)

        ' Only the first row is used; with no primary organization txtCompany is left unchanged,
        ' and a NULL name makes CStr throw.
        If dr.Read Then
            txtCompany.Value = CStr(dr("Organization"))
        End If
        dr.Close()
        dr = Nothing

    End Sub

    ''' <summary>
    ''' Loads organization number 1 into the shared objBusinessDetails and shows only its job title
    ''' on the screen.
    ''' </summary>
    Public Sub Get_ContactOrganizationInfo(ByVal guidContactID As Guid, ByVal CRMDSN As String)

        '*************************************************************************************
        '*  SUBROUTINE:     Get_ContactOrganizationInfo
        '*
        '*  PURPOSE:        Get and display the levels of Contact Organization
        '*
        '*  PARAMETERS:     guidContactID   - ID of the contact to get
        '*                  CRMDSN          - Connection string
        '*
        '*  RETURNS:        Nothing
        '*
        '*  CREATED:        8th October 2005
        '*************************************************************************************

        objBusinessDetails.ConnectionString = CRMDSN
        objBusinessDetails.ContactID = guidContactID
        objBusinessDetails.OrganizationNumber = 1

        objBusinessDetails.GetContactOrganization()
        Dim blnExternalOrg As Boolean = objBusinessDetails.OrganizationID.Equals(Guid.Empty)

        txtJobTitle.Value = objBusinessDetails.JobTitle

    End Sub

    ''' <summary>
    ''' Reads address number 1, type 1 for the contact and copies it into the business controls.
    ''' StateID and CountryID are turned into strings, so the Setup_ methods take their numeric,
    ''' ID-matching branch.
    ''' </summary>
    Public Sub Get_BusinessAddress(ByVal guidContactID As Guid, ByVal CRMDSN As String)

        '*************************************************************************************
        '*  SUBROUTINE:     Get_BusinessAddress
        '*
        '*  PURPOSE:        Get and Display the business address fields
        '*
        '*  RETURNS:        Nothing
        '*
        '*  CREATED:        7th October 2005
        '**************************************************************************************

        Dim objAddress As AddressDetails = New AddressDetails
        Dim strState As String = String.Empty
        Dim strCountry As String = String.Empty

        objAddress.ConnectionString = CRMDSN
        objAddress.ParentID = guidContactID
        objAddress.ParentTypeID = SystemData.Modules.Contacts
        objAddress.AddressNumber = 1
        objAddress.AddressTypeID = 1

        objAddress.Get_AddressDetails()

        txtBStreet1.Value = objAddress.Address1
        txtBStreet2.Value = objAddress.Address2
        txtBStreet3.Value = objAddress.Address3
        txtBCity.Value = objAddress.City
        ' For example, a StateID of 12 becomes "12", which IsNumeric accepts, so Setup_States
        ' matches on StateID rather than StateName.
        strState = CStr(objAddress.StateID)
        txtBPCode.Value = objAddress.Zip
        strCountry = CStr(objAddress.CountryID)
        txtBPhone1.Value = objAddress.Telephone1
        txtBPhone2.Value = objAddress.Telephone2
        txtBPhone3.Value = objAddress.Telephone3
        txtBFax1.Value = objAddress.Fax1
        txtBFax2.Value = objAddress.Fax2
        txtBEmail1.Value = objAddress.EmailAddress1
        txtBEmail2.Value = objAddress.EmailAddress2
        txtBWebURL.Value = objAddress.WebSiteURL
        txtBFTP.Value = objAddress.FTPSiteURL
        ' Mode 1 targets the business lists. Countries are filled first, and the same country
        ' string then limits the state list to that country.
        Setup_Countries(CRMDSN, 1, strCountry)
        Setup_States(CRMDSN, 1, strCountry, strState)


        objAddress = Nothing

    End Sub

    ''' <summary>
    ''' Same steps as Get_BusinessAddress, but for address number 2, type 2, filling the home
    ''' controls and the Mode 2 lists.
    ''' </summary>
    Public Sub Get_HomeAddress(ByVal guidContactID As Guid, ByVal CRMDSN As String)

        '*************************************************************************************
        '*  SUBROUTINE:     Get_HomeAddress
        '*
        '*  PURPOSE:        Get and Display the home address fields
        '*
        '*  RETURNS:        Nothing
        '*
        '*  CREATED:        7th October 2005
        '**************************************************************************************

        Dim objAddress As AddressDetails = New AddressDetails
        Dim strState As String = String.Empty
        Dim strCountry As String = String.Empty

        objAddress.ConnectionString = CRMDSN
        objAddress.ParentID = guidContactID
        objAddress.ParentTypeID = SystemData.Modules.Contacts
        objAddress.AddressNumber = 2
        objAddress.AddressTypeID = 2

        objAddress.Get_AddressDetails()

        txtHStreet1.Value = objAddress.Address1
        txtHStreet2.Value = objAddress.Address2
        txtHStreet3.Value = objAddress.Address3
        txtHCity.Value = objAddress.City
        strState = CStr(objAddress.StateID)
        txtHPCode.Value = objAddress.Zip
        strCountry = CStr(objAddress.CountryID)
        txtHPhone1.Value = objAddress.Telephone1
        txtHPhone2.Value = objAddress.Telephone2
        txtHPhone3.Value = objAddress.Telephone3
        txtHFax1.Value = objAddress.Fax1
        txtHFax2.Value = objAddress.Fax2
        txtHEmail1.Value = objAddress.EmailAddress1
        txtHEmail2.Value = objAddress.EmailAddress2
        txtHWebURL.Value = objAddress.WebSiteURL
        txtHFTP.Value = objAddress.FTPSiteURL
        Setup_Countries(CRMDSN, 2, strCountry)
        Setup_States(CRMDSN, 2, strCountry, strState)

        objAddress = Nothing

    End Sub

    ''' <summary>
    ''' Clears and refills the business (Mode 1) or home (Mode 2) state list for one country,
    ''' ordered by StateName; any other Mode leaves both lists as they are. The two branches differ
    ''' only in the target control.
    ''' </summary>
    Public Sub Setup_States(ByVal CRMDSN As String, ByVal Mode As Integer, ByVal SelectedCountry As String, ByVal SelectedState As String)
        '*************************************************************************************
        '*  SUBROUTINE:     Setup_States
        '*
        '*  PURPOSE:        Get and Display the States/Provinces
        '*
        '*  PARAMETERS:     Mode      -Mode (1 - Business 2 - home)
        '*                  SelectedCountry - strCountry ID 
        '*                  SelectedState   - strState ID to select
        '*
        '*  RETURNS:        Nothing
        '*
        '*************************************************************************************

        Dim strSQL As String = String.Empty
        Dim intRecordCount As Integer = 0

        Select Case Mode
            Case 1
                selBStates.Items.Clear()

                ' A numeric country is treated as a CountryID and put into the SQL text after
                ' CInt; anything else is matched against CountryName through the @CountryName
                ' parameter. For example, "5" filters on CountryID 5, while a country name filters
                ' by name.
                If IsNumeric(SelectedCountry) Then
                    strSQL = "Select * From tbl_VCRMStateProvince Inner Join tbl_VCRMCountries On tbl_VCRMCountries.CountryID = tbl_VCRMStateProvince.CountryID  Where tbl_VCRMStateProvince.CountryID = " & CInt(SelectedCountry) & " Order By StateName"
                Else
                    strSQL = "Select * From tbl_VCRMStateProvince Inner Join tbl_VCRMCountries On tbl_VCRMCountries.CountryID = tbl_VCRMStateProvince.CountryID  Where tbl_VCRMCountries.CountryName = @CountryName Order By StateName"
                End If

                Dim dr As SqlDataReader
                Dim db As Database
                Dim sds As New SqlDatabase(CRMDSN)

                db = sds
                Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
                ' The parameter is added in both cases, but the numeric query text has no
                ' @CountryName placeholder, so there the value plays no part.
                db.AddInParameter(cmd, "@CountryName", DbType.String, If(SelectedCountry, String.Empty))
                dr = db.ExecuteReader(cmd)

                ' Because the list was cleared first, intRecordCount is always the index of the
                ' item just added.
                intRecordCount = 0
                While dr.Read
                    selBStates.Items.Add(New ListItem(CStr(dr("StateName")), CStr(dr("StateID"))))
                    ' A numeric SelectedState is matched by StateID, anything else by exact
                    ' StateName.
                    If IsNumeric(SelectedState) Then
                        If CInt(dr("StateID")) = CInt(SelectedState) Then
                            selBStates.Items(intRecordCount).Selected = True
                        End If
                    Else
                        If CStr(dr("StateName")) = SelectedState Then
                            selBStates.Items(intRecordCount).Selected = True
                        End If
                    End If
                    intRecordCount = intRecordCount + 1
                End While

                dr.Close()
                dr = Nothing

                ' The placeholder, with value "0", is inserted at index 0 after the loop and
                ' shifts every state down one; each Selected flag moves with its item, so the
                ' selection set in the loop still holds.
                selBStates.Items.Insert(0, New ListItem("{Select Below}", "0"))
            Case 2
                ' Home list; the same steps as Mode 1, with selHStates.
                selHStates.Items.Clear()

                If IsNumeric(SelectedCountry) Then
                    strSQL = "Select * From tbl_VCRMStateProvince Inner Join tbl_VCRMCountries On tbl_VCRMCountries.CountryID = tbl_VCRMStateProvince.CountryID  Where tbl_VCRMStateProvince.CountryID = " & CInt(SelectedCountry) & " Order By StateName"
                Else
                    strSQL = "Select * From tbl_VCRMStateProvince Inner Join tbl_VCRMCountries On tbl_VCRMCountries.CountryID = tbl_VCRMStateProvince.CountryID  Where tbl_VCRMCountries.CountryName = @CountryName Order By StateName"
                End If

                Dim dr As SqlDataReader
                Dim db As Database
                Dim sds As New SqlDatabase(CRMDSN)

                db = sds
                Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
                db.AddInParameter(cmd, "@CountryName", DbType.String, If(SelectedCountry, String.Empty))
                dr = db.ExecuteReader(cmd)

                intRecordCount = 0
                While dr.Read
                    selHStates.Items.Add(New ListItem(CStr(dr("StateName")), CStr(dr("StateID"))))
                    If IsNumeric(SelectedState) Then
                        If CInt(dr("StateID")) = CInt(SelectedState) Then
                            selHStates.Items(intRecordCount).Selected = True
                        End If
                    Else
                        If CStr(dr("StateName")) = SelectedState Then
                            selHStates.Items(intRecordCount).Selected = True
                        End If
                    End If
                    intRecordCount = intRecordCount + 1
                End While

                dr.Close()
                dr = Nothing

                selHStates.Items.Insert(0, New ListItem("{Select Below}", "0"))
        End Select

    End Sub

    ''' <summary>
    ''' Refills the business (Mode 1) or home (Mode 2) country list with every country ordered by
    ''' name, and marks the one matching SelectedCountry; any other Mode does nothing. The query
    ''' text is fixed and takes no parameters.
    ''' </summary>
    Public Sub Setup_Countries(ByVal CRMDSN As String, ByVal Mode As Integer, ByVal SelectedCountry As String)

        '*************************************************************************************
        '*  SUBROUTINE:     Setup_Countries
        '*
        '*  PURPOSE:        Get and Display the countries
        '*
        '*  PARAMETERS:     Mode - Mode (1 - Business, 2 - Home)
        '*                  SelectedCountry - Country ID to select
        '*
        '*  RETURNS:        Nothing
        '*
        '*************************************************************************************

        Dim strSQL As String = String.Empty
        Dim intRecordCount As Integer = 0

        Select Case Mode

            Case 1
                selBCountries.Items.Clear()

                strSQL = "SELECT * FROM tbl_VCRMCountries ORDER BY CountryName"

                Dim dr As SqlDataReader
                Dim db As Database
                Dim sds As New SqlDatabase(CRMDSN)

                db = sds
                dr = db.ExecuteReader(CommandType.Text, strSQL)

                intRecordCount = 0
                While dr.Read
                    selBCountries.Items.Add(New ListItem(CStr(dr("CountryName")), CStr(dr("CountryID"))))
                    ' A numeric SelectedCountry is matched against CountryID. Otherwise the
                    ' trimmed CountryName from the table is compared exactly with SelectedCountry,
                    ' which itself is not trimmed.
                    If IsNumeric(SelectedCountry) Then
                        If CInt(SelectedCountry) = CInt(dr("CountryID")) Then
                            selBCountries.Items(intRecordCount).Selected = True
                        End If
                    Else
                        If SelectedCountry = Trim(CStr(dr("CountryName"))) Then
                            selBCountries.Items(intRecordCount).Selected = True
                        End If
                    End If
                    intRecordCount = intRecordCount + 1
                End While

                dr.Close()
                dr = Nothing

                ' The "{Select Below}" entry, with value "0", is placed at the top after the loop,
                ' so posting it makes UpdateContactDetails store CountryID 0.
                selBCountries.Items.Insert(0, New ListItem("{Select Below}", "0"))
            Case 2
                ' Home list; the same steps as Mode 1, with selHCountries.
                selHCountries.Items.Clear()

                strSQL = "SELECT * FROM tbl_VCRMCountries ORDER BY CountryName"

                Dim dr As SqlDataReader
                Dim db As Database
                Dim sds As New SqlDatabase(CRMDSN)

                db = sds
                dr = db.ExecuteReader(CommandType.Text, strSQL)

                intRecordCount = 0
                While dr.Read
                    selHCountries.Items.Add(New ListItem(CStr(dr("CountryName")), CStr(dr("CountryID"))))
                    If IsNumeric(SelectedCountry) Then
                        If CInt(SelectedCountry) = CInt(dr("CountryID")) Then
                            selHCountries.Items(intRecordCount).Selected = True
                        End If
                    Else
                        If SelectedCountry = Trim(CStr(dr("CountryName"))) Then
                            selHCountries.Items(intRecordCount).Selected = True
                        End If
                    End If
                    intRecordCount = intRecordCount + 1
                End While

                dr.Close()
                dr = Nothing

                selHCountries.Items.Insert(0, New ListItem("{Select Below}", "0"))

        End Select

    End Sub

    ''' <summary>
    ''' Appends one item per tbl_Timezone row, ordered by offset in minutes, showing TimezoneLabel
    ''' with TimezoneName as the value. It marks the item whose name equals
    ''' objContactDetails.Timezone, so it must run after Get_ContactDetails. It uses strConnect
    ''' rather than the portal CRM connection, and it does not clear the list first, relying on
    ''' Page_Load calling it once, on first load.
    ''' </summary>
    Public Sub DisplayTimezones()

        Dim db As New Sql.SqlDatabase(strConnect)
        Dim strSQL As String = String.Empty
        strSQL = "SELECT TimezoneName, TimezoneLabel FROM tbl_Timezone ORDER BY TimezoneOffsetMinutes "
        Dim edr As SqlDataReader
        edr = db.ExecuteReader(CommandType.Text, strSQL)
        While edr.Read

            lstTimezone.Items.Add(New ListItem(CType(edr("TimezoneLabel"), String), CType(edr("TimezoneName"), String)))
            If objContactDetails.Timezone = CType(edr("TimezoneName"), String) Then
                ' The item just added is always the last one, so Count - 1 addresses it.
                lstTimezone.Items(lstTimezone.Items.Count - 1).Selected = True
            End If

        End While

        edr.Close()
        edr = Nothing

        lstTimezone.DataBind()
        ' The placeholder with an empty value is inserted after binding so that it sits at index
        ' 0; if it is posted, an empty Timezone is saved.
        lstTimezone.Items.Insert(0, New ListItem("{ Select Below }", ""))

    End Sub

    ''' <summary>
    ''' Same pattern as DisplayTimezones for cultures: DisplayName is shown, Name is the value, rows
    ''' are ordered by DisplayName, and the selection comes from objContactDetails.Culture.
    ''' </summary>
    Public Sub DisplayRegions()

        Dim db As New Sql.SqlDatabase(strConnect)
        Dim strSQL As String = String.Empty
        strSQL = "SELECT Name, DisplayName FROM tbl_CultureInfo ORDER BY DisplayName "
        Dim edr As SqlDataReader
        edr = db.ExecuteReader(CommandType.Text, strSQL)
        While edr.Read

            lstRegion.Items.Add(New ListItem(CType(edr("DisplayName"), String), CType(edr("Name"), String)))
            If objContactDetails.Culture = CType(edr("Name"), String) Then
                lstRegion.Items(lstRegion.Items.Count - 1).Selected = True
            End If

        End While

        edr.Close()
        edr = Nothing

        lstRegion.DataBind()
        ' The placeholder with an empty value goes to the top; if it is posted, an empty Culture
        ' is saved.
        lstRegion.Items.Insert(0, New ListItem("{ Select Below }", ""))

    End Sub

    ''' <summary>
    ''' Server.Transfer ends processing of the current page, so callers need no return path after
    ''' DenyAccess.
    ''' </summary>
    Public Sub DenyAccess()
        Server.Transfer("denied.aspx")
    End Sub

End Class
