<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.rptQuery" %>
<!DOCTYPE html>
<html>
<head><title>Reports</title></head>
<body>
<form id="Form1" method="post" runat="server">
<asp:LinkButton id="btnGotoCond" runat="server">Conditions</asp:LinkButton>
<input type="hidden" id="txtSortField" runat="server" />
<asp:DataGrid id="dbGrid" runat="server" AllowSorting="True" AutoGenerateColumns="False">
<Columns>
<asp:HyperLinkColumn Target="_parent" DataNavigateUrlField="para1" DataNavigateUrlFormatString="main.aspx?{0}"></asp:HyperLinkColumn>
<asp:HyperLinkColumn Target="_parent" DataNavigateUrlField="para2" DataNavigateUrlFormatString="main.aspx?{0}"></asp:HyperLinkColumn>
<asp:ButtonColumn CommandName="Delete"></asp:ButtonColumn>
<asp:BoundColumn DataField="description" SortExpression="description"></asp:BoundColumn>
<asp:BoundColumn DataField="timeDesc" SortExpression="timeDesc"></asp:BoundColumn>
<asp:BoundColumn DataField="filler" SortExpression="filler"></asp:BoundColumn>
<asp:BoundColumn DataField="fillDept" SortExpression="fillDept"></asp:BoundColumn>
<asp:BoundColumn DataField="fillTime" SortExpression="fillTime" DataFormatString="{0:yyyy-MM-dd HH:mm}"></asp:BoundColumn>
<asp:BoundColumn DataField="lockState" SortExpression="lockState"></asp:BoundColumn>
<asp:ButtonColumn DataTextField="lock" CommandName="lock"></asp:ButtonColumn>
<asp:TemplateColumn Visible="False"><ItemTemplate><asp:Label id="lblId" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "id") %>'></asp:Label></ItemTemplate></asp:TemplateColumn>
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
