Imports System.Text.RegularExpressions

' TestForm.aspx and ModalForm.aspx as a browser uses them: the page is opened, then its form is
' posted back with every rendered field and the view state.
Public Class TestFormTests
    Implements IDisposable
    Private ReadOnly url As String = Soap.WebHost & "obsaTix/TestForm.aspx?ParentTypeID=2"
    ' the contact whose tab fields a test saves, removed after it
    Private ReadOnly contact As String = Guid.NewGuid().ToString()

    Public Sub Dispose() Implements IDisposable.Dispose
        Soap.Query("DELETE FROM tbl_CustomControlData WHERE ParentID = @p0", New Guid(contact))
    End Sub

    <Fact>
    Public Sub ContactTabSavesItsFieldsAndShowsThemAgain()
        Dim browser As New Browser()
        Dim reference = "REF-" & contact.Substring(0, 8)
        browser.Open(url)
        ' the seeded tab of contacts, and no fields until a contact is chosen
        Assert.Contains(">Additional details</td>", browser.Page)
        Assert.Contains("CmdOnTabChange(1)", browser.Page)
        Assert.DoesNotContain("txtReference", browser.Page)

        browser.Post(url, New Dictionary(Of String, String) From {{"hdnContactID", contact}})
        Dim referenceField = Regex.Match(browser.Page, "name=""([^""]*txtReference)""").Groups(1).Value
        Assert.NotEqual("", referenceField)
        Dim prefix = referenceField.Replace("txtReference", "")
        ' the drop-down is filled from its lookup table, after the placeholder
        Assert.Matches("<option value=""0"">\{ Select Below \}</option>\s*<option value=""1"">Critical</option>", browser.Page)

        browser.Post(url, New Dictionary(Of String, String) From {{prefix & "txtReference", reference}, {prefix & "txtBudget", "1250"}, {prefix & "lstPriority", "3"}})
        Assert.Equal(reference, browser.Field(prefix.Replace("$", "_") & "txtReference"))
        Assert.Equal("1250", browser.Field(prefix.Replace("$", "_") & "txtBudget"))
        Assert.Matches("<option selected=""selected"" value=""3"">Medium</option>", browser.Page)
        Assert.Equal(3, CInt(Soap.Query("SELECT COUNT(*) FROM tbl_CustomControlData WHERE ParentID = @p0 AND CustomTabID = 1", New Guid(contact))))

        ' posting the page back as it stands keeps the values
        browser.Post(url, New Dictionary(Of String, String) From {{prefix & "lstPriority", "3"}})
        Assert.Equal(reference, browser.Field(prefix.Replace("$", "_") & "txtReference"))
    End Sub

    <Fact>
    Public Sub ContactTabSavesRadioAndCheckboxChoices()
        ' a radio field and a checkbox field of fixed choices, on the seeded tab while the test runs
        Dim insert = "INSERT INTO tbl_CustomControlFields (CustomTabID, ParentTypeID, FieldStatus, FieldSeqOrder, FieldType, FieldName, FieldLabel, FieldDataType, FieldCssStyle, FieldChoices, TableLookup, LookupTable, LookupFieldID, LookupFieldName) VALUES (1, 2, 1, @p0, @p1, @p2, @p2, 0, '', @p3, 0, @p4, '', ''); SELECT CAST(SCOPE_IDENTITY() AS int)"
        Dim hours = CInt(Soap.Query(insert, 4, 4, "Hours", "Full Time;Part Time", "WorkType"))
        Dim news = CInt(Soap.Query(insert, 5, 5, "Newsletter", "Yes", ""))
        Try
            Dim browser As New Browser()
            browser.Open(url)
            browser.Post(url, New Dictionary(Of String, String) From {{"hdnContactID", contact}})
            Dim radio = Regex.Match(browser.Page, "<input[^>]*id=""[^""]*radPart_Time""[^>]*>").Value
            Dim check = Regex.Match(browser.Page, "<input[^>]*id=""[^""]*chkYes""[^>]*>").Value
            Assert.NotEqual("", radio)
            Assert.NotEqual("", check)
            Dim attr = Function(tag As String, name As String) Regex.Match(tag, name & "=""([^""]*)""").Groups(1).Value
            Dim checkValue = attr(check, "value")
            browser.Post(url, New Dictionary(Of String, String) From {{attr(radio, "name"), attr(radio, "value")}, {attr(check, "name"), If(checkValue = "", "on", checkValue)}})

            Dim stored = "SELECT CustomData FROM tbl_CustomControlData WHERE ParentID = @p0 AND CustomFieldID = @p1"
            Assert.Equal("Part Time", Convert.ToString(Soap.Query(stored, New Guid(contact), hours)))
            Assert.Equal("Yes", Convert.ToString(Soap.Query(stored, New Guid(contact), news)))
            Assert.Contains("checked", Regex.Match(browser.Page, "<input[^>]*id=""[^""]*radPart_Time""[^>]*>").Value)
            Assert.Contains("checked", Regex.Match(browser.Page, "<input[^>]*id=""[^""]*chkYes""[^>]*>").Value)
        Finally
            Soap.Query("DELETE FROM tbl_CustomControlFields WHERE FieldID IN (@p0, @p1)", hours, news)
        End Try
    End Sub

    <Fact>
    Public Sub ModalFormFramesOnlyWebAddresses()
        Dim browser As New Browser()
        browser.Open(Soap.WebHost & "obsaTix/ModalForm.aspx?FormURL=list.aspx%3Ft%3D1%3A2&PageTitle=A%26B&Width=300")
        Assert.Contains("<title>A&amp;B</title>", browser.Page)
        Assert.Contains("src=""list.aspx?t=1:2"" width=""300"" height=""100%""", browser.Page)
        browser.Open(Soap.WebHost & "obsaTix/ModalForm.aspx?FormURL=javascript%3Aalert(1)")
        Assert.Contains("src=""""", browser.Page)
    End Sub
End Class
