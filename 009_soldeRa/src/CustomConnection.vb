' Lets the user enter SQL Server connection details, prefilled from the appSettings in the
' executable's config file, and either Windows authentication or a user name and password. The
' Connect button checks the input, builds a connection string, hands it to frmMain and then runs
' TestConnection, which opens the server and runs one query before calling frmMain's follow-up
' methods. When the remember box is ticked, SaveConnectionSettings writes the server, database and
' user name back into the config file. The two radio handlers keep the credential boxes enabled
' only in user/password mode.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Configuration

Public Class CustomConnection

    Dim strConnectionString As String = ""

    ''' <summary>
    ''' A missing key comes back as Nothing, which VB's string comparison treats as "", so it acts
    ''' like an empty setting. A stored user name selects user/password mode, and Windows mode is
    ''' chosen only when both user name and password are empty.
    ''' </summary>
    Private Sub CustomConnection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim strServerName As String = ConfigurationManager.AppSettings("DBServerName")
        Dim strDatabaseName As String = ConfigurationManager.AppSettings("DatabaseName")
        Dim strUsername As String = ConfigurationManager.AppSettings("DBUsername")
        Dim strPassword As String = ConfigurationManager.AppSettings("DBPassword")
        txtServerName.Text = strServerName
        txtDatabase.Text = strDatabaseName
        If strUsername <> "" Then
            radUserpass.Checked = True
            txtUsername.Text = strUsername
            txtUsername.Enabled = True
            txtPassword.Enabled = True
        End If
        If strPassword <> "" Then
            txtPassword.Text = strPassword
        End If
        If strUsername = "" And strPassword = "" Then
            radWinNT.Checked = True
            txtUsername.Enabled = False
            txtPassword.Enabled = False
        End If

    End Sub

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click

        Dim strServerName As String = txtServerName.Text
        Dim strUsername As String = txtUsername.Text
        Dim strPassword As String = txtPassword.Text
        Dim strDatabase As String = txtDatabase.Text
        Dim strConnectMsg As String = ""

        ' The database check runs second and overwrites the server message, so with both boxes
        ' empty only the database prompt is shown.
        If strServerName = "" Then
            strConnectMsg = "Please enter server name before connecting."
        End If
        If strDatabase = "" Then
            strConnectMsg = "Please enter the database you wish to connect to."
        End If


        If strConnectMsg = "" Then
            If radWinNT.Checked = True Then
                ' Parentheses are stripped from the server name, so "(local)" becomes "local".
                strConnectionString = "Server=" & Replace(Replace(strServerName, ")", ""), "(", "") & "; Database=" & QuoteConnValue(strDatabase) & "; Integrated Security=SSPI"
            Else
                strConnectionString = "Server=" & Replace(Replace(strServerName, ")", ""), "(", "") & "; Database=" & QuoteConnValue(strDatabase) & "; uid=" & QuoteConnValue(strUsername) & "; pwd=" & QuoteConnValue(strPassword)
            End If
            strConnectionString = strConnectionString & "; Connection Timeout=120;"
            ' frmMain receives the string before it is tested, so it holds the new value even when
            ' the test fails.
            frmMain.gstrConnectionString = strConnectionString
            TestConnection(strDatabase)
            ' Saving depends only on the checkbox, not on whether the test succeeded.
            If chkRemConnection.Checked = True Then
                SaveConnectionSettings()
            End If
        Else
            MsgBox(strConnectMsg)
        End If

    End Sub

    Private Function QuoteConnValue(ByVal strValue As String) As String
        ' Only a value holding ; = or a quote is quoted, and in single quotes, so that the usual
        ' string is unchanged and still fits a double-quoted attribute of a patched web.config.
        If strValue.IndexOfAny(";=""'".ToCharArray) < 0 Then Return strValue
        ' For example "a;b" becomes 'a;b' and "o'x" becomes 'o''x', because embedded single quotes
        ' are doubled.
        Return "'" & Replace(strValue, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Success means the login worked and a query against INFORMATION_SCHEMA.COLUMNS ran, filtered
    ''' on the typed database name. An exception thrown by frmMain.GoToNav or GetDatabaseSettings
    ''' also lands in the Catch, so it is reported as a connection failure and resets
    ''' blnConnectSuccess.
    ''' </summary>
    Public Sub TestConnection(ByVal strDatabase As String)

        Dim sqlConn As SqlConnection = Nothing
        Dim sqlComm As SqlCommand = Nothing
        Try
            sqlConn = New SqlConnection(strConnectionString)
            sqlComm = sqlConn.CreateCommand()
            Dim sqlReader As SqlDataReader
            Dim strCommand As String

            strCommand = "SELECT TOP 1 * from INFORMATION_SCHEMA.COLUMNS WHERE TABLE_CATALOG = @Catalog"

            sqlComm.CommandText = strCommand
            ' A Nothing database name is sent as an empty string.
            sqlComm.Parameters.AddWithValue("@Catalog", If(strDatabase, String.Empty))
            sqlConn.Open()
            sqlReader = sqlComm.ExecuteReader()
            sqlReader.Close()
            sqlComm.Dispose()
            ' Clearing the reference keeps the Finally block from disposing the command a second
            ' time.
            sqlComm = Nothing
            sqlConn.Close()
            sqlConn.Dispose()
            frmMain.blnConnectSuccess = True
            frmMain.GoToNav()
            lblConnectStatus.ForeColor = Color.Green
            lblConnectStatus.Text = "Successfully connected to SQL server"

            frmMain.lblDatabaseName.Text = strDatabase
            frmMain.GetDatabaseSettings()

        Catch ex As Exception
            frmMain.blnConnectSuccess = False
            MessageBox.Show("Connection failed to SQL Server", "Connecting to SQL Server...", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            lblConnectStatus.ForeColor = Color.Red
            lblConnectStatus.Text = "Connection failed to SQL Server: " & ex.Message
        Finally
            ' Releases the objects when Open or ExecuteReader throws partway through.
            If sqlComm IsNot Nothing Then sqlComm.Dispose()
            If sqlConn IsNot Nothing Then sqlConn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Only the server, database and user name keys are written, and the password is never saved.
    ''' The file is rewritten in place next to the executable.
    ''' </summary>
    Public Sub SaveConnectionSettings()

        Dim objDoc As New System.Xml.XmlDocument
        objDoc.Load(Application.StartupPath & "/" & My.Application.Info.AssemblyName & ".exe.config")
        Dim allElements As XmlElement = CType(objDoc.GetElementsByTagName("appSettings").Item(0), XmlElement)

        For Each xn As XmlNode In allElements
            Dim strKey As String = ""
            Dim xml As XmlAttributeCollection = xn.Attributes
            Dim actNode As XmlAttribute

            Dim chgNode As XmlAttribute = Nothing
            Try

                ' InStr returns 0 when "#" is absent, so #comment, #text and #whitespace nodes are
                ' skipped and only element nodes such as add are examined.
                If InStr(xn.Name, "#", CompareMethod.Text) = 0 Then
                    For Each actNode In xml
                        If String.Compare(actNode.Name, "key") = 0 Then
                            strKey = actNode.InnerXml.ToString
                        End If
                        If String.Compare(actNode.Name, "value") = 0 Then
                            chgNode = actNode
                        End If
                    Next

                    ' An add element without a value attribute leaves chgNode as Nothing, so a
                    ' matching key throws here and the Catch handles it.
                    Select Case strKey
                        Case "DBServerName"
                            chgNode.Value = txtServerName.Text
                        Case "DBUsername"
                            ' In Windows mode the stored user name is blanked, so the next Load
                            ' selects Windows authentication again, provided no password is
                            ' stored.
                            If radWinNT.Checked Then
                                chgNode.Value = ""
                            Else
                                chgNode.Value = txtUsername.Text
                            End If
                        Case "DatabaseName"
                            chgNode.Value = txtDatabase.Text
                    End Select
                End If

            Catch ex As Exception
                ' The first error names the key in upper case and stops the loop. Changes made
                ' before it are still saved below.
                MsgBox(UCase(strKey) & ": " & ex.Message)
                Exit For
            End Try
        Next

        objDoc.Save(Application.StartupPath & "/" & My.Application.Info.AssemblyName & ".exe.config")

    End Sub

    Private Sub radWinNT_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radWinNT.CheckedChanged
        ' Acts only on the checked side, because unchecking one button raises this event for the
        ' other.
        If radWinNT.Checked = True Then
            txtUsername.Enabled = False
            txtPassword.Enabled = False
        End If
    End Sub

    Private Sub radUserpass_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radUserpass.CheckedChanged
        If radUserpass.Checked = True Then
            txtUsername.Enabled = True
            txtPassword.Enabled = True
        End If
    End Sub

    Private Sub txtServerName_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtServerName.KeyDown
        ' Pressing Enter in any of the four text boxes triggers the same path as clicking Connect.
        If e.KeyCode = Keys.Enter Then
            btnConnect.PerformClick()
        End If
    End Sub

    Private Sub txtPassword_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPassword.KeyDown
        If e.KeyCode = Keys.Enter Then
            btnConnect.PerformClick()
        End If
    End Sub

    Private Sub txtDatabase_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtDatabase.KeyDown
        If e.KeyCode = Keys.Enter Then
            btnConnect.PerformClick()
        End If
    End Sub

    Private Sub txtUsername_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtUsername.KeyDown
        If e.KeyCode = Keys.Enter Then
            btnConnect.PerformClick()
        End If
    End Sub

End Class
