using System.Xml;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>The rules, auto numbers and bar codes that changed fields trigger, gathered as the book's rules run.</summary>
    public class RuleTriggerList
    {
        public List<string> Rules = new List<string>();
        public List<string> AutoIds = new List<string>();
        public List<string> Brcodes = new List<string>();
    }

    /// <summary>
    /// The web book's rules, after the VB site's Rules: which rules a book's opening or a field's change runs
    /// (GetOpenDoRule_, GetRules, Rule_TriggerRule), and running them on the book through the core's cRuleAgent
    /// (Rule_Apply): the book's cells the rule reads go to the local database (Rule_GetRepVar), the query fills
    /// its destination table there, and the book shows the filled fields again.
    /// </summary>
    public class Rules
    {
        protected WebBookRepo m_oBook;
        protected CESTypeConnState m_conn;
        protected cRuleAgent m_oRuleAgent;
        public RuleTriggerList TriggerList = new RuleTriggerList();
        /// <summary>A rule that ran was an update rule (not a query filling the book).</summary>
        public bool ContainsUpdRule;

        public Rules(WebBookRepo book, CESTypeConnState conn)
        {
            m_oBook = book;
            m_conn = conn;
        }

        protected XlTables Tabs
        {
            get { return m_oBook.Tabs; }
        }

        protected cRuleAgent NewAgent()
        {
            var agent = new cRuleAgent();
            agent.Connect(m_conn, "", Util.localDbKey(m_conn));
            var bk = m_oBook.thisBook;
            agent.InitForApp(bk.RtId, m_conn.loginInfo.userId, bk.RcId, bk.kk, bk.wftName, m_oBook.rtTables, null);
            return agent;
        }

        /// <summary>
        /// Runs rules (ids) on the book. useBy "manualApply" fills from where the user stands (sheetIdx, r, c) on,
        /// "first"/"second"/"manualFill" only the matched rows there. hasOps: a rule made drop-down lists;
        /// expanded: rows were added or removed; openIds/errMsg: the documents the rules opened and their error;
        /// useAppOrder: run them in the rules' own order rather than as listed.
        /// </summary>
        public bool Rule_Apply(string useBy, List<string> rules, List<RuleInputParam> inputs, ref bool hasOps, ref bool expanded,
            ref string openIds, ref string errMsg, bool sendMsg = false, int sheetIdx = -1, int r = -1, int c = -1,
            int r2 = -1, int c2 = -1, bool useAppOrder = true)
        {
            var ids = string.Join(",", rules.Where(x => !string.IsNullOrWhiteSpace(x)));
            if (ids == "") return true;
            XlRng rng = null;
            if (sheetIdx >= 0 && r >= 0 && c >= 0)
            {
                rng = new XlRng();
                rng.SetRng(r, c, r2 >= r ? r2 : r, c2 >= c ? c2 : c, sheetIdx);
            }
            bool manualFill = useBy == "first" || useBy == "second" || useBy == "manualFill";
            m_oRuleAgent = NewAgent();
            m_oRuleAgent.InputVar = inputs == null ? "" : string.Join(",", inputs.Select(p => p.Name + ":" + p.Val));
            m_oRuleAgent.AppendRules(ids, false, false, 0, useAppOrder);
            while (!m_oRuleAgent.IsEmpty)
            {
                cRuleBase rule = null;
                m_oRuleAgent.Pop(ref rule);
                var q = rule as cRuleQry;
                if (q == null)
                {
                    ContainsUpdRule = true;
                    continue;
                }
                var tab = Tabs.GetByName(q.DestTabLocalName);
                if (tab == null) continue;
                bool hasMatchRng = manualFill && tab.Style != CESEnum_TabStyle.simple && q.FillManner.HasMatchOp && InTable(rng, tab);
                if (!string.IsNullOrEmpty(q.ExecConSpec))
                {
                    Rule_GetRepVar(m_oRuleAgent.getRepVar(q.ExecConSpec), tab.TabId, hasMatchRng, rng, true);
                    var bk = m_oBook.thisBook;
                    if (!m_oRuleAgent.AnswerIsTrue(q.ExecConSpec, bk.RtId, bk.RcId, bk.kk, bk.wftName))
                    {
                        if (m_oRuleAgent.ErrNumber != 0) break;
                        continue;
                    }
                }
                if (q.FillOp == Enum_RuleFillOp.esFillOpSetOption || q.FillOp == Enum_RuleFillOp.esFillOpEditOption)
                    hasOps = true;
                Rule_GetRepVar(m_oRuleAgent.getRepVar(q.RuleSpec), tab.TabId, hasMatchRng, rng, false);
                bool needFill = false, fillNotMatched = false;
                string insBatch = "";
                int total = 0;
                if (!m_oRuleAgent.ApplyQry(hasMatchRng, ref needFill, ref fillNotMatched, ref insBatch, ref expanded, ref total))
                    break;
                if (needFill) FillAfterQry(q, tab, insBatch);
            }
            if (m_oRuleAgent.ErrNumber != 0)
            {
                errMsg = m_oRuleAgent.ErrDescription;
                return false;
            }
            if (TriggerList.AutoIds.Count > 0)
                m_oBook.MakeAutoIdOnFldChged(string.Join(",", TriggerList.AutoIds), string.Join(",", TriggerList.AutoIds.Select(x => x.Split('.')[0]).Distinct()), rng != null, rng);
            if (TriggerList.Brcodes.Count > 0)
                m_oBook.EncodeOnFldChged(string.Join(",", TriggerList.Brcodes), string.Join(",", TriggerList.Brcodes.Select(x => x.Split('.')[0]).Distinct()), rng, rng != null);
            if (m_oBook.NeedCalFormulas) m_oBook.CalFormulas();
            return true;
        }

        /// <summary>The query's result stands in the local database: the destination table's filled fields are shown again.</summary>
        protected virtual void FillAfterQry(cRuleQry q, XlTable tab, string insBatch)
        {
            string flds = "", formulaFlds = "", lockFlds = "", picFlds = "", matchFlds = "";
            Enum_RuleFillOp op = Enum_RuleFillOp.esFillOpSetVal;
            bool showPic = false, showLink = false;
            q.GetInfo(ref flds, ref op, ref formulaFlds, ref lockFlds, ref showPic, ref showLink, ref picFlds, ref matchFlds);
            Rule_TriggerRule(flds, tab);
            if (tab.Style == CESEnum_TabStyle.simple)
                m_oBook.showData_1_(tab, false, flds, formulaFlds, lockFlds);
            else if (q.FillManner.HasMatchOp)
            {
                if (!string.IsNullOrEmpty(insBatch)) m_oBook.Rule_insBatch(tab, insBatch);
                m_oBook.showData_match(tab, false, flds, true, formulaFlds, lockFlds, q.FillManner.IfClearDataFld);
            }
            else
                m_oBook.showData_n_(tab, false, flds, formulaFlds, 1, lockFlds, "", q.FillManner.IfDelRow);
        }

        private bool InTable(XlRng rng, XlTable t)
        {
            return rng != null && t.Style != CESEnum_TabStyle.simple && t.SheetId == rng.sheetIdx && t.FindFldByPos(rng.r1, rng.c1) != null;
        }

        /// <summary>What the changed fields flds (ids or F&lt;id&gt;, comma-joined) of table t trigger: their rules, auto numbers and bar codes.</summary>
        public void Rule_TriggerRule(string flds, XlTable t)
        {
            if (string.IsNullOrEmpty(flds) || t == null) return;
            foreach (var id in flds.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var fld = t.Fld(id.StartsWith("F") ? id : "F" + id);
                if (fld == null) continue;
                if (!string.IsNullOrEmpty(fld.triggerRule))
                {
                    foreach (var rid in fld.triggerRule.Split(','))
                        if (rid != "" && !TriggerList.Rules.Contains(rid)) TriggerList.Rules.Add(rid);
                    if (m_oRuleAgent != null) m_oRuleAgent.AppendRules(fld.triggerRule, false, false, 0);
                }
                foreach (var a in (fld.TriggerAutoId ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                    if (!TriggerList.AutoIds.Contains(a)) TriggerList.AutoIds.Add(a);
                foreach (var b in (fld.TriggerEncode ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                    if (!TriggerList.Brcodes.Contains(b)) TriggerList.Brcodes.Add(b);
            }
        }

        /// <summary>
        /// Puts into the local database the book's cells that a rule reads: repVarXml (cRuleAgent.getRepVar) lists
        /// the tables (T&lt;id&gt;) and their fields; a table of rows is limited to rngLimit when hasMatchRng.
        /// </summary>
        public void Rule_GetRepVar(string repVarXml, int tId = 0, bool hasMatchRng = false, XlRng rngLimit = null, bool ruleExecCon = false)
        {
            if (string.IsNullOrEmpty(repVarXml)) return;
            var doc = new XmlDocument();
            doc.LoadXml(repVarXml);
            foreach (XmlElement tabNode in doc.DocumentElement.ChildNodes.OfType<XmlElement>())
            {
                if (tabNode.ChildNodes.Count == 0)
                {
                    var fids = tabNode.GetAttribute("fid").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (var tabId in tabNode.GetAttribute("id").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        var tab = Tabs.GetByName("T" + tabId);
                        if (tab == null) throw new ESUserInputException(Util.RmFunc(Util.GetString(res.ResourceManager, "S01018", "{0}"), tabNode.GetAttribute("name")));
                        var ids = fids.Select(x => x.Split('|')).Where(x => x.Length > 1 && x[0] == tabId && tab.Fld(x[1]) != null).Select(x => x[1]);
                        ToLocalDb1(tab, string.Join(",", ids));
                    }
                    continue;
                }
                var name = "T" + tabNode.GetAttribute("id");
                var fldIds = string.Join(",", tabNode.ChildNodes.OfType<XmlElement>().Where(f => Util.IntVal(f.GetAttribute("id")) > 0).Select(f => "F" + f.GetAttribute("id")));
                var t = Tabs.GetByName(name);
                if (t != null)
                {
                    ToLocalDbN(t, fldIds, hasMatchRng && t.TabId == tId, rngLimit, ruleExecCon);
                    continue;
                }
                var rest = fldIds.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).ToList();
                for (int j = 0; j <= 2 && rest.Count > 0; j++)
                {
                    var part = Tabs.GetByName(name + "_" + j);
                    if (part == null) throw new ESUserInputException(Util.RmFunc(Util.GetString(res.ResourceManager, "S01019", "{0}"), tabNode.GetAttribute("name")));
                    var own = rest.Where(f => part.Fld(f) != null).ToList();
                    rest = rest.Except(own).ToList();
                    if (own.Count > 0) ToLocalDbN(part, string.Join(",", own), hasMatchRng && part.TabId == tId, rngLimit, ruleExecCon);
                }
            }
        }

        protected virtual void ToLocalDb1(XlTable t, string fldIds)
        {
            m_oBook.moBaseBook.xl_2_localDb_1(t, fldIds);
        }

        protected virtual void ToLocalDbN(XlTable t, string fldIds, bool hasMatchRng, XlRng rngLimit, bool ruleExecCon)
        {
            m_oBook.moBaseBook.xl_2_localDb_nx(t, fldIds, hasMatchRng, rngLimit, ruleExecCon);
        }

        /// <summary>Whether rule ruleId may start: its start condition holds on the book.</summary>
        public bool ExecStartCond(string ruleId)
        {
            return ExecCond(ruleId, q => q.StartCondSpec);
        }

        /// <summary>Whether rule ruleId stops (judged at judgeAt): its stop condition holds on the book.</summary>
        public bool ExecStopCond(string ruleId, CESEnum_RuleQryStopCondJudgeAt judgeAt)
        {
            return ExecCond(ruleId, q => q.StopCondJudgeAt == judgeAt ? q.StopCondSpec : "");
        }

        private bool ExecCond(string ruleId, Func<cRuleQry, string> spec)
        {
            var q = m_oBook.RuleQrys == null ? null : m_oBook.RuleQrys.FirstOrDefault(x => x.RuleId == ruleId);
            var s = q == null ? "" : spec(q);
            if (string.IsNullOrEmpty(s)) return false;
            var agent = NewAgent();
            Rule_GetRepVar(agent.getRepVar(s), 0, false, null, true);
            var bk = m_oBook.thisBook;
            return agent.AnswerIsTrue(s, bk.RtId, bk.RcId, bk.kk, bk.wftName);
        }

        /// <summary>The rules the book runs on opening (new, read-only or other book, temporarily saved), then those its changed fields trigger.</summary>
        public static void GetOpenDoRule_(ref cRuleQrys RuleQrys, CaseBookInfo thisBook, XmlElement tsNode, ref string OpenDoRule, string sChangedFlds)
        {
            string ops = thisBook.IsNew ? ((int)Enum_esRuleOp.eFill_New).ToString()
                : thisBook.IsReadOnly ? ((int)Enum_esRuleOp.eFill_ReadOnly).ToString()
                : ((int)Enum_esRuleOp.eFill_Upd).ToString() + (thisBook.WiIsTempSaved ? "," + (int)Enum_esRuleOp.eFill_Upd_tempSaveed : "");
            if (RuleQrys != null)
                foreach (cRuleQry q in RuleQrys)
                    if (Util.HasIntersection(q.Op, ops) && !Util.ItemExists(OpenDoRule, q.RuleId))
                        OpenDoRule += (OpenDoRule == "" ? "" : ",") + q.RuleId;
            GetRules(ref OpenDoRule, sChangedFlds ?? "", tsNode);
        }

        /// <summary>Adds to rules the rules of the changed fields (ids, F&lt;id&gt;, or table:fields;… lists), as the template's fields (ts/t/f @rules) name them.</summary>
        public static void GetRules(ref string rules, string sChangedFlds, XmlElement tsRoot)
        {
            if (string.IsNullOrEmpty(sChangedFlds) || tsRoot == null) return;
            if (sChangedFlds.IndexOf(":") > 0)
                sChangedFlds = string.Join(",", sChangedFlds.Split(';').Where(x => x.Contains(":")).Select(x => x.Split(':')[1]));
            var ids = "," + sChangedFlds.Replace("F", "") + ",";
            foreach (XmlElement f in tsRoot.SelectNodes("t/f[@rules!='']"))
            {
                if (!ids.Contains("," + f.GetAttribute("i") + ",")) continue;
                foreach (var rid in f.GetAttribute("rules").Split(','))
                    if (rid != "" && !Util.ItemExists(rules ?? "", rid))
                        rules = (string.IsNullOrEmpty(rules) ? "" : rules + ",") + rid;
            }
        }

        /// <summary>The input variables the book's query rules ask the user for: cRuleAgent.getInputVar's "name:type,…" of each rule, one entry a name.</summary>
        public static List<RuleInputParam> GetInputParaInRules(cRuleQrys qrys)
        {
            var ret = new List<RuleInputParam>();
            if (qrys == null) return ret;
            var agent = new cRuleAgent();
            foreach (cRuleQry q in qrys)
            {
                var vars = agent.getInputVar(q.RuleSpec, null);
                if (string.IsNullOrWhiteSpace(vars)) continue;
                foreach (var v in vars.Split(',').Where(x => x.Contains(":")))
                {
                    var name = v.Substring(0, v.IndexOf(':'));
                    if (!ret.Any(p => p.Name == name)) ret.Add(new RuleInputParam { Id = q.RuleId, Name = name, Val = "" });
                }
            }
            return ret;
        }
    }
}
