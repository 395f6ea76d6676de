<%@ Page Language="C#" AutoEventWireup="false" Inherits="quasaTor.kbview" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title></title></head>
<body>
<form id="Form1" runat="server">
    <h1><%# oKnowledgeBase.ArticleNum %> <%# oKnowledgeBase.ArticleTitle %></h1>
    <p><%# oKnowledgeBase.ArticleDate %> <%# oKnowledgeBase.ArticleUpdate %></p>
    <h3>Applies to</h3>
    <ul><asp:Literal ID="ltAppliesTo" runat="server" /></ul>
    <div id="divSection1" runat="server"><%# oKnowledgeBase.Section1 %></div>
    <div id="divSection2" runat="server"><%# oKnowledgeBase.Section2 %></div>
    <div id="divSection3" runat="server"><%# oKnowledgeBase.Section3 %></div>
    <div id="divSection4" runat="server"><%# oKnowledgeBase.Section4 %></div>
    <div id="divSection5" runat="server"><%# oKnowledgeBase.Section5 %></div>
    <div id="divSection6" runat="server"><%# oKnowledgeBase.Section6 %></div>
    <div id="divSection7" runat="server"><%# oKnowledgeBase.Section7 %></div>
    <div id="divAdditionalResources" runat="server">
        <h3>Additional resources</h3>
        <asp:Repeater ID="repAdditionalResources" runat="server">
            <ItemTemplate><div><a href='kbview.aspx?kbaid=<%# Eval("RecordID") %>'><%# Eval("ArticleTitle") %></a></div></ItemTemplate>
        </asp:Repeater>
    </div>
    <div id="divAttachments" runat="server">
        <h3>Attachments</h3>
        <asp:GridView ID="gvAttachments" runat="server" AutoGenerateColumns="false" ShowHeader="false" OnRowDataBound="CheckAttachment">
            <Columns>
                <asp:TemplateField><ItemTemplate>
                    <img id="imgAttach" runat="server" alt="" />
                    <a href='kbgetattachment.aspx?articleid=<%# Eval("ArticleID") %>&amp;seqnum=<%# Eval("SeqNum") %>&amp;siteid=<%# Eval("SiteID") %>'><%# Eval("FileName") %></a> (<%# Eval("FileSize") %> bytes)
                </ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
    </div>
    <div id="divVote" runat="server">
        Was this article helpful?
        <input type="hidden" id="kbaid" runat="server" />
        <input type="radio" name="vote" id="rbRadio1" runat="server" /> Yes
        <input type="radio" name="vote" id="rbRadio2" runat="server" /> No
        <input type="radio" name="vote" id="rbRadio3" runat="server" /> Somewhat
        <input type="submit" value="Vote" />
    </div>
    <div id="divVoteComplete" runat="server">Thank you for your feedback.</div>
    <p><%# ProvidedBy %> <%# PoweredBy %></p>
</form>
</body>
</html>
