<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.FileUpload" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="UploadForm" runat="server">
<input type="file" id="File1" runat="server" />
<input type="hidden" id="hidUrl" runat="server" />
<input type="hidden" id="ExtraParas" runat="server" />
<input type="hidden" id="hidFldId" runat="server" />
<input type="hidden" id="OpType" runat="server" />
</form>
</body>
</html>
