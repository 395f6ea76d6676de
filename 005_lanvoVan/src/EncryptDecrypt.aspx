<%@ Page AutoEventWireup="false" Inherits="lanvoVan.EncryptDecrypt" %>
<!DOCTYPE html>
<html>
<head>
    <title>Encrypt / Decrypt</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:TextBox ID="txtInput" runat="server" TextMode="MultiLine" Columns="80" Rows="4" />
        <asp:Button ID="btnEncrypt" runat="server" Text="Encrypt" />
        <asp:Button ID="btnDecrypt" runat="server" Text="Decrypt" />
    </form>
</body>
</html>
