<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.TaskUpdate" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="hdnReadOnly" runat="server" />
    <input type="hidden" id="hdnTaskID" runat="server" />
    <input type="hidden" id="hdnGeoLocation" runat="server" />
    <input type="hidden" id="authtoken" runat="server" />
    <div id="spanReadOnly" runat="server"></div>
    <div id="spanWorkflowTask" runat="server"></div>
    <asp:Panel ID="pnlPanel1" runat="server" />
    <asp:ListBox ID="lstStatus" runat="server" />
    <asp:ListBox ID="lstPercentComplete" runat="server" />
    <asp:ListBox ID="lstRisk" runat="server" />
    <textarea id="txtNotes" runat="server"></textarea>
    <textarea id="txtResolution" runat="server"></textarea>
    <textarea id="txtReasonForRejection" runat="server"></textarea>
    <asp:Button ID="btnCancel" runat="server" Text="btnCancel" />
    <asp:Button ID="btnOK" runat="server" Text="btnOK" />
    <asp:Panel ID="pnlPanel2" runat="server" />
    <asp:Label ID="lblSysMessage" runat="server" />
</form>
</body>
</html>
