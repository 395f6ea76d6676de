Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Collections
Imports System.Collections.Generic
Imports System.Xml
Imports System.Xml.XPath

Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class ReportingDashboardChart
    Inherits System.Web.UI.UserControl

#Region " Class Level Variables "

#End Region

#Region " Subs and Functions "

#Region "Table Creation"
    ''' <summary>
    ''' Builds the main results grid from the first DataTable of objResultsDataSet: a header row of
    ''' column names, then one row per data row. While filling cells it also fills the class-level
    ''' chart lists. The 1-based column chosen by intXCol goes into arrChartXData. Each of the ten
    ''' slots of aryYCols maps a 1-based column into the matching list of arrChartYData, with -1
    ''' meaning the slot is not used. aryYCols must therefore hold at least ten entries.
    ''' </summary>
    Public Function Add_Report_Table(ByVal objResultsDataSet As DataSet, ByRef intNumRows As Integer, ByVal intNumColumns As Integer, ByVal id As String, ByVal blnTabularData As Boolean, ByVal TableAttributes As XmlAttributeCollection, ByVal intXCol As Integer, ByVal aryYCols() As Integer, ByVal intChartWidth As Integer, ByVal intChartHeight As Integer, ByVal intPiePerimeter As Integer) As HTMLTable
        Dim intColCounter As Integer = 0
        Dim intRowCounter As Integer = 0
        Dim intYCounter As Integer = 0
        Dim objRptTable As New System.Web.UI.HtmlControls.HTMLTable
        Dim objRptRow As System.Web.UI.HtmlControls.HTMLTableRow
        Dim objRptCell As System.Web.UI.HtmlControls.HTMLTableCell
        Dim blnDisplayHeading As Boolean = True
        Dim strCellData As String = String.Empty

        ' Resets the shared chart state on every call, so chart data always describes only the
        ' last table built here; intNumData then counts the data rows added.
        intNumData = 0
        arrChartXData.Clear()
        arrChartYData.Clear()
        'initialize ArrayLists
        For intColCounter = 1 To 10
            Dim arrYData As New ArrayList
            arrChartYData.Add(arrYData)
        Next

        ' Width falls back in order: the control-level strTableWidth if set, else a numeric XML
        ' width attribute, else 100%.
        Dim strWidth As String = "100%"

        'then the table header row
        If blnDisplayHeading = True Then

            '***************************************************
            'let's see if we are to display the XML data if available
            If blnTabularData = True And Not IsNothing(TableAttributes) Then
                'next loop through all output options
                For Each ChartAttribute As XmlAttribute In TableAttributes
                    'check if there is a width
                    If String.Compare(ChartAttribute.Name, "width") = 0 Then
                        ' Only a purely numeric value is taken, for example width="600"; a value
                        ' such as "80%" fails IsNumeric and leaves the default.
                        If IsNumeric(ChartAttribute.InnerXml.ToString) = True Then
                            strWidth = ChartAttribute.InnerXml.ToString
                        End If
                    End If
                Next
            End If

            '***************************************************
            'a width set for the control takes precedence
            If strTableWidth <> "" Then
                strWidth = strTableWidth
            End If

            'create a html table 
            objRptTable.ID = "tblResults_" & id
            ' The "datagrid" class names here and on cells and rows are the hooks the page's style
            ' sheet uses for the grid, header, row and alternate-row looks.
            objRptTable.Border = 1
            objRptTable.CellSpacing = 0
            objRptTable.CellPadding = 2
            objRptTable.Attributes.Add("class", "datagrid")
            objRptTable.Attributes.Add("style", "border-collapse:collapse;")
            objRptTable.Width = strWidth

            'create a html table row 
            objRptRow = New System.Web.UI.HtmlControls.HTMLTableRow

            'loop through the number of columns
            For intColCounter = 1 To intNumColumns

                'create a table header cell to display
                objRptCell = New System.Web.UI.HtmlControls.HTMLTableCell
                objRptCell.Align = "left"
                objRptCell.VAlign = "top"
                objRptCell.Attributes.Add("class", "datagridHeader")
                ' Columns are read by position 0 to intNumColumns-1, so intNumColumns must not
                ' exceed the column count of the first table.
                objRptCell.InnerHtml = objResultsDataSet.Tables(0).Columns(intColCounter - 1).ColumnName

                'add cell to current row
                objRptRow.Cells.Add(objRptCell)
            Next

            'add row to table
            objRptTable.Rows.Add(objRptRow)
        End If

        ' With no rows, blnNoRecords is raised for SetTotals, and a single message cell spans
        ' every header column so the grid keeps its width.
        If intNumRows = 0 Then
            blnNoRecords = True
            objRptRow = New System.Web.UI.HtmlControls.HTMLTableRow
            objRptCell = New System.Web.UI.HtmlControls.HTMLTableCell
            objRptCell.Align = "left"
            objRptCell.VAlign = "top"
            objRptCell.ColSpan = intNumColumns
            objRptCell.InnerHtml = "<span class=""norecords"">No records to display</span>"
            objRptRow.Cells.Add(objRptCell)
            objRptTable.Rows.Add(objRptRow)
        End If

        'next loop through the number of rows
        For intRowCounter = 1 To intNumRows
            strCellData = ""
            ' Counts every data row; Add_SubReport_Table adds to the same counter without
            ' resetting it.
            intNumData = intNumData + 1
            'for each row found print a row in the table
            objRptRow = New System.Web.UI.HtmlControls.HTMLTableRow
            ' cmdSelect is a client-side script function that receives the clicked row. Odd rows
            ' (1, 3, ...) get datagridRow and even rows get datagridAltRow.
            objRptRow.Attributes.Add("onclick", "cmdSelect(this);")
            If (intRowCounter Mod 2) <> 0 Then
                objRptRow.Attributes.Add("class", "datagridRow")
            Else
                objRptRow.Attributes.Add("class", "datagridAltRow")
            End If

            'next loop through the number of columns
            For intColCounter = 1 To intNumColumns
                'get the next cell for the row
                objRptCell = New System.Web.UI.HtmlControls.HTMLTableCell
                objRptCell.Align = "left"
                objRptCell.VAlign = "top"

                ' A DBNull value leaves the cell empty but still records an empty string below, so
                ' each chart list gains exactly one entry per row and stays aligned with the X
                ' values.
                If Not IsDBNull(objResultsDataSet.Tables(0).Rows(intRowCounter - 1)(intColCounter - 1)) Then
                    strCellData = CType(objResultsDataSet.Tables(0).Rows(intRowCounter - 1)(intColCounter - 1), String)
                    ' The filtered text is used both as the cell markup and as the chart value, so
                    ' both always match.
                    strCellData = RemoveUnwantedTags(strCellData)
                    objRptCell.InnerHtml = strCellData
                Else
                    strCellData = ""
                End If

                'add the cell to the current row
                objRptRow.Cells.Add(objRptCell)

                'if this is the x column, load the element into the X data
                If intXCol <> -1 Then
                    ' intXCol is 1-based; for example, intXCol = 2 sends the second column's text
                    ' into arrChartXData for every row.
                    If intColCounter = intXCol Then
                        arrChartXData.Add(strCellData)
                    End If
                End If
                'if this is the y column, load the element into the Y data
                For intYCounter = 0 To 9
                    ' One column may feed several slots. For example, aryYCols = {3, 3, -1, ...}
                    ' copies column 3 into both series 0 and series 1.
                    If aryYCols(intYCounter) <> -1 Then
                        If intColCounter = aryYCols(intYCounter) Then
                            CType(arrChartYData(intYCounter), ArrayList).Add(strCellData)
                        End If
                    End If
                Next
            Next

            'add the completed row to the table
            objRptTable.Rows.Add(objRptRow)
        Next

        'return the completed table object
        Return objRptTable

    End Function

    ''' <summary>
    ''' Builds a nested grid like Add_Report_Table but with sub-report classes and its own XML
    ''' options: indentwidth, width and displayheading. It gathers no chart data, leaves
    ''' blnNoRecords alone, and hands the indent back through the ByRef IndentWidth.
    ''' </summary>
    Public Function Add_SubReport_Table(ByVal objResultsDataSet As DataSet, ByRef intNumRows As Integer, ByVal intNumColumns As Integer, ByVal id As String, ByVal blnTabularData As Boolean, ByVal TableAttributes As XmlAttributeCollection, ByRef IndentWidth As Integer) As HTMLTable
        Dim intColCounter As Integer = 0
        Dim intRowCounter As Integer = 0
        Dim objRptTable As New System.Web.UI.HtmlControls.HTMLTable
        Dim objRptRow As System.Web.UI.HtmlControls.HTMLTableRow
        Dim objRptCell As System.Web.UI.HtmlControls.HTMLTableCell
        ' Defaults are a 24px indent and full width. This local strTableWidth hides the class
        ' field of the same name, so a nested grid's width comes only from its XML attribute.
        Dim intIndentWidth As Integer = 24
        Dim strTableWidth As String = "100%"
        Dim blnDisplayHeading As Boolean = True

        'first lets see if we are to display the XML data if available
        If blnTabularData = True And Not IsNothing(TableAttributes) Then
            'next loop through all output options
            For Each ChartAttribute As XmlAttribute In TableAttributes
                'check if there is a indentwidth attribute
                If String.Compare(ChartAttribute.Name, "indentwidth") = 0 Then
                    ' CInt throws on a non-numeric indentwidth; when called from GetSubReport that
                    ' exception lands in its Try and the report fails with SysMsg set.
                    intIndentWidth = CInt(ChartAttribute.InnerXml.ToString)
                End If

                'check if there is a width attribute
                If String.Compare(ChartAttribute.Name, "width") = 0 Then
                    strTableWidth = ChartAttribute.InnerXml.ToString
                End If

                'check if there is a displayheading attribute
                If String.Compare(ChartAttribute.Name, "displayheading") = 0 Then
                    ' Only the text "false" (any case) hides the heading; any other value gives 1,
                    ' which converts to True.
                    blnDisplayHeading = (If(ChartAttribute.InnerText.ToLower = "false", 0, 1))
                End If
            Next
        End If

        'create a html table 
        objRptTable.ID = "tblSubResults_" & id
        objRptTable.Border = 1
        objRptTable.CellSpacing = 0
        objRptTable.CellPadding = 2
        objRptTable.Attributes.Add("class", "datagridSubReport")
        objRptTable.Attributes.Add("style", "border-collapse:collapse;")
        objRptTable.Width = strTableWidth

        'create a html table row 
        objRptRow = New System.Web.UI.HtmlControls.HTMLTableRow

        'loop through the number of columns
        For intColCounter = 1 To intNumColumns

            'create a table header cell to display
            objRptCell = New System.Web.UI.HtmlControls.HTMLTableCell
            objRptCell.Align = "left"
            objRptCell.VAlign = "top"
            objRptCell.Attributes.Add("class", "datagridSubReportHeader")
            objRptCell.InnerHtml = objResultsDataSet.Tables(0).Columns(intColCounter - 1).ColumnName

            'add cell to current row
            objRptRow.Cells.Add(objRptCell)
        Next
        ' A hidden header row is still added at Rows(0), so data rows always begin at index 1
        ' whether or not the heading is shown.
        objRptRow.Visible = blnDisplayHeading

        'add row to table
        objRptTable.Rows.Add(objRptRow)

        ' GetSubReport only calls this method when the query returned at least one row, so this
        ' branch applies only to other callers.
        If intNumRows = 0 Then
            objRptRow = New System.Web.UI.HtmlControls.HTMLTableRow
            objRptCell = New System.Web.UI.HtmlControls.HTMLTableCell
            objRptCell.Align = "left"
            objRptCell.VAlign = "top"
            objRptCell.ColSpan = intNumColumns
            objRptCell.InnerHtml = "<span class=""norecords"">No records to display</span>"
            objRptRow.Cells.Add(objRptCell)
            objRptTable.Rows.Add(objRptRow)
        End If

        Dim strCellData As String = String.Empty

        'next loop through the number of rows
        For intRowCounter = 1 To intNumRows
            ' Adds to the shared row count that Add_Report_Table started.
            intNumData = intNumData + 1
            'for each row found print a row in the table
            objRptRow = New System.Web.UI.HtmlControls.HTMLTableRow
            objRptRow.Attributes.Add("onclick", "cmdSelect(this);")
            If (intRowCounter Mod 2) <> 0 Then
                objRptRow.Attributes.Add("class", "datagridSubReportRow")
            Else
                objRptRow.Attributes.Add("class", "datagridSubReportAltRow")
            End If

            'next loop through the number of columns
            For intColCounter = 1 To intNumColumns
                'get the next cell for the row
                objRptCell = New System.Web.UI.HtmlControls.HTMLTableCell
                objRptCell.Align = "left"
                objRptCell.VAlign = "top"

                If Not IsDBNull(objResultsDataSet.Tables(0).Rows(intRowCounter - 1)(intColCounter - 1)) Then
                    strCellData = CType(objResultsDataSet.Tables(0).Rows(intRowCounter - 1)(intColCounter - 1), String)
                    strCellData = RemoveUnwantedTags(strCellData)
                    objRptCell.InnerHtml = strCellData
                End If

                'add the cell to the current row
                objRptRow.Cells.Add(objRptCell)

            Next

            'add the completed row to the table
            objRptTable.Rows.Add(objRptRow)
        Next

        'set the indent width back to the calling code
        IndentWidth = intIndentWidth

        'return the completed table object
        Return objRptTable

    End Function

    Public Function GetSubReport(ByVal intNumRows As Integer, ByVal intNumColumns As Integer, ByVal SubReportNodes As XmlNodeList, ByRef objCustomHTMLTable As System.Web.UI.HtmlControls.HTMLTable, ByVal TableID As String, ByVal IndentWidth As Integer, ByRef SysMsg As String) As Boolean
        Dim blnReturn As Boolean = True
        Dim intRowsCounter As Integer = 0
        Dim strQuery As String = String.Empty
        Dim strWrkQuery As String = String.Empty
        Dim blnExpandDisplay As Boolean = False

        Dim objNode As XmlNode
        Dim TableAttributes As XmlAttributeCollection = Nothing
        Dim blnDisplayTabularData As Boolean = False
        Dim blnCustomColumns As Boolean = False
        Dim ColumnNodes As XmlNodeList = Nothing

        'first get the Query
        For Each objNode In SubReportNodes
            ' When a child node name repeats, the last one wins. A Table node with text TRUE turns
            ' on its attribute options, ExpandDisplay TRUE shows nested grids open, and Columns
            ' supplies column definitions for SetColumns.
            If String.Compare(objNode.Name, "Table") = 0 Then
                If objNode.InnerText.ToUpper = "TRUE" Then blnDisplayTabularData = True
                TableAttributes = objNode.Attributes
            End If
            If String.Compare(objNode.Name, "ExpandDisplay") = 0 Then
                If objNode.InnerText.ToUpper = "TRUE" Then blnExpandDisplay = True
            End If
            If String.Compare(objNode.Name, "Query") = 0 Then
                strQuery = objNode.InnerText
            End If
            If String.Compare(objNode.Name, "Columns") = 0 Then
                ColumnNodes = objNode.ChildNodes
                blnCustomColumns = True
            End If
        Next

        'if there is a query to return data
        If strQuery <> "" Then
            'get the return data
            Dim db As SqlDatabase = New SqlDatabase(strConnect)
            Dim dbCommand As DbCommand
            Dim VendorDS As DataSet = New DataSet

            'empty dataset
            VendorDS.Clear()

            'make the call
            Try

                ' Rows are visited from index 1 because index 0 is the parent's header row.
                If intNumRows > 0 Then
                    'loop through rows, the row count grows as sub report rows are inserted
                    intRowsCounter = 1
                    ' intNumRows grows inside the loop as rows are inserted. Example: a header
                    ' plus 3 rows, where row 1 gets a sub-report inserted at index 2, gives
                    ' intNumRows 4. The counter then reaches the inserted row, whose single
                    ' spanning cell fails the Cells.Count test when the parent has more than one
                    ' column.
                    Do While intRowsCounter <= intNumRows
                        strWrkQuery = ""
                        Dim lstDataValues As New List(Of String)
                        ' Rows with fewer cells than the parent's column count, such as the
                        ' inserted sub-report rows or a totals row with spans, are skipped.
                        If objCustomHTMLTable.Rows(intRowsCounter).Cells.Count >= intNumColumns Then
                            ' The rewritten text depends only on the query and column count, so
                            ' every row gets the same SQL and differs only in parameter values.
                            strWrkQuery = BindSubReportPlaceholders(strQuery, intNumColumns)
                            Dim intCounter As Integer = 0
                            'loop through all columns
                            For intCounter = 1 To intNumColumns
                                Try
                                    ' Cell markup is passed as the parameter value in column
                                    ' order, so [DATA1] receives the first cell's content. If any
                                    ' cell cannot be read, the query is dropped for this row only.
                                    lstDataValues.Add(objCustomHTMLTable.Rows(intRowsCounter).Cells(intCounter - 1).InnerHtml)
                                Catch ex As Exception
                                    strWrkQuery = ""
                                End Try
                            Next
                        End If

                        If strWrkQuery <> "" Then

                            'set the command type to text
                            dbCommand = db.GetSqlStringCommand(strWrkQuery)

                            'pass the row values for the [DATAn] placeholders
                            For intParamCounter As Integer = 1 To lstDataValues.Count
                                ' Every column gets a string parameter whether or not the query
                                ' mentions it, so the count always equals intNumColumns.
                                db.AddInParameter(dbCommand, "@DATA" & intParamCounter.ToString, DbType.String, lstDataValues(intParamCounter - 1))
                            Next

                            'set command timeout
                            dbCommand.CommandTimeout = intSQLTimeout

                            'execute the command and load the data to the dataset
                            VendorDS = db.ExecuteDataSet(dbCommand)

                            ' With no rows, nothing is inserted and the parent's first cell keeps
                            ' its content.
                            If VendorDS.Tables(0).Rows.Count > 0 Then
                                Dim objSubReportTable As New System.Web.UI.HtmlControls.HTMLTable
                                Dim intSubRptColumns As Integer = 0
                                Dim intSubRptRows As Integer = 0
                                Dim SubTableID As String = String.Empty

                                'set variables
                                intSubRptColumns = VendorDS.Tables(0).Columns.Count
                                intSubRptRows = VendorDS.Tables(0).Rows.Count
                                ' The suffix is the parent row index. For example, TableID "7" and
                                ' row 2 give "7_2", which Add_SubReport_Table turns into
                                ' "tblSubResults_7_2".
                                SubTableID = TableID & "_" & intRowsCounter.ToString

                                ' IndentWidth is passed ByRef, so an indentwidth attribute read
                                ' here also sets the padding below and carries into later rows.
                                objSubReportTable = Add_SubReport_Table(VendorDS, intSubRptRows, intSubRptColumns, SubTableID, blnDisplayTabularData, TableAttributes, IndentWidth)

                                SetColumns(intSubRptRows, intSubRptColumns, False, blnCustomColumns, ColumnNodes, objSubReportTable)

                                'set dataset to custom table 
                                Dim tmpRow As New System.Web.UI.HtmlControls.HTMLTableRow
                                Dim tmpCell As New System.Web.UI.HtmlControls.HTMLTableCell
                                tmpCell.Align = "left"
                                tmpCell.VAlign = "middle"
                                ' The holder cell spans the parent's full width so the nested grid
                                ' sits under the whole row.
                                tmpCell.ColSpan = intNumColumns
                                'then add the table
                                Dim objTableHolder As New System.Web.UI.HtmlControls.HtmlGenericControl
                                objTableHolder.TagName = "DIV"
                                objTableHolder.ID = "divSReport_" & objSubReportTable.ID
                                ' A zero or negative indent falls back to 24px.
                                If IndentWidth > 0 Then
                                    objTableHolder.Attributes.Add("style", "position: relative; padding: 0 0 0 " & IndentWidth.ToString & "px;")
                                Else
                                    objTableHolder.Attributes.Add("style", "position: relative; padding: 0 0 0 24px;")
                                End If
                                objTableHolder.Controls.Add(objSubReportTable)

                                'add table to cell
                                tmpCell.Controls.Add(objTableHolder)

                                ' The first cell is overwritten only after its value was already
                                ' bound as @DATA1. The client id built from Me.ClientID,
                                ' ClientIDSeparator and the table ID is the rendered id that
                                ' cmdToggleSubReport looks up. Its last argument is 0 when the
                                ' grid starts open (bullet1t) and 1 when it starts hidden
                                ' (bullet1f with display: none).
                                If blnExpandDisplay Then
                                    objCustomHTMLTable.Rows(intRowsCounter).Cells(0).Align = "center"
                                    objCustomHTMLTable.Rows(intRowsCounter).Cells(0).InnerHtml = "<img src=""images/bullet1t.png"" hspace=""3"" vspace=""0"" border=""0"" alt="""" title=""click to collapse"" onclick=""cmdToggleSubReport(this, '" & Me.ClientID & Me.ClientIDSeparator & objSubReportTable.ID & "', 0);"" />"
                                Else
                                    objCustomHTMLTable.Rows(intRowsCounter).Cells(0).Align = "center"
                                    objCustomHTMLTable.Rows(intRowsCounter).Cells(0).InnerHtml = "<img src=""images/bullet1f.png"" hspace=""3"" vspace=""0"" border=""0"" alt="""" title=""click to expand"" onclick=""cmdToggleSubReport(this, '" & Me.ClientID & Me.ClientIDSeparator & objSubReportTable.ID & "', 1);"" />"
                                    objSubReportTable.Attributes.Add("style", "display: none;")
                                End If

                                'add row to table
                                objCustomHTMLTable.Rows.Insert(intRowsCounter + 1, tmpRow)
                                objCustomHTMLTable.Rows(intRowsCounter + 1).Cells.Add(tmpCell)
                                intNumRows = intNumRows + 1
                            End If
                        End If
                        intRowsCounter = intRowsCounter + 1
                    Loop
                End If
            Catch ex As Exception
                blnReturn = False
                ' The first exception stops the loop; rows already inserted stay in the table, and
                ' the message carries the exception's source, text and stack as HTML.
                SysMsg = "An error occured while running the report.<br /><br />Source: " & ex.Source & "<br />Message: " & ex.Message & "<br />Stack Track: " & ex.StackTrace & "<br />"
            End Try
        End If

        Return blnReturn
    End Function

    Private Function BindSubReportPlaceholders(ByVal strQuery As String, ByVal intNumColumns As Integer) As String
        Dim sbQuery As New System.Text.StringBuilder
        Dim blnInQuote As Boolean = False
        Dim intPos As Integer = 0
        Do While intPos < strQuery.Length
            Dim chCurrent As Char = strQuery(intPos)
            ' A doubled quote inside a literal toggles twice, so the flag ends where it began.
            If chCurrent = "'"c Then
                blnInQuote = Not blnInQuote
            ElseIf chCurrent = "["c Then
                ' Finds the first ] after the [; a [ with no closing bracket is copied as plain
                ' text.
                Dim intClose As Integer = strQuery.IndexOf("]"c, intPos)
                If intClose > intPos Then
                    Dim strToken As String = strQuery.Substring(intPos + 1, intClose - intPos - 1)
                    For intCounter As Integer = 1 To intNumColumns
                        ' Tokens outside the range, such as [DATA9] with three columns, or any
                        ' other bracketed name, fall through and are copied unchanged.
                        If String.Compare(strToken, "DATA" & intCounter.ToString, True) = 0 Then
                            If blnInQuote Then
                                sbQuery.Append("' + @DATA" & intCounter.ToString & " + '")
                            Else
                                sbQuery.Append("@DATA" & intCounter.ToString)
                            End If
                            ' Skips past the closing bracket and restarts the loop, so the token's
                            ' characters are not appended.
                            intPos = intClose + 1
                            Continue Do
                        End If
                    Next
                End If
            End If
            sbQuery.Append(chCurrent)
            intPos = intPos + 1
        Loop
        Return sbQuery.ToString
    End Function
#End Region

#Region "Totals"
    ''' <summary>
    ''' Returns True when some Column node has an id equal to intColumn (1-based) and total="true"
    ''' in any case. Without custom columns the result is always False. An id that is not numeric
    ''' stays 0 and so matches no column.
    ''' </summary>
    Public Function DisplayColumnTotal(ByVal intColumn As Integer, ByVal blnCustomColumns As Boolean, ByVal ColumnsNodes As XmlNodeList) As Boolean
        Dim blnReturn As Boolean = False
        Dim intTempCol As Integer = 0
        If blnCustomColumns = True Then
            'then get the column attributes
            For Each ColumnNode As XmlNode In ColumnsNodes
                intTempCol = 0
                Dim blnTotal As Boolean = False
                For Each ColumnAttribute As XmlAttribute In ColumnNode.Attributes
                    'check if there is a id
                    If String.Compare(ColumnAttribute.Name, "id") = 0 Then
                        If IsNumeric(ColumnAttribute.InnerText) = True Then
                            intTempCol = CInt(ColumnAttribute.InnerText)
                        End If
                    End If
                    'check if there is a total
                    If String.Compare(ColumnAttribute.Name, "total") = 0 Then
                        If ColumnAttribute.InnerText.ToUpper = "TRUE" Then
                            blnTotal = True
                        End If
                    End If
                Next
                If blnTotal And intTempCol = intColumn Then
                    blnReturn = True
                End If
            Next
        End If
        Return blnReturn
    End Function

    ''' <summary>
    ''' Maps the non-empty query texts to keys 0, 1, 2 and so on in node order. The counter advances
    ''' only on an add, so nodes "A", "", "B" give {0: "A", 1: "B"} with no gap.
    ''' </summary>
    Public Function Get_AggregateQueries(ByVal AggregateQueryNodes As XmlNodeList) As Hashtable
        Dim intCounter As Integer = 0
        Dim QueryNode As XmlNode
        Dim XMLQueryList As New Hashtable

        'initi things
        XMLQueryList.Clear()
        intCounter = 0

        For Each QueryNode In AggregateQueryNodes
            'set query into table
            If QueryNode.InnerText <> "" Then
                XMLQueryList.Add((intCounter), QueryNode.InnerText)
                intCounter = intCounter + 1
            End If
        Next

        Return XMLQueryList 'return the XML Query list to the calling variable
    End Function

    ''' <summary>
    ''' Returns the text of the Column node whose id attribute matches intColumnID, or an empty
    ''' string if none matches. If several match, the last one wins.
    ''' </summary>
    Public Function GetColumnName(ByVal intColumnID As Integer, ByVal intNumRows As Integer, ByVal ColumnsNodes As XmlNodeList) As String
        Dim strReturn As String = String.Empty
        Dim strTemp As String = String.Empty
        'loop through column names
        For Each ColumnNode As XmlNode In ColumnsNodes
            If ColumnNode.InnerText <> "" Then
                strTemp = ColumnNode.InnerText
            End If
            'check attributes
            For Each ColumnAttribute As XmlAttribute In ColumnNode.Attributes
                'check if there is a id
                If String.Compare(ColumnAttribute.Name, "id") = 0 Then
                    ' The match is textual, so an id written as "03" does not match column 3.
                    If ColumnAttribute.InnerXml.ToUpper = intColumnID.ToString Then
                        strReturn = strTemp
                    End If
                End If
            Next
        Next

        Return strReturn
    End Function

    ''' <summary>
    ''' Adds totals to a finished grid: a totals column with a per-row sum, a totals row with
    ''' per-column sums, or both. The column is built first, so the row builder can add one extra
    ''' footer cell to match the widened rows.
    ''' </summary>
    Public Sub SetTotals(ByVal blnTotalsRow As Boolean, ByVal blnTotalsColumn As Boolean, ByVal strTotalsRowHeading As String, ByVal strTotalsColumnHeading As String, ByVal blnCustomColumns As Boolean, ByVal ColumnsNodes As XmlNodeList, ByRef objCustomHTMLTable As System.Web.UI.HtmlControls.HTMLTable)
        Dim intNumColumns As Integer = 0
        Dim intNumRows As Integer = 0
        Dim dblTotal As Double = 0.0
        Dim objRow As System.Web.UI.HtmlControls.HtmlTableRow
        Dim objCell As System.Web.UI.HtmlControls.HtmlTableCell
        Dim strCurCellTxt As String = String.Empty
        Dim intRow As Integer
        Dim intCol As Integer
        Dim intFirstCol As Integer = 0

        ' The row count includes the header row. The column count comes from the last row, which
        ' is assumed to have the same cells as the others.
        intNumRows = objCustomHTMLTable.Rows.Count
        intNumColumns = objCustomHTMLTable.Rows(intNumRows - 1).Cells.Count

        'any column total needs to precede the row builder, since the row builder will add the last cell
        'to calculate the Total Column
        If blnTotalsColumn Then
            ' Row 1 is the header and gets the column heading ("Total" by default). Every other
            ' row gets the sum of its visible numeric cells.
            For intRow = 1 To intNumRows
                dblTotal = 0.0
                For intCol = 1 To intNumColumns
                    strCurCellTxt = ""
                    If intRow > 0 Then
                        ' Hidden cells are left out of the sum. The first visible column index is
                        ' remembered in intFirstCol for the totals row label.
                        If objCustomHTMLTable.Rows(intRow - 1).Cells(intCol - 1).Visible Then
                            If intFirstCol = 0 Then intFirstCol = intCol
                            strCurCellTxt = objCustomHTMLTable.Rows(intRow - 1).Cells(intCol - 1).InnerText
                            ' Cell text is reduced to plain text before IsNumeric, and non-numeric
                            ' cells are ignored. For example, "10", "abc" and "2.5" sum to 12.5.
                            strCurCellTxt = oUtils1.HTMLToPlainText(strCurCellTxt)
                            If IsNumeric(strCurCellTxt) Then
                                dblTotal = dblTotal + CDbl(strCurCellTxt)
                            End If
                        End If
                    End If
                Next
                'create a html table cell
                objCell = New System.Web.UI.HtmlControls.HtmlTableCell
                objCell.Attributes.Add("class", "datagridFooter")
                objCell.Align = "left"
                objCell.VAlign = "top"

                If intRow = 1 Then
                    If strTotalsColumnHeading <> "" Then
                        objCell.InnerText = strTotalsColumnHeading
                    Else
                        objCell.InnerText = "Total"
                    End If
                Else
                    objCell.InnerText = Format(dblTotal, 0).ToString
                End If


                'add the cell to the current row
                objCustomHTMLTable.Rows(intRow - 1).Cells.Insert(-1, objCell)
            Next
        End If

        If blnTotalsRow Then
            objRow = New System.Web.UI.HtmlControls.HtmlTableRow
            ' When Add_Report_Table found no records, the footer is a single blank cell spanning
            ' the widest row, since the message row has only one cell.
            If blnNoRecords Then
                Dim intNumCols As Integer = 1
                For intRow = 1 To intNumRows
                    If intNumCols < objCustomHTMLTable.Rows(intRow - 1).Cells.Count Then intNumCols = objCustomHTMLTable.Rows(intRow - 1).Cells.Count
                Next

                'create a html table cell
                objCell = New System.Web.UI.HtmlControls.HtmlTableCell
                objCell.Attributes.Add("class", "datagridFooter")
                objCell.Align = "left"
                objCell.VAlign = "top"
                If intNumCols > 1 Then
                    objCell.ColSpan = intNumCols

                End If
                objCell.InnerHtml = "&nbsp;"
                'add the cell to the current row
                objRow.Cells.Add(objCell)
            Else
                Dim blnDecimals As Boolean = False
                For intCol = 1 To intNumColumns
                    'create a html table cell
                    objCell = New System.Web.UI.HtmlControls.HtmlTableCell
                    objCell.Attributes.Add("class", "datagridFooter")
                    objCell.VAlign = "top"
                    ' Alignment and visibility are copied from the header cell, so footer cells
                    ' stay under their columns even when a column is hidden.
                    objCell.Align = objCustomHTMLTable.Rows(0).Cells(intCol - 1).Align
                    objCell.Visible = objCustomHTMLTable.Rows(0).Cells(intCol - 1).Visible

                    dblTotal = 0.0
                    blnDecimals = False
                    'loop through table rows
                    For intRow = 1 To intNumRows
                        strCurCellTxt = objCustomHTMLTable.Rows(intRow - 1).Cells(intCol - 1).InnerText
                        strCurCellTxt = oUtils1.HTMLToPlainText(strCurCellTxt)
                        ' The IsNumeric test skips text cells, including ordinary header names.
                        If IsNumeric(strCurCellTxt) Then
                            If blnDecimals = False Then
                                ' One value containing a decimal point switches the column to two
                                ' decimals. For example, 3 and 4.50 show as 7.50, while 3 and 4
                                ' show as 7.
                                If strCurCellTxt.IndexOf(".") <> -1 Then
                                    blnDecimals = True
                                End If
                            End If
                            dblTotal = dblTotal + CDbl(strCurCellTxt)
                        End If
                    Next

                    'if the column is hidden, it messes up the column count if we dont change it to a invisible cell
                    If DisplayColumnTotal(intCol, blnCustomColumns, ColumnsNodes) Then
                        If blnDecimals Then
                            objCell.InnerHtml = FormatNumber(dblTotal, 2, , , ).ToString
                        Else
                            objCell.InnerHtml = FormatNumber(dblTotal, 0, , , ).ToString
                        End If
                    ElseIf blnCustomColumns = False Then
                        If CInt(dblTotal) = -1 Then
                            objCell.InnerHtml = "&nbsp;"
                        Else
                            If blnDecimals Then
                                objCell.InnerHtml = FormatNumber(dblTotal, 2, , , ).ToString
                            Else
                                objCell.InnerHtml = FormatNumber(dblTotal, 0, , , ).ToString

                            End If
                        End If
                    Else
                        objCell.InnerHtml = "&nbsp;"
                    End If
                    ' intFirstCol is set only by the totals-column pass above. Without a totals
                    ' column it stays 0, and no cell receives the label.
                    If intCol = intFirstCol Then
                        If strTotalsRowHeading <> "" Then
                            objCell.InnerHtml = strTotalsRowHeading
                        Else
                            objCell.InnerHtml = "Total"
                        End If
                    End If

                    'add the cell to the current row
                    objRow.Cells.Add(objCell)
                Next

                'create a html table cell that represents the final column of the total row
                If blnTotalsColumn Then
                    'create a html table cell
                    objCell = New System.Web.UI.HtmlControls.HtmlTableCell
                    ' This blank footer cell sits under the totals column so the totals row has as
                    ' many cells as the widened data rows.
                    objCell.Attributes.Add("class", "datagridFooter")
                    objCell.Align = "right"
                    objCell.VAlign = "top"
                    objCell.InnerHtml = "&nbsp;"
                    'add the cell to the current row
                    objRow.Cells.Add(objCell)
                End If
            End If

            'add the completed row
            objCustomHTMLTable.Rows.Add(objRow)
        End If
    End Sub

#End Region

#End Region

End Class
