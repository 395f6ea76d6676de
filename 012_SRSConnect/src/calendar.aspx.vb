' Code-behind for a date and time picker page. Page_Load first runs the client security check,
' then on the first request reads the field, currdate and calmode query values. It turns the date
' into day, month, year, hour, minute and an AM/PM flag, fills the hour and minute lists through
' SetHours and SetMins, and writes the values into literals for the markup. oGlobalSettings.Region
' picks a 12-hour or 24-hour clock. SetHours reads it, so it must run before Page_Load sets
' oGlobalSettings to Nothing.
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports AlreRen.belroLor.Library

Public Class calendar
    Inherits System.Web.UI.Page

    Private strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    Public oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings()
    Public oPortalGlobalSettings As New PortalGlobalSettings()
    Public oDateFormat As DateFormatTools
    Dim oClientSecurityCheck As New ClientSecurityTools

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Dim strClientID As String = String.Empty
        Dim strUsername As String = String.Empty

        oClientSecurityCheck.ConnectionString = strConnect

        If oClientSecurityCheck.RunCheck Then

            ' Casts the session's SYSTEM_USER entry to ClientDetails; a missing or other object
            ' there throws here.
            strClientID = CType(Session("SYSTEM_USER"), ClientDetails).ClientID
            strUsername = CType(Session("SYSTEM_USER"), ClientDetails).Username

            oDateFormat = New DateFormatTools(strConnect, strClientID)
            oDateFormat.Region = oPortalGlobalSettings.Region
        Else
            ' Redirect without a second argument ends the response, so the code below never runs
            ' with oDateFormat unset.
            Response.Redirect("denied.aspx")
        End If

        If Not Page.IsPostBack Then


            Dim d As Integer = 0
            Dim m As Integer = 0
            Dim y As Integer = 0
            Dim h As Integer = 0
            Dim min As Integer = 0
            Dim ampm As Integer = 0

            Dim strField As String = ""
            Dim strDate As String = ""
            Dim strCalMode As String = ""

            strField = Request.QueryString("field")
            strDate = Request.QueryString("currdate")
            strCalMode = Request.QueryString("calmode")
            'time string values are 09:09 am or 03:00 pm - dimensions of 6 chars
            '24 hours is 00:00 - 00:00

            If strCalMode = "" Then
                ' A missing calmode key returns Nothing, which VB also treats as equal to "", so
                ' it defaults to "0" too.
                strCalMode = "0"
            End If

            If strCalMode = "1" Then
                ' Mode "1" hides the settime control, so only a date is picked.
                settime.Visible = False
            End If

            ' IsDate guards the CDate calls below, so an unparsable currdate falls back to today.
            If IsDate(oDateFormat.CorrectFormat(strDate, True)) Then

                strDate = oDateFormat.CorrectFormat(strDate, True)

                d = Day(CDate(strDate))
                m = Month(CDate(strDate))
                y = Year(CDate(strDate))

                h = Hour(CDate(strDate))

                ' Example: 13:45 gives h=1 and ampm=1; 00:30 gives h=12 and ampm=0; 12:00 stays
                ' h=12 with ampm=1.
                If oGlobalSettings.Region > 0 Then
                    '12 hours clock

                    If h = 0 Then
                        h = 12
                    End If
                    If h > 12 Then
                        h = h - 12
                    End If

                    ' The parsed hour decides: before noon, including midnight, counts as AM.
                    If Hour(CDate(strDate)) < 12 Then
                        ampm = 0 '-  am
                    Else
                        ampm = 1 '-  pm
                    End If

                Else
                    '24 hours clock
                    time1.Visible = False
                End If

                min = Minute(CDate(strDate))

            Else
                ' Today's date with h=12, min=0 and ampm=0 means midnight on a 12-hour clock. On a
                ' 24-hour list it selects 12, which is noon.
                d = Day(Today)
                m = Month(Today)
                y = Year(Today)
                'by default, assign time to midnight or 12:00pm
                h = 12
                min = 0
                ampm = 0 '- am

                If oGlobalSettings.Region > 0 Then
                    '12 hours clock
                    time1.Visible = True
                Else
                    '24 hours clock
                    time1.Visible = False
                End If

            End If

            SetHours(h)
            SetMins(min)

            hdnAMPM.Value = ""

            ' The flag comes from the raw text, not the parsed hour. PM is checked second, so it
            ' wins if both appear. A string with neither leaves the flag empty.
            If InStr(UCase(strDate), "AM") Then
                hdnAMPM.Value = "AM"
            End If

            If InStr(UCase(strDate), "PM") Then
                hdnAMPM.Value = "PM"
            End If

            ' Field, calmode and date come straight from the query string, so they are
            ' HTML-encoded. The numeric values need no encoding.
            Literal1.Text = HttpUtility.HtmlEncode(strField)
            Literal2.Text = ""
            Literal3.Text = d.ToString
            Literal4.Text = m.ToString
            Literal5.Text = y.ToString
            Literal6.Text = h.ToString
            Literal7.Text = min.ToString
            Literal8.Text = ampm.ToString
            Literal9.Text = HttpUtility.HtmlEncode(strCalMode)
            Literal10.Text = HttpUtility.HtmlEncode(strDate)
            Literal11.Text = Day(Today)
            Literal12.Text = Month(Today)
            Literal13.Text = Year(Today)

            'start the viewstate capture
            Me.Page.DataBind()

        End If

        oGlobalSettings = Nothing

    End Sub

    Function SetHours(ByVal intSelectedValue As Integer) As Boolean

        'set hour component of calendar

        Dim index As Integer = 0
        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim strValue As String = ""

        ' The 12-hour list is 01–12 and the 24-hour list is 00–23. Values use two digits so they
        ' match the lookup below.
        If oGlobalSettings.Region > 0 Then
            '12 hours clock
            x = 1
            y = 12
        Else
            x = 0
            y = 23
        End If

        ' Items are appended on each call, so calling it twice would duplicate them. Page_Load
        ' calls it only on the first request.
        For index = x To y
            strValue = index.ToString("00")
            hours.Items.Add(New ListItem(strValue, strValue))
        Next

        ' A value not in the list, such as 0 on a 12-hour list, makes FindByValue return Nothing.
        ' IndexOf then gives -1, so the default selection stays.
        index = hours.Items.IndexOf(hours.Items.FindByValue(intSelectedValue.ToString("00")))
        If index <> -1 Then
            hours.SelectedIndex = index
        End If

        Return True

    End Function
    Function SetMins(ByVal intSelectedValue As Integer) As Boolean

        'set minute component of calendar

        Dim index As Integer = 0
        Dim strValue As String = ""

        ' Every minute from 00 to 59 is listed, so any parsed minute finds a match.
        For index = 0 To 59
            strValue = index.ToString("00")
            mins.Items.Add(New ListItem(strValue, strValue))
        Next

        index = mins.Items.IndexOf(mins.Items.FindByValue(intSelectedValue.ToString("00")))
        If index <> -1 Then
            mins.SelectedIndex = index
        End If

        ' Always returns True; callers ignore the result.
        Return True

    End Function

End Class
