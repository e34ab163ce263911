/*
 * Holds the settings of one workflow task node and writes them to, or reads them back from, a
 * "Task" XML element. Most settings are plain fields. The notice flags are read off the keys of
 * the Notices collection rather than stored. Transfer tasks and delegated tasks share one set of
 * private source fields, and the task type decides which property pair exposes them. cWfTasks keys
 * the tasks by name and saves only those not marked deleted. On reload it reuses a task object
 * that has the same name, creates the missing ones, and flags as deleted any task whose name is
 * absent from the XML.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Xml;
/// <summary>
/// 工程设计设置的任务节点信息
/// </summary>
public class cWfTask
{
    /// <summary>The task kinds under the workflow designer's names (frmDgn_wf): the launching task, an ordinary
    /// (copy) task, a transfer, a joint task and an embedded one.</summary>
    public const CESEnum_wfTaskType LaunchTaskMode = CESEnum_wfTaskType.startTask, CopyTaskMode = CESEnum_wfTaskType.normalTask,
        TransferTaskMode = CESEnum_wfTaskType.transTask, JointTaskMode = CESEnum_wfTaskType.JointTask, CollIMode = CESEnum_wfTaskType.InTask;
    /// <summary>
    /// 任务结点Id号
    /// </summary>
    public int PId;
    /// <summary>
    /// 任务类型
    /// </summary>
    public CESEnum_wfTaskType TType;
    /// <summary>
    /// Backing field for TId; the setter is internal, so only code in this assembly can renumber a
    /// node.
    /// </summary>
    int mTId;
    int mTId_0;
    /// <summary>
    /// 新流程中对应的流程结点号
    /// </summary>
    public int TId
    {
        get { return mTId; }
        internal set { mTId = value; }
    }
    public int TId_0
    {
        get { return mTId_0; }
        internal set { mTId_0 = value; }
    }
    /// <summary>
    /// 任务是否存在值 1 任务存在 0 任务不存在
    /// </summary>
    public bool Exist;
    /// <summary>
    /// 结点的办理方式
    /// </summary>
    public CESEnum_wftaskCoManner Flag;
    /// <summary>
    /// 是否已删除
    /// </summary>
    public bool IfDel;
    /// <summary>
    /// 经办人只读
    /// </summary>
    public bool IfReadOnly;
    /// <summary>
    ///  结点办理完毕后，允许返回至之前的历史结点
    ///  -1 不允许回收
    ///  0 回收至首结点，1回收至上一个结点， 2 可选择回收至其他结点
    /// </summary>
    public CESEnum_wfTaskReturnType ReturnType;
    /// <summary>
    /// 提交前记录每个字段的执行状态
    /// </summary>
    public bool SaveRetData;
    /// <summary>
    /// 办理完毕后直接提交
    /// </summary>
    public bool CommitByData;
    /// <summary>
    /// 办理完毕后直接提交时需要执行同结点规则校验
    /// </summary>
    public bool CommitByDataExecRuleQry;
    /// <summary>
    /// 回退数据
    /// </summary>
    public bool BackData;
    /// <summary>
    /// 无暂存点
    /// </summary>
    public bool NoTempSave;
    /// <summary>
    /// 可打印
    /// </summary>
    public bool PrtEnabled;
    /// <summary>
    /// 阅办可打印
    /// </summary>
    public bool PrtReadEnabled;
    /// <summary>
    /// 允许打印次数 0为不限制
    /// </summary>
    public int PrintTimes;
    public bool CanBatchDealWi;
    /// <summary>
    /// 办理后退出登录
    /// </summary>
    public bool LogoutAfterCommit;
    /// <summary>
    /// 其它人可办理
    /// </summary>
    public bool OtherVisible;
    /// <summary>
    /// 允许经办人删除任务
    /// </summary>
    public bool TodoUserCanDel;
    /// <summary>
    /// 自发自办规则
    /// </summary>
    public bool SenderIsSelfAutoCommit;
    /// <summary>
    /// 根据结点提交条件提交流程
    /// </summary>
    public bool CommitByCond;
    /// <summary>
    /// 结点提交条件
    /// </summary>
    public string CommitByCondDesc = "";
    /// <summary>
    /// 根据结点提交条件提交流程
    /// </summary>
    public bool CommitByCondExecRuleQry;
    //人员授权
    cWftAuth mAuth = new cWftAuth();
    /// <summary>
    /// Auth, Rules, Notices, Flds, DataTrans and JointConds are created with the task and exposed
    /// through getter-only properties. TaskLoad refills them in place, so references taken earlier
    /// stay attached to this task.
    /// </summary>
    public cWftAuth Auth { get{ return mAuth;} }
    /// <summary>
    /// 流程控制的规则
    /// </summary>
    cWftRules mRules = new cWftRules();
    public cWftRules Rules { get { return mRules; } }
    /// <summary>
    /// 消息通知
    /// </summary>
    cWftNotices mNotices = new cWftNotices();
    public cWftNotices Notices { get { return mNotices; } }
    /// <summary>
    /// 表字段属性
    /// </summary>
    cWftFlds mFlds = new cWftFlds();
    public cWftFlds Flds { get { return mFlds; } }
    /// <summary>
    /// 是否发送短信
    /// </summary>
    public bool IfSendSms
    {
        // Notices is keyed by the notice type's integer value written as a decimal string, so this
        // checks for the sms type's key.
        get { return mNotices.ContainsKey(((int)CESEnum_wftNoticeType.sms).ToString()); }
    }

    /// <summary>
    /// 是否发送消息通知
    /// </summary>
    public bool IfSendNews
    {
        get { return mNotices.ContainsKey(((int)CESEnum_wftNoticeType.news).ToString()); }
    }

    /// <summary>
    /// 是否发送邮件
    /// </summary>
    public bool IfSendEmail
    {
        // Email counts as enabled when a to-do or a done mail notice is stored.
        get { return mNotices.ContainsKey(((int)CESEnum_wftNoticeType.Todo).ToString()) || mNotices.ContainsKey(((int)CESEnum_wftNoticeType.done).ToString()); }
    }
    /// <summary>
    /// True when a wxAndding notice is stored; TaskXML writes it as the IfSendWxAndDing attribute.
    /// </summary>
    public bool IfSendWxAndDing
    {
        get { return mNotices.ContainsKey(((int)CESEnum_wftNoticeType.wxAndding).ToString()); }
    }
    /// <summary>
    /// 标识是否可回收 ，对应ReturnType 
    /// </summary>
    public bool CanReturn
    {
        // Any ReturnType other than cantBackTo counts as returnable.
        get { return (ReturnType != CESEnum_wfTaskReturnType.cantBackTo); }
    }
    /// <summary>
    /// These two ints and sRtIdNew serve two property sets: PIdNew/RtIdNew/TIdNew for transfer
    /// tasks and PIdFrom/RtIdFrom/TIdFrom for InTask tasks.
    /// </summary>
    int nPIdNew;
    int nTIdNew;
    /// <summary>
    /// 转入任务的转出方ID (旧)
    /// </summary>
    public int PIdNew
    {
        // Reads 0 unless the task is a transfer task, even when the shared field holds a value
        // stored for an InTask.
        get
        {
            if (TType == CESEnum_wfTaskType.transTask)
                return nPIdNew;
            else return 0;
        }
        // A write is silently dropped unless TType is already transTask, so TType must be set
        // before these values are assigned.
        set { if (TType == CESEnum_wfTaskType.transTask) nPIdNew = value; }
    }
    /// <summary>
    /// 转入任务的转出方ID
    /// </summary>
    public string RtIdNew
    {
        // Returns "" for any non-transfer task; the string is shared with RtIdFrom.
        get
        {
            if (TType != CESEnum_wfTaskType.transTask) return "";
            return sRtIdNew;
        }
        set { if (TType == CESEnum_wfTaskType.transTask) sRtIdNew = value; }
    }
    /// <summary>
    /// 转入任务的转出方数据表 (新)
    /// </summary>
    public string RtNameNew { get; internal set; }
    /// <summary>
    /// 转入任务的转出任务ID
    /// </summary>
    public int TIdNew
    {
        get
        {
            if (TType != CESEnum_wfTaskType.transTask) return 0;
            return nTIdNew;
        }
        set { if (TType == CESEnum_wfTaskType.transTask) nTIdNew = value; }
    }
    /// <summary>
    /// 转入任务的转出任务名 (新)
    /// </summary>
    public string TNameNew { get; internal set; }
    /// <summary>
    /// 数据传输
    /// </summary>
    cWftDataTrans mDT = new cWftDataTrans();
    public cWftDataTrans DataTrans { get { return mDT; } }
    /// <summary>
    /// 委托任务的委托人ID
    /// </summary>
    public int PIdFrom
    {
        // Same shared fields as PIdNew, gated on InTask instead. For example, with TType InTask,
        // setting PIdFrom = 7 makes PIdFrom read 7 while PIdNew reads 0.
        get
        {
            if (TType != CESEnum_wfTaskType.InTask) return 0;
            return nPIdNew;
        }
        set { if (TType == CESEnum_wfTaskType.InTask) nPIdNew = value; }
    }
    /// <summary>
    /// 委托任务的数据表
    /// </summary>
    public string RtIdFrom
    {
        get
        {
            if (TType != CESEnum_wfTaskType.InTask) return "";
            return sRtIdNew;
        }
        set { if (TType == CESEnum_wfTaskType.InTask) sRtIdNew = value; }
    }
    /// <summary>
    /// 委托任务的委托任务ID
    /// </summary>
    public int TIdFrom
    {
        get
        {
            if (TType != CESEnum_wfTaskType.InTask) return 0;
            return nTIdNew;
        }
        set { if (TType == CESEnum_wfTaskType.InTask) nTIdNew = value; }
    }
    /// <summary>
    /// 联合审批，多任务完成方式
    /// </summary>
    cWftJointConds mJointConds = new cWftJointConds();
    public cWftJointConds JointConds { get { return mJointConds; } }
    /// <summary>
    /// Deadline and reminder settings; TaskXML writes them as the DeadLine child and TaskLoad reads
    /// them back.
    /// </summary>
    CESType_wftDeadLine mDLType = new CESType_wftDeadLine();
    /// <summary>
    /// 截至日期相关设置
    /// </summary>
    public CESType_wftDeadLine DLType { get { return mDLType; } }
    public bool QuickOpen;
    /// <summary>
    /// Key under which cWfTasks stores the task. A live task uses its name alone. A deleted one
    /// appends ShapeName and TId, e.g. "Approve" + "Rect" + 5 gives "ApproveRect5", so it need not
    /// share a key with a live task of the same name.
    /// </summary>
    internal string sID
    {
        get
        {
            string s = TName;
            if (IfDel)
                s += ShapeName + TId.ToString();
            return s;
        }
    }
    /// <summary>
    /// Serializes the task as one "Task" element: scalar settings as attributes, booleans as
    /// "1"/"0" and enums as their integer values. It then adds a DeadLine child and the XML of each
    /// sub-collection.
    /// </summary>
    internal XmlElement TaskXML(XmlDocument doc)
    {
        XmlElement result;
        try
        {
            XmlElement x = doc.CreateElement("Task");
            x.SetAttribute("tType", ((int)TType).ToString());
            x.SetAttribute("tName", TName);
            x.SetAttribute("tDesc", TDesc);
            x.SetAttribute("shapeName", ShapeName);
            x.SetAttribute("flag", ((int)Flag).ToString());
            x.SetAttribute("ifReadOnly", IfReadOnly ? "1" : "0");
            // These four notice flags are derived from Notices. TaskLoad does not read them back;
            // it rebuilds the Notices collection from its child element instead.
            x.SetAttribute("ifSendSms", IfSendSms ? "1" : "0");
            x.SetAttribute("ifSendEmail", IfSendEmail ? "1" : "0");
            x.SetAttribute("ifSendNews", IfSendNews ? "1" : "0");
            x.SetAttribute("IfSendWxAndDing", IfSendWxAndDing ? "1" : "0");
            x.SetAttribute("canReturn", ((int)ReturnType).ToString());
            // The rtIdNew and tIdNew attributes hold the source table name and task name
            // (RtNameNew, TNameNew), not numeric ids.
            x.SetAttribute("rtIdNew", RtNameNew);
            x.SetAttribute("tIdNew", TNameNew);
            x.SetAttribute("JointType", "0");
            x.SetAttribute("JointNum", "0");
            x.SetAttribute("JointNumType", "0");
            x.SetAttribute("ifJointData", IfJointData ? "1" : "0");
            // One attribute set serves both task kinds: InTask writes its From values and every
            // other type writes its New values. Non-transfer types therefore write "" or "0".
            x.SetAttribute("NewrtId", TType == CESEnum_wfTaskType.InTask ? RtIdFrom : RtIdNew);
            x.SetAttribute("pIdNew", (TType == CESEnum_wfTaskType.InTask ? PIdFrom : PIdNew).ToString());
            x.SetAttribute("NewtId", (TType == CESEnum_wfTaskType.InTask ? TIdFrom : TIdNew).ToString());
            x.SetAttribute("saveCaption", SaveCaption);
            x.SetAttribute("savePrompt", SavePrompt);
            x.SetAttribute("QuickOpen", QuickOpen ? "1" : "0");
            x.SetAttribute("commitByData", CommitByData ? "1" : "0");
            x.SetAttribute("CommitByDataExecRuleQry", CommitByDataExecRuleQry ? "1" : "0");
            x.SetAttribute("logoutAfterCommit", LogoutAfterCommit ? "1" : "0");
            x.SetAttribute("saveRetData", SaveRetData ? "1" : "0");
            x.SetAttribute("backData", BackData ? "1" : "0");
            x.SetAttribute("noTempSave", NoTempSave ? "1" : "0");
            x.SetAttribute("prtEnabled", PrtEnabled ? "1" : "0");
            x.SetAttribute("CanBatchDealWi", CanBatchDealWi ? "1" : "0");
            x.SetAttribute("PrtReadEnabled", PrtReadEnabled ? "1" : "0");
            x.SetAttribute("SubmitByMail", SubmitByMail ? "1" : "0");
            x.SetAttribute("OtherVisible", OtherVisible ? "1" : "0");
            x.SetAttribute("PrintTimes", PrintTimes.ToString());
            x.SetAttribute("TodoUserCanDel", TodoUserCanDel ? "1" : "0");
            x.SetAttribute("SenderIsSelfAutoCommit", SenderIsSelfAutoCommit ? "1" : "0");
            x.SetAttribute("CommitByCond", CommitByCond ? "1" : "0");
            x.SetAttribute("CommitByCondDesc", CommitByCondDesc);
            x.SetAttribute("CommitByCondExecRuleQry", CommitByCondExecRuleQry ? "1" : "0");
            //截止时间
            XmlElement x1 = null;
            x1 = doc.CreateElement("DeadLine");
            x.AppendChild(x1);
            x1.SetAttribute("ifDeadLine", ((int)DLType.IfDeadLine).ToString());
            x1.SetAttribute("tdUnit", ((int)DLType.TdUnit).ToString());
            x1.SetAttribute("tdNum", DLType.TdNum.ToString());
            x1.SetAttribute("dlDay", DLType.DlDay.ToString());
            x1.SetAttribute("dlWk", DLType.DlWk.ToString());
            x1.SetAttribute("dlTime", DLType.DlTime.ToString());
            x1.SetAttribute("ifRemind", ((int)DLType.IfRemind).ToString());
            x1.SetAttribute("rmdUnit", ((int)DLType.RmdUnit).ToString());
            x1.SetAttribute("rmdNum", DLType.RmdNum.ToString());
            x1.SetAttribute("reUnit", ((int)DLType.ReUnit).ToString());
            x1.SetAttribute("reNum", DLType.ReNum.ToString());
            x1.SetAttribute("remindWithMail", DLType.RemindWithMail ? "1" : "0");
            x1.SetAttribute("AutoCommit", DLType.AutoCommit ? "1" : "0");
            x1.SetAttribute("AutoCommitExecRuleQry", DLType.AutoCommitExecRuleQry ? "1" : "0");
            x1.SetAttribute("dlDtName", DLType.DlDtName);
            x1.SetAttribute("dlFldName", DLType.DlFldName);
            x1.SetAttribute("ifRmdTime", DLType.IfRmdTime ? "1" : "0");
            x1.SetAttribute("rmdStartTime", DLType.RmdStartTime.ToString());
            x1.SetAttribute("rmdEndTime", DLType.RmdEndTime.ToString());

            // Sub-elements are appended in the order Auth, Flds, DataTrans, JointConds, Rules,
            // Notices; TaskLoad finds each by element name.
            x.AppendChild(Auth.Auth(doc));
            x.AppendChild(Flds.GetXML(doc));
            x.AppendChild(DataTrans.GetXML(doc));
            x.AppendChild(JointConds.GetXML(doc));
            x.AppendChild(Rules.Rule(doc));
            x.AppendChild(Notices.Notices(doc));
            result = x;
        }
        catch (Exception ex)
        {
            throw ex;
        }

        return result;
    }
    /// <summary>
    /// Fills this task from a "Task" element, falling back to the given defaults for missing
    /// attributes. sRt becomes RtId. The roles, departments, tables and rules passed in resolve
    /// references inside the sub-collections. convert selects which attributes supply a transfer or
    /// delegated task's source ids.
    /// </summary>
    internal void TaskLoad(XmlElement e, string sRt, ESRoles rs, ESDepts ds, ESRtTables rts, cRules rls, bool convert = false)
    {
        // TType is read first because the source-id properties and the Auth and DataTrans branches
        // further down depend on it.
        TType = (CESEnum_wfTaskType)Pubfunc.getNodeAttr(e, "tType", 0);
        TName = Pubfunc.getNodeAttr(e, "tName", "");
        TDesc = Pubfunc.getNodeAttr(e, "tDesc", "");
        ShapeName = Pubfunc.getNodeAttr(e, "shapeName", "");
        Flag = (CESEnum_wftaskCoManner)Pubfunc.getNodeAttr(e, "flag", 0);
        IfReadOnly = (Pubfunc.getNodeAttr(e, "ifReadOnly", 0) != 0);
        ReturnType = (CESEnum_wfTaskReturnType)Pubfunc.getNodeAttr(e, "canReturn", 0);
        IfJointData = (Pubfunc.getNodeAttr(e, "ifJointData", 0) != 0);
        SavePrompt = Pubfunc.getNodeAttr(e, "savePrompt", "");
        SaveCaption = Pubfunc.getNodeAttr(e, "saveCaption", "");
        QuickOpen = (Pubfunc.getNodeAttr(e, "QuickOpen", 0) != 0);
        CommitByData = (Pubfunc.getNodeAttr(e, "commitByData", 0) != 0);
        CommitByDataExecRuleQry = (Pubfunc.getNodeAttr(e, "CommitByDataExecRuleQry", 0) != 0);
        LogoutAfterCommit = (Pubfunc.getNodeAttr(e, "logoutAfterCommit", 0) != 0);
        SaveRetData = (Pubfunc.getNodeAttr(e, "saveRetData", 0) != 0);
        BackData = (Pubfunc.getNodeAttr(e, "backData", 0) != 0);
        NoTempSave = (Pubfunc.getNodeAttr(e, "noTempSave", 0) != 0);
        PrtEnabled = (Pubfunc.getNodeAttr(e, "prtEnabled", 0) != 0);
        CanBatchDealWi = (Pubfunc.getNodeAttr(e, "CanBatchDealWi", 0) != 0);
        PrtReadEnabled = (Pubfunc.getNodeAttr(e, "PrtReadEnabled", 0) != 0);
        // Unlike the other flags, SubmitByMail defaults to on when the attribute is absent,
        // matching the field's initial value of true.
        SubmitByMail = (Pubfunc.getNodeAttr(e, "SubmitByMail", 1) != 0);
        OtherVisible = (Pubfunc.getNodeAttr(e, "OtherVisible", 0) != 0);
        PrintTimes = Pubfunc.getNodeAttr(e, "PrintTimes", 0);
        TodoUserCanDel = (Pubfunc.getNodeAttr(e, "TodoUserCanDel", 0) != 0);
        SenderIsSelfAutoCommit = (Pubfunc.getNodeAttr(e, "SenderIsSelfAutoCommit", 0) != 0);
        CommitByCond = (Pubfunc.getNodeAttr(e, "CommitByCond", 0) != 0);
        CommitByCondDesc = Pubfunc.getNodeAttr(e, "CommitByCondDesc", "");
        CommitByCondExecRuleQry = (Pubfunc.getNodeAttr(e, "CommitByCondExecRuleQry", 0) != 0);
        RtId = sRt;
        if (TType == CESEnum_wfTaskType.transTask || TType == CESEnum_wfTaskType.InTask)
        {
            // In convert mode the numeric source ids come from NewrtId, pIdNew and NewtId, written
            // straight to the shared fields. Otherwise only the source table name is taken from
            // rtIdNew, and the shared fields keep what they held.
            if (convert)
            {
                sRtIdNew = Pubfunc.getNodeAttr(e, "NewrtId", "");
                nPIdNew = Pubfunc.getNodeAttr(e, "pIdNew", 0);
                nTIdNew = Pubfunc.getNodeAttr(e, "NewtId", 0);
            }
            else
            {
                RtNameNew = Pubfunc.getNodeAttr(e, "rtIdNew", "");
            }

            // TNameNew is read in both modes, but only for transfer and InTask tasks.
            TNameNew = Pubfunc.getNodeAttr(e, "tIdNew", "");
        }
        //截止时间
        XmlElement tmpE = (XmlElement)e.SelectSingleNode("DeadLine");
        // Deadline settings are read from the DeadLine child. Units and manners are cast from
        // stored integers; the dates go through Convert.ToDateTime.
        DLType.IfDeadLine = (CESEnum_wfdlType)Pubfunc.getNodeAttr(tmpE, "ifDeadLine", 0);
        DLType.TdUnit = (CESEnum_wftimeUnit)Pubfunc.getNodeAttr(tmpE, "tdUnit", 0);
        DLType.TdNum = Pubfunc.getNodeAttr(tmpE, "tdNum", 0);
        DLType.DlDay = Pubfunc.getNodeAttr(tmpE, "dlDay", 0);
        DLType.DlWk = Pubfunc.getNodeAttr(tmpE, "dlWk", 0);
        DLType.DlTime = Convert.ToDateTime(Pubfunc.getNodeAttr(tmpE, "dlTime", ""));
        DLType.IfRemind = (CESEnum_wfrmdManner)Pubfunc.getNodeAttr(tmpE, "ifRemind", 0);
        DLType.RmdUnit = (CESEnum_wftimeUnit)Pubfunc.getNodeAttr(tmpE, "rmdUnit", 0);
        DLType.RmdNum = Pubfunc.getNodeAttr(tmpE, "rmdNum", 0);
        DLType.ReUnit = (CESEnum_wftimeUnit)Pubfunc.getNodeAttr(tmpE, "reUnit", 0);
        DLType.ReNum = Pubfunc.getNodeAttr(tmpE, "reNum", 0);
        DLType.RemindWithMail = (Pubfunc.getNodeAttr(tmpE, "remindWithMail", 0) != 0);
        DLType.AutoCommit = (Pubfunc.getNodeAttr(tmpE, "AutoCommit", 0) != 0);
        DLType.AutoCommitExecRuleQry = (Pubfunc.getNodeAttr(tmpE, "AutoCommitExecRuleQry", 0) != 0);
        DLType.DlDtName = Pubfunc.getNodeAttr(tmpE, "dlDtName", "");
        DLType.DlFldName = Pubfunc.getNodeAttr(tmpE, "dlFldName", "");
        // The stored table and field names are resolved to a field id through rts. If no match is
        // found, DlRtfId keeps its previous value.
        ESRtField rf = rts.FindFld(DLType.DlDtName, DLType.DlFldName);
        if (rf != null)
            DLType.DlRtfId = rf.Id;
        DLType.IfRmdTime = (Pubfunc.getNodeAttr(tmpE, "ifRmdTime", 0) != 0);
        // By default the reminder window runs from 00:00:00 to 23:59:59, the whole day.
        DLType.RmdStartTime = Convert.ToDateTime(Pubfunc.getNodeAttr(tmpE, "rmdStartTime", "1899-12-31 00:00:00"));
        DLType.RmdEndTime = Convert.ToDateTime(Pubfunc.getNodeAttr(tmpE, "rmdEndTime", "1899-12-31 23:59:59"));
        //任务程序授权
        if (TType == CESEnum_wfTaskType.startTask || (int)TType >= 3)
            Auth.AuthType = CESEnum_wfAuthType.InAuthScopes;
        else
        {
            // Start tasks, and types whose numeric value is 3 or above, get the InAuthScopes
            // authorization without reading an Auth element. Only the remaining types load Auth
            // from XML.
            tmpE = (XmlElement)e.SelectSingleNode("Auth");
            Auth.AuthLoad(tmpE, rs, ds, rts);
        }
        //字段属性设置
        Flds.Clear();
        // Each sub-collection is cleared before it is loaded, so a reused task keeps no entries
        // from a previous load. A missing element leaves the collection empty.
        tmpE = (XmlElement)e.SelectSingleNode("Flds");
        if (tmpE != null)
            Flds.FldLoad(tmpE, rts);
        // DataTrans is loaded only for transfer tasks. It receives RtIdNew, so sRtIdNew must
        // already be set by the branch above. In non-convert mode a new task passes "".
        DataTrans.Clear();
        if (TType == CESEnum_wfTaskType.transTask)
        {
            tmpE = (XmlElement)e.SelectSingleNode("DataTrans");
            if (tmpE != null)
                DataTrans.TransLoad(tmpE, RtIdNew, rts, convert);
        }
        //联合审批，多任务完成方式
        JointConds.Clear();
        tmpE = (XmlElement)e.SelectSingleNode("JointConds");
        if (tmpE != null)
            JointConds.Load(tmpE, rts);

        //规则控制
        Rules.Clear();
        tmpE = (XmlElement)e.SelectSingleNode("Rules");
        // Rules are loaded only when the project rule list is non-empty; otherwise the task ends
        // with no rules even if the XML has some.
        if (rls.Count > 0 && tmpE != null)
            Rules.RuleLoad(tmpE, rls);
        //消息通知
        Notices.Clear();
        tmpE = (XmlElement)e.SelectSingleNode("Notices");
        if (tmpE != null)
            Notices.NoticeLoad(tmpE, rts);
    }

    /// <summary>
    /// Builds, per notice, the tables and fields that its title and body reference. Each notice
    /// type is mapped to a reference kind; deadLine notices map to the deadline email kind.
    /// </summary>
    public Dictionary<Enum_DataRef_RefType, ESType_RuleRelation> GetNoticeRela()
    {
        Dictionary<Enum_DataRef_RefType, ESType_RuleRelation> rr = new Dictionary<Enum_DataRef_RefType, ESType_RuleRelation>();
        ESType_RuleRelation r;
        // Each notice gets a new relation object, so references from different notices never mix.
        foreach (CESType_wftNotice t in Notices)
        {
            r = new ESType_RuleRelation();
            LoadRela(t.NoticeTitle, ref r);
            LoadRela(t.NoticeSpec, ref r);

            // Notice types outside these six cases are skipped. Dictionary.Add throws if two
            // notices map to the same reference kind.
            switch (t.NoticeType)
            {
                case CESEnum_wftNoticeType.Todo:
                    rr.Add(Enum_DataRef_RefType.eRefInToDoEmailNotify, r);
                    break;

                case CESEnum_wftNoticeType.deadLine:
                    rr.Add(Enum_DataRef_RefType.eRefInDeadLineEmailNotify, r);
                    break;

                case CESEnum_wftNoticeType.done:
                    rr.Add(Enum_DataRef_RefType.eRefInDoneEmailNotify, r);
                    break;

                case CESEnum_wftNoticeType.sms:
                    rr.Add(Enum_DataRef_RefType.eRefInToDoSmsNotify, r);
                    break;
                case CESEnum_wftNoticeType.news:
                    rr.Add(Enum_DataRef_RefType.eRefInToDoNewsNotify, r);
                    break;
                case CESEnum_wftNoticeType.wxAndding:
                    rr.Add(Enum_DataRef_RefType.eRefInToDoWxAndDingNotify, r);
                    break;

            }
        }
        return rr;
    }
    /// <summary>
    /// Collects every &lt;T…F…&gt; reference found in val; a null or empty val adds nothing.
    /// </summary>
    private void LoadRela(string val, ref ESType_RuleRelation r)
    {
        if (string.IsNullOrEmpty(val))
            return;
        System.Text.RegularExpressions.MatchCollection mC = m_RfRegex.Matches(val);
        for (int i = 0; i < mC.Count; i++)
        {
            // Group 1 is the table number and group 2 the field number. For example, "<T12.F7>"
            // appends "12" to RelaRtts and "7" to RelaRtfs, each a comma-separated list.
            Pubfunc.f_appItemToList(mC[i].Groups[1].Value, ref r.RelaRtts, ",", false);
            Pubfunc.f_appItemToList(mC[i].Groups[2].Value, ref r.RelaRtfs, ",", false);
        }
    }
    //转入任务的转出方数据表
    string sRtIdNew = "";
    /// <summary>
    /// 前指任务
    /// </summary>
    public string PrevTIds = "";
    /// <summary>
    /// 后续跳转
    /// </summary>
    public string NextTIds = "";
    /// <summary>
    /// 此结点前置结点数量
    /// </summary>
    public int PrevCount
    {
        // Counts comma-separated entries: "" gives 0 and "3,5" gives 2.
        get
        {
            if (string.IsNullOrEmpty(PrevTIds)) return 0;
            return PrevTIds.Split(',').Length;
        }
    }
    /// <summary>
    /// 此结点后续结点数量
    /// </summary>
    public int NextCount
    {
        get
        {
            if (string.IsNullOrEmpty(NextTIds)) return 0;
            return NextTIds.Split(',').Length;
        }
    }

    /// <summary>
    /// 工程内的结点编码
    /// </summary>
    public string RtId = "";
    /// <summary>
    /// 结点的名称
    /// </summary>
    public string RtName = "";
    /// <summary>
    /// The pattern is shared by all tasks and captures two digit runs, used by LoadRela as table
    /// and field numbers.
    /// </summary>
    static Regex m_RfRegex = new Regex("<T(\\d+).F(\\d+)>");
    /// <summary>
    /// 流程任务名称
    /// </summary>
    public string TName = "";
    /// <summary>
    /// 流程任务描述
    /// </summary>
    public string TDesc = "";
    /// <summary>
    /// 工程格式设置的结点样式名称
    /// </summary>
    public string ShapeName = "";
    /// <summary>
    /// 保存前提示信息
    /// </summary>
    public string SavePrompt = "";
    /// <summary>
    /// Round-trips through the saveCaption attribute, alongside SavePrompt.
    /// </summary>
    public string SaveCaption = "";
    /// <summary>
    /// 允许消息通知
    /// </summary>
    public bool SubmitByMail = true;
    /// <summary>
    /// 结点提交条件时执行SQL的条件
    /// </summary>
    public string CommitByCondSpec = "";
    /// <summary>
    /// 联合审批
    /// </summary>
    public bool IfJointData;
}
/// <summary>
/// 工程流程任务的集合
/// </summary>
public class cWfTasks : BOList<cWfTask>
{
    /// <summary>
    /// 工程流程任务数量（未删除）
    /// </summary>
    public int RealCount
    {
        // Counts only tasks whose IfDel is false. Deleted tasks stay in the list, so this can be
        // smaller than the list's own count.
        get
        {
            int n = 0;
            foreach (cWfTask b in this)
            {
                if (!b.IfDel)
                    n++;
            }
            return n;
        }
    }
    /// <summary>
    /// The key is computed once, when the task is added, from sID. Setting IfDel later does not
    /// rekey the entry. TId is passed to the base Add as well.
    /// </summary>
    public void Add(cWfTask item)
    {
        string key = item.sID;
        Add(key, item, item.TId);
    }
    /// <summary>
    /// Writes a "Tasks" element with one child per task; deleted tasks are left out, so they
    /// disappear from the saved XML.
    /// </summary>
    internal XmlElement Tasks(XmlDocument doc)
    {
        XmlElement result;

        try
        {
            XmlElement x = doc.CreateElement("Tasks");
            foreach (cWfTask b in this)
            {
                if (!b.IfDel)
                    x.AppendChild(b.TaskXML(doc));
            }
            result = x;
        }
        catch (Exception ex)
        {
            throw ex;
        }

        return result;
    }
    /// <summary>
    /// Matches the XML's children to existing tasks by their tName attribute. A match is removed,
    /// reloaded and re-added, which keeps the same object and any fields TaskLoad does not set,
    /// such as TId and PrevTIds. Unmatched children become new tasks.
    /// </summary>
    internal void TasksLoad(XmlElement doc, string sRt, ESRoles rs, ESDepts ds, ESRtTables rts, cRules rlrs, bool convert = false)
    {
        string sID = "";
        cWfTask wt = null;
        foreach (XmlElement e in doc.ChildNodes)
        {
            sID = Pubfunc.getNodeAttr(e, "tName", "");
            if (ContainsKey(sID))
            {
                // The existing task is removed before reloading because its key may need to
                // change, and Add would otherwise meet the old entry.
                wt = Item(sID);
                Remove(sID);
            }
            else
                wt = new cWfTask();

            wt.TaskLoad(e, sRt, rs, ds, rts, rlrs, convert);
            Add(wt);
        }
        //判断，若流程结点没有新生成，则表示该结点已删除，置为已删除
        XmlNode tmpEls = null;
        // Second pass: a task whose TName appears on no "Task" element was dropped from the XML
        // and is flagged deleted. For example, if the list holds A and B and the XML holds A and
        // C, then A is reloaded, C is created and B is marked deleted.
        foreach (cWfTask wt1 in this)
        {
            tmpEls = null;
            foreach (XmlElement e in doc.ChildNodes)
            {
                // Only elements named "Task" count here, and the comparison uses the raw tName
                // attribute against the name TaskLoad stored.
                if (e.Name == "Task" && e.GetAttribute("tName") == wt1.TName)
                {
                    tmpEls = e;
                    break;
                }
            }
            if (tmpEls == null)
                wt1.IfDel = true;
        }
    }
}
/// <summary>
/// 工作流自发自办的设置
/// </summary>
public class CESType_WFSelfAci
{
    /// <summary>
    /// Each target is stored as a numeric id next to its display name: role, department scope with
    /// department ids and names, and user.
    /// </summary>
    public int AuthBy;
    public int RoleId;
    public string RoleName = "";
    public int DeptScope;
    public string DeptIds = "";
    public string DeptNames = "";
    public int UserId;
    public string UserName = "";
}

/// <summary>
/// A BOList of self-handling entries with no members of its own; all behavior comes from BOList.
/// </summary>
public class cWfSelfAcl : BOList<CESType_WFSelfAci>
{

}
