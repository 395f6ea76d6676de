' Shows the text of a log file or a notes string in a form, loading it on a worker thread so the
' form stays responsive. Load hides the text box, links the private event to a marshalling handler
' and starts ParseFile on a new thread. ParseFile raises mode 1 events carrying text and then one
' mode 2 event; OnUpdateLogTextDelegate moves each onto the UI thread, where UpdateLogText appends
' the text or reveals the result. Set Title, IsLog, DebugLogFileName and Notes before the form
' loads, because Load and the worker read them.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading

Public Class ViewLog

    Private _strDebugLogFileName As String
    Private _strTitle As String = String.Empty
    ''' <summary>
    ''' True reads the file named by DebugLogFileName; False shows Notes instead.
    ''' </summary>
    Private _blnIsLog As Boolean = True
    Private _strNotes As String = String.Empty
    Private _thread As Thread


    Public Property DebugLogFileName() As String
        Get
            Return _strDebugLogFileName
        End Get
        Set(value As String)
            _strDebugLogFileName = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return _strTitle
        End Get
        Set(value As String)
            _strTitle = value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _strNotes
        End Get
        Set(value As String)
            _strNotes = value
        End Set
    End Property

    Public Property IsLog() As Boolean
        Get
            Return _blnIsLog
        End Get
        Set(value As Boolean)
            _blnIsLog = value
        End Set
    End Property

    ''' <summary>
    ''' Runs on the worker thread when the event fires. BeginInvoke queues the update without making
    ''' the worker wait for the UI thread.
    ''' </summary>
    Private Sub OnUpdateLogTextDelegate(ByVal uMode As Integer, ByVal textLine As String)
        Dim d As New UpdateLogTextDelegate(AddressOf UpdateLogText)
        Dim args As Object() = New Object() {uMode, textLine}

        If InvokeRequired Then
            BeginInvoke(d, args)
        Else
            UpdateLogText(uMode, textLine)
        End If
    End Sub

    ''' <summary>
    ''' Mode 1 appends textLine, and any other mode finishes. For a file with lines "a" and "b", two
    ''' mode 1 calls append "a" and "b", each followed by CRLF, and a mode 2 call then shows the
    ''' box.
    ''' </summary>
    Private Sub UpdateLogText(ByVal uMode As Integer, ByVal textLine As String)
        If uMode = 1 Then
            TextBox1.Text += textLine
        Else
            ProgressBar1.Value = 100
            TextBox1.Visible = True
            Panel1.Visible = False
            ' Puts the caret at the start of the text, so the view opens at the first line.
            TextBox1.SelectionStart = 0
        End If
    End Sub

    Private Event eventUpdateLogText(ByVal uMode As Integer, ByVal textLine As String)
    Private Delegate Sub UpdateLogTextDelegate(ByVal uMode As Integer, ByVal textLine As String)

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Written only by the worker; each value is also passed in the event.
    ''' </summary>
    Private strLogText As String = String.Empty

    Private Sub ViewLog_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' An empty Title keeps the caption set in the designer.
        If _strTitle <> "" Then Text = _strTitle
        Try
            ' Stays hidden until the mode 2 update shows it.
            TextBox1.Visible = False

            ' eventUpdateLogTextEventHandler is the delegate type that VB declares for the event.
            AddHandler eventUpdateLogText, New eventUpdateLogTextEventHandler(AddressOf OnUpdateLogTextDelegate)
            _thread = New Thread(AddressOf Me.ParseFile)
            _thread.Start()
        Catch ex As Exception
        End Try


    End Sub

    Private Sub ParseFile()

        If _blnIsLog Then
            'Debugging logs
            Dim objReader As StreamReader = Nothing
            Try
                objReader = File.OpenText(_strDebugLogFileName)
                ' Peek returns -1 at the end of the stream, which ends the loop.
                While objReader.Peek() >= 0
                    ' ReadLine strips the line ending, so CRLF is added back to keep lines apart
                    ' when appended.
                    strLogText = objReader.ReadLine() + vbCrLf
                    RaiseEvent eventUpdateLogText(1, strLogText)
                End While
            Catch ex As Exception
            Finally
                ' Runs in Finally, so the file is closed even when reading throws.
                If objReader IsNot Nothing Then objReader.Close()
            End Try
        Else
            'Notes
            RaiseEvent eventUpdateLogText(1, _strNotes)
        End If
        ' Raised in both branches, after reading ends or fails, so the display always finishes.
        RaiseEvent eventUpdateLogText(2, "")

    End Sub

    ''' <summary>
    ''' Runs the base closing first, then stops the worker only if it is still running.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
        MyBase.OnClosing(e)
        If Not IsNothing(_thread) Then
            If _thread.IsAlive Then
                _thread.Abort()
            End If
        End If
    End Sub

End Class
