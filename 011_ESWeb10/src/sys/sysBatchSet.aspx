<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysBatchSet" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<table id="t" runat="server"></table>
<table><tr><td id="tdTab1" runat="server"></td></tr></table>
<input type="checkbox" id="chkPagingShow" runat="server" />
<input type="text" id="txtPageSize" runat="server" />
<input type="radio" id="rdoShowTodo" runat="server" />
<input type="radio" id="rdoNoShowTodo" runat="server" />
<select id="cboTodoOrderBy" runat="server"></select>
<select id="cboTodoOrd" runat="server"></select>
<input type="radio" id="rdoAllShow" runat="server" />
<input type="radio" id="rdoNotShow" runat="server" />
<input type="radio" id="rdoPartShow" runat="server" />
<input type="text" id="txtNumber" runat="server" />
<select id="cboFlag" runat="server"></select>
<input type="radio" id="rdoShowDoing" runat="server" />
<input type="radio" id="rdoNoShowDoing" runat="server" />
<input type="radio" id="rdoShowOfflineFillIn" runat="server" />
<input type="radio" id="rdoNoShowOfflineFillIn" runat="server" />
<asp:Button ID="btnOk" runat="server" />
</form>
</body>
</html>
