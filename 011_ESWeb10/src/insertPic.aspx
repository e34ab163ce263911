<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.insertPic" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<input type="file" id="myFile" runat="server" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="myFile" />
</form>
</body>
</html>
