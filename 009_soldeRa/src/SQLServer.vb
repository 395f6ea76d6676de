' Lists SQL Server instances that SMO can see and wraps each row of the returned DataTable in a
' ServerInstance. Each ServerInstance holds the name, server, instance and the clustered and local
' flags. The parameterless EnumerateServers forwards an empty computer name to the overload that
' does the work.
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Data.SqlClient
Imports System.Management

Public Class SQLServer

    ''' <summary>
    ''' Read/write holder for one enumerated instance; the constructor sets all five values at once.
    ''' </summary>
    Public Class ServerInstance
        Private m_name As String = ""
        Private m_server As String = ""
        Private m_instance As String = ""
        Private m_clustered As Boolean
        Private m_local As Boolean

        Public Sub New(ByVal name As String, ByVal server As String, ByVal instance As String, ByVal clustered As Boolean, ByVal local As Boolean)
            m_name = name
            m_server = server
            m_instance = instance
            m_clustered = clustered
            m_local = local
        End Sub

        Public Property Name() As String
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public Property Server() As String
            Get
                Return m_server
            End Get
            Set(ByVal value As String)
                m_server = value
            End Set
        End Property

        Public Property Instance() As String
            Get
                Return m_instance
            End Get
            Set(ByVal value As String)
                m_instance = value
            End Set
        End Property

        Public Property IsClustered() As Boolean
            Get
                Return m_clustered
            End Get
            Set(ByVal value As Boolean)
                m_clustered = value
            End Set
        End Property

        Public Property IsLocal() As Boolean
            Get
                Return m_local
            End Get
            Set(ByVal value As Boolean)
                m_local = value
            End Set
        End Property
    End Class

    Public Shared Function EnumerateServers() As ServerInstance()
        Return EnumerateServers("")
    End Function

    Public Shared Function EnumerateServers(ByVal computerName As String) As ServerInstance()
        Dim dt As DataTable = Nothing
        ' An empty name selects the SMO call without a computer argument; any other value limits
        ' the search to that computer.
        If computerName.Length = 0 Then
            dt = SmoApplication.EnumAvailableSqlServers()
        Else
            dt = SmoApplication.EnumAvailableSqlServers(computerName)
        End If
        ' An upper bound of Rows.Count - 1 yields an empty array, not Nothing, when no rows come
        ' back.
        Dim availableServers(dt.Rows.Count - 1) As ServerInstance
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim row As DataRow = dt.Rows(i)
            Dim name As String = row("Name").ToString()
            Dim server As String = row("Server").ToString()
            Dim instance As String = row("Instance").ToString()
            ' The flag columns pass through ToString and then CBool, which accepts the text True
            ' or False.
            Dim isclustered As Boolean = CBool(row("IsClustered").ToString())
            Dim islocal As Boolean = CBool(row("IsLocal").ToString())
            Dim theServer As New SQLServer.ServerInstance(name, server, instance, isclustered, islocal)
            availableServers(i) = theServer
        Next

        Return availableServers
    End Function
End Class
