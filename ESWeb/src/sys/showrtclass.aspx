<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.ShowRtClass" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="ESStubs" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00589") %></title>
<script type="text/javascript">
var chosen = null;
// Ticks the one folder whose id is v (the folders from the top joined by commas).
function setTreeNodeSingleChked(tree, root, v, on) { chosen = v; }
function initTree() {
  var c = document.querySelectorAll("#tvTreeView input[type=checkbox]");
  for (var i = 0; i < c.length; i++) {
    c[i].checked = c[i].value == chosen;
    c[i].onclick = function () {
      for (var k = 0; k < c.length; k++) if (c[k] != this) c[k].checked = false;
    };
  }
}
// Hands the ticked folder to the opener's txtRtClass and hidRtClass.
function doOk() {
  var c = document.querySelector("#tvTreeView input:checked"), v = c ? c.value : "";
  opener.document.getElementById("txtRtClass").value = v;
  opener.document.getElementById("hidRtClass").value = v;
  window.close();
}
function doCancel() { window.close(); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<iewc:TreeView id="tvTreeView" runat="server" />
<asp:TextBox id="hidRtCls" runat="server" style="display:none" />
<input type="button" value="OK" onclick="doOk()" /> <input type="button" value="Cancel" onclick="doCancel()" />
</form>
</body>
</html>
