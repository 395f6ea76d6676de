Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Web
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Text

''' <summary>
''' A web service class. All of its public methods run on one instance, and they share the log path
''' and app settings held in the fields below. ExecuteSQLScriptFile returns True when something
''' failed and False when it succeeded, and callers test it with Not.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)>
Public Class dbinstall
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Converted from the ExecuteTimeout app-setting text when the service object is constructed.
    ''' </summary>
    Dim intTimeout As Integer = ConfigurationManager.AppSettings("ExecuteTimeout")
    ''' <summary>
    ''' The application name is inserted into log lines and into the final success message of
    ''' InstallDatabase.
    ''' </summary>
    Dim strAppName As String = ConfigurationManager.AppSettings("AppName")
    ''' <summary>
    ''' Path of the install log file. Every helper method below writes to whatever this holds, so
    ''' each web method assigns it before calling any helper.
    ''' </summary>
    Dim strLogFile As String = String.Empty

    ''' <summary>
    ''' Checks that the given account can connect to the master database and holds server rights to
    ''' create databases, and starts a fresh log. It returns "true" or "false", a colon, a message,
    ''' a colon, and the encrypted master connection string. On an exception the third field is
    ''' empty.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function CheckSqlConnection(ByVal ServerName As String, ByVal Username As String, ByVal Password As String, ByVal IsWinNT As Boolean) As String
        ' Derives the site root from the service folder. For example, "C:\site\services" becomes
        ' "C:\site\" and then "C:\site" after the loop. The Replace is case-sensitive and removes
        ' every occurrence of "services".
        Dim installPath As String = Replace(Server.MapPath(""), "services", "")
        ' Strips trailing backslashes one at a time, so the later "\setup\..." concatenations
        ' never produce a doubled separator.
        While installPath.LastIndexOf("\") = Len(installPath) - 1
            installPath = Mid(installPath, 1, Len(installPath) - 1)
        End While

        ' This log path is shared with InstallDatabase, which appends to the same file on each
        ' step.
        strLogFile = installPath & "\setup\install_log.txt"
        Dim myFile As New System.IO.FileInfo(strLogFile)
        ' Deleting an existing log means each connection check starts a new log for the whole
        ' install run.
        If myFile.Exists Then
            myFile.Delete()
        End If

        Logging.CreateLogFile(strLogFile)
        Logging.WriteToLogFile(strLogFile, Now & ">> Starting " & strAppName & " Database Installation")

        ' Turns the word "plus" back into "+" in the incoming encrypted password, matching
        ' case-insensitively, before it is decrypted.
        Password = Replace(Password, "plus", "+", , , CompareMethod.Text)

        Dim strMessage As New StringBuilder
        Dim bolSuccess As Boolean = False

        Dim SqlServer As String = ServerName
        Dim SqlLogin As String = Username
        Dim SqlPass As String = Password
        ' Only a non-empty password is decrypted. An empty one reaches the connection string as
        ' "pwd=;".
        If SqlPass <> "" Then SqlPass = EncryptionHelper.Decrypt(SqlPass, "ENCRYPTION_KEY_PLACEHOLDER")

        Dim masterConnectionString As String = String.Empty
        Dim tempSql As String = String.Empty
        Dim strMessageOut As String = String.Empty

        If (IsWinNT) Then
            ' The login to check becomes the network-service account, so the rights test below
            ' looks at that account rather than the typed user name.
            masterConnectionString = "Server=" & SqlServer & ";Database=master;Integrated Security=SSPI; Timeout=300;"
            SqlLogin = "NT AUTHORITY\NETWORK SERVICE"
        Else
            ' With this layout the semicolon-separated field at index 3 is "pwd=...".
            ' InstallDatabase reads the password back from that position when UseSameAccount is
            ' set.
            masterConnectionString = "Server=" & SqlServer & ";Database=master;uid=" & SqlLogin & ";pwd=" & SqlPass & "; Timeout=300;"
        End If

        Try
            Dim db As SqlDatabase = New SqlDatabase(masterConnectionString)

            Dim dr As SqlClient.SqlDataReader = Nothing
            Dim SQLVersion As Integer = 0
            Dim strVersion As String = String.Empty

            ' Reads the server's product version text so that the major number can pick the login
            ' catalog view below.
            tempSql = "SELECT SERVERPROPERTY('productversion') As SQLVersion"
            dr = db.ExecuteReader(CommandType.Text, tempSql)
            If dr.Read AndAlso Not IsDBNull(dr("SQLVersion")) Then
                strVersion = dr("SQLVersion")
                ' Keeps the text up to and including the first dot. For example, "10.50.1600.1"
                ' becomes "10.", and "8.00.2039" becomes "8.".
                strVersion = Mid(strVersion, 1, InStr(strVersion, ".", CompareMethod.Text))
                ' If IsNumeric accepts the trailing dot, CInt converts it directly. Otherwise the
                ' dot is cut off first. Text with no dot leaves an empty string, and Left with a
                ' negative length then throws into the Catch.
                If IsNumeric(strVersion) Then
                    SQLVersion = CInt(strVersion)
                Else
                    SQLVersion = CInt(Left(strVersion, Len(strVersion) - 1))
                End If
            End If
            dr.Close()

            ' Major version 8 reads the login list through the dbo schema. Every other value,
            ' including 0 when no version row was read, uses the sys schema.
            If SQLVersion = 8 Then
                tempSql = "SELECT * FROM [master].[dbo].[syslogins] WHERE loginname = '" & Replace(SqlLogin, "'", "''") & "'"
            Else
                tempSql = "SELECT * FROM [master].[sys].[syslogins] WHERE loginname = '" & Replace(SqlLogin, "'", "''") & "'"
            End If

            dr = db.ExecuteReader(CommandType.Text, tempSql)
            ' Success needs a login row with hasaccess plus at least one of sysadmin, serveradmin
            ' or dbcreator. A missing row makes Read return False and leaves bolSuccess False.
            If dr.Read AndAlso CBool(dr("hasaccess")) AndAlso (CBool(dr("sysadmin")) Or CBool(dr("serveradmin")) Or CBool(dr("dbcreator"))) Then
                bolSuccess = True
                strMessageOut = "Successfully Connected to SQL Server!"
                Logging.WriteToLogFile(strLogFile, Now & ">> " & strMessageOut)
            End If
            dr.Close()
            dr = Nothing

            ' The lack of rights is logged and the run is closed in the log. The encrypted
            ' connection string is still returned with "false".
            If Not bolSuccess Then
                strMessageOut = "User '" & SqlLogin & "' does not have the access rights to 'CREATE' or 'ALTER' database."
                Logging.WriteToLogFile(strLogFile, Now & ">> " & strMessageOut)
                InstallComplete(strMessageOut)
            End If

            ' The connection string is encrypted before it is returned to the caller, who passes
            ' it back unchanged to InstallDatabase.
            masterConnectionString = EncryptionHelper.Encrypt(masterConnectionString, "ENCRYPTION_KEY_PLACEHOLDER")
            strMessage.Append(bolSuccess.ToString.ToLower & ":" & strMessageOut & ":" & masterConnectionString)
        Catch ex As Exception
            ' Only the exception message is reported here. The trailing colon keeps the
            ' three-field shape with an empty connection string.
            strMessage.Append(bolSuccess.ToString.ToLower & ":" & ex.Message & ":")
            InstallComplete(ex.Message)
        End Try

        myFile = Nothing
        Return strMessage.ToString()
    End Function


    ''' <summary>
    ''' Runs one stage of the install per call, chosen by CurrentStep. Step 0 drops, creates, grants
    ''' and builds the structure. Steps 1 to 3 run one data script each. Step 4 runs sample data,
    ''' step 5 rewrites host URLs, and step 6 stores the connection settings and edits config files.
    ''' The caller advances CurrentStep. This method only changes it to 7 when step 6 finishes.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function InstallDatabase(SqlConnectionString As String, SqlServer As String, DatabaseName As String, SqlUsername As String, SqlPassword As String, UseSameAccount As Boolean, DropDatabase As Boolean, SampleData As String, CurrentStep As Integer) As String
        ' Status codes: 1 means continue, -1 means a script or SQL error, and -2 means the config
        ' file update reported failure.
        Dim intStatus As Integer = -1
        Dim strMessage As String = String.Empty
        Dim strScriptMessage As String = String.Empty
        ' SampleData is a comma list such as "YES,NO,YES". Entry 0 switches sample data on, and
        ' entry i selects the i-th sqlextradata script.
        Dim strSampleData = Split(SampleData, ",")

        ' Work only proceeds when this session entry exists. Otherwise the caller receives
        ' "Invalid Session" with status -1.
        If Not IsNothing(Session("lanvoVan")) Then
            Dim installPath As String = Replace(Server.MapPath(""), "services", "")
            While installPath.LastIndexOf("\") = Len(installPath) - 1
                installPath = Mid(installPath, 1, Len(installPath) - 1)
            End While

            ' Same path as CheckSqlConnection. It is not deleted here, so each step appends to the
            ' log that the check started.
            strLogFile = installPath & "\setup\install_log.txt"

            Try
                If CurrentStep = 0 Then Logging.WriteToLogFile(strLogFile, Now & " > Determine connection string...")

                ' Reverses the "plus" substitution and decrypts the master connection string that
                ' CheckSqlConnection returned, or that a previous step returned.
                SqlConnectionString = Replace(SqlConnectionString, "plus", "+", , , CompareMethod.Text)
                SqlConnectionString = EncryptionHelper.Decrypt(SqlConnectionString, "ENCRYPTION_KEY_PLACEHOLDER")

                ' Takes the password from field index 3 of the decrypted string. For example,
                ' "Server=s;Database=master;uid=u;pwd=p; Timeout=300;" yields "p".
                If UseSameAccount And SqlUsername <> "" And SqlPassword <> "" Then
                    SqlPassword = Replace(Split(SqlConnectionString, ";")(3), "pwd=", "")
                End If

                Dim sqlDbStruct As String = String.Empty
                Dim sqlDbDrop As String = String.Empty

                Dim sqlDbCreate As String = String.Empty

                ' Holds 11 and 21 slots. The extra-data list is filled from index 1, so index 0
                ' stays Nothing and more than 20 extra entries overflow into the outer Catch.
                Dim sqlDataFiles(10) As String
                Dim sqlExtraDataFiles(20) As String

                Dim sqlDbDataAdditional As String = String.Empty
                Dim i As Integer = 0

                Dim xDoc As New XmlDocument
                xDoc.Load(installPath & "\setup\dbinstall.xml")

                ' Reads script file names from every SetupScripts element. A repeated child name
                ' keeps the last value seen.
                Dim nodelist As XmlNodeList = xDoc.GetElementsByTagName("SetupScripts")
                Dim xNode As XmlNode

                Dim intCurrentValue As Integer = 1

                If CurrentStep = 0 Then Logging.WriteToLogFile(strLogFile, Now & " > Determine number of SQL scripts to execute.")

                For Each xNode In nodelist
                    Dim xChildNodeColl As XmlNodeList = xNode.ChildNodes
                    Dim xChildNode As XmlNode
                    For Each xChildNode In xChildNodeColl
                        Select Case xChildNode.Name
                            Case "sqldrop"
                                sqlDbDrop = xChildNode.InnerText
                            Case "sqlcreate"
                                sqlDbCreate = xChildNode.InnerText
                            Case "sqlstruct"
                                sqlDbStruct = xChildNode.InnerText
                            Case "sqldata"
                                sqlDbDataAdditional = xChildNode.InnerText
                            Case Else
                                ' Any child whose name contains "sqlextradata", ignoring case, is
                                ' stored in document order. That makes its position match the
                                ' SampleData flag at the same index.
                                If InStr(xChildNode.Name, "sqlextradata", CompareMethod.Text) > 0 Then
                                    sqlExtraDataFiles(intCurrentValue) = xChildNode.InnerText
                                    intCurrentValue += 1
                                End If
                        End Select
                    Next
                Next

                ' The drop runs only on step 0 and only when requested. Without a drop, status
                ' starts at 1 so that the create still runs.
                If DropDatabase And CurrentStep = 0 Then
                    Logging.WriteToLogFile(strLogFile, Now & " > Delete existing " & strAppName & " database '" & DatabaseName & "'.")
                    If Not (ExecuteSQLScriptFile(SqlConnectionString, SqlServer, DatabaseName, installPath & "\setup\" & sqlDbDrop, strScriptMessage)) Then
                        intStatus = 1
                    Else
                        intStatus = -1
                    End If
                Else
                    intStatus = 1
                End If

                If intStatus = 1 And CurrentStep = 0 Then
                    ' The create script runs over the master connection. A failure sets -1, which
                    ' skips the remaining step-0 stages.
                    If Not (ExecuteSQLScriptFile(SqlConnectionString, SqlServer, DatabaseName, installPath & "\setup\" & sqlDbCreate, strScriptMessage)) Then
                        intStatus = 1
                    Else
                        intStatus = -1
                    End If
                End If

                ' Makes sa the database owner and ensures the application account has a login and
                ' db_owner membership in the new database.
                If intStatus = 1 And CurrentStep = 0 Then
                    Logging.WriteToLogFile(strLogFile, Now & " > Grant permission to " & strAppName & " database '" & DatabaseName & "'.")
                    Try

                        ' Logging in as sa skips the grants and only points the connection string
                        ' at the new database.
                        If SqlUsername <> "sa" Then
                            Dim myOS As OperatingSystem = Environment.OSVersion
                            Dim OSMajor As Integer = myOS.Version.Major
                            Dim OSMinor As Integer = myOS.Version.Minor
                            Dim myComputerName As String = UCase(Environment.MachineName)

                            Dim db As New SqlDatabase(SqlConnectionString)
                            Dim tempSql As String = String.Empty
                            Dim dr As SqlClient.SqlDataReader

                            ' Closing brackets are doubled so the database name stays inside the
                            ' bracketed identifier.
                            tempSql = "ALTER AUTHORIZATION ON Database::[" & Replace(DatabaseName, "]", "]]") & "] TO [sa]"
                            db.ExecuteNonQuery(CommandType.Text, tempSql)

                            ' With a user name and password, a SQL login is created if missing,
                            ' with expiration and policy checks turned off.
                            If SqlUsername <> "" And SqlPassword <> "" Then
                                Logging.WriteToLogFile(strLogFile, Now & " > Create SQL account """ & SqlUsername & """ if it does not exists.")
                                tempSql = "IF NOT EXISTS (select loginname from master.dbo.syslogins where name = N'" & Replace(SqlUsername, "'", "''") & "') CREATE LOGIN [" & Replace(SqlUsername, "]", "]]") & "] WITH PASSWORD = N'" & Replace(SqlPassword, "'", "''") & "', CHECK_EXPIRATION = OFF, CHECK_POLICY = OFF"
                                db.ExecuteNonQuery(CommandType.Text, tempSql)
                                db = Nothing
                            Else
                                SqlPassword = ""
                                ' Without SQL credentials, a Windows account is chosen from the OS
                                ' version. Major 5 with minor 0 or 1 gives the machine's ASPNET
                                ' account, and any other major gives network service. Major 5 with
                                ' another minor leaves the name empty.
                                If OSMajor = 5 Then
                                    Select Case OSMinor
                                        Case 0
                                            SqlUsername = myComputerName & "\ASPNET"
                                        Case 1
                                            SqlUsername = myComputerName & "\ASPNET"
                                        Case 2
                                            SqlUsername = "NT AUTHORITY\NETWORK SERVICE"
                                    End Select
                                Else
                                    SqlUsername = "NT AUTHORITY\NETWORK SERVICE"
                                End If

                                Logging.WriteToLogFile(strLogFile, Now & " > Grant access to Windows NT account """ & SqlUsername & """.")
                                tempSql = "IF NOT EXISTS (select loginname from master.dbo.syslogins where name = N'" & Replace(SqlUsername, "'", "''") & "') CREATE LOGIN [" & Replace(SqlUsername, "]", "]]") & "] FROM WINDOWS"
                                db.ExecuteNonQuery(CommandType.Text, tempSql)
                                db = Nothing
                            End If

                            ' Case-insensitive swap of the database name. It only matches the text
                            ' "database=master" with no spaces, as in the string built by
                            ' CheckSqlConnection.
                            SqlConnectionString = Replace(SqlConnectionString, "database=master", "database=" & DatabaseName, , , CompareMethod.Text)

                            db = New SqlDatabase(SqlConnectionString)
                            tempSql = "SELECT * FROM dbo.sysusers WHERE NAME = N'" & Replace(SqlUsername, "'", "''") & "'"
                            dr = db.ExecuteReader(CommandType.Text, tempSql)

                            ' The user is created only when no row with that name exists in the
                            ' new database, so repeating step 0 on an existing database does not
                            ' fail here.
                            If Not dr.Read() Then
                                Logging.WriteToLogFile(strLogFile, Now & " > Create appropriate database user account to access '" & DatabaseName & "'.")
                                tempSql = "CREATE USER [" & Replace(SqlUsername, "]", "]]") & "] FOR LOGIN [" & Replace(SqlUsername, "]", "]]") & "] WITH DEFAULT_SCHEMA=[dbo]; EXEC sp_addrolemember N'db_owner', [" & Replace(SqlUsername, "]", "]]") & "]"
                                db.ExecuteNonQuery(CommandType.Text, tempSql)
                            End If
                            dr.Close()

                            dr = Nothing
                            db = Nothing
                        Else
                            SqlConnectionString = Replace(SqlConnectionString, "database=master", "database=" & DatabaseName, , , CompareMethod.Text)
                        End If
                        ' Any exception while granting turns status into -1, and the step reports
                        ' the error message.
                        intStatus = 1
                    Catch ex As Exception
                        intStatus = -1
                        strScriptMessage = "Error Granting Permission: " & ex.Message
                        InstallComplete(strScriptMessage)
                    End Try
                End If

                If intStatus = 1 And CurrentStep = 0 Then
                    ' After the structure script the caller is given the next progress text for
                    ' step 1.
                    If Not (ExecuteSQLScriptFile(SqlConnectionString, SqlServer, DatabaseName, installPath & "\setup\" & sqlDbStruct, strScriptMessage)) Then
                        intStatus = 1
                        strMessage = "Generating default database data..."
                    Else
                        intStatus = -1
                    End If
                End If

                ' Steps 1 to 3 each run one entry of the semicolon-separated sqldata list, the one
                ' at index CurrentStep - 1.
                If intStatus = 1 And (CurrentStep >= 1 And CurrentStep <= 3) Then
                    sqlDataFiles = Split(sqlDbDataAdditional, ";")

                    For i = 0 To UBound(sqlDataFiles)
                        ' For example, with "a.sql;b.sql", step 2 runs b.sql and exits with i = 1.
                        ' Step 3 finds no match, runs nothing and leaves status at 1.
                        If i = CurrentStep - 1 Then
                            If Not (ExecuteSQLScriptFile(SqlConnectionString, SqlServer, DatabaseName, installPath & "\setup\" & sqlDataFiles(i), strScriptMessage, SqlUsername, SqlPassword)) Then
                                intStatus = 1
                                strMessage = "Generating default database data..."
                            Else
                                intStatus = -1
                                strScriptMessage = "An error occured when executing the data script """ & sqlDataFiles(i) & """. Please see log file."
                            End If
                            Exit For
                        End If
                    Next

                    ' Once the last list entry has been reached or passed, the progress text moves
                    ' on to sample data, ready for step 4.
                    If i >= UBound(sqlDataFiles) Then
                        strMessage = "Generating sample data..."
                    End If
                End If

                If intStatus = 1 And CurrentStep = 4 Then
                    ' The first flag is compared in upper case, so "yes" also enables sample data.
                    ' An empty SampleData yields one empty entry and nothing runs.
                    If strSampleData(0).ToUpper() = "YES" Then
                        Logging.WriteToLogFile(strLogFile, Now & " > Include sample data")

                        For i = 1 To UBound(strSampleData)
                            ' Runs each flagged script whose name was read from the XML and whose
                            ' file exists. The next progress text is set only after a script
                            ' succeeds.
                            If strSampleData(i).ToUpper() = "YES" And Not (sqlExtraDataFiles(i) = "") Then
                                Logging.WriteToLogFile(strLogFile, Now & " > Execute " & sqlExtraDataFiles(i))
                                If IO.File.Exists(installPath & "\setup\" & sqlExtraDataFiles(i)) Then
                                    If Not (ExecuteSQLScriptFile(SqlConnectionString, SqlServer, DatabaseName, installPath & "\setup\" & sqlExtraDataFiles(i), strScriptMessage, SqlUsername, SqlPassword)) Then
                                        intStatus = 1
                                        strMessage = "Updating host entries..."
                                    End If

                                    If intStatus <> 1 Then Exit For
                                End If
                            End If
                        Next
                    End If
                End If

                ' Step 5 rewrites stored localhost URLs to the address this request arrived on.
                ' Errors here only add a note and never change the status.
                If intStatus = 1 And CurrentStep = 5 Then
                    'Set Application settings
                    Try
                        Dim sqlSetHosts As String = String.Empty

                        ' The protocol is built from SERVER_PROTOCOL. For example, "HTTP/1.1"
                        ' becomes "http/1.1", and removing "/1.1" leaves "http".
                        Dim appServerProtocol As String = HttpContext.Current.Request.ServerVariables("SERVER_PROTOCOL").ToLower
                        Dim appServerName As String = HttpContext.Current.Request.ServerVariables("SERVER_NAME")
                        Dim appServerPort As String = HttpContext.Current.Request.ServerVariables("SERVER_PORT")

                        appServerProtocol = Replace(appServerProtocol, "/1.1", "", , , CompareMethod.Text)
                        appServerName = Replace(appServerName, "'", "''")
                        If appServerPort <> "" Then
                            sqlSetHosts = "UPDATE [dbo].[tbl_ApplicationSettings] SET [Value1] = N'" & appServerProtocol & "://" & appServerName & ":" & appServerPort & "/' WHERE [Value1] = N'http://localhost/ixvadorSRS/'"
                        Else
                            If appServerName <> "localhost" Then
                                sqlSetHosts = "UPDATE [dbo].[tbl_ApplicationSettings] SET [Value1] = N'" & appServerProtocol & "://" & appServerName & If(appServerPort <> "", ":" & appServerPort, "") & "/' WHERE [Value1] = N'http://localhost/ixvadorSRS/'"
                            End If
                        End If

                        ' The exact default URL row is updated first. That gives it the bare base
                        ' URL before the prefix replacement below touches other localhost values.
                        Dim db As SqlDatabase = New SqlDatabase(SqlConnectionString)
                        If sqlSetHosts <> "" Then db.ExecuteNonQuery(CommandType.Text, sqlSetHosts)
                        sqlSetHosts = ""

                        If appServerPort <> "" Then
                            sqlSetHosts = "UPDATE [dbo].[tbl_ApplicationSettings] SET [Value1] = REPLACE([Value1], 'http://localhost/', '" & appServerProtocol & "://" & appServerName & ":" & appServerPort & "/') WHERE [Value1] LIKE N'http://localhost/%'"
                        Else
                            If appServerName <> "localhost" Then
                                sqlSetHosts = "UPDATE [dbo].[tbl_ApplicationSettings] SET [Value1] = REPLACE([Value1], 'http://localhost/', '" & appServerProtocol & "://" & appServerName & If(appServerPort <> "", ":" & appServerPort, "") & "/') WHERE [Value1] LIKE N'http://localhost/%'"
                            End If
                        End If

                        If sqlSetHosts <> "" Then db.ExecuteNonQuery(CommandType.Text, sqlSetHosts)
                        sqlSetHosts = ""

                        If appServerPort <> "" Then
                            ' The same rewrite for portal settings, limited to instance 1 and to
                            ' the exact default value.
                            sqlSetHosts = "UPDATE [dbo].[tbl_PortalSettings] SET [Value1] = N'" & appServerProtocol & "://" & appServerName & ":" & appServerPort & "/' WHERE [Value1] = N'http://localhost/SRSConnect/' AND [InstanceID] = 1"
                        Else
                            If appServerName <> "localhost" Then
                                sqlSetHosts = "UPDATE [dbo].[tbl_PortalSettings] SET [Value1] = N'" & appServerProtocol & "://" & appServerName & If(appServerPort <> "", ":" & appServerPort, "") & "/' WHERE [Value1] = N'http://localhost/SRSConnect/' AND [InstanceID] = 1"
                            End If
                        End If

                        If sqlSetHosts <> "" Then db.ExecuteNonQuery(CommandType.Text, sqlSetHosts)
                    Catch ex As Exception
                        strScriptMessage = strScriptMessage & vbCrLf & "Unable to update Application Settings with correct URLs. Please update accordingly via ""Manage Global Settings""."
                    End Try

                    ' Progress text for step 6.
                    strMessage = "Updating application connection string..."
                End If

                If (intStatus = 1 And CurrentStep = 6) Then
                    If SqlUsername <> "" And SqlPassword <> "" Then
                        ' Builds the connection string the application will use: the installed
                        ' database with the application account, or integrated security when no
                        ' credentials were given.
                        SqlConnectionString = "Server=" & SqlServer & "; Database=" & DatabaseName & "; uid=" & SqlUsername & "; pwd=" & SqlPassword & "; Timeout=90;"
                    Else
                        SqlConnectionString = "Server=" & SqlServer & "; Database=" & DatabaseName & "; Integrated Security=SSPI; Timeout=90;"
                    End If

                    Dim db As SqlDatabase = New SqlDatabase(SqlConnectionString)
                    Dim tempSql As String = String.Empty
                    Dim sqlServerValue As String = Replace(SqlServer, "'", "''")
                    Dim databaseNameValue As String = Replace(DatabaseName, "'", "''")
                    Dim sqlUsernameValue As String = Replace(SqlUsername, "'", "''")
                    Dim sqlPasswordValue As String = Replace(SqlPassword, "'", "''")

                    ' The server, database and credentials are stored in the rows with TypeID 6.
                    ' "SSPI" stands in both credential columns when Windows authentication is
                    ' used.
                    If SqlUsername <> "" And SqlPassword <> "" Then
                        tempSql = "UPDATE tbl_ApplicationSettings SET Value1 = N'" & sqlServerValue & "', Value2 = N'" & databaseNameValue & "', Value3 = N'" & sqlUsernameValue & "', Value4 = N'" & sqlPasswordValue & "' WHERE TypeID = 6;"
                        tempSql = tempSql & "UPDATE tbl_PortalSettings SET Value1 = N'" & sqlServerValue & "', Value2 = N'" & databaseNameValue & "', Value3 = N'" & sqlUsernameValue & "', Value4 = N'" & sqlPasswordValue & "' WHERE InstanceID = 1 AND TypeID = 6;"
                    Else
                        tempSql = "UPDATE tbl_ApplicationSettings SET Value1 = N'" & sqlServerValue & "', Value2 = N'" & databaseNameValue & "', Value3 = N'SSPI', Value4 = N'SSPI' WHERE TypeID = 6;"
                        tempSql = tempSql & "UPDATE tbl_PortalSettings SET Value1 = N'" & sqlServerValue & "', Value2 = N'" & databaseNameValue & "', Value3 = N'SSPI', Value4 = N'SSPI' WHERE InstanceID = 1 AND TypeID = 6;"
                    End If

                    db.ExecuteNonQuery(CommandType.Text, tempSql)

                    ' Moves installPath up to the parent folder and ensures a trailing backslash,
                    ' because ModifyConfigFile joins relative paths directly onto it.
                    installPath = Replace(installPath, IO.Path.DirectorySeparatorChar & "lanvoVan", "")
                    If installPath.LastIndexOf("\") <> Len(installPath) - 1 Then installPath = installPath + "\"

                    ' A config update failure gives status -2, but the step still completes and
                    ' reports the success message.
                    If Not (ModifyConfigFile(installPath, SqlConnectionString, strScriptMessage)) Then
                        intStatus = -2
                    End If

                    ' Step 7 tells the caller the run is finished. It also stops the progress-text
                    ' substitution below.
                    CurrentStep = 7
                    strScriptMessage = "Successfully installed " & strAppName & " database!"
                    InstallComplete(String.Empty)
                End If
            Catch ex As Exception
                intStatus = -1
                ' Any unhandled error in a step sets -1 and reports the exception source and
                ' message.
                strScriptMessage = "Error when trying to install database: " + ex.Source + " " + ex.Message
            End Try
        Else
            strScriptMessage = "Invalid Session"
            InstallComplete(strScriptMessage)
        End If

        ' While steps remain and status is 1, the returned message is the progress text for the
        ' next stage rather than the script message.
        If CurrentStep < 7 And intStatus = 1 Then
            strScriptMessage = strMessage
        End If

        ' Returns "status; step; encrypted connection string; message". The connection string
        ' returned is the current one, which after step 6 is the application's own.
        Return intStatus.ToString & "; " & CurrentStep & "; " & EncryptionHelper.Encrypt(SqlConnectionString, "ENCRYPTION_KEY_PLACEHOLDER") & "; " & strScriptMessage
    End Function

    ''' <summary>
    ''' Runs a SQL script file batch by batch over one connection. It returns True on any failure
    ''' and False on success, and passes its message back through strSQLMessage. The optional
    ''' credentials fill the user placeholders and are masked in the log.
    ''' </summary>
    Public Function ExecuteSQLScriptFile(ByVal SqlConnectionString As String, ByVal SqlServer As String, ByVal DatabaseName As String, ByVal scriptFilename As String, ByRef strSQLMessage As String, Optional ByVal SqlUsername As String = "", Optional ByVal SqlPassword As String = "") As Boolean
        Dim returnValue As Boolean = False
        Logging.WriteToLogFile(strLogFile, Now & ">> Executing script: " & scriptFilename)

        Try
            If System.IO.File.Exists(scriptFilename) Then
                Logging.WriteToLogFile(strLogFile, "==============================================================================" & vbCrLf)
                Dim fsInput As New System.IO.StreamReader(System.IO.File.OpenRead(scriptFilename))
                Dim strSQL As String = ""
                strSQL = fsInput.ReadToEnd()
                fsInput.Close()
                fsInput.Dispose()
                ' Any "GO" directly followed by a carriage return, in any case, becomes the "~"
                ' batch separator. A "~" already in the script also splits it.
                strSQL = Replace(strSQL, "GO" & vbCr, "~", , , vbTextCompare)
                ' Fills the server and database placeholders before splitting, so every batch
                ' receives the values.
                strSQL = Replace(strSQL, "<APP_DBSERVER>", SqlServer, , , vbTextCompare)
                strSQL = Replace(strSQL, "<APP_DBNAME>", DatabaseName, , , vbTextCompare)

                ' Without both credentials, the user and password placeholders are both filled
                ' with "SSPI".
                If SqlUsername <> "" And SqlPassword <> "" Then
                    strSQL = Replace(strSQL, "<APP_DBUSER>", SqlUsername, , , vbTextCompare)
                    strSQL = Replace(strSQL, "<APP_DBPASS>", SqlPassword, , , vbTextCompare)
                Else
                    strSQL = Replace(strSQL, "<APP_DBUSER>", "SSPI", , , vbTextCompare)
                    strSQL = Replace(strSQL, "<APP_DBPASS>", "SSPI", , , vbTextCompare)
                End If

                Dim strSeparator As String = "~"
                Dim strSplit As Char() = strSeparator.ToCharArray()
                ' For example, "A\r\nGO\r\nB\r\nGO\r\n" splits into "A\r\n", "\nB\r\n" and "\n".
                Dim strArr As String() = strSQL.Split(strSplit)

                Dim db As SqlDatabase
                Dim connection As System.Data.Common.DbConnection

                ' A connection failure is reported as a failure and returns at once, before any
                ' batch runs.
                Try
                    db = New SqlDatabase(SqlConnectionString)
                    connection = db.CreateConnection()
                    connection.Open()
                Catch ex As Exception
                    returnValue = True
                    strSQLMessage = "Connection Error: " + ex.Message & vbCrLf
                    Logging.WriteToLogFile(strLogFile, Now & ">> " & strSQLMessage)
                    Return returnValue
                End Try

                ' The mere presence of "BEGIN TRANSACTION" anywhere in the script selects the
                ' transactional path for all batches.
                If InStr(strSQL, "BEGIN TRANSACTION", vbTextCompare) > 0 Then
                    Logging.WriteToLogFile(strLogFile, "BEGIN TRANSACTION" & vbCrLf)
                    Dim trans As System.Data.Common.DbTransaction = connection.BeginTransaction()
                    Try
                        ' Stops before the last element. Text after the final GO is never
                        ' executed, so each batch must end with GO.
                        For intIterate As Integer = 0 To UBound(strArr) - 1
                            Try
                                If strArr(intIterate) <> "" Then
                                    db.ExecuteNonQuery(trans, CommandType.Text, strArr(intIterate))
                                    ' Each batch is logged after it runs, with every occurrence of
                                    ' SqlPassword replaced by asterisks when a password was
                                    ' passed.
                                    Logging.WriteToLogFile(strLogFile, "Execute Query: " & If(SqlPassword <> "", Replace(strArr(intIterate), SqlPassword, "********"), strArr(intIterate)))
                                End If
                            Catch ex As Exception
                                returnValue = True
                                strSQLMessage = "Error executing SQL script: " + ex.Message & vbCrLf
                                Logging.WriteToLogFile(strLogFile, Now & ">> " & strSQLMessage)
                                InstallComplete(strSQLMessage)
                                Exit For
                            End Try
                        Next
                        trans.Commit()
                    Catch ex As Exception
                        trans.Rollback()
                        strSQLMessage = "SQL Transaction Error: " + ex.Message & vbCrLf
                        Logging.WriteToLogFile(strLogFile, Now & ">> " & strSQLMessage)
                        InstallComplete(strSQLMessage)
                    End Try
                Else
                    Logging.WriteToLogFile(strLogFile, "BEGIN SQL EXECUTION" & vbCrLf)
                    Try
                        ' Same batch loop without a transaction. The first failing batch ends the
                        ' loop, and earlier batches stay applied.
                        For intIterate As Integer = 0 To UBound(strArr) - 1
                            Try
                                If strArr(intIterate) <> "" Then
                                    db.ExecuteNonQuery(CommandType.Text, strArr(intIterate))
                                    Logging.WriteToLogFile(strLogFile, "Execute Query: " & If(SqlPassword <> "", Replace(strArr(intIterate), SqlPassword, "********"), strArr(intIterate)))
                                End If

                            Catch ex As Exception
                                returnValue = True
                                strSQLMessage = "Error executing SQL script: " + ex.Message & vbCrLf
                                Logging.WriteToLogFile(strLogFile, Now & ">> " & strSQLMessage)
                                InstallComplete(strSQLMessage)
                                Exit For
                            End Try
                        Next
                    Catch ex As Exception
                        strSQLMessage = "SQL Transaction Error: " + ex.Message & vbCrLf
                        Logging.WriteToLogFile(strLogFile, strSQLMessage)
                        InstallComplete(strSQLMessage)
                    End Try
                End If

                connection.Close()

                db = Nothing

                ' The success message is written only when no step flagged a failure.
                If Not returnValue Then
                    strSQLMessage = "Successfully executed SQL script file. '" & scriptFilename & "'" & vbCrLf
                    Logging.WriteToLogFile(strLogFile, Now & ">> " & strSQLMessage)
                End If
            Else
                ' A missing script file counts as a failure and is logged as the end of the
                ' install.
                returnValue = True
                strSQLMessage = "Cannot find SQL script file. '" & scriptFilename & "'" & vbCrLf
                Logging.WriteToLogFile(strLogFile, Now & ">> " & strSQLMessage)
                InstallComplete(strSQLMessage)
            End If
        Catch ex As Exception
            returnValue = True
            strSQLMessage = "Error executing SQL script. " + ex.Message
            Logging.WriteToLogFile(strLogFile, Now & ">> " & strSQLMessage)
            InstallComplete(strSQLMessage)
        End Try

        ExecuteSQLScriptFile = returnValue
    End Function

    ''' <summary>
    ''' Writes the given connection string into the config files listed in the setup XML. It returns
    ''' False when that XML is missing or an exception escapes. Otherwise it ends with True whatever
    ''' each entry did.
    ''' </summary>
    Public Function ModifyConfigFile(ByVal installPath As String, ByVal sqlConnectionString As String, ByRef strErrorMessage As String) As Boolean
        ModifyConfigFile = False

        Try
            Logging.WriteToLogFile(strLogFile, Now() & ">> Updating all neccessary connection strings")
            Logging.WriteToLogFile(strLogFile, "====================================================" & vbCrLf)

            Logging.WriteToLogFile(strLogFile, installPath)

            Dim strDSNConfigPath As String = String.Empty
            Dim strConfigKey As String = String.Empty
            Dim strApplicationName As String = String.Empty

            ' The setup XML is read relative to the parent folder that InstallDatabase passes in.
            Dim strSetupXmlPath As String = installPath & "lanvoVan\setup\dbinstall.xml"

            If IO.File.Exists(strSetupXmlPath) Then
                Dim sqlKeyDoc As XmlDocument = New XmlDocument()
                sqlKeyDoc.Load(strSetupXmlPath)

                Dim nodeConnection As XmlNodeList = sqlKeyDoc.GetElementsByTagName("ConnectionString")
                Dim node As XmlNode

                For Each node In nodeConnection
                    Dim connectionAttributes As XmlAttributeCollection = node.Attributes
                    Dim strfileName As String = ""
                    Dim strKeyName As String = ""
                    Dim strAppName As String = ""
                    Dim item As XmlAttribute

                    For Each item In connectionAttributes
                        If item.Name = "path" Then
                            strfileName = installPath & item.InnerText
                        End If
                        If item.Name = "keyName" Then
                            strKeyName = item.InnerText
                        End If
                        If item.Name = "appName" Then
                            strAppName = item.InnerText
                        End If
                    Next

                    ' An entry needs non-empty path, keyName and appName attributes, and its path
                    ' is appended to installPath.
                    If strfileName <> "" And strKeyName <> "" And strAppName <> "" Then
                        If IO.File.Exists(strfileName) Then
                            Logging.WriteToLogFile(strLogFile, "Checking for connection in file """ & strfileName & """")
                            ' The file is edited only if GetConfigDSNValue finds a
                            ' connectionString entry under that key name.
                            Dim connectionStringCheck As Boolean = GetConfigDSNValue(strfileName, strKeyName)
                            If connectionStringCheck Then
                                Dim doc As XmlDocument = New XmlDocument()
                                doc.Load(strfileName)

                                ' Only the first connectionStrings element is edited.
                                Dim connectionStringNode As XmlElement = doc.GetElementsByTagName("connectionStrings").Item(0)
                                For Each configNode As XmlNode In connectionStringNode
                                    Dim keyAttributes As XmlAttributeCollection = configNode.Attributes
                                    Dim strKeyValue As String
                                    Dim keyAttribute As XmlAttribute
                                    Dim connectionAttribute As XmlAttribute

                                    Try
                                        ' Skips nodes whose names contain "#", such as comments
                                        ' and whitespace, which have no attributes to read.
                                        If InStr(configNode.Name, "#", vbTextCompare) = 0 Then
                                            For Each keyAttribute In keyAttributes
                                                If (String.Compare(keyAttribute.Name, "name") = 0) Then
                                                    strKeyValue = keyAttribute.InnerXml
                                                End If

                                                If (String.Compare(keyAttribute.Name, "connectionString") = 0) Then
                                                    connectionAttribute = keyAttribute
                                                End If
                                            Next

                                            ' Key names are compared case-sensitively. Line feeds
                                            ' are removed before the value is written.
                                            If (String.Compare(strKeyValue, strKeyName) = 0) Then
                                                Dim newKeyValue As String = Replace(sqlConnectionString, vbLf, "")
                                                If Not (IsNumeric(newKeyValue)) Then
                                                    If newKeyValue <> "" Then
                                                        connectionAttribute.Value = newKeyValue
                                                    Else
                                                        connectionAttribute.Value = ""
                                                    End If
                                                Else
                                                    connectionAttribute.Value = newKeyValue
                                                End If
                                                ' Only the first entry with a matching name is
                                                ' changed.
                                                Exit For
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ModifyConfigFile = False
                                        InstallComplete(UCase(strKeyValue) & ": " & ex.Message)
                                        Exit For
                                    End Try
                                Next

                                ' The document is saved whenever the key was found, even if an
                                ' entry's update failed.
                                ModifyConfigFile = True
                                doc.Save(strfileName)
                                Logging.WriteToLogFile(strLogFile, Now() & ">> Connection string updated successfully!" & vbCrLf)
                            End If
                        End If
                    Else
                        ModifyConfigFile = False
                        Logging.WriteToLogFile(strLogFile, Now() & ">> File do not exists skip." & vbCrLf)
                    End If
                Next
                ModifyConfigFile = True
            End If
        Catch ex As Exception
            ' Only an exception outside the per-entry loop reaches here and records an error
            ' message.
            ModifyConfigFile = False
            strErrorMessage = "Error modifying config files. " + ex.Message
            InstallComplete(strErrorMessage)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when any child of any connectionStrings element has a name attribute equal to
    ''' keyName, compared case-sensitively, together with a connectionString attribute.
    ''' </summary>
    Public Function GetConfigDSNValue(ByVal configFile As String, ByVal keyName As String) As Boolean
        GetConfigDSNValue = False
        Dim fileInfo As New System.IO.FileInfo(configFile)
        If fileInfo.Exists Then
            Dim configDoc As XmlDocument = New XmlDocument()
            configDoc.Load(configFile)

            Dim connectionStringNode As XmlNodeList = configDoc.GetElementsByTagName("connectionStrings")
            Dim c1 As XmlNode

            For Each c1 In connectionStringNode
                Dim children As XmlNodeList = c1.ChildNodes
                Dim child As XmlNode
                For Each child In children
                    Dim keyAttributes As XmlAttributeCollection = child.Attributes
                    ' Nodes such as comments are skipped by the "#" in their names.
                    If InStr(child.Name, "#", vbTextCompare) = 0 Then
                        Dim strKeyValue As String = ""
                        Dim keyAttribute As XmlAttribute
                        For Each keyAttribute In keyAttributes
                            If (String.Compare(keyAttribute.Name, "name") = 0) Then
                                strKeyValue = keyAttribute.Value
                            End If
                            ' The name is only known once its attribute has been read, so a
                            ' connectionString attribute written before name is not counted.
                            If strKeyValue <> "" Then
                                If (String.Compare(keyAttribute.Name, "connectionString") = 0) Then
                                    If (String.Compare(strKeyValue, keyName) = 0) Then
                                        GetConfigDSNValue = True
                                        Logging.WriteToLogFile(strLogFile, keyName & " value found")
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            ' Logs a miss so the skipped file can be traced in the install log.
            If GetConfigDSNValue = False Then
                Logging.WriteToLogFile(strLogFile, Now() & ">> Cannot find '" & keyName & "' value in config file")
            End If
        Else
            Logging.WriteToLogFile(strLogFile, Now() & ">> File not found")
        End If
    End Function

    ''' <summary>
    ''' Copies a config file into a Backup subfolder beside it, named configName_originalName. An
    ''' earlier backup with that name is overwritten.
    ''' </summary>
    Public Sub BackupConfigFile(ByVal configFile As String, ByVal configName As String)
        If System.IO.File.Exists(configFile) Then
            Dim fileInfo As New System.IO.FileInfo(configFile)
            Dim strBackupFilename As String = Replace(Replace(Replace(Format(Now, "yyyy/MM/dd hh:mm:ss tt"), "/", ""), " ", ""), ":", "")
            Logging.WriteToLogFile(strLogFile, "Directory: " & fileInfo.DirectoryName)

            If Not System.IO.Directory.Exists(fileInfo.DirectoryName + "\Backup") Then
                System.IO.Directory.CreateDirectory(fileInfo.DirectoryName & "\Backup")
            End If

            Dim backupFile As New System.IO.StreamWriter(fileInfo.DirectoryName & "\Backup\" & configName & "_" & fileInfo.Name)

            Dim existingFile As New System.IO.StreamReader(configFile)
            ' Copies line by line, so line endings become the platform's newline and the last line
            ' always ends with one.
            Do Until existingFile.Peek() = -1
                backupFile.WriteLine(existingFile.ReadLine())
            Loop

            existingFile.Close()
            existingFile.Dispose()
            backupFile.Close()
            backupFile.Dispose()

            Logging.WriteToLogFile(strLogFile, Now() & ">> A backup of '" & configName & "' config file has been created as '" & configName & "_" & fileInfo.Name & "'.")
            fileInfo = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Closes the install in the log. A non-empty message is logged as an error first. Failure
    ''' paths call it as they occur, so one run can log several end lines.
    ''' </summary>
    Sub InstallComplete(ByVal errorMessage As String)
        If errorMessage <> "" Then
            Logging.WriteToLogFile(strLogFile, Now & " > An error as occurred. Message: " & errorMessage & vbCrLf)
            Logging.WriteToLogFile(strLogFile, Now & " > End of " & strAppName & " Database Installation.")
        Else
            Logging.WriteToLogFile(strLogFile, Now & " > End of " & strAppName & " Database Installation.")
        End If
    End Sub

End Class
