<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.versaEditlink" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Link</title>
<script type="text/javascript">
function cmdInsertLink() { if (window.opener) window.opener.cmdExec("createLink", document.getElementById("txtURL").value); window.close(); }
</script>
</head>
<body>
<form id="Form1" runat="server">
    URL <input type="text" id="txtURL" value="http://" /> <input type="button" value="OK" onclick="cmdInsertLink();" />
</form>
</body>
</html>
