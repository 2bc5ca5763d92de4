<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.Doing" %>
<!DOCTYPE html>
<html>
<head><title>Doing</title></head>
<body>
<form id="Form1" method="post" runat="server">
<h3><asp:Label id="lblTitle" runat="server">Doing</asp:Label></h3>
<input type="hidden" id="txtSortField" runat="server" />
<asp:DataGrid id="dbGrid" runat="server" AllowSorting="True" AutoGenerateColumns="False">
<Columns>
<asp:TemplateColumn Visible="False"><ItemTemplate><asp:Label id="lblWiId" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "id") %>'></asp:Label></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="no" Visible="False"></asp:BoundColumn>
<asp:BoundColumn DataField="rcId" Visible="False"></asp:BoundColumn>
<asp:ButtonColumn CommandName="undo"></asp:ButtonColumn>
<asp:BoundColumn DataField="taskName" SortExpression="taskName"></asp:BoundColumn>
<asp:BoundColumn DataField="sendBy" SortExpression="sendBy"></asp:BoundColumn>
<asp:BoundColumn DataField="sendTime" SortExpression="sendTime"></asp:BoundColumn>
<asp:BoundColumn DataField="description" SortExpression="description"></asp:BoundColumn>
<asp:BoundColumn DataField="completeTime" SortExpression="completeTime"></asp:BoundColumn>
</Columns>
</asp:DataGrid>
<p><asp:Label id="lblRecordNum" runat="server"></asp:Label> records, page
<asp:Label id="lblCurPage" runat="server"></asp:Label> of <asp:Label id="lblPageNum" runat="server"></asp:Label>
<asp:LinkButton id="btnFirst" runat="server" OnCommand="PageChange" CommandArgument="first">First</asp:LinkButton><asp:Label id="lblFirst" runat="server">First</asp:Label>
<asp:LinkButton id="btnPre" runat="server" OnCommand="PageChange" CommandArgument="pre">Previous</asp:LinkButton><asp:Label id="lblPre" runat="server">Previous</asp:Label>
<asp:LinkButton id="btnNext" runat="server" OnCommand="PageChange" CommandArgument="next">Next</asp:LinkButton><asp:Label id="lblNext" runat="server">Next</asp:Label>
<asp:LinkButton id="btnLast" runat="server" OnCommand="PageChange" CommandArgument="last">Last</asp:LinkButton><asp:Label id="lblLast" runat="server">Last</asp:Label>
<asp:TextBox id="txtCurPage" runat="server" Columns="3"></asp:TextBox><asp:Button id="btnGo" runat="server" Text="Go"></asp:Button></p>
</form>
</body>
</html>
