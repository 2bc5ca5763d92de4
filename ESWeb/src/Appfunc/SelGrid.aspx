<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.SelGrid" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00017") %></title></head>
<body>
<form id="Form1" method="post" runat="server">
<asp:ListBox id="lstUsers" runat="server" SelectionMode="Multiple" Rows="15" ondblclick="parent.addSelected()" />
</form>
</body>
</html>
