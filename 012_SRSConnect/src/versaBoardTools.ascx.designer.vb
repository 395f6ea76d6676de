Option Strict On
Option Explicit On

Partial Public Class versaBoardTools
End Class
