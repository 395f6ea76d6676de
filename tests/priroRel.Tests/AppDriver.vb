Imports System.Reflection
Imports System.Threading

''' <summary>
''' Starts priroRel.exe as its own program (its Main, My.Application, SystemMonitor as the main
''' form) in an application domain based on a copy of its folder, and acts on its windows as a
''' user would. Controls are found by the name the form's code uses for them, so the Versa names
''' reach the panels they stand for. One program serves the whole test run.
''' </summary>
Public Class AppDriver
    Inherits MarshalByRefObject

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Private Shared _driver As AppDriver
    Private _main As Form

    <Runtime.InteropServices.DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(argc As Integer, argv As String()) As Integer
    End Function

    Public Shared Function Start(appDir As String) As AppDriver
        If _driver IsNot Nothing Then Return _driver
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        For Each f In Directory.GetFiles(bin).Where(Function(x) Not File.Exists(Path.Combine(appDir, Path.GetFileName(x))))
            File.Copy(f, Path.Combine(appDir, Path.GetFileName(f)))
        Next
        Dim domain = AppDomain.CreateDomain("priroRel", Nothing, New AppDomainSetup With {.ApplicationBase = appDir, .ConfigurationFile = Path.Combine(appDir, "priroRel.exe.config")})
        _driver = CType(domain.CreateInstanceFromAndUnwrap(Path.Combine(bin, "priroRel.Tests.dll"), GetType(AppDriver).FullName), AppDriver)
        _driver.Run(Path.Combine(appDir, "priroRel.exe"))
        Return _driver
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Private Sub Run(exe As String)
        ' The program finds its own file (and its config beside it) from the command line, as
        ' when it is started by itself.
        mono_runtime_set_main_args(1, {exe})
        Dim t As New Thread(Sub() AppDomain.CurrentDomain.ExecuteAssembly(exe)) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Wait(Function()
                 _main = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = "SystemMonitor" AndAlso f.IsHandleCreated)
                 Return _main IsNot Nothing
             End Function, "SystemMonitor")
    End Sub

    ''' <summary>A field of the main form, as text.</summary>
    Public Function Field(name As String) As String
        Dim f = _main.GetType().GetField(name, Flags)
        Dim v = If(TypeOf f.GetValue(_main) Is Threading.Thread, CObj(CType(f.GetValue(_main), Threading.Thread).IsAlive), f.GetValue(_main))
        Return If(v Is Nothing, Nothing, v.ToString())
    End Function

    ''' <summary>The control that the newest open window holds under that name: a member of the
    ''' form's class (as its code names it) or a control of that name.</summary>
    Private Function Find(name As String) As Control
        For Each f In Application.OpenForms.Cast(Of Form)().Reverse().ToList()
            Dim p = f.GetType().GetProperty(name, Flags)
            If p IsNot Nothing AndAlso TypeOf p.GetValue(f) Is Control Then Return CType(p.GetValue(f), Control)
            Dim found = f.Controls.Find(name, True)
            If found.Length > 0 Then Return found(0)
        Next
        Throw New ArgumentException("No control " & name)
    End Function

    ''' <summary>Runs the action on the program's main thread (the program makes some panels'
    ''' windows on its check thread, which does not answer afterwards).</summary>
    Private Function OnUi(Of T)(name As String, action As Func(Of Control, T)) As T
        Dim c = Find(name)
        Return CType(_main.Invoke(New Func(Of T)(Function() action(c))), T)
    End Function

    ''' <summary>Raises the event (Click, MouseEnter, MouseLeave, LinkClicked) on the control as
    ''' the user's action does. Returns when its handler has run or has opened another window.</summary>
    Public Sub Raise(name As String, eventName As String)
        Dim c = Find(name)
        Dim args As EventArgs = EventArgs.Empty
        If eventName = "LinkClicked" Then args = New LinkLabelLinkClickedEventArgs(Nothing)
        Dim method = c.GetType().GetMethods(Flags).First(Function(m) m.Name = "On" & eventName AndAlso m.GetParameters().Length = 1)
        Dim windows = Application.OpenForms.Count
        Dim done = _main.BeginInvoke(New MethodInvoker(Sub() method.Invoke(c, {args})))
        Wait(Function() done.IsCompleted OrElse Application.OpenForms.Count > windows, "the end of " & name & "." & eventName)
        If done.IsCompleted Then EndInvoke(done)
    End Sub

    Public Sub Click(name As String)
        Dim c = Find(name)
        If TypeOf c Is Button Then
            Dim windows = Application.OpenForms.Count
            Dim done = _main.BeginInvoke(New MethodInvoker(Sub() CType(c, Button).PerformClick()))
            Wait(Function() done.IsCompleted OrElse Application.OpenForms.Count > windows, "the end of " & name & ".Click")
            If done.IsCompleted Then EndInvoke(done)
        Else
            Raise(name, "Click")
        End If
    End Sub

    ''' <summary>Hands on what the handler threw, as the program's own error.</summary>
    Private Sub EndInvoke(done As IAsyncResult)
        Try
            _main.EndInvoke(done)
        Catch ex As TargetInvocationException
            Dim inner As Exception = ex
            While TypeOf inner Is TargetInvocationException AndAlso inner.InnerException IsNot Nothing
                inner = inner.InnerException
            End While
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(inner).Throw()
        End Try
    End Sub

    Public Sub Type(name As String, text As String)
        OnUi(name, Function(c)
                       c.Text = text
                       Return True
                   End Function)
    End Sub

    ''' <summary>A property of the control, as text (Nothing stays Nothing).</summary>
    Public Function Value(name As String, prop As String) As String
        Return OnUi(name, Function(c)
                              Dim v = c.GetType().GetProperty(prop).GetValue(c)
                              Return If(v Is Nothing, Nothing, v.ToString())
                          End Function)
    End Function

    Public Sub SetValue(name As String, prop As String, v As Object)
        OnUi(name, Function(c)
                       c.GetType().GetProperty(prop).SetValue(c, v)
                       Return True
                   End Function)
    End Sub

    ''' <summary>Minimises the main window as its minimise box does.</summary>
    Public Sub Minimise()
        _main.Invoke(New MethodInvoker(Sub() _main.WindowState = FormWindowState.Minimized))
    End Sub

    ''' <summary>Double-clicks the tray icon.</summary>
    Public Sub DoubleClickTray()
        Dim icon = _main.GetType().GetProperty("NotifyIcon1", Flags).GetValue(_main)
        Dim method = GetType(NotifyIcon).GetMethod("OnMouseDoubleClick", Flags)
        Wait(Function() _main.IsHandleCreated, "the hidden window's handle")
        _main.Invoke(New MethodInvoker(Sub() method.Invoke(icon, {New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})))
    End Sub

    Public Function MainVisible() As Boolean
        Return CBool(_main.Invoke(New Func(Of Boolean)(Function() _main.Visible)))
    End Function

    Public Function MainState() As String
        Return CStr(_main.Invoke(New Func(Of String)(Function() _main.WindowState.ToString() & " " & _main.ShowInTaskbar.ToString())))
    End Function

    ''' <summary>Waits for a message box or error window, closes it and returns its text.</summary>
    Public Function DismissMessage(Optional seconds As Integer = 60) As String
        Dim box As Form = Nothing
        Wait(Function()
                 box = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) (f.GetType().Name = "MessageBoxForm" OrElse TypeOf f Is ThreadExceptionDialog) AndAlso f.Visible)
                 Return box IsNot Nothing
             End Function, "message box", seconds)
        Dim message As String
        If TypeOf box Is ThreadExceptionDialog Then
            message = String.Join(vbLf, box.Controls.Cast(Of Control)().Select(Function(c) c.Text))
        Else
            message = CStr(box.GetType().GetField("msgbox_text", Flags).GetValue(box))
        End If
        box.Invoke(New MethodInvoker(Sub() box.Close()))
        Return message
    End Function

    Public Function IsOpen(formName As String) As Boolean
        Return Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Name = formName AndAlso f.Visible)
    End Function

    Public Function WaitText(name As String, part As String, Optional seconds As Integer = 60) As String
        Dim v As String = ""
        ' The check thread writes the labels from its own thread: they are read once it has ended.
        Wait(Function() Field("objThread") <> "True", "the end of the status check", seconds)
        Try
            Wait(Function()
                     v = Value(name, "Text")
                     Return v.Contains(part)
                 End Function, part & " in " & name, seconds)
        Catch ex As TimeoutException
            Throw New TimeoutException(ex.Message & " (it shows """ & v & """)")
        End Try
        Return v
    End Function

    Public Shared Sub Wait(done As Func(Of Boolean), what As String, Optional seconds As Integer = 60)
        Dim until = DateTime.Now.AddSeconds(seconds)
        Do
            Try
                If done() Then Exit Sub
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                ' Not there yet, or its window is being made anew.
            End Try
            Thread.Sleep(50)
        Loop While DateTime.Now < until
        Throw New TimeoutException("No " & what & " after " & seconds & " s")
    End Sub
End Class
