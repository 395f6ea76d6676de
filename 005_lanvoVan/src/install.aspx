<%@ Page AutoEventWireup="false" Inherits="lanvoVan.install" %>
<!DOCTYPE html>
<html>
<head>
    <title><%# strAppName %> Database Installation</title>
    <script type="text/javascript">
        var installStep = 0;

        function $id(id) { return document.getElementById(id); }
        function show(id, visible) { $id(id).style.display = visible ? "" : "none"; }
        function say(text) { $id("divMessage").innerHTML = text; }

        // Calls a web method of services/dbinstall.asmx by HTTP POST; "+" travels as "plus".
        function callService(method, args, done) {
            var body = [];
            for (var name in args) body.push(name + "=" + encodeURIComponent(String(args[name]).replace(/\+/g, "plus")));
            var xhr = new XMLHttpRequest();
            xhr.open("POST", "services/dbinstall.asmx/" + method, true);
            xhr.setRequestHeader("Content-Type", "application/x-www-form-urlencoded");
            xhr.onreadystatechange = function () {
                if (xhr.readyState != 4) return;
                if (xhr.status != 200) { say("Error " + xhr.status + " calling " + method); return; }
                done(xhr.responseXML.documentElement.textContent);
            };
            xhr.send(body.join("&"));
        }

        function CmdLogin() {
            $id("hdnChangePwd").value = "";
            $id("form1").submit();
        }

        function CmdChangePassword() {
            if ($id("txtNewPwd").value != $id("txtConfirmPwd").value) { say("The new passwords do not match."); return; }
            $id("hdnChangePwd").value = "1";
            $id("form1").submit();
        }

        // Called by the page after btnConnect's partial postback, with the encrypted password.
        function CmdConnectionTested(encPassword, length) {
            $id("txtPassword").value = new Array(length + 1).join("*");
            say("Testing connection...");
            callService("CheckSqlConnection", {
                ServerName: $id("txtServerName").value,
                Username: $id("txtUsername").value,
                Password: encPassword,
                IsWinNT: $id("radWinNT").checked
            }, function (result) {
                var first = result.indexOf(":"), last = result.lastIndexOf(":");
                say(result.substring(first + 1, last));
                if (result.substring(0, first) == "true") {
                    $id("hdnConnectionString").value = result.substring(last + 1);
                    show("divDatabase", true);
                }
            });
        }

        function CmdInstall() {
            var modules = ["chkCustomer", "chkSales", "chkSupport", "chkAccounts", "chkHR", "chkOfficeAdmin", "chkProject", "chkMarketing", "chkProperty"];
            var sample = [], any = false;
            for (var i = 0; i < modules.length; i++) { sample.push($id(modules[i]).checked ? "YES" : "NO"); any = any || $id(modules[i]).checked; }
            var sameAccount = $id("chkUseCurrentConnection").checked;
            var sqlAccount = $id("radSRSSQL").checked;
            installStep = 0;
            installNext({
                SqlConnectionString: $id("hdnConnectionString").value,
                SqlServer: $id("txtServerName").value,
                DatabaseName: $id("txtSRSDBName").value,
                SqlUsername: sameAccount ? $id("txtUsername").value : (sqlAccount ? $id("txtSRSUsername").value : ""),
                SqlPassword: sameAccount ? $id("txtPassword").value : (sqlAccount ? $id("txtSRSPassword").value : ""),
                UseSameAccount: sameAccount,
                DropDatabase: $id("chkDropDB").checked,
                SampleData: (any ? "YES" : "NO") + "," + sample.join(",")
            });
        }

        // Runs one step; the answer is "result; step; encrypted connection string; message".
        function installNext(args) {
            args.CurrentStep = installStep;
            callService("InstallDatabase", args, function (result) {
                var parts = result.split("; ");
                var message = parts.slice(3).join("; ");
                say(message);
                if (parts[0] != "1" || parts[1] == "7") {
                    if (parts[0] != "-1") $id("divFinished").style.display = "";
                    return;
                }
                args.SqlConnectionString = parts[2];
                installStep = parseInt(parts[1], 10) + 1;
                installNext(args);
            });
        }

        window.onload = function () {
            var loggedIn = $id("hdnLoggedIn").value == "1";
            show("divLogin", !loggedIn);
            show("divInstall", loggedIn);
            if ($id("hdnLoggedIn").value == "-1") say("Invalid username or password.");
            if ($id("hdnChangePwd").value == "-1") say("The password has been changed. Please sign in again.");
        };
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <input type="hidden" id="hdnLoggedIn" runat="server" />
        <input type="hidden" id="hdnConnectionString" runat="server" />
        <input type="hidden" id="hdnChangePwd" runat="server" />
        <h1><%# strAppName %> Database Installation</h1>
        <div id="divMessage"></div>

        <div id="divLogin">
            Username: <input type="text" id="txtAdminUser" runat="server" />
            Password: <input type="password" id="txtAdminPass" runat="server" />
            <input type="button" id="btnLogin" runat="server" value="Sign in" onclick="CmdLogin()" />
            <fieldset>
                <legend>Change admin password</legend>
                Current: <input type="password" id="txtCurrentPwd" runat="server" />
                New: <input type="password" id="txtNewPwd" runat="server" />
                Confirm: <input type="password" id="txtConfirmPwd" runat="server" />
                <input type="button" value="Change password" onclick="CmdChangePassword()" />
            </fieldset>
        </div>

        <div id="divInstall">
            <asp:UpdatePanel ID="UpdatePanel1" runat="server">
                <ContentTemplate>
                    SQL Server: <input type="text" id="txtServerName" runat="server" />
                    <input type="radio" id="radWinNT" name="auth" runat="server" /> Windows authentication
                    <input type="radio" id="radSQL" name="auth" runat="server" checked="true" /> SQL Server authentication
                    Login: <input type="text" id="txtUsername" runat="server" />
                    Password: <input type="password" id="txtPassword" runat="server" />
                    <asp:Button ID="btnConnect" runat="server" Text="Test connection" />
                </ContentTemplate>
            </asp:UpdatePanel>

            <div id="divDatabase" style="display: none">
                Database: <input type="text" id="txtSRSDBName" runat="server" />
                <input type="checkbox" id="chkDropDB" runat="server" /> Drop an existing database
                <input type="checkbox" id="chkUseCurrentConnection" runat="server" checked="true" /> Use the account above for the application
                <input type="radio" id="radSRSWinNT" name="srsauth" runat="server" /> Windows authentication
                <input type="radio" id="radSRSSQL" name="srsauth" runat="server" checked="true" /> SQL Server authentication
                Login: <input type="text" id="txtSRSUsername" runat="server" />
                Password: <input type="password" id="txtSRSPassword" runat="server" />
                <fieldset>
                    <legend>Sample data</legend>
                    <input type="checkbox" id="chkCustomer" runat="server" /> Customer
                    <input type="checkbox" id="chkSales" runat="server" /> Sales
                    <input type="checkbox" id="chkSupport" runat="server" /> Support
                    <input type="checkbox" id="chkAccounts" runat="server" /> Accounts
                    <input type="checkbox" id="chkHR" runat="server" /> HR
                    <input type="checkbox" id="chkOfficeAdmin" runat="server" /> Office admin
                    <input type="checkbox" id="chkProject" runat="server" /> Project
                    <input type="checkbox" id="chkMarketing" runat="server" /> Marketing
                    <input type="checkbox" id="chkProperty" runat="server" /> Property
                </fieldset>
                <input type="button" value="Install" onclick="CmdInstall()" />
            </div>
            <div id="divFinished" style="display: none"><a href="[VERSASRSURL]">Open the application</a></div>
        </div>
    </form>
</body>
</html>
