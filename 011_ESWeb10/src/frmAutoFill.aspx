<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.frmAutoFill" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<input type="hidden" id="hidId" runat="server" />
<input type="hidden" id="hidSchedule" runat="server" />
<input type="hidden" id="hidTmpIds" runat="server" />
<input type="hidden" id="hidScheduleDesc" runat="server" />
<input type="hidden" id="hidTmpNames" runat="server" />
<input type="hidden" id="hidName" runat="server" />
</form>
</body>
</html>
