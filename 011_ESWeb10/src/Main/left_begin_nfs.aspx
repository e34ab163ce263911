<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.left_begin_nfs" %>
<html>
<head id="Head1" runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
</form>
</body>
</html>
