<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.delFile" %>
