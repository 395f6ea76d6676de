<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.versaPortalTools" %>
<div class="tools">
    <div id="toolmodule4" runat="server">
        <h3><asp:Literal ID="Literal9" runat="server" Text="Announcements" /></h3>
        <asp:Repeater ID="dlHotNews" runat="server">
            <ItemTemplate><div class="news"><b><%# Eval("NewsTitle") %></b> <%# SRSConnect.versaPortalTools.ShortText(Convert.ToString(Eval("NewsItem")), 200) %></div></ItemTemplate>
        </asp:Repeater>
    </div>
    <div id="toolmodule2" runat="server">
        <h3><asp:Literal ID="Literal2" runat="server" Text="My Requests Summary" /></h3>
        <table>
            <tr><td><asp:Literal ID="Literal3" runat="server" Text="My Requests" /></td><td><asp:Literal ID="ltMyRequests" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="Literal11" runat="server" Text="Pending Requests" /></td><td><asp:Literal ID="ltPendingRequests" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="Literal10" runat="server" Text="Requests Due Today" /></td><td><asp:Literal ID="ltRequestsDueToday" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="Literal12" runat="server" Text="Overdue Requests" /></td><td><asp:Literal ID="ltOverdueRequests" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="Literal13" runat="server" Text="My Tasks" /></td><td><asp:Literal ID="ltMyTasks" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="Literal15" runat="server" Text="Tasks Due Today" /></td><td><asp:Literal ID="ltTasksDueToday" runat="server" /></td></tr>
            <tr><td><asp:Literal ID="Literal17" runat="server" Text="Overdue Tasks" /></td><td><asp:Literal ID="ltOverdueTasks" runat="server" /></td></tr>
        </table>
    </div>
</div>
