' Plain stand-in for the report page of the suite's agent web application (reporting_dashboard.aspx,
' beside its logon1.aspx, under the versaSRSURL setting), a program the repository does not hold;
' 019 caldaLor downloads its scheduled reports from it. It reads a report as the portal's dashboard
' does (012 ReportingDashboardChart): the library's ReportDetails gives the definition, each of whose
' <Report> nodes runs its <Query>, and the rows come back as HTML tables: the same page for every
' export type (no sign-in, charts or document formats).
'   GET <prefix>reporting_dashboard.aspx?reportid=N&export=K[&name=value...]: [NOW] and each [NAME]
'       in a query take the current time and the values, as SQL parameters; a report that does not
'       exist or has no definition answers 404 "Invalid Report"
'   GET <prefix>logon1.aspx?username=&password=&requrl=<page>?...: a redirect to requrl
' Start: mono ReportingDashboard.exe <prefix, e.g. http://127.0.0.1:8096/>; the database is App.config's
' SqlServerConnectionString.
Imports System.Configuration
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports AlreRen.belroLor.Library
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class ReportHost
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _connect As String

    Public Sub New(prefix As String, connect As String)
        _connect = connect
        _listener.Prefixes.Add(prefix)
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Listen()
        While _listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = _listener.GetContext()
            Catch
                Exit While
            End Try
            Try
                Handle(ctx)
            Catch ex As Exception
                Write(ctx, 500, ex.Message)
            End Try
        End While
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim page = ctx.Request.Url.Segments.Last().ToLower()
        Dim query = ctx.Request.Url.Query
        If page = "logon1.aspx" AndAlso query.ToLower().Contains("requrl=") Then
            ctx.Response.Redirect(query.Substring(query.ToLower().IndexOf("requrl=") + 7))
            ctx.Response.Close()
            Return
        End If
        Dim args = HttpUtility.ParseQueryString(query)
        Dim oReport As New ReportDetails With {.ConnectionString = _connect}
        Dim doc As New XmlDocument
        Try
            oReport.ID = CInt(args("reportid"))
            If page <> "reporting_dashboard.aspx" OrElse Not oReport.GetReportDetails() Then Throw New ArgumentException()
            doc.LoadXml(oReport.Report.Replace("&gt;", ">").Replace("&lt;", "<").Replace("&quot;", """"))
        Catch
            Write(ctx, 404, "Invalid Report")
            Return
        End Try
        Dim html As New StringBuilder("<html><body><h2>" & HttpUtility.HtmlEncode(oReport.Name) & "</h2>")
        For Each node As XmlNode In doc.GetElementsByTagName("Report")
            If node.Item("Query") Is Nothing Then Continue For
            Dim db As New SqlDatabase(_connect)
            Dim sql = node.Item("Query").InnerText
            Dim cmd = db.GetSqlStringCommand(sql)
            For Each key In args.AllKeys.Concat({"NOW"}).Where(Function(k) k IsNot Nothing AndAlso Regex.IsMatch(k, "^\w+$") AndAlso k <> "reportid" AndAlso k <> "export")
                Dim token As New Regex("'?\[" & key & "\]'?", RegexOptions.IgnoreCase)
                If Not token.IsMatch(sql) Then Continue For
                sql = token.Replace(sql, "@" & key)
                db.AddInParameter(cmd, "@" & key, If(key = "NOW", SqlDbType.DateTime, SqlDbType.NVarChar), If(key = "NOW", CObj(Now), args(key)))
            Next
            cmd.CommandText = sql
            Dim table = db.ExecuteDataSet(cmd).Tables(0)
            html.Append("<table border=""1""><caption>" & HttpUtility.HtmlEncode(If(node.Item("Title")?.InnerText, "")) & "</caption><tr>")
            For Each column As DataColumn In table.Columns
                html.Append("<th>" & HttpUtility.HtmlEncode(column.ColumnName) & "</th>")
            Next
            html.Append("</tr>")
            For Each row As DataRow In table.Rows
                html.Append("<tr>" & String.Concat(row.ItemArray.Select(Function(v) "<td>" & HttpUtility.HtmlEncode(v.ToString()) & "</td>")) & "</tr>")
            Next
            html.Append("</table>")
        Next
        Write(ctx, 200, html.Append("</body></html>").ToString(), "text/html; charset=utf-8")
    End Sub

    Private Shared Sub Write(ctx As HttpListenerContext, status As Integer, text As String, Optional contentType As String = "text/plain")
        Dim body = Encoding.UTF8.GetBytes(text)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub
End Class

Public Module Program
    Public Sub Main(args As String())
        Dim host As New ReportHost(args(0), ConfigurationManager.ConnectionStrings("SqlServerConnectionString").ConnectionString)
        host.Start()
        Console.WriteLine("Report page stand-in listening on " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
