<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Main1" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Form</title>
<link rel="stylesheet" href="main.css">
<script src="../Appfunc/main.js"></script>
</head><form id="Form1" method="post" runat="server">
<input type="hidden" id="hidCssFile" runat="server"><input type="hidden" id="hidCssFile1" runat="server">
<input type="hidden" id="txtCurSheet" runat="server"><input type="hidden" id="txtCurBtn" runat="server">
<input type="hidden" id="hidSelRules" runat="server"><input type="hidden" id="hidInputVars" runat="server">
<div id="toolbar1">
<button type="button" id="btnSave"><%= Session["saveTitle"] %></button>
<button type="button" id="btnSaveTempWi"><%# mRm.GetString("00312") %></button>
<button type="button" id="btnUntreadWi">Send back</button>
<button type="button" id="btnQry"><%# mRm.GetString("00071") %></button>
<button type="button" id="btnAppRules">Apply rules</button>
<button type="button" id="btnSchedule">Schedule</button>
<button type="button" id="tbtn_print"><%# mRm.GetString("00208") %></button>
<button type="button" id="tbtn_print_preview"><%# mRm.GetString("00209") %></button>
<button type="button" id="tbtn_print_custom">Custom print</button>
</div>
<asp:Panel id="PanelTotal" runat="server"></asp:Panel>
<div id="sheetBar"><table cellspacing="0" cellpadding="0"><tr id="trSheetsPos" runat="server"></tr></table><table id="tblSheets" cellspacing="0" cellpadding="0"><tr id="trSheets" runat="server"></tr></table></div>
<asp:DataGrid id="GridRules" runat="server" AutoGenerateColumns="False">
<Columns>
<asp:TemplateColumn>
<HeaderTemplate><a id="aSelect" runat="server">All</a></HeaderTemplate>
<ItemTemplate><input type="checkbox" id="C" runat="server"><input type="hidden" id="hidId" runat="server" value='<%# Eval("Id") %>'></ItemTemplate>
</asp:TemplateColumn>
<asp:BoundColumn DataField="Name" HeaderText="Rules"></asp:BoundColumn>
</Columns>
</asp:DataGrid>
</form>
</html>
