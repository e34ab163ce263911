using System;
using System.Collections.Generic;
using CLDBCommon;

/// <summary>
/// 工作流仓储: the process of a template (ES_WorkFlow, one row per process), its tasks (ES_WfTask) and its routes
/// (ES_WfLink). It is connected to the server or, in the case and process code (cESM, cProcInstRepo), to the local
/// copy of the template. The designer's spec (PSpec) is not read here: the tasks, their flags and shapes come from
/// ES_WfTask, the routes between them from ES_WfLink and the tasks' field settings from ES_WftFld. The flags that
/// some callers pass to GetOneTask and GetOne are not read.
/// </summary>
public class cWorkflowRepo : BOSet1
{
    private const string TaskFields = "TId,RtId,PId,TType,TName,TDesc,Flag,IfReadOnly,CanReturn,SavePrompt,DelFlag,LogoutAfterCommit,SaveRetData,BackData,CanBatchDealWi,ShapeName";

    /// <summary>
    /// 判断模板是否存在工作流
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="chkEnable">true: only an enabled workflow counts</param>
    public bool HasWorkflow(string rtId, bool chkEnable = true)
    {
        ClearErr();
        cESParams where = new cESParams();
        where.SetText(0, "RtId", rtId);
        if (chkEnable)
            where.SetInt(1, "Enable", 1);
        IESRecordset rs = m_oDba.SelectTable("ES_WorkFlow", "PId", where);
        return rs != null && rs.rowCount > 0;
    }

    /// <summary>
    /// Whether a task of the workflow of rtId takes its handler from the sender of the work item (an actor
    /// scope of actor type sender, ES_WftAuthScope).
    /// </summary>
    public bool HasWorkflowSender(string rtId)
    {
        ClearErr();
        cESParams ps = new cESParams();
        ps.SetText(0, "RtId", rtId);
        ps.SetInt(1, "ScopeType", (int)CESEnum_wfScopeType.Actor);
        ps.SetInt(2, "actorType", (int)CESEnum_wftActorType.sender);
        IESRecordset rs = m_oDba.ExecQuery("select 1 from ES_WftAuthScope s, ES_WfTask t where s.tId = t.TId and t.RtId = ? and s.ScopeType = ? and s.actorType = ?", ps);
        return rs != null && rs.rowCount > 0;
    }

    /// <summary>
    /// The task tId of the workflow of rtId; with tId 0, its start task. Null, with the error set, when there is none.
    /// </summary>
    public cWfTask GetWfTask(string rtId, int tId)
    {
        ClearErr();
        cESParams where = new cESParams();
        where.SetText(0, "RtId", rtId);
        if (tId == 0)
            where.SetInt(1, "TType", (int)CESEnum_wfTaskType.startTask);
        else
            where.SetInt(1, "TId", tId);
        cWfTasks tasks = ReadTasks(where);
        if (tasks.Count == 0)
        {
            SetErr("Error in cWorkflowRepo.GetWfTask: no task " + tId + " in the workflow of " + rtId, CESEnum_ErrType.Customed);
            return null;
        }
        return tasks.Item(0);
    }

    /// <summary>
    /// 取一个任务
    /// </summary>
    public cWfTask GetOneTask(int tId, bool flag = true)
    {
        ClearErr();
        cESParams where = new cESParams();
        where.SetInt(0, "TId", tId);
        cWfTasks tasks = ReadTasks(where);
        if (tasks.Count == 0)
        {
            SetErr("Error in cWorkflowRepo.GetOneTask: no task " + tId, CESEnum_ErrType.Customed);
            return null;
        }
        return tasks.Item(0);
    }

    /// <summary>
    /// The RtId of task tId (the template whose workflow holds it), as the transfer task dialog takes its target's;
    /// "" when there is no such task.
    /// </summary>
    public string GetTaskRtId(int tId)
    {
        cWfTask t = GetOneTask(tId);
        return t == null ? "" : t.RtId;
    }

    /// <summary>
    /// The tasks of a comma list of task ids.
    /// </summary>
    public cWfTasks GetTasksByTids(string tIds)
    {
        ClearErr();
        cWfTasks tasks = new cWfTasks();
        foreach (string id in (tIds ?? "").Split(','))
        {
            int tId;
            if (!int.TryParse(id, out tId) || tasks.ContainsId(tId))
                continue;
            cESParams where = new cESParams();
            where.SetInt(0, "TId", tId);
            foreach (cWfTask t in ReadTasks(where))
                tasks.Add(t);
        }
        return tasks;
    }

    /// <summary>
    /// 取流程 pId, with its tasks (those marked deleted left out).
    /// </summary>
    public cWorkflow GetOne(int pId, bool flag = false)
    {
        cESParams where = new cESParams();
        where.SetInt(0, "PId", pId);
        return ReadWorkflow(where, false);
    }

    /// <summary>
    /// 取模板 rtId 的流程, with its tasks (those marked deleted left out).
    /// </summary>
    public cWorkflow GetOne(string rtId, bool flag1 = false, bool flag2 = false, bool flag3 = false, bool flag4 = false)
    {
        cESParams where = new cESParams();
        where.SetText(0, "RtId", rtId);
        cWorkflow wf = ReadWorkflow(where, false);
        // A template with no workflow yet gets an empty one (PId 0), which the designer (frmDgn_wf) starts from.
        if (wf == null && m_oDba.errNumber == 0)
        {
            ClearErr();
            wf = new cWorkflow();
        }
        return wf;
    }

    /// <summary>
    /// The workflow of rtId that holds the task tId.
    /// </summary>
    public cWorkflow GetOneWorkflow(string rtId, int tId)
    {
        cESParams where = new cESParams();
        where.SetText(0, "RtId", rtId);
        cWorkflow wf = ReadWorkflow(where, true);
        if (wf != null && !wf.Tasks.ContainsId(tId))
        {
            SetErr("Error in cWorkflowRepo.GetOneWorkflow: no task " + tId + " in the workflow of " + rtId, CESEnum_ErrType.Customed);
            return null;
        }
        return wf;
    }

    /// <summary>
    /// 删除模板的工作流: its tasks with their notices, rules and actor scopes, then the process.
    /// </summary>
    public bool Delete(string rtId)
    {
        ClearErr();
        try
        {
            cESParams where = new cESParams();
            where.SetText(0, "RtId", rtId);
            string sub = "TId in (select TId from ES_WfTask where RtId = ?)";
            foreach (string table in new string[] { "ES_WftNotices", "ES_WftRules", "ES_WftAuthScope" })
            {
                string sql = "delete from " + table + " where " + sub;
                if (!m_oDba.ExecSql(ref sql, where))
                    ThrowError(m_oDba.errDescription);
            }
            if (!m_oDba.DeleteTable("ES_WfTask", where) || !m_oDba.DeleteTable("ES_WorkFlow", where))
                ThrowError(m_oDba.errDescription);
            return true;
        }
        catch (ESCustomedException ex)
        {
            SetErr(ex);
            return false;
        }
        catch (Exception ex)
        {
            SetErr("Error in cWorkflowRepo.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// 保存流程: the process row, its tasks and its routes. A new process, task or route gets its id here; a task
    /// marked IfDel is deleted.
    /// </summary>
    public bool Save(ref cWorkflow wf)
    {
        ClearErr();
        try
        {
            bool isNew = wf.PId == 0 || !wf.ExistsInDB;
            if (wf.PId == 0)
                wf.PId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdPid);
            cESParams vals = new cESParams();
            vals.SetText(0, "RtId", wf.RtId);
            vals.SetText(1, "PName", wf.PName);
            vals.SetText(2, "PDesc", wf.PDesc);
            vals.SetInt(3, "Enable", wf.Enable ? 1 : 0);
            vals.SetInt(4, "ShowSelf", wf.ShowSelf ? 1 : 0);
            vals.SetText(5, "Graphic", wf.Graphic);
            vals.SetDate(6, "UpdTime", DateTime.Now);
            cESParams where = new cESParams();
            where.SetInt(0, "PId", wf.PId);
            if (isNew)
            {
                vals.SetInt(7, "PId", wf.PId);
                if (!m_oDba.InsertTable("ES_WorkFlow", vals))
                    ThrowError(m_oDba.errDescription);
            }
            else if (!m_oDba.UpdateTable("ES_WorkFlow", vals, where))
                ThrowError(m_oDba.errDescription);

            foreach (cWfTask t in wf.Tasks)
                SaveTask(wf, t);
            SaveLinks(wf);
            wf.RefreshByDB_();
            return true;
        }
        catch (ESCustomedException ex)
        {
            SetErr(ex);
            return false;
        }
        catch (Exception ex)
        {
            SetErr("Error in cWorkflowRepo.Save: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    private void SaveTask(cWorkflow wf, cWfTask t)
    {
        cESParams where = new cESParams();
        if (t.IfDel)
        {
            if (t.TId_0 != 0)
            {
                where.SetInt(0, "TId", t.TId_0);
                if (!m_oDba.DeleteTable("ES_WfTask", where))
                    ThrowError(m_oDba.errDescription);
            }
            return;
        }
        bool isNew = t.TId == 0 || t.TId_0 == 0;
        if (t.TId == 0)
            t.TId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdTId);
        t.PId = wf.PId;
        t.RtId = wf.RtId;
        cESParams vals = new cESParams();
        vals.SetText(0, "RtId", t.RtId);
        vals.SetInt(1, "PId", t.PId);
        vals.SetInt(2, "TType", (int)t.TType);
        vals.SetText(3, "TName", t.TName);
        vals.SetText(4, "TDesc", t.TDesc);
        vals.SetInt(5, "Flag", (int)t.Flag);
        vals.SetInt(6, "IfReadOnly", t.IfReadOnly ? 1 : 0);
        vals.SetInt(7, "CanReturn", (int)t.ReturnType);
        vals.SetText(8, "SavePrompt", t.SavePrompt);
        vals.SetInt(9, "DelFlag", 0);
        vals.SetInt(10, "LogoutAfterCommit", t.LogoutAfterCommit ? 1 : 0);
        vals.SetInt(11, "SaveRetData", t.SaveRetData ? 1 : 0);
        vals.SetInt(12, "BackData", t.BackData ? 1 : 0);
        vals.SetInt(13, "CanBatchDealWi", t.CanBatchDealWi ? 1 : 0);
        vals.SetText(14, "ShapeName", t.ShapeName);
        where.SetInt(0, "TId", t.TId);
        if (isNew)
        {
            vals.SetInt(15, "TId", t.TId);
            if (!m_oDba.InsertTable("ES_WfTask", vals))
                ThrowError(m_oDba.errDescription);
        }
        else if (!m_oDba.UpdateTable("ES_WfTask", vals, where))
            ThrowError(m_oDba.errDescription);
        t.TId_0 = t.TId;
    }

    /// <summary>
    /// Writes the routes of wf in place of its saved ones (ES_WfLink): each from and to the tasks that its
    /// FromTaskName and ToTaskName name, by their ids, as ReadLinks reads them back.
    /// </summary>
    private void SaveLinks(cWorkflow wf)
    {
        cESParams where = new cESParams();
        where.SetInt(0, "PId", wf.PId);
        if (!m_oDba.DeleteTable("ES_WfLink", where))
            ThrowError(m_oDba.errDescription);
        foreach (cWfLink l in wf.Links)
        {
            if (l.RouteId == 0)
                l.RouteId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdRouteId);
            l.PId = wf.PId;
            if (wf.Tasks.ContainsKey(l.FromTaskName))
                l.TId = wf.Tasks.Item(l.FromTaskName).TId;
            if (wf.Tasks.ContainsKey(l.ToTaskName))
                l.TTId = wf.Tasks.Item(l.ToTaskName).TId;
            cESParams vals = new cESParams();
            vals.SetInt(0, "PId", l.PId);
            vals.SetInt(1, "RouteId", l.RouteId);
            vals.SetInt(2, "TId", l.TId);
            vals.SetInt(3, "TtId", l.TTId);
            vals.SetText(4, "ShapeName", l.ShapeName);
            vals.SetInt(5, "HasExp", l.HasExp ? 1 : 0);
            vals.SetText(6, "ExpDesc", l.ExpDesc);
            vals.SetText(7, "ExpSpec", l.ExpSpec);
            vals.SetInt(8, "JointType", (int)l.JointType);
            vals.SetInt(9, "JointNum", l.JointNum);
            vals.SetInt(10, "JointNumType", (int)l.JointNumType);
            vals.SetText(11, "LinkDesc", l.LinkDesc);
            if (!m_oDba.InsertTable("ES_WfLink", vals))
                ThrowError(m_oDba.errDescription);
        }
    }

    /// <summary>Rewrites the conditions of the routes routeIds (ES_WfLink) after tables or fields were renamed.</summary>
    internal void RefreshLinkExp_(string routeIds, string tableNamePair, string fldNamePairs)
    {
        RefreshExp_("RouteId", routeIds, tableNamePair, fldNamePairs);
    }

    /// <summary>The same for the routes out of the tasks tIds, whose conditions decide where a commit goes.</summary>
    internal void RefreshCommitByCondExp_(string tIds, string tableNamePair, string fldNamePairs)
    {
        RefreshExp_("TId", tIds, tableNamePair, fldNamePairs);
    }

    private void RefreshExp_(string keyFld, string ids, string tableNamePair, string fldNamePairs)
    {
        CESExpresstion exp = new CESExpresstion();
        foreach (string id in ids.Split(','))
        {
            cESParams where = new cESParams();
            where.SetInt(0, keyFld, int.Parse(id));
            where.SetInt(1, "HasExp", 1);
            IESRecordset rs = m_oDba.SelectTable("ES_WfLink", "PId,RouteId,ExpDesc,ExpSpec", where, "RouteId");
            List<object[]> rows = new List<object[]>();
            while (rs != null && !rs.eof)
            {
                rows.Add(new object[] { rs.get_fieldsInt("PId"), rs.get_fieldsInt("RouteId"), rs.get_fieldsText("ExpDesc"), rs.get_fieldsText("ExpSpec") });
                rs.MoveNext();
            }
            foreach (object[] r in rows)
            {
                cESParams vals = new cESParams();
                vals.SetText(0, "ExpDesc", exp.ChangeExpWithNewDtDfNames(tableNamePair, fldNamePairs, (string)r[2]));
                vals.SetText(1, "ExpSpec", exp.ChangeExpWithNewDtDfNames(tableNamePair, fldNamePairs, (string)r[3]));
                cESParams key = new cESParams();
                key.SetInt(0, "PId", (int)r[0]);
                key.SetInt(1, "RouteId", (int)r[1]);
                if (!m_oDba.UpdateTable("ES_WfLink", vals, key))
                    ThrowError(m_oDba.errDescription);
            }
        }
    }

    /// <summary>
    /// The tasks of process pId and its routes (ES_WfLink).
    /// </summary>
    internal void GetTasksAndLinks(ref cWfTasks tasks, ref cWfLinks links, int pId)
    {
        cESParams where = new cESParams();
        where.SetInt(0, "PId", pId);
        tasks = ReadTasks(where);
        links = ReadLinks(where, tasks);
    }

    /// <summary>
    /// The routes leaving task tId and the tasks they lead to; an empty workflow when tId has no route.
    /// </summary>
    public cWorkflow getTaskNextWf(string rtId, int tId)
    {
        cWorkflow wf = new cWorkflow();
        cESParams where = new cESParams();
        where.SetInt(0, "TId", tId);
        cWfTasks tasks = GetTasksByTids(tId.ToString());
        foreach (cWfLink link in ReadLinks(where, tasks))
        {
            cWfTask next = GetOneTask(link.TTId);
            if (next == null)
                continue;
            link.ToTaskName = next.TName;
            if (!wf.Tasks.ContainsId(next.TId))
                wf.AddTask(next);
            wf.AddRoute(link);
        }
        ClearErr();
        return wf;
    }

    /// <summary>
    /// The ids of the tasks whose routes lead into task tId, as a comma list.
    /// </summary>
    internal void GetInTaskIds(int tId, ref string inIds)
    {
        cESParams where = new cESParams();
        where.SetInt(0, "TtId", tId);
        IESRecordset rs = m_oDba.SelectTable("ES_WfLink", "TId", where, "TId");
        while (rs != null && !rs.eof)
        {
            Pubfunc.f_appItemToList(rs.get_fieldsInt("TId").ToString(), ref inIds, ",");
            rs.MoveNext();
        }
    }

    /// <summary>
    /// The transfer task whose route leads into task tId (the entry point of a transfer); null when there is none.
    /// </summary>
    public cWfTask GetInTransTask(int tId)
    {
        string inIds = "";
        GetInTaskIds(tId, ref inIds);
        foreach (cWfTask t in GetTasksByTids(inIds))
        {
            if (t.TType == CESEnum_wfTaskType.transTask)
                return t;
        }
        return null;
    }

    /// <summary>
    /// The paths that reach the joint task tId from its branch point (the nearest earlier task with more than
    /// one route out), each as a comma list of task ids that ends with tId. False when there is none.
    /// </summary>
    public bool getPrevJointBranchTask(int tId, ref List<string> branchPaths)
    {
        CollectBranchPaths(tId, tId.ToString(), branchPaths);
        return branchPaths.Count > 0;
    }

    private void CollectBranchPaths(int tId, string path, List<string> branchPaths)
    {
        string inIds = "";
        GetInTaskIds(tId, ref inIds);
        foreach (string id in inIds.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
        {
            if (Pubfunc.f_itemExists(id, path, ","))
                continue;
            cESParams where = new cESParams();
            where.SetInt(0, "TId", int.Parse(id));
            IESRecordset rs = m_oDba.SelectTable("ES_WfLink", "TtId", where);
            if (rs != null && rs.rowCount > 1)
                branchPaths.Add(id + "," + path);
            else
                CollectBranchPaths(int.Parse(id), id + "," + path, branchPaths);
        }
    }

    /// <summary>
    /// The fields that task tId clears when its work item is sent back (ES_WftFld.ClearAtBack), as a comma list.
    /// </summary>
    internal string GetClearFldIds(int tId)
    {
        string ids = "";
        cWftFlds flds = new cWftFlds();
        InitWftFlds("", tId, ref flds);
        foreach (CESType_wftFld fld in flds)
        {
            if (fld.ClearAtBack)
                Pubfunc.f_appItemToList(fld.RtfId.ToString(), ref ids, ",");
        }
        return ids;
    }

    /// <summary>
    /// The fields whose data task tId deletes (ES_WftFld.DelData), as a comma list: restoring the data saved at
    /// the task leaves them out.
    /// </summary>
    internal string GetDelDataFldIds(int tId, string rtId)
    {
        string ids = "";
        cWftFlds flds = new cWftFlds();
        InitWftFlds(rtId, tId, ref flds);
        foreach (CESType_wftFld fld in flds)
        {
            if (fld.DelData)
                Pubfunc.f_appItemToList(fld.RtfId.ToString(), ref ids, ",");
        }
        return ids;
    }

    /// <summary>
    /// The fields whose values name the handlers of task tId (its by-field actor scopes in ES_WftAuthScope, whose
    /// ids stand in UserIds), merged into rtfIds.
    /// </summary>
    public bool GetActorFldIds(int tId, ref string rtfIds)
    {
        ClearErr();
        cESParams where = new cESParams();
        where.SetInt(0, "tId", tId);
        where.SetInt(1, "ScopeType", (int)CESEnum_wfScopeType.byField);
        IESRecordset rs = m_oDba.SelectTable("ES_WftAuthScope", "UserIds", where);
        while (rs != null && !rs.eof)
        {
            Pubfunc.f_mergeSet(rs.get_fieldsText("UserIds"), ref rtfIds, ',');
            rs.MoveNext();
        }
        return true;
    }

    /// <summary>
    /// The field settings of task tId (ES_WftFld), each with its table's and field's names, table id and virtual flag (ES_v_Rtfs).
    /// </summary>
    public void InitWftFlds(string rtId, int tId, ref cWftFlds flds)
    {
        if (flds == null)
            flds = new cWftFlds();
        cESParams where = new cESParams();
        where.SetInt(0, "TId", tId);
        IESRecordset rs = m_oDba.SelectTable("ES_WftFld", "RtfId,Editable,Hidden,ClearAtBack,DelData,AutoCommitData", where, "RtfId");
        while (rs != null && !rs.eof)
        {
            CESType_wftFld fld = new CESType_wftFld();
            fld.RtfId = rs.get_fieldsInt("RtfId");
            cESParams rtfWhere = new cESParams();
            rtfWhere.SetInt(0, "RtfId", fld.RtfId);
            IESRecordset rtf = m_oDba.SelectTable("ES_v_Rtfs", "DtName,FldName,RttId,IsVirtual", rtfWhere);
            if (rtf != null && !rtf.eof)
            {
                fld.DtName = rtf.get_fieldsText("DtName");
                fld.RtfName = rtf.get_fieldsText("FldName");
                fld.RttId = rtf.get_fieldsInt("RttId");
                fld.IsVirtual = rtf.get_fieldsInt("IsVirtual") != 0;
            }
            fld.Editable = rs.get_fieldsInt("Editable") != 0;
            fld.Hidden = rs.get_fieldsInt("Hidden") != 0;
            fld.ClearAtBack = rs.get_fieldsInt("ClearAtBack") != 0;
            fld.DelData = rs.get_fieldsInt("DelData") != 0;
            fld.AutoCommitData = rs.get_fieldsText("AutoCommitData");
            flds.Add(fld);
            rs.MoveNext();
        }
    }

    /// <summary>
    /// The field settings of task tId, as the work-item forms read them.
    /// </summary>
    public cWftFlds GetAllOfWft(int tId, string rtId)
    {
        cWftFlds flds = new cWftFlds();
        InitWftFlds(rtId, tId, ref flds);
        return flds;
    }

    /// <summary>
    /// Fills the field settings of a task.
    /// </summary>
    public void InitWftFlds(ref cWfTask task)
    {
        cWftFlds flds = task.Flds;
        flds.Clear();
        InitWftFlds(task.RtId, task.TId, ref flds);
    }

    /// <summary>
    /// The tasks of process pId as "TId:TName" entries joined by ";", e.g. "3:Approve;5:Review".
    /// </summary>
    public string GetAllTasks(int pId)
    {
        cESParams where = new cESParams();
        where.SetInt(0, "PId", pId);
        string result = "";
        foreach (cWfTask t in ReadTasks(where))
        {
            if (!t.IfDel)
                Pubfunc.f_appItemToList(t.TId + ":" + t.TName, ref result, ";");
        }
        return result;
    }

    /// <summary>
    /// The tasks of the workflow of rtId (those not deleted): each one's name, which the web API looks a completion task
    /// up in, and an "ACT:TId:TName" entry for each task a user deals (normal, start and countersign tasks), which the
    /// initial-data page offers; joined by ",". dealt gets the number of the workflow's work items that have been dealt.
    /// </summary>
    public string GetWfTasks(string rtId, ref int dealt)
    {
        ClearErr();
        cESParams where = new cESParams();
        where.SetText(0, "RtId", rtId);
        string result = "";
        foreach (cWfTask t in ReadTasks(where))
        {
            if (t.IfDel) continue;
            Pubfunc.f_appItemToList(t.TName, ref result, ",");
            if (t.TType == CESEnum_wfTaskType.normalTask || t.TType == CESEnum_wfTaskType.startTask || t.TType == CESEnum_wfTaskType.JointTask)
                Pubfunc.f_appItemToList("ACT:" + t.TId + ":" + t.TName, ref result, ",");
        }
        cESParams ps = new cESParams();
        ps.SetInt(0, "State", (int)CESEnum_wiState.wiState_Com);
        ps.SetText(1, "RtId", rtId);
        IESRecordset rs = m_oDba.ExecQuery("select count(*) from ES_WorkItem w, ES_WfTask t where w.TId = t.TId and w.State = ? and t.RtId = ?", ps);
        dealt = rs != null && !rs.eof ? Convert.ToInt32(rs.get_fields(0)) : 0;
        return result;
    }

    /// <summary>
    /// The processes other than pId (every one with 0) as "PId:PName" entries joined by ";", e.g. "2:Leave;4:Expense".
    /// </summary>
    public string GetAllWfs(int pId)
    {
        ClearErr();
        IESRecordset rs = m_oDba.SelectTable("ES_WorkFlow", "PId,PName", new cESParams(), "PId");
        string result = "";
        while (rs != null && !rs.eof)
        {
            if (rs.get_fieldsInt("PId") != pId)
                Pubfunc.f_appItemToList(rs.get_fieldsInt("PId") + ":" + rs.get_fieldsText("PName"), ref result, ";");
            rs.MoveNext();
        }
        return result;
    }

    /// <summary>
    /// The tasks of the workflow of rtId that a user handles (normal, start and countersign tasks; those marked deleted
    /// left out), for a rule to be bound to.
    /// </summary>
    public cWfTasks GetWftsUserCanOperator(string rtId)
    {
        ClearErr();
        cESParams where = new cESParams();
        where.SetText(0, "RtId", rtId);
        cWfTasks tasks = new cWfTasks();
        foreach (cWfTask t in ReadTasks(where))
        {
            if (!t.IfDel && (t.TType == CESEnum_wfTaskType.normalTask || t.TType == CESEnum_wfTaskType.startTask || t.TType == CESEnum_wfTaskType.JointTask))
                tasks.Add(t);
        }
        return tasks;
    }

    /// <summary>
    /// Builds template rtId's workflow from a workflow's XML (the workFlow element cWorkflow.ToXml writes, alone or inside
    /// a wrapper, as a template's save-as and import hand it on) and saves it: the process, its tasks (loaded against
    /// the template's tables, the roles, departments and rules; with convert, the tasks' transfer sources are read as
    /// ids), its routes and its diagram. A workflow the template has already is loaded over.
    /// </summary>
    public bool FromSXml(string xml, string rtId, bool convert)
    {
        ClearErr();
        try
        {
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            doc.LoadXml(xml);
            System.Xml.XmlElement el = doc.DocumentElement;
            if (el.Name != "workFlow")
                el = (System.Xml.XmlElement)el.SelectSingleNode(".//workFlow");
            if (el == null)
                throw new Exception("Error in cWorkflowRepo.FromSXml: no workFlow element");

            cWorkflow wf = GetOne(rtId) ?? new cWorkflow();
            ClearErr();
            wf.RtId = rtId;
            wf.PName = Pubfunc.getNodeAttr(el, "pName", "");
            wf.PDesc = Pubfunc.getNodeAttr(el, "pDesc", "");
            wf.ShowAll = Pubfunc.getNodeAttr(el, "showAll", 0) != 0;
            wf.Enable = Pubfunc.getNodeAttr(el, "enable", 0) != 0;

            ESRtTableRepo tabRepo = new ESRtTableRepo();
            tabRepo.JoinTrans(this);
            ESRtTables rts = tabRepo.GetAll(rtId);
            if (rts == null) throw new Exception(tabRepo.ErrDescription);
            ESFramework.Core.ESRoleRepo roleRepo = new ESFramework.Core.ESRoleRepo();
            roleRepo.JoinTrans(this);
            ESDeptRepo deptRepo = new ESDeptRepo();
            deptRepo.JoinTrans(this);
            cRules rules = GetAllRules(rtId, true);
            if (rules == null) throw new Exception(ErrDescription);

            System.Xml.XmlElement tasks = (System.Xml.XmlElement)el.SelectSingleNode("Tasks");
            if (tasks != null)
                wf.Tasks.TasksLoad(tasks, rtId, roleRepo.GetList(false, "", false, true), deptRepo.GetList(-1, ""), rts, rules, convert);
            System.Xml.XmlElement links = (System.Xml.XmlElement)el.SelectSingleNode("Links");
            if (links != null)
                wf.Links.FromXml(links);
            System.Xml.XmlNode graphic = el.SelectSingleNode("graphic");
            if (graphic != null)
                wf.Graphic = graphic.OuterXml;
            return Save(ref wf);
        }
        catch (Exception e)
        {
            SetErr(e.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// The rules of template rtId (disabled ones too when containDisabled), that a workflow task can run.
    /// </summary>
    public cRules GetAllRules(string rtId, bool containDisabled)
    {
        ClearErr();
        cRuleBaseRepo repo = new cRuleBaseRepo();
        repo.JoinTrans(this);
        CESType_FilterRule filter = new CESType_FilterRule();
        filter.rtIds = rtId;
        filter.ContainDisabled = containDisabled;
        cRules rules = repo.GetAll(filter);
        if (rules == null)
            SetErr(repo.ErrDescription, CESEnum_ErrType.Customed);
        return rules;
    }

    /// <summary>
    /// The enabled rules of template rtId as a task's rule list (the workflow task dialog's read and write grids): type,
    /// id, name and options, joined by "+" as the dialog shows them; null when the rules can't be read.
    /// </summary>
    public cWftRules GetAllRules(string rtId)
    {
        cRules rules = GetAllRules(rtId, false);
        if (rules == null)
            return null;
        cWftRules list = new cWftRules();
        foreach (cRuleBase r in rules)
            list.Add(new CESType_wftRule { RuleType = r.RuleType, RuleId = r.RuleId, RuleName = r.RuleName, RuleOp = (r.Op ?? "").Replace(",", "+") });
        return list;
    }

    /// <summary>
    /// The fields of template rtId as data-transfer targets, one a field (its table's name, its id and name), as the
    /// transfer and joint task dialogs list them; null when the tables can't be read.
    /// </summary>
    public cWftDataTrans GetDtFlds(string rtId)
    {
        ClearErr();
        ESRtTableRepo repo = new ESRtTableRepo();
        repo.JoinTrans(this);
        ESRtTables tabs = repo.GetAll(rtId);
        if (tabs == null)
        {
            SetErr(repo.ErrDescription, CESEnum_ErrType.Customed);
            return null;
        }
        cWftDataTrans flds = new cWftDataTrans();
        foreach (ESRtTable t in tabs)
            foreach (ESRtField f in t.Fields)
                flds.Add(new CESType_wftDataTran { DtName = t.Name, RtfIdTo = f.Id, RtfNameTo = f.Name });
        return flds;
    }

    /// <summary>
    /// Whether the task drawn as shapeName in wf has the co-manner flag (byFlag) or else the task type tType; false when
    /// there is no such task.
    /// </summary>
    public bool CheckTaskBy(cWorkflow wf, string shapeName, bool byFlag, CESEnum_wftaskCoManner flag, CESEnum_wfTaskType tType = CESEnum_wfTaskType.unknown)
    {
        cWfTask t = wf.FindTask(shapeName);
        if (t == null)
            return false;
        return byFlag ? t.Flag == flag : t.TType == tType;
    }

    /// <summary>
    /// Whether work items of task tId exist (running or done); reason lists their cases.
    /// </summary>
    public bool CheckDoExist(int tId, ref string reason)
    {
        cESParams where = new cESParams();
        where.SetInt(0, "TId", tId);
        IESRecordset rs = m_oDba.SelectTable("ES_WorkItem", "distinct RcId", where, "RcId");
        while (rs != null && !rs.eof)
        {
            Pubfunc.f_appItemToList(rs.get_fieldsText("RcId"), ref reason, ",");
            rs.MoveNext();
        }
        return rs != null && rs.rowCount > 0;
    }

    /// <summary>
    /// 启用或停用模板的工作流
    /// </summary>
    public bool WfEnable(string rtId, bool enable)
    {
        ClearErr();
        cESParams set = new cESParams();
        set.SetInt(0, "Enable", enable ? 1 : 0);
        cESParams where = new cESParams();
        where.SetText(0, "RtId", rtId);
        if (!m_oDba.UpdateTable("ES_WorkFlow", set, where))
        {
            SetErr("Error in cWorkflowRepo.WfEnable: " + m_oDba.errDescription, CESEnum_ErrType.Customed);
            return false;
        }
        return true;
    }

    /// <summary>
    /// The task of the case's most recently completed work item; null when none is completed.
    /// </summary>
    public cWfTask GetLastCompleteTask(string rcId)
    {
        cESParams where = new cESParams();
        where.SetText(0, "RcId", rcId);
        where.SetInt(1, "State", (int)CESEnum_wiState.wiState_Com);
        IESRecordset rs = m_oDba.SelectTable("ES_WorkItem", "TId", where, "ComDate desc", null, null, 1);
        if (rs == null || rs.eof)
            return null;
        return GetOneTask(rs.get_fieldsInt("TId"));
    }

    private cWfLinks ReadLinks(cESParams where, cWfTasks tasks)
    {
        cWfLinks links = new cWfLinks();
        IESRecordset rs = m_oDba.SelectTable("ES_WfLink", "PId,RouteId,TId,TtId,ShapeName,HasExp,ExpDesc,ExpSpec,JointType,JointNum,JointNumType,LinkDesc", where, "RouteId");
        while (rs != null && !rs.eof)
        {
            cWfLink link = new cWfLink();
            link.PId = rs.get_fieldsInt("PId");
            link.RouteId = rs.get_fieldsInt("RouteId");
            link.RouteId_0 = link.RouteId;
            link.TId = rs.get_fieldsInt("TId");
            link.TTId = rs.get_fieldsInt("TtId");
            link.ShapeName = rs.get_fieldsText("ShapeName");
            link.HasExp = rs.get_fieldsInt("HasExp") != 0;
            link.ExpDesc = rs.get_fieldsText("ExpDesc");
            link.ExpSpec = rs.get_fieldsText("ExpSpec");
            link.JointType = (CESEnum_wfJointType)rs.get_fieldsInt("JointType");
            link.JointNum = rs.get_fieldsInt("JointNum");
            link.JointNumType = (CESEnum_wfJointNumType)rs.get_fieldsInt("JointNumType");
            link.LinkDesc = rs.get_fieldsText("LinkDesc");
            link.Exist = true;
            if (tasks.ContainsId(link.TId))
                link.FromTaskName = tasks.ItemById(link.TId).TName;
            if (tasks.ContainsId(link.TTId))
                link.ToTaskName = tasks.ItemById(link.TTId).TName;
            links.Add(link);
            rs.MoveNext();
        }
        return links;
    }

    private cWorkflow ReadWorkflow(cESParams where, bool withDeleted)
    {
        ClearErr();
        IESRecordset rs = m_oDba.SelectTable("ES_WorkFlow", "PId,RtId,PName,PDesc,Enable,ShowSelf,Graphic", where);
        if (rs == null || rs.rowCount == 0)
        {
            SetErr("Error in cWorkflowRepo.GetOne: no workflow", CESEnum_ErrType.Customed);
            return null;
        }
        cWorkflow wf = new cWorkflow();
        wf.PId = rs.get_fieldsInt("PId");
        wf.RtId = rs.get_fieldsText("RtId");
        wf.PName = rs.get_fieldsText("PName");
        wf.PDesc = rs.get_fieldsText("PDesc");
        wf.Enable = rs.get_fieldsInt("Enable") != 0;
        wf.ShowSelf = rs.get_fieldsInt("ShowSelf") != 0;
        wf.Graphic = rs.get_fieldsText("Graphic");
        cESParams byPId = new cESParams();
        byPId.SetInt(0, "PId", wf.PId);
        foreach (cWfTask t in ReadTasks(byPId))
        {
            if (withDeleted || !t.IfDel)
                wf.AddTask(t);
        }
        foreach (cWfLink l in ReadLinks(byPId, wf.Tasks))
            wf.AddRoute(l);
        wf.RefreshByDB_();
        return wf;
    }

    private cWfTasks ReadTasks(cESParams where)
    {
        cWfTasks tasks = new cWfTasks();
        IESRecordset rs = m_oDba.SelectTable("ES_WfTask", TaskFields, where, "TId");
        while (rs != null && !rs.eof)
        {
            cWfTask t = new cWfTask();
            t.TType = (CESEnum_wfTaskType)rs.get_fieldsInt("TType");
            t.TId = rs.get_fieldsInt("TId");
            t.TId_0 = t.TId;
            t.RtId = rs.get_fieldsText("RtId");
            t.PId = rs.get_fieldsInt("PId");
            t.TName = rs.get_fieldsText("TName");
            t.TDesc = rs.get_fieldsText("TDesc");
            t.Flag = (CESEnum_wftaskCoManner)rs.get_fieldsInt("Flag");
            t.IfReadOnly = rs.get_fieldsInt("IfReadOnly") != 0;
            t.ReturnType = (CESEnum_wfTaskReturnType)rs.get_fieldsInt("CanReturn");
            t.SavePrompt = rs.get_fieldsText("SavePrompt");
            t.IfDel = rs.get_fieldsInt("DelFlag") != 0;
            t.LogoutAfterCommit = rs.get_fieldsInt("LogoutAfterCommit") != 0;
            t.SaveRetData = rs.get_fieldsInt("SaveRetData") != 0;
            t.BackData = rs.get_fieldsInt("BackData") != 0;
            t.CanBatchDealWi = rs.get_fieldsInt("CanBatchDealWi") != 0;
            t.ShapeName = rs.get_fieldsText("ShapeName");
            t.Exist = true;
            tasks.Add(t);
            rs.MoveNext();
        }
        return tasks;
    }
}
