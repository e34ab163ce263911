/*
 * Part of the cESM partial class. It covers the server-side work-item operations: looking up a
 * linked case from field values, checking temporary permissions, describing the next workflow
 * tasks as XML, sending work items back singly or in batches, releasing work items, removing a
 * workflow, and recaching template metadata. Most public methods share one error convention:
 * ClearErr first, ThrowError for failures inside a try, and a catch that records the message
 * through SetErr and returns false. The send-back path begins in BackWorkItem, which wraps
 * RevertWorkItems, RestoreSavedData, notices and picture cleanup in one transaction.
 * BatchBackWorkItem preloads every case and then calls BackWorkItem once per item inside its own
 * outer transaction. The methods share instance state: m_oDba, procInstRepo, casePicRepo,
 * curRtTables, lockAndHiddenInf, rulesCache and localDB.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using CLDBCommon;


    /// <summary>
    /// 工具：数据库设计
    /// 范围：提供系统管理的主要功能
    /// </summary>
    public partial class cESM : BaseDBOperator
    {
        /// <summary>
        /// 获取连接Case的rcID以及其他信息
        /// </summary>
        /// <param name="linkSql"></param>
        /// <param name="arrPara"></param>
        /// <param name="k"></param>
        /// <param name="linkRtId"></param>
        /// <param name="rcId"></param>
        /// <param name="hasWi"></param>
        /// <param name="wiId"></param>
        /// <param name="lstFiller"></param>
        /// <param name="locked"></param>
        /// <param name="linkMode">1:强制新建，2:自动新建 3:和动作操作模式联用，不进行查找和新建操作</param>
        /// <returns></returns>
        public bool GetLinkCaseRcId(ref string linkSql, ref object[,] arrPara, int k, string linkRtId, ref string rcId, ref bool hasWi, ref string wiId, ref int lstFiller, ref bool locked, int linkMode)
        {
            IESRecordset oRs = null;
            try
            {
                ClearErr();
                CESType_FilterRtTable fltRt = new CESType_FilterRtTable();
                fltRt.RtId = linkRtId;
                fltRt.Style = 1; //需要把第一个游离表的信息也取过来

                ESRtTableRepo repoRT = new ESRtTableRepo();
                repoRT.Connect(m_oDba);
                // Loads the template's table and field definitions for linkRtId; the later FindFld
                // and ItemById lookups go through this list. A null result means the repository
                // failed, and its error text is raised.
                ESRtTables rts = repoRT.GetAll(fltRt, true, false, false, false);
                if (rts == null)
                {
                    ThrowError(repoRT.ErrInfo);
                }

                string selSQL = "";
                string fromSQL = "";
                string whereSQL = "";
                int fId = 0;
                ESRtField rtFld = null;
                ESRtTable rtTbl = null;
                string tbAlias = "";
                int nFlagWhere = 0;
                int nFlagSel = 0;
                bool hasWhere = false;
                object oValue = null;

                int itemType = 0;

                // Holds the ids of tables already joined into the query, so each detail table
                // appears once in FROM however many of its fields are used as conditions.
                List<int> joinedTb = new List<int>();
                //第一个表一定是Case表 , 不再判断是否为Case表
                selSQL = "ES_RepCase.rcId,ES_RepCase.wiId,ES_RepCase.lockstate,ES_RepCase.lstfiller";
                // FROM always starts with ES_RepCase. Every other table is appended
                // comma-separated and tied back to the case in whereSQL through its
                // ExcelServerRcId column.
                fromSQL = "ES_RepCase";
                cESParams oParams = new cESParams();
                // arrPara is laid out by row: 0 field id, 1 base type, 2 value, 3 where flag, 4
                // select flag, and 5 an output slot for the field's display name. The loop
                // includes k, so k is the last column index, not a count. k = 2 walks columns 0, 1
                // and 2.
                for (int i = 0; i <= k; i++)
                {
                    // int.Parse throws on a non-numeric field id, and the catch below turns that
                    // into a false result.
                    fId = int.Parse(arrPara[0, i].ToString());
                    rtFld = rts.FindFld(fId);
                    if (rtFld == null)
                    {
                        ThrowError(string.Format("No field [{0}] defined on template {1}.", fId, linkRtId));
                    }
                    rtTbl = rts.ItemById(rtFld.RttId);
                    // The alias is the letter T followed by the table id. Table id 12 gives alias
                    // T12, which is the name used in both FROM and WHERE.
                    tbAlias = string.Format("T{0}", rtTbl.Id);
                    nFlagWhere = int.Parse(arrPara[3, i].ToString());
                    if (nFlagWhere == 1)
                    {
                        hasWhere = true;
                        if (!joinedTb.Contains(rtTbl.Id))
                        {
                            joinedTb.Add(rtTbl.Id);
                            // On the first condition from a table, the FROM list gains "RefName as
                            // T12" and the join condition ES_RepCase.rcId=T12.ExcelServerRcId is
                            // added to the where list.
                            Pubfunc.f_appItemToList(string.Format("{0} as {1}", rtTbl.RefName, tbAlias), ref fromSQL, ",", false);
                            Pubfunc.f_appItemToList(string.Format("ES_RepCase.rcId={0}.ExcelServerRcId", tbAlias), ref whereSQL, " and ", false);
                        }
                        // Each condition uses a positional ? placeholder. Join conditions carry no
                        // placeholder, so the parameters p0, p1 and so on are added in the same
                        // order as the ? marks appear in whereSQL.
                        Pubfunc.f_appItemToList(string.Format("{0}.{1}=?", tbAlias, rtFld.RealName), ref whereSQL, " and ", false);
                        // This is an unboxing cast, so arrPara[1, i] must hold a boxed int. Any
                        // other boxed type throws InvalidCastException, which the catch records.
                        itemType = (int)(arrPara[1, i]);
                        oValue = (object)(arrPara[2, i]);
                        int v = 0;
                        // For numeric values containing a dot, v counts the digits after it.
                        // "12.345" gives 3; "12" or a non-numeric value leaves 0. v is passed to
                        // BaseType2DataType along with the base type.
                        if (oValue != null && Pubfunc.IsNumeric(oValue.ToString()) && oValue.ToString().IndexOf('.') > -1)
                        {
                            v = oValue.ToString().Substring(oValue.ToString().IndexOf('.') + 1).Length;
                        }
                        DBHelper.SetColObject(ref oParams, "p" + i.ToString(), oValue, DBHelper.BaseType2DataType((CESEnum_BaseType)itemType, 0, v), false, null, false, -1); 
                    }
                    nFlagSel = int.Parse(arrPara[4, i].ToString());
                    if (nFlagSel == 1)
                    {
                        // For output fields, slot 5 receives "TableName.FieldName", built from the
                        // logical Name properties rather than RefName or RealName, for the caller
                        // to read back.
                        arrPara[5, i] = string.Format("{0}.{1}", rtTbl.Name, rtFld.Name);
                    }
                }
                // linkSql is replaced only when at least one field is a condition. Otherwise it
                // keeps whatever the caller passed in.
                if (hasWhere)
                {
                    linkSql = string.Format("select {0} from {1} where {2}", selSQL, fromSQL, whereSQL);
                }


                // Mode 2 skips the lookup entirely, and so does an empty linkSql. In either case
                // the out parameters keep their incoming values.
                if (linkMode != 2 && !string.IsNullOrEmpty(linkSql))
                {
                    oRs = m_oDba.ExecQuery(linkSql, oParams, null);
                    // No matching case still counts as success. rcId, wiId, hasWi, locked and
                    // lstFiller are left as the caller passed them.
                    if (oRs.eof)
                    {
                        return true;
                    }

                    // Only the first returned row is read, even if several cases match.
                    rcId = oRs.get_fieldsText((object)"rcId");
                    wiId = oRs.get_fieldsText((object)"wiId");
                    hasWi = !string.IsNullOrEmpty(wiId);
                    int lockstat = oRs.get_fieldsInt((object)"lockstate");
                    // Lock states 1 and 2 both count as locked; any other value counts as
                    // unlocked.
                    locked = (lockstat == 1 || lockstat == 2);
                    lstFiller = oRs.get_fieldsInt((object)"lstFiller", 0);
                }

                return true;
            }
            catch (Exception e)
            {
                SetErr("Error in cESM.GetLinkCaseId: " + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// 判断当前用户是否具有某种临时权限
        /// aciW,aciC,aciD,aciU,aciDgn,aciPrt,aciOper,aciR,aciSaveLocal,aciUnlock,aciExport
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="userId"></param>
        /// <param name="aciType"></param>
        /// <returns></returns>
        public bool GetTmpAcl_withUser(string rtId, int userId, Enum_TmpAcl aciType)
        {
            // Maps each permission kind to its column in ES_v_TmpAclUser. An enum value missing
            // from this map makes the indexer below throw KeyNotFoundException before the try, so
            // the caller gets that exception rather than a recorded error.
            Dictionary<Enum_TmpAcl, string> dictAciTypyToColName = new Dictionary<Enum_TmpAcl, string>();
            dictAciTypyToColName.Add(Enum_TmpAcl.eAciR, "r");
            dictAciTypyToColName.Add(Enum_TmpAcl.eAciC, "c");
            dictAciTypyToColName.Add(Enum_TmpAcl.eAciU, "u");
            dictAciTypyToColName.Add(Enum_TmpAcl.eAciD, "d");
            dictAciTypyToColName.Add(Enum_TmpAcl.eAciDgn, "dgn");
            dictAciTypyToColName.Add(Enum_TmpAcl.eAciExport, "export");
            dictAciTypyToColName.Add(Enum_TmpAcl.eAciOper, "oper");
            dictAciTypyToColName.Add(Enum_TmpAcl.eAciPrt, "prt");
            dictAciTypyToColName.Add(Enum_TmpAcl.eAciSaveLocal, "saveLocal");
            dictAciTypyToColName.Add(Enum_TmpAcl.eAciW, "w");
            dictAciTypyToColName.Add(Enum_TmpAcl.eAciUnlock, "unlock");

            // max() over every matching row means one row with a positive value is enough. Rows
            // holding 0 and 1 give 1, so the permission is granted.
            string sql = "select max({0}) from ES_v_TmpAclUser where rtId=? and userId=?";
            sql = string.Format(sql, dictAciTypyToColName[aciType]);

            cESParams oParams = new cESParams();

            DBHelper.SetCol(ref oParams, "rtId", rtId, ESDataTypes.Varchar);
            DBHelper.SetCol(ref oParams, "userId", userId, ESDataTypes.Varchar);
            IESRecordset oRs = null;
            try
            {
                ClearErr();
                oRs = m_oDba.ExecQuery(sql, oParams, null);
                // The eof check covers an empty result set. Any value that is not above zero reads
                // as no permission.
                if (oRs.eof)
                {
                    return false;
                }
                bool b = oRs.get_fieldsInt((object)(0), 0) > 0;
                return b;
            }
            catch (Exception e)
            {
                SetErr("Error in cESM.GetTmpAcl_withUser: " + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                // The using block with an empty body disposes oRs on every exit path. When the
                // query never ran, oRs is null and using skips the Dispose call.
                using (oRs)
                {
                }
            }
        }

        /// <summary>
        /// 是否有后续 WFT
        /// </summary>
        /// <param name="kk"></param>
        /// <param name="rtId"></param>
        /// <param name="rcId"></param>
        /// <param name="piId"></param>
        /// <param name="wftId"></param>
        /// <param name="nextWfts"></param>
        /// <returns></returns>
        public bool CheckNextWfts(string kk, string rtId, string rcId, string piId, int wftId, ref string nextWfts)
        {
            try
            {
                ClearErr();
                cWorkflow oWf = new cWorkflow();
                string wftIds = "";
                // Fills wftIds with a comma-separated list of the task ids that follow wftId, and
                // fills oWf with the workflow those ids belong to.
                procInstRepo.GetNextTasks(kk, rtId, rcId, wftId, ref wftIds, ref oWf, true);
                // With no following tasks the method returns success and leaves nextWfts exactly
                // as the caller passed it. It is cleared only after this point.
                if (string.IsNullOrEmpty(wftIds))//如果没有子环节 直接退出
                {
                    return true;
                }
                nextWfts = "";
                XmlDocument xmlDoc = new XmlDocument();
                XmlElement eTasks = xmlDoc.CreateElement("Tasks");
                XmlElement eTask = null;
                string[] arrId = wftIds.Split(',');
                cWfTask oTask = null;
                string usersInTasks = "";
                string assignedRoles = "";
                string assignedDepts = "";
                bool allUser = false;
                bool bUsedInOtherTask = false;
                for (int i = 0; i < arrId.Length; i++)
                {
                    // Every id must parse as an int and exist in oWf.Tasks, otherwise the
                    // exception ends the method through the catch.
                    oTask = oWf.Tasks.ItemById(int.Parse(arrId[i]));
                    // Tasks whose authorisation type is None produce no Task element at all.
                    if (oTask.Auth.AuthType!=CESEnum_wfAuthType.None)
                    {
                        // These values are reset per task because GetSubParInfoBy_UserDept appends
                        // to the role and department strings. Without the reset, one task's roles
                        // would leak into the next.
                        usersInTasks = "";
                        assignedRoles = "";
                        assignedDepts = "";
                        allUser = false; 
                        // Assign-type tasks are flagged AllUser and collect no candidate users.
                        // GetSubParInfoBy_UserDept then runs with an empty user list.
                        if (oTask.Auth.AuthType == CESEnum_wfAuthType.Assign)
                        {
                            allUser = true;
                        }
                        else
                        {
                            procInstRepo._GetTaskUsers(curOperator, kk, oTask, piId, ref usersInTasks, null); //给出可能的参与人员列表
                        }
                        bUsedInOtherTask = false;
                        // AssignedInOther becomes 1 as soon as any scope is of type Actor or
                        // byField. The loop stops at the first such scope.
                        foreach (CESType_wftAuthScope oScope in oTask.Auth.Scopes)
                        {
                            if (oScope.ScopeType == CESEnum_wfScopeType.Actor || oScope.ScopeType == CESEnum_wfScopeType.byField)
                            {
                                bUsedInOtherTask = true;
                                break;
                            }
                        }

                        GetSubParInfoBy_UserDept(usersInTasks, ref assignedRoles, ref assignedDepts);

                        // Each kept task becomes one Task element under Tasks, with flags written
                        // as "1" or "0" and the id lists as comma-separated strings.
                        eTask = xmlDoc.CreateElement("Task");
                        eTasks.AppendChild(eTask);
                        eTask.SetAttribute("Id", oTask.TId.ToString());
                        eTask.SetAttribute("Name", oTask.TName);
                        eTask.SetAttribute("ExceptCom", oTask.Auth.ExceptCom ? "1" : "0");
                        eTask.SetAttribute("LogicAnd", oTask.Auth.LogicAnd ? "1" : "0");
                        eTask.SetAttribute("AssignedInOther", bUsedInOtherTask ? "1" : "0");
                        eTask.SetAttribute("AllUser", allUser ? "1" : "0");
                        eTask.SetAttribute("AssignedUsers", usersInTasks);
                        eTask.SetAttribute("Roles", assignedRoles);
                        eTask.SetAttribute("Depts", assignedDepts);
                    }
                }
                // If every task had authorisation None, eTasks has no children and nextWfts stays
                // empty rather than holding an empty Tasks element.
                if (eTasks.HasChildNodes)
                {
                    nextWfts = eTasks.OuterXml;
                }
                return true;
            }
            catch (Exception e)
            {
                SetErr("Error in cESM.CheckNextWfts: " + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// 根据userId返回retRoles和retDepts
        /// </summary>
        /// <param name="usrIds"></param>
        /// <param name="retRoles"></param>
        /// <param name="retDepts"></param>
        private void GetSubParInfoBy_UserDept(string usrIds, ref string retRoles, ref string retDepts)
        {
            ESUserRepo repo = new ESUserRepo();
            repo.Connect(m_oDba);
            BOTable oTbl = null;

            // Looks up the roles of every user in the comma-separated usrIds through the
            // ES_v_UserRole view. This method has no catch, so errors reach the caller's handler.
            oTbl = repo.SubTable("ES_v_UserRole");
            oTbl.SetFilterIn("UserId", usrIds, false, ',');
            if (!oTbl.GetList(true, "RoleId", "", false, 0, false))
            {
                ThrowError(oTbl.ErrInfo);
            }

            for (int i = 0; i < oTbl.RecordNum; i++)
            {
                // Appends to whatever retRoles already holds, so callers must pass a cleared
                // string when they want one user set's roles only.
                Pubfunc.f_appItemToList(oTbl.GetFldText("RoleId", i), ref retRoles, ",", false);
            }
            // Switches to the user table itself to read each listed user's DeptId and Path.
            oTbl = repo.MainTable;
            oTbl.SetFilterIn("UserId", usrIds, false, ',');
            if (!oTbl.GetList(false, "DeptId,Path", "", false, 0, false))
            {
                ThrowError(oTbl.ErrInfo);
            }
            string str = ""; string[] arrValue = null;
            for (int i = 0; i < oTbl.RecordNum; i++)
            {
                str = oTbl.GetFldText("DeptId", i);
                // A user whose DeptId is already listed is skipped, because that department was
                // added earlier, either directly or as part of an earlier path.
                if (!Pubfunc.f_itemExists(str, retDepts, ","))
                {
                    str = oTbl.GetFldText("Path", i);
                    // The Path is split on dots and each non-empty part is appended, so ancestor
                    // departments are included. Path "1.4.9" adds 1, 4 and 9; a later user in dept
                    // 4 is then skipped.
                    arrValue = str.Split('.');
                    for (int k = 0; k < arrValue.Length; k++)
                    {
                        if (arrValue[k] != "")
                        {
                            Pubfunc.f_appItemToList(arrValue[k], ref retDepts, ",", false);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 获取批量待办
        /// </summary>
        /// <param name="tId"></param>
        /// <param name="wiIds"></param>
        /// <param name="userId"></param>
        /// <param name="rcId"></param>
        /// <param name="order"></param>
        /// <returns></returns>
        public string getNextWi(int tId, string wiIds, int userId, ref string rcId, int order = 1)
        {
            // Each call creates and connects a fresh work-item repository with the current
            // connection state and returns its result unchanged. rcId is filled by that
            // repository.
            cWorkItemRepo repo = new cWorkItemRepo();
            repo.Connect(m_oConnState, "", "");
            return repo.getOneTodoWorkItem(tId, wiIds, userId, ref rcId, order);
        }

        /// <summary>
        /// 撤退工作项
        /// </summary>
        /// <param name="wiId"></param>
        /// <param name="delIds"></param>
        /// <param name="rcId"></param>
        /// <param name="rtId"></param>
        /// <param name="kk"></param>
        /// <param name="backWi"></param>
        /// <param name="saveResult"></param>
        /// <param name="inBatch"></param>
        /// <param name="formFile"></param>
        /// <returns></returns>
        public bool BackWorkItem(string wiId, ref string delIds, string rcId, string rtId,  //wiId为当前节点的工作项Id
            string kk, ref string backWi, ref cSaveResult saveResult, bool inBatch = false, string formFile = "")
        {
            // inTrans is set by BeginTrans and then read by CommitTrans, RollbackTrans and
            // EndTrans, which keep the transaction's begin and end paired.
            bool inTrans = false;
            bool bSendPic = false;
            ClearErr();
            // Case state and rule caches are cleared first, so rules cached by an earlier
            // operation on this instance are not reused.
            ResetCaseState();
            ClearRuleCaches();
            try
            {
                cWorkItem oWi = procInstRepo.GetWorkItem(wiId);
                // An item that does not allow sending back fails with error 35520, before any
                // transaction or picture batch starts.
                if (!oWi.CanReturn)
                {
                    ThrowError(35520, procInstRepo.ErrDescription);//错误 35520 (%1)
                }
                // Remembers whether this call opened the picture batch. Only then are the queued
                // picture deletions applied and the batch closed after commit.
                bSendPic = BeginPicBatch();
                BeginTrans(ref inTrans);
                string newWiId = "";
                string picsToDel = "";
                string RcIds = "";
                // Does the actual revert. It fills newWiId with the rebuilt earlier item, delIds
                // with ids freed by rules, and picsToDel with pictures to remove.
                RevertWorkItems(wiId, oWi.ReturnType, ref newWiId, ref delIds, ref picsToDel, ref saveResult, ref RcIds, kk, formFile);
                backWi = newWiId;
                // oWi still refers to the item being sent back here, so saved data is restored
                // into the rebuilt item using the original item's task id.
                if (oWi.SaveRetData)
                {
                    RestoreSavedData(rtId, rcId, kk, newWiId, oWi.TId);
                }
                DBHelper.LogAction(m_oDba, m_oConnState, GetErrMsg(35529), GetErrMsg(35530, wiId + ":" + oWi.Desc), rtId, rcId, wiId, CESEnum_LogType.UserOperation);
                // Auto-numbered ids released by the revert are freed inside the same transaction,
                // and matching queued sends are removed.
                if (!string.IsNullOrEmpty(delIds))
                {
                    ESStdAutoIdRepo repo = new ESStdAutoIdRepo();
                    repo.JoinTrans(this);
                    repo.FreeUsed_(m_oDba, "", delIds);
                    delSmQSend(delIds, m_oDba);
                }
                if (!string.IsNullOrEmpty(newWiId))
                {
                    // From here on oWi is the rebuilt item, and its task decides whether
                    // notifications go out.
                    oWi = procInstRepo.GetWorkItem(newWiId);

                    //撤退的时候发送消息
                    cWorkflowRepo repo = new cWorkflowRepo();
                    repo.Connect(m_oDba);
                    cWfTask oTask = repo.GetOneTask(oWi.TId, true);

                    // A notice is built only when the task has at least one channel enabled: SMS,
                    // email, news or the chat channels.
                    if (oTask.IfSendSms|| oTask.IfSendEmail || oTask.IfSendNews
                        || oTask.IfSendWxAndDing )
                    {
                        string receiUserIds = "";
                        // The recipients are every user recorded against the rebuilt item in
                        // ES_WiTodo_Done, joined into a comma-separated list in oWi.toId.
                        string sql = " select UserId from ES_WiTodo_Done where WiId=?";
                        cESParams oParams = new cESParams();
                        DBHelper.SetCol(ref oParams, "WiId", newWiId);
                        IESRecordset oRs = m_oDba.ExecQuery(sql, oParams, null);
                        using (oRs)
                        {
                            while (!oRs.eof)
                            {
                                Pubfunc.f_appItemToList(oRs.get_fieldsInt((object)"UserId", 0).ToString(), ref receiUserIds, ",", false);
                                oRs.MoveNext();
                            }
                        }
                        oWi.toId = receiUserIds;
                        procInstRepo._CreateWi_Notice(curOperator, oTask, ref oWi, kk, oWi.Desc, null, null,null,null,CESEnum_ImQSourceType.wfBack);
                    }
                }
                // Deleted rules and case pictures are queued before the commit. The picture
                // deletions are applied only after a successful commit, further down.
                PackDeletedRules(rulesCache);
                casePicRepo.AddDelCases(picsToDel, false, "", CESEnum_PicOrLink.none);

                // A failed commit returns false without applying picture deletions or sending any
                // message.
                if (CommitTrans(ref inTrans))
                {
                    //事务提交后才处理图片
                    if (bSendPic)
                    {
                        casePicRepo.ApplyDelete();
                        casePicRepo.EndBatch();
                    }
                    cIMA.SendMsgNotify(st, CESEnum_IMesop.esopUntreadWi);
                    // Skipped while dba.inTrans is set; BatchBackWorkItem makes its own QueueFwNotice call
                    // after its commit. With delIds "" and newWiId "W2" the list passed is ",W2".
                    if (!dba.inTrans)
                    {
                        QueueFwNotice(newWiId, "", delIds + "," + newWiId);
                    }
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception e)
            {
                // Any exception is recorded, the transaction is rolled back, and false is
                // returned. EndTrans then runs in finally on every path.
                SetErr("Error in cESM.BackWorkItem: " + e.Message, CESEnum_ErrType.Customed, "");
                RollbackTrans(ref inTrans);
                return false;
            }
            finally
            {
                EndTrans(inTrans);
            }
        }

        /// <summary>
        /// 撤退工作项并重建上一环节的工作项
        /// </summary>
        /// <param name="wiId"></param>
        /// <param name="returnType"></param>
        /// <param name="newWiId"></param>
        /// <param name="delIds"></param>
        /// <param name="picsToDel"></param>
        /// <param name="saveResult"></param>
        /// <param name="rcIds"></param>
        /// <param name="kk"></param>
        /// <param name="formFile"></param>
        private void RevertWorkItems(string wiId, CESEnum_wfTaskReturnType returnType,
            ref string newWiId, ref string delIds, ref string picsToDel, ref cSaveResult saveResult, ref string rcIds, //返回参数
            string kk = "", string formFile = "")
        {
            // procInstRepo.RevertWis fills firstWiId, wis, picIds and delPics. delIds and rcIds are passed by
            // value, so RevertWis reads them but cannot extend them.
            string firstWiId = "";
            cWorkItems wis = new cWorkItems();
            string picIds = "";
            string delPics = "";
            // A false result from RevertWis fails with error 35520 carrying the repository's
            // description.
            if (!procInstRepo.RevertWis(wiId, returnType, ref firstWiId, ref wis, ref picIds, delIds, ref delPics,rcIds))
            {
                ThrowError(35520 /*错误 %1 */, procInstRepo.ErrDescription);
            }
            // When the reverted item is among the returned items, the cached rules for its
            // template, event id "8" and task run against its case. These rules can extend delIds
            // and saveResult.
            cWorkItem oWi = wis.Item(wiId);
            if (oWi != null)
            {
                string rtId = oWi.RtId;
                string rcId = oWi.RcId;
                int tId = oWi.TId;
                string tName = oWi.TName;
                string strTp = rtId;
                string eventId = "8";
                cRules oRule = GetCachedRules(strTp, eventId, tId);
                ExecRules(oRule, rtId, rcId, ref delIds, ref saveResult, kk, curOperator.UserId, tId, tName, false, true, Enum_DataIn.eDataInServerDB, formFile);
            }
            // Every picture id except firstWiId is reverse-committed now. firstWiId is handled
            // last, with the extra flag set and kk passed, so it is rebuilt after all the others.
            if (!string.IsNullOrEmpty(picIds))
            {
                string[] arr = picIds.Split(',');
                foreach (string rc in arr)
                {
                    if (rc != firstWiId)
                    {
                        reverseCommit(rc, ref delIds, ref picsToDel, ref wis, ref saveResult, true, true, false, "");
                    }
                }
            }
            // Each id in delPics is reverse-committed and also added to rcIds, the list this
            // method returns to its caller.
            if (!string.IsNullOrEmpty(delPics))
            {
                string[] arr = delPics.Split(',');
                foreach (string rc in arr)
                {
                    reverseCommit(rc, ref delIds, ref picsToDel, ref wis, ref saveResult, true, true, false, "");
                    Pubfunc.f_appItemToList(rc, ref rcIds, ",", false);
                }
            }
            if (!string.IsNullOrEmpty(firstWiId))
            {
                // The rebuilt first work item is committed in reverse after every other id,
                // because it becomes the item that the case returns to.
                reverseCommit(firstWiId, ref delIds, ref picsToDel, ref wis, ref saveResult, true, true, true, kk);
                // Sending back to the starter repeats from the rebuilt item until RevertWis gives no
                // earlier one. The recursive call overwrites firstWiId only when it finds one, so
                // newWiId ends as the earliest work item reached. Only RevertWis ends the recursion.
                if (returnType == CESEnum_wfTaskReturnType.backToStarter)
                {
                    wiId = firstWiId;
                    RevertWorkItems(wiId, returnType, ref firstWiId, ref delIds, ref picsToDel, ref saveResult, ref rcIds, kk, "");
                }
                // newWiId changes only when RevertWis produced a first work item. Otherwise the
                // caller's value is kept.
                newWiId = firstWiId;
            }
        }

        /// <summary>
        /// 撤退时恢复环节保存的数据
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="rcId"></param>
        /// <param name="kk"></param>
        /// <param name="firstWiId"></param>
        /// <param name="wfTId"></param>
        private void RestoreSavedData(string rtId, string rcId, string kk, string firstWiId, int wfTId = 0)
        {
            // curRtTables is the shared table list; it is replaced here and read by the loop below.
            curRtTables = GetRtTables(rtId);
            // Sets lockAndHiddenInf for this template and task. Its FldsHasAuth is read below when
            // pictures or relations are copied.
            SetLockAndHiddenInf(rtId, wfTId);
            bool copyPic = false;
            bool copyRelation = false;
            bool copyData = false;
            //备份图片 ,备份关系，备份数据
            FindPicLinkSpecialFlds(ref copyPic, ref copyRelation, ref copyData, true);
            Dictionary<string, string> fields = new Dictionary<string, string>();
            string typeId = "";
            // fields is filled by the picture and relation saves and then passed to every
            // SaveTabData call, so those saves must come first.
            if (copyPic || copyRelation)
            {
                typeId = lockAndHiddenInf.FldsHasAuth;
                if (copyPic)
                {
                    casePicRepo.CaseSave(CESEnum_PicOrLink.ePic, kk, rtId, rcId, typeId, curRtTables, ref fields, false, false, true);
                }
                if (copyRelation)
                {
                    casePicRepo.CaseSave(CESEnum_PicOrLink.eLink, kk, rtId, rcId, typeId, curRtTables, ref fields, false, false, true);
                }
            }

            string wTasks = "";
            cWorkflowRepo repo = new cWorkflowRepo();
            repo.Connect(m_oDba);
            // Fetches the field ids configured for the task. They go to each table save as wTasks.
            wTasks = repo.GetDelDataFldIds(wfTId, rtId);
            foreach (ESRtTable rt in curRtTables)
            {
                // Only tables marked Created are written back, all against firstWiId.
                if (rt.Created)
                {
                    SaveTabData(rt, kk, rcId, false, firstWiId, false, wTasks, fields);
                }
            }
        }

        /// <summary>
        /// 批量撤退工作项
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="wiIds"></param>
        /// <param name="datas"></param>
        /// <param name="rcIds"></param>
        /// <param name="delIds"></param>
        /// <param name="saveResult"></param>
        /// <param name="userId"></param>
        /// <returns></returns>
        public bool BatchBackWorkItem(string rtId, string wiIds, string datas, string rcIds, ref string delIds, ref cSaveResult saveResult, int userId = 0)
        {
            ResetCaseState();
            ClearRuleCaches();
            EnsureRuleAgent();
            ClearErr();
            // A userId of 0 means the current operator.
            int uId = userId;
            if (uId == 0)
            {
                uId = curOperator.UserId;
            }
            bool inTrans = false;
            bool succeeded = false;
            try
            {
                BeginTrans(ref inTrans);
                // wiIds and rcIds are parallel comma-separated lists. rcIds needs at least as many
                // entries as wiIds, otherwise the indexing below throws and the catch records the
                // error.
                string[] arrId = wiIds.Split(',');
                string[] arrrcId = rcIds.Split(',');
                cTmpRepo tRepo = new cTmpRepo();
                tRepo.Connect(m_oConnState, "", "");
                tRepo.PrepareLocalTemplate(localDB, rtId);
                cWorkItemRepo iRepo = new cWorkItemRepo();
                iRepo.Connect(m_oDba);
                // Only the first work item is read. Its task id drives lock and hidden info, field
                // lookup and the sync queue entries for every item in the batch.
                cWorkItem oWi = iRepo.getWorkItem(arrId[0]);
                if (oWi == null)
                {
                    ThrowError(iRepo.ErrInfo);
                }
                int tId = oWi.TId;
                InitLockAndHiddenInf(rtId, uId, tId, false);
                // Case tables in the local store are cleared before any case is loaded, so stale
                // rows from an earlier call are not mixed in.
                localDB.ClearCaseTables();
                curRtTables = GetRtTables(rtId);
                // Fetches the fields that the returned data may cover, limited to the fields the
                // lock info marks as authorised.
                List<AutoValueFld> flds = GetFldStds(rtId, lockAndHiddenInf.FldsHasAuth, true);
                //flds为回退数据集的所有字段
                Dictionary<int, string> dictVals = new Dictionary<int, string>();
                // datas is a root of elements with Id and v attributes. The first v for each Id
                // wins, and one field with that RtfId is removed from flds, so flds keeps only
                // fields with no client value. E.g. flds RtfIds 3,5,7 with Ids 5,5 gives dictVals {5}
                // and flds 3,7.
                if (!string.IsNullOrEmpty(datas))
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml(datas);
                    XmlElement eRoot = xmlDoc.DocumentElement;
                    int ccls = 0;
                    string v = "";
                    foreach (XmlElement row in eRoot.ChildNodes)
                    {
                        // A row without an Id attribute reads as 0 and is handled like any other
                        // field id.
                        ccls = Pubfunc.getNodeAttr(row, "Id", 0);
                        if (!dictVals.ContainsKey(ccls))
                        {
                            v = Pubfunc.getNodeAttr(row, "v", "");
                            dictVals.Add(ccls, v);
                            for (int h = flds.Count - 1; h >= 0; h--)
                            {
                                if (flds[h].RtfId == ccls)
                                {
                                    flds.RemoveAt(h);
                                    break;
                                }
                            }
                        }
                    }
                }
                //flds 删除重复的前端回退数据集的数据
                string wiId = "";
                string rcId = "";
                string rcIdForCall = "";
                for (int i = 0; i < arrId.Length; i++)
                {
                    wiId = arrId[i];
                    // The work item id is passed as the first argument in place of a record id.
                    rcIdForCall = wiId;
                    rcId = arrrcId[i];
                    // Every item goes through LoadCaseAndPreset before any item is sent back.
                    LoadCaseAndPreset(rcIdForCall, rtId, rcId, wiId, uId, dictVals, flds, false);
                }
                string newWiId = "";
                string picsToDel = "";
                string delIdsAfterUndo = "";
                for (int i = 0; i < arrId.Length; i++)
                {
                    // Each item goes through BackWorkItem with inBatch true, using the work item
                    // id as kk. Errors are detected through m_err, because BackWorkItem records
                    // them there.
                    BackWorkItem(arrId[i], ref delIdsAfterUndo, arrrcId[i], rtId, arrId[i], ref newWiId, ref saveResult, true);
                    if (m_err.ErrNumber != 0)
                    {
                        // An early return still passes through finally, so EndTrans runs and the
                        // local T tables are dropped.
                        return false;
                    }
                    // delIdsAfterUndo is reused across iterations, and its contents are appended
                    // to the caller's delIds after each item.
                    Pubfunc.f_appItemToList(delIdsAfterUndo, ref delIds, ",", false);
                    // picsToDel collects each rebuilt work item id, and that list is used for the
                    // notice after commit.
                    Pubfunc.f_appItemToList(newWiId, ref picsToDel, ",", false);
                    if (!CheckIn(arrrcId[i], arrId[i], false, true))
                    {
                        return false;
                    }
                    // Each sent-back item gets a sync queue entry carrying the full datas XML and
                    // the batch's task id.
                    InsertSyncQueue(CESEnum_SyncQueueOp.Bak, st.db, rtId, arrrcId[i], arrId[i], datas, "", false, tId, "");
                }
                succeeded = CommitTrans(ref inTrans);
                // The notice is queued after the commit call whatever its result, using the
                // rebuilt item ids plus the collected deleted ids.
                QueueFwNotice(picsToDel, "", delIds + "," + picsToDel);
                return succeeded;
            }
            catch (Exception e)
            {
                SetErr("Error in cESM.BatchBackWorkItem: " + e.Message, CESEnum_ErrType.Customed, "");
                RollbackTrans(ref inTrans);
                return false;
            }
            finally
            {
                EndTrans(inTrans);
                try
                {
                    // Drops the T{id} tables on every outcome. curRtTables may still be null if the failure
                    // came early, and any error here is swallowed, so it never replaces the
                    // result.
                    foreach (ESRtTable rt in curRtTables)
                    {
                        localDba.DeleteTable("T" + rt.Id.ToString());
                    }
                }
                catch
                { }
            }
        }

        /// <summary>
        /// 释放工作项
        /// </summary>
        /// <param name="wiId"></param>
        /// <returns></returns>
        public bool ReleaseWorkItem(string wiId)
        {
            bool inTrans = false;
            ClearErr();
            try
            {
                // The release runs in its own transaction. A false result from the repository is
                // raised with the repository's error info.
                BeginTrans(ref inTrans);
                if (!procInstRepo.ReleaseWorkitem(wiId))
                {
                    ThrowError(procInstRepo.ErrInfo);
                }
                return CommitTrans(ref inTrans);
            }
            catch (Exception e)
            {
                // SetErr receives the exception object itself here, not a formatted message.
                SetErr(e);
                return false;
            }
            finally
            {
                EndTrans(inTrans);
            }
        }

        /// <summary>
        /// 删除流程
        /// </summary>
        /// <param name="rtId"></param>
        /// <returns></returns>
        public bool RemoveWf(string rtId)
        {
            bool inTrans = false;
            ClearErr();
            try
            {
                cWorkflowRepo repo = new cWorkflowRepo();
                // The workflow repository joins this transaction before BeginTrans. The template
                // and case repositories below join the same way, so all changes commit or roll
                // back together.
                repo.JoinTrans(this);
                BeginTrans(ref inTrans);
                bool exists = false;
                // The second argument to HasWorkflow is false.
                exists = repo.HasWorkflow(rtId, false);
                // The version bump and UnbindWorkItems run only when HasWorkflow reports that a workflow exists for
                // rtId.
                if (exists)
                {
                    cTmpRepo repoTmp = new cTmpRepo();
                    repoTmp.JoinTrans(this);
                    repoTmp.IncrementVer(rtId);
                    cRepCaseRepo repoRep = new cRepCaseRepo();
                    repoRep.JoinTrans(this);
                    repoRep.UnbindWorkItems(rtId);
                }
                // The transaction is committed even when no workflow exists and nothing changed.
                return CommitTrans(ref inTrans);
            }
            catch (Exception e)
            {
                SetErr("Error in cESM.RemoveWf: " + e.Message, CESEnum_ErrType.Customed, "");
                RollbackTrans(ref inTrans);
                return false;
            }
            finally
            {
                EndTrans(inTrans);
            }
        }
        #region 临时表方法

        /// <summary>
        /// 根据临时表中缓存的元数据信息刷新表
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="checkVersion"></param>
        /// <returns></returns>
        public bool refreshTmpTable(string rtId, bool checkVersion = false)
        {
            try
            {
                ClearErr();
                // With checkVersion, CacheTemplate runs only when CheckTmpVersion sets recached; otherwise CacheTemplate always
                // runs with -1 as the version.
                if (checkVersion)
                {
                    bool recached = false;
                    int tmpCachedVer = 0;
                    // Sets recached and tmpCachedVer for rtId in the local store.
                    localDB.CheckTmpVersion(rtId, ref recached, ref tmpCachedVer, false);
                    if (recached)
                    {
                        localDB.CacheTemplate(rtId, tmpCachedVer, recached);
                    }
                }
                else
                {
                    localDB.CacheTemplate(rtId, -1, true);
                }
                return true;
            }
            catch (Exception e)
            {
                // The full exception text, stack trace included, is recorded rather than only the
                // message.
                SetErr(e.ToString(), CESEnum_ErrType.Customed, "");
                return false;
            }
        }
        #endregion

        /// <summary>
        /// 刷新引用了rtId的其他模板，目的是能够查看到正确的自定义关系图
        /// </summary>
        /// <param name="rtId"></param>
        /// <returns></returns>
        public bool refreshTmpTableWithMap(string rtId)
        {
            try
            {
                ClearErr();
                // The inner query finds the objects that rtId refers to with the given objType and
                // refType. The outer query returns the other templates that refer to any of those
                // same objects, excluding rtId itself.
                string sql = "select distinct rtId from es_v_dataref where objId in (select distinct objId from es_v_dataref where objType=? and refType=? and rtId=?) and objType=? and refType=? and rtId<>?";
                cESParams oParams = new cESParams();
                // The parameters are positional and follow the order of the ? marks: three for the
                // inner query, then the same three again for the outer query. Reordering them
                // would bind the wrong values.
                DBHelper.SetCol(ref oParams, "objType", 1, ESDataTypes.Integer, false, null, false, -1);
                DBHelper.SetCol(ref oParams, "refType", 15, ESDataTypes.Integer, false, null, false, -1);
                DBHelper.SetCol(ref oParams, "rtId", rtId, ESDataTypes.Varchar, false, null, false, -1);
                DBHelper.SetCol(ref oParams, "objType", 1, ESDataTypes.Integer, false, null, false, -1);
                DBHelper.SetCol(ref oParams, "refType", 15, ESDataTypes.Integer, false, null, false, -1);
                DBHelper.SetCol(ref oParams, "rtId", rtId, ESDataTypes.Varchar, false, null, false, -1);
                IESRecordset oRs = null;
                oRs = m_oDba.ExecQuery(sql, oParams, null);

                string rt = "";
                while (!oRs.eof)
                {
                    rt = oRs.get_fieldsText((object)"rtId");
                    if (!string.IsNullOrEmpty(rt))
                    {
                        // Each related template is recached unconditionally, with checkVersion
                        // left false. The result is not checked, so the loop continues and the
                        // method still returns true after a failed refresh.
                        refreshTmpTable(rt);
                    }
                    oRs.MoveNext();
                }
                return true;
            }
            catch (Exception e)
            {
                SetErr(e.ToString(), CESEnum_ErrType.Customed, "");
                return false;
            }
        }
    }

