Imports System.Configuration

Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    Private oMonitorServices As New MonitorServices

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        Dim appsettings As New AppSettingsReader
        Dim customservicename As String = String.Empty
        Try
            ' A missing key throws, so the default service name is kept.
            customservicename = CType(appsettings.GetValue("CustomServiceName", GetType(String)), String)
            ' Set here, before Run: ServiceBase refuses a new name once the service has started. This
            ' also changes the name matched when a critical error stops the service.
            If customservicename.Trim <> "" Then Me.ServiceName = customservicename
        Catch ex As Exception
            'do nothing, keep default name
        End Try

        appsettings = Nothing

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Run blocks until every service in the array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    Friend WithEvents Timer1 As System.Timers.Timer
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = False
        Me.Timer1.Interval = 5000.0R
        '
        'Service1
        '
        Me.CanShutdown = True
        Me.ServiceName = "VersaSRSServiceMonitor"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' Custom processing (including any further initialisation) 
    ''' should be place here, NOT in the constructor
    ''' Service Manager will wait for a specific time before 
    ''' assuming an error.
    ''' This should prevent our service being showed falsely as
    ''' failing to start.
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim TimerInterval As Integer = 0
        ' The interval returned here replaces the designer's 5000 ms.
        TimerInterval = oMonitorServices.Initialise
        ' The interval for System.Timers.Timer must be greater than zero.
        Timer1.Interval = TimerInterval
        Timer1.Enabled = True

    End Sub

    Protected Overrides Sub OnStop()
        ' The timer is disabled first so that no new tick starts processing during shutdown.
        Timer1.Enabled = False
        oMonitorServices.StopProcessing()
    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        If Not oMonitorServices.CriticalError Then
            oMonitorServices.Process()
        Else
            ' Disabling the timer first means the stop is attempted only once.
            Timer1.Enabled = False

            Try
                Dim scServices() As System.ServiceProcess.ServiceController
                Dim intCounter As Integer

                ' Get list of Services
                scServices = System.ServiceProcess.ServiceController.GetServices()

                ' Stop the Service whose display name matches this Service
                For intCounter = 0 To scServices.Length - 1

                    ' The display name is compared case-insensitively with the running service
                    ' name.
                    If scServices(intCounter).DisplayName.ToUpper = Me.ServiceName.ToUpper Then scServices(intCounter).Stop()
                Next
                scServices = Nothing

            Catch ex As Exception
                'do nothing
            End Try
        End If
    End Sub
End Class
