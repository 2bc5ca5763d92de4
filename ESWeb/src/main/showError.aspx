<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.main.showError" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00069") %></title></head>
<body>
<form id="Form1" method="post" runat="server">
<h3><asp:Label id="lblTitle" runat="server"><%# mRm.GetString("00069") %></asp:Label></h3>
<p><asp:Label id="Label1" runat="server"><%# mRm.GetString("00066") %></asp:Label>
<asp:Label id="lblNumber" runat="server"></asp:Label></p>
<p><asp:Label id="Label2" runat="server"><%# mRm.GetString("00067") %></asp:Label></p>
<p><asp:Label id="lblError" runat="server"></asp:Label></p>
<p><asp:Label id="lblDesc" runat="server"></asp:Label></p>
</form>
</body>
</html>
