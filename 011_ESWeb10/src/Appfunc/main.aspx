<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.Main1" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<button id="btnCaseEdit" runat="server"></button>
<button id="btnCaseRedo" runat="server"></button>
<table><tr id="trEditorBar" runat="server"></tr></table>
<button id="btnInsertRow" runat="server"></button>
<button id="btnInsertCol" runat="server"></button>
<button id="btnDelRow" runat="server"></button>
<button id="btnDelCol" runat="server"></button>
<div id="divAppToolBar" runat="server"></div>
<asp:Panel ID="PanelTotal" runat="server" />
<table><tr id="trSheetsPos" runat="server"></tr></table>
<table><tr id="trSheets" runat="server"></tr></table>
<asp:Panel ID="divRules" runat="server" />
<asp:DataGrid ID="GridRules" runat="server" />
<input type="hidden" id="txtCurSheet" runat="server" />
<input type="hidden" id="txtCurBtn" runat="server" />
<input type="hidden" id="hidCurR" runat="server" />
<input type="hidden" id="hidCurC" runat="server" />
<input type="hidden" id="hidNumIns" runat="server" />
<input type="hidden" id="hidNumDel" runat="server" />
<input type="hidden" id="hidInputVars" runat="server" />
<input type="hidden" id="hidInputs" runat="server" />
<input type="hidden" id="hidSelRules" runat="server" />
<input type="hidden" id="hidCssFile1" runat="server" />
<input type="hidden" id="hidCssFile" runat="server" />
<input type="hidden" id="hidClickedBtnSave" runat="server" />
</form>
</body>
</html>
