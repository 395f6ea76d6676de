<%@ Page Language="C#" AutoEventWireup="false" Inherits="obsaTix.TestForm" %>
<!DOCTYPE html>
<html>
<head>
    <title>Custom tabs</title>
    <style type="text/css">
        .taboff { cursor: pointer; padding: 2px 8px; border: 1px solid #999; background: #eee; }
        .tabon { cursor: pointer; padding: 2px 8px; border: 1px solid #999; background: #fff; font-weight: bold; }
    </style>
    <script type="text/javascript">
        // Shows layer N and marks tab N; the other layers are hidden.
        function CmdOnTabChange(n) {
            for (var i = 1; document.getElementById('layer' + i); i++) {
                document.getElementById('layer' + i).style.display = (i == n) ? '' : 'none';
                document.getElementById('tabs' + i).className = (i == n) ? 'tabon' : 'taboff';
            }
        }
        // Asks for a date (with a time when withTime is 1) for a date field.
        function CmdOpenCalendar(ctl, id, withTime) {
            var v = prompt(withTime == 1 ? 'Date and time (yyyy/MM/dd HH:mm)' : 'Date (yyyy/MM/dd)', ctl.value);
            if (v != null) ctl.value = v;
        }
        // Lets only digits through a numeric field.
        function Check_Nums2() {
            var e = window.event;
            var k = e ? (e.which || e.keyCode) : 0;
            return k < 32 || (k >= 48 && k <= 57);
        }
    </script>
</head>
<body onload="CmdOnTabChange(1);">
    <form id="form1" runat="server">
        <input type="hidden" id="hdnContactID" runat="server" />
        <input type="hidden" id="hdnOrganizationID" runat="server" />
        <table id="tblTopTabs" runat="server" cellspacing="0" cellpadding="0" border="0" width="100%"></table>
        <div id="ContentsLayer1" runat="server"></div>
        <input type="submit" value="Save" />
    </form>
</body>
</html>
