<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.main.Login" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00020") %></title></head>
<body>
<form id="Form1" method="post" runat="server">
<h3><%# mRm.GetString("00020") %></h3>
<asp:Panel id="p" runat="server">
<table>
<tr><td><%# mRm.GetString("00017") %></td><td><asp:TextBox id="txtUid" runat="server" /></td></tr>
<tr><td>Password</td><td><asp:TextBox id="txtPwd" runat="server" TextMode="Password" /></td></tr>
<tr id="trDBServer" runat="server"><td>Server</td><td><asp:TextBox id="txtServerName" runat="server" /></td></tr>
<tr><td></td><td><asp:CheckBox id="chkDBName" runat="server" Text="Sample database" /></td></tr>
<tr><td></td><td><input type="checkbox" id="chkWorkByReplacer" name="chkWorkByReplacer" /><label for="chkWorkByReplacer">Work as a deputy</label></td></tr>
</table>
<p><asp:Button id="btnSubmit" runat="server" Text='<%# mRm.GetString("00020") %>' /></p>
</asp:Panel>
<p><asp:Label id="lblStatus" runat="server" ForeColor="Red" /></p>
</form>
</body>
</html>
