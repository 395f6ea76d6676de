Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits Installer
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()>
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

    <System.Diagnostics.DebuggerStepThrough()>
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
        Me.ServiceInstaller1.ServiceName = "versaCRMMailIn"
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

    'Overriding this procedure to modify the servicename
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        RetrieveServiceName()
        MyBase.Install(stateSaver)
    End Sub

    'Overriding this procedure to modify the servicename
    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        RetrieveServiceName()
        MyBase.Uninstall(savedState)
    End Sub

    Private Sub RetrieveServiceName()
        Dim strServiceName As String = String.Empty

        'Step 1
        'Retrieve the name specified on the command line when installutil.exe is called
        strServiceName = Context.Parameters("servicename")

        'Step 2
        'Check to see if the servicename is passed, if it is not passed, exit this sub
        If strServiceName <> String.Empty Then
            'Step 3
            Me.ServiceInstaller1.ServiceName = strServiceName
            Me.ServiceInstaller1.DisplayName = strServiceName
            Me.ServiceInstaller1.Description = "Deliver versaCRM mails to versaSRS"
        End If
    End Sub

End Class
