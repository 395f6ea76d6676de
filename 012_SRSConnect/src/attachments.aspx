<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.attachments" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body id="pgBody" runat="server">
<form id="Form1" runat="server">
    <input type="hidden" id="hdnPageMode" runat="server" />
    <input type="hidden" id="hdnDelFilename" runat="server" />
    <input type="hidden" name="recordid" value="<%# RecordID %>" />
    <input type="hidden" name="recordtypeid" value="<%# RecordTypeID %>" />
    <input type="hidden" name="updateguid" value="<%# UpdateGUID %>" />
    <asp:DataGrid ID="dgAttachments" runat="server" />
    <asp:Literal ID="ltAttachmentList" runat="server" />
</form>
</body>
</html>
