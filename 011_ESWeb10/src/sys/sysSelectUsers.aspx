<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysSelectUsers" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:TreeView ID="tvTreeView" runat="server" />
<div id="divUsers" runat="server"></div>
<asp:DataGrid ID="grd" runat="server" />
<asp:TextBox ID="txtNames" runat="server" />
<asp:LinkButton ID="refreshSelf" runat="server" />
<input type="hidden" id="hidIds" runat="server" />
<input type="hidden" id="hidNames" runat="server" />
<input type="hidden" id="hidDNames" runat="server" />
<input type="hidden" id="hidLogin" runat="server" />
<input type="hidden" id="hidrootDeptId" runat="server" />
<input type="hidden" id="hidbuiltInIds" runat="server" />
<input type="hidden" id="hidInfo" runat="server" />
<input type="hidden" id="hidDeptIds" runat="server" />
</form>
</body>
</html>
