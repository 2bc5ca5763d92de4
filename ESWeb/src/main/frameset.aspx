<%@ Page Language="C#" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>ESWeb</title></head>
<frameset cols="220,*">
  <frameset rows="*,130,100">
    <frame name="leftFrame" src="left_begin.aspx" />
    <frame name="meFrame" src="left_me.aspx" />
    <frame name="sysFrame" src="left_sys.aspx" />
  </frameset>
  <frameset rows="*,30,0">
    <frame name="main" src="todolist.aspx" />
    <frame name="bottomFrame" src="tail.aspx" scrolling="no" />
    <frame name="msgFrame" src="currentMsg.aspx" />
  </frameset>
</frameset>
</html>
