<%@ Page Language="C#" Trace="true" %>
<html>
<body>
<form id="form1" runat="server">
<p>Hello, <%= Server.HtmlEncode(Request.QueryString["name"]) %></p>
<p>Type: <%= Server.HtmlEncode(Request.Form["type"]) %></p>
<input type="submit" value="Send" />
</form>
</body>
</html>