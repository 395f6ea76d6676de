' Reads the one status row of tbl_ServiceState (RecID = 1) into memory. The row holds a timestamp
' for each of DalvaRia, ObnoTia, CaldaLor, VersaSRSReplication and VersaSRSServiceMonitor, plus
' restart flags for the first four. Set ConnectionString, call GetServiceState, then read the
' properties. The setters change only the in-memory copy, because nothing here writes to the
' table.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

Public Class ServiceState

    ''' <summary>
    ''' GetServiceState builds its SqlDatabase from this field, so it must be set before that call.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' These timestamps become DateTime.MinValue when their column is null. That is also their
    ''' value on a fresh object.
    ''' </summary>
    Private datDalvaRia As DateTime
    Private datObnoTia As DateTime
    Private datCaldaLor As DateTime
    Private datVersaSRSReplication As DateTime
    Private datVersaSRSServiceMonitor As DateTime
    ''' <summary>
    ''' These restart flags become False when their column is null. VersaSRSServiceMonitor has a
    ''' timestamp but no restart flag.
    ''' </summary>
    Private blnDalvaRiaRestart As Boolean
    Private blnObnoTiaRestart As Boolean
    Private blnCaldaLorRestart As Boolean
    Private blnVersaSRSReplicationRestart As Boolean

    Public Sub New()

    End Sub

    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property

    Public Property DalvaRia() As DateTime
        Get
            Return datDalvaRia
        End Get
        Set(ByVal Value As DateTime)
            datDalvaRia = Value
        End Set
    End Property

    Public Property ObnoTia() As DateTime
        Get
            Return datObnoTia
        End Get
        Set(ByVal Value As DateTime)
            datObnoTia = Value
        End Set
    End Property

    Public Property CaldaLor() As DateTime
        Get
            Return datCaldaLor
        End Get
        Set(ByVal Value As DateTime)
            datCaldaLor = Value
        End Set
    End Property

    Public Property VersaSRSReplication() As DateTime
        Get
            Return datVersaSRSReplication
        End Get
        Set(ByVal Value As DateTime)
            datVersaSRSReplication = Value
        End Set
    End Property

    Public Property VersaSRSServiceMonitor() As DateTime
        Get
            Return datVersaSRSServiceMonitor
        End Get
        Set(ByVal Value As DateTime)
            datVersaSRSServiceMonitor = Value
        End Set
    End Property

    Public Property DalvaRiaRestart() As Boolean
        Get
            Return blnDalvaRiaRestart
        End Get
        Set(ByVal Value As Boolean)
            blnDalvaRiaRestart = Value
        End Set
    End Property

    Public Property ObnoTiaRestart() As Boolean
        Get
            Return blnObnoTiaRestart
        End Get
        Set(ByVal Value As Boolean)
            blnObnoTiaRestart = Value
        End Set
    End Property

    Public Property CaldaLorRestart() As Boolean
        Get
            Return blnCaldaLorRestart
        End Get
        Set(ByVal Value As Boolean)
            blnCaldaLorRestart = Value
        End Set
    End Property

    Public Property VersaSRSReplicationRestart() As Boolean
        Get
            Return blnVersaSRSReplicationRestart
        End Get
        Set(ByVal Value As Boolean)
            blnVersaSRSReplicationRestart = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True whenever the query runs without throwing, including when no RecID = 1 row
    ''' exists. In that case every field keeps its earlier value, which on a fresh object is
    ''' DateTime.MinValue or False, so the result does not show whether the row was found.
    ''' </summary>
    Public Function GetServiceState() As Boolean

        Dim db As New SqlDatabase(strConnectionString)
        Dim strSQL As String

        ' The RecID is fixed at 1, so every call reads the same row. Columns are fetched by name
        ' below, so their order in the SELECT does not matter, but each name must appear here.
        strSQL = "SELECT ObnoTia, DalvaRia, CaldaLor, VersaSRSReplication, VersaSRSServiceMonitor, ObnoTiaRestart, DalvaRiaRestart, CaldaLorRestart, VersaSRSReplicationRestart FROM tbl_ServiceState WHERE RecID = 1"
        Dim dr As SqlDataReader = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        ' At most one row is expected, and only the first is read.
        If dr.Read() Then

            ' IsDBNull is tested first because CDate and CBool raise InvalidCastException on
            ' DBNull.
            If Not IsDBNull(dr("DalvaRia")) Then
                datDalvaRia = CDate(dr("DalvaRia"))
            Else
                datDalvaRia = DateTime.MinValue
            End If

            If Not IsDBNull(dr("ObnoTia")) Then
                datObnoTia = CDate(dr("ObnoTia"))
            Else
                datObnoTia = DateTime.MinValue
            End If

            If Not IsDBNull(dr("CaldaLor")) Then
                datCaldaLor = CDate(dr("CaldaLor"))
            Else
                datCaldaLor = DateTime.MinValue
            End If

            If Not IsDBNull(dr("VersaSRSReplication")) Then
                datVersaSRSReplication = CDate(dr("VersaSRSReplication"))
            Else
                datVersaSRSReplication = DateTime.MinValue
            End If

            If Not IsDBNull(dr("VersaSRSServiceMonitor")) Then
                datVersaSRSServiceMonitor = CDate(dr("VersaSRSServiceMonitor"))
            Else
                datVersaSRSServiceMonitor = DateTime.MinValue
            End If

            If Not IsDBNull(dr("DalvaRiaRestart")) Then
                blnDalvaRiaRestart = CBool(dr("DalvaRiaRestart"))
            Else
                blnDalvaRiaRestart = False
            End If

            If Not IsDBNull(dr("ObnoTiaRestart")) Then
                blnObnoTiaRestart = CBool(dr("ObnoTiaRestart"))
            Else
                blnObnoTiaRestart = False
            End If

            If Not IsDBNull(dr("CaldaLorRestart")) Then
                blnCaldaLorRestart = CBool(dr("CaldaLorRestart"))
            Else
                blnCaldaLorRestart = False
            End If

            If Not IsDBNull(dr("VersaSRSReplicationRestart")) Then
                blnVersaSRSReplicationRestart = CBool(dr("VersaSRSReplicationRestart"))
            Else
                blnVersaSRSReplicationRestart = False
            End If

        End If

        ' The reader is closed before returning, so the connection it holds is released.
        dr.Close()
        dr = Nothing

        Return True

    End Function

End Class
