<%@ Page Language="C#" AutoEventWireup="false" Inherits="versaCaptcha.CaptchaExample" %>
<%@ Register TagPrefix="uc" TagName="Captcha" Src="~/Captcha.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Captcha example</title></head>
<body>
<form id="form1" runat="server">
    <uc:Captcha ID="Captcha1" runat="server" CaptchaLength="5" />
    <p>Type the characters shown: <asp:TextBox ID="txtAnswer" runat="server" /> <asp:Button ID="btnCheck" runat="server" Text="Check" OnClientClick="document.getElementById('hdnCaptchaAction').value='';" /></p>
    <asp:Label ID="lblCaptchaMessage" runat="server" />
</form>
</body>
</html>
