<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.CallAuditDetails" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="Form1" runat="server">
    <asp:Literal ID="LiteralTitle" runat="server" />
    <input type="hidden" id="hdnCallID" runat="server" />
    <input type="hidden" id="hdnActionCount" runat="server" />
    <div id="navButton" runat="server"></div>
    <div id="divContent" runat="server"></div>
    <div id="divAuditFlags" runat="server"></div>
    <div id="divDescription" runat="server"></div>
    <asp:TextBox ID="txtFrom" runat="server" />
    <asp:TextBox ID="txtTo" runat="server" />
    <asp:TextBox ID="txtCc" runat="server" />
    <asp:TextBox ID="txtBcc" runat="server" />
    <div id="divAttachments" runat="server"></div>
    <input type="hidden" id="hdnMessage" runat="server" />
    <iframe id="ifmMessage" runat="server"></iframe>
    <asp:Label ID="lblSysMsg" runat="server" />
</form>
</body>
</html>
