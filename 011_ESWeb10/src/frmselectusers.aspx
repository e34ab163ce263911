<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.frmSelectUserS" %>
<html>
<head id="Head1" runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:TreeView ID="tvTreeView" runat="server" />
<table><tr><td id="td_selUser" runat="server"></td></tr></table>
<asp:TextBox ID="txtNames" runat="server" />
<div id="divUsers" runat="server"></div>
<input type="hidden" id="hidIds" runat="server" />
<input type="hidden" id="hidDepts" runat="server" />
<input type="hidden" id="hidDNames" runat="server" />
<input type="hidden" id="hidrootDeptId" runat="server" />
<input type="hidden" id="hidLogin" runat="server" />
<input type="hidden" id="hidisShowChecked" runat="server" />
</form>
</body>
</html>
