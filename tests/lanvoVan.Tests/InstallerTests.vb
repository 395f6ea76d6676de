Imports System.Text.RegularExpressions

' The installer's jobs through its pages and web service, hosted by scripts/webhost.sh. One class, so the tests
' run one at a time: they change the admin password and reinstall the database with scripts/installdb.sh's settings.
Public Class InstallerTests
    Shared ReadOnly SqlServer As String = Setting("LANVOVAN_SQLSERVER", "127.0.0.1,14330")
    Shared ReadOnly SqlLogin As String = Setting("LANVOVAN_SQLLOGIN", "sa")
    Shared ReadOnly SqlPassword As String = Setting("LANVOVAN_SQLPASSWORD", "sa")
    Shared ReadOnly AppLogin As String = Setting("LANVOVAN_APPLOGIN", "versasrs")
    Shared ReadOnly AppPassword As String = Setting("LANVOVAN_APPPASSWORD", "versasrs")

    Private Shared Function Setting(name As String, fallback As String) As String
        Return If(Environment.GetEnvironmentVariable(name), fallback)
    End Function

    Private Shared Function ChangePassword(b As Browser, current As String, newPassword As String) As String
        b.Post("install.aspx", New Dictionary(Of String, String) From {{"hdnChangePwd", "1"}, {"txtCurrentPwd", current}, {"txtNewPwd", newPassword}, {"txtConfirmPwd", newPassword}})
        ' The saved web.config restarts the application, which the host sees within a few seconds.
        Threading.Thread.Sleep(3000)
        Return b.Field("hdnChangePwd")
    End Function

    ' Signs in, tests the connection with the update panel's partial postback and hands the encrypted password
    ' from CmdConnectionTested to CheckSqlConnection, as the page script does.
    Private Shared Function Connect(b As Browser, login As String, Optional password As String = Nothing) As String
        password = If(password, SqlPassword)
        Assert.Equal("1", b.SignIn("admin"))
        Dim delta = b.Post("install.aspx", New Dictionary(Of String, String) From {
            {"ScriptManager1", "UpdatePanel1|btnConnect"}, {"__ASYNCPOST", "true"}, {"btnConnect", "Test connection"},
            {"txtServerName", SqlServer}, {"auth", "radSQL"}, {"txtUsername", login}, {"txtPassword", password}}, async:=True)
        Dim tested = Regex.Match(delta, "CmdConnectionTested\((?:'|\\u0027)([^'\\]*)(?:'|\\u0027), (\d+)\)")
        Assert.Equal(password.Length.ToString(), tested.Groups(2).Value)
        Return b.CallService("CheckSqlConnection", New Dictionary(Of String, String) From {
            {"ServerName", SqlServer}, {"Username", login}, {"Password", tested.Groups(1).Value}, {"IsWinNT", "false"}})
    End Function

    <Fact>
    Public Sub Signs_in_and_changes_the_admin_password()
        Dim b As New Browser
        Assert.Equal("1", b.SignIn("admin"))
        Try
            Assert.Equal("-1", ChangePassword(b, "admin", "admin2"))
            Assert.Equal("1", New Browser().SignIn("admin2"))
            Assert.Equal("-1", New Browser().SignIn("admin"))
        Finally
            Dim back As New Browser
            back.Open("install.aspx")
            ChangePassword(back, "admin2", "admin")
        End Try
        Assert.Equal("1", New Browser().SignIn("admin"))
    End Sub

    <Fact>
    Public Sub Refuses_a_wrong_admin_password()
        Dim b As New Browser
        Assert.Equal("-1", b.SignIn("wrong"))
        ' A wrong current password changes nothing, and the web service installs nothing without a signed-in session.
        Assert.NotEqual("-1", ChangePassword(b, "wrong", "other"))
        Assert.EndsWith("Invalid Session", b.CallService("InstallDatabase", New Dictionary(Of String, String) From {
            {"SqlConnectionString", ""}, {"SqlServer", SqlServer}, {"DatabaseName", "x"}, {"SqlUsername", ""}, {"SqlPassword", ""},
            {"UseSameAccount", "false"}, {"DropDatabase", "true"}, {"SampleData", "NO"}, {"CurrentStep", "0"}}))
        Assert.Equal("1", New Browser().SignIn("admin"))
    End Sub

    <Fact>
    Public Sub Tests_the_SQL_connection()
        Assert.StartsWith("true:Successfully Connected to SQL Server!:", Connect(New Browser, SqlLogin))
        ' The server refuses a wrong password; the application's login (installdb.sh made it) may not create databases.
        Assert.StartsWith("false:Login failed for user '" & SqlLogin & "'.", Connect(New Browser, SqlLogin, "wrong"))
        Assert.StartsWith("false:User '" & AppLogin & "' does not have the access rights", Connect(New Browser, AppLogin, AppPassword))
    End Sub

    <Fact>
    Public Sub Installs_the_database_step_by_step()
        Dim b As New Browser
        Dim connection = Connect(b, SqlLogin).Split(":"c).Last()
        Dim database = b.Field("txtSRSDBName")
        Dim answer As String()
        Dim nextStep = 0
        Do
            answer = Regex.Split(b.CallService("InstallDatabase", New Dictionary(Of String, String) From {
                {"SqlConnectionString", connection}, {"SqlServer", SqlServer}, {"DatabaseName", database},
                {"SqlUsername", AppLogin}, {"SqlPassword", AppPassword}, {"UseSameAccount", "false"},
                {"DropDatabase", "true"}, {"SampleData", "YES,YES,YES,YES,YES,YES,YES,YES,YES,YES"}, {"CurrentStep", nextStep.ToString()}}), "; ")
            Assert.True(answer(0) = "1", String.Join("; ", answer))
            connection = answer(2)
            nextStep = CInt(answer(1)) + 1
        Loop Until answer(1) = "7"
        Assert.Equal("Successfully installed ixvadorSRS database!", answer(3))
        ' The application's login became a user of the new database, and its settings name the database and login.
        Using cn As New Data.SqlClient.SqlConnection("Server=" & SqlServer & ";Database=" & database & ";uid=" & AppLogin & ";pwd=" & AppPassword)
            cn.Open()
            Dim users As New Data.SqlClient.SqlCommand("SELECT name FROM dbo.sysusers WHERE name = @name", cn)
            users.Parameters.AddWithValue("@name", AppLogin)
            Assert.Equal(AppLogin, users.ExecuteScalar())
            Assert.Equal(database & "|" & AppLogin, New Data.SqlClient.SqlCommand("SELECT MIN(Value2 + '|' + Value3) FROM tbl_ApplicationSettings WHERE TypeID = 6", cn).ExecuteScalar())
        End Using
        ' Each config file that dbinstall.xml lists and the web host serves now holds the new connection string.
        Dim site = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../run/webhost/site"))
        For Each entry In Xml.Linq.XDocument.Load(IO.Path.Combine(site, "lanvoVan/setup/dbinstall.xml")).Descendants("ConnectionString")
            Dim config = IO.Path.Combine(site, entry.Attribute("path").Value.Replace("\", "/"))
            If IO.File.Exists(config) Then Assert.Contains("Database=" & database & "; uid=" & AppLogin & ";", IO.File.ReadAllText(config))
        Next
    End Sub

    <Fact>
    Public Sub Encrypts_and_decrypts_a_text()
        Dim b As New Browser
        b.Open("EncryptDecrypt.aspx")
        b.Post("EncryptDecrypt.aspx", New Dictionary(Of String, String) From {{"txtInput", "secret text"}, {"btnEncrypt", "Encrypt"}})
        Dim encrypted = b.Field("txtInput")
        Assert.NotEqual("secret text", encrypted)
        Convert.FromBase64String(encrypted)
        b.Post("EncryptDecrypt.aspx", New Dictionary(Of String, String) From {{"btnDecrypt", "Decrypt"}})
        Assert.Equal("secret text", b.Field("txtInput"))
    End Sub
End Class
