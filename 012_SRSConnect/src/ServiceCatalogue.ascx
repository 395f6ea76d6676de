<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.ServiceCatalogue" %>
    <input type="hidden" id="hdnKBBaseURL" runat="server" />
    <select id="lstQueue" runat="server"></select>
    <select id="lstKey1" runat="server"></select>
    <select id="lstKey2" runat="server"></select>
    <select id="lstKey3" runat="server"></select>
    <asp:Repeater ID="repServiceCatalogue" runat="server">
        <ItemTemplate><div class="service"><a href='sendemail.aspx?templateid=<%# Eval("UpdateTemplateID") %>&amp;calltemplateid=<%# Eval("CallTemplateID") %>'><%# Server.HtmlEncode(Convert.ToString(Eval("ServiceName"))) %></a></div></ItemTemplate>
    </asp:Repeater>
