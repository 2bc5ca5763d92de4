<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.DefinedUrl" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00489") %></title>
<script type="text/javascript">
function $(id) { return document.getElementById(id); }
function checkUrlData() {
  if ($("txtUrlName").value.replace(/\s/g, "") == "") { alert("<%# mRm.GetString("00469") %>"); return false; }
  if ($("hidReservedDRjobIDs").value == "") { alert("<%# mRm.GetString("00472") %>"); return false; }
  return true;
}
// The departments and jobs allowed to use the link (from showdeptrjobs.aspx).
function ShowDivDRjobs(depts, jobIds, jobNames) {
  $("hidRservedDepartsID").value = depts;
  $("hidReservedDRjobIDs").value = jobIds;
  $("hidReservedDRjobNames").value = jobNames;
  $("divJobs").textContent = jobNames;
}
function pickJobs() {
  window.open("showdeptrjobs.aspx?sSeledDepartsID=" + encodeURIComponent($("hidRservedDepartsID").value || ",") + "&sSeledRjobs=" +
    encodeURIComponent($("hidReservedDRjobIDs").value || ",") + "&sDepType=job", "pickJobs", "width=480,height=480,scrollbars=yes");
}
function pickClass() {
  window.open("showrtclass.aspx?sRtClass=" + encodeURIComponent($("hidRtClass").value), "pickClass", "width=360,height=480,scrollbars=yes");
}
// Back to the list, at the page and sort it had.
function GoDefinedUrlList() {
  var url = "DefinedUrlList.aspx?sSendDgridCurPage=" + encodeURIComponent($("hidDridCurPage").value) + "&sSendDgridSortExp=" + encodeURIComponent($("hidDridSortExp").value);
  if (opener) { opener.location.href = url; window.close(); } else location.href = url;
}
function IsAddNextRecord() {
  if (confirm("Add another link?")) location.href = "AddDefinedUrl.aspx?sType=AddRs"; else GoDefinedUrlList();
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3><%# mRm.GetString("00489") %></h3>
<table>
<tr><td>Name</td><td><asp:TextBox id="txtUrlName" runat="server" Columns="40" /></td></tr>
<tr><td>Path</td><td><asp:TextBox id="txtUrlPath" runat="server" Columns="40" /></td></tr>
<tr><td>Description</td><td><asp:TextBox id="txtUrlDes" runat="server" Columns="40" /></td></tr>
<tr><td>Category</td><td><asp:TextBox id="txtRtClass" runat="server" ReadOnly="true" /> <input type="button" value="..." onclick="pickClass()" /></td></tr>
<tr><td>Visible</td><td><asp:DropDownList id="cboIsView" runat="server" /></td></tr>
<tr><td>Open in a new window</td><td><asp:DropDownList id="cboIsOpen" runat="server" /></td></tr>
<tr><td>Jobs</td><td><div id="divJobs" runat="server"></div> <input type="button" value="..." onclick="pickJobs()" /></td></tr>
</table>
<asp:DataGrid id="grd" runat="server" AutoGenerateColumns="True" />
<asp:Button id="btnSave" runat="server" Text="Save" /> <asp:Button id="btnClear" runat="server" Text="Clear" />
<input type="hidden" id="hidReservedDRjobNames" runat="server" /><input type="hidden" id="hidReservedDRjobIDs" runat="server" />
<input type="hidden" id="hidRservedDepartsID" runat="server" /><input type="hidden" id="hidRtClass" runat="server" />
<input type="hidden" id="hidsType" runat="server" /><input type="hidden" id="hidLinkid" runat="server" />
<input type="hidden" id="hidDridCurPage" runat="server" /><input type="hidden" id="hidDridSortExp" runat="server" />
</form>
</body>
</html>
