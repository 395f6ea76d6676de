Imports System.Xml
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports AlreRen.belroLor.Library

Partial Public Class ReportingDashboardChart
    Inherits System.Web.UI.UserControl

    Public Sub SetColumns(ByVal intNumRows As Integer, ByVal intNumColumns As Integer, ByVal blnTotalsRow As Boolean, ByVal blnCustomColumns As Boolean, ByVal ColumnsNodes As System.Xml.XmlNodeList, ByRef objCustomHTMLTable As System.Web.UI.HtmlControls.HtmlTable)

        Dim intRow As Integer = 0
        Dim ColumnNode As XmlNode
        Dim intColumn As Integer = 0
        Dim strThresholdColor As String = String.Empty
        Dim strNodeChartType As String = String.Empty

        If blnCustomColumns Then
            For Each ColumnNode In ColumnsNodes
                Dim GroupAttributes As XmlAttributeCollection
                Dim ColumnAttribute As XmlAttribute

                strNodeChartType = ""
                If ColumnNode.InnerText <> "" Then
                    objCustomHTMLTable.Rows(0).Cells(intColumn).InnerText = ColumnNode.InnerText
                End If

                GroupAttributes = ColumnNode.Attributes
                For Each ColumnAttribute In GroupAttributes
                    If String.Compare(ColumnAttribute.Name, "visible") = 0 Then
                        If ColumnAttribute.InnerXml.ToUpper() = "FALSE" Then
                            For intRow = 0 To intNumRows
                                objCustomHTMLTable.Rows(intRow).Cells(intColumn).Visible = False
                            Next
                        End If
                    End If

                    If String.Compare(ColumnAttribute.Name, "width") = 0 Then
                        If IsNumeric(ColumnAttribute.InnerXml) Then
                            For intRow = 0 To intNumRows
                                objCustomHTMLTable.Rows(intRow).Cells(intColumn).Width = ColumnAttribute.InnerXml.ToString()
                            Next
                        End If
                    End If

                    If String.Compare(ColumnAttribute.Name, "align") = 0 Then
                        If ColumnAttribute.InnerXml.ToUpper() = "LEFT" Or ColumnAttribute.InnerXml.ToUpper() = "RIGHT" Or ColumnAttribute.InnerXml.ToUpper() = "CENTER" Then
                            For intRow = 0 To intNumRows
                                objCustomHTMLTable.Rows(intRow).Cells(intColumn).Align = ColumnAttribute.InnerXml.ToString()
                            Next
                        End If
                    End If

                    If String.Compare(ColumnAttribute.Name, "nowrap") = 0 Then
                        If ColumnAttribute.InnerXml.ToUpper() = "NOWRAP" Or ColumnAttribute.InnerXml.ToUpper() = "TRUE" Then
                            For intRow = 0 To intNumRows
                                objCustomHTMLTable.Rows(intRow).Cells(intColumn).NoWrap = True
                            Next
                        End If
                    End If

                    If String.Compare(ColumnAttribute.Name, "prefix") = 0 Then
                        If ColumnAttribute.InnerXml.ToUpper <> "" Then
                            If intNumRows > 0 Then
                                For intRow = 1 To intNumRows
                                    objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml = ColumnAttribute.InnerXml.ToString & objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml
                                Next
                            End If
                        End If
                    End If

                    If String.Compare(ColumnAttribute.Name, "suffix") = 0 Then
                        If ColumnAttribute.InnerXml.ToUpper <> "" Then
                            If intNumRows > 0 Then
                                For intRow = 1 To intNumRows
                                    objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml = objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml & ColumnAttribute.InnerXml.ToString
                                Next
                            End If
                        End If
                    End If

                    If String.Compare(ColumnAttribute.Name, "href") = 0 Then
                        Dim strAttrInnerText As String = String.Empty
                        Dim intColumnName As Integer = 0
                        If ColumnAttribute.InnerXml.ToUpper <> "" Then
                            If intNumRows > 0 Then
                                strAttrInnerText = ColumnAttribute.InnerXml.ToString
                                strAttrInnerText = Replace(strAttrInnerText, "[STARTDATE1]", strStartDate1, 1, -1, CompareMethod.Text)
                                strAttrInnerText = Replace(strAttrInnerText, "[ENDDATE1]", strEndDate1, 1, -1, CompareMethod.Text)

                                For intRow = 1 To intNumRows
                                    Dim strOwnCellHtml As String = objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml
                                    If InStr(strAttrInnerText, "javascript:", CompareMethod.Text) > 0 Then
                                        objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml = "<a href=""" & strAttrInnerText & """>" & objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml & "</a>"
                                    Else
                                        objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml = "<a href=""" & strAttrInnerText & """ target=""_blank"">" & objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml & "</a>"
                                    End If

                                    For intColumnName = 1 To intNumColumns
                                        objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml = Replace(objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml, "[DATA" & intColumnName.ToString & "]", If(intColumnName - 1 = intColumn, strOwnCellHtml, objCustomHTMLTable.Rows(intRow).Cells(intColumnName - 1).InnerHtml), 1, -1, CompareMethod.Text)
                                    Next
                                Next

                            End If
                        End If
                    End If

                    If String.Compare(ColumnAttribute.Name, "charttype") = 0 Then
                        Dim strThresholdValue As String = String.Empty
                        Dim strBaseColor As String = String.Empty

                        strNodeChartType = ColumnAttribute.InnerText
                        strThresholdColor = String.Empty

                        Dim blnSetColor As Boolean = False
                        If intNumRows > 0 Then
                            For intRow = 1 To intNumRows
                                Dim GroupAttributes2 As XmlAttributeCollection
                                Dim ColumnAttribute2 As XmlAttribute
                                Dim intThresholdCounter As Integer
                                Dim CalcCellText As String = String.Empty
                                Dim objSplit As Array

                                CalcCellText = oUtils1.HTMLToPlainText(objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerText)

                                GroupAttributes2 = ColumnNode.Attributes
                                For Each ColumnAttribute2 In GroupAttributes2
                                    If IsNumeric(CalcCellText) Then
                                        intThresholdCounter = 1
                                        Do
                                            blnSetColor = False
                                            If String.Compare(ColumnAttribute2.Name, "threshold" & intThresholdCounter.ToString()) = 0 Then
                                                If ColumnAttribute2.InnerXml.ToUpper() <> "" Then
                                                    objSplit = Split(ColumnAttribute2.InnerXml.ToString(), ",")
                                                    If objSplit.Length = 2 Then
                                                        strThresholdValue = objSplit(0).ToString().Trim()
                                                        strBaseColor = objSplit(1).ToString().Trim()
                                                    End If
                                                    If IsNumeric(strThresholdValue) Then
                                                        If CType(CalcCellText, Single) >= CType(strThresholdValue, Single) Then
                                                            blnSetColor = True
                                                        End If
                                                    End If
                                                End If
                                                If blnSetColor Then
                                                    Select Case strNodeChartType.ToUpper()
                                                        Case "BAR"
                                                            objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml = "<div class=""datagridCellBarChart"" style=""width: " & CalcCellText & "px; background-color: " & strBaseColor & ";"">" & CalcCellText & "</div>"
                                                        Case "COLUMN"
                                                            objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml = "<div class=""datagridCellColumnChart"" style=""height: " & CalcCellText & "px; background-color: " & strBaseColor & ";"">" & CalcCellText & "</div>"
                                                        Case "LINE"
                                                            objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml = "<div class=""datagridCellLineChart"" style=""width: " & CalcCellText & "px; background-color: " & strBaseColor & ";"">" & CalcCellText & "</div>"
                                                        Case Else
                                                            objCustomHTMLTable.Rows(intRow).Cells(intColumn).BgColor = strBaseColor
                                                    End Select
                                                End If
                                            End If
                                            intThresholdCounter += 1
                                        Loop While intThresholdCounter <= 10


                                    ElseIf CalcCellText.IndexOf("%") <> -1 And strNodeChartType <> "" Then
                                        Dim strCellWidth As String
                                        Dim intCellWidth As Integer
                                        Dim decCellValue As Double = 0.0
                                        Dim decThresHoldValue As Double = 0.0
                                        decCellValue = CDbl(Replace(CalcCellText, "%", ""))

                                        intThresholdCounter = 1
                                        Do
                                            blnSetColor = False
                                            If String.Compare(ColumnAttribute2.Name, "threshold" & intThresholdCounter.ToString()) = 0 Then
                                                If ColumnAttribute2.InnerXml.ToUpper() <> "" Then
                                                    objSplit = Split(ColumnAttribute2.InnerXml.ToString(), ",")
                                                    If objSplit.Length = 2 Then
                                                        strThresholdValue = objSplit(0).ToString().Trim()
                                                        'Replace '%' with ''
                                                        decThresHoldValue = CDbl(If(IsNumeric(Replace(strThresholdValue, "%", "")), Replace(strThresholdValue, "%", ""), 0.0))
                                                        strBaseColor = objSplit(1).ToString().Trim()
                                                    End If
                                                    If decCellValue >= decThresHoldValue Then
                                                        blnSetColor = True
                                                    End If
                                                End If
                                                If blnSetColor Then
                                                    strCellWidth = objCustomHTMLTable.Rows(intRow).Cells(intColumn).Width
                                                    intCellWidth = If(IsNumeric(strCellWidth), CInt(strCellWidth), 0)
                                                    Select Case strNodeChartType.ToUpper()
                                                        Case "BAR"
                                                            objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml = "<div class=""datagridCellBarChart"" style=""width: " & (intCellWidth * (decCellValue / 100)).ToString & "px; background-color: " & strBaseColor & ";"">" & CalcCellText & "</div>"
                                                        Case "COLUMN"
                                                            objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml = "<div class=""datagridCellColumnChart"" style=""height: " & (50 * (decCellValue / 100)).ToString & "px; background-color: " & strBaseColor & ";"">" & CalcCellText & "</div>"
                                                        Case "LINE"
                                                            objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml = "<div class=""datagridCellLineChart"" style=""width: " & (intCellWidth * (decCellValue / 100)).ToString & "px; background-color: " & strBaseColor & ";"">" & CalcCellText & "</div>"
                                                    End Select
                                                End If
                                            End If
                                            intThresholdCounter += 1
                                        Loop While intThresholdCounter <= 10

                                    End If


                                Next
                            Next
                        End If

                    End If
                Next

                GroupAttributes = ColumnNode.Attributes
                For Each ColumnAttribute In GroupAttributes
                    If String.Compare(ColumnAttribute.Name, "target") = 0 Then
                        If ColumnAttribute.InnerXml.ToUpper() <> "" Then
                            If intNumRows > 0 Then
                                For intRow = 1 To intNumRows
                                    If InStr(objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml, "target=""_blank""", CompareMethod.Text) > 0 Then
                                        objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml = Replace(objCustomHTMLTable.Rows(intRow).Cells(intColumn).InnerHtml, "_blank", ColumnAttribute.InnerXml.ToString(), 1, -1, CompareMethod.Text)
                                    End If
                                Next
                            End If
                        End If
                    End If

                Next
                intColumn += 1
            Next

        End If

    End Sub


End Class
