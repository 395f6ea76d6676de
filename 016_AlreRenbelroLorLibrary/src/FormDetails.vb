Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data

''' <summary>
''' Holds one form's settings and the ids of a single response. ConnectionString and FormID must be
''' set before any lookup method is called, because every query except GetNextInstanceID's is built
''' from those two fields.
''' </summary>
Public Class FormDetails

    Dim _strConnectionString As String
    Dim _intFormID As Integer

    Dim _strFormName As String
    Dim _strFormDescription As String

    Dim _intCreatedBy As Integer
    Dim _intUpdatedBy As Integer

    Dim _blnShowUsernameInResults As Boolean
    Dim _blnAllowMultipleResponses As Boolean
    Dim _blnPublish As Boolean

    Dim _intResponseID As Integer
    Dim _strResponseGUIDID As String
    Dim _intQuestionID As Integer
    Dim _intInstanceID As Integer

    Dim _strResponse As String

    ''' <summary>
    ''' Shared scratch field for query text; each method overwrites it, so after a call it holds
    ''' that call's query.
    ''' </summary>
    Dim strSQL As String

    Public Property ConnectionString As String
        Get
            Return _strConnectionString
        End Get
        Set(value As String)
            _strConnectionString = value
        End Set
    End Property

    Public Property FormID As Integer
        Get
            Return _intFormID
        End Get
        Set(value As Integer)
            _intFormID = value
        End Set
    End Property

    Public Property FormName As String
        Get
            Return _strFormName
        End Get
        Set(value As String)
            _strFormName = value
        End Set
    End Property

    Public Property FormDescription As String
        Get
            Return _strFormDescription
        End Get
        Set(value As String)
            _strFormDescription = value
        End Set
    End Property

    Public Property CreatedBy As Integer
        Get
            Return _intCreatedBy
        End Get
        Set(value As Integer)
            _intCreatedBy = value
        End Set
    End Property

    Public Property UpdatedBy As Integer
        Get
            Return _intUpdatedBy
        End Get
        Set(value As Integer)
            _intUpdatedBy = value
        End Set
    End Property

    Public Property ShowUsernameInResults As Boolean
        Get
            Return _blnShowUsernameInResults
        End Get
        Set(value As Boolean)
            _blnShowUsernameInResults = value
        End Set
    End Property

    Public Property AllowMultipleResponses As Boolean
        Get
            Return _blnAllowMultipleResponses
        End Get
        Set(value As Boolean)
            _blnAllowMultipleResponses = value
        End Set
    End Property

    Public Property Publish As Boolean
        Get
            Return _blnPublish
        End Get
        Set(value As Boolean)
            _blnPublish = value
        End Set
    End Property

    Public Property ResponseID As Integer
        Get
            Return _intResponseID
        End Get
        Set(value As Integer)
            _intResponseID = value
        End Set
    End Property

    Public Property ResponseGUIDID As String
        Get
            Return _strResponseGUIDID
        End Get
        Set(value As String)
            _strResponseGUIDID = value
        End Set
    End Property

    Public Property QuestionID As Integer
        Get
            Return _intQuestionID
        End Get
        Set(value As Integer)
            _intQuestionID = value
        End Set
    End Property

    Public Property InstanceID As Integer
        Get
            Return _intInstanceID
        End Get
        Set(value As Integer)
            _intInstanceID = value
        End Set
    End Property

    Public Property Response As String
        Get
            Return _strResponse
        End Get
        Set(value As String)
            _strResponse = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the tbl_VFCTForms row whose FormID equals the FormID property and returns True if one
    ''' exists. Only FormName and FormDescription are loaded here; the other properties, such as
    ''' Publish and AllowMultipleResponses, are left as they were. When no row is found, the
    ''' previous name and description also stay unchanged.
    ''' </summary>
    Public Function GetFormDetails() As Boolean

        Dim objSQLDB As New SqlDatabase(_strConnectionString)
        Dim dr As SqlClient.SqlDataReader

        strSQL = "Select * From tbl_VFCTForms Where FormID = " & _intFormID
        dr = objSQLDB.ExecuteReader(CommandType.Text, strSQL)

        ' Only the first row is read; any further matches are ignored.
        Dim blnFound As Boolean = dr.Read

        If blnFound Then

            ' NULL columns become empty strings, so after a successful lookup these two properties
            ' never hold Nothing.
            If IsDBNull(dr("FormName")) = False Then
                _strFormName = dr("FormName")
            Else
                _strFormName = ""
            End If

            If IsDBNull(dr("FormDescription")) = False Then
                _strFormDescription = dr("FormDescription")
            Else
                _strFormDescription = ""
            End If

        End If

        ' The reader is closed before returning, whether or not a row was found.
        dr.Close()
        dr = Nothing

        Return blnFound

    End Function

    ''' <summary>
    ''' The ResponseID and QuestionID parameters shadow the properties of the same name, so the
    ''' values passed in are used, not the properties. The form comes from the FormID property. An
    ''' InstanceID of 0 (the default) or below adds no instance filter, so the first matching row of
    ''' any instance is returned. The result is also stored in the Response property.
    ''' </summary>
    Public Function GetQuestionResponseByID(ByVal ResponseID As Integer, ByVal QuestionID As Integer, Optional InstanceID As Integer = 0) As String

        Dim objSQLDB As New SqlDatabase(_strConnectionString)
        Dim dr As SqlClient.SqlDataReader


        strSQL = "Select Response From tbl_VFCTResponses WHERE FormID = " & _intFormID & " AND QuestionID = " & QuestionID & " AND ResponseID = " & ResponseID

        If InstanceID > 0 Then
            strSQL = strSQL & " AND InstanceID = " & InstanceID
        End If

        dr = objSQLDB.ExecuteReader(CommandType.Text, strSQL)

        ' Reset before reading so that a missing row or a NULL Response gives "" rather than the
        ' value left by an earlier call.
        _strResponse = ""

        If dr.Read Then
            If IsDBNull(dr("Response")) = False Then
                _strResponse = dr("Response")
            End If
        End If

        dr.Close()
        dr = Nothing
        objSQLDB = Nothing

        Return _strResponse

    End Function

    ''' <summary>
    ''' Works like GetQuestionResponseByID but matches the ResponseGUID column instead of
    ''' ResponseID. The GUID goes in as a command parameter, while FormID, QuestionID and InstanceID
    ''' are still joined into the text.
    ''' </summary>
    Public Function GetQuestionResponseByGUID(ByVal ResponseGUID As String, ByVal QuestionID As Integer, Optional InstanceID As Integer = 0) As String

        Dim objSQLDB As New SqlDatabase(_strConnectionString)
        Dim dr As SqlClient.SqlDataReader
        Dim cmd As DbCommand


        strSQL = "Select Response From tbl_VFCTResponses WHERE FormID = " & _intFormID & " AND QuestionID = " & QuestionID & " AND ResponseGUID = @ResponseGUID"

        If InstanceID > 0 Then
            strSQL = strSQL & " AND InstanceID = " & InstanceID
        End If

        cmd = objSQLDB.GetSqlStringCommand(strSQL)
        ' A Nothing GUID is sent as an empty string, so the parameter always has a value.
        objSQLDB.AddInParameter(cmd, "@ResponseGUID", DbType.String, If(ResponseGUID, ""))

        dr = objSQLDB.ExecuteReader(cmd)

        ' Same reset as in the ID lookup; the result also ends up in the Response property.
        _strResponse = ""

        If dr.Read Then
            If IsDBNull(dr("Response")) = False Then
                _strResponse = dr("Response")
            End If
        End If

        dr.Close()
        dr = Nothing
        objSQLDB = Nothing

        Return _strResponse

    End Function

    ''' <summary>
    ''' Uses the intFormID argument, not the FormID property. It returns the highest InstanceID
    ''' recorded in tbl_VFCTFormStatus for that form plus one. For example, if the maximum is 4 the
    ''' result is 5. With no rows, MAX yields NULL, the default of 1 is kept, and 1 is returned.
    ''' </summary>
    Public Function GetNextInstanceID(ByVal intFormID As Integer) As Integer

        Dim intInstanceID As Integer = 1

        Dim objSQLDB As New SqlDatabase(_strConnectionString)
        Dim dr As SqlClient.SqlDataReader

        strSQL = "SELECT MAX(InstanceID) AS MaxInstance FROM tbl_VFCTFormStatus WHERE FormID = " & intFormID.ToString

        dr = objSQLDB.ExecuteReader(CommandType.Text, strSQL)

        If dr.Read Then

            If IsDBNull(dr("MaxInstance")) = False Then

                intInstanceID = dr("MaxInstance")
                intInstanceID += 1

            End If

        End If

        dr.Close()
        dr = Nothing

        Return intInstanceID

    End Function

End Class
