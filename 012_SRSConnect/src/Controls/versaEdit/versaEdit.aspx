<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.versaEdit" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Editor</title>
<script type="text/javascript">
function cmdExec(command, value) { document.execCommand(command, false, value || null); }
function cmdOpen(page) { window.open(page, "versaEditDialog", "width=420,height=360"); }
function cmdInsertHTML(html) { cmdExec("insertHTML", html); }
function cmdInsertTag(list) { if (list.value != "") cmdInsertHTML(list.value); list.selectedIndex = 0; }
function cmdSave() {
    document.getElementById("edittxt").value = document.getElementById("divEditor").innerHTML;
    if (window.opener && window.opener.document.getElementById(document.getElementById("dfield").value))
        window.opener.document.getElementById(document.getElementById("dfield").value).value = document.getElementById("edittxt").value;
    window.close();
}
</script>
</head>
<body>
<form id="form1" runat="server">
    <asp:PlaceHolder ID="plc1" runat="server" />
    <select id="lstVersaSRSTags" runat="server" onchange="cmdInsertTag(this);"></select>
    <input type="hidden" id="dfield" name="dfield" value="<%# Server.HtmlEncode(strDataField) %>" />
    <input type="hidden" id="edittxt" name="edittxt" value="" />
    <div id="divEditor" contenteditable="true" style="border: 1px solid #999; min-height: 200px;"><%# strDataValue %></div>
    <input type="button" value="OK" onclick="cmdSave();" />
</form>
</body>
</html>
