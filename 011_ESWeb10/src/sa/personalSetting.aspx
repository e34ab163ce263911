<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.personalSetting" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<table id="Table1" runat="server"></table>
<asp:RadioButton ID="rdoToRight" runat="server" />
<asp:RadioButton ID="rdoToDown" runat="server" />
<input type="button" id="btnOk" runat="server" />
<asp:Label ID="lblStatus" runat="server" />
</form>
</body>
</html>
