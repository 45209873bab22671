<%@ Page Language="C#" AutoEventWireup="false" Inherits="ValvoVex.DMZ.WebApp.ColorSchemePreview" %>
<html>
<head>
<title><asp:Literal ID="LitStyleSheetName" runat="server" /></title>
<link rel="stylesheet" type="text/css" href="<asp:Literal ID="LitStyleSheetFilename" runat="server" />" />
</head>
<body>
<div style="background-image: url('<asp:Literal ID="LitHeaderBGLogoFilename" runat="server" />')">
<img src="<asp:Literal ID="LitLogoFilename" runat="server" />" alt="" />
<img src="<asp:Literal ID="LitRightLogoFilename" runat="server" />" alt="" />
</div>
<ul style="list-style-image: url('<asp:Literal ID="LitBulletFilename" runat="server" />')"><li>&nbsp;</li></ul>
</body>
</html>
