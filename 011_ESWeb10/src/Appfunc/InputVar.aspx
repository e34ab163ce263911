<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Appfunc_InputVar" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:DataGrid ID="Grid" runat="server" />
<input type="hidden" id="hidRecordCount" runat="server" />
</form>
</body>
</html>
