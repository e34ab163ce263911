<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysDept" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<input type="text" id="txtNo" runat="server" />
<input type="text" id="txtName" runat="server" />
<input type="text" id="txtSuperDept" runat="server" />
<input type="button" id="btnSelectDept" runat="server" />
<asp:CheckBox ID="chkOrg" runat="server" />
<asp:Button ID="btnOk" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
<input type="hidden" id="hidSuperId" runat="server" />
<input type="hidden" id="hidIsOuter" runat="server" />
<div id="divRoles" runat="server"></div>
<asp:DataGrid ID="grd" runat="server" />
</form>
</body>
</html>
