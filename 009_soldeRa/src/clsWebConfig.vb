' Plain field holders for settings, each tagged with the file it belongs to: a property within a
' named section, a key/value pair, and application pool options such as framework version,
' pipeline mode and identity.
Imports Ionic.Zip
Imports System.Web
Imports Microsoft.SqlServer.Management.Smo
Imports System.Data.SqlClient

Public Class WebConfigSetting
    Public FileName As String
    Public PropertyName As String
    Public PropertyValue As String
    Public PropertySection As String
End Class

Public Class AppSetting
    Public FileName As String
    Public Key As String
    Public Value As String
End Class

Public Class VirtualDirSetting
    Public FileName As String
    Public FrameworkVersion As String
    Public Enable32Bit As Boolean
    Public PipelineMode As String
    Public AppIdentity As String
    Public RecycleTime As String
    Public ApplicationPoolName As String
End Class
