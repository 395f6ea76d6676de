Partial Public Class LibraryTests
    ' a new client-access contact takes the next unmanaged number and keeps its custom flags and texts through saves
    <Fact>
    Public Sub ClientAccessContactKeepsCustomFields()
        Dim counter As Integer = CInt(Scalar("SELECT UnmanagedContacts FROM tbl_Counters WHERE RecID = 1"))
        Dim contact As New VersaCATContacts With {.ConnectionString = ConnectionString, .FirstName = "Ann", .BCustom2 = True, .TCustom1 = "Floor 3"}
        Dim id As Integer = contact.Set_ContactDetails()
        Try
            Assert.Equal(counter - 1, id)
            Dim loaded As New VersaCATContacts With {.ConnectionString = ConnectionString, .ID = id}
            Assert.True(loaded.Get_ContactDetails())
            Assert.True(loaded.BCustom2)
            loaded.TCustom1 = "Floor 4"
            loaded.Set_ContactDetails()
            Dim again As New VersaCATContacts With {.ConnectionString = ConnectionString, .ID = id}
            Assert.True(again.Get_ContactDetails())
            Assert.Equal("Floor 4", again.TCustom1)
        Finally
            Scalar("DELETE FROM tbl_ClientAccess WHERE RecNum = @p0; UPDATE tbl_Counters SET UnmanagedContacts = @p1 WHERE RecID = 1", id, counter)
        End Try
    End Sub
End Class
