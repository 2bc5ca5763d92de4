<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.common" %>
