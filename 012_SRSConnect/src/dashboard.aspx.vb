''' <summary>
''' Shows the error that is pending on the server for this request as an HTML table. Page_Load reads
''' that error and takes its innermost exception. It HTML-encodes that exception's source, message
''' and stack trace and puts them into table rows. It stores the markup in a private field, which
''' the read-only SystemError property returns. Page.DataBind then runs last, so binding expressions
''' in the page's markup read the finished table.
''' </summary>
Public Class SystemError
    Inherits System.Web.UI.Page

    Public oPortalGlobalSettings As New PortalGlobalSettings

    Private strSystemError As String
    Public ReadOnly Property SystemError() As String
        Get
            SystemError = strSystemError
        End Get
    End Property


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oException As New Exception
        ' GetBaseException is used below so that the innermost exception is shown rather than any
        ' exception that wraps it.
        oException = Server.GetLastError()

        Dim sError As String = String.Empty

        ' Each value goes through HtmlEncode, so angle brackets or ampersands in a message or
        ' stack trace show as text rather than being read as markup. The last row has three empty
        ' cells 20, 60 and 100% wide, which fix the column widths for the rows above it.
        sError = "<table border=""0"" cellpadding=""6"" cellspacing=""0"" border=""0"" class=""style1"">" & _
                 "<tr>" & _
                 "<td align=""left"" valign=""top"" colspan=""3""><b>Source: </b></td>" & _
                 "</tr>" & _
                 "<tr>" & _
                 "<td align=""left"" valign=""top"" width=""20"" nowrap=""nowrap"">&nbsp;</td>" & _
                 "<td align=""left"" valign=""top"" colspan=""2"">" & Server.HtmlEncode(oException.GetBaseException.Source) & "</td>" & _
                 "</tr>" & _
                 "<tr>" & _
                 "<td align=""left"" valign=""top"" colspan=""3""><b>Message: </b></td>" & _
                 "</tr>" & _
                 "<tr>" & _
                 "<td align=""left"" valign=""top"" width=""20"" nowrap=""nowrap"">&nbsp;</td>" & _
                 "<td align=""left"" valign=""top"" colspan=""2"">" & Server.HtmlEncode(oException.GetBaseException.Message) & "</td>" & _
                 "</tr>" & _
                 "<tr>" & _
                 "<td align=""left"" valign=""top"" colspan=""3""><b>Stack Trace: </b></td>" & _
                 "</tr>" & _
                 "<tr>" & _
                 "<td align=""left"" valign=""top"" width=""20"" nowrap=""nowrap"">&nbsp;</td>" & _
                 "<td align=""left"" valign=""top"" colspan=""2"">" & Server.HtmlEncode(oException.GetBaseException.StackTrace) & "</td>" & _
                 "</tr>" & _
                 "<tr>" & _
                 "<td align=""left"" valign=""top"" width=""20"" nowrap=""nowrap"">&nbsp;</td>" & _
                 "<td align=""left"" valign=""top"" width=""60"" nowrap=""nowrap"">&nbsp;</td>" & _
                 "<td align=""left"" valign=""top"" width=""100%"">&nbsp;</td>" & _
                 "</tr>" & _
                 "</table><br />"

        ' This must be set before DataBind below, or any expression bound to SystemError would
        ' read an empty value.
        strSystemError = sError

        Page.DataBind()
    End Sub

End Class
