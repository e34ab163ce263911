<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.ShowApp" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<div id="tab2" runat="server"></div>
<div id="divApp" runat="server"></div>
<asp:DataGrid ID="grd" runat="server" />
<div id="lblMsg" runat="server"></div>
<asp:Button ID="btnOk" runat="server" />
<input type="hidden" id="selApp" runat="server" />
</form>
</body>
</html>
