<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.SignUp" %>
<div id="divSignUp" runat="server">
    <h2><asp:Literal ID="ltNewAccount" runat="server" Text="Please set me up with a new account" /></h2>
    <table>
        <tr><td><asp:Literal ID="ltFirstName" runat="server" Text="First name" /></td><td><asp:TextBox ID="txtFirstName" runat="server" /></td></tr>
        <tr><td><asp:Literal ID="ltLastName" runat="server" Text="Last name" /></td><td><asp:TextBox ID="txtLastName" runat="server" /></td></tr>
        <tr><td><asp:Literal ID="ltEmailAddress" runat="server" Text="E-mail address" /></td><td><asp:TextBox ID="txtEmail" runat="server" /></td></tr>
        <tr><td></td><td><asp:Button ID="btnSignUp" runat="server" Text="Sign up" /></td></tr>
    </table>
</div>
<div id="divSetPassword" runat="server">
    <h2><asp:Literal ID="ltCreateNewAccount" runat="server" Text="Create a password for your new account" /></h2>
    <table>
        <tr><td><asp:Literal ID="ltEnterPassword" runat="server" Text="Password" /></td><td><asp:TextBox ID="txtAccountPassword" runat="server" TextMode="Password" /></td></tr>
        <tr><td><asp:Literal ID="ltConfirmPassword" runat="server" Text="Confirm password" /></td><td><asp:TextBox ID="txtConfirmPassword" runat="server" TextMode="Password" /></td></tr>
        <tr><td><asp:Literal ID="ltPasswordStrength" runat="server" Text="Password strength" /></td><td></td></tr>
        <tr><td></td><td><asp:Button ID="btnCreateAccount" runat="server" Text="Create account" /></td></tr>
    </table>
</div>
<asp:Label ID="lblErrorMessage" runat="server" />
