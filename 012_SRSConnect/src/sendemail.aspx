<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.sendemail" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Send</title></head>
<body>
<form id="editor" runat="server" onsubmit="var m = document.getElementById('txtMessage'); if (m) document.getElementById('txtHTMLDocument').value = m.value;">
    <asp:Literal ID="Literaltitle" runat="server" />
    <input type="hidden" id="hdnCallTemplateID" runat="server" />
    <input type="hidden" id="hdnAssetID" runat="server" />
    <input type="hidden" id="hdnRecordID" runat="server" />
    <input type="hidden" id="hdnRecordTypeID" runat="server" />
    <input type="hidden" id="updateguid" runat="server" />
    <input type="hidden" id="hdnGeoLocation" runat="server" />
    <input type="hidden" id="authtoken" runat="server" />
    <div id="divButtonSend" runat="server"></div>
    <div id="divAttachment" runat="server"></div>
    <div id="divAttachmentSpacer" runat="server"></div>
    <asp:TextBox ID="txtFrom" runat="server" />
    <asp:TextBox ID="txtTo" runat="server" />
    <asp:TextBox ID="txtSubject" runat="server" />
    <input type="hidden" id="txtHTMLDocument" runat="server" />
    <iframe id="VersaEditFrame" runat="server" style="display:none"></iframe>
    <textarea id="txtMessage" rows="10" cols="80"></textarea>
    <img id="imgAttachment" runat="server" alt="" />
    <img id="imgAttachmentSpacer" runat="server" alt="" />
    <input type="submit" id="btnSubmit" runat="server" value="Send" />
    <asp:Button ID="btnUpdate" runat="server" Text="Update" />
    <asp:Literal ID="ltContactModule" runat="server" />
    <asp:Literal ID="HDUserID" runat="server" />
    <img id="imgCal1" runat="server" alt="" />
    <table><tr id="trRequestors" runat="server"><td></td></tr></table>
    <table><tr id="trTemplateName" runat="server"><td></td></tr></table>
    <table><tr><td id="tdSpacer1" runat="server"></td></tr></table>
    <table><tr><td id="tdButtonSend" runat="server"></td></tr></table>
</form>
</body>
</html>
