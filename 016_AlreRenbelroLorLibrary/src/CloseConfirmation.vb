' Looks up the close-confirmation subject and message stored for one queue in
' tbl_CloseConfirmation. A caller sets ConnectionString and QueueID, then calls
' SetCloseConfirmation. That method reads rather than writes: it loads Subject and Message from
' the matching row and reports whether a row was found.
Imports System
Imports System.Data ' ADO data functionality
Imports System.Data.SqlClient ' SQL database functionality
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

'
' CloseConfirmation class
Public Class CloseConfirmation
    Private _strConnectionString As String
    ''' <summary>
    ''' Used as the only filter of the lookup, so it must be set before SetCloseConfirmation is
    ''' called.
    ''' </summary>
    Private _intQueueID As Integer
    Private _strSubject As String
    Private _strMessage As String

    ' 
    ' CloseConfirmation class properties
    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property QueueID() As Integer
        Get
            Return _intQueueID
        End Get
        Set(ByVal Value As Integer)
            _intQueueID = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _strSubject
        End Get
        Set(ByVal Value As String)
            _strSubject = Value
        End Set
    End Property

    Public Property Message() As String
        Get
            Return _strMessage
        End Get
        Set(ByVal Value As String)
            _strMessage = Value
        End Set
    End Property

    '
    ' SetCloseConfirmation class method
    Public Function SetCloseConfirmation() As Boolean
        ' Returns True and fills Subject and Message when a row exists for QueueID. Otherwise it
        ' returns False, and both properties keep whatever they held before the call.
        Dim objSQLqry As New SqlDatabase(_strConnectionString)
        Dim objResult As System.Data.SqlClient.SqlDataReader
        Dim blnCloseConfirmation As Boolean = False
        Dim intCount As Integer
        Dim sqlCommand As String = ""

        ' Select the confirmation for this queue
        sqlCommand = "SELECT QueueID, Subject, Message " & _
                    "From tbl_CloseConfirmation " & _
                    "Where QueueID = " & _intQueueID.ToString()
        objResult = objSQLqry.ExecuteReader(CommandType.Text, sqlCommand)
        intCount = 0
        ' Only the first matching row is read. A NULL subject or message becomes an empty string,
        ' so callers see "" rather than DBNull.
        If objResult.Read Then
            blnCloseConfirmation = True
            intCount = intCount + 1
            '-- Check for DB Nulls and load local variable if not
            If Not IsDBNull(objResult.Item("Subject")) Then
                _strSubject = objResult.Item("Subject")
            Else
                _strSubject = ""
            End If
            If Not IsDBNull(objResult.Item("Message")) Then
                _strMessage = objResult.Item("Message")
            Else
                _strMessage = ""
            End If
        End If
        ' The reader is closed on both the found and not-found paths, before the flag is returned.
        objResult.Close()
        objResult = Nothing

        Return blnCloseConfirmation
    End Function
End Class
