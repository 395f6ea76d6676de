Option Explicit On
Option Strict On

Imports System.ServiceProcess
Imports AlreRen.belroLor.Library
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Configuration

''' <summary>
''' Installs the service to run as LocalSystem. A servicename parameter passed to the install tool
''' overrides the default name.
''' </summary>
<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer.
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer.
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.Description = "Sends mail for versaSRS"
        Me.ServiceInstaller1.DisplayName = "obnoTia"
        Me.ServiceInstaller1.ServiceName = "obnoTia"
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    Friend WithEvents ServiceProcessInstaller1 As ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As ServiceProcess.ServiceInstaller

    Public Sub New()
        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    Private Sub ServiceProcessInstaller1_AfterInstall(sender As Object, e As System.Configuration.Install.InstallEventArgs) Handles ServiceProcessInstaller1.AfterInstall

    End Sub

    ''' <summary>
    ''' The name must be resolved before the base call registers the service.
    ''' </summary>
    Public Overrides Sub Install(stateSaver As System.Collections.IDictionary)
        RetrieveServiceName()
        MyBase.Install(stateSaver)
    End Sub
    ''' <summary>
    ''' Uninstall needs the same servicename value that install used. Without it, the default name
    ''' is removed instead.
    ''' </summary>
    Public Overrides Sub Uninstall(savedState As System.Collections.IDictionary)
        RetrieveServiceName()
        MyBase.Uninstall(savedState)
    End Sub
    Private Sub RetrieveServiceName()
        Dim strServiceName As String = String.Empty

        ' Item returns Nothing when the parameter is absent, and VB treats Nothing as equal to
        ' String.Empty, so the designer name stays.
        strServiceName = Me.Context.Parameters.Item("servicename")

        If (strServiceName <> String.Empty) Then
            ' DisplayName is set as well, because Shutdown finds the running service by comparing
            ' DisplayName with ServiceName.
            Me.ServiceInstaller1.ServiceName = strServiceName
            Me.ServiceInstaller1.DisplayName = strServiceName
        End If


    End Sub
End Class
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class MailOutService
    Inherits System.ServiceProcess.ServiceBase
    Private strCustomServiceName As String = String.Empty
    Private oMailProperty As obnoTia = Nothing

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ' Checking CustomServiceName
        Try
            ' A missing setting returns Nothing, so Trim throws and the designer name "obnoTia"
            ' stays. This value must equal the installed display name, or Shutdown cannot find the
            ' service.
            strCustomServiceName = System.Configuration.ConfigurationManager.AppSettings.Item("CustomServiceName")
            If strCustomServiceName.Trim <> "" Then
                Me.ServiceName = strCustomServiceName
            End If
        Catch ex As Exception
            ' Leave the default name if exceptions are raised or if the AppSetting doesn't exist.
        End Try

        ' Set after the name is final so event log entries carry the name in use.
        Logging.EventSourceName = Me.ServiceName
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Protected Overrides Sub OnStart(ByVal args As String())
        Try
            oMailProperty = New obnoTia
            oMailProperty.OnStart()

            ' The interval is in milliseconds and replaces the designer default of 60000, one
            ' minute.
            Timer1.Interval = oMailProperty.ServiceRefreshRate
            Timer1.Enabled = True
        Catch ex As Exception
            Logging.WriteToEventLog(Me.ServiceName & " could not be started. " & vbNewLine & "Source: " & ex.Source & vbNewLine & "Message: " & ex.Message & vbNewLine & "Details: " & ex.StackTrace, Me.ServiceName, System.Diagnostics.EventLogEntryType.Error, "Application")
            Throw
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        ' The timer stops first so no tick starts a new processing run during shutdown.
        Timer1.Enabled = False
        Shutdown()
    End Sub
    Private Sub Timer1_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        ' A critical error stops the service through the service controller, while the shutdown
        ' flag goes through OnStop. Elapsed fires on pool threads, so IsProcessing skips a tick
        ' while a run is active.
        If oMailProperty.IsCriticalError Then
            Shutdown()
        Else
            If oMailProperty.ShutDownService Then
                OnStop()
            Else
                If Not oMailProperty.IsProcessing Then
                    oMailProperty.Process()
                End If
            End If
        End If
    End Sub
    Public Sub Shutdown()
        Try
            Dim services() As System.ServiceProcess.ServiceController
            services = ServiceController.GetServices
            Dim i As Integer = 0
            For i = 0 To services.Length - 1
                ' Every service whose display name matches, ignoring case, is asked to stop.
                ' Errors are logged.
                If services(i).DisplayName.ToUpper = Me.ServiceName.ToUpper Then
                    services(i).Stop()
                End If
                services(i).Dispose()
            Next
            services = Nothing
        Catch ex As Exception
            Logging.WriteToEventLog(Me.ServiceName & " could not be stopped. " & vbNewLine & "Source: " & ex.Source & vbNewLine & "Message: " & ex.Message & vbNewLine & "Details: " & ex.StackTrace, Me.ServiceName, System.Diagnostics.EventLogEntryType.Error, "Application")
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New MailOutService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = False
        Me.Timer1.Interval = 60000
        '
        'MailOutService
        '
        Me.ServiceName = "obnoTia"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents Timer1 As System.Timers.Timer
End Class
