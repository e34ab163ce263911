<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.popupList" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="frmDataList" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<table><tr><td id="tdSearch" runat="server"></td></tr></table>
<div id="dvTv" runat="server"></div>
<asp:TreeView ID="tv" runat="server" />
<table><tr><td id="tdImg" runat="server"></td></tr></table>
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<input type="button" id="btnOk" runat="server" />
<input type="button" id="btnCancel" runat="server" />
<asp:TextBox ID="txtFuzzy" runat="server" />
<asp:Button ID="btnFuzzy" runat="server" />
<asp:LinkButton ID="btnSearch" runat="server" />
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
<asp:TextBox ID="txtPageSize" runat="server" />
<asp:Label ID="Label1" runat="server" />
<asp:TextBox ID="txtCurPage" runat="server" />
<asp:Button ID="btnGo" runat="server" />
<div id="dvGrd" runat="server"></div>
<asp:DataGrid ID="dtGrid" runat="server" />
<div id="dvGrdSelect" runat="server"></div>
<asp:DataGrid ID="dtGridSelect" runat="server" />
<asp:HiddenField ID="hidCond" runat="server" />
<asp:HiddenField ID="hidSelectedData" runat="server" />
<asp:HiddenField ID="hidDvTvHeight" runat="server" />
</form>
</body>
</html>
