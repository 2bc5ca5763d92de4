<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.notice1" %>
<!DOCTYPE html>
<html>
<head><title>Notice</title></head>
<body>
<h3><asp:Label id="lblTitle" runat="server" /></h3>
<p><asp:Label id="lblTime" runat="server" /></p>
<p><asp:Label id="lblContent" runat="server" /></p>
</body>
</html>
