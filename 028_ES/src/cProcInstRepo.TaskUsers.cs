/*
 * Resolves which users handle a workflow task and creates the work items for it within the
 * process-instance repository. createWorkItem4Task branches on the task type. A terminal task
 * closes the instance, and start and in tasks get one or several work items for their handlers. A
 * joint task recurses into each task of a sub-flow, and a transfer task prepares a local template
 * and then creates items. _GetTaskUsers turns a task's auth scopes into a comma-separated list of
 * user ids, using the starter's and the operator's dept and org, and it either merges or
 * intersects the scope results. TestTaskUser runs the same resolution without a process instance:
 * an IdTextItem carries the starter, the actors and the field values, and it returns user names
 * instead of ids.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using CLDBCommon;
using ClESRule;
//使用泛型字典类并忽略大小写
using ESDictionary = System.Collections.Generic.Dictionary<string, object>;
using ESVariant = System.Collections.Generic.List<object>;

/// <summary>
/// 对表ES_ProcInst操作的类, 流程实例
/// </summary>
public partial class cProcInstRepo : BOSet1
{
    /// <summary>
    /// 创建任务
    /// </summary>
    /// <param name="oper"></param>
    /// <param name="curWiId"></param>
    /// <param name="defId"></param>
    /// <param name="piId"></param>
    /// <param name="taskId"></param>
    /// <param name="wfDef">流程定义</param>
    /// <param name="val"></param>
    /// <param name="coms"></param>
    /// <param name="tm"></param>
    /// <param name="curTask"></param>
    /// <param name="ifParallel"></param>
    private string createWorkItem4Task(CESType_Operator oper, string curWiId, string defId, string piId, int taskId, cWorkflow wfDef, string val = "", string coms = "", string tm = "", cWfTask curTask = null
        , bool ifParallel = false)
    {
        cWfTask cwt = wfDef.Tasks.ItemById(taskId);
        // A TId of 0 is taken to mean that no task with this id was found, and creation stops with
        // an error.
        if (cwt.TId == 0)
        {
            ThrowError("The workflow definition is null.");
        }

        // A terminal task creates no work item. It passes the instance id and 1 to
        // SetProcStateIfDone and returns an empty id.
        if (cwt.TType == CESEnum_wfTaskType.TermTask)
        {
            SetProcStateIfDone(piId, 1);
            return "";
        }

        // Handlers passed in through coms are used as they are. Only when coms is empty does the
        // code try to resolve them, and only for start, in and transfer tasks.
        string coStrInt = coms;
        if (string.IsNullOrEmpty(coStrInt))
        {
            //一般是不允许没有办理人的
            if (cwt.TType == CESEnum_wfTaskType.startTask || cwt.TType == CESEnum_wfTaskType.InTask || cwt.TType == CESEnum_wfTaskType.transTask)

            {
                // _GetTaskUsers returns an empty list at once for start and in tasks, so only
                // transfer tasks get handlers resolved here. An in task with no coms therefore
                // reaches the 35513 error below.
                _GetTaskUsers(oper, val, cwt, piId, ref coStrInt, null);
                if (string.IsNullOrEmpty(coStrInt) && cwt.TType == CESEnum_wfTaskType.startTask)
                {
                    // A startTask with no resolved handler falls back to the ComBy of the work
                    // item found by getOne. If there is none, it falls back to the logged-in user, so
                    // a start task never lacks a handler.
                    cWorkItem tiWi = wiRepo.getOne(piId, curWiId, cwt.TId, CESEnum_wiState.wiState_Com);
                    // A ComBy of 0 counts as no completer, so the fallback moves on to the
                    // logged-in user.
                    if (tiWi != null && tiWi.ComBy != 0)
                    {
                        coStrInt = tiWi.ComBy.ToString();
                    }
                    else
                        coStrInt = m_oConnState.loginInfo.userId.ToString();

                }

                // The start-task fallback above always fills coStrInt, so only in and transfer
                // tasks can raise this error.
                if (string.IsNullOrEmpty(coStrInt))
                {
                    //没有办理人时报错
                    ThrowError(35513, cwt.TName);
                }
            }

        }

        // Both dates stay at default(DateTime) when the task has no deadline. Otherwise
        // CalcDeadline fills them through ref from the task and the form values in val.
        DateTime dtDl = new DateTime();
        DateTime dtTl = new DateTime();
        if (cwt.DLType.IfDeadLine != CESEnum_wfdlType.noDeadline)
        {
            CalcDeadline(cwt, ref dtDl, ref dtTl, val);

        }


        string createdWiId = "";
        // Exclusive and MultiFill both create one work item through createWorkItemExclusive, and
        // parallel goes through _CreateWis with ifParallel. For any other Flag value no item is
        // created, createdWiId stays empty, and the notice buffers below are still appended to.
        if (cwt.TType == CESEnum_wfTaskType.startTask || cwt.TType == CESEnum_wfTaskType.InTask)
        {
            switch (cwt.Flag)
            {
                case CESEnum_wftaskCoManner.Exclusive:
                    createdWiId = createWorkItemExclusive(cwt, oper, coStrInt, piId, defId, curWiId, val, tm, dtDl, dtTl);
                    break;
                case CESEnum_wftaskCoManner.parallel:
                    createdWiId = _CreateWis(cwt, oper, coStrInt, piId, defId, curWiId, val, tm, dtDl, dtTl, ifParallel);
                    break;
                case CESEnum_wftaskCoManner.MultiFill:
                    createdWiId = createWorkItemExclusive(cwt, oper, coStrInt, piId, defId, curWiId, val, tm, dtDl, dtTl);
                    break;
            }

            //待办任务、待办Coms返回参数
            Pubfunc.f_appItemToList(cwt.TName, ref noticeBuffer.Text1, ",", false);
            // The same handler list is recorded twice in the notice buffer: comma-separated in
            // Text2 and pipe-separated in Text3.
            Pubfunc.f_appItemToList(coStrInt, ref noticeBuffer.Text2, ",", false);
            Pubfunc.f_appItemToList(coStrInt, ref noticeBuffer.Text3, "|", false);

            return createdWiId;
        }

        // _CreateWiForJoint returns the sub-flow key and fills taskIds and subWfDef through ref.
        // Each of those task ids is then created by calling this method again with the sub-flow
        // definition.
        if (cwt.TType == CESEnum_wfTaskType.JointTask)
        {
            string taskIds = "";
            cWorkflow subWfDef = null;
            string subPiDefKeyCur = _CreateWiForJoint(cwt, oper, piId, defId, ref taskIds, ref subWfDef, curWiId, val, tm, curTask);
            // An empty key from _CreateWiForJoint means no sub-flow is started.
            if (string.IsNullOrEmpty(subPiDefKeyCur))
            {
                return "";
            }

            // An empty task list leaves nothing to create in the sub-flow, so the method returns
            // an empty id.
            if (string.IsNullOrEmpty(taskIds))
                return "";
            int[] arrTaskId = Pubfunc.ToIntArray(taskIds);
            string subPiBy = "";
            // sbParallel starts true, so sub-tasks get ifParallel false until a start or in
            // sub-task with the parallel flag has been created. Every later sub-task then gets
            // ifParallel true. For example, with sub-tasks [start/parallel, in/parallel], the
            // first gets false and the second gets true.
            bool sbParallel = true;
            foreach (int subTaskId in arrTaskId)
            {

                // Once a start sub-task is met, subPiBy keeps the caller's handlers and is passed
                // as coms to it and to every later sub-task. Earlier sub-tasks get empty coms and
                // resolve their own handlers.
                if (subWfDef.Tasks.ItemById(subTaskId).TType == CESEnum_wfTaskType.startTask)
                {
                    subPiBy = coStrInt;
                }

                // createdWiId is overwritten on each pass, so a joint task returns the id from its
                // last sub-task.
                createdWiId = createWorkItem4Task(oper, curWiId, subPiDefKeyCur, piId, subTaskId, subWfDef, val, subPiBy, tm, null
                    , !sbParallel);

                if (subWfDef.Tasks.ItemById(subTaskId).TType == CESEnum_wfTaskType.startTask ||
                    subWfDef.Tasks.ItemById(subTaskId).TType == CESEnum_wfTaskType.InTask)
                {
                    if (subWfDef.Tasks.ItemById(subTaskId).Flag == CESEnum_wftaskCoManner.parallel)
                        sbParallel = false;
                }
            }

        }

        if (cwt.TType == CESEnum_wfTaskType.transTask)
        {
            // The local template for RtIdNew is prepared before OprEvtNewWis creates the transfer
            // task's work items.
            cTmpRepo ctr = new cTmpRepo(m_oConnState, "", "");
            ctr.PrepareLocalTemplate(localDB, cwt.RtIdNew);
            createdWiId = OprEvtNewWis(cwt, oper, coStrInt, piId, defId, curWiId, val, tm);
        }

        return createdWiId;
    }

    /// <summary>
    /// 测试任务的办理人
    /// </summary>
    /// <param name="wft"></param>
    /// <param name="starterId"></param>
    /// <param name="senderId"></param>
    /// <param name="coms"></param>
    /// <param name="val"></param>
    /// <returns></returns>
    public string TestTaskUser(cWfTask wft, int starterId, int senderId, string coms = "", string val = "")
    {
        // The operator carries only the sender id, so the operator-based dept and org lookups in
        // _GetTaskUsers use the sender.
        CESType_Operator oper = new CESType_Operator() { UserId = senderId };
        //流程决策传来的coms,且包含当前办理人
        Pubfunc.f_appItemToList(starterId.ToString(), ref coms, ",", false);
        // coms gains the starter and the sender and becomes xQ.Text1. The AllActor scope uses it
        // as its actor set, because there is no instance to read completers from.
        Pubfunc.f_appItemToList(senderId.ToString(), ref coms, ",", false);

        string coStrInt = "";
        // No process instance id is passed. xQ.Id replaces the starter, and xQ.Text2 supplies the
        // field values in place of a form lookup.
        _GetTaskUsers(oper, "", wft, "", ref coStrInt
            , new IdTextItem { Id = starterId, Text1 = coms, Text2 = val });

        // Unlike createWorkItem4Task, a test with no handlers is not an error and yields an empty
        // string.
        if (string.IsNullOrEmpty(coStrInt)) return "";//允许无办理人

        string coStrBack = "";
        ESUserRepo ur = new ESUserRepo();
        ur.JoinTrans(this);
        // The user ids are mapped to names, which are joined with commas and have the trailing
        // comma trimmed. For example, ids "3,7" give "NameA,NameB", in the order GetUserInfos
        // returns them.
        ESUsers eu = ur.GetUserInfos(coStrInt);
        foreach (ESUser un in eu)
        {
            coStrBack += un.Name + ",";
        }


        return coStrBack.Trim(',');
    }

    /// <summary>
    /// 创建工作项:确定任务办理人
    /// 【权限可能会出现分流不分人的情况，如：发给某角色所有用户】
    /// </summary>
    /// <param name="oper"></param>
    /// <param name="val"></param>
    /// <param name="task"></param>
    /// <param name="piId"></param>
    /// <param name="taskUsers">办理人</param>
    /// <param name="xQ"></param>
    /// <returns></returns>
    internal string _GetTaskUsers(CESType_Operator oper, string val, cWfTask task, string piId, ref string taskUsers, IdTextItem xQ = null)
    {
        // The method always returns an empty string. Its result comes only through taskUsers,
        // which is reset here so that every early return leaves an empty list.
        taskUsers = "";//这里不做强制检查

        if (task.TType == CESEnum_wfTaskType.startTask || task.TType == CESEnum_wfTaskType.JointTask || task.TType == CESEnum_wfTaskType.InTask)
        {
            return "";
        }

        // For Assign tasks the handlers are already chosen elsewhere, and this method gives back
        // an empty list.
        if (task.Auth.AuthType == CESEnum_wfAuthType.Assign)
        {
            //此情况下任务办理人已指定/已选择
            return "";
        }

        bool ifSender = false, ifSInit = false, ifSCom = false;


        // isInHasCreator sets the three flags. ifSender triggers the starter lookup, and ifSInit
        // or ifSCom trigger the current operator lookup.
        task.Auth.isInHasCreator(ref ifSender, ref ifSInit, ref ifSCom);

        BOTable sftt = null;
        int rolingId = 0, rolingDeptId = 0, rolingOrgId = 0;
        if (ifSender)
        {
            // The starter's user, dept and org come from ES_v_WfStarter by instance id. A failed
            // GetOne raises an error, while zero rows falls back to the operator's own user
            // record.
            sftt = SubTable("ES_v_WfStarter");
            sftt.SetFilter("PiId", piId);
            if (!sftt.GetOne("UserId,DeptId,OrgId"))
            {
                ThrowError(sftt.ErrInfo);
            }

            if (sftt.RecordNum > 0)
            {
                rolingId = sftt.GetFldValue<int>("UserId");
                rolingDeptId = sftt.GetFldValue<int>("DeptId");
                rolingOrgId = sftt.GetFldValue<int>("OrgId");
            }
            else
            {
                ESUserRepo usr = new ESUserRepo();
                usr.JoinTrans(this);
                ESUser eu = usr.GetOne(oper.UserId);

                rolingId = eu.Id; rolingDeptId = eu.DeptId; rolingOrgId = eu.OrgId;
            }

            //更新发起人
            if (xQ != null)
            {
                // In a test run, xQ.Id replaces the starter, but only when ES_v_WiUserInfo has a
                // row for that user. Otherwise the values found above remain.
                sftt = SubTable("ES_v_WiUserInfo");
                sftt.SetFilter("UserId", xQ.Id);
                if (!sftt.GetOne("DeptId,OrgId"))
                {
                    ThrowError(sftt.ErrInfo);
                }
                if (sftt.RecordNum > 0)
                {
                    rolingId = xQ.Id;
                    rolingDeptId = sftt.GetFldValue<int>("DeptId");
                    rolingOrgId = sftt.GetFldValue<int>("OrgId");
                }
            }
        }
        // These stay 0 when neither flag is set or the operator has no ES_v_WiUserInfo row. Role
        // queries bound to the operator's dept or org then filter on 0.
        int commerId = 0;
        int commerDeptId = 0, commerOrgId = 0;
        if (ifSInit || ifSCom)
        {
            sftt = SubTable("ES_v_WiUserInfo");
            sftt.SetFilter("UserId", oper.UserId);
            if (!sftt.GetOne("DeptId,OrgId"))
            {
                ThrowError(sftt.ErrInfo);
            }
            if (sftt.RecordNum > 0)
            {
                commerId = oper.UserId;
                commerDeptId = sftt.GetFldValue<int>("DeptId");
                commerOrgId = sftt.GetFldValue<int>("OrgId");
            }
        }

        // null marks that no scope has been combined yet, which is different from a scope that
        // produced an empty list.
        string mixedUsers = null;
        bool ifOrgByField = false;
        string fieldDeptIds = "";
        // One role with the OrgByField scope is enough to compute fieldDeptIds, and that single
        // list is shared by every OrgByField role query.
        foreach (CESType_wftRole role in task.Auth.Roles)
        {
            if (role.DeptScope == CESEnum_wfDeptScope.OrgByField)
            {
                ifOrgByField = true;
                break;
            }
        }

        if (ifOrgByField)
        {
            //按表单字段确定的机构取部门
            foreach (CESType_wftAuthScope scope in task.Auth.Scopes)
            {
                if (scope.ScopeType == CESEnum_wfScopeType.byField)
                {
                    // Form values (or xQ.Text2 in a test) name organizations by number or full
                    // name, and their departments become fieldDeptIds. If several such scopes
                    // exist, the last one overwrites the list.
                    if (scope.RtfMeaning == CESEnum_wfMean.orgId || scope.RtfMeaning == CESEnum_wfMean.orgFullName)
                    {
                        string orgVals = "";
                        if (xQ == null)
                        {
                            ESRtTableRepo err = new ESRtTableRepo();
                            Dictionary<string, object> formDetailData = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                            // The dictionary ignores key case. Non-null values for the scope's
                            // fields are appended as one comma list of organization values.
                            err.GetExcelScriptData_(task.RtId, scope.RtfIds, val, ref formDetailData, false, m_oDba2Local);
                            if (formDetailData.Count > 0)
                            {
                                foreach (object rtValue in formDetailData.Values)
                                {
                                    if (rtValue != null)
                                    {
                                        Pubfunc.f_appItemToList(rtValue.ToString(), ref orgVals, ",", false);
                                    }
                                }
                            }
                        }
                        else
                        {
                            orgVals = xQ.Text2;
                        }

                        BOTable deptOrg = new BOTable();
                        deptOrg.Connect(m_oDba);
                        deptOrg.SetTableName("ES_v_DeptOrg_1", "", "");
                        deptOrg.AddField("DeptNo", CLDBCommon.ESDataTypes.ESString);
                        deptOrg.AddField("DeptFullName", CLDBCommon.ESDataTypes.ESString);
                        deptOrg.AddField("OrgNo", CLDBCommon.ESDataTypes.ESString);
                        deptOrg.AddField("OrgFullName", CLDBCommon.ESDataTypes.ESString);
                        deptOrg.AddField("DeptId", CLDBCommon.ESDataTypes.ESInt);
                        if (scope.RtfMeaning == CESEnum_wfMean.orgId)
                        {
                            // The orgId meaning is matched against the OrgNo column, and
                            // orgFullName against OrgFullName.
                            deptOrg.SetFilterIn("OrgNo", orgVals, false, ',');
                        }
                        else if (scope.RtfMeaning == CESEnum_wfMean.orgFullName)
                        {
                            deptOrg.SetFilterIn("OrgFullName", orgVals, false, ',');
                        }
                        if (!deptOrg.GetList(false, "DeptId"))
                        {
                            ThrowError(sftt.ErrInfo);
                        }
                        // fieldDeptIds is a comma list of DeptId values, which _AddRoleUserQuery
                        // passes through _SafeIdList before inlining.
                        fieldDeptIds = deptOrg.LinkFldValue("DeptId");
                    }
                }
            }
        }

        // With LogicAnd, each scope's users are intersected with those of the scopes before it.
        // Otherwise every scope adds to the same list. For example, scopes yielding "1,2,3" and
        // "2,3,4" give "2,3" under AND.
        bool logicAnd = task.Auth.LogicAnd;
        foreach (CESType_wftAuthScope scope in task.Auth.Scopes)
        {
            if (logicAnd)
            {
                // Clearing per scope makes each scope's result stand alone before it is
                // intersected.
                taskUsers = "";
            }

            switch (scope.ScopeType)
            {
                case CESEnum_wfScopeType.job://根据任务定义的岗位作为查询依据，查询符合部门权限值的用户
                    // One query per role is queued by _AddRoleUserQuery and run as a single batch.
                    // UserId is then collected from every returned recordset in turn.
                    m_oDba.BeginQueryBatch();
                    foreach (CESType_wftRole role in task.Auth.Roles)
                    {
                        _AddRoleUserQuery(role, task.RtId, rolingDeptId, rolingOrgId, commerDeptId, commerOrgId, fieldDeptIds);
                    }
                    if (!m_oDba.ExecQueryBatch())
                    {

                        throw new ESDBException(m_oDba.errDescription);
                    }
                    if (m_oDba.rsListLengh > 0)
                    {
                        CLDBCommon.IESRecordset srs = null;
                        for (int i = 0; i < m_oDba.rsListLengh; i++)
                        {
                            srs = m_oDba.get_rsListItem(i);

                            while (!srs.eof)
                            {
                                Pubfunc.f_appItemToList(srs.get_fieldsInt("UserId").ToString(), ref taskUsers, ",", false);
                                srs.MoveNext();
                            }
                            //不能break,后面有清除结果集
                        }
                        // The batch recordsets are cleared only after all of them have been read,
                        // and only when at least one was returned.
                        m_oDba.ClearRsList();

                    }
                    break;
                case CESEnum_wfScopeType.Actor://角色：发起人、上一操作人
                    // Actor scopes use the starter from above as initiator and the operator's id
                    // (0 if not looked up) as sender.
                    _GetActorUsers(scope, rolingId, commerId, ref taskUsers, piId, xQ);
                    break;
                case CESEnum_wfScopeType.byField://根据表单某字段确定办理人
                    // In a test run, xQ.Text2 is used as the field values in place of reading the
                    // form.
                    _GetFieldUsers(scope, val, task.RtId, ref taskUsers, xQ != null ? xQ.Text2 : null);
                    break;
                case CESEnum_wfScopeType.User://指定用户
                    // Fixed user ids from the scope are merged into the list.
                    Pubfunc.f_mergeSet(scope.UserIds, ref taskUsers, ',');
                    break;
            }

            if (logicAnd)
            {
                // The first scope seeds mixedUsers, and each later scope is intersected with it.
                // taskUsers then carries the running intersection.
                if (mixedUsers == null)
                {
                    mixedUsers = taskUsers;
                }
                else
                {
                    mixedUsers = Pubfunc.f_setMixed(mixedUsers, taskUsers, ',');
                }
                taskUsers = mixedUsers;
            }
        }

        if (task.Auth.ExceptCom)
        {
            // When ExceptCom is set, the operator is removed from the resolved handlers.
            Pubfunc.f_removeItemFromList(oper.UserId.ToString(), ref taskUsers, ",");
        }

        // Only a non-empty list is passed to FilterActiveUserIds.
        if (!string.IsNullOrEmpty(taskUsers))
            taskUsers = FilterActiveUserIds(taskUsers);
        return "";
    }

    /// <summary>
    /// Queues one role-user query on m_oDba inside the batch the caller opened. The ? placeholders
    /// are positional and filled in the order SetCol adds them: role id, form id, then the dept or
    /// org id where one is used.
    /// </summary>
    private void _AddRoleUserQuery(CESType_wftRole role, string rtId, int rolingDeptId, int rolingOrgId, int commerDeptId, int commerOrgId, string deptIds)
    {
        string sqlStr = "";
        CLDBCommon.cESParams p = new CLDBCommon.cESParams();
        switch (role.DeptScope)
        {
            //按本位置用户本身所在机构的该操作权限检查,通常也是创建人；发起人也是通过流程创建带入相应数据归属机构
            case CESEnum_wfDeptScope.NoLimitDept:
                // Rows with BuiltInId 9 count only when their RtId matches the task's form. Only
                // this case and OrgByField also require AccState below 2.
                sqlStr = @"select distinct UserId from ES_v_WftUserRole where RoleId=? and (BuiltInId<>9 or (BuiltInId=9 and RtId=?)) and AccState<2";
                p.Clear();
                DBHelper.SetCol(ref p, "Roled", role.RoleId, CLDBCommon.ESDataTypes.ESInt);
                DBHelper.SetCol(ref p, "RtId", rtId, CLDBCommon.ESDataTypes.ESString);
                break;
            case CESEnum_wfDeptScope.AssignedDept:
                // The role's own department list is inlined after _SafeIdList keeps only integer
                // entries.
                sqlStr = @"select distinct userId from ES_v_wftUserRole where roleId = ? and (builtinId <> 9 or (builtinId = 9 and rtId = ?)) and deptId In (" + _SafeIdList(role.DeptIds) + ")";
                p.Clear();
                DBHelper.SetCol(ref p, "Roled", role.RoleId, CLDBCommon.ESDataTypes.ESInt);
                DBHelper.SetCol(ref p, "RtId", rtId, CLDBCommon.ESDataTypes.ESString);
                break;
            case CESEnum_wfDeptScope.sameDept:
            case CESEnum_wfDeptScope.sameDeptAsCreator:
                sqlStr = @"select distinct userId from ES_v_wftUserRole where roleId = ? and (builtinId <> 9 or (builtinId = 9 and rtId = ?)) and deptId = ?";
                p.Clear();
                DBHelper.SetCol(ref p, "Roled", role.RoleId, CLDBCommon.ESDataTypes.ESInt);
                DBHelper.SetCol(ref p, "RtId", rtId, CLDBCommon.ESDataTypes.ESString);
                // sameDeptAsCreator filters on the starter's dept, while sameDept filters on the
                // operator's dept.
                if (role.DeptScope == CESEnum_wfDeptScope.sameDeptAsCreator)
                {
                    DBHelper.SetCol(ref p, "DeptId", rolingDeptId, CLDBCommon.ESDataTypes.ESInt);
                }
                else
                {
                    DBHelper.SetCol(ref p, "DeptId", commerDeptId, CLDBCommon.ESDataTypes.ESInt);
                }
                break;
            case CESEnum_wfDeptScope.sameOrg:
            case CESEnum_wfDeptScope.sameOrgAsCreator:
            case CESEnum_wfDeptScope.equalOrg:
            case CESEnum_wfDeptScope.equalOrgAsCreator:
                // The equal variants read departments from ES_v_DeptOrg_1 and the same variants
                // from ES_v_DeptOrg. The AsCreator variants bind the starter's org, and the others
                // bind the operator's org.
                bool ifEqual = role.DeptScope == CESEnum_wfDeptScope.equalOrg || role.DeptScope == CESEnum_wfDeptScope.equalOrgAsCreator;
                sqlStr = @"select distinct userId from ES_v_wftUserRole a where roleId = ? and (builtinId <> 9 or (builtinId = 9 and rtId = ?)) and deptId In (select deptId from ES_v_DeptOrg" + (ifEqual ? "_1" : "") + @" where orgId=?)";
                p.Clear();
                DBHelper.SetCol(ref p, "Roled", role.RoleId, CLDBCommon.ESDataTypes.ESInt);
                DBHelper.SetCol(ref p, "RtId", rtId, CLDBCommon.ESDataTypes.ESString);
                if (role.DeptScope == CESEnum_wfDeptScope.sameOrgAsCreator || role.DeptScope == CESEnum_wfDeptScope.equalOrgAsCreator)
                {
                    DBHelper.SetCol(ref p, "OrgId", rolingOrgId, CLDBCommon.ESDataTypes.ESInt);
                }
                else
                {
                    DBHelper.SetCol(ref p, "OrgId", commerOrgId, CLDBCommon.ESDataTypes.ESInt);
                }
                break;
            case CESEnum_wfDeptScope.SubDept:
                // SubDept matches departments whose superId is the operator's dept. SuperDept,
                // below, matches the superId of the operator's dept.
                sqlStr = @"select distinct userId from ES_v_wftUserRole a where roleId = ? and (builtinId <> 9 or (builtinId = 9 and rtId = ?)) and deptId In (select deptId from ES_Dept where superId=?)";
                p.Clear();
                DBHelper.SetCol(ref p, "Roled", role.RoleId, CLDBCommon.ESDataTypes.ESInt);
                DBHelper.SetCol(ref p, "RtId", rtId, CLDBCommon.ESDataTypes.ESString);
                DBHelper.SetCol(ref p, "SuperId", commerDeptId, CLDBCommon.ESDataTypes.ESInt);
                break;
            case CESEnum_wfDeptScope.SuperDept:
                sqlStr = @"select distinct userId from ES_v_wftUserRole a where roleId = ? and (builtinId <> 9 or (builtinId = 9 and rtId = ?)) and deptId In (select superId from ES_Dept where deptId=?)";
                p.Clear();
                DBHelper.SetCol(ref p, "Roled", role.RoleId, CLDBCommon.ESDataTypes.ESInt);
                DBHelper.SetCol(ref p, "RtId", rtId, CLDBCommon.ESDataTypes.ESString);
                DBHelper.SetCol(ref p, "DeptId", commerDeptId, CLDBCommon.ESDataTypes.ESInt);
                break;
            case CESEnum_wfDeptScope.OrgByField:
                sqlStr = @"select distinct UserId from ES_v_WftUserRole where RoleId=? and (BuiltInId<>9 or (BuiltInId=9 and RtId=?)) and AccState<2";
                // When the department list is empty, it becomes "0", so the clause reads "In (0)"
                // and not an empty list.
                deptIds = _SafeIdList(deptIds);
                if (string.IsNullOrEmpty(deptIds))
                {
                    deptIds = "0";
                }
                sqlStr += " and deptId In (" + deptIds + ")";
                p.Clear();
                DBHelper.SetCol(ref p, "Roled", role.RoleId, CLDBCommon.ESDataTypes.ESInt);
                DBHelper.SetCol(ref p, "RtId", rtId, CLDBCommon.ESDataTypes.ESString);
                break;
            default:
                break;
        }

        m_oDba.ExecQuery(sqlStr, p);
    }

    /// <summary>
    /// 只保留逗号分隔列表中的整数Id
    /// </summary>
    /// <param name="ids"></param>
    /// <returns></returns>
    private static string _SafeIdList(string ids)
    {
        // Keeps only entries that parse as integers, trimmed and written in their parsed form. For
        // example, "007, x,12" gives "7,12", and null or empty gives "".
        if (string.IsNullOrEmpty(ids))
        {
            return "";
        }

        List<string> safeIds = new List<string>();
        foreach (string id in ids.Split(','))
        {
            int n;
            if (int.TryParse(id.Trim(), out n))
            {
                safeIds.Add(n.ToString());
            }
        }
        return string.Join(",", safeIds.ToArray());
    }


    /// <summary>
    /// 参与者(角色： 所有可办理人,发起人,上一环节办理人)
    /// </summary>
    /// <param name="scope"></param>
    /// <param name="starterId"></param>
    /// <param name="senderId"></param>
    /// <param name="coSectStr"></param>
    /// <param name="piId"></param>
    /// <param name="xQ"></param>
    private void _GetActorUsers(CESType_wftAuthScope scope, int starterId, int senderId, ref string coSectStr, string piId, IdTextItem xQ = null)
    {
        // Scopes of any other type add nothing.
        if (scope.ScopeType != CESEnum_wfScopeType.Actor)
        {
            return;
        }

        if (string.IsNullOrEmpty(scope.Relation))
        {
            // A missing Relation is set to "0" on the scope object itself, so that later reads of
            // the scope see it as well.
            scope.Relation = 0.ToString();
        }

        string rScope = "";
        bool sendAndInit = false;
        // initiator uses the starter id and sender uses the sender id. AllActor is filled below,
        // and any other actor type leaves rScope empty.
        switch (scope.ActorType)
        {
            case CESEnum_wftActorType.initiator:
                rScope = starterId.ToString();
                break;
            case CESEnum_wftActorType.sender:
                rScope = senderId.ToString();
                break;
            case CESEnum_wftActorType.AllActor:
                sendAndInit = true;
                break;
        }

        // AllActor collects every user who completed a work item of this instance, plus the
        // sender. In a test run it takes xQ.Text1, which TestTaskUser builds from coms plus the
        // starter and the sender.
        if (sendAndInit)
        {
            if (xQ == null)
            {
                // The actors are the ComBy of every completed work item in the instance, with the
                // sender merged in.
                BOTable wi = SubTable("ES_WorkItem");
                wi.SetFilter("PiId", piId);
                wi.SetFilter("State", (int)CESEnum_wiState.wiState_Com);
                if (!wi.GetList(true, "ComBy"))
                {
                    ThrowError(wi.ErrInfo);
                }
                rScope = wi.LinkFldValue("ComBy");
                Pubfunc.f_mergeSet(senderId.ToString(), ref rScope, ',');
            }
            else
            {
                rScope = xQ.Text1;
            }
        }

        ESUserRepo eu = new ESUserRepo();
        eu.Connect(m_oDba);
        string result = "";
        // Relation is a comma list of codes, each applied to rScope in turn. 0 adds the ids
        // themselves, 1 adds GetHighLevels, 2 adds GetSubNodes, and 3 lets CheckHighLevel edit the
        // list directly. int.Parse throws on a non-numeric code, and unknown numbers are ignored.
        string[] sSplit = scope.Relation.Split(',');
        foreach (string s in sSplit)
        {
            switch (int.Parse(s))
            {
                case 0:
                    //直接显示对应id
                    Pubfunc.f_mergeSet(rScope, ref coSectStr, ',');
                    break;
                case 1://关联上级
                    result = eu.GetHighLevels(rScope);
                    Pubfunc.f_mergeSet(result, ref coSectStr, ',');
                    break;
                case 2://关联同级
                    result = eu.GetSubNodes(rScope);
                    Pubfunc.f_mergeSet(result, ref coSectStr, ',');
                    break;
                case 3:
                    eu.CheckHighLevel(rScope, ref coSectStr);
                    break;
                default:
                    break;
            }
        }
    }


    /// <summary>
    /// 表单某字段
    /// </summary>
    /// <param name="scope"></param>
    /// <param name="val"></param>
    /// <param name="rtId"></param>
    /// <param name="str"></param>
    /// <param name="fieldVal"></param>
    private void _GetFieldUsers(CESType_wftAuthScope scope, string val, string rtId, ref string str, string fieldVal = null)
    {
        if (scope.ScopeType != CESEnum_wfScopeType.byField)
        {
            return;
        }

        // coms holds the field values, either read from the form or taken from fieldVal in a test
        // run.
        string coms = "";
        if (fieldVal == null)
        {
            ESRtTableRepo err = new ESRtTableRepo();
            Dictionary<string, object> formDetailData = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            err.GetExcelScriptData_(rtId, scope.RtfIds, val, ref formDetailData, false, m_oDba2Local);
            if (formDetailData.Count == 0)
            {
                // A form with no values for these fields adds no users.
                return;
            }

            foreach (object rtValue in formDetailData.Values)
            {
                if (rtValue == null)
                    continue;
                Pubfunc.f_appItemToList(rtValue.ToString(), ref coms, ",", false);
            }
        }
        else
        {
            coms = fieldVal;
        }

        string userIds = "";
        BOTable userTab = new BOTable();
        userTab.Connect(m_oDba);
        // The roleName meaning selects users holding roles with those names, with AccState below
        // 2.
        if (scope.RtfMeaning == CESEnum_wfMean.roleName)
        {
            userTab.SetTableName("ES_v_UserRole", "", "");
            userTab.AddField("RoleName", CLDBCommon.ESDataTypes.ESString);
            userTab.AddField("UserId", CLDBCommon.ESDataTypes.ESInt);
            userTab.AddField("AccState", CLDBCommon.ESDataTypes.ESInt);
            userTab.SetFilterIn("RoleName", coms, false, ',');
            userTab.SetFilter("AccState", 2, "<");
            if (!userTab.GetList(true, "UserId"))
            {
                ThrowError(userTab.ErrInfo);
            }
            userIds = userTab.LinkFldValue("UserId");
        }
        else
        {
            userTab.SetTableName("ES_v_User1", "", "");
            userTab.AddField("UserId", CLDBCommon.ESDataTypes.ESInt);
            userTab.AddField("UserName", CLDBCommon.ESDataTypes.ESString);
            userTab.AddField("UserLogin", CLDBCommon.ESDataTypes.ESString);
            userTab.AddField("DeptNo", CLDBCommon.ESDataTypes.ESString);
            userTab.AddField("DeptFullName", CLDBCommon.ESDataTypes.ESString);
            userTab.AddField("DeptId", CLDBCommon.ESDataTypes.ESInt);

            BOTable roleTab = new BOTable();
            roleTab.Connect(m_oDba);
            roleTab.SetTableName("ES_v_UserRole_0", "", "");
            roleTab.AddField("UserId", CLDBCommon.ESDataTypes.ESInt);
            roleTab.AddField("AccState", CLDBCommon.ESDataTypes.ESInt);
            roleTab.AddField("DeptNo", CLDBCommon.ESDataTypes.ESString);
            roleTab.AddField("DeptFullName", CLDBCommon.ESDataTypes.ESString);
            roleTab.AddField("RoleId", CLDBCommon.ESDataTypes.ESInt);
            roleTab.AddField("DeptScope", CLDBCommon.ESDataTypes.ESInt);

            switch (scope.RtfMeaning)
            {
                // Login, DistinctName, deptId and DeptFullName filter users directly. deptId is
                // matched against the DeptNo column.
                case CESEnum_wfMean.Login:
                    userTab.SetFilterIn("UserLogin", coms, false, ',');
                    break;
                case CESEnum_wfMean.DistinctName:
                    userTab.SetFilterIn("UserName", coms, false, ',');
                    break;
                case CESEnum_wfMean.deptId:
                    userTab.SetFilterIn("DeptNo", coms, false, ',');
                    break;
                case CESEnum_wfMean.DeptFullName:
                    userTab.SetFilterIn("DeptFullName", coms, false, ',');
                    break;
                case CESEnum_wfMean.orgId:
                case CESEnum_wfMean.orgFullName:
                    // For organization meanings, the organizations' department numbers filter both
                    // the user view and the role view.
                    BOTable deptOrg = new BOTable();
                    deptOrg.Connect(m_oDba);
                    deptOrg.SetTableName("ES_v_DeptOrg_1", "", "");
                    deptOrg.AddField("DeptNo", CLDBCommon.ESDataTypes.ESString);
                    deptOrg.AddField("OrgNo", CLDBCommon.ESDataTypes.ESString);
                    deptOrg.AddField("OrgFullName", CLDBCommon.ESDataTypes.ESString);
                    if (scope.RtfMeaning == CESEnum_wfMean.orgId)
                    {
                        deptOrg.SetFilterIn("OrgNo", coms, false, ',');
                    }
                    else
                    {
                        deptOrg.SetFilterIn("OrgFullName", coms, false, ',');
                    }
                    if (!deptOrg.GetList(false, "DeptNo"))
                    {
                        ThrowError(userTab.ErrInfo);
                    }
                    string deptNos = deptOrg.LinkFldValue("DeptNo");
                    userTab.SetFilterIn("DeptNo", deptNos, false, ',');
                    roleTab.SetFilterIn("DeptNo", deptNos, false, ',');
                    break;
            }

            if (!userTab.GetList(false, "UserId"))
            {
                ThrowError(userTab.ErrInfo);
            }
            userIds = userTab.LinkFldValue("UserId");

            // For organization meanings, users whose role rows in those departments have DeptScope
            // 1 and AccState below 2 are added too.
            if (scope.RtfMeaning == CESEnum_wfMean.orgId || scope.RtfMeaning == CESEnum_wfMean.orgFullName)
            {
                roleTab.SetFilter("DeptScope", 1, "=");
                roleTab.SetFilter("AccState", 2, "<");
                if (!roleTab.GetList(false, "UserId"))
                {
                    ThrowError(roleTab.ErrInfo);
                }
                Pubfunc.f_mergeSet(roleTab.LinkFldValue("UserId"), ref userIds, ',');
            }
        }

        // The users are merged into str, so results from earlier scopes are kept.
        Pubfunc.f_mergeSet(userIds, ref str, ',');
    }

    /// <summary>
    /// 以下为一般情形
    /// </summary>
    /// <param name="curTask"></param>
    /// <param name="oper"></param>
    /// <param name="coStr"></param>
    /// <param name="wiPiId"></param>
    /// <param name="defId"></param>
    /// <param name="curWiId"></param>
    /// <param name="val"></param>
    /// <param name="tm"></param>
    /// <param name="dl"></param>
    /// <param name="tl"></param>
    /// <returns></returns>
    private string createWorkItemExclusive(cWfTask curTask, CESType_Operator oper, string coStr, string wiPiId
        , string defId, string curWiId, string val = "", string tm = "", DateTime dl = default(DateTime), DateTime tl = default(DateTime))
    {

        // One new work-item id is taken from the system id sequence. A single work item carries
        // the whole coStr handler list, and its id is returned.
        string wiid = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdWiId, 1);
        cWorkItem wi = _CreateWi(oper, curTask, wiid, wiPiId, curWiId, defId, coStr, dl, tl, tm, false, "", false);

        // Notices are built only when at least one channel (SMS, email, news, or Wx and Ding) is
        // enabled for the task.
        if (curTask.IfSendSms
             || curTask.IfSendEmail//构造邮件
             || curTask.IfSendNews
             || curTask.IfSendWxAndDing
             )
        {
            // Notices receive wi by ref before it is passed to wiRepo.addWi, so any change made while
            // building them is in what addWi receives.
            _CreateWi_Notice(oper, curTask, ref wi, val, tm, null, null, null, null, CESEnum_ImQSourceType.wfTodo);

        }
        wiRepo.addWi(wi);

        return wiid;

    }
}
