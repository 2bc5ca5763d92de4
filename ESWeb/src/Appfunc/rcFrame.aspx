<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.rcFrame" %>
<!DOCTYPE html>
<html>
<head><title>Records</title></head>
<frameset rows="70,*">
  <frame name="rcHead" src="rcHead.aspx" scrolling="no" />
  <frame name="rcList" src="about:blank" />
</frameset>
</html>
