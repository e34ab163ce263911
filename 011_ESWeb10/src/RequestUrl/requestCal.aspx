<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.RequestUrl_requestCal" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
</form>
</body>
</html>
