' A date picker page that redirects to denied.aspx unless a client security check passes, then
' seeds a calendar and time box from query-string values on first load. The target field name and
' date mode are kept in hidden fields so they hold across postbacks. Picking a day formats the
' date through the client's date-format tools and the time by region, and stores both in public
' fields. It then adds a call to update() and data-binds the page.
Imports System.Web.UI.WebControls
Public Class versafctcalendar
    Inherits System.Web.UI.Page
    Public strSelectedDate As String
    Public strSelectedTime As String
    Dim strConnect As String = System.Configuration.ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    Public oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings
    ''' <summary>
    ''' Created only when the security check passes; Check_Selection relies on it being set.
    ''' </summary>
    Dim oDateFormat As AlreRen.belroLor.Library.DateFormatTools
    Dim oClientSecurityCheck As New ClientSecurityTools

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strClientID As String = String.Empty
        Dim strUsername As String = String.Empty
        oClientSecurityCheck.ConnectionString = strConnect
        ' Response.Redirect ends the response by default, so the page code below runs only for
        ' clients that pass.
        If oClientSecurityCheck.RunCheck Then
            strClientID = DirectCast(Session("SYSTEM_USER"), ClientDetails).ClientID
            strUsername = DirectCast(Session("SYSTEM_USER"), ClientDetails).Username
            oDateFormat = New AlreRen.belroLor.Library.DateFormatTools(strConnect, strClientID)
            oDateFormat.Region = oPortalGlobalSettings.Region
        Else
            Response.Redirect("denied.aspx")
        End If
        ' Put user code to initialize the page here
        If Not Page.IsPostBack Then
            If Request.QueryString("dfield") <> "" Then
                hdnUpdateField.Value = Request.QueryString("dfield")
            End If

            If IsNumeric(Request.QueryString("dmode")) Then
                hdnDateMode.Value = Request.QueryString("dmode")
            End If

            ' An unparseable or missing cdtime falls back to the current date and time.
            If IsDate(Request.QueryString("cdtime")) Then
                Calendar1.SelectedDate = CDate(Request.QueryString("cdtime"))
                TimeBox1.SetFormTime(CDate(Request.QueryString("cdtime")))
            Else
                Calendar1.SelectedDate = Now
                TimeBox1.SetFormTime(Now)
            End If
        End If

        ' Reads the hidden field rather than the query string, so date-only mode 1 still applies
        ' on postbacks.
        If IsNumeric(hdnDateMode.Value) Then
            If CInt(hdnDateMode.Value) = 1 Then
                'hide the time box
                trTime.Visible = False
            End If
        End If

        lblToday.ForeColor = Drawing.Color.Red
        lblToday.Text = CStr(Calendar1.TodaysDate)
    End Sub

    Sub Check_Selection(ByVal sender As Object, ByVal e As EventArgs) Handles Calendar1.SelectionChanged
        strSelectedDate = oDateFormat.DisplayShortFormat(CDate(Format(Calendar1.SelectedDate, "yyyy/MM/dd HH:mm:ss")), True)

        Try
            If IsDate(TimeBox1.Time) Then
                ' The time format follows oGlobalSettings.Region, not the portal region used for
                ' dates: a negative region gives 24-hour "14:30", otherwise 12-hour "02:30 PM".
                If oGlobalSettings.Region < 0 Then
                    strSelectedTime = Format(TimeBox1.Time, "HH:mm")
                Else
                    strSelectedTime = Format(TimeBox1.Time, "hh:mm tt")
                End If

                If IsNumeric(hdnDateMode.Value) Then
                    If CInt(hdnDateMode.Value) = 1 Then
                        'hide the time value
                        strSelectedTime = ""
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        ' The script block is added after the page's existing controls, so update() runs once the
        ' selected values have been rendered.
        Dim js As New System.Web.UI.WebControls.Literal
        js.Text = "<script>update();</script>"
        Page.Controls.Add(js)
        Page.DataBind()
    End Sub
End Class
