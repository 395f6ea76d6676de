''' <summary>
''' quasaTor's string cleansers: those of the library's utils1 (HTMLToPlainText).
''' </summary>
Public Class quasaTorUtils
    Inherits AlreRen.belroLor.Library.utils1
End Class
