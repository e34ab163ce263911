<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysUser" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<table><tr><td id="tdTab1" runat="server"></td></tr></table>
<div id="lblTab1" runat="server"></div>
<table><tr><td id="tdTab2" runat="server"></td></tr></table>
<div id="lblTab2" runat="server"></div>
<table><tr><td id="tdTab3" runat="server"></td></tr></table>
<div id="lblTab3" runat="server"></div>
<table><tr><td id="tdTab4" runat="server"></td></tr></table>
<div id="lblTab4" runat="server"></div>
<table><tr><td id="tdTab5" runat="server"></td></tr></table>
<div id="lblTab5" runat="server"></div>
<div id="tab1" runat="server"></div>
<input type="text" id="txtFirstName" runat="server" />
<input type="text" id="txtLastName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:TextBox ID="txtDispName" runat="server" />
<input type="text" id="txtDept" runat="server" />
<input type="button" id="btnSelDept" runat="server" />
<input type="text" id="txtLogin" runat="server" />
<asp:TextBox ID="txtPwd" runat="server" />
<input type="text" id="txtPhone" runat="server" />
<input type="text" id="txtEmail" runat="server" />
<select id="selState" runat="server"></select>
<div id="tab2" runat="server"></div>
<asp:RadioButton ID="rdoSuperRole" runat="server" />
<asp:RadioButton ID="rdoNoSuper" runat="server" />
<asp:RadioButton ID="rdoThisRole" runat="server" />
<select id="selRole" runat="server"></select>
<input type="text" id="txtSuperDept" runat="server" />
<input type="button" id="btnDept" runat="server" />
<asp:RadioButton ID="rdoPerson" runat="server" />
<select id="selUser" runat="server"></select>
<div id="tab3" runat="server"></div>
<div id="divRoles" runat="server"></div>
<asp:DataGrid ID="grd" runat="server" AutoGenerateColumns="False"><Columns><asp:TemplateColumn><ItemTemplate> <input type="checkbox" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="id" /><asp:BoundColumn DataField="roleName" /><asp:BoundColumn DataField="builtIn" />
<asp:TemplateColumn><ItemTemplate> <asp:TextBox runat="server" /> <asp:TextBox runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<div id="tab4" runat="server"></div>
<input type="text" id="txtComName" runat="server" />
<input type="text" id="txtAddress" runat="server" />
<input type="text" id="txtCode" runat="server" />
<input type="text" id="txtTel" runat="server" />
<div id="tab5" runat="server"></div>
<asp:CheckBox ID="chkIP" runat="server" />
<input type="text" id="txtIp" runat="server" />
<input type="checkbox" id="chkNotSynLogin" runat="server" />
<input type="checkbox" id="chkOffConnection" runat="server" />
<asp:CheckBox ID="chkNoUpdPwdSelf" runat="server" />
<table><tr><td id="tdOtpAuth" runat="server"></td></tr></table>
<asp:CheckBox ID="chkUseOTPAuth" runat="server" />
<input type="text" id="txtOTPAuth" runat="server" />
<asp:Button ID="btnOk" runat="server" />
<input type="hidden" id="hidSuperDeptId" runat="server" />
<input type="hidden" id="hidDeptId" runat="server" />
<input type="hidden" id="hidName" runat="server" />
<input type="hidden" id="hidIsAllowOuter" runat="server" />
</form>
</body>
</html>
