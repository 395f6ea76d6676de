Imports System.Web
Imports System.Web.SessionState
Imports System.Configuration.ConfigurationManager
Imports AlreRen.belroLor.Library
''' <summary>
''' Application class for the portal. Of its handlers, only Session_Start does any work.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires when the application is started
    End Sub

    ''' <summary>
    ''' Loads the general and portal settings once for each new session. It uses the DSN connection
    ''' string and the InstanceID app setting.
    ''' </summary>
    Sub Session_Start(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires when the session is started
        Dim intInstanceID As Integer = 0

        'Declare the Global Settings object for the current version
        Dim objGlobalSettings As New GlobalSettings

        Dim objPortalSettings As New PortalGlobalSettings

        ' A non-numeric InstanceID or a failed settings load is caught below, and the session
        ' starts anyway.
        Try

            'Load Instance ID from application configuration file
            intInstanceID = AppSettings("InstanceID")

            'Assign Connection String
            objGlobalSettings.ConnectionString = ConnectionStrings("DSN").ConnectionString
            objPortalSettings.ConnectionString = ConnectionStrings("DSN").ConnectionString

            objGlobalSettings.LoadGlobalSettings()
            ' Portal settings are loaded for the configured instance ID.
            objPortalSettings.LoadGlobalSettings(intInstanceID)

        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("Session_Start settings load failed: " & ex.ToString())
        End Try

        'Clean up
        objPortalSettings = Nothing
        objGlobalSettings = Nothing

    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires at the beginning of each request
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires upon attempting to authenticate the use
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires when an error occurs
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires when the session ends
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires when the application ends
    End Sub

End Class
