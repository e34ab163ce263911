<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.createWordView" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:DataGrid ID="Grid" runat="server" />
<input type="text" id="txtFileName" runat="server" />
<input type="button" id="tdOk" runat="server" />
</form>
</body>
</html>
