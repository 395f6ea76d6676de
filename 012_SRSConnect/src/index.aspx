<%@ Page Language="C#" %>
<!DOCTYPE html>
<html>
<head>
<title>Self-service portal</title>
<!-- The application's default document: Mono's FormsAuthentication.RedirectFromLoginPage sends signed-in users here. -->
<meta http-equiv="refresh" content="0; url=portalmain.aspx" />
</head>
<body><a href="portalmain.aspx">Self-service portal</a></body>
</html>
