' Holds five settable values for one action: two integer IDs and three watcher flags, with no
' logic beyond plain get and set.
Option Explicit On
Option Strict On

Public Class WatcherActions
    Private _intActionID As Integer
    Private _intTemplateID As Integer
    Private _blnWatchers As Boolean
    Private _blnPrimaryIsWatcher As Boolean
    Private _blnSecondaryIsWatcher As Boolean
    Public Property ActionID() As Integer
        Get
            Return _intActionID
        End Get
        Set(value As Integer)
            _intActionID = value
        End Set
    End Property
    Public Property TemplateID() As Integer
        Get
            Return _intTemplateID
        End Get
        Set(value As Integer)
            _intTemplateID = value
        End Set
    End Property
    ''' <summary>
    ''' Watchers is stored separately from PrimaryIsWatcher and SecondaryIsWatcher, and the class
    ''' does not keep them consistent, so any combination of the three flags can be set.
    ''' </summary>
    Public Property Watchers() As Boolean
        Get
            Return _blnWatchers
        End Get
        Set(value As Boolean)
            _blnWatchers = value
        End Set
    End Property
    Public Property PrimaryIsWatcher() As Boolean
        Get
            Return _blnPrimaryIsWatcher
        End Get
        Set(value As Boolean)
            _blnPrimaryIsWatcher = value
        End Set
    End Property
    Public Property SecondaryIsWatcher() As Boolean
        Get
            Return _blnSecondaryIsWatcher
        End Get
        Set(value As Boolean)
            _blnSecondaryIsWatcher = value
        End Set
    End Property

    ''' <summary>
    ''' Every value starts at 0 or False, the same as the field defaults, so a new instance names no
    ''' action or template and no watchers until a caller sets them.
    ''' </summary>
    Public Sub New()
        Me.ActionID = 0
        Me.TemplateID = 0
        Me.Watchers = False
        Me.PrimaryIsWatcher = False
        Me.SecondaryIsWatcher = False
    End Sub
End Class
