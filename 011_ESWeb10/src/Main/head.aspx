<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Main_head" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<div id="menuHtml" runat="server"></div>
</form>
</body>
</html>
