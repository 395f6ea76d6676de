<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.PortalMain" %>
<%@ Register TagPrefix="uc" TagName="Home" Src="~/Home.ascx" %>
<%@ Register TagPrefix="uc" TagName="KnowledgeBaseSearchControl" Src="~/KnowledgeBaseSearchControl.ascx" %>
<%@ Register TagPrefix="uc" TagName="Login" Src="~/Login.ascx" %>
<%@ Register TagPrefix="uc" TagName="MyApprovals" Src="~/MyApprovals.ascx" %>
<%@ Register TagPrefix="uc" TagName="MyAssets" Src="~/MyAssets.ascx" %>
<%@ Register TagPrefix="uc" TagName="MyCalendar" Src="~/MyCalendar.ascx" %>
<%@ Register TagPrefix="uc" TagName="MyCalls" Src="~/MyCalls.ascx" %>
<%@ Register TagPrefix="uc" TagName="MyDocuments" Src="~/MyDocuments.ascx" %>
<%@ Register TagPrefix="uc" TagName="MyForms" Src="~/MyForms.ascx" %>
<%@ Register TagPrefix="uc" TagName="MyRequests" Src="~/MyRequests.ascx" %>
<%@ Register TagPrefix="uc" TagName="MyTasks" Src="~/MyTasks.ascx" %>
<%@ Register TagPrefix="uc" TagName="ServiceCatalogue" Src="~/ServiceCatalogue.ascx" %>
<%@ Register TagPrefix="uc" TagName="SignUp" Src="~/SignUp.ascx" %>
<%@ Register TagPrefix="uc" TagName="ixvadorPortalNavbarMenu" Src="~/Controls/ixvadorPortalNavbarMenu.ascx" %>
<%@ Register TagPrefix="uc" TagName="versaBoardControl" Src="~/versaBoardControl.ascx" %>
<%@ Register TagPrefix="uc" TagName="versaPortalMenu" Src="~/versaPortalMenu.ascx" %>
<%@ Register TagPrefix="uc" TagName="versaPortalTools" Src="~/versaPortalTools.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Self-service portal</title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="hdnClientFirstName" runat="server" />
    <input type="hidden" id="hdnClientLastName" runat="server" />
    <input type="hidden" id="hdnClientEmail" runat="server" />
    <input type="hidden" id="hdnSetTimezone" runat="server" />
    <input type="hidden" id="hdnLanguageChange" runat="server" />
    <asp:Image ID="imgCompanyLogo" runat="server" />
    <uc:ixvadorPortalNavbarMenu ID="versaPortalNavbarMenu1" runat="server" />
    <uc:versaPortalMenu ID="versaPortalMenu1" runat="server" />
    <asp:Literal ID="ltrPageHeading" runat="server" />
    <div id="divSystemMessage" runat="server"><asp:Image ID="imgSystemMessage" runat="server" /> <asp:Label ID="lblSystemMessage" runat="server" /></div>
        <input type="text" id="txtQSearch" runat="server" />
    <select onchange="document.getElementById('hdnLanguageChange').value=this.value; document.getElementById('form1').submit();">
        <option value="">Language</option><option value="1">English</option><option value="2">Fran&ccedil;ais</option><option value="3">Deutsch</option>
        <option value="4">Italiano</option><option value="5">Espa&ntilde;ol</option><option value="6">&#31616;&#20307;&#20013;&#25991;</option><option value="7">&#32321;&#39636;&#20013;&#25991;</option>
    </select>
    <uc:Login ID="Login1" runat="server" />
    <uc:SignUp ID="SignUp1" runat="server" />
    <uc:Home ID="Home1" runat="server" />
    <uc:ServiceCatalogue ID="ServiceCatalogue1" runat="server" />
    <uc:MyRequests ID="MyRequests1" runat="server" />
    <uc:MyTasks ID="MyTasks1" runat="server" />
    <uc:MyApprovals ID="MyApprovals1" runat="server" />
    <uc:KnowledgeBaseSearchControl ID="MyKnowledgeBase1" runat="server" />
    <uc:MyDocuments ID="MyDocuments1" runat="server" />
    <uc:MyForms ID="MyForms1" runat="server" />
    <uc:MyAssets ID="MyAssets1" runat="server" />
    <uc:versaBoardControl ID="MyDashboard1" runat="server" />
    <uc:MyCalls ID="MyCalls1" runat="server" />
    <uc:MyCalendar ID="MyCalendar1" runat="server" />
    <div id="sidebar" runat="server"><uc:versaPortalTools ID="versaPortalTools1" runat="server" /><div id="toolmodule3" runat="server"></div></div>
</form>
</body>
</html>
