' Serves the portal's main page, which shows one content panel chosen by the pagemode query value
' and by whether the visitor is signed in. Before the page loads, InitializeCulture runs the
' client security check (and, in one mode, a remember-me cookie check) and sets the culture from a
' numeric language ID kept in Session("VERSA_PORTAL"). Page_Load then checks the portal count
' against the license, applies any posted language change, and fills hidden fields with the
' signed-in client's details. It then calls HideControls and shows the single panel and heading
' for the page mode. Several steps call Response.Redirect, which ends the current request, so the
' steps after it do not run on that pass.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Data
Imports quasaTor
Imports AlreRen.belroLor.Library

Public Class PortalMain
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Read once per page instance; only the value 1 adds the debug script near the end of
    ''' Page_Load.
    ''' </summary>
    Dim intDebug As Integer = CInt(ConfigurationManager.AppSettings("EnableDebug"))
    ''' <summary>
    ''' Used both by the license check and by GetNumberPortals.
    ''' </summary>
    Dim strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString

    Dim oClientSecurityCheck As New ClientSecurityTools
    Dim oClientDetails As New ClientDetails
    Dim oGlobalSettings As New GlobalSettings
    ''' <summary>
    ''' Public fields such as this one can be read by data-binding expressions in the page markup,
    ''' which Page.DataBind evaluates at the end of Page_Load.
    ''' </summary>
    Public oPortalGlobalSettings As New PortalGlobalSettings

    ''' <summary>
    ''' Copied from oGlobalSettings when the page object is constructed, before any life-cycle
    ''' method runs.
    ''' </summary>
    Public MapAPIMethod As Integer = oGlobalSettings.MapAPIMethod
    Public MapAPIKey As String = oGlobalSettings.MapAPIKey

    ''' <summary>
    ''' Runs before the Load event, so a client who fails the security check is redirected before
    ''' Page_Load does any database work.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()

        Dim intDefaultLanguageID As Integer = 0
        Dim strLanguage As String = "EN"

        If Not IsNothing(Session("VERSA_PORTAL")) Then
            ' The session value is read as a language ID here. For example, 2 becomes "FR" below.
            intDefaultLanguageID = CInt(Session("VERSA_PORTAL"))
        Else
            ' On a first visit the default is stored for later requests, but this request keeps ID
            ' 0, which maps to "EN".
            Session("VERSA_PORTAL") = oPortalGlobalSettings.DefaultLanguageID
        End If
        
        oClientSecurityCheck.ConnectionString = oPortalGlobalSettings.ClientValidationConnectionString
        If oPortalGlobalSettings.ClientValidationMode = ValidationMode.Standard Then
            ' In Standard mode any failed check sends the visitor to the logon page, with a return
            ' URL back to this page.
            If Not oClientSecurityCheck.RunCheck Then
                Response.Redirect("logon1.aspx?ReqURL=PortalMain.aspx")
            End If
        ElseIf oPortalGlobalSettings.ClientValidationMode = ValidationMode.StandardAndCookies Then
            ' In this mode a failed check redirects only when the remember-me cookie check
            ' succeeds. Otherwise the request goes on as a guest.
            If Not oClientSecurityCheck.RunCheck Then

                Dim strCookieUsername As String = String.Empty
                Dim myCookie As HttpCookie = Request.Cookies("versaPortal")
                Dim blnRememberMe As Boolean = oClientSecurityCheck.CheckForRememberMe(myCookie, strCookieUsername)
                myCookie = Nothing
                If blnRememberMe Then
                    'Authenticate user but don't show Logon form
                    Response.Redirect("logon1.aspx?ReqURL=PortalMain.aspx")
                End If
            End If
        End If

        ' Example: 6 gives "zh-CN". Any ID not listed, including 0 and the -1 that ChangeLanguage
        ' can store, falls back to "EN".
        Select Case intDefaultLanguageID
            Case 1
                strLanguage = "EN"
            Case 2
                strLanguage = "FR"
            Case 3
                strLanguage = "DE"
            Case 4
                strLanguage = "IT"
            Case 5
                strLanguage = "ES"
            Case 6
                strLanguage = "zh-CN"
            Case 7
                strLanguage = "zh-HK"
            Case Else
                strLanguage = "EN"
        End Select

        ' Both cultures are set before the base call, so the localized Resources.Resource strings
        ' used for the headings follow the chosen language.
        Me.Culture = strLanguage
        UICulture = strLanguage

        MyBase.InitializeCulture()

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim intNumberPortals As Integer = GetNumberPortals()
        ' The license is consulted only when more than one portal instance exists. If
        ' CheckLicenseKey returns False, no limit is enforced.
        If intNumberPortals > 1 Then
            Dim oLicense As New ApplicationLicense
            oLicense.ConnectionString = strConnect
            If oLicense.CheckLicenseKey("") Then
                If intNumberPortals > oLicense.MaxPortals Then
                    Response.Redirect("LicenseRestriction.aspx")
                End If
            End If
            oLicense = Nothing
        End If

        Dim intErrorCode As Integer = 0
        Dim blnValidatedUser As Boolean = False
        Dim strSessionID As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim intPageMode As Integer = 0

        If Me.Page.IsPostBack Then
            'Check for any request to change language
            If IsNumeric(hdnLanguageChange.Value) Then
                ' ChangeLanguage ends in a redirect, so a language change never reaches the panel
                ' selection on the same request.
                ChangeLanguage()
            End If
        End If

        ' A missing session value is set to 0, which InitializeCulture on the next request maps to
        ' "EN".
        If Not IsNothing(Session("VERSA_PORTAL")) Then
            Dim intPortalID As Integer = CInt(Session("VERSA_PORTAL"))
        Else
            'Default Language if session not set
            Session("VERSA_PORTAL") = 0
        End If

        If oClientSecurityCheck.RunCheck Then
            blnValidatedUser = True
            ' On success the session's client object replaces the empty ClientDetails created at
            ' field initialisation. The later SystemUserID check for page mode 12 depends on this.
            oClientDetails = CType(Session("SYSTEM_USER"), ClientDetails)

            If (oClientDetails.UserFirstName & " " & oClientDetails.UserLastName).Trim = "" Then
                Dim strUserEmail As String = oClientDetails.Email

            End If

            hdnClientFirstName.Value = oClientDetails.UserFirstName
            hdnClientLastName.Value = oClientDetails.UserLastName
            hdnClientEmail.Value = oClientDetails.Email

            ' The flag is "1" only when both timezone and culture are empty. One of them being set
            ' is enough to clear it.
            If oClientDetails.Timezone = "" And oClientDetails.Culture = "" Then
                hdnSetTimezone.Value = "1"
            Else
                hdnSetTimezone.Value = ""
            End If

        End If

        ' The range guard keeps CInt from overflowing. For example, "99999999999" fails it and the
        ' mode becomes -1. CInt also rounds, so "3.7" becomes 4.
        If IsNumeric(Request.QueryString("pagemode")) AndAlso Math.Abs(CDbl(Request.QueryString("pagemode"))) <= Integer.MaxValue Then
            intPageMode = CInt(Request.QueryString("pagemode"))
        Else
            intPageMode = -1 'Default to the Dashboard
        End If

        'Check if there is an Error Code
        If IsNumeric(Request.QueryString("errorcode")) Then
            ' A missing or non-numeric errorcode gives 0.
            intErrorCode = CInt(Request.QueryString("errorcode"))
        Else
            intErrorCode = 0
        End If

        If blnValidatedUser = False Then
            'Validate that the page request can be displayed to a user who is not logged in (guest)
            Select Case intPageMode
                ' Guests asking for any of these modes are sent to the login mode (-100) with
                ' error code -1015. Modes -101, -100, -1, 1 and 6, and unknown modes, stay open to
                ' guests.
                Case 2, 3, 4, 5, 7, 8, 9, 10, 11, 12
                    'These pages require login
                    Response.Redirect("portalmain.aspx?pagemode=-100&errorcode=-1015")
            End Select
        End If

        'Build the page header controls that need to be shown at page load
        HideControls()

        ' Each case makes one panel visible and builds the heading HTML from an icon and a
        ' localized title. Modes 3, 4, 5 and 12 also show toolmodule3.
        Select Case intPageMode
            Case -101
                SignUp1.Visible = True
                ltrPageHeading.Text = "<img src=""images/accounts.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._Signup & "</span>"
            Case -100
                Login1.Visible = True
                ltrPageHeading.Text = "<img src=""images/login.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._Login & "</span>"
            Case -1
                'No Portal Page mode is set so default back to the Dashboard is configured
                Home1.Visible = True
                ltrPageHeading.Text = "<img src=""images/home.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._Home & "</span>"
            Case 1
                Home1.Visible = True
                ltrPageHeading.Text = "<img src=""images/home.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._Home & "</span>"
            Case 2
                ServiceCatalogue1.Visible = True
                ltrPageHeading.Text = "<img src=""images/service_cat.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._Service_Catalogue & "</span>"
            Case 3
                MyRequests1.Visible = True
                toolmodule3.Visible = True
                ltrPageHeading.Text = "<img src=""images/my_requests.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._My_Requests & "</span>"
            Case 4
                MyTasks1.Visible = True
                toolmodule3.Visible = True
                ltrPageHeading.Text = "<img src=""images/my_tasks.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._My_Tasks & "</span>"
            Case 5
                MyApprovals1.Visible = True
                toolmodule3.Visible = True
                ltrPageHeading.Text = "<img src=""images/my_approvals.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._My_Approvals & "</span>"
            Case 6
                MyKnowledgeBase1.Visible = True
                ltrPageHeading.Text = "<img src=""images/knowledge_base.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._Knowledge_Base & "</span>"
            Case 7
                MyDocuments1.Visible = True
                ltrPageHeading.Text = "<img src=""images/documents.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._My_Documents & "</span>"
            Case 8
                MyCalendar1.Visible = True
                ltrPageHeading.Text = "<img src=""images/calendar.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._My_Calendar & "</span>"
            Case 9
                MyAssets1.Visible = True
                ltrPageHeading.Text = "<img src=""images/my_assets.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._My_Assets & "</span>"
            Case 10
                MyDashboard1.Visible = True
                ltrPageHeading.Text = "<img src=""images/dashboard.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._Dashboard & "</span>"
            Case 11
                MyForms1.Visible = True
                ltrPageHeading.Text = "<img src=""images/my_forms.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._My_Forms & "</span>"
            Case 12
                ' With no positive SystemUserID, mode 12 leaves every panel hidden and the heading
                ' unchanged.
                If oClientDetails.SystemUserID > 0 Then
                    MyCalls1.Visible = True
                    toolmodule3.Visible = True
                    ltrPageHeading.Text = "<img src=""images/my_calls.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._My_Calls & "</span>"
                End If
            ' Unknown modes, for example 13 or -5, show the home panel.
            Case Else
                Home1.Visible = True
                ltrPageHeading.Text = "<img src=""images/home.png"" class=""toolsmoduleimage"" alt="""" title="""" />" & "<span class=""page-header"">" & Resources.Resource._Home & "</span>"
        End Select

        imgCompanyLogo.ImageUrl = oPortalGlobalSettings.CorporateLogo

        If blnValidatedUser = False Then
            ' If an Unauthenticated User then Clear Person Data for versaChatControl
            hdnClientFirstName.Value = ""
            hdnClientLastName.Value = ""
            hdnClientEmail.Value = ""
        Else
            'Check for dynamic change of Page Mode by the query string to default to the Dashboard
            If intPageMode = -1 AndAlso oPortalGlobalSettings.EnableDashboard = True Then
                Response.Redirect("portalmain.aspx?pagemode=10")
            End If
        End If

        ' intErrorCode is 0 when the query string carried no usable errorcode.
        SystemWebTools.ShowSystemMessage(Me, intErrorCode, "")

        If intDebug = 1 Then
            ClientScript.RegisterStartupScript(GetType(Page), "versaDebug", String.Format("<script src=""{0}"" type=""text/javascript""></script>", ResolveUrl("~/scripts/debug.js")), False)
        End If

        'Render the Chat in the page
        Select Case oPortalGlobalSettings.EnableChat
            ' EnableChat 1 loads the chat client for everyone, 2 loads it only for signed-in
            ' users, and any other value loads none. Both cases use the key "versaChat", so the
            ' script is registered at most once.
            Case 1
                ClientScript.RegisterStartupScript(GetType(Page), "versaChat", String.Format("<script src=""{0}"" type=""text/javascript""></script>", ResolveUrl("~/scripts/versaChatClient-SRSConnect-2.0.0.js")), False)
            Case 2
                If blnValidatedUser = True Then
                    ClientScript.RegisterStartupScript(GetType(Page), "versaChat", String.Format("<script src=""{0}"" type=""text/javascript""></script>", ResolveUrl("~/scripts/versaChatClient-SRSConnect-2.0.0.js")), False)
                End If
        End Select

        ' Evaluates the page's binding expressions after all panel visibility and field values are
        ' final.
        Page.DataBind()

    End Sub

    ''' <summary>
    ''' Resets every panel and toolmodule3 to hidden, so the Select Case in Page_Load can show just
    ''' one.
    ''' </summary>
    Sub HideControls()

        toolmodule3.Visible = False
        SignUp1.Visible = False
        Login1.Visible = False
        Home1.Visible = False
        ServiceCatalogue1.Visible = False
        MyRequests1.Visible = False
        MyTasks1.Visible = False
        MyApprovals1.Visible = False
        MyKnowledgeBase1.Visible = False
        MyDocuments1.Visible = False
        MyForms1.Visible = False
        MyAssets1.Visible = False
        MyDashboard1.Visible = False
        MyCalls1.Visible = False
        MyCalendar1.Visible = False

    End Sub

    Sub ChangeLanguage()

        ' strFullName is not read in this method.
        Dim intLanguageID As Integer = 0, strFullName As String = String.Empty
        If IsNumeric(hdnLanguageChange.Value) Then
            intLanguageID = CInt(hdnLanguageChange.Value)
        Else
            ' -1 is not a listed language ID, so InitializeCulture turns it into "EN".
            intLanguageID = -1
        End If

        ' Stored under the same session key that InitializeCulture reads on the next request.
        Session("VERSA_PORTAL") = intLanguageID
        ' The redirect drops the query string. For example, a change made on pagemode=3 reloads
        ' with mode -1, which then goes to the dashboard or the home panel.
        Response.Redirect("portalmain.aspx")

    End Sub

    Function GetNumberPortals() As Integer

        'Check for Portal Usage Restriction set by the VersaSRS.License table
        Dim intCount As Integer = 1
        Dim strSQL As String = String.Empty
        ' GROUP BY returns one row per distinct InstanceID, so the row count is the number of
        ' portal instances.
        strSQL = "SELECT InstanceID FROM tbl_PortalSettings GROUP BY InstanceID"
        Dim oData As SqlDatabase = New SqlDatabase(strConnect)
        Dim ds As New DataSet
        ds = oData.ExecuteDataSet(CommandType.Text, strSQL)

        ' An empty table gives 0, which, like 1, skips the license check in Page_Load.
        intCount = ds.Tables(0).Rows.Count

        ' The DataSet is disposed once the count has been read.
        ds.Dispose()
        Return intCount

    End Function

End Class
