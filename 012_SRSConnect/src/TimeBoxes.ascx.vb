Option Strict On
Option Explicit On
Imports System.Web.UI.WebControls
''' <summary>
''' Enters a time as hour text, minute text and an AM/PM list; the date part is always 1/1/1900.
''' </summary>
Public Class TimeBoxes
    Inherits System.Web.UI.UserControl
    Private _Enabled As Boolean

#Region "Time Properties"
    Public Property Time() As DateTime
        Get
            Return BuildTime()
        End Get
        Set(ByVal Value As DateTime)
            SetFormTime(Value)
        End Set
    End Property
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal Value As Boolean)
            Enable(Value)
            _Enabled = Value
        End Set
    End Property
#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    ''' <summary>
    ''' For example, "7", "5" and "PM" give 1/1/1900 7:05 PM. CDate throws if either box holds text
    ''' that is not a valid time part, such as an empty box.
    ''' </summary>
    Private Function BuildTime() As DateTime
        Dim DateStr As String

        DateStr = "1/1/1900 " & txtHH.Text & ":" & txtMM.Text & " " & dropAP.SelectedValue

        Return CDate(DateStr)
    End Function

    Public Function GetTimeString() As String
        Return txtHH.Text & ":" & txtMM.Text & " " & dropAP.SelectedValue
    End Function

    ''' <summary>
    ''' "hh" gives the 12-hour form, so 13:05 becomes "01" and "05" with PM at index 1; AM must stay
    ''' at index 0.
    ''' </summary>
    Public Sub SetFormTime(ByVal SetTime As DateTime)
        'Automatically creates the time object in text boxes
        'and drop list
        txtHH.Text = SetTime.ToString("hh")
        txtMM.Text = SetTime.ToString("mm")
        ' "tt" uses the current culture's designator, so only a culture whose designator is "PM"
        ' selects index 1.
        If Format(SetTime, "tt") = "PM" Then
            dropAP.SelectedIndex = 1
        Else
            dropAP.SelectedIndex = 0
        End If

    End Sub
    Private Sub Enable(ByVal State As Boolean)
        txtHH.Enabled = State
        txtMM.Enabled = State
        dropAP.Enabled = State
    End Sub
    Public Sub SetAP(ByVal AP As String)
        If AP = "PM" Then
            dropAP.SelectedValue = "PM"
        Else
            dropAP.SelectedValue = "AM"
        End If
    End Sub

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

End Class
