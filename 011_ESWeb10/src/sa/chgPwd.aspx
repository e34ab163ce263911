<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sa_chgPwd" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:Label ID="lbl" runat="server" />
<asp:Label ID="lblCannotchgPwd" runat="server" />
<table id="t" runat="server"></table>
<asp:TextBox ID="txtOldPwd" runat="server" />
<asp:TextBox ID="txtNewPwd" runat="server" />
<asp:TextBox ID="txtNewPwd1" runat="server" />
<input type="button" id="btnOk" runat="server" />
<asp:Label ID="lblStatus" runat="server" />
</form>
</body>
</html>
