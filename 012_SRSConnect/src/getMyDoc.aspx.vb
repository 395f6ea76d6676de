' Streams a stored document to the browser, but only to the logged-in session user who owns it and
' only once it is published. Page_Load turns the documentid query value into an integer and asks
' CheckDocumentAccess for permission. It then has Load_FileTypes fill a DataSet of extension, MIME
' type and attachment flag, and Get_FileTypeProperties picks the content type and disposition from
' the file's extension. The file row is read and written as raw bytes. Page_Load and
' Load_FileTypes both write the page-level strSQL field.
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.SessionState
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports AlreRen.belroLor.Library
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports System.Configuration

Public Class getMyDocument
    Inherits System.Web.UI.Page

    Private strSQL As String = String.Empty
    ''' <summary>
    ''' Read when the page object is built. If there is no DSN entry, the indexer yields Nothing and
    ''' construction fails.
    ''' </summary>
    Private strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    Private intRegion As Integer = 0

    Private oClientSecurityCheck As New ClientSecurityTools
    Private oClientDetails As New ClientDetails
    Public oGlobalSettings As New GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Dim intDocumentID As Integer = 0
        Dim strFileName As String = String.Empty
        Dim lngFileSize As Integer = 0

        Dim strContentType As String = String.Empty
        Dim strUsername As String = String.Empty
        Dim blnSendAsAttachment As Boolean = False
        Dim dsFileTypeDataSet As New DataSet

        'Check Access level of Portal
        intRegion = oPortalGlobalSettings.Region

        'Set default value for boolean variables
        blnSendAsAttachment = False

        'Get IDs of logged user
        If Session("SYSTEM_USER") Is Nothing Then Exit Sub
        ' Session("SYSTEM_USER") must hold a ClientDetails. This cast sits outside the Try, so any
        ' other type throws out of Page_Load.
        strUsername = CType(Session("SYSTEM_USER"), ClientDetails).Username

        If Not Page.IsPostBack Then

            ' IsNumeric accepts values such as "12.6", and the rounded range test keeps CInt from
            ' overflowing. CInt("12.6") gives 13. Text that is not numeric, or out of range, falls
            ' back to 0, which is then looked up like any other ID.
            If IsNumeric(Request.QueryString("documentid")) AndAlso Math.Round(CDbl(Request.QueryString("documentid"))) >= Integer.MinValue AndAlso Math.Round(CDbl(Request.QueryString("documentid"))) <= Integer.MaxValue Then
                intDocumentID = CInt(Request.QueryString("documentid"))
            Else
                intDocumentID = 0
            End If

            Try
                ' When access is refused, nothing is written and the response stays empty.
                If CheckDocumentAccess(intDocumentID, strUsername) = True Then

                    'load valid mime types
                    Load_FileTypes(dsFileTypeDataSet)

                    Dim db As Database = New SqlDatabase(strConnect)
                    Dim dr As SqlDataReader
                    ' intDocumentID is an Integer, so the appended text holds only digits and an
                    ' optional minus sign.
                    strSQL = "Select FileName, FileSize, FileObject FROM tbl_VCRMDocuments WHERE DocumentID =" & intDocumentID.ToString

                    dr = db.ExecuteReader(CommandType.Text, strSQL)
                    Try
                    ' No matching row means no output.
                    If dr.Read Then
                        If Not IsDBNull(dr("FileName")) Then strFileName = CStr(dr("FileName"))
                        If Not IsDBNull(dr("FileSize")) Then lngFileSize = CInt(dr("FileSize"))

                        'Get Properties for the ContentType of the HTTP Response
                        Get_FileTypeProperties(dsFileTypeDataSet, strFileName, strContentType, blnSendAsAttachment)

                        ' The upper bound is lngFileSize - 1, so FileSize 2048 gives 2048 bytes,
                        ' indices 0 to 2047. A null FileSize leaves 0, which gives an empty array
                        ' and sends an empty body.
                        Dim objByte(lngFileSize - 1) As Byte
                        ' Ordinal 2 is FileObject in the SELECT column order. At most the buffer
                        ' length is copied, starting at offset 0.
                        dr.GetBytes(2, 0, objByte, 0, objByte.Length)

                        'Prepare the HTTP Response
                        Response.Clear()
                        Response.ContentType = strContentType
                        If blnSendAsAttachment = True Then
                            ' A MIME type row with SendAsAttachment set asks the browser to
                            ' download the file. The other branch names the file without forcing a
                            ' download.
                            Response.AddHeader("Content-Disposition", "attachment;filename=" & strFileName)
                        Else
                            Response.AddHeader("Content-Disposition", "filename=" & strFileName)
                        End If
                        Response.BinaryWrite(objByte)
                        Response.Flush()
                        ' Close ends the connection after Flush, so nothing the page renders later
                        ' reaches the client.
                        Response.Close()

                    End If
                    Finally
                    ' The Finally closes the reader even when building the response throws.
                    dr.Close()
                    End Try
                    dr = Nothing

                End If

            Catch ex As Exception
                ' Any failure, including a failed access query, is reported in the response body
                ' as the exception source and message.
                Response.Write(ex.Source & " - " & ex.Message)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Runs two queries. The first resolves the username to the ContactID of a contact who can log
    ''' on, is not flagged for deletion or disabled, and has an address with ParentTypeID 2 and
    ''' AddressNumber 1. Because the WHERE clause tests the joined address columns, contacts without
    ''' that address are excluded. The second reads the document's owner and publish flag.
    ''' </summary>
    Public Function CheckDocumentAccess(ByVal intDocumentID As Integer, ByVal strUsername As String) As Boolean

        'Declare local variables
        Dim blnAccessAllowed As Boolean = False
        Dim blnPublished As Boolean = False

        Dim strSQL As String = String.Empty
        Dim db As Database = New SqlDatabase(strConnect)
        Dim dr As SqlDataReader

        Dim strDocContact As String = String.Empty
        Dim strClientContactID As String = String.Empty

        strSQL = "SELECT dbo.tbl_VCRMContact.ContactID " & _
                "FROM dbo.tbl_VCRMContact LEFT OUTER JOIN dbo.tbl_VCRMAddresses ON dbo.tbl_VCRMContact.ContactID = dbo.tbl_VCRMAddresses.ParentID " & _
                "WHERE (dbo.tbl_VCRMContact.Username = @Username) AND (dbo.tbl_VCRMContact.CanLogon = 1)  AND " & _
                "(dbo.tbl_VCRMAddresses.ParentTypeID = 2) AND (dbo.tbl_VCRMAddresses.AddressNumber = 1) AND (dbo.tbl_VCRMContact.ToBeDeleted = 0 OR dbo.tbl_VCRMContact.ToBeDeleted IS NULL)  AND (dbo.tbl_VCRMContact.IsDisabled = 0 OR dbo.tbl_VCRMContact.IsDisabled IS NULL)"
        Dim cmdContact As DbCommand = db.GetSqlStringCommand(strSQL)
        ' A Nothing username is sent as an empty string.
        db.AddInParameter(cmdContact, "@Username", DbType.String, If(strUsername, String.Empty))
        dr = db.ExecuteReader(cmdContact)
        Try
        ' Only the first matching contact is used. With no row, strClientContactID stays "" and
        ' the document query is skipped.
        If dr.Read Then
            If Not IsDBNull(dr("ContactID")) Then
                strClientContactID = CType(dr("ContactID"), Guid).ToString
            Else
                strClientContactID = ""
            End If
        End If
        Finally
        dr.Close()
        End Try

        ' With no resolved contact the function returns False without reading the document.
        If Not strClientContactID = "" Then
            strSQL = "SELECT dbo.tbl_VCRMDocuments.ContactID, dbo.tbl_VCRMDocuments.PublishStatus FROM dbo.tbl_VCRMDocuments WHERE dbo.tbl_VCRMDocuments.DocumentID = " & intDocumentID.ToString
            dr = db.ExecuteReader(CommandType.Text, strSQL)
            Try
            ' A missing document leaves strDocContact "" and blnPublished False, so access is
            ' refused.
            If dr.Read Then
                'Get Contact ID
                If Not IsDBNull(dr("ContactID")) Then
                    strDocContact = CType(dr("ContactID"), Guid).ToString
                Else
                    strDocContact = ""
                End If
                'Test if document has been published
                If Not IsDBNull(dr("PublishStatus")) Then
                    blnPublished = CBool(dr("PublishStatus"))
                Else
                    blnPublished = False
                End If

            End If
            Finally
            dr.Close()
            End Try

            'test if the the contact is the owner of the document
            If strClientContactID = strDocContact And blnPublished = True Then
                blnAccessAllowed = True
            End If
        End If
        'Clean up data reader and close Database object
        dr = Nothing
        db = Nothing

        CheckDocumentAccess = blnAccessAllowed

    End Function

    ''' <summary>
    ''' Replaces the caller's DataSet with the query result. Ordering by FileTypeID means that, when
    ''' an extension repeats, the first row found later is the one with the lowest FileTypeID. On
    ''' failure it returns False and the caller's DataSet keeps no tables, so the later Tables(0)
    ''' lookup throws and Page_Load's Catch writes the message.
    ''' </summary>
    Public Function Load_FileTypes(ByRef objFTDataSet As System.Data.DataSet) As Boolean
        Dim blnSuccess As Boolean = True
        Dim db As Database
        Try
            db = New SqlDatabase(strConnect)
            strSQL = "SELECT FileExtension, MimeType, SendAsAttachment FROM tbl_FileTypes Order By FileTypeID"
            objFTDataSet = db.ExecuteDataSet(CommandType.Text, strSQL)

            db = Nothing

        Catch ex As Exception
            blnSuccess = False
        End Try

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Outputs are reset first, so an empty name, a name without an extension or an unknown
    ''' extension yields "" and False.
    ''' </summary>
    Public Sub Get_FileTypeProperties(ByVal objFTDataSet As DataSet, ByVal strFileName As String, ByRef strContentType As String, ByRef blnSendAsAttachment As Boolean)
        Dim strFileExt As String = String.Empty
        Dim strFilter As String = ""

        Dim objDataRow As DataRow
        Dim objDataRows() As DataRow

        strContentType = ""
        blnSendAsAttachment = False

        If Len(strFileName) <> 0 Then

            'We want to strip up to the last ".". But no more. So we cannot use Strings.Split()
            If InStrRev(strFileName, ".", -1, CompareMethod.Text) > 0 Then
                ' For "report.v2.PDF" (13 characters), the last "." is at position 10. Mid then
                ' starts at 11 with length 13 - 10 + 1 = 4, clipped to the string's end, which
                ' gives "PDF".
                strFileExt = Mid(strFileName, InStrRev(strFileName, ".", -1, CompareMethod.Text) + 1, strFileName.Length - InStrRev(strFileName, ".", -1, CompareMethod.Text) + 1)
            End If

            'create select query to query on DataTable
            strFilter = ""
            ' Single quotes are doubled so that the extension stays a literal inside the
            ' DataTable.Select filter.
            strFilter = "FileExtension = '" & Replace(strFileExt, "'", "''") & "'"
            objDataRows = objFTDataSet.Tables(0).Select(strFilter)

            'If DataRow returned
            If objDataRows.Length <> 0 Then
                ' Only the first match is used. Ordinals 1 and 2 follow the SELECT order:
                ' MimeType, then SendAsAttachment.
                objDataRow = objDataRows.GetValue(0)
                If Not IsDBNull(objDataRow(1)) Then
                    strContentType = CStr(objDataRow(1)) 'MimeType
                Else
                    strContentType = ""
                End If
                If Not IsDBNull(objDataRow(2)) Then
                    blnSendAsAttachment = CBool(objDataRow(2)) 'SendAsAttachment
                Else
                    blnSendAsAttachment = False 'SendAsAttachment
                End If
            End If
            objDataRow = Nothing
            objDataRows = Nothing
        End If
    End Sub

End Class
