<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb.getDepartRjobs" %>
