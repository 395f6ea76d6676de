' Lists the attachments for one record and deletes a selected attachment, using either a folder on
' disk or a database table depending on the portal's EmailToDB setting. Page_Load reads the
' settings and ensures the upload path ends in a backslash. On first load it takes the record
' identifiers from the query string; on postback it takes them from posted form fields. When the
' hidden page mode is -1 it calls Delete_Attachment, then rebuilds the grid through
' Show_Attachments and binds the page. IsWithinFolder restricts disk access to paths under the
' upload folder.
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Web
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Data
Imports System.Data.Common

Public Class attachments
    Inherits System.Web.UI.Page

    Protected WithEvents pgBody As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents hdnPageMode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnDelFilename As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents dgAttachments As System.Web.UI.WebControls.DataGrid
    Protected WithEvents ltAttachmentList As System.Web.UI.WebControls.Literal

    ''' <summary>
    ''' Read for each page instance when it is created, but only the database branches use it.
    ''' </summary>
    Dim strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    Dim strUploadPath As String = String.Empty
    ''' <summary>
    ''' intPageMode comes from the query string or the hidden field; -1 is the only value that
    ''' triggers a delete.
    ''' </summary>
    Dim intSiteID, intMode, intPageMode As Integer

    ''' <summary>
    ''' These public fields back the properties at the end of the class, and Page_Load resets the
    ''' first three on every request.
    ''' </summary>
    Public _strUpdateGUID As String = String.Empty
    Public _intRecordID As Integer = 0
    Public _intRecordTypeID As Integer = 0
    Public _strJSFileName As String = String.Empty
    ''' <summary>
    ''' Supplies the upload path, site ID and the EmailToDB switch that selects disk or database
    ''' storage.
    ''' </summary>
    Public oPortalGlobalSettings As New PortalGlobalSettings()

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim blnEmailToDB As Boolean = False
        Dim strFilename As String = String.Empty
        strUploadPath = oPortalGlobalSettings.UploadPath
        intSiteID = oPortalGlobalSettings.SiteID
        blnEmailToDB = oPortalGlobalSettings.EmailToDB

        ' Cleared so that a missing or non-numeric parameter leaves 0 or an empty GUID.
        _intRecordID = 0
        _intRecordTypeID = 0
        _strUpdateGUID = String.Empty


        'Check if the last character of the path is "\".  If not, append "\" at the end.
        If Len(strUploadPath) Then
            If Mid(strUploadPath, Len(strUploadPath), 1) <> "\" Then
                strUploadPath = strUploadPath & "\"
            End If
        End If

        If Page.IsPostBack = False Then  'Page loaded for the first time.
            ' The range check keeps CInt from overflowing. For example, "99999999999" fails the
            ' check and intPageMode stays 0.
            If IsNumeric(Request.QueryString("pagemode")) AndAlso Math.Abs(CDbl(Request.QueryString("pagemode"))) <= Integer.MaxValue Then
                intPageMode = CInt(Request.QueryString("pagemode"))
            End If

            If IsNumeric(Request.QueryString("recordid")) Then
                _intRecordID = CInt(Request.QueryString("recordid"))
            End If

            If IsNumeric(Request.QueryString("recordtypeid")) Then
                _intRecordTypeID = CInt(Request.QueryString("recordtypeid"))
            End If
            ' This is Nothing when the parameter is absent, and later concatenation treats Nothing
            ' as an empty string.
            _strUpdateGUID = Request.QueryString("updateguid")

            Call Show_Attachments(blnEmailToDB, _intRecordID, _intRecordTypeID, _strUpdateGUID)

            pgBody.Attributes.Add("topmargin", "0")
            pgBody.Attributes.Add("leftmargin", "0")

            ' Both hidden fields are reset so that the next postback deletes nothing unless they
            ' are set again before posting.
            hdnDelFilename.Value = ""

            hdnPageMode.Value = 0

            Page.DataBind()
            Exit Sub
        Else  'Postback condition.
            If IsNumeric(hdnPageMode.Value) Then
                intPageMode = CInt(hdnPageMode.Value)
            End If

            '*** Retrieve posted parameters
            _strUpdateGUID = Request.Form("updateguid")

            If IsNumeric(Request.Form("recordid")) Then
                _intRecordID = CInt(Request.Form("recordid"))
            Else
                _intRecordID = 0
            End If

            If IsNumeric(Request.Form("recordtypeid")) Then
                _intRecordTypeID = CInt(Request.Form("recordtypeid"))
            Else
                _intRecordTypeID = 0
            End If

            ' Only -1 has an action, and any other mode simply redisplays the list.
            Select Case intPageMode
                Case -1 'Delete an attachment.
                    strFilename = hdnDelFilename.Value
                    If strFilename <> "" Then
                        Call Delete_Attachment(blnEmailToDB, _strUpdateGUID, _intRecordID, _intRecordTypeID, strFilename)
                    End If

                    ' Clearing these fields stops a later postback from repeating the same delete.
                    hdnDelFilename.Value = String.Empty
                    hdnPageMode.Value = 0
            End Select

            ' The list is rebuilt after any delete so that the grid reflects the removal.
            Call Show_Attachments(blnEmailToDB, _intRecordID, _intRecordTypeID, _strUpdateGUID)
            Page.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' The parameters shadow the class fields of the same names. Every path returns True.
    ''' </summary>
    Function Show_Attachments(ByVal blnEmailToDB As Boolean, ByVal _intRecordID As Integer, ByVal _intRecordTypeID As Integer, ByVal _strUpdateGUID As String) As Boolean
        'Purpose : Populates the list of attachments to the datagrid
        Dim strFolder As String = String.Empty
        If blnEmailToDB = False Then
            'Out to disk
            Dim oDS As New DataSet
            Dim oDT As DataTable
            Dim oRow As DataRow
            Dim objColumn As DataColumn
            Dim arrFiles() As String
            Dim strFile As String = String.Empty


            With oDS
                .DataSetName = "Attachments"
            End With

            oDT = New DataTable
            oDT.TableName = "Attachments"

            '*** FileName
            objColumn = New DataColumn()
            ' Both columns are strings, and FileSize holds the byte count as text.
            objColumn.DataType = System.Type.GetType("System.String")
            objColumn.ColumnName = "FileName"
            oDT.Columns.Add(objColumn)

            '*** FileSize
            objColumn = New DataColumn()
            objColumn.DataType = System.Type.GetType("System.String")
            objColumn.ColumnName = "FileSize"
            oDT.Columns.Add(objColumn)

            oDS.Tables.Add(oDT)

            ' For example, an upload path of "D:\Uploads\", GUID "abc" and record 42 give
            ' "D:\Uploads\abc_42\". A GUID containing ".." that resolves outside the upload path
            ' fails the check and leaves the list empty.
            strFolder = strUploadPath & _strUpdateGUID & "_" & _intRecordID.ToString() & "\"
            If IsWithinFolder(strUploadPath, strFolder) AndAlso Directory.Exists(strFolder) Then
                ' Only files directly in the folder are listed, not files in subfolders.
                arrFiles = Directory.GetFiles(strFolder)
                For Each strFile In arrFiles
                    Dim oFile As FileInfo = New FileInfo(strFile)
                    oRow = oDT.NewRow
                    oRow("FileName") = oFile.Name
                    oRow("FileSize") = oFile.Length.ToString()
                    oDT.Rows.Add(oRow)
                    oFile = Nothing
                Next
            End If

            ' The grid is bound even when the table has no rows, which shows an empty list.
            dgAttachments.DataSource = oDS.Tables("Attachments").DefaultView
            dgAttachments.DataBind()

            oDT.Dispose()
            oDT = Nothing

            oDS.Dispose()
            oDS = Nothing
        Else
            'Out to database

            Dim oData As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
            Dim oDS As New DataSet
            Dim SQL As String = String.Empty

            intMode = 0

            ' Record type 1 reads the call attachment table and type 2 reads the task table. Both
            ' queries filter only by UpdateGUID, not by record ID, and order rows by SeqNum.
            Select Case _intRecordTypeID
                Case 1 'Call
                    SQL = "SELECT tbl_CallAuditAttach.CallID, " & _
                          "1 AS RecordTypeID, tbl_CallAuditAttach.ActionCount, " & _
                          "tbl_CallAuditAttach.SeqNum, tbl_CallAuditAttach.FileName, " & _
                          "tbl_CallAuditAttach.FileSize, tbl_CallAuditAttach.SiteID " & _
                          "FROM tbl_CallAuditAttach " & _
                          "WHERE UpdateGUID = @UpdateGUID " & _
                          "ORDER BY SeqNum"

                Case 2 'Task
                    SQL = "SELECT tbl_ActionAuditAttach.TaskID, " & _
                          "2 AS RecordTypeID, tbl_ActionAuditAttach.ActionCount, " & _
                          "tbl_ActionAuditAttach.SeqNum, tbl_ActionAuditAttach.FileName, " & _
                          "tbl_ActionAuditAttach.FileSize, tbl_ActionAuditAttach.SiteID " & _
                          "FROM tbl_ActionAuditAttach " & _
                          "WHERE UpdateGUID = @UpdateGUID " & _
                          "ORDER BY SeqNum"
            End Select

            Dim oCmd As DbCommand = oData.GetSqlStringCommand(SQL)
            ' The GUID is passed as a parameter and is not concatenated into the SQL text.
            oData.AddInParameter(oCmd, "@UpdateGUID", DbType.String, _strUpdateGUID)
            oDS = oData.ExecuteDataSet(oCmd)

            dgAttachments.DataSource = oDS.Tables(0).DefaultView
            dgAttachments.DataBind()

            oDS.Dispose()
            oDS = Nothing
            oData = Nothing
        End If

        Return True
    End Function

    ''' <summary>
    ''' The file name comes from the hidden field that the client posted. Every path returns True,
    ''' whether or not anything was deleted.
    ''' </summary>
    Function Delete_Attachment(ByVal blnEmailToDB As Boolean, ByVal _strUpdateGUID As String, ByVal _intRecordID As Integer, ByVal _intRecordTypeID As Integer, ByVal strFileName As String) As Boolean
        'Purpose : Deletes the selected file from the server directory or database table
        Dim strSQL As String = String.Empty

        If blnEmailToDB = False Then
            'Out to disk
            Dim strFolder As String = String.Empty


            strFolder = strUploadPath & _strUpdateGUID & "_" & _intRecordID.ToString() & "\"
            ' The posted name is joined onto the record folder that Show_Attachments lists.
            strFileName = strFolder & strFileName

            Try
                ' The folder must lie under the upload path and the file must lie under the
                ' folder. For example, "..\x.txt" resolves to the upload root rather than the
                ' folder, so it is not deleted. Exceptions from the delete are discarded.
                If IsWithinFolder(strUploadPath, strFolder) AndAlso IsWithinFolder(strFolder, strFileName) Then
                    File.Delete(strFileName)
                End If
            Catch ex As Exception
            End Try
        Else
            'Out to database

            Select Case _intRecordTypeID
                Case 1 'Call
                    ' This removes every row that has this GUID and file name, so duplicate rows
                    ' go together.
                    strSQL = "DELETE FROM tbl_CallAuditAttach WHERE UpdateGUID = @UpdateGUID AND FileName = @FileName"
                Case 2 'Task
                    strSQL = "DELETE FROM tbl_ActionAuditAttach WHERE UpdateGUID = @UpdateGUID AND FileName = @FileName"
            End Select

            Dim oData As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
            ' Database errors are discarded and the page just redisplays the list.
            Try
                Dim oCmd As DbCommand = oData.GetSqlStringCommand(strSQL)
                oData.AddInParameter(oCmd, "@UpdateGUID", DbType.String, _strUpdateGUID)
                oData.AddInParameter(oCmd, "@FileName", DbType.String, strFileName)
                oData.ExecuteNonQuery(oCmd)
            Catch ex As Exception
            End Try

            oData = Nothing
        End If

        Return True
    End Function

    ''' <summary>
    ''' Resolves both paths to absolute form and tests whether strPath lies strictly inside strBase,
    ''' ignoring case. The trailing separator stops "D:\Up" from matching "D:\Upload\x". The length
    ''' test rejects the base itself. An empty base means the current directory. Any exception from
    ''' GetFullPath, such as for invalid characters or Nothing, returns False.
    ''' </summary>
    Private Function IsWithinFolder(ByVal strBase As String, ByVal strPath As String) As Boolean
        Try
            Dim strFullBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(strBase), ".", strBase))
            If Not strFullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                strFullBase = strFullBase & Path.DirectorySeparatorChar
            End If
            Dim strFullPath As String = Path.GetFullPath(strPath)
            Return strFullPath.Length > strFullBase.Length AndAlso strFullPath.StartsWith(strFullBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Header and footer rows are skipped. Each data row gets client handlers that receive the row
    ''' element itself.
    ''' </summary>
    Sub CheckAttachment(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        'Purpose : Adds the click handlers to the datagrid items
        Dim drvData As DataRowView

        'Execute the following block for Datagrid items only
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            'Retrieve the rows in the table/dataset
            drvData = objArgs.Item.DataItem

            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this);"
            objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this);"
        End If
    End Sub

    ''' <summary>
    ''' The four properties read and write the public fields directly. Page_Load overwrites the
    ''' first three on each request, so values set before Load are replaced.
    ''' </summary>
    Public Property UpdateGUID() As String
        Get
            Return _strUpdateGUID
        End Get
        Set(ByVal Value As String)
            _strUpdateGUID = Value
        End Set
    End Property

    Public Property RecordID() As Integer
        Get
            Return _intRecordID
        End Get
        Set(ByVal Value As Integer)
            _intRecordID = Value
        End Set
    End Property

    Public Property RecordTypeID() As Integer
        Get
            Return _intRecordTypeID
        End Get
        Set(ByVal Value As Integer)
            _intRecordTypeID = Value
        End Set
    End Property

    Public Property JSFileName() As String
        Get
            Return _strJSFileName
        End Get
        Set(ByVal Value As String)
            _strJSFileName = Value
        End Set
    End Property

End Class
