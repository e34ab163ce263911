<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.shortCuts" %>
<%-- The user's shortcuts (left_begin1's menu): each opens a new form of its template (the command's argument). --%>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<asp:DataList ID="tplList" runat="server"><ItemTemplate><asp:LinkButton runat="server" CommandArgument='<%# Eval("Key") %>' Text='<%# Eval("Value") %>' /></ItemTemplate></asp:DataList>
</form>
</body>
</html>
