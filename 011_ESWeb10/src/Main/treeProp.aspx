<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.getTreeProp" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
</form>
</body>
</html>
