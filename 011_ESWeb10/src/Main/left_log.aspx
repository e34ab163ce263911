<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.main_left_log" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<input type="checkbox" id="chkRptName" runat="server" />
<asp:DropDownList ID="cboRptName" runat="server" />
<input type="checkbox" id="chkDesc" runat="server" />
<asp:TextBox ID="txtDesc" runat="server" />
<input type="checkbox" id="chkDate" runat="server" />
<asp:TextBox ID="txtStartDate" runat="server" />
<img id="CalendarStart" runat="server" />
<asp:TextBox ID="txtEndDate" runat="server" />
<img id="CalendarEnd" runat="server" />
<div id="divSub2" runat="server"></div>
</form>
</body>
</html>
