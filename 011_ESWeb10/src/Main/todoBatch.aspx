<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Main_todoBatch" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<asp:Table ID="tbbatch" runat="server" />
<asp:Button ID="btnOk" runat="server" Text="OK" /><asp:Button ID="btnCancel" runat="server" Text="Cancel" />
</form>
</body>
</html>
