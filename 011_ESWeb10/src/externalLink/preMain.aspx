<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.externalLink_preMain" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="hidUserLogin" runat="server" /><input type="hidden" id="hidPwd" runat="server" />
<input type="hidden" id="hidVerify" runat="server" /><input type="hidden" id="hidDB" runat="server" />
<input type="hidden" id="hidOP" runat="server" /><input type="hidden" id="hidwiid" runat="server" />
<input type="hidden" id="hidrcid" runat="server" /><input type="hidden" id="hidrtid" runat="server" />
<input type="hidden" id="hidrepName" runat="server" /><input type="hidden" id="hidrepId" runat="server" />
</form>
</body>
</html>
