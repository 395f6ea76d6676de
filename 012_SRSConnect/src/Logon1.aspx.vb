' Signs a user in to the portal by one of three routes: the Windows identity when the validation
' mode is Standard, a remember-me cookie, or a username and password posted back from the form.
' Each route calls ClientSecurityTools.CheckUser and treats a non-empty returned e-mail as
' success. On success it optionally looks up an alias e-mail, stores the user with SetUserSession
' and redirects. A ReqURL query value becomes the redirect target only when IsLocalRedirect
' accepts it. A postback can instead ask for a password reminder, flagged through the hidden
' hdnReminder field, which is reset to 0 at the end of every load.
Imports AlreRen.belroLor.Library
Imports AlreRen.versaMenuDN4
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports AlreRen.belroLor.CDSystem
Imports AlreRen.belroLor.Security

Public Class Logon1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Read from the "DSN" connection string each time the page is created, and handed to both
    ''' security helpers in Page_Load before any lookup; if that entry is absent, reading
    ''' ConnectionString from Nothing throws while the page is being constructed.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    Dim strAppTitle As String = String.Empty
    Dim strClientDomain As String = String.Empty
    ''' <summary>
    ''' Shared by every sign-in route; after a failed CheckUser, Page_Load reads its ErrorCode and
    ''' ErrorMessage to choose between showing a message and redirecting.
    ''' </summary>
    Dim oClientSecurityTools As New ClientSecurityTools
    Public oClientDetails As New ClientDetails
    ''' <summary>
    ''' Public, unlike the settings fields above it, so the page markup can reach it.
    ''' </summary>
    Public oPortalGlobalSettings As New PortalGlobalSettings

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Assembly Information"
    Public ReadOnly Property AsmName() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Name.ToString
        End Get
    End Property
    Public ReadOnly Property AsmFQName() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.FullName.ToString
        End Get
    End Property
    Public ReadOnly Property CodeBase() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.CodeBase
        End Get
    End Property
    Public ReadOnly Property Copyright() As String
        Get
            Dim attrType As System.Type = GetType(System.Reflection.AssemblyCopyrightAttribute)
            Return CType(System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(attrType, False)(0), System.Reflection.AssemblyCopyrightAttribute).Copyright
        End Get
    End Property
    Public ReadOnly Property Company() As String
        Get
            Dim attrType As System.Type = GetType(System.Reflection.AssemblyCompanyAttribute)
            Return CType(System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(attrType, False)(0), System.Reflection.AssemblyCompanyAttribute).Company
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Dim attrType As System.Type = GetType(System.Reflection.AssemblyDescriptionAttribute)
            Return CType(System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(attrType, False)(0), System.Reflection.AssemblyDescriptionAttribute).Description
        End Get
    End Property
    Public ReadOnly Property Product() As String
        Get
            Dim attrType As System.Type = GetType(System.Reflection.AssemblyProductAttribute)
            Return CType(System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(attrType, False)(0), System.Reflection.AssemblyProductAttribute).Product
        End Get
    End Property
    Public ReadOnly Property ProductTitle() As String
        Get
            Dim attrType As System.Type = GetType(System.Reflection.AssemblyTitleAttribute)
            Return CType(System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(attrType, False)(0), System.Reflection.AssemblyTitleAttribute).Title
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            ' Gives the assembly version in its four-part major.minor.build.revision form.
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
        End Get
    End Property
#End Region

    Public Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim strRURL As String = String.Empty
        ' These locals start empty and are passed to CheckUser, then handed to SetUserSession, so
        ' the session gets whatever they hold after the check.
        Dim intSystemUserID As Integer = -1
        Dim strCompanyID As String = String.Empty
        Dim strContactID As String = String.Empty
        Dim strUsername As String = String.Empty
        Dim strLogonUsername As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim strEmail As String = String.Empty
        Dim strAliasEmail As String = String.Empty
        Dim strUserFirstName As String = String.Empty
        Dim strUserLastName As String = String.Empty
        Dim blnCanManageProfile As Boolean = False
        Dim strTimezone As String = String.Empty
        Dim strCulture As String = String.Empty
        Dim iClientValidationMode As Integer = 0
        Dim blnReminder As Boolean = False

        strAppTitle = oPortalGlobalSettings.AppTitle
        strClientDomain = oPortalGlobalSettings.ClientDomain

        oClientSecurityTools.ConnectionString = strConnect
        oClientDetails.ConnectionString = strConnect

        iClientValidationMode = oPortalGlobalSettings.ClientValidationMode

        blnCanManageProfile = oPortalGlobalSettings.CanManageProfile

        ' Only Standard mode takes the Windows identity; in any other mode strUsername stays empty
        ' and the page uses the cookie or form route instead.
        If iClientValidationMode = ValidationMode.Standard Then
            strUsername = User.Identity.Name
            ' Keeps the text after the first backslash: for "DOMAIN\jsmith" InStr gives 7, so Mid
            ' takes 13 - 7 = 6 characters from position 8, giving "jsmith"; with no backslash
            ' InStr is 0 and the whole name is kept.
            If oPortalGlobalSettings.RemoveDomainFromUsername = True Then
                'WE NEED TO MODIFY THE USER STRING IN CASE IT HAS MACHINE/DOMAIN_NAME ON...WE DON'T WANT THAT PART READ OUT
                strUsername = Mid(strUsername, (InStr(strUsername, "\") + 1), Len(strUsername) - InStr(strUsername, "\"))
            End If
        End If

        strRURL = Request.QueryString("ReqURL")
        If strRURL <> "" Then
            strRURL = Server.UrlDecode(strRURL)
            ' Query separators travel as semicolons inside ReqURL, so "page.aspx?a=1;b=2" becomes
            ' "page.aspx?a=1&b=2" before it is checked.
            strRURL = Replace(strRURL, ";", "&")
            ' The check runs on the decoded, rewritten string, which is exactly the one later
            ' passed to Response.Redirect.
            If Not IsLocalRedirect(strRURL) Then
                strRURL = ""
            End If
        Else
            strRURL = ""
        End If

        ' The reminder link is shown only when a reminder query is configured.
        If oPortalGlobalSettings.ClientReminderQuery.Trim() = "" Then
            trReminderLink.Visible = False
        Else
            trReminderLink.Visible = True
        End If

        ltPageTitle.Text = strAppTitle
        ' Cleared on every request so that a message from an earlier attempt does not stay on the
        ' page.
        lblLabel1.Text = ""

        If Not IsPostBack Then
            ' Non-empty only on the Standard-mode route set up above.
            If strUsername <> "" Then
                'INTEGRATED SECURITY
                strEmail = oClientSecurityTools.CheckUser(iClientValidationMode, _
                oPortalGlobalSettings.ClientValidationConnectionString, oPortalGlobalSettings.ClientValidationQuery, strCompanyID, _
                strContactID, intSystemUserID, strUsername, "", strUserFirstName, strUserLastName, _
                oPortalGlobalSettings.ClientValidationVersaCRM, blnCanManageProfile, strClientDomain, strTimezone, strCulture, False)

                ' A non-empty e-mail address from CheckUser means the user was found. The session must be
                ' set before Response.Redirect, because Redirect ends the response and nothing
                ' after it runs.
                If strEmail <> "" Then
                    ' Without an alias query, strAliasEmail stays empty and is stored that way.
                    If oPortalGlobalSettings.ClientAliasEmailQuery <> "" Then
                        'GET EMAILS
                        strAliasEmail = oClientSecurityTools.GetAliasEmail(strUsername, oPortalGlobalSettings.ClientValidationConnectionString, oPortalGlobalSettings.ClientAliasEmailQuery)
                    End If

                    ' The tenth argument is False here, True on the cookie route and the Remember
                    ' checkbox value on the form route.
                    oClientSecurityTools.SetUserSession(strCompanyID, strContactID, intSystemUserID, strUsername, _
                        strUserFirstName, strUserLastName, strEmail, strAliasEmail, blnCanManageProfile, False, strTimezone, strCulture)

                    If strRURL <> "" Then
                        Response.Redirect(strRURL)
                    Else
                        Response.Redirect("portalmain.aspx")
                    End If
                Else
                    'NO USER FOUND
                    If oClientSecurityTools.ErrorCode = -999 Then
                        ' Error code -999 keeps the user on this page with the message; any other
                        ' failure goes to denied.aspx.
                        lblLabel1.Text = oClientSecurityTools.ErrorMessage
                    Else
                        Response.Redirect("denied.aspx")
                    End If
                End If
            Else
                'OTHER SECURITY
                'Check for cookie for Remember Me to determine whether to log them on or whether to show login page
                Dim remember As Boolean = False
                Dim username_authenticated As String = String.Empty
                ' Nothing when the browser sent no such cookie; it is passed to CheckForRememberMe
                ' as it is.
                Dim cok As HttpCookie = Request.Cookies("versaPortal")
                ' A True result means username_authenticated now holds the remembered logon name,
                ' which is then validated again with an empty password.
                remember = oClientSecurityTools.CheckForRememberMe(cok, username_authenticated)
                cok = Nothing

                If remember = True Then
                    strLogonUsername = username_authenticated
                    strEmail = oClientSecurityTools.CheckUser(ValidationMode.StandardAndCookies, _
                               oPortalGlobalSettings.ClientValidationConnectionString, oPortalGlobalSettings.ClientValidationQuery, strCompanyID, _
                               strContactID, intSystemUserID, strLogonUsername, "", strUserFirstName, strUserLastName, _
                               oPortalGlobalSettings.ClientValidationVersaCRM, blnCanManageProfile, strClientDomain, strTimezone, strCulture, remember)

                    If strEmail <> "" Then
                        If oPortalGlobalSettings.ClientAliasEmailQuery <> "" Then
                            'GET EMAILS
                            strAliasEmail = oClientSecurityTools.GetAliasEmail(strLogonUsername, oPortalGlobalSettings.ClientValidationConnectionString, oPortalGlobalSettings.ClientAliasEmailQuery)
                        End If

                        oClientSecurityTools.SetUserSession(strCompanyID, strContactID, intSystemUserID, strLogonUsername, _
                            strUserFirstName, strUserLastName, strEmail, strAliasEmail, blnCanManageProfile, True, strTimezone, strCulture)

                        ' Keeping remember True stops the block below from setting up the login
                        ' form for a user already signed in by cookie.
                        remember = True

                        If strRURL <> "" Then
                            ' With a local return URL the page issues the non-persistent forms
                            ' ticket itself and redirects there; otherwise RedirectFromLoginPage
                            ' issues the ticket and sends the user to the forms-authentication
                            ' return or default page.
                            System.Web.Security.FormsAuthentication.SetAuthCookie(strLogonUsername, False)
                            Response.Redirect(strRURL)
                        Else
                            System.Web.Security.FormsAuthentication.RedirectFromLoginPage(strLogonUsername, False)
                        End If
                    Else
                        'VERIFICATION GOT CANCELED
                        remember = False
                    End If
                End If

                If remember = False Then
                    ' The query string can prefill the form; the password goes into a hidden field
                    ' rather than the password box.
                    strLogonUsername = Request.QueryString("username")
                    strPassword = Request.QueryString("password")

                    txtUsername.Text = strLogonUsername
                    hdnPassword.Value = strPassword
                    txtPassword.Attributes.Add("onkeypress", "return Check_Keys();")

                    ' With both values present the page submits itself through cmdSubmit as soon
                    ' as it loads; otherwise initialise runs.
                    If strLogonUsername <> "" And strPassword <> "" Then
                        'AUTO LOGIN PORTAL 3.0 MODULE
                        pgBody.Attributes.Add("onload", "window.focus();cmdSubmit();")
                    Else
                        pgBody.Attributes.Add("onload", "initialise();")
                    End If
                End If
            End If
        Else
            'THE PAGE IS POSTING BACK...CHECK WHAT KIND OF POSTBACK THIS IS
            If IsNumeric(hdnReminder.Value) Then
                ' IsNumeric guards the conversion, so a value such as "abc" is ignored and only
                ' "1" marks a reminder request.
                If CType(hdnReminder.Value, Integer) = 1 Then
                    blnReminder = True
                End If
            End If


            ' A reminder postback sends the reminder for txtEmail and attempts no sign-in.
            If blnReminder = True Then
                lblLabel1.Text = ""
                oClientSecurityTools.PasswordReminder(oPortalGlobalSettings.ClientValidationVersaCRM, txtEmail.Text, _
                    oPortalGlobalSettings.ClientValidationConnectionString, oPortalGlobalSettings.ClientReminderQuery, _
                    oPortalGlobalSettings.ClientValidationQuery, oPortalGlobalSettings.PasswordReminderTemplateID, _
                    oPortalGlobalSettings.MailServer, oPortalGlobalSettings.SMTPPort, oPortalGlobalSettings.MailFrom)
            Else
                ' Posted credentials are always checked in StandardAndCookies mode, whatever mode
                ' is configured.
                strLogonUsername = txtUsername.Text
                strPassword = txtPassword.Text
                strEmail = oClientSecurityTools.CheckUser(ValidationMode.StandardAndCookies, _
                    oPortalGlobalSettings.ClientValidationConnectionString, oPortalGlobalSettings.ClientValidationQuery, strCompanyID, _
                    strContactID, intSystemUserID, strLogonUsername, strPassword, strUserFirstName, strUserLastName, _
                    oPortalGlobalSettings.ClientValidationVersaCRM, blnCanManageProfile, strClientDomain, strTimezone, strCulture, False)

                If strEmail <> "" Then
                    If oPortalGlobalSettings.ClientAliasEmailQuery <> "" Then
                        'GET EMAILS
                        strAliasEmail = oClientSecurityTools.GetAliasEmail(strLogonUsername, oPortalGlobalSettings.ClientValidationConnectionString, oPortalGlobalSettings.ClientAliasEmailQuery)
                    End If

                    ' On this route the Remember checkbox decides whether the session is marked
                    ' for remember-me.
                    oClientSecurityTools.SetUserSession(strCompanyID, strContactID, intSystemUserID, strLogonUsername, _
                        strUserFirstName, strUserLastName, strEmail, strAliasEmail, blnCanManageProfile, cboxRemember.Checked, strTimezone, strCulture)

                    If strRURL <> "" Then
                        System.Web.Security.FormsAuthentication.SetAuthCookie(txtUsername.Text, False)
                        Response.Redirect(strRURL)
                    Else
                        System.Web.Security.FormsAuthentication.RedirectFromLoginPage(txtUsername.Text, False)
                    End If
                Else
                    ' Only error code -1002 shows a message; other failures leave the label empty
                    ' because it was cleared above.
                    If oClientSecurityTools.ErrorCode = -1002 Then
                        lblLabel1.Text = oClientSecurityTools.ErrorMessage
                    End If
                End If

                pgBody.Attributes.Add("onload", "window.focus();")
            End If
        End If

        ' Reset so that the next postback counts as a login unless the field is set to 1 again
        ' first.
        hdnReminder.Value = "0"
        ' Runs the page's data-binding expressions once all control values for this request are
        ' set.
        Page.DataBind()

    End Sub

    ''' <summary>
    ''' Accepts a redirect target only if it stays on this site; any string that fails a check below
    ''' returns False and is dropped by Page_Load.
    ''' </summary>
    Private Function IsLocalRedirect(ByVal url As String) As Boolean
        If String.IsNullOrEmpty(url) Then Return False
        For Each c As Char In url
            ' Control characters and backslashes are refused outright, before any parsing.
            If Char.IsControl(c) OrElse c = "\"c Then Return False
        Next
        ' A leading "//" would name another host while having no scheme, so it is refused.
        If url.StartsWith("//") Then Return False
        Dim target As Uri = Nothing
        If Uri.TryCreate(url, UriKind.Absolute, target) Then
            Return (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) AndAlso _
                String.Equals(target.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase)
        End If
        ' Relative paths: a colon before any / ? or # would read as a scheme and is refused;
        ' "reports/view.aspx?t=1:2" passes because '/' at index 7 comes before the colon, and
        ' "portalmain.aspx?id=1" has no colon at all.
        Dim iColon As Integer = url.IndexOf(":"c)
        Dim iDelim As Integer = url.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        Return iColon < 0 OrElse (iDelim >= 0 AndAlso iDelim < iColon)
    End Function

End Class
