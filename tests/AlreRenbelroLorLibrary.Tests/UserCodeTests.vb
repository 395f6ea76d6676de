Partial Public Class LibraryTests
    ' a user loaded and saved again keeps the user code stored for them
    <Fact>
    Public Sub UserSaveKeepsUserCode()
        Dim userID As Integer = CInt(Scalar("INSERT INTO tbl_Users (UserType, Username, UserCode, FirstName) VALUES (1, N'usercodetest', N'AB12', N'Ann'); SELECT CAST(SCOPE_IDENTITY() AS int)"))
        Try
            Dim user As New UserDetails With {.ConnectionString = ConnectionString, .UserID = userID}
            Assert.True(user.GetUserDetails())
            Assert.True(user.SetUserDetails(userID))
            Assert.Equal("AB12", Scalar("SELECT UserCode FROM tbl_Users WHERE UserID = @p0", userID))
        Finally
            Scalar("DELETE FROM tbl_Users WHERE UserID = @p0", userID)
        End Try
    End Sub
End Class
