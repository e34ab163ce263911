<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.index" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<asp:Panel ID="Panel1" runat="server"><asp:Panel ID="p" runat="server">
<table>
<tr id="trDBServer" runat="server"><td><asp:HiddenField ID="hidServerName" runat="server" /><asp:TextBox ID="txtServerName" runat="server" /></td></tr>
<tr id="trDBServer1" runat="server"><td><asp:RequiredFieldValidator ID="Requiredfieldvalidator1" runat="server" ControlToValidate="txtServerName" /></td></tr>
<tr id="trDB" runat="server"><td><asp:TextBox ID="txtDB" runat="server" /></td></tr>
<tr id="trDB1" runat="server"><td><asp:RequiredFieldValidator ID="Requiredfieldvalidator2" runat="server" ControlToValidate="txtDB" /></td></tr>
<tr><td><asp:TextBox ID="txtUid" runat="server" /><asp:RequiredFieldValidator ID="rfvUid" runat="server" ControlToValidate="txtUid" /></td></tr>
<tr><td><asp:TextBox ID="txtPwd" runat="server" TextMode="Password" /></td></tr>
<tr id="trSmsVerCode" runat="server" visible="false"><td><asp:TextBox ID="txtSmsVerCode" runat="server" /><asp:RequiredFieldValidator ID="rtfSmsVerCode" runat="server" ControlToValidate="txtSmsVerCode" Enabled="false" /></td></tr>
<tr id="trChkWorkByReplacer" runat="server"><td><asp:CheckBox ID="chkWorkByReplacer" runat="server" /></td></tr>
</table>
<asp:Panel ID="pnlVerifyCode" runat="server"></asp:Panel>
<asp:Panel ID="pnlUseOtpAuth" runat="server"><asp:CheckBox ID="chkOtpAuth" runat="server" /><asp:TextBox ID="txtOtpAuth" runat="server" /></asp:Panel>
<input type="submit" id="btnSubmit" runat="server" value="OK" />
<asp:Label ID="lblStatus" runat="server" /><asp:Label ID="lblPrompt" runat="server" />
</asp:Panel></asp:Panel>
<asp:Panel ID="pList" runat="server"><asp:Panel ID="pnlNoticeList" runat="server"><asp:Label ID="lblNotice" runat="server" /></asp:Panel></asp:Panel>
<input type="text" id="txtUidMatchedByFp" runat="server" /><input type="hidden" id="txtAdditionalInfo" runat="server" />
</form>
</body>
</html>
