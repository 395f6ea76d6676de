<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.Logon1" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Log on</title>
<script type="text/javascript">
function initialise() { var u = document.getElementById("txtUsername"); if (u) u.focus(); }
function cmdSubmit() {
    document.getElementById("txtPassword").value = document.getElementById("hdnPassword").value;
    document.getElementById("hdnReminder").value = "0";
    document.getElementById("Form1").submit();
}
function cmdReminder() { document.getElementById("hdnReminder").value = "1"; return true; }
function Check_Keys() { if (window.event && window.event.keyCode == 13) { document.getElementById("btnLogon").click(); return false; } return true; }
</script>
</head>
<body id="pgBody" runat="server">
<form id="Form1" runat="server">
    <input type="hidden" id="hdnPassword" runat="server" />
    <input type="hidden" id="hdnReminder" runat="server" />
    <h1><asp:Literal ID="ltPageTitle" runat="server" /></h1>
    <table>
        <tr><td>Username</td><td><asp:TextBox ID="txtUsername" runat="server" /></td></tr>
        <tr><td>Password</td><td><asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="cboxRemember" runat="server" Text="Remember me" /></td></tr>
        <tr><td></td><td><asp:Button ID="btnLogon" runat="server" Text="Log on" /> <asp:Button ID="btnOK" runat="server" Text="OK" /> <asp:Button ID="btnCancel" runat="server" Text="Cancel" /></td></tr>
        <tr><td></td><td><asp:Label ID="lblLabel1" runat="server" /></td></tr>
        <tr id="trReminderLink" runat="server"><td>Forgot your password? E-mail</td><td><asp:TextBox ID="txtEmail" runat="server" /> <asp:Button ID="btnReminder" runat="server" Text="Send reminder" OnClientClick="cmdReminder();" /></td></tr>
    </table>
</form>
</body>
</html>
