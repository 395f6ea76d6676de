<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.versaPortalMenu" %>
<ul class="tabs">
    <li id="tab1" runat="server" data-always="true"><a id="lnk1" runat="server" href="portalmain.aspx?pagemode=1"><asp:Literal ID="Literal1" runat="server" Text="Home" /></a></li>
    <li id="tab2" runat="server" data-always="false"><a id="lnk2" runat="server" href="portalmain.aspx?pagemode=2"><asp:Literal ID="Literal2" runat="server" Text="Service Catalogue" /></a></li>
    <li id="tab3" runat="server" data-always="false"><a id="lnk3" runat="server" href="portalmain.aspx?pagemode=3"><asp:Literal ID="Literal3" runat="server" Text="My Requests" /></a></li>
    <li id="tab4" runat="server" data-always="false"><a id="lnk4" runat="server" href="portalmain.aspx?pagemode=4"><asp:Literal ID="Literal4" runat="server" Text="My Tasks" /></a></li>
    <li id="tab5" runat="server" data-always="false"><a id="lnk5" runat="server" href="portalmain.aspx?pagemode=5"><asp:Literal ID="Literal5" runat="server" Text="My Approvals" /></a></li>
    <li id="tab6" runat="server" data-always="true"><a id="lnk6" runat="server" href="portalmain.aspx?pagemode=6"><asp:Literal ID="Literal6" runat="server" Text="Knowledge Base" /></a></li>
    <li id="tab7" runat="server" data-always="false"><a id="lnk7" runat="server" href="portalmain.aspx?pagemode=7"><asp:Literal ID="Literal7" runat="server" Text="My Documents" /></a></li>
    <li id="tab8" runat="server" data-always="false"><a id="lnk8" runat="server" href="portalmain.aspx?pagemode=8"><asp:Literal ID="Literal8" runat="server" Text="My Calendar" /></a></li>
    <li id="tab9" runat="server" data-always="false"><a id="lnk9" runat="server" href="portalmain.aspx?pagemode=9"><asp:Literal ID="Literal9" runat="server" Text="My Assets" /></a></li>
    <li id="tab10" runat="server" data-always="false"><a id="lnk10" runat="server" href="portalmain.aspx?pagemode=10"><asp:Literal ID="Literal10" runat="server" Text="Dashboard" /></a></li>
    <li id="tab11" runat="server" data-always="false"><a id="lnk11" runat="server" href="portalmain.aspx?pagemode=11"><asp:Literal ID="Literal11" runat="server" Text="My Forms" /></a></li>
    <li id="tab12" runat="server" data-always="false"><a id="lnk12" runat="server" href="portalmain.aspx?pagemode=12"><asp:Literal ID="Literal12" runat="server" Text="My Calls" /></a></li>
</ul>
