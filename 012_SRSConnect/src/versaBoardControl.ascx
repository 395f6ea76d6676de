<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.versaBoardControl" %>
<%@ Register TagPrefix="uc" TagName="versaBoardTools" Src="~/versaBoardTools.ascx" %>
    <div id="versaBoardContainer" runat="server"></div>
    <uc:versaBoardTools ID="versaBoardTools1" runat="server" />
    <select id="lstAvailableBoards" runat="server"></select>
    <div id="versaBoard" runat="server"></div>
