<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.insertPic" %>
<!DOCTYPE html>
<html>
<head><title>Insert</title>
<style>body { margin: 0; } iframe { border: 0; width: 100%; height: 100%; position: absolute; }</style>
</head>
<body>
<!-- The form page's upload dialog: FileUpload.aspx with the same query (k: the book, op: the operation, p: "id|sheet-row-col"). -->
<iframe id="fraUpload"></iframe>
<script type="text/javascript">document.getElementById("fraUpload").src = "FileUpload.aspx" + location.search;</script>
</body>
</html>
