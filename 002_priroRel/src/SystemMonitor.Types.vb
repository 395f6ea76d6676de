' Holds part of the SystemMonitor form: label and button control pairs, a nested record describing
' one service as four strings, and two parameterless delegate types. The nested class only stores
' values and does no lookup of its own.
Option Explicit On
Imports System.Drawing.Drawing2D
Imports System.Management
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports priroRel.Common
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Web.Administration
Imports System.Configuration.ConfigurationManager

Partial Public Class SystemMonitor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each label pairs with a button of the same suffix; WithEvents lets Handles clauses in this
    ''' class attach to their events.
    ''' </summary>
    Friend WithEvents lblIxvadorAssetsAgent As System.Windows.Forms.Label
    Friend WithEvents btnIxvadorAssetsAgent As System.Windows.Forms.Button
    Friend WithEvents lblIxvador3CXServer As System.Windows.Forms.Label
    Friend WithEvents btnIxvador3CXServer As System.Windows.Forms.Button

#Region "###Structure Declarations###"

    'Configuration of the services and processes to be collected
    Public Class ixvadorServices
        ''' <summary>
        ''' Backing fields start as String.Empty, so reading a property before any Set returns an
        ''' empty string rather than Nothing.
        ''' </summary>
        Private _strName As String = String.Empty
        Private _strDisplayName As String = String.Empty
        Private _strStartupType As String = String.Empty
        Private _strServiceState As String = String.Empty

        ''' <summary>
        ''' Setters store the value as given, with no validation or trimming; assigning Nothing
        ''' leaves the property Nothing.
        ''' </summary>
        Public Property Name() As String
            Get
                Return _strName
            End Get
            Set(ByVal value As String)
                _strName = value
            End Set
        End Property

        Public Property DisplayName() As String
            Get
                Return _strDisplayName
            End Get
            Set(ByVal value As String)
                _strDisplayName = value
            End Set
        End Property

        Public Property StartupType() As String
            Get
                Return _strStartupType
            End Get
            Set(ByVal value As String)
                _strStartupType = value
            End Set
        End Property

        ''' <summary>
        ''' Startup type and state are free-form strings; nothing here limits them to particular
        ''' values.
        ''' </summary>
        Public Property ServiceState() As String
            Get
                Return _strServiceState
            End Get
            Set(ByVal value As String)
                _strServiceState = value
            End Set
        End Property
    End Class

#End Region

#Region "### Event Declarations ###"

    ''' <summary>
    ''' Both delegate types take no arguments and return nothing, so any Sub with an empty parameter
    ''' list can be bound to either.
    ''' </summary>
    Public Delegate Sub ActionCompleteDelegate()
    Public Delegate Sub eventActionCompleteEventHandler()

#End Region

End Class
