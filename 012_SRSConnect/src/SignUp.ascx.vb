Imports AlreRen.belroLor.Library

''' <summary>
''' Code-behind for a two-step portal sign-up. One panel collects name and email and creates the
''' contact records; the other takes a password once the user comes back through the emailed verify
''' link. Both button handlers share ErrorCode.
''' </summary>
Public Class SignUp
    Inherits System.Web.UI.UserControl

    Public oPortalGlobalSettings As New PortalGlobalSettings
    Private oClientSecurityTools As New ClientSecurityTools
    ''' <summary>
    ''' Reset to 0 at the start of each click handler and passed to ShowSystemMessage on the parent
    ''' control at the end of both handlers.
    ''' </summary>
    Private ErrorCode As Integer = 0

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim gUserID As Guid = Guid.Empty


        ' The security helper must point at the portal database before the click handlers use it,
        ' since those handlers run after Load.
        oClientSecurityTools.ConnectionString = oPortalGlobalSettings.ConnectionString

        ' When sign-up is allowed, each request, postbacks included, starts on the sign-up panel.
        ' When it is not, the panels are left as they are.
        If oPortalGlobalSettings.AllowSignup Then
            divSignUp.Visible = True
            divSetPassword.Visible = False
        End If

        ' The verify check runs only on first load. A valid verify GUID in the query string
        ' switches to the password panel, which is where the link in the welcome email lands the
        ' user.
        If Not Page.IsPostBack Then
            txtFirstName.Focus()

            If Not GetVerifyGUID() = Guid.Empty Then
                divSignUp.Visible = False
                divSetPassword.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses the verify query-string value as a GUID and returns Guid.Empty when it is absent or
    ''' malformed, so callers only test against Guid.Empty.
    ''' </summary>
    Public Function GetVerifyGUID() As Guid
        Dim tempGUID As String = String.Empty
        Dim verifyGUID As Guid = Guid.Empty

        tempGUID = Request.QueryString("verify")

        ' A missing parameter gives Nothing and a value such as "abc" cannot be parsed; both make
        ' New Guid throw, and the exception is caught here.
        Try
            verifyGUID = New Guid(tempGUID)
        Catch ex As Exception
            verifyGUID = Guid.Empty
        End Try

        Return verifyGUID

    End Function

    ''' <summary>
    ''' Sets the password for a contact created by btnSignUp_Click, found through the verify GUID,
    ''' then logs the user in and redirects to the portal.
    ''' </summary>
    Public Sub btnCreateAccount_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCreateAccount.Click
        Dim tUserID As Integer = -1
        Dim tPassword As String = String.Empty
        Dim tConfirmPassword As String = String.Empty
        Dim tContactID As Guid = Guid.Empty
        Dim tEmailAddress As String = String.Empty
        Dim tFirstName As String = String.Empty
        Dim tLastName As String = String.Empty
        Dim tCompanyID As String = String.Empty
        Dim tClientID As String = String.Empty
        Dim tUsername As String = String.Empty

        Dim tAliasEmail As String = String.Empty

        ErrorCode = 0
        lblErrorMessage.Text = ""

        ' The password panel is shown first, so any message raised below appears next to the form
        ' the user just submitted.
        divSignUp.Visible = False
        divSetPassword.Visible = True

        tPassword = txtAccountPassword.Text
        tConfirmPassword = txtConfirmPassword.Text

        ' Passwords of four characters or fewer are rejected: "abcd" has length 4 and fails, while
        ' "abcde" goes on to the match check.
        If tPassword.Length <= 4 Then
            ErrorCode = -1016
        ElseIf tPassword = tConfirmPassword = False Then
            ErrorCode = -1017
        Else
            tContactID = GetVerifyGUID()

            ' With no usable verify GUID nothing is saved and ErrorCode stays 0.
            If Not tContactID = Guid.Empty Then

                Dim oContactDetails As New ContactDetails
                Dim oUtils As New utils1

                oContactDetails.ConnectionString = oPortalGlobalSettings.ConnectionString
                oContactDetails.ContactID = tContactID

                ' A contact is updated only if it loads and still has an empty password, the state
                ' btnSignUp_Click leaves it in. Once a password is stored, the same link no longer
                ' changes it.
                If oContactDetails.Get_ContactDetails AndAlso oContactDetails.Password = "" Then
                    tEmailAddress = oContactDetails.Username
                    tUsername = tEmailAddress
                    tFirstName = oContactDetails.FirstName
                    tLastName = oContactDetails.LastName

                    oContactDetails.LastUpdatedBy = -2
                    ' The contact stores the encrypted form, while CheckUser below receives the
                    ' plain text the user typed.
                    oContactDetails.Password = oUtils.EncryptString(tPassword, "")

                    oContactDetails.Set_ContactDetails()

                    ' Logs in with the contact's email as the username; a non-empty return means
                    ' the check passed.
                    tUsername = oClientSecurityTools.CheckUser(ValidationMode.StandardAndCookies, oPortalGlobalSettings.ClientValidationConnectionString, oPortalGlobalSettings.ClientValidationQuery, tCompanyID, tClientID, tUserID, tEmailAddress, tPassword, tFirstName, tLastName, oPortalGlobalSettings.ClientValidationVersaCRM, oPortalGlobalSettings.CanManageProfile, "", "", "", False)

                    If tUsername <> "" Then

                        ' The alias lookup runs only when an alias query is configured; otherwise
                        ' tAliasEmail stays empty.
                        If oPortalGlobalSettings.ClientAliasEmailQuery <> "" Then
                            tAliasEmail = oClientSecurityTools.GetAliasEmail(tEmailAddress, oPortalGlobalSettings.ClientValidationConnectionString, oPortalGlobalSettings.ClientAliasEmailQuery)
                        End If

                        oClientSecurityTools.SetUserSession(tCompanyID, tClientID, tUserID, tEmailAddress, tFirstName, tLastName, tUsername, tAliasEmail, oPortalGlobalSettings.CanManageProfile, False, "", "")

                        ' Response.Redirect ends the request here, so on success the message call
                        ' at the end of the method is not reached.
                        Response.Redirect("PortalMain.aspx?pagemode=1")
                    Else
                        ' Of the helper's failure codes, only -1002 is copied into ErrorCode.
                        ' Others leave it at 0, while the helper's ErrorMessage is still passed on
                        ' below.
                        If oClientSecurityTools.ErrorCode = -1002 Then
                            ErrorCode = -1002
                        End If
                    End If
                End If

                oUtils = Nothing
                oContactDetails = Nothing

            End If
        End If

        ' Reached on every path except a successful login.
        SystemWebTools.ShowSystemMessage(Me.Parent, ErrorCode, oClientSecurityTools.ErrorMessage)

    End Sub

    ''' <summary>
    ''' Creates a contact with an empty password, its two addresses and an organization link. It
    ''' then emails a welcome message whose link carries the new contact ID as the verify GUID read
    ''' by GetVerifyGUID.
    ''' </summary>
    Public Sub btnSignUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSignUp.Click
        Dim emptyField As Boolean = False
        Dim tEmailAddress As String = String.Empty

        Dim tContactID As Guid = Nothing
        Dim tAddressID As Guid = Nothing

        ErrorCode = 0
        lblErrorMessage.Text = ""

        ' All three fields are required; any one left blank skips all database work.
        If txtFirstName.Text = "" Then
            emptyField = True
        End If

        If txtLastName.Text = "" Then
            emptyField = True
        End If

        If txtEmail.Text = "" Then
            emptyField = True
        End If

        If Not emptyField Then

            tEmailAddress = txtEmail.Text

            ' The email must not already belong to a portal account and must pass the configured
            ' domain restriction, checked in that order.
            If Not oClientSecurityTools.IsPortalAccount(oPortalGlobalSettings.ClientValidationConnectionString, oPortalGlobalSettings.ClientValidationQuery, tEmailAddress) Then
                If oClientSecurityTools.IsPortalRestrictionPass(oPortalGlobalSettings.DomainRestriction, tEmailAddress) Then

                    Dim oContactDetails As New ContactDetails
                    oContactDetails.ConnectionString = oPortalGlobalSettings.ConnectionString
                    oContactDetails.CreatedBy = -1
                    oContactDetails.LastUpdatedBy = -1
                    oContactDetails.FirstName = txtFirstName.Text
                    oContactDetails.LastName = txtLastName.Text
                    oContactDetails.CanLogon = True
                    oContactDetails.Username = tEmailAddress
                    ' The empty password marks the contact as awaiting verification;
                    ' btnCreateAccount_Click only sets a password on contacts in this state.
                    oContactDetails.Password = ""

                    oContactDetails.Set_ContactDetails()

                    ' The ContactID is read after Set_ContactDetails and becomes the parent of
                    ' every record created below and the value in the verify link.
                    tContactID = oContactDetails.ContactID

                    Dim oSecurityProfile As New CRMSecurityProfile
                    oSecurityProfile.ConnectionString = oPortalGlobalSettings.ConnectionString

                    oSecurityProfile.SetCRMRecordSecurityProfile(SystemData.CRMModule.ModuleContact, tContactID, "1")

                    Dim oAddressDetails As New AddressDetails
                    oAddressDetails.ConnectionString = oPortalGlobalSettings.ConnectionString
                    ' Address 1 starts blank in every field.
                    oAddressDetails.AddressName = ""
                    oAddressDetails.IsMailingAddress = True
                    oAddressDetails.IsPrivate = False
                    oAddressDetails.Address1 = ""
                    oAddressDetails.Address2 = ""
                    oAddressDetails.Address3 = ""
                    oAddressDetails.City = ""
                    oAddressDetails.StateID = 0
                    oAddressDetails.Zip = 0
                    oAddressDetails.CountryID = 0
                    oAddressDetails.Telephone1 = ""
                    oAddressDetails.Telephone2 = ""
                    oAddressDetails.Telephone3 = ""
                    oAddressDetails.Fax1 = ""
                    oAddressDetails.Fax2 = ""
                    oAddressDetails.EmailAddress2 = ""
                    oAddressDetails.WebSiteURL = ""
                    oAddressDetails.FTPSiteURL = ""

                    ' With an organization configured, its first address is loaded and reused as
                    ' the contact's mailing address, keeping its fields but clearing Telephone2,
                    ' Telephone3 and Fax2. A non-empty setting must be a valid GUID string, or New
                    ' Guid throws.
                    If Not oPortalGlobalSettings.AssignToOrganizationGUID = "" Then
                        oAddressDetails.ParentID = New Guid(oPortalGlobalSettings.AssignToOrganizationGUID)
                        oAddressDetails.ParentTypeID = SystemData.Modules.Organizations
                        oAddressDetails.AddressNumber = 1
                        oAddressDetails.Get_AddressDetails()

                        oAddressDetails.AddressName = oAddressDetails.AddressName
                        oAddressDetails.IsMailingAddress = True
                        oAddressDetails.IsPrivate = False
                        oAddressDetails.Address1 = oAddressDetails.Address1
                        oAddressDetails.Address2 = oAddressDetails.Address2
                        oAddressDetails.Address3 = oAddressDetails.Address3
                        oAddressDetails.City = oAddressDetails.City
                        oAddressDetails.StateID = oAddressDetails.StateID
                        oAddressDetails.Zip = oAddressDetails.Zip
                        oAddressDetails.CountryID = oAddressDetails.CountryID
                        oAddressDetails.Telephone1 = oAddressDetails.Telephone1
                        oAddressDetails.Telephone2 = ""
                        oAddressDetails.Telephone3 = ""
                        oAddressDetails.Fax1 = oAddressDetails.Fax1
                        oAddressDetails.Fax2 = ""
                        oAddressDetails.EmailAddress2 = oAddressDetails.EmailAddress2
                        oAddressDetails.WebSiteURL = oAddressDetails.WebSiteURL
                        oAddressDetails.FTPSiteURL = oAddressDetails.FTPSiteURL

                    End If

                    ' Whatever was loaded above, the record is re-parented to the new contact as
                    ' address 1, with the sign-up email as EmailAddress1, before it is saved.
                    oAddressDetails.ParentID = tContactID
                    oAddressDetails.ParentTypeID = SystemData.Modules.Contacts
                    oAddressDetails.AddressNumber = 1
                    oAddressDetails.AddressTypeID = 1
                    oAddressDetails.CreatedBy = -1
                    oAddressDetails.LastUpdatedBy = -1
                    oAddressDetails.EmailAddress1 = tEmailAddress
                    oAddressDetails.LinkToOrganization = False
                    oAddressDetails.ScheduledMaintenance = Nothing

                    oAddressDetails.Set_AddressDetails()

                    tAddressID = oAddressDetails.AddressID

                    Dim oCRMOrganizationsTools As New BusinessDetails
                    oCRMOrganizationsTools.ConnectionString = oPortalGlobalSettings.ConnectionString
                    oCRMOrganizationsTools.ContactID = tContactID
                    oCRMOrganizationsTools.OrganizationNumber = 1
                    ' Without a configured organization the link is saved with an empty
                    ' organization ID. It still points at the new address 1 as the primary
                    ' organization entry.
                    oCRMOrganizationsTools.OrganizationID = Nothing

                    If Not oPortalGlobalSettings.AssignToOrganizationGUID = "" Then
                        oCRMOrganizationsTools.OrganizationID = New Guid(oPortalGlobalSettings.AssignToOrganizationGUID)

                    End If


                    oCRMOrganizationsTools.IsPrimaryOrganization = True
                    oCRMOrganizationsTools.AddressID = tAddressID
                    oCRMOrganizationsTools.CreatedBy = -1
                    oCRMOrganizationsTools.LastUpdatedBy = -1
                    oCRMOrganizationsTools.JobTitle = ""
                    oCRMOrganizationsTools.EmployeeID = ""
                    oCRMOrganizationsTools.AssistantName = ""
                    oCRMOrganizationsTools.AssistantPhone = ""
                    oCRMOrganizationsTools.ManagerName = ""
                    oCRMOrganizationsTools.ManagerPhone = ""
                    oCRMOrganizationsTools.OrganizationLevel1 = ""
                    oCRMOrganizationsTools.OrganizationLevel2 = ""
                    oCRMOrganizationsTools.OrganizationLevel3 = ""
                    oCRMOrganizationsTools.OrganizationLevel4 = ""
                    oCRMOrganizationsTools.ScheduledMaintenance = Nothing
                    oCRMOrganizationsTools.ScheduledMaintenanceNotes = ""
                    oCRMOrganizationsTools.SetContactOrganization()

                    ' A second, blank address numbered 2 is created for every new contact.
                    Dim oAlternateAddress As New AddressDetails
                    oAlternateAddress.ConnectionString = oPortalGlobalSettings.ConnectionString
                    oAlternateAddress.ParentID = tContactID
                    oAlternateAddress.ParentTypeID = SystemData.Modules.Contacts
                    oAlternateAddress.AddressNumber = 2
                    oAlternateAddress.AddressTypeID = 2
                    oAlternateAddress.CreatedBy = -1
                    oAlternateAddress.LastUpdatedBy = -1
                    oAlternateAddress.AddressName = "Alternate Primary"
                    oAlternateAddress.IsMailingAddress = False
                    oAlternateAddress.IsPrivate = False
                    oAlternateAddress.Address1 = ""
                    oAlternateAddress.Address2 = ""
                    oAlternateAddress.Address3 = ""
                    oAlternateAddress.City = ""
                    oAlternateAddress.StateID = 0
                    oAlternateAddress.Zip = ""
                    oAlternateAddress.CountryID = 0
                    oAlternateAddress.Telephone1 = ""
                    oAlternateAddress.Telephone2 = ""
                    oAlternateAddress.Telephone3 = ""
                    oAlternateAddress.Fax1 = ""
                    oAlternateAddress.Fax2 = ""
                    oAlternateAddress.EmailAddress1 = ""
                    oAlternateAddress.EmailAddress2 = ""
                    oAlternateAddress.WebSiteURL = ""
                    oAlternateAddress.FTPSiteURL = ""
                    oAlternateAddress.ScheduledMaintenance = Nothing
                    oAlternateAddress.Set_AddressDetails()

                    Dim oCallUpdateTemplateDetails As New CallUpdateTemplateDetails
                    oCallUpdateTemplateDetails.ConnectionString = oPortalGlobalSettings.ConnectionString
                    oCallUpdateTemplateDetails.TemplateID = oPortalGlobalSettings.WelcomeTemplateID

                    ' The welcome email is sent only if the configured template loads. Otherwise
                    ' the records stay created and ErrorCode remains 0.
                    If oCallUpdateTemplateDetails.GetCallUpdateTemplateDetails Then
                        Dim tCurrentPageURL As String = String.Empty
                        tCurrentPageURL = oPortalGlobalSettings.SiteURL
                        ' Ensures one slash before the page name, so "site/portal" becomes
                        ' "site/portal/". An empty SiteURL is left as is, because LastIndexOf
                        ' returns -1 and Length - 1 is also -1.
                        If tCurrentPageURL.LastIndexOf("/") <> (tCurrentPageURL.Length - 1) Then
                            tCurrentPageURL &= "/"
                        End If

                        tCurrentPageURL &= "PortalMain.aspx?pagemode=-101&verify=" & tContactID.ToString

                        ' Replacements start at position 1, replace every occurrence (count -1)
                        ' and ignore case, so "[FirstName]" also matches. The name is HTML-encoded
                        ' so its characters cannot alter the body markup.
                        oCallUpdateTemplateDetails.Body = Replace(oCallUpdateTemplateDetails.Body, "[FIRSTNAME]", Server.HtmlEncode(oContactDetails.FirstName), 1, -1, CompareMethod.Text)
                        oCallUpdateTemplateDetails.Body = Replace(oCallUpdateTemplateDetails.Body, "[SITEURL]", tCurrentPageURL, 1, -1, CompareMethod.Text)

                        Dim oClientMailTools As New ClientMailTools

                        ' Success and failure of the send set distinct codes.
                        If oClientMailTools.SendEmail(oPortalGlobalSettings.MailServer, oPortalGlobalSettings.SMTPPort, oPortalGlobalSettings.MailFrom, tEmailAddress, oCallUpdateTemplateDetails.MailCc, oCallUpdateTemplateDetails.MailBcc, oCallUpdateTemplateDetails.Subject, oCallUpdateTemplateDetails.Body, True) Then
                            ErrorCode = 1002
                        Else
                            ErrorCode = -1006
                        End If
                    End If

                    oCallUpdateTemplateDetails = Nothing

                    oCRMOrganizationsTools = Nothing
                    oAddressDetails = Nothing
                    oContactDetails = Nothing

                Else
                    ErrorCode = -1018

                End If
            Else
                ErrorCode = -1012

            End If

        Else
            ErrorCode = -1011

        End If

        SystemWebTools.ShowSystemMessage(Me.Parent, ErrorCode, oClientSecurityTools.ErrorMessage)

    End Sub

#Region "Public Properties"
    ''' <summary>
    ''' Reads through to the portal settings on each access.
    ''' </summary>
    Public ReadOnly Property CompanyName() As String
        Get
            CompanyName = oPortalGlobalSettings.CompanyName
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Control fields matching the IDs in the user control markup; divSignUp and divSetPassword are
    ''' the two panels toggled above.
    ''' </summary>
    Protected WithEvents divSignUp As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ltNewAccount As System.Web.UI.WebControls.Literal
    Protected WithEvents ltFirstName As System.Web.UI.WebControls.Literal
    Protected WithEvents txtFirstName As System.Web.UI.WebControls.TextBox
    Protected WithEvents ltLastName As System.Web.UI.WebControls.Literal
    Protected WithEvents txtLastName As System.Web.UI.WebControls.TextBox
    Protected WithEvents ltEmailAddress As System.Web.UI.WebControls.Literal
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSignUp As System.Web.UI.WebControls.Button
    Protected WithEvents divSetPassword As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ltCreateNewAccount As System.Web.UI.WebControls.Literal
    Protected WithEvents ltEnterPassword As System.Web.UI.WebControls.Literal
    Protected WithEvents txtAccountPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents ltConfirmPassword As System.Web.UI.WebControls.Literal
    Protected WithEvents txtConfirmPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents ltPasswordStrength As System.Web.UI.WebControls.Literal
    Protected WithEvents btnCreateAccount As System.Web.UI.WebControls.Button
    Protected WithEvents lblErrorMessage As System.Web.UI.WebControls.Label

End Class
