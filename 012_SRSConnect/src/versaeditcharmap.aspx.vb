Option Strict On
Option Explicit On

Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class versaeditcharmap
    Inherits System.Web.Ui.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Builds 223 cells for character codes 33 to 255, 16 per row. The index passed to
    ''' cmdSelectCell and the Layer ids is the offset, so code = index + 33.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim thischar As String
        Dim chrmap As String
        Dim i As Integer
        chrmap = ""
        For i = 0 To 222
            If i Mod 16 = 0 Then
                chrmap &= "<TR>"
            End If
            ' For codes 128 to 255 Chr uses the ANSI code page, so those glyphs vary with it.
            thischar = Chr(i + 33)
            chrmap &= "<TD BGCOLOR=#FFFFFF ALIGN=CENTER VALIGN=MIDDLE WIDTH=20 HEIGHT=20 NOWRAP onmouseover=this.style.cursor='default' onclick=""cmdSelectCell(this, " & CStr(i) & ");""><DIV ID=Layer" & CStr(i) & ">" & thischar & "</DIV></TD>"
            If (i + 1) Mod 16 = 0 Then
                chrmap &= "</TR>"
            End If
        Next i
        chrmap = "<table border=""0"" cellpadding=""4"" cellspacing=""0"" width=""100%"" bgcolor=""#ffffff"" class=""datagrid"" style=""border: none 1px #ffffff; border-collapse: collapsed;"">" & chrmap & "</table>"
        ltCharacterMap.Text = chrmap
        Page.DataBind()

    End Sub

End Class
