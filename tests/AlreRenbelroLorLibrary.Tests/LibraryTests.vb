Imports System.Data.SqlClient
Imports System.IO

' The core library's jobs as its callers run them, against the installed database (scripts/installdb.sh)
' on the SQL Server stand-in. LIBRARY_CONNECTIONSTRING overrides the connection string.
Public Class LibraryTests
    Implements IDisposable
    Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("LIBRARY_CONNECTIONSTRING"),
        "Server=" & If(Environment.GetEnvironmentVariable("LANVOVAN_SQLSERVER"), "127.0.0.1,14330") &
        ";Database=" & If(Environment.GetEnvironmentVariable("LANVOVAN_DATABASE"), "versaSRS") &
        ";User ID=sa;Password=" & If(Environment.GetEnvironmentVariable("LANVOVAN_SQLPASSWORD"), "sa") & ";Encrypt=false")

    Private Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(ConnectionString), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' the call and action counters as the test found them, and the call it saves: put back and removed after it
    Private ReadOnly counters As Object() = {Scalar("SELECT CallID FROM tbl_Counters WHERE RecID = 1"), Scalar("SELECT ActionCount FROM tbl_Counters WHERE RecID = 1")}
    Private savedCallID As Integer

    Public Sub Dispose() Implements IDisposable.Dispose
        Scalar("DELETE FROM tbl_CallEscalations WHERE CallID = @p2; DELETE FROM tbl_Calls WHERE CallID = @p2; UPDATE tbl_Counters SET CallID = @p0, ActionCount = @p1 WHERE RecID = 1", counters(0), counters(1), savedCallID)
    End Sub

    <Fact>
    Public Sub SavedCallReadsBack()
        Dim tools As New SystemTools With {.ConnectionString = ConnectionString}
        Dim saved As New CallDetails With {.ConnectionString = ConnectionString}
        saved.CallID = tools.Get_NewCall(False)
        savedCallID = saved.CallID
        saved.SiteID = 1
        saved.QueueID = 1
        saved.Problem = "Printer jams on 'tray 2'"
        saved.Description = "Paper jams twice a day."
        saved.FirstName = "Ann"
        saved.Email = "ann@example.org"
        Assert.True(saved.SetCallDetails())

        Dim loaded As New CallDetails With {.ConnectionString = ConnectionString, .CallID = saved.CallID}
        Assert.True(loaded.GetCallDetails())
        Assert.Equal("Printer jams on 'tray 2'", loaded.Problem)
        Assert.Equal("Paper jams twice a day.", loaded.Description)
        Assert.Equal("ann@example.org", loaded.Email)

        ' a second save of the same CallID updates the row instead of adding one
        loaded.Description = "Fixed by cleaning the rollers."
        Assert.True(loaded.SetCallDetails())
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_Calls WHERE CallID = @p0", saved.CallID)))
        Dim again As New CallDetails With {.ConnectionString = ConnectionString, .CallID = saved.CallID}
        Assert.True(again.GetCallDetails())
        Assert.Equal("Fixed by cleaning the rollers.", again.Description)
    End Sub

    <Fact>
    Public Sub CallNumbersAreConsecutive()
        Dim tools As New SystemTools With {.ConnectionString = ConnectionString}
        Dim first As Integer = tools.Get_NewCall(False)
        Assert.Equal(first + 1, tools.Get_NewCall(False))
        ' other counters move on their own
        Dim action As Integer = tools.Get_NewActionCount(False)
        Assert.Equal(first + 2, tools.Get_NewCall(False))
        Assert.Equal(action + 1, tools.Get_NewActionCount(False))
    End Sub

    ' Working-hours minutes run on through the next weekdays; absolute minutes skip the weekend only when the
    ' queue works weekdays alone.
    <Fact>
    Public Sub DueDateFollowsQueueHours()
        Dim queueID As Integer = CInt(Scalar("INSERT INTO tbl_Queues (QueueName, StartHour, StartMin, EndHour, EndMin, OnlyWeekdays) " &
                                             "VALUES (N'Due date test', 9, 0, 17, 0, 1); SELECT CAST(SCOPE_IDENTITY() AS int)"))
        Try
            Scalar("INSERT INTO tbl_QueueDueDates (QueueID, PriorityID, NumMins, AbsoluteMins) VALUES (@p0, 1, 600, 0); " &
                   "INSERT INTO tbl_QueueDueDates (QueueID, PriorityID, NumMins, AbsoluteMins) VALUES (@p0, 2, 1440, 1)", queueID)
            Dim tools As New SystemTools With {.ConnectionString = ConnectionString}
            Dim friday As Date = #12/11/2026 4:00:00 PM#
            Assert.Equal("15/12/2026 10:00:00", tools.CalcDueDate(queueID, 1, friday, Regions.UKMil, 0))
            Assert.Equal("14/12/2026 16:00:00", tools.CalcDueDate(queueID, 2, friday, Regions.UKMil, 0))
            Assert.Equal("12/11/2026 4:00:00 PM", tools.CalcDueDate(queueID, 3, friday, Regions.USA, 0))
        Finally
            Scalar("DELETE FROM tbl_QueueDueDates WHERE QueueID = @p0; DELETE FROM tbl_Queues WHERE QueueID = @p0", queueID)
        End Try
    End Sub

    <Fact>
    Public Sub GlobalSettingsLoadSeededSettings()
        Dim settings As New GlobalSettings With {.ConnectionString = ConnectionString}
        Assert.True(settings.LoadGlobalSettings())
        Assert.Equal(0, settings.LoadErrors)
        Assert.Equal(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = 'versasrsurl' AND Status = 1").ToString, settings.versaSRSURL)
        Assert.Equal(CInt(Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = 'siteid' AND Status = 1")), settings.SiteID)
    End Sub

    ' amounts go into the SQL text; a culture with a decimal comma must not change them
    <Fact>
    Public Sub BillingSavesUnderCommaCulture()
        Const callID As Integer = 987025
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim billing As New BillingDetails1 With {.ConnectionString = ConnectionString, .CallID = callID, .SiteID = 1, .Charge = 12.5D, .Quote = 99.99D}
            billing.SetBillingDetails()
            Dim loaded As New BillingDetails1 With {.ConnectionString = ConnectionString, .CallID = callID}
            Assert.True(loaded.GetBillingDetails())
            Assert.Equal(12.5D, loaded.Charge)
            Assert.Equal(99.99D, loaded.Quote)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            Scalar("DELETE FROM tbl_Billing WHERE CallID = @p0", callID)
        End Try
    End Sub

    ' CRM rows whose name columns were never filled
    <Fact>
    Public Sub CrmRecordsWithoutNamesLoad()
        Dim contactID As Guid = Guid.NewGuid(), organizationID As Guid = Guid.NewGuid()
        Scalar("INSERT INTO tbl_VCRMContact (ContactID) VALUES (@p0); INSERT INTO tbl_VCRMOrganization (OrganizationID) VALUES (@p1)", contactID, organizationID)
        Try
            Dim contact As New ContactDetails With {.ConnectionString = ConnectionString, .ContactID = contactID}
            Assert.True(contact.Get_ContactDetails())
            Assert.Equal("", contact.KnownAs)
            Dim business As New BusinessDetails With {.ConnectionString = ConnectionString, .OrganizationID = organizationID}
            business.GetManagedOrgInfo()
            Assert.Equal("", business.Name1)
        Finally
            Scalar("DELETE FROM tbl_VCRMContact WHERE ContactID = @p0; DELETE FROM tbl_VCRMOrganization WHERE OrganizationID = @p1", contactID, organizationID)
        End Try
    End Sub

    <Fact>
    Public Sub LicenceRefusesMadeUpKey()
        Dim licence As New ApplicationLicense With {.ConnectionString = ConnectionString}
        Assert.False(licence.CheckLicenseKey("ABCDE-FGHIJ-KLMNO-PQRST-UVWXY"))
        Assert.False(licence.CheckModule(1))
        ' the stored key is checked when none is given
        Assert.False(licence.CheckLicenseKey(""))
    End Sub

    <Fact>
    Public Sub LogRetentionDropsOldEntries()
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllLines(file, {Now.AddDays(-10) & ">> old entry", "  old detail", Now & ">> new entry"})
        Logging.Check_LogFile(file, 1024, 7)
        Dim lines As String() = IO.File.ReadAllLines(file)
        Assert.Single(lines)
        Assert.EndsWith(">> new entry", lines(0))
        IO.File.Delete(file)
    End Sub

    ' a question without an answer reads as empty after one with an answer
    <Fact>
    Public Sub FormQuestionWithoutAnswerReadsEmpty()
        Const formID As Integer = 987027
        Scalar("INSERT INTO tbl_VFCTResponses (FormID, QuestionID, ResponseID, Response) VALUES (@p0, 1, 1, N'Yes')", formID)
        Try
            Dim form As New FormDetails With {.ConnectionString = ConnectionString, .FormID = formID}
            Assert.Equal("Yes", form.GetQuestionResponseByID(1, 1))
            Assert.Equal("", form.GetQuestionResponseByID(1, 2))
        Finally
            Scalar("DELETE FROM tbl_VFCTResponses WHERE FormID = @p0", formID)
        End Try
    End Sub

    ' one object loads two invitations in turn: the second has no address or organization
    <Fact>
    Public Sub InvitationReloadDropsEarlierIDs()
        Dim first As Guid = Guid.NewGuid(), second As Guid = Guid.NewGuid(), functionID As Guid = Guid.NewGuid()
        Scalar("INSERT INTO tbl_VCRMFunction (FunctionID, FunctionName) VALUES (@p2, N'Launch'); " &
               "INSERT INTO tbl_VCRMCorrespondence (CorrespondenceID) VALUES (@p0), (@p1); " &
               "INSERT INTO tbl_VCRMInvitation (CorrespondenceID, FunctionID, AddressID, OrganizationID) VALUES (@p0, @p2, @p3, @p3), (@p1, @p2, NULL, NULL)",
               first, second, functionID, Guid.NewGuid())
        Try
            Dim invitation As New InvitationDetails With {.ConnectionString = ConnectionString, .CorrespondenceID = first}
            Assert.True(invitation.GetInvitationDetails())
            invitation.CorrespondenceID = second
            Assert.True(invitation.GetInvitationDetails())
            Assert.Equal(Guid.Empty, invitation.AddressID)
            Assert.Equal(Guid.Empty, invitation.OrganizationID)
        Finally
            Scalar("DELETE FROM tbl_VCRMInvitation WHERE FunctionID = @p0; DELETE FROM tbl_VCRMCorrespondence WHERE CorrespondenceID IN (@p1, @p2); " &
                   "DELETE FROM tbl_VCRMFunction WHERE FunctionID = @p0", functionID, first, second)
        End Try
    End Sub

    ' an organization whose primary contact has no middle name loads, and its IsDisabled flag is saved
    <Fact>
    Public Sub OrganizationSavesDisabledFlag()
        Dim contactID As Guid = Guid.NewGuid(), organizationID As Guid = Guid.NewGuid()
        Scalar("INSERT INTO tbl_VCRMContact (ContactID, FirstName, LastName) VALUES (@p0, N'Ann', N'Lee'); " &
               "INSERT INTO tbl_VCRMOrganization (OrganizationID, Name1, PrimaryContactID, IsDisabled) VALUES (@p1, N'Lee Ltd', @p0, 0)", contactID, organizationID)
        Try
            Dim organization As New OrganizationDetails With {.ConnectionString = ConnectionString, .OrganizationID = organizationID}
            Assert.True(organization.Get_OrganizationDetails(1))
            Assert.Equal("Ann Lee", organization.PrimaryContact)
            organization.IsDisabled = True
            organization.Set_OrganizationDetails()
            Assert.True(CBool(Scalar("SELECT IsDisabled FROM tbl_VCRMOrganization WHERE OrganizationID = @p0", organizationID)))
        Finally
            Scalar("DELETE FROM tbl_VCRMContact WHERE ContactID = @p0; DELETE FROM tbl_VCRMOrganization WHERE OrganizationID = @p1", contactID, organizationID)
        End Try
    End Sub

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

    ' changed estimated and actual time and cost of an existing change request are saved, not only logged
    <Fact>
    Public Sub ChangeRequestTimeAndCostChangesAreSaved()
        Const changeRequestID As Integer = 987144
        Try
            Dim request As New ChangeRequestDetails With {.ConnectionString = ConnectionString, .ChangeRequestID = changeRequestID, .SiteID = 1, .ChangeRequest = "New switch"}
            Assert.True(request.SetChangeRequestDetails())
            request.EstimatedTime = 90 : request.ActualTime = 120 : request.EstimatedCost = 250.5D : request.ActualCost = 310.25D
            Assert.True(request.SetChangeRequestDetails())
            Dim loaded As New ChangeRequestDetails With {.ConnectionString = ConnectionString, .ChangeRequestID = changeRequestID}
            Assert.True(loaded.GetChangeRequestDetails())
            Assert.Equal({90, 120}, {loaded.EstimatedTime, loaded.ActualTime})
            Assert.Equal({250.5D, 310.25D}, {loaded.EstimatedCost, loaded.ActualCost})
        Finally
            Scalar("DELETE FROM tbl_ChangeRequestEscalations WHERE ChangeRequestID = @p0; DELETE FROM tbl_ChangeRequests WHERE ChangeRequestID = @p0", changeRequestID)
        End Try
    End Sub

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

    ' under master counters two new unmanaged contacts take two numbers from the master counter
    <Fact>
    Public Sub MasterCounterContactsGetOwnNumbers()
        Dim counters As Object() = {Scalar("SELECT UnmanagedContacts FROM tbl_CountersMasterSite WHERE RecID = 1"), Scalar("SELECT UnmanagedContacts FROM tbl_Counters WHERE RecID = 1"),
                                    Scalar("SELECT Value1 FROM tbl_ApplicationSettings WHERE LOWER(Name) = 'usemastercounters'")}
        Dim settings As New GlobalSettings With {.ConnectionString = ConnectionString}
        Scalar("UPDATE tbl_ApplicationSettings SET Value1 = N'1' WHERE LOWER(Name) = 'usemastercounters'")
        Try
            Dim first As New SRSContacts With {.ConnectionString = ConnectionString, .FirstName = "Master counter test"}
            Dim second As New SRSContacts With {.ConnectionString = ConnectionString, .FirstName = "Master counter test"}
            Assert.Equal(CInt(counters(0)) - 1, first.Set_ContactDetails())
            Assert.Equal(CInt(counters(0)) - 2, second.Set_ContactDetails())
        Finally
            Scalar("DELETE FROM tbl_Contacts WHERE FirstName = N'Master counter test'; UPDATE tbl_CountersMasterSite SET UnmanagedContacts = @p0 WHERE RecID = 1; " &
                   "UPDATE tbl_Counters SET UnmanagedContacts = @p1 WHERE RecID = 1; UPDATE tbl_ApplicationSettings SET Value1 = @p2 WHERE LOWER(Name) = 'usemastercounters'", counters)
            settings.LoadGlobalSettings()
        End Try
    End Sub
End Class
