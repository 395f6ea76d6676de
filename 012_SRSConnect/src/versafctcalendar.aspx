<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.versafctcalendar" %>
<%@ Register TagPrefix="uc" TagName="TimeBoxes" Src="~/TimeBoxes.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Calendar</title>
<script type="text/javascript">
function update() {
    var value = "<%# strSelectedDate + " " + strSelectedTime %>";
    var field = document.getElementById("hdnUpdateField").value;
    if (window.opener && window.opener.document.getElementById(field)) { window.opener.document.getElementById(field).value = value; window.close(); }
    else document.getElementById("divSelected").innerHTML = value;
}
</script>
</head>
<body>
<form id="Form1" runat="server">
    <input type="hidden" id="hdnUpdateField" runat="server" />
    <input type="hidden" id="hdnDateMode" runat="server" />
    <asp:Calendar ID="Calendar1" runat="server" />
    <table><tr id="trTime" runat="server"><td><uc:TimeBoxes ID="TimeBox1" runat="server" /></td></tr></table>
    <div id="divSelected"></div>
    Today: <asp:Label ID="lblToday" runat="server" />
</form>
</body>
</html>
