Imports System.IO
Imports System.Net.Http

' A remote site's replication calls to the ReplicationService, as SOAP over HTTP, checked in the database.
Public Class ReplicationServiceTests
    Implements IDisposable
    Private Const Path As String = "ixvadorSRSWebServices/ReplicationService.asmx"
    Private ReadOnly svc As New Soap(Path, "http://alreren.com/webservices/")
    Private Shared ReadOnly rnd As New Random()
    Private ReadOnly key As Integer = 700000000 + rnd.Next(100000000)
    Private Shared wsdl As XElement
    ' the rows the tests write, each found by the test's key
    Private Shared ReadOnly Written As String() = {"tbl_Calls WHERE CallID", "tbl_CallAudit WHERE ActionCount", "tbl_CallAuditAttach WHERE ActionCount", "tbl_CallEscalations WHERE CallID", "tbl_Billing WHERE CallID", "tbl_CallAssets WHERE CallID", "tbl_Actions WHERE TaskID", "tbl_ActionEscalations WHERE TaskID"}

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each table In Written
            Soap.Query("DELETE FROM " & table & " = @p0", key)
        Next
    End Sub

    ' Every parameter of a web method, in the order the service describes them: 0 for numbers and
    ' "" for text, then the given name/value pairs.
    Private Function Args(method As String, ParamArray given() As Object) As Object()
        If wsdl Is Nothing Then wsdl = XElement.Parse(New HttpClient().GetStringAsync(Soap.WebHost & Path & "?WSDL").Result)
        Dim xs As XNamespace = "http://www.w3.org/2001/XMLSchema"
        Dim values As New List(Of Object)
        For Each p In wsdl.Descendants(xs + "element").First(Function(e) CStr(e.Attribute("name")) = method).Descendants(xs + "element")
            Dim name = CStr(p.Attribute("name"))
            Dim i = Array.IndexOf(given, name)
            values.Add(name)
            values.Add(If(i >= 0, given(i + 1), If(CStr(p.Attribute("type")) = "s:int", CObj(0), "")))
        Next
        Return values.ToArray()
    End Function

    Private Function Upsert(method As String, ParamArray given() As Object) As Boolean
        Return CBool(svc.Call(method, Args(method, given)))
    End Function

    Private Shared Function Value(sql As String, ParamArray values() As Object) As Object
        Return Soap.Query(sql, values)
    End Function

    <Fact>
    Public Sub EachSetInsertsThenUpdatesOneRow()
        Assert.True(Upsert("Set_Call", "intCallID", key, "intSiteID", 1, "strDateEntered", "2024-01-02 10:00:00", "strSubject", "first", "intResUserID", "1"))
        Assert.True(Upsert("Set_Call", "intCallID", key, "intSiteID", 1, "strSubject", "it's second", "intResUserID", "x"))
        Assert.Equal("it's second", Value("SELECT Subject FROM tbl_Calls WHERE CallID = @p0", key))
        Assert.Equal(DBNull.Value, Value("SELECT ResUserID FROM tbl_Calls WHERE CallID = @p0", key))

        Assert.True(Upsert("Set_AuditLog", "intActionCount", key, "intCallID", key, "strActionDate", "2024-01-02 10:00:00", "strDescription", "first", "intTimeWorked", 5))
        Assert.True(Upsert("Set_AuditLog", "intActionCount", key, "intCallID", key, "strActionDate", "not a date", "strDescription", "second", "intTimeWorked", 7))
        Assert.Equal(7, Value("SELECT TimeWorked FROM tbl_CallAudit WHERE ActionCount = @p0 AND Description = N'second' AND ActionDate IS NULL", key))

        Assert.True(Upsert("Set_AuditLogAttachment", "intCallID", key, "intActionCount", key, "intSeqNum", 1, "strFileName", "a.txt", "intFileSize", 10))
        Assert.True(Upsert("Set_AuditLogAttachment", "intCallID", key, "intActionCount", key, "intSeqNum", 1, "strFileName", "b.txt", "intFileSize", 20))
        Assert.Equal("b.txt", Value("SELECT FileName FROM tbl_CallAuditAttach WHERE ActionCount = @p0 AND SeqNum = 1", key))

        Assert.True(Upsert("Set_CallEscalation", "intCallID", key, "intSiteID", 1, "intTrigger1", 1))
        Assert.True(Upsert("Set_CallEscalation", "intCallID", key, "intSiteID", 1, "intTrigger1", 2, "intTrigger10", 10))
        Assert.Equal(10, Value("SELECT Trigger10 FROM tbl_CallEscalations WHERE Trigger1 = 2 AND CallID = @p0", key))

        Assert.True(Upsert("Set_Billing", "intCallID", key, "intSiteID", 1, "strCharge", "12.5", "strQuote", "3", "strNotes", "first"))
        Assert.True(Upsert("Set_Billing", "intCallID", key, "intSiteID", 1, "strCharge", "20", "strQuote", "3", "strNotes", "second"))
        Assert.Equal(20D, CDec(Value("SELECT Charge FROM tbl_Billing WHERE Notes = N'second' AND CallID = @p0", key)))

        Assert.True(Upsert("Set_CallAsset", "intCallID", key, "intSiteID", 1, "intAssetID", 5))
        Assert.True(Upsert("Set_CallAsset", "intCallID", key, "intSiteID", 1, "intAssetID", 5, "intRemoved", 1))
        Assert.Equal(1, Value("SELECT Removed FROM tbl_CallAssets WHERE AssetID = 5 AND CallID = @p0", key))

        Assert.True(Upsert("Set_Action", "intTaskID", key, "intCallID", key, "intSiteID", 1, "strDueDate", "2024-03-04", "strActionTitle", "first"))
        Assert.True(Upsert("Set_Action", "intTaskID", key, "intCallID", key, "intSiteID", 1, "strDateCompleted", "2024-03-05", "strActionTitle", "second", "intPercentComplete", 100))
        Assert.Equal(100, Value("SELECT PercentComplete FROM tbl_Actions WHERE ActionTitle = N'second' AND DueDate IS NULL AND DateCompleted IS NOT NULL AND TaskID = @p0", key))

        Assert.True(Upsert("Set_ActionEscalations", "intTaskID", key, "intSiteID", 1, "strTrigger1", "2024-01-01", "strRecipients1", "a@example.local"))
        Assert.True(Upsert("Set_ActionEscalations", "intTaskID", key, "intSiteID", 1, "strTrigger1", "", "strRecipients1", "b@example.local", "intTriggerStatus1", 1))
        Assert.Equal(1, Value("SELECT TriggerStatus1 FROM tbl_ActionEscalations WHERE Recipients1 = N'b@example.local' AND Trigger1 IS NULL AND TaskID = @p0", key))

        For Each table In Written
            Assert.Equal(1, Value("SELECT COUNT(*) FROM " & table & " = @p0", key))
        Next
    End Sub

    ' The attachment's row as the sending site holds it: tbl_CallAuditAttach's columns in their order.
    Private Function AttachmentDataSet(blob As Byte(), Optional withSysReplication As Boolean = True) As XElement()
        Dim table As New DataTable("tbl_CallAuditAttach")
        ' the sending site's table has the same columns in the same order as this one's
        For Each c In {"SeqNum", "FileName", "FileSize", "SiteID", "ActionCount", "CallID"}
            table.Columns.Add(c, If(c = "FileName", GetType(String), GetType(Integer)))
        Next
        table.Columns.Add("UpdateGUID", GetType(Guid))
        table.Columns.Add("FileObject", GetType(Byte()))
        table.Columns.Add("SysReplication", GetType(Integer))
        table.Rows.Add(2, "blob.bin", blob.Length, 1, key, key, Guid.NewGuid(), blob, 0)
        If Not withSysReplication Then table.Columns.Remove("SysReplication")
        Dim ds As New DataSet()
        ds.Tables.Add(table)
        Dim diffgram As New StringWriter()
        ds.WriteXml(diffgram, XmlWriteMode.DiffGram)
        Return {XElement.Parse(ds.GetXmlSchema()), XElement.Parse(diffgram.ToString())}
    End Function

    <Fact>
    Public Sub AttachmentWithItsBlobIsReplacedAndReadBack()
        Dim first = Enumerable.Range(0, 70000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Assert.Equal(-1, CInt(svc.Call("Set_AuditLogAttachmentAndBLOB", "objSourceDBTableDataSet", AttachmentDataSet(first))))
        Dim second = New Byte() {1, 2, 3}
        Assert.Equal(-1, CInt(svc.Call("Set_AuditLogAttachmentAndBLOB", "objSourceDBTableDataSet", AttachmentDataSet(second))))
        Assert.Equal(1, Value("SELECT COUNT(*) FROM tbl_CallAuditAttach WHERE SeqNum = 2 AND ActionCount = @p0", key))
        ' a sending site whose table lacks a column: the copy fails after the delete, and the attachment stays
        Assert.Equal(0, CInt(svc.Call("Set_AuditLogAttachmentAndBLOB", "objSourceDBTableDataSet", AttachmentDataSet(first, False))))

        Dim result = svc.Call("Get_Attachment", "intActionCount", key, "intSeqNum", 2)
        Assert.Equal("blob.bin", result.Descendants("FileName").Single().Value)
        Assert.Equal(second, Convert.FromBase64String(result.Descendants("FileObject").Single().Value))
        Assert.Empty(svc.Call("Get_Attachment", "intActionCount", key, "intSeqNum", 3).Descendants("FileName"))
    End Sub

    <Fact>
    Public Sub ManageDBRecordsReplacesOrAppendsATablesRows()
        ' a lower-case name: the SQL Server stand-in keeps no record of it after the drop
        Dim table = "tbl_replicationtest" & key.ToString()
        Soap.Query("CREATE TABLE " & table & " (ID int NULL, Name nvarchar(50) NULL)")
        Try
            Soap.Query("INSERT INTO " & table & " (ID, Name) VALUES (1, N'old')")
            Dim rows As New DataTable("Rows")
            rows.Columns.Add("ID", GetType(Integer))
            rows.Columns.Add("Name", GetType(String))
            rows.Rows.Add(2, "two")
            rows.Rows.Add(3, "three")
            Dim ds As New DataSet()
            ds.Tables.Add(rows)
            Dim diffgram As New StringWriter()
            ds.WriteXml(diffgram, XmlWriteMode.DiffGram)
            Dim data = {XElement.Parse(ds.GetXmlSchema()), XElement.Parse(diffgram.ToString())}

            ' intAppend 0 replaces the rows and returns how many were deleted
            Assert.Equal(1, CInt(svc.Call("Manage_DBRecords", "strTableName", table, "intAppend", 0, "objSourceDBTableDataSet", data)))
            Assert.Equal(2, Value("SELECT COUNT(*) FROM " & table))
            Assert.Equal("three", Value("SELECT Name FROM " & table & " WHERE ID = 3"))
            Assert.Equal(0, CInt(svc.Call("Manage_DBRecords", "strTableName", table, "intAppend", 1, "objSourceDBTableDataSet", data)))
            Assert.Equal(4, Value("SELECT COUNT(*) FROM " & table))
            Assert.Equal(-99, CInt(svc.Call("Manage_DBRecords", "strTableName", table & "x", "intAppend", 1, "objSourceDBTableDataSet", data)))
            ' rows that don't match the table fail after the delete, and the table keeps its rows
            rows.Columns.Remove("Name")
            diffgram = New StringWriter()
            ds.WriteXml(diffgram, XmlWriteMode.DiffGram)
            Assert.Equal(-99, CInt(svc.Call("Manage_DBRecords", "strTableName", table, "intAppend", 0, "objSourceDBTableDataSet", {XElement.Parse(ds.GetXmlSchema()), XElement.Parse(diffgram.ToString())})))
            Assert.Equal(4, Value("SELECT COUNT(*) FROM " & table))
        Finally
            Soap.Query("DROP TABLE " & table)
        End Try
    End Sub
End Class
