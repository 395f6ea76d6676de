Imports System.Web.UI
''' <summary>
''' The menu as a user control (~/Controls/versaMenu/VersaMenuControl.ascx): renders the HTML that
''' versamenu builds from the menu XML in xmlDoc, for the items of the given role.
''' </summary>
Public Class versaMenuControl
    Inherits System.Web.UI.UserControl

    Public role As String = ""
    Public xmlDoc As String = ""

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        Dim oMenu As New versamenu
        oMenu.Role = role
        oMenu.MenuXML = xmlDoc
        writer.Write(oMenu.BuildMenu())
    End Sub

End Class
