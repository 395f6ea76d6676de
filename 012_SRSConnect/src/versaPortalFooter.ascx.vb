''' <summary>
''' Footer user control whose load handler does nothing.
''' </summary>
Public Class versaPortalFooter
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
