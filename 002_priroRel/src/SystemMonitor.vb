' A Windows Forms window that watches a set of Windows services, named in the application
' settings, and shows a status, an error label, a log link and a start/stop button for each. On
' load it reads the settings and asks the license which optional panels to show. It then starts
' Timer1 and a background thread that runs CheckSystem. Background work reports back through
' eventActionComplete, which OnActionComplete passes to ActionComplete on the UI thread.
' ActionComplete updates the button captions and the heading, then either finishes the current
' thread or starts a fresh "Check System" run. The threads and the UI share state through
' strCurrentServiceName, blnSystemError, blnDBConnect and objThread.
Imports System
Imports System.IO.Path
Imports System.Collections
Imports System.Threading
Imports System.ServiceProcess
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.Encoding
Imports priroRel.logFileIO
Imports AlreRen.belroLor.Library

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class SystemMonitor
    Inherits System.Windows.Forms.Form

    Private strConnect As String = String.Empty
    ''' <summary>
    ''' Holds 60 only until ReloadConfiguration replaces it with the configured value in
    ''' milliseconds, which is at least 5000.
    ''' </summary>
    Private intRefreshRate As Integer = 60

    Private intServiceThreshold As Integer = 0

    ''' <summary>
    ''' ReloadConfiguration fills these names from the settings and falls back to fixed defaults.
    ''' ActionComplete matches strCurrentServiceName against them in declaration order, so if two
    ''' settings hold the same name, only the first matching Case runs.
    ''' </summary>
    Private strCustomServiceName As String = String.Empty
    Private strDalvaRiaServiceName As String = String.Empty 'name of service to monitor
    Private strObnoTiaServiceName As String = String.Empty 'name of service to monitor
    Private strCaldaLorServiceName As String = String.Empty 'name of service to monitor
    Private strVersaCRMMailInServiceName As String = String.Empty 'name of service to monitor
    Private strVersaCRMMailOutServiceName As String = String.Empty 'name of service to monitor
    Private strVersaAssetsAgentServiceName As String = String.Empty 'name of service to monitor
    Private strVersa3CXServerServiceName As String = String.Empty 'name of service to monitor

    Private _intErrorCode As Integer
    ''' <summary>
    ''' ReloadConfiguration resets this flag and intErrorCode to False and 0 each time it runs.
    ''' </summary>
    Private blnCriticalError As Boolean = False
    Private intErrorCode As Integer = 0


    ''' <summary>
    ''' ReloadConfiguration gives this the current connection string and reloads it.
    ''' </summary>
    Dim oGlobalSettings As New GlobalSettings

    Private dsSRSTimestamp As New DataSet()

    Private dsCRMTimestamp As New DataSet()

    ''' <summary>
    ''' The single background worker. Its Name, either "Check System" or "Reload Config", tells
    ''' ActionComplete which finishing branch to take.
    ''' </summary>
    Private objThread As Thread

    ''' <summary>
    ''' Names the service the last action targeted. ActionComplete uses it to pick the button to
    ''' update, and clears it before starting a fresh check.
    ''' </summary>
    Private strCurrentServiceName As String = String.Empty

    ''' <summary>
    ''' ActionComplete maps this pair to the heading text. Error with no DB gives the connection
    ''' message, error with DB gives the review message, and every other case, including no error
    ''' with no DB, gives the success text.
    ''' </summary>
    Private blnSystemError As Boolean = False
    Private blnDBConnect As Boolean = True

    Private lstServicesArray As New ArrayList

    Private intCurrentTimer As Integer = 0

    ''' <summary>
    ''' Set only when the license key check passes. Each flag makes its optional panel visible in
    ''' Initialise.
    ''' </summary>
    Private blnHasAssetsAgent As Boolean = False
    Private blnHasTelephony As Boolean = False

    Private intNumOfWinServices As Integer = 8

    Private ptsDefaultLocation As System.Drawing.Point

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these fields are WithEvents, assigning them in New attaches any Handles clauses
    ''' written against these names to the designer-created controls.
    ''' </summary>
    Friend WithEvents PanelVersaSRS As System.Windows.Forms.Panel
    Friend WithEvents lblVersaSRS As System.Windows.Forms.Label
    Friend WithEvents PanelVersaCRMMailOut As System.Windows.Forms.Panel
    Friend WithEvents lblVersaCRMMailOut As System.Windows.Forms.Label
    Friend WithEvents btnVersaCRMMailOut As System.Windows.Forms.Button
    Friend WithEvents PanelVersaCRMMailIn As System.Windows.Forms.Panel
    Friend WithEvents lblVersaCRMMailIn As System.Windows.Forms.Label
    Friend WithEvents btnVersaCRMMailIn As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents pboxRefreshing As System.Windows.Forms.PictureBox
    Friend WithEvents pboxRefresh As System.Windows.Forms.PictureBox
    Friend WithEvents pboxConfig As System.Windows.Forms.PictureBox
    Friend WithEvents lblError As System.Windows.Forms.Label
    Friend WithEvents lblError1 As System.Windows.Forms.Label
    Friend WithEvents lblError2 As System.Windows.Forms.Label
    Friend WithEvents lblError3 As System.Windows.Forms.Label
    Friend WithEvents lblError5 As System.Windows.Forms.Label
    Friend WithEvents lblError6 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel2 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel3 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel5 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel6 As System.Windows.Forms.LinkLabel
    Friend WithEvents PanelVersaAssetsAgent As System.Windows.Forms.Panel
    Friend WithEvents LinkLabel7 As System.Windows.Forms.LinkLabel
    Friend WithEvents lblError7 As System.Windows.Forms.Label
    Friend WithEvents lblVersaAssetsAgent As System.Windows.Forms.Label
    Friend WithEvents pboxStatus7 As System.Windows.Forms.PictureBox
    Friend WithEvents btnVersaAssetsAgent As System.Windows.Forms.Button
    Friend WithEvents lblStatus7 As System.Windows.Forms.Label
    Friend WithEvents PanelVersa3CXServer As System.Windows.Forms.Panel
    Friend WithEvents LinkLabel8 As System.Windows.Forms.LinkLabel
    Friend WithEvents lblError8 As System.Windows.Forms.Label
    Friend WithEvents lblVersa3CXServer As System.Windows.Forms.Label
    Friend WithEvents pboxStatus8 As System.Windows.Forms.PictureBox
    Friend WithEvents btnVersa3CXServer As System.Windows.Forms.Button
    Friend WithEvents lblStatus8 As System.Windows.Forms.Label

    ''' <summary>
    ''' InitializeComponent must run first so the designer controls exist. Otherwise the assignments
    ''' below would copy Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' The Versa names stand for the panels the designer creates under the Ixvador names.
        PanelVersaSRS = PanelIxvadorSRS : lblVersaSRS = lblIxvadorSRS
        PanelVersaCRMMailIn = PanelIxvadorCRMMailIn : lblVersaCRMMailIn = lblIxvadorCRMMailIn : btnVersaCRMMailIn = btnIxvadorCRMMailIn
        PanelVersaCRMMailOut = PanelIxvadorCRMMailOut : lblVersaCRMMailOut = lblIxvadorCRMMailOut : btnVersaCRMMailOut = btnIxvadorCRMMailOut
        PanelVersaAssetsAgent = PanelIxvadorAssetsAgent : lblVersaAssetsAgent = lblIxvadorAssetsAgent : btnVersaAssetsAgent = btnIxvadorAssetsAgent
        PanelVersa3CXServer = PanelIxvador3CXServer : lblVersa3CXServer = lblIxvador3CXServer : btnVersa3CXServer = btnIxvador3CXServer
    End Sub

    ''' <summary>
    ''' Added as the eventActionComplete handler in SystemMonitor_Load, so it runs on whichever
    ''' thread raises the event. Invoke runs ActionComplete on the form's UI thread and blocks the
    ''' caller until it returns.
    ''' </summary>
    Private Sub OnActionComplete()
        Me.Invoke(New ActionCompleteDelegate(AddressOf ActionComplete))
    End Sub
    Public Sub ActionComplete()
        Me.Focus()
        ' A button turns to "Stop" only if it reads "Start" and its status label does not contain
        ' "stopped" in any letter case (InStr returns 0 when absent). For example, "Start" with
        ' "Service Stopped" stays "Start", and a button reading "Stop" always becomes "Start".
        Select Case strCurrentServiceName
            Case strDalvaRiaServiceName
                If btnDalvaRia.Text = "Start" And InStr(lblStatus1.Text, "stopped", CompareMethod.Text) = 0 Then
                    btnDalvaRia.Text = "Stop"
                Else
                    btnDalvaRia.Text = "Start"
                End If
                btnDalvaRia.Enabled = True
            Case strObnoTiaServiceName
                If btnObnoTia.Text = "Start" And InStr(lblStatus2.Text, "stopped", CompareMethod.Text) = 0 Then
                    btnObnoTia.Text = "Stop"
                Else
                    btnObnoTia.Text = "Start"
                End If
                btnObnoTia.Enabled = True
            Case strCaldaLorServiceName
                If btnCaldaLor.Text = "Start" And InStr(lblStatus3.Text, "stopped", CompareMethod.Text) = 0 Then
                    btnCaldaLor.Text = "Stop"
                Else
                    btnCaldaLor.Text = "Start"
                End If
                btnCaldaLor.Enabled = True
            Case strVersaCRMMailInServiceName
                If btnVersaCRMMailIn.Text = "Start" And InStr(lblStatus5.Text, "stopped", CompareMethod.Text) = 0 Then
                    btnVersaCRMMailIn.Text = "Stop"
                Else
                    btnVersaCRMMailIn.Text = "Start"
                End If
                btnVersaCRMMailIn.Enabled = True
            Case strVersaCRMMailOutServiceName
                If btnVersaCRMMailOut.Text = "Start" And InStr(lblStatus6.Text, "stopped", CompareMethod.Text) = 0 Then
                    btnVersaCRMMailOut.Text = "Stop"
                Else
                    btnVersaCRMMailOut.Text = "Start"
                End If
                btnVersaCRMMailOut.Enabled = True
            Case strVersaAssetsAgentServiceName
                If btnVersaAssetsAgent.Text = "Start" And InStr(lblStatus7.Text, "stopped", CompareMethod.Text) = 0 Then
                    btnVersaAssetsAgent.Text = "Stop"
                Else
                    btnVersaAssetsAgent.Text = "Start"
                End If
                btnVersaAssetsAgent.Enabled = True
            Case strVersa3CXServerServiceName
                If btnVersa3CXServer.Text = "Start" And InStr(lblStatus8.Text, "stopped", CompareMethod.Text) = 0 Then
                    btnVersa3CXServer.Text = "Stop"
                Else
                    btnVersa3CXServer.Text = "Start"
                End If
                btnVersa3CXServer.Enabled = True
        End Select

        If blnSystemError = True And blnDBConnect = False Then
            lblHeadingStatus.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point)
            lblHeadingStatus.ForeColor = Color.Red
            lblHeadingStatus.Text = "Error Connecting to SQL Server ..."
        ElseIf blnSystemError = True And blnDBConnect = True Then
            lblHeadingStatus.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point)
            lblHeadingStatus.ForeColor = Color.Red
            lblHeadingStatus.Text = "System has error(s) please review ..."
        Else
            lblHeadingStatus.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point)
            lblHeadingStatus.ForeColor = Color.FromArgb(&H36, &H80, &HE4)
            lblHeadingStatus.Text = "System is currently running successfully"
        End If

        ' If a "Check System" thread is still alive, the refresh ends and the footer is stamped.
        ' If "Reload Config" is alive, the heading is reset and Timer1 restarts with the
        ' millisecond interval. If the thread has any other name, a new check starts, so every
        ' service action is followed by a status refresh. A "Check System" thread that is no
        ' longer alive matches no branch.
        If objThread.IsAlive = True And objThread.Name = "Check System" Then
            pboxRefreshing.Visible = False
            lblFooterStatus.Text = "Last Refreshed: " & Now.ToLocalTime
            objThread.Abort()
        ElseIf objThread.IsAlive = True And objThread.Name = "Reload Config" Then
            pboxRefreshing.Visible = False
            lblHeadingStatus.BackColor = Color.Transparent
            lblHeadingStatus.ForeColor = Color.FromArgb(&H39, &H77, &HBD)
            lblHeadingStatus.Text = "New Configuration Settings Reloaded"
            lblFooterStatus.Text = ""
            'reset Timer 
            Timer1.Interval = intRefreshRate
            Timer1.AutoReset = True
            Timer1.Enabled = True
            Timer1.Start()
            'End Timer
            If objThread.IsAlive = True Then objThread.Abort()
        ElseIf Not objThread.Name = "Check System" Then
            If objThread.IsAlive = True Then objThread.Abort()
            strCurrentServiceName = String.Empty
            objThread = New Thread(AddressOf CheckSystem)
            objThread.Name = "Check System"
            objThread.Start()
        End If

    End Sub
    ''' <summary>
    ''' SystemMonitor_Load subscribes OnActionComplete to this event before the first check thread
    ''' starts.
    ''' </summary>
    Public Event eventActionComplete As eventActionCompleteEventHandler

    ''' <summary>
    ''' ReloadConfiguration must come first because the license object needs strConnect.
    ''' </summary>
    Public Sub Initialise()
        'reload settings
        ReloadConfiguration()


        Dim oAppLicense As New ApplicationLicense

        oAppLicense.ConnectionString = strConnect


        ' Module flags are read only when the key check succeeds. Otherwise both keep their
        ' earlier values, which start as False, and neither optional panel is shown.
        If oAppLicense.CheckLicenseKey("") = True Then

            blnHasAssetsAgent = oAppLicense.CheckModule(ApplicationModule._AssetsAgent)

            blnHasTelephony = oAppLicense.CheckModule(ApplicationModule._Telephony)

        End If


        oAppLicense = Nothing


        If blnHasAssetsAgent = True Then

            PanelVersaAssetsAgent.Visible = True

        End If
        If blnHasTelephony = True Then

            PanelVersa3CXServer.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' Touches lblHeadingStatus, so it must run on the UI thread.
    ''' </summary>
    Public Sub ReloadConfiguration()
        'clear all settings
        strCustomServiceName = ""
        strDalvaRiaServiceName = ""
        strObnoTiaServiceName = ""
        strCaldaLorServiceName = ""
        strVersaCRMMailInServiceName = ""
        strVersaCRMMailOutServiceName = ""

        strVersaAssetsAgentServiceName = ""
        strVersa3CXServerServiceName = ""

        ' A missing "SqlServerConnectionString" entry returns Nothing here, and reading
        ' ConnectionString from it throws.
        strConnect = Configuration.ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString
        ' Text that is not an integer makes CType throw.
        intRefreshRate = CType(Configuration.ConfigurationManager.AppSettings("RefreshRate"), Integer)
        intServiceThreshold = CType(Configuration.ConfigurationManager.AppSettings("Servicethreshold"), Integer)
        strCustomServiceName = Configuration.ConfigurationManager.AppSettings("CustomServiceName")
        strDalvaRiaServiceName = Configuration.ConfigurationManager.AppSettings("dalvaRiaServiceName")
        strObnoTiaServiceName = Configuration.ConfigurationManager.AppSettings("obnoTiaServiceName")
        strCaldaLorServiceName = Configuration.ConfigurationManager.AppSettings("caldaLorServiceName")
        strVersaCRMMailInServiceName = Configuration.ConfigurationManager.AppSettings("versaCRMMailInServiceName")
        strVersaCRMMailOutServiceName = Configuration.ConfigurationManager.AppSettings("versaCRMMailOutServiceName")
        strVersaAssetsAgentServiceName = Configuration.ConfigurationManager.AppSettings("versaAssetsAgentServiceName")
        strVersa3CXServerServiceName = Configuration.ConfigurationManager.AppSettings("versa3CXServerServiceName")

        ' Values below 5, including zero and negatives, are raised to 5. For example, 2 becomes 5
        ' and then 5000 ms.
        If intRefreshRate < 5 Then
            intRefreshRate = 5
        End If
        ' The refresh rate is read in seconds and stored from here on in milliseconds, so 60
        ' becomes 60000, which SystemMonitor_Load passes straight to Timer1.Interval. Settings above
        ' 2147483 seconds overflow Integer here and throw.
        intRefreshRate = intRefreshRate * 1000

        lblHeadingStatus.BackColor = Color.Transparent
        lblHeadingStatus.ForeColor = Color.FromArgb(&H39, &H77, &HBD)
        lblHeadingStatus.Text = "New Configuration Settings Reloaded"

        ' Must follow the assignment to strConnect so the global settings load from the freshly
        ' read connection string.
        oGlobalSettings.ConnectionString = strConnect
        oGlobalSettings.LoadGlobalSettings()

        blnCriticalError = False
        intErrorCode = 0

        If strCustomServiceName = "" Then
            strCustomServiceName = "versaSRSServiceMonitor"
        End If

        If strDalvaRiaServiceName = "" Then
            strDalvaRiaServiceName = "dalvaRia"
        End If

        If strObnoTiaServiceName = "" Then
            strObnoTiaServiceName = "obnoTia"
        End If

        If strCaldaLorServiceName = "" Then
            strCaldaLorServiceName = "caldaLor"
        End If

        If strVersaCRMMailInServiceName = "" Then
            strVersaCRMMailInServiceName = "versaCRMMailIn"
        End If
        If strVersaCRMMailOutServiceName = "" Then
            strVersaCRMMailOutServiceName = "versaCRMMailOut"
        End If

        If strVersaAssetsAgentServiceName = "" Then
            strVersaAssetsAgentServiceName = "versaAssetsAgent"
        End If

        If strVersa3CXServerServiceName = "" Then
            strVersa3CXServerServiceName = "versa3CXServer"
        End If

    End Sub
    ''' <summary>
    ''' Runs once when the form loads. Initialise sets intRefreshRate before the test below reads
    ''' it.
    ''' </summary>
    Private Sub SystemMonitor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'load initial settings

        Initialise()


        ' After ReloadConfiguration the rate is at least 5000, so this branch runs whenever
        ' Initialise returns normally.
        If intRefreshRate > 0 Then

            Timer1.Interval = intRefreshRate

            Timer1.AutoReset = True
            Timer1.Enabled = True
            Timer1.Start()
            ' The handler is attached before the thread starts, so the first completion event
            ' already has a receiver.
            AddHandler Me.eventActionComplete, AddressOf Me.OnActionComplete
            pboxRefreshing.BringToFront()
            pboxRefreshing.Visible = True

            objThread = New Thread(AddressOf CheckSystem)
            objThread.Name = "Check System"
            objThread.Start()
        End If

        ' Every status and error label starts empty, and each log link gets its caption, until the
        ' check results fill them in.
        lblStatus.Text = ""
        lblStatus1.Text = ""
        lblStatus2.Text = ""
        lblStatus3.Text = ""
        lblStatus5.Text = ""
        lblStatus6.Text = ""
        lblStatus7.Text = ""
        lblStatus8.Text = ""

        lblError.Text = ""
        lblError1.Text = ""
        lblError2.Text = ""
        lblError3.Text = ""
        lblError5.Text = ""
        lblError6.Text = ""
        lblError7.Text = ""
        lblError8.Text = ""

        LinkLabel1.Text = "View Log"
        LinkLabel2.Text = "View Log"
        LinkLabel3.Text = "View Log"
        LinkLabel5.Text = "View Log"
        LinkLabel6.Text = "View Log"
        LinkLabel7.Text = "View Log"
        LinkLabel8.Text = "View Log"

        lblFooterStatus.Text = ""


    End Sub

End Class
