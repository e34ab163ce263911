<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Appfunc_DoWiCond" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:Button ID="btnQry" runat="server" />
<table id="Table1" runat="server"></table>
<asp:RadioButton ID="rboAll" runat="server" />
<asp:RadioButton ID="rboCond" runat="server" />
<asp:TextBox ID="txtStartDate" runat="server" />
<asp:Image ID="imgStart" runat="server" />
<asp:TextBox ID="txtEndDate" runat="server" />
<asp:Image ID="imgEnd" runat="server" />
</form>
</body>
</html>
