' Implements the mouse and click behaviour of the SystemMonitor form: a stack of collapsible
' service panels, the refresh and configuration buttons, log-file links, and hiding the form to
' the notification area. The panel handlers treat a height of 38 as collapsed and 68 as expanded.
' Expanding a panel pushes every panel listed after it down by the same 30-pixel difference, so
' the fixed order is CaldaLor, CRMMailIn, CRMMailOut, AssetsAgent, 3CXServer. The refresh button
' runs CheckSystem on the shared objThread field and reports back through eventActionComplete.
' Minimizing stores the window position in ptsDefaultLocation, and the tray icon's double-click
' puts it back.
Imports System.Threading
Imports System.ComponentModel
Imports System.Data.SqlClient
Partial Public Class SystemMonitor
    Inherits System.Windows.Forms.Form

    '-----------------------------------------------------------------------------------------------------------------
    'Added Jan 02,2015 - For showing True Status of dalvaRia and obnoTia
    '-----------------------------------------------------------
    'Added Jan 13,2015
    Private strIxvadorCRMMailInServiceName, strIxvadorCRMMailOutServiceName As String
    Private strIxvadorAssetsAgentServiceName As String 'Added Jan 28, 2015
    Private strIxvador3CXServerServiceName As String 'Added Jan 28, 2015
    '-----------------------------------------------------------

    'Required by the Windows Form Designer

    Friend WithEvents PanelIxvadorAssetsAgent As System.Windows.Forms.Panel
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below can bind to these panels' Click, MouseEnter
    ''' and MouseLeave events; the click handlers of the panels above them also move them down.
    ''' </summary>
    Friend WithEvents PanelIxvador3CXServer As System.Windows.Forms.Panel

    ''' <summary>
    ''' A click on the panel or on its name label, status label or status picture box toggles the
    ''' panel. ClearSelected runs first, so any earlier selection is cleared before the new state is
    ''' drawn.
    ''' </summary>
    Private Sub lblCaldaLor_Click(sender As Object, e As EventArgs) Handles lblCaldaLor.Click, lblStatus3.Click, pboxStatus3.Click, PanelCaldaLor.Click
        ClearSelected()
        ' Height 38 is the collapsed state. Expanding sets it to 68, and the 30-pixel difference
        ' is the amount every lower panel is shifted. For example, a panel below at Y=120 moves to
        ' Y=150, so the taller panel does not overlap it.
        If PanelCaldaLor.Height = 38 Then
            PanelCaldaLor.Height = 68
            PanelCaldaLor.BackgroundImage = My.Resources.bgfill
            PanelCaldaLor.BackgroundImageLayout = ImageLayout.Stretch
            PanelIxvadorCRMMailIn.Location = New Point(PanelIxvadorCRMMailIn.Location.X, PanelIxvadorCRMMailIn.Location.Y + 30)
            PanelIxvadorCRMMailOut.Location = New Point(PanelIxvadorCRMMailOut.Location.X, PanelIxvadorCRMMailOut.Location.Y + 30)
            'added feb 5,2015
            PanelIxvadorAssetsAgent.Location = New Point(PanelIxvadorAssetsAgent.Location.X, PanelIxvadorAssetsAgent.Location.Y + 30)
            PanelIxvador3CXServer.Location = New Point(PanelIxvador3CXServer.Location.X, PanelIxvador3CXServer.Location.Y + 30)
        Else
            ' The collapse branch sets the height and background back to the small image. It does
            ' not change the position of any other panel.
            PanelCaldaLor.Height = 38
            PanelCaldaLor.BackgroundImage = My.Resources.smbgfill
            PanelCaldaLor.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    ''' <summary>
    ''' Hover picks the background that matches the current size: smbgfill when collapsed, bgfill
    ''' when expanded. These are the same images the click handler assigns. The button, error label
    ''' and link also raise this handler, so moving onto a child control keeps the highlight.
    ''' </summary>
    Private Sub PanelCaldaLor_MouseEnter(sender As Object, e As EventArgs) Handles PanelCaldaLor.MouseEnter, pboxStatus3.MouseEnter, lblStatus3.MouseEnter, lblCaldaLor.MouseEnter, btnCaldaLor.MouseEnter, lblError3.MouseEnter, LinkLabel3.MouseEnter
        If PanelCaldaLor.Height = 38 Then
            PanelCaldaLor.BackgroundImage = My.Resources.smbgfill
            PanelCaldaLor.BackgroundImageLayout = ImageLayout.Stretch
        Else
            PanelCaldaLor.BackgroundImage = My.Resources.bgfill
            PanelCaldaLor.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    ''' <summary>
    ''' Leaving the panel or one of the listed child controls removes the background image entirely,
    ''' whatever the panel's height.
    ''' </summary>
    Private Sub PanelCaldaLor_MouseLeave(sender As Object, e As EventArgs) Handles PanelCaldaLor.MouseLeave, lblStatus3.MouseLeave, lblError3.MouseLeave, LinkLabel3.MouseLeave
        PanelCaldaLor.BackgroundImage = Nothing
    End Sub

    '--------------------------------------------------------------------------------------
    Private Sub lblIxvadorCRMMailIn_Click(sender As Object, e As EventArgs) Handles lblIxvadorCRMMailIn.Click, lblStatus5.Click, pboxStatus5.Click, PanelIxvadorCRMMailIn.Click
        ' Same toggle as the CaldaLor panel, one level lower in the stack. Only the three panels
        ' listed after this one are pushed down when it expands.
        ClearSelected()
        If PanelIxvadorCRMMailIn.Height = 38 Then
            PanelIxvadorCRMMailIn.Height = 68
            PanelIxvadorCRMMailIn.BackgroundImage = My.Resources.bgfill
            PanelIxvadorCRMMailIn.BackgroundImageLayout = ImageLayout.Stretch
            PanelIxvadorCRMMailOut.Location = New Point(PanelIxvadorCRMMailOut.Location.X, PanelIxvadorCRMMailOut.Location.Y + 30)
            'added feb 5,2015
            PanelIxvadorAssetsAgent.Location = New Point(PanelIxvadorAssetsAgent.Location.X, PanelIxvadorAssetsAgent.Location.Y + 30)
            PanelIxvador3CXServer.Location = New Point(PanelIxvador3CXServer.Location.X, PanelIxvador3CXServer.Location.Y + 30)
        Else
            PanelIxvadorCRMMailIn.Height = 38
            PanelIxvadorCRMMailIn.BackgroundImage = My.Resources.smbgfill
            PanelIxvadorCRMMailIn.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    Private Sub PanelIxvadorCRMMailIn_MouseEnter(sender As Object, e As EventArgs) Handles PanelIxvadorCRMMailIn.MouseEnter, pboxStatus5.MouseEnter, lblStatus5.MouseEnter, lblIxvadorCRMMailIn.MouseEnter, btnIxvadorCRMMailIn.MouseEnter, lblError5.MouseEnter, LinkLabel5.MouseEnter
        If PanelIxvadorCRMMailIn.Height = 38 Then
            PanelIxvadorCRMMailIn.BackgroundImage = My.Resources.smbgfill
            PanelIxvadorCRMMailIn.BackgroundImageLayout = ImageLayout.Stretch
        Else
            PanelIxvadorCRMMailIn.BackgroundImage = My.Resources.bgfill
            PanelIxvadorCRMMailIn.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    Private Sub PanelIxvadorCRMMailIn_MouseLeave(sender As Object, e As EventArgs) Handles PanelIxvadorCRMMailIn.MouseLeave, lblStatus5.MouseLeave, lblError5.MouseLeave, LinkLabel5.MouseLeave
        PanelIxvadorCRMMailIn.BackgroundImage = Nothing
    End Sub

    '------------------------------------------------------------------------------------------
    Private Sub lblIxvadorCRMMailOut_Click(sender As Object, e As EventArgs) Handles lblIxvadorCRMMailOut.Click, lblStatus6.Click, pboxStatus6.Click, PanelIxvadorCRMMailOut.Click
        ' Toggle for the third panel. Expanding it moves only the AssetsAgent and 3CXServer
        ' panels, which sit below it.
        ClearSelected()
        If PanelIxvadorCRMMailOut.Height = 38 Then
            PanelIxvadorCRMMailOut.Height = 68
            PanelIxvadorCRMMailOut.BackgroundImage = My.Resources.bgfill
            PanelIxvadorCRMMailOut.BackgroundImageLayout = ImageLayout.Stretch
            'added feb 5,2015
            PanelIxvadorAssetsAgent.Location = New Point(PanelIxvadorAssetsAgent.Location.X, PanelIxvadorAssetsAgent.Location.Y + 30)
            PanelIxvador3CXServer.Location = New Point(PanelIxvador3CXServer.Location.X, PanelIxvador3CXServer.Location.Y + 30)
        Else
            PanelIxvadorCRMMailOut.Height = 38
            PanelIxvadorCRMMailOut.BackgroundImage = My.Resources.smbgfill
            PanelIxvadorCRMMailOut.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    Private Sub PanelIxvadorCRMMailOut_MouseEnter(sender As Object, e As EventArgs) Handles PanelIxvadorCRMMailOut.MouseEnter, pboxStatus6.MouseEnter, lblStatus6.MouseEnter, lblIxvadorCRMMailOut.MouseEnter, btnIxvadorCRMMailOut.MouseEnter, lblError6.MouseEnter, LinkLabel6.MouseEnter
        If PanelIxvadorCRMMailOut.Height = 38 Then
            PanelIxvadorCRMMailOut.BackgroundImage = My.Resources.smbgfill
            PanelIxvadorCRMMailOut.BackgroundImageLayout = ImageLayout.Stretch
        Else
            PanelIxvadorCRMMailOut.BackgroundImage = My.Resources.bgfill
            PanelIxvadorCRMMailOut.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    Private Sub PanelIxvadorCRMMailOut_MouseLeave(sender As Object, e As EventArgs) Handles PanelIxvadorCRMMailOut.MouseLeave, lblStatus6.MouseLeave, lblError6.MouseLeave, LinkLabel6.MouseLeave
        PanelIxvadorCRMMailOut.BackgroundImage = Nothing
    End Sub

    '------------------------------------------------------------------------------------------
    Private Sub lblIxvadorAssetsAgent_Click(sender As Object, e As EventArgs) Handles lblIxvadorAssetsAgent.Click, lblStatus7.Click, pboxStatus7.Click, PanelIxvadorAssetsAgent.Click
        ' Toggle for the fourth panel. Expanding it moves only the last panel,
        ' PanelIxvador3CXServer, by 30 pixels.
        ClearSelected()
        If PanelIxvadorAssetsAgent.Height = 38 Then
            PanelIxvadorAssetsAgent.Height = 68
            PanelIxvadorAssetsAgent.BackgroundImage = My.Resources.bgfill
            PanelIxvadorAssetsAgent.BackgroundImageLayout = ImageLayout.Stretch
            PanelIxvador3CXServer.Location = New Point(PanelIxvador3CXServer.Location.X, PanelIxvador3CXServer.Location.Y + 30)
        Else
            PanelIxvadorAssetsAgent.Height = 38
            PanelIxvadorAssetsAgent.BackgroundImage = My.Resources.smbgfill
            PanelIxvadorAssetsAgent.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    Private Sub PanelIxvadorAssetsAgent_MouseEnter(sender As Object, e As EventArgs) Handles PanelIxvadorAssetsAgent.MouseEnter, lblStatus7.MouseEnter, pboxStatus7.MouseEnter, lblIxvadorAssetsAgent.MouseEnter, btnIxvadorAssetsAgent.MouseEnter, lblError7.MouseEnter, LinkLabel7.MouseEnter
        If PanelIxvadorAssetsAgent.Height = 38 Then
            PanelIxvadorAssetsAgent.BackgroundImage = My.Resources.smbgfill
            PanelIxvadorAssetsAgent.BackgroundImageLayout = ImageLayout.Stretch
        Else
            PanelIxvadorAssetsAgent.BackgroundImage = My.Resources.bgfill
            PanelIxvadorAssetsAgent.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    Private Sub PanelIxvadorAssetsAgent_MouseLeave(sender As Object, e As EventArgs) Handles PanelIxvadorAssetsAgent.MouseLeave, lblStatus7.MouseLeave, LinkLabel7.MouseLeave, lblError7.MouseLeave
        PanelIxvadorAssetsAgent.BackgroundImage = Nothing
    End Sub

    '------------------------------------------------------------------------------------------
    Private Sub lblIxvador3CXServer_Click(sender As Object, e As EventArgs) Handles lblIxvador3CXServer.Click, lblStatus8.Click, pboxStatus8.Click, PanelIxvador3CXServer.Click
        ' Toggle for the last panel in the stack. No other panel sits below it, so neither branch
        ' moves anything else.
        ClearSelected()
        If PanelIxvador3CXServer.Height = 38 Then
            PanelIxvador3CXServer.Height = 68
            PanelIxvador3CXServer.BackgroundImage = My.Resources.bgfill
            PanelIxvador3CXServer.BackgroundImageLayout = ImageLayout.Stretch
        Else
            PanelIxvador3CXServer.Height = 38
            PanelIxvador3CXServer.BackgroundImage = My.Resources.smbgfill
            PanelIxvador3CXServer.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    ''' <summary>
    ''' Hover handling for the last panel; the image choice follows the same height-38 rule as the
    ''' other panels.
    ''' </summary>
    Private Sub PanelIxvador3CXServer_MouseEnter(sender As Object, e As EventArgs) Handles PanelIxvador3CXServer.MouseEnter, lblStatus8.MouseEnter, pboxStatus8.MouseEnter, lblIxvador3CXServer.MouseEnter, btnIxvador3CXServer.MouseEnter, lblError8.MouseEnter, LinkLabel8.MouseEnter
        If PanelIxvador3CXServer.Height = 38 Then
            PanelIxvador3CXServer.BackgroundImage = My.Resources.smbgfill
            PanelIxvador3CXServer.BackgroundImageLayout = ImageLayout.Stretch
        Else
            PanelIxvador3CXServer.BackgroundImage = My.Resources.bgfill
            PanelIxvador3CXServer.BackgroundImageLayout = ImageLayout.Stretch
        End If
    End Sub
    Private Sub PanelIxvador3CXServer_MouseLeave(sender As Object, e As EventArgs) Handles PanelIxvador3CXServer.MouseLeave, lblStatus8.MouseLeave, lblError8.MouseLeave, LinkLabel8.MouseLeave
        PanelIxvador3CXServer.BackgroundImage = Nothing
    End Sub


    '---------------------------------------------------------------------------
    Private Sub pboxRefresh_Click(sender As Object, e As EventArgs) Handles pboxRefresh.Click
        ' objThread is a form-level field, so it can hold a thread with another name. The name
        ' check means only an earlier "Check System" run is aborted before a new one starts.
        If objThread.IsAlive = True And objThread.Name = "Check System" Then
            objThread.Abort()
        End If

        ' Subscribes OnActionComplete to eventActionComplete on every click, then starts the
        ' check. The worker thread runs CheckSystem and signals completion through that event.
        AddHandler eventActionComplete, AddressOf OnActionComplete

        ' The refreshing indicator is shown before the thread starts, so it is visible for the
        ' whole run. The thread gets the same name that the abort check above looks for.
        pboxRefreshing.Visible = True
        objThread = New Thread(AddressOf CheckSystem)
        objThread.Name = "Check System"
        objThread.Start()
    End Sub
    ''' <summary>
    ''' Hover highlight for the refresh button. The leave handler below removes it by setting the
    ''' background to Nothing.
    ''' </summary>
    Private Sub pboxRefresh_MouseEnter(sender As Object, e As EventArgs) Handles pboxRefresh.MouseEnter
        pboxRefresh.BackgroundImage = My.Resources.buttonbg
        pboxRefresh.BackgroundImageLayout = ImageLayout.Stretch
    End Sub
    Private Sub pboxRefresh_MouseLeave(sender As Object, e As EventArgs) Handles pboxRefresh.MouseLeave
        pboxRefresh.BackgroundImage = Nothing
    End Sub

    Private Sub pboxConfig_Click(sender As Object, e As EventArgs) Handles pboxConfig.Click
        ' The connection string is passed to the SystemConfig dialog before ShowDialog, which
        ' blocks until the dialog closes. The dialog therefore already has it when it loads or
        ' saves settings.
        SystemConfig.ConnectionString = strConnect

        SystemConfig.ShowDialog()

        ' The restart happens only when the dialog reports a saved configuration. In that case the
        ' custom service name becomes the current one and StartService is called for it. A new
        ' copy of the program is then launched and this form closes, so the new settings are read
        ' from scratch.
        If SystemConfig.IsConfigSave = True Then
            MessageBox.Show("priroRel and ixvadorSRSServiceMonitor needs to restart and load the new settings...", "priroRel - Configuration Saved", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            strCurrentServiceName = strCustomServiceName
            StartService(strCurrentServiceName, True, False)
            ' The path is built from the executable's folder, not the current working directory,
            ' so starting the app with a different working directory does not change which
            ' priroRel.exe is launched.
            Process.Start(Application.StartupPath & "\priroRel.exe")
            Me.Close()
        End If
    End Sub
    Private Sub pboxConfig_MouseEnter(sender As Object, e As EventArgs) Handles pboxConfig.MouseEnter
        pboxConfig.BackgroundImage = My.Resources.buttonbg
        pboxConfig.BackgroundImageLayout = ImageLayout.Stretch
    End Sub
    Private Sub pboxConfig_MouseLeave(sender As Object, e As EventArgs) Handles pboxConfig.MouseLeave
        pboxConfig.BackgroundImage = Nothing
    End Sub

    ''' <summary>
    ''' A click on the background panel only clears the current selection; no panel is resized.
    ''' </summary>
    Private Sub Panel3_Click(sender As Object, e As EventArgs) Handles Panel3.Click
        ClearSelected()
    End Sub

    ''' <summary>
    ''' MyBase.OnClosing runs first so that Closing handlers see the form as it is. After that, the
    ''' shared settings reference is set to Nothing. The log-link handlers read TempFolder from this
    ''' same object.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        oGlobalSettings = Nothing
    End Sub

#Region "LinkLabels"
    Private Sub LinkLabel1_Click(sender As Object, e As EventArgs) Handles LinkLabel1.Click
        ' Each log link follows one pattern. It reads TempFolder from the global settings, checks
        ' the folder first and then the fixed log file name. It opens the file with Process.Start,
        ' which uses the shell's default program for .txt files.
        Dim strTempFolder As String = oGlobalSettings.TempFolder
        ' The folder is checked on its own so a missing TempFolder gets its own message, apart
        ' from the case where only the log file is missing.
        If System.IO.Directory.Exists(strTempFolder) Then
            ' The log path is TempFolder plus a fixed file name, e.g. a TempFolder of C:\Temp
            ' gives C:\Temp\dalvaRiaLog.txt.
            If System.IO.File.Exists(strTempFolder & "\dalvaRiaLog.txt") Then
                Process.Start(strTempFolder & "\dalvaRiaLog.txt")
            Else
                MessageBox.Show(strDalvaRiaServiceName & " log file does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            MessageBox.Show("System defined ""TempFolder"" does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub
    Private Sub LinkLabel2_Click(sender As Object, e As EventArgs) Handles LinkLabel2.Click
        Dim strTempFolder As String = oGlobalSettings.TempFolder
        If System.IO.Directory.Exists(strTempFolder) Then
            ' Same folder-then-file check, for the obnoTia log name.
            If System.IO.File.Exists(strTempFolder & "\obnoTiaLog.txt") Then
                Process.Start(strTempFolder & "\obnoTiaLog.txt")
            Else
                MessageBox.Show(strObnoTiaServiceName & " log file does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            MessageBox.Show("System defined ""TempFolder"" does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub
    Private Sub LinkLabel3_Click(sender As Object, e As EventArgs) Handles LinkLabel3.Click
        Dim strTempFolder As String = oGlobalSettings.TempFolder
        If System.IO.Directory.Exists(strTempFolder) Then
            If System.IO.File.Exists(strTempFolder & "\caldaLorLog.txt") Then
                Process.Start(strTempFolder & "\caldaLorLog.txt")
            Else
                MessageBox.Show(strCaldaLorServiceName & " log file does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            MessageBox.Show("System defined ""TempFolder"" does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Log link for the CRM mail-in service. The missing-file message uses the service-name field,
    ''' so the text names the service rather than the file.
    ''' </summary>
    Private Sub LinkLabel5_Click(sender As Object, e As EventArgs) Handles LinkLabel5.Click
        Dim strTempFolder As String = oGlobalSettings.TempFolder
        If System.IO.Directory.Exists(strTempFolder) Then
            If System.IO.File.Exists(strTempFolder & "\versaCRMMailInLog.txt") Then
                Process.Start(strTempFolder & "\versaCRMMailInLog.txt")
            Else
                MessageBox.Show(strVersaCRMMailInServiceName & " log file does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            MessageBox.Show("System defined ""TempFolder"" does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub
    Private Sub LinkLabel6_Click(sender As Object, e As EventArgs) Handles LinkLabel6.Click
        Dim strTempFolder As String = oGlobalSettings.TempFolder
        If System.IO.Directory.Exists(strTempFolder) Then
            If System.IO.File.Exists(strTempFolder & "\versaCRMMailOutLog.txt") Then
                Process.Start(strTempFolder & "\versaCRMMailOutLog.txt")
            Else
                MessageBox.Show(strVersaCRMMailOutServiceName & " log file does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            MessageBox.Show("System defined ""TempFolder"" does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' This link uses LinkClicked instead of Click, unlike the links above. It therefore fires only
    ''' when the link text itself is activated. Otherwise it follows the same folder-then-file
    ''' check.
    ''' </summary>
    Private Sub LinkLabel7_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel7.LinkClicked
        Dim strTempFolder As String = oGlobalSettings.TempFolder
        If System.IO.Directory.Exists(strTempFolder) Then
            If System.IO.File.Exists(strTempFolder & "\ixvadorAssetsAgentLog.txt") Then
                Process.Start(strTempFolder & "\ixvadorAssetsAgentLog.txt")
            Else
                MessageBox.Show(strVersaAssetsAgentServiceName & " log file does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            MessageBox.Show("System defined ""TempFolder"" does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Log link for the last panel. It also uses LinkClicked and opens its own fixed file name
    ''' inside TempFolder.
    ''' </summary>
    Private Sub LinkLabel8_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel8.LinkClicked
        Dim strTempFolder As String = oGlobalSettings.TempFolder
        If System.IO.Directory.Exists(strTempFolder) Then
            If System.IO.File.Exists(strTempFolder & "\ixvador3CXServerLog.txt") Then
                Process.Start(strTempFolder & "\ixvador3CXServerLog.txt")
            Else
                MessageBox.Show(strVersa3CXServerServiceName & " log file does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            MessageBox.Show("System defined ""TempFolder"" does not exists!", "priroRel View Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Shows a balloon tip from the tray icon with a 3000 ms timeout. Title, text and icon come
    ''' from the caller.
    ''' </summary>
    Private Sub ShowNotifyInfo(NotifyTitle As String, TextMessage As String, TooltipIcon As ToolTipIcon)
        NotifyIcon1.ShowBalloonTip(3000, NotifyTitle, TextMessage, TooltipIcon)
    End Sub
    ''' <summary>
    ''' The base OnResize runs first. Only the Minimized state is handled here.
    ''' </summary>
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        If Me.WindowState = FormWindowState.Minimized Then
            ' The position from before minimizing is stored so that the tray double-click can put
            ' the window back.
            ptsDefaultLocation = New Point(Me.Location.X, Me.Location.Y)
            ' The X value comes from the form's own DesktopBounds width, not the screen's. For
            ' example, a form 400 pixels wide is parked at X=300, Y=60 while it is hidden.
            Me.Location = New Point(Me.DesktopBounds.Width - 100, 60)
            ' Removing the taskbar button and hiding the form leaves the tray icon as the only way
            ' back. The balloon tells the user so, with a 1000 ms timeout.
            Me.ShowInTaskbar = False
            Me.Visible = False
            NotifyIcon1.ShowBalloonTip(1000, "priroRel", "priroRel is still running, just double click icon to open.", ToolTipIcon.Info)
        End If
    End Sub
    ''' <summary>
    ''' Restores the window in the reverse order of hiding. It first moves the window back to the
    ''' stored position, then shows the taskbar button and makes the form visible. Last, it sets the
    ''' state to Normal, so the window reappears at its old position rather than still minimized.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.Location = New Point(ptsDefaultLocation.X, ptsDefaultLocation.Y)
        Me.ShowInTaskbar = True
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
    End Sub

    ''' <summary>
    ''' Standard Windows Forms designer pattern. The form's components container is disposed only on
    ''' an explicit Dispose call, not during finalization.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Sits in a Finally block so the base Form releases its handle and controls even when
            ' disposing the components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
