<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.ShowDeptRjobs" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="ESStubs" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00328") %></title>
<script type="text/javascript">
// Ticks the departments of the comma list ids.
function setcheck(root, ids) {
  var l = "," + ids + ",", c = document.querySelectorAll("#tvTreeView input[type=checkbox]");
  for (var i = 0; i < c.length; i++) c[i].checked = l.indexOf("," + c[i].value + ",") >= 0;
}
function checkedDepts() {
  var c = document.querySelectorAll("#tvTreeView input:checked"), ids = [];
  for (var i = 0; i < c.length; i++) ids.push(c[i].value);
  return ids;
}
// The jobs of the ticked departments come from getDepartRjobs.aspx as "name:id:roleId"; the ones
// of hidSendDRjobs (job ids) are ticked. Only the answer to the latest ticking is shown.
var asked = 0;
function showJobs() {
  var ids = checkedDepts(), div = document.getElementById("divJobs"), n = ++asked;
  if (ids.length == 0) { div.innerHTML = ""; return; }
  var keep = "," + document.getElementById("hidSendDRjobs").value + ",";
  var x = new XMLHttpRequest();
  x.open("GET", "getDepartRjobs.aspx?sSelDepID=" + encodeURIComponent("," + ids.join(",")) + "&sSelDepType=" + encodeURIComponent(document.getElementById("hidSelDepType").value || "job"));
  x.onload = function () {
    if (n != asked) return;
    var r = JSON.parse(x.responseText), h = "";
    if (!r.isOk) { div.innerHTML = r.errMsg; return; }
    for (var i = 0; i < r.sDJobs.length; i++) {
      var j = r.sDJobs[i].split(":");
      h += '<label><input type="checkbox" name="job" value="' + j[1] + '" data-name="' + j[0] + '"' + (keep.indexOf("," + j[1] + ",") >= 0 ? " checked" : "") + "> " + j[0] + "</label><br>";
    }
    div.innerHTML = h;
  };
  x.send();
}
function initTree() {
  var c = document.querySelectorAll("#tvTreeView input[type=checkbox]");
  for (var i = 0; i < c.length; i++) c[i].onclick = showJobs;
  showJobs();
}
// Hands the departments, job ids and job names to the opener's ShowDivDRjobs.
function doOk() {
  var j = document.querySelectorAll("#divJobs input:checked"), ids = [], names = [];
  for (var i = 0; i < j.length; i++) { ids.push(j[i].value); names.push(j[i].getAttribute("data-name")); }
  opener.ShowDivDRjobs(checkedDepts().join(","), ids.join(","), names.join(","));
  window.close();
}
function doCancel() { window.close(); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<table><tr><td valign="top"><iewc:TreeView id="tvTreeView" runat="server" /></td>
<td valign="top"><div id="divJobs"></div></td></tr></table>
<input type="hidden" id="hidMoreSeledDepsID" runat="server" /><input type="hidden" id="hidSelDepType" runat="server" />
<input type="hidden" id="hidSendDRjobs" runat="server" />
<input type="button" value="OK" onclick="doOk()" /> <input type="button" value="Cancel" onclick="doCancel()" />
</form>
</body>
</html>
