<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.procStateFrame" %>
<!DOCTYPE html>
<html>
<head><title><%# mRm.GetString("00274") %></title></head>
<frameset cols="200,*">
  <frame name="treeFrame" src="ProcStateTree.aspx?wi=<%# Server.UrlEncode(Request.QueryString["wi"] ?? "") %>" />
  <frame name="stateMain" src="ProcStateMain.aspx" />
</frameset>
</html>
