using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Web.Script.Serialization;
using Newtonsoft.Json;
using System.IO;
using System.Web;
using ICSharpCode.SharpZipLib.Zip;
using ESBasic;
using EsWeb.Models;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo : ESBaseObj
    {
#if false // copy: the built one stands in 011_ESWeb10
        internal class CESType_FillProp
        {
            public int tId;
            public string rtId = "";
            public string fldsHasAuth = "";
            public string fldsHasAutoIdBefsave = "";
            public string IndexSpec = "";
            public string fldIdsHasAutoIdBeforeSave = "";
            public string fldsHasBarcodeBefSave = "";

            public CESType_FillProp()
            { }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Merges a workbook submitted from the browser into this one. Tables are matched by
        /// LocalName, so every table in src must also exist here. Tables are grown first, then
        /// values are copied, then formulas, rules and bound fields are rerun.
        /// </summary>
        internal void CopyFrom(WebBookRepo src)
        {
            foreach (XlTable xlt_ in src.Tabs)    //原来的表格集合可以根据传进来的来更新
            {
                XlTable oTab_ = Tabs.GetByName(xlt_.LocalName);
                if (oTab_.Style != CESEnum_TabStyle.Blank)
                {
                    bool hasEdit = oTab_.Flds.Exists(f=>(int)f.EditStyle>=0);
                    // Only tables with at least one editable field grow, and only when src holds
                    // more records. For example, 5 records here and 8 in src add 3 rows or
                    // columns.
                    if(hasEdit && xlt_.RecNum>oTab_.RecNum)
                    {
                        if(xlt_.Style==CESEnum_TabStyle.RecordRow)
                        {
                            //0-based
                            ExpandRowCol("addrow", xlt_.RecNum - oTab_.RecNum, oTab_.SheetId - 1, oTab_.Rng.r1-1, oTab_.Rng.c1-1,true);
                        }
                        else 
                        {
                            ExpandRowCol("addcol", xlt_.RecNum - oTab_.RecNum, oTab_.SheetId - 1, oTab_.Rng.r1-1, oTab_.Rng.c1-1, true);
                        }
                    }

                }
            }

            // Edited cells that carry an auto flag are collected here. Their recalculation is
            // deferred until every value has been copied and merges are restored.
            List<CalParamModel> cals = new List<CalParamModel>();
            
            foreach (XlTable t in src.Tabs)
            {
                XlTable oTab_ = Tabs.GetByName(t.LocalName);
                bool hasEdit = oTab_.Flds.Exists(f => (int)f.EditStyle >= 0);
                if(hasEdit)
                {
                    // MaxRn is taken from src even when no cell value changes, so later numbering
                    // continues from the submitted maximum.
                    oTab_.MaxRn = t.MaxRn;//maxOrder issue
                    foreach (XlField f in oTab_.Flds)   //原来表格中公式一定不会被更新
                    {
                        // Timestamp fields, cells holding a formula and non-editable fields keep
                        // their server value. The server alone produces those.
                        if (f.StdType != Enum_StdType.AutoTimestamp
                            && f.StdType != Enum_StdType.ActionTimestamp
                            && !moCalculator.cellHasFormula(oTab_.SheetId, f.Rng.r1, f.Rng.c1)
                            && (int)f.EditStyle>=0
                            )
                        {
                            XlField f1 = t.Fld(f.LocalName);
                            // Only category and cross tables span several rows or columns per
                            // field. Every other style copies just the first cell of the range.
                            // For example, r1=3 and r2=7 gives deep=4, which means 5 rows.
                            int deep = oTab_.Style == CESEnum_TabStyle.CategoryRow || oTab_.Style == CESEnum_TabStyle.Intercross
                                 ? f1.Rng.r2 - f1.Rng.r1 : 0;
                            int wide = oTab_.Style == CESEnum_TabStyle.CategoryColumn || oTab_.Style == CESEnum_TabStyle.Intercross
                                ? f1.Rng.c2 - f1.Rng.c1 : 0;
                            for (int r = 0; r <= deep; r++)
                            {
                                for (int c = 0; c <= wide; c++)
                                {
                                    EsWeb.Models.cell f_cell = Util.GetCell(m_oXlBookData.cells, f.sheetId, f.Rng.r1 + r, f.Rng.c1 + c);
                                    EsWeb.Models.cell f1_cell = Util.GetCell(src.m_oXlBookData.cells, f1.sheetId, f1.Rng.r1 + r, f1.Rng.c1 + c);
                                    if (f.IsMerge)
                                    {
                                        // For a merged field, the value is read through
                                        // GetMergeCell from src's sheet at the same position.
                                        f1_cell = GetMergeCell(f1_cell, src.m_oXlBookData.cells[f1.sheetId-1], f1.Rng.r1 + r, f1.Rng.c1 + c);
                                    }
                                    //f1.Rng.r1 f.Rng.r1 is one-based,and the col is the same
                                    bool editbyformula = f_cell.v != f1_cell.v;//真实值有变化，引发编辑公式
                                    f_cell.v = f1_cell.v;
                                    f_cell.txt = f1_cell.txt;
                                    if (!string.IsNullOrEmpty(f_cell.v))
                                    {
                                        if (f1.BaseType == CESEnum_BaseType.esBaseTypePic && !string.IsNullOrEmpty(f_cell.src))
                                        {
                                            // A picture or attachment cell gets a fresh tick-based
                                            // value as its key. Files copied for it then do not
                                            // share a name with the source entry.
                                            f_cell.v = DateTime.Now.Ticks.ToString();
                                            f_cell.src = f1_cell.src;
                                            // The path is resolved only inside the application
                                            // root. Any other path gives null and nothing is
                                            // copied.
                                            string picPath = MapAppFilePath(f_cell.src);
                                            if (picPath != null)
                                            {
                                                CopyFile(CESEnum_PicOrLink.PIC, picPath, this.thisBook.kk, f_cell.v, f.fldId, f.sheetId, f.Rng.r1 + r, f.Rng.c1 + c, "");
                                            }
                                        }
                                        if (f1.BaseType == CESEnum_BaseType.ActiveX)
                                        {
                                            f_cell.v = DateTime.Now.Ticks.ToString();
                                            f_cell.src = f1_cell.src;
                                            string f1path = string.IsNullOrEmpty(f1_cell.src) ? null : MapAppFilePath(f_cell.src);
                                            if (f1path != null)
                                            {
                                                string filename = System.IO.Path.GetFileName(f1path);
                                                // The part before the first underscore is the old
                                                // key prefix. The copy is renamed to the new key
                                                // plus the rest of the name.
                                                filename = filename.Substring(filename.IndexOf("_") + 1);
                                                string f2path = this.m_conn.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar + f_cell.v + "_" + filename;
                                                System.IO.File.Copy(f1path, f2path);
                                                CopyFile(CESEnum_PicOrLink.OLELINK, f2path, this.thisBook.kk, f_cell.v, f.fldId, f.sheetId, f.Rng.r1 + r, f.Rng.c1 + c, f_cell.txt);
                                            }
                                            else if (!string.IsNullOrEmpty(f1_cell.v) && string.IsNullOrEmpty(f1_cell.src))
                                            {
                                                string olepath = GetPicOrLinkFile(f1_cell.v, CESEnum_PicOrLink.OLELINK);
                                                CopyFile(CESEnum_PicOrLink.OLELINK, olepath, this.thisBook.kk, f_cell.v, f.fldId, f.sheetId, f.Rng.r1 + r, f.Rng.c1 + c, f_cell.txt);
                                                f_cell.src = Util.MakeRelative(olepath);
                                            }
                                        }
                                    }

                                    // auto must parse as an integer. It is a bit set read by
                                    // ExecCal.
                                    if (editbyformula && !string.IsNullOrEmpty(f_cell.auto))//公式引发，且对应的公式f_cell.auto不为0
                                    {
                                        // Coordinates are stored 0-based. ExecCal adds 1 back.
                                        CalParamModel cp = new CalParamModel { t = f.sheetId - 1, r = (f.Rng.r1 + r) - 1, c = (f.Rng.c1 + c) - 1, auto = Convert.ToInt32(f_cell.auto) };
                                        cals.Add(cp);

                                    }
                                }
                            }
                        }
                    }
                }
            }

            mergeAll();

            //写回去数据后，需要根据当前的上下文执行一次规则，自己调用自己，只计算一层
            var needCalRules =
                from r in m_oRuleQrys
                where Util.HasIntersection(r.Op, "8", ",")
                select new CaseBookRuleInterval
                {
                    Id=r.RuleId,
                    Name=r.RuleName,
                    Sec=r.IntervalUnit==CESEnum_TimeUnit.Minute?r.HInterval*60:r.HInterval,
                    HasStopCond=!string.IsNullOrEmpty(r.StopCondText),
                    CanStart=string.IsNullOrEmpty(r.StartCondText)?true:this.ExecStartCond(r.RuleId),
                };

            thisBook.RulesInterval = new List<CaseBookRuleInterval>(needCalRules);
           
            string startRules = "";
            foreach (CalParamModel ps in cals)
            {
                bool bHasOps = false;
                bool expanded = false;
                string openIds = "";
                bool creWord = false;
                ArrayList arrCharts = new ArrayList();
                // Each queued cell is calculated on its own, with fresh flags and chart list.
                // startRules gathers rule ids across all of them.
                ExecCal(ps, "", arrCharts, ref bHasOps, ref expanded, ref openIds, ref creWord, ref startRules);
            }

            SetBindFldVal("");
        }
#endif

        /// <summary>
        /// Returns the full path of an app-relative, URL-encoded path, or null when it resolves
        /// outside the application root. The root is given a trailing separator so a sibling folder
        /// sharing its name prefix does not match.
        /// </summary>
        private static string MapAppFilePath(string src)
        {
            string root = Path.GetFullPath(Util.MapPath("~/"));
            if (!root.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                root += Path.DirectorySeparatorChar;
            }
            string full = Path.GetFullPath(Util.MapPath("~/" + HttpUtility.UrlDecode(src)));
            return full.StartsWith(root, StringComparison.OrdinalIgnoreCase) ? full : null;
        }
#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Runs the actions one cell asks for. ps is 0-based. With sUseBy "second", only rules run,
        /// and they run without the rule event. Otherwise ps.auto bits select the actions: 1
        /// formulas, 2 rules, 8 format self, 16 validation, 32 auto id, 64 encode, 128 decode. For
        /// example, auto=35 runs formulas, rules and auto id.
        /// </summary>
        internal void ExecCal(CalParamModel ps,string sUseBy,ArrayList arrCharts, ref bool bHasOps,ref bool expanded,ref string openIds,ref bool creWord,ref string startRules,int r2=-1,int c2=-1,List<string> rules=null,bool ruleBatch=false)
        {
            bool EVT_RULE = true;
            int flag = 0;
            bool CALC_FORMULA = false;
            bool EXEC_RULES = false;
            bool FMT_SELF = false;
            bool SEL_PER_INPUT = false;
            bool MAKE_AUTO_ID = false;
            bool ENC = false;
            bool DE = false;

            if (sUseBy == "second")
            {
                EVT_RULE = false;
                CALC_FORMULA = false;
                EXEC_RULES = true;
            }
            else
            {

                flag = ps.auto;
                CALC_FORMULA = (flag & 1) == 1;
                EXEC_RULES = (flag & 2) == 2;
                FMT_SELF = (flag & 8) == 8;
                SEL_PER_INPUT = (flag & 16) == 16;
                MAKE_AUTO_ID = (flag & 32) == 32;
                ENC = (flag & 64) == 64;
                DE = (flag & 128) == 128;
            }

            int sh = ps.t + 1;
            int r = ps.r + 1;
            int c = ps.c + 1;

            // Formulas go first so that numbering, encoding and rules see recalculated values.
            if (CALC_FORMULA)//值变化引发公式
            {
                this.moCalculator.getNeedCalCellsByParam((int)sh, (int)r, (int)c, this.m_hAllFormula, ref this.m_hFormulaCells);
                if (NeedCalFormulas)
                {
                    this.CalFormulas();
                }
            }
            if (MAKE_AUTO_ID)
            {
                MakeAutoIdByPosition((int)sh, (int)r, (int)c);
            }
            if (ENC)
            {
                EncodeByPosition((int)sh, (int)r, (int)c);
            }

            if(DE)
            {
                DecodeByPosition((int)sh, (int)r, (int)c);
            }

            if (EXEC_RULES)
            {
                string ruleIds = "";
                // The field whose range covers the cell is found through its 1-based sheet, row
                // and column attributes.
                XmlElement fldNode = GetTsNode().SelectSingleNode("t/f[@sh='" + sh + "' and @r1<=" + r + " and @r2>=" + r + " and @c1<=" + c + " and @c2>=" + c + "]") as XmlElement;
                if (fldNode != null && fldNode.Attributes.GetNamedItem("rules") != null)
                {
                    ruleIds = fldNode.GetAttribute("rules");
                }

                if (ruleIds != "")
                {
                    foreach (string ruleId in ruleIds.Split(','))
                    {
                        CaseBookRule rule = thisBook.RulesAll.Find(o => o.Id == ruleId);
                        if (rule != null
                            && (rule.Type == Enum_RuleType.Query || rule.Type == Enum_RuleType.ListQuery || rule.Type == Enum_RuleType.CrossQuery))
                        {
                            // Query rules with Op 8 and a satisfied start condition go into
                            // startRules. Query rules with neither Op 1 nor Op 5 are then dropped
                            // from this run.
                            if (Pubfunc.f_itemExists("8", rule.Op, ",") && ExecStartCond(ruleId))
                            {
                                Pubfunc.f_appItemToList(ruleId, ref startRules, ",", false);
                            }
                            if (!Pubfunc.f_itemExists("1", rule.Op, ",") && !Pubfunc.f_itemExists("5", rule.Op, ","))
                            {
                                Pubfunc.f_removeItemFromList(ruleId, ref ruleIds, ",");
                            }
                        }
                    }
                }

                // When a shared list is passed, this cell's rules are added to it without
                // duplicates. In batch mode nothing runs here and the caller applies the list
                // later.
                if (rules != null)
                {
                    foreach (string ruleId in ruleIds.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        if (!rules.Contains(ruleId))
                        {
                            rules.Add(ruleId);
                        }
                    }
                    ruleIds = ruleBatch ? "" : string.Join(",", rules);
                }

                if (ruleIds != "")
                {
                    Rules oRules = new Rules(this, m_conn);
                    string ruleOpenIds = "";
                    string wordIds = "";
                    oRules.Rule_Apply(sUseBy, new List<string>(ruleIds.Split(',')), null, ref bHasOps, ref expanded, ref ruleOpenIds, ref wordIds, EVT_RULE, sh, r, c, r2, c2, true);
                    if (!string.IsNullOrEmpty(wordIds))
                    {
                        creWord = true;
                    }
                    Pubfunc.f_appItemToList(ruleOpenIds, ref openIds, ",", false);
                    if (sUseBy == "second")
                    {
                        expanded = true;
                    }
                }
            }

            // Conditional formats are checked against every cell changed so far in mhResult. With
            // bit 8 set, this cell is checked too. mhResult "t" is 0-based, so 1 is added to match
            // the sh-r-c keys.
            Dictionary<string, ESWebFmtCond> allFcs = m_oWebContentHelper.GetAllFcs(this.thisBook.kk, 0, 0, 0, true);
            if (allFcs != null && allFcs.Count > 0)
            {
                //获得相应的发生数据
                List<string> gens = new List<string>();
                if (this.mhResult != null && this.mhResult.Count > 0)
                {
                    gens = this.mhResult.Values.Select(t => string.Format("{0}-{1}-{2}", Convert.ToInt32(t["t"]) + 1, t["r"], t["c"])).ToList();
                }
                if (FMT_SELF)
                {
                    gens.Add(string.Format("{0}-{1}-{2}", sh, r, c));
                }
                Dictionary<string, ESWebFmtCond> fcs = m_oWebContentHelper.getFmtConditionByParam(allFcs, gens);

                if (fcs.Count > 0)
                {
                    this.moCalculator.appFmtCondition(fcs, ref this.mhResult);
                }
            }

            if (SEL_PER_INPUT)
            {
                CalDataValidation(ref this.mhResult, (int)sh, (int)r, (int)c, null);
            }
        }
#endif
    }
}
