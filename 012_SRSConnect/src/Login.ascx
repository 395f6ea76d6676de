<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.Login" %>
<div class="login">
    <table>
        <tr><td><asp:Literal ID="ltUsername" runat="server" Text="Username" /> / <asp:Literal ID="ltEmailAddress1" runat="server" Text="E-mail address" /></td><td><asp:TextBox ID="txtUsername" runat="server" /></td></tr>
        <tr><td><asp:Literal ID="ltPassword" runat="server" Text="Password" /></td><td><asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="cboxRemember" runat="server" Text="Remember me" /> <asp:Button ID="btnLogin" runat="server" Text="Login" /></td></tr>
    </table>
    <p><asp:Literal ID="ltForgot" runat="server" Text="Forgot your password?" /> <asp:Literal ID="ltEmailAddress2" runat="server" Text="E-mail address" />
        <asp:TextBox ID="txtReminderEmail" runat="server" /> <asp:Button ID="btnReminder" runat="server" Text="Send" /></p>
    <asp:Label ID="lblErrorMessage" runat="server" />
    <div id="divAllowSignup" runat="server"><a href="portalmain.aspx?pagemode=-101">Please set me up with a new account</a></div>
</div>
