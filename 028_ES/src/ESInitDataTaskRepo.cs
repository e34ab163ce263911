/*
 * Persists InitData tasks as a main task row, handled by the ESAutoTaskRepo base, plus a
 * one-to-one ES_InitDataTask sub-row holding RtId and XmlData. Save and Delete each run in one
 * transaction that also covers queue scheduling, reference records kept through ESDataRef, and the
 * action log. __cal__Ref parses the task XML, builds a non-empty-key filter, optionally renames
 * tables and columns, and derives the referenced tables and fields through a rule object. Save
 * calls it without mappings; RefreshSpec_ calls it to rewrite stored XML after renames.
 */
using System;
using System.Xml;

public class ESInitDataTaskRepo : ESAutoTaskRepo
{
    /// <summary>
    /// Every connect and JoinTrans override re-joins this reference store to the repo's accessor or
    /// operator, so its writes share the same transaction.
    /// </summary>
    ESDataRef _repoRef = new ESDataRef();

    public ESInitDataTaskRepo() { }
    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);
        _repoRef.JoinTrans(m_oDba);
    }
    public new void Connect(CLDBCommon.IDBAccessor dba)
    {
        base.Connect(dba);
        _repoRef.JoinTrans(m_oDba);
    }
    public new void ConnectLocal(string key = "", string fileName = "")
    {
        base.ConnectLocal(key, fileName);
        _repoRef.JoinTrans(m_oDba);
    }
    public new void JoinTrans(CLDBCommon.IDBAccessor dba)
    {
        base.JoinTrans(dba);
        _repoRef.JoinTrans(m_oDba);
    }
    public new void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        _repoRef.JoinTrans(x);
    }

    /// <summary>
    /// Adds the sub-table, related one-to-one through TaskId, with a cascade foreign key back to
    /// the main row.
    /// </summary>
    protected override void Init_()
    {
        base.Init_();
        //子表：initDataTask
        AddSubTable("ES_InitDataTask", "", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2One, "", "TaskId");
        AddFldInSub("ES_InitDataTask", "TaskId", CLDBCommon.ESDataTypes.eInt, "", "", 0, true);
        AddFldInSub("ES_InitDataTask", "RtId", CLDBCommon.ESDataTypes.eText, "", "", 20);
        AddFldInSub("ES_InitDataTask", "XmlData", CLDBCommon.ESDataTypes.eText);
        AddFk("ES_InitDataTask", "TaskId", "TaskId", Enum_DelAction.cascade);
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
    /// Fills the base fields from the given main-table row via _GetBO0, then scans the sub-table
    /// for a row whose TaskId equals the task's Id. If none matches, TaskId stays 0 and RtId and
    /// XmlData stay empty.
    /// </summary>
    private ESInitDataTask __getOne(int row = 0)
    {
        ESInitDataTask x = new ESInitDataTask();
        ESAutoTask task = x;
        _GetBO0(ref task, row);
        BOTable t = SubTable("ES_InitDataTask");
        for (int r = 0; r < t.RecordNum; r++)
        {
            if (x.Id == t.GetFldValue<int>("TaskId", r))
            {
                x.TaskId = t.GetFldValue<int>("TaskId", r);
                x.RtId = t.GetFldValue<string>("RtId", r);
                x.XmlData = t.GetFldValue<string>("XmlData", r);
            }
        }
        return x;
    }
    /// <summary>
    /// ClearValues runs first so values from an earlier load or save are not carried into this row.
    /// </summary>
    private void __setBO(ref ESInitDataTask x)
    {
        ClearValues();
        ESAutoTask task = x;
        _SetBO0(ref task);
        BOTable t = SubTable("ES_InitDataTask");
        t.SetFldValue("TaskId", x.Id, x.Id_0);
        t.SetFldValue("RtId", x.RtId);
        t.SetFldValue("XmlData", x.XmlData);
    }

    /// <summary>
    /// 获取一个自动计划
    /// </summary>
    /// <param name="taskId">ID</param>
    /// <returns></returns>
    public ESInitDataTask GetOne(int taskId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("TaskId", taskId);
        if (!GetOne())
            return null;
        ESInitDataTask plan = __getOne();
        return plan;
    }

    /// <summary>
    /// 获取一个自动计划
    /// </summary>
    /// <param name="taskname">名称</param>
    /// <returns></returns>
    public ESInitDataTask GetOne(string taskname)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("TaskName", taskname);
        if (!GetOne())
            return null;
        ESInitDataTask plan = __getOne();
        return plan;
    }

    /// <summary>
    /// 删除一个计划
    /// </summary>
    /// <param name="id">要删除的计划</param>
    /// <returns></returns>
    public bool Delete(int id)
    {
        // tp_ is set by BeginTrans and passed to CommitTrans and EndTrans. Because EndTrans sits
        // in finally, every exit path goes through it, including the early false return.
        bool tp_ = false;
        try
        {
            ClearFilter();
            BeginTrans(ref tp_);
            _RemoveQueue(id);
            MainTable.SetFilter("TaskId", id);
            if (!Delete())
                return false;
            _repoRef.JoinTrans(m_oDba);
            _repoRef.SetDataRef(Enum_DataRef_RefType.eRefInInitDataTask, "", "", "", "", "", id + "");
            LogAction(86802,
              GetErrMsg(86803, id + ""),
              CESEnum_AppNo.AdminConsole, CESEnum_LogType.UserOperation, "",
              "", "", false);
            return CommitTrans(ref tp_);
        }
        catch (Exception exc)
        {
            SetErr(86804, CESEnum_ErrType.Customed, exc.Message);
            return false;
        }
        finally
        {
            EndTrans(tp_);
        }
    }

    /// <summary>
    /// Loads every TaskType 12 row whose sub-row has this RtId and copies the tasks into a
    /// collection before deleting any. Each Delete(id) resets filters and rewrites MainTable, so
    /// looping over MainTable directly would read rows that have changed. Each inner Delete opens
    /// its own transaction inside this one, and the first false result stops the loop.
    /// </summary>
    internal bool DeleteByRtId(string rtId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("TaskType", 12);
        BOTable s = SubTable("ES_InitDataTask");
        s.SetFilter("RtId", rtId);
        if (!GetList(false, false, "", false))
            return false;
        if (MainTable.RecordNum == 0)
            return true;
        ESInitDataTask plan = null;
        ESInitDataTasks plans = new ESInitDataTasks();
        for (int p = 0; p < MainTable.RecordNum; p++)
        {
            plan = __getOne(p);
            plans.Add(plan.Name, plan, plan.Id);
        }
        bool tp_ = false;
        try
        {
            BeginTrans(ref tp_);
            for (int p = 0; p < plans.Count; p++)
            {
                plan = plans.Item(p);
                if (!Delete(plan.Id))
                    return false;
            }
            return CommitTrans(ref tp_);
        }
        catch (ESCustomedException exc)
        {
            SetErr(exc);
            return false;
        }
        catch (Exception exc)
        {
            SetErr(86804, CESEnum_ErrType.Customed, exc.Message);
            return false;
        }
        finally
        {
            EndTrans(tp_);
        }
    }

    /// <summary>
    /// 添加或更新一个自动计划
    /// </summary>
    /// <param name="x">要保存的计划</param>
    /// <returns>是否保存成功</returns>
    public bool Save(ref ESInitDataTask x)
    {
        // isInsert is read before __setBO, so the choice between Add and Update reflects the task
        // as it arrived. After the row is written, the schedule is reset and __cal__Ref derives
        // the referenced items for SetDataRef. A ThrowError there lands in the catch, which
        // records error 86809 and returns false.
        bool tp_ = false;
        try
        {
            bool isInsert = !x.ExistsInDB;
            __setBO(ref x);
            bool ret = false;
            BeginTrans(ref tp_);
            if (isInsert)
                ret = Add();
            else
                ret = Update();
            if (!ret)
                return false;
            //同时重新设置任务触发计划
            base.RefreshSche(x);
            //刷新引用信息
            ESType_RuleRelation rela = new ESType_RuleRelation();
            __cal__Ref(ref x,ref rela);
            if (!_repoRef.SetDataRef(Enum_DataRef_RefType.eRefInInitDataTask, x.RtId,
              rela.RelaRtts, rela.RelaRtfs, rela.RelaDataTables, rela.RelaDataFields, x.Id + ""))
                ThrowError(_repoRef.ErrInfo);
            LogAction(isInsert ? 86805 : 86806,
              GetErrMsg(isInsert ? 86807 : 86808, x.Name),
              (CESEnum_AppNo)st.loginInfo.appNo, CESEnum_LogType.UserOperation, "",
              "", "", false);
            return CommitTrans(ref tp_);
        }
        catch (Exception exc)
        {
            SetErr(86809, CESEnum_ErrType.Customed, exc.Message);
            return false;
        }
        finally
        {
            EndTrans(tp_);
        }
    }
    
    /// <summary>
    /// para must carry pk and tp as comma lists of equal length, and each tp entry is parsed with
    /// int.Parse. An empty pk still yields one entry. colsMapping is a comma list of
    /// "table.col:newCol" pairs; tableMapping is one "old:new" pair; either may be empty. The
    /// filter uses the names before mapping, while the XML written back to t.XmlData uses the
    /// mapped names. Empty XmlData leaves t and rela unchanged.
    /// </summary>
    private void __cal__Ref(ref ESInitDataTask t,ref ESType_RuleRelation rela,string tableMapping = "",string colsMapping="")
    {
        if (string.IsNullOrEmpty(t.XmlData))
            return;
        string filter = "";
        XmlDocument doc = new XmlDocument();
        doc.LoadXml( t.XmlData);
        XmlElement root = doc.DocumentElement;
        XmlElement main = (XmlElement)root.SelectSingleNode("para");
        string oldMT = Pubfunc.getNodeAttr(main, "mt", "");
        string oldMpKey = Pubfunc.getNodeAttr(main, "pk", "");
        string oldMtp = Pubfunc.getNodeAttr(main, "tp", "");
        string[] mcs = oldMpKey.Split(',');
        string[] mtp = oldMtp.Split(',');
        string[] cols = null;
        string[] tables = null;
        string[] tmp2 = null;
        string newMPK = "";
        if (!string.IsNullOrEmpty(colsMapping))
            cols = colsMapping.Split(',');
        if (!string.IsNullOrEmpty(tableMapping))
            tables = tableMapping.Split(':');
        int i = 0;
        // Example: mt="M", pk="a,b", tp="1,0", colsMapping="M.a:x". This appends "M.a" with the
        // localized has-value test and "M.b <> ''", joined by the localized "and", and rewrites pk
        // to "x,b".
        foreach (string ms in mcs)
        {
            if (int.Parse(mtp[i]) == 1)
                Pubfunc.f_appItemToList(oldMT + "." + ms + " " + ResourceExternal.LoadResString(6330, "有值"), ref filter, " " + ResourceExternal.LoadResString(6306, "并且") + " ", false);
            else
                Pubfunc.f_appItemToList(oldMT + "." + ms + " <> ''", ref filter, " " + ResourceExternal.LoadResString(6306, "并且") + " ", false);
            string newMS = ms;
            if (cols != null)
            {
                foreach (string c in cols)
                {
                    tmp2 = c.Split(':');
                    if (tmp2[0] == oldMT + "." + ms)
                    {
                        newMS = tmp2[1];
                        break;
                    }
                }
            }
            Pubfunc.f_appItemToList(newMS, ref newMPK, ",", false);
            i++;
        }
        main.SetAttribute("pk", newMPK);
        string origMT = oldMT;
        // From here on oldMT holds the mapped name. Join pk entries below are matched against
        // origMT, the main table's old name, just as fk entries use the detail table's old name.
        if (tables != null)
        {
            // The main table is renamed only when its name equals the mapping's first part, but mt
            // is rewritten whenever a table mapping is given.
            if (oldMT == tables[0])
                oldMT = tables[1];
            main.SetAttribute("mt", oldMT);
        }
        string oldT = "";
        foreach (XmlElement t1 in main.SelectNodes("t"))
        {
            oldT = Pubfunc.getNodeAttr(t1, "name", "");
            // Each jion adds a not-empty test on the detail fk. A column pair renames pk when it
            // names the main table's column, and fk when it names the detail table's column.
            foreach (XmlElement j in t1.SelectNodes("jion"))
            {
                Pubfunc.f_appItemToList(oldT + "." + Pubfunc.getNodeAttr(j, "fk", "") + " <> ''", ref filter, " " + ResourceExternal.LoadResString(6306, "并且") + " ", false);
                if (cols != null)
                {
                    foreach (string c in cols)
                    {
                        tmp2 = c.Split(':');
                        string newCol = tmp2[1];
                        if (tmp2[0] == origMT + "." + Pubfunc.getNodeAttr(j, "pk", ""))
                            j.SetAttribute("pk", newCol);
                        else if (tmp2[0] == oldT + "." + Pubfunc.getNodeAttr(j, "fk", ""))
                            j.SetAttribute("fk", newCol);
                    }
                }
            }
            if (tables != null)
            {
                if (oldT == tables[0])
                    oldT = tables[1];
                t1.SetAttribute("name", oldT);
            }
        }
        // The rule receives the RtId, the unmapped filter and both mappings. An empty GetSpecXml
        // result throws with the rule's error. Otherwise the rule's relation sets are merged into
        // rela, and only then is the rewritten XML stored back into t.
        cRuleSelectRcId rule = new cRuleSelectRcId();
        rule.RtId = t.RtId;
        rule.FilterCond = filter;
        string sql = rule.GetSpecXml(m_oConnState, tableMapping, colsMapping, false);
        if (string.IsNullOrEmpty(sql))
            ThrowError(rule.ErrInfo);
        Pubfunc.f_mergeSet(rule.Rela.RelaDataTables, ref rela.RelaDataTables, ',');
        Pubfunc.f_mergeSet(rule.Rela.RelaDataFields, ref rela.RelaDataFields, ',');
        Pubfunc.f_mergeSet(rule.Rela.RelaRtts, ref rela.RelaRtts, ',');
        Pubfunc.f_mergeSet(rule.Rela.RelaRtfs, ref rela.RelaRtfs, ',');
        t.XmlData = root.OuterXml;
    }

    /// <summary>
    /// rtIds and taskIds are parallel comma lists; each position filters the sub-table by that RtId
    /// and TaskId, so taskIds needs at least as many entries as rtIds. Each loaded row's XmlData is
    /// recomputed with the given mappings, and Update2DB writes back only the XmlData column.
    /// </summary>
    internal bool RefreshSpec_(string rtIds, string taskIds, string tableMapping = "", string colsMapping="")
    {
        bool tp_ = false;
        try
        {
            BOTable sub = SubTable("ES_InitDataTask");
            string[] rtIds_ = rtIds.Split(',');
            string[] taskIds_ = taskIds.Split(',');
            for (int i = 0; i < rtIds_.Length; i++)
            {
                sub.SetFilter("RtId", rtIds_[i]);
                sub.SetFilter("TaskId", int.Parse(taskIds_[i]));
                GetSubTableByFilter(sub.TableName, true, false);
            }
            if (sub.RecordNum == 0)
                return true;
            BeginTrans(ref tp_);
            ESInitDataTask t = null;
            ESType_RuleRelation rela = null;
            for (int i = 0; i < sub.RecordNum; i++)
            {
                t = new ESInitDataTask();
                t.TaskId = sub.GetFldValue<int>("TaskId", i);
                t.RtId = sub.GetFldValue<string>("RtId", i);
                t.XmlData = sub.GetFldValue<string>("XmlData", i);
                rela = new ESType_RuleRelation();
                __cal__Ref(ref t, ref rela, tableMapping, colsMapping);
                sub.SetFldValue("XmlData", t.XmlData, i);
            }
            sub.Update2DB(-1, "", "XmlData");
            return CommitTrans(ref tp_);
        }
        catch (Exception exc)
        {
            SetErr("Error in ESInitDataTaskRepo.RefreshSpec_: " + exc.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(tp_);
        }
    }

    /// <summary>
    /// 刷新一个计划的下次执行时间
    /// </summary>
    /// <param name="plan"></param>
    /// <returns></returns>
    public bool RefreshSche(ESInitDataTask plan)
    {
        try
        {
            // If the next time after the last run has already passed, it is recomputed from now.
            // For example, a daily task last run three days ago would otherwise get a time two
            // days in the past.
            _RemoveQueue(plan.Id);
            DateTime lastTime = GetLastPTime(plan.Id);
            DateTime next = plan.Schedule.GetNextTime(lastTime);
            if (next < DateTime.Now)
                next = plan.Schedule.GetNextTime(DateTime.Now);
            return NewSche(plan.Id, next);
        }
        catch (Exception exc)
        {
            SetErr(exc);
            return false;
        }
    }

    /// <summary>
    /// 确定当前计划要保存的时候是否和其它计划冲突
    /// </summary>
    /// <param name="x"></param>
    /// <param name="msg"></param>
    /// <returns></returns>
    public bool CheckUnique(ESInitDataTask x, ref string msg)
    {
        // Fills row 0 with the new and old values of id, name and type, then checks them against
        // other rows. msg is set only when that check fails.
        ClearValues();
        MainTable.SetFldValue("TaskId", x.Id, x.Id_0);
        MainTable.SetFldValue("TaskName", x.Name, x.Name_0);
        MainTable.SetFldValue("TaskType", (int)x.TaskType, (int)x.TaskType);
        bool ret = MainTable.CheckUnique(0);
        if (!ret)
            msg = MainTable.ErrDescription;
        return ret;
    }

    public ESInitDataTasks GetAll()
    {
        // Returns null when the list query fails; otherwise returns every TaskType 12 task, keyed
        // by name and id.
        ClearValuesAndFilter();
        MainTable.SetFilter("TaskType", 12);
        if (!GetList())
            return null;
        ESInitDataTask info = null;
        ESInitDataTasks infos = new ESInitDataTasks();
        for (int row = 0; row < MainTable.RecordNum; row++)
        {
            info = __getOne(row);
            infos.Add(info.Name, info, info.Id);
        }
        return infos;
    }

    public ESInitDataTask GetOneTmpDesign(string rtId)
    {
        try
        {
            // First finds the TaskId of a task whose name begins with "tmp_dgn_initDatatask_"
            // followed by the rtId and "(", reading only TaskId. It then loads that task fully.
            // Any failure goes through SetErr and returns null.
            ClearValuesAndFilter();
            MainTable.SetFilter("TaskName", "tmp_dgn_initDatatask_" + rtId + "(%", "like");
            MainTable.SetFilter("TaskType", CESEnum_AutoTaskType.InitData);
            if (!MainTable.GetOne("TaskId"))
                ThrowError(MainTable.ErrInfo);
            int taskId = MainTable.GetFldValue<int>("TaskId", 0);
            ClearValuesAndFilter();
            MainTable.SetFilter("TaskId", taskId);
            if (!GetOne())
                ThrowError(ErrInfo);
            ESInitDataTask plan = __getOne();
            return plan;
        }
        catch (Exception exc)
        {
            SetErr(exc);
            return null;
        }
    }
}
