namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// The rules of a book filled in WPS (thisBook.isWps): the book's values stand in its JsCaseBook, which hands the
    /// cells the rules read to the local database and shows the fields the rules fill; the result goes back to the
    /// WPS client as the JsCaseBook makes it.
    /// </summary>
    public class WpsRules : Rules
    {
        private bool m_bHasOps, m_bExpanded;

        public WpsRules(WebBookRepo book, CESTypeConnState conn) : base(book, conn)
        {
        }

        private JsCaseBook Book
        {
            get { return m_oBook.JsCaseBook; }
        }

        protected override void ToLocalDb1(XlTable t, string fldIds)
        {
            Book.xl_2_localDb_1(t, fldIds);
        }

        protected override void ToLocalDbN(XlTable t, string fldIds, bool hasMatchRng, XlRng rngLimit, bool ruleExecCon)
        {
            Book.xl_2_localDb_nx(t, fldIds, hasMatchRng, rngLimit, ruleExecCon);
        }

        protected override void FillAfterQry(cRuleQry q, XlTable tab, string insBatch)
        {
            string flds = "", formulaFlds = "", lockFlds = "", picFlds = "", matchFlds = "";
            Enum_RuleFillOp op = Enum_RuleFillOp.esFillOpSetVal;
            bool showPic = false, showLink = false;
            q.GetInfo(ref flds, ref op, ref formulaFlds, ref lockFlds, ref showPic, ref showLink, ref picFlds, ref matchFlds);
            Rule_TriggerRule(flds, tab);
            Book.ShowData(lockFlds, "", flds);
        }

        /// <summary>Runs the rules of TriggerList.Rules (those added and those the changed fields trigger) as useBy, from cell (sh, r1, c1)-(r2, c2).</summary>
        public void ExecAll(string userBy, List<RuleInputParam> inputs, int sh = -1, int r1 = -1, int c1 = -1, int r2 = -1, int c2 = -1)
        {
            string openIds = "", err = "";
            var rules = TriggerList.Rules.Distinct().ToList();
            if (!Rule_Apply(userBy, rules, inputs, ref m_bHasOps, ref m_bExpanded, ref openIds, ref err, false, sh, r1, c1, r2, c2))
                throw new ESUserInputException(err);
        }

        /// <summary>The fields flds (ids) changed: what they trigger joins TriggerList.</summary>
        public void CalFldChanged(List<int> flds)
        {
            foreach (var id in flds)
            {
                var fld = Tabs.GetFld(id);
                if (fld != null) Rule_TriggerRule("F" + id, fld.Parent);
            }
        }

        /// <summary>Makes the numbers that the fields fldIds take before the book is saved (cESM.CreAutoIdBeforeSave) and shows them.</summary>
        public void CreAutoIdBeforeSave(List<int> fldIds)
        {
            var bk = m_oBook.thisBook;
            var esm = new cESM();
            esm.Connect(m_conn, "", Util.localDbKey(m_conn));
            string reDoc = "";
            if (!esm.CreAutoIdBeforeSave(bk.kk, bk.RtId, bk.wftId, bk.RcId, bk.WiId, ref reDoc, string.Join(",", fldIds.Select(x => "F" + x))))
                throw new ESUserInputException(esm.ErrDescription);
            if (!string.IsNullOrEmpty(reDoc)) FillDataWithLocalDb(reDoc);
        }

        /// <summary>Of the rules rids, those that attach the saved form to the document they make (cRuleInsDT.AttForm): the client sends the form's file for them.</summary>
        public List<string> GetRuleNeedRcFile(List<string> rids)
        {
            var repo = new cRuleBaseRepo();
            repo.Connect(m_conn, "", Util.localDbKey(m_conn));
            var rules = repo.GetAll(new CESType_FilterRule { rtIds = m_oBook.thisBook.RtId, Ids = string.Join(",", rids) });
            var ret = new List<string>();
            if (rules != null)
                foreach (var r in rules)
                    if (r is cRuleInsDT && ((cRuleInsDT)r).AttForm) ret.Add(r.RuleId);
            return ret;
        }

        /// <summary>Shows the fields flds (table:fields;… as the save gives them) from the local database in the WPS book.</summary>
        public void FillDataWithLocalDb(string flds)
        {
            Book.ShowData("", "", flds);
        }

        /// <summary>What goes back to the WPS client: the book's changed values, and whether the rules made lists or rows.</summary>
        public object MakeResult()
        {
            return Util.Mixin(Book.MakeResult(), new { hasOp = m_bHasOps, expanded = m_bExpanded, ContainsUpdRule });
        }
    }
}
