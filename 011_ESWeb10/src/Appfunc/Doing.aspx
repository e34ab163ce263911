<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Doing.aspx.vb" Inherits="ESWeb10.ESWeb10.Appfunc_Doing"%>

<html>
<head> 
<title>WebWindow</title>
<% if (1 == 0) { %>
<script language=vbscript src="../inc/ESWebUtil.js"></script>
<script language=javascript src="../inc/prototype.js"></script>
<script language=vbscript src="../inc/mainFunc.vbs"></script>
<script language=javascript charset="gb2312" src="../inc/menu.js"></script>
<script language=javascript charset="gb2312" src="../inc/ShowModule.js"></script>
<script language=javascript src="../inc/toolbar.js"></script> 
<script language=vbscript src="../inc/pubVbFun.vbs"></script>
<script language=vbscript src="../inc/filterFunc.vbs"></script>
<script language=vbscript src="../inc/appScript.vbs"></script>
<script language=vbscript src="../inc/statusbar.vbs"></script>        
<script language=vbscript src="../inc/defaultPgFun.vbs"></script>
<script language=javascript src="../inc/FilterShowFields.js"></script>
<script language=javascript src="../inc/VBtoJS.js"></script>
<script language=vbscript src="../inc/ESMenu.vbs"></script>
<script language=javascript charset="gb2312" src="../inc/xmlFunc.js"></script>
<script language=vbscript src="../inc/xmlFunc.vbs"></script>
<% } %>
<script language=javascript src="../inc/lib.js"></script> 
<script language=javascript charset="gb2312" src="../inc/shellfuncs.js"></script>
<link rel="stylesheet" type="text/css" href="../css/qc_css.css">
</head>
<body class="body-M6 body-L12" leftmargin="0" topmargin="0" MS_POSITIONING="GridLayout">
<form id="form1" runat="server">
<div class="div-row">
	<div class="div-col M6 L7">
	   	<ul class="ul-left-row">
		    <li class="li-row"> 
                <div class="div-col M6 L6">
                    <asp:linkbutton id="btnRollBack" cssClass="chg-executor" Runat="server" Text="" Visible="false"></asp:linkbutton>
                </div>
            </li>
		</ul>
	</div>
	<div class="div-col M6 L5">
	   	<asp:Label ID="lblRecordNum" runat="server" />
	   	<ul class="ul-left-row">
	    	<li class="li-row">
                <div class="div-col M6 L6">
                    <asp:LinkButton ID="btnFirst" runat="server" OnCommand="PageChange" CommandArgument="first" /><asp:Label ID="lblFirst" runat="server" />
                    <asp:LinkButton ID="btnPre" runat="server" OnCommand="PageChange" CommandArgument="pre" /><asp:Label ID="lblPre" runat="server" />
                    <asp:LinkButton ID="btnNext" runat="server" OnCommand="PageChange" CommandArgument="next" /><asp:Label ID="lblNext" runat="server" />
                    <asp:LinkButton ID="btnLast" runat="server" OnCommand="PageChange" CommandArgument="last" /><asp:Label ID="lblLast" runat="server" />
                    <asp:Label ID="lblCurPage" runat="server" /><asp:Label ID="lblPageNum" runat="server" />
                    <asp:TextBox ID="txtCurPage" runat="server" /><asp:Button ID="btnGo" runat="server" />
                </div> 
		    </li>
		</ul>
	</div>
</div>
<div class="div-grid" >
    
                      <input id="txtSortField" style="WIDTH: 8px; HEIGHT: 22px" type="hidden" runat="server">
                      
                      <div style="OVERFLOW: auto; width: 100%; HEIGHT: 100%">
                      
                          <asp:DataGrid id="dbGrid1" runat="server" Visible="False" width="100%" AllowSorting="True">
                          <Columns><asp:ButtonColumn CommandName="Select" /><asp:ButtonColumn CommandName="undo" /></Columns>
                          </asp:DataGrid></div>
</div>
</form>
</body>
</html>
