<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Appfunc_dataFilter" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<input type="button" id="btnOk" runat="server" />
<asp:Table ID="tabCond" runat="server" />
</form>
</body>
</html>
