Option Compare Text

Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Web.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Streams one stored article attachment back to the browser, with its content type and download
''' behaviour looked up from the file-type table by the file's extension.
''' </summary>
Public Class kbgetattachment
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set at the start of Page_Load from the "KBDSN" connection string; both helper routines read
    ''' it, so Page_Load must assign it before calling them.
    ''' </summary>
    Private strConnectionString As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim intCurSiteID As Integer = 0

        Dim intCurArticleID As Integer = 0
        Dim intCurSeqNum As Integer = 0
        Dim intNextSeqNum As Integer = 1
        Dim strCurFileName As String = String.Empty
        Dim intCurFileSize As Integer = 0
        Dim strSQL As String = String.Empty
        Dim strContentType As String = String.Empty
        Dim blnSendAsAttachment As Boolean = False
        Dim objFTDataSet As New DataSet
        Dim objWebConfigApp As ConnectionStringSettingsCollection = WebConfigurationManager.ConnectionStrings
        strConnectionString = objWebConfigApp.Item("KBDSN").ConnectionString

        strContentType = String.Empty
        strCurFileName = String.Empty
        intCurFileSize = 0
        blnSendAsAttachment = False

        ' The attachment is served only on the first request, never on a postback.
        If Page.IsPostBack = False Then
            'funtion called when the page is loaded

            If IsNumeric(Request.QueryString("siteid")) = True Then
                intCurSiteID = CInt(Request.QueryString("siteid"))
            End If

            ' Non-numeric or missing article or sequence numbers become 0, which suppresses the
            ' whole download below.
            If IsNumeric(Request.QueryString("articleid")) = True Then
                intCurArticleID = CInt(Request.QueryString("articleid"))
            Else
                intCurArticleID = 0
            End If
            If IsNumeric(Request.QueryString("seqnum")) = True Then
                intCurSeqNum = CInt(Request.QueryString("seqnum"))
            Else
                intCurSeqNum = 0
            End If

            ' intNextSeqNum is always 1 here, so only a nonzero article ID and a nonzero sequence
            ' number decide whether anything is sent.
            If (intCurArticleID <> 0 And intCurSeqNum <> 0 And intNextSeqNum <> 0) Then

                ' File types are loaded before the attachment query so the extension lookup later
                ' has its table; a load failure becomes an exception rather than a response with
                ' no content type.
                If Load_FileTypes(objFTDataSet) = False Then
                    Throw New ApplicationException("Unable to load file types.")
                End If
                Try
                    Dim dbObject As SqlDatabase = New SqlDatabase(strConnectionString)
                    ' Column order matters: FileObject must stay third because GetBytes below
                    ' reads it by ordinal 2.
                    strSQL = "Select FileName, FileSize, FileObject From tbl_kbarticlesattach Where ArticleID=" & intCurArticleID.ToString() & " AND SeqNum=" & intCurSeqNum.ToString()
                    Dim objDataReader As SqlDataReader = dbObject.ExecuteReader(CommandType.Text, strSQL)
                    Try
                    If objDataReader.Read() Then
                        If IsDBNull(objDataReader.Item("FileName")) = False Then
                            strCurFileName = CStr(objDataReader.Item("FileName"))
                        End If
                        ' FileSize sizes the byte buffer: a size of 0, or a null size, gives an
                        ' empty array, so GetBytes copies nothing and an empty body is sent.
                        If IsDBNull(objDataReader.Item("FileSize")) = False Then
                            intCurFileSize = CInt(objDataReader.Item("FileSize"))
                        End If

                        'Get the binary data
                        Dim buffer As Byte() = New Byte(intCurFileSize - 1) {}

                        'get the attachment as a byte stream and put it in the buffer var
                        objDataReader.GetBytes(2, 0, buffer, 0, buffer.Length)

                        'Grab the content type and send as attachment flag
                        Get_FileTypeProperties(objFTDataSet, strCurFileName, strContentType, blnSendAsAttachment)

                        ' Clear discards any page markup already buffered so only the file bytes
                        ' reach the client.
                        Response.Clear()
                        Response.ContentType = strContentType
                        ' The "attachment" disposition asks the browser to save the file; without
                        ' it the browser may display the file inline.
                        If blnSendAsAttachment = True Then
                            Response.AddHeader("Content-Disposition", "attachment;filename=" + strCurFileName)
                        Else
                            Response.AddHeader("Content-Disposition", "filename=" + strCurFileName)
                        End If

                        Response.BinaryWrite(buffer)
                        Response.Flush()
                        Response.Close()

                    End If

                    Finally
                    ' The reader is closed in Finally so its connection is released even when
                    ' writing the response throws.
                    objDataReader.Close()
                    objDataReader = Nothing
                    End Try
                Catch ex As Exception
                    Throw
                End Try

            End If
        End If
    End Sub
    ''' <summary>
    ''' The data set is passed ByRef because ExecuteDataSet returns a new object that replaces the
    ''' caller's; on failure the error is traced and False is returned instead of throwing.
    ''' </summary>
    Private Function Load_FileTypes(ByRef objFTDataSet As DataSet) As Boolean

        'purpose get all the file types and their properties to be stored in a data
        'set for future reference

        Dim blnSuccess As Boolean = True
        Dim strSQL As String = String.Empty

        Dim dbObject As SqlDatabase = New SqlDatabase(strConnectionString)

        Try

            ' Rows come back ordered by FileTypeID, so if an extension is listed twice the lowest
            ' ID wins in the later lookup.
            strSQL = "SELECT FileExtension, MimeType, SendAsAttachment FROM tbl_FileTypes Order By FileTypeID"

            objFTDataSet = dbObject.ExecuteDataSet(CommandType.Text, strSQL)


        Catch sqlex As Exception

            System.Diagnostics.Trace.TraceError(sqlex.ToString())
            blnSuccess = False

        End Try
        dbObject = Nothing
        Return blnSuccess
    End Function
    ''' <summary>
    ''' Fills strContentType and blnSendAsAttachment from the first file-type row whose extension
    ''' matches strFileName.
    ''' </summary>
    Private Sub Get_FileTypeProperties(ByVal objFTDataSet As DataSet, ByVal strFileName As String, ByRef strContentType As String, ByRef blnSendAsAttachment As Boolean)

        Dim strFileExtension As String = String.Empty

        ' Outputs are reset first, so an empty name, a name without a dot or an unknown extension
        ' yields an empty content type and inline display.
        strContentType = ""

        blnSendAsAttachment = False
        If Len(strFileName) = 0 Then
        Else

            If InStrRev(strFileName, ".") > 0 Then
                ' The text after the last dot is taken, e.g. "report.pdf": the dot is at 7 and the
                ' length is 10, so Mid starts at 8 for 4 characters and returns "pdf".
                strFileExtension = Mid(strFileName, InStrRev(strFileName, ".") + 1, strFileName.Length - InStrRev(strFileName, ".") + 1)
            End If

            Dim strFilter As String = String.Empty
            ' Doubling single quotes keeps an extension containing a quote from breaking the
            ' DataTable filter expression.
            strFilter = "FileExtension = '" & strFileExtension.Replace("'", "''") & "'"

            Dim rows As DataRow() = objFTDataSet.Tables(0).Select(strFilter)
            Dim objDataRow As DataRow

            If rows.Length <> 0 Then
                objDataRow = rows.GetValue(0)

                ' Items 1 and 2 are MimeType and SendAsAttachment, following the column order of
                ' the query in Load_FileTypes.
                If IsDBNull(objDataRow.Item(1)) = False Then
                    strContentType = CType(objDataRow.Item(1), String)
                Else
                    strContentType = String.Empty
                End If

                If IsDBNull(objDataRow.Item(2)) = False Then
                    blnSendAsAttachment = CType(objDataRow.Item(2), Boolean)
                Else
                    blnSendAsAttachment = False
                End If

            End If
            objDataRow = Nothing
            rows = Nothing
        End If

    End Sub
End Class
