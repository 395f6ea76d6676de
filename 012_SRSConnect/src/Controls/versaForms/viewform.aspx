<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.ViewForm" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="Form1" runat="server">
    <input type="hidden" id="hdnFormID" runat="server" />
    <input type="hidden" id="hdnResponseID" runat="server" value="0" />
    <input type="hidden" id="hdnResponseGUID" runat="server" />
    <input type="hidden" id="hdnInstanceID" runat="server" />
    <table id="tblError" runat="server"></table>
    <asp:Literal ID="ltrErrorMessage" runat="server" />
    <table id="tblForm" runat="server"></table>
    <div id="divNotes" runat="server"></div>
    <input type="button" id="btnPrint" runat="server" value="btnPrint" />
    <input type="button" id="btnClose" runat="server" value="btnClose" />
    <input type="submit" id="btnSave" runat="server" value="Save" />
    <asp:Label ID="lblNotes" runat="server" />
</form>
</body>
</html>
