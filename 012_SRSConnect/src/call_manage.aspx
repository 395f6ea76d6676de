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
    <select id="lstQueue" runat="server"></select>
    <select id="lstSkillGroup" runat="server"></select>
    <select id="lstUser" runat="server"></select>
    <select id="lstUrgency" runat="server"></select>
    <select id="lstRisk" runat="server"></select>
    <select id="lstPriority" runat="server"></select>
    <select id="lstKey1" runat="server"></select>
    <select id="lstKey2" runat="server"></select>
    <select id="lstKey3" runat="server"></select>
    <input type="text" id="txtDueDate" runat="server" />
    <asp:CheckBox ID="cboxNotify1" runat="server" />
</form>
</body>
</html>
