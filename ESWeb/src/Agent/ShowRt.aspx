<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.ShowRt" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="ESStubs" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00579") %></title>
<script type="text/javascript">
// The template picker of AgentSet.aspx: a checkbox before each template, the ones of txtTid ticked.
function initTree() {
  var ids = "," + document.getElementById("txtTid").value + ",";
  var a = document.querySelectorAll("#tvTreeView a[data-type=leaf]");
  for (var i = 0; i < a.length; i++) {
    var c = document.createElement("input");
    c.type = "checkbox"; c.value = a[i].getAttribute("data-id");
    c.checked = ids.indexOf("," + c.value + ",") >= 0;
    a[i].parentNode.insertBefore(c, a[i]);
  }
}
// Hands "row|id,id" to the opener's tb_TmpsId and posts it back through btnAddTmps.
function doOk() {
  var c = document.querySelectorAll("#tvTreeView input:checked"), ids = [];
  for (var i = 0; i < c.length; i++) ids.push(c[i].value);
  var row = /[?&]row=(\d+)/.exec(location.search)[1];
  opener.document.getElementById("tb_TmpsId").value = row + "|" + ids.join(",");
  opener.__doPostBack("btnAddTmps", "");
  window.close();
}
function doCancel() { window.close(); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<iewc:TreeView id="tvTreeView" runat="server" />
<asp:TextBox id="txtTid" runat="server" style="display:none" />
<asp:TextBox id="txtTname" runat="server" style="display:none" />
<input type="button" value="OK" onclick="doOk()" /> <input type="button" value="Cancel" onclick="doCancel()" />
</form>
</body>
</html>
