<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.main.tail" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00290") %></title></head>
<body style="margin:4px;font-size:small">
<%# mRm.GetString("00290") %> &middot; <a href="login.aspx" target="_top" rel="noreferrer"><%# mRm.GetString("00211") %></a>
</body>
</html>
