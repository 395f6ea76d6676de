<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.MyProfile" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>My Profile</title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="hdnPassword" runat="server" />
    <input type="hidden" id="pwdupdate" runat="server" />
    <div id="divButtonSave" runat="server"><input type="submit" value="Save" /> <input type="submit" value="Change password" onclick="document.getElementById('pwdupdate').value='1';" /></div>
    <label>Region</label> <asp:DropDownList ID="lstRegion" runat="server" /><br />
    <label>Timezone</label> <asp:DropDownList ID="lstTimezone" runat="server" /><br />
    <label>Username</label> <asp:TextBox ID="txtUsername" runat="server" /><br />
    <label>Password</label> <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /><br />
    <label>NewPassword</label> <asp:TextBox ID="txtNewPassword" runat="server" TextMode="Password" /><br />
    <label>ConfirmPassword</label> <asp:TextBox ID="txtConfirmPassword" runat="server" TextMode="Password" /><br />
    <label>Salutation</label> <input type="text" id="txtSalutation" runat="server" /><br />
    <label>KnownAs</label> <input type="text" id="txtKnownAs" runat="server" /><br />
    <label>FirstName</label> <input type="text" id="txtFirstName" runat="server" /><br />
    <label>LastName</label> <input type="text" id="txtLastName" runat="server" /><br />
    <label>MiddleName</label> <input type="text" id="txtMiddleName" runat="server" /><br />
    <label>Postnominals</label> <input type="text" id="txtPostnominals" runat="server" /><br />
    <label>JobTitle</label> <input type="text" id="txtJobTitle" runat="server" /><br />
    <label>Company</label> <input type="text" id="txtCompany" runat="server" /><br />
    <label>BStreet1</label> <input type="text" id="txtBStreet1" runat="server" /><br />
    <label>BPhone1</label> <input type="text" id="txtBPhone1" runat="server" /><br />
    <label>BStreet2</label> <input type="text" id="txtBStreet2" runat="server" /><br />
    <label>BPhone2</label> <input type="text" id="txtBPhone2" runat="server" /><br />
    <label>BStreet3</label> <input type="text" id="txtBStreet3" runat="server" /><br />
    <label>BPhone3</label> <input type="text" id="txtBPhone3" runat="server" /><br />
    <label>BCity</label> <input type="text" id="txtBCity" runat="server" /><br />
    <label>BFax1</label> <input type="text" id="txtBFax1" runat="server" /><br />
    <label>BStates</label> <select id="selBStates" runat="server"></select><br />
    <label>BFax2</label> <input type="text" id="txtBFax2" runat="server" /><br />
    <label>BPCode</label> <input type="text" id="txtBPCode" runat="server" /><br />
    <label>BEmail1</label> <input type="text" id="txtBEmail1" runat="server" /><br />
    <label>BCountries</label> <select id="selBCountries" runat="server"></select><br />
    <label>BEmail2</label> <input type="text" id="txtBEmail2" runat="server" /><br />
    <label>BWebURL</label> <input type="text" id="txtBWebURL" runat="server" /><br />
    <label>BFTP</label> <input type="text" id="txtBFTP" runat="server" /><br />
    <label>HStreet1</label> <input type="text" id="txtHStreet1" runat="server" /><br />
    <label>HPhone1</label> <input type="text" id="txtHPhone1" runat="server" /><br />
    <label>HStreet2</label> <input type="text" id="txtHStreet2" runat="server" /><br />
    <label>HPhone2</label> <input type="text" id="txtHPhone2" runat="server" /><br />
    <label>HStreet3</label> <input type="text" id="txtHStreet3" runat="server" /><br />
    <label>HPhone3</label> <input type="text" id="txtHPhone3" runat="server" /><br />
    <label>HCity</label> <input type="text" id="txtHCity" runat="server" /><br />
    <label>HFax1</label> <input type="text" id="txtHFax1" runat="server" /><br />
    <label>HStates</label> <select id="selHStates" runat="server"></select><br />
    <label>HFax2</label> <input type="text" id="txtHFax2" runat="server" /><br />
    <label>HPCode</label> <input type="text" id="txtHPCode" runat="server" /><br />
    <label>HEmail1</label> <input type="text" id="txtHEmail1" runat="server" /><br />
    <label>HCountries</label> <select id="selHCountries" runat="server"></select><br />
    <label>HEmail2</label> <input type="text" id="txtHEmail2" runat="server" /><br />
    <label>HWebURL</label> <input type="text" id="txtHWebURL" runat="server" /><br />
    <label>HFTP</label> <input type="text" id="txtHFTP" runat="server" /><br />
</form>
</body>
</html>
