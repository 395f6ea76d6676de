<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.about" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>About</title></head>
<body>
<form id="Form1" runat="server">
    <h1><%# ProductTitle %></h1>
    <table>
        <tr><td>Product</td><td><%# Product %></td></tr>
        <tr><td>Description</td><td><%# Description %></td></tr>
        <tr><td>Version</td><td><%# Version %></td></tr>
        <tr><td>Company</td><td><%# Company %></td></tr>
        <tr><td>Copyright</td><td><%# Copyright %></td></tr>
        <tr><td>Assembly</td><td><%# AsmFQName %></td></tr>
    </table>
</form>
</body>
</html>
