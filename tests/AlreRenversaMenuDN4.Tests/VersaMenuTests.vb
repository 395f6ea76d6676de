Imports AlreRen.versaMenuDN4

Public Class VersaMenuTests

    Private Const MenuXml As String =
        "<MenuData MenuType=""Sidebar"" BaseID=""M_"">" &
        "<MenuGroup>" &
        "<MenuItem Text=""File""><MenuGroup><MenuItem Text=""Open"" OnClick=""doOpen()"" /></MenuGroup></MenuItem>" &
        "<MenuItem Text=""Help"" />" &
        "</MenuGroup></MenuData>"

    <Fact>
    Public Sub BuildMenu_NumbersGroupsAndItems_AndMarksDemoWithoutKey()
        Dim menu As New versamenu With {.MenuXML = MenuXml, .LicenseKey = "NOT-A-REAL-KEY"}
        Dim html As String = menu.BuildMenu()

        Assert.True(menu.DemoMode)
        ' The top group is visible; the submenu group is numbered 2 and hidden.
        Assert.Contains("id=""M_Group1""", html)
        Assert.Contains("id=""M_Group2""", html)
        Assert.Contains("visibility:hidden", html)
        ' Items are numbered in document order: File 1, Open 2, Help 3.
        Assert.Contains("id=""M_Item1""", html)
        Assert.Contains("id=""M_Item2""", html)
        Assert.Contains("id=""M_Item3""", html)
        ' File opens its submenu Group2.
        Assert.Contains("'M_Group2'", html)
        ' Only the level-two item carries the demo marking.
        Assert.Contains("Open ( Demo )", html)
        Assert.DoesNotContain("File ( Demo )", html)
        Assert.Contains("onclick=""doOpen()""", html)
        ' The nested group is written ahead of its parent.
        Assert.True(html.IndexOf("M_Group2") < html.IndexOf("id=""M_Group1"""))
    End Sub

    <Fact>
    Public Sub BuildMenu_LaterItemNamesItsOwnGroup_Once()
        ' Help follows File, whose submenu is Group2; Help has only a comment inside.
        Dim xml As String =
            "<MenuData MenuType=""Sidebar"" BaseID=""m_"">" &
            "<MenuGroup>" &
            "<MenuItem Text=""File""><MenuGroup><MenuItem Text=""Open"" /></MenuGroup></MenuItem>" &
            "<MenuItem Text=""Help""><!-- no submenu --></MenuItem>" &
            "</MenuGroup></MenuData>"
        Dim html As String = New versamenu With {.MenuXML = xml}.BuildMenu()

        Assert.Contains("vm_menuItemOver('m_Item3', 'm_Group1',", html)
        ' File's row is written once, not again after Help.
        Assert.Equal(1, html.Split(New String() {"id=""m_Item1"""}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub DecryptString_GivesBackTextWithASpaceOrAnAccent()
        Dim u As New utils1()
        Assert.Equal("José Smith", u.DecryptString(u.EncryptString("José Smith")))
    End Sub

End Class
