<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.GlobalInfo" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<table id="t" runat="server"></table>
<table><tr><td id="tdTab1" runat="server"></td></tr></table>
<table><tr><td id="tdTab2" runat="server"></td></tr></table>
<div id="tab1" runat="server"></div>
<input type="text" id="txtName" runat="server" />
<input type="text" id="txtAddress" runat="server" />
<input type="text" id="txtCode" runat="server" />
<input type="text" id="txtPhone" runat="server" />
<input type="text" id="txtFax" runat="server" />
<input type="text" id="txtEmail" runat="server" />
<input type="text" id="txtWeb" runat="server" />
<div id="tab2" runat="server"></div>
<input type="text" id="txtBank" runat="server" />
<input type="text" id="txtBankAccount" runat="server" />
<input type="text" id="txtTax" runat="server" />
<select id="selDay" runat="server"></select>
<select id="selTime" runat="server"></select>
<input type="text" id="txtJPerson" runat="server" />
<asp:Button ID="btnOk" runat="server" />
</form>
</body>
</html>
