<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.MyApprovals" %>
<input type="hidden" id="hdnMaxPages" runat="server" />
<input type="hidden" id="hdnOrderByID" runat="server" />
<input type="hidden" id="hdnDir" runat="server" />
<div id="divMyApprovals" runat="server">
    <div id="divStatus" runat="server">Status <asp:DropDownList ID="lstStatus" runat="server" AutoPostBack="true" /></div>
    <div>
        <asp:Button ID="btnBack" runat="server" Text="&lt;" />
        <input type="text" id="txtPageNum" runat="server" size="3" />
        <asp:Button ID="btnForward" runat="server" Text="&gt;" />
        <span id="divPageCount" runat="server">Page <asp:Label ID="lblPageNum" runat="server" /> of <asp:Label ID="lblNumPages" runat="server" /> (<asp:Label ID="lblNumRecords" runat="server" /> records)</span>
    </div>
    <asp:DataList ID="dlApprovals" runat="server" DataSource='<%# dlApprovals.DataSource ?? new object[0] %>' OnItemDataBound="CheckDLApproval">
        <ItemTemplate>
            <div class="row">
                <a href='ApprovalReadingPane.aspx?changerequestid=<%# Eval("ChangeRequestID") %>&amp;approvallogid=<%# Eval("ApprovalLogID") %>'>#<%# Eval("ChangeRequestID") %></a>
                <%# Server.HtmlEncode(Convert.ToString(Eval("Subject"))) %> <%# Eval("ApprovalStatus") %>
                <%# Eval("PolicyDecisionDueDate") %> <asp:Label ID="DueDateAlert" runat="server" CssClass="overdue" />
            </div>
        </ItemTemplate>
    </asp:DataList>
</div>
<asp:Literal ID="ltSysMsg" runat="server" />
