<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.versaeditcharmap" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Special character</title>
<script type="text/javascript">
function cmdSelectCell(cell, index) { if (window.opener) window.opener.cmdInsertHTML(cell.innerText); window.close(); }
</script>
</head>
<body>
<form id="Form1" runat="server">
    <asp:Literal ID="ltCharacterMap" runat="server" />
</form>
</body>
</html>
