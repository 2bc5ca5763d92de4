<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.ProcStateMain" %>
<!DOCTYPE html>
<html>
<head><title>Progress</title></head>
<body>
<form id="Form1" method="post" runat="server">
<asp:DataGrid id="dbGrid1" runat="server" AutoGenerateColumns="False">
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:Label id="Label1" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "taskName") %>'></asp:Label></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="todo"></asp:BoundColumn>
<asp:TemplateColumn><ItemTemplate><asp:Label id="Label3" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "sendTime", "{0:g}") %>'></asp:Label></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="state"></asp:BoundColumn>
<asp:BoundColumn DataField="comByName"></asp:BoundColumn>
<asp:TemplateColumn><ItemTemplate><asp:Label id="Label6" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "comTime", "{0:g}") %>'></asp:Label></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="desc"></asp:BoundColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
