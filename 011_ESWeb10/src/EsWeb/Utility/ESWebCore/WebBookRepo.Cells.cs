/*
 * Keeps the in-memory cell grid of a case workbook in step with its table layout and with incoming
 * values. ProcCellInTab_ walks the table nodes in moTsNode, and ProcCellInCs_ walks the sheet
 * nodes in moCsRoot. Together they set each cell's type, edit style, expansion direction, stored
 * value and merge spans, and setMergeCell turns the covered cells into style -5 placeholders.
 * ProcOneCell_ writes one value: ProcOneCell_SetV_ normalises it, may check it against case_dd_v,
 * and queues dependent formulas, and then the lock or unlock style and the display text are worked
 * out. When mhResult is not null, changed values, styles and merges are pushed into it, and
 * ExpandRowCol and CanDelRC use XPath to find the table covering a position before rows or columns
 * change.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Web;
using System.Web.Mvc;
using System.Xml;
using CLDBCommon;
using EsWeb.Controllers;
using EsWeb.Models;

namespace EsWeb.Utility.ESWebCore
{ 
        /// <summary>
        ///     案件，用于web程序的，无连接的数据存取。可以实现本地或web程序的运算及增删改。
        /// </summary>
        public partial class WebBookRepo : ESBaseObj
        {
            #region "ProcOneCell区域"

            /// <summary>
            /// Writes one value into a cell and then settles its style and display text. Only one
            /// style action runs per call, checked in this order: createdropdown with a non-empty
            /// sn, then doLock, then clearDD together with doUnlock, then doUnlock when a saved
            /// sOld exists. The separate unLock flag is applied after that chain. valChged returns
            /// whether the stored value really changed.
            /// </summary>
            private void ProcOneCell_(ref bool valChged, cell oCell, string v, XlField f, bool CallOnOpenCase, int sh,
                int r, int c, bool doLock = false, bool createdropdown = false, string sn = "", int mia = 0,
                bool doUnlock = false, bool clearDD = false, bool callForDecode = false, bool nullLock = false,
                bool unLock = false, bool appendUpdStack = false, bool fillFirstOp = false)
            {
                // This is reset first so that a caller still sees false when the method returns
                // early for a merged cell.
                valChged = false; //bool
                // mergedR and mergedC are set only on cells covered by a merge (see setMergeCell).
                // Such placeholders keep no value, style or display text.
                if (!string.IsNullOrEmpty(oCell.mergedR) || !string.IsNullOrEmpty(oCell.mergedC))
                {
                    return; //被合并的格，啥都不用做。
                }

                bool isCalCell = false; //bool  是否计算过，true表计算过了
                bool stateChanged = false; //bool 状态是否改变
                // The signature is checked only for non-empty values. If validation fails, the
                // resource string R84051 replaces v and becomes the value stored in the cell.
                if (v != "" && f.IsSignature) //如果是签名栏 and v<>""
                {
                    if (!validSign(f)) //签名验证
                    {
                        v = mRm.GetString("R84051");
                    }
                }

                // SetV rewrites v in place to its normalised form and reports in isCalCell whether
                // the stored value changed.
                ProcOneCell_SetV_(ref v, ref isCalCell, oCell, f, CallOnOpenCase, sh, r, c,
                    createdropdown, mia, sn, fillFirstOp); //设置每个单元格的值
                // The caller's flag is taken before the decode override below, so it reflects only
                // a real change of value.
                valChged = isCalCell;
                // For decoding, the display and push steps run even when the value is unchanged.
                if (callForDecode) //如果是单据解码
                {
                    isCalCell = true;
                }

                // When the book is not visible, only the value is stored. Style, display text and
                // the push to mhResult are all skipped.
                if (thisBook.Visible == false) //如果案件没有打开,则不需要处理格式与显示值
                {
                    return;
                }
                //*****************计算格式，锁定变灰，隐藏等······

                string styleStr0 = oCell.s;
                int tdStyle = 0;
                bool needLock = false;
                // A numeric style of -3 or lower marks a fixed cell, for example -5 on merge
                // placeholders. Such a cell gets no lock or unlock handling, and its display text
                // is blanked below. A style that does not parse leaves tdStyle at 0.
                if ((string.IsNullOrEmpty(styleStr0) != true) && int.TryParse(styleStr0, out tdStyle) &&
                    tdStyle <= -3)
                {
                    needLock = true;
                }
                if (!needLock)
                {
                    // Creating a dropdown forces style 1 and records sn and mia on the cell, so
                    // that both go out with the push.
                    if (createdropdown == true && sn.Length > 0)
                    {
                        tdStyle = 1;
                        stateChanged = true;
                        oCell.sn = sn;
                        oCell.mia = mia.ToString();
                    }
                    else if (doLock == true)
                    {
                        // A lock needs a non-empty value, unless nullLock is set, and a style
                        // above -1. Example: style 0 with v "12" becomes -1. A cell already at -1
                        // or lower is left alone.
                        if ((!string.IsNullOrEmpty(v) || nullLock) && tdStyle > -1)
                        {
                            tdStyle = -1;
                            stateChanged = true;
                        }
                    }
                    else if (clearDD && doUnlock)
                    {
                        // Only a dropdown cell (style 1) is cleared. A 2D-barcode field falls back
                        // to 0, and any other field falls back to the EditStyle of its field.
                        if (tdStyle == 1)
                        {
                            if (f.StdType == CESEnum_StdType.std2dBarcode)
                            {
                                tdStyle = 0;
                            }
                            else
                            {
                                tdStyle = (int) f.EditStyle;
                            }
                            stateChanged = true;
                        }
                    }
                    else if (doUnlock && string.IsNullOrEmpty(oCell.sOld) == false)
                    {
                        // The saved style is restored, and an unparsable sOld gives 0. sOld is
                        // cleared whether or not the style differed, so a second unlock finds
                        // nothing to restore.
                        var sOld = 0;
                        int.TryParse(oCell.sOld, out sOld);
                        if (tdStyle != sOld)
                        {
                            tdStyle = sOld;
                            // Restoring style 1 turns the dropdown flag back on with the cell's
                            // own sn, so the push re-creates the dropdown on the client.
                            if (tdStyle == 1) //type=1为下拉框显示类型
                            {
                                createdropdown = true;
                                sn = oCell.sn;
                            }

                            stateChanged = true;
                        }
                        oCell.sOld = null;
                    }
                    if (stateChanged == true)
                    {
                        // The previous style is saved only when no saved style exists and the call
                        // is not an unlock. Repeated locks therefore keep the earliest style to
                        // return to.
                        if (!doUnlock && (string.IsNullOrEmpty(oCell.sOld)) && !string.IsNullOrEmpty(oCell.s))
                        {
                            //unLock时不需要，保留以前的状态
                            oCell.sOld = oCell.s;
                        }
                        oCell.s = tdStyle.ToString();
                    }
                    // An unLock on a cell locked at -1 recomputes the style from the field's
                    // StdType instead of using sOld. It also runs after the write above, so its
                    // style wins.
                    if (unLock && oCell.s == (-1).ToString())
                    {
                    tdStyle = (int) stdType2TdStyleNew(f);

                        if (string.IsNullOrEmpty(oCell.sOld) && !string.IsNullOrEmpty(oCell.s))
                        {
                            oCell.sOld = oCell.s;
                        }
                        stateChanged = true;
                        oCell.s = tdStyle.ToString();
                    }
                }
            //*****************显示格式

            string sNewV = v;
            // The display text starts from the raw value and is replaced below by the formatted
            // text whenever formatting runs.
            string sOldDisplayV = !isCalCell? oCell.v : sNewV;
            string displayV = sOldDisplayV;

            int fldId = f.fldId;
            CESEnum_BaseType enBaseType = f.BaseType;
            string srcFile = "";

            // Display text is rebuilt only while opening the case or when the value changed or was
            // forced by decoding. Otherwise oCell.txt stays as it was.
            if (CallOnOpenCase || isCalCell)
            {
                if (needLock)
                {
                    // Fixed cells get empty display text, and their oCell.v is not rewritten here.
                    displayV = "";
                }
                else
                {
                    // Empty values and link or picture values skip style formatting. Links and
                    // pictures get their own handling further down.
                    if ((sNewV != null) && sNewV.Length > 0 &&
                        !(enBaseType == CESEnum_BaseType.esBaseTypeLink ||
                          enBaseType == CESEnum_BaseType.esBaseTypePic))
                    {
                        try
                        {
                            // getValByStyle is keyed by the field id and may rewrite the value,
                            // the display text and the cell's dyns. Any exception from it is
                            // rethrown with the field name inserted into the message.
                            moFormat.getValByStyle(fldId.ToString(), ref sNewV, ref displayV, ref oCell.dyns);
                        }
                        catch (Exception ex)
                        {
                            throw new Exception(m_err.GetErrMsg(VBFuncs.GetString(mRm, "R84677",
                                                     "对字段 @ 格式化显示值时出错") + ":" + ex.Message,
                                f.FldName));
                        }
                    }

                    oCell.v = sNewV;
                    // With DontDisplayZeros on, only a numeric v that is exactly the text "0" gets
                    // a blank display. A value such as "0.00" fails the string comparison and
                    // keeps its text.
                    if (moCalculator.DontDisplayZeros)
                    {
                        if (Pubfunc.IsNumeric(v))
                        {
                            displayV = (v != "0") ? displayV : "";
                        }
                    }
                }
                oCell.txt = displayV;

                if (needLock)
                {
                    // For a fixed cell the method returns before the push, unless the login type
                    // is logPC or logESWeb.
                    if (!(m_conn.loginInfo.loginType == CESEnum_LoginType.logPC ||
                          m_conn.loginInfo.loginType == CESEnum_LoginType.logPC ||
                          m_conn.loginInfo.loginType == CESEnum_LoginType.logESWeb))
                    {
                        return;
                    }
                }
                else if (enBaseType == CESEnum_BaseType.esBaseTypePic)
                {
                    // For a picture, an empty value clears src. Otherwise ProcOneCell_pic_ works
                    // on the cell by reference, and the resulting src is what gets pushed.
                    if (sNewV != "")
                    {
                        ProcOneCell_pic_(ref oCell, sNewV, r, c);
                    }
                    else
                    {
                        oCell.src = "";
                    }
                    srcFile = oCell.src;
                }
                else if (enBaseType == CESEnum_BaseType.esBaseTypeLink) //url
                {
                    // For a link, the text set by ProcOneCell_link_ becomes the pushed display
                    // text. src is pushed even when the value is empty.
                    if (sNewV != "")
                    {
                        ProcOneCell_link_(ref oCell, sNewV, r, c);
                        displayV = oCell.txt;
                    }
                    srcFile = oCell.src;
                }
            }

            // Pushes go only into an existing result holder for a visible sheet, and only when the
            // value or the style changed.
            if (mhResult != null && !m_oXlBookData.sheets[sh].isHide)
            {
                if (isCalCell || stateChanged)
                {
                    // The style is sent only when it changed. Otherwise an empty string is passed.
                    m_oPushResult.PushCell(ref mhResult, sh, r, c, (int) enBaseType, fldId, sNewV, displayV,
                        createdropdown, (stateChanged ? tdStyle.ToString() : ""), sn, mia, srcFile, "",
                        appendUpdStack);
                    if (enBaseType == CESEnum_BaseType.esBaseTypeLink)
                    {
                        //不能用:sNewV.StartWith("http://")来判断，可能手工修改过str
                        if (!string.IsNullOrEmpty(sNewV) && sNewV.StartsWith("L"))
                        {
                            //用于下载验证的令牌，sesId改变了，令牌会变
                            var formulaCellResult = PushIn(ref mhResult, sh, r, c);
                            // The token is the MD5 of the stored link value plus the session id.
                            // It is attached to the cell's entry returned by PushIn, under the
                            // property tk.
                            Util.AppendProp(formulaCellResult, "tk", Util.Md5(sNewV + m_conn.loginInfo.sesId));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 设置每个单元格的值
        /// </summary>
        private void ProcOneCell_SetV_(ref string v, ref bool valChged, cell oCell, XlField f, bool CallOnOpenCase,
            int sh, int r, int c, bool createDropdown = false, int mia = 0, string sn = "",
            bool fillFirstOp = false)
        {
            // A merge placeholder returns at once, so v is left exactly as passed in and valChged
            // is not reset.
            if (!string.IsNullOrEmpty(oCell.mergedR) || !string.IsNullOrEmpty(oCell.mergedC))
            {
                return; //被合并的格，啥都不用做。
            }

            // A null value is normalised to "", so that it compares with the stored value as empty
            // text.
            if (v == null)
            {
                v = "";
            }

            valChged = false;
            // While opening a new or renamed case, an empty incoming value keeps the value already
            // in the cell. It is flagged as changed, so formulas and the push still see it.
            if (CallOnOpenCase && thisBookIsNewOrTransWi_() && v == "" && !string.IsNullOrEmpty(oCell.v))
            {
                //服务端合稿生成最后一条minSql语句时，缺少现在的值 
                v = oCell.v;
                valChged = true;
            }
            else if (v != oCell.v)
            {
                valChged = true;
            }

            // When fillFirstOp is set outside opening, an empty dropdown cell takes a non-empty
            // value from case_dd_v for this case kk and this sn. The query's "limit 1" returns at
            // most one such value.
            if (!CallOnOpenCase && fillFirstOp && createDropdown && string.IsNullOrEmpty(v))
            {
                CLDBCommon.cESParams p;
                p = new cESParams();
                string strSql = "";

                strSql = "select v ";
                strSql += " from case_dd_v ";
                // EscapeSqlText doubles single quotes in kk and sn before they are spliced into
                // the SQL text.
                strSql += " where kk='" + EscapeSqlText(thisBook.kk) + "' and cboName='" + EscapeSqlText(sn) +
                          "' and v<>'' and v is not null limit 1";

                // The query runs on the local database, and the using block disposes the record
                // set once the first row has been read.
                var rs = m_oLocalDba.ExecQuery(strSql, p);

                using (rs)
                {
                    if (!rs.eof)
                    {
                        v = rs.get_fields(0).ToString();
                        valChged = true;
                    }
                }
            }

            // For a dropdown with mia 0, a non-empty value that has no matching row in case_dd_v
            // for this sn is cleared. Example: v "A3" with a count of 0 becomes "" and is flagged
            // as changed.
            if (createDropdown && mia == 0)
            {
                //一些特殊情况的下拉值,比如：换名案件里的连续模开始编号==0,要求新增加的下拉名称不存在的情况下,默认绑定第0个下拉
                if (!string.IsNullOrEmpty(v))
                {
                    CLDBCommon.cESParams p;
                    p = new cESParams();
                    string strSql = "";

                    strSql = "select count(1) ";
                    strSql += " from case_dd_v ";
                    strSql += " where kk='" + EscapeSqlText(thisBook.kk) + "' and cboName='" + EscapeSqlText(sn) +
                              "' and v='" + EscapeSqlText(v) + "'";


                    var rs = m_oLocalDba.ExecQuery(strSql, p);

                    using (rs)
                    {
                        if (rs.eof == false)
                        {
                            if (rs.get_fieldsInt(0) == 0)
                            {
                                v = "";
                                valChged = true;
                            }
                        }
                    }
                }
            }

            // A changed value gathers its dependent formula cells into m_hFormulaCells, with the
            // sheet passed as 1-based (sh + 1). While opening, this happens only when
            // calAllFormulas_() is true.
            if (valChged)
            {
                if (!CallOnOpenCase || calAllFormulas_())
                {
                    moCalculator.getNeedCalCellsByParam(sh + 1, r, c, m_hAllFormula, ref m_hFormulaCells);
                }
            }
            //*****************值格式化//
            string sNewV = v;
            CESEnum_BaseType enBaseType = f.BaseType;
            // Only non-empty values that are neither links nor pictures are normalised by type.
            if (!string.IsNullOrEmpty(sNewV) && enBaseType != CESEnum_BaseType.esBaseTypeLink &&
                enBaseType != CESEnum_BaseType.esBaseTypePic)
            {
                if (enBaseType == CESEnum_BaseType.esBaseTypeDate)
                {
                    //处理 mysql 插入 datetime格式为2014-01-01 00:00:00时报错
                    if (sNewV.IndexOf("00:00:00", StringComparison.Ordinal) != -1)
                    {
                        sNewV = sNewV.Replace("00:00:00", "");
                    }
                    if (sNewV.IndexOf(" 0:00:00", StringComparison.Ordinal) != -1)
                    {
                        sNewV = sNewV.Replace(" 0:00:00", "");
                    }
                    //处理h:m:s格式,减去查询时的格式化
                    if (f.SpecialBaseType == 32)
                    {
                        DateTime temp;
                        if (DateTime.TryParse(sNewV, out temp))
                        {
                            sNewV = temp.ToLongTimeString();
                        }
                    }
                    //处理d格式,减去查询时的格式化
                    if (f.SpecialBaseType == 31)
                    {
                        DateTime temp;
                        if (DateTime.TryParse(sNewV, out temp))
                        {
                            sNewV = temp.ToShortDateString();
                        }
                    }
                }
                if (enBaseType == CESEnum_BaseType.esBaseTypeDate)
                {
                    //日期,必须放上面
                    double iTest = 0;
                    // A purely numeric date is read as an OLE Automation date; for example 41640
                    // becomes 2014-01-01. This check runs after the time-stripping above. Values
                    // outside the OA range are left as they are.
                    if (double.TryParse(sNewV, out iTest))
                    {
                        try
                        {
                            DateTime dt = DateTime.FromOADate(iTest);
                            // The converted date is written with the current culture's default
                            // format, which includes the time part.
                            sNewV = dt.ToString();
                        }
                        catch (ArgumentException)
                        {
                        }
                    }

                }
                else if (enBaseType == CESEnum_BaseType.esBaseTypeNum)
                {
                    // Numbers are reparsed and written back in double's default form with the
                    // current culture, so "1.50" becomes "1.5" and "007" becomes "7".
                    double dTest = 0;
                    if (double.TryParse(sNewV, out dTest))
                    {
                        sNewV = dTest.ToString();
                    }
                }
            }
            // The change flag is recomputed against the normalised value, so "1.50" over a stored
            // "1.5" reports no change. Dependent formulas were already queued above from the raw
            // comparison.
            if (oCell.v == sNewV)
            {
                valChged = false;
            }
            // The cell and the caller's v both end up holding the normalised value.
            oCell.v = sNewV;
            v = sNewV;
        }

        private static string EscapeSqlText(string s)
        {
            // Only single quotes are doubled, for example O'Neil becomes O''Neil. A null input
            // passes through as null.
            return s == null ? null : s.Replace("'", "''");
        }

        /// <summary>
        ///     是否是新建或换名且还未转入客户字段信息、客户签收信息还未转入
        /// </summary>
        /// <returns></returns>
        private bool thisBookIsNewOrTransWi_()
        {
            // The non-short-circuit | and & evaluate every operand. The result is true for a new
            // book, or when WiId is non-empty, isFirst is non-zero and IsNewWi is true.
            return (thisBook.IsNew | (thisBook.WiId != "" & thisBook.isFirst != 0 & thisBook.IsNewWi));
        }

        #endregion

        #region "ProcCellInTab区域"

        //处理一个表中的各个风格

        /// <summary>
        /// 处理一个表中的各个风格
        /// </summary>
        /// <param name="hFldsCss"></param>
        private void ProcCellInTab_(Dictionary<int, string> hFldsCss)
        {
            // r is declared once and shared by the row loops of several cases below.
            int r;

            // Each "t" element is one table. Its sh attribute is 1-based, and its s attribute
            // picks the layout style used in the switch.
            foreach (XmlElement FNode in moTsNode.GetElementsByTagName("t"))
            {
                //class="t"
                int sh = Convert.ToInt32(FNode.GetAttribute("sh")) - 1; //下标从0开始
                var style = (CESEnum_TabStyle) Convert.ToInt32(FNode.GetAttribute("s"));
                var extendDir = FNode.GetAttribute("ev"); //垂直抽取方向
                var extendTo = FNode.GetAttribute("eh"); //水平抽取方向
                // Joins the two directions into the two-character code passed to
                // ProcCellInTab_setAtt_, for example ev "1" and eh "0" give "10". "00" means no
                // expansion is recorded.
                var expandDir = extendDir + extendTo; //抽取方向
                //******设置各字段格式*******
                foreach (XmlElement oFNode in FNode.ChildNodes)
                {
                    // Each child element is one field area, covering rows r1..r2 and columns
                    // c1..c2 (1-based and inclusive). hm is used only by cross tables.
                    int r1 = Convert.ToInt32(oFNode.GetAttribute("r1")),
                        c1 = Convert.ToInt32(oFNode.GetAttribute("c1")),
                        r2 = Convert.ToInt32(oFNode.GetAttribute("r2")),
                        c2 = Convert.ToInt32(oFNode.GetAttribute("c2")),
                        hm = Convert.ToInt32(oFNode.GetAttribute("hm"));
                    // The default is cantEdit for a read-only book and textbox otherwise. It is
                    // written back to the node when the node has no s.
                    editStyle tdStyle = thisBook.IsReadOnly
                        ? editStyle.cantEdit
                        : editStyle.textbox;

                    // An explicit s on a read-only book is downgraded to cantEdit only when it is
                    // non-negative. Negative styles such as -1 are kept.
                    if ((oFNode.Attributes.GetNamedItem("s") != null) && oFNode.GetAttribute("s") != "")
                    {
                        tdStyle = (editStyle) Convert.ToInt32(oFNode.GetAttribute("s"));
                        if (thisBook.IsReadOnly & (int) tdStyle > -1)
                        {
                            tdStyle = editStyle.cantEdit;
                            Util.SetAttribute(oFNode, "s", (int) tdStyle);
                        }
                    }
                    else
                    {
                        Util.SetAttribute(oFNode, "s", (int) tdStyle);
                    }
                    switch (style)
                    {
                        // A byCol area becomes one cell with no expansion code. It is merged over
                        // the whole range when that range spans more than one cell.
                        case CESEnum_TabStyle.byCol:
                            if (r2 > r1 || c2 > c1)
                            {
                                ProcCellInTab_setAtt_(sh, r1, c1, oFNode, "00", "");
                                setMergeCell(sh, r1, c1, r2, c2);
                            }
                            else
                            {
                                //只有一个cell 时,带有"<"展开符
                                ProcCellInTab_setAtt_(sh, r1, c1, oFNode, "00", "");
                            }
                            break;

                            bool hasMerge = c2 > c1;
                            for (r = r1; r <= r2; r++)
                            {
                                ProcCellInTab_setAtt_(sh, r, c1, oFNode, expandDir, "", r == r1);
                                if (hasMerge)
                                {
                                    setMergeCell(sh, r, c1, r, c2);
                                }
                            }
                            break;
                        // A byRow area gets one cell per column along row r1, each merged down to
                        // r2. Only the first column gets firstRow, which controls fp.
                        case CESEnum_TabStyle.byRow:
                            hasMerge = r2 > r1;
                            for (int c = c1; c <= c2; c++)
                            {
                                ProcCellInTab_setAtt_(sh, r1, c, oFNode, expandDir, "", c == c1);
                                if (hasMerge)
                                {
                                    setMergeCell(sh, r1, c, r2, c);
                                }
                            }
                            break;
                        case CESEnum_TabStyle.cross:
                            switch (hm)
                            {
                                // hm 0 sets up every cell of the area on its own with the full
                                // direction, and no merge is made. Only the top-left cell counts
                                // as the first row.
                                case 0:
                                    hasMerge = false; //两向横栏条时，不需要合并。
                                    expandDir = extendDir + extendTo;
                                    for (r = r1; r <= r2; r++)
                                    {
                                        for (int c = c1; c <= c2; c++)
                                        {
                                            ProcCellInTab_setAtt_(sh, r, c, oFNode, expandDir, "",
                                                r == r1 && c == c1);
                                        }
                                    }
                                    break;
                                // hm 1 works row by row and merges each row across the columns.
                                // The horizontal part of the direction is replaced by "0".
                                case 1: //**两向栏条时，向下
                                    hasMerge = c2 > c1;
                                    expandDir = extendDir + "0";
                                    for (r = r1; r <= r2; r++)
                                    {
                                        ProcCellInTab_setAtt_(sh, r, c1, oFNode, expandDir, "", r == r1);
                                        if (hasMerge)
                                        {
                                            setMergeCell(sh, r, c1, r, c2);
                                        }
                                    }
                                    break;
                                // hm 2 works column by column and merges each column down the
                                // rows. The vertical part of the direction is replaced by "0".
                                case 2: //两向横栏条时，向右
                                    hasMerge = r2 > r1;
                                    expandDir = "0" + extendTo;
                                    for (int c = c1; c <= c2; c++)
                                    {
                                        ProcCellInTab_setAtt_(sh, r1, c, oFNode, expandDir, "", c == c1);
                                        if (hasMerge)
                                        {
                                            setMergeCell(sh, r1, c, r2, c);
                                        }
                                    }
                                    break;
                            }
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// r and c are 1-based. firstRow decides only whether the node's fp attribute is copied
        /// onto this cell.
        /// </summary>
        private void ProcCellInTab_setAtt_(int sh, int r, int c, XmlElement FNode, string expandRC = "00",
            string cssName = "", bool firstRow = true)
        {
            // The 1-based position is turned into list indexes, so r and c must lie inside the
            // sheet's grid.
            cell oCell = m_oXlBookData.cells[sh][r - 1][c - 1]; //list中的下标从0开始
            string iStr = FNode.GetAttribute("i"); //i
            // The cell's css is overwritten only when the node has a non-empty xl attribute.
            string xlCss = FNode.GetAttribute("xl");
            if (!string.IsNullOrEmpty(xlCss))
            {
                oCell.css = xlCss;
            }

            Enum_baseType enBaseType = Enum_baseType.esTypeNone;
            // The field is looked up by the node's i attribute, which must parse as an integer.
            XlField rtFld = m_oTabs.GetFld(Convert.ToInt32(iStr));

            //'设cell的属性·······
            oCell.ts = ((int) rtFld.Parent.Style).ToString(); //21
            enBaseType = (Enum_baseType)rtFld.BaseType; //2
            oCell.bt = ((int) enBaseType).ToString();
            oCell.sbt = rtFld.SpecialBaseType.ToString(); //0
            // fpb is "1" only when the field has at least one property binding. Otherwise it is
            // null.
            oCell.fpb = rtFld.PropBinds != null && rtFld.PropBinds.Count > 0 ? "1" : null;

            if (enBaseType == Enum_baseType.esTypeString)
            {
                if (string.IsNullOrEmpty(FNode.GetAttribute("ignoreChar")) == false)
                {
                    //字符类型，包含其他一些类型
                    oCell.igc = FNode.GetAttribute("ignoreChar"); //ignoreChar
                }
            }
            // Only the first cell of an expanding area keeps fp. Every other cell gets an empty
            // string.
            if (FNode.HasAttribute("fp") && firstRow)
            {
                oCell.fp = FNode.GetAttribute("fp"); //"1";
            }
            else
            {
                oCell.fp = "";
            }
            oCell.ddm = rtFld.DropdownMode ? "1" : null;
            // Only one override of bt applies, in this order: URL fields, then fingerprint input,
            // then 2D barcode.
            if (rtFld.isUrl) //2012-8-10,15:38:17
            {
                oCell.bt = ((int) Enum_baseType.esTypeLink).ToString();
            }
            else if (rtFld.InputFingerPrint) //2014-12-17 16:22:26
            {
                oCell.bt = ((int) Enum_baseType.esTypeFp).ToString();
            }
            else if (rtFld.Is2dBarcode) //2013-5-24,16:22:17
            {
                ESStd2dBarCode tmp2dBC = new ESStd2dBarCode();
                ESStd2dBarCodeRepo repoStd2dBC = new ESStd2dBarCodeRepo();
                // A separate repository is connected with the local database key just to load the
                // barcode standard by StdId. A null result throws that repository's error.
                repoStd2dBC.Connect(m_conn, "", Util.localDbKey(m_conn));
                tmp2dBC = repoStd2dBC.GetOne(rtFld.StdId);
                if (tmp2dBC == null)
                    base.ThrowError(repoStd2dBC.ErrInfo);
                oCell.fld2dBarCodeType = ((int) tmp2dBC.CodeType).ToString();
                // Every 2D-barcode standard of the field is checked. The encode use sets
                // barcodeMia to "1" or "0", and if several standards match, the last one wins.
                foreach (ESRtFldStd bcStd in rtFld.m_oFldStdList)
                {
                    //查询这种设置遍历判断二维码的编辑方式(0:无判断, 1:加密打印模式, 2:录入编辑模式
                    if (bcStd.StdType == CESEnum_StdType.std2dBarcode)
                    {
                        if (bcStd.UseTypeOf2dBarcode == CesEnum_UseTypeOf2dBarcode.kUseTypeIsEncode)
                        {
                            enBaseType = Enum_baseType.esType2dBarcode;
                            oCell.barcodeMia = bcStd.BarcodeMia ? "1" : "0";
                        }
                        else if (bcStd.UseTypeOf2dBarcode == CesEnum_UseTypeOf2dBarcode.kUseTypeIsDecode)
                        {
                            enBaseType = Enum_baseType.esTypeEncode;
                        }
                    }
                }
            }
            // A cell is marked as a link when its field id appears in the comma-separated list
            // LinkFlds.
            if ((thisBook.LinkFlds != "") && Util.ItemExists(thisBook.LinkFlds, iStr, ","))
            {
                oCell.link = iStr;
            }

            //******************
            //**处理各种风格**
            editStyle editStyle = editStyle.cantEdit;
            // A fixed style of -3 or lower already on the cell, such as a merge placeholder's -5,
            // is kept. Otherwise the node's s is used, and any non-negative value is replaced by
            // the mapping from the field's StdType.
            if (!string.IsNullOrWhiteSpace(oCell.s) && Convert.ToInt32(oCell.s) <= -3)
            {
                editStyle = (editStyle) Convert.ToInt32(oCell.s);
            }
            else
            {
                editStyle = (editStyle) Convert.ToInt32(FNode.GetAttribute("s"));
                if ((int) editStyle > -1)
                {
                    editStyle = stdType2TdStyleNew(rtFld);
                }
                oCell.s = ((int) editStyle).ToString(); //s
            }
            oCell.fid = iStr;
            // autos is "1" when the format object reports autos for this field id, and "0"
            // otherwise.
            oCell.autos = moFormat.HasAutos(iStr) ? "1" : "0";
            if (FNode.Attributes.GetNamedItem("multi") != null && FNode.GetAttribute("multi") != "")
            {
                oCell.multi = FNode.GetAttribute("multi");
            }
            if (FNode.Attributes.GetNamedItem("st") != null && FNode.GetAttribute("st") != "")
            {
                //拆分计算顺序
                oCell.st = FNode.GetAttribute("st");
            }
            // For styles of -1 and below, the expansion code, sn and mia set after this point are
            // not written.
            if ((int) editStyle <= -1)
            {
                //--如果是<-1,表示不可编辑
                return;
            }
            // The expansion code is stored only for expanding areas. Cells outside them keep
            // whatever e they already had.
            if (expandRC != "00")
            {
                oCell.e = expandRC;
            }
            if (FNode.Attributes.GetNamedItem("sn") != null && FNode.GetAttribute("sn") != "")
            {
                // The node's sn value itself is not used; its presence alone triggers sn as
                // StdId_SpecialBaseType. Tree and list styles then overwrite sn with StdId,i.
                oCell.sn = rtFld.StdId + "_" + rtFld.SpecialBaseType;
            }
            if (editStyle == editStyle.dropdown || editStyle == editStyle.tree || editStyle == editStyle.list)
            {
                // mia is copied only when it is exactly "1", and only for dropdown, tree and list
                // styles.
                if (FNode.Attributes.GetNamedItem("mia") != null && FNode.GetAttribute("mia") == "1")
                {
                    oCell.mia = FNode.GetAttribute("mia");
                }
            }
            if (editStyle == editStyle.tree || editStyle == editStyle.list)
            {
                //两级关联
                oCell.sn = rtFld.StdId + "," + iStr;
            }
        }

        /// <summary>
        /// 数据类型转换
        /// </summary>
        /// <param name="f"></param>
        /// <returns></returns>
        internal editStyle stdType2TdStyleNew(XlField f)
        {
            //editStyle结构只用保留：-0, -1 即可
            editStyle tdStyle = editStyle.textbox;
            // Maps StdType to an edit style: 2D barcode gives dropdown, OCR gives tree, dynamic
            // gives dynamic, info collection, signature and form control get their own styles, and
            // every other type stays textbox.
            switch (f.StdType)
            {
                case CESEnum_StdType.std2dBarcode:
                    tdStyle = editStyle.dropdown;
                    break;
                case CESEnum_StdType.stdOCR:
                    tdStyle = editStyle.tree;
                    break;
                    tdStyle = editStyle.list;
                    break;
                case CESEnum_StdType.stdDynamic:
                    tdStyle = editStyle.@dynamic;
                    break;
                case CESEnum_StdType.unknown:
                    break;
                    tdStyle = editStyle.k2dBarcodeUseTypeDecode; //2013-7-23 19:19:39 
                    if (f.m_oFldStdList != null)
                    {
                        if (f.m_oFldStdList.Item(0).UseTypeOf2dBarcode == CesEnum_UseTypeOf2dBarcode.kUseTypeIsDecode)
                        {
                            tdStyle = editStyle.k2dBarcodeUseTypeEncode; //2013-7-23 19:19:39 
                        }
                    }
                    break;
                case CESEnum_StdType.stdInfoCollection:
                    tdStyle = editStyle.infoCollection;
                    break;
                case CESEnum_StdType.stdSignature: //签名栏 
                    tdStyle = editStyle.sign; //签名栏
                    break;
                    break;
                case CESEnum_StdType.stdFormControl: //增强控件
                    tdStyle = editStyle.formControl;
                    //增强控件，编辑按钮
                    break;
                default:
                    if (f.StdType > CESEnum_StdType.unknown)
                    {
                        tdStyle = editStyle.textbox; //扩展标识全部都设成1,用于最后返回用。
                    }
                    break;
            }
            return tdStyle;
        }

        #endregion

        /// <summary>
        /// Copies stored values, display text, css and merges from moCsRoot onto the grid. Nothing
        /// happens when moCsRoot is null.
        /// </summary>
        private void ProcCellInCs_()
        {
            if (moCsRoot == null)
            {
                return;
            }
            XmlElement eValue;
            int sh, r, c, r2, c2;
            string val, txt, css;
            cell thisCell;

            foreach (XmlElement sheetNode in moCsRoot.ChildNodes)
            {
                // The sheet's i attribute is 1-based. A missing or unparsable value gives 0, and
                // so index -1.
                Int32.TryParse(sheetNode.GetAttribute("i"), out sh);
                sh = sh - 1;

                foreach (XmlElement oNode in sheetNode.ChildNodes)
                {
                    val = "";
                    // r1 and c1 are 1-based positions and must lie inside the sheet's grid for the
                    // lookups below.
                    Int32.TryParse(oNode.GetAttribute("r1"), out r);
                    Int32.TryParse(oNode.GetAttribute("c1"), out c);
 
                        List<List<cell>> rowsList = m_oXlBookData.cells[sh];
                        List<cell>   colsList = rowsList[r-1];
                        thisCell = colsList[c-1];
                    // The val child holds the raw value in v and the display text as inner text.
                    // Empty inner text falls back to the raw value.
                    eValue = (XmlElement) oNode.SelectSingleNode("val");
                    if (eValue != null)
                    {
                        val = eValue.GetAttribute("v");
                        thisCell.v = val;
                        txt = eValue.InnerText;
                        if (txt == "")
                        {
                            txt = val;
                        }
                        // The same zero rule as in ProcOneCell_ applies: only a numeric value
                        // equal to "0" gets blank text.
                        if (moCalculator.DontDisplayZeros)
                        {
                            if (Pubfunc.IsNumeric(val))
                            {
                                txt = (val != "0") ? txt : "";
                            }
                        }
                        thisCell.txt = txt;
                    }
                    css = oNode.GetAttribute("xl");
                    if (css.Length > 0)
                    {
                        thisCell.css = css;
                    }
                    //搜寻合并单元格
                    if (oNode.HasAttribute("r2"))
                    {
                        Int32.TryParse(oNode.GetAttribute("r2"), out r2);
                    }
                    else
                    {
                        r2 = r;
                    }
                    if (oNode.HasAttribute("c2"))
                    {
                        Int32.TryParse(oNode.GetAttribute("c2"), out c2);
                    }
                    else
                    {
                        c2 = c;
                    }
                    if (r2 > r || c2 > c)
                    {
                        //r2>r1|c2>c1，说明是合并单元格
                        setMergeCell(sh, r, c, r2, c2);
                    }
                }
            }
        }

        /// <summary>
        /// Merges the inclusive 1-based rectangle from (r1, c1) to (r2, c2). The top-left cell
        /// keeps the value, and every other cell becomes a style -5 placeholder.
        /// </summary>
        private void setMergeCell(int sheetNo, int r1, int c1, int r2, int c2)
        {
            int r, i, c, j;
          
            List<List<cell>> rows = m_oXlBookData.cells[sheetNo];
         
            cell thisCell = Util.GetCell(rows, r1, c1);
            // A top-left cell with style -4 is left unmerged, so no spans or placeholders are set.
            if (!string.IsNullOrEmpty(thisCell.s) && thisCell.s == (-4).ToString())
            {
                //折叠格加合并单元格处理
                return;
            }
            // Spans are inclusive counts, for example r1 3 and r2 5 give rowSpan "3". A dimension
            // that does not grow keeps its previous span value.
            if (r2 > r1)
            {
                thisCell.rowSpan = (r2 - r1 + 1).ToString();
            }
            if (c2 > c1)
            {
                thisCell.colSpan = (c2 - c1 + 1).ToString();
            }
            // When a result holder exists, the top-left cell is pushed once with its spans, value,
            // text and css.
            if (mhResult != null)
            {
                //有upd块的时候，压缩格式
                PushMerge(ref mhResult, sheetNo, r1, c1, thisCell.v, thisCell.txt, "", r2 - r1 + 1, c2 - c1 + 1,
                    thisCell.css, "", "");
            }

            for (r = 0; r <= (r2 - r1); r++)
            {
                i = r1 + r;
                // Stops when the merge would run past the last row; i is 1-based, so the last row
                // itself is still covered.
                if (i > rows.Count)
                {
                    return;
                }
                List<cell> cols = rows[i - 1];
                for (j = 0; j <= (c2 - c1); j++)
                {
                    if ((r == 0) && (j == 0))
                    {
                        continue;
                    }
                    //原单元格，无需设置

                    c = c1 + j;
                    // Columns past the end of a row end only that row. Later rows are still
                    // processed.
                    if (c > cols.Count)
                    {
                        break;
                    }
                    cell cCell = Util.GetCell(rows, i, c);
                    // Each covered cell loses its value, text and spans. mergedR and mergedC
                    // record its offset from the top-left, for example two rows down and one
                    // column right gives "2" and "1", and a zero offset is left unset.
                    cCell.s = (-5).ToString(); //<-4为tree的父节点,小于0的不能进行锁定/解锁操作
                    cCell.v = null;
                    cCell.txt = null;
                    cCell.rowSpan = null;
                    cCell.colSpan = null;
                    if (r > 0)
                    {
                        cCell.mergedR = r.ToString();
                    }
                    if (j > 0)
                    {
                        cCell.mergedC = j.ToString();
                    }
                    if ((mhResult != null) && ((r > 0) || (j > 0)))
                    {
                        //有upd块的时候，压缩格式
                        PushMerge(ref mhResult, sheetNo, i, c, "", "", (-5).ToString(), 0, 0, "", cCell.mergedR,
                            cCell.mergedC);
                    }
                }
            }
        }

        /// <summary>
        /// Converts points to pixels at 96 px per 72 pt, for example 12 pt gives 16 px.
        /// </summary>
        private double Pt2Px(double v)
        {
            //72pt=1inches = 96px
            return v / 72 * 96;
        }

        //展开、收拢行、列   FNode是表元素

        /// <summary>
        ///     增/删行
        /// </summary>
        /// <param name="type"></param>
        /// <param name="val">需要增/删行的数量</param>
        /// <param name="sh">第几张</param>
        /// <param name="r">相对行需要增加/减少的基准行,是实际的行-1。增加两行的时候需要在此行的下面增加两行。</param>
        /// <param name="c"></param>
        /// <param name="atFstRowBottom"></param>
        public void ExpandRowCol(string type, int val, int sh, int r, int c, bool atFstRowBottom = true)
        {
            // Only "delrow" and "addrow" select rows. Any other type string is treated as a column
            // operation, and i becomes the 1-based position along that axis.
            string a = (type == "delrow" || type == "addrow") ? "r" : "c";
            int i = (a == "r") ? r : c;
            i = i + 1;
            if (type == "delrow" || type == "delcol")
            {
                // Deletions go straight to DelRC with the 1-based position and skip the table
                // lookup.
                DelRC(a, val, i, 0, sh, r, c, false);
                return;
            }
            // The XPath finds the field area that contains the 1-based position on this sheet. Its
            // parent table node is then passed to ExpandForm, so the position is expected to fall
            // inside some area.
            var strSql = String.Format("t/f[@sh='{0}' and @r1<={1} and  {1}<=@r2 and @c1<={2} and {2}<=@c2]", sh + 1,
                r + 1, c + 1);
            XmlNode oNode = moTsNode.SelectSingleNode(strSql);
            XmlElement FNode = oNode.ParentNode as XmlElement;
            //oNode expandRc按下的cell所属的数据表

            int tn = Util.GetAttributeInt(oNode, a + "1", 0);
            int dn = Util.GetAttributeInt(oNode, a + "2", 0);

            // Example: for an area on rows 3..6, r 3 gives i 4, which lies strictly inside, so i
            // becomes 3. An i equal to tn or dn is left unchanged.
            if (i > tn && i < dn)
            {
                //展在表中间时，操作行应居最底
                i = i - 1;

            }
            ExpandForm(a, val, i, FNode, true, false, atFstRowBottom);
        }

        /// <summary>
        /// 判断是否执行插入、删除行或列的操作
        /// </summary>
        /// <param name="sh">第几张表</param>
        /// <param name="insertAt">插入或删除行，还是列</param>
        /// <param name="baseRC">基准行</param>
        /// <param name="delNum">需要插入或删除的行数量</param>
        /// <param name="errMsg"></param>
        /// <returns></returns>
        public bool CanDelRC(int sh, string insertAt, int baseRC, int delNum, ref string errMsg)
        {
            // The range is inclusive, for example baseRC 5 and delNum 3 check rows 5..7. A delNum
            // of 0 gives r2 = r1 - 1, so only the end tests can match.
            int r1 = baseRC;
            int r2 = baseRC + delNum - 1;

            // A table matches when either end of the range falls in its span or when it lies
            // wholly between r1 and r2. Style 3 is checked for row deletion and 2
            // for columns.
            string strSql =
                "t[@sh={0} and @s={1} and ((@{2}1<={3} and {3}<=@{2}2) or (@{2}1<={4} and {4}<=@{2}2) or ({3}<=@{2}1 and @{2}2<={4})) ]";
            // With insertAt "r", sh 0 and rows 5..7, the filter reads t[@sh=1 and @s=3 and
            // ((@r1<=5 and 5<=@r2) or ...)].
            strSql = string.Format(strSql, sh + 1, (insertAt == "r") ? 3 : 2, insertAt, r1, r2);

            XmlNode oNode = moTsNode.SelectSingleNode(strSql);
            if (oNode != null)
            {
            // The first matching table's n attribute is put into the chosen message at @, and
            // false tells the caller to stop.
            string strErr = (insertAt != "r")
                    ? VBFuncs.GetString(mRm, "R84303", "删除范围中包含了按行循环的数据表 @ 的字段,不能删除")
                    : VBFuncs.GetString(mRm, "R84302", "删除范围中包含了按列循环的数据表 @ 的字段,不能删除。");
                errMsg = m_err.GetErrMsg(strErr, Util.GetAttribute(oNode, "n"));
                return false;
            }
            return true;
        }
    }
}
