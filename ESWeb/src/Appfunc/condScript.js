// The condition pages' date fields (dataCond, viewCond): chkDateType gives 1 for an empty or valid
// date, else 0 (the "_a" box that the validator checks); calendarInit makes the calendar icon ask
// for the date of field tid.
function chkDateType(s) {
  return (s == "" || !isNaN(Date.parse(s))) ? 1 : 0;
}
function calendarInit(tid, icon) {
  document.getElementById(icon).onclick = function () {
    var t = document.getElementById(tid), v = prompt("Date (yyyy-mm-dd)", t.value);
    if (v != null) {
      t.value = v;
      document.getElementById(tid + "_a").value = chkDateType(v);
    }
  };
}
