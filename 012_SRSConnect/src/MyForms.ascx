<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.MyForms" %>
<script type="text/javascript">
function cmdRecordClick(row, formID, instanceID, formName) { }
function cmdRecordDblClick(row, formID, instanceID, formName) { window.location = "Controls/versaForms/viewform.aspx?formid=" + formID + "&instanceid=" + instanceID; }
</script>
<div id="gvHolder" runat="server">
    <asp:GridView ID="gvForms" runat="server" AutoGenerateColumns="false" OnRowDataBound="CheckForm">
        <Columns>
            <asp:BoundField DataField="FormName" HeaderText="Form" />
            <asp:TemplateField HeaderText="Last updated"><ItemTemplate><asp:Label ID="lastdate" runat="server" /></ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
</div>
<asp:Literal ID="ltSysMsg" runat="server" />
