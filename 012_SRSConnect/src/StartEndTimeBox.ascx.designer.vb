Option Strict On
Option Explicit On


Partial Public Class StartEndTimeBox

    '''<summary>
    '''trLabelsTop control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trLabelsTop As Global.System.Web.UI.HtmlControls.HtmlTableRow

    Protected WithEvents lblHStart As System.Web.UI.WebControls.Label

    Protected WithEvents lblHEnd As System.Web.UI.WebControls.Label

    Protected WithEvents txtHH As System.Web.UI.WebControls.TextBox

    Protected WithEvents txtMM As System.Web.UI.WebControls.TextBox

    Protected WithEvents dropAP As System.Web.UI.WebControls.DropDownList

    Protected WithEvents tBoxStartTime As TimeBoxes

    Protected WithEvents tBoxEndTime As TimeBoxes

    Protected WithEvents StartEndValSummary As System.Web.UI.WebControls.ValidationSummary

    Protected WithEvents CustomValidator1 As System.Web.UI.WebControls.CustomValidator
End Class
