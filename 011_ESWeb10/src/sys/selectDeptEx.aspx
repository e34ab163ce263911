<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysSelectDepts" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<input type="text" id="txtDept" runat="server" />
<asp:TreeView ID="tvTreeView" runat="server" />
<input type="hidden" id="hidnoMulti" runat="server" />
<input type="hidden" id="hidDeptids" runat="server" />
</form>
</body>
</html>
