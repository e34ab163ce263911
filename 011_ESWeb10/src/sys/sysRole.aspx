<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysRole" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<input type="text" id="txtName" runat="server" />
<input type="text" id="txtDesc" runat="server" />
<div id="tab1" runat="server"></div>
<asp:RadioButton ID="rdoAllDept" runat="server" />
<asp:RadioButton ID="rdoCheckDept" runat="server" />
<asp:TreeView ID="tvTreeView" runat="server" />
<div id="tab2" runat="server"></div>
<asp:RadioButton ID="rdoNoSuper" runat="server" />
<asp:RadioButton ID="rdoRoleSuper" runat="server" />
<select id="selRoles" runat="server"></select>
<asp:Panel ID="pnlAnd" runat="server" />
<asp:RadioButton ID="rdoAnyDept" runat="server" />
<asp:RadioButton ID="rdoSameDept" runat="server" />
<asp:RadioButton ID="rdotxtDept" runat="server" />
<input type="text" id="txtDept" runat="server" />
<input type="button" id="btnSelDept" runat="server" />
<div id="tab3" runat="server"></div>
<div id="divAclUsers" runat="server"></div>
<asp:DataGrid ID="grd" runat="server"><Columns><asp:TemplateColumn><ItemTemplate> <input type="checkbox" runat="server" /></ItemTemplate></asp:TemplateColumn></Columns></asp:DataGrid>
<input type="button" id="btnAdd" runat="server" />
<input type="button" id="btnDel" runat="server" />
<asp:Button ID="btnOk" runat="server" />
<asp:LinkButton ID="btnAddUser" runat="server" />
<input type="hidden" id="hidBuiltIn" runat="server" />
<input type="hidden" id="hidDeptIds" runat="server" />
<input type="hidden" id="hidUserIds" runat="server" />
<input type="hidden" id="hidUserNames" runat="server" />
<input type="hidden" id="hidLogins" runat="server" />
<input type="hidden" id="hidDeptNms" runat="server" />
<input type="hidden" id="hidIsOuter" runat="server" />
<input type="hidden" id="hidAclUsers" runat="server" />
<input type="hidden" id="builtInIds" runat="server" />
<input type="hidden" id="hidUserInfo" runat="server" />
</form>
</body>
</html>
