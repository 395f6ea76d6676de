' Builds a portal sidebar that shows a signed-in client's request and task counts as links, plus a
' list of current hot news items for one queue. Page_Load decides from the security check and the
' portal settings which panels are visible. It then calls Show_MyRequestsSummary with the session
' user's email and Show_HotNews with the configured queue and a fixed sort code. Each of those
' methods opens its own database object from the DSN connection string and reuses the class-level
' strSQL field, assigning it fresh before every query. ShortText and HTMLToPlainText are shared
' helpers that turn stored HTML into a shortened plain-text teaser.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Class versaPortalTools
    Inherits System.Web.UI.UserControl

    Dim strSQL As String = String.Empty
    ''' <summary>
    ''' Read when the control instance is created; if no "DSN" entry exists the ConnectionStrings
    ''' lookup returns Nothing and construction fails with a NullReferenceException.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationManager.ConnectionStrings("DSN").ConnectionString

    Dim intRegion As Int32 = 0

    Public oUtils1 As New AlreRen.belroLor.Library.utils1
    Dim oClientSecurityCheck As New ClientSecurityTools
    Dim oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings
    Public oPortalGlobalSettings As New PortalGlobalSettings

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim CustomerLogin As Boolean = False

        Dim intHotNewsqueueid As Int32 = 0
        ' Sort code 4 makes Show_HotNews order by NewsStartDate ascending; a negative value would
        ' reverse the direction.
        Dim intOrderBy As Int32 = 4

        Dim strEmail As String = String.Empty
        Dim strAliasEmail As String = String.Empty

        intRegion = oPortalGlobalSettings.Region

        'Is the client logged in
        If oClientSecurityCheck.RunCheck() Then
            CustomerLogin = True
        End If

        intHotNewsqueueid = oPortalGlobalSettings.HotNewsQueueID

        oUtils1.ConnectionString = oGlobalSettings.ConnectionString

        ' Anonymous visitors never reach the session cast below, so the request summary is built
        ' only after RunCheck has passed.
        If CustomerLogin Then
            ' Relies on the session holding a ClientDetails under SYSTEM_USER whenever RunCheck
            ' passes; any other type stored there throws InvalidCastException.
            strEmail = CType(Session.Item("SYSTEM_USER"), ClientDetails).Email
            strAliasEmail = CType(Session.Item("SYSTEM_USER"), ClientDetails).AliasEmail
            Show_MyRequestsSummary(strEmail)
            toolmodule2.Visible = True
        Else
            toolmodule2.Visible = False
        End If

        'Hot news
        If oPortalGlobalSettings.EnableHotNews Then
            Show_HotNews(intHotNewsqueueid, intOrderBy)
        Else
            toolmodule4.Visible = False
        End If


    End Sub

    ''' <summary>
    ''' Runs seven separate count queries for one email and writes each count into a literal as a
    ''' link into portalmain.aspx. Every count starts at 0, so a query that returns no row shows 0.
    ''' </summary>
    Sub Show_MyRequestsSummary(ByVal strPrimaryEmail As String)

        Dim intCustRequestCount As Int32 = 0
        Dim intTaskCount As Int32 = 0

        Dim intRequestDueTodayCount As Int32 = 0
        Dim intRequestPendingCount As Int32 = 0
        Dim intOverdueRequestCount As Int32 = 0
        Dim intTasksDueToday As Int32 = 0
        Dim intOverdueTasksCount As Int32 = 0

        Dim objdatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)
        Dim objResults As SqlDataReader
        Dim objCommand As System.Data.Common.DbCommand
        ' A Nothing email becomes an empty string, so the @Email parameter always carries a value.
        Dim strEmailValue As String = If(strPrimaryEmail, String.Empty)

        ' Requests are matched by the caller's email and only in queues with EnableClientAccess =
        ' 1. Because that test sits in WHERE, calls whose queue row is missing drop out despite
        ' the LEFT OUTER JOIN. The status list here is repeated in the due-today and overdue
        ' queries, so change them together.
        strSQL = "SELECT COUNT(CallID) AS NumCalls FROM tbl_Calls LEFT OUTER JOIN tbl_Queues ON tbl_Calls.QueueID = tbl_Queues.QueueID WHERE (tbl_Queues.EnableClientAccess = 1) AND (tbl_Calls.Email = @Email) AND (tbl_Calls.CallStatusID IN (1, 2, 4, 5, 7))"
        If oPortalGlobalSettings.ApplyQueueRestrictions Then
            ' AllowedQueues is pasted into the IN list as written, so it must be a comma-separated
            ' list of queue IDs. An empty value leaves the count unrestricted even when
            ' restrictions are on. The task counts below are never filtered by queue.
            If oPortalGlobalSettings.AllowedQueues <> "" Then
                strSQL = strSQL & " AND (tbl_Calls.QueueID IN (" & oPortalGlobalSettings.AllowedQueues & "))"
            End If
        End If
        objCommand = objdatabase.GetSqlStringCommand(strSQL)
        objdatabase.AddInParameter(objCommand, "@Email", DbType.String, strEmailValue)
        objResults = objdatabase.ExecuteReader(objCommand)
        If objResults.Read Then
            If Not IsDBNull(objResults.Item("NumCalls")) Then intCustRequestCount = objResults.Item("NumCalls")
        End If
        objResults.Close()

        ' A task is counted once if it is assigned directly to the email or to any distribution
        ' group with a member contact whose first address carries that email. The WHERE on
        ' tbl_VCRMAddresses discards rows the RIGHT OUTER JOINs add without a matching address, so
        ' only groups reached through that address count.
        strSQL = "SELECT COUNT(TaskID) AS NumTasks FROM tbl_Actions WHERE (tbl_Actions.ActionStatusID IN (2, 3, 4, 5, 6, 11)) AND ((tbl_Actions.AssignedToEmail = @Email) " &
                                         " OR (tbl_Actions.DistributionGroupID IN (SELECT DISTINCT tbl_VCRMDistributionGroupMembers.DistributionGroupID FROM tbl_VCRMAddresses RIGHT OUTER JOIN " &
                                         " tbl_VCRMContact ON (tbl_VCRMAddresses.ParentID = tbl_VCRMContact.ContactID AND tbl_VCRMAddresses.ParentTypeID = 2) RIGHT OUTER JOIN " &
                                         " tbl_VCRMDistributionGroupMembers ON tbl_VCRMContact.ContactID = tbl_VCRMDistributionGroupMembers.ContactID " &
                                         " WHERE (tbl_VCRMAddresses.AddressNumber = 1) AND (tbl_VCRMAddresses.EmailAddress1 = @Email))))"
        objCommand = objdatabase.GetSqlStringCommand(strSQL)
        objdatabase.AddInParameter(objCommand, "@Email", DbType.String, strEmailValue)
        objResults = objdatabase.ExecuteReader(objCommand)
        If objResults.Read Then
            If Not IsDBNull(objResults.Item("NumTasks")) Then intTaskCount = objResults.Item("NumTasks")
        End If
        objResults.Close()

        'Customer requests due today
        strSQL = "SELECT COUNT(CallID) AS NumCalls FROM tbl_Calls LEFT OUTER JOIN tbl_Queues ON tbl_Calls.QueueID = tbl_Queues.QueueID WHERE (tbl_Queues.EnableClientAccess = 1) AND (tbl_Calls.Email = @Email) AND (tbl_Calls.CallStatusID IN (1, 2, 4, 5, 7)) AND (DATEDIFF(dd, tbl_Calls.DueDate, GETDATE()) = 0) AND (DATEDIFF(MM, tbl_Calls.DueDate, GETDATE()) = 0) AND (DATEDIFF(yy, tbl_Calls.DueDate, GETDATE()) = 0)"
        If oPortalGlobalSettings.ApplyQueueRestrictions Then
            If oPortalGlobalSettings.AllowedQueues <> "" Then
                strSQL = strSQL & " AND (tbl_Calls.QueueID IN (" & oPortalGlobalSettings.AllowedQueues & "))"
            End If
        End If
        ' DATEDIFF with dd counts midnight boundaries, so 0 means the due date falls on today's
        ' calendar date. For example, a due time of 23:59 yesterday gives 1 and is excluded, while
        ' 00:01 or 23:00 today gives 0 and is counted.
        objCommand = objdatabase.GetSqlStringCommand(strSQL)
        objdatabase.AddInParameter(objCommand, "@Email", DbType.String, strEmailValue)
        objResults = objdatabase.ExecuteReader(objCommand)
        If objResults.Read Then
            If Not IsDBNull(objResults.Item("NumCalls")) Then intRequestDueTodayCount = objResults.Item("NumCalls")
        End If
        objResults.Close()

        'Customer requests pending Countersignature
        strSQL = "SELECT COUNT(CallID) AS NumCalls FROM tbl_Calls LEFT OUTER JOIN tbl_Queues ON tbl_Calls.QueueID = tbl_Queues.QueueID WHERE (tbl_Queues.EnableClientAccess = 1) AND (tbl_Calls.Email = @Email) AND (tbl_Calls.CallStatusID IN (4))"
        If oPortalGlobalSettings.ApplyQueueRestrictions Then
            If oPortalGlobalSettings.AllowedQueues <> "" Then
                strSQL = strSQL & " AND (tbl_Calls.QueueID IN (" & oPortalGlobalSettings.AllowedQueues & "))"
            End If
        End If
        ' Pending uses status 4 alone, which is also in the total's status list, so this count can
        ' never exceed the total.
        objCommand = objdatabase.GetSqlStringCommand(strSQL)
        objdatabase.AddInParameter(objCommand, "@Email", DbType.String, strEmailValue)
        objResults = objdatabase.ExecuteReader(objCommand)
        If objResults.Read Then
            If Not IsDBNull(objResults.Item("NumCalls")) Then intRequestPendingCount = objResults.Item("NumCalls")
        End If
        objResults.Close()

        'Overdue Requests
        strSQL = "SELECT COUNT(CallID) AS NumCalls FROM tbl_Calls LEFT OUTER JOIN tbl_Queues ON tbl_Calls.QueueID = tbl_Queues.QueueID WHERE (tbl_Queues.EnableClientAccess = 1) AND (tbl_Calls.Email = @Email) AND (tbl_Calls.CallStatusID IN (1, 2, 4, 5, 7)) AND (DATEDIFF(ss, tbl_Calls.DueDate, GETDATE()) > 0)"
        If oPortalGlobalSettings.ApplyQueueRestrictions Then
            If oPortalGlobalSettings.AllowedQueues <> "" Then
                strSQL = strSQL & " AND (tbl_Calls.QueueID IN (" & oPortalGlobalSettings.AllowedQueues & "))"
            End If
        End If
        ' Overdue means the due date is at least one second before now, and a null DueDate makes
        ' DATEDIFF null so the row is excluded. A call due earlier today is counted both here and
        ' as due today.
        objCommand = objdatabase.GetSqlStringCommand(strSQL)
        objdatabase.AddInParameter(objCommand, "@Email", DbType.String, strEmailValue)
        objResults = objdatabase.ExecuteReader(objCommand)
        If objResults.Read Then
            If Not IsDBNull(objResults.Item("NumCalls")) Then intOverdueRequestCount = objResults.Item("NumCalls")
        End If
        objResults.Close()

        'My Tasks Due today
        strSQL = "SELECT COUNT(TaskID) AS NumTasks FROM tbl_Actions WHERE (tbl_Actions.ActionStatusID IN (2, 3, 4, 5, 6, 11)) AND (DATEDIFF(dd, tbl_Actions.DueDate, GETDATE()) = 0) AND (DATEDIFF(MM, tbl_Actions.DueDate, GETDATE()) = 0) AND (DATEDIFF(yy, tbl_Actions.DueDate, GETDATE()) = 0) AND ((tbl_Actions.AssignedToEmail = @Email) " &
                                         " OR (tbl_Actions.DistributionGroupID IN (SELECT DISTINCT tbl_VCRMDistributionGroupMembers.DistributionGroupID FROM tbl_VCRMAddresses RIGHT OUTER JOIN " &
                                         " tbl_VCRMContact ON (tbl_VCRMAddresses.ParentID = tbl_VCRMContact.ContactID AND tbl_VCRMAddresses.ParentTypeID = 2) RIGHT OUTER JOIN " &
                                         " tbl_VCRMDistributionGroupMembers ON tbl_VCRMContact.ContactID = tbl_VCRMDistributionGroupMembers.ContactID " &
                                         " WHERE (tbl_VCRMAddresses.AddressNumber = 1) AND (tbl_VCRMAddresses.EmailAddress1 = @Email))))"
        ' Uses the same task-matching rule as the total task count, narrowed to tasks due on
        ' today's calendar date.
        objCommand = objdatabase.GetSqlStringCommand(strSQL)
        objdatabase.AddInParameter(objCommand, "@Email", DbType.String, strEmailValue)
        objResults = objdatabase.ExecuteReader(objCommand)
        If objResults.Read Then
            If Not IsDBNull(objResults.Item("NumTasks")) Then intTasksDueToday = objResults.Item("NumTasks")
        End If
        objResults.Close()

        'My Tasks overdue
        strSQL = "SELECT COUNT(TaskID) AS NumTasks FROM tbl_Actions WHERE (tbl_Actions.ActionStatusID IN (2, 3, 4, 5, 6, 11)) AND (DATEDIFF(ss, tbl_Actions.DueDate, GETDATE()) > 0) AND ((tbl_Actions.AssignedToEmail = @Email) " &
                                         " OR (tbl_Actions.DistributionGroupID IN (SELECT DISTINCT tbl_VCRMDistributionGroupMembers.DistributionGroupID FROM tbl_VCRMAddresses RIGHT OUTER JOIN " &
                                         " tbl_VCRMContact ON (tbl_VCRMAddresses.ParentID = tbl_VCRMContact.ContactID AND tbl_VCRMAddresses.ParentTypeID = 2) RIGHT OUTER JOIN " &
                                         " tbl_VCRMDistributionGroupMembers ON tbl_VCRMContact.ContactID = tbl_VCRMDistributionGroupMembers.ContactID " &
                                         " WHERE (tbl_VCRMAddresses.AddressNumber = 1) AND (tbl_VCRMAddresses.EmailAddress1 = @Email))))"
        objCommand = objdatabase.GetSqlStringCommand(strSQL)
        objdatabase.AddInParameter(objCommand, "@Email", DbType.String, strEmailValue)
        objResults = objdatabase.ExecuteReader(objCommand)
        If objResults.Read Then
            If Not IsDBNull(objResults.Item("NumTasks")) Then intOverdueTasksCount = objResults.Item("NumTasks")
        End If
        objResults.Close()

        objResults = Nothing

        objdatabase = Nothing

        'My requests
        ltMyRequests.Text = "<a href=""portalmain.aspx?pagemode=3"" target=""_self"">" & intCustRequestCount.ToString & "</a>"
        'Pending
        ltPendingRequests.Text = "<a href=""portalmain.aspx?pagemode=3&callstatusid=4"" target=""_self"">" & intRequestPendingCount.ToString & "</a>"
        'Due today
        ltRequestsDueToday.Text = "<a href=""portalmain.aspx?pagemode=3&callstatusid=200"" target=""_self"">" & intRequestDueTodayCount.ToString & "</a>"
        'Overdue requests
        ltOverdueRequests.Text = "<a href=""portalmain.aspx?pagemode=3&callstatusid=201"" target=""_self"">" & intOverdueRequestCount.ToString & "</a>"
        'My Tasks
        ltMyTasks.Text = "<a href=""portalmain.aspx?pagemode=4"" target=""_self"">" & intTaskCount.ToString & "</a>"
        'Due today
        ltTasksDueToday.Text = "<a href=""portalmain.aspx?pagemode=4&actionstatusid=201"" target=""_self"">" & intTasksDueToday.ToString & "</a>"
        'Overdue Tasks
        ltOverdueTasks.Text = "<a href=""portalmain.aspx?pagemode=4&actionstatusid=200"" target=""_self"">" & intOverdueTasksCount.ToString & "</a>"

    End Sub

    ''' <summary>
    ''' Loads up to 25 hot news items published to one queue and binds them to dlHotNews. The
    ''' absolute value of the sort code picks the column and its sign picks the direction. Code 1
    ''' sorts by NewsTitle, 2 by CategoryTitle, 4 by NewsStartDate and any other value by
    ''' DateEntered, so -1 gives NewsTitle DESC.
    ''' </summary>
    Sub Show_HotNews(ByVal intQueueID As Int32, ByVal intOrderByID As Int32)

        Dim intNewsOrder(10) As Int32

        Dim intNewColumnID As Int32 = 0
        Dim intNewDirection As Int32 = 0

        Dim objDataSet As DataSet
        Dim objDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect)

        ' Both dates are compared by day against today. An item that started two days ago and ends
        ' tomorrow gives 2 >= 0 and -1 <= 0 and is shown, while one that ended yesterday gives 1
        ' and is hidden. The queue subquery yields intQueueID only when a publishing row links the
        ' item to that queue; with none it yields NULL and the item is dropped. Two identical
        ' publishing rows make SQL Server raise a subquery error. RowNum always follows
        ' NewsEndDate, whatever ORDER BY is appended.
        strSQL = "SELECT TOP 25 ROW_NUMBER() OVER(ORDER BY tbl_HotNews.NewsEndDate) As RowNum, tbl_HotNews.NewsID, tbl_HotNews.NewsTitle, tbl_HotNews.CategoryID, tbl_HotNews.NewsColour, tbl_HotNews.NewsStartDate, tbl_HotNews.NewsEndDate, tbl_HotNews.NewsItem, tbl_HotNews.NewsPublish, tbl_HotNewsCategories.CategoryTitle" &
                 " FROM tbl_HotNews LEFT OUTER JOIN" &
                 " tbl_HotNewsCategories ON tbl_HotNews.CategoryID = tbl_HotNewsCategories.CategoryID" &
                 " WHERE (DateDiff(d,NewsStartDate, CONVERT(nvarchar(10), GETDATE(), 111)) >= 0 And DateDiff(d,NewsEndDate, CONVERT(nvarchar(10), GETDATE(), 111)) <= 0) AND (SELECT QueueID FROM tbl_HotNewsQueuePublishing where NewsID = tbl_HotNews.NewsID and QueueID = " & intQueueID.ToString & ") = " & intQueueID.ToString & " AND (NewsPublish = 1) AND (EnablePublicAccess = 1)"

        Select Case Math.Abs(intOrderByID)
            Case 1
                strSQL = strSQL & " ORDER BY tbl_HotNews.NewsTitle"
            Case 2
                strSQL = strSQL & " ORDER BY tbl_HotNewsCategories.CategoryTitle"
            Case 4
                strSQL = strSQL & " ORDER BY tbl_HotNews.NewsStartDate"
            Case Else
                strSQL = strSQL & " ORDER BY DateEntered"
        End Select

        ' TOP 25 is applied by the ORDER BY, so the sort decides which 25 items are kept, not only
        ' their display order.
        If intOrderByID < 0 Then
            strSQL = strSQL & " DESC"
        Else
            strSQL = strSQL & " ASC"
        End If

        objDataSet = New DataSet
        objDataSet = objDatabase.ExecuteDataSet(CommandType.Text, strSQL)

        ' Binds the default view of the first result table; a query with no matches binds an empty
        ' list rather than failing.
        dlHotNews.DataSource = objDataSet.Tables(0).DefaultView
        dlHotNews.DataBind()

        For intNewColumnID = 1 To 10
            If intNewColumnID = Math.Abs(intOrderByID) Then
                intNewDirection = intOrderByID * -1
            Else
                intNewDirection = intNewColumnID
            End If

            intNewsOrder(intNewColumnID) = intNewDirection

        Next

        objDataSet.Dispose()
        objDataSet = Nothing


    End Sub

    Public Sub CheckNews(ByVal objSender As Object, ByVal objArgs As DataListItemEventArgs)

        Dim intRecordCount As Int32 = 0

        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then

        End If

    End Sub

    ''' <summary>
    ''' Returns a plain-text teaser of about intLength characters, extending a cut word to the next
    ''' space or full stop. It appends "..." to any non-blank result, even one that was not
    ''' shortened.
    ''' </summary>
    Public Shared Function ShortText(ByVal strInString As String, ByVal intLength As Int32) As String

        Dim strOutString As String = String.Empty
        Dim strInText As String = String.Empty
        Dim strNewChar As String = String.Empty
        Dim intCount As Int32 = 0

        ' Tags are stripped first, so intLength counts visible characters rather than markup.
        strInText = HTMLToPlainText(strInString)

        ' Mid with length 0 returns an empty string, and with a negative length it throws
        ' ArgumentException.
        strOutString = Mid(strInText, 1, intLength)

        If Len(strOutString) > 0 And Len(strOutString) < Len(strInText) Then

            ' The text is extended only when the cut falls inside a word; if the last kept
            ' character is already a space or full stop, it stays as cut.
            If Mid(strOutString, strOutString.Length, 1) <> " " And Mid(strOutString, strOutString.Length, 1) <> "." Then

                intCount = strOutString.Length + 1

                ' Appends characters up to and including the first space or full stop, or up to
                ' the end of the text. For example, "Hello world foo" with length 7 cuts to "Hello
                ' w", the loop adds "orld " and the result is "Hello world ...".
                Do While strNewChar <> " " And strNewChar <> "." And intCount <= strInText.Length
                    strNewChar = Mid(strInText, intCount, 1)
                    strOutString = strOutString & strNewChar
                    intCount = intCount + 1
                Loop

            End If

        End If
        ' Blank results, such as empty or whitespace-only text, are returned without the ellipsis.
        If strOutString.Trim <> "" Then
            strOutString = strOutString & "..."
        End If

        Return strOutString

    End Function

    ''' <summary>
    ''' Converts stored HTML to plain text through a chain of regex replacements; a Nothing input
    ''' makes Regex.Replace throw ArgumentNullException.
    ''' </summary>
    Public Shared Function HTMLToPlainText(ByVal _strInString As String) As String

        ' Line breaks become CRLF before the general tag removal, which would otherwise delete
        ' them and join the lines. Only the forms <br> and <br />, in any case, are turned into
        ' line breaks.
        Dim strOutString As String = System.Text.RegularExpressions.Regex.Replace(_strInString, "<br>", vbCrLf, Text.RegularExpressions.RegexOptions.IgnoreCase)
        strOutString = System.Text.RegularExpressions.Regex.Replace(strOutString, "<br />", vbCrLf, Text.RegularExpressions.RegexOptions.IgnoreCase)
        strOutString = System.Text.RegularExpressions.Regex.Replace(strOutString, "<[^>]+>", "")
        ' Entities are decoded after tags are stripped, so an encoded "&lt;b&gt;" survives as the
        ' literal text "<b>" instead of being removed as a tag.
        strOutString = System.Text.RegularExpressions.Regex.Replace(strOutString, "&nbsp;", " ", Text.RegularExpressions.RegexOptions.IgnoreCase)
        strOutString = System.Text.RegularExpressions.Regex.Replace(strOutString, "&quot;", """", Text.RegularExpressions.RegexOptions.IgnoreCase)
        strOutString = System.Text.RegularExpressions.Regex.Replace(strOutString, "&gt;", ">", Text.RegularExpressions.RegexOptions.IgnoreCase)
        strOutString = System.Text.RegularExpressions.Regex.Replace(strOutString, "&lt;", "<", Text.RegularExpressions.RegexOptions.IgnoreCase)

        Return strOutString

    End Function

End Class
