<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.CallReadingPane" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="Form1" runat="server">
    <asp:Literal ID="LiteralTitle" runat="server" />
    <input type="hidden" id="txtCallID" runat="server" />
    <input type="hidden" id="hdnAMode" runat="server" />
    <asp:Image ID="imgCorporateLogo1" runat="server" />
    <h3><%# Server.HtmlEncode(oCallDetails.Problem) %></h3>
    <div><%# Server.HtmlEncode(oCallDetails.CallStatus) %> / <%# DateEntered %> / <%# DueDate %> / <%# EstSolDate %></div>
    <div><%# oCallDetails.Description %></div>
    <div><%# oCallDetails.Solution %></div>
    <asp:Panel ID="pnlComments" runat="server" />
    <asp:CheckBox ID="cboxComments" runat="server" />
    <asp:CheckBox ID="cboxCorresepondence" runat="server" />
    <input type="submit" id="btnSubmit" runat="server" value="Refresh" />
    <asp:Literal ID="ltCallAttachments" runat="server" />
    <table id="tblTable1" runat="server"></table>
    <asp:Label ID="lblLabel1" runat="server" />
    <table id="tblTable2" runat="server"></table>
    <asp:Label ID="lblLabel2" runat="server" />
</form>
</body>
</html>
