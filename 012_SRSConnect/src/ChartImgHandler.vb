' Serves a chart image from the Charting/Temp folder as the HTTP response, shrinking it when the
' query asks for a size. ProcessRequest resolves the filename query value inside that folder,
' reads iwidth and iheight, computes the output size, and picks the content type through
' SetContentType from the file's extension. PNG and GIF output is encoded into a memory stream and
' then copied to the response; other types are saved straight to the response in the source
' image's format.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Public Class ChartImgHandler : Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Joined to ..\..\ and mapped through Server.MapPath, this gives both the allowed folder and
    ''' the requested file's path.
    ''' </summary>
    Private strChartPath As String = "Charting/Temp"

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        Dim lngwidth As Integer = 0
        Dim lngheight As Integer = 0
        Dim lngLoadwidth As Integer = 0
        Dim lngLoadheight As Integer = 0
        Dim strFileName As String = String.Empty
        Dim strFilePath As String = String.Empty
        Dim strContentType As String = String.Empty

        If (context.Request.QueryString("filename") <> "") Then
            Dim strRequestedName As String = context.Request.QueryString("filename")
            ' Trimming any trailing separator and then adding exactly one means the StartsWith
            ' check below cannot match a sibling folder whose name only begins with Temp.
            Dim strChartFolder As String = Path.GetFullPath(context.Server.MapPath("..\..\" & strChartPath)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim strRequestedPath As String = Path.GetFullPath(context.Server.MapPath("..\..\" & strChartPath & "\" & strRequestedName))
            ' A filename such as ..\x.png resolves outside the folder, so strFileName stays empty
            ' and nothing is written.
            If strRequestedPath.StartsWith(strChartFolder, StringComparison.OrdinalIgnoreCase) Then
                strFileName = strRequestedName
                strFilePath = strRequestedPath
            End If
        End If

        ' Missing or non-numeric values leave the limit at 0, which means no limit.
        If IsNumeric(context.Request.QueryString("iwidth")) Then
            lngwidth = CInt(context.Request.QueryString("iwidth"))
        End If

        If IsNumeric(context.Request.QueryString("iheight")) Then
            lngheight = CInt(context.Request.QueryString("iheight"))
        End If

        If strFileName <> "" Then
            Dim loadImage As Image = Image.FromFile(strFilePath)
            lngLoadwidth = loadImage.Width
            lngLoadheight = loadImage.Height

            strContentType = SetContentType(strFileName)

            context.Response.Clear()
            context.Response.ContentType = strContentType
            context.Response.AddHeader("Content-Disposition", "filename=" & strFileName)

            ' A positive iheight overrides iwidth and only ever shrinks: 800x600 with iheight=300
            ' gives 800*(300/600)=400 wide, 300 high.
            If lngheight > 0 Then

                'do height based on height, got to adjust width though
                If lngLoadheight > lngheight Then
                    lngLoadwidth = lngLoadwidth * (lngheight / lngLoadheight)
                    lngLoadheight = lngheight
                End If

            Else
                ' Here iwidth bounds the longer side: 400x1000 with iwidth=200 takes the else
                ' branch, giving 80x200.
                If lngwidth > 0 And (lngLoadwidth > lngwidth Or lngLoadheight > lngwidth) Then
                    If lngLoadwidth > lngLoadheight Then
                        lngLoadheight = lngLoadheight * (lngwidth / lngLoadwidth)
                        lngLoadwidth = lngwidth
                    Else
                        lngLoadwidth = lngLoadwidth * (lngwidth / lngLoadheight)
                        lngLoadheight = lngwidth
                    End If
                Else
                    ' The image already fits, so clearing the width sends it down the unscaled
                    ' branch.
                    lngwidth = 0
                End If
            End If

            ' A positive iheight always takes this branch, even when the image keeps its original
            ' size.
            If lngwidth <> 0 Or lngheight <> 0 Then
                ' The Bitmap constructor already scales; DrawImage redraws over it with
                ' high-quality bicubic settings.
                Dim ModBmp As New Bitmap(loadImage, lngLoadwidth, lngLoadheight)
                Dim g As Graphics = Graphics.FromImage(ModBmp)
                g.SmoothingMode = SmoothingMode.HighQuality
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.DrawImage(loadImage, 0, 0, lngLoadwidth, lngLoadheight)
                g.Dispose()

                If strContentType = "image/png" Or strContentType = "image/gif" Then
                    Dim ImageBuffer As New MemoryStream
                    ModBmp.Save(ImageBuffer, If(strContentType = "image/gif", ImageFormat.Gif, ImageFormat.Png))
                    ImageBuffer.WriteTo(context.Response.OutputStream)
                Else
                    ModBmp.Save(context.Response.OutputStream, loadImage.RawFormat)
                End If

                ModBmp.Dispose()
            Else
                Dim ModBmp As New Bitmap(loadImage)

                If strContentType = "image/png" Or strContentType = "image/gif" Then
                    Dim ImageBuffer As New MemoryStream
                    ModBmp.Save(ImageBuffer, If(strContentType = "image/gif", ImageFormat.Gif, ImageFormat.Png))
                    ImageBuffer.WriteTo(context.Response.OutputStream)
                Else
                    ModBmp.Save(context.Response.OutputStream, loadImage.RawFormat)
                End If

                ModBmp.Dispose()
            End If
            ' Disposed only after saving, because RawFormat is read from it and Image.FromFile
            ' keeps the file open.
            loadImage.Dispose()
        End If

        ' Runs even when no file was served, which leaves the response empty.
        context.Response.End()

    End Sub

    Public Function SetContentType(ByVal strFileName As Object) As String
        Dim strType As String = ""

        If Len(strFileName) <> 0 Then
            ' Compares only the last three characters, ignoring case, so "chart.PNG" gives
            ' image/png and any other ending gives an empty string.
            If UCase(Mid(strFileName, Len(strFileName) - 2, 3)) = "GIF" Then
                strType = "image/gif"
            End If
            If UCase(Mid(strFileName, Len(strFileName) - 2, 3)) = "JPG" Then
                strType = "image/jpeg"
            End If
            If UCase(Mid(strFileName, Len(strFileName) - 2, 3)) = "PNG" Then
                strType = "image/png"
            End If
        End If

        Return strType
    End Function

    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a new handler instance for each request.
            Return False
        End Get
    End Property

End Class
