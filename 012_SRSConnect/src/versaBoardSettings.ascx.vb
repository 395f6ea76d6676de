''' <summary>
''' User control whose load handler is empty, so it adds no code-behind logic.
''' </summary>
Public Class versaBoardSettings
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
