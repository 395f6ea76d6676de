Option Strict On
Option Explicit On

Partial Public Class versaPortalFooter
End Class
