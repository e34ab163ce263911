using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;

using System.Xml;

using CLDBCommon;
using ESCore;
using Newtonsoft.Json;
using EsWeb.Models;
using System.Resources;

namespace EsWeb.Utility.ESWebCore
{
   /// <summary>
    /// 钙表的web端内存版本,放在session中
   /// </summary>
    public partial class WebBookRepo : ESBaseObj
    {
#if false // copy: the built one stands in 011_ESWeb10
        internal void showData_1_(XlTable t, bool CallOnOpenCase = false, string flds = "", string formulaFlds = "",
            string lockFlds = "", bool callForDecode = false, bool isNullLock = false, bool isUnLock = false, bool appendUpdStack = false)
        {
            int i;
            cESParams parms = new cESParams();

            //逻辑锁处理

            parms.SetText(0, "kk", this.thisBook.kk);
            // This reads table "T"+TabId for this book's kk, using flds when given and the table's
            // full field list otherwise. No row means no cell is touched and no formula is stored.
            using (var rs = m_oLocalDba.SelectTable("T" + t.TabId,
                !string.IsNullOrEmpty(flds) ? flds : t.FldsList, parms))
            {
                if (rs.eof)
                {
                    return;
                }
                var sheetNo = t.SheetId - 1;
                var of = this.m_oXlBookData.cells[sheetNo];

                var valChg = false;
                //保存向外推送的各输入控件及公式计算结果
                var formulaCells = new Dictionary<string, string>();

                for (i = 0; i < rs.fieldCount; i++)
                {
                    string fN = rs.get_fieldName(i);
                    var f = t.Fld(fN);
                    // Columns with no matching field definition are ignored.
                    if (f == null) continue;

                    var isFormula = Util.ItemExists(formulaFlds, fN);

                    var doLock = false;
                    //锁定
                    if (!string.IsNullOrEmpty(lockFlds))
                    {
                        doLock = Util.ItemExists(lockFlds, fN);
                    }
                    //锁定结束

                    var isUnlock = isUnLock && !doLock && f.LocType == 0;
                    // isUnlock excludes fields in lockFlds and fields with a non-zero LocType. A
                    // non-zero LocType forces the lock regardless.
                    if (f.LocType != 0)
                    {
                        doLock = true;
                    }

                    var val = "";
                    if (rs.get_fieldIsNull(i))
                    {

                        val = "";
                    }
                    else
                        if (rs.get_fieldType(i) == CLDBCommon.ESDataTypes.esTypeDateTime)
                        {
                            val = ((DateTime)rs.get_fields(i)).ToString("yyyy/MM/dd HH:mm:ss"); //为了统一到各种地方，使用固定的格式
                        }
                        else
                        {
                            val = rs.get_fields(i).ToString();
                        }

                    // Only the top-left cell of the field range receives the value; Rng is
                    // 1-based.
                    var c = of[f.Rng.r1 - 1][f.Rng.c1 - 1];


                    if (isFormula && !string.IsNullOrEmpty(val))
                    {
                        // The key is "sheet-row-col", e.g. "2-5-3". The first non-empty value per
                        // cell wins.
                        if (!formulaCells.ContainsKey(t.SheetId + "-" + f.Rng.r1 + "-" + f.Rng.c1))
                        {
                            formulaCells.Add(t.SheetId + "-" + f.Rng.r1 + "-" + f.Rng.c1, val);
                        }
                    }

                    this.ProcOneCell_(ref valChg, c, val, f, CallOnOpenCase, sheetNo, f.Rng.r1, f.Rng.c1, doLock, false, "", 0,
                        false, false, callForDecode, isNullLock, isUnlock, appendUpdStack);
                }

                //升级公式信息,添加自动更新缓存到数据库中
                if (formulaCells.Count > 0)
                {
                    this.InsertFormula(formulaCells);

                    this.getAutoChgByFormulors(true);
                    // The depth update runs last, after the new formulas are inserted and the
                    // auto-change entries are refreshed.
                    this.m_oWebContentHelper.UpdFsDeepth(this.thisBook.kk, this.m_hAllFormula);
                }
            }

            return;
        }
#endif

       

        #region 相关方法:

#if false // copy: the built one stands in 011_ESWeb10
        private void ProcOneCell_(ref bool valChged, EsWeb.Models.cell oCell, string v, XlField f, bool CallOnOpenCase,
              int sh, int r, int c, bool doLock = false, bool createdropdown = false, string sn = "", int mia = 0,
              bool doUnlock = false, bool clearDD = false, bool callForDecode = false, bool nullLock = false, bool unLock = false, bool appendUpdStack = false, bool fillFirstOp = false)
        {
            // This is reset first so that a merged cell, which returns right below, reports no
            // change.
            valChged = false;


            // Cells covered by a merge carry mergedR or mergedC and hold no value of their own, so
            // they are skipped entirely.
            if (!string.IsNullOrEmpty(oCell.mergedR) || !string.IsNullOrEmpty(oCell.mergedC))
            {
                return; //合并单元格
            }

            var v_changed = false;
            var style_changed = false;

            if (v != "" && f.IsSignature && !this.validSign(f))
            {// 此处会形成无效签名,打印时报错，无实际意义，直接清空 ,进but:使文档失效重传
                // A signature value that fails validSign is replaced by the R84051 resource text
                // before it is stored.
                v = this.mRm.GetString("R84051");
            }

            this.ProcOneCell_SetV_(ref v, ref v_changed, oCell, f,
                CallOnOpenCase, sh, r, c, createdropdown, mia, sn, fillFirstOp);

            valChged = v_changed; //是否变更了值

            // This forces formatting and a push even when the value is unchanged. valChged already
            // holds the real result, so the caller still sees the true change.
            if (callForDecode) v_changed = true;

            // A hidden book still gets its values stored, but no style work and no push.
            if (!this.thisBook.Visible)
            {
                return; //不可见
            }

            //逻辑锁定
            var style = oCell.s;

            int editStyleNo = 0;
            var isSecret = false;
            // Style numbers of -3 or below mark secret cells, and an empty or non-numeric style
            // counts as 0 here. Secret cells keep their style through all the lock and unlock
            // steps below.
            if (!string.IsNullOrEmpty(style) && int.TryParse(style, out editStyleNo) && editStyleNo <= -3)
            {
                isSecret = true;
            }


            if (!isSecret)
            {
                //到此风格保持原有数字
                if (createdropdown && sn.Length > 0)
                {
                    // A dropdown with a list name forces style 1 and records the list name and mia
                    // on the cell.
                    editStyleNo = 1;
                    style_changed = true;
                    oCell.sn = sn;
                    oCell.mia = mia.ToString();
                }
                else if (doLock)
                {
                    //锁定之,格式：注释(1-t,2-label,-1-text,-2-dot) 
                    if ((!string.IsNullOrEmpty(v) || nullLock) && editStyleNo > (int)editStyle.cantEdit)
                    {
                        editStyleNo = (int)editStyle.cantEdit;
                        style_changed = true;
                    }
                }
                else if (clearDD && doUnlock)
                {
                    //解锁且清除下拉菜单
                    if (editStyleNo == (int)editStyle.dropdown)
                    {
                        // Clearing a dropdown turns a singleSel field into a textbox. Other fields
                        // fall back to their EditStyle.
                        if (f.StdType == CESEnum_StdType.singleSel)
                            editStyleNo = (int)editStyle.textbox;
                        else
                            editStyleNo = (int)f.EditStyle;
                        style_changed = true;
                    }
                }
                else if (doUnlock && !string.IsNullOrEmpty(oCell.sOld))
                {
                    // 解锁时 还元 逻辑锁定前的样式

                    int tmp = 0;
                    int.TryParse(oCell.sOld, out tmp);
                    if (editStyleNo != tmp)
                    {
                        editStyleNo = tmp;
                        // Restoring a dropdown style also sets createdropdown and the cell's sn,
                        // so the push below rebuilds the list in the browser.
                        if (editStyleNo == (int)editStyle.dropdown)
                        {
                            createdropdown = true;
                            sn = oCell.sn;
                        }
                        style_changed = true;
                    }

                    // The saved style is consumed whether or not it differed.
                    oCell.sOld = null;
                }

                if (style_changed)
                {
                    // The pre-lock style is saved only once and never during unlock, so repeated
                    // locks keep the original style for later restoring.
                    if (!doUnlock)
                        if (string.IsNullOrEmpty(oCell.sOld) && !string.IsNullOrEmpty(oCell.s))
                        {
                            oCell.sOld = oCell.s;
                        }
                    oCell.s = editStyleNo.ToString();
                }

                if (unLock)
                {
                    if (oCell.s == ((int)editStyle.cantEdit).ToString())//解除逻辑锁定
                    {
                        // Unlock acts only on cells currently at cantEdit. It rebuilds the style
                        // from the field's standard type, not from sOld.
                        editStyleNo = (int)this.stdType2TdStyleNew(f);

                        if (string.IsNullOrEmpty(oCell.sOld) && !string.IsNullOrEmpty(oCell.s))
                        {
                            oCell.sOld = oCell.s;
                        }

                        style_changed = true;
                        oCell.s = editStyleNo.ToString();
                    }

                }

            }//!有保密校验时逻辑锁定
            //逻辑锁定结束




            var atxt = v;

            // With no value change the display falls back to the stored value, which is what a
            // style-only push sends.
            var dispV = (v_changed) ? atxt : oCell.v; //推送出去显示值;

            var fid = f.fldId;

            CESEnum_BaseType bt = f.BaseType;

            var src = "";

            if (CallOnOpenCase || v_changed)
            {
                if (isSecret)
                {
                    dispV = "";
                }
                else
                {
                    if (atxt != null && atxt.Length > 0 && bt != CESEnum_BaseType.esBaseTypeLink && bt != CESEnum_BaseType.esBaseTypePic)
                    {
                        try
                        {
                            // The formatter may rewrite both the stored value and the display text
                            // through the ref arguments. A failure is rethrown with the field
                            // name.
                            this.moFormat.getValByStyle(fid.ToString(), ref atxt, ref dispV, ref oCell.dyns);
                        }
                        catch (Exception ex)
                        {
                            throw new Exception(this.m_err.GetErrMsg(VBFuncs.GetString(this.mRm, "R84677", "对字段 @ 格式化显示值时出错") + ":" + ex.Message, f.FldName));
                        }

                    }
                    oCell.v = atxt;
                    if (this.moCalculator.DontDisplayZeros && Pubfunc.IsNumeric(v))
                    {
                        // Only the exact text "0" is blanked; "0.00" still shows.
                        dispV = v == "0" ? "" : dispV;
                    }
                }

                // Secret cells get an empty display text here, whatever their value.
                oCell.txt = dispV;

                if (isSecret)
                {
                    //具有保密性的字段，仅在这几种登录方式下推送
                    if (m_conn.loginInfo.loginType != CESEnum_LoginType.Demo && m_conn.loginInfo.loginType != CESEnum_LoginType.Weixin && m_conn.loginInfo.loginType != CESEnum_LoginType.DingDing)
                    {
                        return;
                    }
                }
                else
                {
                    if (bt == CESEnum_BaseType.esBaseTypePic)
                    {
                        if (atxt != "")
                        {
                            this.ProcOneCell_pic_(ref oCell, atxt, r, c);
                        }
                        else
                        {
                            oCell.src = "";
                        }
                        src = oCell.src;
                    }
                    else
                    if (bt == CESEnum_BaseType.esBaseTypeLink)
                    {
                        if (atxt != "")
                        {
                            ProcOneCell_link_(ref oCell, atxt, r, c);
                            // The link handler sets the cell's display text, which replaces dispV.
                            dispV = oCell.txt;
                        }
                        src = oCell.src;
                    }
                }

            }

            // Nothing is pushed when there is no result collection or the sheet is hidden; the
            // cell model is still updated.
            if (this.mhResult != null && !this.m_oXlBookData.sheets[sh].isHide)
            {
                if (v_changed || style_changed)
                {
                    this.m_oPushResult.PushCell(ref mhResult, sh, r, c, (int)bt, fid, atxt, dispV, createdropdown,
                        style_changed ? editStyleNo.ToString() : "", sn, mia, src,"",appendUpdStack);
                    if (bt == CESEnum_BaseType.esBaseTypeLink && !string.IsNullOrEmpty(atxt) && atxt.StartsWith("L"))
                    {
                        // Link values starting with "L" get a "tk" property holding the MD5 of the
                        // value joined with the session id, which ties the link to this session.
                        var objpushin = this.PushIn(ref this.mhResult, sh, r, c);
                        Util.AppendProp(objpushin, "tk", Util.Md5(atxt + m_conn.loginInfo.sesId));
                    }
                }
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 处理值,如是从pushcell正常调用的话,去第1个参数中的有效值
        /// 推送数据时,数据表中的数据通过onOpenCase推送
        /// </summary>
        /// <param name="oCell"></param>
        /// <param name="v"></param>
        /// <param name="valChged">是否变化</param>
        private void ProcOneCell_SetV_(ref string v, ref bool valChged, EsWeb.Models.cell oCell, XlField f,
            bool CallOnOpenCase, int sh, int r, int c, bool createDropdown = false, int mia = 0, string sn = "", bool fillFirstOp = false)
        {
            if (!string.IsNullOrEmpty(oCell.mergedR) || !string.IsNullOrEmpty(oCell.mergedC))
            {
                return;//合并单元格
            }
            if (v == null)
            {
                v = "";
            }
            valChged = false;
            //如果是不是载入或在线打开过程的话,那么要检查当前值与以前的值是不是一致,如果不一个,那么重画这个值
            if (CallOnOpenCase && this.thisBookIsNewOrTransWi_() && v == "" && !string.IsNullOrEmpty(oCell.v))
            {
                // While opening a new book or a new work item, an empty table value does not wipe
                // a value the cell already holds. The cell value is kept and counted as a change,
                // so it is pushed and feeds formula recalculation.
                v = oCell.v;
                valChged = true;
            }
            else
                if (v != oCell.v)//如果是,则以当前值为主(根据相关值更新的)
                {
                    valChged = true;
                }

            //如果是加入下拉列表的话，下拉列表中的数据应该是存在的 
            if (!CallOnOpenCase)
            {
                if (fillFirstOp)
                {
                    // Only outside the open pass, an empty dropdown cell receives one non-empty
                    // list value for its cboName.
                    if (createDropdown && string.IsNullOrEmpty(v))
                    {
                        //由操作人填入数据，则使用下拉框表首个值
                        cESParams parm = new CLDBCommon.cESParams();
                        parm.SetText(0, "kk", this.thisBook.kk);
                        parm.SetText(1, "cboName", sn);

                        var tsql = "";
                        tsql = "select v ";
                        tsql += " from case_dd_v ";
                        tsql += " where kk=@kk and cboName=@cboName and v<>'' and v is not null limit 1";
                        using (var rs = this.m_oLocalDba.ExecQuery(tsql, parm))
                        {
                            if (!rs.eof)
                            {
                                v = rs.get_fields(0).ToString();
                                valChged = true;
                            }
                        }
                    }
                }
            }

            //如果下拉菜单对应的单元格是隐藏掉的,而且下拉列表中只提供一个值的话,那么这里可以补充回来
            if (createDropdown && mia == 0 && !string.IsNullOrEmpty(v))
            {
                cESParams parm = new CLDBCommon.cESParams();
                parm.SetText(0, "kk", this.thisBook.kk);
                parm.SetText(1, "cboName", sn);
                parm.SetText(2, "v", v);
                var tsql = "";
                tsql = "select count(1) ";
                tsql += " from case_dd_v ";
                tsql += " where kk=@kk and cboName=@cboName and v=@v";
                using (var rs = this.m_oLocalDba.ExecQuery(tsql, parm))
                {
                    if (!rs.eof)
                    {
                        // When mia is 0, a value that is not in case_dd_v for this kk and cboName
                        // is blanked and counted as a change.
                        if (rs.get_fieldsInt(0) == 0)
                        {
                            v = "";
                            valChged = true;
                        }
                    }
                }
            }

            if (valChged)
            {
                // Dependent formula cells are queued with a 1-based sheet number. On open this
                // happens only when calAllFormulas_ allows it.
                if (!CallOnOpenCase || this.calAllFormulas_())
                {
                    this.moCalculator.getNeedCalCellsByParam(sh + 1, r, c, m_hAllFormula, ref m_hFormulaCells);
                }
            }


            var atxt = v;

            CESEnum_BaseType bt = f.BaseType;
            if (!string.IsNullOrEmpty(atxt) && bt != CESEnum_BaseType.esBaseTypeLink && bt != CESEnum_BaseType.esBaseTypePic)
            {
                //日期如果带有00:00:00的话,做特殊处理,去掉如果有
                if (bt == CESEnum_BaseType.esBaseTypeDate)
                {
                    // Midnight is dropped textually and the space before it stays, so "x 00:00:00"
                    // becomes "x ".
                    if (atxt.IndexOf("00:00:00") != -1)
                    {
                        atxt = atxt.Replace("00:00:00", "");
                    }
                }
                if (bt == CESEnum_BaseType.esBaseTypeDate)
                {
                    // The leading space keeps a time such as 10:00:00 from matching. This form
                    // covers an hour written without a leading zero.
                    if (atxt.IndexOf(" 0:00:00") != -1)
                    {
                        atxt = atxt.Replace(" 0:00:00", "");
                    }
                }

                if (bt == CESEnum_BaseType.esBaseTypeDate && f.SpecialBaseType == (int)FldSorT.tm)
                {
                    DateTime tm;
                    if (DateTime.TryParse(atxt, out tm))
                    {
                        // ToLongTimeString here and ToShortDateString below follow the current
                        // culture, so the stored text depends on the server's culture settings.
                        atxt = tm.ToLongTimeString();
                    }
                }
                if (bt == CESEnum_BaseType.esBaseTypeDate && f.SpecialBaseType == (int)FldSorT.dt)
                {
                    DateTime dt;
                    if (DateTime.TryParse(atxt, out dt))
                    {
                        atxt = dt.ToShortDateString();
                    }
                }

                if (bt == CESEnum_BaseType.esBaseTypeDate)
                {
                    double dV = 0;
                    // Pure numbers are read as OLE Automation dates. The integer part counts days
                    // and the fraction is the time of day, so x.5 becomes 12:00 of that day.
                    // Values outside the OA range are left as they are.
                    if (Double.TryParse(atxt, out dV))
                    {
                        try
                        {
                            atxt = DateTime.FromOADate(dV).ToString();
                        }
                        catch (ArgumentException)
                        {
                        }
                    }

                }
                else if (bt == CESEnum_BaseType.Char)
                {
                    double dV = 0;
                    if (Double.TryParse(atxt, out dV))
                    {
                        // Numeric text in a Char field is re-rendered by double.ToString, e.g.
                        // "1.50" becomes "1.5" and "007" becomes "7".
                        atxt = dV.ToString();
                    }
                }
            }

            // The comparison uses the normalised text, so a value that differs only by a stripped
            // midnight or a reformatted number ends as unchanged and is not pushed. Dependent
            // formula cells may already have been queued above from the raw comparison.
            if (oCell.v == atxt)
            {
                valChged = false;
            }
            oCell.v = atxt;
            v = atxt;

        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private bool thisBookIsNewOrTransWi_()
        {
            // && binds tighter than ||, so this is IsNew alone, or a non-empty WiId together with
            // a non-zero isFirst and IsNewWi.
            return this.thisBook.IsNew || this.thisBook.WiId != "" && this.thisBook.isFirst != 0 && this.thisBook.IsNewWi;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void ProcCellInTab_(Dictionary<int, string> hFldsCss)
        {
            int j;
            bool needMerg;
            string cssName = "";

            foreach (XmlElement tNode in moTsNode.GetElementsByTagName("t"))
            {
                var sheetNo = Convert.ToInt32(tNode.GetAttribute("sh")) - 1;
                var mStyle = (CESEnum_TabStyle)Convert.ToInt32(tNode.GetAttribute("s"));
                var vCellR = tNode.GetAttribute("ev");
                var vCellC = tNode.GetAttribute("eh");

                // The expand marker joins ev and eh, e.g. "1" and "0" give "10". "00" is never
                // written to cells.
                var vecell = vCellR + vCellC;

                foreach (XmlElement fNode in tNode.ChildNodes)
                {
                    //每个字段填充
                    var r1 = Convert.ToInt32(fNode.GetAttribute("r1"));
                    var c1 = Convert.ToInt32(fNode.GetAttribute("c1"));
                    var r2 = Convert.ToInt32(fNode.GetAttribute("r2"));
                    var c2 = Convert.ToInt32(fNode.GetAttribute("c2"));

                    var hideMode = Convert.ToInt32(fNode.GetAttribute("hm"));//(0 -- 表头表格)


                    var tdStyle = thisBook.IsReadOnly ? editStyle.cantEdit : editStyle.textbox;  
                    // In a read-only book every style above -1 is forced to cantEdit and written
                    // back to the node, and a missing style is written as the default.
                    // ProcCellInTab_setAtt_ converts the node's s attribute with Convert.ToInt32,
                    // so it needs a number there.
                    if (fNode.Attributes.GetNamedItem("s") != null && fNode.GetAttribute("s") != "")
                    {
                        tdStyle = (editStyle)Convert.ToInt32(fNode.GetAttribute("s"));
                        if(thisBook.IsReadOnly && (int)tdStyle > -1)
                        {
                            tdStyle = editStyle.cantEdit;
                            Util.SetAttribute(fNode, "s", (int)tdStyle);

                        }
                    }
                    else
                    {
                        Util.SetAttribute(fNode, "s", (int)tdStyle);
                    }

                    switch (mStyle)
                    {
                        case CESEnum_TabStyle.Optional:
                            // Optional fields fill only their top-left cell and merge the whole
                            // range.
                            needMerg = r2 > r1 || c2 > c1;
                            this.ProcCellInTab_setAtt_(sheetNo, r1, c1, fNode);
                            if (needMerg)
                            {
                                this.setMergeCell(sheetNo, r1, c1, r2, c2);
                            }
                            break;
                        case CESEnum_TabStyle.byCol:
                            // One cell is filled per row, each merged across c1..c2.
                            needMerg = c2 > c1;
                            for (j = r1; j <= r2; j++)
                            {
                                // The last argument marks the first cell of the range, which alone
                                // keeps the fp attribute.
                                this.ProcCellInTab_setAtt_(sheetNo, j, c1, fNode, vecell, cssName, j == r1);
                                if (needMerg)
                                {
                                    setMergeCell(sheetNo, j, c1, j, c2);
                                }
                            }
                            break;
                        case CESEnum_TabStyle.byRow:
                            // One cell is filled per column, each merged down r1..r2.
                            needMerg = r2 > r1;
                            for (j = c1; j <= c2; j++)
                            {
                                this.ProcCellInTab_setAtt_(sheetNo, r1, j, fNode, vecell, cssName, j == c1);
                                if (needMerg)
                                {
                                    setMergeCell(sheetNo, r1, j, r2, j);
                                }
                            }
                            break;
                        case CESEnum_TabStyle.BothWay:
                            switch (hideMode)
                            {
                                case 0: //表头表格
                                    // In a header block every cell is filled and nothing is
                                    // merged.
                                    needMerg = false;
                                    vecell = vCellR + vCellC;
                                    for (j = r1; j <= r2; j++)
                                    {
                                        for (var k = c1; k <= c2; k++)
                                        {
                                            this.ProcCellInTab_setAtt_(sheetNo, j, k, fNode, vecell, cssName, j == r1 && k == c1);
                                        }
                                    }
                                    break;
                                case 1://X轴表
                                    needMerg = c2 > c1;
                                    // This marker keeps only the row part.
                                    vecell = vCellR + "0";
                                    for (j = r1; j <= r2; j++)
                                    {
                                        this.ProcCellInTab_setAtt_(sheetNo, j, c1, fNode, vecell, cssName, j == r1);
                                        if (needMerg)
                                        {
                                            setMergeCell(sheetNo, j, c1, j, c2);
                                        }
                                    }
                                    break;
                                case 2://Y轴表
                                    needMerg = r2 > r1;
                                    // This marker keeps only the column part.
                                    vecell = "0" + vCellC;
                                    for (j = c1; j <= c2; j++)
                                    {
                                        this.ProcCellInTab_setAtt_(sheetNo, r1, j, fNode, vecell, cssName, j == c1);
                                        if (needMerg)
                                        {
                                            setMergeCell(sheetNo, r1, j, r2, j);
                                        }
                                    }
                                    break;
                            }
                            break;//BothWay:
                    }
                }
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void ProcCellInTab_setAtt_(int sh, int r, int c, XmlElement FNode, string expandRC = "00", string cssName = "", bool firstRow = true)
        {
            // r and c are 1-based.
            var oCell = this.m_oXlBookData.cells[sh][r - 1][c - 1];
            var strFid = FNode.GetAttribute("i");

            string xlcss = FNode.GetAttribute("xl");
            if (!string.IsNullOrEmpty(xlcss))
            {
                oCell.css = xlcss;
            }

            EsWeb.Models.Enum_baseType bt = EsWeb.Models.Enum_baseType.esTypeNone;

            var oFld = this.m_oTabs.GetFld(Convert.ToInt32(strFid));
            // With no field for the id, only the css is applied.
            if (oFld != null)
            {
                oCell.ts = ((int)oFld.Parent.Style).ToString();
                bt = (EsWeb.Models.Enum_baseType)oFld.BaseType;
                oCell.bt = ((int)bt).ToString();
                oCell.sbt=oFld.SpecialBaseType.ToString();
                oCell.fpb = oFld.PropBinds != null && oFld.PropBinds.Count > 0 ? "1" : null;

                if (bt == EsWeb.Models.Enum_baseType.esTypeString && !string.IsNullOrEmpty(FNode.GetAttribute("ignoreChar")))
                {
                    oCell.igc = FNode.GetAttribute("ignoreChar");
                }


                // fp goes only on the first cell of a field's range; the others are cleared.
                if (FNode.HasAttribute("fp")&& firstRow!=false)
                {
                    oCell.fp = FNode.GetAttribute("fp");
                }
                else
                {
                    oCell.fp = "";
                }

                oCell.ddm = oFld.DropdownMode ? "1" : null;

                // The type overrides take priority in this order: URL, fingerprint, 2D barcode.
                if (oFld.isUrl)
                {
                    oCell.bt = ((int)Enum_baseType.esTypeUrl).ToString();
                }
                else if (oFld.InputFingerPrint)
                {
                    oCell.bt = ((int)Enum_baseType.esTypeFingerPrint).ToString();
                }
                else if (oFld.Is2dBarcode)
                {
                    var oStd = new ESStd2dBarCode();

                    var repo = new ESStd2dBarCodeRepo();
                    repo.Connect(this.m_conn, "", Util.localDbKey(this.m_conn));
                    oStd = repo.GetOne(oFld.StdId);
                    // A missing barcode standard raises the repository's error.
                    if (oStd == null)
                    {
                        this.ThrowError(repo.ErrInfo);
                    }

                    oCell.fld2dBarCodeType = ((int)oStd.CodeType).ToString();
                    foreach (ESRtFldStd ofStd in oFld.m_oFldStdList)
                    {
                        if (ofStd.StdType == CESEnum_StdType.BarCode)
                        {
                            if (ofStd.UseTypeOf2dBarcode == CesEnum_UseTypeOf2dBarcode.Decode)
                            {
                                bt = Enum_baseType.esType2dBarcode;
                                oCell.barcodeMia = ofStd.BarcodeMia ? "1" : "0";
                            }
                            else if (ofStd.UseTypeOf2dBarcode == CesEnum_UseTypeOf2dBarcode.Encode)
                            {
                                bt = Enum_baseType.esTypeEncode;
                            }
                        }
                    }
                }

                if (this.thisBook.LinkFlds != "" && Util.ItemExists(this.thisBook.LinkFlds, strFid))
                    oCell.link = strFid;


                editStyle estyle = editStyle.cantEdit;

                // A secret style (-3 or below) already on the cell is kept. Otherwise the node's
                // style applies, and a style above -1 is replaced by one derived from the standard
                // type.
                if (oCell.s != null && oCell.s.Trim() != "" && Convert.ToInt32(oCell.s) <= -3)
                {
                    estyle = (editStyle)Convert.ToInt32(oCell.s);
                }
                else
                {
                    estyle = (editStyle)Convert.ToInt32(FNode.GetAttribute("s"));//修改权限
                    if ((int)estyle > -1)
                    {
                        estyle = this.stdType2TdStyleNew(oFld);//保持原有的样式
                    }
                    oCell.s = ((int)estyle).ToString();
                }

                oCell.fid = strFid;

                oCell.autos = this.moFormat.HasAutos(strFid) ? "1" : "0";

                //当前子元素中是否有值，假设所有的值均放到其中,子元素值为1
                if (FNode.Attributes.GetNamedItem("multi") != null && FNode.GetAttribute("multi") != "")
                {
                    oCell.multi = FNode.GetAttribute("multi");
                }

                if (FNode.Attributes.GetNamedItem("st") != null && FNode.GetAttribute("st") != "")  //当前子元素是否重复匹配
                {
                    oCell.st = FNode.GetAttribute("st");
                }

                // Read-only styles stop here, so such cells get no expand marker, list name or
                // mia.
                if ((int)estyle <= -1)
                {
                    //只读的也应作为一个值,比如SSH
                    return;
                }

                if (expandRC != "00")
                {
                    oCell.e = expandRC;
                }

                if (FNode.Attributes.GetNamedItem("sn") != null && FNode.GetAttribute("sn") != "")
                { //补充字段标准类型
                    // sn becomes "StdId_SpecialBaseType". Tree and list styles overwrite it below
                    // with "StdId,fid".
                    oCell.sn = oFld.StdId.ToString() + "_" + oFld.SpecialBaseType;
                }

                if ((estyle == editStyle.dropdown || estyle == editStyle.tree || estyle == editStyle.list) && FNode.Attributes.GetNamedItem("mia") != null
                    && FNode.GetAttribute("mia") == "1")
                {
                    // mia is kept only when it is "1" and the style is dropdown, tree or list.
                    oCell.mia = FNode.GetAttribute("mia");
                }

                if (estyle == editStyle.tree || estyle == editStyle.list)
                {
                    oCell.sn = oFld.StdId + "," + strFid;
                }
            }//if null

        }
#endif
       

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 将标准类型转换为web端的td的类型(自动填充)
        /// </summary>
        /// <param name="f"></param>
        /// <returns></returns>
        internal editStyle stdType2TdStyleNew(XlField f)
        {
            editStyle result = editStyle.textbox;
            switch (f.StdType)
            {
                case CESEnum_StdType.singleSel:
                    result = editStyle.dropdown;
                    break;
                case CESEnum_StdType.CharList:
                    result = editStyle.tree;
                    break;
                case CESEnum_StdType.VariantList:
                    result = editStyle.list;
                    break;
                case CESEnum_StdType.DynList:
                    result = editStyle.dynamic;
                    break;
                case CESEnum_StdType.BarCode:
                    result = editStyle.k2dBarcodeUseTypeDecode;//2d编码默认为解码
                    // Only the first standard entry decides encode versus decode. With no list the
                    // field stays a decoder.
                    if (f.m_oFldStdList != null && f.m_oFldStdList.Item(0).UseTypeOf2dBarcode == CesEnum_UseTypeOf2dBarcode.Encode)//用于编码
                    {
                        result = editStyle.k2dBarcodeUseTypeEncode;
                    }
                    break;
                case CESEnum_StdType.Signature:
                    result = editStyle.sign;
                    break;
                case CESEnum_StdType.InfoCollection:
                    result = editStyle.infoCollection;
                    break;
                case CESEnum_StdType.stdFormControl:
                    result = editStyle.formControl;
                    break;
                default:
                    if (f.StdType > 0)
                    {
                        result = editStyle.textbox;
                    }
                    break;
            }
            return result;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void ProcCellInCs_()
        {
            var c = moCsRoot;
            if (c == null) return;

            int i2;

            foreach (XmlElement t in c.ChildNodes)
            {
                // The sheet number in "i" is 1-based.
                int.TryParse(t.GetAttribute("i"), out i2);
                i2--;

                foreach (XmlElement r in t.ChildNodes)
                {
                    var val = "";
                    int r1; int.TryParse(r.GetAttribute("r1"), out r1);
                    int c1; int.TryParse(r.GetAttribute("c1"), out c1);

                    var of = this.m_oXlBookData.cells[i2];
                    var of1 = of[r1 - 1];
                    var oCell = of1[c1 - 1];

                    var vN = (XmlElement)r.SelectSingleNode("val");
                    if (vN != null)
                    {
                        val = vN.GetAttribute("v");
                        oCell.v = val;
                        var txt = vN.InnerText;
                        // The "v" attribute is the value and the element text is the display text.
                        // An empty text shows the value.
                        if (txt == "") txt = val;
                        if (this.moCalculator.DontDisplayZeros && Pubfunc.IsNumeric(val))
                        {
                            txt = val == "0" ? "" : txt;
                        }
                        oCell.txt = txt;
                    }
                    var css = r.GetAttribute("xl");
                    if (css.Length > 0)
                    {
                        oCell.css = css;
                    }

                    int r2; int c2;
                    if (r.HasAttribute("r2"))
                    {
                        int.TryParse(r.GetAttribute("r2"), out r2);
                    }
                    else
                    {
                        // Without r2 or c2 the block is a single cell and is not merged.
                        r2 = r1;
                    }

                    if (r.HasAttribute("c2"))
                    {
                        int.TryParse(r.GetAttribute("c2"), out c2);
                    }
                    else
                    {
                        c2 = c1;
                    }

                    if (r2 > r1 || c2 > c1)
                    {
                        this.setMergeCell(i2, r1, c1, r2, c2);
                    }
                }
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void setMergeCell(int sheetNo, int r1, int c1, int r2, int c2)
        {
            var cs = this.m_oXlBookData.cells[sheetNo];
            var ofr = cs;
            List<EsWeb.Models.cell> ofc;
            var mainCell = Util.GetCell(cs, r1, c1);

            if (!string.IsNullOrEmpty(mainCell.s))
            {
                // An invisible main cell gets no spans, and its covered cells are left alone.
                if (mainCell.s == ((int)editStyle.invisible).ToString()) return;
            }

            if (r2 > r1)
            {
                // Spans are stored only when above 1, e.g. r1 2 to r2 4 gives rowSpan "3".
                mainCell.rowSpan = (r2 - r1 + 1).ToString();
            }
            if (c2 > c1)
            {
                mainCell.colSpan = (c2 - c1 + 1).ToString();
            }

            if (this.mhResult != null)
            {
                this.PushMerge(ref mhResult, sheetNo, r1, c1, mainCell.v, mainCell.txt, "", r2 - r1 + 1, c2 - c1 + 1, mainCell.css);
            }
            //我们这里使用的合并与传统的不一样,传统的数据都在第一个单元格
            //如果是规则单元格的话,那么使用同样的数据
            for (var rowIndex = 0; rowIndex <= r2 - r1; rowIndex++)
            {
                var cr = r1 + rowIndex;
                if (cr > ofr.Count) return;
                ofc = cs[cr - 1];
                for (var colIndex = 0; colIndex <= c2 - c1; colIndex++)
                {
                    if (rowIndex == 0 && colIndex == 0) continue;
                    var cc = c1 + colIndex;
                    if (cc > ofc.Count) break;
                    var cell = Util.GetCell(cs, cr, cc);
                    // Covered cells lose their value, text and spans and record their offset from
                    // the main cell. A cell two rows down and one column right gets mergedR "2"
                    // and mergedC "1", while first-row cells get only mergedC.
                    cell.s = ((int)editStyle.forMerg).ToString();
                    cell.v = null;

                    cell.txt = null;

                    cell.rowSpan = null;
                    cell.colSpan = null;

                    if (rowIndex > 0)
                    {
                        cell.mergedR = rowIndex.ToString();
                    }
                    if (colIndex > 0)
                    {
                        cell.mergedC = colIndex.ToString();
                    }

                    if (this.mhResult != null)
                    {
                        if (rowIndex != 0 || colIndex != 0)
                        {
                            this.PushMerge(ref mhResult, sheetNo, cr, cc, "" , "" , ((int)editStyle.forMerg).ToString(), 0, 0, "", cell.mergedR, cell.mergedC);
                        }
                    }

                }
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private double Pt2Px(double v)
        {
            // This converts points to pixels at 96 DPI: 72 pt is 96 px, so 12 pt gives 16 px.
            return v / 72 * 96;
        }
#endif
        #endregion



#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        ///新建事件的影响:
        ///计算关系单元格:图表,格式条件,公式单元格
        ///计算关系区域:单元格,格式条件
        ///公式单元格:单元格,字段,标准,公式...
        /// </summary>
        public void ExpandRowCol(string type, int val, int sh, int r, int c, bool atFstRowBottom = true)
        {
            //新建节点:
            //获取原有节点
            var insertFlag = (type == "delrow" || type == "addrow") ? "r" : "c";
            // r and c are 0-based here; baseRc becomes the 1-based row or column.
            var baseRc = ((insertFlag == "r") ? r : c);

            baseRc++;
            if (type == "delrow" || type == "delcol")
            {
                // Deletions go to DelRC and never reach the insert path.
                this.DelRC(insertFlag, val, baseRc, 0, sh, r, c, false);
                return;
            }

            // The XPath coordinates are 1-based.
            var s_T = String.Format("t/f[@sh='{0}' and @r1<={1} and  {1}<=@r2 and @c1<={2} and {2}<=@c2]", sh + 1, r + 1, c + 1);

            var tNode = (XmlElement)moTsNode.SelectSingleNode(s_T);
            var tNNode = (XmlElement)tNode.ParentNode;

            if (baseRc > Util.GetAttributeInt(tNode, insertFlag + "1", 0)
                &&
                 baseRc < Util.GetAttributeInt(tNode, insertFlag + "2", 0))
            {
                // A position strictly inside the field's span steps back one, e.g. span 3..6 with
                // baseRc 5 gives 4. Positions on the span edges stay as they are.
                baseRc--;
            }

            this.ExpandForm(insertFlag, val, baseRc, tNNode, true, false, atFstRowBottom);
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 判断当前表格是否可以在insertAt中删除行或列
        /// </summary>
        /// <param name="sh"></param>
        /// <param name="insertAt"></param>
        /// <param name="baseRC"></param>
        /// <param name="errMsg"></param>
        /// <returns></returns>
        public bool CanDelRC(int sh, string insertAt, int baseRC, int delNum,ref string errMsg)
        {
            int baseRCFrom = baseRC;
            int baseRCTo = baseRC + delNum-1;
            // A row delete is refused by tables with s=3, and a column delete by tables with s=2,
            // when either end of the range lies in the table's span. For example, baseRC 5 with
            // delNum 3 tests 5 and 7.
            var s_t = string.Format("t[@sh={0} and @s={1} and ((@{2}1<={3} and {3}<=@{2}2) or (@{2}1<={4} and {4}<=@{2}2)) ]",
                    sh + 1, insertAt == "r" ? 3 : 2, insertAt, baseRCFrom, baseRCTo);
            var tsNode = (XmlElement)this.moTsNode.SelectSingleNode(s_t);

            if (tsNode != null)
            {
                var errInfo = insertAt == "r" ? VBFuncs.GetString(this.mRm, "R84302", "删除范围中包含了按列循环的数据表 @ 的字段,不能删除。") : VBFuncs.GetString(this.mRm, "R84303", "删除范围中包含了按行循环的数据表 @ 的字段,不能删除");
                errMsg=this.m_err.GetErrMsg(errInfo, Util.GetAttribute(tsNode, "n"));
                return false;
            }
            return true;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// insertFlag-r行,c列
        /// insertRowNum拷贝多少行,
        /// CopyFromRc以行号的方式指定选中行 ,
        /// tNode t节点
        /// insertBlankRow--插入空行
        /// </summary>
        /// <param name="insertFlag"></param>
        /// <param name="insertRowNum"></param>
        /// <param name="CopyFromRc"></param>
        /// <param name="tNode"></param>
        /// <param name="insertBlankRow"></param>
        public void ExpandForm(string insertFlag, int insertRowNum, int CopyFromRc, XmlNode tNode,
                bool insertBlankRow = true, bool CallOnOpenCase = false, bool atFstRowBottom = true)
        {
            var sh = Util.GetAttributeInt(tNode, "sh", 0) - 1;
            var fid = Util.GetAttributeInt(tNode, "i", 0);
            var isAtEnd = false;//是否在表格最后插入行
            int r2i;
            //获取当前t的节点的结束行,样式为1表示能插入行或列(S,SSH)
            if (Util.GetAttribute(tNode, "s") == "1" || Util.GetAttribute(tNode, "s") == "1")
            {
                // Tables with s=1 take their end from the table node; others take it from their
                // header field (hm=0).
                r2i = Util.GetAttributeInt(tNode, insertFlag + "2", 0);
            }
            else
            {
                r2i = Util.GetAttributeInt(tNode.SelectSingleNode("f[@hm=0]"), insertFlag + "2", 0);
            }
            // A value of 0 means copy from the row or column before the table's end.
            if (CopyFromRc == 0)
            {
                //将当前选中单元格向外扩定义在了原始表格的末尾
                CopyFromRc = r2i - 1;
            }
            if (CopyFromRc == r2i)
            {
                isAtEnd = true;
            }
            //以行列插入来计算,这样插入行时会对上一行格线有影响,处理方式是
            var expandedRCFlag = CopyFromRc;
            // The expansion mark is one past the copy source unless the source is the end. With
            // end 10, source 7 gives 8 and source 10 gives 10.
            if (expandedRCFlag < r2i)
            {
                expandedRCFlag++;
            }


            //表格扩展的位置如果对于另一个字段中间,那么它应该做为一个新的表格对象插入,格线以当前的线为准
            var rcFlag = insertFlag;

            var bNeedMerge = false;
            var of = this.m_oTabs.GetIsMergeFldsOnRC(insertFlag, expandedRCFlag);
            if (!string.IsNullOrEmpty(of))
            {
                // Merged fields crossing that row or column are unmerged before the template grows
                // and merged again after the cell arrays are expanded.
                bNeedMerge = UnmergeOrMergeFlds(of, true);
            }

            //取出来的模板格式
            var tpXml = moTpRoot.OuterXml;

            var buff = "";

            this.m_oWebContentHelper.ExpandTableForWeb(this.thisBook.kk, ref tpXml, fid, ref buff, ref this.thisBook.PrintProp, insertRowNum,
                  insertFlag, ref expandedRCFlag,
                  expandedRCFlag, isAtEnd, "");

            //获取行列数
            var oldRows = this.m_oXlBookData.sheets[sh].rows;
            // The sizes are captured before the reload so the growth can be measured afterwards.
            var OldCols = this.m_oXlBookData.sheets[sh].cols;

            //重新载入
            this.LoadTpRoot(tpXml);
            this.m_oWebContentHelper.UpdFsDeepth(this.thisBook.kk, this.m_hAllFormula);

            var rows = this.m_oXlBookData.sheets[sh].rows;
            var NewRows = rows - oldRows;
            var cols = this.m_oXlBookData.sheets[sh].cols;
            var NewCols = cols - OldCols;

            if (insertFlag == "r")
            {
                //完成行的拷贝
                this.expandArrV0_R(this.m_oXlBookData.cells[sh], CopyFromRc, insertRowNum, insertBlankRow);

                // Rows the template added beyond insertRowNum are appended blank after the copied
                // rows. For example, 20 old rows, 2 inserted and 25 now give 3 blank rows starting
                // at 22.
                if (NewRows > insertRowNum)
                {
                    //最后有那么多行没有动，它们应当有相同的行高..
                    this.expandArrV0_R(this.m_oXlBookData.cells[sh], (oldRows + insertRowNum), NewRows - insertRowNum, true);
                }
            }
            else
            {
                this.expandArrV0_C(this.m_oXlBookData.cells[sh], CopyFromRc, insertRowNum, insertBlankRow);
                if (NewCols > insertRowNum)
                {
                    this.expandArrV0_C(this.m_oXlBookData.cells[sh], (OldCols + insertRowNum), NewCols - insertRowNum, true);
                }
            }

            if (bNeedMerge)//恢复原有合并单元格,向表格中写属性
            {
                this.UnmergeOrMergeFlds(of, false);
            }
            //将Oncase移至外层进行
            if (!CallOnOpenCase)
            {
                //重计算
                this.calFormulasOnExpened(true, insertFlag, (CopyFromRc < r2i) ? CopyFromRc + 1 : CopyFromRc,
                    ((CopyFromRc < r2i) ? insertRowNum : insertRowNum + 1), sh + 1);

                // The recalculation above starts after the copy source and covers insertRowNum
                // cells, or starts at the source and covers one more when inserting at the end.
                // With CallOnOpenCase, both steps are left to the caller.
                this.calFormatConditions_All();
            }
			if (!atFstRowBottom)
			{
				// With atFstRowBottom false, rows are moved from the copy source to CopyFromRc +
				// insertRowNum after recalculation.
				MoveArrV0_R(this.m_oXlBookData.cells[sh], CopyFromRc, CopyFromRc + insertRowNum);
			}


		}
#endif

	}
}
