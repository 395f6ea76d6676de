' Sends an audit attachment of a call, task or change request as a download, once the current
' client is authorized for the parent record. Page_Load reads recordtypeid, actioncount and seqnum
' from the query string. Load_FileTypes then fills hshFileTypes, which SetContentType reads later,
' so it has to run first. GetRecordID maps the action count to the parent record ID. Each record
' type 1, 2 and 8 then has its own authorization rule. Only when both access flags are True is the
' file row read and its bytes written. The record type picks the audit tables used by both
' GetRecordID and the download query, and every query goes through the shared strSQL field.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationManager
Imports AlreRen.belroLor.Library
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


Public Class getstream
    Inherits System.Web.UI.Page

    Private strSQL As String = String.Empty
    Private strConnect As String = ConnectionStrings("DSN").ConnectionString
    Private intSiteID As Integer = 0
    Private blnAllowSecondaryRequestor As Boolean = False
    Private blnApplyQueueRestrictions As Boolean = False
    Private strAllowedQueues As String = String.Empty
    Private blnCustomFilter As Boolean = False
    Private blnCustomFilterFA As Boolean = False

    ''' <summary>
    ''' Maps an uppercased file extension to a MIME type. It is filled once per request by
    ''' Load_FileTypes.
    ''' </summary>
    Private hshFileTypes As New Hashtable

    Private oClientSecurityCheck As New ClientSecurityTools
    Public oPortalGlobalSettings As New PortalGlobalSettings

#Region " Web Form Designer Generated Code "

    Private designerPlaceholderDeclaration As System.Object


    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Dim intActionCount As Integer = 0
        Dim intSeqNum As Integer = 0

        Dim intRecordID As Integer = 0
        Dim intRecordTypeID As Integer = 0
        Dim strFileName As String = String.Empty
        Dim lngFileSize As Integer = 0

        Dim strContentType As String = String.Empty
        Dim blnDataAccessOK As Boolean = False
        Dim blnAuthAccess As Boolean = False

        Dim strClientEmail As String = String.Empty
        Dim strClientAliasEmail As String = String.Empty
        Dim intSystemUserID As Integer = -1

        'Get Language and Region Settings
        intSiteID = oPortalGlobalSettings.SiteID
        strAllowedQueues = oPortalGlobalSettings.AllowedQueues
        blnAllowSecondaryRequestor = oPortalGlobalSettings.AllowSecondaryRequestor
        blnApplyQueueRestrictions = oPortalGlobalSettings.ApplyQueueRestrictions

        oClientSecurityCheck.ConnectionString = strConnect

        ' When RunCheck fails, the emails stay "" and intSystemUserID stays -1. The call email
        ' tests need a non-empty email, and the sharing test needs an ID above 0, so neither can
        ' grant access.
        If oClientSecurityCheck.RunCheck Then
            'User is authenticated and known to the DB
            strClientEmail = CType(Session("SYSTEM_USER"), ClientDetails).Email
            strClientAliasEmail = CType(Session("SYSTEM_USER"), ClientDetails).AliasEmail
            intSystemUserID = CType(Session("SYSTEM_USER"), ClientDetails).SystemUserID
        End If

        'Set default value for boolean variables
        blnDataAccessOK = False

        If Not Page.IsPostBack Then

            ' Text that is not numeric becomes 0. Numeric text is rounded by CInt, so "3.7" gives
            ' 4.
            If IsNumeric(Request.QueryString("recordtypeid")) Then
                intRecordTypeID = CInt(Request.QueryString("recordtypeid"))
            Else
                intRecordTypeID = 0
            End If

            If IsNumeric(Request.QueryString("actioncount")) Then
                intActionCount = CInt(Request.QueryString("actioncount"))
            Else
                intActionCount = 0
            End If

            If IsNumeric(Request.QueryString("seqnum")) Then
                intSeqNum = CInt(Request.QueryString("seqnum"))
            Else
                intSeqNum = 0
            End If

            ' Both actioncount and seqnum must be nonzero. Otherwise the page writes nothing.
            If intActionCount <> 0 And intSeqNum <> 0 Then

                'Call Load_FileTypes() to fill the hash table
                Load_FileTypes()

                'We need to validate that the client has access to the Parent Record of the indentified attachment
                intRecordID = GetRecordID(intActionCount, intRecordTypeID)

                ' -1 means no audit row was found for the action count, or its RecordID was null.
                ' Both flags then stay False.
                If intRecordID <> -1 Then

                    'If the call is found then proceed with authentication
                    blnDataAccessOK = True

                    ' Only types 1, 2 and 8 have a case. Any other type leaves blnAuthAccess
                    ' False, so nothing is sent.
                    Select Case intRecordTypeID
                        Case 1  'This is for Request Attachments

                            Dim objCDetails As New AlreRen.belroLor.Library.CallDetails

                            objCDetails.ConnectionString = strConnect
                            objCDetails.CallID = intRecordID

                            ' A call that cannot be loaded clears both flags in the Else branch
                            ' below.
                            If objCDetails.GetCallDetails Then

                                blnAuthAccess = False

                                'Added to apply Queue Level Restrictions
                                If blnApplyQueueRestrictions Then

                                    Dim oQDetails As New AlreRen.belroLor.Library.QueueDetails
                                    oQDetails.ConnectionString = strConnect
                                    oQDetails.QueueID = objCDetails.QueueID

                                    'Check Security on the Call Level
                                    If oQDetails.GetQueueDetails Then
                                        'Access to this queue
                                        If oQDetails.EnableClientAccess = True Then


                                            If Trim(strClientEmail) <> "" AndAlso Trim(objCDetails.Email.ToUpper) = Trim(strClientEmail.ToUpper) Then
                                                blnAuthAccess = True
                                            End If
                                            If blnAuthAccess = False Then
                                                If blnAllowSecondaryRequestor = True Then
                                                    If Trim(strClientEmail) <> "" AndAlso Trim(objCDetails.ReqEmail.ToUpper) = Trim(strClientEmail.ToUpper) Then
                                                        blnAuthAccess = True
                                                    End If
                                                End If
                                            End If

                                            'This is a secondary call notification case and a user alias is set
                                            'Extra check against user alias
                                            If blnAuthAccess = False Then
                                                ' The alias checks repeat the email and requestor
                                                ' pair against the client's alias email, and run
                                                ' only when an alias is set.
                                                If strClientAliasEmail <> "" Then
                                                    If Trim(objCDetails.Email.ToUpper) = Trim(strClientAliasEmail.ToUpper) Then
                                                        blnAuthAccess = True
                                                    End If
                                                    If blnAuthAccess = False Then
                                                        If blnAllowSecondaryRequestor = True Then
                                                            If Trim(objCDetails.ReqEmail.ToUpper) = Trim(strClientAliasEmail.ToUpper) Then
                                                                blnAuthAccess = True
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            'Extra check if Sharing is defined and the call has been shared to the current client
                                            If blnAuthAccess = False And intSystemUserID > 0 Then
                                                ' Sharing is the last fallback and needs a positive
                                                ' system user ID from the session.
                                                blnAuthAccess = oClientSecurityCheck.UserCanViewCall(objCDetails.CallID, intSystemUserID)
                                            End If

                                        End If
                                    End If

                                    oQDetails = Nothing
                                Else
                                    ' Runs the same chain of email, requestor, alias and sharing
                                    ' checks as the queue branch, with no queue gate.
                                    If Trim(strClientEmail) <> "" AndAlso Trim(objCDetails.Email.ToUpper) = Trim(strClientEmail.ToUpper) Then
                                        blnAuthAccess = True
                                    End If
                                    If blnAuthAccess = False Then
                                        If blnAllowSecondaryRequestor = True Then
                                            If Trim(strClientEmail) <> "" AndAlso Trim(objCDetails.ReqEmail.ToUpper) = Trim(strClientEmail.ToUpper) Then
                                                blnAuthAccess = True
                                            End If
                                        End If
                                    End If

                                    'This is a secondary call notification case and a user alias is set
                                    'Extra check against user alias
                                    If blnAuthAccess = False Then
                                        If strClientAliasEmail <> "" Then
                                            If Trim(objCDetails.Email.ToUpper) = Trim(strClientAliasEmail.ToUpper) Then
                                                blnAuthAccess = True
                                            End If
                                            If blnAuthAccess = False Then
                                                If blnAllowSecondaryRequestor = True Then
                                                    If Trim(objCDetails.ReqEmail.ToUpper) = Trim(strClientAliasEmail.ToUpper) Then
                                                        blnAuthAccess = True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                    'Extra check if Sharing is defined and the call has been shared to the current client
                                    If blnAuthAccess = False And intSystemUserID > 0 Then
                                        blnAuthAccess = oClientSecurityCheck.UserCanViewCall(objCDetails.CallID, intSystemUserID)
                                    End If
                                End If

                                'Check if Portal have defined a list of Allowed Queues
                                If blnAuthAccess Then
                                    ' An allowed-queue list, when set, can still revoke access
                                    ' that an owner check granted, depending on the call's queue.
                                    If strAllowedQueues <> "" Then
                                        blnAuthAccess = oClientSecurityCheck.CheckAllowedQueues(strAllowedQueues, objCDetails.QueueID)
                                    End If
                                End If

                            Else

                                'Call could not be found
                                blnAuthAccess = False
                                blnDataAccessOK = False

                            End If

                            objCDetails = Nothing

                            'Implement Custom Query Filter
                            'Comment this to avoid overriding the previous securiy check before the file attachment
                            'is returned to the client
                            If blnCustomFilter Then
                                If blnCustomFilterFA Then
                                    blnAuthAccess = True
                                End If
                            End If

                        Case 2  'This is for Tasks

                            ' Tasks leave the decision to ClientCanUpdateTask with both emails,
                            ' and blnDataAccessOK follows the result.
                            blnAuthAccess = oClientSecurityCheck.ClientCanUpdateTask(intRecordID, strClientEmail, strClientAliasEmail)

                            If blnAuthAccess Then blnDataAccessOK = True

                        Case 8  'This is for Change Requests

                            ' Change requests use the same pattern through CheckChangeRequest.
                            blnAuthAccess = oClientSecurityCheck.CheckChangeRequest(intRecordID, strClientEmail, strClientAliasEmail)
                            If blnAuthAccess Then blnDataAccessOK = True

                    End Select

                End If

                Try

                    ' Both flags must be True. For calls, a found record alone sets
                    ' blnDataAccessOK, so blnAuthAccess decides.
                    If blnDataAccessOK And blnAuthAccess Then


                        Dim db As Database = New SqlDatabase(strConnect)
                        Dim dr As SqlDataReader

                        Select Case intRecordTypeID
                            Case 1      'Call
                                ' ActionCount and SeqNum are integers, so the query text is purely
                                ' numeric. SeqNum picks one attachment within the audited action.
                                strSQL = "SELECT FileName, FileSize, FileObject FROM tbl_CallAuditAttach WHERE ActionCount=" & intActionCount.ToString & " AND SeqNum=" & intSeqNum.ToString
                            Case 2      'Task
                                strSQL = "Select FileName, FileSize, FileObject From tbl_ActionAuditAttach Where ActionCount=" & intActionCount.ToString & " AND SeqNum=" & intSeqNum.ToString
                            Case 8      'Change Request
                                strSQL = "SELECT FileName, FileSize, FileObject FROM tbl_ChangeRequestAuditAttach WHERE ActionCount=" & intActionCount.ToString & " AND SeqNum=" & intSeqNum.ToString
                        End Select

                        dr = db.ExecuteReader(CommandType.Text, strSQL)
                        ' A missing attachment row leaves the response empty.
                        If dr.Read Then
                            If Not IsDBNull(dr("FileName")) Then strFileName = CType(dr("FileName"), String)
                            If Not IsDBNull(dr("FileSize")) Then lngFileSize = CType(dr("FileSize"), Integer)
                            ' The buffer holds exactly FileSize bytes. A null size gives an empty
                            ' array and an empty body.
                            Dim objByte(lngFileSize - 1) As Byte
                            ' Ordinal 2 is FileObject, by SELECT order.
                            dr.GetBytes(2, 0, objByte, 0, objByte.Length)

                            'get the Content type of the attacthment
                            strContentType = SetContentType(strFileName)

                            ''Prepare the HTTP Response
                            Response.Clear()
                            ' An unknown extension leaves the response's default content type.
                            If strContentType <> "" Then Response.ContentType = strContentType
                            ' The file is always sent as an attachment. The filename is quoted so
                            ' that names containing spaces stay whole.
                            Response.AddHeader("Content-Disposition", "attachment; filename=""" & strFileName & """")
                            ' Turning buffering off sends the bytes as they are written instead of
                            ' after the page completes.
                            Response.Buffer = False
                            Response.BinaryWrite(objByte)

                        End If
                        dr.Close()
                        dr = Nothing
                        db = Nothing

                    End If

                Catch ex As Exception
                    ' Throw rethrows with the stack trace kept, so errors go to ASP.NET error
                    ' handling instead of the page body.
                    Throw
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Pulls out the text after the last "." the same way getMyDoc does, and uppercases it for the
    ''' lookup. Both stored keys and lookups are uppercased, so "pdf" and "PDF" find the same entry
    ''' in the case-sensitive Hashtable. It returns "" when the extension is not loaded.
    ''' </summary>
    Public Function SetContentType(ByVal strFileName As String) As String
        Dim strContentType As String = String.Empty
        Dim strFileExt As String = String.Empty

        strFileExt = ""
        strContentType = ""

        If Len(strFileName) <> 0 Then
            'We want to strip up to the last ".". But no more. So we cannot use Strings.Split()
            If InStrRev(strFileName, ".", -1, CompareMethod.Text) > 0 Then
                strFileExt = Mid(strFileName, InStrRev(strFileName, ".", -1, CompareMethod.Text) + 1, strFileName.Length - InStrRev(strFileName, ".", -1, CompareMethod.Text) + 1)
            End If

            If hshFileTypes.ContainsKey(UCase(strFileExt)) Then
                strContentType = CStr(hshFileTypes(UCase(strFileExt)))
            End If

        End If

        SetContentType = strContentType
    End Function

    ''' <summary>
    ''' Only ActionCount identifies the parent. The first row's RecordID is returned, or -1 when
    ''' there is no row or the value is null.
    ''' </summary>
    Public Function GetRecordID(ByVal intActionCount As Integer, ByVal intRecordTypeID As Integer) As Integer
        'Purpose:   Retrieve the ID of the Parent Record, the attachments belongs to
        'Called By: App_WebForm_GetStream
        'Called To: Database Functions

        Dim db As Database = New SqlDatabase(strConnect)
        Dim dr As SqlDataReader

        Dim intRecordID As Integer = 0

        intRecordID = -1

        Select Case intRecordTypeID
            Case 1      'Call
                strSQL = "SELECT CallID AS RecordID FROM tbl_CallAudit WHERE ActionCount = " & intActionCount.ToString
            Case 2      'Task
                strSQL = "SELECT TaskID AS RecordID FROM tbl_ActionAudit WHERE ActionCount = " & intActionCount.ToString
            Case 8      'Change Request
                strSQL = "SELECT ChangeRequestID AS RecordID FROM tbl_ChangeRequestAudit WHERE ActionCount = " & intActionCount.ToString
        End Select

        dr = db.ExecuteReader(CommandType.Text, strSQL)
        If dr.Read Then
            If Not IsDBNull(dr("RecordID")) Then intRecordID = CType(dr("RecordID"), Integer)
        End If
        dr.Close()
        dr = Nothing

        db = Nothing

        'Return the corresponding record ID
        GetRecordID = intRecordID

    End Function
    ''' <summary>
    ''' Returns True whenever it finishes. A database exception propagates out of Page_Load, because
    ''' the call sits before its Try.
    ''' </summary>
    Public Function Load_FileTypes() As Boolean

        Dim db As Database = New SqlDatabase(strConnect)
        Dim dr As SqlDataReader

        strSQL = "SELECT FileExtension, MimeType FROM tbl_FileTypes"
        dr = db.ExecuteReader(CommandType.Text, strSQL)
        Do While dr.Read = True
            ' Rows where either the extension or the MIME type is null are skipped.
            If Not IsDBNull(dr("FileExtension")) And Not IsDBNull(dr("MimeType")) Then
                ' Extensions that repeat, or that differ only in case, make Hashtable.Add throw an
                ' ArgumentException once they are uppercased.
                hshFileTypes.Add(UCase(CStr(dr("FileExtension"))), dr("MimeType"))
            End If

        Loop
        dr.Close()
        dr = Nothing

        Load_FileTypes = True
    End Function

End Class
