<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.DownLoad" %>
<!DOCTYPE html>
<html>
<head><title>Download</title>
<script type="text/javascript">
// The files of the server folder (getFile.aspx links) and where each goes in the local folder.
var serverPaths = [<%# msServerPath %>], localPaths = [<%# msLocalPath %>];
function listFiles() {
  var ul = document.getElementById("files");
  for (var i = 0; i < serverPaths.length; i++) {
    var a = ul.appendChild(document.createElement("li")).appendChild(document.createElement("a"));
    a.href = serverPaths[i];
    a.download = localPaths[i].substring(localPaths[i].lastIndexOf("/") + 1);
    a.textContent = localPaths[i];
  }
}
function downloadAll() {
  var a = document.querySelectorAll("#files a");
  for (var i = 0; i < a.length; i++) a[i].click();
}
</script>
</head>
<body onload="listFiles()">
<form id="Form1" method="post" runat="server">
<p>Files of <%# msTempDir %>:</p>
<ul id="files"></ul>
<input type="button" value="Download all" onclick="downloadAll()" />
</form>
</body>
</html>
