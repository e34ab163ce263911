<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Appfunc_rcHead" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<input type="button" id="btnAdd" runat="server" />
<input type="hidden" id="hidRepRef" runat="server" />
<input type="hidden" id="hidFlag" runat="server" />
</form>
</body>
</html>
