''' <summary>
''' A Windows Forms user control that collects SQL Server connection details, tests them against the
''' server and passes a working connection string to the SystemConfig form. On load it fills its
''' fields from appSettings, decrypting the stored password, and applies its layout properties, so
''' those must be set before Load fires. The Connect button, or Enter in any text box, checks the
''' input, builds a Windows or SQL-login connection string in a shared field, and hands it to
''' TestConnection. TestConnection either looks for a sysadmin, serveradmin or dbcreator login, or
''' only checks that the database has columns. On success the string is copied out and the Close
''' button is clicked; on failure the field is cleared. With Remember Me checked, the fields are
''' written back to the executable's config file, with the password encrypted under the same key
''' used on load.
''' </summary>
Public Class UCSQLConnection
    ''' <summary>
    ''' Key shared by Decrypt in the Load handler and Encrypt in SaveConnectionSettings. Passwords
    ''' saved by one are read back by the other, so both must use the same value.
    ''' </summary>
    Private strIxvadorKey As String = "<ENCRYPTION_KEY>"
    ''' <summary>
    ''' btnConnect_Click builds this string and TestConnection uses it. It keeps its value only
    ''' after a successful test; every failure path resets it to "".
    ''' </summary>
    Private strConnectionString As String = ""

    Public Property ShowRememberMe() As Boolean
        Get
            Return blnShowRememberMe
        End Get
        Set(ByVal Value As Boolean)
            blnShowRememberMe = Value
        End Set
    End Property
    Public Property DefaultDatabase() As String
        Get
            Return strDefaultDatabase
        End Get
        Set(ByVal Value As String)
            strDefaultDatabase = Value
        End Set
    End Property
    Public Property AllowSpecifyDB() As Boolean
        Get
            Return blnAllowSpecifyDB
        End Get
        Set(ByVal Value As Boolean)
            blnAllowSpecifyDB = Value
        End Set
    End Property
    Public Property RequiredSysAdmin() As Boolean
        Get
            Return blnRequiredSysAdmin
        End Get
        Set(ByVal Value As Boolean)
            blnRequiredSysAdmin = Value
        End Set
    End Property
    Public Property MasterDatabaseOnly() As Boolean
        Get
            Return blnMasterDBOnly
        End Get
        Set(ByVal Value As Boolean)
            blnMasterDBOnly = Value
        End Set
    End Property
    Public Event ConnectButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)

    Private blnShowRememberMe As Boolean = True
    ''' <summary>
    ''' Defaults for the properties above. Because MasterDatabaseOnly starts True, the database box
    ''' shows "master" unless a caller turns that off.
    ''' </summary>
    Private strDefaultDatabase As String = "master"
    Private blnAllowSpecifyDB As Boolean = True
    Private blnRequiredSysAdmin As Boolean = True
    Private blnMasterDBOnly As Boolean = True

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub UCSQLConnection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strIxvadorSRSServerName As String = System.Configuration.ConfigurationManager.AppSettings.Item("DBServerName")
        Dim strIxvadorSRSDatabaseName As String = System.Configuration.ConfigurationManager.AppSettings.Item("DatabaseName")
        Dim strIxvadorSRSUsername As String = System.Configuration.ConfigurationManager.AppSettings.Item("DBUsername")
        Dim strIxvadorSRSPassword As String = System.Configuration.ConfigurationManager.AppSettings.Item("DBPassword")

        ' An empty or missing setting leaves the designer text in place.
        If strIxvadorSRSServerName <> "" Then
            txtServerName.Text = strIxvadorSRSServerName
        End If

        ' A stored username switches to SQL login. Setting Checked also raises
        ' radUserpass_CheckedChanged, which enables the same boxes.
        If strIxvadorSRSUsername <> "" Then
            radUserpass.Checked = True
            txtUsername.Text = strIxvadorSRSUsername
            txtUsername.Enabled = True
            txtPassword.Enabled = True
        End If

        If radUserpass.Checked = True Then
            ' The password is only decrypted in SQL-login mode, with the same key Encrypt uses on
            ' save.
            If strIxvadorSRSPassword <> "" Then
                strIxvadorSRSPassword = EncryptionHelper.Decrypt(strIxvadorSRSPassword, strIxvadorKey)
                txtPassword.Text = strIxvadorSRSPassword
            End If
        End If

        ' Windows authentication is chosen only when both username and password settings are
        ' empty. A password with no username leaves neither radio changed here.
        If strIxvadorSRSUsername = "" And strIxvadorSRSPassword = "" Then
            radWinNT.Checked = True
            txtUsername.Enabled = False
            txtPassword.Enabled = False
        End If

        chkRemConnection.Visible = blnShowRememberMe
        txtDatabase.Enabled = blnAllowSpecifyDB
        ' The order sets precedence. The property default comes first, a configured DatabaseName
        ' overrides it, and MasterDatabaseOnly overrides both. For example, DefaultDatabase
        ' "Sales" with config "Inventory" ends as "Inventory", or as "master" if
        ' MasterDatabaseOnly is True.
        txtDatabase.Text = strDefaultDatabase

        If strIxvadorSRSDatabaseName <> "" Then
            txtDatabase.Text = strIxvadorSRSDatabaseName
        End If

        If blnMasterDBOnly Then
            txtDatabase.Text = "master"
        End If
    End Sub

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        Dim strServerName As String = txtServerName.Text
        Dim strUsername As String = txtUsername.Text
        Dim strPassword As String = txtPassword.Text
        Dim strDatabase As String = txtDatabase.Text
        Dim strMessage As String = ""

        ' Both checks write the same variable, so when both boxes are empty only the database
        ' message is shown.
        If strServerName = "" Then
            strMessage = "Please enter server name."
        End If

        If strDatabase = "" Then
            strMessage = "Please enter the database you wish to connect to."
        End If

        If strMessage = "" Then
            If radWinNT.Checked Then
                'Note: eliminate ( & ) in strServerName before creating connection string
                'If it is a local instance [i.e. [ServerName]\[InstanceName]]
                strConnectionString = "Server=" & Replace(Replace(strServerName, ")", ""), "(", "") & "; " & ConnectionPair("Database", strDatabase) & "; Integrated Security=SSPI;"
                strUsername = Environment.UserDomainName & "\" & Environment.UserName
            Else
                'Note: eliminate ( & ) in strServerName before creating connection string
                'If it is a local instance [i.e. [ServerName]\[InstanceName]]
                strConnectionString = "Server=" & Replace(Replace(strServerName, ")", ""), "(", "") & "; " & ConnectionPair("Database", strDatabase) & "; " & ConnectionPair("uid", strUsername) & "; " & ConnectionPair("pwd", strPassword)
            End If

            ' The settings below are saved whether or not the test succeeded, because
            ' TestConnection reports failure only through message boxes.
            TestConnection(strDatabase, strUsername)

            If chkRemConnection.Checked Then
                SaveConnectionSettings()
            End If
        Else
            MsgBox(strMessage, MsgBoxStyle.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Gives key=value for the connection string. A value holding a ";", "=", a quote or an outer
    ''' space is quoted, so it cannot end or change the string; plain values stay as typed.
    ''' </summary>
    Private Function ConnectionPair(ByVal strKey As String, ByVal strValue As String) As String
        Dim sbPair As New System.Text.StringBuilder()
        System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(sbPair, strKey, strValue)
        Return sbPair.ToString()
    End Function

    Public Sub TestConnection(ByVal strDatabase As String, ByVal strUsername As String)
        Dim strSQL As String

        Try
            ' Each ExecuteReader opens a connection with the string built by btnConnect_Click. A
            ' bad server or login throws, and the outer Catch handles it.
            Dim objIxvadorDB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnectionString)
            Dim srdDefaultReader As System.Data.SqlClient.SqlDataReader = Nothing
            Dim cmdSQL As System.Data.Common.DbCommand
            Dim IntSQLVersion As Integer = 0
            Dim blnOwnsDatabase As Boolean = False

            If blnRequiredSysAdmin Then
                strSQL = "SELECT SERVERPROPERTY('productversion') As SQLVersion"

                srdDefaultReader = objIxvadorDB.ExecuteReader(CommandType.Text, strSQL)
                If srdDefaultReader.Read Then
                    'SQL Server 2000 => IntSQLVersion = 8
                    'SQL Server 2005 => IntSQLVersion = 9
                    IntSQLVersion = CInt(Mid(CStr(srdDefaultReader("SQLVersion")), 1, InStr(CStr(srdDefaultReader("SQLVersion")), ".", CompareMethod.Text)))
                End If
                srdDefaultReader.Close()

                ' Only version 8 reads dbo.syslogins; every other value, including 0, reads the
                ' sys.syslogins view.
                If IntSQLVersion = 8 Then
                    strSQL = "SELECT * FROM [master].[dbo].[syslogins] WHERE loginname = @loginname"
                Else
                    strSQL = "SELECT * FROM [master].[sys].[syslogins] WHERE loginname = @loginname"
                End If

                cmdSQL = objIxvadorDB.GetSqlStringCommand(strSQL)
                objIxvadorDB.AddInParameter(cmdSQL, "@loginname", DbType.String, strUsername)
                srdDefaultReader = objIxvadorDB.ExecuteReader(cmdSQL)
                ' A missing login row, a login without access, or one lacking all three roles
                ' leaves blnOwnsDatabase False.
                If srdDefaultReader.Read Then
                    If CBool(srdDefaultReader.Item("hasaccess")) Then
                        If CBool(srdDefaultReader.Item("sysadmin")) Or CBool(srdDefaultReader.Item("serveradmin")) Or _
                            CBool(srdDefaultReader.Item("dbcreator")) Then
                            blnOwnsDatabase = True
                        End If
                    End If
                End If
                srdDefaultReader.Close()
                srdDefaultReader = Nothing
            Else
                ' Without the sysadmin requirement, success only means the connected login can see
                ' at least one column in the named catalog. A database with no visible columns
                ' counts as failure, and no message is shown for it.
                strSQL = "SELECT TOP 1 * from INFORMATION_SCHEMA.COLUMNS WHERE TABLE_CATALOG = @database"
                cmdSQL = objIxvadorDB.GetSqlStringCommand(strSQL)
                objIxvadorDB.AddInParameter(cmdSQL, "@database", DbType.String, strDatabase)
                srdDefaultReader = objIxvadorDB.ExecuteReader(cmdSQL)
                If srdDefaultReader.Read Then
                    blnOwnsDatabase = True
                End If
                srdDefaultReader.Close()
                srdDefaultReader = Nothing
            End If

            objIxvadorDB = Nothing

            If blnOwnsDatabase Then
                Try
                    ' Errors from updating SystemConfig or clicking Close are ignored. The
                    ' connection string stays set because the method exits before it is cleared.
                    SystemConfig.txtSQLConnectionString.Text = strConnectionString
                    btnClose.PerformClick()
                Catch
                End Try
                Exit Sub
            End If

            strConnectionString = ""

            If blnRequiredSysAdmin Then
                MsgBox("User '" & strUsername & "' does not have the access rights to 'CREATE' / 'ALTER' database.", MsgBoxStyle.Exclamation)
            End If
        Catch ex As Exception
            ' Any exception, including a failed cast of the role columns, clears the string and
            ' shows the message.
            strConnectionString = ""
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub SaveConnectionSettings()
        Dim doc As New Xml.XmlDocument
        Dim objNode As Xml.XmlNode
        Dim objAttributes As Xml.XmlAttributeCollection
        Dim objAttribute As Xml.XmlAttribute
        Dim objValueAttrib As Xml.XmlAttribute
        Dim strElementName As String
        Dim objAppSettings As Xml.XmlElement

        ' With no resolver, the load fetches no external DTDs or entities.
        doc.XmlResolver = Nothing
        doc.Load(Application.ExecutablePath & ".config")
        ' Only the first appSettings element is updated. If there is none, the loop below throws
        ' and this method does not catch it.
        objAppSettings = doc.GetElementsByTagName("appSettings").Item(0)

        For Each objNode In objAppSettings
            strElementName = String.Empty
            objAttributes = objNode.Attributes
            objAttribute = Nothing
            objValueAttrib = Nothing

            Try
                ' Node names containing "#" (comments, text, whitespace) are skipped, so only
                ' elements are examined.
                If InStr(objNode.Name, "#", CompareMethod.Text) = 0 Then
                    For Each objAttribute In objAttributes
                        If String.Compare(objAttribute.Name, "key") = 0 Then
                            strElementName = objAttribute.InnerXml.ToString
                        End If

                        If String.Compare(objAttribute.Name, "value") = 0 Then
                            objValueAttrib = objAttribute
                        End If
                    Next

                    ' Only these four keys are rewritten; all other entries are saved unchanged. A
                    ' matching entry without a value attribute leaves objValueAttrib Nothing and
                    ' throws.
                    If strElementName = "DBServerName" Then
                        objValueAttrib.Value = txtServerName.Text
                    ElseIf strElementName = "DatabaseName" Then
                        objValueAttrib.Value = txtDatabase.Text
                    ElseIf strElementName = "DBUsername" Then
                        If radWinNT.Checked Then
                            ' Windows mode clears the stored username. The password below still
                            ' comes from the disabled box, which keeps its text.
                            objValueAttrib.Value = ""
                        Else
                            objValueAttrib.Value = txtUsername.Text
                        End If
                    ElseIf strElementName = "DBPassword" Then
                        If txtPassword.Text <> "" Then
                            objValueAttrib.Value = EncryptionHelper.Encrypt(txtPassword.Text, strIxvadorKey)
                        Else
                            objValueAttrib.Value = ""
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The first failing entry stops the loop, but changes made before it are still
                ' saved below.
                MsgBox(UCase(strElementName) & ": " & ex.Message, MsgBoxStyle.Information)
                Exit For
            End Try
        Next

        doc.Save(Application.ExecutablePath & ".config")
        doc = Nothing
    End Sub

    Private Sub radWinNT_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radWinNT.CheckedChanged
        If radWinNT.Checked Then
            ' Disabling keeps the typed text, which SaveConnectionSettings may still write out.
            txtUsername.Enabled = False
            txtPassword.Enabled = False
        End If
    End Sub

    Private Sub radUserpass_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radUserpass.CheckedChanged
        If radUserpass.Checked Then
            txtUsername.Enabled = True
            txtPassword.Enabled = True

            txtUsername.Focus()
        End If
    End Sub

    Private Sub txtServerName_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtServerName.KeyDown
        ' All four text boxes route Enter through btnConnect, so keyboard connects get the same
        ' validation and test as a click.
        If e.KeyCode = Keys.Enter Then btnConnect.PerformClick()
    End Sub

    Private Sub txtPassword_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPassword.KeyDown
        If e.KeyCode = Keys.Enter Then btnConnect.PerformClick()
    End Sub

    Private Sub txtDatabase_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtDatabase.KeyDown
        If e.KeyCode = Keys.Enter Then btnConnect.PerformClick()
    End Sub

    Private Sub txtUsername_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtUsername.KeyDown
        If e.KeyCode = Keys.Enter Then btnConnect.PerformClick()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Both the Close button and a successful TestConnection end here, closing the SQLConnect
        ' form.
        SQLConnect.Close()
    End Sub
End Class
