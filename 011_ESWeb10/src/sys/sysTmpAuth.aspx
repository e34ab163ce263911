<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.sysTmpAuth" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:CheckBox ID="chkAll" runat="server" />
<select id="selFld" runat="server"></select>
<div id="divAcl" runat="server"></div>
<table><tr><td id="tdTab1" runat="server"></td></tr></table>
<table><tr><td id="tdTab2" runat="server"></td></tr></table>
<table><tr><td id="tdTab3" runat="server"></td></tr></table>
<div id="tab1" runat="server"></div>
<select id="selReadScope" runat="server"></select>
<asp:CheckBox ID="chkSelf" runat="server" />
<asp:CheckBox ID="chkBySub" runat="server" />
<asp:CheckBox ID="chkFld1" runat="server" />
<select id="selFld1" runat="server"></select>
<asp:CheckBox ID="chkFld2" runat="server" />
<select id="selFld2" runat="server"></select>
<asp:CheckBox ID="chkFld3" runat="server" />
<select id="selFld3" runat="server"></select>
<asp:CheckBox ID="chkFld4" runat="server" />
<select id="selFld4" runat="server"></select>
<asp:CheckBox ID="chkFld5" runat="server" />
<input type="text" id="txtDesc" runat="server" />
<div id="tab2" runat="server"></div>
<select id="selhideScope" runat="server"></select>
<div id="divSelFld" runat="server"></div>
<asp:TreeView ID="tvTreeView" runat="server" />
<div id="tab3" runat="server"></div>
<select id="selScope" runat="server"></select>
<asp:CheckBox ID="chkOnlySelf" runat="server" />
<div id="divFld" runat="server"></div>
<asp:TreeView ID="tv2" runat="server" />
<input type="button" id="btnAddRole" runat="server" />
<input type="button" id="btnAddUser" runat="server" />
<input type="button" id="btnDelItem" runat="server" />
<input type="button" id="btnAcl" runat="server" />
<input type="button" id="btnSave" runat="server" />
<input type="button" id="btnCancel" runat="server" />
<asp:LinkButton ID="linkSave" runat="server" />
<input type="hidden" id="hidRoleIds" runat="server" />
<input type="hidden" id="hidRoleNames" runat="server" />
<input type="hidden" id="hidData" runat="server" />
<input type="hidden" id="hidRtId" runat="server" />
<input type="hidden" id="hidRtName" runat="server" />
<input type="hidden" id="hidIsOuter" runat="server" />
</form>
</body>
</html>
