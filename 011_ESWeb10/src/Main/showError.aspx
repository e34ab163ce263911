<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Main_showError" %>
<%-- The error window that errWindow.errDebug opens (Main/showError.aspx beside the page). --%>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<asp:Label ID="lblTitle" runat="server" />
<p><asp:Label ID="Label1" runat="server" /><asp:Label ID="lblNumber" runat="server" /></p>
<p><asp:Label ID="Label2" runat="server" /><asp:Label ID="lblError" runat="server" /></p>
<asp:Label ID="lblDesc" runat="server" />
</form>
</body>
</html>
