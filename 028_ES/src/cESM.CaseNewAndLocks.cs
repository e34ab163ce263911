/*
 * Handles changes to a template's table fields, temporary template saves, recently used items and
 * the creation of a new case. Field saves drop the affected indexes and primary key, save the
 * field definitions, then rebuild the key and indexes and rewrite rules for renamed fields, all
 * inside one transaction. Refreshing specs and the encryption change run only after a successful
 * commit. CaseNew prepares the template file, can start a workflow, registers the case and writes
 * one seed row per table. It then computes the shared lockAndHiddenInf state, which decides which
 * fields are locked, hidden or auto-filled; InitLockAndHiddenInf fills and persists that state,
 * and SetLockAndHiddenInf reloads it for an RtId and task pair.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.IO;
using System.Web;
using ESBasic;

    public partial class cESM : BaseDBOperator
    {
        /// <summary>
        /// Saves one field and keeps the database structure in step with it. Indexes are loaded
        /// before the transaction; inside it they are dropped, the key is dropped if needed, the
        /// field is saved, then the key and indexes are rebuilt and renamed rules are rewritten.
        /// Returns what CommitTrans reports; any exception inside the try sets the error and
        /// returns false.
        /// </summary>
        public bool SaveTabFld(ref ESRtTables ts, ref ESRtField f)
        {
            // Compares the current key flag with the original one, IsPk_0. For example, true
            // against false means the field is joining the key.
            bool pkChanged = f.DBField.IsPk != f.DBField.IsPk_0;
            // One structural-change flag controls both dropping and rebuilding the indexes that
            // hold this field.
            bool idxChanged = f.DBField.IsStructChanged;
            ESDBIndexRepo oIdxRepo = new ESDBIndexRepo();
            ESDBIndexs idxs = new ESDBIndexs();

            ClearErr();

            if (idxChanged)
            {
                oIdxRepo.JoinTrans(m_oDba);
                // Indexes are filtered by the table's DtId and this field's BaseFldId. A null
                // result means failure, which is not the same as an empty collection.
                idxs = oIdxRepo.GetAll(f.DtId, f.BaseFldId.ToString());
                if (idxs == null)
                {
                    // This check runs before the try block, so the catch below does not turn it
                    // into a false return.
                    ThrowError(oIdxRepo.ErrInfo);
                }
            }

            bool bTrans = false;

            try
            {
                BeginTrans(ref bTrans);

                //先删除字段所在的索引
                if (idxChanged)
                {
                    // The same idxs collection is kept and replayed after the save, so each index
                    // dropped here is recreated inside the same transaction.
                    foreach (ESDBIndex idx in idxs)
                    {
                        oIdxRepo.DropIdx(idx);
                    }
                }

                if (pkChanged)
                {
                    if (f.IsPk || f.DBField.IsPk_0)
                    {
                        DBHelper.DropPk(m_oDba, f.DtName);
                    }
                }

                // t is found by the field's DtName. Its Created flag goes to Save and also decides
                // whether the encryption step runs after commit.
                ESRtTable t = ts.Item(f.DtName);
                ESRtFieldRepo oRepo = new ESRtFieldRepo();
                oRepo.JoinTrans(m_oDba);

                if (!oRepo.Save(ref f, false, t.Created))
                {
                    ThrowError(oRepo.ErrInfo);
                }

                if (pkChanged && f.IsPk)
                {
                    // The key name is "pk_" plus the table's DtId, so DtId 42 gives "pk_42". The
                    // key columns are taken from t.PkFlds.
                    DBHelper.CreatePk(m_oDba, t.Name, "pk_" + t.DtId.ToString(), t.PkFlds);
                }

                //重建索引
                if (idxChanged)
                {
                    foreach (ESDBIndex idx in idxs)
                    {
                        // Before an index is recreated, a renamed field's new name is written into
                        // the index's own field list. ItemById finds the field because idxs was
                        // fetched by this field's BaseFldId.
                        if (f.Name != f.Name_0)
                        {
                            idx.IdxFlds.ItemById(f.BaseFldId).FldName = f.Name;
                        }
                        oIdxRepo.CreateIdx(idx, null);
                    }
                }

                // Stays empty unless the field was renamed. The post-commit RefreshSpecs call
                // depends on that.
                string renameSpec = "";
                if (f.Name != f.Name_0)
                {
                    // The table's Fields collection is re-keyed: the entry under the old name is
                    // removed and the field is added again, so later lookups by the new name find
                    // it.
                    t.Fields.Remove(f.Name_0);
                    t.Fields.Add(f);
                    // The rename is passed as "old:new", for example "Amount:Total". A non-empty
                    // result is kept and handed to RefreshSpecs after the commit.
                    renameSpec = RedefineRules(f.DtName, "", f.Name_0 + ":" + f.Name, 0, "", t.Id, f.Id.ToString());
                }

                // The refresh, spec update and encryption steps below run only when CommitTrans
                // returns true. Otherwise the method returns false and skips them.
                bool bCommited = CommitTrans(ref bTrans);
                if (bCommited)
                {
                    // Reloads the field from the database so its original values, such as Name_0
                    // and IsPk_0, match what was just committed.
                    f.RefreshByDB_();

                    if (!string.IsNullOrEmpty(renameSpec))
                    {
                        oRepo.RefreshSpecs(ref ts, renameSpec);
                    }

                    // The encryption change applies only to tables that exist in the database and
                    // to non-virtual fields. It uses a new repository connected through st rather
                    // than the committed transaction.
                    if (t.Created && !f.IsVirtual)
                    {
                        oRepo = new ESRtFieldRepo();
                        oRepo.Connect(st, "", "");
                        if (!oRepo.EncryptChange(ref f, true))
                        {
                            // A failure here is caught below and turns the result into false, even
                            // though the schema changes are already committed.
                            ThrowError(oRepo.ErrInfo);
                        }
                    }
                }

                return bCommited;

            }
            catch (Exception ex)
            {
                SetErr("Error in ESM.SaveFld: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                // Runs on every path, including the early error returns, and passes bTrans so
                // EndTrans knows whether this call opened the transaction.
                EndTrans(bTrans);
            }
        }

        /// <summary>
        /// 传入一个表，批量保存其字段(字段的建表名必须是t.Name)
        /// </summary>
        public bool SaveTabFlds(ref ESRtTable t, ref ESRtTables ts)
        {
            // Saves all fields of t in one pass. A pre-pass outside the transaction checks fields
            // being made virtual for references, collects picture and link fields, and builds the
            // list of structurally changed fields. The transaction then deletes picture cases,
            // drops indexes, updates the fields, rebuilds indexes and rewrites rules for renamed
            // fields.
            bool bTrans = false;

            ClearErr();


            try
            {
                string idxFldIds = "";
                List<ESRtField> picFlds = new List<ESRtField>();

                foreach (ESRtField f in t.Fields)
                {
                    // Only fields that have just become virtual are checked. A field that was
                    // already virtual skips the reference lookup.
                    if (f.IsVirtual && f.IsVirtual != f.IsVirtual_0)
                    {
                        //改为虚拟字段之前检查是否被引用
                        ESDataRef oRefRepo = new ESDataRef();
                        oRefRepo.JoinTrans(m_oDba);

                        Dictionary<Enum_DataRef_RefType, List<string>> refs = new Dictionary<Enum_DataRef_RefType, List<string>>();
                        // Builds the bracketed "table.field" text for the field, in the quoting
                        // style of the current DBMS. It is later searched for inside query rule
                        // specs.
                        string fldExp = SqlHelper.AddSquareBrackets(f.DtName, m_oDba.DBMSType) + "." + SqlHelper.AddSquareBrackets(f.Name, m_oDba.DBMSType);
                        bool referenced = false;

                        // References are looked up by the key "Id:BaseFldId" of the field.
                        IESRecordset rs = oRefRepo.getRefInfo_(m_oDba, f.Id + ":" + f.BaseFldId, false);
                        while (!rs.eof)
                        {
                            // Rule-expression references are collected for a closer check below.
                            // Scenario and list references are ignored. Any other reference type
                            // marks the field as referenced at once.
                            Enum_DataRef_RefType refType = (Enum_DataRef_RefType)rs.get_fieldsInt("RefType", 0);
                            if (refType == Enum_DataRef_RefType.eRefInRuleExp)
                            {
                                if (!refs.ContainsKey(refType))
                                {
                                    refs.Add(refType, new List<string>());
                                }
                                refs[refType].Add(rs.get_fieldsText("RefId", null));
                            }
                            else if (refType != Enum_DataRef_RefType.eRefInMbScenario && refType != Enum_DataRef_RefType.eRefInMbList)
                            {
                                referenced = true;
                            }
                            rs.MoveNext();
                        }

                        // The closer rule check runs only when no direct reference was found and
                        // at least one rule-expression reference exists. refs can only hold the
                        // eRefInRuleExp key, so the loop below runs at most once.
                        if (!referenced && refs.Count > 0)
                        {
                            foreach (Enum_DataRef_RefType refType in refs.Keys)
                            {
                                if (referenced)
                                {
                                    break;
                                }

                                if (refType == Enum_DataRef_RefType.eRefInRuleExp)
                                {
                                    cRuleBaseRepo oRuleRepo = new cRuleBaseRepo();
                                    oRuleRepo.Connect(m_oDba);
                                    CESType_FilterRule filter = new CESType_FilterRule();
                                    // Every collected RefId is sent in one comma-joined filter, so
                                    // the referencing rules are fetched in a single GetAll call.
                                    filter.Ids = string.Join(",", refs[refType].ToArray());
                                    cRules rules = oRuleRepo.GetAll(filter);

                                    foreach (cRuleBase rule in rules)
                                    {
                                        // Query-type rules count as a reference only if their
                                        // RuleSpec contains the field's bracketed expression,
                                        // found with a plain substring match. Any other rule type
                                        // that refers to the field counts without a text check.
                                        bool isQry = (int)rule.RuleType == 0
                                            || rule.RuleType == Enum_RuleType.eRuleCaxQry
                                            || rule.RuleType == Enum_RuleType.eRuleWebApiReader
                                            || rule.RuleType == Enum_RuleType.eRuleProcedureQry;
                                        if (isQry && !rule.RuleSpec.Contains(fldExp))
                                        {
                                            continue;
                                        }
                                        referenced = true;
                                        break;
                                    }
                                }
                            }
                        }

                        if (referenced)
                        {
                            // Reports error 24143 with the field name and returns before
                            // BeginTrans, so nothing has been written yet.
                            SetErr(24143, new string[] { f.Name });
                            return false;
                        }

                        // Picture and link fields being made virtual are collected here. Their
                        // cases are deleted inside the transaction through AddDelCases.
                        if (f.BaseType == CESEnum_BaseType.esBaseTypePic || f.BaseType == CESEnum_BaseType.esBaseTypeLink)
                        {
                            picFlds.Add(f);
                        }
                    }

                    if (f.DBField.IsStructChanged)
                    {
                        // Builds a comma list of the BaseFldIds of structurally changed fields,
                        // for example "7,9". The list is used to fetch the indexes to drop and
                        // rebuild.
                        Pubfunc.f_appItemToList(f.BaseFldId.ToString(), ref idxFldIds, ",", false);
                    }
                }

                BeginTrans(ref bTrans);

                // Starts the picture batch. EndBatch runs on the normal path after the commit
                // block, and ClearBatch runs in the catch.
                casePicRepo.BeginBatch();
                foreach (ESRtField f in picFlds)
                {
                    casePicRepo.AddDelCases(f, true);
                }

                ESDBIndexs idxs = new ESDBIndexs();
                ESDBIndexRepo oIdxRepo = new ESDBIndexRepo();
                // Indexes are handled only when the table exists in the database and at least one
                // field changed structure. The same condition guards the rebuild below.
                if (!string.IsNullOrEmpty(idxFldIds) && t.Created)
                {
                    oIdxRepo.JoinTrans(m_oDba);
                    idxs = oIdxRepo.GetAll(t.DtId, idxFldIds);
                    if (idxs == null)
                    {
                        ThrowError(oIdxRepo.ErrInfo);
                    }
                    foreach (ESDBIndex idx in idxs)
                    {
                        oIdxRepo.DropIdx(idx);
                    }
                }

                ESRtTableRepo oTabRepo = new ESRtTableRepo();
                oTabRepo.JoinTrans(m_oDba);

                // Writes every field of t in one call. Failure raises the repository's error,
                // which the catch turns into a false return.
                if (!oTabRepo.UpdateFlds(ref t, false, null, false))
                {
                    ThrowError(oTabRepo.ErrInfo);
                }

                //重建索引
                if (!string.IsNullOrEmpty(idxFldIds) && t.Created)
                {
                    foreach (ESDBIndex idx in idxs)
                    {
                        // An index can hold several renamed fields, so each field is checked. Only
                        // renamed fields found in the index's field list get their stored name
                        // replaced.
                        foreach (ESRtField f in t.Fields)
                        {
                            if (f.Name != f.Name_0 && idx.IdxFlds.ContainsId(f.BaseFldId))
                            {
                                idx.IdxFlds.ItemById(f.BaseFldId).FldName = f.Name;
                            }
                        }
                        oIdxRepo.CreateIdx(idx, null);
                    }
                }

                string renames = "";
                string baseFldIds = "";
                string fldIds = "";
                // Builds three parallel comma lists in the same field order. Two renamed fields
                // give, for example, renames "A:B,C:D", baseFldIds "3,5" and fldIds "11,12".
                foreach (ESRtField f in t.Fields)
                {
                    if (f.Name != f.Name_0)
                    {
                        Pubfunc.f_appItemToList(string.Format("{0}:{1}", f.Name_0, f.Name), ref renames, ",", false);
                        Pubfunc.f_appItemToList(f.BaseFldId.ToString(), ref baseFldIds, ",", false);
                        Pubfunc.f_appItemToList(f.Id.ToString(), ref fldIds, ",", false);
                    }
                }

                string renameSpec = "";
                if (!string.IsNullOrEmpty(renames))
                {
                    // Both the current and the original table name are passed, so a table rename
                    // and field renames are rewritten in one call.
                    renameSpec = RedefineRules(t.Name, t.Name_0, renames, t.DtId, baseFldIds, t.Id, fldIds);
                }

                bool bCommited = CommitTrans(ref bTrans);
                if (bCommited)
                {
                    // Reloads the table and its fields so the original values match the committed
                    // state before the spec refresh.
                    t.RefreshByDB_();

                    if (!string.IsNullOrEmpty(renameSpec))
                    {
                        // The returned ids are field ids whose expressions the rename rewrote.
                        ESRtFieldRepo fldRepo = new ESRtFieldRepo();
                        fldRepo.JoinTrans(m_oDba);
                        // Refreshes the in-memory specs of ts for the fields that RedefineRules
                        // rewrote.
                        fldRepo.RefreshSpecs(ref ts, renameSpec);
                    }

                    if (t.Created)
                    {
                        oTabRepo = new ESRtTableRepo();
                        // The encryption change uses a new repository connected through st. Like
                        // the field version, a failure here returns false after the commit.
                        oTabRepo.Connect(st, "", "");
                        if (!oTabRepo.EncryptChange(ref t))
                        {
                            ThrowError(oTabRepo.ErrInfo);
                        }
                    }
                }

                casePicRepo.EndBatch();

                return bCommited;
            }
            catch (Exception ex)
            {
                SetErr("Error in ESM.SaveFlds: " + ex.Message, CESEnum_ErrType.Customed, "");
                // On failure the batch is cleared instead of ended, so the collected picture-case
                // deletions are not applied.
                casePicRepo.ClearBatch();
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }



        /// <summary>
        /// 保存最后打开。
        /// </summary>
        public bool SaveURecent(int userId, Enum_URecType recType, string pk1, int recentUseNum = 10)
        {
            // Hands the request to the user repository on this connection. recentUseNum, 10 by
            // default, is passed on unchanged.
            ESUserRepo oRepo = new ESUserRepo();
            oRepo.Connect(m_oDba);
            return oRepo.SaveURecent(userId, recType, pk1, recentUseNum);
        }

        /// <summary>
        /// 获取最后打开。
        /// </summary>
        public string GetURecent(int userId, Enum_URecType recType)
        {
            ESUserRepo oRepo = new ESUserRepo();
            oRepo.Connect(m_oDba);
            return oRepo.GetURecent(userId, recType);
        }

        private void SetPendingCreate(string ftOfATid, string sRqTid)
        {
        }

        /// <summary>
        /// 临时保存
        /// </summary>
        public bool TmpSave(ref string echoMsg, string rtId, string fileName, string shXml, string dtSheet, string fldRng,
            CESEnum_fileFormat compatibleDownward = CESEnum_fileFormat.xls)
        {
            // Saves a temporary template file. In one transaction it stores the file, its
            // pictures, a version increment and the refreshed data ranges, then it writes an
            // application log entry.
            bool bTrans = false;

            ClearErr();


            try
            {
                BeginTrans(ref bTrans);

                cTmpRepo oRepo = new cTmpRepo();
                oRepo.JoinTrans(this);

                // compatibleDownward picks the file format to store, and .xls is the default.
                if (!oRepo.SaveFile(rtId, fileName, shXml, compatibleDownward))
                {
                    ThrowError(oRepo.ErrInfo);
                }

                string kkWkDir = DBHelper.GetKKWkDir(m_oConnState, "");
                // The pictures are saved from the work directory that DBHelper returns for the
                // current connection state.
                oRepo.SaveTmpPics(rtId, kkWkDir, null);

                // The version is increased in the same transaction as the file, so a rollback also
                // undoes the version change.
                if (!oRepo.IncrementVer(rtId))
                {
                    ThrowError(oRepo.ErrInfo);
                }


                ESRtTableRepo oTabRepo = new ESRtTableRepo();
                oTabRepo.JoinTrans(m_oDba);

                // RefreshDtRng_ fills echoMsg from the given sheet and field range. The text is
                // added to the log message below.
                if (!oTabRepo.RefreshDtRng_(ref echoMsg, dtSheet, fldRng, rtId))
                {
                    ThrowError(oTabRepo.ErrInfo);
                }

                bool bCommited = CommitTrans(ref bTrans);

                /***************记录应用日志**********************/
                ESLogRepo slRepo = new ESLogRepo();
                // The log is written through a separate connection after CommitTrans, so it is not
                // part of the transaction and is written even when the commit returns false.
                slRepo.Connect(st, "", "");
                // The log name and text come from resource 52837, with echoMsg appended after a
                // comma.
                ESLogItem il = new ESLogItem(ResourceExternal.Name(52837), ResourceExternal.ErrMsg(52837) + ", " + echoMsg, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                il.RtId = rtId;

                slRepo.Add(il);

                return bCommited;
            }
            catch (Exception ex)
            {
                SetErr("Error in cESM.TmpSave: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }


        public bool TmpInitSheetInfo(string rtId, string shXml)
        {
            // Writes the sheet info first to the main database, then to the local one, reusing the
            // same repository. No transaction covers both writes, so a failure on the local write
            // leaves the main write in place.
            ClearErr();
            cTmpRepo oRepo = new cTmpRepo();
            oRepo.Connect(m_oDba);
            if (!oRepo.SaveSheets(rtId, shXml))
            {
                SetErr(oRepo.ErrInfo);
                return false;
            }

            oRepo.Connect(localDba);
            if (!oRepo.SaveSheets(rtId, shXml))
            {
                SetErr(oRepo.ErrInfo);
                return false;
            }

            return true;
        }

        #region 创建or删除 表或字段
        //创建删除表的时候刷新一下特殊技态
        public bool RefreshSpecAfterCreateAndUnCreate(ESRtTable t)
        {

            bool bTrans = false;

            ClearErr();


            try
            {
                ESRtTableRepo oRepo = new ESRtTableRepo();
                oRepo.JoinTrans(m_oDba);
                BeginTrans(ref bTrans);

                // Sends the table name pair as "current:original", built from t.Name and then
                // t.Name_0. This is the reverse of the "old:new" order used for field renames
                // above.
                this.CommitSyncSetting(t.Name + ":" + t.Name_0, "", t.DtId, "");

                bool bCommited = CommitTrans(ref bTrans);
                return bCommited;

            }
            catch (Exception ex)
            {
                SetErr("Error in cESM.RefreshSpecAfterCreateAndUnCreate: " + ex.Message, CESEnum_ErrType.Customed, "");

                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        #endregion


        public bool CaseNew(string rtId, ref string fileName, ref string rcId, ref string wiId, ref string piId,
            ref int wftId, ref string wftName, ref string kk, ref string lockFlds, ref string hiddenFlds, ref string changedFlds,
            ref bool logoutAfterCommit, int userId = 0, string fromRcId = "", bool onlyShowCompletedFlds = false)
        {
            // Clears the rule caches and the lock and hidden info before anything else, so values
            // from an earlier case cannot leak into this one.
            ClearErr();
            ClearRuleCaches();
            ClearLockAndHiddenInf();

            bool bTrans = false;

            string msg = "";

            try
            {
                // A userId of 0 means the current operator.
                if (userId == 0)
                {
                    userId = curOperator.UserId;
                }

                CESType_Operator oUser = GetOperator(userId);

                //构造rcId

                if (string.IsNullOrEmpty(rcId)) //rcId
                {
                    // A new case id is made only when the caller passes none. A given rcId is used
                    // as it is.
                    rcId = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdRcId, 1);
                }

                //构造kk
                if (string.IsNullOrEmpty(kk))
                {
                    // The caller may pass kk; otherwise a random name is generated. The same kk
                    // names the work directory, the file and the seed rows.
                    kk = Pubfunc.GetRndName();
                }

                //构造文件名
                string kkdir = DBHelper.GetKKWkDir(m_oConnState, kk);
                if (!System.IO.Directory.Exists(kkdir))
                {
                    System.IO.Directory.CreateDirectory(kkdir);
                }
                // The file sits inside its own kk directory, so kk "k1" gives kkdir, a separator,
                // then "k1".
                fileName = kkdir + System.IO.Path.DirectorySeparatorChar + kk;


                //获取文件


                string downloadPath = "";

                cTmpRepo oTmpRepo = new cTmpRepo();
                oTmpRepo.Connect(m_oConnState);

                // May change downloadPath and fileName through ref, so the fileName returned to
                // the caller is whatever this call leaves.
                oTmpRepo.PrepareLocalTemplate(localDB, rtId, ref downloadPath, ref fileName, ref msg, xlFileFormat, false);

                // Pictures are moved only when appNo is 2 and the login is logESWeb.
                if (m_oConnState.loginInfo.appNo == 2 && m_oConnState.loginInfo.loginType == CESEnum_LoginType.logESWeb)
                {
                    oTmpRepo.MoveTmpPics(rtId);
                }

                // The transaction starts after the file work, so the directory and template file
                // are not undone if a later step fails.
                BeginTrans(ref bTrans);



                cWorkflowRepo ofRepo = new cWorkflowRepo();
                ofRepo.Connect(localDba);

                // Only a template with a workflow starts a process instance, which fills wiId,
                // piId, wftId and wftName. Without one, wftId stays as the caller passed it.
                if (ofRepo.HasWorkflow(rtId, true))
                {
                    CESType_RcOperator casePerson = new CESType_RcOperator();
                    casePerson.RcId = rcId;
                    casePerson.opUser = oUser;
                    cRcOperators person = new cRcOperators();
                    person.Add(casePerson);

                    this.StartCase(rtId, rcId, ref wiId, ref piId, ref wftId, ref wftName, person);
                }

                // Registers the case with isHypo true and immediate true, so AddCase runs with
                // state -1 and the workflow item id, if any.
                StartPagingInfo(rtId, ref rcId, ref oUser, "", true, wiId, -1, true);


                //为每个表写入新案件的记录
                ESRtTableRepo oTabRepo = new ESRtTableRepo();
                ESRtTables tabs = oTabRepo.GetAll_Local(rtId, localDba, CESEnum_TabStyle.simple, false, false, false);

                BOTable tb = null;

                // Each local table gets one seed row with kk set and rn set to 1. The row is added
                // with "kk,rn" as its key fields.
                foreach (ESRtTable t in tabs)
                {
                    tb = t.GetBOTable();

                    tb.SetFldValue("kk", kk, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    tb.SetFldValue("rn", 1, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);

                    tb.Connect(localDba);

                    if (!tb.Add2DB(-1, "kk,rn", true, -1, false, true))
                    {
                        ThrowError(tb.ErrInfo);
                    }
                }


                // Without a workflow and with wftId 0, the editable fields come from the user's
                // template permissions; otherwise they come from the task. Barcode fields are not
                // computed for a new case.
                InitLockAndHiddenInf(rtId, oUser.UserId, wftId, false);

                if (!string.IsNullOrEmpty(lockAndHiddenInf.FldsHasAuth))
                {
                    //一定要在完成所有的数据拷贝后再执行计算器否则公式中对相关字段引用的值不对.
                    FillAutoValuesAndDicts(rtId, kk, oUser.UserId, lockAndHiddenInf.FldsHasAuth, m_oConnState.loginInfo.sesId, rcId, ref changedFlds, wiId);
                }

                FillFormControls(rtId, kk);


                // The locked list is worked out from the same FldsHasAuth just computed, so it
                // must run after InitLockAndHiddenInf.
                lockFlds = this.GetLockedFlds(rtId, lockAndHiddenInf.FldsHasAuth);
                hiddenFlds = this.GetHiddenFlds(rtId, userId, wftId, onlyShowCompletedFlds, "", false, false, "");



                cTmp oTmp = oTmpRepo.GetOne_Local(rtId, m_sLocalDbKey);


                string type = "";
                string info = "";
                // The log type comes from resource 53139 for query-only templates and from message
                // 53143 otherwise. The log is written through m_oDba inside the transaction.
                if (oTmp.QryOnly)
                {
                    type = ResourceExternal.LoadResString(53139);
                }
                else
                {
                    type = GetErrMsg(53143);
                }
                info = type + ": " + oTmp.RtName;
                DBHelper.LogAction(m_oDba, m_oConnState, type, info, rtId, rcId, wiId, CESEnum_LogType.UserOperation);

                //3.提交事务
                bool bCommited = CommitTrans(ref bTrans);

                return bCommited;

            }
            catch (ESCustomedException ex)
            {
                // Custom exceptions keep their own error details; any other exception is wrapped
                // in a generic message.
                SetErr(ex);
                return false;
            }
            catch (Exception ex)
            {
                SetErr("Error in cESM.CaseNew: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }

        }

        #region CaseNew
        /// <summary>
        /// 取当前连接数据的默认用户信息
        /// </summary>
        private CESType_Operator GetOperator(int userId = 0)
        {
            // && binds tighter than ||, so the current operator is returned when userId is 0, or
            // when userId matches it and its UserName is filled in. A matching id with an empty
            // name falls through to a database lookup.
            if (userId == 0 || userId == curOperator.UserId && !string.IsNullOrEmpty(curOperator.UserName))
            {
                return curOperator;
            }

            ESUser u = GetUser(userId);
            // When the looked-up user is the logged-in user and the login info lacks a name or a
            // login, those values are filled in from the user record.
            if (st.loginInfo.userId == userId && string.IsNullOrEmpty(st.loginInfo.userName))
            {
                m_oConnState.loginInfo.userName = u.Name;
            }
            if (st.loginInfo.userId == userId && string.IsNullOrEmpty(st.loginInfo.userLogin))
            {
                m_oConnState.loginInfo.userLogin = u.Login;
            }

            return ConvertUserToOper(u);
        }

        private ESUser GetUser(int userId)
        {
            // Users are cached by id, so repeated lookups for one case cost a single database
            // read.
            if (userCache.ContainsId(userId))
            {
                return userCache.ItemById(userId);
            }

            ESUserRepo repo = new ESUserRepo();
            repo.Connect(m_oDba);
            ESUser u = repo.GetOne(userId);
            if (u == null)
            {
                ThrowError(repo.ErrInfo);
            }

            // Adds the user under both name and id. Nothing is cached when the lookup fails.
            userCache.Add(u.Name, u, u.Id);

            return u;
        }

        private CESType_Operator ConvertUserToOper(ESUser user)
        {
            // Copies only id, login, name and department. The inline notes mark login and
            // department name as required.
            CESType_Operator oOper = new CESType_Operator();
            oOper.UserId = user.Id;
            oOper.UserLogin = user.Login; //必须有
            oOper.UserName = user.Name;
            oOper.DeptId = user.DeptId;
            oOper.DeptName = user.DeptName;//必须有
            return oOper;
        }

        /// <summary>
        /// 立案，启动案件的流程实例
        /// </summary>
        private bool StartCase(string rtId, string rcId, ref string wiId, ref string piId,
            ref int wftId, ref string wftName, cRcOperators person)
        {
            cProcInstRepo oRepo = new cProcInstRepo();
            // The process repository joins this object's transaction with localDB, so starting the
            // workflow rolls back with the case. It returns true or raises the repository's error.
            oRepo.JoinTrans(this, localDB);
            if (!oRepo.Start(rtId, rcId, ref wiId, ref piId, ref wftId, ref wftName, person))
            {
                ThrowError(oRepo.ErrInfo);
            }

            return true;
        }


        /// <summary>
        /// 设置案件信息
        /// </summary>
        private void StartPagingInfo(string rtId, ref string rcId, ref CESType_Operator oUser, string rcDesc = "", bool isHypo = true,
            string wiId = "", int state = -1, bool immediate = false)
        {
            // Filler and last filler are both set to the same user, as the case has just been
            // created.
            cRepCase oRc = new cRepCase();
            oRc.Id = rcId;
            oRc.RtId = rtId;
            oRc.Filler = oUser;
            oRc.LstFiller = oUser;
            oRc.Desc = rcDesc;
            oRc.WiId = wiId;
            oRc.State = state;


            // A case repository joined to the transaction is reused if one exists; otherwise a new
            // one joins this transaction.
            cRepCaseRepo oRepo = joinedCaseRepo;
            if (oRepo == null)
            {
                oRepo = new cRepCaseRepo();
                oRepo.JoinTrans(this);
            }

            bool b = false;

            // isHypo adds a new case. Otherwise the case must already exist, and only its
            // description and state are updated, with the second flag true when a workflow item id
            // is present.
            if (isHypo)
            {
                b = oRepo.AddCase(ref oRc, immediate, oUser.UserId, oUser.UserName);
            }
            else
            {
                cRepCase oTmpRc = oRepo.GetOne(rcId);
                if (oTmpRc == null)
                {
                    ThrowError(oRepo.ErrDescription);
                }
                else
                {
                    b = oRepo.UpdateDescAndState(oRc, !string.IsNullOrEmpty(wiId));
                }
            }

            if (!b)
            {
                ThrowError(oRepo.ErrDescription);
            }
        }


        #endregion


        #region 锁定and隐藏！！

        /// <summary>
        /// 计算并保存当前模板和环节的可填写、自动编号、条码、Base64字段信息
        /// </summary>
        private void InitLockAndHiddenInf(string rtId, int userId, int wftId = 0, bool withBarcode = false)
        {
            // Clears the computed lists and stamps RtId and TId first. The values then saved are
            // always tied to the rtId and task being initialised.
            lockAndHiddenInf.FldsHasAuth = "";
            lockAndHiddenInf.FldsHasAutoIdBefSave = "";
            lockAndHiddenInf.FldIdsHasAutoIdBefSave = "";
            lockAndHiddenInf.IndexSpec = "";
            lockAndHiddenInf.FldsHasBarcodeBefSave = "";
            lockAndHiddenInf.RtId = rtId;
            lockAndHiddenInf.TId = wftId;

            // A task id of 0 takes the editable fields from the user's template permissions; any
            // other value takes them from the task.
            if (wftId == 0)
            {
                lockAndHiddenInf.FldsHasAuth = GetFldsHasAuth(rtId, userId);
            }
            else
            {
                lockAndHiddenInf.FldsHasAuth = GetFldsHasAuth(wftId);
            }

            // With no editable fields, auto-id and Base64 lookups are skipped, because those
            // queries are limited to editable fields.
            if (!string.IsNullOrEmpty(lockAndHiddenInf.FldsHasAuth))
            {
                lockAndHiddenInf.FldsHasAutoIdBefSave = GetFldsHasAutoIdBefSave(rtId, lockAndHiddenInf.FldsHasAuth, ref lockAndHiddenInf.FldIdsHasAutoIdBefSave);
                lockAndHiddenInf.FldsBase64 = GetFldsBase64(rtId, lockAndHiddenInf.FldsHasAuth);
            }

            if (withBarcode)
            {
                lockAndHiddenInf.FldsHasBarcodeBefSave = GetFldsHasBarcodeBefSave(rtId);
            }

            // Persists the result into the local table, so SetLockAndHiddenInf can reload it later
            // for the same rtId and task.
            SaveLockAndHiddenInf();
        }

        /// <summary>
        /// 取环节中可编辑的字段
        /// </summary>
        private string GetFldsHasAuth(int wftId)
        {
            // Reads the local rows for this task that are marked Editable and joins their RtfIds.
            // An empty string means no field of the task is editable.
            BOTable oBo = localDB.GetLocalTable("", true);
            oBo.Connect(localDba);
            oBo.SetFilter("TId", wftId);
            oBo.SetFilter("Editable", 1);
            if (!oBo.GetList(false, "RtfId"))
            {
                ThrowError(oBo.ErrInfo);
            }

            if (oBo.RecordNum == 0)
            {
                return "";
            }

            return oBo.LinkFldValue("RtfId");
        }

        /// <summary>
        /// 取用户对模板有权填写的字段，"*"代表全部
        /// </summary>
        private string GetFldsHasAuth(string rtId, int userId)
        {
            // logWxMp logins are given "*" at once, without a permission query.
            if (st.loginInfo.loginType == CESEnum_LoginType.logWxMp)
            {
                return "*";
            }

            BOTable oBo = new BOTable();
            oBo.Connect(m_oDba);
            oBo.SetTableName("ES_v_TmpAclUser_rf");
            oBo.AddField("RtId", (ESDataTypes)1);
            oBo.AddField("UserId", (ESDataTypes)2);
            oBo.AddField("CU", (ESDataTypes)2);
            oBo.AddField("FillFlds", (ESDataTypes)1);
            oBo.SetFilter("RtId", rtId);
            oBo.SetFilter("UserId", userId);
            // Only permission rows with CU greater than 0 are used.
            oBo.SetFilter("CU", 0, ">");
            if (!oBo.GetList(false, "FillFlds", "FillFlds"))
            {
                ThrowError(oBo.ErrInfo);
            }

            if (oBo.RecordNum == 0)
            {
                return "";
            }

            string fillFlds = "";
            string str = "";
            // Any permission row with an empty FillFlds gives the whole result "*" and ends the
            // loop. Otherwise each row's list is merged into str with f_mergeSet.
            for (int i = 0; i < oBo.RecordNum; i++)
            {
                fillFlds = oBo.GetFldText("FillFlds", i);
                if (string.IsNullOrEmpty(fillFlds))
                {
                    str = "*";
                    break;
                }
                Pubfunc.f_mergeSet(fillFlds, ref str, ',');
            }

            return str;
        }

        /// <summary>
        /// 取保存前生成自动编号的字段，格式为 表名:字段名,字段名;表名:...
        /// </summary>
        private string GetFldsHasAutoIdBefSave(string rtId, string fldsHasAuth, ref string fldIds)
        {
            if (string.IsNullOrEmpty(fldsHasAuth))
            {
                return "";
            }

            BOTable oBo = localDB.GetLocalTable("", true);
            oBo.Connect(localDba);
            oBo.SetFilter("RtId", rtId);
            // "*" adds no RtfId filter, so every auto-id field of the template qualifies. Any
            // other list limits the result to those RtfIds.
            if (fldsHasAuth != "*")
            {
                oBo.SetFilterIn("RtfId", fldsHasAuth, false, ',');
            }
            oBo.SetFilter("StdType", (int)CESEnum_StdType.stdAutoId);
            oBo.SetFilter("AutoIdGen", 1);
            // Sorting by DtName then FldName is needed for the grouping below, which starts a new
            // table group whenever DtName changes.
            if (!oBo.GetList(false, "DtName,FldName,RtfId", "DtName,FldName"))
            {
                ThrowError(oBo.ErrInfo);
            }

            if (oBo.RecordNum == 0)
            {
                return "";
            }

            string str = "";
            string lastDtName = "";
            string dtName = "";
            // Rows (T1,A,5), (T1,B,6) and (T2,C,9) give "T1:A,B;T2:C", and fldIds gets 5, 6 and 9
            // added to it.
            for (int i = 0; i < oBo.RecordNum; i++)
            {
                dtName = oBo.GetFldText("DtName", i);
                if (dtName != lastDtName)
                {
                    if (lastDtName != "")
                    {
                        str += ";";
                    }
                    str = str + dtName + ":";
                    lastDtName = dtName;
                }
                else
                {
                    str += ",";
                }
                str += oBo.GetFldText("FldName", i);
                Pubfunc.f_appItemToList(oBo.GetFldText("RtfId", i), ref fldIds, ",", false);
            }

            return str;
        }

        /// <summary>
        /// 取Base64字段，格式为 RtfId:BindRtfId,...
        /// </summary>
        private string GetFldsBase64(string rtId, string fldsHasAuth)
        {
            if (string.IsNullOrEmpty(fldsHasAuth))
            {
                return "";
            }

            BOTable oBo = localDB.GetLocalTable("", true);
            oBo.Connect(localDba);
            oBo.SetFilter("RtId", rtId);
            if (fldsHasAuth != "*")
            {
                oBo.SetFilterIn("RtfId", fldsHasAuth, false, ',');
            }
            // Keeps only rows with Type 5. Each output item pairs a field with its bound field,
            // for example "12:15,13:16".
            oBo.SetFilter("Type", 5);
            if (!oBo.GetList(false, "RtfId,BindRtfId"))
            {
                ThrowError(oBo.ErrInfo);
            }

            if (oBo.RecordNum == 0)
            {
                return "";
            }

            string str = "";
            for (int i = 0; i < oBo.RecordNum; i++)
            {
                Pubfunc.f_appItemToList(oBo.GetFldText("RtfId", i) + ":" + oBo.GetFldText("BindRtfId", i), ref str, ",", false);
            }

            return str;
        }

        /// <summary>
        /// 取保存前生成二维码的字段，格式为 表名:字段名,字段名;表名:...
        /// </summary>
        private string GetFldsHasBarcodeBefSave(string rtId)
        {
            // Scans the fields of every template table for the 2D barcode standard type. Tables
            // with none are skipped, so the result looks like "T1:Code;T3:Qr".
            ESRtTables tabs = GetRtTables(rtId);
            string str = "";
            string flds = "";
            foreach (ESRtTable t in tabs)
            {
                flds = "";
                foreach (ESRtField f in t.Fields)
                {
                    if (f.StdType == CESEnum_StdType.std2dBarcode)
                    {
                        Pubfunc.f_appItemToList(f.Name, ref flds, ",", false);
                    }
                }

                if (!string.IsNullOrEmpty(flds))
                {
                    Pubfunc.f_appItemToList(t.Name + ":" + flds, ref str, ";", false);
                }
            }

            return str;
        }

        /// <summary>
        /// 保存锁定和隐藏信息
        /// </summary>
        private void SaveLockAndHiddenInf()
        {
            // IndexSpec is read by RtId alone and carried into the new row, so rewriting the info
            // for a task keeps the template's index spec.
            BOTable oBo = localDB.GetLocalTable("", true);
            oBo.Connect(localDba);
            oBo.SetFilter("RtId", lockAndHiddenInf.RtId);
            if (!oBo.GetOne("IndexSpec"))
            {
                ThrowError(oBo.ErrInfo);
            }
            if (oBo.RecordNum > 0)
            {
                lockAndHiddenInf.IndexSpec = oBo.GetFldText("IndexSpec", 0);
            }

            oBo = localDB.GetLocalTable("", true);
            // The delete and insert share localDba's transaction, and deleting by RtId and TId
            // first leaves a single row for each pair.
            oBo.JoinTrans(localDba);
            oBo.SetFilter("RtId", lockAndHiddenInf.RtId);
            oBo.SetFilter("TId", lockAndHiddenInf.TId);
            if (!oBo.Delete(true))
            {
                ThrowError(oBo.ErrInfo);
            }

            oBo.SetFldValue("RtId", lockAndHiddenInf.RtId, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
            oBo.SetFldValue("FldsHasAuth", lockAndHiddenInf.FldsHasAuth, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
            // These column names, including their odd casing, must match the names read back in
            // SetLockAndHiddenInf.
            oBo.SetFldValue("fldsHasAutoIdBefsave", lockAndHiddenInf.FldsHasAutoIdBefSave, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
            oBo.SetFldValue("fldIdsHasAutoIdBeforesave", lockAndHiddenInf.FldIdsHasAutoIdBefSave, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
            oBo.SetFldValue("FldsHasBarcodeBefSave", lockAndHiddenInf.FldsHasBarcodeBefSave, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
            oBo.SetFldValue("IndexSpec", lockAndHiddenInf.IndexSpec, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
            oBo.SetFldValue("TId", lockAndHiddenInf.TId, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
            oBo.SetFldValue("FldsBase64", lockAndHiddenInf.FldsBase64, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
            if (!oBo.Add2DB(-1, "", true, -1, false, true))
            {
                ThrowError(oBo.ErrInfo);
            }
        }

        /// <summary>
        /// 按RtId和环节读取锁定和隐藏信息
        /// </summary>
        private void SetLockAndHiddenInf(string rtId, int wftId)
        {
            // Returns at once when the info for this RtId and task is already loaded, so it works
            // as a one-entry cache.
            if (lockAndHiddenInf.RtId == rtId && lockAndHiddenInf.TId == wftId) return;

            BOTable oBo = localDB.GetLocalTable("", true);
            oBo.ClearValuesAndFilter();
            oBo.SetFilter("RtId", rtId);
            oBo.SetFilter("TId", wftId);
            if (!oBo.GetOne())
            {
                ThrowError(oBo.ErrInfo);
            }

            lockAndHiddenInf.RtId = oBo.GetFldText("RtId");
            lockAndHiddenInf.FldsHasAuth = oBo.GetFldText("FldsHasAuth");
            lockAndHiddenInf.FldsHasAutoIdBefSave = oBo.GetFldText("fldsHasAutoIdBefsave");
            lockAndHiddenInf.FldIdsHasAutoIdBefSave = oBo.GetFldText("fldIdsHasAutoIdBeforesave");
            lockAndHiddenInf.IndexSpec = oBo.GetFldText("IndexSpec");
            lockAndHiddenInf.FldsHasBarcodeBefSave = oBo.GetFldText("FldsHasBarcodeBefSave");
            lockAndHiddenInf.TId = oBo.GetFldValue<int>("TId");
            lockAndHiddenInf.FldsBase64 = oBo.GetFldText("FldsBase64");
        }


        /// <summary>
        /// 获取锁定的字段信息
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="fldsHasAuth"></param>
        /// <returns></returns>
        private string GetLockedFlds(string rtId, string fldsHasAuth)
        {
            // Runs up to three queries on the same BOTable, changing its filters in between:
            // locked fields, then unlocked identity fields, then unlocked non-identity fields.
            // Only oBo's final records are read at the end.
            BOTable oBo = localDB.GetLocalTable("", true);
            oBo.Connect(localDba);
            oBo.SetFilter("RtId", rtId);
            oBo.SetFilter("Locked", 1);
            if (!oBo.GetList(false, "RtfId"))
            {
                ThrowError(oBo.ErrInfo);
            }

            oBo.SetFilter("Locked", 0);
            oBo.SetFilter("IsIdentity", 1);
            if (!oBo.GetList(false, "RtfId", "", true))
            {
                ThrowError(oBo.ErrInfo);
            }

            //空串代表无权限
            if (fldsHasAuth != "*")
            {
                // With an empty fldsHasAuth no RtfId filter is added, so this query covers every
                // unlocked non-identity field. With "*" this step is skipped entirely.
                oBo.SetFilter("IsIdentity", 0);
                if (!string.IsNullOrEmpty(fldsHasAuth))
                {
                    oBo.SetFilterIn("RtfId", fldsHasAuth, true, ',');
                }
                if (!oBo.GetList(false, "RtfId", "", true))
                {
                    ThrowError(oBo.ErrInfo);
                }
            }

            if (oBo.RecordNum == 0)
            {
                return "";
            }
            else
            {
                return oBo.LinkFldValue("RtfId");
            }
        }


        /// <summary>
        /// 取隐藏字段，格式为 RttId:RtfId,RtfId;RttId:...
        /// </summary>
        private string GetHiddenFlds(string rtId, int userId, int wftId, bool onlyShowCompletedFlds = false, string fldScope = "",
            bool mergeUserHidden = false, bool useGivenFlds = false, string givenFlds = "")
        {
            // The hidden field source is chosen in order: the given list, the task's hidden fields
            // when a task is set and no merge is asked for, or else the user's permissions,
            // optionally merged with the task's list.
            string rtf_str = "";

            if (useGivenFlds)
            {
                rtf_str = givenFlds;
            }
            else if (wftId != 0 && !mergeUserHidden)
            {
                rtf_str = GetCurFldBeforeWft2(wftId, onlyShowCompletedFlds, fldScope, rtId);
            }
            else
            {
                rtf_str = GetCurFldBeforeWft1(rtId, userId);
                if (mergeUserHidden)
                {
                    Pubfunc.f_mergeSet(GetCurFldBeforeWft2(wftId, onlyShowCompletedFlds, fldScope, rtId), ref rtf_str, ',');
                }
            }
            //没有需要返回的值就返回空串
            if (rtf_str == "")
            {
                return "";
            }

            BOTable oBo = localDB.GetLocalTable("", true);
            oBo.SetFilter("RtId", rtId);
            oBo.SetFilterIn("RtfId", rtf_str, false, ',');
            // Sorting by RttId is needed for the grouping below, which starts a new table group
            // whenever RttId changes.
            if (!oBo.GetList(false, "RttId,RtfId", "RttId"))
            {
                ThrowError(oBo.ErrInfo);
            }

            int rttId = 0;
            int rtt_id = 0;
            string str = "";
            // Rows (3,10), (3,11) and (4,20) give "3:10,11;4:20". rttId starts at 0 as "no group
            // yet", so every row must have a nonzero RttId.
            for (int i = 0; i < oBo.RecordNum; i++)
            {
                rtt_id = oBo.GetFldValue<int>("RttId", i);
                if (rtt_id != rttId)
                {
                    if (rttId != 0)
                    {
                        str += ";";
                    }
                    str = str + rtt_id.ToString() + ":";
                    rttId = rtt_id;
                }
                else
                {
                    str += ",";
                }
                str += oBo.GetFldValue<int>("RtfId", i).ToString();
            }

            return str;
        }

        /// <summary>
        /// The fields that task wftId hides (ES_WftFld.Hidden), as a comma list of RtfIds.
        /// </summary>
        private string GetCurFldBeforeWft2(int wftId, bool onlyShowCompletedFlds, string fldScope, string rtId)
        {
            cWorkflowRepo repo = new cWorkflowRepo();
            repo.Connect(m_oDba);
            string rtfStr = "";
            // Reads the task's fields through m_oDba and keeps the RtfIds whose Hidden flag is
            // set, joined with commas.
            foreach (CESType_wftFld fld in repo.GetAllOfWft(wftId, rtId))
            {
                if (fld.Hidden)
                {
                    Pubfunc.f_appItemToList(fld.RtfId.ToString(), ref rtfStr, ",", false);
                }
            }
            return rtfStr;
        }

        /// <summary>
        /// 取用户在模板上的隐藏字段(多个权限时取交集)
        /// </summary>
        /// <returns></returns>
        private string GetCurFldBeforeWft1(string rtId, int userId)
        {
            BOTable oBo = new BOTable();
            oBo.Connect(m_oDba);
            oBo.SetTableName("ES_v_TmpAclUser_rf");
            oBo.AddField("RtId", (ESDataTypes)1);
            oBo.AddField("UserId", (ESDataTypes)2);
            oBo.AddField("HiddenFlds", (ESDataTypes)1);
            oBo.SetFilter("RtId", rtId);
            oBo.SetFilter("UserId", userId);
            // Unlike the editable-field query, no CU filter is applied, so every permission row of
            // the user counts.
            if (!oBo.GetList(false, "", "HiddenFlds"))
            {
                ThrowError(oBo.ErrInfo);
            }

            if (oBo.RecordNum == 0)
            {
                return "";
            }

            string rtfStr = "";
            string hiddenFlds = "";
            for (int i = 0; i < oBo.RecordNum; i++)
            {
                hiddenFlds = oBo.GetFldText("HiddenFlds", i);
                // A permission row with an empty HiddenFlds makes the whole result empty at once.
                if (hiddenFlds == "")
                {
                    return "";
                }

                if (i == 0)
                {
                    rtfStr = hiddenFlds;
                }
                else
                {
                    // Later rows are combined with the running result through f_setMixed, starting
                    // from the first row's list.
                    rtfStr = Pubfunc.f_setMixed(hiddenFlds, rtfStr, ',');
                }
            }

            return rtfStr;
        }
        #endregion

    }

