<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.MyRequests" %>
<input type="hidden" id="txtEmailClient" runat="server" />
<input type="hidden" id="txtEmailClientTo" runat="server" />
<input type="hidden" id="txtEmailClientSubject" runat="server" />
<input type="hidden" id="txtUnlockCallID" runat="server" />
<input type="hidden" id="hdnMaxPages" runat="server" />
<input type="hidden" id="hdnOrderByID" runat="server" />
<input type="hidden" id="hdnDir" runat="server" />
<div id="divMyRequests" runat="server">
    <div id="divStatus" runat="server">Status <asp:DropDownList ID="lstStatus" runat="server" AutoPostBack="true" /></div>
    <div>
        <asp:Button ID="btnBack" runat="server" Text="&lt;" />
        <input type="text" id="txtPageNum" runat="server" size="3" />
        <asp:Button ID="btnForward" runat="server" Text="&gt;" />
        <span id="divPageCount" runat="server">Page <asp:Label ID="lblPageNum" runat="server" /> of <asp:Label ID="lblNumPages" runat="server" /> (<asp:Label ID="lblNumRecords" runat="server" /> records)</span>
        <asp:Literal ID="Literal9" runat="server" Text="Go to my request" /> <input type="text" id="txtCallID" runat="server" size="6" />
        <asp:Button ID="btnGoto" runat="server" Text="Go" OnClientClick="window.location='CallReadingPane.aspx?callid=' + document.getElementById('MyRequests1_txtCallID').value; return false;" />
    </div>
    <asp:DataList ID="dlCalls" runat="server" DataSource='<%# dlCalls.DataSource ?? new object[0] %>' OnItemDataBound="CheckDLCall">
        <ItemTemplate>
            <div class="request">
                <a href='CallReadingPane.aspx?callid=<%# Eval("CallID") %>'>#<%# Eval("CallID") %></a>
                <%# Server.HtmlEncode(Convert.ToString(Eval("Subject"))) %>
                <%# Eval("DueDate") %> <asp:Label ID="DueDateAlert" runat="server" CssClass="overdue" />
                <div><%# SRSConnect.MyRequests.ShortText(Convert.ToString(Eval("Description")), 200) %></div>
            </div>
        </ItemTemplate>
    </asp:DataList>
</div>
<asp:Literal ID="ltSysMsg" runat="server" />
