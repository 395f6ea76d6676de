<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.MyDocuments" %>
<input type="hidden" id="hdnMaxPages" runat="server" />
<input type="hidden" id="hdnOrderByID" runat="server" />
<input type="hidden" id="hdnDir" runat="server" />
<div id="divMyDocuments" runat="server">
    <div>
        <asp:Button ID="btnBack" runat="server" Text="&lt;" />
        <input type="text" id="txtPageNum" runat="server" size="3" />
        <asp:Button ID="btnForward" runat="server" Text="&gt;" />
        <span id="divPageCount" runat="server">Page <asp:Label ID="lblPageNum" runat="server" /> of <asp:Label ID="lblNumPages" runat="server" /> (<asp:Label ID="lblNumRecords" runat="server" /> records)</span>
    </div>
    <asp:DataList ID="dlDocuments" runat="server" DataSource='<%# dlDocuments.DataSource ?? new object[0] %>' OnItemDataBound="CheckDLDocument">
        <ItemTemplate>
            <div class="row">
                <img id="imgDocument" runat="server" alt="" /> <a href='getMyDoc.aspx?documentid=<%# Eval("DocumentID") %>'><%# Server.HtmlEncode(Convert.ToString(Eval("Title"))) %></a>
                <asp:Label ID="lblDateEntered" runat="server" /> <asp:Label ID="lblLastUpdated" runat="server" />
            </div>
        </ItemTemplate>
    </asp:DataList>
</div>
<asp:Literal ID="ltSysMsg" runat="server" />
