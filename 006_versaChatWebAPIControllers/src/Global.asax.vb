Imports System.Web.Http

Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' The chat client calls api/versaChatService/<action>
        GlobalConfiguration.Configure(Sub(config) config.Routes.MapHttpRoute("ChatApi", "api/{controller}/{action}"))
    End Sub

End Class
