<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.Appfunc.verify" %>
