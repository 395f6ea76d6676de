' Lists the signed-in client's saved form records in a grid, newest first, with a "No Records To
' Display" message when there are none. Page_Load stores the portal region and runs the client
' security check, and Show_Forms runs only if that check passes. Show_Forms turns the session
' username into a contact ID, then loads that contact's form records and binds them to the grid.
' CheckForm runs for each bound row, adding click scripts and a last-updated date formatted by the
' region that Page_Load stored.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports AlreRen.belroLor.Library
Imports StringBuilder = System.Text.StringBuilder
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration


Public Class MyForms
    Inherits System.Web.UI.UserControl

    Protected WithEvents gvHolder As HtmlGenericControl
    Protected WithEvents gvForms As GridView
    Protected WithEvents ltSysMsg As Literal
    Dim strSQL As String = String.Empty
    ''' <summary>
    ''' Read when the control is constructed; if there is no "DSN" connection string entry, reading
    ''' ConnectionString throws.
    ''' </summary>
    Dim strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    ''' <summary>
    ''' Stays 0 until Page_Load sets it, so CheckForm would use its fallback date format if rows
    ''' were bound earlier.
    ''' </summary>
    Dim intRegion As Integer = 0
    Dim oClientSecurityCheck As New ClientSecurityTools
    Dim oClientDetails As New ClientDetails
    Dim oGlobalSettings As New GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' CheckForm formats dates with intRegion during binding, so it is set before Show_Forms runs.
        intRegion = oPortalGlobalSettings.Region
        ' A signed-in client sees the holder with their forms.
        gvHolder.Visible = oClientSecurityCheck.RunCheck()
        If gvHolder.Visible Then Show_Forms()
    End Sub


    Public Sub Show_Forms()
        Dim intRows As Integer = 0
        Dim strUsername As String = String.Empty
        Dim strClientEmail As String = String.Empty
        Dim strClientAliasEmail As String = String.Empty
        ' Session("SYSTEM_USER") must hold a ClientDetails; if it is empty, these property reads
        ' throw NullReferenceException.
        strUsername = CType(Session("SYSTEM_USER"), ClientDetails).Username
        strClientEmail = CType(Session("SYSTEM_USER"), ClientDetails).Email
        strClientAliasEmail = CType(Session("SYSTEM_USER"), ClientDetails).AliasEmail
        Dim oData As New SqlDatabase(strConnect)
        Dim strQuery As String = String.Empty
        Dim strClientID As String = String.Empty
        Dim oReader As SqlDataReader
        Dim oDataset As DataSet
        Dim oCommand As System.Data.Common.DbCommand
        Dim dv As DataView
        ' Only an active contact (can log on, not flagged for deletion, not disabled) qualifies.
        ' Because the WHERE tests address columns, the contact also needs an address row with
        ' ParentTypeID 2 and AddressNumber 1.
        strQuery = "SELECT dbo.tbl_VCRMContact.ContactID "
        strQuery += "FROM dbo.tbl_VCRMContact LEFT OUTER JOIN dbo.tbl_VCRMAddresses ON dbo.tbl_VCRMContact.ContactID = dbo.tbl_VCRMAddresses.ParentID "
        strQuery += "WHERE (dbo.tbl_VCRMContact.Username = @Username) AND (dbo.tbl_VCRMContact.CanLogon = 1) "
        strQuery += " AND (dbo.tbl_VCRMAddresses.ParentTypeID = 2) AND (dbo.tbl_VCRMAddresses.AddressNumber = 1) AND (dbo.tbl_VCRMContact.ToBeDeleted = 0 OR dbo.tbl_VCRMContact.ToBeDeleted IS NULL) "
        strQuery += " AND (dbo.tbl_VCRMContact.IsDisabled = 0 OR dbo.tbl_VCRMContact.IsDisabled IS NULL)"
        oCommand = oData.GetSqlStringCommand(strQuery)
        oData.AddInParameter(oCommand, "@Username", DbType.String, strUsername)
        oReader = CType(oData.ExecuteReader(oCommand), SqlDataReader)
        ' Only the first matching row is used; with no match, strClientID stays empty and the
        ' forms query is skipped.
        If oReader.Read Then
            If Not IsDBNull(oReader.Item("ContactID")) Then
                ' The Guid is kept as a string, so the empty-string test below means "no contact
                ' found".
                strClientID = CType(oReader.Item("ContactID"), Guid).ToString()
            Else
                strClientID = ""
            End If
        End If

        ' The reader is closed before the second command runs on the same database object.
        oReader.Close()
        oReader = Nothing
        oCommand.Dispose()
        oCommand = Nothing

        If strClientID <> "" Then
            oDataset = New DataSet
            ' Form records of RecordTypeID 11 for this contact are joined to their status row by
            ' form, instance and record (RecordID matches ResponseID). Records without a status
            ' row are left out.
            strQuery = "SELECT dbo.tbl_RecordForms.RecordID, dbo.tbl_RecordForms.RecordTypeID, dbo.tbl_RecordForms.FormID, dbo.tbl_RecordForms.InstanceID, dbo.tbl_VFCTForms.FormName, dbo.tbl_VFCTFormStatus.LastUpdated "
            strQuery += "FROM dbo.tbl_RecordForms INNER JOIN dbo.tbl_VFCTFormStatus ON dbo.tbl_RecordForms.FormID = dbo.tbl_VFCTFormStatus.FormID AND dbo.tbl_RecordForms.RecordID = dbo.tbl_VFCTFormStatus.ResponseID AND dbo.tbl_RecordForms.InstanceID = dbo.tbl_VFCTFormStatus.InstanceID INNER JOIN dbo.tbl_VFCTForms ON dbo.tbl_RecordForms.FormID = dbo.tbl_VFCTForms.FormID "
            strQuery += "WHERE(dbo.tbl_RecordForms.RecordTypeID = 11) AND (dbo.tbl_RecordForms.ContactID = @ContactID) "

            strQuery += "ORDER BY dbo.tbl_VFCTFormStatus.LastUpdated DESC"

            oCommand = oData.GetSqlStringCommand(strQuery)
            oData.AddInParameter(oCommand, "@ContactID", DbType.Guid, New Guid(strClientID))
            oDataset = oData.ExecuteDataSet(oCommand)
            ' When no contact was found, intRows stays 0 and the empty-list message is shown.
            intRows = oDataset.Tables(0).Rows.Count

            dv = oDataset.Tables(0).DefaultView
            gvForms.DataSource = dv
            gvForms.DataBind()
            oCommand.Dispose()
            oCommand = Nothing
            oDataset.Dispose()
            oDataset = Nothing
        End If
        oData = Nothing

        If intRows = 0 Then
            ltSysMsg.Text = "<br /><b>No Records To Display</b>"
        Else
            ltSysMsg.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Header and footer rows pass through unchanged; only data rows get scripts and a date.
    ''' </summary>
    Public Sub CheckForm(ByVal Sender As Object, ByVal e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim drv As DataRowView = CType(e.Row.DataItem, DataRowView)
            Dim dtLastUpdated As Date
            Dim strPrettyDate As String
            Dim intFormID As Integer = 0
            Dim intInstanceID As Integer = 0
            Dim strFormName As String = ""

            ' A null FormID or InstanceID is passed to the scripts as "0".
            If Not IsDBNull(drv("FormID")) Then
                intFormID = CInt(drv("FormID"))
            End If

            If Not IsDBNull(drv("InstanceID")) Then
                intInstanceID = CInt(drv("InstanceID"))
            End If

            If Not IsDBNull(drv("FormName")) Then
                strFormName = CStr(drv("FormName"))
                ' The name goes inside a single-quoted script argument, so apostrophes get a
                ' backslash: "O'Brien Form" becomes "O\'Brien Form".
                strFormName = Replace(strFormName, "'", "\'")
            End If

            e.Row.Attributes("onclick") = "cmdRecordClick(this, '" & intFormID.ToString & "', '" & intInstanceID.ToString & "', '" & strFormName & "');"
            e.Row.Attributes("ondblclick") = "cmdRecordDblClick(this, '" & intFormID.ToString & "', '" & intInstanceID.ToString & "', '" & strFormName & "');"
            ' The row template must hold a Label with ID "lastdate"; without it, this is Nothing
            ' and setting its text throws when LastUpdated has a value.
            Dim lastdate As Label = CType(e.Row.FindControl("lastdate"), Label)

            If Not IsDBNull(drv("LastUpdated")) Then
                dtLastUpdated = CDate(drv("LastUpdated"))
                ' The two Mil regions use a 24-hour clock, and the other regions use 12-hour with
                ' AM/PM, so 14:05:09 shows as "14:05:09" or "2:05:09 PM". The USA formats put the
                ' month first, and any unlisted region falls back to the UK 12-hour format.
                Select Case intRegion
                    Case Regions.USAMil
                        strPrettyDate = Format(dtLastUpdated, "MM/dd/yyyy HH:mm:ss")
                    Case Regions.UKMil
                        strPrettyDate = Format(dtLastUpdated, "dd/MM/yyyy HH:mm:ss")
                    Case Regions.USA
                        strPrettyDate = Format(dtLastUpdated, "MM/dd/yyyy h:mm:ss tt")
                    Case Regions.UK
                        strPrettyDate = Format(dtLastUpdated, "dd/MM/yyyy h:mm:ss tt")
                    Case Else
                        strPrettyDate = Format(dtLastUpdated, "dd/MM/yyyy h:mm:ss tt")

                End Select
                lastdate.Text = strPrettyDate
            End If
        End If
    End Sub

End Class
