<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.call_manage" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="editor" runat="server">
    <asp:Literal ID="ltrRecordTitle" runat="server" />
    <input type="hidden" id="hdnRecordLogDate" runat="server" />
    <input type="hidden" id="hdnUpdate" runat="server" />
    <input type="hidden" id="hdnSave" runat="server" />
    <input type="hidden" id="hdnCallID" runat="server" />
    <input type="hidden" id="hdnCompanyIDGUID" runat="server" />
    <input type="hidden" id="hdnContactIDGUID" runat="server" />
    <input type="hidden" id="hdnCompanyName" runat="server" />
    <input type="hidden" id="hdnJobTitle" runat="server" />
    <input type="hidden" id="hdnFirstName" runat="server" />
    <input type="hidden" id="hdnLastName" runat="server" />
    <input type="hidden" id="hdnEmail" runat="server" />
    <input type="hidden" id="hdnPhone" runat="server" />
    <input type="hidden" id="hdnDivision" runat="server" />
    <input type="hidden" id="hdnDepartment" runat="server" />
    <input type="hidden" id="hdnLocation" runat="server" />
    <input type="hidden" id="hdnComputer" runat="server" />
    <input type="hidden" id="hdnUsername" runat="server" />
    <input type="hidden" id="hdnGeoLocation" runat="server" />
    <div id="divButtonSave" runat="server"></div>
    <asp:TextBox ID="txtRequestor" runat="server" />
    <asp:TextBox ID="txtSubject" runat="server" />
    <input type="hidden" id="txtDetails" runat="server" />
    <iframe id="VersaEditFrame" runat="server"></iframe>
    <select id="lstQueue" runat="server" DataTextField="Text" DataValueField="Value" DataSource='<%# ((Func<object>)(() => { var items = new System.Collections.ArrayList(lstQueue.Items); var selected = lstQueue.SelectedIndex; lstQueue.PreRender += (o, a) => { if (selected >= 0 && selected < lstQueue.Items.Count) lstQueue.SelectedIndex = selected; }; return items; }))() %>'></select>
    <select id="lstSkillGroup" runat="server" DataTextField="Text" DataValueField="Value" DataSource='<%# ((Func<object>)(() => { var items = new System.Collections.ArrayList(lstSkillGroup.Items); var selected = lstSkillGroup.SelectedIndex; lstSkillGroup.PreRender += (o, a) => { if (selected >= 0 && selected < lstSkillGroup.Items.Count) lstSkillGroup.SelectedIndex = selected; }; return items; }))() %>'></select>
    <select id="lstUser" runat="server" DataTextField="Text" DataValueField="Value" DataSource='<%# ((Func<object>)(() => { var items = new System.Collections.ArrayList(lstUser.Items); var selected = lstUser.SelectedIndex; lstUser.PreRender += (o, a) => { if (selected >= 0 && selected < lstUser.Items.Count) lstUser.SelectedIndex = selected; }; return items; }))() %>'></select>
    <select id="lstUrgency" runat="server" DataTextField="Text" DataValueField="Value" DataSource='<%# ((Func<object>)(() => { var items = new System.Collections.ArrayList(lstUrgency.Items); var selected = lstUrgency.SelectedIndex; lstUrgency.PreRender += (o, a) => { if (selected >= 0 && selected < lstUrgency.Items.Count) lstUrgency.SelectedIndex = selected; }; return items; }))() %>'></select>
    <select id="lstRisk" runat="server" DataTextField="Text" DataValueField="Value" DataSource='<%# ((Func<object>)(() => { var items = new System.Collections.ArrayList(lstRisk.Items); var selected = lstRisk.SelectedIndex; lstRisk.PreRender += (o, a) => { if (selected >= 0 && selected < lstRisk.Items.Count) lstRisk.SelectedIndex = selected; }; return items; }))() %>'></select>
    <select id="lstPriority" runat="server" DataTextField="Text" DataValueField="Value" DataSource='<%# ((Func<object>)(() => { var items = new System.Collections.ArrayList(lstPriority.Items); var selected = lstPriority.SelectedIndex; lstPriority.PreRender += (o, a) => { if (selected >= 0 && selected < lstPriority.Items.Count) lstPriority.SelectedIndex = selected; }; return items; }))() %>'></select>
    <select id="lstKey1" runat="server" DataTextField="Text" DataValueField="Value" DataSource='<%# ((Func<object>)(() => { var items = new System.Collections.ArrayList(lstKey1.Items); var selected = lstKey1.SelectedIndex; lstKey1.PreRender += (o, a) => { if (selected >= 0 && selected < lstKey1.Items.Count) lstKey1.SelectedIndex = selected; }; return items; }))() %>'></select>
    <select id="lstKey2" runat="server" DataTextField="Text" DataValueField="Value" DataSource='<%# ((Func<object>)(() => { var items = new System.Collections.ArrayList(lstKey2.Items); var selected = lstKey2.SelectedIndex; lstKey2.PreRender += (o, a) => { if (selected >= 0 && selected < lstKey2.Items.Count) lstKey2.SelectedIndex = selected; }; return items; }))() %>'></select>
    <select id="lstKey3" runat="server" DataTextField="Text" DataValueField="Value" DataSource='<%# ((Func<object>)(() => { var items = new System.Collections.ArrayList(lstKey3.Items); var selected = lstKey3.SelectedIndex; lstKey3.PreRender += (o, a) => { if (selected >= 0 && selected < lstKey3.Items.Count) lstKey3.SelectedIndex = selected; }; return items; }))() %>'></select>
    <input type="text" id="txtDueDate" runat="server" />
    <asp:CheckBox ID="cboxNotify1" runat="server" />
</form>
</body>
</html>
