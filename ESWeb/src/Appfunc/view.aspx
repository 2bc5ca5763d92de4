<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.view" %>
<!DOCTYPE html>
<html>
<head><title><%# msRptName %></title></head>
<body>
<form id="Form1" method="post" runat="server">
<h3 id="viewName"><%# msRptName %></h3>
<asp:LinkButton id="btnGotoCond" runat="server">Conditions</asp:LinkButton>
<asp:Label id="lbl1" runat="server"></asp:Label>
<asp:DataGrid id="dbGrid1" runat="server" AllowSorting="True" AutoGenerateColumns="True" OnSortCommand="dataGridSort"></asp:DataGrid>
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
