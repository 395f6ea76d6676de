' Serves four MVC actions, each returning its same-named default view; About and Contact also pass
' a fixed Message through ViewData.
Imports System.Web.Mvc

Public Class HomeController
    Inherits Controller

    Function Index() As ActionResult
        Return View()
    End Function

    Function About() As ActionResult
        ViewData("Message") = "Your application description page."
        Return View()
    End Function

    Function Contact() As ActionResult
        ViewData("Message") = "Your contact page."
        Return View()
    End Function

    Function Main() As ActionResult
        Return View()
    End Function
End Class
