Public Class ModalForm
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public strPageTitle As String               ' Page Title
    Public strFormURL As String                 ' Lives URL
    Public strWindowWidth As String = "100%"    ' Width of window
    Public strWindowHeight As String = "100%"   ' Height of window

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            '-- Get Lives URL
            If Not Request.QueryString("FormURL") = "" Then
                ' A FormURL that fails the check leaves strFormURL as Nothing.
                If IsWebAddress(Request.QueryString("FormURL")) Then
                    strFormURL = Server.HtmlEncode(Request.QueryString("FormURL"))
                End If
            End If
            '-- Get Title of Form
            If Not Request.QueryString("PageTitle") = "" Then
                strPageTitle = Server.HtmlEncode(Request.QueryString("PageTitle"))
            End If
            '-- Get Width of Window
            If Not Request.QueryString("Width") = "" Then
                strWindowWidth = Server.HtmlEncode(Request.QueryString("Width"))
            End If
            '-- Get Height of Window
            If Not Request.QueryString("Height") = "" Then
                strWindowHeight = Server.HtmlEncode(Request.QueryString("Height"))
            End If
        End If

        ' DataBind also runs on postbacks, when the fields were not set and hold Nothing or
        ' "100%".
        Page.EnableViewState = False
        Page.DataBind()
    End Sub

    ''' <summary>
    ''' Accepts absolute http or https addresses, or relative ones whose first colon comes after a
    ''' '/', '?' or '#'. Anything with a control character fails. Example: "list.aspx?t=1:2" passes,
    ''' "x:y" does not.
    ''' </summary>
    Private Shared Function IsWebAddress(ByVal strURL As String) As Boolean
        Dim objUri As Uri = Nothing
        ' Callers pass a non-empty value; Nothing here would throw.
        Dim strValue As String = strURL.Trim()
        Dim chrSeparators() As Char = New Char() {"/"c, "?"c, "#"c}
        Dim intColon As Integer
        Dim intSeparator As Integer

        For Each chrValue As Char In strValue
            If Char.IsControl(chrValue) Then Return False
        Next
        If Not Uri.TryCreate(strValue, UriKind.RelativeOrAbsolute, objUri) Then Return False
        If objUri.IsAbsoluteUri Then
            Return objUri.Scheme = Uri.UriSchemeHttp OrElse objUri.Scheme = Uri.UriSchemeHttps
        End If
        intColon = strValue.IndexOf(":"c)
        intSeparator = strValue.IndexOfAny(chrSeparators)
        Return intColon < 0 OrElse (intSeparator >= 0 AndAlso intSeparator < intColon)
    End Function

End Class
