''' <summary>
''' Holder with public fields only for one update's directories, application name, connection
''' string, version strings and release notes.
''' </summary>
Public Class PatchDetails
    Public UpdateTempDirectory As String
    Public UpdateGenDirectory As String
    Public BackupDirectory As String
    Public ApplicationDirectory As String
    Public ApplicationName As String
    Public ConnectionString As String
    Public CurrentVersion As String
    Public NewerVersion As String
    Public LatestVersion As String
    Public ReleaseNotes As String
End Class
