<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.ProcStateTree_" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00046") %></title>
<script type="text/javascript">
// Reads the process of work item ?wi= from ProcStateTree1.aspx (JSON) and lists its tasks; each
// entry shows its work items in the frame stateMain (ProcStateMain.aspx?ids=...).
function loadTree() {
  var wi = new URLSearchParams(location.search).get("wi") || "";
  var x = new XMLHttpRequest();
  x.open("GET", "ProcStateTree1.aspx?wiId=" + encodeURIComponent(wi));
  x.onload = function () {
    if (x.responseText.trim() == "") return;
    // publicCls.Xml2Json writes its JSON for a single-quoted script string.
    var p = JSON.parse(new Function("return '" + x.responseText.trim() + "';")()), tasks = [], all = [];
    (p.wi || []).forEach(function (w) {
      var t = tasks.filter(function (k) { return k.no == w.no; })[0];
      if (!t) { t = { no: w.no, name: w.name, ids: [] }; tasks.push(t); }
      t.ids.push(w.i); all.push(w.i);
    });
    var ul = document.getElementById("tree"), root = item(ul, p.name || "", all);
    var sub = root.appendChild(document.createElement("ul"));
    tasks.forEach(function (t) { item(sub, t.name, t.ids); });
    root.firstChild.click();
  };
  x.send();
}
function item(ul, text, ids) {
  var li = ul.appendChild(document.createElement("li")), a = li.appendChild(document.createElement("a"));
  a.textContent = text; a.href = "ProcStateMain.aspx?ids=" + ids.join(","); a.target = "stateMain";
  return li;
}
</script>
</head>
<body onload="loadTree()">
<b><%# mRm.GetString("00046") %></b>
<ul id="tree"></ul>
</body>
</html>
