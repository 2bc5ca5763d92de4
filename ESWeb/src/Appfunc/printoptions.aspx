<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.prePrintOptions" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00208") %></title>
<style>body { font: 13px Arial, sans-serif; } fieldset { margin: 6px 0; }</style>
<script type="text/javascript">
// The print options of the form page: which sheets, the page's orientation and the cell borders;
// OK prints the form page with them (printBook).
function doPrint() {
  opener.printBook({ all: document.getElementById("optAll").checked, landscape: document.getElementById("optLandscape").checked,
                     grid: document.getElementById("chkGrid").checked });
  window.close();
}
</script>
</head>
<body>
<fieldset><legend>Sheets</legend>
<label><input type="radio" name="sheets" id="optCurrent" checked> Current sheet</label>
<label><input type="radio" name="sheets" id="optAll"> All sheets</label></fieldset>
<fieldset><legend>Orientation</legend>
<label><input type="radio" name="orient" id="optPortrait" checked> Portrait</label>
<label><input type="radio" name="orient" id="optLandscape"> Landscape</label></fieldset>
<label><input type="checkbox" id="chkGrid" checked> Cell borders</label>
<p><input type="button" value="<%# mRm.GetString("00208") %>" onclick="doPrint()"> <input type="button" value="Cancel" onclick="window.close()"></p>
</body>
</html>
