<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.ixvadorPortalNavbarMenu" %>
<div class="navbar">
    <div id="ddSummary" runat="server" class="summary">
        <asp:Literal ID="Literal1" runat="server" Text="My Requests Summary" />:
        <asp:HyperLink ID="lnkMyRequests" runat="server"><asp:Literal ID="Literal2" runat="server" Text="My Requests" /> <asp:Literal ID="ltMyRequests" runat="server" /></asp:HyperLink> |
        <asp:HyperLink ID="lnkPendingRequests" runat="server"><asp:Literal ID="Literal3" runat="server" Text="Pending Requests" /> <asp:Literal ID="ltPendingRequests" runat="server" /></asp:HyperLink> |
        <asp:HyperLink ID="lnkRequestsDueToday" runat="server"><asp:Literal ID="Literal4" runat="server" Text="Requests Due Today" /> <asp:Literal ID="ltRequestsDueToday" runat="server" /></asp:HyperLink> |
        <asp:HyperLink ID="lnkOverdueRequests" runat="server"><asp:Literal ID="Literal5" runat="server" Text="Overdue Requests" /> <asp:Literal ID="ltOverdueRequests" runat="server" /></asp:HyperLink> |
        <asp:HyperLink ID="lnkMyTasks" runat="server"><asp:Literal ID="Literal7" runat="server" Text="My Tasks" /> <asp:Literal ID="ltMyTasks" runat="server" /></asp:HyperLink> |
        <asp:HyperLink ID="lnkTasksDueToday" runat="server"><asp:Literal ID="Literal8" runat="server" Text="Tasks Due Today" /> <asp:Literal ID="ltTasksDueToday" runat="server" /></asp:HyperLink> |
        <asp:HyperLink ID="lnkOverdueTasks" runat="server"><asp:Literal ID="Literal9" runat="server" Text="Overdue Tasks" /> <asp:Literal ID="ltOverdueTasks" runat="server" /></asp:HyperLink>
    </div>
    <a id="toolsKB" runat="server" href="../portalmain.aspx?pagemode=6"><asp:Literal ID="Literal6" runat="server" Text="Knowledge Base" /></a>
    <a id="toolsChat" runat="server" href="javascript:void(0)"><asp:Literal ID="Literal10" runat="server" Text="Live Chat" /></a>
    <div id="navbarMenuLoggedIn" runat="server">
        <asp:Literal ID="Literal14" runat="server" Text="Welcome" /> <span id="lblUserFullname" runat="server"></span>
        <span id="ManageProfile" runat="server"><a href="MyProfile.aspx"><asp:Literal ID="Literal13" runat="server" Text="Update Profile" /></a> | <a href="Timezonesetting.aspx">Time zone</a></span>
    </div>
    <div id="navbarMenuLoggedOut" runat="server">
        <a href="portalmain.aspx?pagemode=-100"><asp:Literal ID="Literal12" runat="server" Text="Login" /></a> |
        <a href="portalmain.aspx?pagemode=-101"><asp:Literal ID="Literal11" runat="server" Text="Signup" /></a>
    </div>
</div>
