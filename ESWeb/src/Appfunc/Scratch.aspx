<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Scratch" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="ESStubs" %>
<!DOCTYPE html>
<html>
<head><title>Tree</title>
<style>body { font: 13px Arial, sans-serif; } #tvTreeView a { cursor: pointer; } #tvTreeView a.sel { background: #4a7ebb; color: #fff; } #desc { color: #666; }</style>
<script type="text/javascript">
// The tree picker of a form cell: a click on a node (a leaf only, with leafOnly) puts its text into
// TextBox1; with multiSel the ticked nodes are joined by commas, at most maxSel of them (0: any).
// OK hands TextBox1's text to the form page (setPicked).
var tree = {};
function initTree(leafOnly, multiSel, fillStyle, sepFill, maxSel, desc) {
  tree = { leafOnly: leafOnly, multiSel: multiSel, maxSel: maxSel };
  document.getElementById("desc").textContent = desc;
  var a = document.querySelectorAll("#tvTreeView a");
  for (var i = 0; i < a.length; i++) a[i].onclick = clickNode;
  var c = document.querySelectorAll("#tvTreeView input[type=checkbox]");
  for (var j = 0; j < c.length; j++) c[j].onclick = tickNode;
}
function clickNode() {
  if (tree.leafOnly && this.getAttribute("data-type") != "leaf") return false;
  if (tree.multiSel) { var c = this.parentNode.querySelector("input"); if (c) { c.checked = !c.checked; tickNode.call(c); } return false; }
  var s = document.querySelectorAll("#tvTreeView a.sel");
  for (var i = 0; i < s.length; i++) s[i].className = "";
  this.className = "sel";
  document.getElementById("TextBox1").value = this.textContent;
  return false;
}
function tickNode() {
  var c = document.querySelectorAll("#tvTreeView input:checked"), t = [];
  if (tree.maxSel > 0 && c.length > tree.maxSel) { this.checked = false; return; }
  for (var i = 0; i < c.length; i++) t.push(c[i].parentNode.querySelector("a").textContent);
  document.getElementById("TextBox1").value = t.join(",");
}
function doOk() { opener.setPicked(document.getElementById("TextBox1").value); window.close(); return false; }
function doCancel() { window.close(); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<input type="hidden" id="txtOldValue" runat="server">
<asp:TextBox id="TextBox1" runat="server" />
<asp:Button id="btnOK" runat="server" OnClientClick="return doOk();" /> <input type="button" value="Cancel" onclick="doCancel()">
<div id="desc"></div>
<iewc:TreeView id="tvTreeView" runat="server" />
</form>
</body>
</html>
