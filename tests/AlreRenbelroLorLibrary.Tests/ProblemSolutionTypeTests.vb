Partial Public Class LibraryTests
    ' a changed solution type of an existing problem is saved, not only logged
    <Fact>
    Public Sub ProblemSolutionTypeChangeIsSaved()
        Const problemID As Integer = 987127
        Try
            Dim problem As New ProblemDetails With {.ConnectionString = ConnectionString, .ProblemID = problemID, .SiteID = 1, .Problem = "Disk full", .SolutionTypeID = 1}
            Assert.True(problem.SetProblemDetails())
            problem.SolutionTypeID = 2
            Assert.True(problem.SetProblemDetails())
            Dim loaded As New ProblemDetails With {.ConnectionString = ConnectionString, .ProblemID = problemID}
            Assert.True(loaded.GetProblemDetails())
            Assert.Equal(2, loaded.SolutionTypeID)
        Finally
            Scalar("DELETE FROM tbl_ProblemEscalations WHERE ProblemID = @p0; DELETE FROM tbl_Problems WHERE ProblemID = @p0", problemID)
        End Try
    End Sub
End Class
