<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.dmLog" %>
<%@ Register TagPrefix="uc" TagName="Uo_Pagination" Src="~/Appfunc/Uo_Pagination.ascx" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<asp:Label ID="lblNameTitle" runat="server" />
<asp:Label ID="lblName" runat="server" />
<uc:Uo_Pagination ID="uoPager" runat="server" />
<asp:DataGrid ID="dbGrid1" runat="server" />
</form>
</body>
</html>
