/*
 * Merges workflow form data between cases when work moves between tasks. OprEvtNewWis creates work
 * items and cases for the next task, copying source rows through RealMergeDatas and RealMergeFlds
 * into buffered BOTables that are flushed together near the end. _FindPossibleSubOfJoint and
 * _MergerInTransForm match and collapse cases at joint and transfer points. _GetSavePrompt and
 * _GetUserNames build the text shown after a save. Several methods share lazily created members of
 * the class (stdAutoIdRepo, stdAutoIds, casePicRepo, noticeBuffer), so their state carries across
 * calls on the same instance.
 */
using System;
using System.Text; // For StringBuilder
using System.Collections.Generic; // For List
using System.Collections; // For ArrayList
using System.Data.Common;
using System.Reflection;
using CLDBCommon;
using System.Web;

    public partial class cProcInstRepo : BOSet1
    {
        /// <summary>
        /// Finds the instance work items among DestWiId whose joint-condition field values equal
        /// those stored locally for WiId, returning their WiIds and RcIds as comma lists. Example:
        /// conditions on field 11 in table 3 and field 12 in table 5 give aliases T3 and T5,
        /// FldKeyList "F11,F12" and local condition "T3.kk=? and T5.kk=?".
        /// </summary>
        private void _FindPossibleSubOfJoint(cWfTask TmplTask, string DestOper,
            string DestTid, string WiId, string DestWiId, ref string RetSubWiIds, ref string RetSubRcIds) // 以实例数据库为准
        {
            RetSubWiIds = "";
            RetSubRcIds = "";

            ESRtTables SRtTables = this.GetTaskRtTables(TmplTask.RtId);
            ESRtTable MainRtTable = new ESRtTable();
            ESRtField TmpField = null;
            string FldList = "";
            string WiSetList = "";
            string WhereCondition = "";
            string TableList = "";
            string AsNmae = "";
            string TopSel = "";
            string TopWi = "";
            string FldKeyList = "";
            string WiIdParams = "";
            List<string> TableNames = new List<string>();
            CLDBCommon.cESParams _parObj = new CLDBCommon.cESParams();
            CLDBCommon.cESParams _wiParObj = new CLDBCommon.cESParams();

            // One alias "T<RttId>" is kept per distinct table, so several conditions on the same
            // table share one FROM entry, one kk parameter and one join.
            foreach (CESType_wftJointCond oCond in TmplTask.JointConds)
            {
                TmpField = SRtTables.FindFld(oCond.RtfId);
                MainRtTable = SRtTables.ItemById(TmpField.RttId);

                AsNmae = "T" + TmpField.RttId.ToString();
                Pubfunc.f_appItemToList("F" + TmpField.Id.ToString(), ref FldKeyList, ",", false);
                if (!TableNames.Contains(AsNmae))
                {
                    Pubfunc.f_appItemToList(AsNmae, ref WiSetList, ",", false);
                    Pubfunc.f_appItemToList(AsNmae + ".kk=?", ref WhereCondition, " and ", false);
                    // One kk parameter is added per new alias, matching the one "?" appended to
                    // WhereCondition just above, so parameter order follows alias order.
                    DBHelper.SetCol(ref _parObj, "kk", WiId, CLDBCommon.ESDataTypes.esString, false);
                    Pubfunc.f_appItemToList(MainRtTable.Name + "_wi as " + AsNmae, ref TableList, ",", false);
                    // The first table becomes the anchor: its WiId and RcId columns head the
                    // instance select, and only it carries the IN filter over DestWiId.
                    if (TableNames.Count == 0)
                    {
                        TopSel = AsNmae + ".ExcelServerWiId," + AsNmae + ".ExcelServerRcId";
                        // Each id in DestWiId gets its own "?" and parameter, e.g. "a,b" gives "in
                        // (?,?)" with parameters a then b.
                        foreach (string _wiId in DestWiId.Split(','))
                        {
                            if (!String.IsNullOrEmpty(WiIdParams))
                            {
                                WiIdParams += ",";
                            }
                            WiIdParams += "?";
                            DBHelper.SetCol(ref _wiParObj, "wiId", _wiId, CLDBCommon.ESDataTypes.esString, false);
                        }
                        TopWi = AsNmae + ".ExcelServerWiId in (" + WiIdParams + ")";
                    }
                    TableNames.Add(AsNmae);
                }
                Pubfunc.f_appItemToList("F" + TmpField.Id.ToString(), ref FldList, ",", false);
                // Columns are aliased "F<id>" so that RecAbstract over FldKeyList reads the
                // instance rows the same way as the local row.
                Pubfunc.f_appItemToList(AsNmae + "." + TmpField.RealName + " as F" + TmpField.Id.ToString(), ref TopSel, ",", false);
            }
            // 查询主表里的汇合子项
            string sql = "";
            sql = string.Format(@"select {0} from {1} where {2}",
                         FldList,
                         WiSetList,
                         WhereCondition); // 条件   Out3_wi as T3,Out3_wi as T5
            // Only the first local row is abstracted into Flds; the method throws if there is
            // none.
            CLDBCommon.IESRecordset rs = m_oDba2Local.ExecQuery(sql, _parObj, null);
            String Flds = "";
            using (rs)
            {
                if (rs.eof)
                {
                    ThrowError("Error in cProcIns._FindPossibleSubOfJoint: No data in Local DB, " + sql);
                }
                Flds = DBHelper.RecAbstract(rs, FldKeyList, m_oDba2Local.DBMSType, true, ",");
            }
            if (TableNames.Count > 1)
            {
                // Every extra alias is joined to the first one on ExcelServerWiId, so all columns
                // of one result row belong to the same work item; these joins add no parameters.
                for (int i = 1; i < TableNames.Count; i++)
                {
                    TopWi += string.Format(" and {0}.ExcelServerWiId={1}.ExcelServerWiId", TableNames[0], TableNames[i]);
                }
            }

            // 在实例库里查找
            sql = string.Format(@"select {0} from {1} where {2}",
                TopSel,
                TableList,
                TopWi);
            // The instance query uses only the wiId parameters in _wiParObj, whose order matches
            // the "?" marks in TopWi.
            rs = m_oDba.ExecQuery(sql, _wiParObj, null);
            if (rs.eof)
            {
                ThrowError("Error in cProcIns._FindPossibleSubOfJoint: 候选汇合子项在 _wi 表中无数据, " + sql);
            }
            // Rows whose abstract differs from Flds are skipped; each match appends its work item
            // and case ids, so several candidates can be returned.
            while (!rs.eof)
            {
                string hh = DBHelper.RecAbstract(rs, FldKeyList, m_oDba.DBMSType, true, ",");
                if (hh != Flds)
                {
                    rs.MoveNext();
                }
                else
                {
                    Pubfunc.f_appItemToList(rs.get_fieldsText("ExcelServerWiId", null), ref RetSubWiIds, ",", false);
                    Pubfunc.f_appItemToList(rs.get_fieldsText("ExcelServerRcId", null), ref RetSubRcIds, ",", false);
                    rs.MoveNext();
                }
            } // end while
        }
		
		/// <summary>
        /// 合并转填任务过程中新生成的子选项
        /// </summary>
        /// <param name="RtIdList"></param>
        /// <param name="OldRcIds">在NewRcId之前备转填过来的案例编号</param>
        /// <param name="NewRcId">新生</param>
        /// <param name="IfGenUidFilled"></param>
        /// <param name="WtStart"></param>
        private void _MergerInTransForm(string RtIdList, string OldRcIds, string NewRcId,string IfGenUidFilled, cWfTask WtStart)
        {
            // With no earlier cases there is nothing to merge, so the method returns before any
            // lookup.
            if (String.IsNullOrEmpty(OldRcIds))
            {
                return;
            }
            if (WtStart == null)
            {
                ThrowError("Error in cProcInst._MergerInTransForm: 未给定接入点任务");
            }
            // The transfer task that feeds the entry task WtStart is read from the local workflow
            // definitions; its DataTrans marks the fields that must not be overwritten.
            cWorkflowRepo dba = new cWorkflowRepo();
            dba.Connect(m_oDba2Local);
            cWfTask WtInTrans = dba.GetInTransTask(WtStart.TId);
            if (WtInTrans == null)
            {
                ThrowError(string.Format("找不到转填到接入点 {0} 之前的转填任务.", WtStart.TName));
            }
            string sql = "";
            // Only the first id in OldRcIds is the source case t0 whose column values are copied
            // into NewRcId.
            string OldRcId = OldRcIds.Split(',')[0];
            // The UPDATE ... FROM form differs by dialect: SQL Server names the alias after
            // UPDATE, while others name the table with its alias there. The two "?" are bound in
            // order: t (NewRcId) first, then t0 (the first old case).
            string SqlTmpl = "update t set {0} from {1} as t,{1} as t0 where t.ExcelServerRcId=? and t0.ExcelServerRcId=?";
            if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SqlServer)
            {
                SqlTmpl = "update {1} as t set {0} from {1} as t0 where t.ExcelServerRcId=? and t0.ExcelServerRcId=?";
            }
            CLDBCommon.cESParams _parObj = new CLDBCommon.cESParams();
            DBHelper.SetCol(ref _parObj, "rcId", NewRcId, CLDBCommon.ESDataTypes.esString, false);
            DBHelper.SetCol(ref _parObj, "rcId0", OldRcId, CLDBCommon.ESDataTypes.esString, false);

            string FldExpr = "";
            ESRtTables SRtTables = this.GetTaskRtTables(RtIdList);
            foreach (ESRtTable Rttb in SRtTables)
            {
                // Only created tables in simple style take part in the copy.
                if (Rttb.Created && Rttb.Style == CESEnum_TabStyle.simple)
                {
                    Rttb.GetExcuBOTable(m_oDba.DBMSType, "", false);
                    FldExpr = "";
                    foreach (ESRtField Rtf in Rttb.Fields)
                    {
                        // Fields handled by the transfer rules keep the values already in the new
                        // case; each other field gets "col=t0.col".
                        if (!WtInTrans.DataTrans.ContainsId(Rtf.Id))
                        {
                            if (!String.IsNullOrEmpty(FldExpr))
                            {
                                FldExpr += ",";
                            }
                            FldExpr += string.Format("{0}=t0.{0}", Rtf.RealName, Rtf.RealName);
                        }
                    }
                    // If every field of a table is covered by the transfer rules, FldExpr stays
                    // empty and no update is run for that table.
                    if (!String.IsNullOrEmpty(FldExpr))
                    {
                        sql = string.Format(SqlTmpl, FldExpr, Rttb.RefName);
                        m_oDba.ExecSql(ref sql, _parObj);
                    }
                }
            }
            // 替换_wi中系统栏位的RcId
            _parObj.Clear();
            DBHelper.SetCol(ref _parObj, "newRcId", NewRcId, CLDBCommon.ESDataTypes.esString, false);
            string[] a_OldRcIds = OldRcIds.Split(',');
            string FldExpr4 = "";
            for (int i = 0; i < a_OldRcIds.Length; i++)
            {
                if (i > 0)
                {
                    FldExpr4 += ",";
                }
                FldExpr4 += "?";
                DBHelper.SetCol(ref _parObj, "oldRcId", a_OldRcIds[i], CLDBCommon.ESDataTypes.esString, false);
            }

            // Work items of every old case are moved onto NewRcId; the formatted string uses only
            // FldExpr4 for its IN list.
            sql = "update ES_WorkItem set rcId=? where RcId in ({1})";
            sql = string.Format(sql, NewRcId, FldExpr4);
            m_oDba.ExecSql(ref sql, _parObj);

            foreach (ESRtTable Rttb in SRtTables)
            {
                if (Rttb.Created)
                {
                    sql = "update {0} set ExcelServerRcId=? where ExcelServerRcId in ({2})";
                    // Each _wi table is repointed to NewRcId; the table name is bracketed for the
                    // current DBMS.
                    sql = string.Format(sql, SqlHelper.AddSquareBrackets(Rttb.Name + "_wi", m_oDba.DBMSType), NewRcId, FldExpr4);
                    m_oDba.ExecSql(ref sql, _parObj);

                    // Data rows of the old cases are then removed, and "<>?" keeps the new case's
                    // own rows in case NewRcId is listed in OldRcIds.
                    sql = "delete {0} where ExcelServerRcId<>? and ExcelServerRcId in ({1})";
                    sql = string.Format(sql, Rttb.RefName, FldExpr4);
                    m_oDba.ExecSql(ref sql, _parObj);
                }
            }
            // Old case records are removed last, again keeping NewRcId through the "<>?" test.
            sql = "delete from ES_RepCase where RcId<>? and RcId in ({0})";
            sql = string.Format(sql, FldExpr4);
            m_oDba.ExecSql(ref sql, _parObj);
        }
        
        /// <summary>
        /// Creates the work items for the task before the next one and, per source data row, new
        /// cases and work items for the next task WtBefTask.TIdNew, copying field values into its
        /// tables. Returns a comma list of new work item ids, or "" when WhichFld is empty or the
        /// source query has no rows.
        /// </summary>
        private string OprEvtNewWis(cWfTask WtBefTask, CESType_Operator OpOperator,
		    string WhichFld, string WhichWfId, string TargetUserName, string BefWiId, string fqwiid = "", string IfGenUidFilled = "")
		{
			if (String.IsNullOrEmpty(WhichFld)) 
		    {
		        return "";
		    }
            CLDBCommon.IESRecordset rs = null;
            try
            {
                #region //---DataMgr
                // For a non-parallel task DestTasks holds WhichFld as one entry and one work item
                // is made; for a parallel task WhichFld is a comma list of user ids and each id
                // gets one.
                string[] WiIds = null;
                string[] DestTasks = new string[] { WhichFld };
                int DealAccountNum = 1;
                cWorkItem CurWi = null;
                ESUser User = null;
                ESUsers Users = null;
                ESUserRepo _dba = null;
                CESEnum_wfMean SelfCondMean = CESEnum_wfMean.DistinctName;
                string _selfFldIdList = "";
                string _selfFldIds = "";
                string[] a_selfFldIdList = null;
                int i = 0;
                //---创建新案例和工作项-----------------------------------------------------------------
                if (WtBefTask.Flag == CESEnum_wftaskCoManner.parallel)
                {
                    DestTasks = WhichFld.Split(',');
                    DealAccountNum = DestTasks.Length;
                    // Only the first byField scope is used. Its scope field ids are mapped through
                    // DataTrans to destination column names "F<RtfIdTo>", so the starter value can
                    // later be read from the copied row.
                    foreach (CESType_wftAuthScope AtlScope in WtBefTask.Auth.Scopes)
                    {
                        if (AtlScope.ScopeType == CESEnum_wfScopeType.byField)
                        {
                            _dba = new ESUserRepo();
                            _dba.Connect(m_oConnState, "", "");
                            Users = _dba.GetUserInfos(WhichFld);
                            _selfFldIdList = AtlScope.RtfIds;
                            SelfCondMean = AtlScope.RtfMeaning;
                            a_selfFldIdList = _selfFldIdList.Split(',');
                            for (i = 0; i < a_selfFldIdList.Length; i++)
                            {
                                foreach (CESType_wftDataTran DataTran in WtBefTask.DataTrans)
                                {
                                    if (DataTran.RtfIdFrom.ToString() == a_selfFldIdList[i])
                                    {
                                        Pubfunc.f_appItemToList("F" + DataTran.RtfIdTo.ToString(), ref _selfFldIds, ",", false);
                                        break;
                                    }
                                }
                            }
                            break;
                        }
                    }
                }
                // Ids for all work items of the task before are reserved in one call and split, so
                // WiIds[i] belongs to DestTasks[i].
                WiIds = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdWiId, DealAccountNum).Split(',');
                for (i = 0; i < DealAccountNum; i++)
                {
                    CurWi = this._CreateWi(OpOperator, WtBefTask, WiIds[i], WhichWfId, BefWiId, TargetUserName, "",
                        DateTime.MinValue, DateTime.MinValue, "", false, "", false);
                    this.wiRepo.addWi(CurWi);
                }
                // The rule check runs after those work items are created, so the error is raised
                // with them already added to wiRepo.
                if (WtBefTask.DataTrans.Count == 0)
                {
                    ThrowError(string.Format("工作流定义错误，任务 {0} 未定义数据传递规则，无法传递到下一步。", WtBefTask.TName));
                }
                #endregion //DataMgr Section
                //---找出上一步骤的信息----------------------------------------------------
                bool ExistInDesc = String.IsNullOrEmpty(fqwiid);
                string sql = "";
                CLDBCommon.cESParams parObj = new CLDBCommon.cESParams();
                if (ExistInDesc == true)
                {
                    sql = WtBefTask.DataTrans.GenSqlToGetCopyData_Simple(BefWiId);
                    rs = m_oDba2Server.ExecQuery(sql, parObj, null);
                }
                else
                {
                    sql = WtBefTask.DataTrans.GenSqlToGetCopyData_Complex(fqwiid);
                    rs = m_oDba2Local.ExecQuery(sql, parObj, null);
                }
                if (rs.eof)
                {
                    return "";
                }
                CLDBCommon.DBMSTypes RecDBMSType = ExistInDesc ? m_oDba.DBMSType : (CLDBCommon.DBMSTypes)(-1);

                cWorkflowRepo dbaWorkflow = new cWorkflowRepo();
                dbaWorkflow.Connect(m_oDba2Local);
                cWorkflow Wf = dbaWorkflow.GetOneWorkflow(WtBefTask.RtIdNew, WtBefTask.TIdNew);
                cWfTask TmplTask = Wf.Tasks.ItemById(WtBefTask.TIdNew);

                DateTime DlDate = DateTime.MinValue;
                DateTime RmdTime = DateTime.MinValue;
                // A fixed deadline is computed once for all cases; a field-based deadline
                // (fldtime) is computed per case later from that case's copied data.
                if (TmplTask.DLType.IfDeadLine != CESEnum_wfdlType.noDeadline && TmplTask.DLType.IfDeadLine != CESEnum_wfdlType.fldtime)
                {
                    CalcDeadline(TmplTask, ref DlDate, ref RmdTime, fqwiid);
                }
                // 是接入点任务
                bool IfCopyInFastWi = (TmplTask.TType == CESEnum_wfTaskType.InTask || TmplTask.TType == CESEnum_wfTaskType.startTask);
                #region // fastWi
                if (IfCopyInFastWi == false)
                {
                    Pubfunc.f_appItemToList(TmplTask.TName, ref noticeBuffer.Text1, ",", false);
                    Pubfunc.f_appItemToList(WhichFld, ref noticeBuffer.Text2, ",", false);
                    Pubfunc.f_appItemToList(WhichFld, ref noticeBuffer.Text3, "|", false);
                }
                #endregion

                bool OnlyMainRtTable = IfCopyInFastWi;
                // RtTable相关
                ESRtTables SRtTables = this.GetTaskRtTables(WtBefTask.RtIdNew);
                ESRtTable WorkRtTable = null;
                BOTable WorkBo = null;
                BOTable WiBo = null;
                BOTable MainBo = null;
                TmplTask.RtName = SRtTables.Item(0).RtName;
                bool OnlySimpleCases = true; // 只有简单格式的表单
                int MainRtTableId = 0;
                // FldKeys lists the key columns that group source rows into cases, and
                // MainRtTableId is set to the table those keys come from.
                string FldKeys = WtBefTask.DataTrans.GenSqlToApplyTranData(ref MainRtTableId);
                string OldKeys = "", CurKeys = "", rcId = "", wiId = "";
                string rcIdList = "", wiIdList = "";
                string AllRcIds = "", AllWiIds = "";
                cRepCase RepCase = null;
                cWorkItem NewWi = null;
                int CaseNum = 0;
                string[] rcids = null;
                string[] cids = null;
                List<int> tempRttList = WtBefTask.DataTrans.GetAllDistinctRttIdTos;
                Dictionary<int, BOTable> BoCol = new Dictionary<int, BOTable>();
                Dictionary<int, BOTable> WiBoCol = new Dictionary<int, BOTable>();
                Dictionary<int, BOTable> mainBoCol = new Dictionary<int, BOTable>();
                Dictionary<string, fqwdHelper> FQWDHelper = new Dictionary<string, fqwdHelper>();

                // Three buffers are prepared for each destination table: the server data table,
                // its _wi table and, for start and entry tasks, the local table. Rows accumulate
                // in them and are written after the loop.
                foreach (int _id in tempRttList)
                {
                    WorkRtTable = SRtTables.ItemById(_id);
                    if (WorkRtTable.Style != CESEnum_TabStyle.simple)
                        OnlySimpleCases = false;

                    WorkBo = WorkRtTable.GetExcuBOTable(m_oDba.DBMSType, "", false);
                    WorkBo.JoinTrans(m_oDba2Server);
                    BoCol.Add(_id, WorkBo);
                    WiBo = WorkRtTable.GetExcuBOTable(m_oDba.DBMSType, "_wi", false);
                    WiBo.JoinTrans(m_oDba2Server);
                    WiBoCol.Add(_id, WiBo);

                    if (OnlyMainRtTable == true)
                    {
                        MainBo = WorkRtTable.GetBOTable();
                        MainBo.JoinTrans(m_oDba2Local);
                        mainBoCol.Add(_id, MainBo);
                    }
                }

                string FQWDTableName = "";
                string ZgdAccUids = "";
                Dictionary<int, string> TmpAutoFlds = null;
                string _starterUids = "";
                int SelfAccCond = -1;
                string CaseDesc = IfGenUidFilled;
                // Each source row either opens new cases or, when its key equals the previous
                // row's and some table is not simple, only adds detail rows to the last case.
                // Example: keys K1, K1, K2 give cases for rows one and three, with row two's
                // detail rows under the last case of K1.
                while (!rs.eof)
                {
                    CurKeys = DBHelper.RecAbstract(rs, FldKeys, RecDBMSType, true, ",");
                    if (CurKeys != OldKeys || OnlySimpleCases == true)
                    {
                        SelfAccCond = -1;
                        // If the starter value matches one destination user by name or login,
                        // SelfAccCond is that user's index and only one case is made, routed to
                        // that user.
                        if (Users != null)
                        {
                            _starterUids = DBHelper.RecAbstract(rs, _selfFldIds, RecDBMSType, false, "");
                            if (!string.IsNullOrEmpty(_starterUids))
                            {
                                for (int tempId = 0; tempId < DestTasks.Length; tempId++)
                                {
                                    User = Users.ItemById(int.Parse(DestTasks[tempId]));
                                    switch (SelfCondMean)
                                    {
                                        case CESEnum_wfMean.DistinctName:
                                            if (User.Name == _starterUids)
                                            {
                                                SelfAccCond = tempId;
                                            }
                                            break;
                                        case CESEnum_wfMean.Login:
                                            if (User.Login == _starterUids)
                                            {
                                                SelfAccCond = tempId;
                                            }
                                            break;
                                    }
                                    if (SelfAccCond != -1)
                                    {
                                        break;
                                    }
                                }
                            }
                        }
                        // With no match, one case is created per destination user.
                        CaseNum = DealAccountNum;
                        if (SelfAccCond != -1)
                        {
                            CaseNum = 1;
                        }
                        //---新建案例
                        rcIdList = DBHelper.GetSysId_s(m_oDba2Server, CESEnum_SysId.SysIdRcId, CaseNum);
                        wiIdList = DBHelper.GetSysId_s(m_oDba2Server, CESEnum_SysId.SysIdWiId, CaseNum);
                        rcids = rcIdList.Split(',');
                        cids = wiIdList.Split(',');
                        Pubfunc.f_appItemToList(rcIdList, ref AllRcIds, ",", false);
                        Pubfunc.f_appItemToList(wiIdList, ref AllWiIds, ",", false);
                        CaseDesc = "";
                        // The case description joins the values of the index fields of the row; if
                        // none has a value, IfGenUidFilled is used.
                        foreach (CESType_wftDataTran DataTran in WtBefTask.DataTrans)
                        {
                            if (DataTran.IfIndex == 1)
                            {
                                Pubfunc.f_appItemToList(DBHelper.RecAbstract(rs, "F" + DataTran.RtfIdTo.ToString(), RecDBMSType, false, ","), ref CaseDesc, ",", false);
                            }
                        }
                        if (string.IsNullOrEmpty(CaseDesc))
                        {
                            CaseDesc = IfGenUidFilled;
                        }
                        for (int i_Wis = 0; i_Wis < CaseNum; i_Wis++)
                        {
                            // When no user was matched, case i goes to user i; SelfAccCond is
                            // reset at the end of each pass.
                            if (SelfAccCond == -1)
                            {
                                SelfAccCond = i_Wis;
                            }
                            rcId = rcids[i_Wis];
                            wiId = cids[i_Wis];
                            RepCase = new cRepCase();
                            RepCase.Id = rcId;
                            // The new case is linked to the work item of the task before that was
                            // created for the same user.
                            RepCase.WiId = WiIds[SelfAccCond];
                            RepCase.RtId = WtBefTask.RtIdNew;
                            RepCase.Filler = OpOperator;
                            RepCase.LstFiller = OpOperator;
                            RepCase.State = (int)CESEnum_caseState.normal;
                            RepCase.Desc = CaseDesc;
                            this.caseRepo.AddCase(ref RepCase, false);
                            NewWi = this._CreateWi(OpOperator, TmplTask, wiId, WhichWfId, rcId, WiIds[SelfAccCond], DestTasks[SelfAccCond],
                                DlDate, RmdTime, CaseDesc, false, "", true);
                            WorkRtTable = SRtTables.ItemById(MainRtTableId);
                            WorkBo = BoCol[MainRtTableId];
                            if (IfCopyInFastWi == true)
                            {
                                FQWDTableName = Pubfunc.GetRndName();
                                fqwdHelper fqwh = new fqwdHelper();
                                fqwh.TableName = FQWDTableName;
                                fqwh.WiId = wiId;
                                fqwh.RcId = rcId;
                                fqwh.TId = TmplTask.TId;
                                fqwh.Operator = DestTasks[SelfAccCond];
                                FQWDHelper.Add(FQWDTableName, fqwh);
                                // The local row is written at once, so the fldtime deadline read
                                // through FQWDTableName can see its values.
                                if (OnlyMainRtTable == true)
                                {
                                    // 在栏位备选列表中复制数据
                                    MainBo = mainBoCol[MainRtTableId];
                                    this.RealMergeFlds(rs, MainBo, WtBefTask, WorkRtTable, FQWDTableName);
                                    MainBo.Add2DB(-1, "", true, -1, false, true);
                                    if (TmplTask.DLType.IfDeadLine == CESEnum_wfdlType.fldtime)
                                    {
                                        DlDate = DateTime.MinValue;
                                        RmdTime = DateTime.MinValue;
                                        CalcDeadline(TmplTask, ref DlDate, ref RmdTime, FQWDTableName);
                                        NewWi.DlDate = DlDate;
                                        NewWi.RmdTime = RmdTime;
                                    }
                                }
                            }
                            if (WtBefTask.IfSendSms ||
                                WtBefTask.IfSendEmail ||
                                WtBefTask.IfSendNews ||
                                WtBefTask.IfSendWxAndDing)
                            {
                                _CreateWi_Notice(OpOperator, WtBefTask, ref NewWi, fqwiid, CaseDesc, null, null, null, null, CESEnum_ImQSourceType.wfTodo);
                            }
                            // The new work item is added before the data rows, after the task
                            // before's notices have been attached to it.
                            this.wiRepo.addWi(NewWi);

                            //'插入回填数据
                            try
                            {
                                // The data row goes first so its generated auto-id values are kept
                                // in TmpAutoFlds and reused by the _wi row written next.
                                this.RealMergeDatas(rs, WorkBo, BefWiId, rcId, wiId, WtBefTask, WorkRtTable, OpOperator, ref TmpAutoFlds, fqwiid, false, TmplTask.Flds);
                            }
                            catch (Exception Ex)
                            {
                                throw new ESProgException(String.Format("模板 \"{0}\": {1}", WorkRtTable.RtName, Ex.Message));
                            }

                            // Only normal and start tasks list the new work item in the result
                            // here; entry tasks return the work items of their following tasks
                            // instead.
                            if (TmplTask.TType == CESEnum_wfTaskType.normalTask || TmplTask.TType == CESEnum_wfTaskType.startTask) //这个工作项只有一个人需要参与
                            {
                                Pubfunc.f_appItemToList(wiId, ref ZgdAccUids, ",", false);
                                //---快速打开 ---------------------
                                if (WtBefTask.QuickOpen == true && Pubfunc.f_itemExists(OpOperator.UserId.ToString(), DestTasks[SelfAccCond], ",") == true)
                                {
                                    Pubfunc.f_appItemToList(rcId + ":" + wiId, ref noticeBuffer.Text5, ",", false);
                                }
                                //---发邮件和短信
                                if (TmplTask.IfSendSms == true || TmplTask.IfSendEmail == true || TmplTask.IfSendNews == true || TmplTask.IfSendWxAndDing == true)
                                {
                                    if (IfCopyInFastWi)
                                    {
                                        _CreateWi_Notice(OpOperator, TmplTask, ref NewWi, FQWDTableName, CaseDesc, null, null, rs, TmpAutoFlds, CESEnum_ImQSourceType.wfTodo);
                                    }
                                    else
                                    {
                                        _CreateWi_Notice(OpOperator, TmplTask, ref NewWi, fqwiid, CaseDesc, null, null, rs, TmpAutoFlds, CESEnum_ImQSourceType.wfTodo);
                                    }
                                }
                            }
                            WiBo = WiBoCol[MainRtTableId];
                            //'插入回填数据
                            this.RealMergeDatas(rs, WiBo, BefWiId, rcId, wiId, WtBefTask, WorkRtTable, OpOperator, ref TmpAutoFlds, fqwiid, true, TmplTask.Flds);
                            // 生成其它栏位
                            foreach (int _id in BoCol.Keys)
                            {
                                WorkRtTable = SRtTables.ItemById(_id);
                                if (WorkRtTable.Style == CESEnum_TabStyle.simple && WorkRtTable.Id != MainRtTableId)
                                {
                                    WiBo = WiBoCol[_id];
                                    this.RealMergeDatas(rs, WiBo, BefWiId, rcId, wiId, WtBefTask, WorkRtTable, OpOperator,
                                        ref TmpAutoFlds, fqwiid, false, TmplTask.Flds);
                                    if (OnlyMainRtTable)
                                    {
                                        MainBo = mainBoCol[_id];
                                        this.RealMergeFlds(rs, MainBo, WtBefTask, WorkRtTable, FQWDTableName);
                                    }
                                }
                            } // for 插入其它栏位
                            SelfAccCond = -1; // 复位
                        }
                    }
                    // Tables that are not simple take a row for every source row, under the rcId
                    // and wiId of the last case created.
                    foreach (int _id in BoCol.Keys)
                    {
                        WorkRtTable = SRtTables.ItemById(_id);
                        if (WorkRtTable.Style != CESEnum_TabStyle.simple)
                        {
                            WorkBo = BoCol[_id];
                            this.RealMergeDatas(rs, WorkBo, BefWiId, rcId, wiId, WtBefTask, WorkRtTable, OpOperator,
                                ref TmpAutoFlds, fqwiid, false, TmplTask.Flds);
                            WiBo = WiBoCol[_id];
                            //'插入回填数据
                            this.RealMergeDatas(rs, WiBo, BefWiId, rcId, wiId, WtBefTask, WorkRtTable, OpOperator,
                                ref TmpAutoFlds, fqwiid, true, TmplTask.Flds);
                            if (OnlyMainRtTable)
                            {
                                MainBo = mainBoCol[_id];
                                this.RealMergeFlds(rs, MainBo, WtBefTask, WorkRtTable, FQWDTableName);
                            }
                        }
                    }
                    OldKeys = CurKeys;
                    rs.MoveNext();
                }

                // Buffered rows are flushed: server data tables only for entry tasks, _wi tables
                // always, and local tables for start and entry tasks. Any failure throws with the
                // table's error text.
                foreach (int _id in BoCol.Keys)
                {
                    WorkBo = BoCol[_id];
                    if (TmplTask.TType == CESEnum_wfTaskType.InTask && WorkBo.Add2DB(-1, "", true, -1, false, true) == false)
                    {
                        this.ThrowError(WorkBo.ErrInfo);
                    }
                    WiBo = WiBoCol[_id];
                    if (WiBo.Add2DB(-1, "", true, -1, false, true) == false)
                    {
                        this.ThrowError(WiBo.ErrInfo);
                    }
                    if (OnlyMainRtTable)
                    {
                        MainBo = mainBoCol[_id];
                    }
                    if (OnlyMainRtTable && MainBo.Add2DB(-1, "", true, -1, false, true) == false)
                    {
                        this.ThrowError(MainBo.ErrInfo);
                    }
                }
                // All reserved case and work item ids are marked used in the same transaction as
                // the writes.
                ESStdAutoIdRepo dba = new ESStdAutoIdRepo();
                dba.JoinTrans(this);
                if (dba.MarkUsed(AllRcIds, AllWiIds) == false)
                {
                    this.ThrowError(dba.ErrInfo);
                }
                if (TmplTask.TType != CESEnum_wfTaskType.InTask)
                {
                    return ZgdAccUids;
                }

                string sSubTIds = "";
                string[] aSubTIds = null;
                bool CreateJointResById = true;
                cWfTask SubTask = null;
                // For entry tasks each copied local table drives GetNextTasks, and work items are
                // created for each returned task. After a parallel start or normal sub-task, later
                // ones are created with the last flag set to true.
                foreach (fqwdHelper fqwh in FQWDHelper.Values)
                {
                    sSubTIds = this.GetNextTasks(fqwh.TableName, WtBefTask.RtIdNew, fqwh.RcId, fqwh.TId, Wf, false);
                    if (string.IsNullOrEmpty(sSubTIds) == false)
                    {
                        aSubTIds = sSubTIds.Split(',');
                        CreateJointResById = true;
                        for (i = 0; i < aSubTIds.Length; i++)
                        {
                            wiId = this.createWorkItem4Task(OpOperator, fqwh.RcId, fqwh.WiId, WhichWfId, int.Parse(aSubTIds[i]), Wf,
                                fqwh.TableName, fqwh.Operator, fqwh.Tag, TmplTask, !CreateJointResById);
                            SubTask = Wf.Tasks.ItemById(int.Parse(aSubTIds[i]));
                            if (SubTask.TType == CESEnum_wfTaskType.startTask || SubTask.TType == CESEnum_wfTaskType.normalTask)
                            {
                                if (SubTask.Flag == CESEnum_wftaskCoManner.parallel)
                                {
                                    CreateJointResById = false;
                                }
                            }
                            if (WtBefTask.QuickOpen == true && Pubfunc.f_itemExists(OpOperator.UserId.ToString(), fqwh.Operator, ",") == true)
                            {
                                Pubfunc.f_appItemToList(fqwh.RcId + ":" + wiId, ref noticeBuffer.Text5, ",", false);
                            }
                            Pubfunc.f_appItemToList(wiId, ref ZgdAccUids, ",", false);
                        }// for i
                    }
                }
                return ZgdAccUids;
            }
            finally
            {
                // The source recordset is disposed on every path, including early returns and
                // exceptions.
                if (rs != null)
                {
                    rs.Dispose();
                }
            }
		}

        // 处理回填的数据
		private void RealMergeDatas(CLDBCommon.IESRecordset rs, BOTable BoTable,
			string NumCase, string DestCaseId, string DestWiId,
			cWfTask WfTask, ESRtTable RtTable, CESType_Operator OpOperator,
			ref Dictionary<int,string> AutoFlds, // Key is FldStdId, Value is this time value of Flds
			string AutoFldValuePrompt = "",
            bool IfFilledSelf = false, cWftFlds WorkteskFldsConfig = null)
		{
			// RecordNum is used as the index of a new row, so each call appends one row to
			// BoTable.
			int  curRow = BoTable.RecordNum;
			ESRtField AtlField = null;
			List<int> SrcFldIdList = new List<int>();
			
			// Tables that are not simple and have no mapped fields get no row; simple tables still
			// get a row with only system columns.
			SrcFldIdList = WfTask.DataTrans.getFlds_rt_for_CurForm(RtTable.Id);
			if (SrcFldIdList.Count == 0 && RtTable.Style != CESEnum_TabStyle.simple)
			{
			    return;
			}
			object CurValue=null ;
			bool   IfNoValue = false;
			// a. 业务栏位值
			List<string> PicOrLinkValues = new List<string>();
			string myFldValue = "";
			foreach(int _id in SrcFldIdList)
			{
			    AtlField = RtTable.Fields.ItemById(_id);
			    CurValue = rs.get_fields("F" + _id.ToString(), System.Type.Missing);
			    // A null source value is written with the nodata state rather than as a value.
			    IfNoValue = CurValue == null;
			    try
			    {
			        BoTable.SetFldValue(AtlField.RealName, CurValue, curRow, false, null, IfNoValue == true ? Enum_FldValueState.nodata : Enum_FldValueState.normal, true);
			    }
			    catch(Exception Ex)
			    {
			       throw new ESProgException(string.Format("表 \"{0}\": {1}",BoTable.TableName, Ex.Message));
			    }
			    if (IfNoValue == false && CurValue.ToString() != "")
			    {
			        // PicOrLinkValue 图片内容、链接其中之一
			        if (AtlField.BaseType == CESEnum_BaseType.esBaseTypePic || AtlField.BaseType == CESEnum_BaseType.esBaseTypeLink)
			        {
			            // Pictures and links are registered only for non-_wi rows, once per case
			            // and value within this call; the list is local, so repeats across calls
			            // are not filtered.
			            if (!IfFilledSelf)
			            {
			                myFldValue = CurValue.ToString();
			                if (!PicOrLinkValues.Contains(DestCaseId + "-" + myFldValue))
			                {
			                    this._InitPicSet();
			                    if (AtlField.BaseType == CESEnum_BaseType.esBaseTypePic)
			                    {
			                        this.casePicRepo.AddOnePicOrLink(NumCase, DestCaseId, WfTask.RtIdNew, AutoFldValuePrompt, CESEnum_PicOrLink.ePic, myFldValue, _id);
			                    }
			                    if (AtlField.BaseType == CESEnum_BaseType.esBaseTypeLink)
			                    {
			                        this.casePicRepo.AddOnePicOrLink(NumCase, DestCaseId, WfTask.RtIdNew, AutoFldValuePrompt, CESEnum_PicOrLink.eLink, myFldValue, _id);
			                    }
			                    PicOrLinkValues.Add(DestCaseId + "-" + myFldValue);
			                }
			            }
			        }
			    }
			}
			// b. 生成系统栏位值
			List<int> LinkedFlds = RtTable.stdAutoIdFlds;
			ESStdAutoId Std = null;
			string StrId = "";
			bool IfThisNeedNo = false;
			bool originalFldhasIssuedValue = false;
			string _bindTo = "";
			// Auto-id fields get a value unless the source already supplies them or the task's
			// field set excludes them.
			foreach (int _id in LinkedFlds)
			{
			    if (SrcFldIdList.Contains(_id))
			    {
			        continue;
			    }
			    if (WorkteskFldsConfig != null && !WorkteskFldsConfig.ContainsId(_id))
			    {
			        continue;
			    }
			    // A _wi row reuses the id generated for the data row of the same call pair, so
			    // both rows hold the same number.
			    if (BoTable.TableName.ToLower().EndsWith("_wi") || BoTable.TableName.ToLower().EndsWith("_wi]"))
			    {
			        if (AutoFlds != null && AutoFlds.ContainsKey(_id))
			        {
			            AtlField = RtTable.Fields.ItemById(_id);
			            BoTable.SetFldValue(AtlField.RealName, AutoFlds[_id], curRow, false, null, Enum_FldValueState.normal, true);
			            continue;
			        }
			    }
			    if (this.stdAutoIdRepo == null)
			    {
			        this.stdAutoIdRepo = new ESStdAutoIdRepo();
			        this.stdAutoIdRepo.JoinTrans(this);
			    }
			    AtlField = RtTable.Fields.ItemById(_id);
			    // Auto-id definitions are loaded once and cached in stdAutoIds by StdId; a failed
			    // load throws with the repository error.
			    if (this.stdAutoIds.ContainsId(AtlField.StdId) == true)
			    {
			        Std = this.stdAutoIds.ItemById(AtlField.StdId);
			    }
			    else
			    {
			        Std = this.stdAutoIdRepo.GetOne(AtlField.StdId);
			        if (Std == null)
			        {
			            ThrowError(this.stdAutoIdRepo.ErrInfo);
			        }
			        this.stdAutoIds.Add(Std.Name, Std, AtlField.StdId);
			    }
			    IfThisNeedNo = AtlField.FldStdList.Item(0).NoBindNoId;
			    originalFldhasIssuedValue = false;
			    // Binding parts read from the original case set the id style; a missing column or
			    // an empty value marks the binding as unfilled.
			    foreach (ESRtFldStd_BindTo BindTo in AtlField.FldIdBinds)
			    {
			        if (BindTo.Type == CESEnum_IdPartType.thisCaseVar) // From origianal case
			        {
			            if (rs.TryGetFieldIndex("F" + BindTo.BindRtfId.ToString()) < 0)
			            {
			                originalFldhasIssuedValue = true;
			            }
			            else
			            {
			                _bindTo = rs.get_fields("F" + BindTo.BindRtfId.ToString(), "").ToString();
			                this.stdAutoIdRepo.setAutoIdStyle(AtlField.StdId, _bindTo, BindTo.PartId);
			                if (string.IsNullOrEmpty(_bindTo))
			                {
			                    originalFldhasIssuedValue = true;
			                }
			            }
			        }
			    }

			    // When the definition requires bound values (NoBindNoId) and one is unfilled, no
			    // id is generated and the field is left unset.
			    if (!(IfThisNeedNo == true && originalFldhasIssuedValue == true))
			    {
			        StrId = this.stdAutoIdRepo.NewId(Std.Name, m_oConnState.loginInfo.sesId, DestCaseId, DestWiId, 1, OpOperator.UserId);
			        BoTable.SetFldValue(AtlField.RealName, StrId, curRow, false, null, Enum_FldValueState.normal, true);
			        // Ids made for data rows are stored so the following _wi call can reuse them;
			        // Dictionary.Add throws if a field id is stored twice before that call clears
			        // the map.
			        if (!BoTable.TableName.ToLower().EndsWith("_wi") && !BoTable.TableName.ToLower().EndsWith("_wi]"))// 不在_wi表中记录自动变量
			        {
			            if (AutoFlds == null)
			            {
			                AutoFlds = new Dictionary<int, string>();
			            }
			            AutoFlds.Add(_id, StrId);
			        }
			    }
			}
			BoTable.SetFldValue("ExcelServerRtId", RtTable.RtId, curRow, false, null, Enum_FldValueState.normal, true);
			BoTable.SetFldValue("ExcelServerRcId", DestCaseId, curRow, false, null, Enum_FldValueState.normal, true);
			BoTable.SetFldValue("ExcelServerWiId", DestWiId, curRow, false, null, Enum_FldValueState.normal, true);
			// Row numbers are one-based: the first appended row has ExcelServerRn 1.
			BoTable.SetFldValue("ExcelServerRn", curRow + 1, curRow, false, null, Enum_FldValueState.normal, true);
			BoTable.SetFldValue("ExcelServerCn", 0, curRow, false, null, Enum_FldValueState.normal, true);
			// A _wi call ends the pair, so AutoFlds is cleared and the next case starts with fresh
			// ids.
			if (BoTable.TableName.ToLower().EndsWith("_wi") || BoTable.TableName.ToLower().EndsWith("_wi]"))
			{
			    AutoFlds = null;
			}
		}
		
		/// <summary>
		/// The picture repository is created once, joined to this transaction and put in batch mode
		/// before its first use.
		/// </summary>
		private void _InitPicSet()
		{
			if (this.casePicRepo == null)
			{
				this.casePicRepo = new ESCasePic();
				this.casePicRepo.JoinTrans(this);
				this.casePicRepo.BeginBatch();
			}
		}
		
		/// <summary>
		/// Copies the mapped fields into the local table row under their "F&lt;id&gt;" names, and
		/// stamps kk with the random table name and rn. kk and rn are written to the current row.
		/// </summary>
		private void RealMergeFlds(CLDBCommon.IESRecordset rs, BOTable BoTable, cWfTask WfTask, ESRtTable RtTable,
			string FQWDTableName)
		{
			int curRow = BoTable.RecordNum;
			List<int> SrcFldIdList = new List<int>();
			
			// Unlike RealMergeDatas, values are written under their "F<id>" names, the same names
			// the local select in _FindPossibleSubOfJoint reads.
			SrcFldIdList = WfTask.DataTrans.getFlds_rt_for_CurForm(RtTable.Id);
			if (SrcFldIdList.Count == 0 && RtTable.Style != CESEnum_TabStyle.simple)
			{
			    return;
			}
			object CurValue=null ;
			bool   IfNoValue = false;
			string FldName = "";
			foreach (int _id in SrcFldIdList)
			{
			    FldName = "F" + _id.ToString();
			    CurValue = rs.get_fields(FldName, System.Type.Missing);
			    IfNoValue = CurValue == null;
			    BoTable.SetFldValue(FldName, CurValue, curRow, false, null, IfNoValue == true ? Enum_FldValueState.nodata : Enum_FldValueState.normal, true);
			}
			BoTable.SetFldValue("kk", FQWDTableName, curRow, false, null, Enum_FldValueState.normal, true);
			BoTable.SetFldValue("rn", curRow + 1, curRow, false, null, Enum_FldValueState.normal, true);
		}

        /// <summary>
        /// Fills the placeholders in the work item's save prompt with previous, current and next
        /// task names and user names.
        /// </summary>
        private string _GetSavePrompt(cWorkItem Wi, string NextTaskNames, string NextUserIds)
        {
            string Prompt = Wi.SavePrompt;
            if (Prompt.IndexOf("{vLastMask}") >= 0)
            {
                Prompt = Prompt.Replace("{vLastMask}", this.wiRepo.getPrevTaskName(Wi.WiId));
            }
            if (Prompt.IndexOf("{vCurMask}") >= 0)
            {
                Prompt = Prompt.Replace("{vCurMask}", Wi.TName);
            }
            try
            {
                if (Prompt.IndexOf("{vNextMask}") >= 0)
                {
                    // With several next tasks, one line per task is produced and joined by CRLF,
                    // pairing task i with user group i. Example: "A,B" and "1,2|3" give a line for
                    // A with users 1 and 2 and a line for B with user 3.
                    if (Prompt.IndexOf("{vNextUser}") >= 0)
                    {
                        string OnePrompt = "";
                        string AllPrompt = "";
                        string[] aTaskNames = NextTaskNames.Split(',');
                        string[] aUserIds = NextUserIds.Split('|');
                        if (aTaskNames.Length > 1)
                        {
                            for (int i = 0; i < aTaskNames.Length; i++)
                            {
                                OnePrompt = Prompt;
                                OnePrompt = OnePrompt.Replace("{vNextMask}", aTaskNames[i]);
                                OnePrompt = OnePrompt.Replace("{vNextUser}", this._GetUserNames(aUserIds[i]));
                                Pubfunc.f_appItemToList(OnePrompt, ref AllPrompt, "\r\n", false);
                            }
                            Prompt = AllPrompt;
                        }
                        else
                        {
                            Prompt = Prompt.Replace("{vNextMask}", NextTaskNames);
                            Prompt = Prompt.Replace("{vNextUser}", this._GetUserNames(NextUserIds));
                        }
                    }
                    else
                    {
                        Prompt = Prompt.Replace("{vNextMask}", NextTaskNames);
                    }
                }
                else if (Prompt.IndexOf("{vNextUser}") >= 0 && !string.IsNullOrEmpty(NextUserIds))
                {
                    // With no task placeholder, all user groups are flattened into one list by
                    // turning "|" into ",".
                    Prompt = Prompt.Replace("{vNextUser}", this._GetUserNames(NextUserIds.Replace("|", ",")));
                }
            }
            catch (Exception)
            {
            }
            return Prompt;
        }

        /// <summary>
        /// Returns the names of the given users joined by commas, only for accounts with AccState
        /// below 2, or "" if no id parses.
        /// </summary>
        private string _GetUserNames(string UserIds)
        {
            if (string.IsNullOrEmpty(UserIds))
            {
                return "";
            }
            string IdList = "";
            int UserId = 0;
            foreach (string _id in UserIds.Split(','))
            {
                // Each token is parsed and rebuilt from the integer, so the IN list holds only
                // numbers and commas; non-numeric tokens are dropped.
                if (int.TryParse(_id.Trim(), out UserId))
                {
                    if (!string.IsNullOrEmpty(IdList))
                    {
                        IdList += ",";
                    }
                    IdList += UserId.ToString();
                }
            }
            if (string.IsNullOrEmpty(IdList))
            {
                return "";
            }
            string sql = "select UserName from ES_User where UserId in ({0}) and AccState < 2";
            sql = string.Format(sql, IdList);
            CLDBCommon.cESParams parObj = new CLDBCommon.cESParams();
            CLDBCommon.IESRecordset rs = null;
            try
            {
                rs = m_oDba2Server.ExecQuery(sql, parObj, null);
                // The names are read from the first column of every row and joined with commas.
                return DBHelper.LinkFldValue(rs, 0, ",");
            }
            finally
            {
                if (rs != null)
                {
                    rs.Dispose();
                }
            }
        }
    }

