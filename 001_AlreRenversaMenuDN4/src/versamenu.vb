' Turns an XML menu description into HTML tables whose cells call vm_menuItemOver and
' vm_menuItemOut on mouse events. BuildMenu loads the XML, reads menu-wide settings from each
' MenuData element into oMenuProperties, and hands the tree to GetChildren. GetChildren walks
' MenuGroup and MenuItem elements recursively, numbering them with the intGroupID and intListID
' counters and rendering through CreateItemHTML and CreateGroupHTML. Each finished group table is
' appended to strMenuHTML. LicenseKey, Role and either MenuXML or MenuXMLFile must be set before
' BuildMenu, since it reads them all in that one call.
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Public Class versamenu

    ' XmlDocument Variable
    Private objXMLDocument As New XmlDocument()

    ''' <summary>
    ''' Latest group and item numbers handed out. They are incremented before use, so numbering
    ''' starts at 1 and ids come out as Group1, Item1. Nothing resets them, so a second BuildMenu on
    ''' the same instance keeps counting.
    ''' </summary>
    Private intGroupID As Integer = 0
    Private intListID As Integer = 0

    Private strLicenseKey As String = ""
    ''' <summary>
    ''' Stays True until BuildMenu replaces it with the result of CheckLicenseKey.
    ''' </summary>
    Private blnDemoMode As Boolean = True

    ''' <summary>
    ''' Collects each group table as the group closes, in closing order, so a submenu's table comes
    ''' before its parent's. BuildMenu only appends to it.
    ''' </summary>
    Private strMenuHTML As String = ""
    Private strMenuXML As String = ""
    Private strMenuXMLFile As String = ""
    Private strRole As String = ""

    ''' <summary>
    ''' Menu-wide settings shared by all the render methods. BuildMenu replaces it for each MenuData
    ''' element, and CreateItemHTML and CreateGroupHTML may fill in its BaseID.
    ''' </summary>
    Private oMenuProperties As New MenuProperies


    ' Properties
    Public Property LicenseKey() As String
        Get
            Return strLicenseKey
        End Get
        Set(ByVal value As String)
            strLicenseKey = value
        End Set
    End Property

    Public ReadOnly Property MenuHTML() As String
        Get
            Return strMenuHTML
        End Get
    End Property

    ''' <summary>
    ''' Meaningful only after BuildMenu. Before that call it reads True.
    ''' </summary>
    Public ReadOnly Property DemoMode() As Boolean
        Get
            Return blnDemoMode
        End Get
    End Property

    Public Property MenuXML() As String
        Get
            Return strMenuXML
        End Get
        Set(ByVal value As String)
            strMenuXML = value
        End Set
    End Property

    ''' <summary>
    ''' When not empty, this takes precedence over MenuXML.
    ''' </summary>
    Public Property MenuXMLFile() As String
        Get
            Return strMenuXMLFile
        End Get
        Set(ByVal value As String)
            strMenuXMLFile = value
        End Set
    End Property

    ''' <summary>
    ''' Compared case-insensitively with the comma-separated Role attribute of each item in
    ''' CreateItemHTML.
    ''' </summary>
    Public Property Role() As String
        Get
            Return strRole
        End Get
        Set(ByVal value As String)
            strRole = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the whole of MenuHTML, including output from earlier calls on the same instance.
    ''' </summary>
    Public Function BuildMenu() As String

        ' Sets the demo flag first because CreateItemHTML reads it for every item.
        blnDemoMode = CheckLicenseKey(strLicenseKey)

        ' Do not resolve external entities
        objXMLDocument.XmlResolver = Nothing

        ' With no file and an empty MenuXML, LoadXml throws, and nothing here catches the
        ' exception.
        If strMenuXMLFile <> "" Then
            objXMLDocument.Load(strMenuXMLFile)
        Else
            ' Load the XMLDocument object
            objXMLDocument.LoadXml(strMenuXML)
        End If

        ' Get menu root
        Dim nodelist As XmlNodeList = objXMLDocument.GetElementsByTagName("MenuData")

        Dim objNode As XmlNode



        ' Every MenuData element found at any level is rendered. Later ones continue the group and
        ' item numbering of earlier ones.
        For Each objNode In nodelist

            ' Settings must be read before the walk, because every item and group rendered below
            ' reads them.
            oMenuProperties = GetMenuAttributes(objNode)

            ' Make recursive call to children
            GetChildren(objNode, 1, "")

        Next


        ' The return of GetChildren is ignored. Only markup that closes inside a MenuGroup reaches
        ' the result.
        Return strMenuHTML

    End Function


    ''' <summary>
    ''' Returns True when the menu should run in demo mode, that is, when the key is missing or
    ''' invalid. The key is decoded with SimpleEncryptDecrypt at shift 15 in mode 2, which drops
    ''' dashes and uppercases first, so a dashed key is judged on its 25 remaining characters.
    ''' </summary>
    Private Function CheckLicenseKey(ByVal strLicenseKey As String) As Boolean

        Dim blnFound As Boolean = False

        Try

            ' Decrypt and check license key
            If strLicenseKey <> "" Then
                Dim objutils1 As New utils1
                strLicenseKey = objutils1.SimpleEncryptDecrypt(strLicenseKey, 15, 2)
                ' Layout of the decoded key: characters 12 to 15 must read FLIC. Characters 22 to
                ' 25 are a decimal checksum of characters 1 to 21.
                If strLicenseKey.Length = 25 Then
                    Dim strValidation As String = Mid(strLicenseKey, 12, 4)
                    Dim strChecksum As String = Mid(strLicenseKey, 22, 4)
                    ' The checksum sums the character codes of the first 21 characters. Each is at
                    ' most 90 ('Z'), so the sum is at most 1890 and always fits in four digits.
                    ' CInt accepts leading zeros, as in "0734".
                    Dim lChecksum As Integer = objutils1.CalcCheckSum(Mid(strLicenseKey, 1, Len(strLicenseKey) - 4))
                    If IsNumeric(strChecksum) Then
                        ' The FLIC part is compared without regard to case.
                        If CInt(strChecksum) = lChecksum And strValidation.ToUpper = "FLIC" Then
                            blnFound = True
                        End If
                    End If
                End If
                objutils1 = Nothing
            End If

        Catch ex As Exception
            ' Any exception, such as a decoded index outside the character table, leaves the key
            ' invalid and demo mode on.
            blnFound = False
        End Try


        ' The result is inverted here: a valid key turns demo mode off.
        If blnFound Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Walks the child nodes of parentNode and returns the item markup built at this level that is
    ''' not yet inside a closed group. A finished MenuGroup writes its table straight to strMenuHTML
    ''' and contributes nothing to the return. Example, Group &gt; Item &gt; Group &gt; Item: the
    ''' inner item gets Item2 in Group2, the inner table is appended first, and then Group1's table
    ''' holding Item1 follows.
    ''' </summary>
    Private Function GetChildren(ByVal parentNode As XmlNode, ByVal intType As Integer, ByVal strHTML As String) As String

        ' Static locals persist across the recursive calls on this instance. intMenuDepth counts
        ' open MenuGroup elements, so items in a top-level group get depth 1 and items in their
        ' submenus get depth 2.
        Static intMenuDepth As Integer
        Static intPrevGroupID As Integer
        Static intParentItemId As Integer

        Dim strNodeName As String = ""
        Dim intGroupDepth As Integer = 0
        Dim intParentGroupID As Integer = 0
        Dim blnHasChildren As Boolean = False
        ' Group that owns the items walked in this call
        Dim intItemGroupID As Integer = intGroupID

        ' Every child node is visited, so unknown wrapper elements are walked through and their
        ' items keep the enclosing group's number.
        Dim nodelist As XmlNodeList = parentNode.ChildNodes
        Dim objNode As XmlNode

        For Each objNode In nodelist

            strNodeName = objNode.Name
            Dim xmlValue As String = objNode.InnerText

            ' Check if we have a Parent Parent or Item Item
            Select Case strNodeName

                ' Opening a group raises the depth for its descendants. It takes the next group
                ' number and starts an empty buffer for the group's table.
                Case "MenuGroup"
                    ' New Group
                    intMenuDepth += 1
                    intGroupDepth = 1
                    intGroupID += 1
                    intParentGroupID = intGroupID
                    strHTML = ""

                    ' Keep old ID
                    intPrevGroupID = intParentGroupID - 1
                    intParentItemId = intListID

                ' The item number is taken even when Role later hides the item, so numbers stay
                ' unique but can have gaps.
                Case "MenuItem"
                    ' New Item
                    intGroupDepth = 2
                    intListID += 1

                    ' Check for children
                    If objNode.ChildNodes.Count > 0 Then
                        ' Any child node counts, including text content, so an item with inner
                        ' text is also treated as having a submenu.
                        blnHasChildren = True
                    Else
                        blnHasChildren = False
                    End If

                    Dim oMenuItemProperties As New MenuItemProperies
                    oMenuItemProperties = GetItemAttributes(objNode)

                    ' intItemGroupID was captured when this call began. A second item still
                    ' reports its own group after an earlier sibling's submenu has raised
                    ' intGroupID.
                    strHTML = strHTML & CreateItemHTML(intMenuDepth, intItemGroupID, intListID, oMenuItemProperties, blnHasChildren)

                ' Other nodes render nothing, but their children are still walked below.
                Case Else
                    intGroupDepth = 0
            End Select

            ' Make recursive call to children
            If objNode.ChildNodes.Count > 0 Then
                ' Recursion happens after the item is rendered. CreateItemHTML therefore sees
                ' intGroupID before the item's own submenu increments it.
                strHTML = strHTML & GetChildren(objNode, intGroupDepth, "")
            End If

            ' Finish off if group
            Select Case strNodeName

                Case "MenuGroup"
                    intMenuDepth -= 1

                    ' The opening tag is prepended only now, after all children are rendered,
                    ' because the group's items had to be built first.
                    strHTML = CreateGroupHTML(intParentGroupID, intPrevGroupID, intParentItemId) & strHTML

                    ' Close menu group table
                    If oMenuProperties.MenuType = 1 And intParentGroupID = 1 Then
                        ' Only group 1 of a menubar is a single row of cells. A full-width empty
                        ' cell fills the rest of the row before the row and table are closed.
                        strHTML = strHTML & "<td width=""100%"" class=""MenubarItem""></td></tr></table>"
                    Else
                        strHTML = strHTML & "</table>"
                    End If

                    ' Update menu object
                    strMenuHTML = strMenuHTML & strHTML
                    ' Clearing the buffer keeps this group's table from also being returned to the
                    ' caller and written a second time.
                    strHTML = ""

            End Select

        Next

        Return strHTML

    End Function

    ''' <summary>
    ''' The second and third parameters are accepted, but only intCurrentGroupID shapes the output.
    ''' </summary>
    Public Function CreateGroupHTML(ByVal intCurrentGroupID As Integer, ByVal intParentGroupID As Integer, ByVal intParentItemID As Integer) As String

        Dim strBaseId As String = ""
        Dim strIdString As String = ""
        Dim strVisibility As String = ""
        Dim intZindex As Integer = 100

        ' Set zindex by current parent group
        intZindex = intZindex + intCurrentGroupID

        ' Ensure we have a base ID
        If oMenuProperties.BaseID = "" Then
            ' An empty BaseID is filled with MB1_ for later calls while this call keeps an empty
            ' prefix. Group markup is built after its items, so an item has normally set the
            ' default already.
            oMenuProperties.BaseID = "MB1_"
        Else
            strBaseId = oMenuProperties.BaseID
        End If


        ' Set visibility
        If intCurrentGroupID > 1 Then
            ' Submenus start hidden at 0,0 with z-index 100 plus the group number. Group 3 gets
            ' 103, so a deeper submenu stacks above the groups opened before it.
            strIdString = "style=""position:absolute;visibility:hidden;z-index:" & intZindex.ToString & ";left:0px;top:0px;"""
        Else
            strIdString = ""
        End If

        Dim strHTML As String = ""


        ' Write out opening tag according to menu mode
        If oMenuProperties.MenuType = 1 And intCurrentGroupID = 1 Then
            ' A menubar's first group opens a full-width table and its row. The items become cells
            ' in it, and GetChildren closes the row.
            strHTML = "<table width=""100%"" class=""Menubar"" cellspacing=""1"" id=""" & strBaseId & "Group" & intCurrentGroupID.ToString & """ cellpadding=""0"" border=""0""><tr>"
        ElseIf intCurrentGroupID = 1 Then
            strHTML = "<table id=""" & strBaseId & "Group" & intCurrentGroupID.ToString & """ border=""0"" cellspacing=""2"" cellpadding=""4"" class=""Menubar"" " & strIdString & " " & strVisibility & ">"
        Else
            strHTML = "<table id=""" & strBaseId & "Group" & intCurrentGroupID.ToString & """ border=""0"" cellspacing=""2"" cellpadding=""4"" class=""MenuList"" " & strIdString & " " & strVisibility & ">"
        End If

        Return strHTML

    End Function

    ''' <summary>
    ''' Builds one item's markup with id BaseID &amp; "Item" &amp; number. It returns a table cell
    ''' for top-level menubar items and a full table row otherwise, or an empty string when Role
    ''' hides the item.
    ''' </summary>
    Public Function CreateItemHTML(ByVal intDepth As Integer, ByVal intParentID As Integer, ByVal intListID As Integer, ByVal oMenuItemProperties As MenuItemProperies, ByVal blnHasChildren As Boolean) As String

        Dim strBaseID As String = ""
        Dim strReturnHTML As String = ""

        Dim strItemSpanStyle As String = ""
        Dim strMouseOver As String = ""
        Dim strMouseOut As String = ""
        Dim strItemCssClass As String = ""
        Dim strImageDiv As String = ""
        Dim strChildDiv As String = ""
        Dim strItemWidth As String = ""
        Dim strClickAction As String = ""
        Dim strChildCheck As String = ""
        Dim strDirection As String = ""

        ' Ensure we have a base ID
        If oMenuProperties.BaseID = "" Then
            oMenuProperties.BaseID = "MB1_"
        End If
        strBaseID = oMenuProperties.BaseID

        ' If in demo mode modify text for level two demo entries
        If blnDemoMode And intDepth > 1 Then
            ' The Text property of the passed object is changed in place. This and the later
            ' wrapping edit the same instance.
            oMenuItemProperties.Text = oMenuItemProperties.Text & " ( Demo )"
        End If

        ' Check Direction
        strDirection = "rd"
        If oMenuProperties.MenuType = 1 And intDepth = 1 Then
            ' The direction code is passed as the fifth argument of vm_menuItemOver. Top-level
            ' menubar items use bl and everything else uses rd.
            strDirection = "bl"
        End If

        ' Emitted unquoted, so with no submenu the script receives a JavaScript null instead of a
        ' group id.
        Dim strChildGroupCheck As String = "null"

        Dim intTemp As Integer

        If blnHasChildren Then
            ' An item's submenu is the next MenuGroup opened, and intGroupID is the latest
            ' group number, so the submenu is numbered intGroupID+1. Example: with groups 1
            ' to 3 already opened, the item's submenu becomes Group4.
            strChildGroupCheck = "'" & strBaseID & "Group" & (intGroupID + 1).ToString & "'"

            If oMenuProperties.ExpandIcon <> "" Then
                strChildDiv = "<img class=""ExpandIcon"" src=""" & oMenuProperties.ImageBaseURL & oMenuProperties.ExpandIcon & """ />"
            End If
        End If

        ' Handle onclick and mouseover events
        If oMenuItemProperties.OnClick <> "" Then
            strClickAction = "onclick=""" & oMenuItemProperties.OnClick & """"
        Else
            ' Items without OnClick still get a handler that returns false.
            strClickAction = "onclick=""return false;"""
        End If
        strMouseOver = "onmouseover=""vm_menuItemOver('" & strBaseID & "Item" & intListID.ToString & "', '" & (strBaseID) & "Group" & intParentID.ToString & "', " & strChildGroupCheck & ", " & intDepth.ToString & ", '" & strDirection & "')"""
        strMouseOut = "onmouseout=""vm_menuItemOut('" & strBaseID & "Item" & intListID.ToString & "')"""

        ' tweak event handling for menubar style top level events
        If oMenuProperties.MenuType = 1 And intDepth = 1 Then
            ' With EnableRootOnclick, hovering a menubar root passes an empty direction. The click
            ' makes the full vm_menuItemOver call instead.
            If oMenuProperties.EnableRootOnclick Then
                ' Used when no contextual submenu is present
                strMouseOver = "onmouseover=""vm_menuItemOver('" & strBaseID & "Item" & intListID.ToString & "', '" & (strBaseID) & "Group" & intParentID.ToString & "', " & strChildGroupCheck & ", " & intDepth.ToString & ", '')"""
                strClickAction = "onclick=""vm_menuItemOver('" & strBaseID & "Item" & intListID.ToString & "', '" & (strBaseID) & "Group" & intParentID.ToString & "', " & strChildGroupCheck & ", " & intDepth.ToString & ", '" & strDirection & "')"""
            End If
        End If

        ' Set Enabled / disabled style
        If oMenuItemProperties.Enabled Then
            strItemCssClass = "MenuItem"
        Else
            strItemCssClass = "MenuItemDisabled"
        End If

        ' Set item width / style
        If oMenuItemProperties.Width <> "" Then
            strItemWidth = "width=""" & oMenuItemProperties.Width & """"
        End If

        ' Set misc icon
        If oMenuProperties.LeftIconsEnabled Then
            ' Left icons apply to every sidebar item and to menubar items below the top level. A
            ' MenuType of 0, as when the attribute is absent, matches neither branch.
            If (oMenuProperties.MenuType = 1 And intDepth > 1) Or oMenuProperties.MenuType = 2 Then
                oMenuItemProperties.Text = "<div class=""LeftIconItemAdjust"">" & oMenuItemProperties.Text & "</div>"
                If oMenuItemProperties.LeftIcon <> "" Then
                    strImageDiv = "<img class=""LeftIcon"" border=""0"" hspace=""0"" vspace=""0"" src=""" & oMenuProperties.ImageBaseURL & oMenuItemProperties.LeftIcon & """ />"
                Else
                    strImageDiv = "<img class=""LeftIcon"" border=""0"" hspace=""0"" vspace=""0"" src=""" & oMenuProperties.ImageBaseURL & oMenuProperties.DefaultLeftIcon & """ />"
                End If
            End If
        End If

        ' Set separator rendering
        If oMenuItemProperties.Separator Then
            ' Adjust style
            If strItemWidth = "" Then
                ' Example: Width="150" moves into the separator image as width="150" and the cell
                ' gets no width. With no Width the image is 100% wide.
                strItemWidth = "width=""100%"""
            End If
            strItemCssClass = ""
            strImageDiv = ""
            ' For a separator the text, CSS class and left icon are replaced with the separator
            ' image.
            oMenuItemProperties.Text = "<img class=""MenuItemSep"" height=""1"" " & strItemWidth & " src=""" & oMenuProperties.ImageBaseURL & oMenuProperties.SeparatorImage & """ />"
            strItemWidth = ""
        End If

        Dim blnDisplayItem As Boolean = True
        If oMenuItemProperties.Role <> "" Then
            blnDisplayItem = False
            ' An item with a Role list is shown only when one trimmed entry matches the Role
            ' property, ignoring case. Example: "Admin, Editor" with Role "editor" shows the item.
            ' Hiding removes only this markup, and GetChildren still renders the item's submenu.
            Dim strRoleArray() As String = Split(oMenuItemProperties.Role, ",")
            For intTemp = 0 To UBound(strRoleArray)
                If strRoleArray(intTemp).Trim.ToUpper = Role.ToUpper Then
                    blnDisplayItem = True
                    Exit For
                End If
            Next
        End If

        If blnDisplayItem Then
            ' Build item row block
            If oMenuProperties.MenuType = 1 And intDepth = 1 Then
                ' Top-level menubar items are bare cells with no width, class change or icon,
                ' because they sit inside the row opened by CreateGroupHTML.
                strReturnHTML = "<td class=""MenubarItem"" id=""" & strBaseID & "Item" & intListID.ToString & """ " & strMouseOver & " " & strMouseOut & " onmousemove=""return false;"" ondblclick=""return false;"" " & strClickAction & ">" & oMenuItemProperties.Text & "</td>"
            Else
                strReturnHTML = "<tr><td id=""" & strBaseID & "Item" & intListID.ToString & """ " & strItemWidth & " class=""" & strItemCssClass & """ " & strMouseOver & " " & strMouseOut & " onmousemove=""return false;"" ondblclick=""return false;"" " & strClickAction & ">" & strImageDiv & oMenuItemProperties.Text & strChildDiv & "</td></tr>"
            End If
        End If

        Return strReturnHTML

    End Function

    ''' <summary>
    ''' Copies recognised attributes by exact, case-sensitive name and ignores the rest. Missing
    ''' attributes keep the defaults: Enabled True, Separator False and empty strings.
    ''' </summary>
    Public Function GetItemAttributes(ByVal node As XmlNode) As MenuItemProperies

        Dim oReturnMenuItemProperies As New MenuItemProperies
        Dim attrColl As XmlAttributeCollection = node.Attributes
        Dim attr As XmlAttribute
        For Each attr In attrColl

            If String.Compare(attr.Name, "Text") = 0 Then
                oReturnMenuItemProperies.Text = attr.InnerXml
            End If
            If String.Compare(attr.Name, "Link") = 0 Then
                oReturnMenuItemProperies.Link = attr.InnerXml
            End If
            If String.Compare(attr.Name, "Target") = 0 Then
                oReturnMenuItemProperies.Target = attr.InnerXml
            End If
            If String.Compare(attr.Name, "OnClick") = 0 Then
                oReturnMenuItemProperies.OnClick = attr.InnerXml
            End If
            If String.Compare(attr.Name, "Role") = 0 Then
                oReturnMenuItemProperies.Role = attr.InnerXml
            End If
            If String.Compare(attr.Name, "Enabled") = 0 Then
                ' Only TRUE in any case enables the item. Any other value, even yes or 1, disables
                ' it.
                If attr.InnerXml.ToUpper = "TRUE" Then
                    oReturnMenuItemProperies.Enabled = True
                Else
                    oReturnMenuItemProperies.Enabled = False
                End If
            End If
            If String.Compare(attr.Name, "Separator") = 0 Then
                If attr.InnerXml.ToUpper = "TRUE" Then
                    oReturnMenuItemProperies.Separator = True
                Else
                    oReturnMenuItemProperies.Separator = False
                End If
            End If
            If String.Compare(attr.Name, "LeftIcon") = 0 Then
                oReturnMenuItemProperies.LeftIcon = attr.InnerXml
            End If
            If String.Compare(attr.Name, "Width") = 0 Then
                oReturnMenuItemProperies.Width = attr.InnerXml
            End If

        Next

        Return oReturnMenuItemProperies

    End Function

    ''' <summary>
    ''' Reads the menu-wide attributes from a MenuData element by exact, case-sensitive name.
    ''' EnableRootOnclick and EnableLeftIcons are true only for TRUE in any case.
    ''' </summary>
    Public Function GetMenuAttributes(ByVal node As XmlNode) As MenuProperies

        Dim oReturnMenuProperies As New MenuProperies
        Dim attrColl As XmlAttributeCollection = node.Attributes
        Dim attr As XmlAttribute
        For Each attr In attrColl

            If String.Compare(attr.Name, "MenuType") = 0 Then
                Select Case attr.InnerXml.ToUpper
                    Case "MENUBAR"
                        ' MENUBAR and any unrecognised value give 1. Only SIDEBAR gives 2. With no
                        ' MenuType attribute at all, the value stays 0.
                        oReturnMenuProperies.MenuType = 1
                    Case "SIDEBAR"
                        oReturnMenuProperies.MenuType = 2
                    Case Else
                        oReturnMenuProperies.MenuType = 1
                End Select
            End If
            If String.Compare(attr.Name, "BaseID") = 0 Then
                oReturnMenuProperies.BaseID = attr.InnerXml
            End If
            If String.Compare(attr.Name, "EnableRootOnclick") = 0 Then
                If attr.InnerXml.ToUpper = "TRUE" Then
                    oReturnMenuProperies.EnableRootOnclick = True
                Else
                    oReturnMenuProperies.EnableRootOnclick = False
                End If
            End If
            If String.Compare(attr.Name, "EnableLeftIcons") = 0 Then
                If attr.InnerXml.ToUpper = "TRUE" Then
                    oReturnMenuProperies.LeftIconsEnabled = True
                Else
                    oReturnMenuProperies.LeftIconsEnabled = False
                End If
            End If
            If String.Compare(attr.Name, "DefaultLeftIcon") = 0 Then
                oReturnMenuProperies.DefaultLeftIcon = attr.InnerXml
            End If
            If String.Compare(attr.Name, "ExpandIcon") = 0 Then
                oReturnMenuProperies.ExpandIcon = attr.InnerXml
            End If
            If String.Compare(attr.Name, "ImageBaseURL") = 0 Then
                oReturnMenuProperies.ImageBaseURL = attr.InnerXml
            End If
            If String.Compare(attr.Name, "SeparatorImage") = 0 Then
                oReturnMenuProperies.SeparatorImage = attr.InnerXml
            End If

        Next

        Return oReturnMenuProperies

    End Function

    ''' <summary>
    ''' Per-item settings filled by GetItemAttributes. A new instance is made for each item, so
    ''' CreateItemHTML can rewrite Text without affecting other items.
    ''' </summary>
    Public Class MenuItemProperies

        Private strText As String = ""
        Private strWidth As String = ""
        Private strLink As String = ""
        Private strTarget As String = ""
        Private strLeftIcon As String = ""
        Private strOnClick As String = ""
        Private strRole As String = ""
        Private blnEnabled As Boolean = True
        Private blnSeparator As Boolean = False


        Public Property Link() As String
            Get
                Return strLink
            End Get
            Set(ByVal value As String)
                strLink = value
            End Set
        End Property

        Public Property Target() As String
            Get
                Return strTarget
            End Get
            Set(ByVal value As String)
                strTarget = value
            End Set
        End Property

        Public Property OnClick() As String
            Get
                Return strOnClick
            End Get
            Set(ByVal value As String)
                strOnClick = value
            End Set
        End Property

        Public Property Text() As String
            Get
                Return strText
            End Get
            Set(ByVal value As String)
                strText = value
            End Set
        End Property

        Public Property Width() As String
            Get
                Return strWidth
            End Get
            Set(ByVal value As String)
                strWidth = value
            End Set
        End Property

        Public Property Role() As String
            Get
                Return strRole
            End Get
            Set(ByVal value As String)
                strRole = value
            End Set
        End Property

        Public Property Enabled() As Boolean
            Get
                Return blnEnabled
            End Get
            Set(ByVal value As Boolean)
                blnEnabled = value
            End Set
        End Property

        Public Property Separator() As Boolean
            Get
                Return blnSeparator
            End Get
            Set(ByVal value As Boolean)
                blnSeparator = value
            End Set
        End Property

        Public Property LeftIcon() As String
            Get
                Return strLeftIcon
            End Get
            Set(ByVal value As String)
                strLeftIcon = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Menu-wide settings for one MenuData element, read by both render methods.
    ''' </summary>
    Public Class MenuProperies

        ''' <summary>
        ''' 1 is menubar and 2 is sidebar. The default 0 matches no layout branch in the render
        ''' methods.
        ''' </summary>
        Private intMenuType As Integer = 0
        Private strBaseID As String = ""
        Private blnEnableRootOnclick As Boolean = False
        Private blnLeftIconsEnabled As Boolean = False
        Private strDefaultLeftIcon As String = ""
        Private strExpandIcon As String = ""
        Private strImageBaseURL As String = ""
        Private strSeparatorImage As String = ""


        Public Property MenuType() As Integer
            Get
                Return intMenuType
            End Get
            Set(ByVal value As Integer)
                intMenuType = value
            End Set
        End Property

        Public Property BaseID() As String
            Get
                Return strBaseID
            End Get
            Set(ByVal value As String)
                strBaseID = value
            End Set
        End Property

        Public Property EnableRootOnclick() As Boolean
            Get
                Return blnEnableRootOnclick
            End Get
            Set(ByVal value As Boolean)
                blnEnableRootOnclick = value
            End Set
        End Property

        Public Property LeftIconsEnabled() As Boolean
            Get
                Return blnLeftIconsEnabled
            End Get
            Set(ByVal value As Boolean)
                blnLeftIconsEnabled = value
            End Set
        End Property

        Public Property DefaultLeftIcon() As String
            Get
                Return strDefaultLeftIcon
            End Get
            Set(ByVal value As String)
                strDefaultLeftIcon = value
            End Set
        End Property

        Public Property ExpandIcon() As String
            Get
                Return strExpandIcon
            End Get
            Set(ByVal value As String)
                strExpandIcon = value
            End Set
        End Property

        Public Property ImageBaseURL() As String
            Get
                Return strImageBaseURL
            End Get
            Set(ByVal value As String)
                strImageBaseURL = value
            End Set
        End Property

        Public Property SeparatorImage() As String
            Get
                Return strSeparatorImage
            End Get
            Set(ByVal value As String)
                strSeparatorImage = value
            End Set
        End Property

    End Class

End Class
