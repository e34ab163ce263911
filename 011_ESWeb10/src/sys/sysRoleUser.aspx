<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysRoleUser" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<input type="text" id="txtName" runat="server" />
<div id="lblCount" runat="server"></div>
<asp:CheckBox ID="chkAll" runat="server" />
<div id="divUsers" runat="server"></div>
<asp:DataGrid ID="grd" runat="server" />
<asp:Button ID="btnOk" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
<asp:LinkButton ID="refreshSelf" runat="server" />
<input type="hidden" id="hidBuiltIn" runat="server" />
<input type="hidden" id="hidAclUsers" runat="server" />
<input type="hidden" id="hidIsOuter" runat="server" />
</form>
</body>
</html>
