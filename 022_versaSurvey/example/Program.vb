' Example caller of SurveyDetails (nothing in the suite calls it): records one survey response
' from its XML, reads the answer back and prints the report query for the form.
' Usage: mono SurveyExample.exe "<connection string>" [formid]
Module Program

    Sub Main(ByVal args() As String)
        Dim intFormID As Integer = If(args.Length > 1, CInt(args(1)), 1)
        Dim oSurvey As New versaSurvey.SurveyDetails With {.ConnectionString = args(0), .FormID = intFormID}
        Dim strResponseID As String = Guid.NewGuid.ToString

        oSurvey.XMLResponseCreation("<versaSCT><Form formid=""" & intFormID & """ responseid=""" & strResponseID & """ useguid=""true"" instanceid=""0"">" &
                                    "<Question questionid=""1"">Very good</Question></Form></versaSCT>")

        oSurvey.ResponseGUID = New Guid(strResponseID)
        Console.WriteLine("Form: " & If(oSurvey.GetFormDetails(), oSurvey.FormName, "(none)"))
        Console.WriteLine("Answer to question 1: " & oSurvey.GetQuestionResponseByGUID(1))
        Console.WriteLine("Report query:" & vbCrLf & oSurvey.GenerateReport(intFormID))
    End Sub

End Module
