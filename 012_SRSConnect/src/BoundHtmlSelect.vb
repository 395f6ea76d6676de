' Mono's HtmlSelect.OnDataBinding empties Items even when no DataSource is set, so a list that a
' page fills and then binds (Page.DataBind, lstX.DataBind) would render empty; .NET keeps the items.
' web.config maps <select runat="server"> to this class, which binds only when there is a source.
Public Class BoundHtmlSelect
    Inherits HtmlSelect

    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        If DataSource IsNot Nothing OrElse DataSourceID <> "" Then MyBase.OnDataBinding(e)
    End Sub
End Class
