<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.ShowRt" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="ESStubs" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00589") %></title>
<script type="text/javascript">
// Each template of the tree opens its records in the main frame; its link Download asks
// getDloadRtUrl for the template as a spreadsheet file and downloads it.
function initTree() {
  var a = document.querySelectorAll("#tvTreeView a[data-type=leaf]");
  for (var i = 0; i < a.length; i++) {
    a[i].href = "../Appfunc/rcFrame.aspx?repref=" + a[i].getAttribute("data-id") + "&flag=B";
    var d = a[i].parentNode.insertBefore(document.createElement("a"), a[i].nextSibling);
    d.href = "#"; d.textContent = " Download"; d.style.fontSize = "smaller";
    d.onclick = dloadRt.bind(null, a[i].getAttribute("data-id"), a[i].textContent);
  }
}
function dloadRt(id, name) {
  document.getElementById("txtTid").value = id;
  document.getElementById("txtTname").value = name;
  fetch("getDloadRtUrl.aspx?sTid=" + encodeURIComponent(id), { credentials: "same-origin" })
    .then(function (r) { return r.text(); })
    .then(function (text) {
      var a;
      try { a = JSON.parse(text); } catch (e) { alert("The download failed."); return; }
      if (String(a.isOk) != "true") { alert(a.errMsg); return; }
      var link = document.body.appendChild(document.createElement("a"));
      link.href = a.sRturl;
      link.download = name + ".xls";
      link.click();
    });
  return false;
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<ul>
<li><a href="todolist.aspx" target="main">To-do</a></li>
<li><a href="../Appfunc/Doing.aspx" target="main">Doing</a></li>
<li><a href="../Appfunc/haveDone.aspx" target="main">Have done</a></li>
<li><a href="left_log.aspx">Operation log</a></li>
</ul>
<b><%# mRm.GetString("00589") %></b>
<iewc:TreeView id="tvTreeView" runat="server" />
<asp:TextBox id="txtTid" runat="server" style="display:none" />
<asp:TextBox id="txtTname" runat="server" style="display:none" />
</form>
</body>
</html>
