<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.ShowRt" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:TextBox ID="txtTname" runat="server" />
<input type="hidden" id="txtTid" runat="server" />
<asp:TreeView ID="tvTreeView" runat="server" />
</form>
</body>
</html>
