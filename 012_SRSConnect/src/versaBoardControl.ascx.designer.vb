Option Strict On
Option Explicit On

Partial Public Class versaBoardControl 

    '''<summary>
    '''versaBoardContainer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents versaBoardContainer As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''versaBoardTools1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents versaBoardTools1 As Global.SRSConnect.versaBoardTools

    '''<summary>
    '''lstAvailableBoards control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstAvailableBoards As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''versaBoard control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents versaBoard As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
