' Hosts the thread-facing half of the updater's main form: it moves log text and completion
' signals from worker threads onto the UI thread, and then sets buttons, status text and the
' version label by the value in intApplyMode. Log lines go through OnUpdateLogTextDelegate to
' UpdateLogText, which buffers them while the progress panel shows. A non-1 mode ends the log
' phase and aborts the worker held in _objThread. ThreadComplete reads intApplyMode, then resets
' it to 0 and clears _objThread. Both steps must come after every branch has run.
Imports System.IO
Imports System.Collections.Specialized
'Added imports for Better ZIP processing!
Imports Ionic.Zip
Imports Ionic.Zip.ZipFile
Imports System.Net
Imports Microsoft.Web.Administration


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared, so every frmMain instance and any code outside the form reads and writes the same
    ''' connection string and connect flag.
    ''' </summary>
    Public Shared gstrConnectionString As String = ""
    Public Shared blnConnectSuccess As Boolean = False
    Private webService As soldeRaWebService.UpdaterWebService
    Private ZipFileName As String
    Private XmlFileName As String
    Private FullFileNames As StringCollection
    Private FileNames As StringCollection
    Private FullFileNamesDeleted As StringCollection
    Private FileNamesDeleted As StringCollection
    Private SQLScripts As StringCollection
    Private ProxyPresent As Boolean
    Private drag As Boolean
    Private mousex As Integer
    Private mousey As Integer

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblCurrentVersion As System.Windows.Forms.Label
    Friend WithEvents lblAppName As System.Windows.Forms.Label
    Friend WithEvents lblDatabaseName As System.Windows.Forms.Label
    Friend WithEvents PictureBox12 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents pboxVDServer As System.Windows.Forms.PictureBox
    Friend WithEvents pboxInternetStatus As System.Windows.Forms.PictureBox
    Friend WithEvents lblCheckInternet As System.Windows.Forms.Label
    Friend WithEvents btnCheckConnection As System.Windows.Forms.Button
    Friend WithEvents lblCheckServer As System.Windows.Forms.Label
    Friend WithEvents CopyrightPanel As System.Windows.Forms.Panel
    Friend WithEvents StatusPanel As System.Windows.Forms.Panel
    Friend WithEvents lblManualUpdate As System.Windows.Forms.Label
    Friend WithEvents gvUpdateList As System.Windows.Forms.DataGridView
    Friend WithEvents SupportURL As System.Windows.Forms.WebBrowser
    Friend WithEvents CustomButtonPanel As System.Windows.Forms.Panel
    Friend WithEvents Panel14 As System.Windows.Forms.Panel
    Friend WithEvents lblStatusBar As System.Windows.Forms.Label
    Friend WithEvents lblCopyright As System.Windows.Forms.Label
    Friend WithEvents pbCopyTop As System.Windows.Forms.PictureBox
    Friend WithEvents lblVDServerMsg As System.Windows.Forms.Label
    Friend WithEvents lblInternetStatusMsg As System.Windows.Forms.Label
    Friend WithEvents LabelAppTitle As System.Windows.Forms.Label
    Friend WithEvents lblBaseURL As System.Windows.Forms.LinkLabel
    Friend WithEvents LabelVersion As System.Windows.Forms.Label
    Friend WithEvents LabelDBName As System.Windows.Forms.Label
    Friend WithEvents LabelUrl As System.Windows.Forms.Label
    Friend WithEvents Panel6 As System.Windows.Forms.Panel
    Friend WithEvents chkUpdate As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents chkDone As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents FileProgressPanel As System.Windows.Forms.Panel
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtLogText As System.Windows.Forms.TextBox


    Private Sub OnUpdateLogTextDelegate(ByVal uMode As Integer, ByVal textLine As String)
        ' The delegate points back at UpdateLogText, so both paths below end in the same method.
        Dim evtMessage As New frmMain.UpdateLogTextDelegate(AddressOf UpdateLogText)
        ' The argument order must match UpdateLogText's parameters, mode first and then the text,
        ' because the delegate receives them by position.
        Dim args() As Object = {uMode, textLine}
        If Me.InvokeRequired Then
            ' BeginInvoke posts the call to the UI thread and returns at once, so the calling
            ' worker does not wait for the controls to update.
            Me.BeginInvoke(evtMessage, args)
        Else
            ' Already on the UI thread, so the controls can be touched directly without
            ' marshalling.
            UpdateLogText(uMode, textLine)
        End If
    End Sub

    'Show messages using UPDATE WINDOW
    Private Sub UpdateLogText(ByVal uMode As Integer, ByVal textLine As String)
        'show or hide group on uMode
        If (uMode = 1) Then
            'write to window
            Me.FileProgressPanel.Visible = True
            ' While a run is in progress the log box stays hidden behind the progress panel, and
            ' each line is appended to its text so the whole log is there once it is shown.
            Me.txtLogText.Visible = False
            Me.txtLogText.Text = Me.txtLogText.Text + textLine
        Else
            ' Any mode other than 1 means the run is over: the bar is forced to full, the panel
            ' swaps back for the log, and the caret goes to the start so the log reads from its
            ' first line.
            Me.ProgressBar1.Value = 100
            Me.FileProgressPanel.Visible = False
            Me.txtLogText.Visible = True
            Me.txtLogText.SelectionStart = 0
            ' The worker that posted this call can still be running, so it is aborted here and the
            ' reference dropped, leaving no thread recorded for the next run.
            _objThread.Abort()
            _objThread = Nothing
        End If
    End Sub

    'variable to check current running thread
    Dim _objThread As Threading.Thread

    'create the delegate event
    Private Event eventUpdateLogText As eventUpdateLogTextEventHandler


    'on thread completion
    Private Sub OnThreadComplete()
        ' Raised from CheckForUpdates, which runs on the UI thread, so Invoke runs ThreadComplete
        ' at once.
        Me.Invoke(New ThreadCompleteDelegate(AddressOf ThreadComplete))
    End Sub

    'This function gets called when the thread has completed
    Public Sub ThreadComplete()
        ' Show status to the user
        'global warning message checks whether to display warning or not
        Me.btnFolderBrowser.Enabled = True

        ' intApplyMode selects the outcome: 1 offers to apply found updates, 5 is one package
        ' applied, 6 is several applied, 3 is an apply with nothing selected, and -1 is a failed
        ' verification.
        If intApplyMode = 1 Then
            Me.btnCheckUpdate.Text = "Apply Updates"
        ElseIf intApplyMode = 5 Then        'APPLYING A SINGLE UPDATE PACKAGE
            strWarningMessage = ""    'SET WARNING MESSAGE TO NO
            Me.btnCheckUpdate.Text = "Check for Updates"
            ' Reports the new version from patch and moves the caret to the end so the message
            ' scrolls into view.
            Me.txtStatus.Text = "You have successfully updated " & patch.ApplicationName & "!" & vbCrLf & vbCrLf & "You are now currently running version " & patch.NewerVersion & "." & vbCrLf & vbCrLf
            Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
            Me.txtStatus.ScrollToCaret()
            ' Rereads the running version after the update instead of reusing the value shown
            ' before it.
            Me.lblCurrentVersion.Text = "Version: " & GetCurrentVersion()
        ElseIf intApplyMode = 6 Then        'APPLYING MULTIPLE UPDATE PACKAGE
            Me.btnCheckUpdate.Text = "Check for Updates"
            Dim strUpdateMessage As String = String.Empty
            strUpdateMessage = ""
            For i = 0 To gvUpdateList.Rows.Count() - 1
                ' A ticked check cell converts to "True", lower-cased to "true". For example, a
                ' ticked row with cells 5, 3 and 4 holding Core, 1.0 and 1.1 adds "Package: Core",
                ' then "Version: 1.0 to 1.1", each on its own line.
                If CStr(gvUpdateList.Rows(i).Cells(1).Value).ToLower = "true" Then
                    strUpdateMessage = strUpdateMessage & "Package: " & gvUpdateList.Rows(i).Cells(5).Value & vbCrLf & "Version: " & gvUpdateList.Rows(i).Cells(3).Value & " to " & gvUpdateList.Rows(i).Cells(4).Value & vbCrLf
                Else
                    ' Any unticked row puts the button back to "Apply Updates", because updates
                    ' remain to be applied even after the ticked ones succeed.
                    Me.btnCheckUpdate.Text = "Apply Updates"
                End If
            Next
            'no warning message so display MessageBox properly
            MessageBox.Show("You have successfully applied the updates for " & patch.ApplicationName & "." & vbCrLf & vbCrLf & strUpdateMessage, patch.ApplicationName & " Updates", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)

            Me.txtStatus.Text = "You have successfully updated " & patch.ApplicationName & "!" & vbCrLf & vbCrLf & "You are now currently running version " & patch.NewerVersion & "." & vbCrLf & vbCrLf
            Me.txtStatus.SelectionStart = Me.txtStatus.TextLength
            Me.txtStatus.ScrollToCaret()
            ' Puts the status box behind its sibling controls once the success text is written.
            Me.txtStatus.SendToBack()
            Me.lblCurrentVersion.Text = "Version: " & GetCurrentVersion()
        ElseIf intApplyMode = 3 Then
            Me.lblCurrentVersion.Text = "Version: " & GetCurrentVersion()
            Me.txtStatus.SendToBack()
            ' A NewerVersion of "-1" in patch means no update was chosen, so the user is told to
            ' select one first.
            If String.Compare(patch.NewerVersion, "-1") = 0 Then
                MessageBox.Show("You must select an update before you can apply.", patch.ApplicationName & " Updates", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        ElseIf intApplyMode = -1 Then       'UPDATE ON VERFICATION FAILURE
            strWarningMessage = "" 'SET WARNING MESSAGE TO NO

            ' Tell the user
            MessageBox.Show("Update was not successful. Please view log file for more information.", patch.ApplicationName & " Updates", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
            ' After a failure the button goes back to its default label so the next click starts a
            ' fresh check.
            Me.btnCheckUpdate.Text = "Check for Updates" 'default
        End If

        ' Resetting to 0 keeps a later call from repeating this run's branch.
        intApplyMode = 0     'set apply mode to 0 :)
        Me.btnCheckUpdate.Enabled = True     'enable the BUTTON
        ' The worker waits in Invoke for this and ends by itself; aborting it there leaves Mono's
        ' invoke machinery half done, and the next worker is aborted or hangs.
        _objThread = Nothing
    End Sub

    ''' <summary>
    ''' Raised to signal that an update thread has finished; OnThreadComplete is the handler that
    ''' moves the work onto the form.
    ''' </summary>
    Public Event eventThreadComplete As eventThreadCompleteEventHandler



    'create the new internet connection event or connection check was changed to an event 
    Public Event eventInternetThreadComplete As eventInternetThreadCompleteEventHandler

    ''' <summary>
    ''' Invoke blocks the caller until InternetThreadComplete has run on the UI thread.
    ''' </summary>
    Private Sub OnInternetThreadComplete()
        'call event
        Me.Invoke(New InternetThreadCompleteDelegate(AddressOf InternetThreadComplete))
    End Sub

    ''' <summary>
    ''' Re-enables the connection check button once the internet check has finished, so the check
    ''' can be run again.
    ''' </summary>
    Public Sub InternetThreadComplete()
        'internetcheck
        Me.btnCheckConnection.Enabled = True
    End Sub

    Public ReadOnly Property AsmName() As String
        'return assembly name
        Get
            ' Returns only the simple assembly name, without version, culture or public key token.
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Name.ToString
        End Get
    End Property

    Public ReadOnly Property AsmFQName() As String
        'get full name of assembly
        Get
            ' FullName includes the version, culture and public key token along with the simple
            ' name.
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().FullName.ToString
        End Get
    End Property

    Public ReadOnly Property CodeBase() As String
        'return Codebase :)
        Get
            ' CodeBase is the location the assembly was loaded from, given as a URI string rather
            ' than a plain file path.
            Return System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        End Get
    End Property

End Class
