<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.versaBoardControl" %>
<%@ Register TagPrefix="uc" TagName="versaBoardTools" Src="~/versaBoardTools.ascx" %>
    <div id="versaBoardContainer" runat="server"></div>
    <uc:versaBoardTools ID="versaBoardTools1" runat="server" />
    <select id="lstAvailableBoards" runat="server" DataTextField="Text" DataValueField="Value" DataSource='<%# ((Func<object>)(() => { var items = new System.Collections.ArrayList(lstAvailableBoards.Items); var selected = lstAvailableBoards.SelectedIndex; lstAvailableBoards.PreRender += (o, a) => { if (selected >= 0 && selected < lstAvailableBoards.Items.Count) lstAvailableBoards.SelectedIndex = selected; }; return items; }))() %>'></select>
    <div id="versaBoard" runat="server"></div>
