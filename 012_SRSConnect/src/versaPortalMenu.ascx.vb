' Builds the portal's tab menu on each load, selecting the tab named by the pagemode query value
' and hiding or disabling the rest. Tabs are paired by name with labels, tabN with LiteralN for N
' from 1 to 12, so every tab control must exist or reading its Attributes fails. Feature flags and
' the client security check run after selection, and tab1 is the fallback.
Imports AlreRen.belroLor.Library
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Public Class versaPortalMenu
    Inherits System.Web.UI.UserControl

    Dim oGlobalSettings As New GlobalSettings

    Public oPortalGlobalSettings As New PortalGlobalSettings

    Dim oClientSecurityCheck As New ClientSecurityTools

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim PageMode As Integer = 1
        Dim MaxPageViews As Integer = 12
        Dim counter As Integer = 0
        Dim bTabSelected As Boolean = False

        ' Non-numeric or out-of-range values leave PageMode at 1, so "abc" selects tab1 and "3"
        ' selects tab3.
        If IsNumeric(Request.QueryString("pagemode")) AndAlso Math.Abs(CDbl(Request.QueryString("pagemode"))) <= Integer.MaxValue Then PageMode = CInt(Request.QueryString("pagemode"))

        Dim tabReference As HtmlGenericControl
        Dim tabTextRef As Literal

        For counter = 1 To MaxPageViews

            tabReference = CType(FindControl("tab" & counter.ToString), HtmlGenericControl)
            tabTextRef = CType(FindControl("Literal" & counter.ToString), Literal)

            ' Tabs already marked tabdisabled keep that class; every other unmatched tab loses its
            ' class, leaving at most one selected.
            If tabReference.Attributes("class") <> "tabdisabled" Then
                If counter = PageMode Then
                    If Not IsNothing(tabTextRef) Then tabReference.InnerHtml = tabTextRef.Text
                    tabReference.Attributes.Add("class", "tabselected")
                    bTabSelected = True
                Else
                    tabReference.Attributes.Remove("class")
                End If
            End If
        Next

        ' Runs after selection, so a hidden tab can still hold the selected class.
        If Not oPortalGlobalSettings.EnableServiceCatalogue Then tab2.Visible = False
        If Not oPortalGlobalSettings.EnableTasks Then tab4.Visible = False
        If Not oPortalGlobalSettings.EnableApprovals Then tab5.Visible = False
        If Not oPortalGlobalSettings.EnableKB Then tab6.Visible = False
        If Not oPortalGlobalSettings.EnableDocuments Then tab7.Visible = False
        If Not oPortalGlobalSettings.EnableCalendar Then tab8.Visible = False
        If Not oPortalGlobalSettings.EnableAssets Then tab9.Visible = False
        If Not oPortalGlobalSettings.EnableDashboard Then tab10.Visible = False

        If Not oClientSecurityCheck.RunCheck Then

            'disable tab
            For counter = 1 To MaxPageViews
                tabReference = CType(FindControl("tab" & counter.ToString), HtmlGenericControl)
                tabTextRef = CType(FindControl("Literal" & counter.ToString), Literal)

                ' Only tabs whose data-always is "false" are disabled; others keep the class given
                ' above.
                If tabReference.Attributes("data-always") = "false" Then
                    tabReference.Attributes.Add("class", "tabdisabled")
                    If Not IsNothing(tabTextRef) Then tabReference.InnerHtml = tabTextRef.Text
                End If
            Next

            tab12.Visible = False

        Else
            'check for guest user
            Dim ThisSysUser As ClientDetails = Session("SYSTEM_USER")

            ' A negative SystemUserID marks a guest, who does not see tab12.
            If ThisSysUser.SystemUserID < 0 Then
                tab12.Visible = False
            End If
        End If

        ' Also applies when PageMode pointed at a disabled tab or one beyond 12.
        If Not bTabSelected Then
            'if the tab selection event is not matched then set to tab1
            tabReference = CType(FindControl("tab1"), HtmlGenericControl)
            tabTextRef = CType(FindControl("Literal1"), Literal)

            If tabReference.Attributes("class") <> "tabdisabled" Then
                If Not IsNothing(tabTextRef) Then tabReference.InnerHtml = tabTextRef.Text
                tabReference.Attributes.Add("class", "tabselected")
            End If
        End If

        tabReference = Nothing
    End Sub

End Class
