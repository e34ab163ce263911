/*
 * Starts, shows and undoes process instances of a workflow. Start creates one main row, one
 * ES_WorkItem row and one ES_WiTodo row for each id in rcIds, then saves them with Add.
 * GetSchedule builds the diagram data for a work item: an XML state description, a start work item
 * and a map of link descriptions. When the workflow has ShowAll set, FillAllTasks also adds tasks
 * that have not been reached yet, using a task graph that has its pass-through tasks folded away.
 * UndoWorkitem walks the successors of a work item depth-first through UndoRelated, deletes or
 * reopens each one, and then restarts the item itself.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Xml;

public partial class cProcInstRepo : BOSet1
{
    /// <summary>
    /// Reads only row 0 of MainTable, so any further loaded rows are ignored. Properties that are
    /// not set here keep their cProcInst defaults.
    /// </summary>
    private cProcInst ToProcInst()
    {
        // 把主表中的数据转为对象
        cProcInst oProcInst = new cProcInst();

        int RowIndex = 0; // 当前一条记录在表中的索引,从0开始
        // IsNewBO，ExistsInDB就不传对象属性了
        oProcInst.ExistsInDB = true;
        oProcInst.PiId = MainTable.GetFldValue<string>("piId", (int)RowIndex); // 明确用<string>或者GetFldText
        oProcInst.PId = MainTable.GetFldValue<int>("pId", (int)RowIndex);
        oProcInst.InitDate = MainTable.GetFldValue<DateTime>("initDate", (int)RowIndex);
        oProcInst.InitUser = MainTable.GetFldValue<int>("initUser", (int)RowIndex);
        oProcInst.State = MainTable.GetFldValue<int>("state", (int)RowIndex);

        return oProcInst;
    }

    /// <summary>
    /// Uses the main table's current RecordNum as the row index for the main-table row and for both
    /// sub-table rows, so Start must call ClearValues before the first call.
    /// </summary>
    void Newrc(cWfTask pWfTask, string pRcId, string pPiId, string pWiId, int pPId, CESType_Operator opUser)
    {
        int row = MainTable.RecordNum;
        MainTable.SetFldValue("PiId", pPiId, row);
        MainTable.SetFldValue("PId", pPId, row);
        // InitDate is taken from the current time rather than from a parameter.
        MainTable.SetFldValueCurrentTime("InitDate", row);
        MainTable.SetFldValue("InitUser", opUser.UserId, row);

        BOTable sub = SubTable("ES_WorkItem");
        sub.SetFldValue("WiId", pWiId, row);
        sub.SetFldValue("RcId", pRcId, row);
        sub.SetFldValue("TId", pWfTask.TId, row);
        sub.SetFldValue("PiId", pPiId, row);
        sub.SetFldValue("WiType", 0, row);
        sub.SetFldValue("State", (int)CESEnum_wiState.wiState_Open, row);
        sub.SetFldValue("CreBy", opUser.UserId, row);
        sub.SetFldValue("CreByName", opUser.UserName, row);
        sub.SetFldValue("CreBy_A", opUser.AgentId, row);
        sub.SetFldValue("CreByName_A", opUser.AgentName, row);
        sub.SetFldValueCurrentTime("CreDate", row);
        // DlDate is written explicitly with the isNull state, so no deadline is stored.
        sub.SetFldValue("DlDate", null, row, false, null, Enum_FldValueState.isNull);
        sub.SetFldValue("CheckoutBy", opUser.UserId, row);
        sub.SetFldValue("CheckoutByName", opUser.UserName, row);
        // The new work item starts checked out to the operator and to the current login session.
        sub.SetFldValue("CheckoutBySesId", m_oConnState.loginInfo.sesId, row);
        sub.SetFldValue("State1", (int)CESEnum_wiState1.wiState_Normal, row);
        // IsFirst is set to 1 on every item created here.
        sub.SetFldValue("IsFirst", 1, row);
        sub.SetFldValue("AutoCommit", 0, row);

        sub = SubTable("ES_WiTodo");
        sub.SetFldValue("WiId", pWiId, row);
        sub.SetFldValue("UserId", opUser.UserId, row);
    }

    // 进入下一个活动
    public bool Start(string rtId, string rcIds, ref string wiIds, ref string piIds,
        ref int wftId, ref string wftName, cRcOperators operators)
    {
        // Any failure, including a missing operator or too few generated ids, is turned into an
        // error message and a false return.
        try
        {
            // Opens the local connection and loads the task for rtId and the wftId passed in. The
            // task's TId and TName are then written back through the ref parameters.
            cWorkflowRepo wfs = new cWorkflowRepo();
            wfs.Connect(m_oDba2Local);
            cWfTask task = wfs.GetWfTask(rtId, wftId);
            wftId = task.TId;
            wftName = task.TName;

            // rcIds是另一套编号
            string[] arrRcIds = rcIds.Split(',');

            // One process instance id and one work item id are generated for each rcId. For
            // example, rcIds "A,B" gives two piIds and two wiIds, and index i pairs arrRcIds[i]
            // with arrpiIds[i] and arrwiIds[i].
            int nandPiIdWiId = arrRcIds.Length;
            // Both id lists come back comma-separated through the ref parameters piIds and wiIds.
            // If fewer ids come back than there are rcIds, the indexing below throws and the catch
            // returns false.
            piIds = DBHelper.GetSysId_s(m_oDba2Server, CESEnum_SysId.SysIdPiId, nandPiIdWiId);
            wiIds = DBHelper.GetSysId_s(m_oDba2Server, CESEnum_SysId.SysIdWiId, nandPiIdWiId);
            string[] arrpiIds = piIds.Split(',');
            string[] arrwiIds = wiIds.Split(',');


            // Empties the tables so that Newrc starts filling rows from index 0.
            ClearValues();
            CESType_Operator opUser = null;
            for (int i = 0; i < nandPiIdWiId; i++)
            {
                // operators must hold an entry for every rcId; the code takes the opUser from it.
                opUser = operators.Item(arrRcIds[i]).opUser;
                Newrc(task, arrRcIds[i], arrpiIds[i], arrwiIds[i], task.PId, opUser);
            }
            // All the rows written by Newrc are saved by this single call. The log entry is
            // written only if the save succeeds.
            bool result = Add(true);
            if (result)
            {
                // 35521 is passed as the log code, and message 35522 is formatted with rtId.
                int pnCode = 35521; // 启动流程 ({})
                int nCode = 35522;
                LogAction(pnCode, GetErrMsg(nCode, rtId), CESEnum_AppNo.ExcelClient,
                        CESEnum_LogType.UserOperation, "", "", "", true, "");
            }

            return result;
        }
        catch (ESCustomedException esError)
        {
            // Custom exceptions keep their own error details; every other exception is wrapped
            // with a "ProcInst.Start" prefix.
            SetErr(esError);
            return false;
        }
        catch (Exception Error)
        {
            SetErr("Error in ProcInst.Start: " + Error.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }


    // 按wiId查询
    public cProcInst GetOne(string wiId)
    {
        ClearValuesAndFilter();
        BOTable workitem = SubTable("ES_Workitem");
        workitem.SetFilter("WiId", wiId);
        if (!GetOne(false, "ES_Workitem"))
        {
            return null;
        }
        return null;
    }


    /// <summary>
    /// Resets the object and sets filters on ES_v_WiList for the piId and for State 2.
    /// </summary>
    internal bool GetWiByPiId(string piId, string p, ref string wiId, ref string wiDesc)
    {
        ClearValuesAndFilter();
        BOTable subWorkItem = SubTable("ES_v_WiList");
        subWorkItem.SetFilter("PiId", piId);
        subWorkItem.SetFilter("State", 2);

        return true;
    }

    /// <summary>
    /// Loads PiId, RtId, IsFirst and State for wiId. It throws if the query fails or if no row
    /// matches.
    /// </summary>
    private void GetPrevWorkItem(string wiId, ref string rcId)
    {
        ClearValuesAndFilter();
        BOTable workitem = SubTable("ES_Workitem");
        workitem.SetFilter("WiId", wiId);
        if (!workitem.GetOne("PiId,RtId,IsFirst,State"))
        {
            ThrowError(workitem.ErrInfo);
        }
        if (workitem.RecordNum == 0)
        {
            ThrowError(string.Format("The workitem '{0}' does not exist", wiId));
        }

        string piId = workitem.GetFldText("PiId");
        string rtId = workitem.GetFldText("RtId");
        // isFirst is true only when IsFirst holds 2, and in that case the method returns straight
        // away.
        bool isFirst = workitem.GetFldValue<int>("IsFirst") == 2;
        int state = workitem.GetFldValue<int>("State");

        if (isFirst)
        {
            return;
        }

        // Looks for the completed items of the same PiId and RtId, sorted by ComDate descending.
        workitem.ClearFilter();
        workitem.SetFilter("PiId", piId);
        workitem.SetFilter("RtId", rtId);
        workitem.SetFilter("State", (int)CESEnum_wiState.wiState_Com);
        if (!workitem.GetList(false, "WiId", "ComDate desc"))
        {
            ThrowError(workitem.ErrInfo);
        }

        // 前一个活动里最后完成的节点
        string prevWiId = workitem.GetFldText("WiId", workitem.RecordNum - 1);

    }

    /// <summary>
    /// Reads one row of ES_v_WiList for wiId and hands its fields back by ref. It throws on a query
    /// error or when no row matches. RtId goes into pid and RcId goes into ptid.
    /// </summary>
    internal void GetWorkItemInfo(string wiId, ref string pid, ref string ptid, ref int wftId, ref string wfName, ref CESEnum_wiState state, ref CESEnum_wiState1 state1, ref string piId, ref int pId)
    {
        BOTable workitem = SubTable("ES_v_WiList");
        // Only this sub table is cleared, not the whole object.
        workitem.ClearValuesAndFilter();
        workitem.SetFilter("WiId", wiId);
        if (!workitem.GetOne("State,State1,RtId,RcId,TId,TaskName,PId,PiId,IsFirst"))
        {
            ThrowError(workitem.ErrInfo);
        }
        if (workitem.RecordNum == 0)
        {
            ThrowError(string.Format("The workitem '{0}' does not exist", wiId));
        }

        pid = workitem.GetFldText("RtId");
        ptid = workitem.GetFldText("RcId");
        wftId = workitem.GetFldValue<int>("TId");
        wfName = workitem.GetFldText("TaskName");
        state = (CESEnum_wiState)workitem.GetFldValue<int>("State");
        state1 = (CESEnum_wiState1)workitem.GetFldValue<int>("State1");
        piId = workitem.GetFldText("PiId");
        pId = workitem.GetFldValue<int>("PId");
    }


    /// <summary>The schedule without the started-by-self flag.</summary>
    public bool GetSchedule(string wiId, ref string stateSpec, ref string startWiId, ref Dictionary<string, string> linkDesc)
    {
        // The flag starts as false but is overwritten by the full overload. The caller never sees
        // the value that results.
        bool showSelf = false;
        return GetSchedule(wiId, ref stateSpec, ref startWiId, ref linkDesc, ref showSelf);
    }

    /// <summary>
    /// 显示流程图
    /// </summary>
    /// <param name="wiId">节点序列号</param>
    /// <param name="stateSpec"> TId:WiId:State:State1[,...] </param>
    /// <param name="linkDesc">链接描述  {前WiId}:{后WiId}=描述</param>
    /// <param name="showSelf">显示自已发起</param>

    public bool GetSchedule(string wiId, ref string stateSpec, ref string startWiId, ref Dictionary<string, string> linkDesc, ref bool showSelf)
    {
        // Every exception, including those raised through ThrowError in the steps called here,
        // ends as an error message with a false return.
        try
        {
            string piId = "";
            string rtId = "";
            string pid = "";
            string ptid = "";
            int wftId = 0;
            CESEnum_wiState state = CESEnum_wiState.wiState_Wait;
            CESEnum_wiState1 state1 = CESEnum_wiState1.wiState_Normal;
            string wfName = "";
            int pId = 0;
            // The arguments match by position: pid gets RtId, ptid gets RcId, and the local rtId
            // gets the item's PiId. From here on rtId is used as the process instance id for the
            // schedule, history and link lookups.
            GetWorkItemInfo(wiId, ref pid, ref ptid, ref wftId, ref wfName, ref state,
                ref state1, ref rtId, ref pId);

            // showSelf becomes true only when the current user has a row in ES_v_WfSelfAclUser for
            // this process id. A failed query throws, and zero rows gives false.
            BOTable aclUser = SubTable("ES_v_WfSelfAclUser");
            aclUser.ClearValuesAndFilter();
            aclUser.SetFilter("PId", pId);
            aclUser.SetFilter("UserId", m_oConnState.loginInfo.userId);
            if (!aclUser.GetOne("UserId"))
            {
                ThrowError(aclUser.ErrInfo);
            }

            bool showSelf0 = aclUser.RecordNum > 0;
            showSelf = showSelf0;

            cWorkItemRepo repo = new cWorkItemRepo();
            repo.Connect(m_oConnState, "", "");
            // repo.getSchedule fills stateSpec, which holds the XML of wi nodes, and startWiId.
            if (!repo.getSchedule(rtId, ref stateSpec, ref startWiId, showSelf0))
            {
                ThrowError(repo.ErrInfo);
            }

            // Any dictionary the caller passed in is replaced, so the caller's entries are
            // discarded.
            linkDesc = new Dictionary<string, string>();
            //取得任务属性，决定此功能的处理方式
            cWorkflowRepo wfs = new cWorkflowRepo();
            wfs.Connect(st, "", "");
            // The workflow definition decides whether tasks not yet reached are added to the
            // diagram.
            cWorkflow task = wfs.GetOne(pId, true);

            //xml中显示所有任务节点，link中只显示wistate对应的link
            if (task.ShowAll)
            {
                // stateSpec is rewritten here. The showSelf0 flag is passed as the showAll
                // parameter, which turns on the pruning of nextwi and prevwi lists.
                FillAllTasks(pId, rtId, ref stateSpec, ref linkDesc, showSelf0);
            }
            // The aclUser variable is reused here to read the stored link descriptions for the
            // instance.
            aclUser = SubTable("ES_v_WiLinkDesc");
            aclUser.ClearValuesAndFilter();
            aclUser.SetFilter("PiId", rtId);
            if (!aclUser.GetList(false))
            {
                ThrowError(aclUser.ErrInfo);
            }
            for (int i = 0; i < aclUser.RecordNum; i++)
            {
                // The key is "PrevWiId:WiId". For example, PrevWiId W1 and WiId W2 give "W1:W2".
                string key = string.Format("{0}:{1}", aclUser.GetFldText("PrevWiId", i), aclUser.GetFldText("WiId", i));
                // Keys that already exist are skipped. This keeps the entries added by
                // FillAllTasks and stops duplicate rows from throwing.
                if (!linkDesc.ContainsKey(key))
                {
                    linkDesc.Add(key, aclUser.GetFldText("LinkDesc", i));
                }
            }
            return true;
        }
        catch (Exception Error)
        {
            SetErr("Error in cProcInst.GetSchedule: " + Error.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// Extends the stateSpec XML with workflow tasks that the instance has not reached yet. It also
    /// fills linkDesc with the links of the task model. If the instance has no history, stateSpec
    /// is left as it is.
    /// </summary>
    private void FillAllTasks(int pPId, string rtId,
        ref string stateSpec, ref Dictionary<string, string> linkDesc, bool showAll = false)
    {
        cWorkItemRepo repo = new cWorkItemRepo();
        repo.Connect(st, "", "");
        // wis holds "TId:WiId" pairs separated by commas, as described at the parse below.
        string wis = repo.getPiHisWi(rtId);
        if (string.IsNullOrEmpty(wis))
        {
            return;
        }

        // 取任务能到达的结束节点
        cWfTasks tasks = new cWfTasks();
        cWfLinks links = new cWfLinks();
        cWorkflowRepo wfs = new cWorkflowRepo();
        wfs.Connect(st, "", "");
        // Loads every task and link of the process. The order of the next four calls matters:
        // RemoveEventTasks needs the PrevTIds and NextTIds that LinkTransTasks and LinkTasks have
        // built.
        wfs.GetTasksAndLinks(ref tasks, ref links, pPId);
        LinkTransTasks(ref tasks);

        // 设置描述
        FillLinkDesc(ref linkDesc, links, wis);
        LinkTasks(ref tasks, links);

        // 去掉外事件连线
        RemoveEventTasks(ref tasks);

        // 全息数据
        XmlDocument xmlDoc = new XmlDocument();
        // With no resolver, the XML parser does not follow external references while it loads
        // stateSpec.
        xmlDoc.XmlResolver = null;
        XmlElement xmlRoot = null;
        XmlElement xmlWiNode = null;

        // 数据
        xmlDoc.LoadXml(stateSpec);
        xmlRoot = xmlDoc.DocumentElement;

        // TState.TId:WiState.WiId[,...]
        string[] tStates = wis.Split(',');
        int tId; string wiId;
        string setWi = "";
        for (int i = 0; i < tStates.Length; i++)
        {
            // For example, "12:W0005" gives tId 12 and wiId "W0005".
            tId = int.Parse(tStates[i].Split(':')[0]);
            wiId = tStates[i].Split(':')[1];
            // Looks for the wi element whose i attribute equals the work item id of this history
            // entry.
            xmlWiNode = (XmlElement)xmlRoot.SelectSingleNode("wi[@i='" + wiId + "']");
            // History entries are skipped when they have no wi node or when their task was removed
            // as a pass-through task.
            if (xmlWiNode != null && tasks.ContainsId(tId))
            {
                cWfTask t = tasks.ItemById(tId);
                // Every task except MultiFill tasks is extended, and MultiFill tasks are extended
                // only when the node's type attribute equals TermTask.
                if (t.Flag != CESEnum_wftaskCoManner.MultiFill || int.Parse(xmlWiNode.GetAttribute("type")) == (int)CESEnum_wfTaskType.TermTask)
                {
                    xmlWiNode.SetAttribute("nextwi", t.NextTIds);
                    xmlWiNode.SetAttribute("NextCount", t.NextCount.ToString());

                    // 根据成功任务节点查找可直接达到的后续任务节点--指向它为自已的prev，后续节点列表为the
                    if (!string.IsNullOrEmpty(t.NextTIds))
                    {
                        string[] tids = t.NextTIds.Split(',');
                        for (int j = 0; j < tids.Length; j++)
                        {
                            // Each next task's PrevTIds is overwritten, not appended to, with this
                            // node's i value, which is a work item id. The appended node then
                            // points back to the work item that already exists.
                            tasks.ItemById(int.Parse(tids[j])).PrevTIds = xmlWiNode.GetAttribute("i");
                        }
                        // setWi is shared across the whole loop, so each task is appended at most
                        // once even if several history items lead to it.
                        AppendTaskNodes(tasks, t.NextTIds, ref xmlRoot, ref setWi);
                    }
                }
            }
        }

        // 当一个任务挂多个模板的时候，一个模板的任务指向另一个的时候，需要把引用去掉。
        // 而且这种情况还会把下个节点拖出来。需要排一下树
        if (showAll)
        {
            // Picks the nodes whose nextwi or prevwi list has more than one entry.
            XmlNodeList arrTasks = xmlRoot.SelectNodes("wi[contains(@nextwi,',') or contains(@prevwi,',')]");
            foreach (XmlElement wiNode in arrTasks)
            {
                string tNextTIds = wiNode.GetAttribute("nextwi");
                string tPrevTIds = wiNode.GetAttribute("prevwi");
                // 下一个任务节点只能是当前节点pid下面的任务节点
                if (tNextTIds.Split(',').Length > 1)
                {
                    string strnextwi = "";
                    foreach (string s in tNextTIds.Split(','))
                    {
                        // Only ids that have their own wi node (matched on the i attribute) are
                        // kept. For example, nextwi "5,7,9" with only 5 and 9 present becomes
                        // "5,9" and NextCount "2".
                        if (xmlRoot.SelectSingleNode("wi[@i='" + s + "']") != null)
                        {
                            Pubfunc.f_appItemToList(s, ref strnextwi, ",");
                        }
                    }
                    wiNode.SetAttribute("nextwi", strnextwi);
                    wiNode.SetAttribute("NextCount", strnextwi.Split(',').Length.ToString());
                }

                // 前一个任务节点只能是当前节点pid下面的任务节点
                if (tPrevTIds.Split(',').Length > 1)
                {
                    string strprevwi = "";
                    foreach (string s in tPrevTIds.Split(','))
                    {
                        if (xmlRoot.SelectSingleNode("wi[@i='" + s + "']") != null)
                        {
                            Pubfunc.f_appItemToList(s, ref strprevwi, ",");
                        }
                    }
                    wiNode.SetAttribute("prevwi", strprevwi);
                    wiNode.SetAttribute("prevCount", strprevwi.Split(',').Length.ToString());
                }
            }
        }
        // Passes the rebuilt XML back through the ref parameter.
        stateSpec = xmlRoot.OuterXml;
    }

    /// <summary>
    /// 设置模版连线的相邻关系
    /// </summary>
    private void LinkTransTasks(ref cWfTasks pTasks)
    {
        // transTask and InTask entries are tied to the task numbered TIdNew. For example,
        // transTask 8 with TIdNew 20 gets "20" added to its NextTIds, and task 20 gets "8" added
        // to its PrevTIds. An InTask is linked the same way in the opposite direction. TIdNew must
        // exist in pTasks.
        if (pTasks.Count == 0)
        {
            return;
        }
        cWfTask fTask, nTask, reTask;
        for (int i = 0; i < pTasks.Count; i++)
        {
            fTask = pTasks[i];
            if (fTask.TType == CESEnum_wfTaskType.transTask)
            {
                Pubfunc.f_appItemToList(fTask.TIdNew.ToString(), ref fTask.NextTIds, ",");
                reTask = pTasks.ItemById(fTask.TIdNew);
                Pubfunc.f_appItemToList(fTask.TId.ToString(), ref reTask.PrevTIds, ",");
            }
            else if (fTask.TType == CESEnum_wfTaskType.InTask)
            {
                Pubfunc.f_appItemToList(fTask.TIdNew.ToString(), ref fTask.PrevTIds, ",");
                nTask = pTasks.ItemById(fTask.TIdNew);
                Pubfunc.f_appItemToList(fTask.TId.ToString(), ref nTask.NextTIds, ",");
            }
        }
    }

    /// <summary>
    /// 填充链到下一个节点的描述
    /// </summary>
    private void FillLinkDesc(ref Dictionary<string, string> pLinkDesc, cWfLinks pLinks, string pTIds)
    {
        // Builds a map from each TId in the history to the first WiId seen for it; later WiIds for
        // the same TId are ignored.
        string[] arr = pTIds.Split(',');
        cWfLink link;
        Dictionary<int, string> tidAndWi = new Dictionary<int, string>();
        int t;
        string wi;
        for (int k = 0; k < arr.Length; k++)
        {
            t = int.Parse(arr[k].Split(':')[0]);
            wi = arr[k].Split(':')[1];
            if (!tidAndWi.ContainsKey(t))
            {
                tidAndWi.Add(t, wi);
            }
        }
        // Links that start at a task in the history are keyed by its work item id, and the other
        // links by the task id. For example, with history "3:W1", link 3→4 becomes "W1:4" and link
        // 5→6 becomes "5:6". Dictionary.Add throws if two links produce the same key.
        for (int i = 0; i < pLinks.Count; i++)
        {
            link = pLinks[i];
            //判断可到达的前进路上是不是在同意退回节点上
            if (!tidAndWi.ContainsKey(link.TId))
            {
                pLinkDesc.Add(string.Format("{0}:{1}", link.TId, link.TTId), link.LinkDesc);
            }
            else
            {
                pLinkDesc.Add(string.Format("{0}:{1}", tidAndWi[link.TId], link.TTId), link.LinkDesc);
            }
        }
    }

    /// <summary>
    /// Records each link as a next entry on its source task and a previous entry on its target
    /// task. Links whose two ends are not both in pTasks are ignored.
    /// </summary>
    private void LinkTasks(ref cWfTasks pTasks, cWfLinks pLinks)
    {
        int sTId = 0;
        int sTTId = 0;
        for (int i = 0; i < pLinks.Count; i++)
        {
            cWfLink link = pLinks[i];
            sTId = link.TId;
            sTTId = link.TTId;
            if (pTasks.ContainsId(sTId) && pTasks.ContainsId(sTTId))
            {
                cWfTask task = pTasks.ItemById(sTId);
                Pubfunc.f_appItemToList(sTTId.ToString(), ref task.NextTIds, ",");
                task = pTasks.ItemById(sTTId);
                Pubfunc.f_appItemToList(sTId.ToString(), ref task.PrevTIds, ",");
            }
        }

    }

    /// <summary>
    /// InTask, JointTask, TermTask and transTask are treated as pass-through tasks: every reference
    /// to one is replaced by the regular tasks found beyond it, and then the pass-through task
    /// itself is removed. For example, for A→J→B with J a JointTask, A.NextTIds "J" becomes "B",
    /// B.PrevTIds "J" becomes "A", and J is removed.
    /// </summary>
    private void RemoveEventTasks(ref cWfTasks pTasks)
    {

        string curPrevTIds = "";
        string curNextTIds = "";
        Dictionary<int, string> prevTIdsAndTask = new Dictionary<int, string>();
        Dictionary<int, string> nextTIdsAndTask = new Dictionary<int, string>();
        cWfTask task;
        for (int i = 0; i < pTasks.Count; i++)
        {
            task = pTasks[i];
            // Both maps are filled before any list is changed, so the real predecessors and
            // successors are worked out from the original graph. A TId that appears twice in
            // pTasks would make Add throw.
            if (task.TType == CESEnum_wfTaskType.InTask || task.TType == CESEnum_wfTaskType.JointTask || task.TType == CESEnum_wfTaskType.TermTask || task.TType == CESEnum_wfTaskType.transTask)
            {
                curPrevTIds = GetRealPrevTIds(pTasks, task);
                prevTIdsAndTask.Add(task.TId, curPrevTIds);
                curNextTIds = GetRealNextTIds(pTasks, task);
                nextTIdsAndTask.Add(task.TId, curNextTIds);
            }
        }
        foreach (int inTId in prevTIdsAndTask.Keys)
        {
            foreach (cWfTask task1 in pTasks)
            {
                if (Pubfunc.f_itemExists(inTId.ToString(), task1.PrevTIds, ","))
                {
                    Pubfunc.f_removeItemFromList(inTId.ToString(), ref task1.PrevTIds, ",");
                    Pubfunc.f_mergeSet(prevTIdsAndTask[inTId], ref task1.PrevTIds);
                }
            }
        }
        foreach (int inTId in nextTIdsAndTask.Keys)
        {
            foreach (cWfTask task1 in pTasks)
            {
                if (Pubfunc.f_itemExists(inTId.ToString(), task1.NextTIds, ","))
                {
                    Pubfunc.f_removeItemFromList(inTId.ToString(), ref task1.NextTIds, ",");
                    Pubfunc.f_mergeSet(nextTIdsAndTask[inTId], ref task1.NextTIds);
                }
            }
        }
        // Pass-through tasks are removed only after every reference to them has been rewritten.
        foreach (int tid in prevTIdsAndTask.Keys)
        {
            pTasks.RemoveById(tid);
        }
    }

    /// <summary>
    /// Follows predecessors through pass-through tasks until it reaches regular tasks, and collects
    /// their ids. Ids missing from pTasks are dropped. The recursion ends only when each path
    /// reaches a regular task, a missing id, or an empty list.
    /// </summary>
    private string GetRealPrevTIds(cWfTasks pTasks, cWfTask pTask)
    {
        string setTIds = "";
        if (string.IsNullOrEmpty(pTask.PrevTIds))
        {
            return "";
        }
        string[] arrTId = pTask.PrevTIds.Split(',');
        int curTId;
        cWfTask curTask;
        for (int i = 0; i < arrTId.Length; i++)
        {
            curTId = int.Parse(arrTId[i]);
            if (pTasks.ContainsId(curTId))
            {
                curTask = pTasks.ItemById(curTId);
                if (curTask.TType != CESEnum_wfTaskType.InTask && curTask.TType != CESEnum_wfTaskType.JointTask && curTask.TType != CESEnum_wfTaskType.TermTask && curTask.TType != CESEnum_wfTaskType.transTask)
                {
                    Pubfunc.f_appItemToList(curTask.TId.ToString(), ref setTIds, ",");
                }
                else
                {
                    Pubfunc.f_mergeSet(GetRealPrevTIds(pTasks, curTask), ref setTIds);
                }
            }
        }
        return setTIds;

    }

    /// <summary>
    /// Mirrors GetRealPrevTIds, but follows NextTIds to collect the regular successors.
    /// </summary>
    private string GetRealNextTIds(cWfTasks pTasks, cWfTask pTask)
    {
        string setTIds = "";
        if (string.IsNullOrEmpty(pTask.NextTIds))
        {
            return "";
        }
        cWfTask curTask;
        int curTId;
        string[] arrTId = pTask.NextTIds.Split(',');
        for (int i = 0; i < arrTId.Length; i++)
        {
            curTId = int.Parse(arrTId[i]);
            if (pTasks.ContainsId(curTId))
            {
                curTask = pTasks.ItemById(curTId);
                if (curTask.TType != CESEnum_wfTaskType.InTask && curTask.TType != CESEnum_wfTaskType.JointTask && curTask.TType != CESEnum_wfTaskType.TermTask && curTask.TType != CESEnum_wfTaskType.transTask)
                {
                    Pubfunc.f_appItemToList(curTask.TId.ToString(), ref setTIds, ",");
                }
                else
                {
                    Pubfunc.f_mergeSet(GetRealNextTIds(pTasks, curTask), ref setTIds);
                }
            }
        }
        return setTIds;
    }

    /// <summary>
    /// Appends a wi node for each listed task that is present in pTasks and not yet in pSetWi, and
    /// then recurses into that task's successors, depth-first. The task id goes into pSetWi before
    /// the recursion, and this is what stops cycles.
    /// </summary>
    private void AppendTaskNodes(cWfTasks pTasks, string pTIds, ref XmlElement pRoot, ref string pSetWi)
    {
        if (string.IsNullOrEmpty(pTIds))
        {
            return;
        }
        string[] arrTIds = pTIds.Split(',');
        int t;
        cWfTask curTask = null;
        XmlElement pNode = null;
        // nodeCount is read once per call. For example, with 4 existing children and ids "7,8",
        // the nodes get Count values 5 and 6 when no nested call comes between them.
        int nodeCount = pRoot.ChildNodes.Count;
        Dictionary<string, int> wis = new Dictionary<string, int>();
        for (int i = 0; i < arrTIds.Length; i++)
        {
            t = int.Parse(arrTIds[i]);
            if (pTasks.ContainsId(t))
            {
                if (Pubfunc.f_itemExists(t.ToString(), pSetWi, ",") == false)
                {
                    curTask = pTasks.ItemById(t);
                    pNode = pRoot.OwnerDocument.CreateElement("wi");
                    pRoot.AppendChild(pNode);
                    pNode.SetAttribute("Count", (nodeCount + i + 1).ToString());
                    wis.Add(curTask.TId.ToString(), i + 1);
                    pNode.SetAttribute("show", "1");
                    pNode.SetAttribute("name", curTask.TName);
                    pNode.SetAttribute("rtId", curTask.RtId);
                    // The state and desc attributes both come from TDesc. The completion fields
                    // comname, comdate, rtn and touser are left empty because no work item exists
                    // for the task yet.
                    pNode.SetAttribute("state", curTask.TDesc);
                    pNode.SetAttribute("type", ((int)curTask.TType).ToString());
                    pNode.SetAttribute("comname", "");
                    pNode.SetAttribute("comdate", "");
                    pNode.SetAttribute("desc", curTask.TDesc);
                    pNode.SetAttribute("i", curTask.TId.ToString());
                    pNode.SetAttribute("s", "0");
                    pNode.SetAttribute("fg", ((int)curTask.Flag).ToString());
                    pNode.SetAttribute("s1", "0");
                    pNode.SetAttribute("rtn", "");
                    pNode.SetAttribute("touser", "");
                    // The prevwi and nextwi values are task ids, while nodes that already exist
                    // use work item ids in their i attribute.
                    pNode.SetAttribute("prevwi", curTask.PrevTIds);
                    pNode.SetAttribute("nextwi", curTask.NextTIds);
                    pNode.SetAttribute("NextCount", curTask.NextCount.ToString());
                    pNode.SetAttribute("prevCount", curTask.PrevCount.ToString());
                    pNode.SetAttribute("prevwiCount", "");
                    Pubfunc.f_appItemToList(t.ToString(), ref pSetWi, ",");
                    AppendTaskNodes(pTasks, curTask.NextTIds, ref pRoot, ref pSetWi);
                }
            }
        }
    }

    /// <summary>
    /// If pBOs is empty it is filled with the successors of wiId and handed back through ref, so
    /// the caller can reuse the set. Every item other than wiId, and any item that is saved or
    /// open, must have hom or hop set; otherwise the method returns false.
    /// </summary>
    internal bool CanUndo(string wiId, ref cWorkItems pBOs)
    {
        if (pBOs == null)
        {
            pBOs = new cWorkItems();
        }
        if (pBOs.Count == 0)
        {
            wiRepo.getNextWis(wiId, ref pBOs);
        }

        foreach (cWorkItem bo in pBOs)
        {
            if (bo.WiId != wiId || bo.State1 == CESEnum_wiState1.wiState_Save || bo.State == CESEnum_wiState.wiState_Open)
            {
                if (!bo.hom && !bo.hop)
                {
                    SetErr(35544); // 节点必须在保存状态下才可取消创建
                    return false;
                }
            }
        }
        return true;
    }

    /// <summary>
    /// Returns true when any successor other than wiId that lacks hom is complete or saved.
    /// </summary>
    internal bool HasDoneWorkItem(string wiId)
    {
        cWorkItems bos = new cWorkItems();
        wiRepo.getNextWis(wiId, ref bos);
        foreach (cWorkItem bo in bos)
        {
            if (bo.WiId != wiId && !bo.hom)
            {
                if (bo.State == CESEnum_wiState.wiState_Com)
                {
                    return true;
                }
                if (bo.State1 == CESEnum_wiState1.wiState_Save)
                {
                    return true;
                }
            }
        }
        return false;
    }

    /// <summary>
    /// Depth-first: every item in nextWi is undone before this item is handled. UndoRelated never
    /// adds to pFinExecWis itself; only the ref passed to wiRepo.deleteWorkItem can extend it.
    /// </summary>
    private void UndoRelated(string wiId, ref cWorkItems pBOs, ref string pFinExecWis, ref string pFinExecRcs)
    {
        // Re-entry guard: an item already listed in pFinExecWis is skipped, which also stops
        // endless recursion when nextWi lists refer back to each other.
        if (Pubfunc.f_itemExists(wiId, pFinExecWis, ","))
        {
            return;
        }
        // pBOs must contain wiId, and every id in its nextWi list, for Item to find them.
        cWorkItem bo = pBOs.Item(wiId);
        string realBackWis = "";
        string[] realInWis = null;
        cWorkItem bo1 = null;
        if (!string.IsNullOrEmpty(bo.nextWi))
        {
            string[] arrInIds = bo.nextWi.Split(',');
            for (int i = 0; i < arrInIds.Length; i++)
            {
                bo1 = pBOs.Item(arrInIds[i]);
                // Successors with hon set are remembered so that, after this item is deleted, wiId
                // can be stripped from their prevWi.
                if (bo1.hon)
                {
                    Pubfunc.f_appItemToList(bo1.WiId, ref realBackWis, ",");
                }
                UndoRelated(bo1.WiId, ref pBOs, ref pFinExecWis, ref pFinExecRcs);
                // A parallel successor on a different case row gets its case data deleted and its
                // state reset, and its RcId is recorded in pFinExecRcs.
                if (bo1.WiType == CESEnum_wiType.ParallelWi && bo1.RcId != bo.RcId)
                {
                    DeleteCaseData(bo1.RtId, bo1.RcId, "");
                    caseRepo.ResetState(bo1.RcId);
                    Pubfunc.f_appItemToList(bo1.RcId, ref pFinExecRcs, ",");
                }
            }

        }
        else if (bo.IfReadOnly)
        {
            if (bo.State == CESEnum_wiState.wiState_Com)
            {
                bo.State = CESEnum_wiState.wiState_Wait;
            }
        }
        // When hon is set the item is saved rather than deleted. Read-only items that list it in
        // nextWi and are complete drop back to Wait.
        if (bo.hon)
        {
            wiRepo.deleteVirtualWi(bo);
            foreach (cWorkItem bo2 in pBOs)
            {
                if (!bo2.hom && bo2.IfReadOnly)
                {
                    if (Pubfunc.f_itemExists(wiId, bo2.nextWi, ",") && bo2.State == CESEnum_wiState.wiState_Com)
                    {
                        bo2.State = CESEnum_wiState.wiState_Wait;
                    }
                }
            }
        }
        else
        {
            //处理流程图中的节点被删除
            string msg = "";
            // CanDelete is checked before any row is removed, so a refusal throws before wiRepo.deleteWorkItem
            // changes anything.
            if (!CanDelete(bo, pBOs, ref msg)) //判定该节点是否可删除
            {
                ThrowError(msg);
            }
            if (!wiRepo.deleteWorkItem(bo, ref pFinExecWis)) //删除节点关联表中的记录并修改关联节点状态
            {
                ThrowError(wiRepo.ErrInfo);
            }
            DeleteWiData(bo.RtId, bo.WiId);
            if (!string.IsNullOrEmpty(realBackWis))
            {
                realInWis = realBackWis.Split(',');
                for (int i = 0; i < realInWis.Length; i++)
                {
                    bo1 = pBOs.Item(realInWis[i]);
                    Pubfunc.f_removeItemFromList(wiId, ref bo1.prevWi, ",");
                    wiRepo.deleteVirtualWi(bo1);
                }
            }
            foreach (cWorkItem bo2 in pBOs)
            {
                // The condition amounts to hom or IfReadOnly. Such items that list wiId in nextWi
                // and are complete drop back to Wait.
                if (bo2.hom || !bo2.hom && bo2.IfReadOnly)
                {
                    if (Pubfunc.f_itemExists(wiId, bo2.nextWi, ",") && bo2.State == CESEnum_wiState.wiState_Com)
                    {
                        bo2.State = CESEnum_wiState.wiState_Wait;
                    }
                }
            }
            // For items whose First is above zero, the whole case row is cleared and reset as
            // well.
            if (bo.First > 0)
            {
                DeleteWiData(bo.RtId, bo.WiId);
                DeleteCaseData(bo.RtId, bo.RcId, "");
                caseRepo.ResetState(bo.RcId);
                Pubfunc.f_appItemToList(bo.RcId, ref pFinExecRcs, ",");
            }
            // The item leaves pBOs only after all its references have been processed. Its id is
            // then removed from every remaining nextWi list so later passes no longer see it.
            pBOs.Remove(wiId);
            foreach (cWorkItem bo2 in pBOs)
            {
                Pubfunc.f_removeItemFromList(wiId, ref bo2.nextWi, ",");
            }
        }

    }

    /* 该节点是可取消
     * 流程图中的节点和中继项节点的处理方法不同
     */
    private bool CanDelete(cWorkItem pWorkItem, cWorkItems pWorkItems, ref string pErrDesc)
    {
        // Items with hon set may only go once every related item listed in prevWi that is present in
        // pWorkItems has reached Com. Ids that are absent are ignored.
        if (pWorkItem.hon)
        {
            if (string.IsNullOrEmpty(pWorkItem.prevWi))
            {
                return true;
            }

            string[] arrRelIds = pWorkItem.prevWi.Split(',');
            cWorkItem bo = null;
            for (int i = 0; i < arrRelIds.Length; i++)
            {
                if (pWorkItems.ContainsKey(arrRelIds[i]))
                {
                    bo = pWorkItems.Item(arrRelIds[i]);
                    // This check relies on the order of the enum values: any state below Com
                    // counts as unfinished.
                    if (bo.State < CESEnum_wiState.wiState_Com)
                    {
                        pErrDesc = string.Format("中继项 {0}({1}) 有未完成的子项 {2}({3})，不能删除", pWorkItem.Desc, pWorkItem.WiId, bo.Desc, bo.WiId);
                        return false;
                    }
                }
            }

            return true;
        }

        // The remaining checks run in order, and the first one that matches allows the deletion.
        if (pWorkItem.IfReadOnly)
        {
            // 回退的节点也可以取消
            return true;
        }
        if (pWorkItem.State == CESEnum_wiState.wiState_Open && pWorkItem.State1 != CESEnum_wiState1.wiState_Save)
        {
            // 处于草稿状态的节点可取消
            return true;
        }
        if (pWorkItem.WiType == CESEnum_wiType.TransWi && pWorkItem.State == CESEnum_wiState.wiState_Com)
        {
            // 退回后处理以前退回产生的节点可以取消
            return true;
        }
        if (pWorkItem.State == CESEnum_wiState.wiState_No)
        {
            // 无
            return true;
        }
        // The message includes the id, the description and both state values, so the caller can
        // see why the item was refused.
        pErrDesc = string.Format("节点 {0}({1}) 的状态决定其不可被删除, {2},{3}", pWorkItem.WiId, pWorkItem.Desc, pWorkItem.State, pWorkItem.State1);
        return false;
    }

    /// <summary>
    /// 取消节点
    /// </summary>
    /// <param name="pBOs">要删除的节点</param>
    internal bool UndoWorkitem(cWorkItem pWorkItem, ref cWorkItems pBOs, ref string pFinExecWis, ref string pFinExecRcs, bool pDelFromQry = false)
    {
        // Undoes everything that follows pWorkItem, restarts pWorkItem, and finally resets the
        // case states of the instance. Any exception gives an error message and a false return.
        try
        {
            List<string> arrWis = new List<string>(); // 要删除的节点
            // Only direct successors are collected here, meaning items whose prevWi contains
            // pWorkItem. Their own successors are reached through UndoRelated.
            foreach (cWorkItem bo in pBOs)
            {
                if (Pubfunc.f_itemExists(pWorkItem.WiId, bo.prevWi, ","))
                {
                    arrWis.Add(bo.WiId);
                }
            }

            string realBackWis = "";
            cWorkItem backWi = null;
            foreach (string wiId in arrWis)
            {
                backWi = pBOs.Item(wiId);
                if (backWi.hon)
                {
                    Pubfunc.f_appItemToList(backWi.WiId, ref realBackWis, ",");
                }

                UndoRelated(wiId, ref pBOs, ref pFinExecWis, ref pFinExecRcs);

                // backWi was fetched before UndoRelated ran, so its fields can still be read after
                // the item has been removed from pBOs.
                if (backWi.WiType == CESEnum_wiType.ParallelWi && backWi.RcId != pWorkItem.RcId)
                {
                    DeleteCaseData(backWi.RtId, backWi.RcId, "");
                    // 并行流的矩阵节点需要重新计算状态
                    caseRepo.ResetState(backWi.RcId);
                    Pubfunc.f_appItemToList(backWi.RcId, ref pFinExecRcs, ",");
                }
            }


            // 把要删除的节点从引用表中删除

            wiRepo.deleteUnusedVCharRoutItem(pWorkItem.PiId);
            // The First value decides which cleanup applies: 0 takes the FillDataTablesFromWi/SetLastDoneWiIds/DeleteWiData path, any
            // other value takes the DeleteCaseData/ClearTaskFields path.
            if (pWorkItem.First == 0)
            {
                // Runs before reStartWorkItem, so the data tables are filled from the item while
                // it is still in its current state.
                FillDataTablesFromWi(pWorkItem);
            }
            wiRepo.reStartWorkItem(pWorkItem, ref pBOs, pDelFromQry);

            // Items collected in realBackWis still list pWorkItem in prevWi. The id is stripped from
            // each of them here, and each is then saved through deleteVirtualWi.
            if (!string.IsNullOrEmpty(realBackWis))
            {
                string[] arrRealBackWis = realBackWis.Split(',');
                cWorkItem backWi1 = null;
                for (int i = 0; i < arrRealBackWis.Length; i++)
                {
                    backWi1 = pBOs.Item(arrRealBackWis[i]);
                    Pubfunc.f_removeItemFromList(pWorkItem.WiId, ref backWi1.prevWi, ",");
                    wiRepo.deleteVirtualWi(backWi1);
                }
            }

            // Called for both values of First, after the restart and before the cleanup that
            // depends on First.
            FillLastRc(pWorkItem.RcId, pWorkItem.WiId);

            if (pWorkItem.First != 0)
            {
                DeleteCaseData(pWorkItem.RtId, "", pWorkItem.WiId);

                // 更新关联矩阵
                ClearTaskFields(pWorkItem.RtId, pWorkItem.TId, pWorkItem.WiId);
            }
            else
            {
                // 中继项必须等所有子项处理后才可处理
                SetLastDoneWiIds(pWorkItem);

                // 删除workitem的历史记录
                DeleteWiData(pWorkItem.RtId, pWorkItem.WiId);
            }
            // Apostrophes in PiId are doubled and a null PiId is treated as empty. Every case row
            // of the instance whose State is not 0 is set to 0.
            string strSql = string.Format("update ES_WfCase set State=0 where State!=0 and piId = '{0}'", (pWorkItem.PiId ?? "").Replace("'", "''"));
            m_oDba.ExecSql(ref strSql);

            return true;
        }
        catch (Exception Error)
        {
            SetErr("Error in cProcInst.UndoWorkitem: " + Error.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }
}
