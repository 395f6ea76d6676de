' Loads one stored image as a byte array from SQL Server through the Enterprise Library
' SqlDatabase class, connecting with the class's strConnect string. GetSystemImage looks up
' tbl_Images by image ID, while GetAuditLogImage picks an audit attachment table by record type
' and matches on four key values. Both build a query that also labels the file type from its
' leading bytes, read only the first row, set the ByRef Extension, and copy the whole FileObject
' column into a new array. When no row or blob is found they return Nothing.
Imports System.Data
Imports System.Data.SqlClient


Partial Public Class obnoTia

#Region "Image Functions"

    ''' <summary>
    ''' Returns Nothing when the ID matches no row or the blob is NULL. Extension keeps whatever the
    ''' caller passed in unless the row supplies a filename.
    ''' </summary>
    Public Function GetSystemImage(ByVal ImageID As Integer, ByRef Extension As String) As Byte()
        Dim SQL As String = String.Empty
        Dim objImgBytes() As Byte = Nothing

        ' The CASE compares the first two, three or eight bytes of the blob against known headers.
        ' A blob matching none of them gives a NULL Extension column.
        SQL = "SELECT ImageName As Filename, ImageFile As FileObject, " & _
                "(CASE WHEN LEFT(convert(varbinary(8), ImageFile),2) = 0x424D THEN 'BMP' " & _
                "WHEN LEFT(convert(varbinary(8), ImageFile),2) = 0xFFD8 THEN 'JPG' " & _
                "WHEN LEFT(convert(varbinary(8), ImageFile),3) = 0x474946 THEN 'GIF' " & _
                "WHEN LEFT(convert(varbinary(8), ImageFile),8) = 0x89504E470D0A1A0A THEN 'PNG' END) As Extension " & _
                "FROM tbl_Images  WHERE ImageID = " _
                & ImageID.ToString

        If SQL = "" Then Exit Function

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
        ' The reader is opened before the Try, so a failing query throws without reaching the
        ' Finally block.
        Dim sdrImg As SqlDataReader = db.ExecuteReader(System.Data.CommandType.Text, SQL)
        Try

        Dim numBytes As Integer = 0
        Dim strFilename As String = String.Empty

        If sdrImg.Read() Then
            If Not IsDBNull(sdrImg("Filename")) Then
                strFilename = CStr(sdrImg("Filename"))

                ' Takes everything from the last dot onward, with the dot, so "logo.png" gives
                ' ".png". Names without a dot fall back to the extension guessed from the leading
                ' bytes.
                If InStr(strFilename, ".", CompareMethod.Text) > 0 Then
                    Extension = Mid(strFilename, InStrRev(strFilename, ".", -1, CompareMethod.Text), Len(strFilename))
                ElseIf Not IsDBNull(sdrImg("Extension")) Then
                    ' This fallback is an uppercase label without a dot, such as "PNG", unlike the
                    ' ".png" form taken from a filename. Callers may receive either form.
                    Extension = CStr(sdrImg("Extension"))
                End If
            End If
            If Not IsDBNull(sdrImg("FileObject")) Then
                ' Ordinal 1 is FileObject in the select list. Calling GetBytes with a Nothing
                ' buffer returns the column's total length, so a 1024-byte blob gives 1024 and an
                ' array indexed 0 to 1023, filled by the next call in one read.
                numBytes = CInt(sdrImg.GetBytes(1, 0, Nothing, 0, 0))
                ReDim objImgBytes(numBytes - 1)
                sdrImg.GetBytes(1, 0, objImgBytes, 0, numBytes)
            End If
        End If

        Finally
        ' Closing here releases the reader and its connection even if reading a column throws.
        sdrImg.Close()
        sdrImg = Nothing
        End Try

        Return objImgBytes

    End Function

    ''' <summary>
    ''' RecordTypeID chooses the table: 1, 2, 4 and 8 each map to their own attachment table, 3 has
    ''' none, and any other value builds no query. All four queries share the same columns and keys,
    ''' so the reading code below works for each.
    ''' </summary>
    Public Function GetAuditLogImage(ByVal SiteID As Integer, ByVal ActionCount As Integer, ByVal RecordTypeID As Integer, _
                                      ByVal SeqNum As Integer, ByVal UpdateGUID As String, ByRef Extension As String) As Byte()
        Dim SQL As String = String.Empty
        Dim objImgBytes() As Byte = Nothing

        Select Case RecordTypeID
            Case 1 'Call
                SQL = "SELECT Filename, FileObject, " & _
                        "(CASE WHEN LEFT(convert(varbinary(8), FileObject),2) = 0x424D THEN 'BMP' " & _
                        "WHEN LEFT(convert(varbinary(8), FileObject),2) = 0xFFD8 THEN 'JPG' " & _
                        "WHEN LEFT(convert(varbinary(8), FileObject),3) = 0x474946 THEN 'GIF' " & _
                        "WHEN LEFT(convert(varbinary(8), FileObject),8) = 0x89504E470D0A1A0A THEN 'PNG' END) As Extension " & _
                        "FROM tbl_CallAuditAttach  WHERE SiteID = " _
                        & SiteID.ToString & " And ActionCount = " _
                        & ActionCount.ToString & " And SeqNum = " _
                        & SeqNum.ToString & " And UpdateGUID = @UpdateGUID"
            Case 2 'Action
                SQL = "SELECT Filename, FileObject, " & _
                        "(CASE WHEN LEFT(convert(varbinary(8), FileObject),2) = 0x424D THEN 'BMP' " & _
                        "WHEN LEFT(convert(varbinary(8), FileObject),2) = 0xFFD8 THEN 'JPG' " & _
                        "WHEN LEFT(convert(varbinary(8), FileObject),3) = 0x474946 THEN 'GIF' " & _
                        "WHEN LEFT(convert(varbinary(8), FileObject),8) = 0x89504E470D0A1A0A THEN 'PNG' END) As Extension " & _
                        "FROM tbl_ActionAuditAttach  WHERE SiteID = " _
                        & SiteID.ToString & " And ActionCount = " _
                        & ActionCount.ToString & " And SeqNum = " _
                        & SeqNum.ToString & " And UpdateGUID = @UpdateGUID"
            Case 3 'Rfc - no attachments
            Case 4 'Problems
                SQL = "SELECT Filename, FileObject, " & _
                        "(CASE WHEN LEFT(convert(varbinary(8), FileObject),2) = 0x424D THEN 'BMP' " & _
                        "WHEN LEFT(convert(varbinary(8), FileObject),2) = 0xFFD8 THEN 'JPG' " & _
                        "WHEN LEFT(convert(varbinary(8), FileObject),3) = 0x474946 THEN 'GIF' " & _
                        "WHEN LEFT(convert(varbinary(8), FileObject),8) = 0x89504E470D0A1A0A THEN 'PNG' END) As Extension " & _
                        "FROM tbl_ProblemAuditAttach  WHERE SiteID = " _
                        & SiteID.ToString & " AND ActionCount = " _
                        & ActionCount.ToString & " AND SeqNum = " _
                        & SeqNum.ToString & " AND UpdateGUID = @UpdateGUID"
            Case 8 'ChangeRequestAudit
                SQL = "SELECT Filename, FileObject, " & _
                        "(CASE WHEN LEFT(convert(varbinary(8), FileObject),2) = 0x424D THEN 'BMP' " & _
                        "WHEN LEFT(convert(varbinary(8), FileObject),2) = 0xFFD8 THEN 'JPG' " & _
                        "WHEN LEFT(convert(varbinary(8), FileObject),3) = 0x474946 THEN 'GIF' " & _
                        "WHEN LEFT(convert(varbinary(8), FileObject),8) = 0x89504E470D0A1A0A THEN 'PNG' END) As Extension " & _
                        "FROM tbl_ChangeRequestAuditAttach  WHERE SiteID = " _
                        & SiteID.ToString & " AND ActionCount = " _
                        & ActionCount.ToString & " AND SeqNum = " _
                        & SeqNum.ToString & " AND UpdateGUID = @UpdateGUID"

        End Select

        ' For record type 3 or an unlisted type, the function leaves here and returns Nothing
        ' without touching Extension.
        If SQL = "" Then Exit Function

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(SQL)
        ' UpdateGUID is the only value sent as a parameter. If maps Nothing to String.Empty so the
        ' parameter always has a value.
        db.AddInParameter(cmd, "@UpdateGUID", DbType.String, If(UpdateGUID, String.Empty))
        Dim sdrImg As SqlDataReader = db.ExecuteReader(cmd)
        Try

        Dim numBytes As Integer = 0
        Dim strFilename As String = String.Empty

        If sdrImg.Read() Then
            If Not IsDBNull(sdrImg("Filename")) Then
                strFilename = CStr(sdrImg("Filename"))

                If InStr(strFilename, ".", CompareMethod.Text) > 0 Then
                    Extension = Mid(strFilename, InStrRev(strFilename, ".", -1, CompareMethod.Text), Len(strFilename))
                ElseIf Not IsDBNull(sdrImg("Extension")) Then
                    Extension = CStr(sdrImg("Extension"))
                End If
            End If
            If Not IsDBNull(sdrImg("FileObject")) Then
                ' Same two-step read as in GetSystemImage: first get the length, then size the
                ' array to match and copy.
                numBytes = CInt(sdrImg.GetBytes(1, 0, Nothing, 0, 0))
                ReDim objImgBytes(numBytes - 1)
                sdrImg.GetBytes(1, 0, objImgBytes, 0, numBytes)
            End If
        End If

        Finally
        ' Closed in Finally so the reader is released on every path, including a failed byte read.
        sdrImg.Close()
        sdrImg = Nothing
        End Try

        Return objImgBytes

    End Function

#End Region

End Class
