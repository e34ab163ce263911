/*
 * Deletes case records in batches, reverses work item commits, and opens a case for reading or
 * editing. The two delete methods follow the same steps for each id. They skip ids already listed
 * in delState.DelRcIds, check the case's state, mark it deleted, and clean its rows from every
 * created table. Picture and link removal is queued in the casePicRepo batch and applied only
 * after the transaction commits. Undo reverses one step through reverseCommit, or a step and
 * everything after it through undoAll. Both run delete rules and drop calculated-field references,
 * and PackDeletedRules then runs the rules' lock and clear SQL before commit. CaseOpen checks
 * authorization and whether another user has the case open, checks it out, prepares the template
 * and local tables, then loads data, fields and pictures under key kk.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CLDBCommon;

    /// <summary>
    /// 表单报告管理器，业务处理对象
    /// </summary>
    public partial class cESM:BaseDBOperator
    {
        private void ResetMsgOp()
        {
            this.msgOp=CESEnum_IMesop.esopNone; 
        }

        /// <summary>
        /// 删除病历
        /// </summary>
        /// <param name="rcIds">批量删除(逗号隔开)的rcId</param>
        /// <param name="rtId"></param>
        /// <param name="result"></param>
        /// <param name="inTrans"></param>
        /// <param name="ruleName"></param>
        /// <param name="ignoreLock"></param>
        /// <param name="needDecrypt"></param>
        /// <returns></returns>
        public bool CaseDelete(string rcIds, string rtId, ref cSaveResult result, bool inTrans = false, string ruleName = "", bool ignoreLock = false, bool needDecrypt = true)
        {
            // A null or empty id list returns true at once, without opening a transaction or
            // changing any cached state.
            if (string.IsNullOrEmpty(rcIds)) return true;
            // Only a call that owns its transaction resets the rule caches and case state and
            // starts the picture batch. With inTrans set, the caller's caches, DelRcIds and batch
            // are kept, so nested deletes add to them.
            if (!inTrans)
            {
                ClearRuleCaches();
                ResetCaseState();
                BeginPicBatch();
            }
            // Each table in rts that has been created has this case's rows removed inside the loop
            // below.
            ESRtTables rts = GetRtTables(rtId);
            ESRtTableRepo esrep = new ESRtTableRepo();
            // Rules are fetched with the same "2" argument that reverseCommit uses for its delete
            // rules, here with template id 0. The same cls is run for every id and packed once at
            // the end.
            cRules cls = GetCachedRules(rtId, 2.ToString(), 0);

            ESStdAutoIdRepo rcIdRep = new ESStdAutoIdRepo();
            // rcIdRep has its own connection, but FreeUsed_ is given m_oDba, so each id release
            // runs on the main accessor.
            rcIdRep.Connect(m_oConnState, "", "");

            string ft = "";
            bool openedByOther = false;
            bool locked = false;
            int state = 0;

            bool exists = false;
            bool lockedDelete = false;
            string openByName = "";
            string desc = "";
            cRepCaseRepo caseRepo;
            caseRepo = new cRepCaseRepo();
            // caseRepo joins this object's transaction, so CheckState and setDel see and make
            // changes inside the same unit as the table cleanup.
            caseRepo.JoinTrans(this);
            bool bTrans = false;
            this.ClearErr();
            try
            {
                // bTrans is handed to CommitTrans and to EndTrans in the finally block, so the
                // transaction begun here is ended on every exit path.
                this.BeginTrans(ref bTrans);

                cSaveResult saveRes;
                saveRes = new cSaveResult();
                // For example, "12,13" yields ids "12" and "13". A duplicated id such as "12,12"
                // is caught by the DelRcIds check in the second loop.
                string[] id = rcIds.Split(',');
                string rcId = "";

                // Trigger rows are written through the separate accessor dbaTmp and committed on
                // it at the end of the first loop, before any case is deleted.
                IDBAccessor dbaTmp = DBHelper.CreateDba(this.m_oConnState);
                //如果有转储过数据
                cTmpRepo tmpRepo = new cTmpRepo();
                tmpRepo.Connect(dbaTmp);
                // The template record for rtId supplies the lock flags and expressions used for
                // every id in the batch.
                cTmp tmp = tmpRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);
                if(tmp == null) ThrowError(tmpRepo.ErrInfo);

                // This loop adds dependent-date triggers for every id, including ids that the next
                // loop skips as already deleted. One call is made for the lock expression (passing
                // 0) and one for the lock-delete expression (passing 1).
                for (int i = 0; i < id.Length; i++)
                {
                    rcId = id[i];
                        if (tmp.IfLockByExp)
                        {
                            tmpRepo.AddTrigger_DependDate(rtId, tmp.LockExpSpec, tmp.LockExpDependDate, 0, 8, rcId, "");
                        }
                        if (tmp.IfLockDeleteByExp)
                        {
                            tmpRepo.AddTrigger_DependDate(rtId, tmp.LockDeleteExpSpec, tmp.LockDeleteExpDependDate, 1, 8, rcId, "");
                        }
                }
                if (!dbaTmp.CommitTrans()) ThrowError(dbaTmp.errDescription);

                for (int i = 0; i < id.Length; i++)
                {
                    rcId = id[i];
                    // An id already in DelRcIds is skipped. It may come from earlier in this list
                    // or from an earlier call that shares the same state, so each case is deleted
                    // at most once.
                    if (Pubfunc.f_itemExists(rcId, this.delState.DelRcIds, ","))
                    {
                        continue;
                    }
                    // ft is passed for two ref outputs, so both results land in the same variable.
                    // exists, lockedDelete, openedByOther and desc drive the checks and the log
                    // text below.
                    caseRepo.CheckState(rcId, ref ft, ref ft, ref openedByOther, ref openByName, ref desc, ref exists, ref locked, ref lockedDelete, ref state);
                    // Unless ignoreLock is set, exists false or lockedDelete true stops the whole batch with
                    // 53109. openedByOther raises 24302 even when ignoreLock is set.
                    if (!exists || lockedDelete)
                    {
                        if (!ignoreLock)
                        {
                            ThrowError(53109);
                        }
                    }
                    if (openedByOther)
                    {
                        ThrowError(24302, openByName);
                    }
                    // The id is recorded before ExecRules runs, so any later DelRcIds check made
                    // while the rules execute already treats this case as deleted.
                    Pubfunc.f_appItemToList(rcId, ref this.delState.DelRcIds, ",", false);
                    string trace6 = "";
                    Enum_DataIn trace7 = Enum_DataIn.eDataInServerDB;
                    // The last argument is false for the first id and true for each later one. Ids
                    // that the rules ask to be saved again are merged into the caller's
                    // result.ReSaveRcIds.
                    ExecRules(ref saveRes, cls, rtId, rcId, ref ft, trace6, this.curOperator.UserId, 0, "", false, !inTrans, trace7, "", i > 0);
                    Pubfunc.f_appItemToList(saveRes.ReSaveRcIds, ref result.ReSaveRcIds, ",", false);
                    //删除可计算表达式引用
                    CreateCalFld(rtId, rcId, 0, false, null, true);
                    // The case row is marked deleted first. Then the data rows in each created
                    // table are removed on m_oDba.
                    caseRepo.setDel(rcId);

                    foreach (ESRtTable rt in rts)
                    {
                        if (rt.Created)
                        {
                            esrep.CleanCaseData(rt, m_oDba, rcId, false);
                        }
                    }

                    // A failed release of the case id aborts the whole batch through the catch
                    // block, which reports 53104.
                    if (!rcIdRep.FreeUsed_(m_oDba, rcId, ""))
                    {
                        ThrowError(rcIdRep.ErrInfo);
                    }

                    // When ruleName is empty the entry is a plain user deletion. Otherwise the
                    // action name carries the 53142 message built with the rule name.
                    if (string.IsNullOrEmpty(ruleName ))
                        DBHelper.LogAction(this.m_oDba, this.m_oConnState, ResourceExternal.Name(53134), ResourceExternal.Name(53134) + ":" + desc, rtId, rcId, "", CESEnum_LogType.UserOperation);//记录删除病历的操作（@delete rec@:）
                    else
                        DBHelper.LogAction(this.m_oDba, this.m_oConnState, ResourceExternal.Name(53134) + string.Format("({0})", ResourceExternal.ErrMsg(53142, ruleName)), ResourceExternal.Name(53134) + ": " + desc, rtId, rcId, "", CESEnum_LogType.UserOperation);


                    // One Del entry per deleted case is queued for synchronisation, inside the
                    // same transaction.
                    this.InsertSyncQueue(CESEnum_SyncQueueOp.Del, st.db, rtId, rcId, "", "", "", false, 0, "");
                }
                // Rule packaging and the casePicRepo batch are skipped when inTrans is set.
                if (!inTrans)
                {
                    // Packing runs before commit, so its lock SQL and view changes commit or fail
                    // together with the deletions.
                    this.PackDeletedRules(cls);

                    // The whole rcIds string is queued, including ids that the loop skipped as
                    // already deleted.
                    casePicRepo.AddDelCases(rcIds, false, "", CESEnum_PicOrLink.none);
                }
                bool committed;
                // committed is both the method's result and the gate for applying the queued
                // picture deletions.
                committed = this.CommitTrans(ref bTrans);
                if (!inTrans)
                {
                    // Pictures are removed only after a successful commit. On failure the finally
                    // block discards the batch instead.
                    if (committed)
                    {
                        casePicRepo.ApplyDelete();
                        casePicRepo.EndBatch();
                    }
                }

                return committed;
            }
            catch (Exception ex)
            {
                // Any error, including ThrowError codes such as 53109 or 24302, is reported as
                // 53104 with the inner message, and false is returned.
                this.SetErr( 53104, ex.Message);
                return false;
            }
            finally
            {
                this.EndTrans(bTrans);
                // ClearBatch runs for an owned batch whether or not the commit succeeded, after
                // ApplyDelete and EndBatch on success.
                if (!inTrans) casePicRepo.ClearBatch();
            }

        }

        /// <summary>
        /// 直接删除病历
        /// </summary>
        /// <param name="rcIds">批量删除(逗号隔开)的rcId</param>
        /// <param name="rtId"></param>
        /// <param name="inTrans"></param>
        /// <returns></returns>
        public bool CaseDelete_Word(string rcIds, string rtId, bool inTrans = false)
        {
            // Empty input returns true. Unlike CaseDelete, no rule cache or case state is reset
            // here, and only the picture batch is started.
            if (string.IsNullOrEmpty(rcIds)) return true;
            if (!inTrans)
            {
                BeginPicBatch();
            }
            // Tables come from GetWordRtTables rather than GetRtTables, and every created one is
            // cleaned for each case.
            ESRtTables rts = GetWordRtTables(rtId);
            ESRtTableRepo esrep = new ESRtTableRepo();

            string ft = "";
            bool openedByOther = false;
            bool locked = false;
            int state = 0;
            string openByName = "";
            string desc = "";
            cRepCaseRepo caseRepo;
            caseRepo = new cRepCaseRepo();
            caseRepo.JoinTrans(this);
            bool bTrans = false;
            this.ClearErr();
            try
            {
                this.BeginTrans(ref bTrans);

                new cSaveResult();
                string[] id = rcIds.Split(',');
                string rcId = "";
                for (int i = 0; i < id.Length; i++)
                {
                    rcId = id[i];
                    if (Pubfunc.f_itemExists(rcId, this.delState.DelRcIds, ","))
                    {
                        continue;
                    }
                    // Only openedByOther is acted on in this path. There is no lock check, rule cleanup, id
                    // release or sync entry.
                    caseRepo.CheckState(rcId, ref ft, ref ft, ref openedByOther, ref openByName, ref desc, ref locked, ref locked, ref state);
                    if (openedByOther)
                    {
                        ThrowError(24302, openByName);
                    }
                    // Once the open check passes, the case is marked deleted and its rows cleared
                    // with no rule execution.
                    caseRepo.setDel(rcId);
                    foreach (ESRtTable rt in rts)
                    {
                        if (rt.Created)
                        {
                            esrep.CleanCaseData(rt, m_oDba, rcId, false);
                        }
                    }
                    DBHelper.LogAction(this.m_oDba, this.m_oConnState, ResourceExternal.Name(53134), ResourceExternal.Name(53134) + ":" + desc, rtId, rcId, "", CESEnum_LogType.UserOperation);//记录删除病历的操作（@delete rec@:）
                    // Here the id is recorded in DelRcIds only after cleanup and logging, so a
                    // duplicate later in the same list is still skipped.
                    Pubfunc.f_appItemToList(rcId, ref this.delState.DelRcIds, ",", false);
                }
                // Queued pictures follow the same rule as CaseDelete: they are applied after a
                // successful commit and the batch is cleared in finally.
                if (!inTrans) casePicRepo.AddDelCases(rcIds, false, "", CESEnum_PicOrLink.none);
                bool committed;
                committed = this.CommitTrans(ref bTrans);
                if (!inTrans)
                {
                    if (committed)
                    {
                        casePicRepo.ApplyDelete();
                        casePicRepo.EndBatch();
                    }
                }
                return committed;
            }
            catch (Exception ex)
            {
                this.SetErr( 53104, ex.Message);
                return false;
            }
            finally
            {
                this.EndTrans(bTrans);
                if (!inTrans) casePicRepo.ClearBatch();
            }

        }
        /// <summary>
        /// 将删除规则容器合并后打包js
        /// </summary>
        /// <param name="b"></param>
        private void PackDeletedRules(Dictionary<string, cRules> b)
        {
            // An empty dictionary does nothing, and a single entry is packed directly. Otherwise
            // all rule sets are merged by RuleId, keeping the first copy. For example, {A:[r1,r2],
            // B:[r2,r3]} packs r1, r2 and r3 once each.
            if (b.Count == 0) return;
            if (b.Count == 1)
            {
                PackDeletedRules(b.First().Value);
                return;
            }
            cRules w = new cRules();
            foreach (cRules ga in b.Values)
            {
                foreach (cRuleBase gb in ga)
                    if (!w.ContainsKey(gb.RuleId))
                        w.Add(gb.RuleId, gb, 0);
            }
            PackDeletedRules(w);
        }
        /// <summary>
        /// 删除规则后打包js
        /// </summary>
        /// <param name="b"></param>
        private void PackDeletedRules(cRules b)
        {
            // A null or empty rule set returns before any SQL runs or any view is touched.
            if (b == null) return;
            if (b.Count == 0) return;

            string c = "";
            string d = "";
            string e = "";
            cESParams f = new cESParams();
            // g, h, i and l gather the lock-delete, lock, notice and hidden destination id lists
            // of all qualifying rules. They are used after the loop.
            string g = "";
            string h = "";
            string i = "";
            string k = "";
            string l = "";
            string m="";

            foreach (cRuleBase j in b)
            {
                // Only update and insert-detail rules are processed. The concatenation is empty
                // only when all five destination lists are null or empty, and such rules are
                // skipped.
                if (j.RuleType == Enum_RuleType.eRuleUpd || j.RuleType == Enum_RuleType.eRuleInsDetail)
                {
                    Pubfunc.f_appItemToList(j.RuleId, ref c, ",", false);
                    if (!string.IsNullOrEmpty(j.RtIdDestInLockDelete + j.RtIdDestInLock + j.RtIdDestInNotice + j.RtIdDestAutoCommit + j.RtIdDestInHid))
                    {
                        Pubfunc.f_mergeSet(j.RtIdDestInLockDelete, ref g, ',');
                        Pubfunc.f_mergeSet(j.RtIdDestInLock, ref h, ',');
                        Pubfunc.f_mergeSet(j.RtIdDestInNotice, ref i, ',');

                        Pubfunc.f_mergeSet(j.RtIdDestAutoCommit, ref k, ',');
                        Pubfunc.f_mergeSet(j.RtIdDestInHid, ref l, ',');
						
						// m is rebuilt for each rule as the union of that rule's five lists, then
						// quoted. Single quotes are doubled first, and "3,7" becomes "'3','7'".
						m = j.RtIdDestInLockDelete;
                        Pubfunc.f_mergeSet(j.RtIdDestInLock, ref m, ',');
						Pubfunc.f_mergeSet(j.RtIdDestInNotice, ref m, ',');
                        Pubfunc.f_mergeSet(j.RtIdDestAutoCommit, ref m, ',');
                        Pubfunc.f_mergeSet(j.RtIdDestInHid, ref m, ',');
                        m = "'" + (m ?? "").Replace("'", "''").Replace(",", "','") + "'";
                        // The lock SQL and the clear-changes SQL are read from the rule spec's
                        // sqlForLock and sqlClearChg attributes.
                        d = Pubfunc.getNodeAttr(j.RuleSpec, "sqlForLock");
                        e = Pubfunc.getNodeAttr(j.RuleSpec, "sqlClearChg");

                        //替换rtId
                        if (m.IndexOf(',') > 0)
                        { 
                            //逗号在里面表示是IN一个数组,不是一个值,这里要利用
                            d = d.Replace(string.Format("={0}",RulePubFunc.cst_SysVar_RtId), string.Format(" in ({0})", RulePubFunc.cst_SysVar_RtId));
                        }
                        // After any "=" to " in (...)" rewrite, both the system variable and the
                        // "<destrtid>" token are replaced by the quoted list, and the lock SQL
                        // runs on m_oDba with empty parameters.
                        d = d.Replace(RulePubFunc.cst_SysVar_RtId,m);
                        d = d.Replace("<destrtid>", m);
                        m_oDba.ExecSql( ref d, f);

                        // The clear SQL gets the same list substitution but no IN rewrite, and
                        // runs through ExecSqlWithCopies with the rule's destination table name.
                        e = e.Replace(RulePubFunc.cst_SysVar_RtId, m);
                        ExecSqlWithCopies(e, j.DtNameDest);
                    }
                }
            }
            {
                // The merged lists are applied once after all rules: views are lock-deleted,
                // locked or hidden by rtId, and today's notices are renewed. Each step runs only
                // when its list is non-empty, inside this transaction.
                cTmpRepo rep = new cTmpRepo();
                rep.JoinTrans(this);
                if (!string.IsNullOrEmpty(g)) rep.LockDeleteViewsByRtIds(g);
                if (!string.IsNullOrEmpty(h)) rep.LockViewsByRtIds(h);
                if (!string.IsNullOrEmpty(l)) rep.HideViewsByRtIds(l);
                if (!string.IsNullOrEmpty(i))
                {
                    ESTmpNoticeRepo rep2 = new ESTmpNoticeRepo();
                    rep2.JoinTrans(this);
                    rep2._RenewTodayTmpNotices(i);
                }
            }
        }
        /// <summary>
        /// 判断创建计算表达式
        /// <para>可以指定特定的病历号</para>
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="rcId"></param>
        /// <param name="alType"></param>
        /// <param name="trans"></param>
        /// <param name="rules"></param>
        /// <param name="isSingle"></param>
        private void CreateCalFld(string rtId, string rcId, int alType = 0, bool trans = false, cRules rules = null, bool isSingle = true)
        {
            // When rules are supplied they are used as given. Otherwise the update rules of rtId
            // are loaded for alType and trans, and a null result raises the repo's error.
            cRules cls = rules;
            if (cls == null)
            {
                cRuleBaseRepo rep = new cRuleBaseRepo();
                rep.Connect(this.m_oConnState, "", "");
                cls = rep.GetUpdRulesByRt(rtId, alType, trans); //获取规则对象
                if (cls == null) ThrowError(rep.ErrInfo);
            }

            // An empty rule set returns before any agent is created or connected.
            if (cls.Count == 0) return;
            // The shared agent sharedRuleAgent is reused when present; otherwise a new agent is connected for
            // this call only.
            cRuleAgent p = sharedRuleAgent;
            if (p == null)
            {
                p = new cRuleAgent();
                p.Connect(this.m_oConnState, "", m_sLocalDbKey);
            }
            foreach (cRuleBase d in cls)
            {
                // Each rule's spec is applied for rcId with isSingle. The agent runs against
                // m_oDba, so the changes belong to the current transaction.
                p.CreateCalFld(m_oDba, d.RuleSpec, rcId, isSingle);
            }
        }
        /// <summary>
        /// 撤消提交
        /// </summary>
        /// <param name="wiId"></param>
        /// <param name="delWiIds"></param>
        /// <param name="delRcIds"></param>
        /// <returns></returns>
        public bool Undo(string wiId, ref string delWiIds, ref string delRcIds, ref cSaveResult saveResult, bool undoAllNextSteps = false, cWorkItems wiSet=null)
        {
            // flag is set by BeginTrans and passed to CommitTrans, RollbackTrans and EndTrans,
            // which together close the transaction on every path.
            bool flag = false;
            bool singleStep = false;
            ClearErr();
            try
            {
                procInstRepo.ClearRtTablesCache();
                // rulesCache is packed once after the reversal, so it is cleared first to avoid packing
                // rules left from an earlier call.
                rulesCache.Clear();
                ResetCaseState();
                // The return value decides whether the casePicRepo batch is applied on success and cleared
                // on failure.
                singleStep = BeginPicBatch();
                BeginTrans(ref flag);
                // With undoAllNextSteps the step is undone together with the later committed
                // steps. Otherwise only this step is undone, and a work item that cannot be undone
                // raises the repo's error.
                if (undoAllNextSteps)
                {
                    undoAll(wiId, ref delWiIds, ref delRcIds, ref  wiSet, ref saveResult);
                }
                else
                {
                    reverseCommit(wiId, ref delWiIds, ref delRcIds, ref  wiSet, ref saveResult, true, true, false, "");
                }
                // wiSet is filled by reference by reverseCommit or undoAll. The item's RtId, RcId
                // and Desc feed the sync entry and the log.
                cWorkItem wi = wiSet.Item(wiId);

                InsertSyncQueue(CESEnum_SyncQueueOp.Undo, st.db, wi.RtId, "", wiId, "", "", undoAllNextSteps, 0, "");

                DBHelper.LogAction(this.m_oDba, this.m_oConnState, GetErrMsg(35527), GetErrMsg(35528, wiId + ":" + wi.Desc),
                    wi.RtId, wi.RcId, wiId, CESEnum_LogType.UserOperation);
                // Work item ids are freed, and their queued messages removed, only when the
                // reversal actually deleted some work items.
                if (!string.IsNullOrEmpty(delWiIds))
                {
                    ESStdAutoIdRepo rep = new ESStdAutoIdRepo();
                    rep.JoinTrans(this);
                    rep.FreeUsed_(m_oDba, "", delWiIds);
                    delSmQSend(delWiIds, this.m_oDba);
                }

                this.PackDeletedRules(rulesCache);

                // Cases deleted by the reversal have their pictures queued for removal. They are
                // applied only after commit and only when this call began the batch.
                casePicRepo.AddDelCases(delRcIds, false, "", CESEnum_PicOrLink.none);
                bool committed;
                committed = this.CommitTrans(ref flag);
                // Message and forward notifications are sent only after a successful commit, so a
                // failed undo notifies no one.
                if (committed)
                {
                    if (singleStep)
                    {
                        casePicRepo.ApplyDelete();
                        casePicRepo.EndBatch();
                    }

                    cIMA.SendMsgNotify(st, CESEnum_IMesop.esopDelWi);
                    // The notice covers the deleted work items plus the start item. For example,
                    // delWiIds "8,9" and wiId "5" give "8,9,5", and empty delWiIds gives "5".
                    QueueFwNotice(wiId, "", string.IsNullOrEmpty(delWiIds) ? wiId : delWiIds + "," + wiId);
                }
                return committed;
            }
            catch (System.Exception e)
            {
                // Unlike the delete methods, Undo rolls back explicitly here, and it clears the
                // picture batch only if this call began it.
                SetErr("Error in cESM.Undo: " + e.Message, CESEnum_ErrType.Customed, "");
                if (singleStep)
                    casePicRepo.ClearBatch();
                RollbackTrans(ref flag);
                return false;
            }
            finally
            {
                EndTrans(flag);
            }
        }
        /// <summary>
        /// 撤消提交,只撤消提交一步
        /// </summary>
        /// <param name="wiId"></param>
        /// <param name="delWiIds"></param>
        /// <param name="delRcIds"></param>
        /// <param name="wiSet"></param>
        /// <param name="saveResult"></param>
        /// <param name="trans2"></param>
        /// <param name="checkExists">工作项不存在时是否报错</param>
        /// <param name="oneStep"></param>
        /// <param name="propertyce"></param>
        private void reverseCommit(string wiId, ref string delWiIds, ref string delRcIds, ref cWorkItems wiSet,ref cSaveResult saveResult, bool trans2 = false, bool checkExists = true, bool oneStep = false, string propertyce="")
        {
            bool canUndo;
            // When no set is supplied, CanUndo loads one. With checkExists false a refusal is
            // ignored, and if wiId is then missing the method returns without doing anything.
            if (wiSet == null)
            {
                wiSet = new cWorkItems();
                canUndo= procInstRepo.CanUndo(wiId, ref wiSet);
                if (checkExists && !canUndo) ThrowError(procInstRepo.ErrInfo);
            }
            cWorkItem wi = wiSet.Item(wiId);
            if (wi == null) return;
            string rtId = wi.RtId;
            string rcId = wi.RcId;
            int piTmpId = wi.TId;
            string piTmpName = wi.TName;
            // Delete rules are looked up by rtId and the work item's template id piTmpId.
            // ExecRules receives delWiIds by ref, so the rules may add deleted items to it.
            cRules delRules = GetCachedRules(rtId, 2.ToString(), piTmpId);
            ExecRules(ref saveResult, delRules, rtId, rcId, ref delWiIds, propertyce, curOperator.UserId, piTmpId, piTmpName, false, true, Enum_DataIn.eDataInServerDB, "");

            //将缓存转储修改规则的计算表达式删除,保证下次签名生成时刷新生效
            CreateCalFld(rtId, rcId, piTmpId, false, null, true);
            // UndoWorkitem updates wiSet, delWiIds and delRcIds by ref. A failure throws and
            // unwinds the caller's transaction.
            if (!procInstRepo.UndoWorkitem(wi, ref wiSet, ref delWiIds, ref delRcIds, oneStep))
            {
                ThrowError(procInstRepo.ErrInfo);
            }
        }

        /// <summary>
        /// 撤消提交,连同后续已提交的步骤一起撤消
        /// </summary>
        /// <param name="wiId"></param>
        /// <param name="delWiIds"></param>
        /// <param name="delRcIds"></param>
        /// <param name="wiSet"></param>
        /// <param name="saveResult"></param>
        private void undoAll(string wiId, ref string delWiIds, ref string delRcIds, ref cWorkItems wiSet, ref cSaveResult saveResult)
        {
            string rcId;
            string rcIds = "";
            // rcIds begins with the start case and getLinkedRcIds appends its linked cases.
            // keepRcIds lists the parallel cases, which must not be deleted.
            cWorkItem startWi = procInstRepo.GetWorkItem(wiId);
            rcId = startWi.RcId;
            string piId = "";
            cWorkItemRepo wiRep = new cWorkItemRepo();
            wiRep.JoinTrans(this);
            rcIds = rcId;
            wiRep.getLinkedRcIds(rcId, ref rcIds);
            string keepRcIds = "";
            wiRep.getParallelRcIds(startWi.RcId, ref keepRcIds);
            string[] ids = rcIds.Split(',');
            // Cases are walked in reverse of the order getLinkedRcIds built them, so the start
            // case, first in rcIds, is handled last.
            for (int p = ids.Length - 1; p >= 0; p--)
            {
                // Parallel cases other than the start case are kept as they are. Cases with no
                // work items are skipped below.
                if (ids[p] != rcId && Pubfunc.ItemExists(ids[p], keepRcIds, ",")) continue;
                wiSet = new cWorkItems();
                wiRep.getRcWorkItems(ids[p], ref piId, ref wiSet);
                if (wiSet.Count == 0) continue;
                // Given the check above, this branch runs for every remaining case except the
                // start case. The else branch therefore handles only the start case's work items.
                if (ids[p] != rcId && !Pubfunc.ItemExists(ids[p], keepRcIds, ","))
                {
                    //后续步骤创建的病历整个流程删除
                    DeleteProc(ids[p], ref delWiIds, ref saveResult, true, "");
                    Pubfunc.f_appItemToList(ids[p], ref delRcIds, ",", false);
                }
                else
                {
                    // The work item ids are taken from wiSet before the loop starts, so branch
                    // items added to wiSet during the loop are not visited by it.
                    string wiIds = "";
                    for (int s = 0; s < wiSet.Count; s++)
                    {
                        Pubfunc.f_appItemToList(wiSet.Item(s).WiId, ref wiIds, ",", false);
                    }
                    string[] wis = wiIds.Split(',');
                    cWorkItem wi = null;
                    for (int v = 0; v < wis.Length; v++)
                    {
                        // Items already deleted, or no longer present in wiSet, are skipped.
                        if (Pubfunc.f_itemExists(wis[v], delWiIds, ",") || !wiSet.ContainsKey(wis[v])) continue;
                        wi = wiSet.Item(wis[v]);
                        // For a parallel item other than the start item, all other branches under
                        // the same previous item are added to wiSet. Completed ones are undone
                        // recursively with a fresh set, and every branch is reset to the wait
                        // state.
                        if (wi.WiType == CESEnum_wiType.ParallelWi && wi.WiId != wiId)
                        {
                            //并行分支的其他工作项一并撤消
                            cWorkItems branches = new cWorkItems();
                            wiRep.getNextWis(wi.prevWi, ref branches);
                            foreach (cWorkItem branch in branches)
                            {
                                if (branch.WiId == wi.WiId || branch.WiId == wi.prevWi) continue;
                                if (!wiSet.ContainsKey(branch.WiId))
                                {
                                    wiSet.Add(branch.WiId, branch, 0);
                                }
                                if (branch.State == CESEnum_wiState.wiState_Com)
                                {
                                    cWorkItems subSet = new cWorkItems();
                                    undoAll(branch.WiId, ref delWiIds, ref delRcIds, ref subSet, ref saveResult);
                                }
                                branch.State = CESEnum_wiState.wiState_Wait;
                            }
                        }
                        // An item that is not completed only has State1 reset to normal. A
                        // completed item is reversed with checkExists false.
                        if (wi.State != CESEnum_wiState.wiState_Com)
                        {
                            wi.State1 = CESEnum_wiState1.wiState_Normal;
                        }
                        else
                        {
                            reverseCommit(wi.WiId, ref delWiIds, ref delRcIds, ref wiSet, ref saveResult, true, false, false, "");
                            // Reversal stops at the start item. Items listed after it in wis for
                            // this case are left unchanged.
                            if (wi.WiId == wiId) break;
                        }
                    }
                }
            }
        }


        /// <summary>
        /// 后续步骤中包含已完成的工作项
        /// </summary>
        /// <param name="wiId"></param>
        /// <returns></returns>
        public bool NextStepsHasCom(string wiId)
        {
            return procInstRepo.HasDoneWorkItem(wiId);
        }


        /// <summary>
        /// Removes pending queue entries tied to the given work item ids from three ESSystem tables
        /// for the current appId. These are ES_SmQSend matched on RelaId (SmType 1, State 1),
        /// ES_MailQ matched on WiId (EmType 1, State 0), and ES_ImQ matched on SourceId (State 0).
        /// </summary>
        private void delSmQSend(string wiIds, IDBAccessor dba)
        {
            string[] fa = wiIds.Split(',');
            int i = 0;
            BOTable tb = new BOTable();
            tb.JoinTrans(this);
            tb.SetTableName("ES_SmQSend", "", "", "", "ESSystem");
            tb.AddField("AppId", ESDataTypes.eDataTypeInt, "", "", 0);
            tb.AddField("SmType", ESDataTypes.eDataTypeInt, "", "", 0);
            tb.AddField("State", ESDataTypes.eDataTypeInt, "", "", 0);
            tb.AddField("RelaId", ESDataTypes.eDataTypeString, "", "", 0);
            
            tb.SetFilter("AppId", this.m_oConnState.loginInfo.appId);
            tb.SetFilter("SmType", 1);
            tb.SetFilter("State", 1);
            
            // Ids are sent in IN filters of at most 2000. The first id of each batch resets the
            // filter, and a delete runs when the batch is full or the list ends. For example, 4500
            // ids give deletes of 2000, 2000 and 500.
            for (int j = 0; j < fa.Length; j++)
            {
                if (i == 0)
                {
                    tb.SetFilter("RelaId", fa[j], "in");
                }
                else
                {
                    tb.AddValue2Filter("RelaId", fa[j]);
                }
                i = i + 1;
                if (i == 2000 || j == fa.Length - 1)
                {
                    if (!tb.Delete(true)) ThrowError(tb.ErrInfo);
                    i = 0;
                }
            }
            // The same BOTable is pointed at the mail queue, and the counter is reset before the
            // same batching is repeated.
            tb.SetTableName("ES_MailQ", "", "", "", "ESSystem");
            tb.AddField("AppId", ESDataTypes.eDataTypeInt, "", "", 0);
            tb.AddField("EmType", ESDataTypes.eDataTypeInt, "", "", 0);
            tb.AddField("State", ESDataTypes.eDataTypeInt, "", "", 0);
            tb.AddField("WiId", ESDataTypes.eDataTypeString, "", "", 0);

            tb.SetFilter("AppId", this.m_oConnState.loginInfo.appId);
            tb.SetFilter("EmType", 1);
            tb.SetFilter("State", Convert.ToInt32(0));
            i = 0;
            for (int j = 0; j < fa.Length; j++)
            {
                if (i == 0)
                {
                    tb.SetFilter("WiId", fa[j], "in");
                }
                else
                {
                    tb.AddValue2Filter("WiId", fa[j]);
                }
                i = i + 1;
                if (i == 2000 || j == fa.Length - 1)
                {
                    if (!tb.Delete(true)) ThrowError(tb.ErrInfo);
                    i = 0;
                }
            }

            // The third pass uses the same batching on the instant-message queue.
            tb.SetTableName("ES_ImQ", "", "", "", "ESSystem");
            tb.AddField("AppId", ESDataTypes.eDataTypeInt, "", "", 0);
            tb.AddField("State", ESDataTypes.eDataTypeInt, "", "", 0);
            tb.AddField("SourceId", ESDataTypes.eDataTypeString, "", "", 0);

            tb.SetFilter("AppId", this.m_oConnState.loginInfo.appId);
            tb.SetFilter("State", Convert.ToInt32(0));
            i = 0;
            for (int j = 0; j < fa.Length; j++)
            {
                if (i == 0)
                {
                    tb.SetFilter("SourceId", fa[j], "in");
                }
                else
                {
                    tb.AddValue2Filter("SourceId", fa[j]);
                }
                i = i + 1;
                if (i == 2000 || j == fa.Length - 1)
                {
                    if (!tb.Delete(true)) ThrowError(tb.ErrInfo);
                    i = 0;
                }
            }
        }
        /// <summary>
        /// 病历打开
        /// </summary>
        /// <param name="rcId"></param>
        /// <param name="readOnly"></param>
        /// <param name="wiId"></param>
        /// <param name="noCheckAuth">不检查授权,默认检查授权,为ture时不检查</param>
        /// <param name="onlyShowCompletedFlds">只显示当前工作项包含的栏位和已执行的工作项栏位(ExecFldIdList)</param>
        /// <param name="enableShareDoc">文件共享开启后允许多人打开(只能单工作项)</param>
        /// <returns></returns>

        public bool CaseOpen(ref cOpenResult result, string rcId, bool readOnly, string wiId = "", bool noCheckAuth = false, bool noError = false, bool getFile = false, string localPath = "", bool onlyShowCompletedFlds = false, bool IgnoreNfsErr = false, bool enableShareDoc = false, bool forExport = false)
        {
            // Each open starts with cleared errors, rule caches and case state, so nothing from an
            // earlier case leaks into this result.
            this.ClearErr();
            this.ClearRuleCaches();
            ResetCaseState();
            // When authorization is checked, user id 0 is rejected with 53168 before the case is
            // even read.
            if ((!noCheckAuth) && this.curOperator.UserId == 0) ThrowError( 53168);
            // perfCounterId is passed to PerFormance.Count again in the finally block, together
            // with result.rtId.
            perfCounterId = PerFormance.Count(ref this.m_oConnState, this.m_oConnState.db, "", this.curOperator.UserId);

            bool hasWi = !string.IsNullOrEmpty(wiId);
            cRepCaseRepo rep = new cRepCaseRepo();
            rep.JoinTrans(this);
            cRepCase repCase = null;
            cWorkItemRepo wiRep = null;
            cWorkItem wi = null;
            // CheckState fills repCase. Its RtId and Locked values are copied into the result
            // before any permission check.
            rep.CheckState(rcId, ref repCase);
            result.rtId = repCase.RtId;
            result.locked = repCase.Locked;
            // A case bound to a work item cannot be edited without that work item. readOnly is
            // false on this path, so the code is 53112 + 1 = 53113.
            if (!string.IsNullOrEmpty(repCase.WiId) && !hasWi && !readOnly) ThrowError(53112 + (readOnly ? 0 : 1));

            bool ked2= false, ked3=false;
            string kedTmp="";
            if (hasWi)
            {
                wiRep = new cWorkItemRepo();
                wiRep.JoinTrans(this);
                if (!noCheckAuth)
                {

                    // Check-out of the work item is verified for this user. The failure code is
                    // 53114 for read-only and 53115 for edit.
                    if (!wiRep.getCheckOutWi(wiId, this.curOperator.UserId, readOnly, ref wi)) ThrowError(53114 + (readOnly ? 0 : 1));
                }
                else
                {
                    wi = wiRep.getWorkItem(wiId);
                }
                result.piId = wi.PiId;
                result.wftId = wi.TId;
                result.wftName = wi.TName;
                result.isFirst =wi.First;
                result.logoutAfterCommit =wi.LogoutAfterCommit;
                result.saveRetData =wi.SaveRetData;
                result.taskReadOnly = wi.IfReadOnly;
                //末提交后，先打开，再点保存
                ked2 = wi.State == CESEnum_wiState.wiState_Com || (wi.State == CESEnum_wiState.wiState_Open && wi.State1 == CESEnum_wiState1.wiState_Save)
                    || (wi.State == CESEnum_wiState.wiState_Open && wi.State1 == CESEnum_wiState1.wiState_Back && wi.First>0)
                    || (wi.State == CESEnum_wiState.wiState_Open && wi.State1 == CESEnum_wiState1.wiState_Normal && wi.First ==1);
                // ked2 first reflects the item's state: completed, open and saved, open and sent
                // back with First > 0, or open and normal with First == 1. It then stays true only
                // if a work-item row exists for wiId.
                if (ked2)
                {
                    ESRtTables rts = GetRtTables(repCase.RtId);
                    kedTmp = "";

                    foreach (ESRtTable trg in rts)
                    {
                        if (trg.Style == CESEnum_TabStyle.simple && trg.Created)
                        {
                            if (kedTmp == "")
                            {
                                // For simple tables A and B the query becomes "select
                                // ExcelServerRCID from [A_wi] where ExcelServerWiId='w' union all
                                // select ... from [B_wi] ...". Quotes in wiId are doubled.
                                kedTmp = @"select ExcelServerRCID from {0} where ExcelServerWiId='{1}'";
                            }
                            else
                            {
                                kedTmp += @" union all select ExcelServerRCID from {0} where ExcelServerWiId='{1}'";
                            }
                            kedTmp = string.Format(kedTmp,
                                SqlHelper.AddSquareBrackets(trg.Name + "_wi", m_oDba.DBMSType),
                                wiId.Replace("'", "''"));
                        }
                    }
                    // If no created simple table exists, no query runs and ked2 keeps its
                    // state-based value.
                    if (!string.IsNullOrEmpty(kedTmp))
                    {
                        IESRecordset rsTmp = this.m_oDba.ExecQuery(kedTmp, new cESParams(), null);
                        ked2 = !rsTmp.eof;
                    }
                }
                // A read-only open never reports the work item as temporarily saved, even when
                // ked2 is true.
                result.wiIsTempSaved = readOnly ? false : ked2;

            }
                
            else  if(!noCheckAuth){ 
                cACMgr am  = new cACMgr();
                am.Connect(st, "", m_sLocalDbKey, "");


                // ked3 marks the path without a work item. kedTmp is filled by CheckOpenAuth, and
                // both are passed to GetHiddenFlds.
                ked3 = true;
                if (!am.CheckOpenAuth(ref kedTmp, repCase.RtId, rcId, this.curOperator.UserId, readOnly, null))
                    ThrowError(53112 + (readOnly ? 0 : 1));
            }

            // An edit of a case opened by another user is refused with 53108. It is allowed when
            // the case is opened through a read-only task, or when sharing is enabled and OpenMode
            // is not 1.
            if (!readOnly && repCase.Opened == true && repCase.OpenById != this.curOperator.UserId)
            {
                if (!hasWi || !wi.IfReadOnly)
                   {
                       if (!enableShareDoc || (enableShareDoc && repCase.OpenMode == 1))
                       {
                           ThrowError(53108, repCase.OpenByName);
                       }
                    }
            }
            bool bTrans = false;
            try
            {
                if (!readOnly)
                {
                    if (enableShareDoc || repCase.Opened == false || (repCase.Opened == true && hasWi == true))
                    {
                        // Check-out happens before the transaction begins. A false result returns
                        // false, and the finally block still runs.
                        if (!CheckOutOne(ref result.openTime, rcId, enableShareDoc, wiId, repCase.RtId, false)) { return false; }
                    }
                }
                this.BeginTrans(ref bTrans);
                string rtId = repCase.RtId;
                // The random key kk names the working directory and the loaded case tables, and it
                // is returned in result.kk.
                string kk = Pubfunc.GetRndName();
                result.kk = kk;
                string wkDir = DBHelper.GetKKWkDir(this.m_oConnState, kk);
                string tempDir = "";
                string wpsExtName = "";
                string wpsFullName = "";
                cTmpRepo rep2 = new cTmpRepo();
                rep2.Connect(this.m_oConnState, "");
                // The template is prepared into localDB, which is closed right after.
                rep2.PrepareLocalTemplate(localDB, rtId, ref tempDir, ref wpsFullName, ref wpsExtName, this.xlFileFormat, false);
                localDB.Close();
                // An edit open builds the lock and hidden information for the user's authorized
                // fields. A read-only open stores every field ("*") in base64 and saves it.
                if (!readOnly)
                {
                    InitLockAndHiddenInf(rtId, this.curOperator.UserId, result.wftId,true);
                    result.lockFlds = GetLockedFlds(rtId, this.lockAndHiddenInf.FldsHasAuth);
                }
                else
                {
                    this.lockAndHiddenInf.RtId = rtId;
                    this.lockAndHiddenInf.FldsBase64 = GetFldsBase64(rtId, "*");
                    this.SaveLockAndHiddenInf();
                }
                result.hideFlds = GetHiddenFlds(rtId, this.curOperator.UserId, result.wftId, onlyShowCompletedFlds, wiId, result.taskReadOnly, ked3, kedTmp);//根据工作项隐藏|锁定栏位
                // When the client needs the spreadsheet, the saved case file is used if one exists
                // (withFile true). Otherwise the prepared template is copied into the working
                // directory as kk plus its extension.
                if (DBHelper.NeedDownLoadXlsFile(m_oConnState))
                {
                    string jfilename = kk + "." + wpsExtName;
                    string jfilepath = wkDir + Path.DirectorySeparatorChar + jfilename;
                    if(GetSavedCaseFile(rtId, rcId, ref jfilename, wkDir))
                    {
                        jfilepath = wkDir + Path.DirectorySeparatorChar + jfilename;
                        result.withFile = true;
                    }
                    else
                    {
                       result.withFile = false;
                       File.Copy(tempDir, jfilepath);
                   }

                    result.fileName = jfilepath;
                }

                // Data specific to the work item is loaded only when ked2 confirmed that a
                // temporary save exists.
                LoadCaseTables(kk, rtId, rcId, ked2 ? wiId : "", false, false);

                // Auto values and dictionaries are filled only for edit opens where the user has
                // at least one authorized field. Changed fields are reported through
                // result.changedFlds.
                if (!readOnly && !string.IsNullOrEmpty(lockAndHiddenInf.FldsHasAuth))
                {
                    FillAutoValuesAndDicts(rtId, kk, this.curOperator.UserId,lockAndHiddenInf.FldsHasAuth , m_oConnState.loginInfo.sesId, rcId, ref result.changedFlds, wiId);
                }
                FillFormControls(result.rtId, result.kk);

                try
                {
                    // Pictures and then links are copied to local storage. forExport applies only
                    // to pictures. A failure sets nfsErr and aborts the open unless IgnoreNfsErr
                    // is set.
                    this.casePicRepo.Db2Local_(CESEnum_PicOrLink.ePic, kk, rcId, localPath,"",getFile,result.withFile,false, forExport);
                    this.casePicRepo.Db2Local_(CESEnum_PicOrLink.eLink, kk, rcId, localPath, "", getFile, result.withFile, false, false);
                }
                catch (Exception nfsEx)
                {
                    result.nfsErr = true;
                    if (!IgnoreNfsErr)
                    {
                        this.ThrowError(nfsEx.Message);
                    }
                }

                // Only app number 2 with a web login moves the template's temporary pictures.
                if (this.m_oConnState.loginInfo.appNo == 2 && this.m_oConnState.loginInfo.loginType == CESEnum_LoginType.logESWeb)
                {
                    rep2.MoveTmpPics(rtId);
                }
                rep.setNotReadPass(kk, rcId);

                // localDba is committed on its own, before the work item update and the log entry that
                // follow in the main transaction.
                if (!localDba.CommitTrans()) { this.ThrowError(localDba.errDescription); }

                 // localDba was committed above, so marking the work item as opened belongs to the
                 // main transaction, together with the log entry.
                 if (hasWi) {
                    wiRep.JoinTrans(this);
                    if (!wiRep.setWiOpened(wiId, this.curOperator.UserId))
                    {                        
                        this.ThrowError(wiRep.ErrDescription);
                    }
                }

                string logName = "";
                string logText = "";
                logName = GetErrMsg( 53125);//'打开了病历（'
                // The log text joins the open message, the case description, and the read-only or
                // edit wording.
                logText = logName + ", " + repCase.Desc + "," + (readOnly ? GetErrMsg( 53152) : GetErrMsg( 53153));//'只读&编辑方式）'
                
                DBHelper.LogAction(this.m_oDba, this.m_oConnState, logName, logText, rtId, rcId, wiId, CESEnum_LogType.UserOperation);
                return this.CommitTrans(ref bTrans);
            }
            catch (Exception ex)
            {
                // Any failure sets a custom error and returns false. The finally block still ends
                // the transaction and records the performance count.
                SetErr( "Error in cESM.CaseOpen: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally  
            {
                this.EndTrans(bTrans);
                PerFormance.Count(ref m_oConnState, this.m_oConnState.db, perfCounterId, "", result.rtId);
            }
        }
    }
