<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.main.left_log" %>
<!DOCTYPE html>
<html>
<head><title>Operation log</title>
<style>td.sel { font-weight: bold; background: #c9d7e4; } #divSub1 td, #divSub2 td { cursor: pointer; }</style>
<script type="text/javascript">
// The log section: a period (clktd) or a subordinate (clksubtd) opens Appfunc/log.aspx in the main
// frame with the period, the operator and the ticked filters; showdiv swaps the two views.
var logType = "1", logOperator = "";
function val(id) { var e = document.getElementById(id); return e ? e.value : ""; }
function ticked(id) { var e = document.getElementById(id); return e != null && e.checked; }
function mark(prefix, n) {
  for (var i = 1; document.getElementById(prefix + i); i++) document.getElementById(prefix + i).className = (i == n ? "sel" : "");
}
function clktd(n) {
  logType = n; mark("td", n);
  window.open("../Appfunc/log.aspx?type=" + logType + "&operator=" + encodeURIComponent(logOperator)
    + "&desc=" + encodeURIComponent(ticked("chkDesc") ? val("txtDesc") : "")
    + "&rtid=" + encodeURIComponent(ticked("chkRptName") ? val("cboRptName") : "")
    + "&startdate=" + encodeURIComponent(val("txtStartDate")) + "&enddate=" + encodeURIComponent(val("txtEndDate")), "main");
}
function clksubtd(i, userId) { logOperator = userId; mark("subtd", i); clktd(logType); }
function showdiv(show, hide) {
  document.getElementById(show).style.display = "";
  document.getElementById(hide).style.display = "none";
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<a href="left_begin.aspx">&lt;&lt; Menu</a>
<div id="divSub1">
<table border="1" cellspacing="0" cellpadding="2" style="width:161px">
<tr><td id="td1" onclick="clktd('1')"><%# mRm.GetString("00030") %></td></tr>
<tr><td id="td2" onclick="clktd('2')"><%# mRm.GetString("00031") %></td></tr>
<tr><td id="td3" onclick="clktd('3')"><%# mRm.GetString("00032") %></td></tr>
<tr><td id="td4" onclick="clktd('4')"><%# mRm.GetString("00033") %></td></tr>
<tr><td id="td5" onclick="clktd('5')"><%# mRm.GetString("00034") %></td></tr>
<tr><td style="cursor:auto"><asp:TextBox id="txtStartDate" runat="server" Columns="10" /><br /><%# mRm.GetString("00122") %><br /><asp:TextBox id="txtEndDate" runat="server" Columns="10" /></td></tr>
<tr><td style="cursor:auto"><input type="checkbox" id="chkRptName" runat="server" />Template<br /><asp:DropDownList id="cboRptName" runat="server" /></td></tr>
<tr><td style="cursor:auto"><input type="checkbox" id="chkDesc" runat="server" />Description<br /><asp:TextBox id="txtDesc" runat="server" Columns="16" /></td></tr>
<tr><td onclick="showdiv('divSub2','divSub1')"><%# mRm.GetString("00041") %></td></tr>
</table>
</div>
<div id="divSub2" runat="server" style="display:none"></div>
</form>
</body>
</html>
