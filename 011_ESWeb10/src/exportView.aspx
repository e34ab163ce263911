<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.exportView" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:RadioButton ID="rdoFileType0" runat="server" />
<asp:RadioButton ID="rdoFileType2" runat="server" />
<asp:RadioButton ID="rdoFileType1" runat="server" />
<asp:RadioButton ID="rdoCurrentPage" runat="server" />
<asp:RadioButton ID="rdoAll" runat="server" />
<input type="text" id="txtFileName" runat="server" />
<input type="button" id="tdOk" runat="server" />
<asp:HiddenField ID="rcIds" runat="server" />
</form>
</body>
</html>
