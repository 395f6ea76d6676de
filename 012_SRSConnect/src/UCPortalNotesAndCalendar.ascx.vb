' Shows a logged-in portal client a paged list of the published documents linked to their contact
' record, with an icon for each file type, and declares a second control whose Load handler does
' nothing. On a request that passes the logon or session check, Page_Load bounds the page size,
' loads the file type table into dsFileTypes and calls Show_Documents_By_Page. That method
' resolves the contact from the session username, binds one page of rows to dlDocuments and writes
' the page state to hidden fields and labels. CheckDLDocument formats each bound row and picks its
' icon from dsFileTypes, so the types must be loaded before binding. The Back and Forward handlers
' run after Load and rebind a neighbouring page from the state the previous render stored.
Imports AlreRen.belroLor.Library
Imports System.Configuration
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Public Class MyDocuments
    Inherits System.Web.UI.UserControl
    Private strSQL As String = String.Empty
    ''' <summary>
    ''' Read once when the control is constructed, from the "DSN" connection string, and shared by
    ''' every query in the class.
    ''' </summary>
    Private strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    Private intRegion As Integer = 0
    Private oClientSecurityCheck As New ClientSecurityTools
    Private oClientDetails As New ClientDetails
    ''' <summary>
    ''' Filled through the ByRef argument of Load_FileTypes; it stays Nothing if that query fails,
    ''' and CheckDLDocument then falls back to the default icon.
    ''' </summary>
    Private dsFileTypes As DataSet
    ''' <summary>
    ''' Paging state for one request; intPageNum and intOrderByID keep their defaults of 1 on first
    ''' load and are replaced from the posted fields on postback.
    ''' </summary>
    Private intMaxPages As Integer = 0
    Private intPageSize As Integer = 10
    Private intPageNum As Integer = 1
    Private intTotalRecords As Integer = 0
    Private intOrderByID As Integer = 1
    Private oGlobalSettings As New GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Dim blnIsLogon As Boolean = False
        Dim blnCheck As Boolean = False

        intRegion = oPortalGlobalSettings.Region
        'Check if Client has valid telephone and ID
        blnCheck = oClientSecurityCheck.RunCheck
        If blnCheck = True Then
            blnIsLogon = True
        End If

        ' The configured size is bounded to 1 through 200, so a setting of 0 gives 10 and a
        ' setting of 500 gives 200.
        intPageSize = 10
        intPageSize = oPortalGlobalSettings.PageSize
        If intPageSize < 1 Then
            intPageSize = 10
        End If
        If intPageSize > 200 Then
            intPageSize = 200
        End If

        If Page.IsPostBack = False Then
            If blnIsLogon = True Then
                divMyDocuments.Visible = True
                Load_FileTypes(dsFileTypes)
                Show_Documents_By_Page(intPageNum, intOrderByID)
            Else
                divMyDocuments.Visible = False
            End If

        Else
            'USER HAS A SESSION
            If IsNothing(Session.Item("SYSTEM_USER")) = False Then

                ' The sort choice is carried across postbacks in hdnOrderByID. The page number is
                ' read back from txtPageNum, so this reload shows the current page and a Back or
                ' Forward handler then rebinds the requested page after Load.
                If IsNumeric(hdnOrderByID.Value) Then
                    ' hdnOrderByID holds a string, which VB converts implicitly to the Integer
                    ' field.
                    intOrderByID = hdnOrderByID.Value
                End If
                If IsNumeric(txtPageNum.Value) Then
                    intPageNum = CInt(txtPageNum.Value)
                End If

                Load_FileTypes(dsFileTypes)
                Show_Documents_By_Page(intPageNum, intOrderByID)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns False on any exception and leaves the argument as it was; the column order matters
    ''' because CheckDLDocument reads IconFile by index 3.
    ''' </summary>
    Public Function Load_FileTypes(ByRef objFTDataSet As DataSet) As Boolean
        ' This function will load a dataset with a list of file types
        ' and details of the corresponding icons
        Dim blnLF As Boolean = True 'the value to be returned

        Try ' protected with a try/catch because we are using a new feature
            ' Create a sql database object
            Dim objSQLDBFT As New SqlDatabase(strConnect)

            ' sql command
            strSQL = "SELECT FileExtension, MimeType, SendAsAttachment, IconFile FROM tbl_FileTypes ORDER BY FileTypeID"
            ' get the data we need
            objFTDataSet = objSQLDBFT.ExecuteDataSet(CommandType.Text, strSQL)

            objSQLDBFT = Nothing

        Catch ex As Exception
            blnLF = False
        End Try

        Return blnLF
    End Function
    ''' <summary>
    ''' Expects a ClientDetails object in Session("SYSTEM_USER"); intDirection is only written back
    ''' to hdnDir and plays no part in the query.
    ''' </summary>
    Public Sub Show_Documents_By_Page(ByVal intPageNum As Integer, ByVal intOrderByID As Integer, Optional ByVal intDirection As Integer = 1)
        Dim intRecords As Integer = 0
        Dim objSQLDB As SqlDatabase
        Dim strSQL As String = String.Empty
        Dim strUsername As String = String.Empty
        Dim strEmail As String = String.Empty
        Dim strAliasEmail As String = String.Empty
        Dim readerSQL As SqlDataReader
        Dim objSqlCommand As System.Data.Common.DbCommand
        Dim intStart As Integer = 0
        Dim intSQLVersion As Integer = -1

        ' Get User details
        strUsername = CType(Session("SYSTEM_USER"), ClientDetails).Username

        strEmail = CType(Session("SYSTEM_USER"), ClientDetails).Email
        strAliasEmail = CType(Session("SYSTEM_USER"), ClientDetails).AliasEmail


        ' A request below 1 becomes page 1, so Back from page 1 asks for 0 and still shows page 1.
        If intPageNum < 1 Then
            intPageNum = 1
        Else
            If IsNumeric(Me.hdnMaxPages.Value) Then
                intMaxPages = CInt(Me.hdnMaxPages.Value)
            Else
                intMaxPages = 0
            End If

            ' The cap comes from hdnMaxPages of the previous render, so with 3 pages stored a
            ' request for page 4 shows page 3; when the field is empty, as on first load, no upper
            ' cap applies.
            If intPageNum > intMaxPages And intMaxPages > 0 Then
                intPageNum = intMaxPages
            End If
        End If

        objSQLDB = New SqlDatabase(strConnect)

        Dim strSQLGetContactID As String = String.Empty
        Dim strProspectContactID As String = String.Empty
        ' Get Prospect ID for contact Login
        strSQLGetContactID = "SELECT tbl_VCRMContact.ContactID" _
                             & " FROM tbl_VCRMContact LEFT OUTER JOIN dbo.tbl_VCRMAddresses" _
                             & " ON tbl_VCRMContact.ContactID = tbl_VCRMAddresses.ParentID" _
                             & " WHERE (tbl_VCRMContact.Username = @Username)" _
                             & " AND (tbl_VCRMContact.CanLogon = 1) " _
                             & " AND (tbl_VCRMAddresses.ParentTypeID = 2) AND (tbl_VCRMAddresses.AddressNumber = 1)" _
                             & " AND (tbl_VCRMContact.ToBeDeleted = 0 OR" _
                             & " tbl_VCRMContact.ToBeDeleted IS NULL) " _
                             & " AND (tbl_VCRMContact.IsDisabled = 0 OR" _
                             & " tbl_VCRMContact.IsDisabled IS NULL)"
        ' The username goes in as a parameter, and a Nothing username is sent as an empty string,
        ' which the query treats as an ordinary value.
        Dim objContactCommand As System.Data.Common.DbCommand = objSQLDB.GetSqlStringCommand(strSQLGetContactID)
        objSQLDB.AddInParameter(objContactCommand, "@Username", DbType.String, If(strUsername, String.Empty))
        readerSQL = objSQLDB.ExecuteReader(objContactCommand)
        ' Only the first matching row is used; with no row or a null ContactID the ID stays empty
        ' and the document block below is skipped.
        If readerSQL.Read Then
            If IsDBNull(readerSQL("ContactID")) = False Then
                strProspectContactID = CType(readerSQL("ContactID"), System.Guid).ToString
            Else
                strProspectContactID = ""
            End If
        End If
        readerSQL.Close()
        readerSQL = Nothing

        ' When this is skipped, the paging controls keep their previous state and only the
        ' no-records message at the end is applied.
        If Not strProspectContactID = "" Then
            Dim dsClientDocuments As New DataSet
            Dim objListDLDM As DataList


            ' assign sql statement for this contact
            strSQL = "SELECT tbl_VCRMDocuments.DocumentID, tbl_VCRMDocuments.Version, tbl_VCRMDocuments.CategoryID, tbl_VCRMDocuments.Title, tbl_VCRMDocuments.Filename, tbl_VCRMDocuments.DateEntered, tbl_VCRMDocuments.LastUpdated, tbl_VCRMDocuments.CreatedBy, tbl_VCRMDocuments.LastUpdatedBy, tbl_VCRMDocumentCategory.CategoryName, tbl_Users_1.FirstName AS CreatedByFirstname, tbl_Users_1.LastName AS CreatedByLastname, tbl_Users.FirstName AS LastUpdatedFirstname, tbl_Users.LastName AS LastUpdatedLastName" _
                     & " FROM dbo.tbl_VCRMDocuments LEFT OUTER JOIN tbl_Users ON tbl_VCRMDocuments.LastUpdatedBy = tbl_Users.UserID LEFT OUTER JOIN tbl_Users AS tbl_Users_1 ON tbl_VCRMDocuments.CreatedBy = tbl_Users_1.UserID LEFT OUTER JOIN tbl_VCRMDocumentCategory ON tbl_VCRMDocuments.CategoryID = tbl_VCRMDocumentCategory.CategoryID" _
                     & " WHERE tbl_VCRMDocuments.TypeID = 2 AND dbo.tbl_VCRMDocuments.PublishStatus = 1" _
                     & " AND tbl_VCRMDocuments.ContactID = '{" & strProspectContactID & "}' ORDER BY tbl_VCRMDocuments.LastUpdated DESC"


            'Make sure the basic SQL for sorting is good
            'Handle the paging part of the SQL based on the SQL Server
            intStart = (intPageNum - 1) * intPageSize
            ' A missing or non-numeric SQLVersion setting makes CInt throw, which leaves -1 and
            ' selects the OFFSET syntax; a value of 2008 selects ROW_NUMBER and 2012 or higher
            ' selects OFFSET.
            intSQLVersion = -1

            Try
                intSQLVersion = CInt(ConfigurationManager.AppSettings("SQLVersion"))
            Catch ex As Exception
                intSQLVersion = -1
            End Try

            'ROW_NUMBER() requires SQL Server 2005 or later, OFFSET is for SQL Server 2012 or later
            If intSQLVersion > -1 And intSQLVersion < 2012 Then
                ' ROW_NUMBER counts from 1, the lower bound is exclusive and the upper inclusive. For
                ' example, page 3 with a page size of 10 gives intStart 20 and keeps RowNum 21 to 30.
                strSQL = "WITH CTE AS (SELECT tbl_VCRMDocuments.DocumentID, tbl_VCRMDocuments.Version, tbl_VCRMDocuments.CategoryID, tbl_VCRMDocuments.Title, tbl_VCRMDocuments.Filename, tbl_VCRMDocuments.DateEntered, tbl_VCRMDocuments.LastUpdated, tbl_VCRMDocuments.CreatedBy, tbl_VCRMDocuments.LastUpdatedBy, tbl_VCRMDocumentCategory.CategoryName, tbl_Users_1.FirstName AS CreatedByFirstname, tbl_Users_1.LastName AS CreatedByLastname, tbl_Users.FirstName AS LastUpdatedFirstname, tbl_Users.LastName AS LastUpdatedLastName" _
                         & ", ROW_NUMBER() OVER (ORDER BY tbl_VCRMDocuments.LastUpdated DESC) As RowNum" _
                         & " FROM dbo.tbl_VCRMDocuments LEFT OUTER JOIN tbl_Users ON tbl_VCRMDocuments.LastUpdatedBy = tbl_Users.UserID LEFT OUTER JOIN tbl_Users AS tbl_Users_1 ON tbl_VCRMDocuments.CreatedBy = tbl_Users_1.UserID LEFT OUTER JOIN tbl_VCRMDocumentCategory ON tbl_VCRMDocuments.CategoryID = tbl_VCRMDocumentCategory.CategoryID" _
                         & " WHERE tbl_VCRMDocuments.TypeID = 2 AND tbl_VCRMDocuments.PublishStatus = 1" _
                         & " AND tbl_VCRMDocuments.ContactID = '{" & strProspectContactID & "}')" _
                         & " SELECT * FROM CTE" _
                         & " WHERE RowNum > " & intStart.ToString & " AND RowNum <= " & (intStart + intPageSize).ToString

            Else
                'Default to SQL 2012 and later syntax
                strSQL = strSQL & " OFFSET " & intStart.ToString & " ROWS FETCH NEXT " & intPageSize.ToString & " ROWS ONLY "
            End If

            ' In the OFFSET branch the clause follows the ORDER BY already present in strSQL,
            ' which OFFSET requires; page 3 of size 10 skips 20 rows and fetches 10.
            objSqlCommand = objSQLDB.GetSqlStringCommand(strSQL)
            dsClientDocuments = objSQLDB.ExecuteDataSet(objSqlCommand)
            ' This counts only the rows on the current page, and it is what lblNumRecords shows,
            ' not the total.
            intRecords = dsClientDocuments.Tables(0).Rows.Count

            objListDLDM = dlDocuments
            objListDLDM.DataSource = dsClientDocuments.Tables(0).DefaultView
            objListDLDM.DataBind()

            ' intTotalRecords counts all matching documents, and / gives a Double before Ceiling.
            ' For example, 27 documents with a page size of 10 gives 3.
            Dim objCountCommand As System.Data.Common.DbCommand = objSQLDB.GetSqlStringCommand("SELECT COUNT(*) FROM dbo.tbl_VCRMDocuments WHERE tbl_VCRMDocuments.TypeID = 2 AND tbl_VCRMDocuments.PublishStatus = 1 AND tbl_VCRMDocuments.ContactID = @ContactID")
            ' The ID string came from Guid.ToString, so it parses back into a Guid for the typed
            ' parameter.
            objSQLDB.AddInParameter(objCountCommand, "@ContactID", DbType.Guid, New Guid(strProspectContactID))
            intTotalRecords = CInt(objSQLDB.ExecuteScalar(objCountCommand))
            objCountCommand.Dispose()
            ' The Double from Ceiling is narrowed to Integer on assignment, and the result is
            ' stored in hdnMaxPages to cap the next request.
            intMaxPages = Math.Ceiling(intTotalRecords / intPageSize)

            ' An empty page shows page 0 and disables both buttons and the page box, so the
            ' handlers cannot be used until rows exist.
            If intRecords = 0 Then
                intPageNum = 0
                Me.divPageCount.Visible = False
                Me.btnBack.Enabled = False
                Me.btnForward.Enabled = False
                Me.txtPageNum.Disabled = True
            Else
                Me.divPageCount.Visible = True
                Me.btnBack.Enabled = True
                Me.btnForward.Enabled = True
                Me.txtPageNum.Disabled = False
            End If
            ' These hidden fields and the page box carry the state that Page_Load and the Back and
            ' Forward handlers read on the next postback.
            Me.txtPageNum.Value = intPageNum.ToString
            Me.hdnMaxPages.Value = intMaxPages.ToString
            Me.hdnDir.Value = intDirection.ToString 'Page direction
            Me.hdnOrderByID.Value = intOrderByID 'Sort Order
            Me.lblPageNum.Text = intPageNum.ToString
            Me.lblNumPages.Text = intMaxPages.ToString
            Me.lblNumRecords.Text = intRecords.ToString


            objSqlCommand.Dispose()
            objSqlCommand = Nothing
            dsClientDocuments.Dispose()
            dsClientDocuments = Nothing

        End If
        objSQLDB = Nothing
        ' Also runs when no contact was found, since intRecords then stays 0.
        If intRecords = 0 Then
            Me.ltSysMsg.Text = "<br>&nbsp;<b>No Records To Display</b>"
            dlDocuments.Visible = False
        Else
            Me.ltSysMsg.Text = ""
            dlDocuments.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Runs once for each bound list item and acts only on data rows, not on header, footer or
    ''' separator items.
    ''' </summary>
    Public Sub CheckDLDocument(ByVal objSender As Object, ByVal objArgs As DataListItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim objRowView As DataRowView = objArgs.Item.DataItem

            ' A formatter is built for each row, using the session client's ID so that dates
            ' follow that client's display format.
            Dim objDateFormatter As New DateFormatTools(strConnect, CType(Session("SYSTEM_USER"), ClientDetails).ClientID)

            If IsDBNull(objRowView("DateEntered")) = False Then
                Dim dtValue As Date = CDate(objRowView("DateEntered"))
                CType(objArgs.Item.FindControl("lblDateEntered"), Label).Text = objDateFormatter.DisplayFormat(dtValue, True)
            End If

            If IsDBNull(objRowView("LastUpdated")) = False Then
                Dim dtValue As Date = CDate(objRowView("LastUpdated"))
                CType(objArgs.Item.FindControl("lblLastUpdated"), Label).Text = objDateFormatter.DisplayFormat(dtValue, True)
            End If

            'Set Document Icon
            Dim strFilename As String = String.Empty
            Dim strExtension As String = String.Empty
            Dim strFileTypeIcon As String = String.Empty
            If IsDBNull(objRowView("Filename")) = False Then
                strFilename = CStr(objRowView("Filename"))
                If strFilename <> "" Then
                    'document file found, get extension
                    If InStrRev(strFilename, ".", -1, CompareMethod.Text) > 0 Then
                        ' The text after the last dot is taken; "report.final.pdf" gives "pdf",
                        ' while "report." gives an empty string because the start lies past the
                        ' end, and a name with no dot leaves the extension empty.
                        strExtension = Mid(strFilename, InStrRev(strFilename, ".", -1, CompareMethod.Text) + 1, (strFilename.Length - (InStrRev(strFilename, ".", -1, CompareMethod.Text))) + 1)
                    End If

                    'get the icon for the extension
                    If strExtension <> "" AndAlso dsFileTypes IsNot Nothing Then
                        'match the extension
                        Dim strExpression As String = ""
                        ' DataTable.Select compares strings without regard to case unless
                        ' CaseSensitive is set, so "PDF" also matches a stored "pdf".
                        strExpression = "FileExtension = '" & strExtension & "'"
                        Dim foundRows As DataRow() = dsFileTypes.Tables(0).Select(strExpression)

                        Dim oRow As DataRow
                        'the value is the first item in the array of foundRows
                        If foundRows.Length <> 0 Then
                            oRow = CType(foundRows.GetValue(0), DataRow)

                            ' Index 3 is IconFile in the column order of the Load_FileTypes query.
                            If IsDBNull(oRow(3)) = False Then
                                strFileTypeIcon = CStr(oRow(3))
                            End If
                        End If '(end of match)
                        oRow = Nothing
                        foundRows = Nothing

                    End If '(end of if extension is null or empty)

                End If 'end of if filename is blank

            End If 'end of if filename is dbnull.value

            'placeholder if extension cannot be determined
            If strFileTypeIcon = "" Then
                ' Used when there is no filename, no extension, no loaded type table, no matching
                ' type or a null icon.
                strFileTypeIcon = "editor1.png"
            End If

            ' The path is relative to the page, so the icon folder must sit one level above it.
            CType(objArgs.Item.FindControl("imgDocument"), HtmlImage).Src = "../images/FileIcons/" & strFileTypeIcon

        End If
    End Sub

    ''' <summary>
    ''' Page_Load has already rebound the current page by this point; this handler binds the page
    ''' before it with the stored sort and direction.
    ''' </summary>
    Public Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Dim intDir As Integer = 1

        If IsNumeric(Me.hdnOrderByID.Value) Then
            intOrderByID = CInt(Me.hdnOrderByID.Value)
        Else
            intOrderByID = 1
        End If

        ' txtPageNum holds the page shown in the last render, so subtracting one asks for the
        ' previous page, and the clamp keeps it at 1 or above.
        intPageNum = CInt(Me.txtPageNum.Value)
        intPageNum = intPageNum - 1

        ' The direction is read back from the value last stored in hdnDir and passed through
        ' unchanged; it defaults to 1.
        If IsNumeric(hdnDir.Value) Then
            intDir = hdnDir.Value
        End If

        Show_Documents_By_Page(intPageNum, intOrderByID, intDir)
    End Sub

    ''' <summary>
    ''' Mirrors btnBack_Click but moves one page forward after Page_Load's rebind.
    ''' </summary>
    Public Sub btnForward_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnForward.Click
        Dim intDir As Integer = 1

        If IsNumeric(Me.hdnOrderByID.Value) Then
            intOrderByID = CInt(Me.hdnOrderByID.Value)
        Else
            intOrderByID = 1
        End If

        intPageNum = CInt(Me.txtPageNum.Value)
        ' Going past the last page is clamped by Show_Documents_By_Page, so with 3 pages stored
        ' Forward from page 3 shows page 3 again.
        intPageNum = intPageNum + 1

        If IsNumeric(hdnDir.Value) Then
            intDir = hdnDir.Value
        End If

        Show_Documents_By_Page(intPageNum, intOrderByID, intDir)
    End Sub

End Class

''' <summary>
''' Carries the same connection string, security and settings fields as MyDocuments, but its Load
''' handler takes no action and none of the fields is read.
''' </summary>
Public Class MyCalendar
    Inherits System.Web.UI.UserControl
    Private strSQL As String = String.Empty
    Private strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    Private intRegion As Integer = 0
    Private oClientSecurityCheck As New ClientSecurityTools
    Private oClientDetails As New ClientDetails

    Private oGlobalSettings As New GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

    End Sub
End Class
