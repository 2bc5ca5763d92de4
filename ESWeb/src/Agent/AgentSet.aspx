<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Agentset" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00576") %></title>
<script type="text/javascript">
// Deputies chosen in frmSelectUserS.aspx: department names, deputy names, deputy ids, department ids.
function set_value(deptNames, agentNames, agentIds, deptIds) {
  document.getElementById("tb_deptN").value = deptNames;
  document.getElementById("tb_agentN").value = agentNames;
  document.getElementById("tb_agentId").value = agentIds;
  document.getElementById("tb_deptId").value = deptIds;
}
function addUsers() {
  window.open("frmSelectUserS.aspx?aname=" + encodeURIComponent(document.getElementById("tb_agentId").value), "selUsers", "width=520,height=480,scrollbars=yes");
}
// The templates of grid row `row` (from 0): ShowRt.aspx hands back "row from 1|ids" through tb_TmpsId.
function OpenTmps(row, ids) {
  window.open("ShowRt.aspx?row=" + (row + 1) + "&sTid=" + encodeURIComponent(ids), "selTmps", "width=360,height=480,scrollbars=yes");
}
function showDate(id) { document.getElementById(id).style.display = ""; }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3><%# mRm.GetString("00576") %></h3>
<table id="tb_set" runat="server">
<tr><td>Begin date</td><td><asp:TextBox id="tb_beginDate" runat="server" onclick="showDate('Ndate')" />
<div id="Ndate" runat="server"><asp:Calendar id="cld_Ndate" runat="server" /><asp:Button id="OK1" runat="server" Text="OK" /><asp:Button id="Cancel1" runat="server" Text="Cancel" /></div></td></tr>
<tr><td>End</td><td><asp:RadioButton id="rdo_Yes" runat="server" GroupName="due" AutoPostBack="true" Text="Open" />
<asp:RadioButton id="rdo_No" runat="server" GroupName="due" AutoPostBack="true" Text="On" />
<asp:TextBox id="tb_endDate" runat="server" onclick="showDate('Edate')" />
<div id="Edate" runat="server"><asp:Calendar id="cld_Edate" runat="server" /><asp:Button id="OK2" runat="server" Text="OK" /><asp:Button id="Cancel2" runat="server" Text="Cancel" /></div></td></tr>
</table>
<a href="javascript:addUsers()">Add deputies</a>
<asp:DataGrid id="dbGrid1" runat="server" AutoGenerateColumns="False">
<Columns>
<asp:TemplateColumn HeaderText="Department"><ItemTemplate> <asp:Label id="lblDept" runat="server" Text='<%# ((System.Data.DataRowView)Container.DataItem)[0] %>' /> </ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Deputy"><ItemTemplate> <asp:Label id="lblUser" runat="server" Text='<%# ((System.Data.DataRowView)Container.DataItem)[1] %>' /> </ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Scope"><ItemTemplate> <asp:DropDownList id="cboSphere" runat="server" /> </ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Choose templates"><ItemTemplate><a href="#">Choose...</a></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Templates"><ItemTemplate> <asp:Label id="lblTmps" runat="server" Text='<%# ((System.Data.DataRowView)Container.DataItem)[4] %>' /> </ItemTemplate></asp:TemplateColumn>
<asp:ButtonColumn CommandName="Delete" />
</Columns>
</asp:DataGrid>
<asp:Button id="btn_save" runat="server" Text="Save" />
<asp:Button id="tbn_revoke" runat="server" Text="Revoke" />
<div style="display:none">
<asp:TextBox id="tb_deptN" runat="server" /><asp:TextBox id="tb_agentN" runat="server" />
<asp:TextBox id="tb_agentId" runat="server" /><asp:TextBox id="tb_deptId" runat="server" />
<asp:TextBox id="tb_Tmps" runat="server" /><asp:TextBox id="tb_TmpsId" runat="server" />
<asp:LinkButton id="btnAddUser" runat="server" /><asp:LinkButton id="btnAddTmps" runat="server" />
</div>
</form>
</body>
</html>
