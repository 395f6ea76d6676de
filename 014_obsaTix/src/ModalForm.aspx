<%@ Page Language="C#" AutoEventWireup="false" Inherits="obsaTix.ModalForm" %>
<!DOCTYPE html>
<html>
<head><title><%# strPageTitle %></title></head>
<body style="margin:0">
    <form id="Form1" runat="server">
        <iframe src="<%# strFormURL %>" width="<%# strWindowWidth %>" height="<%# strWindowHeight %>" frameborder="0"></iframe>
    </form>
</body>
</html>
