<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.getImgCode" %>
<html>
<body>
<form id="Form1" runat="server"></form>
</body>
</html>
