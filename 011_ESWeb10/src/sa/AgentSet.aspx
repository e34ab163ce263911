<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.AgentSet" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<asp:TextBox ID="tb_TmpsId" runat="server" />
<asp:TextBox ID="tb_Tmps" runat="server" />
<asp:TextBox ID="tb_deptId" runat="server" />
<asp:TextBox ID="tb_agentId" runat="server" />
<asp:TextBox ID="tb_deptN" runat="server" />
<asp:TextBox ID="tb_agentN" runat="server" />
<asp:LinkButton ID="btnAddTmps" runat="server" />
<asp:LinkButton ID="btnAddUser" runat="server" />
<asp:Button ID="tbn_revoke" runat="server" />
<input type="button" id="btnAdd" runat="server" />
<div id="divAgents" runat="server"></div>
<table id="tb_set" runat="server"></table>
<asp:TextBox ID="txtBeginDate" runat="server" />
<img id="CalendarBegin" runat="server" />
<input type="radio" id="rdoNoDate" runat="server" />
<input type="radio" id="rdoAuto" runat="server" />
<asp:TextBox ID="txtEndDate" runat="server" />
<img id="CalendarEnd" runat="server" />
<asp:Button ID="btn_save" runat="server" />
<input type="hidden" id="hidIds" runat="server" />
<input type="hidden" id="hidNames" runat="server" />
<input type="hidden" id="hidDepts" runat="server" />
<input type="hidden" id="hidDeptNames" runat="server" />
<input type="hidden" id="hidTmpIds" runat="server" />
<input type="hidden" id="hidTmps" runat="server" />
<input type="hidden" id="hidSphere" runat="server" />
<input type="hidden" id="hidAllTmpIds" runat="server" />
</form>
</body>
</html>
