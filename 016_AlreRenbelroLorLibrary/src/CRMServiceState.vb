' Loads the single service-state row, the one with RecID 1, into two timestamps and two restart
' flags that callers read through the properties. ConnectionString must be set before
' GetServiceState, the only method that touches the database. The setters change only the
' in-memory values and write nothing back to the table.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

Public Class CRMServiceState

    '******************************************************************
    '* This object stores the state of CRMServiceState table in the   *
    '* database                                                       *
    '******************************************************************

    Private strConnectionString As String

    ''' <summary>
    ''' Mail-out and mail-in timestamps; a NULL column loads as DateTime.MinValue because Nothing is
    ''' the default for DateTime.
    ''' </summary>
    Private datVersaCRMMailOut As DateTime
    Private datVersaCRMMailIn As DateTime
    ''' <summary>
    ''' Restart flags read from their matching columns; a NULL column loads as False.
    ''' </summary>
    Private blnVersaCRMMailOutRestart As Boolean
    Private blnVersaCRMMailInRestart As Boolean

#Region "Properties"

    Public Property ConnectionString() As String
        Get
            Return Me.strConnectionString
        End Get
        Set(ByVal value As String)
            Me.strConnectionString = value
        End Set
    End Property

    Public Property VersaCRMMailOut() As DateTime
        Get
            Return Me.datVersaCRMMailOut
        End Get
        Set(ByVal value As DateTime)
            Me.datVersaCRMMailOut = value
        End Set
    End Property

    Public Property versaCRMMailIn() As DateTime
        Get
            Return Me.datVersaCRMMailIn
        End Get
        Set(ByVal value As DateTime)
            Me.datVersaCRMMailIn = value
        End Set
    End Property

    Public Property VersaCRMMailOutRestart() As Boolean
        Get
            Return Me.blnVersaCRMMailOutRestart
        End Get
        Set(ByVal value As Boolean)
            Me.blnVersaCRMMailOutRestart = value
        End Set
    End Property

    Public Property versaCRMMailInRestart() As Boolean
        Get
            Return Me.blnVersaCRMMailInRestart
        End Get
        Set(ByVal value As Boolean)
            Me.blnVersaCRMMailInRestart = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Overwrites all four fields when the row exists, and leaves them unchanged when no row has
    ''' RecID 1. It returns True in both cases, so the result does not show whether a row was found;
    ''' database errors propagate to the caller.
    ''' </summary>
    Public Function GetServiceState() As Boolean

        Dim strSQL As String = "SELECT VersaCRMMailIn, VersaCRMMailOut, VersaCRMMailInRestart, VersaCRMMailOutRestart FROM " _
        & "tbl_VCRMServiceState WHERE RecID = 1"
        '  Create Reader for data fill
        Dim dbReader As SqlDataReader = CType(New SqlDatabase(strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        ' Finally closes the reader even when a conversion throws, which releases the connection
        ' the reader holds.
        Try
        '  Read data from database
        If dbReader.Read Then
            ' No Error trapping as I cannot see a record with no mailin/out time being valid - we need a restart and a report
            If Not IsDBNull(dbReader.Item("VersaCRMMailIn")) Then Me.datVersaCRMMailIn = CDate(dbReader.Item("VersaCRMMailIn")) Else Me.datVersaCRMMailIn = Nothing
            If Not IsDBNull(dbReader.Item("VersaCRMMailOut")) Then Me.datVersaCRMMailOut = CDate(dbReader.Item("VersaCRMMailOut")) Else Me.datVersaCRMMailOut = Nothing
            If Not IsDBNull(dbReader.Item("VersaCRMMailInRestart")) Then Me.blnVersaCRMMailInRestart = CBool(dbReader.Item("VersaCRMMailInRestart")) Else Me.blnVersaCRMMailInRestart = False
            If Not IsDBNull(dbReader.Item("VersaCRMMailOutRestart")) Then Me.blnVersaCRMMailOutRestart = CBool(dbReader.Item("VersaCRMMailOutRestart")) Else Me.blnVersaCRMMailOutRestart = False
        End If
        Finally
        '  Close reader and retrun status
        dbReader.Close()
        dbReader = Nothing
        End Try

        Return True

    End Function

End Class
