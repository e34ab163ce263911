<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Doing.aspx.vb" Inherits="ESWeb10.ESWeb10.Appfunc_Doing"%>
<%@ Register src="inc/pagebarinc.ascx" tagname="pagebarinc" tagprefix="uc2" %>
<%@ Register src="inc/pagbuttoninc.ascx" tagname="pagbuttoninc" tagprefix="uc1" %>

<html>
<head> 
<title>WebWindow</title>
<%If 1 = 0 Then%>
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
<%End If%>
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
	   	<uc2:pagebarinc ID="PageBarInc1" runat="server" /> 
	   	<ul class="ul-left-row">
	    	<li class="li-row">
                <div class="div-col M6 L6">
                    <uc1:pagbuttoninc ID="PagButtonInc1" runat="server" />
                </div> 
		    </li>
		</ul>
	</div>
</div>
<div class="div-grid" >
    
                      <input id="txtSortField" style="WIDTH: 8px; HEIGHT: 22px" type="hidden" runat="server">
                      
                      <div style="OVERFLOW: auto; width: 100%; HEIGHT: 100%">
                      
                          <asp:DataGrid id="dbGrid1" runat="server" Visible="False" width="100%" AllowSorting="True">
                          </asp:DataGrid></div>
</div>
</form>
</body>
</html>
