<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.rcHead" %>
<!DOCTYPE html>
<html>
<head><title><%# msRptName %></title>
<script type="text/javascript">
// The tabs: 2 queries the data, 4 lists the saved cases; both open in the frame below.
function clkMenu(n) {
  var url = { 2: "dataQuery.aspx", 4: "rptQuery.aspx" }[n];
  if (url) parent.frames["rcList"].location.href = url;
}
// A new case of the template in the form page, which comes back to this frame.
function addCase() {
  parent.location.href = "main.aspx?repref=" + encodeURIComponent(document.getElementById("hidRepRef").value) +
    "&flag=" + encodeURIComponent(document.getElementById("hidFlag").value) + "&aepUrl=rcFrame.aspx&isReadOnly=0";
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<b id="rptName"><%# msRptName %></b>
<a href="javascript:clkMenu(4)">Reports</a> |
<a href="javascript:clkMenu(2)">Query</a>
<input type="button" id="btnAdd" runat="server" value="New" onclick="addCase()" />
<input type="hidden" id="hidRepRef" runat="server" />
<input type="hidden" id="hidFlag" runat="server" />
</form>
</body>
</html>
