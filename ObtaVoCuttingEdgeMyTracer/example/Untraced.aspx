<%@ Page Language="C#" Trace="false" %>
<html>
<body>
<p>No trace here.</p>
</body>
</html>
