' Turns one result column into a chart series, either as JSON text for an HTML5 chart library
' (engine 3) or as a Microsoft Chart Series object (any other engine). AddSeries is called once
' per series. On the HTML5 path it appends to two caller-owned strings passed ByRef, one for
' series data and one for series styles, so repeated calls build those arrays up across series. X
' labels come from the class field arrChartXData and Y values from the matching ArrayList in
' arrChartYData, both indexed by point. Colours, fonts and funnel options are read from
' xmlChartSettings, and JsonText escapes every column name and X label before it goes inside a
' JSON string literal.
#Region " Imports "

Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports VRS.RegEx.Formatting
Imports AlreRen
Imports AlreRen.DotNet
Imports AlreRen.DotNet.DataGrids

Imports System.Web.HttpUtility
Imports System.Xml
Imports WebDataGrid = System.Web.UI.WebControls.DataGrid
Imports System.Math

Imports System.Web.UI.DataVisualization
Imports System.Web.UI.DataVisualization.Charting
Imports System.Drawing
Imports System.Drawing.Drawing2D

#End Region

Partial Public Class ReportingDashboardChart
    Inherits System.Web.UI.UserControl

#Region " Custom Properties - External "

    'Declare a new XmlDocument object to hold all the settings for the chart

    'Declare arrayList objects to hold the array of X & Y values to insert into the chart

    'Stores the instance of which chart engine we're going to use when generating the chart

#End Region

#Region " Custom Properties - Internal "

    'Stores the type of chart to draw the control with

#End Region

#Region " Chart HTML5 "

    ''' <summary>
    ''' Adds a Chart Series to a Chart
    ''' </summary>
    ''' <param name="intChartEngine">The instance of which chart engine we're going to use when generating the chart. - 3: HTML5 series data, otherwise: Microsoft Chart</param>
    ''' <param name="oSeries">By Ref Chart Series object</param>
    ''' <param name="intSeriesID">Integer value holding the Series ID of the series to be added to the chart</param>
    ''' <remarks></remarks>
    Public Sub AddSeries(ByVal intChartEngine As Integer, ByVal intSeriesID As Integer, _
        ByRef oSeries As Series, ByVal strChartType As String, ByRef strChartSeriesData As String, _
        ByRef strChartSeriesStyles As String, ByVal blnCustomColumns As Boolean, _
        ByVal objResultsDataSet As DataSet, ByVal intYColumn As Integer, ByVal intNumRows As Integer, _
        ByVal intNumChartData As Integer, ByVal intSeriesColourID As Integer, _
        ByVal ColumnsNodes As XmlNodeList)

        'Declare a integer variable to use as a loop counter
        Dim i As Integer = 0

        ' Series Display Properties

        'Find out which chart engine we're going to use
        Select Case intChartEngine

            ' Engine 3 writes JSON text and leaves oSeries untouched. The inner Select has no Case
            ' Else, so a chart type outside the five groups below appends nothing to either
            ' string.
            Case 3

                ' Matching is case-insensitive because the type is upper-cased first.
                Select Case strChartType.ToUpper

                    Case "COLUMN", "BAR"

                        ' The first series opens the outer array with "[" because the data string
                        ' is still empty, and later series are joined with ", ". Nothing in this
                        ' method writes the closing "]", so the string is left open for the next
                        ' call. intYColumn is 1-based, hence the -1 against the Columns
                        ' collection.
                        If Not blnCustomColumns Then
                            strChartSeriesData = strChartSeriesData & If(strChartSeriesData <> "", ", ", "[") & "{""legendEntry"":""true"", ""label"":""" & JsonText(objResultsDataSet.Tables(0).Columns(intYColumn - 1).ColumnName) & """"
                        Else
                            ' With custom columns, the label comes from GetColumnName over the
                            ' column settings nodes instead of the DataSet's own column name.
                            strChartSeriesData = strChartSeriesData & If(strChartSeriesData <> "", ", ", "[") & "{""legendEntry"":""true"", ""label"":""" & JsonText(GetColumnName(intYColumn, intNumRows, ColumnsNodes)) & """"
                        End If

                        ' A style entry is written only when a colour ID is given, so the styles
                        ' array can hold fewer entries than the data array if some series pass 0.
                        ' The same ChartColor value is used for both fill and stroke.
                        If intSeriesColourID > 0 Then
                            strChartSeriesStyles = strChartSeriesStyles & If(strChartSeriesStyles <> "", ", ", "[") & "{""fill"":""" & ColorTranslator.ToHtml(GetColour(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesColourID.ToString, "ChartColor")) & """, ""opacity"":""1.0"", ""stroke-width"":""0.1"", ""stroke"":""" & ColorTranslator.ToHtml(GetColour(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesColourID.ToString, "ChartColor")) & """}"
                        End If

                        ' Example: X labels a, b, c with Y 1, 2, 3 produce {"legendEntry":"true",
                        ' "label":"Col", "data":{"x":["a", "b", "c"], "y":[1, 2, 3]}}. The first
                        ' point opens the array, middle points add ", " and the last closes it.
                        For i = 0 To intNumChartData - 1
                            ' When there is only one point, the i = 0 branch also closes the
                            ' array, because the last-point branch is never reached.
                            If i = 0 Then
                                strChartSeriesData = strChartSeriesData & ", ""data"":{""x"":[""" & JsonText(arrChartXData.Item(i)) & Chr(34) & If(intNumChartData = 1, "]", "")
                            ElseIf i = intNumChartData - 1 Then
                                strChartSeriesData = strChartSeriesData & ", """ & JsonText(arrChartXData.Item(i)) & Chr(34) & "]"
                            Else
                                strChartSeriesData = strChartSeriesData & ", """ & JsonText(arrChartXData.Item(i)) & Chr(34)
                            End If
                        Next

                        ' Y values are neither quoted nor escaped; they are written through their
                        ' default string conversion. The list used is arrChartYData(intSeriesID -
                        ' 1), so intSeriesID is 1-based. intNumChartData must not exceed the count
                        ' of either list, or ArrayList.Item throws ArgumentOutOfRangeException.
                        For i = 0 To intNumChartData - 1
                            If i = 0 Then
                                strChartSeriesData = strChartSeriesData & ", ""y"":[" & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i) & If(intNumChartData = 1, "]}}", "")
                            ElseIf i = intNumChartData - 1 Then
                                ' "]}}" closes the y array, the data object and the series object
                                ' together.
                                strChartSeriesData = strChartSeriesData & ", " & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i) & "]}}"
                            Else
                                strChartSeriesData = strChartSeriesData & ", " & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i)
                            End If
                        Next

                    ' Pie and donut data take no array bracket or separator. Each call appends a
                    ' complete, self-closed {"Series":[...]} object. The colour goes into this
                    ' data string as chartcolor rather than into the styles string.
                    Case "PIE", "DONUT"

                        '{"Series":[{"color":"rgb(0,0,0)","yaxis":"","xaxis":"Number"},
                        '{"label":"Number_1", "data":1},{"label":"Number_2", "data":1},{"label":"Number_3", "data":1},
                        '{"label":"Number_4", "data":1},{"label":"Number_5", "data":1},{"label":"Number_6", "data":1},
                        '{"label":"Number_7", "data":1},{"label":"Number_8", "data":1},{"label":"Number_9", "data":1},
                        '{"label":"Number_10", "data":1}],"PieTitle":[["Number : Fold Number : Norm"]],"ActivePie":"0"}}

                        If Not blnCustomColumns Then
                            ' yaxis is always written empty, and the column name goes into xaxis.
                            strChartSeriesData = strChartSeriesData & "{""Series"":[{""yaxis"":"""", ""xaxis"":""" & JsonText(objResultsDataSet.Tables(0).Columns(intYColumn - 1).ColumnName) & """"
                        Else
                            strChartSeriesData = strChartSeriesData & "{""Series"":[{""yaxis"":"""", ""xaxis"":""" & JsonText(GetColumnName(intYColumn, intNumRows, ColumnsNodes)) & """"
                        End If

                        If intSeriesColourID > 0 Then
                            strChartSeriesData = strChartSeriesData & ", ""chartcolor"":""" & ColorTranslator.ToHtml(GetColour(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesColourID.ToString, "ChartColor")) & """"
                        End If

                        ' Example: labels a, b with Y 1, 2 append , "data":[{"label":"a",
                        ' "data":1}, {"label":"b", "data":2}]}]}. The closers end, in order, the
                        ' data array, the series object, the Series array and the outer object.
                        For i = 0 To intNumChartData - 1
                            If i = 0 Then
                                ' With a single point, all four closers are added right after the
                                ' first entry.
                                strChartSeriesData = strChartSeriesData & ", ""data"":[{""label"":""" & JsonText(arrChartXData.Item(i)) & Chr(34) & ", " & Chr(34) & "data" & Chr(34) & ":" & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i) & "}" & If(intNumChartData = 1, "]}]}", "")
                            ElseIf i = intNumChartData - 1 Then
                                strChartSeriesData = strChartSeriesData & ", {""label"":""" & JsonText(arrChartXData.Item(i)) & Chr(34) & ", " & Chr(34) & "data" & Chr(34) & ":" & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i) & "}]}]}"
                            Else
                                strChartSeriesData = strChartSeriesData & ", {""label"":""" & JsonText(arrChartXData.Item(i)) & Chr(34) & ", " & Chr(34) & "data" & Chr(34) & ":" & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i) & "}"
                            End If
                        Next

                    ' Line and scatter build the same label, style and x/y text as column and bar.
                    ' The difference is that the y loop closes only the data object, which leaves
                    ' the series object open for the markers member.
                    Case "LINE", "SCATTER"

                        If Not blnCustomColumns Then
                            strChartSeriesData = strChartSeriesData & If(strChartSeriesData <> "", ", ", "[") & "{""legendEntry"":""true"", ""label"":""" & JsonText(objResultsDataSet.Tables(0).Columns(intYColumn - 1).ColumnName) & """"
                        Else
                            strChartSeriesData = strChartSeriesData & If(strChartSeriesData <> "", ", ", "[") & "{""legendEntry"":""true"", ""label"":""" & JsonText(GetColumnName(intYColumn, intNumRows, ColumnsNodes)) & """"
                        End If

                        If intSeriesColourID > 0 Then
                            strChartSeriesStyles = strChartSeriesStyles & If(strChartSeriesStyles <> "", ", ", "[") & "{""fill"":""" & ColorTranslator.ToHtml(GetColour(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesColourID.ToString, "ChartColor")) & """, ""opacity"":""1.0"", ""stroke-width"":""0.1"", ""stroke"":""" & ColorTranslator.ToHtml(GetColour(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesColourID.ToString, "ChartColor")) & """}"
                        End If

                        For i = 0 To intNumChartData - 1
                            If i = 0 Then
                                ' The x array is built the same way as for column: opened at i = 0
                                ' and closed at the last point, or at once when there is only one
                                ' point.
                                strChartSeriesData = strChartSeriesData & ", ""data"":{""x"":[""" & JsonText(arrChartXData.Item(i)) & Chr(34) & If(intNumChartData = 1, "]", "")
                            ElseIf i = intNumChartData - 1 Then
                                strChartSeriesData = strChartSeriesData & ", """ & JsonText(arrChartXData.Item(i)) & Chr(34) & "]"
                            Else
                                strChartSeriesData = strChartSeriesData & ", """ & JsonText(arrChartXData.Item(i)) & Chr(34)
                            End If
                        Next

                        For i = 0 To intNumChartData - 1
                            If i = 0 Then
                                ' "]}" closes the y array and the data object. The series object
                                ' itself is closed by the markers line after the loop.
                                strChartSeriesData = strChartSeriesData & ", ""y"":[" & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i) & If(intNumChartData = 1, "]}", "")
                            ElseIf i = intNumChartData - 1 Then
                                strChartSeriesData = strChartSeriesData & ", " & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i) & "]}"
                            Else
                                strChartSeriesData = strChartSeriesData & ", " & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i)
                            End If
                        Next

                        'This chart library expects marker points to be set. Line chart will look odd otherwise
                        strChartSeriesData = strChartSeriesData & ", ""markers"":{""visible"":""true""}}"

                    ' Area matches the line branch except that every series also carries
                    ' "fitType":"spline".
                    Case "AREA"

                        If Not blnCustomColumns Then
                            ' fitType is placed before label, so the object still opens with
                            ' legendEntry, as in the other branches.
                            strChartSeriesData = strChartSeriesData & If(strChartSeriesData <> "", ", ", "[") & "{""legendEntry"":""true"", ""fitType"":""spline"", ""label"":""" & JsonText(objResultsDataSet.Tables(0).Columns(intYColumn - 1).ColumnName) & """"
                        Else
                            strChartSeriesData = strChartSeriesData & If(strChartSeriesData <> "", ", ", "[") & "{""legendEntry"":""true"", ""fitType"":""spline"", ""label"":""" & JsonText(GetColumnName(intYColumn, intNumRows, ColumnsNodes)) & """"
                        End If

                        If intSeriesColourID > 0 Then
                            strChartSeriesStyles = strChartSeriesStyles & If(strChartSeriesStyles <> "", ", ", "[") & "{""fill"":""" & ColorTranslator.ToHtml(GetColour(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesColourID.ToString, "ChartColor")) & """, ""opacity"":""1.0"", ""stroke-width"":""0.1"", ""stroke"":""" & ColorTranslator.ToHtml(GetColour(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesColourID.ToString, "ChartColor")) & """}"
                        End If

                        ' As in the line branch, x and y are paired by index i into one data
                        ' object.
                        For i = 0 To intNumChartData - 1
                            If i = 0 Then
                                strChartSeriesData = strChartSeriesData & ", ""data"":{""x"":[""" & JsonText(arrChartXData.Item(i)) & Chr(34) & If(intNumChartData = 1, "]", "")
                            ElseIf i = intNumChartData - 1 Then
                                strChartSeriesData = strChartSeriesData & ", """ & JsonText(arrChartXData.Item(i)) & Chr(34) & "]"
                            Else
                                strChartSeriesData = strChartSeriesData & ", """ & JsonText(arrChartXData.Item(i)) & Chr(34)
                            End If
                        Next

                        For i = 0 To intNumChartData - 1
                            If i = 0 Then
                                strChartSeriesData = strChartSeriesData & ", ""y"":[" & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i) & If(intNumChartData = 1, "]}", "")
                            ElseIf i = intNumChartData - 1 Then
                                ' The series object stays open here and is closed by the markers
                                ' line below.
                                strChartSeriesData = strChartSeriesData & ", " & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i) & "]}"
                            Else
                                strChartSeriesData = strChartSeriesData & ", " & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i)
                            End If
                        Next

                        'This chart library expects marker points to be set. Line chart will look odd otherwise
                        strChartSeriesData = strChartSeriesData & ", ""markers"":{""visible"":""true""}}"

                    ' Sparkline sends no X values. Its data member is a flat array of the Y
                    ' values, and the brace after the loop closes the series object. Example: Y 4
                    ' and 7 append , "data":[4, 7] and then }.
                    Case "SPARKLINE"

                        If Not blnCustomColumns Then
                            strChartSeriesData = strChartSeriesData & If(strChartSeriesData <> "", ", ", "[") & "{""legendEntry"":""true"", ""label"":""" & JsonText(objResultsDataSet.Tables(0).Columns(intYColumn - 1).ColumnName) & """"
                        Else
                            strChartSeriesData = strChartSeriesData & If(strChartSeriesData <> "", ", ", "[") & "{""legendEntry"":""true"", ""label"":""" & JsonText(GetColumnName(intYColumn, intNumRows, ColumnsNodes)) & """"
                        End If

                        If intSeriesColourID > 0 Then
                            ' The style entry is the same as in the other branches, so styles stay
                            ' parallel to the data entries for series that have a colour ID.
                            strChartSeriesStyles = strChartSeriesStyles & If(strChartSeriesStyles <> "", ", ", "[") & "{""fill"":""" & ColorTranslator.ToHtml(GetColour(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesColourID.ToString, "ChartColor")) & """, ""opacity"":""1.0"", ""stroke-width"":""0.1"", ""stroke"":""" & ColorTranslator.ToHtml(GetColour(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesColourID.ToString, "ChartColor")) & """}"
                        End If

                        ' {"legendEntry":"true", "label":"Series 1", "data":[-5.5, 28, 35, 48, 51, 55, 52, 45, 32, 23, 3.6, -2, -14.1, -17.1, -22, -28.3, -25.1, -19.4, -10.5, -4.2, 0.3, -1, -8, -13.9, -7],
                        '"style": {"fill": "rgb(115,115,255)", "opacity": "1.0", "stroke-width": "0.1", "stroke": "rgb(115,115,255)"},
                        '[{"legendEntry":"true", "label":"Number : Fold Number", "data":[1, 1, 1, 1, 1, 1, 1, 1, 1]}]

                        For i = 0 To intNumChartData - 1
                            If i = 0 Then
                                ' With one point the array is closed immediately, for example ,
                                ' "data":[4].
                                strChartSeriesData = strChartSeriesData & ", ""data"":[" & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i) & If(intNumChartData = 1, "]", "")
                            ElseIf i = intNumChartData - 1 Then
                                strChartSeriesData = strChartSeriesData & ", " & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i) & "]"
                            Else
                                strChartSeriesData = strChartSeriesData & ", " & CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i)
                            End If
                        Next

                        ' Closes the object opened by the label line, whatever the number of
                        ' points.
                        strChartSeriesData = strChartSeriesData & "}"

                End Select

            ' Every engine other than 3 configures the Microsoft Chart Series passed in by
            ' reference.
            Case Else

                ' This name is replaced further down by the column name.
                oSeries.Name = "Series_" & intSeriesID.ToString

                ' General Chart Series Properties

                oSeries.IsValueShownAsLabel = GetBoolean(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesID.ToString, "IsValueShownAsLabel")
                ' The font and label colour are read from the Series node for intSeriesID, while
                ' the colours below use intSeriesColourID. The two IDs can therefore select
                ' different settings nodes.
                oSeries.Font = GetFont(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesID.ToString, "Font")
                oSeries.LabelForeColor = GetColour(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesID.ToString, "LabelForeColor")

                ' Standard Chart Series Properties
                '
                Select Case strChartType.ToUpper
                    ' BAR, COLUMN, PIE, LINE and FUNNEL map directly. SCATTER, AREA, DONUT,
                    ' SPARKLINE and any other type fall through to Bar.
                    Case "BAR"
                        oSeries.ChartType = SeriesChartType.Bar
                    Case "COLUMN"
                        oSeries.ChartType = SeriesChartType.Column
                    Case "PIE"
                        oSeries.ChartType = SeriesChartType.Pie
                    Case "LINE"
                        oSeries.ChartType = SeriesChartType.Line
                    ' Funnel options are set through the series' string-keyed custom properties,
                    ' which the Chart control reads by name. Each value is read from the
                    ' FunnelProperties settings.
                    Case "FUNNEL"
                        oSeries.ChartType = SeriesChartType.Funnel
                        oSeries("FunnelStyle") = GetValue(xmlChartSettings, "FunnelProperties", "FunnelStyle", 0)
                        oSeries("FunnelLabelStyle") = GetValue(xmlChartSettings, "FunnelProperties", "FunnelLabelStyle", 0)
                        oSeries("FunnelOutsideLabelPlacement") = GetValue(xmlChartSettings, "FunnelProperties", "FunnelOutsideLabelPlacement", 0)
                        oSeries("FunnelPointGap") = GetValue(xmlChartSettings, "FunnelProperties", "FunnelPointGap", 0)
                        oSeries("FunnelMinPointHeight") = GetValue(xmlChartSettings, "FunnelProperties", "FunnelMinPointHeight", 0)
                        oSeries("Funnel3DRotationAngle") = GetValue(xmlChartSettings, "FunnelProperties", "Funnel3DRotationAngle", 0)
                        oSeries("Funnel3DDrawingStyle") = GetValue(xmlChartSettings, "FunnelProperties", "Funnel3DDrawingStyle", 0)
                    Case Else
                        oSeries.ChartType = SeriesChartType.Bar
                End Select

                ' The series name is what the Chart control shows in the legend, taken from the
                ' DataSet column or from the custom column settings.
                If Not blnCustomColumns Then
                    oSeries.Name = objResultsDataSet.Tables(0).Columns(intYColumn - 1).ColumnName
                Else
                    oSeries.Name = GetColumnName(intYColumn, intNumRows, ColumnsNodes)
                End If

                'Allow overriding of the Chart Series Colour
                If intSeriesColourID > 0 Then

                    ' strChartSettings is compared in lower case against the built-in palette
                    ' names. A match gives this series that whole palette.
                    Select Case strChartSettings.ToLower
                        Case "berry"
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.Berry
                        Case "bright"
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.Bright
                        Case "brightpastel"
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.BrightPastel
                        Case "chocolate"
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.Chocolate
                        Case "excel"
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.Excel
                        Case "earthtones"
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.EarthTones
                        Case "fire"
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.Fire
                        Case "grayscale"
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.Grayscale
                        Case "light"
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.Light
                        Case "pastel"
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.Pastel
                        Case "seagreen"
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.SeaGreen
                        Case "semitransparent"
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.SemiTransparent
                        ' Any other setting turns the palette off and uses the single ChartColor
                        ' from the Series node for intSeriesColourID.
                        Case Else
                            oSeries.Palette = DataVisualization.Charting.ChartColorPalette.None
                            oSeries.Color = GetColour(xmlChartSettings, "/Chart/SeriesProperties/Series" & intSeriesColourID.ToString, "ChartColor")
                    End Select

                    ' A non-empty custom colour list is checked after the palette choice, so a
                    ' usable entry replaces the Color set above.
                    If strChartSeriesColours <> "" Then
                        ' Converts the 1-based colour ID to an array index; for example, 3 becomes
                        ' index 2. Only the ByVal copy changes, so the caller's value is
                        ' untouched.
                        intSeriesColourID = intSeriesColourID - 1
                        ' An ID beyond the array, or a blank entry, keeps the colour chosen above.
                        ' FromHtml accepts HTML colour text such as #RRGGBB.
                        If intSeriesColourID < aryCustomSeriesColours.Length Then
                            If aryCustomSeriesColours(intSeriesColourID) <> "" Then
                                oSeries.Color = ColorTranslator.FromHtml(aryCustomSeriesColours(intSeriesColourID))
                            End If
                        End If
                    End If

                End If

                ' Chart Data Values
                ' =================
                oSeries.XAxisType = DataVisualization.Charting.AxisType.Primary

                ' Points are added in order. Point i pairs arrChartXData(i) with item i of this
                ' series' Y list, so both lists need at least intNumChartData items.
                For i = 0 To intNumChartData - 1
                    oSeries.Points.AddXY(arrChartXData.Item(i), CType(arrChartYData.Item(intSeriesID - 1), ArrayList).Item(i))
                Next

        End Select

    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string. JavaScriptStringEncode
    ''' escapes quotes, backslashes and control characters but adds no surrounding quotes, so each
    ''' caller wraps the result in its own quote marks.
    ''' </summary>
    Private Shared Function JsonText(ByVal objValue As Object) As String
        Return HttpUtility.JavaScriptStringEncode(Convert.ToString(objValue))
    End Function

#End Region

End Class
