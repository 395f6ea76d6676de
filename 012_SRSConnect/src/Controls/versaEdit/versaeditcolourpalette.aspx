<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.versaeditcolourpalette" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Colour</title>
<script type="text/javascript">
function cmdColour(colour) {
    if (window.opener) window.opener.cmdExec(document.getElementById("hdnMode").value == "2" ? "backColor" : "foreColor", colour);
    window.close();
}
</script>
</head>
<body>
<form id="colour1" runat="server">
    <input type="hidden" id="hdnMode" runat="server" />
    <table><tr>
        <td style="background:#000000;width:20px;height:20px" onclick="cmdColour('#000000')"></td>
        <td style="background:#ff0000;width:20px;height:20px" onclick="cmdColour('#ff0000')"></td>
        <td style="background:#00aa00;width:20px;height:20px" onclick="cmdColour('#00aa00')"></td>
        <td style="background:#0000ff;width:20px;height:20px" onclick="cmdColour('#0000ff')"></td>
        <td style="background:#ffff00;width:20px;height:20px" onclick="cmdColour('#ffff00')"></td>
        <td style="background:#ffffff;width:20px;height:20px;border:1px solid #999" onclick="cmdColour('#ffffff')"></td>
    </tr></table>
</form>
</body>
</html>
