<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.FilesView" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<asp:HiddenField ID="hidExtraParas" runat="server" />
<asp:HiddenField ID="hidKK" runat="server" />
<asp:HiddenField ID="hidFid" runat="server" />
</form>
</body>
</html>
