<%@ Control Language="C#" AutoEventWireup="false" Inherits="quasaTor.KnowledgeBaseSearchControl" %>
<input type="hidden" id="hdnKBMode" runat="server" />
<input type="hidden" id="hdnPageNum" runat="server" />
<input type="hidden" id="hdnMaxPages" runat="server" />
<div class="kbsearch">
    <asp:TextBox ID="txtSearchFor" runat="server" />
    <select id="lstUsing" runat="server" DataValueField="Key" DataTextField="Value" DataSource='<%# new System.Collections.Generic.Dictionary<string,string> { { "1", "Any word" }, { "2", "All words" } } %>'><option value="1">Any word</option><option value="2">All words</option></select>
    <asp:DropDownList ID="lstCategory" runat="server" />
    <asp:Button ID="btnSearch" runat="server" Text="Search" />
</div>
<table><tr>
<td valign="top">
    <asp:DataGrid ID="dgCategories" runat="server" AutoGenerateColumns="false" ShowHeader="false" OnItemDataBound="CheckCategory">
        <Columns>
            <asp:TemplateColumn><ItemTemplate>
                <asp:LinkButton ID="LinkButton1" runat="server" CommandName="UpdateCategory" OnCommand="LinkButton_Command"><%# Eval("CategoryTitle") %></asp:LinkButton>
                <asp:HyperLink ID="lnkRSS" runat="server" Text="RSS" />
            </ItemTemplate></asp:TemplateColumn>
        </Columns>
    </asp:DataGrid>
</td>
<td valign="top">
    <span id="spanResultsHeader" runat="server"></span>
    <asp:DataGrid ID="dgSearchResults" runat="server" AutoGenerateColumns="false" ShowHeader="false" OnItemDataBound="CheckArticle">
        <Columns>
            <asp:TemplateColumn><ItemTemplate>
                <a href='kbview.aspx?kbaid=<%# Eval("ArticleID") %>'><%# Eval("ArticleNum") %> <%# Server.HtmlEncode(Convert.ToString(Eval("ArticleTitle"))) %></a>
                <span id="spLinks" runat="server"><a href='kbview.aspx?kbaid=<%# Eval("ArticleID") %>' target="_blank">Open</a></span>
            </ItemTemplate></asp:TemplateColumn>
        </Columns>
    </asp:DataGrid>
    <asp:Literal ID="ltSystemMsg" runat="server" />
    <span id="spanResultsFooter" runat="server">
        <span id="spanPrevious" runat="server"><asp:LinkButton ID="lnkPrevious" runat="server" Text="Previous" /></span>
        <span id="spanSpacer" runat="server"> | </span>
        <span id="spanNext" runat="server"><asp:LinkButton ID="lnkNext" runat="server" Text="Next" /></span>
    </span>
</td>
</tr></table>
