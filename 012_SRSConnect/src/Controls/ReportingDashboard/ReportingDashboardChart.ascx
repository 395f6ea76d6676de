<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.ReportingDashboardChart" %>
    <input type="hidden" id="hdnClientChartData" runat="server" />
    <asp:Literal ID="ltSysMsg" runat="server" />
    <asp:PlaceHolder ID="plcReport1" runat="server" />
    <asp:PlaceHolder ID="plcReport2" runat="server" />
    <asp:Literal ID="ltDebug" runat="server" />
