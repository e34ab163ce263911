<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.SelGrid" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:ListBox ID="lstUsers" runat="server" />
<input type="hidden" id="hiduserid" runat="server" />
<input type="hidden" id="hidusername" runat="server" />
</form>
</body>
</html>
