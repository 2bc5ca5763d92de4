<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.selUser1" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="ESStubs" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00017") %></title>
<script type="text/javascript">
// Users picked so far: lstSelUsers (text: name, value: id), mirrored in hidUsers and hidIds.
function showUsersToList(names, ids) {
  var n = names ? names.split(",") : [], v = ids ? ids.split(",") : [], l = document.getElementById("lstSelUsers");
  for (var i = 0; i < n.length && i < v.length; i++) if (n[i] != "") addUser(n[i], v[i]);
}
function addUser(name, id) {
  var l = document.getElementById("lstSelUsers");
  for (var i = 0; i < l.options.length; i++) if (l.options[i].value == id) return;
  l.options.add(new Option(name, id));
  syncHidden();
}
function syncHidden() {
  var l = document.getElementById("lstSelUsers"), n = [], v = [];
  for (var i = 0; i < l.options.length; i++) { n.push(l.options[i].text); v.push(l.options[i].value); }
  document.getElementById("hidUsers").value = n.join(",");
  document.getElementById("hidIds").value = v.join(",");
}
// Ticking departments (or roles) lists their users in the frame igrid (SelGrid.aspx).
function initTree() {
  var c = document.querySelectorAll("#tvTreeView input[type=checkbox]");
  for (var i = 0; i < c.length; i++) c[i].onclick = showGrid;
  showGrid();
}
function showGrid() {
  var c = document.querySelectorAll("#tvTreeView input:checked"), ids = [];
  for (var i = 0; i < c.length; i++) ids.push(c[i].value.replace(/^T_/, ""));
  var byDept = document.getElementById("cboDR").value == "Dept";
  document.getElementById("igrid").src = "SelGrid.aspx?p=" + (byDept ? "Dept" : "Role") + "&u=" + ids.join(",") +
    (byDept ? "" : "&m=" + encodeURIComponent(document.getElementById("cboDept").value));
}
function addSelected() {
  var l = document.getElementById("igrid").contentWindow.document.getElementById("lstUsers");
  for (var i = 0; l && i < l.options.length; i++) if (l.options[i].selected) addUser(l.options[i].text, l.options[i].value);
}
function removeSelected() {
  var l = document.getElementById("lstSelUsers");
  for (var i = l.options.length - 1; i >= 0; i--) if (l.options[i].selected) l.remove(i);
  syncHidden();
}
// The names and ids go back to the opener's fields named by the query's txt and hid.
function doOk() {
  syncHidden();
  var q = new URLSearchParams(location.search), d = opener && opener.document;
  if (d && q.get("txt")) d.getElementById(q.get("txt")).value = document.getElementById("hidUsers").value;
  if (d && q.get("hid")) d.getElementById(q.get("hid")).value = document.getElementById("hidIds").value;
  window.close();
}
window.onload = initTree;
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<asp:DropDownList id="cboDR" runat="server" AutoPostBack="true" />
<asp:DropDownList id="cboDept" runat="server" Enabled="false" onchange="showGrid()" />
<table><tr>
<td valign="top"><iewc:TreeView id="tvTreeView" runat="server" /></td>
<td valign="top"><iframe id="igrid" name="igrid" width="200" height="300"></iframe></td>
<td valign="middle"><input type="button" value="&gt;&gt;" onclick="addSelected()" /><br /><input type="button" value="&lt;&lt;" onclick="removeSelected()" /></td>
<td valign="top"><asp:ListBox id="lstSelUsers" runat="server" SelectionMode="Multiple" Rows="15" /></td>
</tr></table>
<input type="hidden" id="hidUsers" runat="server" /><input type="hidden" id="hidIds" runat="server" />
<input type="hidden" id="hidDeptIds" runat="server" /><input type="hidden" id="hidRoleIds" runat="server" />
<input type="button" value="OK" onclick="doOk()" /> <input type="button" value="Cancel" onclick="window.close()" />
</form>
</body>
</html>
