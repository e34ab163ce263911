/*
 * Holds one workflow definition as tasks (cWfTasks) and routes (cWfLinks), where each route names
 * its source and target task through FromTaskName and ToTaskName, and provides editing, graph
 * searches, validation and XML export over that model. Most searches are depth-first walks over an
 * explicit stack that rescan the whole link list for each visited task and skip routes whose ends
 * are missing or marked IfDel. CheckWF validates the whole graph, while CheckCycleJoint and
 * CheckCycle test one proposed route between two shapes; all three report failure through SetErr
 * and a false result instead of throwing. One XmlDocument is shared by the Graphic setter and
 * ToXml, so the graphic node and the exported elements belong to the same document.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;


public class cWorkflow : BOItem
{
    /// <summary>
    /// Shared by the Graphic setter, which reloads it, and ToXml, which creates elements in it;
    /// each non-empty Graphic assignment replaces its whole content.
    /// </summary>
    XmlDocument xmlDoc = new XmlDocument();
    cWfTasks tasks = new cWfTasks();
    cWfLinks links = new cWfLinks();
    cWfSelfAcl selfAcl = new cWfSelfAcl();
    /// <summary>
    /// Root element of xmlDoc after a Graphic assignment that found a graphic element, or null;
    /// ToXml appends it to the exported workFlow element when set.
    /// </summary>
    XmlElement graphicNode = null;

    public string PName = "";
    public string PDesc = "";
    public string RtId = "";
    public bool Enable = true;

    /// <summary>
    /// 用于文件导入导出，记录当前工作流的显示状态
    /// </summary>
    public bool ShowSelf;

    public string Graphic
    {
        get { if (graphicNode != null) { return graphicNode.OuterXml; } else { return ""; } }
        set
        {
            // An empty or null value clears the graphic without touching xmlDoc.
            if (string.IsNullOrEmpty(value)) { graphicNode = null; return; }

            // LoadXml throws on malformed markup, and nothing in the setter catches it.
            xmlDoc.LoadXml(value);
            XmlElement funNode = xmlDoc.DocumentElement;

            // Accepts either a bare graphic element or any root with a direct graphic child, such
            // as a full workflow export, whose graphic child is reloaded alone so it becomes the
            // document root. If neither matches, graphicNode keeps its earlier reference.
            if (funNode.Name == "graphic")
            {
                graphicNode = xmlDoc.DocumentElement;
                return;
            }
            else
            {
                if (funNode.SelectSingleNode("graphic") != null)
                {
                    xmlDoc.LoadXml(funNode.SelectSingleNode("graphic").OuterXml);
                    graphicNode = xmlDoc.DocumentElement;
                }
            }
        }
    }

    /// <summary>
    /// Settable only inside the assembly; RefreshByDB_ copies it into PId_0.
    /// </summary>
    int pId = 0;

    public int PId
    {
        get { return pId; }
        internal set { pId = value; }
    }

    int pId0 = 0;

    public int PId_0
    {
        get { return pId0; }
        internal set { pId0 = value; }
    }

    public cWfTasks Tasks { get { return tasks; } }

    public int TaskCount { get { return tasks.Count; } }

    public int RealTaskCount { get { return tasks.RealCount; } }

    bool showAll = false;

    public bool ShowAll
    {
        get { return showAll; }
        set { showAll = value; }
    }

    public cWfLinks Links { get { return links; } }

    public cWfSelfAcl SelfAcl { get { return selfAcl; } set { selfAcl = value; } }

    /// <summary>
    /// Marks the workflow as existing in the database and copies the current ids into the _0 fields
    /// of the workflow, of each task not marked IfDel, and of every route; deleted tasks keep
    /// whatever TId_0 they had.
    /// </summary>
    internal override void RefreshByDB_()
    {
        ExistsInDB = true;
        PId_0 = PId;

        cWfTask t = null;

        for (int i = 0; i < tasks.Count; i++)
        {
            t = tasks.Item(i);
            if (!t.IfDel) { t.TId_0 = t.TId; }
        }

        cWfLink y = null;

        for (int i = 0; i < links.Count; i++)
        {
            y = links.Item(i);
            y.RouteId_0 = y.RouteId;
        }
    }

    /// <summary>
    /// Takes a comma-separated list of route shape names and clears ExpDesc, ExpSpec and HasExp on
    /// each route found. Names are not trimmed, so "a, b" looks up " b", and unknown names are
    /// skipped. Returns true in every case, including empty input.
    /// </summary>
    public bool DeleteRouteExp(string shapeNames)
    {
        if (string.IsNullOrEmpty(shapeNames)) { return true; }
        string[] shs = shapeNames.Split(',');
        cWfLink r;
        foreach (string sh in shs)
        {
            if (Links.ContainsKey(sh))
            {
                r = Links.Item(sh);
                r.ExpDesc = "";
                r.ExpSpec = "";
                r.HasExp = false;
            }
        }
        return true;
    }

    /// <summary>
    /// A route whose Exist flag is set is first handed to Links.AddDelRoute and then removed; a
    /// route without that flag is only removed. An unknown shape name is not an error and still
    /// returns true.
    /// </summary>
    public bool DeleteRoute(string shapeName)
    {
        if (!Links.ContainsKey(shapeName)) { return true; }
        cWfLink r = Links.Item(shapeName);
        if (r.Exist) { Links.AddDelRoute(r); }

        Links.Remove(shapeName);
        return true;
    }

    /// <summary>
    /// Routes whose FromTaskName or ToTaskName name this task are not touched here.
    /// </summary>
    public bool DeleteTask(string taskName)
    {
        Tasks.Remove(taskName);
        return true;
    }

    /// <summary>
    /// Matches on ShapeName, not TName, scanning in collection order and skipping tasks marked
    /// IfDel; the first match wins, and null means no live task has that shape.
    /// </summary>
    public cWfTask FindTask(string shapeName)
    {
        cWfTask t = null;
        foreach (cWfTask t1 in Tasks)
        {
            if (t1.IfDel) { continue; }
            if (t1.ShapeName != shapeName) { continue; }

            t = t1; break;
        }
        return t;
    }

    /// <summary>
    /// Looks up by id through ContainsId and ItemById; unlike the shape lookup it does not skip
    /// tasks marked IfDel.
    /// </summary>
    public cWfTask FindTask(int tid)
    {
        cWfTask t = null;
        if (Tasks.ContainsId(tid)) { t = Tasks.ItemById(tid); }

        return t;
    }

    public cWfLink FindRoute(string shapeName)
    {
        cWfLink r = null;
        if (Links.ContainsKey(shapeName)) { r = Links.Item(shapeName); }
        return r;
    }

    public void AddRoute(cWfLink r)
    {
        Links.Add(r);
    }

    public void AddTask(cWfTask t)
    {
        Tasks.Add(t);
    }

    /// <summary>
    /// Unlike DeleteRoute, the old route is not passed to AddDelRoute, and newR is added under its
    /// own key, which need not equal shapeName.
    /// </summary>
    public void ReplaceRoute(string shapeName, cWfLink newR)
    {
        Links.Remove(shapeName);
        Links.Add(newR);
    }

    /// <summary>
    /// Only rewrites the end names; it does not check that the named tasks exist, and an unknown
    /// shape name is ignored.
    /// </summary>
    public void RedirectRoute(string shapeName, string fromTaskName, string toTaskName)
    {
        cWfLink r = FindRoute(shapeName);
        if (r == null) { return; }
        r.FromTaskName = fromTaskName;
        r.ToTaskName = toTaskName;
    }

    /// <summary>
    /// Routes refer to tasks by name, so when the name changes every route end naming oldTaskName
    /// is rewritten before the swap; without this those routes would name a task that no longer
    /// matches.
    /// </summary>
    public void ReplaceTask(string oldTaskName, cWfTask newT)
    {
        string newTaskName = newT.TName;
        if (oldTaskName != newTaskName)
        {
            cWfLink r = null;
            for (int i = 0; i < Links.Count; i++)
            {
                r = Links.Item(i);
                if (r.FromTaskName == oldTaskName) { r.FromTaskName = newTaskName; }
                if (r.ToTaskName == oldTaskName) { r.ToTaskName = newTaskName; }
            }
        }
        // Removal uses the old name and runs after the route rewrite, so the new task may keep or
        // change the name.
        Tasks.Remove(oldTaskName);
        Tasks.Add(newT);
    }

    /// <summary>
    /// Returns the largest task name that parses as an integer among tasks not marked IfDel, or 0
    /// when none does; for names "3", "start" and "12" the result is 12. Because maxNo starts at 0,
    /// negative numeric names never raise it.
    /// </summary>
    public int GetInNo()
    {
        int maxNo = 0;
        string s = "";
        int k = 0;
        foreach (cWfTask t in Tasks)
        {
            if (t.IfDel) { continue; }
            s = t.TName;
            if (int.TryParse(s, out k))
            {
                if (k > maxNo) { maxNo = k; }
            }
        }
        return maxNo;
    }

    /// <summary>
    /// Builds a comma-separated list of the names of live tasks other than the one drawn by
    /// shapeName, each appended through Pubfunc.f_appItemToList.
    /// </summary>
    public string GetTNames(string shapeName)
    {
        string s = "";
        foreach (cWfTask t in Tasks)
        {
            if (t.IfDel) { continue; }
            if (t.ShapeName == shapeName) { continue; }
            Pubfunc.f_appItemToList(t.TName, ref s, ",");
        }
        return s;
    }

    /// <summary>
    /// A shape without a live task counts as not read-only.
    /// </summary>
    public bool ReadOnlyTask(string shapeName)
    {
        cWfTask t = FindTask(shapeName);
        if (t == null) { return false; }
        return t.IfReadOnly;
    }

    /// <summary>
    /// Validates the whole graph and reports the first rule broken: any exception, an
    /// ESCustomedException also carrying its errNumber, is stored through SetErr and the method
    /// returns false, so the order of the checks decides which error the caller sees.
    /// </summary>
    public bool CheckWF()
    {
        try
        {
            // An empty workflow passes; a single-task workflow passes only if its live task is a
            // start task, and no route checks apply to it.
            if (RealTaskCount == 0) { return true; }

            if (RealTaskCount == 1)
            {
                foreach (cWfTask t1 in Tasks)
                {
                    if (t1.IfDel) { continue; }
                    if (t1.TType != CESEnum_wfTaskType.startTask) { ThrowError(33708); }
                }
                return true;
            }

            // fromTasks and toTasks collect, by name, the tasks seen as source or target of a
            // valid route; joinTask counts the valid incoming routes of each joint task.
            Dictionary<string, cWfTask> fromTasks = new Dictionary<string, cWfTask>();
            Dictionary<string, cWfTask> toTasks = new Dictionary<string, cWfTask>();
            Dictionary<string, cWfLink> fdTasks = new Dictionary<string, cWfLink>();
            string s = "";
            cWfTask fromT = null, toT = null;
            Dictionary<string, int> joinTask = new Dictionary<string, int>();
            int joinCount = 0;
            foreach (cWfLink r in Links)
            {
                // Routes with a missing or deleted end are parked in fdTasks and skipped;
                // Dictionary.Add throws on a repeated ShapeName, which ends the check through the
                // general catch.
                if (!CheckRoute(r, ref fromT, ref toT)) { fdTasks.Add(r.ShapeName, r); continue; }

                // Trans and term tasks may not have outgoing routes, and an InTask may only lead
                // to a joint task.
                if (fromT.TType == CESEnum_wfTaskType.transTask) { ThrowError(33733, fromT.TName); }
                if (fromT.TType == CESEnum_wfTaskType.TermTask) { ThrowError(33734, fromT.TName); }
                if (fromT.TType == CESEnum_wfTaskType.InTask && toT.TType != CESEnum_wfTaskType.JointTask) { ThrowError(33703); }

                // With fromLastTask false the search walks forward from fromT itself along
                // outgoing routes, stopping at trans tasks, so a parallel task from which a joint
                // task is reachable is rejected.
                if (fromT.Flag == CESEnum_wftaskCoManner.parallel && HasPrevTaskOfType(fromT.ShapeName, false, ref s, CESEnum_wfTaskType.JointTask)) { ThrowError(33704, fromT.TName); }

                if (toT.TType == CESEnum_wfTaskType.JointTask)
                {
                    // Here the search walks backward from the joint, stopping at InTask tasks, and
                    // fails on any predecessor whose Flag is parallel. The counter then records
                    // one more incoming route, so two routes from the same task count twice.
                    if (HasPrevTaskOfType(toT.ShapeName, true, ref s, CESEnum_wfTaskType.unknown, CESEnum_wftaskCoManner.parallel)) { ThrowError(33712, toT.TName); }
                    if (!joinTask.ContainsKey(toT.TName)) { joinTask.Add(toT.TName, 0); }
                    joinCount = joinTask[toT.TName];
                    joinTask[toT.TName] = joinCount + 1;
                }

                //如果当前任务支持批量操作配置(包括设置【后续节点自动检视办理】，【数据执行办理】，【批量操作】的配置)
                if (fromT.CommitByData || fromT.DLType.AutoCommit || fromT.CanBatchDealWi)
                {
                    // A source with batch or automatic handling cannot lead to a target that is
                    // neither term nor start and whose auth type is Assign or AssignInAuthScopes;
                    // the detail text is 33729 when AutoCommit is set, else 33730 when
                    // CommitByData is set, else 33735.
                    if (toT.TType != CESEnum_wfTaskType.TermTask)
                    {
                        if (toT.Auth.AuthType == CESEnum_wfAuthType.Assign || toT.Auth.AuthType == CESEnum_wfAuthType.AssignInAuthScopes)
                        {
                            if (toT.TType != CESEnum_wfTaskType.startTask)
                            {
                                ThrowError(33728, fromT.TName, GetErrMsg(fromT.DLType.AutoCommit ?
                                    33729 : (fromT.CommitByData ? 33730 : 33735)), toT.TName);
                            }
                        }
                    }
                }

                // The same restriction on assigned targets applies to routes leaving a joint task
                // or a MultiFill task, with detail 33715 or 33727 by source kind; start and term
                // targets are exempt.
                if (fromT.TType == CESEnum_wfTaskType.JointTask || fromT.Flag == CESEnum_wftaskCoManner.MultiFill)
                {
                    if (toT.TType != CESEnum_wfTaskType.startTask && toT.TType != CESEnum_wfTaskType.TermTask)
                    {
                        if (toT.Auth.AuthType == CESEnum_wfAuthType.Assign || toT.Auth.AuthType == CESEnum_wfAuthType.AssignInAuthScopes)
                        {
                            ThrowError(33705, fromT.TName, GetErrMsg(fromT.TType == CESEnum_wfTaskType.JointTask ? 33715 : 33727), toT.TName);
                        }
                    }
                }

                if (!fromTasks.ContainsKey(fromT.TName)) { fromTasks.Add(fromT.TName, fromT); }
                if (!toTasks.ContainsKey(toT.TName)) { toTasks.Add(toT.TName, toT); }
            }

            s = "";
            int startT = 0;
            string stS = "";

            // A live task that is neither source nor target of any valid route is listed as
            // isolated, and start tasks are counted with their names. With tasks S (start), A and
            // B and the single route S->A, the list is "B" and 33706 is raised before the start
            // count is checked.
            foreach (cWfTask t in Tasks)
            {
                if (t.IfDel) { continue; }
                if (t.TType == CESEnum_wfTaskType.startTask) { startT++; Pubfunc.f_appItemToList(t.TName, ref stS, ","); }
                if (fromTasks.ContainsKey(t.TName) || toTasks.ContainsKey(t.TName)) { continue; }
                Pubfunc.f_appItemToList(t.TName, ref s, ",");
            }
            if (!string.IsNullOrEmpty(s)) { ThrowError(33706, s); }
            if (startT == 0) { ThrowError(33708); }
            if (startT > 1) { ThrowError(33709, startT.ToString(), stS); }

            // A task with outgoing but no incoming valid routes may not be a joint task, a trans
            // task or a read-only task; each case has its own detail text.
            foreach (cWfTask t in fromTasks.Values)
            {
                if (!toTasks.ContainsKey(t.TName))
                {
                    if (t.TType == CESEnum_wfTaskType.JointTask) { ThrowError(33714, t.TName, GetErrMsg(33715)); }
                    if (t.TType == CESEnum_wfTaskType.transTask) { ThrowError(33714, t.TName, GetErrMsg(33716)); }
                    if (t.IfReadOnly) { ThrowError(33714, t.TName, GetErrMsg(33726)); }
                }
            }

            // A joint or InTask task that only receives routes fails with 33710.
            foreach (cWfTask t in toTasks.Values)
            {
                if (!fromTasks.ContainsKey(t.TName))
                {
                    if (t.TType == CESEnum_wfTaskType.JointTask || t.TType == CESEnum_wfTaskType.InTask)
                    {
                        ThrowError(33710, t.TName);
                    }
                }
            }

            // Routes A->J and B->J give joint J a count of 2 and pass, while A->J alone gives 1
            // and fails with 33713.
            foreach (string key in joinTask.Keys)
            {
                if (joinTask[key] == 1)
                {
                    ThrowError(33713, key);
                }
            }
            return true;
        }
        catch (ESCustomedException err)
        {
            SetErr(err.Message, err.errNumber, CESEnum_ErrType.Customed);
            return false;
        }
        catch (System.Exception ex)
        {
            SetErr(ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// Resolves both ends of a route by task name and returns false if either is missing or marked
    /// IfDel. frT is assigned before toT is checked, so after a false result frT may hold the new
    /// source while toT still holds the value from an earlier call; callers read them only after
    /// true.
    /// </summary>
    bool CheckRoute(cWfLink r, ref cWfTask frT, ref cWfTask toT)
    {
        if (!Tasks.ContainsKey(r.FromTaskName)) { return false; }

        frT = Tasks.Item(r.FromTaskName);
        if (frT.IfDel) { return false; }

        if (!Tasks.ContainsKey(r.ToTaskName)) { return false; }

        toT = Tasks.Item(r.ToTaskName);
        if (toT.IfDel) { return false; }

        return true;
    }

    /// <summary>
    /// 判断从形状shapeName出发是否包含到达汇合点的路由
    /// </summary>
    /// <param name="shapeName"></param>
    /// <returns></returns>
    public bool CheckExistJoint(string shapeName)
    {
        // Resolves the shape to its task, then scans routes leaving that task's name for one whose
        // target is a joint task; targets marked IfDel are not excluded.
        bool res = false;
        cWfTask fmT = FindTask(shapeName), toT = null;
        if (fmT == null) { return false; }

        foreach (cWfLink r in Links)
        {
            if (r.FromTaskName != fmT.TName) { continue; }
            if (!Tasks.ContainsKey(r.ToTaskName)) { continue; }
            toT = Tasks.Item(r.ToTaskName);
            if (toT.TType == CESEnum_wfTaskType.JointTask) { res = true; break; }
        }

        return res;
    }

    /// <summary>
    /// Tests a proposed route from the task drawn by startTask to the one drawn by endTask, with
    /// toTaskType as the new target's type, against the area reachable from each joint task. Any
    /// exception, including those for its own errors 33736 and 33737, is stored through SetErr and
    /// gives false.
    /// </summary>
    public bool CheckCycleJoint(string startTask, string endTask, CESEnum_wfTaskType toTaskType)
    {
        try
        {
            // If the new target is a joint task and the source already has a route to a joint, the
            // route is refused with 33737.
            if (toTaskType == CESEnum_wfTaskType.JointTask && CheckExistJoint(startTask)) { ThrowError(33737); }

            cWfTask fromT = FindTask(startTask);
            cWfTask toT = FindTask(endTask);
            string s = "";
            Stack<cWfTask> stack = new Stack<cWfTask>();
            cWfTask t = null, frTask = null, toTask = null, stTask = null, tempT = null;

            // For every route into a joint task, collects everything reachable from that joint.
            // The name list s is reset for each such route.
            foreach (cWfLink r in Links)
            {
                if (!CheckRoute(r, ref frTask, ref toTask)) { continue; }
                if (toTask.TType != CESEnum_wfTaskType.JointTask) { continue; }

                s = "";
                // The joint itself is not put into s, so it appears there only if reached again
                // through a loop.
                stack.Push(toTask);
                while (stack.Count > 0)
                {
                    t = stack.Pop();
                    foreach (cWfLink r1 in Links)
                    {
                        if (!CheckRoute(r1, ref tempT, ref stTask)) { continue; }

                        if (r1.FromTaskName != t.TName) { continue; }
                        if (Pubfunc.f_itemExists(stTask.TName, s, ",")) { continue; }

                        Pubfunc.f_appItemToList(stTask.TName, ref s, ",");
                        stack.Push(stTask);
                    }
                    // Simulates the proposed route: once fromT is among the reachable names, toT
                    // counts as reachable too, but it is not pushed, so its own successors are not
                    // followed.
                    if (Pubfunc.f_itemExists(fromT.TName, s, ",")) { Pubfunc.f_appItemToList(toT.TName, ref s, ","); }
                }

                // The proposed route would leave the source of a route into this joint and land on
                // a task reachable from the joint.
                if (r.FromTaskName == fromT.TName && Pubfunc.f_itemExists(toT.TName, s, ",")) { ThrowError(33736); }

                // Any other route from the same source as r that ends on a task reachable from the
                // joint is also refused; routes to the joint itself are skipped. With A->J, A->C
                // and J->C, C is reachable from J, so A->C fails with 33736.
                foreach (cWfLink r1 in Links)
                {
                    if (!CheckRoute(r1, ref tempT, ref stTask)) { continue; }

                    if (r1.FromTaskName != r.FromTaskName) { continue; }
                    if (r1.ToTaskName == r.ToTaskName) { continue; }
                    if (!Pubfunc.f_itemExists(r1.ToTaskName, s, ",")) { continue; }
                    ThrowError(33736);
                }
            }
            return true;
        }
        catch (System.Exception ex) { SetErr(ex.Message, CESEnum_ErrType.Customed); return false; }

    }

    /// <summary>
    /// True when at least one route into the task named tname comes from an InTask task; deleted
    /// sources are not excluded.
    /// </summary>
    public bool CheckJoint(string tname)
    {
        bool res = false;
        foreach (cWfLink r in Links)
        {
            if (r.ToTaskName != tname) { continue; }
            if (!Tasks.ContainsKey(r.FromTaskName)) { continue; }
            if (Tasks.Item(r.FromTaskName).TType != CESEnum_wfTaskType.InTask) { continue; }

            res = true;

            break;
        }

        return res;
    }

    /// <summary>
    /// Depth-first search from the task named frShape to the one named toShape over tasks not
    /// marked IfDel. allTsNames receives names in pop order, and jTsNames the names of joint tasks
    /// pushed on the way, even ones off the final path. For A-&gt;B, B-&gt;J (joint), J-&gt;C,
    /// searching A to C pops A, B, J, C, giving allTsNames "A,B,J,C" and jTsNames "J".
    /// </summary>
    internal bool FindPath(string frShape, string toShape, ref string allTsNames, ref string jTsNames)
    {
        allTsNames = "";
        jTsNames = "";
        // Equal names return false at once, so a task is never reported as reaching itself.
        if (frShape == toShape) { return false; }
        Stack<string> ss = new Stack<string>();
        // The start is looked up directly as a key of Tasks, not through FindTask.
        cWfTask tsk = Tasks.Item(frShape);
        if (tsk == null) { return false; }
        if (tsk.IfDel) { return false; }

        ss.Push(tsk.TName);
        string s = "";
        bool isFound = false;
        bool isJT = false;
        string jShape = "";
        while (ss.Count > 0)
        {
            s = ss.Pop();
            Pubfunc.f_appItemToList(s, ref allTsNames, ",");
            // The target test happens on pop, so toShape is found only when it was reached through
            // a route.
            if (s == toShape) { isFound = true; break; }

            foreach (cWfLink r in Links)
            {
                if (r.FromTaskName != s) { continue; }
                // A target already popped is skipped, but one still waiting on the stack can be
                // pushed again.
                if (Pubfunc.f_itemExists(r.ToTaskName, allTsNames, ",")) { continue; }
                if (!Tasks.ContainsKey(r.ToTaskName)) { continue; }
                if (!GetTaskJoinInfo(r.ToTaskName, ref isJT, ref jShape)) { continue; }

                ss.Push(r.ToTaskName);
                if (isJT)
                {
                    Pubfunc.f_appItemToList(r.ToTaskName, ref jTsNames, ",");
                }
            }
        }

        return isFound;
    }

    internal bool HasPath(string taskName, string toTaskName)
    {
        string allTs = "", jTs = "";
        return FindPath(taskName, toTaskName, ref allTs, ref jTs);
    }

    /// <summary>
    /// 判断shape的属性，是否为汇合类型，并返回该shape对应的名称
    /// </summary>
    /// <param name="shape"></param>
    /// <param name="isJoint"></param>
    /// <param name="shName"></param>
    /// <returns></returns>
    bool GetTaskJoinInfo(string shape, ref bool isJoint, ref string shName)
    {
        // Missing or deleted tasks give false, and the out parameters keep their previous values
        // in that case.
        if (!Tasks.ContainsKey(shape)) { return false; }

        cWfTask t = Tasks.Item(shape);
        if (t.IfDel) { return false; }

        isJoint = (t.TType == CESEnum_wfTaskType.JointTask);
        shName = t.ShapeName;
        return true;
    }

    bool GetTaskJoinInfo(string shape, ref bool isJoint)
    {
        string s = "";
        return GetTaskJoinInfo(shape, ref isJoint, ref s);
    }

    /// <summary>
    /// 获取指定任务对应的分支起始任务的名称及类型
    /// </summary>
    /// <param name="shapeName"></param>
    /// <param name="allJP"></param>
    /// <param name="onlyTypeP"></param>
    /// <returns></returns>
    internal bool GetBranchStart(string shapeName, ref string allJP, ref CESEnum_wfTaskType onlyTypeP)
    {
        string shape = shapeName;
        List<cWfTask> ls = GetPrevTasks(shape);
        if (ls.Count == 0) { return false; }

        string taskName = "";
        CESEnum_wfTaskType tType = CESEnum_wfTaskType.unknown;

        // Climbs while the current task has exactly one predecessor entry. Reaching a task with
        // none ends the search with false and returns that root's name and type. Entries are per
        // route, so two routes from the same predecessor already stop the climb.
        while (ls.Count == 1) { taskName = ls[0].TName; tType = ls[0].TType; ls = GetPrevTasks(taskName); }
        if (ls.Count == 0)
        {
            allJP = taskName;
            onlyTypeP = tType;
            return false;
        }

        cWfTask ts = ls[0];
        Stack<cWfTask> alls = new Stack<cWfTask>();
        alls.Push(ts);
        bool res = false;
        cWfTask s = null;
        while (alls.Count > 0)
        {
            s = alls.Pop();
            res = false;
            // A branch start is a task with more than one outgoing route that reaches every other
            // predecessor of the joint. The first predecessor is tested through HasPath and is taken
            // as the reference.
            if (!isJoinTask(s))
            {
                PushPrevTasks(s.TName, ref alls);
                continue;
            }

            res = true;
            // Starts at 1 because candidates are found by walking back from ls[0]; each remaining
            // predecessor must be reachable from the candidate.
            for (int i = 1; i < ls.Count; i++)
            {
                if (!HasPath(s.TName, ls[i].TName)) { res = false; break; }
            }
            if (res) { break; }
        }

        // When no candidate qualifies, the last popped task is still returned through the out
        // parameters, together with false.
        allJP = s.TName;
        onlyTypeP = s.TType;

        return res;
    }

    /// <summary>
    /// 获取当前任务的前驱汇合任务
    /// </summary>
    /// <param name="task"></param>
    /// <param name="allTasks"></param>
    /// <param name="bpNum"></param>
    internal void GetPrevJointTasks(cWfTask task, ref cWfTasks allTasks, ref int bpNum)
    {
        // Like GetBranchStart, but InTask predecessors are collected along the way. bpNum is set to the
        // number of direct predecessors of the task.
        allTasks.Clear();
        string shape = task.TName;
        List<cWfTask> ls = GetPrevTasks(shape);
        // With no predecessors the method returns with allTasks empty and bpNum unchanged.
        if (ls.Count == 0) { return; }
        bpNum = ls.Count;
        string taskName = "";
        // Same single-predecessor climb as in GetBranchStart; a root reached this way is the only
        // task returned.
        while (ls.Count == 1) { taskName = ls[0].TName; ls = GetPrevTasks(taskName); }
        if (ls.Count == 0)
        {
            allTasks.Add(Tasks.Item(taskName));
            return;
        }

        Stack<cWfTask> allts = new Stack<cWfTask>();
        // Unlike GetBranchStart, every predecessor is a starting point of the backward walk, not
        // only the first.
        foreach (cWfTask x in ls) { allts.Push(x); }

        bool res = false;
        cWfTask s1 = null;
        while (allts.Count > 0)
        {
            s1 = allts.Pop();
            // InTask tasks are collected and not climbed past, so the walk ends at each of them.
            if (s1.TType == CESEnum_wfTaskType.InTask)
            {
                allTasks.Add(s1);
                continue;
            }

            res = false;
            if (!isJoinTask(s1))
            {
                PushPrevTasks(s1.TName, ref allts);
                continue;
            }

            res = true;
            for (int i = 1; i < ls.Count; i++)
            {
                if (!HasPath(s1.TName, ls[i].TName)) { res = false; break; }
            }
            // The first qualifying branch task ends the search; if none qualifies, allTasks holds
            // only the InTask tasks found.
            if (res)
            {
                allTasks.Add(s1);
                return;
            }
        }
    }

    /// <summary>
    /// 判断是否为分支节点
    /// </summary>
    /// <param name="task"></param>
    /// <returns></returns>
    bool isJoinTask(cWfTask task)
    {
        // Counts routes, not distinct targets, including routes to deleted or missing tasks; two
        // routes from A to B make this return true for A.
        int cnt = 0;
        foreach (cWfLink r in Links)
        {
            if (r.FromTaskName == task.TName) { cnt++; }
        }
        return cnt > 1;
    }

    internal List<cWfTask> GetPrevTasks(string shapeOfTask)
    {
        // Returns the live source tasks of every route into the named task, one entry per route,
        // so two routes from A give [A, A] and a count of 2.
        List<cWfTask> ls = new List<cWfTask>();
        string frShape = "";
        cWfTask frTask = null;
        foreach (cWfLink r in Links)
        {
            if (r.ToTaskName != shapeOfTask) { continue; }
            frShape = r.FromTaskName;
            if (!Tasks.ContainsKey(frShape)) { continue; }
            frTask = Tasks.Item(frShape);
            if (frTask.IfDel) { continue; }
            ls.Add(frTask);
        }

        return ls;
    }

    /// <summary>
    /// Pushes the sources of routes into tName unless that task is already on the stack; tasks
    /// marked IfDel are not filtered here, and tasks popped earlier can be pushed again.
    /// </summary>
    void PushPrevTasks(string tName, ref Stack<cWfTask> ss)
    {
        string shape = "";
        cWfTask ct = null;
        foreach (cWfLink r in Links)
        {
            if (r.ToTaskName != tName) { continue; }

            shape = r.FromTaskName;
            if (!Tasks.ContainsKey(shape)) { continue; }

            ct = Tasks.Item(shape);
            if (ss.Contains(ct)) { continue; }

            ss.Push(ct);
        }
    }

    /// <summary>
    /// Tests a proposed route from the task drawn by startShape to the one drawn by endShape. If a
    /// path already leads from the end task back to the start task, the route closes a cycle, and
    /// every joint task on that cycle must have its branch start on the cycle too. Missing tasks,
    /// no path, or no joint met during the search pass as true; a violation is thrown as
    /// ESUserInputException, stored through SetErr with a prefix, and gives false.
    /// </summary>
    public bool CheckCycle(string startShape, string endShape)
    {
        try
        {
            cWfTask startTask = FindTask(startShape), endTask = FindTask(endShape);
            if (startTask == null || endTask == null) { return true; }

            string allTs = "", jTs = "";
            bool res = FindPath(endTask.TName, startTask.TName, ref allTs, ref jTs);
            if (!res) { return true; }
            // jTs lists joint tasks pushed during the search, which need not lie on the cycle, so
            // each is filtered through OnCycle below.
            if (string.IsNullOrEmpty(jTs)) { return true; }

            string[] sts = jTs.Split(',');
            string jt = "", wjt = "";
            CESEnum_wfTaskType tp = CESEnum_wfTaskType.unknown;
            bool isJ = false, hasJP = false;
            for (int i = 0; i < sts.Length; i++)
            {
                jt = sts[i];
                if (GetTaskJoinInfo(jt, ref isJ) && OnCycle(jt, endTask.TName, startTask.TName))
                {
                    hasJP = GetBranchStart(jt, ref wjt, ref tp);
                    if (!hasJP) { throw new ESUserInputException(string.Format("循环中的 {0} 是汇合点，未找到其分支起始点，循环非法", jt)); }
                    if (!OnCycle(wjt, endTask.TName, startTask.TName)) { throw new ESUserInputException(string.Format("循环中的 {0} 是汇合点，其分支起始点 {1} 不在循环中，循环非法", jt, wjt)); }
                }
            }

            return true;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in WorkFlow.CheckCycle: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// A task lies on the cycle when it is reachable from fromName and can reach toName, each test
    /// skipped when it is that end itself. With the path E-&gt;X-&gt;S, X passes through HasPath(E,
    /// X) and HasPath(X, S).
    /// </summary>
    private bool OnCycle(string name, string fromName, string toName)
    {
        return (name == fromName || HasPath(fromName, name)) && (name == toName || HasPath(name, toName));
    }

    /// <summary>
    /// 利用深度优先遍历法检查当前任务是否包含有前驱特定类型的任务
    /// </summary>
    /// <param name="shapeName"></param>
    /// <param name="fromLastTask">指明是从后向前查找</param>
    /// <param name="prevTaskNames"></param>
    /// <param name="taskType">指定类型的前一任务类型</param>
    /// <returns></returns>
    internal bool HasPrevTaskOfType(string shapeName, bool fromLastTask, ref string prevTaskNames, CESEnum_wfTaskType taskType = CESEnum_wfTaskType.unknown, CESEnum_wftaskCoManner flag = CESEnum_wftaskCoManner.unknown)
    {
        cWfTask tk = FindTask(shapeName);
        if (tk == null) { return false; }

        //利用深度优先遍历前驱任务节点
        Stack<cWfTask> stack = new Stack<cWfTask>();
        // Despite the name, fromLastTask picks the direction: true walks predecessors, false walks
        // successors. The start task itself is tested first, so it matches immediately if it has
        // the wanted type or flag. allftasks holds visited names, and prevTaskNames gathers
        // "PId|TId" pairs where the walk stops at a trans or InTask task.
        stack.Push(tk);
        bool foundSpecTs = false;
        string allftasks = "";
        while (stack.Count > 0)
        {
            foundSpecTs = VisitNextTask(ref stack, ref prevTaskNames, fromLastTask, ref allftasks, taskType, flag);
            if (foundSpecTs == true) { break; }
        }

        return foundSpecTs;
    }

    internal bool HasPrevTaskOfType(int tid, bool fromLastTask, ref string prevTaskNames, CESEnum_wfTaskType taskType = CESEnum_wfTaskType.unknown, CESEnum_wftaskCoManner flag = CESEnum_wftaskCoManner.unknown)
    {
        // Resolves the id, deleted tasks included, and delegates using the task's shape name.
        cWfTask tk = FindTask(tid); if (tk == null) { return false; }
        return HasPrevTaskOfType(tk.ShapeName, fromLastTask, ref prevTaskNames, taskType, flag);
    }

    /// <summary>
    /// Handles one popped task: records it as visited, returns true on a match, otherwise pushes
    /// its unvisited neighbours and returns false.
    /// </summary>
    bool VisitNextTask(ref Stack<cWfTask> ss, ref string prevTNames, bool fromLastTask, ref string allftasks, CESEnum_wfTaskType taskType = CESEnum_wfTaskType.unknown, CESEnum_wftaskCoManner flag = CESEnum_wftaskCoManner.unknown)
    {
        cWfTask t = ss.Pop();
        Pubfunc.f_appItemToList(t.TName, ref allftasks, ",");
        // Type and flag are separate tests, and either one matching ends the walk; with both left
        // unknown nothing matches and the walk visits everything reachable.
        if (taskType != CESEnum_wfTaskType.unknown)
        {
            if (t.TType == taskType) { return true; }
        }
        if (flag != CESEnum_wftaskCoManner.unknown && t.Flag == flag) { return true; }

        // Walking forward, a trans task ends its branch: "PIdNew|TIdNew" is recorded, for example
        // "5|7", and its successors are not pushed.
        if (t.TType == CESEnum_wfTaskType.transTask && !fromLastTask)
        {
            Pubfunc.f_appItemToList(string.Format("{0}|{1}", t.PIdNew, t.TIdNew), ref prevTNames, ",");
            return false;
        }
        // Walking backward, an InTask ends its branch the same way with "PIdFrom|TIdFrom"; walking
        // forward it is passed through.
        if (t.TType == CESEnum_wfTaskType.InTask)
        {
            if (fromLastTask)
            {
                Pubfunc.f_appItemToList(string.Format("{0}|{1}", t.PIdFrom, t.TIdFrom), ref prevTNames, ",");
                return false;
            }
        }

        cWfTask tt = null;
        if (fromLastTask)
        {
            foreach (cWfLink r in Links)
            {
                if (r.ToTaskName != t.TName) { continue; }
                if (!Tasks.ContainsKey(r.FromTaskName)) { continue; }

                tt = Tasks.Item(r.FromTaskName);
                // Visited names block re-pushing, but neither direction filters tasks marked
                // IfDel.
                if (Pubfunc.f_itemExists(tt.TName, allftasks, ",")) { continue; }
                ss.Push(tt);
            }
        }
        else
        {
            foreach (cWfLink r in Links)
            {
                if (r.FromTaskName != t.TName) { continue; }
                if (!Tasks.ContainsKey(r.ToTaskName)) { continue; }

                tt = Tasks.Item(r.ToTaskName);
                if (Pubfunc.f_itemExists(tt.TName, allftasks, ",")) { continue; }
                ss.Push(tt);
            }
        }

        return false;
    }

    /// <summary>
    /// Writes name, description and the showAll and enable flags ("1" or "0") as attributes of a
    /// workFlow element, followed by the task and route elements built in xmlDoc and the graphic
    /// node when set. RtId, PId, ShowSelf and SelfAcl are not written. On failure the full
    /// exception text goes to SetErr and xml is left unchanged.
    /// </summary>
    public bool ToXml(ref string xml)
    {
        try
        {
            XmlElement el = xmlDoc.CreateElement("workFlow");
            el.SetAttribute("pName", PName);
            el.SetAttribute("pDesc", PDesc);
            el.SetAttribute("showAll", ShowAll ? "1" : "0");
            el.SetAttribute("enable", Enable ? "1" : "0");
            el.AppendChild(Tasks.Tasks(xmlDoc));
            el.AppendChild(Links.ToXml(xmlDoc));
            if (graphicNode != null)
            {
                // graphicNode was loaded into this same xmlDoc, so it is appended directly without
                // importing.
                el.AppendChild(graphicNode);
            }

            xml = el.OuterXml;
            return true;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in cWorkflow.ToXml: " + ex.ToString(), CESEnum_ErrType.Customed);
            return false;
        }
    }
}
