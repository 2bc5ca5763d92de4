<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.viewCond" %>
<!DOCTYPE html>
<html>
<head><title>Conditions</title>
<script type="text/javascript" src="condScript.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<asp:ValidationSummary id="ValidationSummary1" runat="server" />
<asp:Table id="tCond" runat="server"></asp:Table>
<input type="submit" id="btnQry" runat="server" causesvalidation="false" onclick="return Page_ClientValidate();" />
<input type="submit" id="btnBack" runat="server" causesvalidation="false" />
</form>
</body>
</html>
