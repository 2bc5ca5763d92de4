<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.frmSelectUserS" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="ESStubs" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00321") %></title></head>
<body>
<form id="Form1" method="post" runat="server">
<table><tr>
<td valign="top"><iewc:TreeView id="tvTreeView" runat="server" /></td>
<td valign="top">
<asp:DataGrid id="dbGrid1" runat="server" AutoGenerateColumns="True">
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:CheckBox id="chk_sel" runat="server" AutoPostBack="true" OnCheckedChanged="chk_click" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</td></tr></table>
<p><asp:TextBox id="tb_name" runat="server" Columns="50" />
<asp:Button id="bt_Save" runat="server" Text="Save" /><asp:Button id="Button2" runat="server" Text="Close" /></p>
</form>
</body>
</html>
