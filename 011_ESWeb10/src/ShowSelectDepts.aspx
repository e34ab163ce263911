<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.ShowSelectDepts" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:DataGrid ID="grdDepts" runat="server" />
<input type="hidden" id="hidIds" runat="server" />
<input type="hidden" id="hidDepts" runat="server" />
<input type="hidden" id="hidRow" runat="server" />
</form>
</body>
</html>
