Imports AlreRen.belroLor.Library
Imports AlreRen.versaMenuDN4
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports AlreRen.belroLor.CDSystem

Public Class versaEdit
    Inherits System.Web.UI.Page

    Public strDataField As String = ""
    Public strDataValue As String = ""
    Public oGlobalSettings As New GlobalSettings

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
        ' Put user code to initialize the page here
        Dim strSelectTag As String = ""

        ' dfield and edittxt keep their empty defaults when the form field is missing or blank.
        If Trim(Request.Form("dfield")) <> "" Then
            strDataField = Trim(Request.Form("dfield"))
        End If

        If Trim(Request.Form("edittxt")) <> "" Then
            strDataValue = Trim(Request.Form("edittxt"))
        End If

        Me.Set_VersaSRSTags()

        Dim VM1 As UserControl = CType(LoadControl("~/Controls/versaMenu/VersaMenuControl.ascx"), UserControl)
        ' A non-empty dfield switches the menu to the "Special" role.
        If strDataField <> "" Then
            strSelectTag = "Special"
        Else
            strSelectTag = ""
        End If
        CType(VM1, AlreRen.versaMenuDN4.versaMenuControl).role = strSelectTag
        ' The ID is assigned before the control is added to plc1, so its ID is the same on every
        ' request.
        VM1.ID = "VM1"

        Dim strPath As String = Request.PhysicalPath

        ' Create and load the XML document. 
        Dim doc As New System.Xml.XmlDocument()
        ' The menu file sits in the folder of the requested page.
        ' "C:\site\Controls\versaEdit\versaEdit.aspx" gives
        ' "C:\site\Controls\versaEdit\versaEdit_MainMenu.xml". Load throws if the file is absent.
        doc.Load(Microsoft.VisualBasic.Left(strPath, InStrRev(strPath, IO.Path.DirectorySeparatorChar)) & "versaEdit_MainMenu.xml")

        Dim blnCustom1Found As Boolean = False


        Dim nodeList As System.Xml.XmlNodeList
        Dim node As System.Xml.XmlNode
        Dim attrib As System.Xml.XmlAttribute
        ' Create the node list.
        nodeList = doc.GetElementsByTagName("MenuItem")

        For Each node In nodeList
            ' The flag is recalculated for each node, from its Text attribute only.
            For Each attrib In node.Attributes
                If attrib.Name = "Text" Then
                    If attrib.Value = "Custom1" Then
                        blnCustom1Found = True
                    Else
                        blnCustom1Found = False
                    End If
                End If
            Next

            'if Custom1 menu item was found then insert some dynamic menu items here
            If blnCustom1Found = True Then
                ' Get the parent node.
                Dim parentNode As System.Xml.XmlNode = node.ParentNode

                ' Each item goes directly after the same node, so they end up in reverse order:
                ' Custom1, Sample 5, Sample 4, Sample 3, Sample 2, Sample 1.
                For intLoop As Integer = 1 To 5
                    Dim strMenuName As String = "Sample " & intLoop.ToString()

                    ' Create a MenuItem node.
                    Dim elem As System.Xml.XmlElement = doc.CreateElement("MenuItem")
                    ' Set an attribute. You can add any attributes just for storing purposes, it doesn't matter
                    elem.SetAttribute("Text", strMenuName)
                    ' Insert the MenuItem node after the current node.
                    parentNode.InsertAfter(elem, node)
                Next
                ' The list from GetElementsByTagName is live, so the new MenuItem elements would
                ' join the loop. Stopping here also means only the first Custom1 is expanded.
                Exit For
            End If
        Next

        ' Serialized after the insertions, so the menu gets the added items.
        CType(VM1, AlreRen.versaMenuDN4.versaMenuControl).xmlDoc = doc.OuterXml

        VM1.Visible = True
        Me.plc1.Controls.Add(VM1)
        Me.Page.DataBind()

    End Sub

    ''' <summary>
    ''' Adds a placeholder with an empty value, then each system tag, with the tag as both text and
    ''' value. SysTags is read from index 1 to Count. Always returns True.
    ''' </summary>
    Public Function Set_VersaSRSTags() As Boolean

        Dim intLoop As Integer = 0

        lstVersaSRSTags.Items.Add(New ListItem("{ Template Tags }", ""))
        For intLoop = 1 To oGlobalSettings.SysTags.Count
            lstVersaSRSTags.Items.Add(New ListItem(oGlobalSettings.SysTags.Item(intLoop), oGlobalSettings.SysTags.Item(intLoop)))
        Next
        lstVersaSRSTags.DataBind()

        Return True
    End Function
End Class
