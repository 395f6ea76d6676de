<%@ Control Language="C#" AutoEventWireup="false" Inherits="obsaTix.CustomControl" %>
<table id="tblCustomControl" runat="server" cellspacing="2" cellpadding="2" border="0"></table>
