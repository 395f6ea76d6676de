Imports System.Xml
Imports Xml = System.Xml
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization.Charting
Imports AlreRen.belroLor.Library
Imports SRSConnect.ixvadorSRSDataMapping
Imports SRSConnect.ClientUtils

Partial Class ReportingDashboardChart
    Inherits System.Web.UI.UserControl
    Public Function Custom_Query(ByVal intReportTypeID As Integer, ByVal intReportID As Integer, ByVal strFreeText As String, ByVal strStartDate1 As String, ByVal strEndDate1 As String, ByVal strParam() As String, ByVal strReport As String, ByRef strReportName As String, ByRef SysMsg As String) As Boolean
        Dim blnProcess As Boolean = False
        Dim blnQPARAM As Boolean = False
        Dim strSQL As String = String.Empty
        Dim intReportCount As Integer = 0
        Dim intRowCount As Integer = 0
        Dim intChartCounter As Integer = 0
        Dim intQueryCount As Integer = 0
        Dim intColumnCount As Integer = 0
        Dim intRowsCount As Integer = 0
        Dim intParamCount As Integer = 1
        Dim intSeriesCount As Integer = 0
        Dim intQueryRow As Integer = 0
        Dim intLoopCount As Integer = 0
        Dim intChartColumn As Integer = -1
        Dim arrChartColumn(9) As Integer
        Dim intChartWidth As Integer = -1
        Dim intChartHeight As Integer = -1
        Dim intPiePerimeter As Integer = -1
        Dim strHeaderText As String = String.Empty
        Dim strFooterText As String = String.Empty
        Dim strReportTitle As String = String.Empty
        Dim strSQLParam As String = String.Empty
        Dim strTableKey As String = String.Empty
        Dim strChartXAxisLabel As String = String.Empty
        Dim strChartYAxisLabel As String = String.Empty
        Dim strRowCriteria As String = String.Empty
        Dim strColumnCriteria As String = String.Empty
        Dim blnVisibleRows As Boolean = False
        Dim blnVisibleColumns As Boolean = False
        Dim blnParametersQuery As Boolean = False
        Dim blnAggregateSQL As Boolean = False
        Dim xmlReportDoc As New Xml.XmlDocument
        Dim xmlReportList As Xml.XmlNodeList
        Dim xmlReportNode As Xml.XmlNode
        Dim strReportXML As String = String.Empty
        Dim strReportDateTimeFormat As String = String.Empty
        Dim blnSubReportStructure As Boolean = False
        Dim blnChart3D As Boolean = False
        Dim oQueryParams As New DataSet
        Dim blnUseParamSQL As Boolean = False
        Dim hshAggregateSQL As New Hashtable
        Dim oDateTools As New DateFormatTools(strConnect, oClientDetails.ClientID)
        oDateTools.Region = oGlobalSettings.Region

        blnProcess = True
        strReportXML = strReport

        strReportXML = Replace(strReportXML, "&gt;", ">")
        strReportXML = Replace(strReportXML, "&lt;", "<")
        strReportXML = Replace(strReportXML, "&quot;", Chr(34))

        strFreeText = ClientUtils.CheckForScript(strFreeText)
        strReportXML = ClientUtils.CheckForScript(strReportXML)

        strReportXML = Regex.Replace(strReportXML, "<ixvadorScript", "<script")
        strReportXML = Regex.Replace(strReportXML, "</ixvadorScript>", "</script>")
        strReportXML = Regex.Replace(strReportXML, "ixvadorScript:", "JavaScript:")

        strReportXML = Replace(strReportXML, "[FREETEXT1]", strFreeText)
        If IsNumeric(strParam(1)) Then
            intReportCount = 1
            Do Until intReportCount > 18
                strReportXML = Replace(strReportXML, "[PARAM" & intReportCount.ToString() & "]", strParam(intReportCount))
                If strParam(intReportCount) <> "" Then
                    strReportXML = Replace(strReportXML, "[PARAMTEXT" & intReportCount.ToString() & "]", ParameterTextLookup(intReportTypeID, intReportCount, strParam(intReportCount)))
                End If
                intReportCount += 1
            Loop
        Else
            intReportCount = 1
            Do Until intReportCount > 18
                strReportXML = Replace(strReportXML, "[PARAM" & intReportCount.ToString() & "]", strParam(intReportCount))
                If strParam(intReportCount) <> "" Then
                    strReportXML = Replace(strReportXML, "[PARAMTEXT" & intReportCount.ToString() & "]", ParameterTextLookup(intReportTypeID, intReportCount, strParam(intReportCount)))
                End If
                intReportCount += 1
            Loop
        End If

        If Not IsNothing(Session("SYSTEM_USER")) Then
            strReportXML = Replace(strReportXML, "[SYSUSERID]", "-1", , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[SYSUSEREMAIL]", "", , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[SYSUSERCULTURE]", "", , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_COMPANYID]", oClientDetails.CompanyID, , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACTID]", oClientDetails.ClientID, , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_FIRSTNAME]", oClientDetails.UserFirstName, , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_LASTNAME]", oClientDetails.UserLastName, , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_EMAIL]", oClientDetails.Email, , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_USERNAME]", oClientDetails.Username, , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_JOBTITLE]", oClientDetails.JobTitle, , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_COMPANYNAME]", oClientDetails.Organisation, , , CompareMethod.Text)
        Else
            strReportXML = Replace(strReportXML, "[SYSUSERID]", "-1", , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[SYSUSEREMAIL]", "", , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[SYSUSERCULTURE]", "", , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_COMPANYID]", "", , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACTID]", CStr(-1), , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_FIRSTNAME]", "", , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_LASTNAME]", "", , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_EMAIL]", "", , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_USERNAME]", "", , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_JOBTITLE]", "", , , CompareMethod.Text)
            strReportXML = Replace(strReportXML, "[CRMCONTACT_COMPANYNAME]", "", , , CompareMethod.Text)
        End If
        strReportXML = Replace(strReportXML, "[BASEURL]", oGlobalSettings.versaSRSURL, , , CompareMethod.Text)

        '----------------------------------------------------------
        ' System Label Replace
        '----------------------------------------------------------
        ReplaceSystemLabels(strReportXML)

        If oGlobalSettings.UserAccessAudit = True Then
            oClientSecurityCheck.SetUserAccessAudit(-1, intReportID, 6, 0, 0, "SRSConnect - " & oClientDetails.Username & "<br /><br />" & strReportXML)
        End If

        Try
            xmlReportDoc.LoadXml(strReportXML)
        Catch ex As Exception
            blnProcess = False
            Return blnProcess
        End Try

        'Set Report Date Format
        Try
            strReportDateTimeFormat = xmlReportDoc.GetElementsByTagName("DateFormat").Item(0).InnerXml
        Catch
            strReportDateTimeFormat = Thread.CurrentThread.CurrentUICulture.DateTimeFormat.ShortDatePattern
        End Try

        'Set Page Layout
        Try
            strHeaderText = xmlReportDoc.GetElementsByTagName("ReportHeader").Item(0).InnerXml
            strHeaderText = Replace(strHeaderText, "<[CDATA[", "", , , CompareMethod.Text)
            strHeaderText = Replace(strHeaderText, "]]>", "", , , CompareMethod.Text)
            strHeaderText = Replace(strHeaderText, "[NOW]", Format(Now, strReportDateTimeFormat))
            strHeaderText = Replace(strHeaderText, "[TODAY]", Format(Now, strReportDateTimeFormat.Split(" "c)(0)))
            If IsDate(strStartDate1) Then
                strHeaderText = Replace(strHeaderText, "[STARTDATE1]", Format(New Date(Year(CDate(strStartDate1)), Month(CDate(strStartDate1)), DateAndTime.Day(CDate(strStartDate1))), strReportDateTimeFormat))
            End If
            If IsDate(strEndDate1) Then
                strHeaderText = Replace(strHeaderText, "[ENDDATE1]", Format(New Date(Year(CDate(strEndDate1)), Month(CDate(strEndDate1)), DateAndTime.Day(CDate(strEndDate1))), strReportDateTimeFormat))
            End If
            If blnReportHeader = False Then strHeaderText = ""
        Catch
            strHeaderText = ""
        End Try

        Try
            strReportTitle = xmlReportDoc.GetElementsByTagName("ReportTitle").Item(0).InnerXml
            strReportTitle = Replace(strReportTitle, "<[CDATA[", "", , , CompareMethod.Text)
            strReportTitle = Replace(strReportTitle, "]]>", "", , , CompareMethod.Text)
            strReportTitle = Replace(strReportTitle, "[NOW]", Format(Now, strReportDateTimeFormat))
            strReportTitle = Replace(strReportTitle, "[TODAY]", Format(Now, strReportDateTimeFormat.Split(" "c)(0)))
            If IsDate(strStartDate1) Then
                strReportTitle = Replace(strReportTitle, "[STARTDATE1]", Format(New Date(Year(CDate(strStartDate1)), Month(CDate(strStartDate1)), DateAndTime.Day(CDate(strStartDate1))), strReportDateTimeFormat))
            End If
            If IsDate(strEndDate1) Then
                strReportTitle = Replace(strReportTitle, "[ENDDATE1]", Format(New Date(Year(CDate(strEndDate1)), Month(CDate(strEndDate1)), DateAndTime.Day(CDate(strEndDate1))), strReportDateTimeFormat))
            End If
            If blnReportTitle = False Then strReportTitle = ""
        Catch
            strReportTitle = ""
        End Try

        Try
            strFooterText = xmlReportDoc.GetElementsByTagName("ReportFooter").Item(0).InnerXml
            strFooterText = Replace(strFooterText, "<[CDATA[", "", , , CompareMethod.Text)
            strFooterText = Replace(strFooterText, "]]>", "", , , CompareMethod.Text)
            strFooterText = Replace(strFooterText, "[NOW]", Format(Now, strReportDateTimeFormat))
            strFooterText = Replace(strFooterText, "[TODAY]", Format(Now, strReportDateTimeFormat.Split(" "c)(0)))
            If IsDate(strStartDate1) Then
                strFooterText = Replace(strFooterText, "[STARTDATE1]", Format(New Date(Year(CDate(strStartDate1)), Month(CDate(strStartDate1)), DateAndTime.Day(CDate(strStartDate1))), strReportDateTimeFormat))
            End If
            If IsDate(strEndDate1) Then
                strFooterText = Replace(strFooterText, "[ENDDATE1]", Format(New Date(Year(CDate(strEndDate1)), Month(CDate(strEndDate1)), DateAndTime.Day(CDate(strEndDate1))), strReportDateTimeFormat))
            End If
            If blnReportFooter = False Then strFooterText = ""
        Catch
            strFooterText = ""
        End Try

        Try
            strSQLParam = xmlReportDoc.GetElementsByTagName("ParametersQuery").Item(0).InnerText
            strSQLParam = Replace(strSQLParam, "[NOW]", Format(Now, "yyyy-MM-dd HH:mm:ss"))
            strSQLParam = Replace(strSQLParam, "[TODAY]", Format(Now, "yyyy-MM-dd"))
            If IsDate(strStartDate1) Then
                strSQLParam = Replace(strSQLParam, "[STARTDATE1]", strStartDate1)
            End If
            If IsDate(strEndDate1) Then
                strSQLParam = Replace(strSQLParam, "[ENDDATE1]", strEndDate1)
            End If
        Catch
            strSQLParam = ""
        End Try

        intParamCount = 1
        blnQPARAM = False
        If strSQLParam <> "" Then
            oQueryParams = GetQueryParameters(strSQLParam)
            intParamCount = oQueryParams.Tables(0).Rows.Count
            If intParamCount = 0 Then
                intParamCount = 1
            Else
                blnQPARAM = True
            End If
        End If

        If strHeaderText <> "" Then
            Dim objLiteral As New Literal
            objLiteral.Text = strHeaderText
            If blnPrint = False Then
                plcReport1.Controls.Add(objLiteral)
            Else
                plcReport2.Controls.Add(objLiteral)
            End If
        End If

        If Not String.IsNullOrWhiteSpace(strReportTitle) Then
            If strReportTitle.ToLower.IndexOf("</div>") <> -1 Then
                Dim objLiteral As New Literal
                objLiteral.Text = strReportTitle

                If blnPrint = False Then
                    plcReport1.Controls.Add(objLiteral)
                Else
                    plcReport2.Controls.Add(objLiteral)
                End If

            Else
                Dim objDiv As New HtmlGenericControl
                objDiv.TagName = "DIV"
                objDiv.Attributes.Add("class", "reportTitle")
                objDiv.InnerHtml = strReportTitle
                If blnPrint = False Then
                    plcReport1.Controls.Add(objDiv)
                Else
                    plcReport2.Controls.Add(objDiv)
                End If
            End If
        End If

        hdnClientChartData.Value = ""

        For intRowCount = 1 To intParamCount


            xmlReportList = xmlReportDoc.GetElementsByTagName("Report")
            intQueryRow = 0

            'Top Level Loop
            For Each xmlReportNode In xmlReportList
                Dim phContent As New HtmlGenericControl
                phContent.TagName = "DIV"
                phContent.Attributes.Add("class", "reportPanel")

                blnParametersQuery = False
                blnSubReportStructure = False
                blnTabularData = True
                blnChartData = False
                blnVisibleRows = False
                blnVisibleColumns = False
                blnAggregateSQL = False
                blnUseParamSQL = False
                strChartType = "BAR"
                intChartEngine = 2

                Dim xmlNodeChildList As Xml.XmlNodeList = Nothing
                Dim xmlNodeAttrib As Xml.XmlAttributeCollection = Nothing
                Dim xmlColumns As Xml.XmlNodeList = Nothing
                Dim xmlSubReport As Xml.XmlNodeList = Nothing
                Dim xmlChildNode As Xml.XmlNode = Nothing
                Dim xmlChildNodeList As Xml.XmlNodeList = Nothing

                xmlChildNodeList = xmlReportNode.ChildNodes()

                For Each xmlChildNode In xmlChildNodeList

                    If String.Compare(xmlChildNode.Name, "UseParametersQuery") = 0 Then
                        If xmlChildNode.InnerText.ToUpper = "TRUE" Then
                            blnUseParamSQL = True
                        Else
                            blnUseParamSQL = False
                        End If
                    End If

                    If String.Compare(xmlChildNode.Name, "Title") = 0 Then
                        strReportHeading = xmlChildNode.InnerXml
                        strReportHeading = Replace(strReportHeading, "<[CDATA[", "", , , CompareMethod.Text)
                        strReportHeading = Replace(strReportHeading, "]]>", "", , , CompareMethod.Text)
                        strReportHeading = ReplaceQueryParameters(blnQPARAM, oQueryParams, intRowCount - 1, strReportHeading)
                        strReportHeading = Replace(strReportHeading, "[NOW]", Format(Now, strReportDateTimeFormat))
                        strReportHeading = Replace(strReportHeading, "[TODAY]", Format(Now, strReportDateTimeFormat.Split(" "c)(0)))
                        If IsDate(strStartDate1) Then
                            strReportHeading = Replace(strReportHeading, "[STARTDATE1]", Format(New Date(Year(CDate(strStartDate1)), Month(CDate(strStartDate1)), DateAndTime.Day(CDate(strStartDate1))), strReportDateTimeFormat))
                        End If
                        If IsDate(strEndDate1) Then
                            strReportHeading = Replace(strReportHeading, "[ENDDATE1]", Format(New Date(Year(CDate(strEndDate1)), Month(CDate(strEndDate1)), DateAndTime.Day(CDate(strEndDate1))), strReportDateTimeFormat))
                        End If
                    End If

                    If String.Compare(xmlChildNode.Name, "Table") = 0 Then
                        If xmlChildNode.InnerText.ToUpper = "TRUE" Then
                            blnTabularData = True
                            xmlNodeAttrib = xmlReportNode.Item("Table").Attributes
                            For Each objAttribute As Xml.XmlAttribute In xmlNodeAttrib
                                If String.Compare(objAttribute.Name, "position") = 0 Then strTabularOrder = objAttribute.InnerText
                            Next
                            If strTabularOrder = "" Then strTabularOrder = "ABOVE"
                        Else
                            blnTabularData = False
                        End If
                    End If

                    If String.Compare(xmlChildNode.Name, "Query") = 0 Then
                        strSQL = xmlChildNode.InnerText
                        If QueryCheck(strSQL) = True Then
                            blnProcess = False
                            Return blnProcess
                        End If
                    End If

                    If String.Compare(xmlChildNode.Name, "AggregateQuery") = 0 Then
                        xmlNodeChildList = xmlReportNode.Item("AggregateQuery").ChildNodes()
                        blnAggregateSQL = True
                        hshAggregateSQL.Clear()
                        hshAggregateSQL = Get_AggregateQueries(xmlNodeChildList)
                        If hshAggregateSQL.Count = 0 Then
                            blnAggregateSQL = False
                        Else
                            For intQueryCount = 0 To hshAggregateSQL.Count - 1
                                strSQL = CStr(hshAggregateSQL.Item(intQueryCount))
                                If QueryCheck(strSQL) = True Then
                                    blnProcess = False
                                    SysMsg = "Invalid Aggregate Query"
                                    Return blnProcess
                                End If
                            Next
                        End If
                    End If

                    If String.Compare(xmlChildNode.Name, "Totals") = 0 Then
                        If xmlChildNode.InnerText.ToUpper = "TRUE" Then
                            For Each objAttribute As Xml.XmlAttribute In xmlChildNode.Attributes
                                If String.Compare(objAttribute.Name, "rowheading") = 0 Then strRowCriteria = objAttribute.InnerText
                                If String.Compare(objAttribute.Name, "columnheading") = 0 Then strColumnCriteria = objAttribute.InnerText
                                If String.Compare(objAttribute.Name, "rows") = 0 Then
                                    If String.Compare(objAttribute.InnerText, "visible") = 0 Then
                                        blnVisibleRows = True
                                    End If
                                End If
                                If String.Compare(objAttribute.Name, "columns") = 0 Then
                                    If String.Compare(objAttribute.InnerText, "visible") = 0 Then
                                        blnVisibleColumns = True
                                    End If
                                End If
                            Next
                        Else
                            blnVisibleRows = False
                            blnVisibleColumns = False
                        End If
                    End If

                    If String.Compare(xmlChildNode.Name, "Columns") = 0 Then
                        xmlColumns = xmlReportNode.Item("Columns").ChildNodes()
                        blnParametersQuery = True
                    End If

                    If String.Compare(xmlChildNode.Name, "SubReport") = 0 Then
                        xmlSubReport = xmlReportNode.Item("SubReport").ChildNodes()
                        blnSubReportStructure = True
                    End If

                    If strOverrideChartType <> "" And strOverrideChartType.ToUpper <> "NONE" And strOverrideChartType.ToUpper <> "FALSE" Then
                        If String.Compare(xmlChildNode.Name, "ChartData") = 0 Then
                            intChartColumn = -1
                            For intChartCounter = 0 To 9
                                arrChartColumn(intChartCounter) = -1
                            Next
                            intChartWidth = -1
                            intChartHeight = -1
                            intPiePerimeter = -1
                            strChartXAxisLabel = ""
                            strChartYAxisLabel = ""
                            blnChart3D = False

                            If xmlChildNode.InnerText.ToUpper = "TRUE" Then
                                blnChartData = True
                            Else
                                blnChartData = False
                            End If

                            For Each objAttribute As Xml.XmlAttribute In xmlChildNode.Attributes
                                If String.Compare(objAttribute.Name, "engine") = 0 Then
                                    If IsNumeric(objAttribute.InnerText) Then
                                        intChartEngine = CInt(objAttribute.InnerXml.ToString)
                                    End If
                                End If
                                If String.Compare(objAttribute.Name, "stacked") = 0 Then
                                    If String.Compare(objAttribute.InnerText.ToLower.Trim(), "true") = 0 Then
                                        blnStackChart = True
                                    End If
                                End If
                                If String.Compare(objAttribute.Name.ToLower.Trim(), "enable3d") = 0 Then
                                    If String.Compare(objAttribute.InnerText.ToLower.Trim(), "true") = 0 Then
                                        blnChart3D = True
                                    End If
                                End If
                                If String.Compare(objAttribute.Name.ToLower.Trim(), "xaxislabel") = 0 Then
                                    strChartXAxisLabel = objAttribute.InnerXml.ToString.Trim
                                End If
                                If String.Compare(objAttribute.Name.ToLower.Trim(), "yaxislabel") = 0 Then
                                    strChartYAxisLabel = objAttribute.InnerXml.ToString.Trim
                                End If
                                If String.Compare(objAttribute.Name, "xcol") = 0 Then
                                    If IsNumeric(objAttribute.InnerText) Then
                                        intChartColumn = CInt(objAttribute.InnerText)
                                    End If
                                End If
                                If String.Compare(objAttribute.Name, "ycol") = 0 Or String.Compare(objAttribute.Name, "ycol1") = 0 Then
                                    If IsNumeric(objAttribute.InnerText) Then
                                        arrChartColumn(0) = CInt(objAttribute.InnerText)
                                    End If
                                End If
                                For intChartCounter = 2 To 10
                                    If String.Compare(objAttribute.Name, "ycol" & intChartCounter.ToString) = 0 Then
                                        If IsNumeric(objAttribute.InnerText) Then
                                            arrChartColumn(intChartCounter - 1) = CInt(objAttribute.InnerText)
                                        End If
                                    End If
                                Next intChartCounter
                                If String.Compare(objAttribute.Name, "width") = 0 Then
                                    If IsNumeric(objAttribute.InnerText) Then
                                        intChartWidth = CInt(objAttribute.InnerText)
                                    End If
                                End If
                                If String.Compare(objAttribute.Name, "height") = 0 Then
                                    If IsNumeric(objAttribute.InnerText) Then
                                        intChartHeight = CInt(objAttribute.InnerText)
                                    End If
                                End If
                                If String.Compare(objAttribute.Name, "perimeter") = 0 Then
                                    If IsNumeric(objAttribute.InnerText) Then
                                        intPiePerimeter = CInt(objAttribute.InnerText)
                                    End If
                                End If
                                If String.Compare(objAttribute.Name, "type") = 0 Then
                                    strChartType = objAttribute.InnerText
                                End If
                            Next

                            If blnChart3D = False Then
                                blnChart3D = blnOverrideEnable3D
                            End If

                            Select Case intChartEngine
                                Case 1
                                    strChartType = "BAR"
                                Case 3
                                    If strChartType.ToUpper() <> "BAR" And strChartType.ToUpper() <> "PIE" And strChartType.ToUpper() <> "DONUT" And strChartType.ToUpper() <> "COLUMN" And strChartType.ToUpper() <> "AREA" And strChartType.ToUpper() <> "LINE" And strChartType.ToUpper() <> "SCATTER" And strChartType.ToUpper() <> "SPARKLINE" Then strChartType = "BAR"
                                Case Else
                                    If strChartType.ToUpper() <> "BAR" And strChartType.ToUpper() <> "PIE" And strChartType.ToUpper() <> "COLUMN" And strChartType.ToUpper() <> "LINE" And strChartType.ToUpper() <> "FUNNEL" Then strChartType = "BAR"
                            End Select
                        End If
                    Else
                        blnChartData = False
                    End If

                    If blnUseParamSQL = False And intRowCount > 1 Then
                        strSQL = ""
                        Exit For
                    End If

                Next

                'Database Call
                If strSQL <> "" Then
                    Dim oSQLDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
                    Dim oSQLCommand As System.Data.Common.DbCommand
                    Dim oDataset As New DataSet()
                    oDataset.Clear()

                    Try

                        If blnAggregateSQL = False Then

                            strSQL = ReplaceQueryParameters(blnQPARAM, oQueryParams, intRowCount - 1, strSQL)

                            If InStr(strSQL, "[QPARAM", CompareMethod.Text) = 0 Then
                                strSQL = Replace(strSQL, "[NOW]", Format(Now, "yyyy-MM-dd HH:mm:ss"))
                                If IsDate(strStartDate1) Then
                                    strSQL = Replace(strSQL, "[STARTDATE1]", strStartDate1)
                                End If
                                If IsDate(strEndDate1) Then
                                    strSQL = Replace(strSQL, "[ENDDATE1]", strEndDate1)
                                End If
                                'Execute SQL Command
                                oSQLCommand = oSQLDatabase.GetSqlStringCommand(strSQL)
                                oSQLCommand.CommandTimeout = intSQLTimeout
                                oDataset = oSQLDatabase.ExecuteDataSet(oSQLCommand)
                            Else
                                blnProcess = False
                                SysMsg = "Parameter query returned no results.<br /><br />Report cannot be executed without [QPARAM] data.<br />"
                                Return blnProcess
                            End If

                        Else

                            For intQueryCount = 0 To hshAggregateSQL.Count - 1
                                strSQL = CStr(hshAggregateSQL.Item(intQueryCount))

                                strSQL = ReplaceQueryParameters(blnQPARAM, oQueryParams, intRowCount - 1, strSQL)

                                If InStr(strSQL, "[QPARAM", CompareMethod.Text) = 0 Then
                                    strSQL = Replace(strSQL, "[NOW]", Format(Now, "yyyy-MM-dd HH:mm:ss"))
                                    If IsDate(strStartDate1) Then
                                        strSQL = Replace(strSQL, "[STARTDATE1]", strStartDate1)
                                    End If
                                    If IsDate(strEndDate1) Then
                                        strSQL = Replace(strSQL, "[ENDDATE1]", strEndDate1)
                                    End If

                                    'Execute SQL Command
                                    oSQLCommand = oSQLDatabase.GetSqlStringCommand(strSQL)
                                    oSQLCommand.CommandTimeout = intSQLTimeout
                                    oDataset = oSQLDatabase.ExecuteDataSet(oSQLCommand)

                                Else
                                    blnProcess = False
                                    SysMsg = "Parameter query returned no results.<br /><br />Report cannot be executed without [QPARAM] data.<br />"
                                    Return blnProcess
                                End If
                            Next

                        End If

                    Catch ex As Exception
                        blnProcess = False
                        SysMsg = ex.Source & " - " & ex.Message
                        Return blnProcess
                    End Try


                    If blnReportHeading Then
                        Dim objHeadingDiv As New HtmlGenericControl
                        objHeadingDiv.TagName = "DIV"
                        objHeadingDiv.Attributes.Add("class", "reportHeading")
                        objHeadingDiv.InnerHtml = strReportHeading
                        phContent.Controls.Add(objHeadingDiv)
                    End If

                    strReportName = strReportHeading

                    Dim objBody As New HtmlGenericControl
                    objBody.TagName = "DIV"
                    objBody.Attributes.Add("class", "reportBody")

                    If blnReportDescription = True Then
                        Dim objDescription As New Label
                        objDescription.Text = strReportDescription
                        objDescription.Attributes.Add("class", "reportDescription")
                        If blnPrint = False Then
                            objBody.Controls.Add(objDescription)
                        Else
                            objBody.Controls.Add(objDescription)
                        End If
                    End If

                    Dim objTable As New HtmlTable
                    Dim intTableCount As Integer = 0

                    If strChartWidth <> "" Then
                        If IsNumeric(strChartWidth) Then
                            intChartWidth = CInt(strChartWidth)
                            intChartWidth = intChartWidth - 2
                            objBody.Attributes("style") = ("width: " & CStr(intChartWidth) & "px; ")
                        ElseIf strChartWidth.IndexOf("px") <> -1 Then
                            intChartWidth = CInt(Replace(strChartWidth, "px", ""))
                            intChartWidth = intChartWidth - 2
                            objBody.Attributes("style") = ("width: " & CStr(intChartWidth) & "px; ")
                        Else
                            objBody.Attributes("style") = ("width: 100%; ")
                        End If
                    End If

                    If strChartHeight <> "" Then
                        If IsNumeric(strChartHeight) Then
                            intChartHeight = CInt(strChartHeight)
                            intChartHeight = intChartHeight - 2
                            objBody.Attributes("style") = objBody.Attributes("style") & ("height: " & CStr(intChartHeight) & "px; ")
                        ElseIf strChartHeight.IndexOf("px") <> -1 Then
                            intChartHeight = CInt(Replace(strChartHeight, "px", ""))
                            intChartHeight = intChartHeight - 2
                            objBody.Attributes("style") = objBody.Attributes("style") & ("height: " & CStr(intChartHeight) & "px; ")
                        Else
                            objBody.Attributes("style") = ("height: 100%; ")
                        End If
                    End If

                    intColumnCount = oDataset.Tables(0).Columns.Count
                    intRowsCount = oDataset.Tables(0).Rows.Count
                    strTableKey = intRowCount.ToString & "_" & intQueryRow.ToString
                    blnNoRecords = False
                    objTable = Add_Report_Table(oDataset, intRowsCount, intColumnCount, strTableKey, blnTabularData, xmlNodeAttrib, intChartColumn, arrChartColumn, intChartWidth, intChartHeight, intPiePerimeter)
                    SetColumns(intRowsCount, intColumnCount, blnVisibleRows, blnParametersQuery, xmlColumns, objTable)
                    SetTotals(blnVisibleRows, blnVisibleColumns, strRowCriteria, strColumnCriteria, blnParametersQuery, xmlColumns, objTable)
                    If blnVisibleRows = True Then intRowsCount = intRowsCount + 1
                    If blnVisibleColumns = True Then intColumnCount = intColumnCount + 1

                    If blnSubReportStructure = True Then
                        For intQueryRow = 0 To objTable.Rows.Count - 1
                            Dim objCell As New HtmlTableCell
                            objCell.Align = "center"
                            objCell.VAlign = "top"
                            objCell.Width = "20"
                            If intQueryRow = 0 Then
                                objCell.Attributes.Add("class", "datagridHeader")
                            End If
                            objCell.Attributes.Add("style", "width: 20px;")
                            objTable.Rows(intQueryRow).Cells.Insert(0, objCell)
                        Next
                        GetSubReport(intRowsCount, intColumnCount, xmlSubReport, objTable, strTableKey, intTableCount, SysMsg)
                    End If

                    If blnChartData = True Then

                        Dim intChartCategoryPos As Integer = 0
                        Dim intChartSeriesPos As Integer = 0

                        intChartSeriesPos = arrChartXData.Count

                        Select Case intChartEngine

                            Case 1
                                Dim strImageQueryString As String = ""
                                Dim strChartCategories As String = ""
                                Dim strChartSeriesData As String = ""

                                If intChartSeriesPos > 29 Then
                                    intChartSeriesPos = 29
                                End If

                                For intChartCategoryPos = 0 To intChartSeriesPos - 1
                                    If intChartCategoryPos <> intChartSeriesPos - 1 Then
                                        strChartCategories = strChartCategories & CStr(arrChartXData(intChartCategoryPos)) & "|"
                                        strChartSeriesData = strChartSeriesData & CStr(arrChartYData(intChartCategoryPos)) & "|"
                                    Else
                                        strChartCategories = strChartCategories & CStr(arrChartXData(intChartCategoryPos))
                                        strChartSeriesData = strChartSeriesData & CStr(arrChartYData(intChartCategoryPos))
                                    End If
                                Next

                                strImageQueryString = strChartBaseURL & "?xValues=" & strChartCategories & "&yValues=" & strChartSeriesData & "&ChartType=" & strChartType.ToLower

                                If intChartWidth <> -1 Then strImageQueryString = strImageQueryString & "&ChartWidth=" & intChartWidth.ToString
                                If intChartHeight <> -1 Then strImageQueryString = strImageQueryString & "&ChartHeight=" & intChartHeight.ToString
                                If intPiePerimeter <> -1 Then strImageQueryString = strImageQueryString & "&PiePerimeter=" & intPiePerimeter.ToString

                                strImageQueryString = strImageQueryString & "&Print=False"

                                Dim imgGraph As New HtmlImage
                                imgGraph.Src = strImageQueryString
                                imgGraph.Attributes.Add("style", "border-width: 0px;")
                                imgGraph.Visible = True
                                If blnTabularData Then
                                    Dim objControlDivider As New HtmlGenericControl
                                    objControlDivider.TagName = "DIV"
                                    objControlDivider.Attributes.Add("class", "controlDivider")
                                    If strTabularOrder = "ABOVE" Then
                                        objBody.Controls.Add(objTable)
                                        objBody.Controls.Add(objControlDivider)
                                        objBody.Controls.Add(imgGraph)
                                    Else
                                        objBody.Controls.Add(imgGraph)
                                        objBody.Controls.Add(objControlDivider)
                                        objBody.Controls.Add(objTable)
                                    End If
                                Else
                                    objBody.Controls.Add(imgGraph)
                                End If

                            Case 3
                                Dim objHighChartDiv As New HtmlGenericControl

                                objHighChartDiv.TagName = "DIV"
                                objHighChartDiv.ID = "chrtResults_" & strTableKey

                                If IsNumeric(strOverrideChartWidth) Then
                                    intChartWidth = CInt(strOverrideChartWidth)
                                ElseIf strOverrideChartWidth.IndexOf("px") <> -1 Then
                                    intChartWidth = CInt(Replace(strOverrideChartWidth, "px", "", , , CompareMethod.Text))
                                End If

                                If IsNumeric(strOverrideChartHeight) Then
                                    intChartHeight = CInt(strOverrideChartHeight)
                                ElseIf strOverrideChartHeight.IndexOf("px") <> -1 Then
                                    intChartHeight = CInt(Replace(strOverrideChartHeight, "px", "", , , CompareMethod.Text))
                                End If

                                If strOverrideChartType <> "" And strOverrideChartType <> "REPORT" Then
                                    strChartType = strOverrideChartType
                                End If

                                If intOverrideTable <> 0 Then
                                    Select Case intOverrideTable
                                        Case 1
                                            blnTabularData = True
                                        Case -1
                                            blnTabularData = True
                                        Case 2
                                            blnTabularData = False
                                        Case Else
                                            blnTabularData = False
                                    End Select
                                End If

                                If blnTabularData Then
                                    Dim objControlDivider As New HtmlGenericControl
                                    objControlDivider.TagName = "DIV"
                                    objControlDivider.Attributes.Add("class", "controlDivider")
                                    If strTabularOrder = "ABOVE" Then
                                        objBody.Controls.Add(objTable)
                                        objBody.Controls.Add(objControlDivider)
                                        objBody.Controls.Add(objHighChartDiv)
                                    Else
                                        objBody.Controls.Add(objHighChartDiv)
                                        objBody.Controls.Add(objControlDivider)
                                        objBody.Controls.Add(objTable)

                                    End If
                                Else
                                    objBody.Controls.Add(objHighChartDiv)
                                End If

                                Dim strValueAxis As String = String.Empty
                                Dim strValueStyles As String = String.Empty

                                AddSeries(intChartEngine, 1, Nothing, strChartType, strValueAxis, strValueStyles, blnParametersQuery, oDataset, arrChartColumn(0), intRowsCount, intChartSeriesPos, 1, xmlColumns)

                                For intLoopCount = 1 To 9
                                    If arrChartColumn(intLoopCount) <> -1 Then
                                        AddSeries(intChartEngine, intLoopCount + 1, Nothing, strChartType, strValueAxis, strValueStyles, blnParametersQuery, oDataset, arrChartColumn(intLoopCount), intRowsCount, intChartSeriesPos, intLoopCount + 1, xmlColumns)
                                    End If
                                Next

                                If strValueAxis <> "" Then
                                    Select Case strChartType.ToUpper()
                                        Case "COLUMN", "BAR", "AREA", "LINE", "SCATTER", "SPARKLINE"
                                            strValueAxis = strValueAxis & "]"
                                    End Select

                                    If hdnClientChartData.Value = "" Then
                                        hdnClientChartData.Value = "{""RDReportChart"":["
                                    Else
                                        hdnClientChartData.Value = hdnClientChartData.Value & ", "
                                    End If

                                    hdnClientChartData.Value = hdnClientChartData.Value & "{""RDChartType"":""" & strChartType.ToLower & """, ""RDEnableStack"":""" & blnStackChart.ToString.ToLower & """, ""RDChartWidth"":""" & intChartWidth.ToString & """, ""RDChartHeight"":""" & intChartHeight.ToString & """, ""RDChartContainer"":""" & Me.ClientID & "_" & objHighChartDiv.ClientID & """ , ""RDChartHeading"":""" & If(strReportHeading <> "", strReportHeading, "") & """, ""RDChartData"":" & strValueAxis

                                    If strValueStyles <> "" Then
                                        Select Case strChartType.ToUpper()
                                            Case "COLUMN", "BAR", "AREA", "LINE", "SCATTER", "SPARKLINE"
                                                strValueStyles = strValueStyles & "]"
                                        End Select

                                        hdnClientChartData.Value = hdnClientChartData.Value & ", ""RDChartStyles"":" & strValueStyles & "}"
                                    Else
                                        hdnClientChartData.Value = hdnClientChartData.Value & "}"
                                    End If
                                End If

                            Case Else

                                Dim objChart As New Chart

                                If IsNumeric(strOverrideChartWidth) Then
                                    intChartWidth = CInt(strOverrideChartWidth)
                                ElseIf strOverrideChartWidth.IndexOf("px") <> -1 Then
                                    intChartWidth = CInt(Replace(strOverrideChartWidth, "px", "", , , CompareMethod.Text))
                                End If

                                If IsNumeric(strOverrideChartHeight) Then
                                    intChartHeight = CInt(strOverrideChartHeight)
                                ElseIf strOverrideChartHeight.IndexOf("px") <> -1 Then
                                    intChartHeight = CInt(Replace(strOverrideChartHeight, "px", "", , , CompareMethod.Text))
                                End If

                                If strOverrideChartType <> "" And strOverrideChartType <> "REPORT" Then
                                    strChartType = strOverrideChartType
                                End If

                                objChart.ID = "MSChart_" & intQueryRow.ToString
                                objChart.Width = intChartWidth - CInt(GetValue(xmlChartSettings, "Chart", "ImagePadding", 0)) * 4
                                objChart.Height = intChartHeight - CInt(GetValue(xmlChartSettings, "Chart", "ImagePadding", 0)) * 4
                                objChart.Compression = 0
                                objChart.ImageLocation = "~/Charting/Temp/ChartPic_#SEQ(300,3)_" & intQueryRow.ToString
                                objChart.ImageStorageMode = ImageStorageMode.UseImageLocation
                                objChart.ImageType = CType(GetValue(xmlChartSettings, "Chart", "ImageType", 1), ChartImageType)
                                objChart.TextAntiAliasingQuality = TextAntiAliasingQuality.High
                                objChart.ToolTip = strReportHeading
                                objChart.CssClass = "imgReportChart"

                                Select Case strChartSettings.ToLower
                                    Case "berry" : objChart.Palette = ChartColorPalette.Berry
                                    Case "bright" : objChart.Palette = ChartColorPalette.Bright
                                    Case "brightpastel" : objChart.Palette = ChartColorPalette.BrightPastel
                                    Case "chocolate" : objChart.Palette = ChartColorPalette.Chocolate
                                    Case "excel" : objChart.Palette = ChartColorPalette.Excel
                                    Case "earthtones" : objChart.Palette = ChartColorPalette.EarthTones
                                    Case "fire" : objChart.Palette = ChartColorPalette.Fire
                                    Case "grayscale" : objChart.Palette = ChartColorPalette.Grayscale
                                    Case "light" : objChart.Palette = ChartColorPalette.Light
                                    Case "pastel" : objChart.Palette = ChartColorPalette.Pastel
                                    Case "seagreen" : objChart.Palette = ChartColorPalette.SeaGreen
                                    Case "semitransparent" : objChart.Palette = ChartColorPalette.SemiTransparent
                                    Case Else
                                        objChart.Palette = ChartColorPalette.None
                                        objChart.BorderSkin.SkinStyle = CType(GetValue(xmlChartSettings, "Chart", "BorderSkinStyle", 2), BorderSkinStyle)
                                        objChart.BorderlineColor = GetColour(xmlChartSettings, "Chart", "BorderColor")
                                        objChart.BorderlineDashStyle = CType(GetValue(xmlChartSettings, "Chart", "BorderDashStyle", 3), ChartDashStyle)
                                        objChart.BackSecondaryColor = GetColour(xmlChartSettings, "Chart", "BackSecondaryColor")
                                        objChart.BackGradientStyle = CType(GetValue(xmlChartSettings, "Chart", "BackGradientStyle", 4), GradientStyle)
                                        objChart.BorderlineWidth = CInt(GetValue(xmlChartSettings, "Chart", "BorderWidth", 5))
                                        objChart.BackColor = GetColour(xmlChartSettings, "Chart", "BackColor")
                                End Select


                                'Chart Title
                                If strReportHeading <> "" And blnReportHeading = False Then
                                    Dim objTitle As New Title
                                    objTitle.Text = strReportHeading
                                    objTitle.Font = GetFont(xmlChartSettings, "ChartTitle", "Font")
                                    objTitle.ForeColor = GetColour(xmlChartSettings, "ChartTitle", "ForeColor")
                                    objTitle.Docking = CType(GetValue(xmlChartSettings, "ChartTitle", "Docking", 6), Docking)
                                    objTitle.Alignment = CType(GetValue(xmlChartSettings, "ChartTitle", "Alignment", 7), System.Drawing.ContentAlignment)
                                    objTitle.Visible = GetBoolean(xmlChartSettings, "ChartTitle", "Visible")
                                    objChart.Titles.Add(objTitle)
                                End If

                                'Chart Legend (Keys)
                                Dim objLegend As New Legend
                                objLegend.IsTextAutoFit = GetBoolean(xmlChartSettings, "Legend", "IsTextAutoFit")
                                objLegend.Name = "ChartLegend_" & intQueryRow.ToString
                                objLegend.TitleFont = GetFont(xmlChartSettings, "Legend", "TitleFont")
                                objLegend.TitleForeColor = GetColour(xmlChartSettings, "Legend", "TitleForeColor")
                                objLegend.ForeColor = GetColour(xmlChartSettings, "Legend", "ForeColor")
                                objLegend.BackColor = GetColour(xmlChartSettings, "Legend", "BackColor")
                                objLegend.Font = GetFont(xmlChartSettings, "Legend", "Font")
                                objLegend.Title = ""
                                objLegend.Docking = CType(GetValue(xmlChartSettings, "Legend", "Docking", 6), Docking)
                                objLegend.Enabled = GetBoolean(xmlChartSettings, "Legend", "Enabled")
                                objChart.Legends.Add(objLegend)

                                Dim objSeriesData As New Series
                                intSeriesCount = 1
                                AddSeries(intChartEngine, 1, objSeriesData, strChartType, "", "", blnParametersQuery, oDataset, arrChartColumn(0), intRowsCount, intChartSeriesPos, intSeriesCount, xmlColumns)
                                objChart.Series.Add(objSeriesData)

                                objChart.Series(0)("PointWidth") = GetValue(xmlChartSettings, "Series1", "CustomProperties", 8)
                                objChart.Series(0)("BarLabelStyle") = GetValue(xmlChartSettings, "Series1", "CustomProperties", 9)
                                objChart.Series(0)("DrawingStyle") = GetValue(xmlChartSettings, "Series1", "CustomProperties", 10)

                                For intLoopCount = 1 To 9
                                    If arrChartColumn(intLoopCount) <> -1 Then
                                        Dim objSeriesData2 As New Series
                                        intSeriesCount = intLoopCount + 1
                                        AddSeries(intChartEngine, intLoopCount + 1, objSeriesData2, strChartType, "", "", blnParametersQuery, oDataset, arrChartColumn(intLoopCount), intRowsCount, intChartSeriesPos, intSeriesCount, xmlColumns)
                                        objChart.Series.Add(objSeriesData2)

                                        objChart.Series(intLoopCount)("PointWidth") = GetValue(xmlChartSettings, "Series" & (intLoopCount + 1).ToString, "CustomProperties", 8)
                                        objChart.Series(intLoopCount)("BarLabelStyle") = GetValue(xmlChartSettings, "Series" & (intLoopCount + 1).ToString, "CustomProperties", 9)
                                        objChart.Series(intLoopCount)("DrawingStyle") = GetValue(xmlChartSettings, "Series" & (intLoopCount + 1).ToString, "CustomProperties", 10)

                                    End If
                                Next intLoopCount


                                'Defines Chart Area
                                Dim objChartArea As New ChartArea

                                With objChartArea
                                    .Name = "ChartArea_" & intQueryRow.ToString
                                    .AlignmentOrientation = AreaAlignmentOrientations.All
                                    .BackImageWrapMode = ChartImageWrapMode.Scaled
                                    .BorderWidth = CInt(GetValue(xmlChartSettings, "ChartArea", "BorderWidth", 5))
                                    .BorderColor = GetColour(xmlChartSettings, "ChartArea", "BorderColor")
                                    .BorderDashStyle = CType(GetValue(xmlChartSettings, "ChartArea", "BorderDashStyle", 3), ChartDashStyle)
                                    .BackSecondaryColor = GetColour(xmlChartSettings, "ChartArea", "BackSecondaryColor")
                                    .BackColor = GetColour(xmlChartSettings, "ChartArea", "BackColor")
                                    .ShadowColor = GetColour(xmlChartSettings, "ChartArea", "ShadowColor")
                                    .BackGradientStyle = CType(GetValue(xmlChartSettings, "ChartArea", "BackGradientStyle", 4), GradientStyle)
                                    .AxisX.LineColor = GetColour(xmlChartSettings, "AxisX", "LineColor")
                                    .AxisX2.LineColor = System.Drawing.ColorTranslator.FromHtml("#ffffff")
                                    .AxisX.LabelStyle.ForeColor = GetColour(xmlChartSettings, "/Chart/AxisProperties/AxisX/LabelStyle", "ForeColor")
                                    .AxisX.LabelStyle.Font = GetFont(xmlChartSettings, "/Chart/AxisProperties/AxisX/LabelStyle", "Font")
                                    .AxisX.MajorGrid.LineColor = GetColour(xmlChartSettings, "/Chart/AxisProperties/AxisX/MajorGrid", "LineColor")
                                    .AxisX.MajorTickMark.LineColor = GetColour(xmlChartSettings, "/Chart/AxisProperties/AxisX/MajorTickMark", "LineColor")
                                    .AxisX.Title = strChartXAxisLabel
                                    .AxisX.TitleFont = GetFont(xmlChartSettings, "AxisX", "TitleFont")
                                    .AxisX.TitleForeColor = GetColour(xmlChartSettings, "AxisX", "TitleForeColor")
                                    .AxisX.Interval = CDbl(GetValue(xmlChartSettings, "/Chart/AxisProperties/AxisX", "Interval", 0))
                                    .AxisY.LineColor = GetColour(xmlChartSettings, "AxisY", "LineColor")
                                    .AxisY2.LineColor = System.Drawing.ColorTranslator.FromHtml("#ffffff")
                                    .AxisY.LabelStyle.ForeColor = GetColour(xmlChartSettings, "/Chart/AxisProperties/AxisY/LabelStyle", "ForeColor")
                                    .AxisY.LabelStyle.Font = GetFont(xmlChartSettings, "/Chart/AxisProperties/AxisY/LabelStyle", "Font")
                                    .AxisY.MajorGrid.LineColor = GetColour(xmlChartSettings, "/Chart/AxisProperties/AxisY/MajorGrid", "LineColor")
                                    .AxisY.MajorTickMark.LineColor = GetColour(xmlChartSettings, "/Chart/AxisProperties/AxisY/MajorTickMark", "LineColor")
                                    .AxisY.Title = strChartYAxisLabel
                                    .AxisY.TitleFont = GetFont(xmlChartSettings, "AxisY", "TitleFont")
                                    .AxisY.TitleForeColor = GetColour(xmlChartSettings, "AxisY", "TitleForeColor")
                                    .AxisY.Interval = CDbl(GetValue(xmlChartSettings, "/Chart/AxisProperties/AxisX", "Interval", 0))
                                End With

                                objChart.ChartAreas.Add(objChartArea)

                                If blnChart3D = True Then
                                    objChart.ChartAreas(0).Area3DStyle.Enable3D = True
                                    objChart.ChartAreas(0).Area3DStyle.Inclination = CInt(GetValue(xmlChartSettings, "ChartArea", "Inclination", 0))
                                End If

                                objChart.AntiAliasing = AntiAliasingStyles.All

                                If intOverrideTable <> 0 Then
                                    Select Case intOverrideTable
                                        Case 1
                                            blnTabularData = True
                                        Case -1
                                            blnTabularData = True
                                        Case 2
                                            blnTabularData = False
                                        Case Else
                                            blnTabularData = False
                                    End Select
                                End If

                                If blnTabularData Then
                                    Dim objControlDivider As New HtmlGenericControl
                                    objControlDivider.TagName = "DIV"
                                    objControlDivider.Attributes.Add("class", "controlDivider")
                                    If intOverrideTable = 1 Then
                                        objBody.Controls.Add(objTable)
                                        objBody.Controls.Add(objControlDivider)
                                        objBody.Controls.Add(objChart)
                                    Else
                                        objBody.Controls.Add(objChart)
                                        objBody.Controls.Add(objControlDivider)
                                        objBody.Controls.Add(objTable)
                                    End If
                                Else
                                    objBody.Controls.Add(objChart)
                                End If

                        End Select

                    ElseIf blnTabularData Then
                        objBody.Controls.Add(objTable)
                    End If

                    oDataset = Nothing
                    oSQLDatabase = Nothing

                    If objBody.Controls.Count > 0 Then
                        phContent.Controls.Add(objBody)
                        If blnReportFooter Then
                            Dim objFooterDiv As New HtmlGenericControl
                            objFooterDiv.TagName = "DIV"
                            objFooterDiv.Attributes.Add("class", "reportFooter")
                            phContent.Controls.Add(objFooterDiv)
                        End If
                    End If
                End If

                intQueryRow += 1

                If phContent.Controls.Count > 0 Then
                    If blnPrint = False Then
                        plcReport1.Controls.Add(phContent)
                    Else
                        plcReport2.Controls.Add(phContent)
                    End If
                End If
            Next

        Next

        If strFooterText <> "" Then
            Dim objLiteral As New Literal
            objLiteral.Text = strFooterText
            If blnPrint = False Then
                plcReport1.Controls.Add(objLiteral)
            Else
                plcReport2.Controls.Add(objLiteral)
            End If
        End If

        If hdnClientChartData.Value <> "" Then
            hdnClientChartData.Value = hdnClientChartData.Value & "]}"
            hdnClientChartData.DataBind()
        End If

        oQueryParams.Dispose()
        oQueryParams = Nothing

        Return blnProcess

    End Function

End Class
