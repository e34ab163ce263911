<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysShowGrd" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<input type="button" id="btnNew" runat="server" />
<input type="button" id="btnProp" runat="server" />
<asp:Button ID="btnDelete" runat="server" />
<input type="button" id="btnVerify" runat="server" />
<input type="button" id="btnDeptAdmin" runat="server" />
<asp:Button ID="btnUnLock" runat="server" />
<asp:Button ID="btnClearPwd" runat="server" />
<input type="button" id="btnHandOverJob" runat="server" />
<input type="button" id="btnHandOverDesign" runat="server" />
<div id="searchbox" runat="server"></div>
<asp:TextBox ID="txtSearch" runat="server" />
<input type="button" id="btnSearch" runat="server" />
<asp:DataGrid ID="grd" runat="server"><Columns><asp:TemplateColumn /></Columns></asp:DataGrid>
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
<asp:LinkButton ID="refreshSelf" runat="server" />
<input type="hidden" id="hidType" runat="server" />
<input type="hidden" id="hidDeptName" runat="server" />
<input type="hidden" id="hidDeptId" runat="server" />
<input type="hidden" id="hidCurruntRow" runat="server" />
<input type="hidden" id="hidIsOuter" runat="server" />
<input type="hidden" id="hidSelIds" runat="server" />
<input type="hidden" id="hidIsDel" runat="server" />
<input type="hidden" id="hidIsDeptAdmin" runat="server" />
</form>
</body>
</html>
