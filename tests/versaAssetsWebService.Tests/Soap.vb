Imports System.Data.SqlClient
Imports System.Net.Http

' Calls an ASMX web method as a SOAP 1.1 client does (one POST with its SOAPAction), and reads the
' database the hosted service writes to.
Public Class Soap
    Public Shared ReadOnly WebHost As String = If(Environment.GetEnvironmentVariable("WEBHOST_URL"), "http://127.0.0.1:8080/")
    Public Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("VERSASRS_DB"), "Data Source=127.0.0.1,14330;Initial Catalog=versaSRS;User ID=sa;Password=sa;Encrypt=False")
    Private Shared ReadOnly client As New HttpClient With {.Timeout = TimeSpan.FromMinutes(5)}
    Private ReadOnly url As String
    Private ReadOnly ns As XNamespace

    Public Sub New(path As String, ns As String)
        url = WebHost & path
        Me.ns = ns
    End Sub

    ' args: name, value, name, value...; returns the method's result element. A SOAP fault throws.
    Public Function [Call](method As String, ParamArray args() As Object) As XElement
        Dim soapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Dim body As New XElement(ns + method)
        For i = 0 To args.Length - 1 Step 2
            body.Add(New XElement(ns + CStr(args(i)), args(i + 1)))
        Next
        Dim request As New HttpRequestMessage(HttpMethod.Post, url) With {.Content = New StringContent(New XElement(soapNs + "Envelope", New XElement(soapNs + "Body", body)).ToString(), Text.Encoding.UTF8, "text/xml")}
        request.Headers.Add("SOAPAction", """" & ns.NamespaceName & method & """")
        Dim reply = XElement.Parse(client.SendAsync(request).Result.Content.ReadAsStringAsync().Result)
        Dim fault = reply.Descendants(soapNs + "Fault").FirstOrDefault()
        If fault IsNot Nothing Then Throw New Exception(fault.Element("faultstring").Value)
        Return reply.Descendants(ns + (method & "Result")).FirstOrDefault()
    End Function

    Public Shared Function Query(sql As String, ParamArray values() As Object) As Object
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand(sql, conn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Class
