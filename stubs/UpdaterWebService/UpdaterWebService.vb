' Plain stand-in for the vendor's update web service (UpdaterWebService.asmx, SOAP 1.1, namespace
' http://tempuri.org/) that 009 soldeRa asks for updates, and for the site it downloads update
' packages from. It serves the packages in one folder, laid out as <folder>/<App>/<App>_<ver>.zip;
' each zip holds its manifest <App>_<ver>.xml, whose UpdateInformation gives PreviousVersion,
' UpdateVersion, ReleaseNotes and Warning.
'   SOAP  POST <prefix>UpdaterWebService.asmx: AvailableUpdates, LatestVersion, NextVersion, NextPatchInfo
'   GET   <prefix>updates/<App>/<file>: the package itself
' Start: mono UpdaterWebService.exe <prefix, e.g. http://127.0.0.1:8095/> <packages folder>
Imports System.IO
Imports System.Net
Imports System.Text
Imports Ionic.Zip

Public Class UpdaterHost
    Private Shared ReadOnly Tempuri As XNamespace = "http://tempuri.org/"
    Private Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _folder As String

    Public Sub New(prefix As String, folder As String)
        _folder = folder
        _listener.Prefixes.Add(prefix)
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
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
                ctx.Response.StatusCode = 500
                Write(ctx, Encoding.UTF8.GetBytes(ex.Message), "text/plain")
            End Try
        End While
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim path = ctx.Request.Url.AbsolutePath
        If ctx.Request.HttpMethod = "GET" AndAlso path.StartsWith("/updates/") Then
            Dim file = IO.Path.Combine(_folder, Uri.UnescapeDataString(path.Substring(9)))
            If Not IO.File.Exists(file) OrElse path.Contains("..") Then
                ctx.Response.StatusCode = 404
                Write(ctx, New Byte() {}, "text/plain")
            Else
                Write(ctx, IO.File.ReadAllBytes(file), "application/zip")
            End If
            Return
        End If
        Dim request As XDocument
        Using r As New StreamReader(ctx.Request.InputStream)
            request = XDocument.Parse(r.ReadToEnd())
        End Using
        Dim op = request.Root.Element(Soap + "Body").Elements().First()
        Dim app = CStr(op.Element(Tempuri + "ClientApplication"))
        Dim version = CStr(op.Element(Tempuri + "ClientVersion"))
        If version Is Nothing Then version = CStr(op.Element(Tempuri + "currentVersion"))
        Dim chain = UpdatesAfter(app, version)
        Dim result As Object
        Select Case op.Name.LocalName
            Case "AvailableUpdates"
                result = New XElement(Tempuri + "Updates", chain)
            Case "NextPatchInfo"
                result = New XElement(Tempuri + "Updates", chain.Take(1))
            Case "LatestVersion"
                result = If(chain.Count = 0, version, CStr(chain.Last().Element(Tempuri + "After")))
            Case "NextVersion"
                result = If(chain.Count = 0, version, CStr(chain.First().Element(Tempuri + "After")))
            Case Else
                Throw New InvalidOperationException("Unknown operation " & op.Name.LocalName)
        End Select
        Dim name = op.Name.LocalName
        Dim envelope As New XDocument(New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName),
            New XElement(Soap + "Body", New XElement(Tempuri + (name & "Response"), New XElement(Tempuri + (name & "Result"), result)))))
        Write(ctx, Encoding.UTF8.GetBytes(envelope.Declaration?.ToString() & envelope.ToString(SaveOptions.DisableFormatting)), "text/xml; charset=utf-8")
    End Sub

    ''' <summary>The packages that lead on from version, in order: each one's PreviousVersion names the version before it.</summary>
    Private Function UpdatesAfter(app As String, version As String) As List(Of XElement)
        Dim packages As New List(Of Tuple(Of String(), String, XElement))
        Dim dir = Path.Combine(_folder, app)
        If Directory.Exists(dir) Then
            For Each zipPath In Directory.GetFiles(dir, "*.zip")
                Dim manifestName = Path.GetFileNameWithoutExtension(zipPath) & ".xml"
                Using zip = ZipFile.Read(zipPath)
                    Dim entry = zip.Entries.FirstOrDefault(Function(e) Path.GetFileName(e.FileName).Equals(manifestName, StringComparison.OrdinalIgnoreCase))
                    If entry Is Nothing Then Continue For
                    Dim info As XElement
                    Using s = entry.OpenReader()
                        info = XDocument.Load(s).Descendants("UpdateInformation").First()
                    End Using
                    Dim before = CStr(info.Element("PreviousVersion"))
                    Dim after = CStr(info.Element("UpdateVersion"))
                    Dim update As New XElement(Tempuri + "Update",
                        New XAttribute("name", Path.GetFileName(zipPath)),
                        New XAttribute("releasedate", File.GetLastWriteTime(zipPath).ToString("yyyy-MM-dd")),
                        New XAttribute("size", New FileInfo(zipPath).Length),
                        New XElement(Tempuri + "Before", before), New XElement(Tempuri + "After", after),
                        New XElement(Tempuri + "ReleaseNotes", CStr(info.Element("ReleaseNotes"))),
                        New XElement(Tempuri + "Warning", CStr(info.Element("Warning"))))
                    packages.Add(Tuple.Create(before.Split(","c, ";"c).Select(Function(v) v.Trim()).ToArray(), after, update))
                End Using
            Next
        End If
        Dim chain As New List(Of XElement)
        Dim current = version
        Do
            Dim nextPackage = packages.FirstOrDefault(Function(p) p.Item1.Contains(current))
            If nextPackage Is Nothing OrElse chain.Contains(nextPackage.Item3) Then Exit Do
            chain.Add(nextPackage.Item3)
            current = nextPackage.Item2
        Loop
        Return chain
    End Function

    Private Shared Sub Write(ctx As HttpListenerContext, body As Byte(), contentType As String)
        ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub
End Class

Public Module Program
    Public Sub Main(args As String())
        Dim host As New UpdaterHost(args(0), args(1))
        host.Start()
        Console.WriteLine("UpdaterWebService stand-in listening on " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
