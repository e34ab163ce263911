<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.ShowSelectRoles" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:ListBox ID="lstRoles" runat="server" />
<input type="button" id="btnRight" runat="server" />
<input type="button" id="btnLeft" runat="server" />
<input type="button" id="btnAllRight" runat="server" />
<input type="button" id="btnAllLeft" runat="server" />
<asp:ListBox ID="lstSelRoles" runat="server" />
</form>
</body>
</html>
