Imports System.Xml
Imports System.Threading
Imports soldeRa.soldeRaWebService

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Local variables

    '----------------------------------------------------------------------------
    'Form Load procedure
    '----------------------------------------------------------------------------
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        'Set the dock for each panel
        ConnectPanel.Dock = DockStyle.Fill
        ' Together with ConnectPanel above, all five panels fill the same client area and overlap
        ' one another.
        UpdatePanel.Dock = DockStyle.Fill
        ConnectivityPanel.Dock = DockStyle.Fill
        SupportPanel.Dock = DockStyle.Fill
        SettingsPanel.Dock = DockStyle.Fill

        'Set the product name and version labels
        lblTitle.Text = Me.ProductName
        lblVersion.Text = "version: " & Version
        lblDev.Text = "This product was developed by " & Company & vbNewLine & vbNewLine
        lblFooter.Text = Copyright
        lblCopyright.Text = Copyright
    End Sub

    '----------------------------------------------------------------------------
    'Window '_' control button functionality
    '----------------------------------------------------------------------------
    Private Sub pboxMinimise_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pboxMinimise.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub

    ''' <summary>
    ''' MouseHover fires only after the pointer rests on the control, so the highlight appears with
    ''' a short delay. MouseLeave clears it.
    ''' </summary>
    Private Sub pboxMinimise_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles pboxMinimise.MouseHover
        pboxMinimise.BackColor = Color.SteelBlue
    End Sub

    Private Sub pboxMinimise_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles pboxMinimise.MouseLeave
        pboxMinimise.BackColor = Color.Transparent
    End Sub

    '----------------------------------------------------------------------------
    'Window minmax/maxmin control button functionality
    '----------------------------------------------------------------------------
    Private Sub pboxMinMax_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pboxMinMax.Click
        ' The button image and the corner colours switch together with WindowState.
        ' lblWinTitle_DoubleClick repeats these steps, so a change here must be made there too.
        If WindowState = FormWindowState.Maximized Then
            pboxMinMax.Image = My.Resources.minmax
            WindowState = FormWindowState.Normal
            pboxCornerLeft.BackColor = Color.Transparent
            pboxCornerRight.BackColor = Color.Transparent
        Else
            pboxMinMax.Image = My.Resources.maxmin
            WindowState = FormWindowState.Maximized
            pboxCornerLeft.BackColor = Color.MidnightBlue
            pboxCornerRight.BackColor = Color.MidnightBlue
        End If
    End Sub

    Private Sub pboxMinMax_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles pboxMinMax.MouseHover
        pboxMinMax.BackColor = Color.SteelBlue
    End Sub

    Private Sub pboxMinMax_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles pboxMinMax.MouseLeave
        pboxMinMax.BackColor = Color.Transparent
    End Sub

    '----------------------------------------------------------------------------
    'Window exit control button functionality
    '----------------------------------------------------------------------------
    Private Sub pboxClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pboxClose.Click
        ' Application.Exit closes every form of the application, not only this one.
        Application.Exit()
    End Sub

    Private Sub pboxClose_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles pboxClose.MouseHover
        pboxClose.BackColor = Color.Red
    End Sub

    Private Sub pboxClose_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles pboxClose.MouseLeave
        pboxClose.BackColor = Color.Transparent
    End Sub

    '----------------------------------------------------------------------------
    'mini-window logic allowing extra functionality on lbl click event
    '----------------------------------------------------------------------------
    Private Sub lblWinTitle_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lblWinTitle.DoubleClick
        ' This is the same toggle as pboxMinMax_Click. It is bound to DoubleClick even though the
        ' handler is named Click.
        If WindowState = FormWindowState.Maximized Then
            pboxMinMax.Image = My.Resources.minmax
            WindowState = FormWindowState.Normal
            pboxCornerLeft.BackColor = Color.Transparent
            pboxCornerRight.BackColor = Color.Transparent
        Else
            pboxMinMax.Image = My.Resources.maxmin
            WindowState = FormWindowState.Maximized
            pboxCornerLeft.BackColor = Color.MidnightBlue
            pboxCornerRight.BackColor = Color.MidnightBlue
        End If
    End Sub

    '-----------------------------------------------------------------
    'INTERNET AND SERVER CONNECTION TEST
    '-----------------------------------------------------------------

#Region " CheckConnPanel page 1 "
    'Local variables
    'Internet thread complete event
    ''' <summary>
    ''' Disables the button and resets both status images and labels before the check thread starts.
    ''' </summary>
    Private Sub btnCheckConnection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCheckConnection.Click

        'Disable button
        btnCheckConnection.Enabled = False
        'Display progress cirle
        pboxInternetStatus.Visible = True
        pboxInternetStatus.Image = My.Resources.loading
        ' The server status stays hidden until the ping succeeds; CheckInternet shows it again.
        pboxVDServer.Visible = False
        'Clear progress label
        lblInternetStatusMsg.Text = ""
        lblVDServerMsg.Text = ""

        'Handle event for completion of thread
        'this event will be raised by the CheckInternet Function
        AddHandler eventInternetThreadComplete, AddressOf OnInternetThreadComplete

        'Start thread
        _objThread = New Thread(AddressOf CheckInternet)
        ' The ping and web service call block, so they run off the form's thread.
        _objThread.Start()
    End Sub

    ''' <summary>
    ''' Runs on _objThread, started from btnCheckConnection_Click. Each path ends by raising
    ''' eventInternetThreadComplete once the status images are set. On ping failure or exception it
    ''' is raised here; on success CheckVDServers raises it.
    ''' </summary>
    Public Sub CheckInternet()
        Try
            ' The inner Try catches failures from Ping and CheckVDServers. The outer Try catches
            ' anything thrown while the inner catch block sets the label or raises the event.
            Try
                ' Only a successful ping goes on to the server check. Otherwise pboxVDServer stays
                ' hidden, as the click handler left it.
                If My.Computer.Network.Ping("www.vendor.example") Then
                    'Display success
                    SetStatus(pboxInternetStatus, My.Resources.tick, lblInternetStatusMsg, Nothing)
                    SetStatus(pboxVDServer, My.Resources.loading, lblVDServerMsg, Nothing)
                    'Call function to establish VDS pages connection
                    CheckVDServers()
                Else
                    'Display failure
                    SetStatus(pboxInternetStatus, My.Resources.cross, lblInternetStatusMsg, Nothing)
                    'Send Internet Event to indicate completion of thread
                    RaiseEvent eventInternetThreadComplete()
                End If
            Catch ex As Exception
                'Display failure
                SetStatus(pboxInternetStatus, My.Resources.cross, lblInternetStatusMsg, ex.Source + vbCrLf + ex.Message())
                'Send Internet Event to indicate completion of thread
                RaiseEvent eventInternetThreadComplete()
            End Try
        Catch ex2 As Exception
            'Display failure
            SetStatus(pboxInternetStatus, My.Resources.cross, lblInternetStatusMsg, ex2.Source + vbCrLf + ex2.Message())
            'Send Internet Event to indicate completion of thread
            RaiseEvent eventInternetThreadComplete()
        End Try
    End Sub

    ''' <summary>
    ''' Any exception from creating the proxy or from the call marks the server as unreachable and
    ''' shows its message. The completion event is raised after the Try in both outcomes.
    ''' </summary>
    Public Sub CheckVDServers()
        Try

            ' The proxy is created on the first check and kept in webService, so later checks
            ' reuse it.
            If webService Is Nothing Then
                webService = New UpdaterWebService
            End If

            ' Success means only that this call returns without an exception.
            webService.NextPatchInfo("belroLor", patch.CurrentVersion)

            'Display success
            SetStatus(pboxVDServer, My.Resources.tick, lblVDServerMsg, Nothing)

        Catch ex As Exception
            'Display failure
            'Display failure and connection error
            SetStatus(pboxVDServer, My.Resources.cross, lblVDServerMsg, ex.Source + vbCrLf + ex.Message())
        End Try
        'Send Internet Event to indicate completion of thread
        RaiseEvent eventInternetThreadComplete()
    End Sub

    ''' <summary>
    ''' Shows a status image and, when msg is not Nothing, its label text, on the form's thread.
    ''' </summary>
    Private Sub SetStatus(ByVal pbox As PictureBox, ByVal img As Image, ByVal lbl As Label, ByVal msg As String)
        If InvokeRequired Then
            Invoke(New Action(Of PictureBox, Image, Label, String)(AddressOf SetStatus), pbox, img, lbl, msg)
            Return
        End If
        pbox.Visible = True
        pbox.Image = img
        If msg IsNot Nothing Then lbl.Text = msg
    End Sub
#End Region

    '-----------------------------------------------------------------
    'WEBSITE BASE URL LINK LABEL
    '-----------------------------------------------------------------
    Private Sub lblBaseURL_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lblBaseURL.LinkClicked
        ' The link label's text is passed to the shell, which opens it with its default handler,
        ' such as the browser for a web address.
        Process.Start(lblBaseURL.Text)
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' MyBase.Dispose runs in Finally, so the form is disposed even if disposing the components
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

End Class
