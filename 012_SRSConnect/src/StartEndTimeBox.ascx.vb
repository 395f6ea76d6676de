' Wraps a start-time and an end-time child control as one user control, passing StartTime and
' EndTime straight through to each child's Time property. Enabled, SetStartPM and SetEndPM
' likewise forward to both children or to one of them. Label layout is held in a field and applied
' only in Page_Load through LocateLabels, so Location must be set before the Load event to affect
' the render. MinStartTime and MaxEndTime keep their values in ViewState so they survive
' postbacks.
Option Strict On
Option Explicit On
Imports System.Web.UI.WebControls
Public Class StartEndTimeBox
    Inherits System.Web.UI.UserControl

    Private _Enabled As Boolean
    ''' <summary>
    ''' Starts at 0, which matches neither enum member, so until Location is set LocateLabels treats
    ''' it like Inline.
    ''' </summary>
    Private _LabelLocation As LabelLocation

#Region "Time Properties"
    Public Property StartTime() As DateTime
        Get
            Return tBoxStartTime.Time()
        End Get
        Set(ByVal Value As DateTime)
            tBoxStartTime.Time() = Value
        End Set
    End Property
    Public Property EndTime() As DateTime
        Get
            Return tBoxEndTime.Time()
        End Get
        Set(ByVal Value As DateTime)
            tBoxEndTime.Time() = Value
        End Set
    End Property
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal Value As Boolean)
            Enable(Value)
            ' The children are switched before the field is stored, and the getter reports only
            ' the last value assigned, not the children's current state.
            _Enabled = Value
        End Set
    End Property
    Public Property Location() As StartEndTimeBox.LabelLocation
        Get
            Return _LabelLocation
        End Get
        Set(ByVal Value As StartEndTimeBox.LabelLocation)
            _LabelLocation = Value
        End Set
    End Property

    Public Property MinStartTime() As DateTime
        Get
            Dim obj As Object
            obj = ViewState("MinStartTime")
            If obj Is Nothing Then
                ' Returned when ViewState holds no value: midnight on 1/1/1900.
                Return CDate("1/1/1900 0:00 AM")
            End If
            Return CDate(obj)
        End Get
        Set(ByVal Value As DateTime)
            ViewState("MinStartTime") = Value
        End Set
    End Property
    Public Property MaxEndTime() As DateTime
        Get
            Dim obj As Object
            obj = ViewState("MaxEndTime")
            If obj Is Nothing Then
                ' Returned when nothing is stored: 11:59 PM on the same fixed date as the
                ' MinStartTime default.
                Return CDate("1/1/1900 11:59 PM")
            End If
            Return CDate(obj)
        End Get
        Set(ByVal Value As DateTime)
            ViewState("MaxEndTime") = Value
        End Set
    End Property

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LocateLabels()
    End Sub
    Private Sub Enable(ByVal State As Boolean)
        tBoxStartTime.Enabled = State
        tBoxEndTime.Enabled = State
    End Sub
    ''' <summary>
    ''' Above shows the label row and hides the per-box labels; any other value, including the unset
    ''' 0, does the reverse.
    ''' </summary>
    Private Sub LocateLabels()
        If _LabelLocation = StartEndTimeBox.LabelLocation.Above Then
            trLabelsTop.Visible = True
            lblHStart.Visible = False
            lblHEnd.Visible = False
        Else
            trLabelsTop.Visible = False
            lblHStart.Visible = True
            lblHEnd.Visible = True
        End If
    End Sub

    Public Sub SetStartPM()
        tBoxStartTime.SetAP("PM")
    End Sub
    Public Sub SetEndPM()
        tBoxEndTime.SetAP("PM")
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
    Public Enum LabelLocation
        Above = 1
        Inline = 2
    End Enum
End Class
