<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.frmPubResetPwd" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<asp:TextBox ID="txtVerCode" runat="server" />
<asp:Button ID="btnSendVerCode" runat="server" />
<asp:TextBox ID="txtNewPwd" runat="server" />
<asp:TextBox ID="txtConfirmPwd" runat="server" />
<asp:Button ID="btnChangePwd" runat="server" />
<input type="hidden" id="SecondLeft" runat="server" value="0" />
<asp:Label ID="lblStatus" runat="server" />
</form>
</body>
</html>
