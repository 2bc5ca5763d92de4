<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.ShowRt" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="ESStubs" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00589") %></title>
<script type="text/javascript">
// Each template of the tree opens its records in the main frame.
function initTree() {
  var a = document.querySelectorAll("#tvTreeView a[data-type=leaf]");
  for (var i = 0; i < a.length; i++) a[i].href = "../Appfunc/rcFrame.aspx?repref=" + a[i].getAttribute("data-id");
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
