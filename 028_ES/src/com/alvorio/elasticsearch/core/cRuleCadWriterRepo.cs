/*
 * Maps a CAX writer rule between the generic rule tables handled by cRuleBaseRepo and two extra
 * sub-tables: ES_CAXWriter, with one row per rule, and ES_CAXWriterFld, with one row per fill
 * field. Both sub-tables are linked to the main table by RuleId. Reads go through GetOne, GetAll
 * or GetList, which set filters, load the buffers and then call _GetBO1 for each main-table row.
 * Writes call _SetBO1_ to copy a cRuleCadWriter into the same buffers before Add, Update or
 * CheckUnique act on them, so public methods start by clearing values and filters, either directly
 * or through _SetBO1_. Execute loads a rule, optionally pulls CAX data into a local database file
 * and hands both to cRuleAgent.ExportCax.
 */
using System;
using ClESRule;
using CLDBCommon;
using NPOI.SS.UserModel;
using System.Collections.Concurrent;

namespace com.alvorio.elasticsearch.core
{
    public class cRuleCadWriterRepo:cRuleBaseRepo
    {
        /// <summary>
        /// Registers the schema the other methods rely on: the base rule tables first, then the two
        /// sub-tables whose field names _GetBO1 and _SetBO1_ read and write. A field added here
        /// also needs a line in both of those methods to be loaded and saved.
        /// </summary>
        protected override void Init_()
        {
            base.Init_();
            // The second argument names ES_v_CaxWriterList alongside the ES_CAXWriter table. Rows
            // are saved with the add_upd action and related one-to-one to the main rule row.
            this.AddSubTable("ES_CAXWriter", "ES_v_CaxWriterList", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2One);
            this.AddFldInSub("ES_CAXWriter", "RuleId", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            this.AddFldInSub("ES_CAXWriter", "CaxDocType", ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInSub("ES_CAXWriter", "TargetDt", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            this.AddFldInSub("ES_CAXWriter", "TargetDtName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            this.AddFldInSub("ES_CAXWriter", "CaxOpType", ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInSub("ES_CAXWriter", "SDTs", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
            this.AddFldInSub("ES_CAXWriter", "JoinCond", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000);
            this.AddFldInSub("ES_CAXWriter", "InputVars", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
            this.AddFldInSub("ES_CAXWriter", "IsDistinct", ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInSub("ES_CAXWriter", "TopN", ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInSub("ES_CAXWriter", "CaxDts", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
            this.AddFldInSub("ES_CAXWriter", "CaxDtNames", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
            this.AddFldInSub("ES_CAXWriter", "ClassId", ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // Path is registered with different trailing arguments from the other fields and with
            // no display name. GetList filters it with a like pattern built from the class id.
            this.AddFldInSub("ES_CAXWriter", "Path", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);
            // Ties ES_CAXWriter.RuleId to the main table's RuleId, so the sub-table row follows
            // the rule it belongs to.
            this.AddFk("ES_CAXWriter", "RuleId", "RuleId");

            //fill
            this.AddSubTable("ES_CAXWriterFld", "", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2Many);
            // The fill table registered just above is one-to-many and has no second table name.
            // Each row holds one fill entry's field id, type, expression, operator and name.
            this.AddFldInSub("ES_CAXWriterFld", "RuleId", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            this.AddFldInSub("ES_CAXWriterFld", "FldId", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, true);
            this.AddFldInSub("ES_CAXWriterFld", "FldType", ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInSub("ES_CAXWriterFld", "Expr", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
            this.AddFldInSub("ES_CAXWriterFld", "Op", ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInSub("ES_CAXWriterFld", "FldName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256);

            // Same RuleId link as ES_CAXWriter, so all fill rows of a rule are tied to its main
            // row.
            this.AddFk("ES_CAXWriterFld", "RuleId", "RuleId");

        }

        /// <summary>
        /// Builds a rule from main-table row iRow. _GetBO0 fills the shared rule fields through a
        /// cRuleBase reference, then the ES_CAXWriter rows are scanned for the same RuleId.
        /// Matching by RuleId instead of by iRow lets GetAll and GetList, which load many rules at
        /// once, reuse this method for every row. If no sub-table row matches, the CAX fields keep
        /// the defaults of a new cRuleCadWriter.
        /// </summary>
        private cRuleCadWriter _GetBO1(int iRow = 0)
        {
            cRuleCadWriter o = new cRuleCadWriter();
            // Objects built here come from the database, so ExistsInDB is set before the base
            // fields are copied in.
            o.ExistsInDB = true;
            cRuleBase o1 = o;
            _GetBO0(ref o1, iRow, false);
            BOTable maintb = null;
            maintb = this.SubTable("ES_CAXWriter");
            for (int i = 0; i < maintb.RecordNum; i++)
            {
                // Rows of other rules are skipped. If several rows carry this RuleId, the values
                // of the last one read remain, since the loop runs to the end.
                if (o.RuleId != maintb.GetFldValue<string>("RuleId", i, false))
                {
                    continue;
                }
                // Stored integers are cast straight to the enums, so a value with no matching
                // member is kept as a bare number.
                o.CaxDocType = ((CESEnum_CaxDocType)maintb.GetFldValue<int>("caxDocType", i, false));
                o.TargetDt = maintb.GetFldValue<string>("targetDt", i, false);
                o.TargetDtName = maintb.GetFldValue<string>("targetDtName", i, false);
                o.CaxOpType = (CESEnum_CaxOpType)maintb.GetFldValue<int>("CaxOpType", i, false);
                o.sDts = maintb.GetFldValue<string>("SDTs", i, false);
                o.JoinCond = maintb.GetFldValue<string>("joinCond", i, false);
                o.InputVars = maintb.GetFldValue<string>("inputVars", i, false);
                // Any nonzero stored value means true; _SetBO1_ writes 1 or 0.
                o.IsDistinct = (maintb.GetFldValue<int>("isDistinct", i, false)) != 0;
                o.TopN = maintb.GetFldValue<int>("topN", i, false);
                o.CaxDts = maintb.GetFldValue<string>("CaxDts", i, false);
                o.CaxDtNames = maintb.GetFldValue<string>("CaxDtNames", i, false);
                o.ClassId = maintb.GetFldValue<int>("ClassId", i, false);
            }
            // Fill entries are loaded after the main fields. UseIsNull is then set to true
            // regardless of what was assigned earlier.
            _GetBO1_Fill(o);

            o.UseIsNull = true;
            return o;
        }

        /// <summary>
        /// Rebuilds FillManner from ES_CAXWriterFld. The list is cleared first so a reused object
        /// does not keep old entries, then every row whose ruleId equals the rule's is added in
        /// table order.
        /// </summary>
        private void _GetBO1_Fill(cRuleCadWriter rule)
        {
            rule.FillManner.Clear();

            BOTable tb = null;
            tb = SubTable("ES_CAXWriterFld");
            cRuleCadWriter_Fill ss = null;
            for (int i = 0; i < tb.RecordNum; i++)
            {
                if (tb.GetFldValue<string>("ruleId", i, false) == rule.RuleId)
                {
                    ss = new cRuleCadWriter_Fill();
                    ss.RuleId = tb.GetFldValue<string>("ruleId", i, false);
                    ss.FldId = tb.GetFldValue<string>("fldId", i, false);
                    ss.FldType = tb.GetFldValue<int>("FldType", i, false);
                    ss.Expr = tb.GetFldValue<string>("expr", i, false);
                    ss.Op = (Enum_RuleFillOp)tb.GetFldValue<int>("op", i, false);
                    ss.FldName = tb.GetFldValue<string>("fldName", i, false);
                    rule.FillManner.Add(ss);
                }
            }
        }

        /// <summary>
        /// Copies a rule into the table buffers for a following Add, Update or CheckUnique.
        /// ClearValues must run first so rows from an earlier call do not stay in the buffers.
        /// _SetBO0 then writes the shared rule fields before the CAX fields go into row 0 of
        /// ES_CAXWriter.
        /// </summary>
        private void _SetBO1_(cRuleCadWriter o)
        {
            ClearValues();
            _SetBO0(o);

            //ES1
            int iRow = 0;
            BOTable bot = this.SubTable("ES_CAXWriter");
            // Only ruleId is written with the longer overload, passing OldId next to RuleId; the
            // other fields use the short form with the row index.
            bot.SetFldValue("ruleId", (object)o.RuleId, (object)o.OldId, iRow, null, Enum_FldValueState.normal, true, false);

            bot.SetFldValue("caxDocType", (int)(o.CaxDocType), iRow);
            bot.SetFldValue("targetDt", o.TargetDt, iRow);
            bot.SetFldValue("targetDtName", o.TargetDtName, iRow);
            bot.SetFldValue("CaxOpType", (int)(o.CaxOpType), iRow);
            bot.SetFldValue("SDTs", o.sDts, iRow);
            bot.SetFldValue("joinCond", o.JoinCond, iRow);
            bot.SetFldValue("inputVars", o.InputVars, iRow);
            bot.SetFldValue("isDistinct", o.IsDistinct ? 1 : 0, iRow);
            bot.SetFldValue("topN", o.TopN, iRow);
            bot.SetFldValue("CaxDts", o.CaxDts, iRow);
            bot.SetFldValue("CaxDtNames", o.CaxDtNames, iRow);
            bot.SetFldValue("ClassId", o.ClassId, iRow);

            //ES1Fill
            bot = this.SubTable("ES_CAXWriterFld");
            // Fill entries go to rows 0, 1, 2 and so on, in FillManner order. Each row's ruleId
            // comes from the rule, not from the entry's own RuleId, so every row carries the
            // rule's current id.
            int ii = 0;
            foreach (cRuleCadWriter_Fill f in o.FillManner)
            {
                bot.SetFldValue("ruleId", o.RuleId, ii);
                bot.SetFldValue("fldId", f.FldId, ii);
                bot.SetFldValue("FldType", f.FldType, ii);
                bot.SetFldValue("expr", f.Expr, ii);
                bot.SetFldValue("op", (int)f.Op, ii);
                bot.SetFldValue("fldName", f.FldName, ii);
                ii++;
            }

        }
        /// <summary>
        /// Schema registration happens once, at construction, before any query method can use the
        /// sub-tables.
        /// </summary>
        public cRuleCadWriterRepo()
        {
            Init_();
        }
        /// <summary>
        /// Loads one rule by id. Returns null when the base load reports failure; when no main row
        /// matches, it sets error 35621 and returns null. Otherwise row 0 is turned into an object.
        /// </summary>
        public cRuleCadWriter GetOne(string ruleId)
        {
            ClearValuesAndFilter();

            MainTable.SetFilter("RuleId", ruleId, "=", null, false);
            if (!this.GetOne(false, "", "", true, false)) return null ;
            if (MainTable.RecordNum == 0)
            {
                SetErr(35621);
                return null;
            }
            return _GetBO1(0);
        }
        /// <summary>
        /// Saves a new rule. The rule spec from _get_varNames is computed first; an empty result
        /// counts as failure and the rule's own ErrInfo is copied. An empty RuleId gets one new id
        /// from DBHelper.GetSysId_s for SysIdRuleId before the buffers are filled, so the generated
        /// id is written with the rows. After a successful commit, x is refreshed from the
        /// database.
        /// </summary>
        public bool Add(ref cRuleCadWriter x)
        {
            ClearErr();
            string sSpec = x._get_varNames(m_oConnState);
            if (string.IsNullOrEmpty(sSpec))
            {
                SetErr(x.ErrInfo);
                return false;
            }
            x.RuleSpec = sSpec;
            if (string.IsNullOrEmpty(x.RuleId))
            {
                x.RuleId = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdRuleId, 1);
            }

            _SetBO1_(x);

            bool trans = false;
            try
            {
                BeginTrans(ref trans);
                // When the base Add fails, the method returns at once; the finally block still
                // calls EndTrans with the current flag.
                if (!Add(false,"",true))
                {
                    return false;
                }
                // Logged inside the transaction, before the commit, with message 35616 filled in
                // with the rule name.
                LogAction(35615, GetErrMsg(35616, x.RuleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "");
                bool b = CommitTrans(ref trans);
                if (b)
                {
                    x.RefreshByDB_();
                }
                return b;
            }
            catch (System.Exception ex)
            {
                SetErr("Error in cRuleCaxWriter.Add: " + ex.Message, CESEnum_ErrType.Customed);
                // An exception sets a custom error and rolls back before EndTrans runs in the
                // finally block.
                RollbackTrans(ref trans);
                return false;
            }
            finally
            {
                EndTrans(trans);
            }
        }

        /// <summary>
        /// Same sequence as Add, but RuleId is kept as given rather than generated, and the base
        /// Update is called instead of the base Add.
        /// </summary>
        public bool Update(ref cRuleCadWriter x, string replaceDtName = "", string replaceFldNames = "")
        {
            ClearErr();
            string sSpec = x._get_varNames(m_oConnState);
            if (string.IsNullOrEmpty(sSpec))
            {
                SetErr(x.ErrInfo);
                return false;
            }
            x.RuleSpec = sSpec;

            _SetBO1_(x);


            bool trans = false;
            try
            {
                BeginTrans(ref trans);
                if (!Update(false, "", false, ""))
                {
                    return false;
                }
                // Logged as action 35619 inside the transaction, before the commit, with message
                // 35620 filled in with the rule name.
                LogAction(35619, GetErrMsg(35620, x.RuleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "");
                bool b = CommitTrans(ref trans);
                if (b)
                {
                    x.RefreshByDB_();
                }
                return b;
            }
            catch (System.Exception ex)
            {
                SetErr("Error in cRuleCaxWriter.Update: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(trans);
            }
        }

        /// <summary>
        /// Returns false when the delete or the commit fails or an exception is thrown. The filter
        /// is set before the transaction begins.
        /// </summary>
        public bool Delete(string ruleId)
        {
            bool trans = false;
            try
            {
                ClearValuesAndFilter();
                this.MainTable.SetFilter("RuleId", ruleId, "=");
                BeginTrans(ref trans);
                if (!Delete(true, false, true))
                {
                    return false;
                }
                // The log entry carries only the id, since no rule object is loaded here.
                LogAction(35617, GetErrMsg(35618, ruleId), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "");
                bool b = CommitTrans(ref trans);
                return b;
            }
            catch (System.Exception ex)
            {
                SetErr("Error in cRuleCaxWriter.Delete: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(trans);
            }
        }

        /// <summary>
        /// Fills the buffers from x and checks row 0 of the main table. On failure, the table's
        /// error info becomes the repository error and its description is returned through msg,
        /// which stays untouched on success.
        /// </summary>
        public bool CheckUnique(cRuleCadWriter x, ref string msg)
        {
            try
            {
                _SetBO1_(x);
                bool b = this.MainTable.CheckUnique(0);
                if (!b)
                {
                    SetErr(MainTable.ErrInfo);
                    msg = MainTable.ErrDescription;
                }
                return b;
            }
            catch (System.Exception ex)
            {
                SetErr("Error in cRuleCaxWriter.CheckUnique:"+ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }
        /// <summary>
        /// Runs a rule and returns the description from ExportCax, or an empty string on any
        /// failure. An empty ruleId or a missing rule returns early. ruleName is set as soon as the
        /// rule loads, but targetDt only after a successful export.
        /// </summary>
        public string Execute(string ruleId, object caller,ref string targetDt,ref string ruleName)
        {
            try
            {
                if(string.IsNullOrEmpty(ruleId))
                {
                    return "";
                }
                cRuleCadWriter ru = this.GetOne(ruleId);
                if(ru==null)
                {
                    return "";
                }
                ruleName = ru.RuleName;

                string sCaxDbFile = "";
                string sCaxDt = "";
                // CAX data is fetched only when the rule names CAX tables or a target table;
                // otherwise sCaxDbFile stays empty when passed to ExportCax.
                if(!string.IsNullOrEmpty(ru.CaxDts) || !string.IsNullOrEmpty(ru.TargetDt))
                {
                    // The local database file is caxdb.db in the user's work directory; for
                    // example, a work directory C:\w gives C:\w\caxdb.db on Windows. GetCAXData
                    // receives it by reference and may change it.
                    sCaxDbFile = this.m_oConnState.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar + "caxdb.db";
                    sCaxDt = ru.CaxDts;
                    // sCaxDt starts as CaxDts and is passed by reference with TargetDt and a comma
                    // separator, so the table list handed to GetCAXData can include the target
                    // table.
                    Pubfunc.f_appItemToList(ru.TargetDt, ref sCaxDt, ",", false);
                    CaxFunc.GetCAXData(caller, (int)ru.CaxDocType, sCaxDt, ref sCaxDbFile);
                }

                // A new agent is connected with this repository's connection state and initialised
                // for the current user before the export.
                cRuleAgent agent = new cRuleAgent();
                agent.Connect(this.m_oConnState);
                agent.InitForApp("",this.m_oConnState.loginInfo.userId);
                string desc = agent.ExportCax(ru, sCaxDbFile,caller);
                if (string.IsNullOrEmpty(desc)) 
                { 
                    SetErr(agent.ErrInfo);
                    return "";
                }
                targetDt = ru.TargetDt;

                return desc;
            }
            catch (System.Exception ex)
            {
                SetErr("Error in cRuleCaxWriterRepo.Execute: " + ex.Message, CESEnum_ErrType.Customed);
                return "";
            }
        }


        /// <summary>
        /// Lists CAX writer rules. The main table is limited to RuleType 10, and a nonzero
        /// caxDocType adds a CaxDocType filter on ES_CAXWriter and clears noWC; zero means all
        /// document types. Each loaded main row is then turned into a rule with _GetBO1.
        /// </summary>
        public cRuleCadWriters GetAll(CESEnum_CaxDocType caxDocType)
        {
            ClearValuesAndFilter();

            MainTable.SetFilter("RuleType", 10, "=");
            bool noWC = true;
            if ((int)caxDocType != 0)
            {
                BOTable bot = this.SubTable("ES_CAXWriter");
                bot.SetFilter("CaxDocType", (int)caxDocType);
                noWC = false;
            }
            // The column string RuleId,RuleName,Op,UpdTime is passed to the base GetList; a failed
            // load returns null rather than an empty list.
            if (!this.GetList(false, false, "", noWC, "RuleId,RuleName,Op,UpdTime")) return null;
            cRuleCadWriters objs = new cRuleCadWriters();
            cRuleCadWriter item = null;
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                item = this._GetBO1(i);
                objs.Add(item);
            }
            return objs;
        }
        /// <summary>
        /// Like GetAll, with an optional class filter on Path. classId is applied only when docType
        /// is nonzero; for example, classId 7 gives the pattern %.7.%, which matches paths
        /// containing .7. as a segment.
        /// </summary>
        public cRuleCadWriters GetList(CESEnum_CaxDocType docType, Int32 classId)
        {
            ClearValuesAndFilter();

            MainTable.SetFilter("RuleType", 10, "=");
            bool noWC = true;
            if ((int)docType != 0)
            {
                BOTable bot = this.SubTable("ES_CAXWriter");
                bot.SetFilter("CaxDocType", docType);
                if (classId != 0)
                {
                    bot.SetFilter("Path", "%." + classId + ".%", "like");
                }
                noWC = false;
            }
            if (!this.GetList(false, false, "", noWC, "RuleId,RuleName,Op,UpdTime")) return null;
            cRuleCadWriters objs = new cRuleCadWriters();
            cRuleCadWriter item = null;
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                item = this._GetBO1(i);
                objs.Add(item);
            }
            return objs;
        }
    }
}
