<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.MyTasks" %>
<input type="hidden" id="txtEmailClient" runat="server" />
<input type="hidden" id="txtEmailClientTo" runat="server" />
<input type="hidden" id="txtEmailClientSubject" runat="server" />
<input type="hidden" id="hdnMaxPages" runat="server" />
<input type="hidden" id="hdnOrderByID" runat="server" />
<input type="hidden" id="hdnDir" runat="server" />
<div id="divMyTasks" runat="server">
    <div id="divStatus" runat="server">Status <asp:DropDownList ID="lstStatus" runat="server" AutoPostBack="true" /></div>
    <div>
        <asp:Button ID="btnBack" runat="server" Text="&lt;" />
        <input type="text" id="txtPageNum" runat="server" size="3" />
        <asp:Button ID="btnForward" runat="server" Text="&gt;" />
        <span id="divPageCount" runat="server">Page <asp:Label ID="lblPageNum" runat="server" /> of <asp:Label ID="lblNumPages" runat="server" /> (<asp:Label ID="lblNumRecords" runat="server" /> records)</span>
        <asp:Literal ID="Literal9" runat="server" Text="Go to my task" /> <input type="text" id="txtTaskID" runat="server" size="6" />
        <asp:Button ID="btnGoto" runat="server" Text="Go" OnClientClick="window.location='Taskupdate.aspx?taskid=' + document.getElementById('MyTasks1_txtTaskID').value; return false;" />
    </div>
    <asp:DataList ID="dlTasks" runat="server" DataSource='<%# dlTasks.DataSource ?? new object[0] %>' OnItemDataBound="CheckDLTask">
        <ItemTemplate>
            <div class="row">
                <a href='Taskupdate.aspx?taskid=<%# Eval("TaskID") %>'>#<%# Eval("TaskID") %></a>
                <%# Server.HtmlEncode(Convert.ToString(Eval("ActionTitle"))) %> <%# Eval("ActionStatus") %>
                <%# Eval("ActionDueDate") %> <asp:Label ID="DueDateAlert" runat="server" CssClass="overdue" />
            </div>
        </ItemTemplate>
    </asp:DataList>
</div>
<asp:Literal ID="ltSysMsg" runat="server" />
