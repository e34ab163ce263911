<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.frmSchedule" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<input type="hidden" id="hidV" runat="server" />
</form>
</body>
</html>
