<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysTmpDesigner" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<select id="selTmpName" runat="server"></select>
<div id="divList" runat="server"></div>
<asp:DataGrid ID="grd" runat="server" AutoGenerateColumns="False"><Columns>
<asp:TemplateColumn><ItemTemplate> <asp:Label runat="server" Text='<%# Eval("userId") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate> <asp:Label runat="server" Text='<%# Eval("dgn") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate> <asp:CheckBox runat="server" /></ItemTemplate></asp:TemplateColumn><asp:TemplateColumn><ItemTemplate> <asp:CheckBox runat="server" /></ItemTemplate></asp:TemplateColumn><asp:TemplateColumn><ItemTemplate> <asp:CheckBox runat="server" /></ItemTemplate></asp:TemplateColumn><asp:TemplateColumn><ItemTemplate> <asp:CheckBox runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<asp:Button ID="btnOk" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
</form>
</body>
</html>
