<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.dmRelationDocAdd" %>
<%@ Register TagPrefix="uc" TagName="Uo_Pagination" Src="~/Appfunc/Uo_Pagination.ascx" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="updPanel" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:HiddenField ID="hdnFId" runat="server" />
<uc:Uo_Pagination ID="uoPager" runat="server" />
<asp:DataGrid ID="dbGrid1" runat="server" />
</form>
</body>
</html>
