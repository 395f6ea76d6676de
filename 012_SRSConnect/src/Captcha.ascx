<%@ Control Language="C#" AutoEventWireup="false" Inherits="versaCaptcha.Captcha" %>
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<script type="text/javascript">
function cmdResetAction() { document.getElementById("hdnCaptchaAction").value = ""; }
function cmdSpeakIt(text) { if (window.speechSynthesis) window.speechSynthesis.speak(new SpeechSynthesisUtterance(text)); }
</script>
<input type="hidden" id="hdnCaptchaAction" name="hdnCaptchaAction" value="" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
    <asp:Image ID="imgCaptcha" runat="server" AlternateText="captcha" />
    <asp:ImageButton ID="imgRefresh" runat="server" ImageUrl="images/refresh.png" AlternateText="Refresh" OnClientClick="document.getElementById('hdnCaptchaAction').value='Refresh';" />
</ContentTemplate></asp:UpdatePanel>
<asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate>
    <asp:ImageButton ID="imgListen" runat="server" ImageUrl="images/listen.png" AlternateText="Listen" OnClientClick="document.getElementById('hdnCaptchaAction').value='Listen';" />
</ContentTemplate></asp:UpdatePanel>
