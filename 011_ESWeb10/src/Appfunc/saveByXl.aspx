<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Appfunc_saveByXl" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<input type="hidden" id="txtConnId" runat="server" />
<input type="hidden" id="txtUserId" runat="server" />
<input type="hidden" id="hidK" runat="server" />
<input type="hidden" id="hidBookXml" runat="server" />
<input type="hidden" id="hidFsXml0" runat="server" />
<input type="hidden" id="hidFsXml" runat="server" />
<div id="l1" runat="server"></div>
<div id="l2" runat="server"></div>
<input type="file" id="myFile1" runat="server" />
<div id="l3" runat="server"></div>
<div id="l4" runat="server"></div>
<div id="l5" runat="server"></div>
<input type="hidden" id="hidUrl1" runat="server" />
</form>
</body>
</html>
