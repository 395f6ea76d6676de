' Draws a random text challenge into a PNG with System.Drawing and embeds it in imgCaptcha as a
' base64 data URI. It stores the same text in the application cache under a key read from
' Session("vCaptcha"), with a one-minute sliding expiration. Page_Load decides when to regenerate,
' and the Refresh and Listen click handlers take over when the hidden field hdnCaptchaAction names
' them. Listen reads the cached text back and hands it, spaced out, to the page script cmdSpeakIt.
' GetRandomText supplies characters from a new GUID for both the answer and the background noise.
Imports System.Drawing
Imports System.Web.Caching

Public Class Captcha
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Compared against "", "No", "Less" and "More" in GenerateImage; any other non-empty value
    ''' draws lines without arcs.
    ''' </summary>
    Private _strDrawBgLines As String = ""
    Private _blnDrawBgText As Boolean = False
    ''' <summary>
    ''' The colour strings below go through ColorTranslator.FromHtml, so they accept HTML hex codes
    ''' or named colours.
    ''' </summary>
    Private _strRandomFont As String = "Wingdings"
    Private _strRandomTextColour As String = "#99a4c3"
    Private _strFontName As String = "Segoe UI"
    Private _strBackgroundColour As String = "#0a246a"
    Private _strForegroundColour As String = "#FFFFFF"
    ''' <summary>
    ''' The 3 to 8 range is checked only on first load in Page_Load. Up to 8 it matches the output
    ''' length, because the first 8 GUID characters contain no hyphen.
    ''' </summary>
    Private _intCaptchaLength As Integer = 5
    Private _strLabelControlID As String = "lblCaptchaMessage"
    Private _strAlertText As String = ""

    Public Property DrawBgLines As String
        Get
            Return _strDrawBgLines
        End Get
        Set(value As String)
            _strDrawBgLines = value
        End Set
    End Property

    Public Property DrawBgText As Boolean
        Get
            Return _blnDrawBgText
        End Get
        Set(value As Boolean)
            _blnDrawBgText = value
        End Set
    End Property

    Public Property RandomFont As String
        Get
            Return _strRandomFont
        End Get
        Set(value As String)
            _strRandomFont = value
        End Set
    End Property

    Public Property RandomTextColour As String
        Get
            Return _strRandomTextColour
        End Get
        Set(value As String)
            _strRandomTextColour = value
        End Set
    End Property

    Public Property FontName As String
        Get
            Return _strFontName
        End Get
        Set(value As String)
            _strFontName = value
        End Set
    End Property

    Public Property BackgroundColour As String
        Get
            Return _strBackgroundColour
        End Get
        Set(value As String)
            _strBackgroundColour = value
        End Set
    End Property

    Public Property ForegroundColour As String
        Get
            Return _strForegroundColour
        End Get
        Set(value As String)
            _strForegroundColour = value
        End Set
    End Property

    Public Property CaptchaLength As Integer
        Get
            Return _intCaptchaLength
        End Get
        Set(value As Integer)
            _intCaptchaLength = value
        End Set
    End Property

    Public Property LabelControlID As String
        Get
            Return _strLabelControlID
        End Get
        Set(value As String)
            _strLabelControlID = value
        End Set
    End Property

    Public Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' InStr returns 0 when "Chrome" is absent (compared case-insensitively) or when the header
        ' is missing, so the listen button shows only for user agents containing it.
        If InStr(Request.ServerVariables("HTTP_USER_AGENT"), "Chrome", CompareMethod.Text) = 0 Then
            imgListen.Visible = False
        End If

        If Not Page.IsPostBack Then
            Dim cLabel As Object

            ' CType throws if the found control is not a Label, and FindControl returns Nothing if
            ' no control has that ID; both cases fall back to a new label added inside this
            ' control.
            Try
                cLabel = CType(Page.FindControl(_strLabelControlID), System.Web.UI.WebControls.Label)
            Catch
                cLabel = New System.Web.UI.WebControls.Label
                cLabel.ID = "lblCaptchMessage"
                Me.Controls.Add(cLabel)
            End Try

            If cLabel Is Nothing Then
                cLabel = New System.Web.UI.WebControls.Label
                cLabel.ID = "lblCaptchMessage"
                Me.Controls.Add(cLabel)
            End If

            ' An out-of-range length draws the literal "Error", and that text is also cached as
            ' the expected answer.
            If _intCaptchaLength < 3 Or _intCaptchaLength > 8 Then
                GenerateImage("Error")
                cLabel.Text = "Captcha length must be between 3 and 8."
            Else
                GenerateImage()
            End If

        Else
            ' Refresh and Listen postbacks skip this because their click handlers run after Load.
            ' Regenerating here would replace the cached answer before Listen reads it.
            If Not Request.Form("hdnCaptchaAction") = "Refresh" And Not Request.Form("hdnCaptchaAction") = "Listen" Then
                GenerateImage()
            End If
        End If

    End Sub

    ' Generate the Captcha image as a PNG and set it as Image's source
    Public Sub GenerateImage(Optional ByVal SomeText As String = "")
        ' The 190 by 55 size is repeated in the fill and in the random coordinate ranges below.
        Dim cImage As New Bitmap(190, 55)
        Dim cGraphic As Graphics = Graphics.FromImage(cImage)
        Dim bgBrush As New SolidBrush(ColorTranslator.FromHtml(_strBackgroundColour))
        Dim randomBrush As New SolidBrush(ColorTranslator.FromHtml(_strRandomTextColour))
        Dim randomPen As New Pen(ColorTranslator.FromHtml(_strRandomTextColour))
        Dim foreBrush As New SolidBrush(ColorTranslator.FromHtml(_strForegroundColour))

        Dim strCaptcha As String = String.Empty
        Dim strKey As String = ""

        ' Fills background
        cGraphic.FillRectangle(bgBrush, 0, 0, 190, 55)

        ' Use draw normal text over the rectangle
        cGraphic.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
        cGraphic.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        cGraphic.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
        cGraphic.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half

        Dim rand As New Random()
        Dim someFont As Font
        Dim i, j As Int32

        j = 0

        Dim strTextOne As String = String.Empty

        ' Draw distraction code...
        For i = 0 To 1
            ' Draws random lines in random colour...
            If Not _strDrawBgLines = "" And Not _strDrawBgLines = "No" Then
                ' The outer loop runs twice, so "Less" gives 8 lines (j 1 to 4 per pass), other
                ' values give 16, and "More" adds 16 arcs. End x is j times 1 to 189, so many
                ' lines run past the right edge and are clipped.
                j = 1

                Do While (j <= 8)
                    If _strDrawBgLines = "Less" Then
                        If j < 5 Then
                            cGraphic.DrawLine(randomPen, New Point(j, rand.Next(1, 55)), New Point(j * rand.Next(1, 190), rand.Next(1, 55)))
                        End If
                    Else
                        cGraphic.DrawLine(randomPen, New Point(j, rand.Next(1, 55)), New Point(j * rand.Next(1, 190), rand.Next(1, 55)))
                    End If

                    If _strDrawBgLines = "More" Then
                        cGraphic.DrawArc(randomPen, rand.Next(0, 190), rand.Next(0, 55), j, j * rand.Next(1, 55), rand.Next(1, 360), rand.Next(1, 180))
                    End If

                    j = j + 1
                Loop
            End If

            ' Draws random characters in random colour...
            If _blnDrawBgText Then
                ' GUID indices 8, 13 and 18 are hyphens and get dropped, so 20 requested
                ' characters yield 17.
                strCaptcha = GetRandomText(20)

                j = 0
                Do While (j < strCaptcha.Length)
                    strTextOne = strCaptcha.Substring(j, 1)

                    someFont = New Font(_strRandomFont, 10.0F, FontStyle.Regular)
                    ' x grows as j times 1 to 23, so later noise characters often land beyond the
                    ' 190 px width.
                    cGraphic.DrawString(strTextOne, someFont, randomBrush, New Point(j * rand.Next(1, 24), rand.Next(1, 55)))
                    someFont.Dispose()

                    j = j + 1
                Loop

                j = 0
            End If
        Next


        ' SomeText replaces the random answer; Page_Load uses it to show "Error".
        If Not SomeText = "" Then
            strCaptcha = SomeText
        Else
            strCaptcha = GetRandomText(_intCaptchaLength)
        End If

        j = 0
        Dim lastCharPos(1) As Double
        Dim currentCharPos(1) As Double
        Dim currentCharSpacing As Integer
        Dim currentCharVariance As Integer

        ' Spacing sets the horizontal step and variance the vertical jitter; both are redrawn
        ' after every character.
        currentCharSpacing = rand.Next(1, 30)
        currentCharVariance = rand.Next(1, 100)

        Do While (j < strCaptcha.Length)
            ' Randomly generates font styles...
            If (rand.Next() Mod 3) = 0 Then
                someFont = New Font(_strFontName, 24.0F, FontStyle.Italic)
            ElseIf (rand.Next() Mod 3) = 1 Then
                someFont = New Font(_strFontName, 24.0F, FontStyle.Bold)
            Else
                someFont = New Font(_strFontName, 24.0F, FontStyle.Regular)
            End If

            ' x is spacing times (j+1), and y is variance mod 6, which keeps characters in the top
            ' 0 to 5 px.
            currentCharPos(0) = currentCharSpacing * (j + 1)
            currentCharPos(1) = currentCharVariance Mod 6

            ' Characters must sit at least 20 px apart. For example, spacing 7 at j=0 gives x=7,
            ' which is raised to 20; spacing 5 at j=1 gives 10, which is raised to 40.
            If currentCharPos(0) <= lastCharPos(0) + 20 Then
                currentCharPos(0) = lastCharPos(0) + 20
            End If

            ' Any x past 166 snaps to 160, so overflowing characters stack on the last slot. Eight
            ' characters at the minimum gap end exactly at 160.
            If currentCharPos(0) > cImage.Width - 24 Then
                currentCharPos(0) = cImage.Width - 30
            End If

            ' Draws the character...
            cGraphic.DrawString(strCaptcha.Substring(j, 1), someFont, foreBrush, New Point(currentCharPos(0), currentCharPos(1)))
            someFont.Dispose()

            lastCharPos(0) = currentCharPos(0)
            lastCharPos(1) = currentCharPos(1)

            currentCharSpacing = rand.Next(1, 30)
            currentCharVariance = rand.Next(1, 100)

            j = j + 1
        Loop

        ' Store the Captcha value in the cache under the key held
        ' in the user's session .. When he clicks on submit you can
        ' read the cached value and compare it with his entry ..
        If Not IsNothing(Session.Item("vCaptcha")) Then
            ' strKey stays empty when the session holds no vCaptcha; this control only reads that
            ' entry, never sets it.
            strKey = Session.Item("vCaptcha")
        End If

        ' Add is used when no entry exists and Insert overwrites an existing one. Both use a
        ' one-minute sliding expiration, so the answer lapses a minute after it was last read.
        If Context.Cache(strKey) = Nothing Then
            Context.Cache.Add(strKey, strCaptcha, Nothing, Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(1), CacheItemPriority.Normal, Nothing)
        Else
            Context.Cache.Insert(strKey, strCaptcha, Nothing, Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(1))
        End If

        ' Store Image as a memory stream and append it to the Image ..
        Dim mstream As New System.IO.MemoryStream()
        ' The PNG is kept in memory and sent inline, so no file or separate image request is
        ' involved.
        cImage.Save(mstream, System.Drawing.Imaging.ImageFormat.Png)

        imgCaptcha.ImageUrl = "data:image/png;base64," + System.Convert.ToBase64String(mstream.ToArray())
        ' The graphics objects wrap GDI+ handles and are released explicitly once the image is
        ' encoded.
        cGraphic.Dispose()
        cImage.Dispose()
        bgBrush.Dispose()
        randomBrush.Dispose()
        randomPen.Dispose()
        foreBrush.Dispose()
    End Sub

    Public Function GetRandomText(Optional ByVal Length As Integer = 10) As String
        Dim strGuid As String
        Dim strRandomText As String = ""
        Dim nNum As Int32 = 0
        Dim rand As New Random()
        Dim nTextChar As Char

        ' Create a Unique Text... 
        strGuid = Guid.NewGuid().ToString()

        ' Length of 10 means 10 characters..
        If Length > strGuid.Length Then
            ' Requests above 36 are capped at 35 characters before hyphens are dropped.
            Length = strGuid.Length - 1
        End If

        ' Select characters based 
        ' on user specification 
        ' and randomize characters in terms of Upper and Lower case..
        For nNum = 0 To Length - 1
            ' Hyphens match neither branch and are skipped, so Length 10 returns 9 characters.
            nTextChar = strGuid.ToCharArray()(nNum)

            If (nTextChar >= "A" And nTextChar <= "Z") Or (nTextChar >= "a" And nTextChar <= "z") Then
                ' A letter is uppercased only when the random pick in 0 to Length-1 equals its
                ' index, which is a 1 in Length chance per letter.
                If rand.Next(0, Length) = nNum Then
                    strRandomText = strRandomText & nTextChar.ToString().ToUpper
                Else
                    strRandomText = strRandomText & nTextChar
                End If

            ElseIf nTextChar >= "0" And nTextChar <= "9" Then
                strRandomText = strRandomText & nTextChar
            End If
        Next

        Return strRandomText
    End Function

    Protected Sub imgRefresh_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles imgRefresh.Click
        ' The empty Catch ignores a missing label (Nothing.Text throws) or a control that is not a
        ' Label.
        Try
            CType(Page.FindControl(_strLabelControlID), System.Web.UI.WebControls.Label).Text = ""
        Catch
        End Try

        GenerateImage()

        Dim sbJSBuilder As New System.Text.StringBuilder

        sbJSBuilder.Append("<script type=""text/javascript"" language=""javascript"">")
        ' cmdResetAction is a page script function called once the postback response loads.
        sbJSBuilder.Append("cmdResetAction();")
        sbJSBuilder.Append("</script>")

        ' The "JSSCRIPT" key is shared with the Listen handler; within one request, only the first
        ' registration for a given type and key is emitted.
        System.Web.UI.ScriptManager.RegisterStartupScript(Page, Me.GetType(), _
                        "JSSCRIPT", sbJSBuilder.ToString(), False)
    End Sub

    Dim oVoice As SpeechLib.SpVoice

    Protected Sub imgListen_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles imgListen.Click
        Dim sbJSBuilder As System.Text.StringBuilder
        Dim strSpeakIt As String = ""
        Dim strKey As String = ""
        Dim strCaptcha As String = ""
        Dim i As Integer

        If Not IsNothing(Session.Item("vCaptcha")) Then
            strKey = Session.Item("vCaptcha")
        End If

        ' Cache.Get returns Nothing once the entry has expired, and in VB Nothing = "" is True, so
        ' an expired answer takes the Else branch.
        strCaptcha = Context.Cache.Get(strKey)

        If Not strCaptcha = "" Then
            oVoice = New SpeechLib.SpVoice
            oVoice.Rate = 0

            For i = 0 To strCaptcha.Length - 1
                ' Each character is followed by a space, for example "a3f9c" becomes "a 3 f 9 c ",
                ' so the speech reads the characters one at a time.
                strSpeakIt = strSpeakIt & strCaptcha.Substring(i, 1) & " "
            Next

            sbJSBuilder = New System.Text.StringBuilder
            sbJSBuilder.Append("<script type=""text/javascript"" language=""javascript"">")
            ' The text is placed inside single quotes in the script. It contains only letters and
            ' digits from the GUID, or "Error".
            sbJSBuilder.Append("cmdResetAction();cmdSpeakIt('" & strSpeakIt & "');")
            sbJSBuilder.Append("</script>")

            System.Web.UI.ScriptManager.RegisterStartupScript(Page, Me.GetType(), "JSSCRIPT", sbJSBuilder.ToString(), False)
        Else
            sbJSBuilder = New System.Text.StringBuilder
            sbJSBuilder.Append("<script type=""text/javascript"" language=""javascript"">")
            sbJSBuilder.Append("cmdResetAction();")
            sbJSBuilder.Append("</script>")

            System.Web.UI.ScriptManager.RegisterStartupScript(Page, Me.GetType(), _
                            "JSSCRIPT", sbJSBuilder.ToString(), False)
        End If

    End Sub

End Class
