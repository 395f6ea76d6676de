Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class EncryptDecrypt
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Both buttons use this key, so text can only be decrypted by the same key that encrypted it.
    ''' </summary>
    Dim strPrivateKey As String = "YOUR_PRIVATE_KEY"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' The box's text is replaced with Base64 ciphertext, so clicking Decrypt next restores the
    ''' original; empty input is left alone.
    ''' </summary>
    Protected Sub btnEncrypt_Click(sender As Object, e As EventArgs) Handles btnEncrypt.Click
        If txtInput.Text <> "" Then
            txtInput.Text = EncryptionHelper.Encrypt(txtInput.Text, strPrivateKey)
        End If
    End Sub

    Protected Sub btnDecrypt_Click(sender As Object, e As EventArgs) Handles btnDecrypt.Click
        If txtInput.Text <> "" Then
            ' Errors from bad input are not caught here and reach the page.
            txtInput.Text = EncryptionHelper.Decrypt(txtInput.Text, strPrivateKey)
        End If
    End Sub

End Class
