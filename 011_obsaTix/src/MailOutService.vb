' Hosts a Windows service that creates a versaCRMMailOut object at start and then drives it from a
' timer. The constructor may rename the service from the CustomServiceName app setting and points
' event logging at the final name. OnStart builds the mail object, takes the timer interval from
' it and enables the timer. Each tick checks the object's error and shutdown flags or runs
' Process. oMailProperty stays Nothing until OnStart runs, so ticks depend on the timer being
' enabled only there.
Imports System.ServiceProcess
Imports System.Timers

Public Class MailOutService
    Inherits System.ServiceProcess.ServiceBase

    Private strCustomServiceName As String = String.Empty
    Private oMailProperty As versaCRMMailOut = Nothing
    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        'Get the ServiceName from the config file
        Try
            strCustomServiceName = System.Configuration.ConfigurationManager.AppSettings("CustomServiceName")
            ' A missing key makes AppSettings return Nothing, so Trim throws; the empty Catch
            ' swallows that and keeps the designer's name.
            If strCustomServiceName.Trim() <> "" Then
                Me.ServiceName = strCustomServiceName
            End If
        Catch ex As Exception

        End Try

        ' This runs after the possible rename, so log entries carry the name the service actually
        ' runs under.
        AlreRen.belroLor.Library.Logging.EventSourceName = Me.ServiceName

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

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New MailOutService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Friend WithEvents Timer1 As System.Timers.Timer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = False
        Me.Timer1.Interval = 5000
        '
        'versaCRMMailOutService
        '
        Me.ServiceName = "versaCRMMailOut"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CanStop = True

    End Sub

    ''' <summary>
    ''' Start this service.
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStart(ByVal args() As String)

        Try
            oMailProperty = New versaCRMMailOut
            oMailProperty.OnStart()
            ' A zero or negative refresh rate makes the Interval setter throw; the Catch logs it
            ' and rethrows.
            Me.Timer1.Interval = oMailProperty.ServiceRefreshRate
            Me.Timer1.Enabled = True
        Catch ex As Exception
            AlreRen.belroLor.Library.Logging.WriteToEventLog(Me.ServiceName + " could not be started. " + vbCrLf + "Source: " + ex.Source + vbCrLf + "Message: " + ex.Message + vbCrLf + "Details: " + ex.StackTrace, Me.ServiceName, System.Diagnostics.EventLogEntryType.Error, "Application")
            ' Rethrowing makes the start fail instead of leaving the service running with no
            ' active timer.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Stop this service.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStop()
        ' Shut down the service.
        Timer1.Enabled = False
        Shutdown()

    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        ' A critical error takes priority over a requested shutdown. The IsProcessing check skips
        ' a tick while an earlier Process call is still running, since Elapsed can fire again on
        ' another thread.
        If (Me.oMailProperty.IsCriticalError) Then
            Shutdown()
        ElseIf (Me.oMailProperty.ShutDownService) Then
            ' This also ends in Shutdown, but it disables the timer first.
            OnStop()
        Else
            If Not Me.oMailProperty.IsProcessing Then
                Me.oMailProperty.Process()
            End If
        End If

    End Sub

    Public Sub Shutdown()
        'Shuts down this service.
        Try
            Dim Services() As Object = ServiceProcess.ServiceController.GetServices()
            Dim I As Integer = 0
            For I = 0 To Services.Length - 1
                ' The match is on DisplayName against ServiceName, ignoring case. A renamed
                ' install matches because the installer sets both names to the same value.
                If CType(Services(I), System.ServiceProcess.ServiceController).DisplayName.ToUpper() = Me.ServiceName.ToUpper Then
                    CType(Services(I), ServiceProcess.ServiceController).Stop()
                End If
                ' Every controller that GetServices returned is disposed, not just the one that
                ' matched.
                CType(Services(I), ServiceProcess.ServiceController).Dispose()
            Next
            Services = Nothing
        Catch ex As Exception
            AlreRen.belroLor.Library.Logging.WriteToEventLog(Me.ServiceName + " could not be stopped. " + vbCrLf + "Source: " + ex.Source + vbCrLf + "Message: " + ex.Message + vbCrLf + "Details: " + ex.StackTrace, Me.ServiceName, System.Diagnostics.EventLogEntryType.Error, "Application")
        End Try
    End Sub

End Class
