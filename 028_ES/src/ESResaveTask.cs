/*
 * Defines resave auto tasks, each a list of steps naming a form (RtId) with an optional condition,
 * and a repository that stores them in the task main table plus the ES_ResaveStep sub-table. On
 * save, each conditional step's expression is compiled into CondSpec by BuildCondSpec, and the
 * rule relations are pooled per form. After the task is written, those relations are recorded
 * through dataRef in the same transaction, which is why every Connect and JoinTrans also joins
 * dataRef to the repository's accessor. GetResaveRcIds turns a task's steps into a comma-joined
 * list of case ids by running each step's condition as SQL. DeleteByRtId and RefreshSpec let
 * callers prune or recompile steps when a form or its rule names change.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Text;

/// <summary>
/// One resave step: RtId is the form, CondExp is the condition text, and CondSpec is the compiled
/// form that BuildCondSpec produces from CondExp. Save clears both strings when HasCond is false.
/// </summary>
public class CESType_ResaveStep
{
    public int StepNo;
    internal int TaskId;
    public string RtId = "";
    /// <summary>The form re-saved (RtId).</summary>
    public string TableId { get { return RtId; } set { RtId = value; } }
    public bool HasCond;
    public string CondExp = "";
    public string CondSpec = "";

    public CESType_ResaveStep() { }
}

/// <summary>
/// 重新儲存任務
/// </summary>
public class ESResaveTask : ESAutoTask
{
    private List<CESType_ResaveStep> steps = new List<CESType_ResaveStep>();

    public List<CESType_ResaveStep> Steps
    {
        get { return this.steps; }
    }

    public int StepCount
    {
        get { return (this.steps.Count); }
    }

    public CESType_ResaveStep Step(int i)
    {
        if (this.steps.Count > i)
        {
            return (this.steps[i]);
        }
        return null;
    }

    public ESResaveTask()
    {
        this.TaskType = CESEnum_AutoTaskType.Resave;
    }

}

public class ESResaveTasks : BOList<ESResaveTask>
{
    public ESResaveTasks() { }
}

public class ESResaveTaskRepo : ESAutoTaskRepo
{
    /// <summary>
    /// Records which rule tables and fields each task's conditions refer to. It must share the
    /// repository's accessor so that its writes fall inside the repository's transactions.
    /// </summary>
    private ESDataRef dataRef = new ESDataRef();

    #region Repo interface

    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);
        this.dataRef.JoinTrans(this.m_oDba);
    }

    public new void Connect(IDBAccessor dba)
    {
        base.Connect(dba);
        this.dataRef.JoinTrans(this.m_oDba);
    }

    public new void ConnectLocal(string key = "", string fileName = "")
    {
        base.ConnectLocal(key, fileName);
        this.dataRef.JoinTrans(this.m_oDba);
    }

    public new void JoinTrans(IDBAccessor dba)
    {
        base.JoinTrans(dba);
        this.dataRef.JoinTrans(this.m_oDba);
    }

    /// <summary>
    /// This overload joins dataRef to the operator passed in, while the other overloads join it to
    /// m_oDba.
    /// </summary>
    public new void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        this.dataRef.JoinTrans(x);
    }

    #endregion

    #region list

    /// <summary>
    /// Adds the step sub-table, keyed by TaskId and StepNo with a cascade-delete foreign key on
    /// TaskId. HasCond is stored as an integer, and the two condition strings hold up to 1500
    /// characters each.
    /// </summary>
    protected override void Init_()
    {
        base.Init_();

        // steps
        this.AddSubTable("ES_ResaveStep", "", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "TaskId,StepNo");
        this.AddFldInSub("ES_ResaveStep", "TaskId", ESDataTypes.eInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_ResaveStep", "StepNo", ESDataTypes.eInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_ResaveStep", "RtId", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        this.AddFldInSub("ES_ResaveStep", "HasCond", ESDataTypes.eInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_ResaveStep", "CondExp", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_ResaveStep", "CondSpec", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        this.AddFk("ES_ResaveStep", "TaskId", "TaskId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
    }

    protected override void GetBO_()
    {
        base.GetBO_();
    }

    protected override void SetBO_()
    {
        base.SetBO_();
    }

    /// <summary>
    /// Fills a task from main row aRowIndex and attaches, in sub-table order, each loaded step row
    /// whose TaskId matches the task's Id.
    /// </summary>
    private ESResaveTask ReadTask(int aRowIndex = 0)
    {
        ESResaveTask task = new ESResaveTask();
        ESAutoTask aTask = task;
        this._GetBO0(ref aTask, aRowIndex);

        BOTable subTable = null;
        subTable = this.SubTable("ES_ResaveStep");

        CESType_ResaveStep step = null;

        for (int i = 0; i < subTable.RecordNum; i++)
        {
            if (task.Id == subTable.GetFldValue<int>("TaskId", i))
            {
                step = this.ReadStep(i);
                task.Steps.Add(step);
            }
        }
        return (task);
    }

    private CESType_ResaveStep ReadStep(int aRowIndex)
    {
        BOTable subTable = this.SubTable("ES_ResaveStep");
        CESType_ResaveStep step = null;

        step = new CESType_ResaveStep();

        step.TaskId = subTable.GetFldValue<int>("TaskId", aRowIndex);
        step.StepNo = subTable.GetFldValue<int>("StepNo", aRowIndex);
        step.RtId = subTable.GetFldValue<string>("RtId", aRowIndex);
        // Any nonzero stored value reads as true, matching the 1/0 written by WriteTask.
        step.HasCond = subTable.GetFldValue<int>("HasCond", aRowIndex) != 0;
        step.CondExp = subTable.GetFldValue<string>("CondExp", aRowIndex);
        step.CondSpec = subTable.GetFldValue<string>("CondSpec", aRowIndex);

        return (step);
    }

    /// <summary>
    /// Must run before Add or Update. StepNo is renumbered from list position, so steps held as 2
    /// and 5 are written as 1 and 2.
    /// </summary>
    private void WriteTask(ref ESResaveTask task)
    {
        this.ClearValues();

        ESAutoTask aTask = task;
        this._SetBO0(ref aTask);

        BOTable subTable = this.SubTable("ES_ResaveStep");
        CESType_ResaveStep step = null;

        for (int i = 0; i < task.Steps.Count; i++)
        {
            step = task.Steps[i];

            // regular
            subTable.SetFldValue("TaskId", task.Id, task.Id_0, i);
            subTable.SetFldValue("StepNo", i + 1, i);

            subTable.SetFldValue("RtId", step.RtId, i);
            subTable.SetFldValue("HasCond", step.HasCond ? 1 : 0, i);
            subTable.SetFldValue("CondExp", step.CondExp, i);
            subTable.SetFldValue("CondSpec", step.CondSpec, i);
        }
    }

    public ESResaveTask GetOne(int taskId)
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("TaskId", taskId, "=");

        if (this.GetOne(false, "", "", true) == false)
        {
            return (null);
        }
        ESResaveTask task = this.ReadTask(0);
        return (task);
    }

    public ESResaveTask GetOne(string taskname)
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("TaskName", taskname, "=");

        if (this.GetOne(false, "", "", true) == false)
        {
            return (null);
        }
        ESResaveTask task = this.ReadTask(0);
        return (task);
    }

    /// <summary>
    /// Deletes the queue entry, the task and its rule-reference records in one transaction. An
    /// exception records 86704.
    /// </summary>
    public bool Delete(int id)
    {
        bool checkAuth = false;

        try
        {
            this.ClearFilter();
            this.BeginTrans(ref checkAuth);

            this._RemoveQueue(id);

            this.MainTable.SetFilter("TaskId", id, "=");
            if (this.Delete(true, true, true) == false)
            {
                return (false);
            }

            // 刪除規則關聯性 - 任務被依附
            this.dataRef.JoinTrans(this.m_oDba);
            // Called with empty form and relation lists for this task id, after dataRef is
            // re-joined to the current accessor.
            this.dataRef.SetDataRef(Enum_DataRef_RefType.eRefInResaveTask, "", "", "", "", "", id.ToString());

            // action log
            this.LogAction(86702, this.GetErrMsg(86703, id.ToString()), CESEnum_AppNo.AdminConsole, CESEnum_LogType.UserOperation);

            // commit
            return (this.CommitTrans(ref checkAuth));
        }
        catch (Exception x)
        {
            this.SetErr(86704, (CESEnum_ErrType)(-1), x.Message);
            return (false);
        }
        finally
        {
            this.EndTrans(checkAuth);
        }
    }

    /// <summary>
    /// 刪除指定回存畫面的全部任務與任務步驟
    /// </summary>
    /// <param name="rtId">回存畫面代碼</param>
    /// <returns></returns>
    internal bool DeleteByRtId(string rtId)
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("TaskType", 11, "=");

        BOTable subTable = this.SubTable("ES_ResaveStep");
        subTable.SetFilter("RtId", rtId, "=");

        if (this.GetList(false, false) == false)
        {
            return (false);
        }

        if (this.MainTable.RecordNum == 0)
        {
            return (true);
        }

        ESResaveTask task = null;
        ESResaveTasks tasks = new ESResaveTasks();
        string idList = "";

        // collect taskids
        for (int i = 0; i < this.MainTable.RecordNum; i++)
        {
            task = this.ReadTask(i);
            tasks.Add(task.Name, task, task.Id);
        }

        // delete all related steps and their parent tasks
        bool checkAuth = false;

        try
        {
            this.BeginTrans(ref checkAuth);

            for (int i = 0; i < tasks.Count; i++)
            {
                // GetOne clears filters, so this reload returns all of the task's steps, not just
                // the filtered ones.
                task = this.GetOne(tasks.Item(i).Id);
                if (task == null)
                {
                    return (false);
                }

                // 如果任務裡只剩當前RTID的步驟就刪除整個任務
                if (task.Steps.Count == 1)
                {
                    if (this.Delete(task.Id) == false)
                    {
                        return (false);
                    }
                }
                else
                {
                    // 一般定義，就只刪除步驟
                    Pubfunc.f_appItemToList(task.Id.ToString(), ref idList, ",");
                }
            }

            // 其他任務的步驟裡可能有牽連，所以用 id 做範圍刪除
            if (idList != "")
            {
                // The loop's GetOne calls reset the filters, so the RtId filter is set again
                // before the ranged delete.
                subTable.ClearFilter();
                subTable.SetFilter("RtId", rtId, "=");
                subTable.SetFilterIn("TaskId", idList, false);

                if (subTable.Delete(true, 0, -1) == false)
                {
                    this.ThrowError(subTable.ErrInfo);
                }
            }

            return (this.CommitTrans(ref checkAuth));
        }
        catch (ESCustomedException x)
        {
            this.SetErr(x);
            return (false);
        }
        catch (Exception x)
        {
            this.SetErr(86704, (CESEnum_ErrType)(-1), x.Message);
            return (false);
        }
        finally
        {
            this.EndTrans(checkAuth);
        }
    }

    /// <summary>
    /// Compiles every conditional step before the transaction opens, so a bad condition fails
    /// before any write. Relations are pooled per RtId, so two steps on the same form share one
    /// relation set. After Add or Update and queueing, the second loop writes each pooled set
    /// through dataRef. A failed write throws and ends in error 86709.
    /// </summary>
    public bool Save(ref ESResaveTask x)
    {
        bool checkAuth = false;

        try
        {
            // 計算規則影響表清單
            ESType_RuleRelation rela = null; // 儲存每個RT的
            Dictionary<string, ESType_RuleRelation> rt2rela = new Dictionary<string, ESType_RuleRelation>();
            CESType_ResaveStep step = null;
            for (int i = 0; i < x.Steps.Count; i++)
            {
                step = x.Steps[i];

                if (step.HasCond)
                {
                    if (rt2rela.ContainsKey(step.RtId))
                    {
                        rela = rt2rela[step.RtId];
                    }
                    else
                    {
                        rela = new ESType_RuleRelation();
                        rt2rela.Add(step.RtId, rela);
                    }
                    this.BuildCondSpec(ref step, ref rela);
                }
                else
                {
                    step.CondExp = "";
                    step.CondSpec = "";
                }
            }

            // 是否是新增庫檔
            bool isNew = !x.ExistsInDB;

            this.WriteTask(ref x);

            bool rtn = false;

            this.BeginTrans(ref checkAuth);

            if (isNew)
            {
                rtn = this.Add(true, "", true);
            }
            else
            {
                rtn = this.Update(true);
            }

            if (rtn == false)
            {
                return (false);
            }

            this._InitQueue(x);

            // 儲存每個報表的條件組合
            for (int i = 0; i < x.Steps.Count; i++)
            {
                step = x.Steps[i];
                if (!step.HasCond)
                {
                    continue;
                }

                if (rt2rela.ContainsKey(step.RtId))
                {
                    rela = rt2rela[step.RtId];
                }
                else
                {
                    continue;
                }

                // Forms with several conditional steps get the same pooled relation written once
                // per step.
                if (!this.dataRef.SetDataRef(Enum_DataRef_RefType.eRefInResaveTask, step.RtId, rela.RelaRtts, rela.RelaRtfs, rela.RelaDataTables, rela.RelaDataFields, x.Id.ToString()))
                {
                    this.ThrowError(this.dataRef.ErrInfo);
                }
            }

            // action log
            this.LogAction(isNew ? 86705 : 86706, this.GetErrMsg(isNew ? 86707 : 86708, x.Name), (CESEnum_AppNo)this.st.loginInfo.appNo, CESEnum_LogType.UserOperation);

            // commit
            return (this.CommitTrans(ref checkAuth));
        }
        catch (Exception x_1)
        {
            this.SetErr(86709, (CESEnum_ErrType)(-1), x_1.Message);
            return (false);
        }
        finally
        {
            this.EndTrans(checkAuth);
        }
    }

    /// <summary>
    /// Compiles CondExp into spec XML and throws with the compiler's error info when the result is
    /// empty. When a replacement table or field name is given, the expression text is rewritten
    /// with it. The compiler's four relation sets are then merged into rela, so repeated calls with
    /// the same rela accumulate.
    /// </summary>
    private void BuildCondSpec(ref CESType_ResaveStep step, ref ESType_RuleRelation rela, string otherTableName = "", string otherFldName = "")
    {
        if (step.HasCond == false)
        {
            step.CondSpec = "";
            step.CondSpec = "";
            return;
        }

        // 壓縮條件
        cRuleSelectRcId arc = new cRuleSelectRcId();
        arc.RtId = step.RtId;
        arc.FilterCond = step.CondExp;
        string realSpec = arc.GetSpecXml(this.m_oConnState, otherTableName, otherFldName);
        if (string.IsNullOrEmpty(realSpec))
        {
            this.ThrowError(arc.ErrInfo);
        }
        step.CondSpec = realSpec;

        // 重新顯示表字
        if (!string.IsNullOrEmpty(otherTableName) || !string.IsNullOrEmpty(otherFldName))
        {
            step.CondExp = RulePubFunc.ReplaceNameInExpr(step.CondExp, otherTableName, otherFldName);
        }

        // 收集規則關聯性
        Pubfunc.f_mergeSet(arc.Rela.RelaDataTables, ref rela.RelaDataTables);
        Pubfunc.f_mergeSet(arc.Rela.RelaDataFields, ref rela.RelaDataFields);
        Pubfunc.f_mergeSet(arc.Rela.RelaRtts, ref rela.RelaRtts);
        Pubfunc.f_mergeSet(arc.Rela.RelaRtfs, ref rela.RelaRtfs);
    }

    /// <summary>
    /// 設計端調整規則資訊時，重新展開回存條件內的表字
    /// </summary>
    /// <param name="rtns">報表代碼集</param>
    /// <param name="tids">任務代碼集</param>
    /// <param name="tbname">需要更動為新顯示的資料集名稱</param>
    /// <param name="fldname">需要更動為新顯示的欄位名稱</param>
    /// <returns></returns>
    internal bool RefreshSpec(string rtns, string tids, string tbname = "", string fldname = "")
    {
        bool checkAuth = false;

        try
        {
            // 讀取規則有維護
            this.SubTable("ES_ResaveStep").SetFilter("HasCond", 1, "=");
            string[] xs = rtns.Split(',');
            string[] xs_tid = tids.Split(',');
            for (int i = 0; i < xs.Length; i++)
            {
                this.SubTable("ES_ResaveStep").SetFilter("RtId", xs[i], "=");
                this.SubTable("ES_ResaveStep").SetFilter("TaskId", int.Parse(xs_tid[i]), "=");

                this.GetSubTableByFilter(this.SubTable("ES_ResaveStep").TableName, true, false);
            }

            if (this.SubTable("ES_ResaveStep").RecordNum == 0)
            {
                return (true);
            }

            // start
            this.BeginTrans(ref checkAuth);

            CESType_ResaveStep step = null;
            ESType_RuleRelation rela = null;
            for (int i = 0; i < this.SubTable("ES_ResaveStep").RecordNum; i++)
            {
                step = this.ReadStep(i);
                rela = new ESType_RuleRelation();

                // 用新的顯示名稱取代掉舊的重複顯示名稱
                this.BuildCondSpec(ref step, ref rela, tbname, fldname);

                // save
                this.SubTable("ES_ResaveStep").SetFldValue("CondExp", step.CondExp, i);
                this.SubTable("ES_ResaveStep").SetFldValue("CondSpec", step.CondSpec, i);
            }

            this.SubTable("ES_ResaveStep").Update2DB(-1, "", "CondExp,CondSpec");

            // commit
            return (this.CommitTrans(ref checkAuth));
        }
        catch (Exception x)
        {
            this.SetErr("Error in ESResaveTaskRepo.RefreshSpec_: " + x.Message, CESEnum_ErrType.Customed, "");
            return (false);
        }
        finally
        {
            this.EndTrans(checkAuth);
        }
    }

    /// <summary>
    /// Appends each step's case ids to rcIds in step order; if step A yields "1,2" and step B
    /// yields "7", the result is "1,2,7". Steps without a condition pass an empty condition and so
    /// select every case of the form. Returns false when the task is missing, and true with task
    /// null when it has no steps. Nothing here runs in a transaction.
    /// </summary>
    public bool GetResaveRcIds(int id, ref ESResaveTask task, ref string rcIds)
    {
        this.ClearErr();
        rcIds = "";

        task = null;

        // 讀取計畫
        ESResaveTask rta = this.GetOne(id);
        if (rta == null)
        {
            return (false);
        }

        // 若無個體就視為已經被刪除
        if (rta.Steps.Count == 0)
        {
            return (true);
        }

        task = rta;

        try
        {
            foreach (CESType_ResaveStep step in rta.Steps)
            {
                Pubfunc.f_appItemToList(this.GetRcIds(step.RtId, step.HasCond ? step.CondSpec : "", rta.Name), ref rcIds, ",");
            }

            return (true);
        }
        catch (Exception x)
        {
            this.SetErr("Error in ESResaveTaskRepo.Execute: " + x.Message, CESEnum_ErrType.Customed, "");
            return (false);
        }
    }

    /// <summary>
    /// Removes the old queue entry, then queues the next run after the last processed time. If that
    /// time has already passed, the next slot is counted from now instead.
    /// </summary>
    public bool RefreshSche(ESResaveTask plan)
    {
        try
        {
            this._RemoveQueue(plan.Id);
            DateTime lastTime = this.GetLastPTime(plan.Id);

            DateTime nextTime = plan.Schedule.GetNextTime(lastTime);
            // add - 予約時間非常接近或小於現在，則不再准時列入本次，改為下一次
            if (nextTime < DateTime.Now)
            {
                nextTime = plan.Schedule.GetNextTime(DateTime.Now);
            }
            return (this.NewSche(plan.Id, nextTime));
        }
        catch (Exception e)
        {
            this.SetErr(e);
            return (false);
        }
    }

    /// <summary>
    /// With a condition, the rule agent turns the spec into SQL with parameters, and MakeSql
    /// inlines them for the connection's DBMS. The rtId clause is then appended and the query
    /// wrapped so that ExcelServerRcId is read as rcId. Without a condition, every case row for the
    /// form is selected. Returns an empty string when no rows come back.
    /// </summary>
    private string GetRcIds(string rtName, string cond, string taskName)
    {
        cRuleAgent itfl = new cRuleAgent();
        itfl.Connect(this.m_oConnState);
        itfl.InitForApp(rtName, 0, "");

        string strcond = "";
        cESParams cps = new cESParams();
        if (!string.IsNullOrEmpty(cond))
        {
            itfl.PrepareSql(cond, ref strcond, ref cps);

            strcond = SqlHelper.MakeSql(strcond, cps, this.m_oConnState.dbmsType);
        }

        // Single quotes are doubled so the form id fits inside the quoted SQL literals below.
        string safeRtName = (rtName ?? "").Replace("'", "''");

        // 壓縮條件
        string exceRcId = "";
        if (string.IsNullOrEmpty(strcond))
        {
            exceRcId = "select rcId from ES_RepCase where rtId='" + safeRtName + "'";
        }
        else
        {
            strcond += " and t_sysVar_Case.rtId='" + safeRtName + "'";
            exceRcId = string.Format("select a.ExcelServerRcId as rcId from ({0}) a", strcond);
        }

        IESRecordset rs = null;
        rs = this.m_oDba.ExecQuery(exceRcId);
        if (rs.eof)
        {
            return "";
        }

        StringBuilder sb = new StringBuilder();
        while (!rs.eof)
        {
            sb.Append(rs.get_fieldsText("rcId")).Append(",");
            rs.MoveNext();
        }
        rs.Dispose();

        // Every id is followed by a comma, so the last character is dropped: rows 4 and 9 build
        // "4,9," and return "4,9".
        return sb.Length > 0 ? sb.ToString(0, sb.Length - 1) : "";
    }

    /// <summary>
    /// Loads Id, Name and TaskType into main row 0 for the table's unique check. msg changes only
    /// on failure.
    /// </summary>
    public bool CheckUnique(ESResaveTask x, ref string msg)
    {
        // 設定欄位值
        this.ClearValues();

        this.MainTable.SetFldValue("TaskId", x.Id, x.Id_0);
        this.MainTable.SetFldValue("TaskName", x.Name, x.Name_0);
        this.MainTable.SetFldValue("TaskType", (int)x.TaskType, (int)x.TaskType);

        // 做驗證
        bool ok = this.MainTable.CheckUnique(0);

        // log
        if (ok == false)
        {
            msg = this.MainTable.ErrDescription;
        }

        // ret
        return (ok);
    }

    /// <summary>
    /// Lists tasks whose TaskType equals 11. Returns null if the query fails and an empty
    /// collection if none match.
    /// </summary>
    public ESResaveTasks GetAll()
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("TaskType", 11, "=");

        if (this.GetList(true, false) == false)
        {
            return (null);
        }

        ESResaveTask task = null;
        ESResaveTasks result = new ESResaveTasks();

        for (int i = 0; i < this.MainTable.RecordNum; i++)
        {
            task = this.ReadTask(i);
            result.Add(task.Name, task, task.Id);
        }
        return (result);
    }

    /// <summary>
    /// Finds the first Resave task whose name starts with "tmp_dgn_resavetask_" + rtId + "(", then
    /// reloads it by TaskId so that its steps come along. Any failure is recorded and returns null.
    /// </summary>
    public ESResaveTask GetOneTmpDesign(string rtId)
    {
        try
        {
            // 特定回存畫面的暫存用設計端任務
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("TaskName", "tmp_dgn_resavetask_" + rtId + "(%", "like");
            this.MainTable.SetFilter("TaskType", CESEnum_AutoTaskType.Resave, "=");
            if (this.MainTable.GetOne("TaskId", false) == false)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            // 讀取步驟
            int taskId = this.MainTable.GetFldValue<int>("TaskId", 0);
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("TaskId", taskId, "=");
            if (this.GetOne(false, "", "", true) == false)
            {
                this.ThrowError(this.ErrInfo);
            }

            // CType to .Net Class
            ESResaveTask result = this.ReadTask(0);
            return (result);
        }
        catch (Exception x)
        {
            this.SetErr(x);
            return (null);
        }
    }

    #endregion
}
