' Reads chart settings from an XML document and turns them into values the chart can use. Each
' function finds a node and reads one attribute from it, then falls back to a default when the
' node or the attribute is missing. The node is found by XPath when the name contains "/", and
' otherwise by taking the first element with that tag name. GetValue returns text: by
' PropertyTypeID it maps a keyword to a numeric code, passes the value through, or pulls one key
' out of a comma-separated list. GetBoolean, GetColour and GetFont return typed values. Calls
' share no state, so they can run in any order.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization.Charting
Imports System.Drawing
Imports System.Web.UI
Imports System.Drawing.Drawing2D

Partial Public Class ReportingDashboardChart
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Returns the setting as text chosen by PropertyTypeID. If the lookup fails, ValReturn stays
    ''' empty and the case's default applies; for example, a missing image format gives "2". Case 0
    ''' then returns an empty string. An ID outside 0 to 10 matches no case, so the result is an
    ''' empty string.
    ''' </summary>
    Public Function GetValue(ByVal xmlDoc As System.Xml.XmlDocument, ByVal xmlNodeName As String, ByVal xmlAttributeName As String, ByVal PropertyTypeID As Integer) As String

        Dim ValReturn As String = String.Empty
        Dim Val As String = String.Empty
        Dim node As System.Xml.XmlNode

        Try
            ' A name such as "Chart/Legend" goes through SelectSingleNode as an XPath expression.
            ' A plain name such as "Legend" takes the first element with that tag at any depth.
            If InStr(xmlNodeName, "/", CompareMethod.Text) <> 0 Then
                node = xmlDoc.SelectSingleNode(xmlNodeName)
            Else
                node = xmlDoc.GetElementsByTagName(xmlNodeName).Item(0)
            End If
            ' When no node matches, or the attribute is absent, this line throws a
            ' NullReferenceException. The Catch below absorbs it, and ValReturn keeps its empty
            ' value.
            ValReturn = node.Attributes(xmlAttributeName).Value
        Catch ex As Exception
            Val = ""
        End Try
        ' Each keyword is compared after ToUpper, so "png", "Png" and "PNG" give the same code. A
        ' value that no case lists gets that table's Case Else default.
        Select Case PropertyTypeID
            Case 0
                'String Val
                Val = ValReturn
            Case 1
                'Chart Image Format
                Select Case ValReturn.ToUpper
                    Case "BMP"
                        Val = "0"
                    Case "EMF"
                        Val = "3"
                    Case "JPEG"
                        Val = "1"
                    Case "PNG"
                        Val = "2"
                    Case Else
                        Val = "2"
                End Select
            Case 2
                'Control BorderStyle Status
                Select Case ValReturn.ToUpper
                    Case "NONE"
                        Val = "0"
                    Case "EMBOSS"
                        Val = "1"
                    Case "RAISED"
                        Val = "2"
                    Case "SUNKEN"
                        Val = "3"
                    Case "FRAMETHIN1"
                        Val = "4"
                    Case "FRAMETHIN2"
                        Val = "5"
                    Case "FRAMETHIN3"
                        Val = "6"
                    Case "FRAMETHIN4"
                        Val = "7"
                    Case "FRAMETHIN5"
                        Val = "8"
                    Case "FRAMETHIN6"
                        Val = "9"
                    Case "FRAMETITLE1"
                        Val = "10"
                    Case "FRAMETITLE2"
                        Val = "11"
                    Case "FRAMETITLE3"
                        Val = "12"
                    Case "FRAMETITLE4"
                        Val = "13"
                    Case "FRAMETITLE5"
                        Val = "14"
                    Case "FRAMETITLE6"
                        Val = "15"
                    Case "FRAMETITLE7"
                        Val = "16"
                    Case "FRAMETITLE8"
                        Val = "17"
                    Case Else
                        Val = "0"
                End Select
            Case 3
                'Control BorderStyle
                Select Case ValReturn.ToUpper
                    Case "DASH" 'DashStyleDash
                        Val = "1"
                    Case "DASHDOT" 'DashStyleDashDot
                        Val = "2"
                    Case "DASHDOTDOT" 'DashStyleDashDotDot
                        Val = "3"
                    Case "DOT" 'DashStyleDot
                        Val = "4"
                    Case "NOTSET" 'NotSet
                        Val = "0"
                    Case "SOLID" 'DashStyleSolid
                        Val = "5"
                    Case Else
                        Val = "5"
                End Select
            Case 4
                'Gradient
                Select Case ValReturn.ToUpper
                    Case "NONE"
                        Val = "0"
                    Case "LEFTRIGHT"
                        Val = "1"
                    Case "TOPBOTTOM"
                        Val = "2"
                    Case "CENTER"
                        Val = "3"
                    Case "DIAGONALLEFT"
                        Val = "4"
                    Case "DIAGONALRIGHT"
                        Val = "5"
                    Case "HORIZONTALCENTER"
                        Val = "6"
                    Case "VERTICALCENTER"
                        Val = "7"
                    Case Else
                        Val = "0"
                End Select
            Case 5
                'Control BorderWidth
                If IsNumeric(ValReturn) = True Then
                    Val = ValReturn

                Else
                    Val = "1"
                End If
            Case 6
                'Control ChartArea Alignment
                Select Case ValReturn.ToUpper
                    Case "TOP"
                        Val = "0"
                    Case "RIGHT"
                        Val = "1"
                    Case "BOTTOM"
                        Val = "2"
                    Case "LEFT"
                        Val = "3"
                    Case Else
                        Val = "0"
                End Select
            Case 7
                'Control Alignment
                Select Case ValReturn.ToUpper
                    Case "BOTTOMCENTER"
                        Val = "512"
                    Case "BOTTOMLEFT"
                        Val = "256"
                    Case "BOTTOMRIGHT"
                        Val = "1024"
                    Case "MIDDLECENTER"
                        Val = "32"
                    Case "MIDDLELEFT"
                        Val = "16"
                    Case "MIDDLERIGHT"
                        Val = "64"
                    Case "TOPCENTER"
                        Val = "2"
                    Case "TOPLEFT"
                        Val = "1"
                    Case "TOPRIGHT"
                        Val = "4"
                    Case Else
                        Val = "1"
                End Select
            Case 8
                'Control Bar Bar Width
                Val = "0.6"
                If ValReturn <> "" Then
                    ' Turning ", " into "," removes the space after each comma, so the key text
                    ' starts at the beginning of each split item.
                    ValReturn = Replace(ValReturn, ", ", ",", 1, -1, CompareMethod.Text)
                    Dim xArr As Array
                    Dim x As Integer = 0
                    xArr = Split(ValReturn, ",")
                    ' The loop does not stop at the first match, so when the key appears twice the
                    ' last occurrence wins.
                    For x = 0 To (xArr.Length - 1)
                        ' InStr and Replace use text comparison, so "pointwidth=" is found and
                        ' stripped just like "PointWidth=".
                        If InStr(xArr(x).ToString, "PointWidth=", CompareMethod.Text) <> 0 Then
                            ValReturn = Replace(xArr(x).ToString, "PointWidth=", "", 1, -1, CompareMethod.Text)
                            ' A PointWidth value that is not numeric, such as "PointWidth=wide",
                            ' falls back to "0.6" rather than being passed on.
                            If IsNumeric(ValReturn) = True Then
                                Val = ValReturn

                            Else
                                Val = "0.6"
                            End If
                        End If
                    Next
                End If
            Case 9
                'Control Bar Label Style
                Val = "Center"
                ' Uses the same pair parsing as case 8, with the BarLabelStyle key. The value is
                ' only checked for being non-empty, so "BarLabelStyle=" gives "Center". Any other
                ' text is returned as written.
                If ValReturn <> "" Then
                    ValReturn = Replace(ValReturn, ", ", ",", 1, -1, CompareMethod.Text)
                    Dim xArr As Array
                    Dim x As Integer = 0
                    xArr = Split(ValReturn, ",")
                    For x = 0 To (xArr.Length - 1)
                        If InStr(xArr(x).ToString, "BarLabelStyle=", CompareMethod.Text) <> 0 Then
                            ValReturn = Replace(xArr(x).ToString, "BarLabelStyle=", "", 1, -1, CompareMethod.Text)
                            If ValReturn <> "" Then
                                Val = ValReturn

                            Else
                                Val = "Center"
                            End If
                        End If
                    Next
                End If
            Case 10
                'Control Bar Style
                Val = "Cylinder"
                ' Uses the same pair parsing with the DrawingStyle key. An empty value, or no
                ' DrawingStyle pair at all, yields "Cylinder".
                If ValReturn <> "" Then
                    ValReturn = Replace(ValReturn, ", ", ",", 1, -1, CompareMethod.Text)
                    Dim xArr As Array
                    Dim x As Integer = 0
                    xArr = Split(ValReturn, ",")
                    For x = 0 To (xArr.Length - 1)
                        If InStr(xArr(x).ToString, "DrawingStyle=", CompareMethod.Text) <> 0 Then
                            ValReturn = Replace(xArr(x).ToString, "DrawingStyle=", "", 1, -1, CompareMethod.Text)
                            If ValReturn <> "" Then
                                Val = ValReturn

                            Else
                                Val = "Cylinder"
                            End If
                        End If
                    Next
                End If
        End Select
        GetValue = Val
    End Function

    ''' <summary>
    ''' Returns True only when the attribute, trimmed and uppercased, equals "TRUE". So " true "
    ''' counts, while "1", "yes", a missing node or a missing attribute all give False.
    ''' </summary>
    Public Function GetBoolean(ByVal xmlDoc As System.Xml.XmlDocument, ByVal xmlNodeName As String, ByVal xmlAttributeName As String) As Boolean


        Dim Val As Boolean = False
        Dim ValReturn As String = String.Empty
        Dim node As System.Xml.XmlNode

        Try
            If InStr(xmlNodeName, "/", CompareMethod.Text) <> 0 Then
                node = xmlDoc.SelectSingleNode(xmlNodeName)
            Else
                node = xmlDoc.GetElementsByTagName(xmlNodeName).Item(0)
            End If
            ValReturn = node.Attributes(xmlAttributeName).Value
            ' Trim runs after ToUpper, so surrounding spaces in the attribute do not stop a match.
            If ValReturn.ToUpper.Trim = "TRUE" Then
                Val = True
            Else
                Val = False
            End If
        Catch ex As Exception
            Val = False
        End Try
        GetBoolean = Val
    End Function

    ''' <summary>
    ''' Returns the attribute as a Color, with white as the fallback. "transparent" in any case
    ''' gives Color.Transparent. Other text goes to ColorTranslator.FromHtml, which accepts forms
    ''' such as "#336699" or a named colour like "Red".
    ''' </summary>
    Public Function GetColour(ByVal xmlDoc As System.Xml.XmlDocument, ByVal xmlNodeName As String, ByVal xmlAttributeName As String) As System.Drawing.Color

        Dim cVal As New System.Drawing.Color
        Dim cValReturn As String = String.Empty

        ' White is set before the Try, so a failed lookup returns white without depending on the
        ' Catch.
        cVal = ColorTranslator.FromHtml("#ffffff")
        Try
            Dim node As System.Xml.XmlNode
            If InStr(xmlNodeName, "/", CompareMethod.Text) <> 0 Then
                node = xmlDoc.SelectSingleNode(xmlNodeName)
            Else
                node = xmlDoc.GetElementsByTagName(xmlNodeName).Item(0)
            End If
            cValReturn = node.Attributes(xmlAttributeName).Value

            If cValReturn.ToUpper.Trim = "TRANSPARENT" Then
                cVal = Color.Transparent
            Else
                ' If FromHtml cannot parse the text, it throws. The Catch then returns white
                ' rather than letting a bad colour value stop the chart.
                cVal = ColorTranslator.FromHtml(cValReturn)
            End If
        Catch ex As Exception
            cVal = ColorTranslator.FromHtml("#ffffff")
        End Try
        GetColour = cVal
    End Function

    ''' <summary>
    ''' Returns a Font built from an attribute shaped like "Family, Size pt, style=Style", with
    ''' Arial 10 bold as the fallback. For example, "Verdana, 8pt, style=Italic" yields Verdana, 8
    ''' points, italic.
    ''' </summary>
    Public Function GetFont(ByVal xmlDoc As System.Xml.XmlDocument, ByVal xmlNodeName As String, ByVal xmlAttributeName As String) As System.Drawing.Font

        Dim chrFont As New Font("Arial", 10, FontStyle.Bold)
        Dim ValReturn As String = String.Empty

        Try
            Dim node As System.Xml.XmlNode

            If InStr(xmlNodeName, "/", CompareMethod.Text) <> 0 Then
                node = xmlDoc.SelectSingleNode(xmlNodeName)
            Else
                node = xmlDoc.GetElementsByTagName(xmlNodeName).Item(0)
            End If
            ValReturn = node.Attributes(xmlAttributeName).Value

            ' A blank attribute skips parsing and keeps the Arial 10 bold default.
            If ValReturn.Trim <> "" Then
                Dim FontArr As Array = Split(ValReturn, ",")
                ' Only exactly three comma-separated parts are parsed. A combined style such as
                ' "style=Bold, Italic" adds a fourth part, so the default font is kept.
                If FontArr.Length = 3 Then
                    Dim FontFamily As String = FontArr(0).ToString.Trim
                    ' Removes "pt" case-insensitively, so "8pt" or "8PT" becomes "8" before CSng
                    ' converts it.
                    Dim FontSize As String = Replace(FontArr(1).ToString.Trim, "pt", "", 1, -1, CompareMethod.Text)
                    ' Stripping "style=" leaves only the style word, such as "Italic", for the
                    ' Select below.
                    Dim FontStyle2 As String = Replace(FontArr(2).ToString.Trim, "style=", "", 1, -1, CompareMethod.Text)
                    Dim FontStyleSet As New FontStyle
                    ' A style word that is not recognised falls back to Regular rather than to the
                    ' bold default.
                    Select Case FontStyle2.ToUpper
                        Case "BOLD"
                            FontStyleSet = FontStyle.Bold
                        Case "ITALIC"
                            FontStyleSet = FontStyle.Italic
                        Case "REGULAR"
                            FontStyleSet = FontStyle.Regular
                        Case "STRIKEOUT"
                            FontStyleSet = FontStyle.Strikeout
                        Case "UNDERLINE"
                            FontStyleSet = FontStyle.Underline
                        Case Else
                            FontStyleSet = FontStyle.Regular
                    End Select

                    ' CSng throws on a size that is not numeric, such as "large". The Catch then
                    ' returns the default font.
                    chrFont = New Font(FontFamily, CSng(FontSize), FontStyleSet)
                End If
                FontArr = Nothing
            End If
        Catch ex As Exception
            ' A fresh default font is built here, so any failure during lookup or parsing returns
            ' Arial 10 bold.
            chrFont = New Font("Arial", 10, FontStyle.Bold)
        End Try

        GetFont = chrFont
    End Function

End Class
