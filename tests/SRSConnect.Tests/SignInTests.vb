Imports System.Net

' The portal frame, sign-in and profile jobs, through the hosted /SRSConnect application.
Public Class SignInTests

    <Fact>
    Public Sub GuestSeesHomeWithMenuAndLoginLinks()
        Dim browser As New Portal()
        browser.Open("portalmain.aspx")
        Assert.Equal(HttpStatusCode.OK, browser.Status)
        Assert.Contains("Welcome to", browser.Page)
        Assert.Contains("portalmain.aspx?pagemode=-100", browser.Page)
        Assert.Contains("class=""tabdisabled""", browser.Page)
        Assert.DoesNotContain("My Requests Summary", browser.Page)
    End Sub

    <Fact>
    Public Sub GuestIsSentToLoginForPrivatePages()
        Dim browser As New Portal()
        browser.Open("portalmain.aspx?pagemode=3")
        Assert.Contains("pagemode=-100&errorcode=-1015", browser.Url.ToString())
        Assert.Contains("Please log in to view this page.", browser.Page)
    End Sub

    <Fact>
    Public Sub Logon1SignsInAndRefusesAWrongPassword()
        Dim browser As New Portal()
        browser.Open("Logon1.aspx")
        browser.Post(New Dictionary(Of String, String) From {{"txtUsername", Portal.User}, {"txtPassword", "wrong"}}, "btnLogon")
        Assert.Contains("Invalid credentials.", browser.Page)

        browser.SignIn()
        Assert.Contains("portalmain.aspx", browser.Url.ToString().ToLower())
        Assert.Contains("User One", browser.Page)
        Assert.Contains("My Requests Summary", browser.Page)

        ' the summary's links (filled from the session's second page) lead to the lists inside the portal
        browser.Open("portalmain.aspx")
        Dim pending = Text.RegularExpressions.Regex.Match(browser.Page, "lnkPendingRequests"" href=""([^""]+)""").Groups(1).Value
        browser.Open(New Uri(browser.Url, WebUtility.HtmlDecode(pending)).ToString())
        Assert.Equal(HttpStatusCode.OK, browser.Status)
        Assert.Equal(New Uri(New Uri(Portal.BaseUrl), "portalmain.aspx?pagemode=3&callstatusid=4"), browser.Url)
    End Sub

    <Fact>
    Public Sub LoginControlSignsInAndRefusesAWrongPassword()
        Dim browser As New Portal()
        browser.Open("portalmain.aspx?pagemode=-100")
        browser.Post(New Dictionary(Of String, String) From {{"Login1$txtUsername", Portal.User}, {"Login1$txtPassword", "wrong"}}, "Login1$btnLogin")
        Assert.Contains("Invalid username or password.", browser.Page)

        browser.Post(New Dictionary(Of String, String) From {{"Login1$txtUsername", Portal.User}, {"Login1$txtPassword", Portal.Password}}, "Login1$btnLogin")
        Assert.Contains("User One", browser.Page)
    End Sub

    <Fact>
    Public Sub RememberMeCookieSignsInANewSession()
        Dim first As New Portal()
        first.SignIn(remember:=True)
        Dim cookie = first.Cookies.GetCookies(New Uri(Portal.BaseUrl))("versaPortal")
        Assert.NotNull(cookie)

        Dim second As New Portal()
        second.Cookies.Add(New Uri(Portal.BaseUrl), New Cookie("versaPortal", cookie.Value, "/"))
        second.Open("portalmain.aspx")
        Assert.Contains("User One", second.Page)
    End Sub

    <Fact>
    Public Sub RememberMeSignInIssuesTheFormsSignInForTheUser()
        Dim first As New Portal()
        first.SignIn(remember:=True)
        Dim second As New Portal()
        second.Cookies.Add(New Uri(Portal.BaseUrl), New Cookie("versaPortal", first.Cookies.GetCookies(New Uri(Portal.BaseUrl))("versaPortal").Value, "/"))
        second.Open("Logon1.aspx")
        Dim forms = second.Cookies.GetCookies(New Uri(Portal.BaseUrl))(".SRSConnect")
        ' standard mode signs in the name that the forms sign-in carries
        Dim mode = Portal.Keep("tbl_PortalSettings", "Name = @p0", "clientvalidationmode")
        Portal.Scalar("UPDATE tbl_PortalSettings SET Value1 = '0' WHERE Name = 'clientvalidationmode'")
        Try
            Dim third As New Portal()
            third.Cookies.Add(New Uri(Portal.BaseUrl), New Cookie(".SRSConnect", forms.Value, "/"))
            third.Open("portalmain.aspx")
            Assert.Contains("User One", third.Page)
        Finally
            ' the settings are read again when the next session starts
            mode()
        End Try
    End Sub

    <Fact>
    Public Sub StandardModeSignInTakesTheAliasAddress()
        Dim first As New Portal()
        first.SignIn()
        Dim forms = first.Cookies.GetCookies(New Uri(Portal.BaseUrl))(".SRSConnect")
        ' an approval sent to the contact's alias address, which the alias query gives in standard mode
        Dim aliasEmail = "alias-" & Guid.NewGuid().ToString("N").Substring(0, 6) & "@example.local"
        Dim seeded = Portal.Scalar("SELECT MIN(ChangeRequestID) FROM tbl_ChangeRequests WHERE Subject = 'Upgrade the office printers'")
        Dim settings = {Portal.Keep("tbl_PortalSettings", "Name = @p0", "clientvalidationmode"), Portal.Keep("tbl_PortalSettings", "Name = @p0", "clientaliasemailquery")}
        Portal.Scalar("UPDATE tbl_PortalSettings SET Value1 = '0' WHERE Name = 'clientvalidationmode'")
        Portal.Scalar("UPDATE tbl_PortalSettings SET Value1 = @p0 WHERE Name = 'clientaliasemailquery'", "SELECT N'" & aliasEmail & "' AS AliasEmail WHERE N'[USERNAME]' = N'" & Portal.User & "'")
        Dim logID = Portal.Scalar("INSERT INTO tbl_ChangeRequestApprovalLog (ApprovalStatusID, ChangeRequestID, Email, DateEntered, LastUpdated) OUTPUT INSERTED.ApprovalLogID VALUES (2, @p0, @p1, GETDATE(), GETDATE())", seeded, aliasEmail)
        Try
            Dim second As New Portal()
            second.Cookies.Add(New Uri(Portal.BaseUrl), New Cookie(".SRSConnect", forms.Value, "/"))
            second.Open("portalmain.aspx")
            second.Open("portalmain.aspx?pagemode=5")
            Assert.Contains("approvallogid=" & logID.ToString() & "'", second.Page)
        Finally
            Portal.Scalar("DELETE FROM tbl_ChangeRequestApprovalLog WHERE ApprovalLogID = @p0", logID)
            Array.ForEach(settings, Sub(setting) setting())
        End Try
    End Sub

    <Fact>
    Public Sub PasswordReminderIsMailed()
        Dim browser As New Portal()
        browser.Open("portalmain.aspx?pagemode=-100")
        browser.Post(New Dictionary(Of String, String) From {{"Login1$txtReminderEmail", Portal.User}}, "Login1$btnReminder")
        Assert.Contains("A password reminder has been sent to your e-mail address.", browser.Page)
        Assert.NotEmpty(Portal.TakeMail("user1", "Your portal password"))
    End Sub

    <Fact>
    Public Sub SignUpCreatesAContactAndItsAccount()
        Dim email = "crm+" & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.local"
        Dim browser As New Portal()
        browser.Open("portalmain.aspx?pagemode=-101")
        browser.Post(New Dictionary(Of String, String) From {{"SignUp1$txtFirstName", "New"}, {"SignUp1$txtLastName", "Contact"}, {"SignUp1$txtEmail", email}}, "SignUp1$btnSignUp")
        Assert.Contains("Please check your e-mail to complete your sign-up.", browser.Page)
        Dim contactID = Portal.Scalar("SELECT ContactID FROM tbl_VCRMContact WHERE Username = @p0", email)
        Assert.NotNull(contactID)
        Try
            ' the welcome mail's link finishes the account
            Dim mail = Portal.TakeMail("crm", email)
            Assert.Single(mail)
            Dim link = WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Match(mail(0), "href=""([^""]*verify=" & contactID.ToString() & ")""").Groups(1).Value)
            Assert.NotEqual("", link)
            browser.Open(link)
            browser.Post(New Dictionary(Of String, String) From {{"SignUp1$txtAccountPassword", "secret1"}, {"SignUp1$txtConfirmPassword", "other1"}}, "SignUp1$btnCreateAccount")
            Assert.Contains("The passwords do not match.", browser.Page)
            browser.Post(New Dictionary(Of String, String) From {{"SignUp1$txtAccountPassword", "secret1"}, {"SignUp1$txtConfirmPassword", "secret1"}}, "SignUp1$btnCreateAccount")
            Assert.Contains("New Contact", browser.Page)
        Finally
            For Each row In {"tbl_VCRMAddresses WHERE ParentID", "tbl_VCRMContactOrganization WHERE ContactID", "tbl_VCRMRecordSecurity WHERE ParentID", "tbl_VCRMCorrespondence WHERE ContactID", "tbl_VCRMContact WHERE ContactID"}
                Portal.Scalar("DELETE FROM " & row & " = @p0", contactID)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub VerifyLinkOfAnActiveAccountLeavesItsPassword()
        ' the sign-up link opened again once the account is in use
        Dim contactID = Portal.Scalar("SELECT ContactID FROM tbl_VCRMContact WHERE Username = @p0", Portal.User)
        Dim password = Portal.Scalar("SELECT Password FROM tbl_VCRMContact WHERE ContactID = @p0", contactID)
        Dim contact = KeepContact()
        Try
            Dim browser As New Portal()
            browser.Open("PortalMain.aspx?pagemode=-101&verify=" & contactID.ToString())
            browser.Post(New Dictionary(Of String, String) From {{"SignUp1$txtAccountPassword", "secret2"}, {"SignUp1$txtConfirmPassword", "secret2"}}, "SignUp1$btnCreateAccount")
            Assert.Equal(password, Portal.Scalar("SELECT Password FROM tbl_VCRMContact WHERE ContactID = @p0", contactID))
        Finally
            contact()
        End Try
    End Sub

    ' The portal contact's rows that the profile and time zone pages write, put back by the action.
    Private Shared Function KeepContact() As Action
        Dim contactID = Portal.Scalar("SELECT ContactID FROM tbl_VCRMContact WHERE Username = @p0", Portal.User)
        Dim rows = {Portal.Keep("tbl_VCRMContact", "ContactID = @p0", contactID), Portal.Keep("tbl_VCRMContactOrganization", "ContactID = @p0", contactID),
                    Portal.Keep("tbl_VCRMAddresses", "ParentID = @p0 AND AddressNumber = 1", contactID), Portal.Keep("tbl_VCRMAddresses", "ParentID = @p0 AND AddressNumber = 2", contactID)}
        Return Sub() Array.ForEach(rows, Sub(row) row())
    End Function

    <Fact>
    Public Sub ProfileIsSaved()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("MyProfile.aspx")
        Dim jobTitle = "Tester " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim contact = KeepContact()
        Try
            browser.Post(New Dictionary(Of String, String) From {{"txtJobTitle", jobTitle}})
            Assert.Contains("close.aspx", browser.Url.ToString())
            browser.Open("MyProfile.aspx")
            Assert.Contains(jobTitle, browser.Page)
        Finally
            contact()
        End Try
    End Sub

    <Fact>
    Public Sub ProfileSavesTheChosenTimezoneAndRegion()
        Dim browser As New Portal()
        browser.SignIn()
        Dim contact = KeepContact()
        Dim saved = Function(column As String) CStr(Portal.Scalar("SELECT " & column & " FROM tbl_VCRMContact WHERE Username = @p0", Portal.User))
        Try
            browser.Open("MyProfile.aspx")
            browser.Post(New Dictionary(Of String, String) From {{"lstTimezone", "Europe/London"}, {"lstRegion", "en-US"}})
            Assert.Equal("Europe/London", saved("Timezone"))
            ' the page shows the saved choice, so saving it unchanged keeps it
            browser.Open("MyProfile.aspx")
            browser.Post(New Dictionary(Of String, String))
            Assert.Equal("Europe/London", saved("Timezone"))
            Assert.Equal("en-US", saved("Culture"))
        Finally
            contact()
        End Try
    End Sub

    <Fact>
    Public Sub TimezoneIsSaved()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("Timezonesetting.aspx")
        Dim contact = KeepContact()
        Try
            browser.Post(New Dictionary(Of String, String) From {{"lstTimezone", "America/New_York"}, {"lstRegion", "en-US"}})
            Assert.Equal("America/New_York", Portal.Scalar("SELECT Timezone FROM tbl_VCRMContact WHERE Username = @p0", Portal.User))
            browser.Post(New Dictionary(Of String, String) From {{"lstTimezone", "UTC"}, {"lstRegion", "en-GB"}})
            Assert.Equal("UTC", Portal.Scalar("SELECT Timezone FROM tbl_VCRMContact WHERE Username = @p0", Portal.User))
        Finally
            contact()
        End Try
    End Sub

    <Fact>
    Public Sub TimezoneChangeAloneKeepsTheCulture()
        Dim browser As New Portal()
        browser.SignIn()
        browser.Open("Timezonesetting.aspx")
        Dim contact = KeepContact()
        Try
            Dim culture = Portal.Scalar("SELECT Culture FROM tbl_VCRMContact WHERE Username = @p0", Portal.User)
            ' the region list left on its first entry
            browser.Post(New Dictionary(Of String, String) From {{"lstTimezone", "America/New_York"}})
            Assert.Equal("America/New_York", Portal.Scalar("SELECT Timezone FROM tbl_VCRMContact WHERE Username = @p0", Portal.User))
            Assert.Equal(culture, Portal.Scalar("SELECT Culture FROM tbl_VCRMContact WHERE Username = @p0", Portal.User))
        Finally
            contact()
        End Try
    End Sub

    <Fact>
    Public Sub LanguageChangeSwitchesTheResourceCulture()
        Dim browser As New Portal()
        browser.Open("portalmain.aspx")
        browser.Post(New Dictionary(Of String, String) From {{"hdnLanguageChange", "2"}})
        Assert.Contains("Accueil", browser.Page)
    End Sub

    <Fact>
    Public Sub AboutErrorAndLicencePagesRender()
        Dim browser As New Portal()
        browser.Open("about.aspx")
        Assert.Contains("Self-service portal for ixvadorSRS", browser.Page)
        Assert.Contains("1.0.0.0", browser.Page)

        browser.Open("kbview.aspx?kbaid=99999999999")
        Assert.Equal(HttpStatusCode.InternalServerError, browser.Status)
        Assert.Contains("A system error has occurred", browser.Page)

        browser.Open("LicenseRestriction.aspx")
        Assert.Contains("Licence restriction", browser.Page)
    End Sub
End Class
