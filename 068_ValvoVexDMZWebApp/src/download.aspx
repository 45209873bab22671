<%@ Page Language="C#" AutoEventWireup="false" Inherits="ValvoVex.DMZ.WebApp.DownloadFile" %>
