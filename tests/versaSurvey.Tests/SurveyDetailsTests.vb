Imports System.Data.SqlClient
Imports versaSurvey

' A survey response as the survey pages hand it to SurveyDetails: its XML is recorded, read back
' and reported on form 1 of the setup scripts ("Customer satisfaction", questions 1 and 2).
Public Class SurveyDetailsTests
    Implements IDisposable
    Private Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("VERSASRS_DB"), "Data Source=127.0.0.1,14330;Initial Catalog=versaSRS;User ID=sa;Password=sa;Encrypt=False")
    ' the responses a test records, removed after it
    Private ReadOnly id As Guid = Guid.NewGuid()
    Private ReadOnly number As Integer = New Random().Next(100000, Integer.MaxValue)

    Public Sub Dispose() Implements IDisposable.Dispose
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand("DELETE FROM tbl_VSCTResponsesGUID WHERE ResponseGUID = @p0; DELETE FROM tbl_VSCTResponses WHERE ResponseID = @p1", conn)
            cmd.Parameters.AddWithValue("@p0", id)
            cmd.Parameters.AddWithValue("@p1", number)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Response(formID As Integer, responseID As String, useGuid As Boolean, answer1 As String) As String
        Return "<versaSCT><Form formid=""" & formID & """ responseid=""" & responseID & """ useguid=""" & useGuid.ToString().ToLower() & """ instanceid=""0"">" &
               "<Question questionid=""1"">" & answer1 & "</Question><Question questionid=""2"">No comment</Question></Form></versaSCT>"
    End Function

    <Fact>
    Public Sub ResponseByGuidIsRecordedAndReadBack()
        Dim survey As New SurveyDetails With {.ConnectionString = ConnectionString, .FormID = 1}
        survey.XMLResponseCreation(Response(1, id.ToString(), True, "Very <b>good</b>"))
        survey.ResponseGUID = id
        Assert.True(survey.GetFormDetails())
        Assert.Equal("Customer satisfaction", survey.FormName)
        Assert.Equal("Very <b>good</b>", survey.GetQuestionResponseByGUID(1))
        Assert.Equal("No comment", survey.GetQuestionResponseByGUID(2))
        Assert.Equal("", survey.GetQuestionResponseByGUID(3))
    End Sub

    <Fact>
    Public Sub ResponseByNumberIsRecordedAndReadBack()
        Dim survey As New SurveyDetails With {.ConnectionString = ConnectionString, .FormID = 1, .ResponseID = number}
        survey.XMLResponseCreation(Response(1, number.ToString(), False, "Satisfied"))
        Assert.Equal("Satisfied", survey.GetQuestionResponseByID(1))
        Assert.Equal("No comment", survey.GetQuestionResponseByID(2))
        ' a response id that is no number is refused before anything is written
        Assert.ThrowsAny(Of Exception)(Sub() survey.XMLResponseCreation(Response(1, "abc", False, "x")))
        Assert.ThrowsAny(Of Exception)(Sub() survey.XMLResponseCreation("<other/>"))
    End Sub

    <Fact>
    Public Sub SecondSubmissionIsANewInstance()
        Dim survey As New SurveyDetails With {.ConnectionString = ConnectionString}
        survey.XMLResponseCreation(Response(1, number.ToString(), False, "First"))
        survey.XMLResponseCreation(Response(1, number.ToString(), False, "Second"))
        Assert.Equal(3, survey.GetNextInstanceID(1, number.ToString()))
    End Sub

    <Fact>
    Public Sub ReportQueryHasAColumnPerQuestionAndRuns()
        Dim survey As New SurveyDetails With {.ConnectionString = ConnectionString}
        Dim query = survey.GenerateReport(1)
        Assert.Contains("As [Response1]", query)
        Assert.Contains("As [Response2]", query)
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand(query, conn)
            conn.Open()
            Using reader = cmd.ExecuteReader()
                Assert.Equal({"Response1", "Response2", "DateEntered", "LastUpdated"}, Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToArray())
            End Using
        End Using
        Assert.Equal("", survey.GenerateReport(-1))
    End Sub
End Class
