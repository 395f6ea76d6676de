' Holds one security profile from tbl_SecurityProfiles, made up of a name, a description and seven
' permission flags, and moves it between memory and SQL Server. Get_UserSecurityProfile looks up
' which profile a user has in a queue via tbl_QueueUsers, stores that ID in SecProfileID, and then
' calls Get_Profile to fill the remaining fields. Set_Profile writes the seven flags back for the
' current SecProfileID. BConv turns each flag into the 1 or 0 literal embedded in the UPDATE text.
' ConnectionString, and SecProfileID or the user and queue IDs, must be set before the database
' calls, since each statement embeds them as text.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

Public Class SecurityProfile

    ''' <summary>
    ''' Every database method here creates its own SqlDatabase from this field, so it must be set
    ''' before any of them is called.
    ''' </summary>
    Private strConnectionString As String

    ''' <summary>
    ''' This shared key is written by Get_UserSecurityProfile and read by Get_Profile and
    ''' Set_Profile. Changing it between a load and a save makes the save target a different row.
    ''' </summary>
    Private _intSecProfileID As Int32

    Private _strProfileName As String
    Private _strProfileDesc As String
    ''' <summary>
    ''' Get_Profile sets each of these flags to False when its column is null.
    ''' </summary>
    Private _blnManageKnowledgeBase As Boolean
    Private _blnManageHotNews As Boolean
    Private _blnManageEvents As Boolean
    Private _blnManageCalls As Boolean
    Private _blnManageProblems As Boolean
    Private _blnManageChangeRequests As Boolean
    Private _blnUnlockCalls As Boolean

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

    Public Property SecProfileID() As Int32
        Get
            Return _intSecProfileID
        End Get
        Set(ByVal Value As Int32)
            _intSecProfileID = Value
        End Set
    End Property

    Public Property ProfileName() As String
        Get
            Return _strProfileName
        End Get
        Set(ByVal Value As String)
            _strProfileName = Value
        End Set
    End Property

    Public Property ProfileDesc() As String
        Get
            Return _strProfileDesc
        End Get
        Set(ByVal Value As String)
            _strProfileDesc = Value
        End Set
    End Property

    Public Property ManageKnowledgeBase() As Boolean
        Get
            Return _blnManageKnowledgeBase
        End Get
        Set(ByVal Value As Boolean)
            _blnManageKnowledgeBase = Value
        End Set
    End Property

    Public Property ManageHotNews() As Boolean
        Get
            Return _blnManageHotNews
        End Get
        Set(ByVal Value As Boolean)
            _blnManageHotNews = Value
        End Set
    End Property

    Public Property ManageEvents() As Boolean
        Get
            Return _blnManageEvents
        End Get
        Set(ByVal Value As Boolean)
            _blnManageEvents = Value
        End Set
    End Property

    Public Property ManageCalls() As Boolean
        Get
            Return _blnManageCalls
        End Get
        Set(ByVal Value As Boolean)
            _blnManageCalls = Value
        End Set
    End Property

    Public Property ManageProblems() As Boolean
        Get
            Return _blnManageProblems
        End Get
        Set(ByVal Value As Boolean)
            _blnManageProblems = Value
        End Set
    End Property

    Public Property ManageChangeRequests() As Boolean
        Get
            Return _blnManageChangeRequests
        End Get
        Set(ByVal Value As Boolean)
            _blnManageChangeRequests = Value
        End Set
    End Property

    Public Property UnlockCalls() As Boolean
        Get
            Return _blnUnlockCalls
        End Get
        Set(ByVal Value As Boolean)
            _blnUnlockCalls = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns "1" for True and "0" for False, the literal form a bit column takes in SQL text. For
    ''' example, BConv(True) &amp; ", " yields "1, ".
    ''' </summary>
    Public Function BConv(ByVal blnValue As Boolean) As String

        Dim strValue As String = ""

        If blnValue Then
            strValue = "1"
        Else
            strValue = "0"
        End If

        Return strValue

    End Function

    ''' <summary>
    ''' Writes only the seven permission flags, so ProfileName and ProfileDesc are never updated
    ''' here. Returns True whenever ExecuteNonQuery completes without an exception, even if no row
    ''' has this SecProfileID and nothing changed.
    ''' </summary>
    Public Function Set_Profile() As Boolean

        Dim strSQL As String = String.Empty
        Dim db As New SqlDatabase(strConnectionString)

        ' With ManageKnowledgeBase True, the other flags False and SecProfileID 3, the text reads
        ' "UPDATE tbl_SecurityProfiles SET ManageKnowledgeBase = 1, ManageHotNews = 0, ...
        ' ManageChangeRequests = 0 WHERE SecProfileID = 3".
        strSQL = "UPDATE tbl_SecurityProfiles SET " _
                & "ManageKnowledgeBase = " & BConv(_blnManageKnowledgeBase) & ", " _
                & "ManageHotNews = " & BConv(_blnManageHotNews) & ", " _
                & "ManageEvents = " & BConv(_blnManageEvents) & ", " _
                & "UnlockCalls = " & BConv(_blnUnlockCalls) & ", " _
                & "ManageCalls = " & BConv(_blnManageCalls) & ", " _
                & "ManageProblems = " & BConv(_blnManageProblems) & ", " _
                & "ManageChangeRequests = " & BConv(_blnManageChangeRequests) & " " _
                & "WHERE SecProfileID = " & _intSecProfileID.ToString

        db.ExecuteNonQuery(CommandType.Text, strSQL)
        db = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Resolves the profile a user holds in one queue. If the user and queue pair has no
    ''' tbl_QueueUsers row, it returns False and changes no field. Otherwise it stores the profile
    ''' ID, loads the profile and returns True.
    ''' </summary>
    Public Function Get_UserSecurityProfile(ByVal intUserID As Int32, ByVal intQueueID As Int32) As Boolean

        Dim blnFlag As Boolean = False
        Dim strSQL As String = String.Empty
        Dim db As New SqlDatabase(strConnectionString)

        strSQL = "SELECT SecProfileID FROM tbl_QueueUsers WHERE QueueID = " & intQueueID.ToString _
                & " AND UserID = " & intUserID.ToString

        Dim dr As SqlDataReader = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        ' Only the first matching row counts, so a user listed twice in the same queue gets the
        ' first profile the query returns.
        If dr.Read() Then
            blnFlag = True
            _intSecProfileID = CInt(dr("SecProfileID"))
        End If

        ' The reader is closed before Get_Profile runs its own query.
        dr.Close()
        dr = Nothing

        ' The profile is loaded only after a successful lookup. Get_Profile's return value is not
        ' used here.
        If blnFlag Then
            Get_Profile()
        End If

        Return blnFlag

    End Function

    ''' <summary>
    ''' Loads the name, description and flags for the current SecProfileID. It returns True whether
    ''' or not a row matched, and when none matches the fields keep their previous values, so the
    ''' result cannot reveal a missing profile.
    ''' </summary>
    Public Function Get_Profile() As Boolean

        Dim intRecordCount As Int32 = 0
        Dim strSQL As String = String.Empty
        Dim db As New SqlDatabase(strConnectionString)

        strSQL = "SELECT tbl_SecurityProfiles.ProfileName, " _
                & "tbl_SecurityProfiles.ProfileDesc, " _
                & "tbl_SecurityProfiles.ManageKnowledgeBase, " _
                & "tbl_SecurityProfiles.ManageHotNews, " _
                & "tbl_SecurityProfiles.ManageEvents, " _
                & "tbl_SecurityProfiles.ManageCalls, " _
                & "tbl_SecurityProfiles.ManageProblems, " _
                & "tbl_SecurityProfiles.ManageChangeRequests, " _
                & "tbl_SecurityProfiles.UnlockCalls " _
                & "FROM tbl_SecurityProfiles " _
                & "WHERE SecProfileID = " & _intSecProfileID.ToString

        Dim dr As SqlDataReader = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        intRecordCount = 0

        If dr.Read() Then

            intRecordCount += 1

            ' CStr cannot convert DBNull, hence the check first. Null text is stored as "".
            If Not IsDBNull(dr("ProfileName")) Then
                _strProfileName = CStr(dr("ProfileName"))
            Else
                _strProfileName = ""
            End If

            If Not IsDBNull(dr("ProfileDesc")) Then
                _strProfileDesc = CStr(dr("ProfileDesc"))
            Else
                _strProfileDesc = ""
            End If

            ' A null flag becomes False, the same value a stored 0 gives.
            If Not IsDBNull(dr("ManageKnowledgeBase")) Then
                _blnManageKnowledgeBase = CBool(dr("ManageKnowledgeBase"))
            Else
                _blnManageKnowledgeBase = False
            End If

            If Not IsDBNull(dr("ManageHotNews")) Then
                _blnManageHotNews = CBool(dr("ManageHotNews"))
            Else
                _blnManageHotNews = False
            End If

            If Not IsDBNull(dr("ManageEvents")) Then
                _blnManageEvents = CBool(dr("ManageEvents"))
            Else
                _blnManageEvents = False
            End If

            If Not IsDBNull(dr("ManageCalls")) Then
                _blnManageCalls = CBool(dr("ManageCalls"))
            Else
                _blnManageCalls = False
            End If

            If Not IsDBNull(dr("ManageProblems")) Then
                _blnManageProblems = CBool(dr("ManageProblems"))
            Else
                _blnManageProblems = False
            End If

            If Not IsDBNull(dr("ManageChangeRequests")) Then
                _blnManageChangeRequests = CBool(dr("ManageChangeRequests"))
            Else
                _blnManageChangeRequests = False
            End If

            If Not IsDBNull(dr("UnlockCalls")) Then
                _blnUnlockCalls = CBool(dr("UnlockCalls"))
            Else
                _blnUnlockCalls = False
            End If

        End If

        ' The reader is closed before returning, so its connection is released.
        dr.Close()
        dr = Nothing

        Return True

    End Function

End Class
