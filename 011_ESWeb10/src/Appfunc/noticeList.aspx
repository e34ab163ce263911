<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Appfunc_noticeList" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<asp:Panel ID="pList" runat="server" Visible="false"><asp:Label ID="lblNotice" runat="server" /></asp:Panel>
<asp:Panel ID="pnlNoticeList" runat="server" />
</form>
</body>
</html>
