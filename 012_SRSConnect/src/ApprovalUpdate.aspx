<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.ApprovalUpdate" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="editor" runat="server">
    <input type="hidden" id="hdnChangeRequestID" runat="server" />
    <input type="hidden" id="hdnApprovalLogID" runat="server" />
    <input type="hidden" id="hdnApproverErrorCode" runat="server" />
    <input type="hidden" id="authtoken" runat="server" />
    <div id="divButtonSend" runat="server"><input type="submit" value="Send" /></div>
    <div id="divAttachment" runat="server"></div>
    <div id="divAttachmentSpacer" runat="server"></div>
    <select id="lstApprovalStatus" runat="server"></select>
    <asp:TextBox ID="txtSubject" runat="server" />
    <input type="hidden" id="txtHTMLDocument" runat="server" />
    <iframe id="VersaEditFrame" runat="server"></iframe>
</form>
</body>
</html>
