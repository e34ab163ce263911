<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Export" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:CheckBox ID="chkName" runat="server" />
<asp:CheckBox ID="chkDate" runat="server" />
<asp:CheckBox ID="chkFiller" runat="server" />
<asp:CheckBox ID="chkNo" runat="server" />
<asp:CheckBox ID="chkProtect" runat="server" />
<input type="hidden" id="hidRtId" runat="server" />
<input type="button" id="tdOk" runat="server" />
<table><tr><td id="message" runat="server"></td></tr></table>
</form>
</body>
</html>
