<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.InputVar" %>
<!DOCTYPE html>
<html>
<head><title>Input variables</title>
<script>
// OK: hands "rule id,name,value;..." to the form page's applyRules and closes.
function doOk() {
    var input = [], boxes = document.querySelectorAll("#Grid input[data-id]");
    for (var i = 0; i < boxes.length; i++) input.push([boxes[i].getAttribute("data-id"), boxes[i].getAttribute("data-name"), boxes[i].value].join(","));
    window.opener.applyRules(input.join(";"));
    window.close();
}
function doCancel() { window.close(); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<asp:Label id="Label1" runat="server">Values of the rules' input variables</asp:Label>
<input type="hidden" id="hidRecordCount" runat="server">
<asp:DataGrid id="Grid" runat="server" AutoGenerateColumns="False">
<Columns>
<asp:BoundColumn DataField="RuleName" HeaderText="Rule"></asp:BoundColumn>
<asp:BoundColumn DataField="Name" HeaderText="Variable"></asp:BoundColumn>
<asp:TemplateColumn HeaderText="Value">
<ItemTemplate><input data-id='<%# Eval("Id") %>' data-name='<%# Eval("Name") %>' data-bt='<%# Eval("dataType") %>' value='<%# Eval("val") %>'></ItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<button type="button" onclick="doOk()">OK</button> <button type="button" onclick="doCancel()">Cancel</button>
</form>
</body>
</html>
