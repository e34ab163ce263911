<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysRegUser" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<div id="tab1" runat="server"></div>
<asp:TextBox ID="txtName" runat="server" />
<asp:RadioButton ID="rdoPass" runat="server" GroupName="audit" />
<asp:RadioButton ID="rdoNotPass" runat="server" GroupName="audit" />
<input type="text" id="txtDept" runat="server" />
<input type="button" id="btnSelDept" runat="server" />
<asp:DataGrid ID="grd" runat="server"><Columns><asp:TemplateColumn><ItemTemplate> <input type="checkbox" runat="server" /></ItemTemplate></asp:TemplateColumn></Columns></asp:DataGrid>
<asp:TextBox ID="txtReason" runat="server" />
<asp:Button ID="btnOk" runat="server" />
<input type="hidden" id="hidSuperDeptId" runat="server" />
<input type="hidden" id="hidDeptId" runat="server" />
<input type="hidden" id="hidName" runat="server" />
<input type="hidden" id="hidIsAllowOuter" runat="server" />
</form>
</body>
</html>
