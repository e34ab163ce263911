/*
 * Turns the book's template tables into an in-memory model of sheet tables and fields, then fills
 * that model's sheet cells from the local database. GetTables builds the tables once from
 * m_oESTabs and authorisation lists. It then reads rule triggers, auto id bindings and barcode
 * encode bindings from the local database and stores them as comma lists on fields. Next it
 * overrides ranges with the client template XML in moTsNode and passes the tables to the
 * calculator. showData_n_ and InsRCOnOpenCase_ depend on those tables and on moTsNode: they count
 * or read a table's records by kk, grow the form when there are more records than slots, and write
 * values, formulas and merges into m_oXlBookData. m_oTabs is the shared state that every later
 * step looks fields up in, so GetTables must have run first.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using CLDBCommon;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using EsWeb.Models;
using System.Net.Http;
using EsWeb.Controllers;
using System.Net.Http.Headers;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo:ESBaseObj
    {
        /// <summary>
        /// Builds the book's table list on the first call. Later calls keep m_oTabs and only
        /// re-apply the XML ranges and refresh the calculator, so the trigger queries run once per
        /// built list.
        /// </summary>
        private void GetTables()
        {
            // An already built list is reused as is; only ranges can change here, taken from the
            // current template XML.
            if (m_oTabs != null)
            {
                AdjustXlDtRngFromXml();
                if (moCalculator != null)
                {
                    moCalculator.SetXlTables(m_oTabs);
                }
                return;
            }
            m_oTabs = new XlTables();
            XlTable t;
            string oRecAuthExp = "";
            // m_sFldsHasAuth is filled once. oRecAuthExp gets a value only when that call runs
            // here; otherwise it stays "" and no field is kept off the required list by it.
            if (m_sFldsHasAuth == null) m_sFldsHasAuth = case_FillPropFromLocal_(thisBook.RtId, thisBook.wftId,ref oRecAuthExp);
            string fldHasAuth = m_sFldsHasAuth;
            for (int i = 0; i < m_oESTabs.Count; i++)
            {
                ESRtTable rtt = m_oESTabs[i];
                //遍历所有报表
                if (rtt.Style != CESEnum_TabStyle.cross)
                {
                    t = new XlTable();
                    // Tables of every style except cross become a single XlTable with child index
                    // -1, so headMark filtering is off for them.
                    initTables_1Tab_(ref t, ref rtt, fldHasAuth, -1, oRecAuthExp);
                    m_oTabs.Add(t);
                }
                else
                {
                    // A cross table is split into three XlTable objects, built in the order
                    // 1, 2, 0, and each gets its child index. Every other style gives one table
                    // with child index -1.
                    string sChild = "1,2,0";
                    foreach (string child in sChild.Split(','))
                    {
                        t = new XlTable();
                        initTables_1Tab_(ref t, ref rtt, fldHasAuth, Convert.ToInt32(child), oRecAuthExp);
                        m_oTabs.Add(t);
                    }
                }
            }

            // The three trigger loaders run only after every table is in m_oTabs, because they
            // find fields by local name across all tables.
            Rule_setFldPropTriggerRule();
            SetFldPropTriggerAutoId(fldHasAuth);
            SetFldPropTriggerEncode(fldHasAuth);

            // Runs after the trigger setup so the client's XML ranges replace the template ranges
            // just set; the calculator is given the tables last so it sees the final ranges.
            AdjustXlDtRngFromXml();
            if (moCalculator != null) moCalculator.SetXlTables(m_oTabs);
        }

        /// <summary>
        /// The book's table of a template table: its fields with their ranges, types, standards and links. A cross
        /// table is split by headMark (1 its head fields, 2 the records across, 0 the rest, in the table's own style);
        /// a field is required when it is not null, authorised (fldsHasAuth, "*" all) and no auto id fills it before
        /// the save (fldIdsHasAutoIdBeforeSave).
        /// </summary>
        private void initTables_1Tab_(ref XlTable xlTab, ref ESRtTable ESTab, string fldsHasAuth = "", int headMark = -1, string fldIdsHasAutoIdBeforeSave = "")
        {
            // A zero in these bounds means "nothing seen yet". If no field passes the filter, the
            // table range stays 0,0,0,0.
            int minRf = 0, maxRf = 0, minCf = 0, maxCf = 0;
            string sFlds = "";
            bool bModifyHeadTab = ESTab.Style == CESEnum_TabStyle.cross;
            xlTab.TabId = ESTab.Id;
            xlTab.TabName = ESTab.Name;
            xlTab.SheetId = ESTab.SheetId;
            xlTab.Required = TableRequired_(ESTab, fldsHasAuth);
            // Each cross child gets its own local name, for example table 12 child 2 gives
            // "T12_2", so its three parts can be told apart by name.
            if (bModifyHeadTab) xlTab.LocalName = "T" + ESTab.Id + "_" + headMark;
            // For cross children, headMark 1 gives HeadFld, 2 gives HeadRecord and 0 keeps the
            // template style; non-cross tables always keep the template style.
            xlTab.Style = bModifyHeadTab && headMark != 0 ? (headMark == 1 ? CESEnum_TabStyle.HeadFld : CESEnum_TabStyle.HeadRecord) : ESTab.Style;
            xlTab.IsCross = bModifyHeadTab;
            xlTab.ExtRightward = ESTab.ExtRightward;
            xlTab.ExtDownward = ESTab.ExtDownward;
            foreach (ESRtField f in ESTab.Fields)
            {
                // In a cross table each field goes only into the child whose index equals its
                // HeadMark, so the three children share no fields.
                if (bModifyHeadTab && f.HeadMark != headMark) continue;
                XlField fld = new XlField();
                fld.Parent = xlTab;
                fld.fldId = f.Id;
                fld.FldName = f.Name;
                fld.LocalName = "F" + f.Id;
                fld.BaseType = f.BaseType;
                fld.TimeFmt = f.TimeFmt;
                fld.LocType = f.LocType;
                fld.headMark = f.HeadMark;
                // Example: a NotNull field with id 7, not an identity, not in "3,9", with
                // fldsHasAuth "7,8" is required. With fldsHasAuth "8" it is not required, and with
                // "*" it is required.
                fld.NotNull = f.NotNull && !f.IsIdentity && !Pubfunc.f_itemExists(f.Id.ToString(), fldIdsHasAutoIdBeforeSave, ",")
                    && (fldsHasAuth == "*" || Pubfunc.f_itemExists(f.Id.ToString(), fldsHasAuth, ","));
                fld.notNullPrompt = f.Prompt;
                fld.linkType = f.LinkType;
                // Link types 1, 2 and 4 copy their target data from the field's first link entry
                // only. Other link types keep just linkType.
                if (((int)f.LinkType > 0 && (int)f.LinkType < 3) || (int)f.LinkType == 4)
                {
                    ESRtFldLink link = f.FldLinks.Item(0);
                    fld.linkRtId = link.LinkRtId;
                    fld.linkRtName = link.LinkRtName;
                    fld.linkUrl = link.LinkToUrl;
                    fld.linkPara = link.LinkPara;
                    fld.linkEditMode = (int)link.LinkEditMode;
                }
                fld.TreeSeparateFill = f.TreeSeparateFill;
                fld.StdId = f.StdId;
                fld.StdType = f.StdType;
                fld.StdFilter = f.StdFilter;
                fld.StdFilterSpec = f.StdFilterSpec;
                fld.StdMia = f.StdMia ? 1 : 0;
                fld.ListFill = f.ListFill;
                fld.NoClear = f.NoClear;
                fld.IsMerge = f.IsMerge;
                fld.MergeDependFld = f.MergeDependFld;
                fld.multiSelList = f.MultiSel;
                fld.m_oFldStdList = f.FldStdList;
                fld.opCondSpec = f.OpCondSpec;
                fld.m_oFldIdBinds = f.FldIdBinds;
                fld.PropBinds = f.PropBinds;
                fld.isUrl = f.IsUrl;
                fld.Is2dBarcode = f.Is2dBarcode;
                fld.IsSignature = f.IsSignature;
                fld.InputFingerPrint = f.InputFingerPrint;
                fld.RtnTypeOnFpMatched = f.RtnTypeOnFpMatched;
                fld.RtnOnFpMatched = f.RtnOnFpMatched;
                fld.RtnOnFpMatchFail = f.RtnOnFpMatchFail;
                fld.ScopeOfFpMatch = f.ScopeOfFpMatch;
                fld.RtfIdForFpMatch = f.RtfIdForFpMatch;
                fld.FldMeanForFpMatch = f.FldMeanForFpMatch;
                fld.SpecialBaseType = (int)f.SpecialBaseType;
                fld.stdName = f.StdName;
                fld.stdObject = null;
                fld.l = f.L;
                fld.sheetId = f.SheetId;
                // Rng0 keeps the template range. Rng is the working range that
                // AdjustXlDtRngFromXml and the merge code later change.
                fld.Rng0.SetRng(f.Rf, f.Cf, f.Rt, f.Ct, f.SheetId);
                fld.Rng.SetRng(f.Rf, f.Cf, f.Rt, f.Ct, f.SheetId);
                // The table range is the bounding box of its fields. For example, fields at rows
                // 3..3 and 5..8 in columns 2..4 give rows 3..8 and columns 2..4.
                if (minRf == 0 || f.Rf < minRf) minRf = f.Rf;
                if (minCf == 0 || f.Cf < minCf) minCf = f.Cf;
                if (f.Rt > maxRf) maxRf = f.Rt;
                if (f.Ct > maxCf) maxCf = f.Ct;
                xlTab.AddFld(fld);
                Pubfunc.f_appItemToList(fld.LocalName, ref sFlds, ",");
            }
            xlTab.FldsList = sFlds;
            xlTab.Rng0.SetRng(minRf, minCf, maxRf, maxCf, xlTab.SheetId);
            xlTab.Rng.SetRng(minRf, minCf, maxRf, maxCf, xlTab.SheetId);
            // Slot counts: head fields on rows 3..5 give 3 records, head records across columns
            // 4..9 give 6, and a simple table gives 1. Any other style keeps the RecNum0 it
            // already had.
            if (bModifyHeadTab && headMark == 1) xlTab.RecNum0 = maxRf - minRf + 1;
            else if (bModifyHeadTab && headMark == 2) xlTab.RecNum0 = maxCf - minCf + 1;
            else if (xlTab.Style == CESEnum_TabStyle.simple) xlTab.RecNum0 = 1;
            // RecNum starts equal to the template count. The XML adjustment and form expansion
            // then move it away from RecNum0.
            xlTab.RecNum = xlTab.RecNum0;
        }

        /// <summary>A table is required when the template marks it so and one of its fields is authorised ("*": all are).</summary>
        private static bool TableRequired_(ESRtTable ESTab, string fldsHasAuth)
        {
            if (!ESTab.Required) return false;
            if (fldsHasAuth == "*") return true;
            // Stops at the first authorised field, so one authorised field is enough to keep the
            // table's required flag.
            foreach (ESRtField f in ESTab.Fields)
                if (Pubfunc.f_itemExists(f.Id.ToString(), fldsHasAuth, ",")) return true;
            return false;
        }

        /// <summary>
        /// After the database work, the fields' ranges and edit styles as the client's template XML (ts/f) holds
        /// them; a row table takes its rows, a column table its columns, from its first field met.
        /// </summary>
        private void AdjustXlDtRngFromXml()
        {
            // Returns without changes when there are no tables or no template XML node.
            if (m_oTabs.Count == 0 || moTsNode == null) return;
            string strLocalName = "";
            foreach (XmlElement fldNd in moTsNode.GetElementsByTagName("f"))
            {
                // Attribute "i" is the field's local name, such as "F17", and is looked up across
                // all tables. The result is used without a null check, so each "f" node is
                // expected to name a built field.
                XlField fld = m_oTabs.GetFld(fldNd.GetAttribute("i"));
                // This four-argument SetRng sets only the corners; the sheet is not passed here.
                fld.Rng.SetRng(Util.GetAttributeInt(fldNd, "r1", 0), Util.GetAttributeInt(fldNd, "c1", 0), Util.GetAttributeInt(fldNd, "r2", 0), Util.GetAttributeInt(fldNd, "c2", 0));
                fld.EditStyle = (editStyle)Util.GetAttributeInt(fldNd, "s", 0);
                XlTable tbl = fld.Parent;
                // strLocalName lists the tables already handled, so only the first "f" node met
                // for each table sets that table's row or column span.
                if (Pubfunc.f_itemExists(tbl.LocalName, strLocalName, ",")) continue;
                Pubfunc.f_appItemToList(tbl.LocalName, ref strLocalName, ",");
                if (tbl.Style == CESEnum_TabStyle.byRow)
                {
                    tbl.Rng.r1 = fld.Rng.r1;
                    tbl.Rng.r2 = fld.Rng.r2;
                    // Example: a first field spanning rows 4..9 gives the table r1 4, r2 9 and
                    // RecNum 6. Simple and cross-part tables keep their range here.
                    tbl.RecNum = tbl.Rng.r2 - tbl.Rng.r1 + 1;
                }
                else if (tbl.Style == CESEnum_TabStyle.byCol)
                {
                    tbl.Rng.c1 = fld.Rng.c1;
                    tbl.Rng.c2 = fld.Rng.c2;
                    tbl.RecNum = tbl.Rng.c2 - tbl.Rng.c1 + 1;
                }
            }
        }

        /// <summary>
        /// Collects, for each field, the ids of rules that the field's change triggers and stores
        /// them on the field's triggerRule as a comma list ordered by AppOrder. The "?" markers are
        /// positional, so the index order of the parameters must follow the order of the markers in
        /// the SQL text.
        /// </summary>
        private void Rule_setFldPropTriggerRule()
        {
            cESParams parm = new cESParams();
            parm.SetText(0, "RtId", thisBook.RtId);
            // Indexes 0..3 match the four markers of the first SELECT: rtId, two "op like"
            // patterns and the "op not like" pattern.
            parm.SetText(1, "op", "%" + CESDef.cESRule_Op.ACTION_NORMAL_CALCULATE.value + "%");
            parm.SetText(2, "op2", "%" + CESDef.cESRule_Op.ACTION_VALCHG_USERCONFIRM.value + "%");
            parm.SetText(3, "op3", "%" + CESDef.cESRule_Op.ACTION_AFTER_SAVEUPD.value + "%");

            string sql = "select rf.rttId,rf.rtfId,r.ruleId,rf.style,rf.headmark,r.AppOrder";
            sql += " From ES_v_rtfs rf, ES_RuleRel_Rtfs rela, ES_v_RuleQry r";
            sql += " where r.rtId=?";
            sql += " and r.ruleType in (" + CESDef.cESRule_Type.cellCal.value + "," + CESDef.cESRule_Type.hCellCal.value + "," + CESDef.cESRule_Type.subTabAddandDel.value + ") ";
            // AND binds tighter than OR here: a rule matches on the first op pattern alone, or on
            // the second op pattern only when its start condition mentions "F" followed by this
            // field's id.
            sql += " and (r.op like ? or r.op like ? and r.StartCondSpec like '%F'||rf.RtfId||'%') ";
            sql += " and r.op not like ? ";
            sql += " and r.ruleId=rela.ruleId and rela.rtfId=rf.rtfid ";
            if (thisBook.wftId > 0)
            {
                // With a workflow, index 4 takes the tid marker of the first part, so the second
                // part's parameters start at 5; without one they start at 4.
                parm.SetInt(4, "tid", thisBook.wftId);
                sql += "and exists (select * from ES_WftRules _t where _t.tid= ? and _t.ruleId=r.ruleId) ";
            }
            // UNION merges the rule rows from the calculation view with those from the update
            // view, dropping identical rows.
            sql += " union ";
            sql += " select rf.RttId, rf.RtfId, r.RuleId, rf.Style, rf.HeadMark, r.AppOrder";
            sql += " from ES_v_Rtfs rf, ES_RuleRel_Rtfs rela, ES_v_AllUpdRules r";
            sql += " where r.rtId=?";
            sql += " and r.op like ? ";
            sql += " and r.op not like ? ";
            sql += " and r.ruleId=rela.ruleId and rela.rtfId=rf.rtfid ";

            if (thisBook.wftId > 0)
            {
                // Workflow case: indexes 5..8 match the second part's rtId, op like, op not like
                // and tid markers in that order.
                parm.SetText(5, "RtId", thisBook.RtId);
                parm.SetText(6, "op", "%" + CESDef.cESRule_Op.ACTION_CHILD_REFRESH.value + "%");
                parm.SetText(7, "op", "%" + CESDef.cESRule_Op.ACTION_AFTER_SAVEUPD.value + "%");
                parm.SetInt(8, "tid", thisBook.wftId);
                sql += " and exists (select * from ES_WftRules _t where _t.tid= ? and _t.ruleId=r.ruleId) ";
            }
            else
            {
                // Non-workflow case: indexes 4..6 match the second part's three markers; that part
                // has no tid marker.
                parm.SetText(4, "RtId", thisBook.RtId);
                parm.SetText(5, "op", "%" + CESDef.cESRule_Op.ACTION_CHILD_REFRESH.value + "%");

                parm.SetText(6, "op1", "%" + CESDef.cESRule_Op.ACTION_AFTER_SAVEUPD.value + "%");
            }
            // Wrapping the union lets the ordering apply to the combined rows, so each field's
            // list comes out in AppOrder.
            sql = "select RttId,RtfId,RuleId,Style,HeadMark,AppOrder from (" + sql + ") q";
            sql += " order by q.rttId,q.rtfId,q.appOrder";

            string[] sub;
            string key, sRttRtf, sVal;
            Dictionary<string, string> h = new Dictionary<string, string>();
            using (IESRecordset recs = m_oLocalDba.ExecQuery(sql, parm))
            {
                if (!recs.eof)
                {
                    while (!recs.eof)
                    {
                        // Key example: rttId 3, style byRow, headmark 1, rtfId 17 gives
                        // "T3_1.F17"; with any other style it gives "T3.F17".
                        key = "T" + recs.get_fields(0) +
                            (Convert.ToInt32(recs.get_fields(3))== ((int)CESEnum_TabStyle.byRow) ? "_" + recs.get_fields(4) : "") + ".F" + recs.get_fields(1);
                        // Rows for the same field are joined in query order. For example, rules 5
                        // and then 8 give "5,8".
                        if (h.ContainsKey(key))
                        {
                            sRttRtf = h[key] + "," + recs.get_fields(2);
                            h[key] = sRttRtf;
                        }
                        else
                        {
                            h.Add(key,recs.get_fields(2).ToString());
                        }
                        recs.MoveNext();
                    }
                    foreach (string z in h.Keys)
                    {
                        sub = z.Split('.');
                        // The key is split on "." into the table local name and the field local
                        // name. Neither lookup result is checked before the property is set.
                        m_oTabs.GetByName(sub[0]).Fld(sub[1]).triggerRule = h[z];
                    }

                }
            }
        }

        /// <summary>
        /// For auto id fields generated by binding, records on each bound source field the list of
        /// auto id fields it feeds, as "T{rttId}.F{rtfId}" items in TriggerAutoId.
        /// </summary>
        private void SetFldPropTriggerAutoId(string fldHasAuth)
        {
            //自动编号 
            //2017/11/3修改 针对自动编号逻辑存在的问题 增加 b.no 和将原来的 b.rttid,b.rtfId 修改为 c.rttId,c.rtfId
            cESParams parm = new cESParams();
            parm.SetText(0, "rtId", thisBook.RtId);

            // a is the auto id field, b its bind rows, and c the bound field, whose style and
            // headmark shape the key.
            string sql = "select b.bindRttId,b.bindRtfId,b.rtfId,c.style,c.headmark,b.rttId from ES_v_RTFS a,ES_v_RTFIDBIND b,ES_v_RTFS c";
            sql += "  where a.rtId = ? and a.stdType = " + CESDef.CESEnum_STDTYPE.AutoId.value;
            sql += " and a.autoIdGen = " + CESDef.CESEnum_AutoIdGen.Bind.value;
            sql += " and a.rtfId = b.rtfId and c.rtfId = b.bindRtfId";
            // The authorised id list is placed into the SQL text as is, limiting the result to
            // authorised auto id fields. A blank list or "*" applies no limit.
            if (!string.IsNullOrWhiteSpace(fldHasAuth) && fldHasAuth != "*") sql += " and a.rtfId in (" + fldHasAuth + ")";
            // Ordering by b.no fixes the order of the items inside each field's list.
            sql += " order by a.rttId,a.rtfId,b.no";
            string sKey, sVal, s,key;
            string[] aList;
            Dictionary<string, string> h = new Dictionary<string, string>();
            using (IESRecordset recs = m_oLocalDba.ExecQuery(sql, parm))
            {
                if (!recs.eof)
                {
                    while (!recs.eof)
                    {
                        sKey = "T" + recs.get_fields(0) +
                            (Convert.ToInt32(recs.get_fields(3))== ((int)CESEnum_TabStyle.byRow) ? "_" + recs.get_fields(4) : "") + ".F" + recs.get_fields(1);
                        // The key names the bound field; the value names the auto id field it
                        // triggers.
                        sVal = "T" + recs.get_fields(5) + ".F" + recs.get_fields(2);
                        if (h.ContainsKey(sKey))
                        {
                            s = h[sKey];
                            Pubfunc.f_appItemToList(sVal, ref s, ",");
                            h[sKey] = s;
                        }
                        else
                        {
                            h.Add(sKey, sVal);
                        }
                        recs.MoveNext();
                    }
                    foreach (string kk in h.Keys)
                    {
                        key = kk;
                        aList = key.Split('.');
                        // Only the field part of the key is used, and GetFld searches all tables,
                        // so the table prefix and any "_headmark" suffix do not affect the lookup.
                        m_oTabs.GetFld(aList[1]).TriggerAutoId = h[key];
                    }
                }
            }
        }

        /// <summary>
        /// Does the same for barcode fields used to encode: each bound source field gets the list
        /// of encoding fields in TriggerEncode. Unlike the auto id loader, it applies no
        /// authorisation limit.
        /// </summary>
        private void SetFldPropTriggerEncode(string fldHasAuth)
        {
            //自動編碼
            //2017/9/22修改 考量到とある字段需要重新編碼 且不是資料刷新時觸發編碼

            cESParams parm = new cESParams();
            parm.SetText(0, "rtId", thisBook.RtId);

            string sql = "select b.bindRttId,b.bindRtfId,b.rtfId,c.style,c.headmark,b.rttId,a.StdValRefresh from ES_v_RTFS a,ES_v_RTFIDBIND b,ES_v_RTFS c";
            sql += " where a.rtId = ? and a.stdType = " + CESDef.CESEnum_STDTYPE.BarCode.value;
            sql += " and a.UseTypeOf2dBarcode = " + CESDef.CESEnum_UseTypeOf2dBarcode.Encode.value;
            sql += " and a.rtfId = b.rtfId and c.rtfId = b.bindRtfId";
            sql += " order by a.rttId,a.rtfId,b.no";
            // m_hBarcodeTabs is rebuilt on every call, so entries from an earlier build are
            // dropped.
            m_hBarcodeTabs = new Dictionary<string, string>();
            string sKey, sVal, s, key, skeyt, skeyf, svalt,svalf;
            string[] aList;
            Dictionary<string, string> h = new Dictionary<string, string>();
            using (IESRecordset recs = m_oLocalDba.ExecQuery(sql, parm))
            {
                if (!recs.eof)
                {
                    while (!recs.eof)
                    {
                        sKey = "T" + recs.get_fields(0) +
                            (Convert.ToInt32(recs.get_fields(3))== ((int)CESEnum_TabStyle.byRow) ? "_" + recs.get_fields(4) : "") + ".F" + recs.get_fields(1);
                        sVal = "T" + recs.get_fields(5) + ".F" + recs.get_fields(2);
                        if (h.ContainsKey(sKey))
                        {
                            s = h[sKey];
                            Pubfunc.f_appItemToList(sVal, ref s, ",");
                            h[sKey] = s;
                        }
                        else
                        {
                            h.Add(sKey, sVal);
                        }

                        // Only bindings whose StdValRefresh is above AutoGenOnce are recorded in
                        // m_hBarcodeTabs, keyed by table. For example, rttId 4 with bound fields
                        // 21 and 22 gives "T4" mapped to "F21,F22".
                        if(Convert.ToInt32(recs.get_fields("StdValRefresh"))> (int)CESDef.CESEnum_AutoIdVal.AutoGenOnce)
                        {
                            skeyt = "T" + recs.get_fields("rttId");
                            skeyf = "F" + recs.get_fields("BindRtfId");
                            if (m_hBarcodeTabs.ContainsKey(skeyt))
                            {
                                svalt = m_hBarcodeTabs[skeyt];
                                Pubfunc.f_appItemToList(skeyf, ref svalt, ",");
                                m_hBarcodeTabs[skeyt] = svalt;
                            }
                            else
                            {
                                m_hBarcodeTabs.Add(skeyt, skeyf);
                            }

                        }
                        recs.MoveNext();
                    }
                    foreach (string kk in h.Keys)
                    {
                        key = kk;
                        // Util.ToArray splits the key on "." like the loader above. Index 1 is the
                        // field local name that GetFld resolves.
                        aList = Util.ToArray(key,".");
                        m_oTabs.GetFld(aList[1]).TriggerEncode = h[key];
                    }

                }
            }
        }

        /// <summary>
        /// When a case opens, grows each row or column table's form so it has at least as many
        /// slots as the case has stored records under kk.
        /// </summary>
        private void InsRCOnOpenCase_()
        {
            cESParams parm = new cESParams();
            parm.SetText(0, "kk", thisBook.kk);
            int recNum;
            for (int i = 0; i < m_oTabs.Count; i++)
            {
                XlTable t = m_oTabs.Item(i);
                if (t.Style == CESEnum_TabStyle.byRow || t.Style == CESEnum_TabStyle.byCol)
                {
                    // The local table is named after the XlTable's local name and is filtered by
                    // the case key kk.
                    string sql = "select count(*) as num from " + t.LocalName + " where kk=? ";
                    using (IESRecordset recs = m_oLocalDba.ExecQuery(sql, parm))
                    {
                        recNum = Convert.ToInt32(recs.get_fields(0));
                    }
                    // Example: 8 stored records and 5 slots give 3 slots to add. Zero or fewer
                    // leaves the form unchanged.
                    int needExpandRn = recNum - t.RecNum;
                    if (needExpandRn > 0)
                    {
                        int endRn = t.Style == CESEnum_TabStyle.byRow ? t.Rng.r2 : t.Rng.c2;
                        // With more than two slots, insertion happens before the last slot. For
                        // example, r2 12 with 5 slots gives endRn 11.
                        if (t.RecNum > 2) endRn = endRn - 1;

                        // The table's template node is found by its "i" attribute equal to TabId
                        // and passed to ExpandForm.
                        XmlElement tabNd = moTsNode.SelectSingleNode("t[@i='" + t.TabId + "']") as XmlElement;
                        ExpandForm((t.Style == CESEnum_TabStyle.byRow ? "r" : "c"), needExpandRn, endRn
                            , tabNd, true, true, true);
                    }
                }
            }
        }

        /// <summary>
        /// Writes the stored records of one table into the sheet grid, starting at record slot
        /// startRn, and returns the number of records read, or 0 when there are none. flds limits
        /// the columns read and lockFlds locks named fields. Values of fields listed in formulaFlds
        /// are also collected per cell for InsertFormula. delBlankRows removes slots left empty.
        /// </summary>
        public int showData_n_(XlTable t, bool CallOnOpenCase = false, string flds="" ,string formulaFlds = "" ,int startRn =1,string lockFlds="",string orderBy="",bool delBlankRows=false,bool isNullLock=false,bool isUnLock= false, bool appendUpdStack = false)
        {
            int rowCount;
            int fldsNum;
            int i;
            string sV, fldName;
            XlField fld;
            int maxCn = 0, minCn = 0;
            // withmark and getRn are false, so no mark filter applies, no rn or cn columns are
            // added, and minCn and maxCn stay 0.
            IESRecordset recs = showData_getRs(ref t, flds, false, false, ref minCn, ref maxCn, orderBy);
            // The using block disposes the recordset on every exit, including the early return of
            // 0.
            using (recs) { 
            if (recs.eof) return 0;
            rowCount = recs.rowCount;
            fldsNum = recs.fieldCount;
            XlRng rng = null;


            CESEnum_TabStyle style = t.Style;           
            // MaxRn grows to the last slot written. For example, startRn 3 with 4 records gives 6.
            if(t.MaxRn< startRn + rowCount - 1) t.MaxRn = startRn + rowCount - 1;
                //2.取消原來的merge cell
                if (thisBook.Visible)
                {
                    // Merged field cells are split before writing so that each record's cell can
                    // take its own value. This runs only when the book is visible.
                    for (i = 0; i < fldsNum; i++)
                    {
                        fldName = recs.get_fieldName(i);
                        fld = t.Fld(fldName);
                        if (fld != null)
                        {
                            if (fld.IsMerge)
                            {
                                rng = fld.Rng;
                                xl_UnMerge(rng, style);
                            }
                        }
                    }
                }
                //3.AddCopyDelForm
                int needExpandRn = startRn + rowCount - 1 - t.RecNum;
            // Example: startRn 1, 10 records and RecNum 6 give 4 extra slots, inserted at the
            // table's last row (byRow) or last column (other styles).
            if (needExpandRn>0)
            {
                int endRn = 0;
                if (style == CESEnum_TabStyle.byRow) endRn = t.Rng.r2;
                else endRn = t.Rng.c2;
                // The insertion point moves back one slot only when writing starts before the last
                // slot and there are more than two slots.
                if (startRn < t.RecNum && t.RecNum >2) endRn = endRn - 1;//还原的实际需求：表头有5行，数据在7行第2行，第一行的公式要修改

                XmlElement tabNd = moTsNode.SelectSingleNode("t[@i='" + t.TabId + "']") as XmlElement;
                ExpandForm((style == CESEnum_TabStyle.byRow ? "r" : "c"), needExpandRn, endRn
                    , tabNd, true, false, true);
            }
            else if(delBlankRows && needExpandRn<0)
            {
                    // With delBlankRows and fewer records than slots, the surplus slots are
                    // deleted, counted from the first field's last line.
                    string xy = style == CESEnum_TabStyle.byRow ? "r" : "c";
                    int no = needExpandRn * -1;
                    int fldLineNo;
                    if (t.Style == CESEnum_TabStyle.byRow)
                        fldLineNo = t.Fld(0).Rng.r2;
                    else
                        fldLineNo = t.Fld(0).Rng.c2;
                    DelRC(xy, no, fldLineNo+needExpandRn+1, t.Fld(0).fldId);

            }
            // The array is indexed [field, record], matching the GetValue(i, theRn) calls below.
            Array values = recs.GetRows() as Array;
                bool formulaFlag = false;
                bool fldLockFlag = false;
                bool isNoNull = false;
                string sVal = "";
                int j, y = 0, x = 0, r, c, sh = t.SheetId - 1, y2 = 0, x2 = 0;
                // SheetId is 1-based, so the sheet grid is taken at SheetId - 1.
                List<List<cell>> sht = m_oXlBookData.cells[t.SheetId - 1];
                List<cell> row;
                string ddd = "";
                bool skipImg = false;
                //4.带入数据
                Dictionary<string, string> formulaHash = new Dictionary<string, string>();
                for (i = 0; i < fldsNum; i++)
                {
                    // Names are normalised for system fields before lookup here. The unmerge and
                    // merge passes look fields up by the raw column name.
                    fldName = SqlHelper.GetSysFldNameIgnoreCase(recs.get_fieldName(i));
                    fld = t.Fld(fldName);
                    if (fld != null)
                    {
                        isNoNull = Util.ItemExists(formulaFlds, fldName, ",");
                        byte BaseType = (byte)fld.BaseType;

                        // With no lockFlds, every field starts unlocked, so a lock flag from an
                        // earlier field cannot carry over.
                        if (lockFlds.Length > 0)
                        {
                            fldLockFlag = Pubfunc.f_itemExists(fldName, lockFlds);
                        }
                        else
                        {
                            fldLockFlag = false; //如果少于0值未初始化，则必须赋值，否则默认的是没有赋值时会默认第一回载入的值
                        }

                        // isUnLock applies only to fields that lockFlds does not lock.
                        bool isUnLocks = isUnLock && !fldLockFlag;

                        // Under a qryComm login, any field with a location type is locked whatever
                        // the lists say.
                        if (fld.LocType != (int)CESDef.CESEnum_FldLocType.None && m_conn.loginInfo.loginType == CESDef.CESEnum_LoginType.qryComm) fldLockFlag = true;
                        // The region covers rowCount records starting at slot startRn;
                        // GetXlRngOnFld_ shows the offsets.
                        rng = GetXlRngOnFld_(ref fld, style, rowCount, startRn, 0, 1);
                        int theRn = -1;
                        rng.GetRngInfo(ref x, ref y, ref x2, ref y2, ref sh);
                        // A byRow table puts one record per sheet row in the region's first
                        // column. Every other style takes the else branch and puts one record per
                        // column in the region's first row.
                        if (t.Style == CESEnum_TabStyle.byRow)
                        {
                            c = y;
                            for (j = x; j <= x2; j++)
                            {
                                theRn = theRn + 1;
                                // Date columns are turned into text as yyyy/MM/dd HH:mm:ss. A
                                // value that is not yet a DateTime is parsed first and, if that
                                // fails, read again through Util.getVal; null becomes "".
                                if (recs.get_fieldType(i)==ESDataTypes.ES_DATETIME)
                                {
                                    var p = values.GetValue(i, theRn);
                                    if (p != null && p.GetType() != typeof(DateTime))
                                    {
                                        if (DateTime.TryParse(p.ToString(), out DateTime dateVal))
                                        {
                                            p = dateVal;
                                        }
                                        else
                                        {
                                            p = Util.getVal(recs, theRn, i);
                                        }
                                    }
                                    if (p == null) sV = "";
                                    else
                                    {
                                        DateTime time = (DateTime)p;
                                        sV = time.ToString("yyyy/MM/dd HH:mm:ss");
                                    }
                                }
                                else
                                {
                                    sV = ConvertHelper.ToString(values.GetValue(i, theRn));
                                }
                                cell cell = Util.GetCell(sht, j, c);
                                if (isNoNull && !string.IsNullOrEmpty(sV))
                                {
                                    // The key is "sheet-row-col", and the first value for a cell
                                    // is kept, so a formula field writes only its own cells.
                                    if (!formulaHash.ContainsKey(t.SheetId + "-" + j + "-" + c)) formulaHash.Add(t.SheetId + "-" + j + "-" + c, sV);
                                }
                                //只修改值不能盲目進行，有些后台的特殊單元格沒有拆分，存在特殊的公式如果進行修改將會被破壞
                                if (string.IsNullOrWhiteSpace(cell.mergedR) && string.IsNullOrWhiteSpace(cell.mergedC))
                                {
                                    ProcOneCell_(ref skipImg, cell, sV, fld, CallOnOpenCase, sh, j, c, fldLockFlag, false, "", 0, false, false, false, true, isUnLocks, appendUpdStack, false);
                                }
                            }
                        }
                        else
                        {
                            // j stays at the region's first row while c walks across one column
                            // per record.
                            j = x;
                            for (c = y; c <= y2; c++)
                            {
                                theRn = theRn + 1;
                                if (recs.get_fieldType(i) == ESDataTypes.ES_DATETIME)
                                {
                                    //把原始資料轉成正確的時間
                                    //在這裡會有DBnull的情況
                                    var p = values.GetValue(i, theRn);
                                    if (p != null && p.GetType() != typeof(DateTime))
                                    {
                                        if (DateTime.TryParse(p.ToString(), out DateTime dateVal))
                                        {
                                            p = dateVal;
                                        }
                                        else
                                        {
                                            p = Util.getVal(recs, theRn, i);
                                        }
                                    }
                                    if (p == null) sV = "";
                                    else
                                    {
                                        DateTime time = (DateTime)p;
                                        sV = time.ToString("yyyy/MM/dd HH:mm:ss");
                                    }
                                }
                                else
                                {
                                    sV = ConvertHelper.ToString(values.GetValue(i, theRn));
                                }
                                cell cell = Util.GetCell(sht, j, c);
                                if (isNoNull && !string.IsNullOrEmpty(sV))
                                {
                                    if (!formulaHash.ContainsKey(t.SheetId + "-" + j + "-" + c)) formulaHash.Add(t.SheetId + "-" + j + "-" + c, sV);
                                }
                                //只修改值不能盲目進行，有些后台的特殊單元格沒有拆分，存在特殊的公式如果進行修改將會被破壞
                                if (string.IsNullOrWhiteSpace(cell.mergedR) && string.IsNullOrWhiteSpace(cell.mergedC))
                                {
                                    ProcOneCell_(ref skipImg, cell, sV, fld, CallOnOpenCase, sh, j, c
                                        , fldLockFlag, false, "", 0, false, false, false, true, isUnLocks, appendUpdStack, false);
                                }
                            }
                        }
                    }
                }
                // Formula work runs only when some formula field had a value. The collected
                // formulas are inserted, automatic changes are gathered, and the formula depth for
                // this case is updated from m_hAllFormula.
                if(formulaHash.Count>0)
                {
                    InsertFormula(formulaHash);
                    getAutoChgByFormulors(true);                     
                    this.m_oWebContentHelper.UpdFsDeepth(thisBook.kk,m_hAllFormula);
                }
                //5.特殊字段覆写合并单元格
                string[] flist = t.FldsList.Split(',');
                // Merges are rebuilt only for a visible book, matching the unmerge pass done
                // before the values were written.
                if (thisBook.Visible)
                {
                    for (i = 0; i < fldsNum; i++)
                    {
                        rng = null;
                        XlRng rng2 = null;
                        XlField dependFld3 = null;
                        bool hasDependFld = false;
                        XlField tFld = null;
                        fldName = recs.get_fieldName(i);
                        fld = t.Fld(fldName);
                        if (fld != null)
                        {
                            if (fld.IsMerge)
                            {

                                // A MergeDependFld of 0 means no dependency. Otherwise the field
                                // "F"+id of this table sets the merge span.
                                int dependFldId = fld.MergeDependFld;
                                if (dependFldId != 0)
                                {
                                    dependFld3 = t.Fld("F" + dependFldId);
                                }
                                if (dependFld3 != null)
                                {
                                    hasDependFld = true;
                                    // The dependent field's region is taken over the same records
                                    // written above.
                                    rng = GetXlRngOnFld_(ref dependFld3, t.Style, rowCount, startRn, 0, 1);//get datafld的区域 暂时只用 row1->row2
                                }
                                XlRng fldRng = fld.Rng;
                                xl_setMerge(fldRng, style, hasDependFld, rng);
                            }
                            // Every field of the table that depends on the current field is split
                            // and merged again to follow the current field's range.
                            foreach (string sFld in flist)
                            {
                                //修改depend=i的字段
                                tFld = t.Fld(sFld);
                                if (tFld.MergeDependFld == fld.fldId)
                                {
                                    rng2 = tFld.Rng;
                                    xl_UnMerge(rng2, style);
                                    xl_setMerge(tFld.Rng, style, true, fld.Rng);
                                }
                            }
                        }
                    }
                }
            }
            return rowCount;
        }

        /// <summary>
        /// Splits merged cells along the range's first column (byRow) or first row (byCol) in the
        /// sheet grid. The listed calculation and statistics logins return without changing
        /// anything.
        /// </summary>
        void xl_UnMerge(XlRng rng, CESEnum_TabStyle flag)
        {
            if (m_conn.loginInfo.loginType == CESDef.CESEnum_LoginType.DBCal || m_conn.loginInfo.loginType == CESDef.CESEnum_LoginType.KeyJumpflg || m_conn.loginInfo.loginType == CESDef.CESEnum_LoginType.KeyOutflg || m_conn.loginInfo.loginType == CESDef.CESEnum_LoginType.KeyStat
                || m_conn.loginInfo.loginType == CESDef.CESEnum_LoginType.KeyStatByItem || m_conn.loginInfo.loginType == CESDef.CESEnum_LoginType.KeyStatByCol || m_conn.loginInfo.loginType == CESDef.CESEnum_LoginType.KeyStatByRec) return;
            cell cell;
            int x, y;
            int x1=0, y1 = 0, x2 = 0, y2 = 0;
            int startY;
            // sheetIdx is 1-based and the grid is 0-based.
            int rngSh = rng.sheetIdx - 1;
            List<List<cell>> sht = m_oXlBookData.cells[rngSh];
            rng.GetRngInfo(ref x1, ref y1, ref x2, ref y2, ref rngSh);
            if (flag == CESEnum_TabStyle.byRow)
            {
                int rowSpanBorder = x1;

                // Walks down the first column. At a cell with a rowSpan, it splits that merge and
                // jumps past it. For example, x 5 with rowSpan "3" gives border 7 and the next x
                // is 8.
                for (x = x1; x <= x2; )
                {
                    if (x >= sht.Count) break;
                    cell = Util.GetCell(sht, x, y1);
                    if (!string.IsNullOrEmpty(cell.rowSpan))
                    {
                        rowSpanBorder = x + Convert.ToInt32(cell.rowSpan)-1;
                        xl_UnMerge_Cell(ref cell, flag, rngSh, x, y1,ref sht);                        
                        x = rowSpanBorder + 1;
                    }
                    else x = x + 1;

                }
                // When a merge runs past the range end, r2 is widened to the merge's last row, so
                // the range covers every cell that was split.
                if (rowSpanBorder > x2)
                {
                    rng.r2 =  rowSpanBorder;
                }
            }
            else
                if (flag == CESEnum_TabStyle.byCol)
                {
                    int colSpanBorder = y1;
                    for (y = y1; y <= y2; )
                    {
                        // The column walk stops at the end of row x1 in the grid.
                        if (y >= sht[x1].Count) break;
                        cell = Util.GetCell(sht, x1, y);
                        if (cell.colSpan != "")
                        {
                            colSpanBorder = y + Convert.ToInt32(cell.colSpan)-1;
                            xl_UnMerge_Cell(ref cell, flag, rngSh, x1, y,ref sht);

                            y = colSpanBorder + 1;
                        }
                        else
                            y = y + 1;
                    }
                    // Same widening for columns: c2 is moved to the last column of a merge that
                    // ran past it.
                    if (colSpanBorder > y2)
                    {
                        rng.c2 = colSpanBorder;
                    }
                }
        }

        /// <summary>
        /// Opens the records of one table for the case key kk, and for mark 1 when withmark is set.
        /// Columns are flds, or FldsList when flds is empty. getRn adds rn (plus cn for byRow) in
        /// front. Rows are ordered by rn, or by rn,cn for byRow, unless orderBy is given.
        /// </summary>
        internal IESRecordset showData_getRs(ref XlTable t,string flds,bool withmark,bool getRn, ref int minCn,ref int maxCn,string orderBy)
        {
            cESParams parm = new cESParams();
            parm.SetText(0, "kk", thisBook.kk);
            if (withmark) parm.SetInt(1, "mark", 1);

            int FldsNum = t.FieldNum;
            string xx = "";
            if (flds.Length == 0)
            {
                xx = t.FldsList;
            }
            else
            {
                xx = flds;
            }
            string orderby = "";
            if (t.Style != CESEnum_TabStyle.byRow)
            {
                if (getRn) xx = "rn," + xx ;
                orderby = "rn";
            }
            else
            {
                if (getRn) xx = "rn,cn,"+xx;
                orderby = "rn,cn";
            }
            if(orderBy.Length >0) orderby = orderBy;
            IESRecordset recs = m_oLocalDba.SelectTable(t.LocalName,
                xx,
                parm,
                orderby);
            // For byRow tables with getRn, the column span is read separately into minCn and
            // maxCn. The method returns null when that query finds nothing.
            if (getRn && t.Style == CESEnum_TabStyle.byRow && !recs.eof)
            {//list类型的表，min() max对象使用rn还是cn？！所以需要反向再求一次
                string sql = "select min(cn) as c1,max(cn) as c2 from " + t.LocalName + " where kk=? ";
                if (withmark) sql +=" and mark=? ";
                using (IESRecordset rs = m_oLocalDba.ExecQuery(sql, parm))
                {
                    if (rs.eof)
                    {
                        return null;
                    }
                    else
                    {
                        minCn = Convert.ToInt32(rs.get_fields(0, 0));
                        maxCn = Convert.ToInt32(rs.get_fields(1, 0));
                    }
                }
            }
            return recs;

        }

        /// <summary>
        /// Gives the sheet region for RnNum records of a field, starting at slot startRn. Example:
        /// byRow, field rows 6..6, columns 2..3, RnNum 4, startRn 3 gives rows 8..11 in columns
        /// 2..3. byCol does the same along columns, and other styles offset both axes.
        /// </summary>
        XlRng GetXlRngOnFld_(ref XlField f,CESEnum_TabStyle style, int RnNum=0, int startRn=1, int CnNum=0 ,int startCn =1)
        {
            XlRng xt = new XlRng();
            int r1, rx;
            int c1, cx;
            if (style == CESEnum_TabStyle.byRow)
            {
                r1 = f.Rng.r1 + startRn - 1;
                rx = r1 + RnNum - 1;
                c1 = f.Rng.c1;
                cx = f.Rng.c2;
            }
            else if (style == CESEnum_TabStyle.byCol)
            {
                c1 = f.Rng.c1 + startRn - 1;
                cx = c1 + RnNum - 1;
                r1 = f.Rng.r1;
                rx = f.Rng.r2;
            }
            else
            {
                r1 = f.Rng.r1 + startRn - 1;
                rx = r1 + RnNum - 1;
                c1 = f.Rng.c1 + startCn - 1;
                cx = c1 + CnNum - 1;
            }
            xt.SetRng(r1, c1, rx, cx, f.sheetId);
            return xt;
        }
        /// <summary>
        /// Returns the per-cell dictionary stored in h under joinId(sh, r, c). It creates one
        /// holding "t", "r" and "c" on first use, so repeated calls for the same cell share one
        /// dictionary that callers can add to.
        /// </summary>
        public static Dictionary<string, object> PushIn(ref Dictionary<string, Dictionary<string, object>> h,int sh, int r , int c)
        {
            var keys = ESCalculator.joinId(sh, r, c);
            Dictionary<string, object> kv;
            if (h.ContainsKey(keys))
            {
                kv = h[keys];
            }
            else
            {
                kv = new Dictionary<string, object>();
                kv.Add("t", sh);
                kv.Add("r",r);
                kv.Add("c", c);
                h.Add(keys, kv);
            }
            return kv;

        }
        /// <summary>
        /// Returns a deep copy made by a binary serialization round trip through memory, using the
        /// Clone streaming context; every object in the graph must be serializable or Serialize
        /// throws.
        /// </summary>
        public object CloneObject(object obj, int copynum = 1)
        {
            // 创建要进行序列化的MemoryStream对象，该对象将包含序列化的对象。
            MemoryStream ms = new MemoryStream();
            // 创建BinarayFormatter类的新实例以执行序列化。
            BinaryFormatter bf1 = new BinaryFormatter(null, new System.Runtime.Serialization.StreamingContext(System.Runtime.Serialization.StreamingContextStates.Clone));
            // 调用Serialize方法，以将对象序列化到流中。
            bf1.Serialize(ms, obj);
            // 将流的位置重置为0，以便我们可以从该流读取数据。
            ms.Seek(0, System.IO.SeekOrigin.Begin);
            // 调用DeSerialize方法，以将对象取消序列化。
            object r12 = bf1.Deserialize(ms);
            // The stream is closed only after the copy has been read back.
            ms.Close();
            return r12;
        }


    }
}
