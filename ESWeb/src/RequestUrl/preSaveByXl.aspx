<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.RequestUrl.preSaveByXl" %>
