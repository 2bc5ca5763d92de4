<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.currentMsg" %>
<!DOCTYPE html>
<html>
<head><title>New messages</title>
<script type="text/javascript">
// The frameset keeps this page in a hidden frame: the new messages pop up as an alert.
function popmsg(title, details) {
  alert(title + "\n" + details.replace(/<br>/g, "\n"));
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server"></form>
<script type="text/javascript">
setTimeout(function () { document.forms[0].submit(); }, <%# ViewState["SearchMsgTime"] %> * 1000);
</script>
</body>
</html>
