<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.DefinedUrlList" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00489") %></title>
<script type="text/javascript">
// Puts the ids of the ticked links into hidDelOuterLinkIds; false when none is ticked.
function IsSeledItem(grid) {
  var c = document.querySelectorAll("#" + grid + " input[name=chkLink]:checked"), ids = [];
  for (var i = 0; i < c.length; i++) ids.push(c[i].value);
  document.getElementById("hidDelOuterLinkIds").value = ids.join(",");
  return ids.length > 0;
}
// The edit dialog: a new link (AddRs) or the link of depth ("id&sSendDgridCurPage=..&sSendDgridSortExp=..").
function PopShowDUrl(type, depth) {
  window.open("AddDefinedUrl.aspx?sType=" + type + (type == "EditRs" ? "&sUrlID=" + depth : ""), "definedUrl", "width=640,height=560,scrollbars=yes");
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3><%# mRm.GetString("00489") %></h3>
<input type="button" id="btnAdd" runat="server" value="Add" onclick="PopShowDUrl('AddRs','')" />
<asp:Button id="btnDel" runat="server" Text="Delete" />
<asp:DataGrid id="dbGridDefinedUrl" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True" OnSortCommand="Sort_Grid">
<PagerStyle Visible="False" />
<Columns>
<asp:TemplateColumn><ItemTemplate><input type="checkbox" name="chkLink" value="<%# Eval("id") %>" /><asp:Label id="lbLinkId" runat="server" style="display:none" Text='<%# Eval("id") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:ButtonColumn CommandName="EditRs" />
<asp:BoundColumn DataField="name" SortExpression="name" />
<asp:BoundColumn DataField="path" SortExpression="path" />
<asp:BoundColumn DataField="desc" SortExpression="desc" />
<asp:BoundColumn DataField="class" SortExpression="class" />
<asp:TemplateColumn SortExpression="ifShow"><ItemTemplate><%# mRm.GetString(Eval("ifShow").ToString() == "1" ? "00491" : "00492") %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn SortExpression="ifOpen"><ItemTemplate><%# mRm.GetString(Eval("ifOpen").ToString() == "1" ? "00491" : "00492") %></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<p><asp:Label id="lblRecordNum" runat="server"></asp:Label> records, page
<asp:Label id="lblCurPage" runat="server"></asp:Label> of <asp:Label id="lblPageNum" runat="server"></asp:Label>
<asp:LinkButton id="btnFirst" runat="server" OnCommand="PageChange" CommandArgument="first">First</asp:LinkButton><asp:Label id="lblFirst" runat="server">First</asp:Label>
<asp:LinkButton id="btnPre" runat="server" OnCommand="PageChange" CommandArgument="pre">Previous</asp:LinkButton><asp:Label id="lblPre" runat="server">Previous</asp:Label>
<asp:LinkButton id="btnNext" runat="server" OnCommand="PageChange" CommandArgument="next">Next</asp:LinkButton><asp:Label id="lblNext" runat="server">Next</asp:Label>
<asp:LinkButton id="btnLast" runat="server" OnCommand="PageChange" CommandArgument="last">Last</asp:LinkButton><asp:Label id="lblLast" runat="server">Last</asp:Label>
<asp:TextBox id="txtCurPage" runat="server" Columns="3"></asp:TextBox><asp:Button id="btnGo" runat="server" Text="Go"></asp:Button></p>
<input type="hidden" id="hidDelOuterLinkIds" runat="server" />
</form>
</body>
</html>
