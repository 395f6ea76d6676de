Option Strict On
Option Explicit On

Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class versaeditcolourpalette
    Inherits System.Web.UI.Page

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
    ''' Mode is read only on the first request; on postback the hidden field keeps its posted value.
    ''' A missing or non-numeric mode falls back to "1".
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            If IsNumeric(Request.QueryString("mode")) Then
                hdnMode.Value = Request.QueryString("mode")
            Else
                hdnMode.Value = "1"
            End If
        End If
        ' Runs on every request, including postbacks, so binding expressions are evaluated each
        ' time.
        Page.DataBind()
    End Sub
End Class
