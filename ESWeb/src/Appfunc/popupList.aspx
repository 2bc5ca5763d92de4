<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.popupList" %>
<!DOCTYPE html>
<html>
<head><title>List</title>
<style>body { font: 13px Arial, sans-serif; } #dtGrid { border-collapse: collapse; } #dtGrid td { border: 1px solid #ccc; padding: 2px 6px; }
#dtGrid tr.row:hover { background: #e4ecf7; cursor: pointer; } .pager * { margin-right: 4px; }</style>
<script type="text/javascript">
// The pick list of a form cell: a click on a row (or OK on the ticked rows, with multi-select)
// hands the form page (fillCells) the values of the row's columns named by moArrV, into the cells
// moArrV gives; further rows go one row down (style 1) or one column right (style 2), at most
// miTabNum of them.
var grid = {};
function initDtGrid(id, style, multi) {
  var g = document.getElementById(id);
  if (!g) return;
  grid = { rows: g.rows, multi: multi, style: style, names: [] };
  for (var i = 0; i < g.rows[0].cells.length; i++) grid.names.push(g.rows[0].cells[i].textContent.trim().replace(/\((A|D)\)$/, ""));
  for (var r = 1; r < g.rows.length; r++) {
    g.rows[r].className = "row";
    g.rows[r].onclick = multi ? function () { var c = this.querySelector("input"); c.checked = !c.checked; } : function () { pick([this]); };
  }
  var all = document.getElementById("chkAll");
  if (all) all.onclick = function () { for (var r = 1; r < g.rows.length; r++) g.rows[r].querySelector("input").checked = all.checked; };
}
function pick(rows) {
  var items = [];
  for (var k = 0; k < rows.length && (k == 0 || k < miTabNum); k++)
    for (var i = 0; i < moArrV.length; i++) {
      var col = grid.names.indexOf(moArrV[i].v), a = moArrV[i];
      if (col < 0) continue;
      items.push({ t: +a.t, r: +a.r + (miTabStyle == 1 ? k : 0), c: +a.c + (miTabStyle == 2 ? k : 0), v: rows[k].cells[col].textContent.trim() });
    }
  opener.fillCells(items);
  window.close();
}
function doOk() {
  var rows = [];
  for (var r = 1; r < grid.rows.length; r++) if (grid.rows[r].querySelector("input:checked")) rows.push(grid.rows[r]);
  if (rows.length) pick(rows);
  return false;
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<div><button id="btnShowSearch" runat="server" type="button"></button>
<asp:Button id="btnOk" runat="server" Text="OK" OnClientClick="return doOk();" /> <asp:Button id="btnCancel" runat="server" Text="Cancel" OnClientClick="window.close();return false;" />
<span><%# msdesc %></span> <span><%# msdesc1 %></span></div>
<table><tr><td id="tdSearch" runat="server"><asp:Panel id="pSearch" runat="server" />
<asp:CheckBox id="chkSearch" runat="server" /> <asp:Button id="btnSearch" runat="server" /></td></tr></table>
<asp:Panel id="Panel1" runat="server">
<asp:DataGrid id="dtGrid" runat="server" AllowSorting="True" OnSortCommand="dataGridSort" AutoGenerateColumns="True">
<Columns><asp:TemplateColumn></asp:TemplateColumn></Columns>
</asp:DataGrid>
</asp:Panel>
<div class="pager">
<asp:LinkButton id="btnFirst" runat="server" CommandArgument="first" OnCommand="PageChange">|&lt;</asp:LinkButton><asp:Label id="lblFirst" runat="server">|&lt;</asp:Label>
<asp:LinkButton id="btnPre" runat="server" CommandArgument="pre" OnCommand="PageChange">&lt;</asp:LinkButton><asp:Label id="lblPre" runat="server">&lt;</asp:Label>
<asp:Label id="lblCurPage" runat="server" />/<asp:Label id="lblPageNum" runat="server" />
<asp:LinkButton id="btnNext" runat="server" CommandArgument="next" OnCommand="PageChange">&gt;</asp:LinkButton><asp:Label id="lblNext" runat="server">&gt;</asp:Label>
<asp:LinkButton id="btnLast" runat="server" CommandArgument="last" OnCommand="PageChange">&gt;|</asp:LinkButton><asp:Label id="lblLast" runat="server">&gt;|</asp:Label>
<asp:TextBox id="txtCurPage" runat="server" Columns="3" /><asp:Button id="btnGo" runat="server" Text="Go" />
Rows: <asp:Label id="lblRecordNum" runat="server" /> Page size: <asp:TextBox id="txtPageSize" runat="server" Columns="4" AutoPostBack="True" />
</div>
</form>
</body>
</html>
