<%@ Application Language="C#" Inherits="ESWeb.Global" %>
