<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.sa.chgPwd" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00044") %></title></head>
<body>
<form id="Form1" method="post" runat="server">
<h3><%# mRm.GetString("00044") %></h3>
<p><asp:Label id="lbl" runat="server" /></p>
<p><asp:Label id="lblCannotchgPwd" runat="server" /></p>
<table id="t" runat="server">
<tr><td>Old password</td><td><asp:TextBox id="txtOldPwd" runat="server" TextMode="Password" /></td></tr>
<tr><td>New password</td><td><asp:TextBox id="txtNewPwd" runat="server" TextMode="Password" /></td></tr>
<tr><td>Confirm new password</td><td><asp:TextBox id="txtNewPwd1" runat="server" TextMode="Password" /></td></tr>
<tr><td></td><td><input id="btnOk" type="submit" runat="server" value="OK" /></td></tr>
</table>
<p><asp:Label id="lblStatus" runat="server" /></p>
</form>
</body>
</html>
