<%@ Page Language="C#" %>
<!DOCTYPE html>
<html>
<head><title>Close</title>
<script type="text/javascript">
try { window.opener.cmdRefresh(); } catch (err) { }
if (window.opener != null) { window.close(); }
</script>
</head>
<body>
<p>Done. You may close this window.</p>
</body>
</html>
