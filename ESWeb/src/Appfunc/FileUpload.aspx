<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.FileUpload" %>
<!DOCTYPE html>
<html>
<head><title>Upload</title>
<style>body { font: 13px Arial, sans-serif; margin: 8px; } .row { margin: 8px 0; } #Link1 { width: 95%; }</style>
<script type="text/javascript">
// Answers go to the form page, the parent of the dialog insertPic.aspx that frames this page.
var host = parent.parent;
var uploadDialog = { hide: function () { host.uploadDialog.hide(); } };
function feedback(err, id, op, name) { host.feedback(err, id, op, name); }
</script>
</head>
<body>
<form id="Form1" method="post" enctype="multipart/form-data" runat="server">
<input type="hidden" id="OpType" runat="server"><input type="hidden" id="ExtraParas" runat="server"><input type="hidden" id="hidUrl" runat="server">
<div class="row" id="rowFile">File: <input type="file" id="File1" runat="server"></div>
<div class="row" id="rowLink">Web link: <input type="text" id="Link1" runat="server" value="http://"></div>
<div class="row"><input type="submit" id="btnUpload" value="OK"> <input type="button" value="Cancel" onclick="uploadDialog.hide()"></div>
</form>
<script type="text/javascript">
// The operation and the cell come from the query (op, p); a web link is sent in hidUrl.
(function () {
  var q = new URLSearchParams(location.search), op = q.get("op") || document.getElementById("OpType").value;
  if (q.get("op")) { document.getElementById("OpType").value = op; document.getElementById("ExtraParas").value = q.get("p"); }
  document.getElementById(op == "InsertLink" ? "rowFile" : "rowLink").style.display = "none";
  if (op == "InsertImage") document.getElementById("File1").accept = "image/*";
  document.getElementById("Form1").onsubmit = function () { document.getElementById("hidUrl").value = document.getElementById("Link1").value; };
})();
</script>
</body>
</html>
