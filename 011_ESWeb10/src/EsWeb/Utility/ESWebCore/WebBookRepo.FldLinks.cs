/*
 * Builds link addresses between tables and writes scanned input into the book's local tables.
 * GetVal reads a field's value at a cell. GetFldLinkUrl and GetFldLinkParam use it to replace
 * {fieldId} placeholders in a link address and to turn "name=fieldId" entries into LinkPara
 * values, which GetFldLinkTransPara and GetFldLinkParamArr then reshape. SplitBarcodeText,
 * SetIdCardInfo and SetOCRInfo each split one input across the fields bound to a source field and
 * write rows through localDba, keyed by kk and the row or column place. After that they refresh
 * the bound fields, recalculate formulas when needed and apply the "first" rules. SetSignContent
 * records a signature for a field and flags its sign record as changed.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Xml;


using EsWeb.Utility;

using EsWeb.Models;
using System.Data;


namespace EsWeb.Utility.ESWebCore {
    public partial class WebBookRepo : ESBaseObj {

        /// <summary>
        /// 获取表间关联的地址
        /// </summary>
        /// <param name="rtLink"></param>
        /// <param name="r"></param>
        /// <param name="c"></param>
        /// <returns></returns>
        internal string GetFldLinkUrl(ESRtFldLink rtLink, int r, int c) {
            // Local reference to the runtime tables, used by the field lookups in the loop below.
            ESRtTables rtTables = this.rtTables;

            string url = rtLink.LinkToUrl;
            // Each {n} placeholder made of digits is replaced by the value of field n at r,c. For
            // example "host/page?id={12}", with field 12 holding "A7", becomes "host/page?id=A7".
            // A placeholder whose id matches no field stays in the address as written.
            foreach (Match k in Regex.Matches(url, @"\{(?<fid>\d+)\}")) {
                int fid = int.Parse(k.Result("${fid}"));
                // The table is the first one whose fields contain the id; the field itself is then
                // found again inside that table.
                ESRtTable tab = rtTables.FirstOrDefault(p => p.Fields.FirstOrDefault(q => q.Id == fid) != null);
                if (tab != null) {
                    ESRtField field = tab.Fields.FirstOrDefault(p => p.Id == fid);
                    if (field != null) {
                        // The value goes into the address as read, without the Util.SafeUrl step
                        // that the query parameters get below.
                        string val = GetVal(field, tab.Style, r, c);
                        url = url.Replace("{" + fid + "}", val);
                    }
                }
            }
            if (!url.ToLower().StartsWith("http") && !url.ToLower().StartsWith("ftp") && !url.ToLower().StartsWith("file")) {
                url = "http://" + url;
            }

            // Parameters are read at the same r,c as the placeholders. No parameters, or a single
            // one with an empty name, returns the address without a query.
            var thisParams = GetFldLinkParam(rtLink, r, c);
            //没有传参数
            if (thisParams.Count == 0 || thisParams.Count == 1 && thisParams[0].fld == "") return url;

            // A ? is added only when the address has none, so an existing query is extended rather
            // than started again.
            if (url.IndexOf("?") < 0) {
                url = url + "?";
            }
            // Names are joined as given and only values pass through Util.SafeUrl; two parameters
            // a=x and b=y give "a=x&b=y".
            string bigPara = string.Join("&", thisParams.Select(k => k.fld + "=" + Util.SafeUrl(k.val)));

            if (url.EndsWith("&") || url.EndsWith("?")) {
                return url + bigPara;
            } else {
                return url + "&" + bigPara;
            }
        }


        /// <summary>
        /// 分解fld=id,fld=id的参数
        /// </summary>
        /// <param name="linkParams"></param>
        /// <returns></returns>
        internal Dictionary<string, ArrayList> GetFldLinkTransPara(List<LinkPara> linkParams) {
            // Groups the values of parameters with fill 1 under their names, and parameters with
            // any other fill are dropped. A repeated name appends to the same list in order. For
            // example a with value 1 (fill 1), a with 2 (fill 1) and b with 3 (fill 0) give {a:
            // [1, 2]}. Empty input gives an empty dictionary.
            var oRet = new Dictionary<string, ArrayList>();
            foreach (var lp in linkParams) {
                if (lp.fill == 1) {
                    if (oRet.ContainsKey(lp.fld)) {
                        oRet[lp.fld].Add(lp.val);
                    } else {
                        var oAl = new ArrayList();
                        oAl.Add(lp.val);
                        oRet.Add(lp.fld, oAl);
                    }
                }
            }
            return oRet;
        }

        /// <summary>
        /// Lays the parameters out by column: column i is parameter i, and rows 0 to 4 hold its
        /// name, base type, value, cond and fill.
        /// </summary>
        internal object[,] GetFldLinkParamArr(List<LinkPara> linkParams) {
            object[,] linkParamArr = new object[6, linkParams.Count];
            for (int i = 0; i < linkParams.Count; ++i) {
                linkParamArr[0, i] = linkParams[i].fld;
                linkParamArr[1, i] = linkParams[i].bt;
                linkParamArr[2, i] = linkParams[i].val;
                linkParamArr[3, i] = linkParams[i].cond;
                linkParamArr[4, i] = linkParams[i].fill;
            }
            return linkParamArr;
        }


        /// <summary>
        /// 分解fld=id,fld=id的参数
        /// </summary>
        /// <param name="rtLink"></param>
        /// <returns></returns>
        internal List<LinkPara> GetFldLinkParam(ESRtFldLink rtLink, int r, int c) {
            ESRtTables rtTables = this.rtTables;

            List<LinkPara> oRet = new List<LinkPara>();
            var thisparas = rtLink.LinkPara;
            // LinkPara is a comma-separated list of "name=fieldId" entries. Each entry may carry
            // ":cond:fill". Once a cond part is present, a fill part must follow it, and both must
            // be integers. A link without parameters has none.
            if (string.IsNullOrEmpty(thisparas)) return oRet;
            // Example: "id=12,name=15:0:1" gives id bound to field 12 with the mode defaults
            // below, and name bound to field 15 with cond 0 and fill 1.
            string[] aKvBindString = thisparas.Split(',');
            foreach (string kvstring in aKvBindString) {
                string[] kvs = kvstring.Split(':');
                string[] kv = kvs[0].Split('=');
                // int.Parse throws on an id that is not an integer. An id that matches no table
                // field drops the entry without an error.
                int fid = int.Parse(kv[1]);
                var tab = rtTables.FirstOrDefault(p => p.Fields.FirstOrDefault(q => q.Id == fid) != null);
                if (tab != null) {
                    var field = tab.Fields.FirstOrDefault(p => p.Id == fid);
                    if (field != null) {
                        // The value is read through GetVal, so the table's style decides which
                        // coordinates are used.
                        var param = new LinkPara { fld = kv[0], bt = field.BaseType, val = GetVal(field, tab.Style, r, c) };
                        if (kvs.Length >= 2) {
                            param.cond = int.Parse(kvs[1]);
                            param.fill = int.Parse(kvs[2]);
                        } else {
                            // Without an explicit cond:fill, the link's edit mode decides: modes
                            // below edit give changeable and not filled, edit gives changeable and
                            // filled, and modes above edit give not changeable and filled.
                            if (rtLink.LinkEditMode < CESEnum_linkOpenType.edit) {
                                param.cond = 1;//可改
                                param.fill = 0;//不填充
                            } else if (rtLink.LinkEditMode == CESEnum_linkOpenType.edit) {
                                param.cond = 1;//可改
                                param.fill = 1;//填充
                            } else {
                                param.cond = 0;//不可改
                                param.fill = 1;//填充
                            }
                        }
                        // Only parameters whose field was found are returned, in their order in
                        // LinkPara.
                        oRet.Add(param);
                    }
                }
            }
            return oRet;
        }


        //取指定r.c处fId对应的值
        internal string GetVal(ESRtField f, CESEnum_TabStyle style, int r, int c) {
            // For a WPS book the value comes from the JavaScript book data at r,c, and the
            // template lookup below is skipped.
            if (thisBook.isWps) {
                XlField fld = xlTables.GetFld(f.Id);
                return JsCaseBook.JsBookData.GetFldByRC(fld, r, c).v;
            }

            var _r = r;
            var _c = c;
            // SheetId is 1-based. sheetId is the 0-based index into cells, and 1 is added back for
            // Util.GetCell.
            var sheetId = f.SheetId - 1;

            string hm = "";
            // The field's template element gives its anchor cell; a field missing from the
            // template yields an empty string.
            XmlNode fe = moTpRoot.SelectSingleNode("ts/t/f[@i=" + f.Id + "]");
            if (fe == null) {
                return string.Empty;
            }
            // A simple table reads the fixed cell r1,c1. A byRow table keeps the caller's row but
            // fixes the column to c1, and a byCol table keeps the caller's column but fixes the
            // row to r1. Other styles use r,c unchanged. For example a byRow field with c1 = 4,
            // read at r = 9, uses cell 9,4.
            if (style == CESEnum_TabStyle.simple) {
                _r = Util.GetAttributeInt(fe, "r1", 0);
                _c = Util.GetAttributeInt(fe, "c1", 0);
            } else if (style == CESEnum_TabStyle.byRow) {
                _c = Util.GetAttributeInt(fe, "c1", 0);
            } else if (style == CESEnum_TabStyle.byCol) {
                _r = Util.GetAttributeInt(fe, "r1", 0);
            } else if (style == CESEnum_TabStyle.byRow) {
                hm = Util.GetAttribute(fe, "hm");
                if (hm == "1") {
                    _c = Util.GetAttributeInt(fe, "c1", 0);
                } else if (hm == "2") {
                    _r = Util.GetAttributeInt(fe, "r1", 0);
                }
            }
            // For a merged field the cell is replaced by the one GetMergeCell returns for this
            // sheet and position.
            cell thisCell = Util.GetCell(m_oXlBookData.cells, sheetId + 1, _r, _c);
            if (f.IsMerge) {
                thisCell = GetMergeCell(thisCell, m_oXlBookData.cells[sheetId], _r, _c);
            }
            return thisCell.v;
        }


        /// <summary>
        /// 拆分条码字段
        /// </summary>
        /// <param name="rtfId"></param>
        /// <param name="r"></param>
        /// <param name="c"></param>
        /// <param name="barcodeText"></param>
        /// <returns></returns>
        internal bool SplitBarcodeText(int rtfId, int r, int c, string barcodeText, ref bool bHasOps, ref bool bExpanded) {
            // Login feature levels below 2 return true at once, with nothing written.
            if (m_conn.loginInfo.feature < 2) return true;

            XlField oBarField = m_oTabs.GetFld(rtfId);

            ESStd2dBarCodeRepo oBarRepo = new ESStd2dBarCodeRepo();
            oBarRepo.Connect(m_conn, "", "");
            // The barcode standard named by the field supplies the separator and the parts. If it
            // is not found, the repo's error is echoed and false is returned.
            ESStd2dBarCode oBarCode = oBarRepo.GetOne(oBarField.stdName);
            if (oBarCode == null) { EchoErr(oBarRepo); return false; }

            // Split keeps empty pieces, so "A||C" with separator "|" gives three pieces, the
            // middle one empty.
            string[] oCodeSplit = barcodeText.Split(new string[] { oBarCode.SplitChars }, StringSplitOptions.None);

            //此工作区的kk
            CLDBCommon.cESParams pk = new CLDBCommon.cESParams();
            // Each bound field builds its own key inside the loop, and that key replaces this one
            // before use.
            pk.SetText(0, "kk", this.thisBook.kk, false, false, null);

            // Maps each table that is written to a comma list of its written columns. It drives
            // the reset-once rule and the refresh string.
            Dictionary<string, string> tabs = new Dictionary<string, string>();

            for (int i = 0; i <= oBarField.m_oFldIdBinds.Count - 1; ++i) {
                var oFld = oBarField.m_oFldIdBinds[i];
                var bindRttid = oFld.BindRtfId;
                if (bindRttid == 0) continue;//RScript
                var oBindFld = m_oTabs.GetFld(bindRttid);
                var oParent = oBindFld.Parent;

                //##1 拆分barcodetext
                var partNo = Convert.ToInt32(oBarCode.GetPartById(oFld.PartId).No) - 1;
                // Part numbers are 1-based and partNo is their 0-based index. An index outside the
                // pieces falls back to the first piece: part 3 of "A|B" gives index 2, which is
                // out of range, so "A" is used.
                object val = "";
                if(oCodeSplit.Length == 0) {
                    val = ""; //数据验证填充为空值
                }
                else {
                    if(partNo < 0 || partNo > oCodeSplit.Length - 1) {
                        partNo = 0;
                    }
                    val = oCodeSplit[partNo];
                }

                // xl_getV may change val by reference toward the field's base type before it is
                // stored.
                var bIsNull = false; this.moBaseBook.xl_getV(ref val, oBindFld.BaseType, ref bIsNull);

                //##2 删除tablename
                var tableName = oParent.LocalName;
                // kk and, in a list, the place of the row at the scan (a cross table's cell) key
                // the reset and the update, so the list's other rows stay.
                pk = new CLDBCommon.cESParams();
                pk.SetText(0, "kk", this.thisBook.kk, false, false, null);
                // The place is 1-based from the table's first row or column: a byRow table
                // starting at row 5, scanned at row 7, gives rn 3.
                if (oParent.Style == CESEnum_TabStyle.byRow) pk.SetInt(1, "rn", r - oParent.Rng.r1 + 1, false, null);
                else if (oParent.Style == CESEnum_TabStyle.byCol) pk.SetInt(1, "rn", c - oParent.Rng.c1 + 1, false, null);
                else if (oParent.Style != CESEnum_TabStyle.simple) { pk.SetInt(1, "rn", r - oParent.Rng.r1 + 1, false, null); pk.SetInt(2, "cn", c - oParent.Rng.c1 + 1, false, null); }
                // Only the first field seen for each table deletes its row at the scan and inserts it
                // fresh. Later fields only add their column name to the refresh list.
                if (tabs.ContainsKey(tableName)) {
                    tabs[tableName] += "," + oBindFld.LocalName;
                } else {
                    tabs.Add(tableName, oBindFld.LocalName);

                    // Simple tables keep their single kk row and are only updated. Other tables
                    // get the row at the scan deleted and inserted again with kk, mark 1 and its
                    // place, before the update.
                    if (oParent.Style != CESEnum_TabStyle.simple) {
                        localDba.DeleteTable(tableName, pk, null, null, null);

                        CLDBCommon.cESParams par = new CLDBCommon.cESParams();
                        par.SetText(0, "kk", this.thisBook.kk, false, false, null);
                        par.SetInt(1, "mark", 1, false, null);
                        if (oParent.Style == CESEnum_TabStyle.byRow) {
                            par.SetInt(2, "rn", r - oParent.Rng.r1 + 1, false, null);
                            localDba.InsertTable(tableName, par, null, null, null);
                        } else if (oParent.Style == CESEnum_TabStyle.byCol) {
                            par.SetInt(2, "rn", c - oParent.Rng.c1 + 1, false, null);
                            localDba.InsertTable(tableName, par, null, null, null);
                        } else {
                            // Styles other than simple, byRow and byCol get a new row that carries
                            // both rn and cn.
                            CLDBCommon.cESParams par2 = new CLDBCommon.cESParams();
                            par2.SetText(0, "kk", this.thisBook.kk, false, false, null);
                            par2.SetInt(1, "mark", 1, false, null);
                            par2.SetInt(2, "rn", r - oParent.Rng.r1 + 1, false, null);
                            par2.SetInt(3, "cn", c - oParent.Rng.c1 + 1, false, null);
                            localDba.InsertTable(tableName, par2, null, null, null);
                        }
                    }
                }
                //##3 update tablename set field=value where kk=this.m_kk
                CLDBCommon.cESParams par3 = new CLDBCommon.cESParams();
                // The value is set according to the field's database type. Long fields set
                // nothing. Number and Date use Parse, so text that does not parse throws.
                switch (dbType_(oBindFld.BaseType)) {
                    case CLDBCommon.ESDataTypes.esdtString:
                        par3.SetText(0, oBindFld.LocalName, val.ToString(), false, false, null);
                        break;
                    case CLDBCommon.ESDataTypes.esdtLong:
                        //不能为空值
                        break;
                    case CLDBCommon.ESDataTypes.esdtNumber:
                        par3.SetDouble(0, oBindFld.LocalName, double.Parse(val.ToString()), false, null);
                        break;
                    case CLDBCommon.ESDataTypes.esdtDate:
                        par3.SetDate(0, oBindFld.LocalName, DateTime.Parse(val.ToString()), false, null);
                        break;
                    default:
                        break;
                }

                // The update is keyed by pk, so it writes the row just inserted for list tables,
                // or the kk row for simple ones.
                localDba.UpdateTable(tableName, par3, pk, null, null, null);
            }

            //##3 刷新相关值
            var pars = "";
            // Each table adds "table:columns" to pars, with ; as the separator, for the refresh
            // and the rule lookup.
            foreach (var tableName in tabs.Keys) {
                Pubfunc.f_appItemToList(tableName + ":" + tabs[tableName], ref pars, ";");
            }
            // The refresh runs before formulas and rules so that both see the new values.
            this.showDataOnFlds(pars, false, true);
            if (this.NeedCalFormulas) this.CalFormulas();

            //##4 sign
            var ts = (XmlElement)this.moTpRoot.SelectSingleNode("ts");
            // Rules tied to the refreshed columns are gathered from the template's ts node. Their
            // comma-separated ids are applied in the "first" phase at the scan cell, and a failed
            // apply returns false.
            string rules = ""; Rules.GetRules(ref rules, pars, ts);
            if (!string.IsNullOrEmpty(rules)) {
                Rules oRules = new Rules(this, m_conn);
                string first_XPath = "";
                string end_XPath = "";
                if (!oRules.Rule_Apply("first", rules.Split(',').ToList(), null, ref bHasOps, ref bExpanded, ref first_XPath, ref end_XPath, false, oBarField.sheetId, r, c)) {
                    return false;//发生错误
                }
            }
            return true;
        }

        /// <summary>
        /// 更新到身份证的信息
        /// </summary>
        /// <param name="r"></param>
        /// <param name="c"></param>
        /// <param name="IdCardInfo"></param>
        /// <param name="bHasOps"></param>
        /// <param name="bExpanded"></param>
        /// <returns></returns>
        internal bool SetIdCardInfo(int rtfId, int r, int c, string IdCardInfo, ref bool bHasOps, ref bool bExpanded, ref int photoRtfId) {
            XlField oBarField = m_oTabs.GetFld(rtfId);
            var oParent = oBarField.Parent;

            // The card text is split on |, and piece i goes to bind i, so the order of the binds
            // must follow the order of the card's pieces. Index 10 is treated as the photo's file
            // path.
            string[] oCodeSplit = IdCardInfo.Split(new string[] { "|" }, StringSplitOptions.None);

            Dictionary<string, string> tabs = new Dictionary<string, string>();
            CLDBCommon.cESParams pk = new CLDBCommon.cESParams();
            pk.SetText(0, "kk", this.thisBook.kk, false, false, null);
            for (int i = 0; i <= oBarField.m_oFldIdBinds.Count - 1; ++i) {
                var oFld = oBarField.m_oFldIdBinds[i];
                var bindRttid = oFld.BindRtfId;
                if (bindRttid == 0) continue;//RScript
                var oBindFld = m_oTabs.GetFld(bindRttid);
                // An empty piece bound to a date field skips this bind completely, so its table is
                // neither reset nor updated for it.
                var oBindTable = oBindFld.Parent;

                //##1 拆分barcodetext
                if ((oCodeSplit[i] == "") && oBindFld.BaseType == CESEnum_BaseType.esBaseTypeDate) continue;
                object val = oCodeSplit[i];
                var bIsNull = false; this.moBaseBook.xl_getV(ref val, oBindFld.BaseType, ref bIsNull);


                // For a picture field, piece 10 is a file path. The file is stored through
                // UpdateFile at the field's cell, passed as 0-based sheet, row and column, and the
                // column keeps only the file name. A byRow table takes the scan row and a byCol
                // table the scan column.
                if (i == 10 && oBindFld.BaseType == CESEnum_BaseType.esBaseTypePic) {
                    int oR = oBindFld.Rng.r1;
                    int oC = oBindFld.Rng.c1;
                    if (oBindTable.Style == CESEnum_TabStyle.byRow) oR = r;
                    else if (oBindTable.Style == CESEnum_TabStyle.byCol) oC = c;

                    this.UpdateFile("pic", oBindFld.sheetId - 1, oR - 1, oC - 1, Path.GetFileName(oCodeSplit[i]), oCodeSplit[i], "");
                    val = Path.GetFileName(oCodeSplit[i]);
                }


                //##2 删除fldname
                var tableName = oBindTable.LocalName;
                // kk and, in a list, the place of the row at the scan (a cross table's cell) key
                // the reset and the update, so the list's other rows stay.
                pk = new CLDBCommon.cESParams();
                pk.SetText(0, "kk", this.thisBook.kk, false, false, null);
                if (oBindTable.Style == CESEnum_TabStyle.byRow) pk.SetInt(1, "rn", r - oBindTable.Rng.r1 + 1, false, null);
                else if (oBindTable.Style == CESEnum_TabStyle.byCol) pk.SetInt(1, "rn", c - oBindTable.Rng.c1 + 1, false, null);
                else if (oBindTable.Style != CESEnum_TabStyle.simple) { pk.SetInt(1, "rn", r - oBindTable.Rng.r1 + 1, false, null); pk.SetInt(2, "cn", c - oBindTable.Rng.c1 + 1, false, null); }
                // As in SplitBarcodeText, only the first field of each table deletes and
                // re-inserts the row at the scan; later fields only add to its column list.
                if (tabs.ContainsKey(tableName)) {
                    tabs[tableName] += "," + oBindFld.LocalName;
                } else {
                    tabs.Add(tableName, oBindFld.LocalName);

                    if (oBindTable.Style != CESEnum_TabStyle.simple) {
                        localDba.DeleteTable(tableName, pk, null, null, null);


                        CLDBCommon.cESParams par = new CLDBCommon.cESParams();
                        par.SetText(0, "kk", this.thisBook.kk, false, false, null);
                        par.SetInt(1, "mark", 1, false, null);
                        if (oBindTable.Style == CESEnum_TabStyle.byRow) {
                            par.SetInt(2, "rn", r - oBindTable.Rng.r1 + 1, false, null);
                            localDba.InsertTable(tableName, par, null, null, null);
                        } else if (oBindTable.Style == CESEnum_TabStyle.byCol) {
                            par.SetInt(2, "rn", c - oBindTable.Rng.c1 + 1, false, null);
                            localDba.InsertTable(tableName, par, null, null, null);
                        } else {
                            CLDBCommon.cESParams par2 = new CLDBCommon.cESParams();
                            par2.SetText(0, "kk", this.thisBook.kk, false, false, null);
                            par2.SetInt(1, "mark", 1, false, null);
                            par2.SetInt(2, "rn", r - oBindTable.Rng.r1 + 1, false, null);
                            par2.SetInt(3, "cn", c - oBindTable.Rng.c1 + 1, false, null);
                            localDba.InsertTable(tableName, par2, null, null, null);
                        }
                    }
                }
                //##3 update tablename set field=value where kk=this.m_kk

                CLDBCommon.cESParams par3 = new CLDBCommon.cESParams();
                // The same per-type rule as in SplitBarcodeText applies: Long sets nothing, and
                // Number and Date text must parse.
                switch (dbType_(oBindFld.BaseType)) {
                    case CLDBCommon.ESDataTypes.esdtString:
                        par3.SetText(0, oBindFld.LocalName, val.ToString(), false, false, null);
                        break;
                    case CLDBCommon.ESDataTypes.esdtLong:
                        //不能为空值
                        break;
                    case CLDBCommon.ESDataTypes.esdtNumber:
                        par3.SetDouble(0, oBindFld.LocalName, double.Parse(val.ToString()), false, null);
                        break;
                    case CLDBCommon.ESDataTypes.esdtDate:
                        par3.SetDate(0, oBindFld.LocalName, DateTime.Parse(val.ToString()), false, null);
                        break;
                    default:
                        break;
                }

                localDba.UpdateTable(tableName, par3, pk, null, null, null);
            }
            //##5 获取绑定照片的id
            var oPhotoFld = oBarField.m_oFldIdBinds[10];
            var idPhotoRtfId = oPhotoFld.BindRtfId;
            if (idPhotoRtfId != 0) photoRtfId = idPhotoRtfId;

            //##3 刷新相关值
            var pars = "";
            foreach (var tableName in tabs.Keys) {
                // Builds the same list joined with ;, e.g. "T1:name,sex;T2:photo".
                if (pars == "") pars = tableName + ":" + tabs[tableName];
                else pars = pars + ";" + tableName + ":" + tabs[tableName];
            }
            this.showDataOnFlds(pars, false, true);
            if (this.NeedCalFormulas) this.CalFormulas();


            //##4 sign
            var ts = (XmlElement)this.moTpRoot.SelectSingleNode("ts");
            // As in SplitBarcodeText, the rules for the refreshed columns run in the "first" phase
            // at the scan cell.
            string rules = ""; Rules.GetRules(ref rules, pars, ts);
            if (!string.IsNullOrEmpty(rules)) {
                Rules oRules = new Rules(this, m_conn);
                string first_XPath = "";
                string end_XPath = "";
                if (!oRules.Rule_Apply("first", rules.Split(',').ToList(), null, ref bHasOps, ref bExpanded, ref first_XPath, ref end_XPath, false, oBarField.sheetId, r, c)) {
                    return false;//发生错误
                }
            }

            return true;
        }



        /// <summary>
        /// 拆分OCR信息
        /// </summary>
        /// <param name="rtfId"></param>
        /// <param name="r"></param>
        /// <param name="c"></param>
        /// <param name="text"></param>
        /// <param name="bHasOps"></param>
        /// <param name="bExpanded"></param>
        /// <returns></returns>
        internal bool SetOCRInfo(int rtfId, int r, int c, OCRInfo oInfo, ref bool bHasOps, ref bool bExpanded) {
            XlField oField = m_oTabs.GetFld(rtfId);
            var oParent = oField.Parent;

            Dictionary<string, string> tabs = new Dictionary<string, string>();
            CLDBCommon.cESParams pk = new CLDBCommon.cESParams();
            pk.SetText(0, "kk", this.thisBook.kk, false, false, null);

            ESStdOCRRepo oOCRRepo = new ESStdOCRRepo();
            ESStdOCR oOCR = new ESStdOCR();
            oOCRRepo.Connect(m_conn, "", "");
            // The OCR standard named by the field supplies ResultParts, whose entry i names the
            // item property read for bind i.
            oOCR = oOCRRepo.GetOne(oField.stdName);

            List<XlTable> moreInfoOCRItemTabs = new List<XlTable>();//[n+]的item使用表

            // First pass: part type 0 binds write single values from oInfo.Infos, keyed by their
            // Content. Part type 1 binds only record their table for the item pass below.
            for (int i = 0; i <= oField.m_oFldIdBinds.Count - 1; ++i) {
                var oFld = oField.m_oFldIdBinds[i];
                var bindRttid = oFld.BindRtfId;
                if (bindRttid == 0) continue;//RScript
                var oBindFld = m_oTabs.GetFld(bindRttid);
                XlTable oTargetTab = oBindFld.Parent;
                string tableName = oTargetTab.LocalName;
                // Every bound table is recorded for the refresh, whatever its part type.
                if (tabs.ContainsKey(tableName)) {
                    tabs[tableName] += "," + oBindFld.LocalName;
                } else {
                    tabs.Add(tableName, oBindFld.LocalName);
                }

                //##OCR主信息规范参数类型有0和1
                if (oFld.OCRPartType == 0) {
                    //重处理
                    if (oTargetTab.Style != CESEnum_TabStyle.simple) {

                        //先看是否已经有行了，如果没有行，需要insert下
                        if (oTargetTab.Style == CESEnum_TabStyle.byRow) throw new Exception("交叉表暂未实现。");
                        // pos is the 1-based place of the scan: the row offset from the field's
                        // first row for byRow, otherwise the column offset.
                        var pos = oTargetTab.Style == CESEnum_TabStyle.byRow ? r - oBindFld.Rng.r1 + 1 : c - oBindFld.Rng.c1 + 1;
                        // pk is created once before the loop, and index 1 is set again for each
                        // list bind.
                        pk.SetInt(1, oTargetTab.Style == CESEnum_TabStyle.byRow ? "rn" : "cn", pos);
                        // A row is inserted only when none exists at kk and this place, so data
                        // already in the row is kept, unlike the delete-and-insert in the barcode
                        // path.
                        var moRs = localDba.SelectTable(tableName, tabs[tableName], pk);
                        if (moRs.rowCount == 0) {
                            CLDBCommon.cESParams par = new CLDBCommon.cESParams();
                            par.SetText(0, "kk", this.thisBook.kk, false, false, null);
                            par.SetInt(1, "mark", 1, false, null);
                            if (oTargetTab.Style == CESEnum_TabStyle.byRow) {
                                // The place goes in at index par.count, after the kk and mark
                                // values.
                                par.SetInt(par.count, "rn", pos);
                            } else if (oTargetTab.Style == CESEnum_TabStyle.byCol) {
                                par.SetInt(par.count, "cn", pos);
                            } else { //交叉表没做
                                throw new Exception("交叉表暂未实现。");
                            }

                            localDba.InsertTable(tableName, par, null, null, null);
                        }
                    }

                    if (oFld.BindRtfId == 0) continue;//RScript

                    //##3 update tablename set field=value where kk=this.m_kk
                    CLDBCommon.cESParams par3 = new CLDBCommon.cESParams();
                    // Values come from Infos under the bind's Content key. Number and Date use
                    // Parse, so text that does not parse throws.
                    switch (dbType_(oBindFld.BaseType)) {
                        case CLDBCommon.ESDataTypes.esdtString:
                            par3.SetText(0, oBindFld.LocalName, oInfo.Infos[oFld.Content], false, false, null);
                            break;
                        case CLDBCommon.ESDataTypes.esdtLong:
                            //不能为空值
                            break;
                        case CLDBCommon.ESDataTypes.esdtNumber:
                            par3.SetDouble(0, oBindFld.LocalName, double.Parse(oInfo.Infos[oFld.Content]), false, null);
                            break;
                        case CLDBCommon.ESDataTypes.esdtDate:
                            par3.SetDate(0, oBindFld.LocalName, DateTime.Parse(oInfo.Infos[oFld.Content]), false, null);
                            break;
                        default:
                            break;
                    }
                    // For a simple table pk holds only kk, so the update writes the kk row.
                    localDba.UpdateTable(tableName, par3, pk, null, null, null);

                }
                //##OCR项信息
                else if (oFld.OCRPartType == 1) {
                    //该表是否已经写入 moreInfoOCRItemTabs 集合
                    if (moreInfoOCRItemTabs.FirstOrDefault(p => p.TabId == oTargetTab.TabId) == null) {
                        moreInfoOCRItemTabs.Add(oTargetTab);
                    }
                }
            }

            // Second pass: each item table gets one new row per OCR item, numbered 1, 2, ... in rn
            // or cn. Each row holds the columns of the type 1 binds for that table. Rows are only
            // inserted, never replaced.
            foreach (XlTable specTab in moreInfoOCRItemTabs) {
                for (int m = 0; m < oInfo.Items.Count; ++m) {
                    object item = oInfo.Items[m];
                    CLDBCommon.cESParams par = new CLDBCommon.cESParams();
                    par.SetText(0, "kk", this.thisBook.kk, false, false, null);
                    par.SetInt(1, "mark", 1, false, null);
                    if (specTab.Style == CESEnum_TabStyle.byRow) {
                        par.SetInt(par.count, "rn", m + 1);
                    } else if (specTab.Style == CESEnum_TabStyle.byCol) {
                        par.SetInt(par.count, "cn", m + 1);
                    } else { //交叉表没做
                        throw new Exception("交叉表暂未实现。");
                    }

                    for (int i = 0; i <= oField.m_oFldIdBinds.Count - 1; ++i) {
                        var oFld = oField.m_oFldIdBinds[i];
                        if (oFld.BindRtfId == 0) continue;

                        var oBindFld = m_oTabs.GetFld(oFld.BindRtfId);
                        if (specTab.TabId != oBindFld.Parent.TabId) continue;

                        var tableName = oBindFld.LocalName;
                        if (oFld.BindRtfId != 0 && oFld.OCRPartType == 1) {
                            // The part name is read by reflection as a property of the item
                            // object, and the text of that value is what gets stored.
                            var partName = oOCR.ResultParts[i].PartName;
                            string strVal = item.GetType().GetProperty(partName).GetValue(item, null).ToString();
                            switch (dbType_(oBindFld.BaseType)) {
                                case CLDBCommon.ESDataTypes.esdtString:
                                    par.SetText(par.count, oBindFld.LocalName, strVal);
                                    break;
                                case CLDBCommon.ESDataTypes.esdtLong:
                                    //不能为空值
                                    break;
                                case CLDBCommon.ESDataTypes.esdtNumber:
                                    double rDouble;
                                    // A failed TryParse still adds the column, passing the default
                                    // value and true as the last argument; Date does the same
                                    // below.
                                    bool bResdouble = double.TryParse(strVal, out rDouble);
                                    par.SetDouble(par.count, oBindFld.LocalName, rDouble, bResdouble == false);
                                    break;
                                case CLDBCommon.ESDataTypes.esdtDate:
                                    DateTime rDate;
                                    bool bRes = DateTime.TryParse(strVal, out rDate);
                                    par.SetDate(par.count, oBindFld.LocalName, rDate, bRes == false);
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                    localDba.InsertTable(specTab.LocalName, par, null, null, null);
                }
            }

            //##3 刷新相关值
            var pars2 = "";
            // Builds the same "table:columns" list, joined with ;, for the refresh and the rule
            // lookup.
            foreach (var tableName in tabs.Keys) {
                if (pars2 == "") pars2 = tableName + ":" + tabs[tableName];
                else pars2 = pars2 + ";" + tableName + ":" + tabs[tableName];
            }
            // The refresh, formulas and rules run after all writes, as in the barcode and ID card
            // paths.
            this.showDataOnFlds(pars2, false, true);
            if (this.NeedCalFormulas) this.CalFormulas();

            //##4 sign
            var ts = (XmlElement)this.moTpRoot.SelectSingleNode("ts");
            string rules = ""; Rules.GetRules(ref rules, pars2, ts);
            if (!string.IsNullOrEmpty(rules)) {
                Rules oRules = new Rules(this, m_conn);
                string first_XPath = "";
                string end_XPath = "";
                if (!oRules.Rule_Apply("first", rules.Split(',').ToList(), null, ref bHasOps, ref bExpanded, ref first_XPath, ref end_XPath, false, oField.sheetId, r, c)) {
                    return false;//发生错误
                }
            }

            return true;
        }


        /// <summary>
        /// 设置手签内容。
        /// </summary>
        /// <param name="fId"></param>
        /// <param name="SignId"></param>
        /// <returns></returns>
        public bool SetSignContent(int fId, int SignId) {
            // Looks up the table id of field fId in the runtime tables. Each call appends a new
            // SignInfo, so signing a field twice gives two entries.
            var iRttId = rtTables.FindFld(fId).RttId;
            if (m_oXlBookData.signs == null) m_oXlBookData.signs = new List<SignInfo>();

            m_oXlBookData.signs.Add(new SignInfo { rtfId = fId, rtId = this.thisBook.RtId, rttId = iRttId, signId = SignId });

            // The sign record for the same table, if one is loaded, is flagged changed; without
            // one, only the SignInfo is added.
            if (m_oSignRcs != null) {
                var oSignRc = m_oSignRcs.FirstOrDefault(p => p.RttId == iRttId);
                if (oSignRc != null) {
                    oSignRc.changed = true;
                }
            }

            // Always returns true.
            return true;
        }


    }

}
