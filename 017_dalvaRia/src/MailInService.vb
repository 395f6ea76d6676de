Imports System.ServiceProcess
Imports AlreRen.belroLor.Library

' Host of the dalvaRia worker, after its siblings 015 MailInService and 018 MailOutService: the
' timer runs the worker's Process.
Public Class MailInService
    Inherits System.ServiceProcess.ServiceBase

    Private strCustomServiceName As String = String.Empty
    Private oMailProperty As dalvaRia = Nothing
    Friend WithEvents Timer1 As New System.Timers.Timer With {.Interval = 60000}

    Public Sub New()
        Me.ServiceName = "dalvaRia"
        Try
            strCustomServiceName = System.Configuration.ConfigurationManager.AppSettings.Item("CustomServiceName")
            If strCustomServiceName.Trim <> "" Then Me.ServiceName = strCustomServiceName
        Catch ex As Exception
        End Try
        Logging.EventSourceName = Me.ServiceName
    End Sub

    Protected Overrides Sub OnStart(ByVal args As String())
        Try
            oMailProperty = New dalvaRia
            oMailProperty.OnStart()
            Timer1.Interval = oMailProperty.ServiceRefreshRate
            Timer1.Enabled = True
        Catch ex As Exception
            Logging.WriteToEventLog(Me.ServiceName & " could not be started. " & vbNewLine & "Source: " & ex.Source & vbNewLine & "Message: " & ex.Message & vbNewLine & "Details: " & ex.StackTrace, Me.ServiceName, System.Diagnostics.EventLogEntryType.Error, "Application")
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        Timer1.Enabled = False
        If oMailProperty IsNot Nothing Then oMailProperty.OnStop()
    End Sub

    Private Sub Timer1_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        If oMailProperty.IsCriticalError Then
            Shutdown()
        ElseIf oMailProperty.ShutDownService Then
            OnStop()
        ElseIf Not oMailProperty.IsProcessing Then
            oMailProperty.Process()
        End If
    End Sub

    Public Sub Shutdown()
        Try
            For Each oService As ServiceController In ServiceController.GetServices
                If oService.DisplayName.ToUpper = Me.ServiceName.ToUpper Then oService.Stop()
                oService.Dispose()
            Next
        Catch ex As Exception
        End Try
    End Sub

    <MTAThread()> Shared Sub Main()
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New MailInService})
    End Sub
End Class
