<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.left_begin1" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<asp:TreeView ID="tvTreeView" runat="server" />
</form>
</body>
</html>
