<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.rptCond" %>
<!DOCTYPE html>
<html>
<head><title>Report conditions</title></head>
<body>
<form id="Form1" method="post" runat="server">
<asp:Table id="tCond" runat="server">
<asp:TableRow><asp:TableCell>Report name</asp:TableCell><asp:TableCell><asp:TextBox id="txtrepName" runat="server" /><input type="hidden" runat="server" value="repName.1" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell><%# mRm.GetString("00103") %></asp:TableCell><asp:TableCell><asp:DropDownList id="cbofiller" runat="server" /><input type="hidden" runat="server" value="filler.2" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell><%# mRm.GetString("00104") %></asp:TableCell><asp:TableCell><asp:DropDownList id="cbofillDept" runat="server" /><input type="hidden" runat="server" value="fillDept.2" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell><%# mRm.GetString("00105") %></asp:TableCell><asp:TableCell><asp:TextBox id="txtfillTime1" runat="server" /> - <asp:TextBox id="txtfillTime2" runat="server" /><input type="hidden" runat="server" value="fillTime.3.start.end" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>Keywords</asp:TableCell><asp:TableCell><asp:TextBox id="txtkeywords" runat="server" /><input type="hidden" runat="server" value="keywords.1" /></asp:TableCell></asp:TableRow>
</asp:Table>
<input type="submit" id="btnQry" runat="server" value="Query" />
<input type="submit" id="btnBack" runat="server" value="Back" />
</form>
</body>
</html>
