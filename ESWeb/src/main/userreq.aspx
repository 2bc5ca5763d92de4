<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.main.userreq" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00332") %></title></head>
<body>
<form id="Form1" method="post" runat="server">
<p><asp:Label id="lblInfo" runat="server"></asp:Label></p>
<asp:Panel id="panInfo" runat="server">
<asp:ValidationSummary id="sumInfo" runat="server" />
<p><asp:RadioButton id="rdoOuter" runat="server" GroupName="userType" Checked="true" AutoPostBack="true" />
<asp:RadioButton id="rdoInner" runat="server" GroupName="userType" AutoPostBack="true" /></p>
<table>
<tr><td>Name</td><td><asp:TextBox id="txtName" runat="server" />
<asp:RequiredFieldValidator id="rquName" runat="server" ControlToValidate="txtName" Text="*" /></td></tr>
<tr><td>Login name</td><td><asp:TextBox id="txtLogin" runat="server" />
<asp:RequiredFieldValidator id="rquLogin" runat="server" ControlToValidate="txtLogin" Text="*" /></td></tr>
<tr><td>Password</td><td><asp:TextBox id="txtPwd" runat="server" TextMode="Password" /></td></tr>
<tr id="tCom" runat="server"><td>Company</td><td><asp:TextBox id="txtCompany" runat="server" />
<asp:RequiredFieldValidator id="rquCom" runat="server" ControlToValidate="txtCompany" Text="*" /></td></tr>
<tr id="tAddr" runat="server"><td>Address</td><td><asp:TextBox id="txtAddress" runat="server" />
<asp:RequiredFieldValidator id="rquAddr" runat="server" ControlToValidate="txtAddress" Text="*" /></td></tr>
<tr id="tZipCode" runat="server"><td>Zip code</td><td><asp:TextBox id="txtZipcode" runat="server" /></td></tr>
<tr id="tTele" runat="server"><td>Telephone</td><td><asp:TextBox id="txtTelePhone" runat="server" />
<asp:RequiredFieldValidator id="rquTele" runat="server" ControlToValidate="txtTelePhone" Text="*" /></td></tr>
<tr id="tDept" runat="server"><td>Department</td><td><asp:TextBox id="txtDept" runat="server" />
<asp:RequiredFieldValidator id="rquDept" runat="server" ControlToValidate="txtDept" Text="*" /></td></tr>
<tr><td>Mobile</td><td><asp:TextBox id="txtMobile" runat="server" /></td></tr>
<tr><td>E-mail</td><td><asp:TextBox id="txtEmail" runat="server" />
<asp:RequiredFieldValidator id="rquEmail" runat="server" ControlToValidate="txtEmail" Text="*" />
<asp:RegularExpressionValidator id="rguEmail" runat="server" ControlToValidate="txtEmail" Text="*" ValidationExpression="[^@\s]+@[^@\s]+\.[^@\s]+" /></td></tr>
<tr><td>Remarks</td><td><asp:TextBox id="txtattribute" runat="server" /></td></tr>
</table>
<p><asp:Button id="btnSubmit" runat="server" />
<asp:Button id="btnReset" runat="server" CausesValidation="false" />
<asp:Button id="btnBack" runat="server" CausesValidation="false" /></p>
</asp:Panel>
</form>
</body>
</html>
