Option Strict On
Option Explicit On


Partial Public Class type_ahead_contacts
     Inherits System.Web.Services.WebService
End Class
