Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Xml

Public Class KnowledgeBaseSearchControl
       Inherits System.Web.UI.UserControl

	Protected WithEvents hdnKBMode As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents hdnPageNum As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents hdnMaxPages As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents txtSearchFor As System.Web.UI.WebControls.TextBox
	Protected WithEvents lstUsing As System.Web.UI.HtmlControls.HtmlSelect
	Protected WithEvents lstCategory As System.Web.UI.WebControls.DropDownList
	Protected WithEvents btnSearch As System.Web.UI.WebControls.Button
	Protected WithEvents spanResultsHeader As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents dgSearchResults As System.Web.UI.WebControls.DataGrid
	Protected WithEvents ltSystemMsg As System.Web.UI.WebControls.Literal
	Protected WithEvents spanResultsFooter As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents spanPrevious As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents lnkPrevious As System.Web.UI.WebControls.LinkButton
	Protected WithEvents spanSpacer As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents spanNext As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents lnkNext As System.Web.UI.WebControls.LinkButton
	Protected WithEvents dgCategories As System.Web.UI.WebControls.DataGrid

	'Variables for Knowledge Base Configuration Settings
	Dim strConnectionString As String = String.Empty
	Dim strKBBaseURL As String = System.Configuration.ConfigurationManager.AppSettings("KBBaseURL")
	Dim intSearchMode As Integer = 0
	Dim intKBMode As Integer = 0

	'Variables for Passed Control Properties
	Dim intCategoryID As Integer = 0

	'Variable for Search Results Timer
	Dim intElapsed As Integer = 1

	'Variables for Search Results
	Dim intPAOnly As Integer = 0
	Dim intMaxPages As Integer = 0
	Dim intPageSize As Integer = 10
	Dim intPageNum As Integer = 1
	Dim intSearchUsing As Integer = 1
	Dim intTotalRecords As Integer = 0
	Dim strSearchCategory As String = String.Empty
	Dim strSearchFor As String = String.Empty
	Dim strResultsRange As String = String.Empty
	Dim strSearchTime As String = String.Empty
	Dim intResultStart As Integer = 0
	Dim intResultEnd As Integer = 0

	'Variables for Knowledge Base Settings
	Dim strTitle As String = String.Empty
	Dim strProvidedBy As String = String.Empty
	Dim strProvidedByEmail As String = String.Empty
	Dim strPoweredBy As String = String.Empty
	Dim strPoweredByURL As String = String.Empty
	Dim strImagePath As String = String.Empty

	'Variables for Knowledge Base RSS
	Dim blnEnableRSS As Boolean = False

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

#Region " Control Properties "

	Property SearchCategory() As String
		Get
			Return strSearchCategory
		End Get
		Set(Value As String)
			strSearchCategory = Value
		End Set
	End Property

	Property SearchFor() As String
		Get
			Return strSearchFor
		End Get
		Set(Value As String)
			strSearchFor = Value
		End Set
	End Property

	Property ResultStart() As Integer
		Get
			Return intResultStart
		End Get
		Set(Value As Integer)
			intResultStart = Value
		End Set
	End Property

	Property ResultEnd() As Integer
		Get
			Return intResultEnd
		End Get
		Set(Value As Integer)
			intResultEnd = Value
		End Set
	End Property

	Property ResultsRange() As String
		Get
			Return strResultsRange
		End Get
		Set(Value As String)
			strResultsRange = Value
		End Set
	End Property

	Property SearchTime() As String
		Get
			Return strSearchTime
		End Get
		Set(Value As String)
			strSearchTime = Value
		End Set
	End Property

	Property Title() As String
		Get
			Return strTitle
		End Get
		Set(Value As String)
			strTitle = Value
		End Set
	End Property

	Property ProvidedBy() As String
		Get
			Return strProvidedBy
		End Get
		Set(Value As String)
			strProvidedBy = Value
		End Set
	End Property

	Property ProvidedByEmail() As String
		Get
			Return strProvidedByEmail
		End Get
		Set(Value As String)
			strProvidedByEmail = Value
		End Set
	End Property

	Property PoweredBy() As String
		Get
			Return strPoweredBy
		End Get
		Set(Value As String)
			strPoweredBy = Value
		End Set
	End Property

	Property PoweredByURL() As String
		Get
			Return strPoweredByURL
		End Get
		Set(Value As String)
			strPoweredByURL = Value
		End Set
	End Property

	Property KBBaseURL() As String
		Get
			Return strKBBaseURL
		End Get
		Set(Value As String)
			strKBBaseURL = Value
		End Set
	End Property

	Property ImagePath() As String
		Get
			Return strImagePath
		End Get
		Set(Value As String)
			strImagePath = Value
		End Set
	End Property

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'********************************************************************************
		' Page Variables and Objects
		'	strConnectionString = Connection String to Database
		'********************************************************************************

		'********************************************************************************
		' Get Web Site Settings
		'********************************************************************************
		Dim objSettings As ConnectionStringSettingsCollection
		objSettings = System.Web.Configuration.WebConfigurationManager.ConnectionStrings
		strConnectionString = objSettings.Item("KBDSN").ConnectionString

		'********************************************************************************
		' Get Search Module Setting
		'********************************************************************************
		If IsNumeric(ConfigurationManager.AppSettings("KBSearchModule")) Then
			If CInt(ConfigurationManager.AppSettings("KBSearchModule")) = 1 Then
				intSearchMode = 1
			Else
				intSearchMode = 0
			End If
		Else
			intSearchMode = 0
		End If

		'********************************************************************************
		' Get Public Access Only Setting
		'********************************************************************************
		If IsNumeric(ConfigurationManager.AppSettings("KBPublicAccessOnly")) Then
			intPAOnly = CInt(ConfigurationManager.AppSettings("KBPublicAccessOnly"))
			If intPAOnly <> 1 Then
				intPAOnly = 0
			End If
		End If

		'********************************************************************************
		' Knowledge Base RSS Flag
		'********************************************************************************
		If IsNumeric(ConfigurationManager.AppSettings("EnableRSS")) Then
			If CInt(ConfigurationManager.AppSettings("EnableRSS")) = 1 Then
				blnEnableRSS = True
			Else
				blnEnableRSS = False
			End If
		End If

		'********************************************************************************
		' Set default image paths
		'********************************************************************************
		ImagePath = ConfigurationManager.AppSettings("KBImagePath")

		'********************************************************************************
		' Load KB Configuration Settings
		'********************************************************************************
		Get_Settings()

		'********************************************************************************
		' Set default button for search input
		'********************************************************************************
		SetDefaultButton(txtSearchFor, btnSearch)

           'Knowledge Base Page Load
           If Page.IsPostBack = False Then

               'Get the Knowledge Base Mode from querystring variables
               If IsNumeric(Request.QueryString("kbmode")) Then
                   intKBMode = CInt(Request.QueryString("kbmode"))
                   If intKBMode <> 1 Then
                       intKBMode = 0
                   End If
               Else
                   intKBMode = 0
               End If

               'Set default search category to All Results
               strSearchCategory = "All Results"
               strSearchTime = ""

               'Hide Results Header and Footer
               spanResultsHeader.Visible = False
               spanResultsFooter.Visible = False

               'Pass Hidden Field Values
               hdnKBMode.Value = intKBMode.ToString

               'Populate Controls
               lstUsing.SelectedIndex = intSearchUsing - 1
               txtSearchFor.Focus()

               'Bind Page Data
               Page.DataBind()

               'Set selected category list
               Set_CategoryList(intCategoryID)

           End If

           'Load Category Objects
           Set_Categories()

       End Sub

       '---------------------------------------------------------------------------------------
       ' Procedure	: SetDefaultButton
       ' DataTime	: 5/11/2007 5:29 PM
       ' Purpose	: Sets Enter key press on text box to click default button
       '---------------------------------------------------------------------------------------
       Private Sub SetDefaultButton(ByVal txt As TextBox, ByVal defaultButton As Button)
           txt.Attributes.Add("onkeydown", "fnKBTrapKD(" & defaultButton.ClientID & ",event)")
       End Sub

       '---------------------------------------------------------------------------------------
       ' Procedure	: Set_CategoryList
       ' DataTime	: 6/11/2007 2:16 PM
       ' Purpose	: Get Selected Category List
       '---------------------------------------------------------------------------------------
       Public Function Set_CategoryList(ByVal intListValue As Integer) As Boolean

           Dim intLoop As Integer = 0
           Dim objList As New DataSet
           Dim strQuery As String = String.Empty
           Dim objNewRow As DataRow

           'Get Category List
           strQuery = "SELECT CategoryID, CategoryTitle From tbl_kbcategory WHERE KBID = 1 ORDER BY CategoryTitle"
           objList = New SqlDatabase(strConnectionString).ExecuteDataSet(CommandType.Text, strQuery)

           'Add All Results Row
           objNewRow = objList.Tables(0).NewRow
           objNewRow("CategoryID") = 0
           objNewRow("CategoryTitle") = "All Results"
           objList.Tables(0).Rows.InsertAt(objNewRow, 0)

           'Bind Categores
           lstCategory.DataSource = objList.Tables(0).DefaultView
           lstCategory.DataValueField = "CategoryID"
           lstCategory.DataTextField = "CategoryTitle"
           lstCategory.DataBind()

           'If optional list item passed to this function see if it is in list
           If intListValue <> 0 Then
               intLoop = lstCategory.Items.IndexOf(lstCategory.Items.FindByValue(intListValue.ToString))
               'If selected value is in list then set it
               If intLoop <> -1 Then
                   lstCategory.SelectedIndex = intLoop
               End If
           End If

           ' Cleanup
           objList.Dispose()
           objList = Nothing

           Return True

       End Function

       '---------------------------------------------------------------------------------------
       ' Procedure	: Set_Categories
       ' DataTime	: 12/28/2007 6:59 PM
       ' Purpose	: Populates list of controls
       '---------------------------------------------------------------------------------------
       Public Function Set_Categories() As Boolean

           'Variable to call data
           Dim objCategories As New DataSet
           Dim strQuery As String = String.Empty

           Dim objNewRow As DataRow

           'Get Lookup Values
           strQuery = "SELECT CategoryID, CategoryTitle, CategoryDesc, RSSFeed FROM tbl_kbcategory WHERE KBID = 1 ORDER BY CategoryTitle"
           objCategories = New SqlDatabase(strConnectionString).ExecuteDataSet(CommandType.Text, strQuery)

           'Add All Results Row
           objNewRow = objCategories.Tables(0).NewRow
           objNewRow("CategoryID") = 0
           objNewRow("CategoryTitle") = "All Results"
           objCategories.Tables(0).Rows.InsertAt(objNewRow, 0)

           'Bind
           dgCategories.DataSource = objCategories.Tables(0).DefaultView
           dgCategories.DataBind()

           'Release resources
           objCategories.Dispose()
           objCategories = Nothing

           Return True

       End Function

       '---------------------------------------------------------------------------------------
       ' Procedure	: LinkButton_Command
       ' DataTime	: 6/30/2005 12:06 PM
       '---------------------------------------------------------------------------------------
       Public Sub LinkButton_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)

           'Get passed template object
           If e.CommandName = "UpdateCategory" Then
               If IsNumeric(e.CommandArgument) Then
                   intCategoryID = CInt(e.CommandArgument)
               End If
               intPageNum = 1
               KB_SearchByPage(1, intCategoryID)
           End If

       End Sub

       '---------------------------------------------------------------------------------------
       ' Procedure	: CheckCategory
       ' DataTime	: 6/30/2005 12:06 PM
       ' Purpose	: Datagrid ItemDataBound Event Procedure
       '---------------------------------------------------------------------------------------
       Public Sub CheckCategory(ByVal objSender As Object, ByVal objArgs As System.Web.UI.WebControls.DataGridItemEventArgs)

           'Execute the following code for Item or Alternating Item objects only, not Header, Footer, etc...
           If objArgs.Item.ItemType = ListItemType.Item Or _
                   objArgs.Item.ItemType = ListItemType.AlternatingItem Then

               'Setup link button and place in grid
               Dim objRowView As DataRowView
               Dim objLink As New LinkButton
               objRowView = objArgs.Item.DataItem

               'Highlight selected category cell
               If intCategoryID = CInt(objArgs.Item.DataItem("CategoryID")) Then
                   objArgs.Item.Attributes.Item("class") = "kbcategoryhighlight"
               End If

               'Set category link button
               objLink = objArgs.Item.FindControl("LinkButton1")
               objLink.CommandArgument = CInt(objArgs.Item.DataItem("CategoryID"))

               'Setup automated RSS feed link
               Dim objHyperLink As HyperLink
               objHyperLink = objArgs.Item.FindControl("lnkRSS")
               If IsDBNull(objRowView("RSSFeed")) = False Then
                   If CStr(objRowView("RSSFeed")) <> String.Empty Then
                       'Set URL for RSS
                       objHyperLink.NavigateUrl = objArgs.Item.DataItem("RSSFeed")
                   Else
                       objHyperLink.Visible = False
                   End If
               Else
                   objHyperLink.Visible = False
               End If


           End If

       End Sub

       '---------------------------------------------------------------------------------------
       ' Procedure	: OnTimer
       ' DataTime	: 6/30/2005 12:06 PM
       '---------------------------------------------------------------------------------------
       Public Sub OnTimer(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

           'Increment by 1 millisecond
           intElapsed = intElapsed + 1

       End Sub

       '---------------------------------------------------------------------------------------
       ' Procedure	: KB_SearchByPage
       ' DataTime	: 6/30/2005 12:06 PM
       '---------------------------------------------------------------------------------------
       Public Function KB_SearchByPage(ByVal intPageNum As Integer, ByVal intCategoryID As Integer) As Boolean

           '********************************************************************************
           'Page Variables and Objects
           '	strConnectionString = Connection String for Database
           '	objCategories = Table that stores Articles data
           '********************************************************************************
           'Article Database Field Variables
           '	arrSearchFields = Array to store search fields
           '	strSearch = String used to execute search operation SQL query
           '********************************************************************************
           Dim objCategories As New DataSet            'Categories Data Object
           Dim arrSearchFields(20) As String           'Array to fields used by search query
           Dim blnSearchUsingOR As Boolean = False     'Determines whether search query will use OR/AND

           'Loop Counters
           Dim arrSearchTerms() As String         'Keywords to search
           Dim strSearch As String = String.Empty      'Search query string
           Dim intSearchField As Integer = 0           'Loop counter over the data fields used in search operation
           Dim intKeywordsMaxCount As Integer = 0      'Total Number of Keywords
           Dim intSearchFieldsCount As Integer = 0     'Total Number of Data Fields used in search operation
           Dim j As Integer = 0                        'General loop counter
           Dim intMaxPages As Integer = 0              'Total Number of Pages

           Dim strCategoryFilter As String = String.Empty
           Dim intTotalRecords As Integer = 0

           Dim arrCategoryFilter(9, 2) As String
           Dim strKeywords As String = String.Empty
           Dim intPageSize As Integer = 0

           Dim objTimer As New System.Timers.Timer
           Dim objStopwatch As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
           Try

           'Setup Timer
           AddHandler objTimer.Elapsed, AddressOf OnTimer
           objTimer.Interval = 1
           objTimer.Enabled = True

           'Start Timer
           objTimer.Start()

           'Show Results Header
           spanResultsHeader.Visible = True
           spanResultsFooter.Visible = True

           '********************************************************************************
           ' Get Search Mode
           '********************************************************************************
           If IsNumeric(hdnKBMode.Value) Then
               intKBMode = CInt(hdnKBMode.Value)
               If intKBMode <> 1 Then
                   intKBMode = 0
               End If
           Else
               intKBMode = 0
           End If

           '********************************************************************************
           ' Get Max Pages From Search
           '********************************************************************************
           If IsNumeric(hdnMaxPages.Value) Then
               intMaxPages = CInt(hdnMaxPages.Value)
           Else
               intMaxPages = 0
           End If

           '********************************************************************************
           ' Get Page Size for Search
           '********************************************************************************
           If IsNumeric(System.Configuration.ConfigurationManager.AppSettings("KBPageSize")) Then
               intPageSize = Math.Abs(CInt(System.Configuration.ConfigurationManager.AppSettings("KBPageSize")))
               If intPageSize > 100 Then
                   intPageSize = 100
               End If
           Else
               intPageSize = 10
           End If

           '********************************************************************************
           ' Get Search Options
           '********************************************************************************
           intSearchUsing = CInt(Me.lstUsing.Value)
           strSearchFor = Me.txtSearchFor.Text
           Me.lstCategory.SelectedValue = intCategoryID
           strSearchCategory = Me.lstCategory.SelectedItem.Text

           '********************************************************************************
           ' Build Search Query for Articles
           '	Note: Loop through to build query
           '********************************************************************************
           'Set total numbers of fields to search, with actually results field in the array being zero indexed and the total number of available fields being one index for each column
           intSearchFieldsCount = 15

           'Place fields to be searched in an array
           arrSearchFields(1) = "ArticleTitle"
               arrSearchFields(2) = "ArticleGroup1"
               arrSearchFields(3) = "ArticleGroup2"
               arrSearchFields(4) = "ArticleGroup3"
               arrSearchFields(5) = "ArticleGroup4"
               arrSearchFields(6) = "ArticleGroup5"
               arrSearchFields(7) = "Section1"
               arrSearchFields(8) = "Section2"
               arrSearchFields(9) = "Section3"
               arrSearchFields(10) = "Section4"
               arrSearchFields(11) = "Section5"
               arrSearchFields(12) = "Section6"
               arrSearchFields(13) = "Section7"
               arrSearchFields(14) = "ArticleID"
               arrSearchFields(15) = "ArticleNum"

               ''Replace single quotes with two single quotes to escape SQL special characters in string
               strKeywords = strSearchFor
               strKeywords = Replace(strKeywords, "'", "''")

               ' Set search results to use Or/And depending on user preference
               Select Case intSearchUsing
                   Case 1
                       blnSearchUsingOR = True
                   Case 2
                       blnSearchUsingOR = False
                   Case Else
                       blnSearchUsingOR = True
               End Select

               ''Convert String to Array
               If blnSearchUsingOR = True Then
                   arrSearchTerms = strKeywords.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                   If arrSearchTerms.Length = 0 Then arrSearchTerms = New String() {strKeywords}
                   intKeywordsMaxCount = UBound(arrSearchTerms)
               Else
                   intKeywordsMaxCount = 0
                   ReDim arrSearchTerms(0)
                   arrSearchTerms(0) = strKeywords
               End If

               ' Pass SQL parameters
               Dim params(8) As SqlParameter

               ' If user chose to use KB rather than Full Text Search then build trandtional Sql Filter
               If intSearchMode <> 1 Then

                   ' Check to see if user chose to use ANY/OR or All/AND to contructs search parameters
               If intSearchUsing = 1 Then

                   ''Build search criteria string from uniqueidentifiers
                   strSearch = "("
                       For intSearchField = 1 To intSearchFieldsCount
                           For j = 0 To intKeywordsMaxCount
                               strSearch = strSearch & "tbl_kbarticles." & arrSearchFields(intSearchField) & " Like '%" & arrSearchTerms(j) & "%'"

                               If j <> intKeywordsMaxCount And intKeywordsMaxCount <> 0 Then
                                   strSearch = strSearch & " Or "
                               End If

                           Next
                           'Add Or Condition
                           If intSearchField <> intSearchFieldsCount Then strSearch = strSearch & " Or "
                       Next
                       strSearch = strSearch & ")"

                   End If


                   ' Check to see if user chose to use exact phrase or sentence to contruct search parameters
                   If intSearchUsing = 2 Then

                       ''Build Search Criteria String
                       strSearch = strSearch & "("

                       'Setup search criteria string from uniqueidentifiers
                       For intSearchField = 1 To intSearchFieldsCount
                           'Add where and criteria to Sql statement
                           strSearch = strSearch & "tbl_kbarticles." & arrSearchFields(intSearchField) & " Like '%" & strKeywords & "%'"
                           'Add Or Condition
                           If intSearchField <> intSearchFieldsCount Then strSearch = strSearch & " Or "
                       Next

                       strSearch = strSearch & ")"

                   End If

                   ' Category Criteria
                   If intCategoryID > 0 Then
                       strSearch = strSearch & " And (tbl_kbarticles.CategoryID = " + intCategoryID.ToString + ")"
                   End If

               End If

               If strKeywords <> "" Then

               ' IF ELSE for Stored Procedure
               Dim intSortBy As Integer = 1
               Dim intSortOrder As Integer = 1

               Dim db As SqlDatabase = New SqlDatabase(strConnectionString)
               Dim dbCommandWrapper As DbCommand = Nothing


               If intSearchMode = 1 Then
                   ' Get SQL Stored Procedure
                   dbCommandWrapper = db.GetStoredProcCommand("dbo.sp_Full_Text_Search_KnowledgeBaseArticles_By_Page")

                   ' Add Paramenters to Stored Procedure
                   db.AddInParameter(dbCommandWrapper, "Keywords", SqlDbType.NVarChar, strKeywords)
                   db.AddInParameter(dbCommandWrapper, "SearchUsing", SqlDbType.Int, intSearchUsing)
                   db.AddInParameter(dbCommandWrapper, "CategoryID", SqlDbType.Int, intCategoryID)
                   db.AddInParameter(dbCommandWrapper, "PAOnly", SqlDbType.Int, intPAOnly)
                   db.AddInParameter(dbCommandWrapper, "SortBy", SqlDbType.Int, intSortBy)
                   db.AddInParameter(dbCommandWrapper, "SortOrder", SqlDbType.Int, intSortOrder)
                   db.AddInParameter(dbCommandWrapper, "CurrentPage", SqlDbType.Int, intPageNum)
                   db.AddInParameter(dbCommandWrapper, "PageSize", SqlDbType.Int, intPageSize)
                   db.AddOutParameter(dbCommandWrapper, "TotalRecords", SqlDbType.Int, 4)

                   ' Get Articles
                   objCategories = db.ExecuteDataSet(dbCommandWrapper)
                   intTotalRecords = db.GetParameterValue(dbCommandWrapper, "TotalRecords")

               Else
                   ' Get SQL Stored Procedure
                   dbCommandWrapper = db.GetStoredProcCommand("dbo.sp_Search_KnowledgeBaseArticles_By_Page")

                   ' Add Paramenters to Stored Procedure
                   db.AddInParameter(dbCommandWrapper, "Filter", SqlDbType.NVarChar, strSearch)
                   db.AddInParameter(dbCommandWrapper, "SortBy", SqlDbType.Int, intSortBy)
                   db.AddInParameter(dbCommandWrapper, "SortOrder", SqlDbType.Int, intSortOrder)
                   db.AddInParameter(dbCommandWrapper, "PAOnly", SqlDbType.Int, intPAOnly)
                   db.AddInParameter(dbCommandWrapper, "CurrentPage", SqlDbType.Int, intPageNum)
                   db.AddInParameter(dbCommandWrapper, "PageSize", SqlDbType.Int, intPageSize)
                   db.AddOutParameter(dbCommandWrapper, "TotalRecords", SqlDbType.Int, 4)

                   ' Get Articles
                   objCategories = db.ExecuteDataSet(dbCommandWrapper)

                   intTotalRecords = db.GetParameterValue(dbCommandWrapper, "TotalRecords")

               End If

               ' Bind Items
               dgSearchResults.DataSource = objCategories.Tables(0).DefaultView
               dgSearchResults.DataBind()

               'Release SQL entities
               dbCommandWrapper.Dispose()
               dbCommandWrapper = Nothing
               db = Nothing

               ' No keywords to search
           Else
                   intTotalRecords = 0
               End If

           objCategories.Dispose()
           objCategories = Nothing

           'Stop Timer
           objTimer.Stop()

           'Get total seconds
           strSearchTime = Format(objStopwatch.ElapsedMilliseconds / 1000, "####.000").ToString + " seconds"

           'Get Max Pages
           intMaxPages = Math.Ceiling(intTotalRecords / intPageSize)

           'Check to see if we should see prev/next buttons
           spanSpacer.Visible = True
           If intMaxPages > 0 Then
               '' Check to see if we must hide the previous button
               If intPageNum > 1 Then
                   spanPrevious.Visible = True
               Else
                   spanPrevious.Visible = False
                   spanSpacer.Visible = False
               End If

               '' Check to see if we must hide the next button
               If intPageNum < intMaxPages Then
                   spanNext.Visible = True
               Else
                   spanNext.Visible = False
                   spanSpacer.Visible = False
               End If
           End If

           'Pass new value to hidden field
           hdnMaxPages.Value = intMaxPages.ToString
           hdnPageNum.Value = intPageNum.ToString

           'Get Results Listing
           intResultStart = ((intPageNum - 1) * intPageSize) + 1
           intResultEnd = ((intPageNum - 1) * intPageSize) + intPageSize
           If intResultEnd > intTotalRecords Then intResultEnd = intTotalRecords
           If intTotalRecords > 0 Then
               ltSystemMsg.Text = ""
               strResultsRange = intResultStart.ToString + " - " + intResultEnd.ToString
               spanResultsFooter.Visible = True
           Else
               strSearchTime = ""
               If strKeywords = "" Then
                   ltSystemMsg.Text = "Please specify search for keywords."
               Else
                   ltSystemMsg.Text = "Sorry, no results were found."
               End If
               strResultsRange = ""
               spanResultsFooter.Visible = False
           End If

           'Bind Page
           Page.DataBind()

           Return True

           Finally
               objTimer.Dispose()
           End Try

       End Function

       '---------------------------------------------------------------------------------------
       ' Procedure	: CheckArticle
       ' DataTime	: 6/30/2005 12:06 PM
       '---------------------------------------------------------------------------------------
       Public Sub CheckArticle(ByVal objSender As Object, ByVal objArgs As System.Web.UI.WebControls.DataGridItemEventArgs)

           'Execute the following code for Item or Alternating Item objects only, not Header, Footer, etc...
           If objArgs.Item.ItemType = ListItemType.Item Or _
                   objArgs.Item.ItemType = ListItemType.AlternatingItem Then

               'Get passed template object
               Dim objRowView As DataRowView
               objRowView = objArgs.Item.DataItem

               'Check to see if allow links
               If intKBMode = 0 Then

                   'Setup link button and place in grid
                   Dim objSpan As HtmlControls.HtmlGenericControl
                   objSpan = objArgs.Item.FindControl("spLinks")
                   objSpan.Visible = False

               End If


           End If

       End Sub

       '---------------------------------------------------------------------------------------
       ' Procedure	: lnkPrevious_Click
       ' DataTime	: 2/9/2007 8:01:11 AM
       '---------------------------------------------------------------------------------------
       Public Sub lnkPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrevious.Click

           intPageNum = 0
           intCategoryID = CInt(lstCategory.SelectedValue)
           If IsNumeric(hdnPageNum.Value) Then
               intPageNum = CInt(hdnPageNum.Value) - 1
               If intPageNum < 1 Then
                   intPageNum = 1
               End If
           End If
           KB_SearchByPage(intPageNum, intCategoryID)

       End Sub

       '---------------------------------------------------------------------------------------
       ' Procedure	: lnkNext_Click
       ' DataTime	: 2/9/2007 8:01:11 AM
       '---------------------------------------------------------------------------------------
       Public Sub lnkNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNext.Click

           intPageNum = 0
           intCategoryID = CInt(lstCategory.SelectedValue)
           If IsNumeric(hdnPageNum.Value) Then
               intPageNum = CInt(hdnPageNum.Value) + 1
           End If
           KB_SearchByPage(intPageNum, intCategoryID)

       End Sub

       '---------------------------------------------------------------------------------------
       ' Procedure	: btnSearch_Click
       ' DataTime	: 2/9/2007 8:01:11 AM
       '---------------------------------------------------------------------------------------
       Public Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click

           intPageNum = 1
           intCategoryID = CInt(lstCategory.SelectedValue)

           KB_SearchByPage(1, intCategoryID)
       End Sub

       '---------------------------------------------------------------------------------------
       ' Procedure	: Get_Settings
       ' DataTime	: 7/21/2005 8:01:11 AM
       ' Purpose	: Retrieves KB Settings from xml file
       '---------------------------------------------------------------------------------------
       Public Function Get_Settings() As Boolean

           'Get Knowledge Base Settings from XML File
           Dim objXML As New XmlDocument
           Dim strFilePath As String = Me.Request.PhysicalApplicationPath
           strFilePath = Left(strFilePath, InStrRev(strFilePath, IO.Path.DirectorySeparatorChar)) + "\kbsettings.xml"
           objXML.Load(strFilePath)

           'Get list of nodes
           Dim objNodeList As XmlNodeList = objXML.GetElementsByTagName("Settings")
           Dim objList As XmlNodeList
           Dim objNode As XmlNode
           Dim objControlRow As XmlNode
           For Each objControlRow In objNodeList
               objList = objControlRow.ChildNodes
               For Each objNode In objList
                   'Check Key Nodes
                   If String.Compare(objNode.Name, "Title") = 0 Then strTitle = objNode.InnerXml
                   If String.Compare(objNode.Name, "ProvidedBy") = 0 Then strProvidedBy = objNode.InnerXml
                   If String.Compare(objNode.Name, "ProvidedByEmail") = 0 Then strProvidedByEmail = objNode.InnerXml
                   If String.Compare(objNode.Name, "PoweredBy") = 0 Then strPoweredBy = objNode.InnerXml
                   If String.Compare(objNode.Name, "PoweredByURL") = 0 Then strPoweredByURL = objNode.InnerXml
               Next
           Next

           Return True

       End Function

       '---------------------------------------------------------------------------------------
       ' Procedure	: ShortText
       ' DataTime	: 7/21/2005 8:01:11 AM
       ' Purpose	: Retrieves relevant character length for fragment
       '---------------------------------------------------------------------------------------
       Public Function ShortText(ByVal strInString As String, ByVal strOptionalInString As String, ByVal intLength As Integer) As String

           Dim strOutString As String = String.Empty           'Format Output String
           Dim strShortString As String = String.Empty         'Holds Entire Short String
           Dim strLastCharacter As String = String.Empty       'Last Character in String
           Dim intRounds As Integer = 0                        'Total Number of Iterations
           Dim objCleanFunctions As New quasaTorUtils           'Class for String Cleansers

           strShortString = objCleanFunctions.HTMLToPlainText(strInString)
           If strShortString.Trim = "" Then strShortString = objCleanFunctions.HTMLToPlainText(strOptionalInString)
           strOutString = Mid(strShortString, 1, intLength)

           'Iterate until whole word found!!!
           If Len(strOutString) > 0 And Len(strOutString) < Len(strShortString) Then
               If Mid(strOutString, strOutString.Length, 1) <> " " And Mid(strOutString, strOutString.Length, 1) <> "." Then
                   'Setup Loop Counter
                   intRounds = strOutString.Length + 1
                   Do
                       'Read next character into buffer string
                       strLastCharacter = Mid(strShortString, intRounds, 1)
                       'Append last character to end of short string
                       strOutString = strOutString & strLastCharacter
                       intRounds = intRounds + 1
                   Loop While Not (strLastCharacter = " " Or strLastCharacter = ".") AndAlso intRounds <= strShortString.Length
               End If
           End If

           'Release Objects
           objCleanFunctions = Nothing

           Return strOutString 'Return short formatted string

       End Function

   End Class
