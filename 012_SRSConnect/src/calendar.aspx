<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.calendar" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Calendar</title>
<script type="text/javascript">
var calField = "<asp:Literal ID="Literal1" runat="server" />", calCurrent = "<asp:Literal ID="Literal10" runat="server" />";
var calDay = <asp:Literal ID="Literal3" runat="server" />, calMonth = <asp:Literal ID="Literal4" runat="server" />, calYear = <asp:Literal ID="Literal5" runat="server" />;
var todayDay = <asp:Literal ID="Literal11" runat="server" />, todayMonth = <asp:Literal ID="Literal12" runat="server" />, todayYear = <asp:Literal ID="Literal13" runat="server" />;
var calHour = <asp:Literal ID="Literal6" runat="server" />, calMin = <asp:Literal ID="Literal7" runat="server" />, calAMPM = <asp:Literal ID="Literal8" runat="server" />, calMode = "<asp:Literal ID="Literal9" runat="server" />";
function cmdOK() {
    var parts = document.getElementById("txtDate").value.split("-");
    var value = parts[2] + "/" + parts[1] + "/" + parts[0];
    if (calMode != "1") {
        value += " " + document.getElementById("hours").value + ":" + document.getElementById("mins").value;
        var ampm = document.getElementById("time1"); if (ampm) value += " " + ampm.value;
    }
    if (window.opener && window.opener.document.getElementById(calField)) window.opener.document.getElementById(calField).value = value;
    window.close();
}
window.onload = function () {
    function two(n) { return (n < 10 ? "0" : "") + n; }
    document.getElementById("txtDate").value = calYear + "-" + two(calMonth) + "-" + two(calDay);
};
</script>
</head>
<body>
<form id="form1" runat="server">
    <input type="date" id="txtDate" />
    <asp:Panel ID="settime" runat="server">
        <select id="hours" runat="server"></select> : <select id="mins" runat="server"></select>
        <input type="hidden" id="hdnAMPM" runat="server" />
        <select id="time1" runat="server"><option value="AM">AM</option><option value="PM">PM</option></select>
    </asp:Panel>
    <asp:Literal ID="Literal2" runat="server" />
    <input type="button" value="OK" onclick="cmdOK();" />
</form>
</body>
</html>
