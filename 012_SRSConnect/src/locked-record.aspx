<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.locked_record" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="hdnRecordID" runat="server" />
    <input type="hidden" id="hdnRecordTypeID" runat="server" />
    <p>This record is locked by <%# Server.HtmlEncode(RecordLockedBy) %>.</p>
</form>
</body>
</html>
