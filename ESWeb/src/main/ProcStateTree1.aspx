<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.ProcStateTree1" %>
