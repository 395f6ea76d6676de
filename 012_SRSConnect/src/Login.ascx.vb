''' <summary>
''' Runs the portal login form. A login click validates the username and password through
''' ClientSecurityTools, passes the returned user details to SetUserSession and redirects to
''' PortalMain. A reminder click asks the same tools to send a password reminder. Both handlers
''' reset the shared ErrorCode field, then hand it and the tools' ErrorMessage to
''' SystemWebTools.ShowSystemMessage on the parent control. Every setting comes from the
''' PortalGlobalSettings instance created with the control.
''' </summary>
Public Class Login
    Inherits System.Web.UI.UserControl
    Public oPortalGlobalSettings As New PortalGlobalSettings
    Dim oClientSecurityTools As New ClientSecurityTools
    Dim ErrorCode As Integer = 0

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Load fires before control click events on each request, so the tools already hold the
        ' connection string when either handler calls them.
        oClientSecurityTools.ConnectionString = oPortalGlobalSettings.ConnectionString

        ' This check runs on postbacks too, so the signup block follows the current AllowSignup
        ' setting on every request.
        If Not oPortalGlobalSettings.AllowSignup Then
            divAllowSignup.Visible = False
        End If

        If Not Page.IsPostBack Then
            txtUsername.Focus()
        End If

    End Sub

    Sub btnLogin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        ' These start empty, with the user id at -1. This method hands them from CheckUser on to
        ' SetUserSession and never sets them itself.
        Dim SystemUserID As Integer = -1
        Dim EmailAddress As String = String.Empty
        Dim CompanyID As String = String.Empty
        Dim ContactID As String = String.Empty
        Dim UserName As String = String.Empty
        Dim Password As String = String.Empty
        Dim FirstName As String = String.Empty
        Dim LastName As String = String.Empty
        Dim Timezone As String = String.Empty
        Dim aliasemail As String = String.Empty
        Dim Culture As String = String.Empty

        ' Each handler clears ErrorCode and the label first, so the message shown reflects only
        ' this click.
        ErrorCode = 0
        lblErrorMessage.Text = ""

        'Check if credentials Is valid.
        UserName = txtUsername.Text
        Password = txtPassword.Text

        ' A blank or whitespace-only username skips the lookup and reports -1007, the same code
        ' the reminder handler uses for a blank address.
        If Not UserName.Trim = String.Empty Then
            EmailAddress = oClientSecurityTools.CheckUser(ValidationMode.StandardAndCookies,
                                                        oPortalGlobalSettings.ClientValidationConnectionString,
                                                        oPortalGlobalSettings.ClientValidationQuery,
                                                        CompanyID,
                                                        ContactID,
                                                        SystemUserID,
                                                        UserName,
                                                        Password,
                                                        FirstName,
                                                        LastName,
                                                        oPortalGlobalSettings.ClientValidationVersaCRM,
                                                        oPortalGlobalSettings.CanManageProfile,
                                                        "",
                                                        Timezone,
                                                        Culture,
                                                        False
                                                        )
            ' A non-empty e-mail address is the only success signal; on failure the reason is read
            ' from the tools' ErrorCode.
            If Not EmailAddress = "" Then
                ' The alias lookup runs only when an alias query is configured; otherwise
                ' SetUserSession receives an empty alias.
                If Not oPortalGlobalSettings.ClientAliasEmailQuery = "" Then
                    aliasemail = oClientSecurityTools.GetAliasEmail(UserName,
                                                                    oPortalGlobalSettings.ClientValidationConnectionString,
                                                                    oPortalGlobalSettings.ClientAliasEmailQuery)
                End If

                ' The Remember checkbox state is forwarded here. The password is not passed to
                ' this call.
                oClientSecurityTools.SetUserSession(CompanyID,
                                            ContactID,
                                            SystemUserID,
                                            UserName,
                                            FirstName,
                                            LastName,
                                            EmailAddress,
                                            aliasemail,
                                            oPortalGlobalSettings.CanManageProfile,
                                            cboxRemember.Checked,
                                            Timezone,
                                            Culture)

                ' EnableDashboard only chooses which pagemode PortalMain opens with. The
                ' one-argument Response.Redirect ends the response, so the message call below is
                ' reached only on the failure paths.
                If oPortalGlobalSettings.EnableDashboard Then
                    Response.Redirect("PortalMain.aspx?pagemode=10")
                Else
                    Response.Redirect("PortalMain.aspx?pagemode=1")
                End If
            Else
                ErrorCode = oClientSecurityTools.ErrorCode
            End If
        Else
            ErrorCode = -1007
        End If

        ' On failure this passes either the tools' code or -1007, together with the tools'
        ' ErrorMessage.
        SystemWebTools.ShowSystemMessage(Parent, ErrorCode, oClientSecurityTools.ErrorMessage)

    End Sub

    Sub btnReminder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReminder.Click
        Dim ReminderEmailAddress As String = String.Empty

        ErrorCode = 0
        lblErrorMessage.Text = ""

        ReminderEmailAddress = txtReminderEmail.Text

        If Not ReminderEmailAddress.Trim = String.Empty Then
            oClientSecurityTools.PasswordReminder(oPortalGlobalSettings.ClientValidationVersaCRM,
                                                  ReminderEmailAddress,
                                                  oPortalGlobalSettings.ClientValidationConnectionString,
                                                  oPortalGlobalSettings.ClientReminderQuery,
                                                  oPortalGlobalSettings.ClientValidationQuery,
                                                  oPortalGlobalSettings.PasswordReminderTemplateID,
                                                  oPortalGlobalSettings.MailServer,
                                                  oPortalGlobalSettings.SMTPPort,
                                                  oPortalGlobalSettings.MailFrom)
            ' The reminder's outcome is read only from the tools' ErrorCode after the call. The
            ' code is passed on even when it is 0.
            ErrorCode = oClientSecurityTools.ErrorCode
        Else
            ErrorCode = -1007
        End If

        SystemWebTools.ShowSystemMessage(Parent, ErrorCode, oClientSecurityTools.ErrorMessage)
    End Sub

    ''' <summary>
    ''' Read-only pass-through of the configured company name.
    ''' </summary>
    Public ReadOnly Property CompanyName As String
        Get
            Return oPortalGlobalSettings.CompanyName
        End Get

    End Property

End Class
