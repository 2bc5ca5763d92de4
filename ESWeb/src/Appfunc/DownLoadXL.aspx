<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.downLoadXL" %>
<!DOCTYPE html>
<html>
<head><title>Download</title></head>
<body>
<form id="Form1" method="post" runat="server">
<p><asp:Label id="l1" runat="server"></asp:Label></p>
</form>
</body>
</html>
