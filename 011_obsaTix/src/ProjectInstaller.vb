Imports System.ComponentModel
Imports System.Configuration.Install

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    'UserInstaller overrides dispose to clean up the component list.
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

    'NOTE: The following procedure is required by the Component Designer
    'It should not be modified using the Windows Forms Designer. 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.ServiceName = "versaCRMMailOut"
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub


    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        ' The name must be set before the base call, or the default name is the one registered.
        RetrieveServiceName()
        MyBase.Install(stateSaver)
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        ' Uninstall needs the same servicename parameter as install, or it targets the default
        ' name.
        RetrieveServiceName()
        MyBase.Uninstall(savedState)
    End Sub

    Private Sub RetrieveServiceName()
        Dim strServiceName As String = String.Empty
        strServiceName = Me.Context.Parameters("servicename") 'Retrieve the custom parameters passed to Windows Installer
        ' In Visual Basic, Nothing equals String.Empty, so a missing parameter keeps the default
        ' name and description.
        If strServiceName <> String.Empty Then
            Me.ServiceInstaller1.ServiceName = strServiceName 'Assign the custom service name so the name can be changed
            ' Shutdown finds the running service by display name, so both names are kept equal.
            Me.ServiceInstaller1.DisplayName = strServiceName 'Assign the custom service name so the name can be changed
            Me.ServiceInstaller1.Description = "Sends versaCRM mails for versaSRS"
        End If
    End Sub

    Private Sub ServiceInstaller1_AfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles ServiceInstaller1.AfterInstall

    End Sub

    Private Sub ServiceProcessInstaller1_AfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles ServiceProcessInstaller1.AfterInstall

    End Sub

End Class
