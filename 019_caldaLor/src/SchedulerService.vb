Imports System.ServiceProcess
Imports AlreRen.belroLor.Library

''' <summary>
''' Windows service host of the caldaLor scheduler: each timer tick runs one caldaLor.Process.
''' </summary>
Public Class SchedulerService
    Inherits System.ServiceProcess.ServiceBase
    Private strCustomServiceName As String = String.Empty
    Private oScheduler As caldaLor = Nothing

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Try
            strCustomServiceName = System.Configuration.ConfigurationManager.AppSettings.Item("CustomServiceName")
            If strCustomServiceName.Trim <> "" Then
                Me.ServiceName = strCustomServiceName
            End If
        Catch ex As Exception
            ' Leave the default name if the AppSetting doesn't exist.
        End Try
        Logging.EventSourceName = Me.ServiceName
    End Sub

    Protected Overrides Sub OnStart(ByVal args As String())
        Try
            oScheduler = New caldaLor
            oScheduler.OnStart()
            Timer1.Interval = oScheduler.ServiceRefreshRate
            Timer1.Enabled = True
        Catch ex As Exception
            Logging.WriteToEventLog(Me.ServiceName & " could not be started. " & vbNewLine & "Source: " & ex.Source & vbNewLine & "Message: " & ex.Message & vbNewLine & "Details: " & ex.StackTrace, Me.ServiceName, System.Diagnostics.EventLogEntryType.Error, "Application")
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        Timer1.Enabled = False
        If oScheduler IsNot Nothing Then oScheduler.OnStop()
        Shutdown()
    End Sub

    Private Sub Timer1_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        If oScheduler.IsCriticalError Then
            Shutdown()
        ElseIf oScheduler.ShutDownService Then
            OnStop()
        ElseIf Not oScheduler.IsProcessing Then
            oScheduler.Process()
        End If
    End Sub

    Public Sub Shutdown()
        Try
            Dim services() As System.ServiceProcess.ServiceController = ServiceController.GetServices
            For i As Integer = 0 To services.Length - 1
                If services(i).DisplayName.ToUpper = Me.ServiceName.ToUpper Then
                    services(i).Stop()
                End If
                services(i).Dispose()
            Next
        Catch ex As Exception
            'Shutdown failed.  Do nothing.
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New SchedulerService})
    End Sub

    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        ' Enabled by OnStart once the scheduler exists.
        Me.Timer1.Enabled = False
        Me.Timer1.Interval = 60000
        Me.ServiceName = "caldaLor"
        Me.CanStop = True
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
    Friend WithEvents Timer1 As System.Timers.Timer
End Class
