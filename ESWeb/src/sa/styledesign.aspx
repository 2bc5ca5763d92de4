<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.styledesign" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00508") %></title>
<script type="text/javascript">
// Alternating colours (rdo_yes) or selected and hover colours (rdo_no): the panels of the one chosen show.
function showTurn(on) {
  var t = ["pnl_turn", "pnl_turn2", "pnl_turn3", "pnl_turn4"], s = ["pnl_sel", "pnl_sel2", "pnl_sel3", "pnl_sel4"];
  for (var i = 0; i < 4; i++) { document.getElementById(t[i]).style.display = on ? "" : "none"; document.getElementById(s[i]).style.display = on ? "none" : ""; }
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3><%# mRm.GetString("00508") %></h3>
<table><tr>
<td id="TabTitle0" runat="server"><asp:Button id="btn_title" runat="server" Text="Header" /></td>
<td id="TabTitle1" runat="server"><asp:Button id="tbn_clumn" runat="server" Text="Rows" /></td>
<td id="TabTitle2" runat="server"><asp:Button id="btn_yuanshi" runat="server" Text="Default" /></td>
</tr></table>
<div id="Tabs0" runat="server"><table>
<tr><td>Background colour</td><td><asp:TextBox id="txt_titbgcolor" runat="server" /></td></tr>
<tr><td>Font colour</td><td><asp:TextBox id="txt_titfontcolor" runat="server" /></td></tr>
<tr><td>Font</td><td><asp:DropDownList id="cbo_fontname" runat="server" /></td></tr>
<tr><td>Size</td><td><asp:DropDownList id="cbo_fontsize" runat="server"><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem><asp:ListItem>13</asp:ListItem><asp:ListItem>14</asp:ListItem><asp:ListItem>16</asp:ListItem><asp:ListItem>18</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>24</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>Height</td><td><asp:TextBox id="txt_height" runat="server" /></td></tr>
<tr><td>Bold</td><td><input type="radio" id="rdo_boldYes" name="tbold" runat="server" />Yes <input type="radio" id="rdo_boldNo" name="tbold" runat="server" />No</td></tr>
<tr><td>Italic</td><td><input type="radio" id="rdo_ItalicYes" name="titalic" runat="server" />Yes <input type="radio" id="rdo_ItalicNo" name="titalic" runat="server" />No</td></tr>
<tr><td>Overline</td><td><input type="radio" id="rdo_OverlineYes" name="toverline" runat="server" />Yes <input type="radio" id="rdo_OverlineNo" name="toverline" runat="server" />No</td></tr>
<tr><td>Underline</td><td><input type="radio" id="rdo_UnderlineYes" name="tunderline" runat="server" />Yes <input type="radio" id="rdo_UnderlineNo" name="tunderline" runat="server" />No</td></tr>
<tr><td>Strikeout</td><td><input type="radio" id="rdo_StrikeoutYes" name="tstrikeout" runat="server" />Yes <input type="radio" id="rdo_StrikeoutNo" name="tstrikeout" runat="server" />No</td></tr>
<tr><td>Alignment</td><td><input type="radio" id="rdo_Center" name="talign" runat="server" />Centre <input type="radio" id="rdo_Left" name="talign" runat="server" />Left</td></tr>
</table></div>
<div id="Tabs1" runat="server"><table>
<tr><td>Background colour</td><td><asp:TextBox id="txt_colbgcolor" runat="server" /></td></tr>
<tr><td>Font colour</td><td><asp:TextBox id="txt_colfontcolor" runat="server" /></td></tr>
<tr><td>Font</td><td><asp:DropDownList id="cbo_hfontname" runat="server" /></td></tr>
<tr><td>Size</td><td><asp:DropDownList id="cbo_hfontsize" runat="server"><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem><asp:ListItem>13</asp:ListItem><asp:ListItem>14</asp:ListItem><asp:ListItem>16</asp:ListItem><asp:ListItem>18</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>24</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>Height</td><td><asp:TextBox id="txt_Hheight" runat="server" /></td></tr>
<tr><td>Bold</td><td><input type="radio" id="rdo_HBoldYes" name="hbold" runat="server" />Yes <input type="radio" id="rdo_HBoldNo" name="hbold" runat="server" />No</td></tr>
<tr><td>Italic</td><td><input type="radio" id="rdo_HItalicYes" name="hitalic" runat="server" />Yes <input type="radio" id="rdo_HItalicNo" name="hitalic" runat="server" />No</td></tr>
<tr><td>Overline</td><td><input type="radio" id="rdo_HOverlineYes" name="hoverline" runat="server" />Yes <input type="radio" id="rdo_HOverlineNo" name="hoverline" runat="server" />No</td></tr>
<tr><td>Underline</td><td><input type="radio" id="rdo_HUnderlineYes" name="hunderline" runat="server" />Yes <input type="radio" id="rdo_HUnderlineNo" name="hunderline" runat="server" />No</td></tr>
<tr><td>Strikeout</td><td><input type="radio" id="rdo_HStrikeoutYes" name="hstrikeout" runat="server" />Yes <input type="radio" id="rdo_HStrikeoutNo" name="hstrikeout" runat="server" />No</td></tr>
<tr><td>Alignment</td><td><input type="radio" id="rdo_HCenter" name="halign" runat="server" />Centre <input type="radio" id="rdo_HLeft" name="halign" runat="server" />Left</td></tr>
<tr><td>Alternating colours</td><td><input type="radio" id="rdo_yes" name="turn" runat="server" onclick="showTurn(true)" />Yes <input type="radio" id="rdo_no" name="turn" runat="server" onclick="showTurn(false)" />No</td></tr>
<tr><td><asp:Panel id="pnl_turn3" runat="server">First colour</asp:Panel><asp:Panel id="pnl_sel3" runat="server">Selected row colour</asp:Panel></td>
<td><asp:Panel id="pnl_turn" runat="server"><asp:TextBox id="txt_jx1" runat="server" /></asp:Panel><asp:Panel id="pnl_sel" runat="server"><asp:TextBox id="txt_sel1" runat="server" /></asp:Panel></td></tr>
<tr><td><asp:Panel id="pnl_turn4" runat="server">Second colour</asp:Panel><asp:Panel id="pnl_sel4" runat="server">Hover colour</asp:Panel></td>
<td><asp:Panel id="pnl_turn2" runat="server"><asp:TextBox id="txt_jx2" runat="server" /></asp:Panel><asp:Panel id="pnl_sel2" runat="server"><asp:TextBox id="txt_sel2" runat="server" /></asp:Panel></td></tr>
<tr><td>Rows per page</td><td><asp:TextBox id="txt_rowmax" runat="server" /></td></tr>
<tr><td>Width</td><td><input type="radio" id="rdo_tbzh" name="width" runat="server" />Full <input type="radio" id="rdo_tbgd" name="width" runat="server" />Fixed</td></tr>
</table></div>
<div id="Tabs2" runat="server"><p>Restore the default style of the lists.</p></div>
<table><tr>
<td id="td_ll" runat="server"><asp:Button id="btn_ll" runat="server" Text="Preview" /></td>
<td id="td_save" runat="server"><asp:Button id="btn_save" runat="server" Text="Save" /></td>
<td id="td_huifu" runat="server"><asp:Button id="btn_huifu" runat="server" Text="Restore" /></td>
<td id="message" runat="server"></td>
</tr></table>
<asp:Panel id="panelMain" runat="server"><asp:DataGrid id="dbgrid1" runat="server" AutoGenerateColumns="True" /></asp:Panel>
</form>
</body>
</html>
