Partial Public Class LibraryTests
    ' the survey checksum GUID decodes to its digits under a culture that writes dates with dots
    <Fact>
    Public Sub SurveyChecksumGuidUnderDotCulture()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim security As New SurveyFormSecurity
            Dim decoded As String = security.SimpleEncryptDecrypt(security.GenerateCheckSumGUID(12, 345), 16, 2)
            Assert.Matches("^VSCT\d{6}00012000003450000\d{12}$", decoded)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub
End Class
