<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.ProcStateTree_" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<input type="button" id="btnUndo" runat="server" />
<input type="button" id="btnRedo" runat="server" />
<input type="hidden" id="hidIsAdmin" runat="server" />
<input type="hidden" id="hidUserId" runat="server" />
<input type="hidden" id="hidWiId" runat="server" />
<input type="hidden" id="hidRcId" runat="server" />
<input type="hidden" id="hidRepLocked" runat="server" />
</form>
</body>
</html>
