Option Strict On
Option Explicit On

Partial Public Class versaBoardSettings
End Class
