<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.saveByXl" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00402") %></title></head>
<body>
<!-- The host page of the spreadsheet client, a program outside this project: it reads the connection
     from the hidden fields, sends the record to ../RequestUrl/preSaveByXl.aspx and saves through
     preSave.aspx with aepUrl=saveByXl.aspx; the labels show its steps. -->
<form id="Form1" method="post" runat="server">
<asp:Label id="l1" runat="server" /><br /><asp:Label id="l2" runat="server" /><br /><asp:Label id="l3" runat="server" /><br />
<asp:Label id="l4" runat="server" /><br /><asp:Label id="l5" runat="server" />
<input type="hidden" id="txtUserId" runat="server" /><input type="hidden" id="txtConnId" runat="server" />
<input type="hidden" id="hidServerName" runat="server" /><input type="hidden" id="hidDbName" runat="server" />
<input type="hidden" id="hidUrl1" runat="server" /><input type="hidden" id="hidNameXml" runat="server" /><input type="hidden" id="hidK" runat="server" />
<input type="hidden" id="hidBookXml" runat="server" /><input type="hidden" id="hidFsXml" runat="server" />
</form>
</body>
</html>
