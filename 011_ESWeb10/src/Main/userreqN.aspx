<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.main_userreqN" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:Panel ID="panInfo" runat="server"><asp:Label ID="lblInfo" runat="server" /></asp:Panel>
<table>
<tr><td><asp:TextBox ID="txtFName" runat="server" /><asp:TextBox ID="txtLName" runat="server" /></td></tr>
<tr><td><asp:TextBox ID="txtName" runat="server" /><asp:RequiredFieldValidator ID="rquName" runat="server" ControlToValidate="txtName" /><asp:TextBox ID="txtfuncNameOld" runat="server" Visible="false" /></td></tr>
<tr><td><asp:TextBox ID="txtLogin" runat="server" /><asp:RequiredFieldValidator ID="rquLogin" runat="server" ControlToValidate="txtLogin" /></td></tr>
<tr><td><asp:TextBox ID="txtPwd" runat="server" TextMode="Password" /><asp:TextBox ID="txtPwdAgain" runat="server" TextMode="Password" /></td></tr>
<tr id="tDept" runat="server"><td><asp:TextBox ID="txtDept" runat="server" /><input type="button" id="btnSelDept" runat="server" value="..." /><input type="hidden" id="hidDeptId" runat="server" /></td></tr>
<tr><td><asp:TextBox ID="txtMobile" runat="server" /><asp:TextBox ID="txtEmail" runat="server" /><asp:TextBox ID="txtattribute" runat="server" /></td></tr>
</table>
<asp:Button ID="btnSubmit" runat="server" /><asp:Button ID="btnReset" runat="server" CausesValidation="false" /><asp:Button ID="btnBack" runat="server" CausesValidation="false" />
<asp:ValidationSummary ID="sumInfo" runat="server" />
<input type="hidden" id="hidServer" runat="server" /><input type="hidden" id="hidDb" runat="server" />
</form>
</body>
</html>
