<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.currentMsg" %>
<!DOCTYPE html>
<html>
<head><title>New messages</title>
<script type="text/javascript">
function popmsg(title, details) {
  var d = document.getElementById("msg");
  d.innerHTML = title + "<br>" + details;
  d.style.display = "block";
}
</script>
</head>
<body>
<div id="msg" style="display:none"></div>
<form id="Form1" method="post" runat="server"></form>
<script type="text/javascript">
setTimeout(function () { document.forms[0].submit(); }, <%# ViewState["SearchMsgTime"] %> * 1000);
</script>
</body>
</html>
