<%@ Page Language="C#" %>
<!DOCTYPE html>
<html>
<head><title>Knowledge Base</title></head>
<body>
<p>This article is not available.</p>
</body>
</html>
