<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.selectReplacer" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00321") %></title></head>
<body>
<form id="Form1" method="post" runat="server">
<h3><%# mRm.GetString("00321") %></h3>
<asp:DropDownList id="cboReplacer" runat="server" AutoPostBack="true">
<asp:ListItem Value="" Text="" />
</asp:DropDownList>
</form>
</body>
</html>
