<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Main_todoViews" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="form1" runat="server">
<asp:LinkButton ID="btnGotoCond" runat="server" />
<asp:LinkButton ID="btnBatchDowi" runat="server" />
<asp:Label ID="lblRecordNum" runat="server" />
<asp:LinkButton ID="btnFirst" runat="server" OnCommand="PageChange" CommandArgument="first" />
<asp:Label ID="lblFirst" runat="server" />
<asp:LinkButton ID="btnPre" runat="server" OnCommand="PageChange" CommandArgument="pre" />
<asp:Label ID="lblPre" runat="server" />
<asp:LinkButton ID="btnNext" runat="server" OnCommand="PageChange" CommandArgument="next" />
<asp:Label ID="lblNext" runat="server" />
<asp:LinkButton ID="btnLast" runat="server" OnCommand="PageChange" CommandArgument="last" />
<asp:Label ID="lblLast" runat="server" />
<asp:Label ID="lblCurPage" runat="server" />
<asp:Label ID="lblPageNum" runat="server" />
<asp:TextBox ID="txtCurPage" runat="server" />
<asp:Button ID="btnGo" runat="server" />
<asp:DataGrid ID="dbGrid1" runat="server" />
<asp:Panel ID="panelMain" runat="server" />
<input type="hidden" id="fresh" runat="server" />
</form>
</body>
</html>
