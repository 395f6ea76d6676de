' Runs a password-gated setup page. Each load reads the admin user name from appSettings and
' decrypts the admin password from there too. Posted credentials are checked against these values;
' on success the session is marked and the database name field is filled from setup\dbinstall.xml.
' A posted password change instead encrypts the new password, writes it into web.config, abandons
' the session and transfers back with reset=1. The Connect button hands the encrypted SQL password
' and its plain length to client script, and ScriptManager1 errors are turned into a readable
' message.
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Text

Public Class install
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents hdnLoggedIn As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnConnectionString As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnChangePwd As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtAdminUser As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtAdminPass As Global.System.Web.UI.HtmlControls.HtmlInputPassword
    Protected WithEvents btnLogin As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents txtServerName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents radWinNT As Global.System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents radSQL As Global.System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents txtUsername As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtPassword As Global.System.Web.UI.HtmlControls.HtmlInputPassword
    Protected WithEvents btnConnect As Global.System.Web.UI.WebControls.Button
    Protected WithEvents chkCustomer As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkSales As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkSupport As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkAccounts As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkHR As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkOfficeAdmin As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkProject As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkMarketing As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkProperty As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents txtSRSDBName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents chkDropDB As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents chkUseCurrentConnection As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents radSRSWinNT As Global.System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents radSRSSQL As Global.System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents txtSRSUsername As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSRSPassword As Global.System.Web.UI.HtmlControls.HtmlInputPassword
    Protected WithEvents txtCurrentPwd As Global.System.Web.UI.HtmlControls.HtmlInputPassword
    Protected WithEvents txtNewPwd As Global.System.Web.UI.HtmlControls.HtmlInputPassword
    Protected WithEvents txtConfirmPwd As Global.System.Web.UI.HtmlControls.HtmlInputPassword

    ''' <summary>
    ''' Read once per page instance. It is public, so data-binding expressions in the markup can
    ''' read it when Page.DataBind runs.
    ''' </summary>
    Public strAppName As String = ConfigurationManager.AppSettings("AppName")

#Region " Page Events "

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strUsername As String
        Dim strPassword As String

        strUsername = ConfigurationManager.AppSettings("AdminUsername")
        ' Decrypted with the same fixed key that Encrypt uses throughout this class, so a value
        ' saved by SaveNewPwd decrypts back to the typed password here.
        strPassword = EncryptionHelper.Decrypt(ConfigurationManager.AppSettings("AdminPassword"), "ENCRYPTION_KEY_PLACEHOLDER")

        ' hdnLoggedIn tells the browser the state: "" means no session, "1" means logged in, and
        ' "-1" means the last login attempt failed.
        If IsNothing(Session("lanvoVan")) Then
            hdnLoggedIn.Value = ""
        Else
            hdnLoggedIn.Value = "1"
        End If

        If Me.Page.IsPostBack = False Then
            ' The IsNumeric guard keeps CInt from throwing on a value such as reset=abc. Only
            ' reset=1, the target of the transfer after a password change, sets hdnChangePwd to
            ' "-1".
            If IsNumeric(Request.QueryString("reset")) = True Then
                If CInt(Request.QueryString("reset")) = 1 Then
                    hdnChangePwd.Value = "-1"
                End If
            End If
            txtAdminUser.Value = strUsername
        Else
            ' "1" marks a submitted change-password form. Any other value, including "-1", falls
            ' through to the login check below.
            If hdnChangePwd.Value = "1" Then
                Dim strCurrentPwd As String = txtCurrentPwd.Value
                Dim strNewPassword As String = txtNewPwd.Value
                strNewPassword = EncryptionHelper.Encrypt(strNewPassword, "ENCRYPTION_KEY_PLACEHOLDER")

                ' The typed current password is compared with the decrypted stored one. On a
                ' mismatch nothing is saved and the page simply renders again.
                If strCurrentPwd = strPassword Then
                    SaveNewPwd(strNewPassword)
                    Session.Abandon()
                    ' Server.Transfer ends processing of this request, so the DataBind at the end
                    ' of this method does not run on this path.
                    Server.Transfer("install.aspx?reset=1")
                End If
            Else
                ' This uses And, not AndAlso, so both comparisons are evaluated. Every postback
                ' that is not a password change re-checks the posted admin fields, including the
                ' Connect button's postback.
                If txtAdminUser.Value = strUsername And txtAdminPass.Value = strPassword Then
                    hdnLoggedIn.Value = "1"
                    Session("lanvoVan") = "1"

                    SetDatabaseName()
                Else
                    hdnLoggedIn.Value = "-1"
                End If
            End If

        End If

        Me.Page.DataBind()
    End Sub

#End Region

#Region " Page Functions "

    Public Sub SqlConnection_Test(ByVal sender As Object, ByVal e As EventArgs) Handles btnConnect.Click
        Dim strPwd As String = txtPassword.Value
        ' The length is taken before encryption, so the client receives the plain length. For
        ' example, "abc" gives 3 even though the encrypted text is longer.
        Dim intLen As Integer = Len(strPwd)
        Dim script As New System.Text.StringBuilder

        'Encrypt the password only if the string is not blank
        If (strPwd <> "") Then
            strPwd = EncryptionHelper.Encrypt(strPwd, "ENCRYPTION_KEY_PLACEHOLDER")
        End If

        script.Append("<script type=""text/javascript"" language=""javascript"">")
        script.Append("CmdConnectionTested('" + strPwd + "', " + intLen.ToString + ");")
        script.Append("</script>")
        ' With btnConnect as the control, the script is emitted during the partial postback that
        ' contains it. addScriptTags is False because the tags were already appended.
        ScriptManager.RegisterStartupScript(btnConnect, Me.GetType(), "JSSCRIPT", script.ToString, False)

    End Sub

    Public Sub Connection_Error(ByVal sender As Object, ByVal e As System.Web.UI.AsyncPostBackErrorEventArgs) Handles ScriptManager1.AsyncPostBackError
        ' If the exception's Data holds an ExtraInfo entry, it is appended to the exception
        ' message. Otherwise a generic SQL connection message is shown.
        If e.Exception.Data("ExtraInfo") <> Nothing Then
            ScriptManager1.AsyncPostBackErrorMessage = e.Exception.Message & (e.Exception.Data("ExtraInfo").ToString)
        Else
            ScriptManager1.AsyncPostBackErrorMessage = "SQL Connection Error: An unspecified error occurred."
        End If
    End Sub

    Public Sub SaveNewPwd(strInputString As String)
        ' MapPath("") resolves to the directory of the current request, so this is the web.config
        ' beside the page.
        Dim strWebpath As String = Server.MapPath("") & "\web.config"

        Dim xmlConfigfile As New XmlDocument()
        xmlConfigfile.Load(strWebpath)

        Dim xmlApp As XmlElement
        ' Only the first appSettings element is scanned.
        xmlApp = CType(xmlConfigfile.GetElementsByTagName("appSettings").Item(0), XmlElement)

        'Loop thru web.config file nodes
        For Each xmlNode As XmlNode In xmlApp
            Dim key As String = String.Empty 'To fetch xmlnode name
            Dim value As XmlAttribute 'To fetch xmlnode value
            Dim attlist As XmlAttributeCollection = xmlNode.Attributes

            Try
                ' Comment and text nodes have names starting with "#" and no attributes. Skipping
                ' them avoids iterating a missing attribute collection.
                If InStr(xmlNode.Name, "#", CompareMethod.Text) = 0 Then 'To check whether the node is not commented.  
                    'Loop thru the node attribute
                    For Each xmlAttribute As XmlAttribute In attlist
                        If String.Compare(xmlAttribute.Name, "key") = 0 Then 'To check xmlnode name
                            key = xmlAttribute.InnerXml 'To get the key information
                        End If
                        If String.Compare(xmlAttribute.Name, "value") = 0 Then 'To check xmlnode value
                            value = xmlAttribute 'To fetch xmlnode value information
                        End If
                    Next

                    ' update the value of the AdminPassword key
                    If String.Compare(key, "AdminPassword") = 0 Then
                        If IsNumeric(strInputString) = False Then
                            If strInputString <> "" Then
                                value.Value = strInputString
                            Else
                                value.Value = ""
                            End If
                        Else
                            value.Value = strInputString
                        End If
                        ' Only the first AdminPassword entry is updated.
                        Exit For
                    End If

                End If
            Catch ex As Exception
                ' Any exception stops the scan, but the document is still saved below.
                Exit For
            End Try
        Next
        ' The whole document is written back. Changing web.config makes ASP.NET restart the
        ' application, which ends in-process sessions as well.
        xmlConfigfile.Save(strWebpath)
        xmlConfigfile = Nothing
    End Sub

    Public Sub SetDatabaseName()
        Dim doc As New XmlDocument()
        doc.Load(Server.MapPath("setup\dbinstall.xml"))

        ' Every dbname element is visited, so the last one's text ends up in the field. Attribute
        ' names and values are compared case-insensitively; for example, ReadOnly="TRUE" also
        ' locks the field.
        Dim databaseNodes As XmlNodeList = doc.GetElementsByTagName("dbname")
        For Each node As XmlNode In databaseNodes
            txtSRSDBName.Value = node.InnerText
            Dim databaseAttrs As XmlAttributeCollection = node.Attributes
            For Each attr As XmlAttribute In databaseAttrs
                If attr.Name.ToLower() = "readonly" Then
                    If attr.InnerText.ToLower() = "true" Then
                        ' Once set, these attributes are not removed during this request, so a
                        ' later dbname element without readonly does not unlock the field.
                        txtSRSDBName.Attributes("readonly") = "readonly"
                        txtSRSDBName.Attributes("class") = "readonly"
                    End If
                End If
            Next
        Next

    End Sub

#End Region

End Class
