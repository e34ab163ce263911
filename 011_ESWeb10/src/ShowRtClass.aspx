<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.ShowRtClass" %>
<html>
<head id="Head1" runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:TreeView ID="tvTreeView" runat="server" />
<asp:TextBox ID="hidRtCls" runat="server" />
<input type="hidden" id="hidTmpclassId" runat="server" />
</form>
</body>
</html>
