<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.StartEndTimeBox" %>
    <table><tr id="trLabelsTop" runat="server"><td></td></tr></table>
    <asp:Label ID="lblHStart" runat="server" />
    <asp:Label ID="lblHEnd" runat="server" />
    <asp:TextBox ID="txtHH" runat="server" />
    <asp:TextBox ID="txtMM" runat="server" />
    <asp:DropDownList ID="dropAP" runat="server"><asp:ListItem>AM</asp:ListItem><asp:ListItem>PM</asp:ListItem></asp:DropDownList>
    <asp:ValidationSummary ID="StartEndValSummary" runat="server" />
    <asp:CustomValidator ID="CustomValidator1" runat="server" />
