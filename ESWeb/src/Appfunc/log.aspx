<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.log" %>
<!DOCTYPE html>
<html>
<head><title>Operation log</title></head>
<body>
<form id="Form1" method="post" runat="server">
<h3>Operation log: <%# msLogType %></h3>
<input type="hidden" id="txtSortField" runat="server" />
<asp:DataGrid id="dbGrid1" runat="server" AllowSorting="True" AutoGenerateColumns="False">
<Columns>
<asp:BoundColumn DataField="logtime" SortExpression="logtime" HeaderText="Time"></asp:BoundColumn>
<asp:BoundColumn DataField="operator" SortExpression="operator" HeaderText="Operator"></asp:BoundColumn>
<asp:BoundColumn DataField="title" SortExpression="title" HeaderText="Operation"></asp:BoundColumn>
<asp:BoundColumn DataField="description" SortExpression="description" HeaderText="Description"></asp:BoundColumn>
<asp:BoundColumn DataField="ip" SortExpression="ip" HeaderText="IP"></asp:BoundColumn>
</Columns>
</asp:DataGrid>
<p><asp:Label id="lblRecordNum" runat="server"></asp:Label> records, page
<asp:Label id="lblCurPage" runat="server"></asp:Label> of <asp:Label id="lblPageNum" runat="server"></asp:Label>
<asp:LinkButton id="btnFirst" runat="server" OnCommand="PageChange" CommandArgument="first">First</asp:LinkButton><asp:Label id="lblFirst" runat="server">First</asp:Label>
<asp:LinkButton id="btnPre" runat="server" OnCommand="PageChange" CommandArgument="pre">Previous</asp:LinkButton><asp:Label id="lblPre" runat="server">Previous</asp:Label>
<asp:LinkButton id="btnNext" runat="server" OnCommand="PageChange" CommandArgument="next">Next</asp:LinkButton><asp:Label id="lblNext" runat="server">Next</asp:Label>
<asp:LinkButton id="btnLast" runat="server" OnCommand="PageChange" CommandArgument="last">Last</asp:LinkButton><asp:Label id="lblLast" runat="server">Last</asp:Label>
<asp:TextBox id="txtCurPage" runat="server" Columns="3"></asp:TextBox><asp:Button id="btnGo" runat="server" Text="Go"></asp:Button></p>
<asp:Panel id="panelMain" runat="server"></asp:Panel>
</form>
</body>
</html>
