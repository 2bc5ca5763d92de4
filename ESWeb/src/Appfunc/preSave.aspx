<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.preSave" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00402") %></title>
<style>body{font:12px Arial;margin:6px} td{padding:2px 4px}</style>
<script type="text/javascript">
// The save dialog of the form page (its parent window): period, index and the next task's participants.
function el(id) { return document.getElementById(id); }
function txtYyupd(i) { el("hidYy").value = el("txtYy" + i).value; }
function cboMmUpd(i) { el("hidMm").value = el("cboMM" + i).value; }
function optIndexClk(i) { el("txtIndex").disabled = i != 1; }
// The user picker (selUser1.aspx) for a participant row: it writes the names and ids back into txtId and hidId.
function popUp(uids, hidId, txtId, jobId, org, me) {
  window.open("selUser1.aspx?m=" + encodeURIComponent(jobId) + "&n=" + (org || 0) + "&k=" + me + "&uid=" + encodeURIComponent(uids) +
    "&unm=" + encodeURIComponent(el(txtId).value) + "&txt=" + txtId + "&hid=" + hidId, "selUser", "width=640,height=440,resizable=yes");
  return false;
}
// Back to the form without saving.
function doCancel() { if (parent.closeSaveDialog) parent.closeSaveDialog(); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<asp:Panel id="PanelGen" runat="server">
<table>
<tr><td><%# mRm.GetString("00353") %></td><td><asp:DropDownList id="cboRtId" runat="server" /></td></tr>
<tr><td><%# mRm.GetString("00103") %></td><td><asp:TextBox id="txtUserName" runat="server" ReadOnly="true" /></td></tr>
<tr><td><%# mRm.GetString("00104") %></td><td><asp:DropDownList id="cboDept" runat="server" /></td></tr>
<tr><td><%# mRm.GetString("00111") %></td><td>
<asp:Panel id="Panel0" runat="server"><asp:TextBox id="txtYy0" runat="server" Columns="4" /> <asp:DropDownList id="cboHy" runat="server" Visible="false" /></asp:Panel>
<asp:Panel id="Panel1" runat="server"><asp:TextBox id="txtYy1" runat="server" Columns="4" /> <asp:DropDownList id="cboQq" runat="server" /></asp:Panel>
<asp:Panel id="Panel2" runat="server"><asp:TextBox id="txtYy2" runat="server" Columns="4" /> <asp:DropDownList id="cboMM2" runat="server" /> <asp:DropDownList id="cboMmExt" runat="server" Visible="false" /></asp:Panel>
<asp:Panel id="Panel3" runat="server"><asp:TextBox id="txtWbegin" runat="server" Columns="10" /> - <asp:TextBox id="txtWend" runat="server" Columns="10" /></asp:Panel>
<asp:Panel id="Panel4" runat="server"><asp:TextBox id="txtYy4" runat="server" Columns="4" /> <asp:DropDownList id="cboMM4" runat="server" /> <asp:TextBox id="txtDd" runat="server" Columns="2" /> <asp:DropDownList id="cboWs" runat="server" Visible="false" /></asp:Panel>
<asp:Panel id="Panel5" runat="server"><asp:TextBox id="txtTimeDesc" runat="server" /></asp:Panel>
<asp:TextBox id="txtStartDate" runat="server" Columns="10" /> <%# mRm.GetString("00122") %> <asp:TextBox id="txtEndDate" runat="server" Columns="10" />
</td></tr>
</table>
</asp:Panel>
<asp:Panel id="PanelIndex" runat="server">
<asp:RadioButton id="optIndex0" runat="server" GroupName="optIndex" Text="Default" /> <asp:TextBox id="txtIndexDefault" runat="server" ReadOnly="true" Columns="50" /><br />
<asp:RadioButton id="optIndex1" runat="server" GroupName="optIndex" Text="Text" /> <asp:TextBox id="txtIndex" runat="server" Columns="50" /><br />
<asp:RadioButton id="optIndex2" runat="server" GroupName="optIndex" Text="Fields" />
<asp:DataGrid id="GridlvFld" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateColumn><ItemTemplate><input type="checkbox" id="C" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="fld1" />
<asp:BoundColumn DataField="fld2" />
<asp:TemplateColumn Visible="false"><ItemTemplate><asp:Label id="lblFldId" runat="server" Text='<%# Eval("fld3") %>' /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</asp:Panel>
<asp:Panel id="PanelWf" runat="server">
<asp:DataGrid id="GridUser" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:Label id="lblName" runat="server" Text='<%# Eval("fld0") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><input type="hidden" id="txtUser" runat="server" /><asp:TextBox id="txtUserName" runat="server" ReadOnly="true" /> <input type="button" id="btnSelect" runat="server" value="..." /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</asp:Panel>
<input type="hidden" id="txtOldValue" runat="server" /><input type="hidden" id="hidMbHasNextTask" runat="server" />
<input type="hidden" id="hidCycle" runat="server" /><input type="hidden" id="hidMonthBegin" runat="server" /><input type="hidden" id="hidAcctDay" runat="server" />
<input type="hidden" id="hidYy" runat="server" /><input type="hidden" id="hidHy" runat="server" /><input type="hidden" id="hidQq" runat="server" />
<input type="hidden" id="hidMm" runat="server" /><input type="hidden" id="hidHm" runat="server" /><input type="hidden" id="hidTd" runat="server" />
<input type="hidden" id="hidWw" runat="server" /><input type="hidden" id="hidDd" runat="server" /><input type="hidden" id="hidWs" runat="server" />
<input type="hidden" id="hidMsTimeInfo" runat="server" /><input type="hidden" id="hidMsTimeDesc" runat="server" />
<input type="submit" id="btnSave" runat="server" value='<%# mRm.GetString("00402") %>' /> <input type="button" value='<%# mRm.GetString("00186") %>' onclick="doCancel()" />
</form>
</body>
</html>
