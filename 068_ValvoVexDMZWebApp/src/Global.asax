<%@ Application Language="C#" Inherits="ValvoVex.DMZ.WebApp.GlobalAsax" %>
