''' <summary>
''' Example page for the captcha control: keys the captcha's cached answer to this session and
''' checks the typed answer on postback, before the control draws a new image.
''' </summary>
Public Class CaptchaExample
    Inherits System.Web.UI.Page

    Protected WithEvents Captcha1 As Captcha
    Protected WithEvents txtAnswer As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnCheck As System.Web.UI.WebControls.Button
    Protected WithEvents lblCaptchaMessage As System.Web.UI.WebControls.Label

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If IsNothing(Session("vCaptcha")) Then
            Session("vCaptcha") = Session.SessionID
        End If

        If Page.IsPostBack And Request.Form("hdnCaptchaAction") = "" Then
            If String.Compare(CStr(Context.Cache(CStr(Session("vCaptcha")))), txtAnswer.Text.Trim, True) = 0 Then
                lblCaptchaMessage.Text = "Correct."
            Else
                lblCaptchaMessage.Text = "Wrong answer, please try again."
            End If
            txtAnswer.Text = ""
        End If
    End Sub

End Class
