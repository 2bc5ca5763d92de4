<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.dataQuery" %>
<!DOCTYPE html>
<html>
<head><title>Query</title></head>
<body>
<form id="Form1" method="post" runat="server">
<asp:LinkButton id="btnGotoCond" runat="server">Conditions</asp:LinkButton>
<span id="export" runat="server" onclick="exportCases()" style="cursor:pointer;text-decoration:underline">Export the ticked cases</span>
<script type="text/javascript">
// Opens the export dialog for the ticked cases (Export.aspx?s=ids).
function exportCases() {
  var ids = [], c = document.querySelectorAll("input[name=chkExport]:checked");
  for (var i = 0; i < c.length; i++) ids.push(c[i].value);
  window.open("Export.aspx?s=" + ids.join(","), "Export", "width=480,height=240");
}
</script>
<p><asp:Label id="lbl1" runat="server"></asp:Label></p>
<asp:DataGrid id="dbGrid1" runat="server" AllowSorting="True" AutoGenerateColumns="True" OnSortCommand="dataGridSort">
<Columns>
<asp:TemplateColumn><ItemTemplate><input type="checkbox" name="chkExport" value='<%# Eval("_rcId") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="_rcId" Visible="False"></asp:BoundColumn>
<asp:ButtonColumn CommandName="Select"></asp:ButtonColumn>
<asp:HyperLinkColumn Target="_blank" DataNavigateUrlFormatString="../main/procStateFrame.aspx?wi={0}"></asp:HyperLinkColumn>
<asp:ButtonColumn></asp:ButtonColumn>
<asp:ButtonColumn CommandName="redo"></asp:ButtonColumn>
<asp:ButtonColumn CommandName="undo"></asp:ButtonColumn>
<asp:ButtonColumn></asp:ButtonColumn>
<asp:ButtonColumn CommandName="Delete"></asp:ButtonColumn>
</Columns>
</asp:DataGrid>
<p><asp:Label id="lblRecordNum" runat="server"></asp:Label> records, page
<asp:Label id="lblCurPage" runat="server"></asp:Label> of <asp:Label id="lblPageNum" runat="server"></asp:Label>
<asp:LinkButton id="btnFirst" runat="server" OnCommand="PageChange" CommandArgument="first">First</asp:LinkButton><asp:Label id="lblFirst" runat="server">First</asp:Label>
<asp:LinkButton id="btnPre" runat="server" OnCommand="PageChange" CommandArgument="pre">Previous</asp:LinkButton><asp:Label id="lblPre" runat="server">Previous</asp:Label>
<asp:LinkButton id="btnNext" runat="server" OnCommand="PageChange" CommandArgument="next">Next</asp:LinkButton><asp:Label id="lblNext" runat="server">Next</asp:Label>
<asp:LinkButton id="btnLast" runat="server" OnCommand="PageChange" CommandArgument="last">Last</asp:LinkButton><asp:Label id="lblLast" runat="server">Last</asp:Label>
<asp:TextBox id="txtCurPage" runat="server" Columns="3"></asp:TextBox><asp:Button id="btnGo" runat="server" Text="Go"></asp:Button></p>
<asp:Panel id="panelMain" runat="server" EnableViewState="False"></asp:Panel>
</form>
</body>
</html>
