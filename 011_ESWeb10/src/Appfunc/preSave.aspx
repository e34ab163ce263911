<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Appfunc_preSave" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<input type="button" id="btnSave" runat="server" />
<asp:Panel ID="PanelGen" runat="server" />
<asp:TextBox ID="txtRtId" runat="server" />
<asp:TextBox ID="txtUserName" runat="server" />
<asp:Panel ID="PanelTime" runat="server" />
<asp:TextBox ID="txtTimeDesc" runat="server" />
<asp:Panel ID="PanelWf" runat="server" />
<asp:DataGrid ID="GridUser" runat="server" />
<input type="hidden" id="hidMbHasNextTask" runat="server" />
</form>
</body>
</html>
