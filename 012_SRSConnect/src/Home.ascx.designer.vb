Option Strict On
Option Explicit On

Partial Public Class Home

    '''<summary>
    '''ltrWelcomeText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ltrWelcomeText As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ltrLoginText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ltrLoginText As Global.System.Web.UI.WebControls.Literal
End Class
