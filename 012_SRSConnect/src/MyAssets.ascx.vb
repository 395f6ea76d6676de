' Renders a paged list of the signed-in client's assets inside a user control. Page_Load runs the
' client security check, which supplies the username for the contact lookup and the client ID for
' date formatting, then binds one page through Show_Assets_By_Page. That method turns the username
' into a contact GUID, fetches one page of assets plus a total count, and writes the page number,
' page count, direction and order ID back into form fields. On postback those fields are read
' again, so the back and forward handlers only step the page number and let Show_Assets_By_Page
' clamp it.
Imports System
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports AlreRen.belroLor.Library

Public Class MyAssets
    Inherits System.Web.UI.UserControl

    Dim strSQL As String = String.Empty
    ''' <summary>
    ''' Read when the control is constructed, so a missing "DSN" connection string fails before
    ''' Page_Load runs.
    ''' </summary>
    Dim strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    Dim intRegion As Integer = 0

    ''' <summary>
    ''' Paging state lasts only for one request; each request refills it from the portal settings
    ''' and from the posted fields txtPageNum, hdnMaxPages and hdnOrderByID.
    ''' </summary>
    Dim intMaxPages As Integer = 0
    Dim intPageSize As Integer = 10
    Dim intPageNum As Integer = 1
    Dim intTotalRecords As Integer = 0
    Dim intOrderByID As Integer = 1

    Dim oClientSecurityCheck As New ClientSecurityTools
    Private oGlobalSettings As New GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings
    Public oDateFormatTools As DateFormatTools

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim bGotClientDetails As Boolean = False


        intRegion = oPortalGlobalSettings.Region

        If oClientSecurityCheck.RunCheck = True Then
            bGotClientDetails = True

            ' Only built when the check passes; CheckDLAsset formats every bound date through it,
            ' so rows must not be bound without a passed check.
            oDateFormatTools = New DateFormatTools(strConnect, oClientSecurityCheck.ClientDetails.ClientID)
        End If

        intPageSize = 10
        intPageSize = oPortalGlobalSettings.PageSize
        ' Keeps the portal setting between 1 and 200, so a zero setting cannot divide by zero in
        ' the page-count math and a huge one cannot pull a whole table in one page.
        If intPageSize < 1 Then intPageSize = 10
        If intPageSize > 200 Then intPageSize = 200

        If Not (Page.IsPostBack) Then

            If bGotClientDetails = True Then
                divMyAssets.Visible = True
                ' The first render always starts on page 1 with direction 1.
                Show_Assets_By_Page(intPageNum, intOrderByID, 1)
            Else
                divMyAssets.Visible = False
            End If

        Else
            ' Postbacks rebind only when a system user is in session; otherwise nothing is bound
            ' during Load.
            If Not (IsNothing(Session("SYSTEM_USER"))) Then

                If IsNumeric(hdnOrderByID.Value) Then
                    intOrderByID = CInt(hdnOrderByID.Value)
                End If
                If IsNumeric(txtPageNum.Value) Then intPageNum = CInt(txtPageNum.Value)
                ' On a postback this binds the current page first. The back and forward click handlers run
                ' after Load and bind again with their own page.
                Show_Assets_By_Page(intPageNum, intOrderByID, 1)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Precondition: RunCheck must already have filled ClientDetails, which Page_Load does before
    ''' any caller runs. intDirection is only stored in hdnDir for the next postback.
    ''' </summary>
    Public Sub Show_Assets_By_Page(intPageNum As Integer, intOrderByID As Integer, intDirection As Integer)
        Dim i As Integer = 0

        Dim strUsername As String = String.Empty
        Dim strEmail As String = String.Empty
        Dim strAliasEmail As String = String.Empty
        Dim strContactID As String = String.Empty

        strUsername = oClientSecurityCheck.ClientDetails.Username
        strEmail = oClientSecurityCheck.ClientDetails.Email
        strAliasEmail = oClientSecurityCheck.ClientDetails.AliasEmail

        ' Below 1 becomes 1; above the page count saved in hdnMaxPages by the previous render
        ' becomes that count. Example: on the last of 3 pages, forward asks for 4 and gets 3. When
        ' hdnMaxPages is blank or 0 there is no upper clamp, and a page past the end returns no
        ' rows.
        If intPageNum < 1 Then
            intPageNum = 1
        Else
            If IsNumeric(hdnMaxPages.Value) Then
                intMaxPages = CInt(hdnMaxPages.Value)
            Else
                intMaxPages = 0
            End If
            If (intPageNum > intMaxPages And intMaxPages > 0) Then intPageNum = intMaxPages
        End If

        Dim db As SqlDatabase = New SqlDatabase(strConnect)
        Dim strSQL As String = String.Empty
        Dim strParentID As String = ""

        ' Maps the username to a contact GUID; the contact must be allowed to log on, not be
        ' flagged for deletion or disabled, and have a first address row of parent type 2. Only
        ' the first row read is used.
        strSQL = "SELECT dbo.tbl_VCRMContact.ContactID FROM dbo.tbl_VCRMContact LEFT OUTER JOIN dbo.tbl_VCRMAddresses ON dbo.tbl_VCRMContact.ContactID = dbo.tbl_VCRMAddresses.ParentID WHERE (dbo.tbl_VCRMContact.Username = @Username) AND (dbo.tbl_VCRMContact.CanLogon = 1)  AND (dbo.tbl_VCRMAddresses.ParentTypeID = 2) AND (dbo.tbl_VCRMAddresses.AddressNumber = 1) AND (dbo.tbl_VCRMContact.ToBeDeleted = 0 OR dbo.tbl_VCRMContact.ToBeDeleted IS NULL)  AND (dbo.tbl_VCRMContact.IsDisabled = 0 OR dbo.tbl_VCRMContact.IsDisabled IS NULL)"
        Dim dbContactCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(dbContactCommand, "@Username", DbType.String, strUsername)
        Dim sdr As SqlDataReader = db.ExecuteReader(dbContactCommand)

        If sdr.Read Then
            If Not (IsDBNull(sdr("ContactID"))) Then
                strParentID = CType(sdr("ContactID"), Guid).ToString
            Else
                strParentID = ""
            End If
        End If
        sdr.Close()
        sdr = Nothing
        dbContactCommand.Dispose()

        ' With no matching contact nothing is queried or bound, i stays 0, and only the no-records
        ' message is set.
        If Not (strParentID = "") Then

            Dim ds As New DataSet

            strSQL = "SELECT dbo.tbl_VersaAssets.AssetID, dbo.tbl_VersaAssets.AssetDisplayID, dbo.tbl_VersaAssets.LastUpdated, dbo.tbl_VersaAssetTypes.AssetTypeID, dbo.tbl_VersaAssetTypes.AssetType, dbo.tbl_VersaAssetStatus.AssetStatusID, dbo.tbl_VersaAssetStatus.AssetStatus FROM dbo.tbl_VersaAssets INNER JOIN dbo.tbl_VersaAssetTypes ON dbo.tbl_VersaAssetTypes.AssetTypeID = dbo.tbl_VersaAssets.AssetTypeID INNER JOIN dbo.tbl_VersaAssetStatus ON dbo.tbl_VersaAssetStatus.AssetStatusID = dbo.tbl_VersaAssets.AssetStatusID WHERE (dbo.tbl_VersaAssets.ContactIDGUID = @ContactID) ORDER BY dbo.tbl_VersaAssets.LastUpdated DESC"

            Dim dbCommand As Common.DbCommand

            Dim intStartRow As Integer = 0
            ' Number of rows to skip. Example: page 3 with a page size of 10 gives 20, so rows 21
            ' to 30 come back.
            intStartRow = (intPageNum - 1) * intPageSize

            Dim intSqlVersion As Integer = -1
            Try
                intSqlVersion = ConfigurationManager.AppSettings("SQLVersion")
            Catch ex As Exception
                intSqlVersion = -1
            End Try

            ' A configured value from 0 to 2011 selects the ROW_NUMBER CTE, keeping RowNum above
            ' the start and up to start plus page size; any other value, including -1 when the
            ' setting cannot be converted, appends OFFSET/FETCH to the ORDER BY query built above.
            If (intSqlVersion > -1 And intSqlVersion < 2012) Then
                strSQL = "WITH CTE AS (SELECT dbo.tbl_VersaAssets.AssetID, dbo.tbl_VersaAssets.AssetDisplayID, dbo.tbl_VersaAssets.LastUpdated, dbo.tbl_VersaAssetTypes.AssetTypeID, dbo.tbl_VersaAssetTypes.AssetType, dbo.tbl_VersaAssetStatus.AssetStatusID, dbo.tbl_VersaAssetStatus.AssetStatus, ROW_NUMBER() OVER (ORDER BY dbo.tbl_VersaAssets.LastUpdated DESC) As RowNum FROM dbo.tbl_VersaAssets INNER JOIN dbo.tbl_VersaAssetTypes ON dbo.tbl_VersaAssetTypes.AssetTypeID = dbo.tbl_VersaAssets.AssetTypeID INNER JOIN dbo.tbl_VersaAssetStatus ON dbo.tbl_VersaAssetStatus.AssetStatusID = dbo.tbl_VersaAssets.AssetStatusID WHERE (dbo.tbl_VersaAssets.ContactIDGUID = @ContactID) ) SELECT * FROM CTE WHERE RowNum > " & intStartRow.ToString & " AND RowNum <= " & CStr(intStartRow + intPageSize).ToString
            Else
                strSQL = strSQL & " OFFSET " & intStartRow.ToString & " ROWS FETCH NEXT " & intPageSize.ToString & " ROWS ONLY "
            End If

            dbCommand = db.GetSqlStringCommand(strSQL)
            db.AddInParameter(dbCommand, "@ContactID", DbType.Guid, New Guid(strParentID))
            ds = db.ExecuteDataSet(dbCommand)

            ' i is the row count of this page only, and it is what lblNumRecords shows.
            i = ds.Tables(0).Rows.Count

            dlAssets.DataSource = ds.Tables(0).DefaultView
            dlAssets.DataBind()

            ' Uses the same joins and filter as the page query, so the page count matches the rows
            ' that paging can reach.
            Dim dbCountCommand As Common.DbCommand = db.GetSqlStringCommand("SELECT COUNT(*) FROM dbo.tbl_VersaAssets INNER JOIN dbo.tbl_VersaAssetTypes ON dbo.tbl_VersaAssetTypes.AssetTypeID = dbo.tbl_VersaAssets.AssetTypeID INNER JOIN dbo.tbl_VersaAssetStatus ON dbo.tbl_VersaAssetStatus.AssetStatusID = dbo.tbl_VersaAssets.AssetStatusID WHERE (dbo.tbl_VersaAssets.ContactIDGUID = @ContactID)")
            db.AddInParameter(dbCountCommand, "@ContactID", DbType.Guid, New Guid(strParentID))
            intTotalRecords = CInt(db.ExecuteScalar(dbCountCommand))
            dbCountCommand.Dispose()

            ' The / operator divides as floating point, so the ceiling rounds a partial page up.
            ' Example: 23 records at 10 per page gives 2.3, so 3 pages.
            intMaxPages = CInt(Math.Ceiling(intTotalRecords / intPageSize))

            ' An empty page shows page number 0 and disables both buttons and the page box.
            If i = 0 Then
                intPageNum = 0

                divPageCount.Visible = False

                btnBack.Enabled = False
                btnForward.Enabled = False

                txtPageNum.Disabled = True
            Else
                divPageCount.Visible = True

                btnBack.Enabled = True
                btnForward.Enabled = True

                txtPageNum.Disabled = False
            End If

            ' These fields carry the state into the next postback, where Page_Load and the click
            ' handlers read it back.
            txtPageNum.Value = intPageNum.ToString
            hdnMaxPages.Value = intMaxPages.ToString
            hdnDir.Value = intDirection.ToString
            hdnOrderByID.Value = CStr(intOrderByID)

            lblPageNum.Text = intPageNum.ToString
            lblNumPages.Text = intMaxPages.ToString
            lblNumRecords.Text = i.ToString

            dbCommand.Dispose()
            dbCommand = Nothing

            ds.Dispose()
            ds = Nothing

        End If

        db = Nothing

        If i = 0 Then
            ltSysMsg.Text = "<br /><b>No Records To Display</b>"
        Else
            ltSysMsg.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Runs for each DataList item. Only data and alternating items carry a DataRowView, so header,
    ''' footer and separator items are skipped. A non-null LastUpdated is written into the item's
    ''' lblLastUpdated label in the client's date format.
    ''' </summary>
    Public Sub CheckDLAsset(objSender As Object, objArgs As System.Web.UI.WebControls.DataListItemEventArgs)

        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim drv As DataRowView = objArgs.Item.DataItem
            Dim intAssetID As Integer = 0
            Dim lastupdated As String = ""
            Dim dtDate As DateTime
            Dim strAssetDisplayID As String = ""

            If Not IsDBNull(drv("AssetID")) Then
                intAssetID = drv("AssetID")
            End If
            If Not IsDBNull(drv("AssetDisplayID")) Then
                strAssetDisplayID = drv("AssetDisplayID")
            End If
            If Not IsDBNull(drv("LastUpdated")) Then
                dtDate = drv("LastUpdated")
                CType(objArgs.Item.FindControl("lblLastUpdated"), Label).Text = oDateFormatTools.DisplayFormat(dtDate, True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads the order and page from the posted fields, steps back one and keeps the stored
    ''' direction; going below page 1 is corrected in Show_Assets_By_Page.
    ''' </summary>
    Public Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click

        If IsNumeric(hdnOrderByID.Value) Then
            intOrderByID = CInt(hdnOrderByID.Value)
        Else
            intOrderByID = 1
        End If
        If IsNumeric(txtPageNum.Value) Then intPageNum = CInt(txtPageNum.Value)
        intPageNum = intPageNum - 1
        Dim intDir As Integer = 1
        If IsNumeric(hdnDir.Value) Then
            intDir = CInt(hdnDir.Value)
        End If
        Show_Assets_By_Page(intPageNum, intOrderByID, intDir)
    End Sub

    ''' <summary>
    ''' Same as btnBack_Click but one page forward; running past the last page is clamped to
    ''' hdnMaxPages.
    ''' </summary>
    Public Sub btnForward_Click(sender As Object, e As EventArgs) Handles btnForward.Click
        If IsNumeric(hdnOrderByID.Value) Then
            intOrderByID = CInt(hdnOrderByID.Value)
        Else
            intOrderByID = 1
        End If
        If IsNumeric(txtPageNum.Value) Then intPageNum = CInt(txtPageNum.Value)
        intPageNum = intPageNum + 1
        Dim intDir As Integer = 1
        If IsNumeric(hdnDir.Value) Then
            intDir = CInt(hdnDir.Value)
        End If
        Show_Assets_By_Page(intPageNum, intOrderByID, intDir)
    End Sub

End Class
