' Shows a single knowledge-base article and records a reader's rating of it. On first request
' Page_Load reads configuration and loads the article named by the kbaid query value through
' KnowledgeBase. It then reads footer settings from an XML file, builds the applies-to list, hides
' unpublished sections, fills the related-articles and attachments lists from SQL queries, and
' binds the page. The article id is kept in the hidden kbaid field, so that on postback the chosen
' radio button becomes a feedback number saved against that article. CheckAttachment gives each
' attachment row an icon based on its file extension.
Imports System.Configuration
Imports System.Text
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml

Imports System.Data
Imports System.Data.SqlClient

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


Partial Public Class kbview
    Inherits System.Web.UI.Page

    Private strKBTitle As String = String.Empty
    Private strTitle As String = String.Empty
    Private strProvidedBy As String = String.Empty
    Private strProvidedByEmail As String = String.Empty
    Private strPoweredBy As String = String.Empty
    Private strPoweredByURL As String = String.Empty
    Private strImagePath As String = String.Empty
    ''' <summary>
    ''' Connection string, base URL, article id and region are all set in Page_Load before any
    ''' article data is read from it.
    ''' </summary>
    Public oKnowledgeBase As New KnowledgeBase
    ''' <summary>
    ''' Either 1 (show only public articles) or 0; Show_AdditionalResources also reads it, so
    ''' Page_Load must set it before that call.
    ''' </summary>
    Private intPAOnly As Integer = 0
    Private strConnectionString As String = String.Empty

    ''' <summary>
    ''' Read once per page instance as a field initializer; a missing Region setting converts to 0,
    ''' while non-numeric text makes the conversion throw when the page is built.
    ''' </summary>
    Private intRegionID As Integer = CType(ConfigurationManager.AppSettings("Region"), Integer)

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

    Public Property KBTitle() As String
        Get
            Return strKBTitle
        End Get
        Set(ByVal Value As String)
            strKBTitle = Value
        End Set
    End Property
    Public Property ProvidedBy() As String
        Get
            Return strProvidedBy
        End Get
        Set(ByVal Value As String)
            strProvidedBy = Value
        End Set
    End Property
    Public Property ProvidedByEmail() As String
        Get
            Return strProvidedByEmail
        End Get
        Set(ByVal Value As String)
            strProvidedByEmail = Value
        End Set
    End Property
    Public Property PoweredBy() As String
        Get
            Return strPoweredBy
        End Get
        Set(ByVal Value As String)
            strPoweredBy = Value
        End Set
    End Property
    Public Property PoweredByURL() As String
        Get
            Return strPoweredByURL
        End Get
        Set(ByVal Value As String)
            strPoweredByURL = Value
        End Set
    End Property
    Public Property ImagePath() As String
        Get
            Return strImagePath
        End Get
        Set(ByVal Value As String)
            strImagePath = Value
        End Set
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Dim ConnectionStringSettings As ConnectionStringSettingsCollection = WebConfigurationManager.ConnectionStrings
        ' The collection returns Nothing for an unknown name, so a missing KBDSN entry fails here
        ' with a null reference before anything else runs.
        strConnectionString = ConnectionStringSettings("KBDSN").ConnectionString

        Dim intArticleID As Integer = 0
        Dim intFeedback As Integer = 0

        Dim strApplies As StringBuilder = New StringBuilder

        oKnowledgeBase.ConnectionString = strConnectionString
        oKnowledgeBase.KBBaseURL = ConfigurationManager.AppSettings.Item("KBBaseURL")

        strKBTitle = ConfigurationManager.AppSettings.Item("KBTitle")
        Me.Title = strKBTitle

        ' Any numeric value other than 1 is forced to 0, and a missing or non-numeric value leaves
        ' the default 0; for example "2" gives 0.
        If IsNumeric(ConfigurationManager.AppSettings.Item("KBPublicAccessOnly")) = True Then
            intPAOnly = CType(ConfigurationManager.AppSettings.Item("KBPublicAccessOnly"), Integer)
            If intPAOnly <> 1 Then
                intPAOnly = 0
            End If
        End If

        ' ImagePath is later joined directly to an icon file name, so KBImagePath needs its own
        ' trailing separator.
        Me.ImagePath = ConfigurationManager.AppSettings.Item("KBImagePath")

        ' The first request loads and shows the article; any postback can only come from the vote
        ' form, so it is treated as a vote.
        If Me.IsPostBack = False Then
            'First Time Through
            Me.divVote.Visible = True
            Me.divVoteComplete.Visible = False


            ' Without a numeric kbaid nothing is loaded and DataBind is skipped, leaving only the
            ' vote controls shown.
            If IsNumeric(Request.QueryString.Item("kbaid")) = True Then
                intArticleID = CType(Request.QueryString.Item("kbaid"), Integer)
                oKnowledgeBase.ArticleID = intArticleID
                oKnowledgeBase.Region = intRegionID

                oKnowledgeBase.GetKnowledgeBaseArticle()

                ' Redirect ends the response here, so a non-public article in public-only mode
                ' never reaches the rendering steps below.
                If intPAOnly = 1 AndAlso oKnowledgeBase.EnablePublicAccess = False Then
                    Response.Redirect("kbblank.aspx")
                End If

                Me.Get_Settings()

                ' Each non-empty group becomes one list item; empty groups add nothing, so no
                ' groups gives an empty list.
                If oKnowledgeBase.ArticleGroup1 <> "" Then
                    strApplies.Append("<li>" & oKnowledgeBase.ArticleGroup1 & "</li>")
                End If
                If oKnowledgeBase.ArticleGroup2 <> "" Then
                    strApplies.Append("<li>" & oKnowledgeBase.ArticleGroup2 & "</li>")
                End If
                If oKnowledgeBase.ArticleGroup3 <> "" Then
                    strApplies.Append("<li>" & oKnowledgeBase.ArticleGroup3 & "</li>")
                End If
                If oKnowledgeBase.ArticleGroup4 <> "" Then
                    strApplies.Append("<li>" & oKnowledgeBase.ArticleGroup4 & "</li>")
                End If
                If oKnowledgeBase.ArticleGroup5 <> "" Then
                    strApplies.Append("<li>" & oKnowledgeBase.ArticleGroup5 & "</li>")
                End If

                ' Sections are only ever hidden here, never made visible, so their shown state
                ' comes from the page markup.
                If oKnowledgeBase.PublishSection1 = False Then
                    Me.divSection1.Visible = False
                End If
                If oKnowledgeBase.PublishSection2 = False Then
                    Me.divSection2.Visible = False
                End If
                If oKnowledgeBase.PublishSection3 = False Then
                    Me.divSection3.Visible = False
                End If
                If oKnowledgeBase.PublishSection4 = False Then
                    Me.divSection4.Visible = False
                End If
                If oKnowledgeBase.PublishSection5 = False Then
                    Me.divSection5.Visible = False
                End If
                If oKnowledgeBase.PublishSection6 = False Then
                    Me.divSection6.Visible = False
                End If
                If oKnowledgeBase.PublishSection7 = False Then
                    Me.divSection7.Visible = False
                End If


                Me.Show_AdditionalResources(intArticleID)

                'Load Attachments
                Me.Show_Attachments(intArticleID)


                ' The id is kept in a hidden field because the vote postback has no query-string
                ' article id of its own.
                Me.kbaid.Value = intArticleID.ToString
                Me.ltAppliesTo.Text = strApplies.ToString

                ' Runs last so that binding sees the loaded article, settings and lists.
                Me.DataBind()
            End If
        Else
            'We need to Process the Vote and hide the controls and show message.
            Me.divVote.Visible = False
            Me.divVoteComplete.Visible = True

            ' Later radio buttons override earlier ones, and if none is checked the feedback saved
            ' is 0.
            intFeedback = 0
            If Me.rbRadio1.Checked = True Then
                intFeedback = 1
            End If
            If Me.rbRadio2.Checked = True Then
                intFeedback = 2
            End If
            If Me.rbRadio3.Checked = True Then
                intFeedback = 3
            End If
            ' A tampered or empty hidden field skips saving, yet the completion message above is
            ' still shown.
            If IsNumeric(Me.kbaid.Value) = True Then
                intArticleID = CType(Me.kbaid.Value, Integer)
                oKnowledgeBase.SetFeedback(intArticleID, intFeedback)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Always returns True; any failure to find or parse the file surfaces as an exception instead.
    ''' </summary>
    Public Function Get_Settings() As Boolean
        Dim strSettingsFileName As String = String.Empty
        Dim strPath As String = String.Empty
        Dim xmlDoc As XmlDocument = New XmlDocument


        strPath = Request.PhysicalApplicationPath
        ' Keeps the application path up to and including its last separator, then appends the
        ' settings file name.
        strSettingsFileName = Left(strPath, InStrRev(strPath, IO.Path.DirectorySeparatorChar, -1, CompareMethod.Binary)) & "\kbsettings.xml"

        xmlDoc.Load(strSettingsFileName)

        Dim xmlSettings As XmlNodeList = xmlDoc.GetElementsByTagName("Settings")
        Dim xmlSetting As XmlNode
        For Each xmlSetting In xmlSettings
            Dim xmlSettingOptions As XmlNodeList = xmlSetting.ChildNodes
            Dim xmlSettingOption As XmlNode
            For Each xmlSettingOption In xmlSettingOptions
                ' Names are compared case-sensitively, and when several Settings elements repeat
                ' an option, the last one read wins.
                If String.Compare(xmlSettingOption.Name, "Title") = 0 Then
                    ' Title is held only in a private field and is not exposed through a property.
                    strTitle = xmlSettingOption.InnerXml
                End If
                If String.Compare(xmlSettingOption.Name, "ProvidedBy") = 0 Then
                    strProvidedBy = xmlSettingOption.InnerXml
                End If
                If String.Compare(xmlSettingOption.Name, "ProvidedByEmail") = 0 Then
                    strProvidedByEmail = xmlSettingOption.InnerXml
                End If
                If String.Compare(xmlSettingOption.Name, "PoweredBy") = 0 Then
                    strPoweredBy = xmlSettingOption.InnerXml
                End If
                If String.Compare(xmlSettingOption.Name, "PoweredByURL") = 0 Then
                    strPoweredByURL = xmlSettingOption.InnerXml
                End If
            Next
        Next

        Return True
    End Function
    ''' <summary>
    ''' Finds articles linked to this one through type-9 rows in tbl_RecordKBArticles, whichever
    ''' side of the link holds this article.
    ''' </summary>
    Public Function Show_AdditionalResources(ByVal intArticleID As Integer) As Boolean
        Dim strSQL As String = String.Empty
        Dim ds As New DataSet
        Dim sb As New SqlDatabase(strConnectionString)

        ' In both halves of the union the RecordID column holds the related article, whose title
        ' and date are joined in. For example, article 42 linked by rows (ArticleID 42, RecordID
        ' 57) and (ArticleID 57, RecordID 42) yields the same row twice, and UNION keeps just one.
        strSQL = "SELECT dbo.tbl_RecordKBArticles.RecordID AS RecordID, dbo.tbl_RecordKBArticles.ArticleID AS ArticleID, dbo.tbl_kbarticles.ArticleTitle, dbo.tbl_kbarticles.ArticleDate FROM dbo.tbl_RecordKBArticles INNER JOIN dbo.tbl_kbarticles ON dbo.tbl_RecordKBArticles.RecordID = dbo.tbl_kbarticles.ArticleID WHERE (dbo.tbl_RecordKBArticles.ArticleID = " & intArticleID.ToString & ") AND (dbo.tbl_RecordKBArticles.RecordTypeID = 9)"

        ' The public filter applies to the related article, not to the one being viewed.
        If intPAOnly = 1 Then
            strSQL += " AND (dbo.tbl_kbarticles.EnablePublicAccess = 1)"
        End If

        strSQL += " UNION SELECT dbo.tbl_RecordKBArticles.ArticleID AS RecordID, dbo.tbl_RecordKBArticles.RecordID AS ArticleID, dbo.tbl_kbarticles.ArticleTitle, dbo.tbl_kbarticles.ArticleDate FROM dbo.tbl_RecordKBArticles INNER JOIN dbo.tbl_kbarticles ON dbo.tbl_RecordKBArticles.ArticleID = dbo.tbl_kbarticles.ArticleID WHERE (dbo.tbl_RecordKBArticles.RecordID = " & intArticleID.ToString & ") AND (dbo.tbl_RecordKBArticles.RecordTypeID = 9) "

        If intPAOnly = 1 Then
            strSQL += " AND (dbo.tbl_kbarticles.EnablePublicAccess = 1)"
        End If

        ' This ORDER BY sorts the combined union result by article date.
        strSQL += " ORDER BY dbo.tbl_kbarticles.ArticleDate"

        ds = sb.ExecuteDataSet(CommandType.Text, strSQL)
        Me.repAdditionalResources.DataSource = ds.Tables(0).DefaultView
        Me.repAdditionalResources.DataBind()

        ' The whole block is hidden when there are no related articles, rather than showing an
        ' empty list.
        If ds.Tables(0).Rows.Count = 0 Then
            Me.divAdditionalResources.Visible = False
        End If

        ds.Dispose()
        ds = Nothing
        sb = Nothing

        Return True
    End Function
    Public Function Show_Attachments(ByVal intArticleID As Integer) As Boolean
        Dim strSQL As String = String.Empty
        Dim ds As New DataSet
        Dim sb As New SqlDatabase(strConnectionString)

        ' Lists every attachment of the article, sorted by file name, without any public-access
        ' filter.
        strSQL = "SELECT tbl_kbarticlesattach.ArticleID, tbl_kbarticlesattach.SeqNum, tbl_kbarticlesattach.DateEntered, tbl_kbarticlesattach.FileName, tbl_kbarticlesattach.FileSize, tbl_kbarticlesattach.SiteID FROM tbl_kbarticlesattach WHERE ArticleID = " & intArticleID.ToString & " Order By Filename"

        ds = sb.ExecuteDataSet(CommandType.Text, strSQL)
        Me.gvAttachments.DataSource = ds.Tables(0).DefaultView
        Me.gvAttachments.GridLines = GridLines.None
        Me.gvAttachments.DataBind()

        ' Hides the attachments block when the article has none.
        If ds.Tables(0).Rows.Count = 0 Then
            Me.divAttachments.Visible = False
        End If

        ds.Dispose()
        ds = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Runs per GridView row; header and footer rows are skipped, and each data row's template must
    ''' contain an imgAttach image control.
    ''' </summary>
    Public Sub CheckAttachment(Sender As Object, e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim rowView As DataRowView = CType(e.Row.DataItem, DataRowView)
            Dim strFileName As String = String.Empty
            Dim strFileExtension As String = String.Empty
            Dim strImageName As String = String.Empty

            If Not IsDBNull(rowView("FileName")) Then
                strFileName = CStr(rowView("FileName"))

                If Len(strFileName) <> 0 Then
                    ' Takes the text after the last dot. For "report.pdf" the dot is at 7, so Mid
                    ' starts at 8 with a length of 4 and, clamped to the string's end, returns
                    ' "pdf".
                    If InStrRev(strFileName, ".", -1, CompareMethod.Text) > 0 Then
                        strFileExtension = Mid$(strFileName, InStrRev(strFileName, ".", -1, CompareMethod.Text) + 1, strFileName.Length - InStrRev(strFileName, ".", -1, CompareMethod.Text) + 1)
                    End If
                End If
            End If
            ' Matching is case-insensitive through ToUpper; a name without a dot, an empty name or
            ' a null name falls to the unknown icon.
            Select Case strFileExtension.ToUpper
                Case "DOC", "DOCX", "RTF"
                    strImageName = "msword1.png"
                Case "PDF"
                    strImageName = "pdf.png"
                Case "XLS", "XLSX"
                    strImageName = "msexcel1.png"
                Case "XML"
                    strImageName = "xml1.png"
                Case "JPG", "GIF", "BMP", "PNG"
                    strImageName = "image.png"
                Case "ZIP"
                    strImageName = "zip1.png"
                Case "EXE", "MSI"
                    strImageName = "setup1.png"
                Case Else
                    strImageName = "unknown.png"
            End Select

            Dim imgAttach As HtmlControls.HtmlImage
            imgAttach = CType(e.Row.FindControl("imgAttach"), HtmlControls.HtmlImage)
            imgAttach.Src = Me.ImagePath & strImageName

        End If
    End Sub


End Class
