<%@ Page Language="C#" AutoEventWireup="false" Inherits="ESWeb10.ESWeb10.styledesign" %>
<html>
<head runat="server"><title>ES</title></head>
<body>
<form id="Form1" runat="server">
<table><tr><td id="TabTitle0" runat="server"></td></tr></table>
<asp:Button ID="btn_title" runat="server" />
<table><tr><td id="TabTitle1" runat="server"></td></tr></table>
<asp:Button ID="tbn_clumn" runat="server" />
<table><tr><td id="TabTitle2" runat="server"></td></tr></table>
<asp:Button ID="btn_yuanshi" runat="server" />
<table id="tb_left" runat="server"></table>
<div id="Tabs0" runat="server"></div>
<table><tr><td id="aa" runat="server"></td></tr></table>
<asp:TextBox ID="txt_titbgcolor" runat="server" />
<asp:TextBox ID="txt_bgcolor" runat="server" />
<asp:TextBox ID="txt_titfontcolor" runat="server" />
<asp:TextBox ID="txt_fontcolor" runat="server" />
<asp:DropDownList ID="cbo_fontname" runat="server" />
<asp:DropDownList ID="cbo_fontsize" runat="server" />
<input type="radio" id="rdo_boldYes" runat="server" />
<input type="radio" id="rdo_boldNo" runat="server" />
<input type="radio" id="rdo_ItalicYes" runat="server" />
<input type="radio" id="rdo_ItalicNo" runat="server" />
<input type="radio" id="rdo_OverlineYes" runat="server" />
<input type="radio" id="rdo_OverlineNo" runat="server" />
<input type="radio" id="rdo_UnderlineYes" runat="server" />
<input type="radio" id="rdo_UnderlineNo" runat="server" />
<input type="radio" id="rdo_StrikeoutYes" runat="server" />
<input type="radio" id="rdo_StrikeoutNo" runat="server" />
<asp:TextBox ID="txt_height" runat="server" />
<input type="radio" id="rdo_Center" runat="server" />
<input type="radio" id="rdo_Left" runat="server" />
<div id="Tabs1" runat="server"></div>
<asp:TextBox ID="txt_colbgcolor" runat="server" />
<asp:TextBox ID="txt_hbgcolor" runat="server" />
<asp:TextBox ID="txt_colfontcolor" runat="server" />
<asp:TextBox ID="txt_hfontcolor" runat="server" />
<asp:DropDownList ID="cbo_hfontname" runat="server" />
<asp:DropDownList ID="cbo_hfontsize" runat="server" />
<input type="radio" id="rdo_HBoldYes" runat="server" />
<input type="radio" id="rdo_HBoldNo" runat="server" />
<input type="radio" id="rdo_HItalicYes" runat="server" />
<input type="radio" id="rdo_HItalicNo" runat="server" />
<input type="radio" id="rdo_HOverlineYes" runat="server" />
<input type="radio" id="rdo_HOverlineNo" runat="server" />
<input type="radio" id="rdo_HUnderlineYes" runat="server" />
<input type="radio" id="rdo_HUnderlineNo" runat="server" />
<input type="radio" id="rdo_HStrikeoutYes" runat="server" />
<input type="radio" id="rdo_HStrikeoutNo" runat="server" />
<asp:TextBox ID="txt_Hheight" runat="server" />
<input type="radio" id="rdo_HCenter" runat="server" />
<input type="radio" id="rdo_HLeft" runat="server" />
<input type="radio" id="rdo_yes" runat="server" />
<input type="radio" id="rdo_no" runat="server" />
<asp:Panel ID="pnl_turn" runat="server" />
<asp:Panel ID="pnl_turn3" runat="server" />
<asp:TextBox ID="txt_jx1" runat="server" />
<asp:TextBox ID="txt_jxtb1" runat="server" />
<asp:Panel ID="pnl_turn2" runat="server" />
<asp:Panel ID="pnl_turn4" runat="server" />
<asp:TextBox ID="txt_jx2" runat="server" />
<asp:TextBox ID="txt_jxtb2" runat="server" />
<asp:Panel ID="pnl_sel" runat="server" />
<asp:Panel ID="pnl_sel3" runat="server" />
<asp:TextBox ID="txt_sel1" runat="server" />
<asp:TextBox ID="Textbox2" runat="server" />
<asp:Panel ID="pnl_sel2" runat="server" />
<asp:Panel ID="pnl_sel4" runat="server" />
<asp:TextBox ID="txt_sel2" runat="server" />
<asp:TextBox ID="Textbox3" runat="server" />
<input type="radio" id="rdo_tbzh" runat="server" />
<input type="radio" id="rdo_tbgd" runat="server" />
<asp:TextBox ID="txt_rowmax" runat="server" />
<div id="Tabs2" runat="server"></div>
<table><tr><td id="td_huifu" runat="server"></td></tr></table>
<asp:Button ID="btn_huifu" runat="server" />
<table><tr><td id="td_save" runat="server"></td></tr></table>
<asp:Button ID="btn_save" runat="server" />
<table><tr><td id="td_ll" runat="server"></td></tr></table>
<asp:Button ID="btn_ll" runat="server" />
<table><tr><td id="message" runat="server"></td></tr></table>
<table><tr><td id="td_db" runat="server"></td></tr></table>
<asp:Panel ID="panelMain" runat="server" />
<asp:DataGrid ID="dbgrid1" runat="server" />
</form>
</body>
</html>
