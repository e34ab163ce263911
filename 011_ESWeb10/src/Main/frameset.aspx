<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Main_FrameSet" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<div id="popMuen" runat="server"></div>
</form>
</body>
</html>
