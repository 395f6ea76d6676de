<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.kbsearch" %>
<%@ Register TagPrefix="uc" TagName="KnowledgeBaseSearchControl" Src="~/KnowledgeBaseSearchControl.ascx" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title></title></head>
<body>
<form id="Form1" runat="server">
    <uc:KnowledgeBaseSearchControl ID="kb1" runat="server" />
</form>
</body>
</html>
