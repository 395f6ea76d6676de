' Renders one page of a chart dashboard for the client portal, plus a drop-down of the boards the
' client may switch to. On the first load, Page_Load reads boardid and pageid from the query
' string. BuildReportControls then picks one board row, parses its stored XML layout and adds one
' ReportingDashboardChart for each Report element on the chosen Page. AvailableBoards fills
' lstAvailableBoards. Both queries apply the same public and client-access rules and, through
' SafeQueueList, the same optional queue filter. BuildReportControls must run before
' AvailableBoards because it can replace gBoardID with the board it actually found, and the list
' then preselects that board.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Xml
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data

Public Class versaBoardControl
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Read when the control is constructed; if the "DSN" connection string entry is missing,
    ''' ConnectionStrings returns Nothing and construction fails.
    ''' </summary>
    Dim strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    Dim oClientSecurityCheck As New ClientSecurityTools


    ''' <summary>
    ''' Fields below are assigned during the first load, before Page.DataBind runs at the end of
    ''' Page_Load.
    ''' </summary>
    Public oPortalGlobalSettings As New PortalGlobalSettings
    ''' <summary>
    ''' Number of Page elements in the loaded board's XML; it stays 1 when no board XML is found.
    ''' </summary>
    Public gMaxPages As Integer = 1
    ''' <summary>
    ''' Zero means no specific board was requested, so BuildReportControls takes the newest
    ''' qualifying board and writes its ID back here.
    ''' </summary>
    Public gBoardID As Integer = 0
    ''' <summary>
    ''' One-based position of the Page element to show.
    ''' </summary>
    Private gPageID As Integer = 1

#Region "Page Load"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The connection string must be assigned before RunCheck, which runs on every load,
        ' postbacks included.
        oClientSecurityCheck.ConnectionString = strConnect
        oClientSecurityCheck.RunCheck()


        ' Report controls and the board list are built only on the first request; this code does
        ' not rebuild them on postback.
        If Not Page.IsPostBack Then

            'retrieve and validate the boardid
            If IsNumeric(Request.QueryString("boardid")) AndAlso Math.Round(CDbl(Request.QueryString("boardid"))) >= Integer.MinValue AndAlso Math.Round(CDbl(Request.QueryString("boardid"))) <= Integer.MaxValue Then
                ' The range test above keeps CInt from overflowing. CInt rounds halves to even, so
                ' "2.5" gives 2. Text such as "abc" or "1e20" falls through to the default
                ' dashboard.
                gBoardID = CInt(Request.QueryString("boardid"))
            Else
                ' A missing or invalid boardid falls back to the portal's configured default
                ' dashboard.
                gBoardID = oPortalGlobalSettings.DefaultDashboard
            End If

            'retrieve and validate the pageid
            If IsNumeric(Request.QueryString("pageid")) AndAlso Math.Round(CDbl(Request.QueryString("pageid"))) >= Integer.MinValue AndAlso Math.Round(CDbl(Request.QueryString("pageid"))) <= Integer.MaxValue Then
                gPageID = CInt(Request.QueryString("pageid"))
            Else
                gPageID = 1
            End If
            ' Negative page numbers become 1, so only an explicit pageid of 0 reaches the
            ' invalid-message branch below.
            If gPageID < 0 Then gPageID = 1

            'retrieve the report data only when found valid a pageid
            If gPageID > 0 Then

                ' Runs only for page numbers of 1 or more; it may change both gBoardID and
                ' gPageID.
                BuildReportControls()
            Else
                ' A pageid of 0 shows this message in versaBoardContainer, which is a different
                ' container from the versaBoard panel that report charts use.
                Dim anHtmlDiv As New HtmlGenericControl
                anHtmlDiv.TagName = "DIV"
                anHtmlDiv.ID = System.Guid.NewGuid.ToString
                anHtmlDiv.Attributes.Item("class") = "comp1"
                anHtmlDiv.InnerHtml = "Invalid versaBoard or PageID"
                versaBoardContainer.Controls.Add(anHtmlDiv)
            End If

            'retrieve the available boards list
            AvailableBoards()

        End If

        ' Releases the security checker once it has run, since nothing later in the load uses it.
        oClientSecurityCheck = Nothing

        'Bind the page
        Page.DataBind()

    End Sub
#End Region

#Region "AvailableBoards()"
    ''' <summary>
    ''' Fills lstAvailableBoards with public boards linked to at least one client-accessible queue,
    ''' newest update first. DISTINCT collapses the duplicate rows that the join produces when a
    ''' board has several such queues.
    ''' </summary>
    Sub AvailableBoards()
        Dim strSQL As String = String.Empty

        'Get the list of available boards
        strSQL = "SELECT DISTINCT tbl_versaBoard.versaBoardID, tbl_versaBoard.BoardName, tbl_versaBoard.LastUpdated " & _
                 "FROM tbl_versaBoard WITH (NOLOCK) " & _
                 "INNER JOIN tbl_versaBoardQueues WITH (NOLOCK) ON tbl_versaBoardQueues.versaBoardID = tbl_versaBoard.versaBoardID " & _
                 "INNER JOIN tbl_Queues WITH (NOLOCK) ON tbl_Queues.QueueID = tbl_versaBoardQueues.QueueID " & _
                 "WHERE tbl_Queues.EnableClientAccess = 1 AND tbl_versaBoard.AllowPublic = 1 "
        ' With restrictions on and a non-empty allowed list, only boards tied to one of those
        ' queues are listed; an empty list leaves boards unfiltered.
        If oPortalGlobalSettings.ApplyQueueRestrictions Then
            If oPortalGlobalSettings.AllowedQueues <> "" Then
                strSQL &= " AND tbl_versaBoardQueues.QueueID IN (" & SafeQueueList(oPortalGlobalSettings.AllowedQueues) & ")"
            End If
        End If
        strSQL &= " ORDER BY tbl_versaBoard.LastUpdated DESC"

        Dim rst As System.Data.SqlClient.SqlDataReader
        Dim db As Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
        ' The Enterprise Library SQL database returns a SqlDataReader, so this cast exposes the
        ' typed reader; the reader must be closed after the loop.
        rst = CType(db.ExecuteReader(CommandType.Text, strSQL), System.Data.SqlClient.SqlDataReader)

        Dim iBoardID As Int32 = 0
        Dim strBoardName As String = String.Empty
        ' Tracks the index of each item as it is appended. The count stays correct only while the
        ' list starts empty, which holds because this runs once, on first load.
        Dim catCounter As Integer = 0

        While rst.Read
            ' Relies on implicit conversion from the column value to Int32.
            iBoardID = rst.Item("versaBoardID")
            If Not IsDBNull(rst.Item("BoardName")) Then
                strBoardName = rst.Item("BoardName")
                If CStr(rst.Item("BoardName")) <> "" Then
                    lstAvailableBoards.Items.Add(New ListItem(strBoardName, iBoardID.ToString))
                Else
                    ' A blank or NULL name gets a generated label, e.g. board 12 shows as
                    ' "Dashboard - 12"; the item value is always the board ID.
                    lstAvailableBoards.Items.Add(New ListItem("Dashboard - " & iBoardID.ToString, iBoardID.ToString))
                End If
            Else
                lstAvailableBoards.Items.Add(New ListItem("Dashboard - " & iBoardID.ToString, iBoardID.ToString))
            End If

            'set the combo idx
            If iBoardID = gBoardID Then
                ' If gBoardID matches no listed board, this code sets no selection and the list
                ' keeps its default.
                lstAvailableBoards.SelectedIndex = catCounter
            End If

            catCounter += 1
        End While

        rst.Close()
        rst = Nothing
    End Sub
#End Region

    ''' <summary>
    ''' Rebuilds a comma-separated ID list from whole numbers only, so only digits and commas reach
    ''' the SQL text. For example, "3, x ,7" yields "3,7". When nothing parses it returns "0", which
    ''' keeps the IN clause valid and matches no real queue.
    ''' </summary>
    Private Function SafeQueueList(ByVal sQueues As String) As String
        Dim lstIDs As New List(Of String)
        For Each sItem As String In Split(sQueues, ",")
            Dim iQueueID As Integer
            If Integer.TryParse(Trim(sItem), iQueueID) Then lstIDs.Add(iQueueID.ToString)
        Next
        If lstIDs.Count = 0 Then Return "0"
        Return String.Join(",", lstIDs)
    End Function

    ''' <summary>
    ''' Loads one active public board's XML layout and turns the Report elements of page gPageID
    ''' into chart controls inside versaBoard, or adds a message when the board or page cannot be
    ''' shown.
    ''' </summary>
    Sub BuildReportControls()
        Dim strSQL As String = String.Empty
        Dim sReportBoard As String = String.Empty

        ' TOP 1 with ORDER BY LastUpdated DESC takes the most recently updated board that passes
        ' every filter. The CAST lets the layout be read as a plain string.
        strSQL = "SELECT DISTINCT TOP 1 tbl_versaBoard.versaBoardID, CAST(tbl_versaBoard.ReportBoard As nvarchar(MAX)) As ReportBoard, tbl_versaBoard.LastUpdated " & _
                "FROM tbl_versaBoard WITH (NOLOCK) " & _
                "INNER JOIN tbl_versaBoardQueues WITH (NOLOCK) ON tbl_versaBoardQueues.versaBoardID = tbl_versaBoard.versaBoardID " & _
                "INNER JOIN tbl_Queues WITH (NOLOCK) ON tbl_Queues.QueueID = tbl_versaBoardQueues.QueueID " & _
                "WHERE tbl_Queues.EnableClientAccess = 1 AND tbl_versaBoard.Status = 1 AND tbl_versaBoard.AllowPublic = 1 "

        ' gBoardID is an Integer, so only digits are appended to the SQL; with 0 no ID filter
        ' applies.
        If gBoardID <> 0 Then strSQL &= " AND tbl_versaBoard.versaBoardID = " & CStr(gBoardID)

        If oPortalGlobalSettings.ApplyQueueRestrictions Then
            If oPortalGlobalSettings.AllowedQueues <> "" Then
                strSQL &= " AND tbl_versaBoardQueues.QueueID IN (" & SafeQueueList(oPortalGlobalSettings.AllowedQueues) & ")"
            End If
        End If

        strSQL &= " ORDER BY tbl_versaBoard.LastUpdated DESC"

        Dim rst As System.Data.SqlClient.SqlDataReader
        Dim db As Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
        rst = CType(db.ExecuteReader(CommandType.Text, strSQL), System.Data.SqlClient.SqlDataReader)

        If rst.Read Then
            ' Overwrites the requested ID with the board actually found; AvailableBoards later
            ' uses this value to preselect its entry.
            If Not IsDBNull(rst.Item("versaBoardID")) Then gBoardID = rst.Item("versaBoardID")
            If Not IsDBNull(rst.Item("ReportBoard")) Then sReportBoard = rst.Item("ReportBoard")
        End If

        rst.Close()
        rst = Nothing

        If Not String.IsNullOrEmpty(sReportBoard) Then

            Dim xD As XmlDocument = New XmlDocument()
            ' With no resolver, external DTDs and entities in the stored XML are not fetched while
            ' it loads.
            xD.XmlResolver = Nothing

            ' Malformed layout XML makes LoadXml throw an XmlException, which this method does not
            ' catch.
            xD.LoadXml(sReportBoard)

            ' Finds Page elements at any depth, in document order, so the page number counts them
            ' in that order.
            Dim nlPages As XmlNodeList = xD.GetElementsByTagName("Page")
            Dim pageCount As Integer = 0
            Dim maxPages As Integer = nlPages.Count
            ' Page numbers above this count reset to page 1 below; for example, pageid 5 on a
            ' 3-page board shows page 1.
            gMaxPages = maxPages

            'check if pageid exists
            If gPageID > maxPages Then
                'pageid not found so retrieve the first page
                gPageID = 1
            End If

            'check if pageid is lower than zero
            If gPageID < 0 Then
                gPageID = maxPages
            End If

            ' Loop through Pages
            For Each nPage As XmlNode In nlPages

                'get the page counter to know which page it is
                pageCount += 1

                'load the current page if the page is found
                If pageCount = gPageID Then

                    'retrieve the current page childs (reports in this case)
                    Dim ndReports As XmlNodeList = nPage.ChildNodes

                    ' ChildNodes also counts comments and text, so a page holding only a comment
                    ' skips this message and renders nothing. Exit For leaves pageCount equal to
                    ' gPageID, so the not-found message below is not added as well.
                    If ndReports.Count = 0 Then
                        Dim anHtmlDiv As New HtmlGenericControl
                        anHtmlDiv.TagName = "DIV"
                        anHtmlDiv.ID = "divNewBoard"
                        anHtmlDiv.InnerHtml = "<center><p class=""heading3"">Dashboard do not contain reports</p></center>"
                        versaBoard.Controls.Add(anHtmlDiv)
                        Exit For
                    End If

                    For Each ndReport As XmlNode In ndReports

                        ' Only elements named Report, in any letter case, produce charts; other
                        ' child nodes are ignored.
                        If ndReport.Name.ToUpper = "REPORT" Then

                            Dim iReportID As Integer = 0
                            Dim sStartDate As String = String.Empty
                            Dim sEndDate As String = String.Empty
                            Dim sBorderStyle As String = String.Empty
                            Dim sChartType As String = String.Empty
                            Dim sChartSeriesColours As String = String.Empty
                            Dim sChartSettings As String = String.Empty
                            Dim bEnable3D As String = String.Empty
                            Dim sShowTable As String = String.Empty
                            Dim bShowHeader As String = String.Empty
                            Dim bShowFooter As String = String.Empty
                            Dim bShowTitle As String = String.Empty
                            Dim bShowHeading As String = String.Empty
                            Dim bShowDescription As String = String.Empty
                            Dim sParams As String = String.Empty
                            Dim sChartWidth As String = "300"
                            Dim sChartHeight As String = "200"

                            If Not IsNothing(ndReport.Attributes("reportid")) Then
                                ' The attribute text is converted implicitly to Integer, so a
                                ' non-numeric reportid raises a conversion error; a missing or
                                ' zero reportid skips the element.
                                iReportID = ndReport.Attributes("reportid").InnerText
                            End If

                            If iReportID <> 0 Then

                                If Not IsNothing(ndReport.Attributes("borderstyle")) Then
                                    sBorderStyle = ndReport.Attributes("borderstyle").InnerText
                                Else
                                    sBorderStyle = ""
                                End If

                                If Not IsNothing(ndReport.Attributes("chartwidth")) Then
                                    sChartWidth = ndReport.Attributes("chartwidth").InnerText
                                Else
                                    sChartWidth = "300"
                                End If

                                If Not IsNothing(ndReport.Attributes("chartheight")) Then
                                    sChartHeight = ndReport.Attributes("chartheight").InnerText
                                Else
                                    ' A missing chartheight gives 300, not the initial 200
                                    ' assigned above; the width default is also 300.
                                    sChartHeight = "300"
                                End If

                                If Not IsNothing(ndReport.Attributes("charttype")) Then
                                    sChartType = ndReport.Attributes("charttype").InnerText
                                Else
                                    sChartType = ""
                                End If

                                If Not IsNothing(ndReport.Attributes("chartseriescolours")) Then
                                    sChartSeriesColours = ndReport.Attributes("chartseriescolours").InnerText
                                Else
                                    sChartSeriesColours = ""
                                End If

                                If Not IsNothing(ndReport.Attributes("chartsettings")) Then
                                    sChartSettings = ndReport.Attributes("chartsettings").InnerText
                                Else
                                    sChartSettings = ""
                                End If

                                If Not IsNothing(ndReport.Attributes("enable3d")) Then
                                    bEnable3D = ndReport.Attributes("enable3d").InnerText
                                Else
                                    bEnable3D = "false"
                                End If

                                If Not IsNothing(ndReport.Attributes("startdate")) Then
                                    sStartDate = ndReport.Attributes("startdate").InnerText
                                Else
                                    ' Date tokens are passed to the chart control unchanged; these
                                    ' defaults apply only when the attribute is absent.
                                    sStartDate = "THISMONTH-3"
                                End If

                                If Not IsNothing(ndReport.Attributes("enddate")) Then
                                    sEndDate = ndReport.Attributes("enddate").InnerText
                                Else
                                    sEndDate = "TODAY"
                                End If

                                If Not IsNothing(ndReport.Attributes("showtable")) Then
                                    sShowTable = ndReport.Attributes("showtable").InnerText
                                Else
                                    sShowTable = "none"
                                End If

                                If Not IsNothing(ndReport.Attributes("showheader")) Then
                                    bShowHeader = ndReport.Attributes("showheader").InnerText
                                Else
                                    bShowHeader = "false"
                                End If

                                If Not IsNothing(ndReport.Attributes("showfooter")) Then
                                    bShowFooter = ndReport.Attributes("showfooter").InnerText
                                Else
                                    bShowFooter = "false"
                                End If

                                If Not IsNothing(ndReport.Attributes("showtitle")) Then
                                    bShowTitle = ndReport.Attributes("showtitle").InnerText
                                Else
                                    bShowTitle = "false"
                                End If

                                If Not IsNothing(ndReport.Attributes("showheading")) Then
                                    bShowHeading = ndReport.Attributes("showheading").InnerText
                                Else
                                    bShowHeading = "true"
                                End If

                                If Not IsNothing(ndReport.Attributes("showdescription")) Then
                                    bShowDescription = ndReport.Attributes("showdescription").InnerText
                                Else
                                    bShowDescription = "false"
                                End If

                                If Not IsNothing(ndReport.Attributes("params")) Then
                                    sParams = ndReport.Attributes("params").InnerText
                                Else
                                    sParams = "1"
                                End If

                                Dim versaBoardReportCtrl As ReportingDashboardChart
                                ' LoadControl creates the chart user control, and its properties
                                ' are set before it joins the control tree.
                                versaBoardReportCtrl = DirectCast(LoadControl("~/Controls/ReportingDashboard/ReportingDashboardChart.ascx"), ReportingDashboardChart)
                                versaBoardReportCtrl.ReportID = iReportID
                                versaBoardReportCtrl.StartDate = sStartDate
                                versaBoardReportCtrl.EndDate = sEndDate
                                versaBoardReportCtrl.ChartType = sChartType
                                versaBoardReportCtrl.ChartSeriesColours = sChartSeriesColours
                                versaBoardReportCtrl.ChartSettings = sChartSettings
                                versaBoardReportCtrl.Enable3D = bEnable3D
                                versaBoardReportCtrl.ShowTable = sShowTable
                                versaBoardReportCtrl.ShowHeader = bShowHeader
                                versaBoardReportCtrl.ShowFooter = bShowFooter
                                versaBoardReportCtrl.ShowTitle = bShowTitle
                                versaBoardReportCtrl.ShowHeading = bShowHeading
                                versaBoardReportCtrl.ShowDescription = bShowDescription
                                versaBoardReportCtrl.ChartWidth = sChartWidth
                                versaBoardReportCtrl.ChartHeight = sChartHeight
                                versaBoardReportCtrl.Params = sParams

                                Dim anHtmlDiv As HtmlGenericControl
                                anHtmlDiv = New HtmlGenericControl
                                anHtmlDiv.TagName = "DIV"
                                ' A GUID gives each wrapper a unique ID even when one report
                                ' appears several times on a page.
                                anHtmlDiv.ID = System.Guid.NewGuid.ToString

                                anHtmlDiv.Attributes.Item("class") = "versaBoardReport"

                                If sBorderStyle <> "" Then
                                    ' A border style replaces the default "versaBoardReport" class
                                    ' rather than adding to it.
                                    anHtmlDiv.Attributes.Item("class") = sBorderStyle & " versaBoardReportBorder-Default "
                                Else
                                    anHtmlDiv.Attributes.Item("class") = "versaBoardReport"
                                End If

                                'check if chart size contains px and replace it
                                If sChartWidth.IndexOf("%") = -1 Then
                                    ' Normalises pixel sizes: "250" and "250px" both become
                                    ' "250px", while "50%" is left alone.
                                    sChartWidth = Replace(sChartWidth, "px", "") & "px"
                                End If

                                If sChartHeight.IndexOf("%") = -1 Then
                                    sChartHeight = Replace(sChartHeight, "px", "") & "px"
                                End If

                                ' Sizes the wrapper to the chart dimensions so charts lay out at
                                ' their configured size.
                                anHtmlDiv.Attributes.Item("style") = "width: " & sChartWidth & "; height: " & sChartHeight & "; "

                                anHtmlDiv.Controls.Add(versaBoardReportCtrl)

                                versaBoard.Controls.Add(anHtmlDiv)

                            End If

                        End If
                    Next

                    'exit the loop as soon as it finds the page to show
                    Exit For
                End If

            Next
            ' Catches page numbers the loop never reached. For example, a board whose XML has no
            ' Page elements gives maxPages 0, gPageID resets to 1, the loop does not run, and
            ' pageCount 0 differs from 1.
            If pageCount <> gPageID Then
                Dim anHtmlDiv As New HtmlGenericControl
                anHtmlDiv.TagName = "DIV"
                anHtmlDiv.InnerHtml = "<center><p class=""heading4"">Cannot find versaBoard with PageID " & gPageID.ToString & "</p></center>"
                versaBoard.Controls.Add(anHtmlDiv)
                Exit Sub
            End If

        Else
            'When the Board does not contain reports just display a message

            If gBoardID = 0 Then
                ' gBoardID is still 0 only when no qualifying board row was found, so the generic
                ' empty-dashboard message is shown.
                Dim anHtmlDiv As New HtmlGenericControl
                anHtmlDiv.TagName = "DIV"
                anHtmlDiv.ID = "divNewBoard"
                anHtmlDiv.InnerHtml = "<center><p class=""heading3"">Dashboard do not contain reports</p></center>"
                versaBoard.Controls.Add(anHtmlDiv)
            Else
                ' Either the requested ID matched no active, public, client-accessible board, or
                ' the board found has empty layout XML.
                Dim anHtmlDiv As New HtmlGenericControl
                anHtmlDiv.TagName = "DIV"
                anHtmlDiv.InnerHtml = "<center><p class=""heading4"">Cannot find versaBoard with ID " & gBoardID.ToString & "</p></center>"
                versaBoard.Controls.Add(anHtmlDiv)
            End If

        End If

    End Sub


End Class
