<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.DefinedUrl" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:TextBox ID="txtRtClass" runat="server" />
<asp:TextBox ID="txtUrlName" runat="server" />
<asp:TextBox ID="txtUrlPath" runat="server" />
<asp:DataGrid ID="grd" runat="server" />
<asp:TextBox ID="txtUrlDes" runat="server" />
<asp:DropDownList ID="cboIsView" runat="server" />
<asp:DropDownList ID="cboIsOpen" runat="server" />
<div id="divRoles" runat="server"></div>
<asp:Button ID="btnSave" runat="server" />
<input type="button" id="cmdClear" runat="server" />
<input type="hidden" id="hidRtClass" runat="server" />
<input type="hidden" id="hidsType" runat="server" />
<input type="hidden" id="hidLinkid" runat="server" />
<input type="hidden" id="hidDridCurPage" runat="server" />
<input type="hidden" id="hidDridSortExp" runat="server" />
<input type="hidden" id="hidRoleIds" runat="server" />
<input type="hidden" id="hidRoleNames" runat="server" />
<input type="hidden" id="hidDeptIds" runat="server" />
<input type="hidden" id="hidDeptNames" runat="server" />
<input type="hidden" id="hidRoles" runat="server" />
<input type="hidden" id="hidDepts" runat="server" />
<input type="hidden" id="hidTmpClassId" runat="server" />
</form>
</body>
</html>
