<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.main.left_sys" %>
<!DOCTYPE html>
<html>
<head><title>System</title>
<script type="text/javascript">
// Opens or closes group n of the menu (inc.Menu.ShowTree).
function turnit(n) {
  var c = document.getElementById("Content" + n), a = document.getElementById("Aux" + n);
  var show = c.style.display == "none";
  c.style.display = show ? "" : "none";
  if (a) a.style.display = show ? "" : "none";
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
</form>
</body>
</html>
