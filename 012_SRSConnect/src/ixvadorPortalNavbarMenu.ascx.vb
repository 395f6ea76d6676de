' A navigation-bar user control that shows either a signed-in or a signed-out menu and, for a
' signed-in user, fills a summary dropdown with seven request and task counts. Page_Load asks
' ClientSecurityTools whether the visitor is signed in, takes the user record from the
' "SYSTEM_USER" session entry, and sets which menu parts are visible. It then calls
' Show_MyRequestsSummary with the user's email, or stores a default portal value in the session if
' none is there yet. Show_MyRequestsSummary runs seven COUNT queries through ExecuteEmailReader on
' one SqlDatabase, each with the email bound as @Email. It writes every count into a literal
' beside a link to portalmain.aspx.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Web.UI

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class ixvadorPortalNavbarMenu
    Inherits UserControl

    ''' <summary>
    ''' Instance field initializers run in the order they are declared, so this settings object must
    ''' stay above strConnect, whose initializer reads its ConnectionString.
    ''' </summary>
    Public oPortalGlobalSettings As New PortalGlobalSettings
    Private strConnect As String = oPortalGlobalSettings.ConnectionString
    ''' <summary>
    ''' This starting instance is replaced by the session's ClientDetails when the security check
    ''' passes; the signed-out path never reads it.
    ''' </summary>
    Private oClientDetails As New ClientDetails

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim strUserEmail As String = String.Empty
        Dim intPortal As Integer = 0

        Dim oClientSecurityTools As New ClientSecurityTools
        oClientSecurityTools.ConnectionString = oPortalGlobalSettings.ConnectionString

        ' When RunCheck returns True, Session("SYSTEM_USER") is expected to hold a ClientDetails,
        ' because its members are read right after the cast.
        If oClientSecurityTools.RunCheck() = True Then
            oClientDetails = CType(Session("SYSTEM_USER"), ClientDetails)
            navbarMenuLoggedIn.Visible = True
            navbarMenuLoggedOut.Visible = False
            ' ManageProfile is set visible only when both the portal-wide flag and the user's flag
            ' are True. If the portal flag is True but the user's is not, the visibility stays as
            ' the markup declared it.
            If oPortalGlobalSettings.CanManageProfile = True Then
                If oClientDetails.CanManageProfile = True Then
                    ManageProfile.Visible = True
                End If
            Else
                ManageProfile.Visible = False
            End If

            ddSummary.Visible = True
            ' The name is joined with one space, so first "Ann" and last "Lee" show as "Ann Lee".
            lblUserFullname.InnerText = oClientDetails.UserFirstName & " " & oClientDetails.UserLastName
            strUserEmail = oClientDetails.Email
        Else
            ' An empty email on this path makes the check further down skip the summary queries
            ' for signed-out visitors.
            toolsChat.Visible = False
            ddSummary.Visible = False
            navbarMenuLoggedIn.Visible = False
            navbarMenuLoggedOut.Visible = True
            strUserEmail = ""
        End If

        ' The summary is filled only when the portal value already exists in the session. On the
        ' request that first stores the default value, no counts are loaded, even for a signed-in
        ' user.
        If IsNothing(Session("IXVADOR_PORTAL")) = False Then
            intPortal = CInt(Session("IXVADOR_PORTAL"))
            If strUserEmail <> "" Then
                Show_MyRequestsSummary(strUserEmail)
            End If
        Else
            intPortal = oPortalGlobalSettings.DefaultLanguageID
            Session("IXVADOR_PORTAL") = intPortal
        End If

        ' Binding runs last, so any data-binding expressions in the markup see the visibility and
        ' text set above.
        MyBase.DataBind()
    End Sub

    Private Function ExecuteEmailReader(oDatabase As SqlDatabase, strSQL As String, strPrimaryEmail As String) As SqlDataReader
        Dim oCommand As DbCommand = oDatabase.GetSqlStringCommand(strSQL)
        oDatabase.AddInParameter(oCommand, "@Email", DbType.String, If(strPrimaryEmail, String.Empty))
        Return CType(oDatabase.ExecuteReader(oCommand), SqlDataReader)
    End Function

    Public Sub Show_MyRequestsSummary(strPrimaryEmail As String)
        Dim intMyRequestsCount As Integer = 0
        Dim intMyTasksCount As Integer = 0

        Dim intRequestsDueTodayCount As Integer = 0
        Dim intPendingRequestsCount As Integer = 0
        Dim intOverdueRequestsCount As Integer = 0

        Dim intTasksDueTodayCount As Integer = 0
        Dim intOverdueTasksCount As Integer = 0

        Dim strSQL As String = String.Empty

        ' One SqlDatabase serves all seven queries. Each reader is closed in its Finally block
        ' before the next query opens one.
        Dim oDatabase As SqlDatabase = New SqlDatabase(strConnect)
        Dim oResultsReader As SqlDataReader

        ' The join keeps calls whose queue allows client access, whose email matches, and whose
        ' status is in the listed set. Because the WHERE tests a tbl_Queues column against 1,
        ' calls with no matching queue row drop out, as with an inner join.
        strSQL = "SELECT COUNT(CallID) AS NumCalls " &
                 "FROM tbl_Calls LEFT OUTER JOIN tbl_Queues ON tbl_Calls.QueueID = tbl_Queues.QueueID " &
                 "WHERE (tbl_Queues.EnableClientAccess = 1) AND (tbl_Calls.Email = @Email) AND (tbl_Calls.CallStatusID IN (1, 2, 4, 5, 7))"

        ' AllowedQueues is pasted into the IN list exactly as written, so it must be a
        ' comma-separated list of queue IDs; "3,7" adds "AND (tbl_Calls.QueueID IN (3,7))". A
        ' blank or whitespace-only value skips the filter, even when restrictions are on.
        If oPortalGlobalSettings.ApplyQueueRestrictions = True Then
            If String.IsNullOrWhiteSpace(oPortalGlobalSettings.AllowedQueues) = False Then
                strSQL = strSQL & " AND (tbl_Calls.QueueID IN (" & oPortalGlobalSettings.AllowedQueues & "))"
            End If
        End If

        oResultsReader = ExecuteEmailReader(oDatabase, strSQL, strPrimaryEmail)

        Try
            ' COUNT returns one row, with 0 when nothing matches. The DBNull check only guards the
            ' cast, and the variable otherwise keeps its starting 0.
            If oResultsReader.Read() = True Then
                If IsDBNull(oResultsReader("NumCalls")) = False Then
                    intMyRequestsCount = CInt(oResultsReader("NumCalls"))
                End If
            End If
        Finally
            oResultsReader.Close()
        End Try


        ' A task counts if it is assigned directly to the email, or if its distribution group has
        ' a member contact whose address number 1 has EmailAddress1 equal to the email. The
        ' address test in the inner WHERE removes rows the right joins add without an address.
        ' Task queries get no queue filter.
        strSQL = "SELECT COUNT(TaskID) AS NumTasks " &
                 "FROM tbl_Actions " &
                 "WHERE (tbl_Actions.ActionStatusID IN (2, 3, 4, 5, 6, 11)) AND ((tbl_Actions.AssignedToEmail = @Email) " &
                    " OR (tbl_Actions.DistributionGroupID IN (SELECT DISTINCT tbl_VCRMDistributionGroupMembers.DistributionGroupID " &
                    "FROM tbl_VCRMAddresses RIGHT OUTER JOIN " &
                    " tbl_VCRMContact ON (tbl_VCRMAddresses.ParentID = tbl_VCRMContact.ContactID AND tbl_VCRMAddresses.ParentTypeID = 2) RIGHT OUTER JOIN " &
                    " tbl_VCRMDistributionGroupMembers ON tbl_VCRMContact.ContactID = tbl_VCRMDistributionGroupMembers.ContactID " &
                    " WHERE (tbl_VCRMAddresses.AddressNumber = 1) AND (tbl_VCRMAddresses.EmailAddress1 = @Email))))"

        oResultsReader = ExecuteEmailReader(oDatabase, strSQL, strPrimaryEmail)

        Try
            If oResultsReader.Read() = True Then
                If IsDBNull(oResultsReader("NumTasks")) = False Then
                    intMyTasksCount = CInt(oResultsReader("NumTasks"))
                End If
            End If
        Finally
            oResultsReader.Close()
        End Try

        ' Same open-call filter, limited to calls whose DueDate is on the server's current
        ' calendar day. A DueDate of 09:00 checked at 17:30 the same day gives a day difference of
        ' 0. Calls with a NULL DueDate are not counted.
        strSQL = "SELECT COUNT(CallID) AS NumCalls " &
                 "FROM tbl_Calls LEFT OUTER JOIN tbl_Queues ON tbl_Calls.QueueID = tbl_Queues.QueueID " &
                 "WHERE (tbl_Queues.EnableClientAccess = 1) AND (tbl_Calls.Email = @Email) " &
                 "AND (tbl_Calls.CallStatusID IN (1, 2, 4, 5, 7)) " &
                 "AND (DATEDIFF(dd, tbl_Calls.DueDate, GETDATE()) = 0) " &
                 "AND (DATEDIFF(MM, tbl_Calls.DueDate, GETDATE()) = 0) " &
                 "AND (DATEDIFF(yy, tbl_Calls.DueDate, GETDATE()) = 0)"

        If oPortalGlobalSettings.ApplyQueueRestrictions = True Then
            If String.IsNullOrWhiteSpace(oPortalGlobalSettings.AllowedQueues) = False Then
                strSQL = strSQL & " AND (tbl_Calls.QueueID IN (" & oPortalGlobalSettings.AllowedQueues & "))"
            End If
        End If

        oResultsReader = ExecuteEmailReader(oDatabase, strSQL, strPrimaryEmail)

        Try
            If oResultsReader.Read() = True Then
                If IsDBNull(oResultsReader("NumCalls")) = False Then
                    intRequestsDueTodayCount = CInt(oResultsReader("NumCalls"))
                End If
            End If
        Finally
            oResultsReader.Close()
        End Try

        ' Only status 4 is counted here, matching the callstatusid=4 filter on the pending link
        ' below.
        strSQL = "SELECT COUNT(CallID) AS NumCalls " &
                 "FROM tbl_Calls LEFT OUTER JOIN tbl_Queues ON tbl_Calls.QueueID = tbl_Queues.QueueID " &
                 "WHERE (tbl_Queues.EnableClientAccess = 1) AND (tbl_Calls.Email = @Email) " &
                 "AND (tbl_Calls.CallStatusID IN (4))"

        If oPortalGlobalSettings.ApplyQueueRestrictions = True Then
            If String.IsNullOrWhiteSpace(oPortalGlobalSettings.AllowedQueues) = False Then
                strSQL = strSQL & " AND (tbl_Calls.QueueID IN (" & oPortalGlobalSettings.AllowedQueues & "))"
            End If
        End If

        oResultsReader = ExecuteEmailReader(oDatabase, strSQL, strPrimaryEmail)

        Try
            If oResultsReader.Read() = True Then
                If IsDBNull(oResultsReader("NumCalls")) = False Then
                    intPendingRequestsCount = CInt(oResultsReader("NumCalls"))
                End If
            End If
        Finally
            oResultsReader.Close()
        End Try

        ' A DATEDIFF in seconds above 0 means the DueDate is already past; a call due one second
        ' ago gives 1 and is counted. One due later today gives a negative value and is left to
        ' the due-today count.
        strSQL = "SELECT COUNT(CallID) AS NumCalls " &
                 "FROM tbl_Calls LEFT OUTER JOIN tbl_Queues ON tbl_Calls.QueueID = tbl_Queues.QueueID " &
                 "WHERE (tbl_Queues.EnableClientAccess = 1) AND (tbl_Calls.Email = @Email) " &
                 "AND (tbl_Calls.CallStatusID IN (1, 2, 4, 5, 7)) " &
                 "AND (DATEDIFF(ss, tbl_Calls.DueDate, GETDATE()) > 0)"

        If oPortalGlobalSettings.ApplyQueueRestrictions = True Then
            If String.IsNullOrWhiteSpace(oPortalGlobalSettings.AllowedQueues) = False Then
                strSQL = strSQL & " AND (tbl_Calls.QueueID IN (" & oPortalGlobalSettings.AllowedQueues & "))"
            End If
        End If

        oResultsReader = ExecuteEmailReader(oDatabase, strSQL, strPrimaryEmail)

        Try
            If oResultsReader.Read() = True Then
                If IsDBNull(oResultsReader("NumCalls")) = False Then
                    intOverdueRequestsCount = CInt(oResultsReader("NumCalls"))
                End If
            End If
        Finally
            oResultsReader.Close()
        End Try


        ' Applies the same current-calendar-day test as the due-today request query, this time to
        ' tbl_Actions.DueDate, together with the direct-or-group task match.
        strSQL = "SELECT COUNT(TaskID) AS NumTasks " &
                 "FROM tbl_Actions " &
                 "WHERE (tbl_Actions.ActionStatusID IN (2, 3, 4, 5, 6, 11)) " &
                 "AND (DATEDIFF(dd, tbl_Actions.DueDate, GETDATE()) = 0) " &
                 "AND (DATEDIFF(MM, tbl_Actions.DueDate, GETDATE()) = 0) " &
                 "AND (DATEDIFF(yy, tbl_Actions.DueDate, GETDATE()) = 0) " &
                 "AND ((tbl_Actions.AssignedToEmail = @Email) " &
                    " OR (tbl_Actions.DistributionGroupID IN (SELECT DISTINCT tbl_VCRMDistributionGroupMembers.DistributionGroupID " &
                    "FROM tbl_VCRMAddresses RIGHT OUTER JOIN " &
                    " tbl_VCRMContact ON (tbl_VCRMAddresses.ParentID = tbl_VCRMContact.ContactID AND tbl_VCRMAddresses.ParentTypeID = 2) RIGHT OUTER JOIN " &
                    " tbl_VCRMDistributionGroupMembers ON tbl_VCRMContact.ContactID = tbl_VCRMDistributionGroupMembers.ContactID " &
                    " WHERE (tbl_VCRMAddresses.AddressNumber = 1) AND (tbl_VCRMAddresses.EmailAddress1 = @Email))))"

        oResultsReader = ExecuteEmailReader(oDatabase, strSQL, strPrimaryEmail)

        Try
            If oResultsReader.Read() = True Then
                If IsDBNull(oResultsReader("NumTasks")) = False Then
                    intTasksDueTodayCount = CInt(oResultsReader("NumTasks"))
                End If
            End If
        Finally
            oResultsReader.Close()
        End Try

        ' Counts tasks whose DueDate is at least one second before the server's current time,
        ' using the same status set and email matching as the task total.
        strSQL = "SELECT COUNT(TaskID) AS NumTasks " &
                 "FROM tbl_Actions " &
                 "WHERE (tbl_Actions.ActionStatusID IN (2, 3, 4, 5, 6, 11)) " &
                 "AND (DATEDIFF(ss, tbl_Actions.DueDate, GETDATE()) > 0) " &
                 "AND ((tbl_Actions.AssignedToEmail = @Email) " &
                    " OR (tbl_Actions.DistributionGroupID IN (SELECT DISTINCT tbl_VCRMDistributionGroupMembers.DistributionGroupID " &
                    "FROM tbl_VCRMAddresses RIGHT OUTER JOIN " &
                    " tbl_VCRMContact ON (tbl_VCRMAddresses.ParentID = tbl_VCRMContact.ContactID AND tbl_VCRMAddresses.ParentTypeID = 2) RIGHT OUTER JOIN " &
                    " tbl_VCRMDistributionGroupMembers ON tbl_VCRMContact.ContactID = tbl_VCRMDistributionGroupMembers.ContactID " &
                    " WHERE (tbl_VCRMAddresses.AddressNumber = 1) AND (tbl_VCRMAddresses.EmailAddress1 = @Email))))"

        oResultsReader = ExecuteEmailReader(oDatabase, strSQL, strPrimaryEmail)

        Try
            If oResultsReader.Read() = True Then
                If IsDBNull(oResultsReader("NumTasks")) = False Then
                    intOverdueTasksCount = CInt(oResultsReader("NumTasks"))
                End If
            End If
        Finally
            oResultsReader.Close()
        End Try

        oResultsReader = Nothing
        oDatabase = Nothing

        ' Request links use pagemode 3. The due-today and overdue request links pass callstatusid
        ' 200 and 201 instead of a real status list.
        lnkMyRequests.NavigateUrl = "../portalmain.aspx?pagemode=3"
        ltMyRequests.Text = intMyRequestsCount.ToString

        lnkPendingRequests.NavigateUrl = "../portalmain.aspx?pagemode=3&callstatusid=4"
        ltPendingRequests.Text = intPendingRequestsCount.ToString

        lnkRequestsDueToday.NavigateUrl = "../portalmain.aspx?pagemode=3&callstatusid=200"
        ltRequestsDueToday.Text = intRequestsDueTodayCount.ToString

        lnkOverdueRequests.NavigateUrl = "../portalmain.aspx?pagemode=3&callstatusid=201"
        ltOverdueRequests.Text = intOverdueRequestsCount.ToString

        ' Task links use pagemode 4.
        lnkMyTasks.NavigateUrl = "../portalmain.aspx?pagemode=4"
        ltMyTasks.Text = intMyTasksCount.ToString

        ' Task links pair actionstatusid 201 with due today and 200 with overdue, the reverse of
        ' the request links above.
        lnkTasksDueToday.NavigateUrl = "../portalmain.aspx?pagemode=4&actionstatusid=201"
        ltTasksDueToday.Text = intTasksDueTodayCount.ToString

        lnkOverdueTasks.NavigateUrl = "../portalmain.aspx?pagemode=4&actionstatusid=200"
        ltOverdueTasks.Text = intOverdueTasksCount.ToString

    End Sub

End Class
