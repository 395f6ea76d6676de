Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data

''' <summary>
''' Holds the subject, message and a set of on/off settings for one queue. SetOpenConfirmation fills
''' them from tbl_OpenConfirmation, and ConnectionString and QueueID must be set before that call.
''' </summary>
Public Class OpenConfirmation

    Dim _strConnectionString As String
    Dim _intQueueID As Integer

    Dim _strSubject As String
    Dim _strMessage As String

    ''' <summary>
    ''' Each flag is read from the column of the same name; a NULL column gives False.
    ''' </summary>
    Dim _blnCallNumber As Boolean
    Dim _blnTimeLogged As Boolean
    Dim _blnHDOperator As Boolean
    Dim _blnProblem As Boolean
    Dim _blnDescription As Boolean
    Dim _blnHDQueue As Boolean
    Dim _blnHDSkillGroup As Boolean
    Dim _blnHDUser As Boolean
    Dim _blnPriority As Boolean

    Public Property ConnectionString As String
        Get
            Return _strConnectionString
        End Get
        Set(value As String)
            _strConnectionString = value
        End Set
    End Property

    Public Property QueueID As Integer
        Get
            Return _intQueueID
        End Get
        Set(value As Integer)
            _intQueueID = value
        End Set
    End Property

    Public Property Subject As String
        Get
            Return _strSubject
        End Get
        Set(value As String)
            _strSubject = value
        End Set
    End Property

    Public Property Message As String
        Get
            Return _strMessage
        End Get
        Set(value As String)
            _strMessage = value
        End Set
    End Property

    Public Property CallNumber As Boolean
        Get
            Return _blnCallNumber
        End Get
        Set(value As Boolean)
            _blnCallNumber = value
        End Set
    End Property

    Public Property TimeLogged As Boolean
        Get
            Return _blnTimeLogged
        End Get
        Set(value As Boolean)
            _blnTimeLogged = value
        End Set
    End Property

    Public Property HDOperator As Boolean
        Get
            Return _blnHDOperator
        End Get
        Set(value As Boolean)
            _blnHDOperator = value
        End Set
    End Property

    Public Property Problem As Boolean
        Get
            Return _blnProblem
        End Get
        Set(value As Boolean)
            _blnProblem = value
        End Set
    End Property

    Public Property Description As Boolean
        Get
            Return _blnDescription
        End Get
        Set(value As Boolean)
            _blnDescription = value
        End Set
    End Property

    Public Property HDQueue As Boolean
        Get
            Return _blnHDQueue
        End Get
        Set(value As Boolean)
            _blnHDQueue = value
        End Set
    End Property

    Public Property HDSkillGroup As Boolean
        Get
            Return _blnHDSkillGroup
        End Get
        Set(value As Boolean)
            _blnHDSkillGroup = value
        End Set
    End Property

    Public Property HDUser As Boolean
        Get
            Return _blnHDUser
        End Get
        Set(value As Boolean)
            _blnHDUser = value
        End Set
    End Property

    Public Property Priority As Boolean
        Get
            Return _blnPriority
        End Get
        Set(value As Boolean)
            _blnPriority = value
        End Set
    End Property


    ''' <summary>
    ''' Despite its name, this only reads: it loads the first tbl_OpenConfirmation row for the
    ''' QueueID property into the fields and returns True if such a row exists. When no row matches,
    ''' it returns False and every property keeps its earlier value, so an object reused for another
    ''' queue can still show the last queue's settings.
    ''' </summary>
    Public Function SetOpenConfirmation() As Boolean

        Dim objSQLDB As New SqlDatabase(_strConnectionString)
        Dim blnRecExists As Boolean = False
        Dim strSQL As String
        Dim dr As SqlClient.SqlDataReader
        Dim intCount As Integer

        ' QueueID is joined into the text as a number.
        strSQL = "SELECT * From tbl_OpenConfirmation Where QueueID = " & _intQueueID.ToString

        dr = objSQLDB.ExecuteReader(CommandType.Text, strSQL)

        intCount = 0
        ' Only the first matching row is used; further rows for the same queue are ignored.
        If dr.Read Then

            blnRecExists = True
            intCount += 1

            ' NULL text columns become empty strings, so Subject and Message are never Nothing
            ' after a successful load.
            If IsDBNull(dr("Subject")) = False Then
                _strSubject = dr("Subject")
            Else
                _strSubject = ""
            End If

            If IsDBNull(dr("Message")) = False Then
                _strMessage = dr("Message")
            Else
                _strMessage = ""
            End If

            ' The column value is converted to Boolean on assignment, so each flag column needs a
            ' value that converts, such as a bit.
            If IsDBNull(dr("CallNumber")) = False Then
                _blnCallNumber = dr("CallNumber")
            Else
                _blnCallNumber = False
            End If

            If IsDBNull(dr("TimeLogged")) = False Then
                _blnTimeLogged = dr("TimeLogged")
            Else
                _blnTimeLogged = False
            End If

            If IsDBNull(dr("HDOperator")) = False Then
                _blnHDOperator = dr("HDOperator")
            Else
                _blnHDOperator = False
            End If

            If IsDBNull(dr("Problem")) = False Then
                _blnProblem = dr("Problem")
            Else
                _blnProblem = False
            End If

            If IsDBNull(dr("Description")) = False Then
                _blnDescription = dr("Description")
            Else
                _blnDescription = False
            End If

            If IsDBNull(dr("HDQueue")) = False Then
                _blnHDQueue = dr("HDQueue")
            Else
                _blnHDQueue = False
            End If

            If IsDBNull(dr("HDSkillGroup")) = False Then
                _blnHDSkillGroup = dr("HDSkillGroup")
            Else
                _blnHDSkillGroup = False
            End If

            If IsDBNull(dr("HDUser")) = False Then
                _blnHDUser = dr("HDUser")
            Else
                _blnHDUser = False
            End If

            If IsDBNull(dr("Priority")) = False Then
                _blnPriority = dr("Priority")
            Else
                _blnPriority = False
            End If

        End If

        ' The reader is closed before returning, whether or not a row was read.
        dr.Close()
        dr = Nothing


        Return blnRecExists

    End Function


End Class
