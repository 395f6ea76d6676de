Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System
Imports System.ComponentModel

''' <summary>
''' User control whose ControlID is read through the ModuleSettings record its host assigns, so
''' ModuleConfiguration must be set before ControlID is read, or the read fails on a null reference.
''' </summary>
Public Class ModuleControl
    Inherits UserControl

    Private _moduleConfiguration As ModuleSettings
    Private _controlID As Integer = 0
    Private _settings As Hashtable

    ''' <summary>
    ''' Browsable(False) and DesignerSerializationVisibility.Hidden keep these runtime-only
    ''' properties out of the property grid and out of designer-generated code.
    ''' </summary>
    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property ControlID() As Integer
        Get
            Return _moduleConfiguration.ControlID
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property ModuleConfiguration() As ModuleSettings
        Get
            Return _moduleConfiguration
        End Get
        Set(ByVal Value As ModuleSettings)
            _moduleConfiguration = Value
        End Set
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Settings() As Hashtable
        Get
            Return _settings
        End Get

    End Property

    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        MyBase.Render(output)
    End Sub

End Class
''' <summary>
''' Plain record of one module's identity, path, names and properties, made sortable by ControlOrder
''' so that a Sort call on a list of these puts them in ascending order.
''' </summary>
Public Class ModuleSettings
    Implements IComparable
    Public ControlID As Integer
    Public ControlOrder As Integer
    Public ControlPath As String
    Public DefaultName As String
    Public CustomName As String
    Public Properties As String

    ''' <summary>
    ''' Ranks by ControlOrder: orders 3 against 5 give -1, and Nothing ranks below every instance; a
    ''' value that is not a ModuleSettings fails at the CType cast.
    ''' </summary>
    Protected Overridable Function CompareTo(ByVal value As Object) As Integer
        ' simple int compare
        Const before As Integer = -1
        Const after As Integer = 1
        Const equal As Integer = 0

        If (value Is Nothing) Then
            Return after
        End If

        Dim compareOrder As Integer = CType(value, ModuleSettings).ControlOrder

        If (Me.ControlOrder = compareOrder) Then
            Return equal
        End If

        If (Me.ControlOrder < compareOrder) Then
            Return before
        End If

        If (Me.ControlOrder > compareOrder) Then
            Return after
        End If

        Return equal
    End Function 'CompareTo
#Region "IComparable Members"

    ''' <summary>
    ''' Explicit interface implementation that forwards to the Protected Overridable CompareTo, so a
    ''' subclass can change the sort order without re-implementing IComparable.
    ''' </summary>
    Private Function IComparable_CompareTo(ByVal value As Object) As Integer Implements IComparable.CompareTo

        Return Me.CompareTo(value)

    End Function 'IComparable.CompareTo

#End Region

End Class
