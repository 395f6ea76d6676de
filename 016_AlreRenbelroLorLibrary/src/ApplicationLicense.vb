Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' The suite's licence: a licence key holds only when the activation service generates an
''' activation key for it, which names the number of portals and the licensed modules as
''' "portals;module,module,...". Without a valid key no module is licensed.
''' </summary>
Public Class ApplicationLicense

    Private _intMaxPortals As Integer = 0
    Private _colModules As New List(Of Integer)

    Public Property ConnectionString As String

    Public ReadOnly Property MaxPortals() As Integer
        Get
            Return _intMaxPortals
        End Get
    End Property

    ''' <summary>
    ''' Checks strLicenseKey, or the key stored in tbl_SystemSettings when it is empty. Returns
    ''' True only when the activation service accepts the key.
    ''' </summary>
    Public Function CheckLicenseKey(ByVal strLicenseKey As String) As Boolean
        _intMaxPortals = 0
        _colModules.Clear()

        If strLicenseKey = "" Then
            Dim db As SqlDatabase = New SqlDatabase(ConnectionString)
            Dim objKey As Object = db.ExecuteScalar(db.GetSqlStringCommand("SELECT LicenseKey FROM tbl_SystemSettings WHERE RecNum = 1"))
            If Not (objKey Is Nothing OrElse IsDBNull(objKey)) Then strLicenseKey = CStr(objKey)
        End If
        If strLicenseKey = "" Then Return False

        Dim strActivationKey As String
        Try
            Dim oService As New versaSRSActivationService.ActivationService
            Dim oGlobalSettings As New GlobalSettings
            If oGlobalSettings.ActivationURL <> "" Then oService.Url = oGlobalSettings.ActivationURL
            strActivationKey = oService.GenerateActivationKey(strLicenseKey)
        Catch ex As Exception
            ' no answer from the activation service: the key is not accepted
            Return False
        End Try

        Dim strParts() As String = Split("" & strActivationKey, ";")
        If strParts.Length <> 2 OrElse Not Integer.TryParse(strParts(0), _intMaxPortals) Then
            _intMaxPortals = 0
            Return False
        End If
        For Each strModule As String In Split(strParts(1), ",")
            If IsNumeric(strModule) Then _colModules.Add(CInt(strModule))
        Next
        Return True
    End Function

    ' True when the last checked key licenses the module
    Public Function CheckModule(ByVal intModule As Integer) As Boolean
        Return _colModules.Contains(intModule)
    End Function

End Class

''' <summary>
''' Licensed modules that CheckModule takes by number.
''' </summary>
Public Enum ApplicationModule
    _AssetsAgent = 3
    _Telephony = 4
End Enum
