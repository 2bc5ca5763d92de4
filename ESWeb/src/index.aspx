<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.index" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00020") %></title>
<script type="text/javascript">
// The verification code: getImgCode draws it (sType=0) and checks what was typed (sType=1).
function vfAsk(q) {
  var x = new XMLHttpRequest();
  x.open("GET", "main/getImgCode.aspx?" + q, false);
  x.send(null);
  return JSON.parse(x.responseText);
}
function getVfImg() {
  var r = vfAsk("sType=0&sWidth=0&sHeight=0");
  if (r.isOk) document.getElementById("imgVfCode").src = r.oImg; else alert(r.errMsg);
}
function onCheckVfCode() {
  var r = vfAsk("sType=1&sSendVfCode=" + encodeURIComponent(document.getElementById("txtVfCode").value));
  if (!r.isOk) { alert(r.errMsg); getVfImg(); }
  return r.isOk;
}
function showMIndex() {
  var p = document.getElementById("pList");
  if (p) p.style.display = "";
}
window.onload = function () { if (document.getElementById("imgVfCode")) getVfImg(); };
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3><%# mRm.GetString("00020") %></h3>
<table>
<tr><td><%# mRm.GetString("00017") %></td><td><asp:TextBox id="txtUid" runat="server" /></td></tr>
<tr><td>Password</td><td><asp:TextBox id="txtPwd" runat="server" TextMode="Password" /></td></tr>
<tr id="trDBServer" runat="server"><td>Server</td><td><asp:TextBox id="txtServerName" runat="server" /></td></tr>
<tr id="trDBServer1" runat="server"><td></td><td></td></tr>
<tr id="trChkDBName" runat="server"><td></td><td><asp:CheckBox id="chkDBName" runat="server" Text="Sample database" /></td></tr>
<tr id="trchkWorkByReplacer" runat="server"><td></td><td><asp:CheckBox id="chkWorkByReplacer" runat="server" Text="Work as a deputy" /></td></tr>
</table>
<asp:Panel id="pnlVerifyCode" runat="server">
Verification code <input type="text" id="txtVfCode" size="8" />
<img id="imgVfCode" alt="" onclick="getVfImg()" />
</asp:Panel>
<asp:Panel id="pnlUseOtpAuth" runat="server">
<asp:CheckBox id="chkOtpAuth" runat="server" Text="One-time password" />
<asp:TextBox id="txtOtpAuth" runat="server" TextMode="Password" />
</asp:Panel>
<p><input type="button" id="btnSubmit" runat="server" value='<%# mRm.GetString("00020") %>' />
<a id="re" href="main/userreq.aspx" style="display:none">Register</a></p>
<p><asp:Label id="lblStatus" runat="server" ForeColor="Red" /></p>
<asp:Panel id="pList" runat="server" Visible="false" style="display:none">
<asp:Label id="lblNotice" runat="server" />
<asp:Panel id="pnlNoticeList" runat="server">...</asp:Panel>
</asp:Panel>
</form>
</body>
</html>
