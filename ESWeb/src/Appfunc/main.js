// The form page's client (main.aspx, ESWeb.Main1): the functions and objects its server scripts
// call. The server hands its data to addServerProperties (sheetInfo, cellMap<n>, treeSpec, formatSpec,
// menus), to arrV (the values: arrV[sheet][row][col]), ops (the drop-down lists by sn),
// ES.ActiveBook and dirtyBuffer. A cell (td x=row y=col in table Grid<sheet>) with s >= 0 can be
// edited unless the book is read-only; sn names its drop-down list in ops.

var arrV = [], ops = {};
var ES = { props: {}, ActiveBook: { readonly: true } };

function addServerProperties(name, value, isList) {
    var v = value;
    if (typeof value === "string") {
        try { v = JSON.parse(value); } catch (e) { v = eval("(" + value + ")"); }
    }
    if (isList) {
        (ES.props[name] = ES.props[name] || []).push(v);
    } else {
        ES.props[name] = v;
    }
}

// The cells typed in since the last save, as the server's pages read them: {t, r, c, v}.
var dirtyBuffer = {
    bufferSize: 50,
    items: [],
    add: function (t, r, c, v) {
        arrV[t][r][c] = v;
        for (var i = 0; i < this.items.length; i++) {
            var it = this.items[i];
            if (it.t == t && it.r == r && it.c == c) { it.v = v; return; }
        }
        this.items.push({ t: t, r: r, c: c, v: v });
    },
    toJson: function () { return JSON.stringify(this.items); },
    clear: function () { this.items = []; }
};

// The IE toolbar the server's scripts name: its items are the buttons of div toolbar1.
var toolbar1 = { items: { get: function (id) { return document.getElementById(id); } } };

function sheetPanels() {
    return document.querySelectorAll("#PanelTotal > div[id^=Panel]");
}

// Shows sheet gridNo (its Panel and Grid number) and marks its tab.
function clkSheet(gridNo, maxNo) {
    commitEdit();
    var panels = sheetPanels(), btn = 0;
    for (var i = 0; i < panels.length; i++) {
        var on = panels[i].id == "Panel" + gridNo;
        panels[i].style.display = on ? "block" : "none";
        if (on) btn = parseInt(panels[i].getAttribute("btn"), 10);
    }
    document.getElementById("txtCurSheet").value = gridNo;
    document.getElementById("txtCurBtn").value = btn;
    var tabs = document.querySelectorAll("#trSheets td[onclick]");
    for (var j = 0; j < tabs.length; j++) {
        var cur = tabs[j].getAttribute("onclick").indexOf("clkSheet(" + gridNo + ",") >= 0;
        tabs[j].style.backgroundColor = cur ? "white" : "#D4D0C8";
        tabs[j].style.fontWeight = cur ? "bold" : "normal";
    }
}

// The buttons left of the tabs: the first, previous, next or last visible sheet.
function clkSheetPos(where, maxNo) {
    var tabs = document.querySelectorAll("#trSheets td[onclick]"), nos = [];
    for (var i = 0; i < tabs.length; i++) nos.push(parseInt(/clkSheet\((\d+)/.exec(tabs[i].getAttribute("onclick"))[1], 10));
    if (nos.length == 0) return;
    var k = nos.indexOf(parseInt(document.getElementById("txtCurSheet").value, 10));
    if (where == "begin") k = 0;
    else if (where == "end") k = nos.length - 1;
    else if (where == "left") k = Math.max(k - 1, 0);
    else k = Math.min(k + 1, nos.length - 1);
    clkSheet(nos[k], maxNo);
}

// The rules grid's header link: ticks every rule and keeps their ids in hidSelRules.
function selectAll(gridId) {
    var ids = [], boxes = document.querySelectorAll("#" + gridId + " input[type=checkbox]");
    for (var i = 0; i < boxes.length; i++) {
        boxes[i].checked = true;
        var id = boxes[i].parentNode.querySelector("input[type=hidden]");
        if (id) ids.push(id.value);
    }
    document.getElementById("hidSelRules").value = ids.join(",");
}

// A picture of a cell: opens it (an editable cell shows its menu instead).
function clickImage() {
    var el = window.event && (window.event.target || window.event.srcElement);
    if (el && el.tagName == "IMG" && !canEdit(el.closest("td"))) window.open(el.src, "_blank");
}

// The context menu of a picture (1) or link (0) in an editable cell: remembers what it is for.
function createMenu(kind) {
    var el = window.event && (window.event.target || window.event.srcElement);
    ES.menu = { kind: kind, target: el };
}

// The charts the server placed (inc/chartCLs.vb): img chartImg<sheet>_<no> in a box that can be
// dragged; its context menu changes the chart's type through getChart.aspx, which redraws the
// picture from the values typed so far.
ES.chart = {
    types: [["Bars", 0], ["Lines", 6], ["Pie", 18]],
    moveChart: function (box) {
        var e = window.event;
        if (e.button != 0) return;
        var x0 = e.clientX - box.offsetLeft, y0 = e.clientY - box.offsetTop;
        e.preventDefault();
        function move(ev) { box.style.left = (ev.clientX - x0) + "px"; box.style.top = (ev.clientY - y0) + "px"; }
        function up() { document.removeEventListener("mousemove", move); document.removeEventListener("mouseup", up); }
        document.addEventListener("mousemove", move);
        document.addEventListener("mouseup", up);
    },
    initChartMenu: function () {
        var img = window.event.target;
        img.oncontextmenu = function (e) {
            e.preventDefault();
            var menu = document.getElementById("chartMenu") || document.body.appendChild(document.createElement("div"));
            menu.id = "chartMenu";
            menu.innerHTML = "";
            ES.chart.types.forEach(function (t) {
                var item = menu.appendChild(document.createElement("div"));
                item.textContent = t[0];
                item.onclick = function () { menu.remove(); ES.chart.setType(img, t[1]); };
            });
            menu.style.left = e.clientX + "px";
            menu.style.top = e.clientY + "px";
            setTimeout(function () { document.addEventListener("click", function () { menu.remove(); }, { once: true }); }, 0);
        };
    },
    setType: function (img, type) {
        var x = new XMLHttpRequest();
        x.open("POST", "getChart.aspx?k=" + encodeURIComponent(document.getElementById("hidCssFile").value));
        x.setRequestHeader("Content-Type", "application/x-www-form-urlencoded");
        x.onload = function () {
            var r = eval("(" + x.responseText + ")");
            if (r.isOk) ES.chart.refresh([img.id]);
            else alert(r.errMsg);
        };
        x.send("p=" + encodeURIComponent(img.src.split("?")[0]) + "&t=" + type + "&data=" + encodeURIComponent(dirtyBuffer.toJson()));
    },
    // Reloads the pictures (img ids) the server has drawn anew.
    refresh: function (ids) {
        for (var i = 0; ids && i < ids.length; i++) {
            var img = document.getElementById(ids[i]);
            if (img) img.src = img.src.split("?")[0] + "?" + new Date().getTime();
        }
    }
};

var editing = null;

function canEdit(td) {
    var s = td.getAttribute("s");
    return !ES.ActiveBook.readonly && s !== null && parseInt(s, 10) >= 0 && td.style.display != "none";
}

function beginEdit(td) {
    if (editing && editing.td == td) return;
    commitEdit();
    if (!canEdit(td)) return;
    var t = parseInt(td.closest("table").id.substring(4), 10);
    var r = parseInt(td.getAttribute("x"), 10), c = parseInt(td.getAttribute("y"), 10);
    var bt = td.getAttribute("bt"), spec = (ES.props.treeSpec || {})[td.getAttribute("sn")];
    ES.pick = { td: td, t: t, r: r, c: c };
    if (bt == "6" || bt == "7") return fileMenu(td, bt);
    if (spec) return popUp(td.getAttribute("sn").split(",")[0], arrV[t][r][c], spec[0], paramValues(spec[1], r, c), ES.ActiveBook.taskName || "");
    var list = td.getAttribute("sn") && ops[td.getAttribute("sn")];
    var box = document.createElement(list ? "select" : "input");
    if (bt == "3") box.type = "date";
    if (list) {
        box.appendChild(document.createElement("option"));
        for (var i = 0; i < list.length; i++) {
            var o = document.createElement("option");
            o.text = o.value = list[i];
            box.appendChild(o);
        }
    }
    box.value = arrV[t][r][c];
    editing = { td: td, box: box, t: t, r: r, c: c, html: td.innerHTML };
    td.innerHTML = "";
    td.appendChild(box);
    td.className += " editing";
    box.focus();
    box.addEventListener("keydown", function (e) {
        if (e.key == "Enter") { commitEdit(); e.preventDefault(); }
        else if (e.key == "Escape") { cancelEdit(); }
        else if (e.key == "Tab") { e.preventDefault(); moveEdit(e.shiftKey ? "p" : "n"); }
    });
    if (list || bt == "3") box.addEventListener("change", commitEdit);
}

function endEdit(text) {
    var ed = editing;
    editing = null;
    ed.td.textContent = text;
    ed.td.className = ed.td.className.replace(/ ?editing/g, "");
    return ed;
}

function commitEdit() {
    if (!editing) return;
    var v = editing.box.value;
    if (v == arrV[editing.t][editing.r][editing.c]) {
        var html = editing.html, ed = endEdit("");
        ed.td.innerHTML = html;
        return;
    }
    var e = endEdit(v == "" ? "\u00a0" : v);
    dirtyBuffer.add(e.t, e.r, e.c, v);
    var auto = e.td.getAttribute("auto");
    if (auto) postBook("../RequestUrl/requestCal.aspx", { useBy: "cal", t: e.t, r: e.r, c: e.c, auto: auto });
    else if (dirtyBuffer.items.length >= dirtyBuffer.bufferSize) postBook("../Appfunc/common.aspx", { opType: "flush" });
}

// Posts fields and the cells typed in since the last call (data) to a page of the open book
// (?k=hidCssFile), then writes its answer into the sheet: plain JSON, or JSON written as the body
// of a string (requestCal).
function postBook(url, fields) {
    fields.data = dirtyBuffer.toJson();
    var sent = dirtyBuffer.items.length;
    return fetch(url + "?k=" + encodeURIComponent(document.getElementById("hidCssFile").value), {
        method: "POST", body: new URLSearchParams(fields), credentials: "same-origin"
    }).then(function (resp) { return resp.text(); }).then(function (text) {
        if (text.charAt(1) == "\\") text = JSON.parse('"' + text + '"');
        var a = JSON.parse(text);
        if (String(a.isOk) != "true") { alert(a.errMsg); return a; }
        dirtyBuffer.items.splice(0, sent);
        if (a.expand) { document.getElementById("Form1").submit(); return a; }
        for (var sn in a.ops || {}) ops[sn] = a.ops[sn];
        (a.res || []).forEach(writeCell);
        ES.chart.refresh(a.charts);
        return a;
    });
}

// One cell of a server's answer {t, r, c[, v, txt, xl, sn]}: its value, text, style and list.
function writeCell(x) {
    var td = document.querySelector("#Grid" + x.t + " td[x='" + x.r + "'][y='" + x.c + "']");
    if (x.v !== undefined) arrV[x.t][x.r][x.c] = x.v;
    if (!td) return;
    if (x.txt !== undefined) td.textContent = x.txt.trim() == "" ? "\u00a0" : x.txt;
    if (x.xl !== undefined) td.className = x.xl;
    if (x.sn) td.setAttribute("sn", x.sn);
}

function cancelEdit() {
    if (!editing) return;
    var html = editing.html, ed = endEdit("");
    ed.td.innerHTML = html;
}

// Tab and Shift+Tab: the next or previous editable cell of the sheet, by the server's cellMap.
function moveEdit(dir) {
    var ed = editing, map = ES.props["cellMap" + ed.t];
    commitEdit();
    var cell = map && map[ed.r + ":" + ed.c];
    if (!cell) return;
    var xy = cell[dir].split(":");
    var td = document.querySelector("#Grid" + ed.t + " td[x='" + xy[0] + "'][y='" + xy[1] + "']");
    if (td) beginEdit(td);
}

// A value put into a cell by a picker or a dialog: shown (as html when given) and kept in the buffer.
function setCell(t, r, c, v, html) {
    var td = document.querySelector("#Grid" + t + " td[x='" + r + "'][y='" + c + "']");
    if (td) {
        if (html) td.innerHTML = html; else td.textContent = v == "" ? "\u00a0" : v;
    }
    dirtyBuffer.add(t, r, c, v);
}

// The chosen row of a pick list (popupList.aspx): its columns go into the cells the list names.
function fillCells(items) {
    for (var i = 0; i < items.length; i++) setCell(items[i].t, items[i].r, items[i].c, items[i].v);
}

// The chosen node(s) of a tree (Scratch.aspx) go into the cell it was opened for.
function setPicked(v) {
    setCell(ES.pick.t, ES.pick.r, ES.pick.c, v);
}

// The values of the cells a popup's filter reads (treeSpec's "sheet:row:col" list; n: this row, r1-r2: rows joined by ":").
function paramValues(coords, r, c) {
    if (!coords) return "";
    return coords.split(",").map(function (p) {
        var a = p.split(":"), rows = a[1] == "n" ? [r] : a[1].split("-"), cols = a[2] == "n" ? [c] : a[2].split("-"), out = [];
        for (var i = +rows[0]; i <= +(rows[1] || rows[0]); i++)
            for (var j = +cols[0]; j <= +(cols[1] || cols[0]); j++) out.push(arrV[a[0]][i][j]);
        return out.join(":");
    }).join(",");
}

function bookKey() { return encodeURIComponent(document.getElementById("hidCssFile").value); }

// Opens the picker of a cell whose field has a tree: the pick list of a reference table when the name is
// also one of the book's lists (ops), else the tree.
function popUp(tree, value, fieldId, params, taskName) {
    var p = ES.pick, e = encodeURIComponent;
    var q = "?k=" + bookKey() + "&id=" + fieldId + "&paras=" + e(params) + "&taskname=" + e(taskName) + "&t=" + p.t + "&r=" + p.r + "&c=" + p.c;
    if (ops[tree]) window.open("../Appfunc/popupList.aspx" + q + "&name=" + e(tree), "popupList", "width=640,height=480,scrollbars=yes");
    else window.open("../Appfunc/Scratch.aspx" + q + "&treename=" + e(tree) + "&value=" + e(value), "Scratch", "width=360,height=480,scrollbars=yes");
}

// The upload dialog (insertPic.aspx framing FileUpload.aspx) over the page, for the cell of ES.pick.
var uploadDialog = {
    show: function (op) {
        var p = ES.pick, d = document.createElement("div");
        p.i = (op == "InsertImage" ? "pic" : "lnk") + p.t + "_" + p.r + "_" + p.c + "_" + Date.now();
        d.id = "uploadDialog";
        d.innerHTML = "<iframe src='../Appfunc/insertPic.aspx?k=" + bookKey() + "&op=" + op + "&p=" + p.i + "|" + p.t + "-" + p.r + "-" + p.c + "'></iframe>";
        document.body.appendChild(d);
    },
    hide: function () {
        var d = document.getElementById("uploadDialog");
        if (d) d.parentNode.removeChild(d);
    }
};

// FileUpload's answer: an error text, or the stored file (or the web link) to show in the cell.
function feedback(err, id, op, name) {
    uploadDialog.hide();
    if (err) { alert(err); return; }
    var p = ES.pick, a = document.createElement(op == "InsertImage" ? "img" : "a");
    a.setAttribute(op == "InsertImage" ? "src" : "href", op == "InsertLink" ? name : "../chart/" + id);
    if (op == "InsertImage") a.setAttribute("onclick", "if (window.clickImage) clickImage();");
    else { a.textContent = name; a.target = "_blank"; }
    setCell(p.t, p.r, p.c, p.i, a.outerHTML);
}

// The menu of a picture (bt 6) or link (bt 7) cell: insert, open, delete.
function fileMenu(td, bt) {
    closeMenu();
    var m = document.createElement("div"), v = arrV[ES.pick.t][ES.pick.r][ES.pick.c], items = [];
    if (bt == "6") items.push(["Insert picture...", function () { uploadDialog.show("InsertImage"); }]);
    else items.push(["Attach file...", function () { uploadDialog.show("InsertFile"); }], ["Web link...", function () { uploadDialog.show("InsertLink"); }]);
    if (v) items.push(["Delete", function () { deleteFile(td, bt); }]);
    m.id = "cellMenu";
    items.forEach(function (it) {
        var b = document.createElement("button");
        b.type = "button"; b.textContent = it[0];
        b.onclick = function (e) { e.stopPropagation(); closeMenu(); it[1](); };
        m.appendChild(b);
    });
    td.appendChild(m);
}

function closeMenu() {
    var m = document.getElementById("cellMenu");
    if (m) m.parentNode.removeChild(m);
}

// Removes the cell's picture or link from the book (FileUpload) and its stored file (delFile).
function deleteFile(td, bt) {
    var p = ES.pick, el = td.querySelector("img,a"), src = el ? el.getAttribute("src") || el.getAttribute("href") : "";
    var body = new URLSearchParams({ OpType: bt == "6" ? "DeleteImage" : "DeleteLink", ExtraParas: arrV[p.t][p.r][p.c] + "|" + p.t + "-" + p.r + "-" + p.c });
    fetch("../Appfunc/FileUpload.aspx?k=" + bookKey(), { method: "POST", body: body, credentials: "same-origin" }).then(function () {
        if (src.indexOf("../chart/") == 0)
            return fetch("../Appfunc/delFile.aspx", { method: "POST", body: new URLSearchParams({ sfN: decodeURIComponent(src.substring(9)) }), credentials: "same-origin" });
    }).then(function () { setCell(p.t, p.r, p.c, ""); });
}

// Prints the book: opts from printoptions.aspx (all: every sheet, landscape, grid: cell borders).
function printBook(opts) {
    opts = opts || {};
    var st = document.createElement("style"), shown = [];
    st.textContent = "@page { size: " + (opts.landscape ? "landscape" : "portrait") + "; }" + (opts.grid === false ? ".SimpleResultTable td { border: 0; }" : "");
    document.head.appendChild(st);
    if (opts.all) [].forEach.call(sheetPanels(), function (d) { if (d.style.display == "none") { shown.push(d); d.style.display = "block"; } });
    window.print();
    shown.forEach(function (d) { d.style.display = "none"; });
    st.parentNode.removeChild(st);
}

// Saving (the toolbar's Save, Save Draft and Send back): the cells typed in since the last save go to
// verify.aspx, which writes them into the book and checks them (a draft or a sending back does not
// ask for the required cells); errors mark their cells and stop the save. Then the save dialog,
// ES.ActiveBook.saveUrl with submit naming the button, opens over the form: preSave.aspx saves and
// answers through handleSaveResponse, OpenPrint or handleSaveOut.
function saveBook(btn) {
    commitEdit();
    var k = /[?&]k=([^&]*)/.exec(ES.ActiveBook.saveUrl)[1];
    var req = new XMLHttpRequest();
    req.open("POST", "../Appfunc/verify.aspx?k=" + k, true);
    req.setRequestHeader("Content-Type", "application/x-www-form-urlencoded");
    req.onload = function () {
        var res = parseReply(req.responseText);
        var marked = document.querySelectorAll("td.errCell");
        for (var i = 0; i < marked.length; i++) marked[i].className = marked[i].className.replace(/ ?errCell/g, "");
        if (!res.isOk) { markErrors(res); return; }
        showSaveMessage("");
        dirtyBuffer.clear();
        openSaveDialog(ES.ActiveBook.saveUrl + "&submit=" + btn);
    };
    req.send("data=" + encodeURIComponent(dirtyBuffer.toJson()) + (btn == "btnSave" ? "" : "&verifynull=false"));
}

function parseReply(text) {
    try { return JSON.parse(text); } catch (e) { return eval("(" + text + ")"); }
}

// The cells of errSpec ({t, r, c, err}) get the class errCell; the first sheet with errors is shown.
function markErrors(res) {
    var spec = res.errSpec || [];
    for (var i = 0; i < spec.length; i++) {
        var td = document.querySelector("#Grid" + spec[i].t + " td[x='" + spec[i].r + "'][y='" + spec[i].c + "']");
        if (td) td.className += " errCell";
    }
    if (res.errSheetNo !== undefined && res.errSheetNo >= 0) clkSheet(parseInt(res.errSheetNo, 10));
    showSaveMessage(res.errMsg);
}

function showSaveMessage(html) {
    var box = document.getElementById("saveMsg");
    if (!box) {
        box = document.createElement("div");
        box.id = "saveMsg";
        box.onclick = function () { box.style.display = "none"; };
        document.body.appendChild(box);
    }
    box.innerHTML = html || "";
    box.style.display = html ? "block" : "none";
}

function openSaveDialog(url) {
    var dlg = document.getElementById("saveDialog");
    if (!dlg) {
        dlg = document.createElement("div");
        dlg.id = "saveDialog";
        dlg.innerHTML = "<iframe name='saveFrame' id='saveFrame'></iframe>";
        document.body.appendChild(dlg);
    }
    dlg.style.display = "block";
    document.getElementById("saveFrame").src = url;
}

function closeSaveDialog() {
    var dlg = document.getElementById("saveDialog");
    if (dlg) dlg.style.display = "none";
}

function messageText(html) {
    var d = document.createElement("div");
    d.innerHTML = (html || "").replace(/<br>/gi, "\n");
    return d.textContent;
}

// The save dialog's answer: the message, then the page the form goes back to (url: the aepUrl, or
// the form again), or, when newUrl is given, a new form if the user wants to enter another record.
function handleSaveResponse(url, msg, updId, newUrl) {
    closeSaveDialog();
    url = new URL(url, document.URL).href;   // relative to the form page, not to the dialog that calls this
    if (newUrl) {
        location.href = confirm(messageText(msg)) ? newUrl : url;
    } else {
        alert(messageText(msg));
        location.href = url;
    }
}

// As handleSaveResponse, after printing the saved case when the template asks for it (popPrint).
function OpenPrint(url, msg, updId, newUrl, popPrint) {
    if (popPrint != "0") window.print();
    handleSaveResponse(url, msg, updId, newUrl);
}

// Saved from a login of another site: the form's window closes.
function handleSaveOut() {
    closeSaveDialog();
    window.close();
}

// The button Apply rules: the ticked rules of GridRules go into hidSelRules; when one of them has
// input variables (hidInputVars), InputVar.aspx asks for their values and calls applyRules.
function clickAppRules() {
    commitEdit();
    var ids = [], boxes = document.querySelectorAll("#GridRules input[type=checkbox]");
    for (var i = 0; i < boxes.length; i++) {
        if (boxes[i].checked) ids.push(boxes[i].parentNode.querySelector("input[type=hidden]").value);
    }
    document.getElementById("hidSelRules").value = ids.join(",");
    if (ids.length == 0) return;
    var vars = document.getElementById("hidInputVars").value;
    if (ids.some(function (id) { return vars.indexOf('InputVars id="' + id + '"') >= 0; })) {
        window.open("../Appfunc/InputVar.aspx?k=" + encodeURIComponent(document.getElementById("hidCssFile").value) + "&sSelRules=" + ids.join(","), "InputVar", "width=480,height=320");
    } else applyRules("");
}

// Applies the rules of hidSelRules with the input values ("rule id,name,value;...").
function applyRules(input) {
    return postBook("../RequestUrl/applyRules.aspx", {
        useBy: "rules", t: "Grid" + (document.getElementById("txtCurSheet").value || 0), r: 0, c: 0,
        rules: document.getElementById("hidSelRules").value, input: input
    });
}

document.addEventListener("DOMContentLoaded", function () {
    var prints = { tbtn_print: function () { printBook(); }, tbtn_print_preview: function () { printBook(); },
        tbtn_print_custom: function () { window.open("../Appfunc/printoptions.aspx", "printoptions", "width=360,height=300"); } };
    for (var id in prints) if (document.getElementById(id)) document.getElementById(id).onclick = prints[id];
    var rulesBtn = document.getElementById("btnAppRules");
    if (rulesBtn) rulesBtn.addEventListener("click", clickAppRules);
    var css = document.getElementById("hidCssFile1");
    if (css && css.value) {
        var link = document.createElement("link");
        link.rel = "stylesheet";
        link.href = "../tmpStyles/" + css.value;
        document.head.appendChild(link);
    }
    var menus = ES.props.menus || {};
    for (var id in menus) {
        var b = document.getElementById(id);
        if (!b) continue;
        if (menus[id] == "hidden") b.style.display = "none";
        else if (menus[id] == "disable") b.disabled = true;
    }
    ["btnSave", "btnSaveTempWi", "btnUntreadWi"].forEach(function (id) {
        var b = document.getElementById(id);
        if (b) b.addEventListener("click", function () { saveBook(id); });
    });
    var cur = document.getElementById("txtCurSheet");
    if (cur && cur.value !== "") clkSheet(parseInt(cur.value, 10));
    var total = document.getElementById("PanelTotal");
    if (total) total.addEventListener("click", function (e) {
        var td = e.target.closest("td");
        if (e.target.closest("a,#cellMenu")) return;
        closeMenu();
        if (td && td.closest("table").id.indexOf("Grid") == 0) beginEdit(td);
    });
});
