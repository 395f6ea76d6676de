' Shows a service catalogue user control that, on each load, fills a queue drop-down and binds a
' repeater to the services of the current instance. Page_Load copies the KBBaseURL app setting
' into a hidden field, then calls Set_Queues and DisplayServiceCatalogue in turn. Both methods
' read from the connection string named DSN and take their filters from oPortalGlobalSettings.
Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports System.DBNull
Imports Microsoft.VisualBasic

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports SRSConnect.SharedFunctions
Imports AlreRen.belroLor.Library
Imports AlreRen.versaMenuDN4
Imports quasaTor

Partial Public Class ServiceCatalogue
    Inherits System.Web.UI.UserControl

    Dim strConnect As String = ConfigurationManager.ConnectionStrings("DSN").ConnectionString
    ''' <summary>
    ''' Supplies AllowedQueues, ApplyQueueRestrictions and InstanceID, which shape both queries
    ''' below.
    ''' </summary>
    Public oPortalGlobalSettings As New PortalGlobalSettings

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        hdnKBBaseURL.Value = ConfigurationManager.AppSettings("KBBaseURL")

        Set_Queues()
        DisplayServiceCatalogue()
    End Sub

    ''' <summary>
    ''' Builds the list from active queues, narrowed to AllowedQueues when that is set and to queues
    ''' with client access when restrictions apply. It returns True on every path that completes.
    ''' </summary>
    Public Function Set_Queues() As Boolean

        Dim ds As New DataSet
        Dim strSQL As String = String.Empty
        Dim strValueField As String = String.Empty
        Dim strTextField As String = String.Empty

        strSQL = "SELECT QueueID, QueueName FROM tbl_Queues  WHERE QueueStatus = 1 "

        ' AllowedQueues is placed inside IN ( ... ) as it stands, so it must be a comma-separated
        ' list of queue IDs such as 3,7,12.
        If oPortalGlobalSettings.AllowedQueues <> "" Then
            ' If there are allowed queues defined then only return the allowed queues
            strSQL = strSQL & " AND QueueID IN (" & oPortalGlobalSettings.AllowedQueues & ")"
        End If

        ' Only return queues where client access is permitted.
        If oPortalGlobalSettings.ApplyQueueRestrictions Then strSQL = strSQL & " AND EnableClientAccess = 1 "

        strSQL = strSQL & " ORDER BY QueueName"

        strValueField = "QueueID"
        strTextField = "QueueName"

        Dim db As SqlDatabase = New SqlDatabase(strConnect)
        Dim dr As SqlDataReader = db.ExecuteReader(CommandType.Text, strSQL)

        ' The current selection is read before Clear so that, after a postback, the same queue is
        ' selected again. If that queue is no longer listed, nothing is marked selected and the
        ' placeholder stays first.
        Dim strSelectedQueue As String = lstQueue.Value
        lstQueue.Items.Clear()
        ' The placeholder has value 0, so 0 means no queue chosen.
        lstQueue.Items.Add(New ListItem("{ Select Below }", "0"))

        While dr.Read()
            lstQueue.Items.Add(New ListItem(dr(strTextField), dr(strValueField)))
        End While

        dr.Close()
        dr = Nothing

        Dim oSelectedItem As ListItem = lstQueue.Items.FindByValue(strSelectedQueue)
        If oSelectedItem IsNot Nothing Then oSelectedItem.Selected = True

        Return True

    End Function


    Public Sub DisplayServiceCatalogue()

        Dim strSQL As String = String.Empty
        Dim db As SqlDatabase = New SqlDatabase(strConnect)
        Dim ds As New DataSet

        ' CASE turns a NULL CallTemplateID into 0 so the repeater never gets DBNull in that
        ' column. The LEFT OUTER JOIN keeps services that have no icon, with ServiceIcon NULL, and
        ' rows come grouped by category and sorted by name within each group.
        strSQL = "SELECT SC.ServiceID, SC.ServiceName, SC.ServiceIconID, SC.ServiceCategoryID, " &
                 "(CASE WHEN SC.CallTemplateID IS NULL THEN 0 ELSE SC.CallTemplateID END) As CallTemplateID, " &
                 "SC.UpdateTemplateID, SC.IsPublished, SCI.ServiceIcon " &
                 "FROM dbo.tbl_ServiceCatalogue SC " &
                 "LEFT OUTER JOIN dbo.tbl_ServiceCatalogueIcons SCI ON SC.ServiceIconID = SCI.ServiceIconID " &
                 "WHERE SC.InstanceID = " & oPortalGlobalSettings.InstanceID.ToString() & " " &
                 "ORDER BY SC.ServiceCategoryID, SC.ServiceName"


        ds = db.ExecuteDataSet(CommandType.Text, strSQL)
        repServiceCatalogue.DataSource = ds.Tables(0).DefaultView
        repServiceCatalogue.DataBind()

        ds.Dispose()
        ds = Nothing

    End Sub

End Class
