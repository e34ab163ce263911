<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysRegUsersSet" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:TreeView ID="tvTreeView" runat="server" />
<div id="frmGrd" runat="server"></div>
</form>
</body>
</html>
