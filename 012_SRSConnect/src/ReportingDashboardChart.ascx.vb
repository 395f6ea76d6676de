' A user control that turns its string properties and two query-string values into chart and
' layout settings, then runs a stored report by ID. On load it resolves region and connection
' strings from the portal settings, runs the client security check, and calls LoadChartSettings.
' It then parses the properties into override fields and flags and converts the date properties
' with GetKeyDate. If access is granted, it fetches the report record and hands the type, ID,
' dates, parameters and SQL to Custom_Query. Failures at any stage end as a message in ltSysMsg,
' and the whole page is data-bound last. The host must set properties before Load, because every
' value is read only there.
Imports System.Configuration
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Xml
Imports AlreRen.belroLor.Library.DateSubs
Imports AlreRen.belroLor.Library.Reporting

Partial Public Class ReportingDashboardChart
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Public so the host can reach it; Page_Load gives it the portal connection string before the
    ''' report runs.
    ''' </summary>
    Public oUtils1 As New AlreRen.belroLor.Library.utils1

    Private strSQL As String = String.Empty

    ''' <summary>
    ''' Both settings are read when the control is constructed, not on each load.
    ''' </summary>
    Private strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    Private intSQLTimeout As Integer = CInt(ConfigurationManager.AppSettings("SQLTimeout"))

    ''' <summary>
    ''' Filled from the portal settings at the start of every load.
    ''' </summary>
    Dim intRegion As Integer = 0

    Dim strChartBaseURL As String = String.Empty

    ''' <summary>
    ''' These hold the GetKeyDate form of the StartDate and EndDate properties and stay empty when
    ''' those properties are empty; both are passed to Custom_Query.
    ''' </summary>
    Dim strStartDate1 As String = String.Empty
    Dim strEndDate1 As String = String.Empty
    Dim strTabularOrder As String = String.Empty


    Dim blnChartData As Boolean = False
    Dim blnTabularData As Boolean = True
    Dim blnPrint As Boolean = False
    Dim blnNoRecords As Boolean = False

    Dim strTableWidth As String = "100%"

    ' CLIENT ACCESS AND SETTINGS OBJECTS
    Dim oClientSecurityCheck As New ClientSecurityTools
    Dim oClientDetails As New ClientDetails
    Dim oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings

    ' ==============================================
    ' PLACEHOLDER PAGE OBJECTS
    ' ==============================================

    Protected WithEvents hdnClientChartData As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents ltSysMsg As System.Web.UI.WebControls.Literal
    Protected WithEvents plcReport1 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents plcReport2 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents ltDebug As System.Web.UI.WebControls.Literal

    ' ==============================================
    ' XML CHART CONFIG OBJECTS
    ' ==============================================

    Dim xmlChartSettings As New XmlDocument
    Dim arrChartXData As New ArrayList
    Dim arrChartYData As New ArrayList
    ''' <summary>
    ''' Stays Nothing unless ChartSeriesColours is non-empty; for example "red,blue" gives two
    ''' entries.
    ''' </summary>
    Dim aryCustomSeriesColours() As String
    Dim intNumData As Integer = 0
    Dim intChartEngine As Integer = 0
    Dim blnStackChart As Boolean = False

    ''' <summary>
    ''' Set from ChartWidth/ChartHeight first, then replaced by the query-string values when those
    ''' are present.
    ''' </summary>
    Dim strOverrideChartWidth As String = ""
    Dim strOverrideChartHeight As String = ""
    ''' <summary>
    ''' Table position code set in Page_Load: 2 for none, 1 for above, -1 for below, and 0 for empty
    ''' or unrecognised input.
    ''' </summary>
    Dim intOverrideTable As Integer = 0
    Dim strOverrideChartType As String = String.Empty
    Dim blnOverrideEnable3D As Boolean = False

    Dim blnReportHeader As Boolean = False
    Dim blnReportFooter As Boolean = False
    Dim blnReportTitle As Boolean = False
    Dim blnReportHeading As Boolean = False
    Dim blnReportDescription As Boolean = False

    ''' <summary>
    ''' Stored as a string so an unset ID can be tested with IsNumeric; the getter needs a value to
    ''' have been set, since CInt cannot convert the empty default.
    ''' </summary>
    Public Property ReportID As Integer
        Get
            Return CInt(strReportID)
        End Get
        Set(value As Integer)
            strReportID = CStr(value)
        End Set
    End Property
    Dim strReportID As String = String.Empty
    Public Property ChartWidth As String
        Get
            Return strChartWidth
        End Get
        Set(value As String)
            strChartWidth = value
        End Set
    End Property
    Dim strChartWidth As String = String.Empty
    Public Property ChartHeight As String
        Get
            Return strChartHeight
        End Get
        Set(value As String)
            strChartHeight = value
        End Set
    End Property
    Dim strChartHeight As String = String.Empty
    Public Property ChartType As String
        Get
            Return strChartType
        End Get
        Set(value As String)
            strChartType = value
        End Set
    End Property
    Dim strChartType As String = String.Empty
    ''' <summary>
    ''' Free text, interpreted in Page_Load against the words listed there.
    ''' </summary>
    Public Property ShowTable As String
        Get
            Return strTable
        End Get
        Set(value As String)
            strTable = value
        End Set
    End Property
    Dim strTable As String = String.Empty
    Public Property Enable3D As String
        Get
            Return strEnable3D
        End Get
        Set(value As String)
            strEnable3D = value
        End Set
    End Property
    Dim strEnable3D As String = String.Empty
    Public Property ChartSettings As String
        Get
            Return strChartSettings
        End Get
        Set(value As String)
            strChartSettings = value
        End Set
    End Property
    Dim strChartSettings As String = String.Empty
    Public Property StartDate As String
        Get
            Return strStartDate
        End Get
        Set(value As String)
            strStartDate = value
        End Set
    End Property
    Dim strStartDate As String = String.Empty
    Public Property EndDate As String
        Get
            Return strEndDate
        End Get
        Set(value As String)
            strEndDate = value
        End Set
    End Property
    Dim strEndDate As String = String.Empty
    Public Property ShowHeader As String
        Get
            Return strReportHeader
        End Get
        Set(value As String)
            strReportHeader = value
        End Set
    End Property
    Dim strReportHeader As String = String.Empty
    Public Property ShowFooter As String
        Get
            Return strReportFooter
        End Get
        Set(value As String)
            strReportFooter = value
        End Set
    End Property
    Dim strReportFooter As String = String.Empty
    Public Property ShowTitle As String
        Get
            Return strReportTitle
        End Get
        Set(value As String)
            strReportTitle = value
        End Set
    End Property
    Dim strReportTitle As String = String.Empty
    Public Property ShowHeading As String
        Get
            Return strReportHeading
        End Get
        Set(value As String)
            strReportHeading = value
        End Set
    End Property
    Dim strReportHeading As String = String.Empty
    Public Property ShowDescription As String
        Get
            Return strReportDescription
        End Get
        Set(value As String)
            strReportDescription = value
        End Set
    End Property
    Dim strReportDescription As String = String.Empty
    ''' <summary>
    ''' Comma-separated values that fill strParam from index 1 upward, in order.
    ''' </summary>
    Public Property Params As String
        Get
            Return strParams
        End Get
        Set(value As String)
            strParams = value
        End Set
    End Property
    Dim strParams As String = String.Empty

    Public Property ChartSeriesColours As String
        Get
            Return strChartSeriesColours
        End Get
        Set(value As String)
            strChartSeriesColours = value
        End Set
    End Property
    Dim strChartSeriesColours As String = String.Empty


    ' ==============================================
    ' CONFIGURATION
    ' ==============================================

    Dim strDelimiter As String = "/"

    ' ==============================================
    ' PAGE LOAD
    ' ==============================================

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        Dim intLoop As Integer = 0
        Dim intReportIDA As Integer = 0
        Dim intReportTypeA As Integer = 1
        Dim strReportNameA As String = String.Empty
        Dim strErrorMsg As String = String.Empty
        Dim strReportDescriptionA As String = String.Empty
        Dim strReportSQLA As String = String.Empty
        Dim strReportQueryLoaderA As String = String.Empty

        ' Indices 0 to 18; index 0 is never filled, so at most 18 comma-separated Params values
        ' fit before the loop below runs past the end.
        Dim strParam(18) As String

        Dim blnIfValidReport As Boolean = False
        Dim blnAccess As Boolean = False

        intRegion = oPortalGlobalSettings.Region

        oClientSecurityCheck.ConnectionString = oPortalGlobalSettings.ClientValidationConnectionString
        oClientDetails.ConnectionString = oPortalGlobalSettings.ClientValidationConnectionString

        oUtils1.ConnectionString = oPortalGlobalSettings.ConnectionString

        blnAccess = False
        ' Access stays False unless RunCheck succeeds; on success the session's user object
        ' replaces the default ClientDetails.
        If oClientSecurityCheck.RunCheck() Then
            blnAccess = True
            oClientDetails = CType(Session("SYSTEM_USER"), ClientDetails)
        End If


        ' Runs on every load before any property is parsed or the report is queried.
        LoadChartSettings()

        If strChartSeriesColours <> "" Then
            aryCustomSeriesColours = strChartSeriesColours.Split(","c)
        End If

        ' A missing or non-numeric ReportID leaves 0, which is still used for the report lookup
        ' below.
        If IsNumeric(strReportID) Then
            intReportIDA = CInt(strReportID)
        End If

        If strChartWidth <> "" Then
            strOverrideChartWidth = strChartWidth
        End If
        If strChartHeight <> "" Then
            strOverrideChartHeight = strChartHeight
        End If
        ' The query string is applied after the properties, so it wins; ChartWidth "400" with
        ' ?chartWidth=600 gives "600".
        If Request.QueryString("chartWidth") <> "" Then
            strOverrideChartWidth = Request.QueryString("chartWidth")
        End If
        If Request.QueryString("chartHeight") <> "" Then
            strOverrideChartHeight = Request.QueryString("chartHeight")
        End If

        ' Upper-cased so later comparisons need not handle case.
        If strChartType <> "" Then
            strOverrideChartType = strChartType.ToUpper()
        End If


        ' "FALSE" and "0" mean no table (2), not the default (0); only empty or unknown text gives
        ' 0.
        Select Case strTable.ToUpper
            Case "NONE", "FALSE", "0"
                intOverrideTable = 2
            Case "ABOVE", "TRUE", "1"
                intOverrideTable = 1
            Case "BELOW", "-1"
                intOverrideTable = -1
            Case Else
                intOverrideTable = 0
        End Select

        ' 3D is on only for YES, TRUE or 1; anything else, including empty, leaves it off.
        Select Case strEnable3D.ToUpper
            Case "NONE", "NO", "FALSE", "0"
                blnOverrideEnable3D = False
            Case "YES", "TRUE", "1"
                blnOverrideEnable3D = True
            Case Else
                blnOverrideEnable3D = False
        End Select

        ' Split keeps empty entries, so "A,,B" gives strParam(1)="A", strParam(2)="" and
        ' strParam(3)="B".
        If strParams <> "" Then
            Dim aryKeyWords As Array = Split(strParams, ",")
            Dim intNumParams As Integer = aryKeyWords.Length - 1
            For intLoop = 0 To intNumParams
                strParam(intLoop + 1) = aryKeyWords(intLoop)
            Next

            aryKeyWords = Nothing
        End If


        ' Header, footer, title and heading default to shown and are hidden only by FALSE, NO or
        ' 0.
        Select Case strReportHeader.ToUpper
            Case "FALSE", "NO", "0"
                blnReportHeader = False
            Case Else
                blnReportHeader = True
        End Select

        Select Case strReportFooter.ToUpper
            Case "FALSE", "NO", "0"
                blnReportFooter = False
            Case Else
                blnReportFooter = True
        End Select

        Select Case strReportTitle.ToUpper
            Case "FALSE", "NO", "0"
                blnReportTitle = False
            Case Else
                blnReportTitle = True
        End Select


        Select Case strReportHeading.ToUpper
            Case "FALSE", "NO", "0"
                blnReportHeading = False
            Case Else
                blnReportHeading = True
        End Select

        ' Unlike the four flags above, the description defaults to hidden and is shown only for
        ' TRUE, YES or 1.
        Select Case strReportDescription.ToUpper
            Case "TRUE", "YES", "1"
                blnReportDescription = True
            Case "FALSE", "NO", "0"
                blnReportDescription = False
            Case Else
                blnReportDescription = False
        End Select


        ' GetKeyDate gets 0 for the start date and 1 for the end date; an empty property skips the
        ' call and leaves the converted value empty.
        If strStartDate <> "" Then
            strStartDate1 = GetKeyDate(strStartDate, 0)
        End If

        If strEndDate <> "" Then
            strEndDate1 = GetKeyDate(strEndDate, 1)
        End If


        If blnAccess Then     ' If access check is ok, then proceed - else, access denied..

            ' Built only after the security check passes, so no report data is read for a denied
            ' client.
            Dim oReport As New AlreRen.belroLor.Library.ReportDetails
            oReport.ConnectionString = oPortalGlobalSettings.ConnectionString
            oReport.ID = intReportIDA

            If oReport.GetReportDetails Then
                intReportTypeA = oReport.TypeID
                strReportNameA = oReport.Name
                strReportSQLA = oReport.Report
                ' Overwrites the ShowDescription backing field with the report's own text, so the
                ' flag must already have been parsed above; afterwards the property getter returns
                ' the description.
                strReportDescription = oReport.Description
                blnIfValidReport = True
            End If
            oReport = Nothing

            If blnIfValidReport Then
                ' A False result shows "Invalid Report", which is replaced by strErrorMsg plus two
                ' line breaks when strErrorMsg is non-empty.
                If Not Custom_Query(intReportTypeA, _
                                    intReportIDA, _
                                    strReportQueryLoaderA, _
                                    strStartDate1, _
                                    strEndDate1, _
                                    strParam, _
                                    strReportSQLA, _
                                    strReportNameA, _
                                    strErrorMsg) Then
                    ltSysMsg.Text = "Invalid Report"
                    ltSysMsg.Visible = True

                    If strErrorMsg <> "" Then
                        ltSysMsg.Text = strErrorMsg & "<br /><br />"
                    End If

                Else
                    ' A successful query clears and hides any earlier message.
                    ltSysMsg.Text = ""
                    ltSysMsg.Visible = False
                End If

            Else
                ' Reached when no report matches the ID, including the fallback ID 0.
                ltSysMsg.Text = "Invalid Report"
                ltSysMsg.Visible = True
            End If


        Else
            ' The denied branch skips every database call, but the data-binding below still runs.
            ltSysMsg.Text = "Permission Denied!"
            ltSysMsg.Visible = True
        End If
        ' Binds the whole host page, not just this control, on every branch.
        Me.Page.DataBind()


    End Sub

End Class
