using System;
using System.Collections.Generic;

    public partial class cESM : BaseDBOperator
    {
        #region "私有方法"

        /// <summary>
        /// Numbers the field for the rows whose kk matches and returns true on every path that does
        /// not end in ThrowError. When the session copy of the table is used, "T{Id}" is appended
        /// to usedTables, but only if at least one row was found.
        /// </summary>
        private bool AssignAutoIds(string kk, string rtId, string idScope, string idOption, ESRtTable table, ESRtField field,
            ESRtTables tables, ref string usedTables, bool onlyEmpty = false, int idMode = 0, Dictionary<string, object> userInfo = null)
        {
            // A field with no numbering standard in FldStdList needs no IDs, so the method returns
            // at once.
            if (field.FldStdList.Count == 0)
            {
                // 不是自动编号字段！
                return true;
            }
            // Starts as the plain table name; it is replaced below by the session copy when that
            // copy exists.
            string tableName = string.Format("T{0}", table.Id);
            bool isBigTable = false;
            // Name of the session copy, for example sesId "ab" and table 7 give "Sab_T7". Only
            // non-simple tables look for it: cross tables as a view, the other styles as a table.
            string sesTableName = "S" + m_oConnState.loginInfo.sesId + "_T" + table.Id;
            // Doubling single quotes lets kk sit inside the quoted SQL literal in the where
            // clauses below; a null kk becomes an empty string.
            string kkValue = (kk ?? "").Replace("'", "''");
            if (table.Style != CESEnum_TabStyle.simple)
            {
                if (table.Style != CESEnum_TabStyle.cross)
                {
                    isBigTable = DBHelper.TableExists(m_oDba, sesTableName);
                }
                else
                {
                    isBigTable = DBHelper.ViewExists(m_oDba, sesTableName);
                }
                if (isBigTable)
                {
                    tableName = sesTableName;
                }
            }
            // Cross tables keep each head mark in its own table, so the mark is appended after any
            // session substitution, for example "T7" with mark "H" becomes "T7_H" or "Sab_T7_H".
            if (table.Style == CESEnum_TabStyle.cross)
            {
                tableName = tableName + "_" + field.HeadMark;
            }
            
            string selectList = "";
            string whereClause = "";
            string fromList = tableName;
            // Column 0 is always the row key (rn for the session copy, _rowId_ aliased rowid
            // otherwise) and column 1 the ID field. The loops below read them by these positions,
            // so the order must stay.
            if (isBigTable)
            {
                selectList = string.Format("{0}.rn as rn,{0}.F{1}", tableName, field.Id);
            }
            else
            {
                selectList = string.Format("{0}._rowId_ as rowid,{0}.F{1}", tableName, field.Id);
            }
            whereClause = string.Format("{0}.kk='{1}'", tableName, kkValue);
            // With onlyEmpty, rows that already hold a non-empty ID are left out.
            if (onlyEmpty)
            {
                whereClause = whereClause + string.Format(" and ({0}.F{1} is null or {0}.F{1}='')", tableName, field.Id);
            }

            ESRtField bindField = null;
            // Each thisCaseVar bind adds the bound column to the select so the per-row loop can
            // read it by the name "F{BindRtfId}". Binds of other types add nothing here.
            if (field.HasBindFld)
            {
                foreach (ESRtFldStd_BindTo bind in field.FldIdBinds)
                {
                    if (bind.Type == CESEnum_IdPartType.thisCaseVar)
                    {
                        // A form-variable bind must name a field; a field id of 0 raises error
                        // 53117.
                        if (bind.BindRtfId == 0)
                        {
                            // 绑定表单变量，必须指定绑定的表单变量字段
                            ThrowError(53117, new string[] { table.Name + "." + field.Name });
                        }
                        if (bind.BindRttId == table.Id)
                        {
                            // 绑定当前数据表
                            if (table.Style != CESEnum_TabStyle.cross)
                            {
                                // A non-cross table binding to its own field reads the column from
                                // the same table, so no join is needed.
                                Pubfunc.f_appItemToList(string.Format("{0}.F{1}", tableName, bind.BindRtfId), ref selectList, ",", false);
                            }
                            else
                            {
                                bindField = table.Fields.ItemById(bind.BindRtfId);
                                // In a cross table, a bound field with the same head mark lives in
                                // the same per-mark table.
                                if (bindField.HeadMark == field.HeadMark)
                                {
                                    Pubfunc.f_appItemToList(string.Format("{0}.F{1}", tableName, bind.BindRtfId), ref selectList, ",", false);
                                }
                                else
                                {
                                    // A different head mark needs a join to that mark's table,
                                    // which the session copy does not allow (R53183).
                                    if (isBigTable)
                                    {
                                        string errText = ResourceExternal.LoadResString("R53183", "大明细数据表@的自动编号中使用的表单变量，行标字段只能绑定行标字段，列标字段只能绑定列标字段，数据字段不支持绑定。");
                                        ThrowError(ResourceExternal.ErrMsg(errText, new string[] { table.Name + "." + field.Name }));
                                    }
                                    // The join is built from the plain name T{id}_{mark}. The
                                    // tables are listed comma-separated, so kk equality on each
                                    // side is the only link between them.
                                    Pubfunc.f_appItemToList(string.Format("T{0}_{1}.F{2}", table.Id, bindField.HeadMark, bindField.Id), ref selectList, ",", false);
                                    Pubfunc.f_appItemToList(string.Format("T{0}_{1}", table.Id, bindField.HeadMark), ref fromList, ",", false);
                                    Pubfunc.f_appItemToList(string.Format("T{0}_{1}.kk='{2}'", table.Id, bindField.HeadMark, kkValue), ref whereClause, " and ", false);
                                }
                            }
                        }
                        else
                        {
                            // Binding to another table is rejected for the session copy (R53184).
                            if (isBigTable)
                            {
                                string errText = ResourceExternal.LoadResString("R53184", "大明细数据表@的自动编号中使用的表单变量不支持绑定到其他数据表字段。");
                                ThrowError(ResourceExternal.ErrMsg(errText, new string[] { table.Name + "." + field.Name }));
                            }
                            // Otherwise table T{BindRttId} is joined in by the same kk condition.
                            Pubfunc.f_appItemToList(string.Format("T{0}.F{1}", bind.BindRttId, bind.BindRtfId), ref selectList, ",", false);
                            Pubfunc.f_appItemToList(string.Format("T{0}", bind.BindRttId), ref fromList, ",", false);
                            Pubfunc.f_appItemToList(string.Format("T{0}.kk='{1}'", bind.BindRttId, kkValue), ref whereClause, " and ", false);
                        }
                    }
                }
            }

            // 根据是否有绑定关联规则查询待编号数据
            string sql = "";
            CLDBCommon.cESParams sqlParams = new CLDBCommon.cESParams();
            CLDBCommon.IESRecordset rs = null;
            try
            {
                // For example, table 7 field 3 with no binds gives "select T7._rowId_ as
                // rowid,T7.F3 from T7 where T7.kk='k'".
                sql = "select " + selectList + " from " + fromList + " where " + whereClause;
                // Big tables are read and written through dba, all others through localDba. boTable
                // below connects to the same one.
                if (isBigTable)
                {
                    // sqlParams stays empty because every value is inlined in the SQL text. The
                    // session copy is read through dba, the others through localDba.
                    rs = dba.ExecQuery(sql, sqlParams, null);
                }
                else
                {
                    rs = localDba.ExecQuery(sql, sqlParams, null);
                }
                // 开始编号！
                if (rs.eof)
                {
                    return true;
                }
                if (isBigTable)
                {
                    Pubfunc.f_appItemToList(string.Format("T{0}", table.Id), ref usedTables, ",", false);
                }
                string idFieldName = string.Format("F{0}", field.Id);
                // BOTable buffers the key column (rn, or rowId plus mark) and the ID column.
                // SetFldValue fills buffer row rowIndex, and Update2DB writes the buffered rows
                // back matched on the key column.
                BOTable boTable = new BOTable();
                if (isBigTable)
                {
                    boTable.Connect(dba);
                }
                else
                {
                    boTable.Connect(localDba);
                }
                boTable.SetTableName(tableName, "", "", "", "");
                if (isBigTable)
                {
                    boTable.AddField("rn", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
                }
                else
                {
                    boTable.AddField("rowId", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
                    boTable.AddField("mark", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
                }
                boTable.AddField(idFieldName, CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
                // The row count is the batch size asked of NewId in the unbound case.
                int rowCount = rs.rowCount;
                ESStdAutoIdRepo autoIdRepo = new ESStdAutoIdRepo();
                autoIdRepo.Connect(m_oConnState, "", "");
                if (userInfo != null)
                {
                    autoIdRepo.SysUserInfoByName = userInfo;
                }
                int rowId = 0;
                int rowIndex = 0;
                // Without binds, a single NewId call returns rowCount IDs joined by tabs, and the
                // n-th ID goes to the n-th row in recordset order. For example "A1\tA2\tA3"
                // numbers three rows.
                if (!field.HasBindFld)
                {
                    // 不存在绑定的表单变量字段
                    //  1、不存在待编号记录，直接结束编号
                    //  2、获取批量编号，并按先后顺序赋值编号
                    string ids = "";
                    ids = autoIdRepo.NewId(field.StdName, m_oConnState.loginInfo.sesId, idScope, idOption, rowCount, idMode);
                    // An empty answer from NewId raises the repository's ErrDescription.
                    if (string.IsNullOrEmpty(ids))
                    {
                        ThrowError(autoIdRepo.ErrDescription);
                    }
                    string[] idList = ids.Split('\t');

                    while (!rs.eof)
                    {
                        rowId = rs.get_fieldsInt(0, 0);
                        if (isBigTable)
                        {
                            boTable.SetFldValue("rn", rowId, rowId, rowIndex, null, Enum_FldValueState.normal, true, false);
                        }
                        else
                        {
                            boTable.SetFldValue("rowId", rowId, rowId, rowIndex, null, Enum_FldValueState.normal, true, false);
                            // Plain-table rows also get mark set to 1, which is written together
                            // with the ID.
                            boTable.SetFldValue("mark", 1, rowIndex, false, null, Enum_FldValueState.normal, true, false, true);
                        }
                        boTable.SetFldValue(idFieldName, idList[rowIndex], rowIndex, false, null, Enum_FldValueState.normal, true, false, true);
                        rs.MoveNext();
                        rowIndex++;
                    }
                    if (isBigTable)
                    {
                        // Writes all buffered rows, matched on rn, and updates only the ID column.
                        boTable.Update2DB(-1, "rn", idFieldName);
                    }
                    else
                    {
                        boTable.Update2DB(-1, "rowId", "mark," + idFieldName);
                    }
                    return true;
                }

                // 对每条记录，循环判断
                bool skip = false;
                // Both per-row options come from the first numbering standard only; the early
                // return guarantees it exists.
                bool newIdOnBindChange = field.FldStdList.Item(0).NewIdBindChg;
                bool noBindNoId = field.FldStdList.Item(0).NoBindNoId;
                bool hasLock = false;
                string idValue = "";
                string bindValue = "";
                string changedIds = "";
                string prevId = "";
                // 标识第一次
                bool isFirst = true;
                // The cursor advances at the top of each pass except the first, so every row is
                // visited once and an eof after MoveNext ends the loop.
                while (!rs.eof)
                {
                    if (isFirst)
                    {
                        isFirst = false;
                    }
                    else
                    {
                        rs.MoveNext();
                        if (rs.eof)
                        {
                            break;
                        }
                    }
                    // A row holds a lock when its current ID (column 1) is non-empty and
                    // checkUsedIn reports it as used in idScope.
                    idValue = rs.get_fieldsText(1, "");
                    hasLock = idValue != "";
                    if (hasLock)
                    {
                        hasLock = autoIdRepo.checkUsedIn(idScope, field.StdId, idValue);
                    }
                    // A row is skipped only when it holds a locked ID and NewIdBindChg is set;
                    // every other row is numbered again.
                    if (!hasLock || !newIdOnBindChange)
                    {
                        // 判断是否存在绑定值
                        skip = false;
                        foreach (ESRtFldStd_BindTo bindTo in field.FldIdBinds)
                        {
                            if (bindTo.Type == CESEnum_IdPartType.thisCaseVar)
                            {
                                bindValue = rs.get_fields("F" + bindTo.BindRtfId, "").ToString();
                                // An empty bound value stops numbering of this row only when
                                // NoBindNoId is set; otherwise the empty value is passed on.
                                if (string.IsNullOrEmpty(bindValue))
                                {
                                    // 仅当存在绑定时不准编号时，才结束当前编号
                                    if (noBindNoId)
                                    {
                                        skip = true;
                                        break;
                                    }
                                }
                                if (!string.IsNullOrEmpty(bindValue))
                                {
                                    bindField = tables.FindFld(bindTo.BindRtfId);
                                    // Date binds are trimmed at the first space. With pureDate a
                                    // value "X Y" becomes "X"; with pureTime it becomes "Y".
                                    if (bindField != null && bindField.BaseType == CESEnum_BaseType.esBaseTypeDate)
                                    {
                                        if (bindField.TimeFmt == CESEnum_TimeFmt.pureDate)
                                        {
                                            bindValue = bindValue.ToString().Split(' ')[0];
                                        }
                                        else if (bindField.TimeFmt == CESEnum_TimeFmt.pureTime)
                                        {
                                            bindValue = bindValue.ToString().Split(' ')[1];
                                        }
                                    }
                                }
                                // 添加用于匹配的关联数据
                                autoIdRepo.setAutoIdStyle(field.StdId, bindValue.ToString(), bindTo.PartId);
                            }
                        }
                        // skip is only ever set when noBindNoId is true, so this test means the
                        // row was not skipped.
                        if (!noBindNoId || !skip)
                        {
                            // The row's old ID, possibly empty, is kept and added to changedIds
                            // after the row is buffered.
                            prevId = idValue;
                            // Asks for a single ID per row; an empty answer raises ErrInfo.
                            idValue = autoIdRepo.NewId(field.StdName, m_oConnState.loginInfo.sesId, idScope, idOption, 1, idMode);
                            if (idValue == "")
                            {
                                ThrowError(autoIdRepo.ErrInfo);
                            }
                            rowId = rs.get_fieldsInt(0, 0);
                            if (isBigTable)
                            {
                                boTable.SetFldValue("rn", rowId, rowId, rowIndex, null, Enum_FldValueState.normal, true, false);
                            }
                            else
                            {
                                boTable.SetFldValue("rowId", rowId, rowId, rowIndex, null, Enum_FldValueState.normal, true, false);
                                boTable.SetFldValue("mark", 1, rowIndex, false, null, Enum_FldValueState.normal, true, false, true);
                            }
                            boTable.SetFldValue(idFieldName, idValue, rowIndex, false, null, Enum_FldValueState.normal, true, false, true);
                            // rowIndex counts only numbered rows, so buffer rows stay consecutive
                            // even when rows are skipped.
                            rowIndex++;
                            Pubfunc.f_appItemToList(prevId, ref changedIds, "\t", false);
                        }
                    }
                }
                // 强制更新
                if (isBigTable)
                {
                    boTable.Update2DB(-1, "rn", idFieldName);
                }
                else
                {
                    boTable.Update2DB(-1, "rowId", "mark," + idFieldName);
                }
                // 更新内部缓存区
                if (!string.IsNullOrEmpty(changedIds) && !autoIdRepo.ReSetIdState(field.StdId, changedIds))
                {
                    ThrowError(autoIdRepo.ErrInfo);
                }
                return true;
            }
            finally
            {
                // The recordset is disposed on every exit, including the early returns and thrown
                // errors.
                if (rs != null)
                    rs.Dispose();
            }
        }
        #endregion
        #region "执行规则操作"

        /// <summary>本地执行选择的规则</summary>
        public bool ExecURules(cRules rules, string rtId, string rcId, ref string openIds, ref string openWordFiles, ref string reSaveRcIds, string kk = "", int wftId = 0, string wftName = "", string fileName = "")
        {
            // Runs the given rules locally (local DB, isLocal true) in one transaction. Returns
            // false if an exception is caught, with the error recorded, or if committing work
            // items fails. Otherwise it returns the commit result. The ref outputs are set only
            // after a successful commit, so on failure they keep their incoming values.
            ResetCaseState();
            ClearRuleCaches();
            int userId = curOperator.UserId;
            curRtTables = GetRtTables(rtId);
            EnsureRuleAgent();
            // The shared agent is first set up here with the loaded tables; the core ExecRules
            // sets it up again with null tables.
            sharedRuleAgent.InitForApp(rtId, userId, rcId, kk, wftName, curRtTables, null, true);
            bool inTrans = false;
            bool hasPics = false;
            ClearErr();
            ResetMsgOp();
            try
            {
                // BeginPicBatch runs before the transaction starts; its result decides whether pictures are
                // uploaded after a successful commit.
                hasPics = BeginPicBatch();
                // inTrans is passed by reference so that EndTrans in finally knows whether a
                // transaction is still open.
                BeginTrans(ref inTrans);
                string msg = "";
                cSaveResult saveResult = new cSaveResult();
                // Key "{rtId}_0_{wftId}", for example "12_0_0", matches the key the other overload
                // uses for given rules. The old entry is replaced so later lookups see these
                // rules.
                string ruleKey = string.Format("{0}_{1}_{2}", rtId, 0.ToString(), wftId);
                if (rulesCache.ContainsKey(ruleKey))
                {
                    rulesCache.Remove(ruleKey);
                }
                rulesCache.Add(ruleKey, rules);
                ExecRules(ref saveResult, rules, rtId, rcId, ref msg, kk, userId, wftId, wftName, true, false, Enum_DataIn.eDataInLocalDB, fileName, false);
                // 更新缓存的规则
                PackDeletedRules(rulesCache);
                // Everything after this point runs only when the commit succeeded.
                bool ok = CommitTrans(ref inTrans);
                if (ok)
                {
                    openIds = saveResult.OpenIds;
                    openWordFiles = saveResult.OpenWordFiles;
                    reSaveRcIds = saveResult.ReSaveRcIds;
                    string wiIds = "";
                    // A failure here returns false even though the data transaction has already
                    // been committed.
                    if (!CommitDataWriterWorkItems(ref wiIds, false, false, null))
                    {
                        return false;
                    }
                    // 通知规则应用到服务端
                    foreach (cRuleBase rule in rules)
                    {
                        // The first message rule sets msgOp. Otherwise msgOp keeps whatever value it
                        // already had, and the notify below depends on it.
                        if (rule.RuleType == Enum_RuleType.eRuleMessage)
                        {
                            msgOp = CESEnum_IMesop.esopRuleMessageApply;
                            break;
                        }
                    }
                    // No notification is sent while msgOp is still esopNone.
                    if (msgOp != CESEnum_IMesop.esopNone)
                    {
                        // 同步消息到服务端
                        cIMA.SendMsgNotify(st, msgOp);
                    }
                    // 产生流转
                    if (CanSendToFw())
                    {
                        // The new normal work-item ids are added to the list, and the same list is
                        // passed as both arguments.
                        Pubfunc.f_appItemToList(saveResult.newNormalWiIds, ref wiIds, ",", false);
                        QueueFwNotice(wiIds, wiIds);
                    }
                    // Picture deletions and the batch end are applied only when BeginPicBatch
                    // reported pictures and the commit succeeded.
                    if (hasPics)
                    {
                        // 上传图片
                        casePicRepo.ApplyDelete();
                        // 同步图片
                        casePicRepo.EndBatch();
                    }
                }
                return ok;
            }
            catch (Exception ex)
            {
                // Pending delete state is dropped and the error stored; the exception is not
                // rethrown, so callers must check the result.
                delState.Clear();
                SetErr("Error in cESM.ExecURules: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                // Runs on every exit, so an open transaction is always ended.
                EndTrans(inTrans);
            }
        }

        /// <summary>
        /// Creates the shared agent once and joins it to this object's transaction, so every rule
        /// run through it works inside the same transaction. Later calls reuse it.
        /// </summary>
        private void EnsureRuleAgent()
        {
            if (sharedRuleAgent == null)
            {
                sharedRuleAgent = new cRuleAgent();
                sharedRuleAgent.JoinTrans(this);
            }
        }

        /// <summary>本地、服务器均可执行规则</summary>
        private void ExecRules(cRules rules, string rtId, string rcId, ref string msg, ref cSaveResult result, string kk = "", int userId = 0, int wftId = 0, string wftName = "", bool isLocal = false, bool serverSide = false, Enum_DataIn dataIn = Enum_DataIn.eDataInLocalDB, string fileName = "")
        {
            // Forwards to the core overload with its arguments reordered and recursive false.
            ExecRules(ref result, rules, rtId, rcId, ref msg, kk, userId, wftId, wftName, isLocal, serverSide, dataIn, fileName, false);
        }

        /// <summary>按照指定的顺序执行传递的规则集合</summary>
        private void ExecRules(ref cSaveResult result, cRules rules, string rtId, string rcId, ref string msg, string kk = "", int userId = 0, int wftId = 0, string wftName = "", bool isLocal = false, bool serverSide = false, Enum_DataIn dataIn = Enum_DataIn.eDataInLocalDB, string fileName = "", bool recursive = false)
        {
            // A null or empty rule set is a no-op, so result and msg are left unchanged.
            if (rules == null)
            {
                return;
            }
            if (rules.Count == 0)
            {
                return;
            }
            EnsureRuleAgent();
            cRuleAgent agent = sharedRuleAgent;
            if (string.IsNullOrEmpty(kk))
            {
                // With no kk, the runtime tables are loaded (or taken from the cache) for rtId.
                curRtTables = GetRtTables(rtId);
            }
            if (string.IsNullOrEmpty(kk))
            {
                // When conditions or special parameters need case data but no kk was given, a
                // random kk is generated and the case tables are loaded under it.
                if (rules.HasExecCondSpec() || rules.HasSpecParam())
                {
                    kk = Pubfunc.GetRndName();
                    RefreshTmp(rtId, true);
                    LoadCaseTables(kk, rtId, rcId, "", false, false);
                }
            }
            // The shared agent is set up again for each rule set with the current kk, which may be
            // the generated one.
            agent.InitForApp(rtId, userId, rcId, kk, wftName, null, null, true);
            cRules execRules = rules;
            // Rules that read server data skip PrepareRulesRtTables; command-list and local rules go through it.
            if (dataIn != Enum_DataIn.eDataInServerDB)
            {
                agent.PrepareRulesRtTables(execRules, dataIn);
            }
            CLDBCommon.IESRecordset rs = null;
            try
            {
                // 转换字段
                cRuleBaseRepo ruleRepo = new cRuleBaseRepo();
                ruleRepo.Connect(st, "", "");
                // Converts fields tied to runtime-data encryption before any rule runs.
                ruleRepo._CheckUpdRtDataEncrypt(rules);
                // 需要重新保存的单据标识
                string reSaveIds = "";
                foreach (cRuleBase rule in rules)
                {
                    // 单个规则时，判断执行条件
                    if (!string.IsNullOrEmpty(rule.ExecCondSpec))
                    {
                        // Each rule with a condition gets a new agent connected with
                        // m_sLocalDbKey; a false answer skips the rule.
                        cRuleAgent condAgent = new cRuleAgent();
                        condAgent.Connect(st, "", m_sLocalDbKey);
                        condAgent.InitForApp(rtId, userId, rcId, kk, wftName, null, null, true);
                        if (!condAgent.AnswerIsTrue(rule.ExecCondSpec, rtId, rcId, kk, wftName))
                        {
                            continue;
                        }
                    }
                    rs = null;
                    // New-word rules run only when the login type is unknown or ESWeb; for other
                    // login types they are skipped entirely.
                    if (rule.RuleType != Enum_RuleType.eRuleNewWord || m_oConnState.loginInfo.loginType == CESEnum_LoginType.logUnknow || m_oConnState.loginInfo.loginType == CESEnum_LoginType.logESWeb)
                    {
                        // A failing rule raises the agent's ErrInfo. Ids of records to save again
                        // collect in reSaveIds across rules.
                        if (!agent.ExecRule(rule, dataIn, ref rs, ref reSaveIds, serverSide, isLocal))
                        {
                            ThrowError(agent.ErrInfo);
                        }
                        // Handlers run only when the rule returned a recordset. Each type matches
                        // at most one handler, and NewCase and DelCase also rebuild the runtime
                        // state below.
                        if (rs != null)
                        {
                            if (rule.RuleType == Enum_RuleType.eRuleDelCase)
                            {
                                DeleteCases(ref rs, rule, ref msg, ref result);
                            }
                            if (rule.RuleType == Enum_RuleType.eRuleNewCase)
                            {
                                Save2Excel(ref result, rs, rule, kk, userId, rcId, isLocal, recursive);
                            }
                            if (rule.RuleType == Enum_RuleType.eRuleUpd || rule.RuleType == Enum_RuleType.eRuleInsDetail)
                            {
                                FillPicAndLinkFlds(rs, rule, serverSide, rcId, kk, isLocal);
                            }
                            if (rule.RuleType == Enum_RuleType.eRuleMail)
                            {
                                QueueRuleMails(rs, rule, rcId, kk, fileName);
                            }
                            if (rule.RuleType == Enum_RuleType.eRuleUser)
                            {
                                UpdateUserInfo(rs, rule, rcId, kk);
                            }
                            if (rule.RuleType == Enum_RuleType.eRuleNewWord)
                            {
                                Save2Word(ref result, rs, rule, kk, isLocal);
                            }
                            if (rule.RuleType == Enum_RuleType.eRuleWebApiWriter)
                            {
                                ExecWebApiRule(rs, rule.RuleId, false, rcId, dataIn);
                            }
                            // GetRtTables returns the cached entry for rtId when one exists, so
                            // the refresh only loads anew if the cache was cleared. The agent is
                            // then set up again with whatever tables are available.
                            if (rule.RuleType == Enum_RuleType.eRuleNewCase || rule.RuleType == Enum_RuleType.eRuleDelCase)
                            {
                                // 重新创建运行期
                                if (curRtTables != null)
                                {
                                    curRtTables = GetRtTables(rtId);
                                }
                                if (curRtTables == null)
                                {
                                    agent.InitForApp(rtId, userId, rcId, kk, wftName, null, null, true);
                                }
                                else
                                {
                                    agent.InitForApp(rtId, userId, rcId, kk, wftName, curRtTables, null, true);
                                }
                            }
                        }
                    }
                }
                // 合并需要重新保存的KK值
                Pubfunc.f_mergeSet(reSaveIds, ref result.ReSaveRcIds, ',');
            }
            finally
            {
                // The using block disposes whatever recordset rs refers to at exit; a null rs is
                // skipped.
                using (rs)
                {
                }
            }

        }

        /// <summary>在表及其_wi、_bak副本上执行同一语句</summary>
        private void ExecSqlWithCopies(string sql, string tableName)
        {
            // An empty statement does nothing. Otherwise the statement runs on the table and then
            // on each of its _wi and _bak copies that exist. Every occurrence of the table name in
            // the SQL text is replaced, for example "update T5 set ..." becomes "update T5_wi set
            // ...".
            if (string.IsNullOrEmpty(sql))
            {
                return;
            }
            m_oDba.ExecSql(ref sql, null);
            string copySql;
            if (DBHelper.CheckTableExists(m_oDba, tableName + "_wi"))
            {
                copySql = sql.Replace(tableName, tableName + "_wi");
                m_oDba.ExecSql(ref copySql, null);
            }
            if (DBHelper.CheckTableExists(m_oDba, tableName + "_bak"))
            {
                copySql = sql.Replace(tableName, tableName + "_bak");
                m_oDba.ExecSql(ref copySql, null);
            }
        }

        /// <summary>
        /// Runs the rules with a fresh result object that is not returned to the caller.
        /// </summary>
        private void ExecRules(string rtId, string rcId, string kk = "", int userId = 0, int wftId = 0, string wftName = "", bool useGivenRules = false, bool deferred = false, bool serverSide = false, bool alsoLocal = false, cRules rules = null, string fileName = "")
        {
            cSaveResult result = new cSaveResult();
            ExecRules(ref result, rtId, rcId, kk, userId, wftId, wftName, useGivenRules, deferred, serverSide, alsoLocal, rules, fileName);
        }

        private void ExecRules(ref cSaveResult result, string rtId, string rcId, string kk = "", int userId = 0, int wftId = 0, string wftName = "", bool useGivenRules = false, bool deferred = false, bool serverSide = false, bool alsoLocal = false, cRules rules = null, string fileName = "")
        {
            // Maps the flags to a data source and op key. Given rules map to local "0". Deferred
            // server rules map to server "3". Deferred client rules map to command list "1", or
            // "0,1" with alsoLocal. Everything else maps to server "2".
            Enum_DataIn dataIn = Enum_DataIn.eDataInLocalDB;
            string opKey = "";
            if (useGivenRules)
            {
                if (rules == null)
                {
                    // Given rules must be non-null and non-empty; otherwise error 37206 is raised.
                    ThrowError(37206, new string[0]);
                }
                if (rules.Count == 0)
                {
                    ThrowError(37206, new string[0]);
                }
                dataIn = Enum_DataIn.eDataInLocalDB;
                opKey = 0.ToString();
            }
            else if (deferred)
            {
                if (serverSide)
                {
                    dataIn = Enum_DataIn.eDataInServerDB;
                    opKey = 3.ToString();
                }
                else
                {
                    dataIn = Enum_DataIn.eDataInCommandList;
                    opKey = 1.ToString();
                    if (alsoLocal)
                    {
                        // 先本地执行，然后再放入队列执行
                        opKey = 0.ToString() + "," + opKey;
                    }
                }
            }
            else
            {
                dataIn = Enum_DataIn.eDataInServerDB;
                opKey = 2.ToString();
            }
            cRules execRules = null;
            // For example rtId "12", opKey "0,1" and wftId 0 give "12_0,1_0". Given rules replace
            // any cached entry under this key, and other modes read the cache or load into it.
            string cacheKey = string.Format("{0}_{1}_{2}", rtId, opKey, wftId);
            if (useGivenRules)
            {
                execRules = rules;
                if (rulesCache.ContainsKey(cacheKey))
                {
                    rulesCache.Remove(cacheKey);
                }
                rulesCache.Add(cacheKey, execRules);
            }
            else
            {
                execRules = GetCachedRules(rtId, opKey, wftId);
            }
            // An empty rule set ends the call before any rule work starts.
            if (execRules.Count == 0)
            {
                return;
            }
            string msg = "";
            // isLocal is passed as useGivenRules, so only explicitly given rules run as local.
            ExecRules(ref result, execRules, rtId, rcId, ref msg, kk, userId, wftId, wftName, useGivenRules, serverSide, dataIn, fileName, false);
        }

        /// <summary>删除规则选出的案件：先删除子案件，再删除父案件</summary>
        private void DeleteCases(ref CLDBCommon.IESRecordset rs, cRuleBase rule, ref string msg, ref cSaveResult result)
        {
            // Prepares the local template of the rule's target form; the three string outputs all
            // land in tmp and are not used. It then splits the recordset's ids in column 0: an
            // empty column 1 marks a top-level case and any other value a child case.
            string tmp = "";
            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.Connect(m_oConnState, "", "");
            tmpRepo.PrepareLocalTemplate(localDB, rule.RtIdDest, ref tmp, ref tmp, ref tmp, CESEnum_fileFormat.xls, true);
            string caseIds = "";
            string childIds = "";
            while (!rs.eof)
            {
                if (rs.get_fieldsText(1, "") == "")
                {
                    Pubfunc.f_appItemToList(rs.get_fieldsText(0, null), ref caseIds, ",", false);
                }
                else
                {
                    Pubfunc.f_appItemToList(rs.get_fieldsText(0, null), ref childIds, ",", false);
                }
                rs.MoveNext();
            }
            // 先处理子案件
            string[] ids = null;
            // Child cases are deleted one at a time before their parents; any failure raises
            // ErrInfo.
            if (!string.IsNullOrEmpty(childIds))
            {
                ids = childIds.Split(',');
                for (int index = 0; index < ids.Length; index++)
                {
                    if (!DeleteProc(ids[index], ref msg, ref result, true, rule.RuleName))
                    {
                        ThrowError(ErrInfo);
                    }
                }
            }
            // 后处理父案件
            if (!string.IsNullOrEmpty(caseIds) && !CaseDelete(caseIds, rule.RtIdDest, ref result, true, rule.RuleName, true, true))
            {
                ThrowError(ErrInfo);
            }
        }
        #endregion
        #region "数据操作"

        /// <summary>获取表单的运行期数据表，已缓存的直接返回</summary>
        private ESRtTables GetRtTables(string rtId)
        {
            // rtTablesCache is keyed only by rtId and is shared with GetWordRtTables, so whichever method
            // loads an rtId first decides what both return.
            if (rtTablesCache.ContainsKey(rtId))
            {
                return rtTablesCache[rtId];
            }
            // On a cache miss, the local template is prepared first if the local DB does not have
            // it yet.
            if (!localDB.IsTmpCached(rtId))
            {
                cTmpRepo tmp = new cTmpRepo(m_oConnState, "", "");
                tmp.PrepareLocalTemplate(localDB, rtId);
            }
            ESRtTableRepo repo = new ESRtTableRepo();
            ESRtTables tables = repo.GetAll_Local(rtId, localDba, CESEnum_TabStyle.unknown, false, true, false);
            if (tables == null)
            {
                ThrowError(repo.ErrInfo);
            }
            foreach (ESRtTable table in tables)
            {
                // Each table is stamped with the server connection's DBMS type; GetWordRtTables
                // does not do this.
                table.DBMSType2 = dba.DBMSType;
            }
            rtTablesCache.Add(rtId, tables);
            return tables;
        }

        /// <summary>
        /// On a cache miss, creates the Word template data and then loads the tables with the fifth
        /// GetAll_Local flag false. The result is stored in the same cache as GetRtTables.
        /// </summary>
        private ESRtTables GetWordRtTables(string rtId)
        {
            if (rtTablesCache.ContainsKey(rtId))
            {
                return rtTablesCache[rtId];
            }
            ESTmpWordRepo wordRepo = new ESTmpWordRepo();
            wordRepo.Connect(st, "", "");
            wordRepo.CreateTmpData(localDB, rtId);
            ESRtTableRepo repo = new ESRtTableRepo();
            ESRtTables tables = repo.GetAll_Local(rtId, localDba, CESEnum_TabStyle.unknown, false, false, false);
            if (tables == null)
            {
                ThrowError(repo.ErrInfo);
            }
            rtTablesCache.Add(rtId, tables);
            return tables;
        }

        /// <summary>
        /// Returns the cached rule set for "{rtIds}_{op}_{wftId}". On a miss it loads rules
        /// filtered by op, workflow and SuperRuleType 2, stores them, and then hands out the same
        /// object on later calls.
        /// </summary>
        private cRules GetCachedRules(string rtIds, string op, int wftId = 0)
        {
            string key = string.Format("{0}_{1}_{2}", rtIds, op, wftId);
            if (rulesCache.ContainsKey(key))
            {
                return rulesCache[key];
            }
            CESType_FilterRule filter = new CESType_FilterRule();
            filter.rtIds = rtIds;
            filter.Op = op;
            filter.wftId = wftId;
            filter.SuperRuleType = 2;
            cRuleBaseRepo repo = new cRuleBaseRepo();
            repo.Connect(m_oConnState, "", "");
            cRules rules = repo.GetAll(filter);
            if (rules == null)
            {
                ThrowError(repo.ErrInfo);
            }
            rulesCache.Add(key, rules);
            return rules;
        }

        /// <summary>
        /// Loads rules without touching rulesCache. The op filter is set to "1" only when byOp is
        /// true; otherwise it keeps the filter's default.
        /// </summary>
        private cRules LoadRules(string rtIds, int wftId = 0, bool byOp = false)
        {
            CESType_FilterRule filter = new CESType_FilterRule();
            filter.rtIds = rtIds;
            if (byOp)
            {
                filter.Op = 1.ToString();
            }
            filter.wftId = wftId;
            filter.SuperRuleType = 2;
            cRuleBaseRepo repo = new cRuleBaseRepo();
            repo.Connect(m_oConnState, "", "");
            cRules rules = repo.GetAll(filter);
            if (rules == null)
            {
                ThrowError(repo.ErrInfo);
            }
            return rules;
        }
        #endregion
    }

