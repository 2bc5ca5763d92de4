<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Export" %>
<!DOCTYPE html>
<html>
<head><title>Export</title>
<script type="text/javascript">
// Asks getExportUrl to write the report to a spreadsheet file and downloads it from the page.
function doOk() {
  var body = new URLSearchParams({ sTid: document.getElementById("hidRtId").value, sPath: document.getElementById("txtPath").value });
  var msg = document.getElementById("message");
  if (document.getElementById("txtPath").value.trim() == "") { msg.textContent = "Enter the folder to save to."; return; }
  fetch("../RequestUrl/getExportUrl.aspx", { method: "POST", body: body, credentials: "same-origin" })
    .then(function (r) { return r.text(); })
    .then(function (text) {
      var a;
      try { a = JSON.parse(text); } catch (e) { msg.textContent = "The export failed."; return; }
      if (String(a.isOk) != "true") { msg.textContent = a.errMsg; return; }
      var link = document.body.appendChild(document.createElement("a"));
      link.href = a.sRturl;
      link.download = a.sFileName;
      link.click();
      msg.textContent = a.sFileName;
    });
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<table>
<tr><td>Save to <input type="text" id="txtPath" runat="server" /></td></tr>
<tr><td><asp:CheckBox id="chkName" runat="server" /> <asp:CheckBox id="chkDate" runat="server" /> <asp:CheckBox id="chkFiller" runat="server" />
<asp:CheckBox id="chkNo" runat="server" /> <asp:CheckBox id="chkProtect" runat="server" /></td></tr>
<tr><td><input type="button" id="tdOk" runat="server" value="OK" onclick="doOk()" /> <input type="button" value="Cancel" onclick="window.close()" /></td></tr>
<tr><td id="message" runat="server"></td></tr>
</table>
<input type="hidden" id="hidRtId" runat="server" />
</form>
</body>
</html>
