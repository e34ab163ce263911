<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysHandOverJob" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<table><tr><td id="tdTab1" runat="server"></td></tr></table>
<div id="lblTab1" runat="server"></div>
<table><tr><td id="tdTab2" runat="server"></td></tr></table>
<div id="lblTab2" runat="server"></div>
<div id="tab1" runat="server"></div>
<asp:TextBox ID="txtFromName" runat="server" />
<asp:TextBox ID="txtToName" runat="server" />
<input type="button" id="btnSelDept" runat="server" />
<asp:TextBox ID="txtDesc" runat="server" />
<div id="tab2" runat="server"></div>
<div id="divRoles" runat="server"></div>
<asp:DataGrid ID="grd" runat="server" />
<asp:Button ID="btnOk" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
<asp:LinkButton ID="refreshSelf" runat="server" />
<input type="hidden" id="hidId" runat="server" />
<input type="hidden" id="hidUserIds" runat="server" />
<input type="hidden" id="hidUserNames" runat="server" />
<input type="hidden" id="hidOuter" runat="server" />
</form>
</body>
</html>
