<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.SystemError" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>System error</title></head>
<body>
<form id="Form1" runat="server">
    <h1>A system error has occurred</h1>
    <%# SystemError %>
</form>
</body>
</html>
