Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Reflection
Imports AlreRen.belroLor.Library
Imports System.Configuration

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class MailInService
    Inherits System.ServiceProcess.ServiceBase

    Private strCustomServiceName As String = String.Empty
    Private oMailProperty As versaCRMMailIn = Nothing

    Public ReadOnly Property AsmName As String
        Get
            Return Assembly.GetExecutingAssembly().GetName().Name
        End Get
    End Property

    Public ReadOnly Property AsmFQName As String
        Get
            Return Assembly.GetExecutingAssembly().GetName().FullName
        End Get
    End Property

    Public ReadOnly Property CodeBase As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        End Get
    End Property

    Public ReadOnly Property Copyright As String
        Get
            Dim attrType As System.Type = GetType(System.Reflection.AssemblyCopyrightAttribute)
            Dim attr As Object() = Assembly.GetExecutingAssembly().GetCustomAttributes(attrType, False)
            Dim verAttr As System.Reflection.AssemblyCopyrightAttribute = CType(attr(0), System.Reflection.AssemblyCopyrightAttribute)

            Return verAttr.Copyright
        End Get
    End Property

    Public ReadOnly Property Company As String
        Get
            Dim attrType As System.Type = GetType(System.Reflection.AssemblyCompanyAttribute)
            Dim attr As Object() = Assembly.GetExecutingAssembly().GetCustomAttributes(attrType, False)
            Dim verAttr As System.Reflection.AssemblyCompanyAttribute = attr(0)

            Return verAttr.Company
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Dim attrType As System.Type = GetType(System.Reflection.AssemblyDescriptionAttribute)
            Dim attr As Object() = Assembly.GetExecutingAssembly().GetCustomAttributes(attrType, False)
            Dim verAttr As System.Reflection.AssemblyDescriptionAttribute = attr(0)

            Return verAttr.Description
        End Get
    End Property

    Public ReadOnly Property Product As String
        Get
            Dim attrType As System.Type = GetType(System.Reflection.AssemblyProductAttribute)
            Dim attr As Object() = Assembly.GetExecutingAssembly().GetCustomAttributes(attrType, False)
            Dim verAttr As System.Reflection.AssemblyProductAttribute = attr(0)

            Return verAttr.Product
        End Get
    End Property

    Public ReadOnly Property Title As String
        Get
            Dim attrType As System.Type = GetType(System.Reflection.AssemblyTitleAttribute)
            Dim attr As Object() = Assembly.GetExecutingAssembly().GetCustomAttributes(attrType, False)
            Dim verAttr As System.Reflection.AssemblyTitleAttribute = attr(0)

            Return verAttr.Title
        End Get
    End Property

    Public ReadOnly Property Version As String
        Get
            Return Assembly.GetExecutingAssembly().GetName().Version.ToString
        End Get
    End Property

    Public Sub New()
        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

        'Retrieve custom service name if any
        Try
            strCustomServiceName = System.Configuration.ConfigurationManager.AppSettings("CustomServiceName")
            If strCustomServiceName.Trim <> "" Then Me.ServiceName = strCustomServiceName
        Catch ex As Exception
            ' usually this service wouldn't have any custom name, catch it
        End Try

        'Assign event source for logging purposes
        Logging.EventSourceName = Me.ServiceName

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            oMailProperty = New versaCRMMailIn()
            oMailProperty.OnStart()
            Timer1.Interval = oMailProperty.ServiceRefreshRate
            Timer1.Enabled = True
        Catch ex As Exception
            Logging.WriteToEventLog(Me.ServiceName & " could not be started. " & vbCrLf & _
            "Source: " & ex.Source & vbCrLf & _
            "Message: " & ex.Message & vbCrLf & _
            "Details: " & ex.StackTrace, Me.ServiceName, EventLogEntryType.Error, "Application")
            Throw
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        Timer1.Enabled = False
        Shutdown()
    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        If oMailProperty.IsCriticalError Then
            Shutdown()
        ElseIf oMailProperty.ShutDownService Then
            OnStop()
        Else
            If Not oMailProperty.IsProcessing Then
                oMailProperty.Process()
            End If
        End If
    End Sub

    Public Sub Shutdown()
        Try
            Dim arrSvcs() As ServiceProcess.ServiceController
            arrSvcs = ServiceProcess.ServiceController.GetServices
            Dim ctr As Integer = 0
            For ctr = 0 To arrSvcs.Length - 1
                If arrSvcs(ctr).DisplayName.ToUpper = Me.ServiceName.ToUpper Then
                    arrSvcs(ctr).Stop()
                End If
                arrSvcs(ctr).Dispose()
            Next
            arrSvcs = Nothing
        Catch ex As Exception
            Logging.WriteToEventLog(Me.ServiceName & " could not be stopped. " & vbCrLf & _
            "Source: " & ex.Source & vbCrLf & _
            "Message: " & ex.Message & vbCrLf & _
            "Details: " & ex.StackTrace, Me.ServiceName, EventLogEntryType.Error, "Application")
        End Try
    End Sub

#Region " Component Designer generated code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New MailInService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Friend WithEvents Timer1 As System.Timers.Timer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = False
        Me.Timer1.Interval = 5000
        '
        'MailInService
        '
        Me.ServiceName = "versaCRMMailIn"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CanStop = True

    End Sub

#End Region

End Class
