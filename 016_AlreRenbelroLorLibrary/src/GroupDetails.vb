' Holds one group's name, description and status and fills them from the tbl_Groups row whose
' GroupID matches. A caller sets ConnectionString and GroupID, then calls SetGroupDetails. That
' call reads the first matching row into the fields and returns True only when a row was found.
' When no row is found, the fields keep whatever values they had before.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

#Region " Reference Classes "

#Region " GroupDetails "
Public Class GroupDetails

    ' local variables
    Dim _strConnectionString As String
    ''' <summary>
    ''' This is the only key SetGroupDetails uses, so it must be set before that call.
    ''' </summary>
    Dim _intGroupID As Integer
    Dim _strGroupName As String
    Dim _strGroupDesc As String
    Dim _blnGroupStatus As Boolean

    ' properties

    Public Property ConnectionString() As String
        Get
            ConnectionString = _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property GroupID() As Integer
        Get
            GroupID = _intGroupID
        End Get
        Set(ByVal Value As Integer)
            _intGroupID = Value
        End Set
    End Property

    Public Property GroupName() As String
        Get
            GroupName = _strGroupName
        End Get
        Set(ByVal Value As String)
            _strGroupName = Value
        End Set
    End Property

    Public Property GroupDesc() As String
        Get
            GroupDesc = _strGroupDesc
        End Get
        Set(ByVal Value As String)
            _strGroupDesc = Value
        End Set
    End Property

    Public Property GroupStatus() As Boolean
        Get
            GroupStatus = _blnGroupStatus
        End Get
        Set(ByVal Value As Boolean)
            _blnGroupStatus = Value
        End Set
    End Property

    ' retrieves details for a given group.
    ' returns = true if successful.
    Public Function SetGroupDetails() As Boolean

        Dim db As SqlDatabase = New SqlDatabase(_strConnectionString)
        Dim SQL As String
        Dim dr As SqlDataReader
        Dim blnSuccess As Boolean = False

        ' The integer is formatted straight into the text, so GroupID 7 produces "...Where GroupID
        ' = 7".
        SQL = "SELECT * From tbl_Groups Where GroupID = " & _intGroupID.ToString
        dr = db.ExecuteReader(CommandType.Text, SQL)
        ' Only the first row is read. With no match the method returns False and leaves name,
        ' description and status untouched.
        If dr.Read Then
            blnSuccess = True
            ' VB string concatenation treats DBNull as an empty string, so a NULL column becomes
            ' "" rather than raising an error.
            _strGroupName = "" & dr.Item("GroupName")
            _strGroupDesc = "" & dr.Item("GroupDesc")
            ' A NULL status is read as False, so an unset status counts as inactive.
            If Not IsDBNull(dr.Item("GroupStatus")) Then
                _blnGroupStatus = CType(dr.Item("GroupStatus"), Boolean)
            Else
                _blnGroupStatus = False
            End If
        End If
        ' The reader is closed on both the found and not-found paths before the result is
        ' returned.
        dr.Close()
        dr = Nothing
        Return blnSuccess

    End Function

End Class
#End Region

#End Region
