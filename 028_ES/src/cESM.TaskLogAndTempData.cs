/*
 * Sends failure notices for scheduled tasks, copies case data into local temporary tables, works
 * out which fields an automatic fill may write, and saves every stored definition again. It also
 * holds the per-instance state and caches that the rest of cESM shares, and it defines the map,
 * node and line items. NotifyTaskExecErr reads the failure-notice settings, picks the recipients
 * and pushes messages into the IM, mail and SMS queues, all inside one transaction on m_oDba.
 * RepCaseData2local and GetAiFillFlds work on localDba, and GetAiFillFlds also reads the shared
 * fillState. ResaveSpec loads the definitions through st and writes them back in several batches,
 * each committed on its own. The map classes record their keys as loaded in RefreshByDB_, so the
 * loaded key stays at hand after later edits.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Net.Sockets;

using Newtonsoft.Json;

using System.Web;
using System.Web.Services;
using System.Xml;

using CLDBCommon;
using ClESNfs;

using ICSharpCode.SharpZipLib.Zip;

public partial class cESM: BaseDBOperator
{
    /// <summary>
    /// Local database helper; GetAiFillFlds uses it to prepare rtId's templates before reading that
    /// template's tables from localDba.
    /// </summary>
    LocalDB localDB = new LocalDB();

    #region  AddLog

    /// <summary>
    /// Sends msg about a failed task to chosen users by IM notice, email and SMS, as the
    /// TaskErrRemind XML in the system setting configures for taskType. It returns silently when no
    /// reminder XML is set, when the task type has no item, or when no channel or recipient group
    /// is switched on. It also returns silently when no application or user is found. When db is
    /// empty, the first application is used and only user 1 is notified, though at least one
    /// recipient flag must still be on.
    /// </summary>
    public void NotifyTaskExecErr(int taskId, CESEnum_AutoTaskType taskType, string db, int creatorId, string msg)
    {
        try
        {
            XmlDocument xdoc = new XmlDocument();
            XmlElement xe;

            
            ESSysSettingRepo oSysSRepo = new ESSysSettingRepo();
            oSysSRepo.Connect(this.m_oConnState, "", "");
            // The system setting row holds both the TaskErrRemind XML and the global UseIm,
            // UseSmtp and UseSms switches that are checked for each user below.
            cESSysSetting oSysSetting = oSysSRepo.GetOne();
            if (string.IsNullOrEmpty(oSysSetting.TaskErrRemind))
            {
                return;
            }
            xdoc.LoadXml(oSysSetting.TaskErrRemind);
            xe = (XmlElement)xdoc.SelectSingleNode("taskTypes");
            // Selects the item whose taskType attribute equals the enum's integer value; an enum
            // value of 3, for example, selects item[@taskType='3']. If the root is not taskTypes,
            // xe is null and this call throws into the catch below.
            XmlNode xItem = xe.SelectSingleNode(string.Format("item[@taskType='{0}']",(int)taskType));
            if (xItem == null)
            {
                return;
            }
            // Each switch reads an attribute as a number that defaults to 0 when absent; only the
            // value 1 turns it on.
            bool useNotice = Pubfunc.getNodeAttr(xItem, "news", 0) == 1;
            bool useEmail = Pubfunc.getNodeAttr(xItem, "email", 0) == 1;
            bool useSms = Pubfunc.getNodeAttr(xItem, "sms", 0) == 1;
            bool sendAdmin = Pubfunc.getNodeAttr(xItem, "sendToAdmin", 0) == 1;
            bool sendCreator = Pubfunc.getNodeAttr(xItem, "sendToCreator", 0) == 1;
            bool sendOther = Pubfunc.getNodeAttr(xItem, "sendToOtherAdmin", 0) == 1;
            if (!useNotice && !useEmail && !useSms)
            {
                return;
            }
            if (!sendAdmin && !sendCreator && !sendOther)
            {
                return;
            }

            // connState gets the target db before each user repository connects, so the user
            // lookups run against that application's database.
            CESTypeConnState connState = this.m_oConnState;
            ESUserRepo oUserRepo = new ESUserRepo();
            ESUsers ums = null;

            //取应用
            ESApplicationRepo appRepo = new ESApplicationRepo();
            appRepo.Connect(this.m_oConnState, "", "");
            cESApplication sApp = null;
            if (string.IsNullOrEmpty(db))
            {
                //取第一个可用应用：主要用于从命令行启动的任务

                cESApplications sApps = appRepo.GetList("");
                if (sApps == null)
                {
                    return;
                }
                if (sApps.Count == 0)
                {
                    return;
                }
                // Index 0 of the unfiltered application list is taken; with no application at all
                // the method ends.
                sApp = sApps.Item(0);
                connState.db = sApp.Db;
                oUserRepo.Connect(connState, "", "");
                // In this branch user id 1 is the sole recipient, and the recipient flags do not
                // add anyone.
                ESUser uma = oUserRepo.GetOne(1);
                ums = new ESUsers();
                ums.Add(uma);
            }
            else
            {
                connState.db = db;
                oUserRepo.Connect(connState, "", "");
                // sIds collects recipient ids as a comma list through f_appItemToList, and one
                // GetUserInfos call resolves the list to users.
                string sIds = "";
                if (sendAdmin)
                {
                    // sendToAdmin adds user id 1.
                    Pubfunc.f_appItemToList("1", ref sIds, ",", false);
                }
                if (sendCreator)
                {
                    // A creatorId of 0 falls back to user 1, so a task without a creator still
                    // notifies that user.
                    if (creatorId == 0)
                    {
                        creatorId = 1;
                    }
                    Pubfunc.f_appItemToList(creatorId.ToString(), ref sIds, ",", false);
                }
                if (sendOther)
                {
                    // Every user of the Administrators group is added by id. ums is replaced by
                    // the GetUserInfos result below, so this list only supplies ids.
                    ums = oUserRepo.GetList("Administrators");
                    foreach (ESUser um in ums)
                    {
                        Pubfunc.f_appItemToList(um.Id.ToString(), ref sIds, ",", false);
                    }
                }
                if (string.IsNullOrEmpty(sIds))
                {
                    return;
                }
                // The application row supplies the AppId stamped on every queued message.
                sApp = appRepo.GetOne(db);

                if (sApp == null)
                {
                    return;
                }
                ums = oUserRepo.GetUserInfos(sIds);
                if (ums == null || ums.Count == 0)
                {
                    return;
                }
            }
            
            // For each recipient, a channel is used only when both the system-wide switch and the
            // task type's own flag are on.
            foreach (ESUser um in ums)
            {
                if (oSysSetting.UseIm)
                {
                    if (useNotice)
                    {
                        // Each queue joins this object's transaction, so its rows are written only
                        // by the commit after the loop.
                        ESImQ oImQ = new ESImQ();
                        oImQ.JoinTrans(this);
                        CESType_Im sent = new CESType_Im();
                        sent.AppId = sApp.AppId;
                        sent.ImBody = msg;
                        sent.TaskId = taskId;
                        sent.UserId = um.Id;
                        sent.UserName = um.Name;
                        sent.UserLogin = um.Login;
                        sent.CreTime = System.DateTime.Now;
                        sent.SendTime = System.DateTime.Now;
                        sent.SourceType = CESEnum_ImQSourceType.taskExecErr;
                        sent.Target = CESEnum_ImQTarget.client;
                        sent.FromDisp = "system";
                        oImQ.Push(sent, true, false);
                    }
                }
                if (oSysSetting.UseSmtp)
                {
                    if (useEmail)
                    {
                        // Users with no email address, or with one that IsMail rejects, get no
                        // mail.
                        if (!string.IsNullOrEmpty(um.Email) && Pubfunc.IsMail(um.Email))
                        {
                            ESMailQ oMailQ = new ESMailQ();
                            oMailQ.JoinTrans(this);
                            CESType_mail sent = new CESType_mail();
                            sent.AppId = sApp.AppId;
                            sent.Body = msg;
                            sent.EmType = CESEnum_mailType.emQryRmd;
                            sent.MailTo = um.Email;
                            // The subject is a localized string loaded by resource key, with the
                            // given Chinese text as its default.
                            sent.Subject = ResourceExternal.LoadResString("53173", "定时任务失败提醒");
                            sent.State = CESEnum_mailState.mailWait;
                            sent.CreTime = System.DateTime.Now;
                            oMailQ.Push(sent, this.m_oDba);
                        }
                    }
                }
                if (oSysSetting.UseSms)
                {
                    if (useSms)
                    {
                        // Users without a mobile number get no SMS.
                        if (!string.IsNullOrEmpty(um.MobilePhone))
                        {
                            ESSmsQ oSmQ = new ESSmsQ();
                            oSmQ.JoinTrans(this);
                            CESType_SmSend sm = new CESType_SmSend();
                            sm.AppId = sApp.AppId;
                            sm.MobilePhone = um.MobilePhone;
                            sm.UserId = um.Id;
                            // SMS text is cut to 500 characters; a 620-character message sends
                            // only its first 500.
                            sm.SmText = msg.Length > 500 ? msg.Substring(0, 500) : msg;
                            sm.SmType = CESEnum_SmType.smQryRmd;
                            sm.State = CESEnum_SmState.smwait;
                            sm.RelaId = "";
                            sm.Pri = 1;
                            sm.UserName = um.Name;
                            sm.CreTime = System.DateTime.Now;
                            oSmQ.Push(sm);
                        }
                    }
                }
            }
            // One commit writes all the queued IM, mail and SMS rows together. Any exception
            // before this point lands in the empty catch, and the method ends with nothing
            // reported to the caller.
            this.m_oDba.CommitTrans();
        }
        catch
        {
        }
    }
    #endregion

    #region  临时数据表

    /// <summary>
    /// Copies case rcId, with the optional work item wiId, into local temporary tables under a new
    /// random key that is returned in kk. RefreshTmp(rtId, true) runs before LoadCaseTables writes
    /// under that key. When rttId is positive, the rows of that table stored under kk whose rn
    /// differs from rn are deleted. For example, rttId 12 and rn 3 keep only row number 3 of table
    /// 12 under the new kk.
    /// </summary>
    public void RepCaseData2local(string rtId, string rcId, ref string kk,int rttId=0,int rn=0, string wiId = "")
    {
        // Table definitions are read first so that rttId can be looked up after the load.
        ESRtTables rts = this.GetRtTables(rtId);
        kk = Pubfunc.GetRndName();
        RefreshTmp(rtId, true);
        LoadCaseTables(kk, rtId, rcId, wiId, false, true);
        if (rttId > 0)
        {
            ESRtTable srt = rts.ItemById(rttId);
            BOTable table = srt.GetBOTable();
            table.JoinTrans(this.localDba);
            // Both filters apply together: only rows with this kk and an rn other than the given
            // one are removed, so rows stored under other keys are untouched.
            table.SetFilter("kk", kk);
            //刷新重复的老记录
            table.SetFilter("rn", rn, "<>");
            if (!table.Delete(true))
            {
                ThrowError(table.ErrInfo);
            }
        }
        // The delete and the copied data are committed together on localDba. If the commit fails, an
        // error is thrown.
        if (!this.localDba.CommitTrans())
        {
            ThrowError(this.localDba.errDescription);
        }
    }

    /// <summary>
    /// Returns, as strings, the ids of fields that an automatic fill may write for template rtId
    /// and user userId. The result is fillState.FillFldIds minus the locked fields and minus every
    /// auto-id or system-variable field. A FillFldIds of "*" stands for every field of every table;
    /// any other value is a comma list of ids.
    /// </summary>
    public List<string> GetAiFillFlds(string rtId, int userId)
    {
        bool isHis = false;

        // PrepareTemplates readies rtId's templates in the local store before its tables are read
        // from localDba.
        this.localDB.PrepareTemplates(rtId, ref isHis);

        ESRtTableRepo oRtRepo = new ESRtTableRepo();
        ESRtTables rts = oRtRepo.GetAll_Local(rtId, this.localDba, CESEnum_TabStyle.unknown, false, false, false);
        // A null table list is an error, and ThrowError receives the repository's message.
        if (rts == null)
        {
            ThrowError(oRtRepo.ErrInfo);
        }

        //取工作流任务中的下级附属单元id
        int slrtId = 0;
        cWorkflowRepo oWIRepo = new cWorkflowRepo();
        oWIRepo.Connect(this.localDba);
        bool bWin = oWIRepo.HasWorkflow(rtId, true);
        // When a workflow exists, the subordinate unit id is the TId of the task that GetWfTask
        // returns for (rtId, 0); otherwise it stays 0.
        if (bWin)
        {
            cWfTask oWiTask = oWIRepo.GetWfTask(rtId, 0);
            slrtId = oWiTask.TId;
        }
        // InitLockAndHiddenInf runs first with the user and unit id. GetLockedFlds then returns
        // the locked field ids as a comma string, or an empty one.
        InitLockAndHiddenInf(rtId, userId, slrtId, false);
        string ss = GetLockedFlds(rtId, fillState.FillFldIds);
        List<string> exceptFldIds = new List<string>();

        if (!string.IsNullOrEmpty(ss))
        {
            exceptFldIds.AddRange(ss.Split(','));
        }
        foreach (ESRtTable trt in rts)
        {
            foreach (ESRtField fld in trt.Fields)
            {
                // Auto-id and system-variable fields are always excluded, even when FillFldIds
                // names them.
                if (fld.StdType == CESEnum_StdType.stdAutoId || fld.StdType == CESEnum_StdType.stdSysvar)
                {
                    exceptFldIds.Add(fld.Id.ToString());
                }
            }
        }
        if (fillState.FillFldIds == "*")
        {
            List<string> retFlds = new List<string>();
            foreach (ESRtTable trt in rts)
            {
                // Every field not excluded is returned, in table order and then field order.
                foreach (ESRtField fld in trt.Fields.Where(a => !exceptFldIds.Contains(a.Id.ToString())))
                {
                    retFlds.Add(fld.Id.ToString());
                }
            }
            return retFlds;
        }
        else
        {
            // Except yields the distinct ids not in the excluded list, and the empty entry left by
            // a trailing or doubled comma is dropped. For example, "5,7,7,9," with 7 locked gives
            // 5 and 9, and an empty FillFldIds gives an empty list.
            var missing = fillState.FillFldIds.Split(',').Except(exceptFldIds);
            return missing.Where(a => !string.IsNullOrEmpty(a)).ToList();
        }
    }

    /// <summary>
    /// 重新保存表、任务、下拉、模板、规则、指标及查询的定义
    /// </summary>
    /// <returns></returns>
    internal bool ResaveSpec()
    {
        // Saves every stored definition again by loading each object and saving it as loaded. It
        // returns true only when the final query batch commits. Each batch commits on its own, so
        // a failure in a later batch leaves the earlier batches saved. Every failure goes through
        // ThrowError, and any exception ends in the catch, which records it and returns false.
        // ClearErr first drops an error left over from an earlier call.
        ClearErr();
        // bTrans tracks whether a transaction is open. BeginTrans and CommitTrans update it by
        // ref, and finally passes it to EndTrans, so a throw in the middle of a batch still
        // reaches EndTrans.
        bool bTrans = false;
        try
        {
            ESRtTableRepo oRtRepo = new ESRtTableRepo();
            oRtRepo.Connect(st, "", "");
            CESType_FilterRtTable rtFilter = new CESType_FilterRtTable();
            ESRtTables rts = oRtRepo.GetAll(rtFilter, true, false, true, true);
            if (rts == null)
            {
                ThrowError(oRtRepo.ErrInfo);
            }
            List<ESAttchField> attchFlds = new List<ESAttchField>();
            // Table info and table fields are saved before any BeginTrans here, outside the
            // batched transactions.
            if (!SaveTabsInfo(ref rts))
            {
                ThrowError(ErrInfo);
            }
            // Attached fields from every table are gathered here and saved together after the
            // loop.
            for (int i = 0; i < rts.Count; i++)
            {
                ESRtTable srt = rts.Item(i);
                if (!SaveTabFlds(ref srt, ref rts))
                {
                    ThrowError(ErrInfo);
                }
                attchFlds.AddRange(srt.AttchFields);
            }
            if (attchFlds.Count > 0)
            {
                ESAttchFieldRepo oAttchRepo = new ESAttchFieldRepo();
                oAttchRepo.Connect(st, "", "");
                if (!oAttchRepo.Save(attchFlds))
                {
                    ThrowError(oAttchRepo.ErrInfo);
                }
            }

            //任务
            BeginTrans(ref bTrans);
            // First batch: delete tasks, template reminders, resave tasks and init-data tasks are
            // each reloaded and saved in one transaction.
            ESDelTaskRepo oDelTaskRepo = new ESDelTaskRepo();
            oDelTaskRepo.JoinTrans(this);
            ESDelTasks delTasks = oDelTaskRepo.GetAll();
            if (delTasks == null)
            {
                ThrowError(oDelTaskRepo.ErrInfo);
            }
            for (int i = 0; i < delTasks.Count; i++)
            {
                ESDelTask delTask = delTasks.Item(i);
                if (!oDelTaskRepo.Save(ref delTask))
                {
                    ThrowError(oDelTaskRepo.ErrInfo);
                }
            }
            cTmpRmdRepo oRmdRepo = new cTmpRmdRepo();
            oRmdRepo.JoinTrans(this);
            List<cTmpRmd> rmds = oRmdRepo.GetAll("");
            if (rmds == null)
            {
                ThrowError(oRmdRepo.ErrInfo);
            }
            for (int i = 0; i < rmds.Count; i++)
            {
                cTmpRmd rmd = rmds[i];
                if (!oRmdRepo.Save(ref rmd))
                {
                    ThrowError(oRmdRepo.ErrInfo);
                }
            }
            ESResaveTaskRepo oResaveRepo = new ESResaveTaskRepo();
            oResaveRepo.JoinTrans(this);
            ESResaveTasks resaveTasks = oResaveRepo.GetAll();
            if (resaveTasks == null)
            {
                ThrowError(oResaveRepo.ErrInfo);
            }
            for (int i = 0; i < resaveTasks.Count; i++)
            {
                ESResaveTask resaveTask = resaveTasks.Item(i);
                if (!oResaveRepo.Save(ref resaveTask))
                {
                    ThrowError(oResaveRepo.ErrInfo);
                }
            }
            ESInitDataTaskRepo oInitRepo = new ESInitDataTaskRepo();
            oInitRepo.JoinTrans(this);
            ESInitDataTasks initTasks = oInitRepo.GetAll();
            if (initTasks == null)
            {
                ThrowError(oInitRepo.ErrInfo);
            }
            for (int i = 0; i < initTasks.Count; i++)
            {
                ESInitDataTask initTask = initTasks.Item(i);
                if (!oInitRepo.Save(ref initTask))
                {
                    ThrowError(oInitRepo.ErrInfo);
                }
            }
            // A failed commit reports dba's error description.
            if (!CommitTrans(ref bTrans))
            {
                ThrowError(dba.errDescription);
            }

            //下拉、树、列表、表单控件
            BeginTrans(ref bTrans);
            // Second batch: dropdowns, trees, lists and form controls are each loaded by their
            // stdType and written back with Update.
            ESStdDropdownRepo oDropRepo = new ESStdDropdownRepo();
            oDropRepo.JoinTrans(this);
            CESType_FilterDropdown dropFilter = new CESType_FilterDropdown();
            dropFilter.stdType = CESEnum_StdType.stdDropdown;
            ESStdDropdowns drops = oDropRepo.GetAll(dropFilter, true);
            if (drops == null)
            {
                ThrowError(oDropRepo.ErrInfo);
            }
            for (int i = 0; i < drops.Count; i++)
            {
                ESStdDropdown drop = drops.Item(i);
                if (!oDropRepo.Update(ref drop))
                {
                    ThrowError(oDropRepo.ErrInfo);
                }
            }
            ESStdTreeRepo oTreeRepo = new ESStdTreeRepo();
            oTreeRepo.JoinTrans(this);
            CESType_FilterDropdown treeFilter = new CESType_FilterDropdown();
            treeFilter.stdType = CESEnum_StdType.stdTree;
            ESStdTrees trees = oTreeRepo.GetAll(treeFilter, true, false);
            if (trees == null)
            {
                ThrowError(oTreeRepo.ErrInfo);
            }
            for (int i = 0; i < trees.Count; i++)
            {
                ESStdTree tree = trees.Item(i);
                if (!oTreeRepo.Update(ref tree))
                {
                    ThrowError(oTreeRepo.ErrInfo);
                }
            }
            ESStdListRepo oListRepo = new ESStdListRepo();
            oListRepo.JoinTrans(this);
            CESType_FilterDropdown listFilter = new CESType_FilterDropdown();
            listFilter.stdType = CESEnum_StdType.stdList;
            ESStdLists lists = oListRepo.GetAll(listFilter, true, false);
            if (lists == null)
            {
                ThrowError(oListRepo.ErrInfo);
            }
            for (int i = 0; i < lists.Count; i++)
            {
                ESStdList list = lists.Item(i);
                if (!oListRepo.Update(ref list))
                {
                    ThrowError(oListRepo.ErrInfo);
                }
            }
            ESStdFormControlRepo oCtrlRepo = new ESStdFormControlRepo();
            oCtrlRepo.JoinTrans(this);
            CESType_FilterDropdown ctrlFilter = new CESType_FilterDropdown();
            ctrlFilter.stdType = CESEnum_StdType.stdFormControl;
            ESStdFormControls ctrls = oCtrlRepo.GetAll(ctrlFilter, true);
            if (ctrls == null)
            {
                ThrowError(oCtrlRepo.ErrInfo);
            }
            for (int i = 0; i < ctrls.Count; i++)
            {
                ESStdFormControl ctrl = ctrls.Item(i);
                if (!oCtrlRepo.Update(ref ctrl))
                {
                    ThrowError(oCtrlRepo.ErrInfo);
                }
            }
            if (!CommitTrans(ref bTrans))
            {
                ThrowError(dba.errDescription);
            }

            //字段的非空条件、链接及格式
            BeginTrans(ref bTrans);
            // Third batch: for each field, the not-null condition is saved only when it has text,
            // the link only when LinkType is non-zero, and the data format only when one is set.
            // Attached fields get their link and format saved under the same tests.
            ESRtFieldRepo oFldRepo = new ESRtFieldRepo();
            oFldRepo.JoinTrans(this);
            ESAttchFieldRepo oFldAttchRepo = new ESAttchFieldRepo();
            oFldAttchRepo.JoinTrans(this);
            foreach (ESRtTable trt in rts)
            {
                for (int i = 0; i < trt.Fields.Count; i++)
                {
                    ESRtField fld = trt.Fields.Item(i);
                    if (!string.IsNullOrEmpty(fld.NotNullCond.Cond) && !oFldRepo.SaveNotNullCond(ref fld))
                    {
                        ThrowError(oFldRepo.ErrInfo);
                    }
                    if (fld.LinkType != 0 && !oFldRepo.SaveLink(ref fld))
                    {
                        ThrowError(oFldRepo.ErrInfo);
                    }
                    if (!string.IsNullOrEmpty(fld.DataFormat) && !oFldRepo.SaveDataFormat(fld))
                    {
                        ThrowError(oFldRepo.ErrInfo);
                    }
                }
                for (int i = 0; i < trt.AttchFields.Count; i++)
                {
                    ESAttchField attchFld = trt.AttchFields[i];
                    if (attchFld.LinkType != 0 && !oFldAttchRepo.SaveLink(attchFld))
                    {
                        ThrowError(oFldAttchRepo.ErrInfo);
                    }
                    if (!string.IsNullOrEmpty(attchFld.DataFormat) && !oFldAttchRepo.SaveDataFormat(attchFld.Id, attchFld.DataFormat))
                    {
                        ThrowError(oFldAttchRepo.ErrInfo);
                    }
                }
            }
            if (!CommitTrans(ref bTrans))
            {
                ThrowError(dba.errDescription);
            }

            //模板、工作流及通知
            BeginTrans(ref bTrans);
            // Fourth batch: each template's properties, its workflow when it has one, and its
            // notice.
            cTmpRepo oTmpRepo = new cTmpRepo();
            oTmpRepo.JoinTrans(this);
            cWorkflowRepo oWfRepo = new cWorkflowRepo();
            oWfRepo.JoinTrans(this);
            ESTmpNoticeRepo oNoticeRepo = new ESTmpNoticeRepo();
            oNoticeRepo.JoinTrans(this);
            cTmps tmps = oTmpRepo.GetAll("", 0, "", false);
            if (tmps == null)
            {
                ThrowError(oTmpRepo.ErrInfo);
            }
            for (int i = 0; i < tmps.Count; i++)
            {
                cTmp tmp = tmps.Item(i);
                if (!oTmpRepo.UpdateProp(ref tmp, true, false, false, false))
                {
                    ThrowError(oTmpRepo.ErrInfo);
                }
                // A workflow that HasWorkflow reports but GetOne cannot load is an error.
                if (oWfRepo.HasWorkflow(tmp.RtId, false))
                {
                    cWorkflow wf = oWfRepo.GetOne(tmp.RtId, false, false, false, false);
                    if (wf == null)
                    {
                        ThrowError(oWfRepo.ErrInfo);
                    }
                    if (!oWfRepo.Save(ref wf))
                    {
                        ThrowError(oWfRepo.ErrInfo);
                    }
                }
                ESTmpNotice notice = oNoticeRepo.GetOne(tmp.RtId);
                if (notice == null)
                {
                    ThrowError(oNoticeRepo.ErrInfo);
                }
                // A null notice is an error, while a notice with an empty RtId is skipped rather
                // than saved.
                if (!string.IsNullOrEmpty(notice.RtId) && !oNoticeRepo.Save(ref notice))
                {
                    ThrowError(oNoticeRepo.ErrInfo);
                }
            }
            if (!CommitTrans(ref bTrans))
            {
                ThrowError(dba.errDescription);
            }

            //规则
            BeginTrans(ref bTrans);
            cRuleBaseRepo oRuleRepo = new cRuleBaseRepo();
            oRuleRepo.JoinTrans(this);
            // Fifth batch: the rule repository saves all rules again by itself.
            if (!oRuleRepo.ResaveAll())
            {
                ThrowError(oRuleRepo.ErrInfo);
            }
            if (!CommitTrans(ref bTrans))
            {
                ThrowError(dba.errDescription);
            }

            //指标
            BeginTrans(ref bTrans);
            // Sixth batch: every KPI is saved with the flag set to false.
            MbKpiRepository oKpiRepo = new MbKpiRepository();
            oKpiRepo.JoinTrans(this);
            List<MbKpi> kpis = oKpiRepo.GetAll("");
            if (kpis == null)
            {
                ThrowError(oKpiRepo.ErrInfo);
            }
            for (int i = 0; i < kpis.Count; i++)
            {
                MbKpi kpi = kpis[i];
                if (!oKpiRepo.Save(ref kpi, false))
                {
                    ThrowError(oKpiRepo.ErrInfo);
                }
            }
            if (!CommitTrans(ref bTrans))
            {
                ThrowError(dba.errDescription);
            }

            //查询
            BeginTrans(ref bTrans);
            // Last batch: the queries; the commit result of this batch is the method's return
            // value.
            ESQryRepo oQryRepo = new ESQryRepo();
            oQryRepo.JoinTrans(this);
            cESQrys qrys = oQryRepo.GetAll(true, "", false);
            if (qrys == null)
            {
                ThrowError(oQryRepo.ErrInfo);
            }
            for (int i = 0; i < qrys.Count; i++)
            {
                cESQry qry = qrys.Item(i);
                if (!oQryRepo.Save(ref qry))
                {
                    ThrowError(oQryRepo.ErrInfo);
                }
            }
            return CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            // The error is recorded as a customed error, with the method name put before the
            // exception message.
            SetErr("Error in cESM.ResaveSpec: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    private enum SaveKind { caseSave=0, uruleNewCase = 1, dealWis = 2 }
    #endregion

    #region 系统级

    ESSyncQueueRepo syncQueueRepo = new ESSyncQueueRepo();
    #endregion

    #region  临时数据
    /// <summary>
    /// NeedInsertSyncQueue defaults to true and CreateBySubServerNo to an empty string; both are
    /// public, so callers can set them on the instance.
    /// </summary>
    public bool NeedInsertSyncQueue = true;

    public string CreateBySubServerNo = "";
    #endregion

    private CESType_Operator curOperator = new CESType_Operator();

    /// <summary>
    /// Operators cached by integer key for the life of this instance.
    /// </summary>
    Dictionary<int, CESType_Operator> operatorCache = new Dictionary<int, CESType_Operator>();



    /// <summary>
    /// Fill settings kept across calls. GetAiFillFlds reads FillFldIds, where "*" stands for all
    /// fields and any other value is a comma list of field ids.
    /// </summary>
    private class FillState
    {

        public string Name = "";

        public string FillFldIds = "";


        public string RtId = "";

        public string HeadValue = "";
        public string DoneTabIds = "";
        public string SubRtId = "";

        public int Days = 0;

        public string Memo = "";

    }

    /// <summary>
    /// A single instance shared by all members of cESM; its values persist between calls until they
    /// are changed.
    /// </summary>
    private FillState fillState = new FillState();
    ESUsers userCache = new ESUsers();

    /// <summary>
    /// String-keyed caches of table sets and rule sets, reused within this instance.
    /// </summary>
    Dictionary<string, ESRtTables> rtTablesCache = new Dictionary<string, ESRtTables>();
    ESRtTables curRtTables = new ESRtTables();

    Dictionary<string, cRules> rulesCache = new Dictionary<string, cRules>();
    Dictionary<string, RuleStamp> ruleStamps = new Dictionary<string, RuleStamp>();
    /// <summary>
    /// Stamp kept per key in ruleStamps beside rulesCache: ModifyTime as text plus five integers.
    /// </summary>
    private class RuleStamp
    {
        ///最后修改时间
        public string ModifyTime = "";

        public int Value1;
        public int Value2;
        public int Value3;
        public int Value4;
        public int Value5;
    }

    cProcInstRepo procInstRepo = new cProcInstRepo();

    ESSyncSettingRepo syncSettingRepo = new ESSyncSettingRepo();
    ESSyncSettings syncSettings = new ESSyncSettings();

    FWRepo fwRepo = new FWRepo();

    /// <summary>
    /// BOTable objects and new-case rules cached by string key.
    /// </summary>
    Dictionary<string, BOTable> tempTableCache = new Dictionary<string, BOTable>();
    Dictionary<string, cRuleNewCase> newCaseRuleCache = new Dictionary<string, cRuleNewCase>();

    ESStdAutoIdRepo stdAutoIdRepo = new ESStdAutoIdRepo();
    /// <summary>
    /// A key and suffix pair; Reset sets both back to empty strings, the same state a new instance
    /// has.
    /// </summary>
    private class TmpSession
    {
        public string Key = "";
        public string Suffix = "";

        public void Reset()
        {
            this.Key = "";
            this.Suffix = "";
        }
    }
    private TmpSession tmpSession = new TmpSession();

    /// <summary>
    /// Boolean results cached by string key.
    /// </summary>
    Dictionary<string, bool> startedFlowCache = new Dictionary<string, bool>();

    Dictionary<string, bool> workflowSenderCache = new Dictionary<string, bool>();

    ESCasePic casePicRepo = new ESCasePic();

    /// <summary>
    /// One group of records written as one case: grpKey is the group's key; RcId the record id,
    /// WiId the work item id and WorkerName the worker name reserved for it; UserId the operating user;
    /// WebApiId/WebApiName the web API id and name that a request group is bound to.
    /// </summary>
    internal class CaseGroup
    {
        public string grpKey = "";
        public string RcId = "";
        public string WiId = "";
        public string WorkerName = "";
        public int UserId;
        public int WebApiId;
        public string WebApiName = "";
    }

    /// <summary>
    /// Rtf (cell) of a template field: template RtId, field FldId, Rtf id RtfId, sheet SheetId, row Rf,
    /// column Cf; cached in rtfInfoCache by "rtId_fldId".
    /// </summary>
    private class RtfInfo
    {
        public string RtId = "";
        public int FldId;
        public int RtfId;
        public int SheetId;
        public int Rf;
        public int Cf;
    }
    Dictionary<string, RtfInfo> rtfInfoCache = new Dictionary<string, RtfInfo>();

    /// <summary>
    /// Lock and hidden information of the current template (RtId) and task (TId), as the local
    /// table keeps it: fields with edit authority FldsHasAuth, auto-id fields before save FldsHasAutoIdBefSave (their ids
    /// FldIdsHasAutoIdBefSave), IndexSpec, barcode fields before save FldsHasBarcodeBefSave, Base64 fields FldsBase64.
    /// </summary>
    private class LockAndHiddenInf
    {
        public string RtId = "";
        public string FldsHasAuth = "";
        public string FldsHasAutoIdBefSave = "";
        public string IndexSpec = "";
        public string FldIdsHasAutoIdBefSave = "";
        public string FldsHasBarcodeBefSave = "";
        public int TId;
        public string FldsBase64 = "";
        public string QuerySetSearch = "";
    }
    private LockAndHiddenInf lockAndHiddenInf = new LockAndHiddenInf();

    /// <summary>
    /// Replaces the object rather than clearing its fields, so every member returns to its default
    /// of "" or 0. Any reference to the old object held elsewhere keeps its old values.
    /// </summary>
    private void ClearLockAndHiddenInf()
    {
        lockAndHiddenInf = new LockAndHiddenInf();
    }

    /// <summary>Cases deleted in this object's work, as a comma list; Clear empties it.</summary>
    private class DelState
    {
        public string DelRcIds = "";
        public void Clear()
        {
            DelRcIds = "";
        }
    }
    private DelState delState = new DelState();

    /// <summary>Id of the PerFormance counter of the running case operation.</summary>
    private int perfCounterId;

    /// <summary>
    /// Tab description with name, caption, a key and value pair, an index and a memo.
    /// </summary>
    private class TabInfo
    {
        public string Name = "";
        public string Caption = "";

        public string Key = "";

        public string Value = "";

        public int Index;

        public string Memo = "";

    }

}

/// <summary>
/// Map node item: its id NodeId, name, picture path and operation Op, with object and banner-object
/// names and ids, a program or URL to run, a graphics key, text alignment, parameters and style.
/// </summary>
public class cESMapNode : BOItem
{
    /// <summary>
    /// After a load from the database, copies NodeId into orgNodeId and marks the item as stored,
    /// so a later change to NodeId leaves the loaded id in orgNodeId.
    /// </summary>
    internal override void RefreshByDB_()
    {
        orgNodeId = NodeId;
        ExistsInDB = true;
    }
    public int NodeId;
    public string NodeName = "";

    public string PicPath = "";
    internal int orgNodeId;

    public CESEnum_NodeOpType Op;

    public string ObjName = "";

    public int ObjId;

    public string BannerObjName = "";

    public int BannerObjId;

    public string RunProg = "";

    public string ToUrl = "";

    public string GraNodeKey = "";

    public CESEnum_TextAlign TextAlign = CESEnum_TextAlign.alignLeft;
    public string Params = "";

    public string NodeStyle = "";
}
public class cESMapNodes : BOList<cESMapNode>
{
    public cESMapNodes() { }
}
/// <summary>
/// Line of a map between two nodes, given both by node id and by node key, with a numeric style.
/// </summary>
public class cESLine : BOItem
{
    internal int orgMapId;
    public int MapId;

    /// <summary>
    /// After a load, keeps MapId in orgMapId and marks the line as stored.
    /// </summary>
    internal override void RefreshByDB_()
    {
        orgMapId = MapId;
        ExistsInDB = true;
    }

    public string LineKey = "";

    internal string orgLineKey = "";
    public int StartNodeId;
    public int EndNodeId;

    public string StartNodeKey = "";

    public string EndNodeKey = "";

    public int Style;
}
public class cESLines : BOList<cESLine>
{
    public cESLines() { }
}
/// <summary>
/// Map item: id, name, built-in flag, spec text, background colour, image and layout, plus its
/// nodes, lines and base object.
/// </summary>
public class cESMap : BOItem
{
    int mapId;
    public int MapId
    {
        get { return mapId; }
        set { mapId = value; }
    }

    /// <summary>
    /// After a load, keeps MapId in orgMapId, marks the map as stored and sets each node's
    /// orgNodeId to its current NodeId. This records the loaded ids of the nodes along with the
    /// map's own id.
    /// </summary>
    internal override void RefreshByDB_()
    {
        orgMapId = MapId;
        ExistsInDB = true;
        for (int i = 0; i < this.Nodes.Count; i++)
        {
            this.Nodes[i].orgNodeId = this.Nodes[i].NodeId;
        }
    }

    int orgMapId;
    internal int OrgMapId
    {
        get { return orgMapId; }
        set { orgMapId = value; }
    }


    string mapName;
    public string MapName
    {
        get { return mapName; }
        set { mapName = value; }
    }

    bool builtIn;
    public bool BuiltIn
    {
        get { return builtIn; }
        set { builtIn = value; }
    }

    XmlDocument xdoc = new XmlDocument();
    public cESMapNodes Nodes = new cESMapNodes();

    string mapSpec;
    public string MapSpec
    {
        get { return mapSpec; }
        set { mapSpec = value; }
    }

    public cBO BaseObj = new cBO();
    public cESLines Lines = new cESLines();
    int bgColor;
    public int BGColor
    {
        get { return bgColor; }
        set { bgColor = value; }
    }
    string bgImg;
    public string BGImg
    {
        get { return bgImg; }
        set { bgImg = value; }
    }

    /// <summary>
    /// The background image layout defaults to Tile.
    /// </summary>
    public CESEnum_BGImgLayout BGImgLayout = CESEnum_BGImgLayout.Tile;
}
