<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.LicenseRestriction" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Licence restriction</title></head>
<body>
<form id="Form1" runat="server">
    <h1>Licence restriction</h1>
    <p>The number of portals in use exceeds the number that the licence allows.</p>
</form>
</body>
</html>
