<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.MyCalls" %>
<script type="text/javascript">function cmdUnreadEmails(callID) { window.location = "callauditdetails.aspx?callid=" + callID; }</script>
<input type="hidden" id="txtEmailClient" runat="server" />
<input type="hidden" id="txtEmailClientTo" runat="server" />
<input type="hidden" id="txtEmailClientSubject" runat="server" />
<input type="hidden" id="txtUnlockCallID" runat="server" />
<input type="hidden" id="hdnMaxPages" runat="server" />
<input type="hidden" id="hdnOrderByID" runat="server" />
<input type="hidden" id="hdnDir" runat="server" />
<div id="divMyCalls" runat="server">
    <div id="divStatus" runat="server">Status <asp:DropDownList ID="lstStatus" runat="server" AutoPostBack="true" /></div>
    <div id="divQueue" runat="server">Queue <asp:DropDownList ID="lstQueue" runat="server" AutoPostBack="true" /></div>
    <div>
        <asp:Button ID="btnBack" runat="server" Text="&lt;" />
        <input type="text" id="txtPageNum" runat="server" size="3" />
        <asp:Button ID="btnForward" runat="server" Text="&gt;" />
        <span id="divPageCount" runat="server">Page <asp:Label ID="lblPageNum" runat="server" /> of <asp:Label ID="lblNumPages" runat="server" /> (<asp:Label ID="lblNumRecords" runat="server" /> records)</span>
        <asp:Literal ID="Literal9" runat="server" Text="Go to my call" /> <input type="text" id="txtCallID" runat="server" size="6" />
        <asp:Button ID="btnGoto" runat="server" Text="Go" OnClientClick="window.location='callauditdetails.aspx?callid=' + document.getElementById('MyCalls1_txtCallID').value; return false;" />
    </div>
    <asp:DataList ID="dlCalls" runat="server" DataSource='<%# dlCalls.DataSource ?? new object[0] %>' OnItemDataBound="CheckDLCall">
        <ItemTemplate>
            <div class="row">
                <a href='callauditdetails.aspx?callid=<%# Eval("CallID") %>'>#<%# Eval("CallID") %></a> <img id="imgEmail" runat="server" alt="" src="images/blank.png" />
                <%# Server.HtmlEncode(Convert.ToString(Eval("Subject"))) %> <%# Eval("CallStatusTitle") %> <%# Eval("QueueName") %>
                <%# Eval("DueDate") %> <asp:Label ID="DueDateAlert" runat="server" CssClass="overdue" />
                <a href='call_manage.aspx?callid=<%# Eval("CallID") %>'>Manage</a>
            </div>
        </ItemTemplate>
    </asp:DataList>
</div>
<asp:Literal ID="ltSysMsg" runat="server" />
