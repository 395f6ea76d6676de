' Fills the home control's welcome and login literals on the first request only. Configured text
' from PortalGlobalSettings is used when it is set, and built-in HTML is used otherwise. The login
' prompt shows only when the client security check fails.
Option Explicit On

Public Class Home
    Inherits System.Web.UI.UserControl
    Public oPortalGlobalSettings As New PortalGlobalSettings
    Dim oClientSecurityCheck As New ClientSecurityTools

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim bLoggedIn As Boolean = False

        If oClientSecurityCheck.RunCheck() Then
            bLoggedIn = True
        End If

        ' Postbacks skip this block, so neither literal is reassigned after the first load.
        If Not Page.IsPostBack Then
            If oPortalGlobalSettings.WelcomeNote <> "" Then
                ltrWelcomeText.Text = oPortalGlobalSettings.WelcomeNote
            Else
                ' With no WelcomeNote, CompanyName and MailTo are joined into the markup, and
                ' MailTo appears both as the mailto target and as the link text.
                ltrWelcomeText.Text = "<h1><br />" &
                    "Welcome to " & oPortalGlobalSettings.CompanyName & "</h1>" &
                    "<p>Stay updated With important announcements, Get answers To common issues And retrieve important documents.</p>" &
                    "<p>Submit a request Or send an email To <a href=""mailto:" & oPortalGlobalSettings.MailTo & """>" & oPortalGlobalSettings.MailTo & "</a></p>"
            End If

            If Not bLoggedIn Then
                ltrLoginText.Visible = True
                ' An empty HomeLoginNote selects a default link to the login page, labelled with
                ' the calls and tasks resource strings.
                If oPortalGlobalSettings.HomeLoginNote <> "" Then
                    ltrLoginText.Text = oPortalGlobalSettings.HomeLoginNote
                Else
                    ltrLoginText.Text = "<br /><br />" &
                                    "<p><a href=""PortalMain.aspx?pagemode=-100"">Login to the portal</a> to gain access to your " & Resources.Resource._Calls & " / " & Resources.Resource._Tasks & " you have raised.</p>"
                End If
            Else
                ltrLoginText.Visible = False
            End If
        End If
    End Sub
End Class
