<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.notice1" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<h3><asp:Label ID="lblTitle" runat="server" /></h3>
<asp:Label ID="lblSend_Date" runat="server" />
<p><asp:Label ID="lblBody" runat="server" /></p>
</form>
</body>
</html>
