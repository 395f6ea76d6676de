Imports System.Reflection
Imports System.Threading

''' <summary>
''' Starts soldeRa.exe as its own program (its Main, My.Application, frmMain as the main form) in an
''' application domain based on a copy of its folder, and acts on its windows as a user would:
''' typing into boxes and clicking. Every action runs on the program's UI thread. One program serves
''' the whole test run, since Windows Forms starts once per process.
''' </summary>
Public Class AppDriver
    Inherits MarshalByRefObject

    Private Shared _driver As AppDriver
    Private _main As Form
    Private _program As Thread

    Public Shared Function Start(appDir As String) As AppDriver
        If _driver IsNot Nothing Then Return _driver
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(appDir)
        For Each f In Directory.GetFiles(bin).Where(Function(x) Not Path.GetFileName(x).StartsWith("soldeRa.Tests") AndAlso Not File.Exists(Path.Combine(appDir, Path.GetFileName(x))))
            File.Copy(f, Path.Combine(appDir, Path.GetFileName(f)), True)
        Next
        Dim domain = AppDomain.CreateDomain("soldeRa", Nothing, New AppDomainSetup With {.ApplicationBase = appDir, .ConfigurationFile = Path.Combine(appDir, "soldeRa.exe.config")})
        _driver = CType(domain.CreateInstanceFromAndUnwrap(Path.Combine(bin, "soldeRa.Tests.dll"), GetType(AppDriver).FullName), AppDriver)
        _driver.Run(Path.Combine(appDir, "soldeRa.exe"))
        Return _driver
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Private Sub Run(exe As String)
        _program = New Thread(Sub() AppDomain.CurrentDomain.ExecuteAssembly(exe)) With {.IsBackground = True}
        _program.SetApartmentState(ApartmentState.STA)
        _program.Start()
        ' The disclaimer comes first, from frmMain's constructor.
        Wait(Function() OpenForm("Disclaimer") IsNot Nothing, "the disclaimer")
        Click("btnAccept")
        Wait(Function()
                 _main = OpenForm("frmMain")
                 Return _main IsNot Nothing AndAlso _main.Visible
             End Function, "frmMain")
    End Sub

    ''' <summary>Closes the program with its close box and waits for it to end.</summary>
    Public Sub Quit()
        Click("pboxClose")
        _program.Join(30000)
    End Sub

    Private Shared Function OpenForm(name As String) As Form
        SyncLock GetType(Application)
            Return Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Name = name AndAlso f.IsHandleCreated)
        End SyncLock
    End Function

    ''' <summary>The control of that name on the newest open window that has one.</summary>
    Private Shared Function Find(name As String) As Control
        Dim forms = Application.OpenForms.Cast(Of Form)().Reverse().ToList()
        For Each f In forms
            Dim found = f.Controls.Find(name, True)
            If found.Length > 0 Then Return found(0)
        Next
        Throw New ArgumentException("No control " & name)
    End Function

    Private Shared Function OnUi(Of T)(name As String, action As Func(Of Control, T)) As T
        Dim c = Find(name)
        Return CType(c.Invoke(New Func(Of T)(Function() action(c))), T)
    End Function

    Public Sub Type(name As String, text As String)
        OnUi(name, Function(c)
                       c.Text = text
                       Return True
                   End Function)
    End Sub

    Public Sub Check(name As String, value As Boolean)
        OnUi(name, Function(c)
                       If TypeOf c Is RadioButton Then CType(c, RadioButton).Checked = value Else CType(c, CheckBox).Checked = value
                       Return True
                   End Function)
    End Sub

    ''' <summary>A click on a button, label or picture. Returns when its handler has run, or when
    ''' the handler has opened another window.</summary>
    Public Sub Click(name As String)
        Dim c = Find(name)
        Dim windows = Application.OpenForms.Count
        Dim done = c.BeginInvoke(New MethodInvoker(Sub()
                                                       If TypeOf c Is Button Then
                                                           CType(c, Button).PerformClick()
                                                       Else
                                                           GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty})
                                                       End If
                                                   End Sub))
        Wait(Function() done.IsCompleted OrElse Application.OpenForms.Count > windows, "the end of the click on " & name)
    End Sub

    ''' <summary>A double click on a grid cell with the display's own pointer (xdotool), as the
    ''' user's mouse makes it. Returns when the handler has opened another window.</summary>
    Public Sub DoubleClickCell(grid As String, row As Integer, column As Integer)
        Dim g = CType(Find(grid), DataGridView)
        Dim at = CType(g.Invoke(New Func(Of Drawing.Point)(Function()
                                                                Dim r = g.GetCellDisplayRectangle(column, row, False)
                                                                Return g.PointToScreen(New Drawing.Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
                                                            End Function)), Drawing.Point)
        Dim windows = Application.OpenForms.Count
        Process.Start("xdotool", "mousemove --sync " & at.X & " " & at.Y & " click --repeat 2 --delay 100 1").WaitForExit()
        Wait(Function() Application.OpenForms.Count > windows, "the window the double click opens")
    End Sub

    Private _textChangedOffItsThread As Boolean

    ''' <summary>From now on notes whether the control's text is changed from a thread other than
    ''' its own (see TextChangedOffItsThread).</summary>
    Public Sub WatchTextThread(name As String)
        Dim c = Find(name)
        AddHandler c.TextChanged, Sub() If c.InvokeRequired Then _textChangedOffItsThread = True
    End Sub

    Public ReadOnly Property TextChangedOffItsThread As Boolean
        Get
            Return _textChangedOffItsThread
        End Get
    End Property

    Public Function Text(name As String) As String
        Return OnUi(name, Function(c) c.Text)
    End Function

    Public Function Visible(name As String) As Boolean
        Return OnUi(name, Function(c) c.Visible)
    End Function

    Public Function Enabled(name As String) As Boolean
        Return OnUi(name, Function(c) c.Enabled)
    End Function

    Public Sub WaitEnabled(name As String)
        Wait(Function() Enabled(name), name & " enabled")
    End Sub

    Public Function Cell(grid As String, row As Integer, column As Integer) As String
        Return OnUi(grid, Function(c) CStr(CType(c, DataGridView).Rows(row).Cells(column).Value))
    End Function

    Public Function RowCount(grid As String) As Integer
        Return OnUi(grid, Function(c) CType(c, DataGridView).Rows.Count)
    End Function

    Public Sub SetCell(grid As String, row As Integer, column As Integer, value As String)
        OnUi(grid, Function(c)
                       CType(c, DataGridView).Rows(row).Cells(column).Value = value
                       Return True
                   End Function)
    End Sub

    ''' <summary>Waits for a window of that name and returns its title.</summary>
    Public Function WaitForm(name As String) As String
        Dim f As Form = Nothing
        Wait(Function()
                 f = OpenForm(name)
                 Return f IsNot Nothing AndAlso f.Visible
             End Function, "window " & name)
        Return CStr(f.Invoke(New Func(Of String)(Function() f.Text)))
    End Function

    ''' <summary>Closes the newest window of that name, as its close box does.</summary>
    Public Sub CloseForm(name As String)
        Dim f = OpenForm(name)
        f.Invoke(New MethodInvoker(Sub() f.Close()))
    End Sub

    ''' <summary>Waits for a message box, closes it as its OK button does and returns its text.</summary>
    Public Function DismissMessage() As String
        Dim box As Form = Nothing
        Wait(Function()
                 box = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible)
                 Return box IsNot Nothing
             End Function, "message box")
        Dim message = CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box))
        box.Invoke(New MethodInvoker(Sub() box.Close()))
        Return message
    End Function

    ''' <summary>Waits until the control's text holds the given text and returns the whole text.</summary>
    Public Function WaitText(name As String, part As String, Optional seconds As Integer = 60) As String
        Dim value As String = ""
        Wait(Function()
                 value = Text(name)
                 Return value.Contains(part)
             End Function, part & " in " & name, seconds)
        Return value
    End Function

    Private Shared Sub Wait(done As Func(Of Boolean), what As String, Optional seconds As Integer = 60)
        Dim until = DateTime.Now.AddSeconds(seconds)
        Do
            Try
                If done() Then Exit Sub
            Catch ex As ArgumentException
            End Try
            Thread.Sleep(50)
        Loop While DateTime.Now < until
        Throw New TimeoutException("No " & what & " after " & seconds & " s")
    End Sub
End Class
