<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.TimezoneSetting" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Time zone</title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="hdnUpdated" runat="server" />
    <asp:Label ID="lblUsername" runat="server" />
    <asp:DropDownList ID="lstTimezone" runat="server" />
    <asp:DropDownList ID="lstRegion" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <input type="submit" value="Update" />
</form>
</body>
</html>
