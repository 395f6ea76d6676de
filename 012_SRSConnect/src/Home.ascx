<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.Home" %>
    <asp:Literal ID="ltrWelcomeText" runat="server" />
    <asp:Literal ID="ltrLoginText" runat="server" />
