/*
 * Creates workflow work items for a task and queues their notifications. _CreateWis builds one
 * item per handler through _CreateWi, copying the case record and its data for extra handlers
 * where needed, then hands the batch to _CreateWis_Notice before saving it. _CreateWis_Notice
 * prepares one rule agent and calls _CreateWi_Notice per item. _CreateWi_Notice fills each
 * channel's template through the agent's sysVarValues and writes rows through the SMS, mail and IM
 * queue writers. Joint tasks go through _CreateWiForJoint, which reuses or creates a single joint
 * item and then completes it. The agent's system variables must be filled before any FillSpecText
 * call reads them.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

#pragma warning disable CS1998
public partial class cProcInstRepo : BOSet1
{
    /// <summary>
    /// Each channel runs only when its task flag is on and a notice template of the matching type
    /// exists. The mail channel additionally needs at least one address. wi is passed by ref, so
    /// the RemindText written for the news and Wx/Ding channels stays on the caller's item. A
    /// supplied agent skips InitForApp, but its system variables are still cleared and refilled
    /// here.
    /// </summary>
    public void _CreateWi_Notice(CESType_Operator opUser, cWfTask wft, ref cWorkItem wi, string kk, string rcDesc, cRuleAgent ra =  null, ESUsers users = null, CLDBCommon.IESRecordset rs = null, Dictionary<int, string> autoIds = null, CESEnum_ImQSourceType op = CESEnum_ImQSourceType.wfTodo)
    {
        // Returning before any user lookup means a task with every channel off costs no database
        // work.
        if (!wft.IfSendSms && !wft.IfSendEmail && !wft.IfSendNews && 
            !wft.IfSendWxAndDing)
            return;
        
        // 工作项生成时，还要发通知
        ESUsers rus = users;
        // With no preloaded user set, the handlers named in wi.toId are loaded from the database
        // and a null result is raised as an error; otherwise handlers are picked from the given
        // set by id and ids not in it are skipped.
        if (users == null)
        {
            ESUserRepo rep1 = new ESUserRepo();
            rep1.Connect(m_oDba);
            rus = rep1.GetUserInfos(wi.toId);
            if (rus == null)
                ThrowError(rep1.ErrInfo);
        }
        else
        {
            // toId is a comma list of user ids. An id missing from the preloaded set yields no
            // handler and no notice.
            int[] uids = Pubfunc.ToIntArray(wi.toId, ',');
            ESUser ru = null;
            foreach (int i in uids)
            {
                if (users.ContainsId(i))
                {
                    ru = users.ItemById(i);
                    rus.Add(ru.Name, ru, 0);
                }
            }
        }

        // When no handler resolves, nothing is queued on any channel.
        if (rus.Count == 0)
            return;

        // 发给谁
        string rusNames = "";
        // Only enabled accounts go into the handler-name variable. For example, handlers A
        // (enabled) and B (disabled) give "A". Each queue writer below filters disabled accounts
        // again on its own.
        foreach (ESUser ru in rus)
        {
            if (ru.AccState != (int)CESEnum_AccState.disable)
                Pubfunc.f_appItemToList(ru.Name, ref rusNames, ",", false);
        }

        // #27804
        cRuleAgent ra1 = ra;
        // A fresh agent is initialised for this item's template, operator, case and task. An agent
        // passed in by the caller is used as it was initialised.
        if (ra1 == null)
        {
            ra1 = new cRuleAgent();
            ra1.Connect(m_oConnState, "", m_sLocalDbKey);
            ra1.InitForApp(wft.RtId, opUser.UserId, wi.RcId, kk,
                wft.TName, null,null, true);
        }

        // Clearing first lets a reused agent take the Add calls below without keys left over from
        // an earlier item.
        ra1.sysVarValues.Clear();
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_tmpName, wft.RtName);
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_currentTask, wft.TName);
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_caseDesc, rcDesc);
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_CreBy, wi.CreByName);
        // #28775 限至
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_DlDate, wi.DlDate > new System.DateTime(1900, 1, 1) ? wi.DlDate.ToString() : GetErrMsg(35543, new string[0]));
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_userTodo, rusNames);
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_ComBy, opUser.UserName);
        string smTxt;
        string smTxt1;
        string ntTxt;
        string ntTxt1;
        // 短信
        smTxt ="";
        smTxt1 = "";
        ntTxt = "";
        ntTxt1 = "";
        // 发短信
        if (wft.IfSendSms && wft.Notices.ContainsId((int)CESEnum_wftNoticeType.sms))
        {
            // Only the second template string is used for SMS. The agent fills its variables, and
            // a resource text built from the task name is passed as the second argument.
            wft.Notices.GetNotice(CESEnum_wftNoticeType.sms, ref smTxt, ref smTxt1);
            ntTxt = ra1.FillSpecText(smTxt1, ResourceExternal.ErrMsg(35550, wft.TName));
            _CreateWiSms(wi.WiId, rus, ntTxt);
        }

        // 发邮件
        if(wft.IfSendEmail)
        {
            // emails gathers the addresses of every enabled handler that has one, joined with
            // commas.
            string emails;
            string emails1;
            emails="";
            emails1 = "";
            foreach (ESUser ru in rus)
            {
                // 邮箱要保存在 esUser 中
                if (!string.IsNullOrEmpty(ru.Email) && ru.AccState != (int)CESEnum_AccState.disable)
                {
                    Pubfunc.f_appItemToList(ru.Email, ref emails, ",", false);
                    if (opUser.UserId != ru.Id)
                        Pubfunc.f_appItemToList(ru.Email, ref emails1, ",", false);
                }
            }
            // The first template string becomes the mail subject (ntTxt1) and the second becomes
            // the body (ntTxt), matching the argument order of _CreateWiEmail.
            if (!string.IsNullOrEmpty(emails) && wft.Notices.ContainsId((int)CESEnum_wftNoticeType.Todo))
            {
                wft.Notices.GetNotice(CESEnum_wftNoticeType.Todo, ref smTxt, ref smTxt1);
                ntTxt = ra1.FillSpecText(smTxt1, ResourceExternal.ErrMsg(35551, wft.TName));
                ntTxt1 = ra1.FillSpecText(smTxt, ResourceExternal.ErrMsg(35552, wft.TName));
                // 替换其中的列值
                if(rs != null)
                {
                    _ParseSubWord(ref ntTxt, rs, autoIds);
                    _ParseSubWord(ref ntTxt1, rs, autoIds);
                }
                // A subject longer than 200 characters makes _CreateWiEmail throw before anything
                // is queued.
                _CreateWiEmail(wi.WiId, emails, ntTxt1, ntTxt, wi.RcId);
            }
        }

        // 发新闻
        if(wft.IfSendNews && wft.Notices.ContainsId((int)CESEnum_wftNoticeType.news))
        {
            wft.Notices.GetNotice(CESEnum_wftNoticeType.news, ref smTxt, ref smTxt1);
            // _CreateWiImq reads RemindText as the message body, so it must be set before that
            // call.
            wi.RemindText = ra1.FillSpecText(smTxt1, ResourceExternal.ErrMsg(35555, wft.TName));
            _CreateWiImq(wi, rus, op);
            // A second row, typed as a deadline reminder, is queued only when the task's deadline
            // reminder is on. That row is scheduled for wi.RmdTime instead of now.
            if (wft.DLType.IfRemind != CESEnum_wfrmdManner.noRemind)
            {
                _CreateWiImq(wi, rus, CESEnum_ImQSourceType.wfDeadLine);
            }
        }

        // Besides the flag and the template, this channel requires HasImApp(). It overwrites the
        // RemindText set by the news channel.
        if (wft.IfSendWxAndDing && wft.Notices.ContainsId((int)CESEnum_wftNoticeType.wxAndding) && HasImApp())
        {
            wft.Notices.GetNotice(CESEnum_wftNoticeType.wxAndding, ref smTxt, ref smTxt1);
            wi.RemindText = ra1.FillSpecText(smTxt1, ResourceExternal.ErrMsg(35558, wft.TName));
            _CreateWiWxAndDing(wi, rus, op);
            if (wft.DLType.IfRemind != CESEnum_wfrmdManner.noRemind)
            {
                _CreateWiWxAndDing(wi, rus, CESEnum_ImQSourceType.wfDeadLine);
            }
        }

    }

    /// <summary>
    /// Replaces each token of the form &lt;T…F n&gt; with the value of column "F n" from the
    /// recordset's current row. If that column is absent, the token takes ids[n]; failing both, it
    /// is removed. Example: "Qty &lt;T1.F5&gt;" with F5 = 10 becomes "Qty 10". The dot in the
    /// pattern matches any character. Replace swaps every copy of a token at once, so a repeated
    /// token is fully handled on its first match.
    /// </summary>
    void _ParseSubWord(ref string b, CLDBCommon.IESRecordset rs, Dictionary<int, string> ids = null)
    {
        // 这里设备所有的 #
        Regex r = new Regex("<T\\d+.F(\\d+)>");
        MatchCollection mc = r.Matches(b);
        object objV = null;
        string v = "";
        foreach (Match ma in mc)
        {
            // TryGetFieldIndex returns -1 when the column does not exist, which sends the token to
            // the id map.
            if (rs.TryGetFieldIndex("F" + ma.Groups[1].Value) > -1)
            {
                objV = rs.get_fields("F" + ma.Groups[1].Value);
                // A null field value becomes an empty string, so the token is removed rather than
                // showing "null".
                v = objV == null ? "" : objV.ToString();
                b = b.Replace(ma.Value, v);
            }
            else if (ids != null && ids.ContainsKey(int.Parse(ma.Groups[1].Value)))
            {
                b = b.Replace(ma.Value, ids[int.Parse(ma.Groups[1].Value)]);
            }
            else
            {
                b = b.Replace(ma.Value, "");
            }
        }
    }
    // 同时生成多个人称
    void _CreateWis_Notice(CESType_Operator opUser, cWfTask wft, ref cWorkItems wis, string kk, string rcDesc)
    {
        // Creator, deadline and case id are taken from the first item and shared by the one agent
        // built below. The handler ids of all items are merged into one comma list.
        if (!wft.IfSendSms && !wft.IfSendEmail && !wft.IfSendNews && !wft.IfSendWxAndDing)
            return;
        if (wis.Count == 0)
            return;
        string sids = "";
        string createName = wis.Item(0).CreByName;
        System.DateTime dlDate = wis.Item(0).DlDate;
        string rcid = wis.Item(0).RcId;
        foreach (cWorkItem wix in wis)
        {
            Pubfunc.f_mergeSet(wix.toId, ref sids, ',');
        }

        ESUserRepo rep1 = new ESUserRepo();
        rep1.Connect(m_oDba);
        ESUsers rus = rep1.GetUserInfos(sids);
        if (rus == null)
            ThrowError(rep1.ErrInfo);
        // The user set loaded here only decides whether to continue: if none of the merged
        // handlers resolve, no item gets a notice.
        if (rus.Count == 0)
            return;

        cRuleAgent ra1 = new cRuleAgent();
        ra1.Connect(m_oConnState, "", m_sLocalDbKey);
        ra1.InitForApp(wft.RtId, opUser.UserId, rcid, kk, wft.TName, null, null, true);
        ra1.sysVarValues.Clear();
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_tmpName, wft.RtName);
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_currentTask, wft.TName);
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_caseDesc, rcDesc);
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_CreBy, createName);
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_DlDate, dlDate > new System.DateTime(1900, 1, 1) ? dlDate.ToString() : GetErrMsg(35543, new string[0]));
        ra1.sysVarValues.Add(RulePubFunc.cst_SysVar_userTodo, "");
        // 发邮件需要 逐个
        cWorkItem wi1 = null;
        // Each call passes null users, so _CreateWi_Notice loads that item's own handlers from its
        // toId. It also clears and refills the agent's variables, including the handler list, for
        // every item.
        for (int j = 0; j < wis.Count; j++)
        {
            wi1 = wis.Item(j);
            ra1.sysVarValues[RulePubFunc.cst_SysVar_userTodo] = wi1.toId;
            _CreateWi_Notice(opUser, wft, ref wi1, kk, rcDesc, ra1, null);
        }
    }

    /// <summary>
    /// Queues one SMS row per phone number. MobilePhone may hold several numbers separated by
    /// spaces; for example, "138 139" produces two rows with the same text. Rows are indexed by a
    /// running rowId, so disabled users and users without a phone leave no gaps. A single Add2DB
    /// call writes the whole batch and raises its error if the write fails.
    /// </summary>
    void _CreateWiSms(string wiId, ESUsers users, string txt)
    {
        BOTable bot1 = SubTable("ES_SmQSend");
        bot1.ClearValues();
        int rowId = 0;
        string[] ss = null;
        
        foreach(ESUser u1 in users)
        {
            if (!string.IsNullOrEmpty(u1.MobilePhone) && u1.AccState != (int)CESEnum_AccState.disable)
            {
                string ss1 = u1.MobilePhone;
                ss = ss1.Split(' ');
                for (int k = 0; k < ss.Length; k++)
                {
                    bot1.SetFldValue("MobilePhone", ss[k], rowId);
                    bot1.SetFldValue("AppId", m_oConnState.loginInfo.appId, rowId);
                    bot1.SetFldValue("SmType", CESEnum_SmType.smWi, rowId);
                    bot1.SetFldValueCurrentTime("CreTime", rowId);
                    bot1.SetFldValue("SmText", txt, rowId);
                    bot1.SetFldValue("RelaId", wiId, rowId);
                    bot1.SetFldValue("UserId", u1.Id, rowId);
                    bot1.SetFldValue("UserName", u1.Name, rowId);
                    bot1.SetFldValue("Pri", (int)CESEnum_flagNotice.flagSmsWi, rowId);
                    bot1.SetFldValue("state", (int)CESEnum_SmState.smwait, rowId);
                    rowId++;
                }
            }
        }
        // With no qualifying number, the method returns without touching the database.
        if (rowId == 0)
            return;

        if (!bot1.Add2DB(-1, "AppId,SmType,CreTime,MobilePhone,SmText,RelaId," +
                                 "UserId,UserName,Pri,state"))
        {
            ThrowError(bot1.ErrInfo);
        }
    }

    // 发邮件
    void _CreateWiEmail(string wiId, string emails, string smtitle, string smbody, string rcId)
    {
        // The length check runs before any mail id is allocated, so a rejected subject consumes no
        // ids.
        if(smtitle.Length > 200)
            throw new Exception(ResourceExternal.Name(53174));
        //用循环来生成，还需要解析其中的rcDesc变量，和通知的变量
        string[] ss1 = emails.Split(',');
        int i1 = ss1.Length;
        string emids = DBHelper.GetSysId_s(m_oConnState, CESEnum_SysId.SysIdEmailId, i1, "ESSystem");
        string[] emids1 = emids.Split(',');

        BOTable bot1 = SubTable("ES_MailQ");
        bot1.ClearValues();
        for(int j=0; j<ss1.Length; j++)
        {
            bot1.SetFldValue("EmId", emids1[j], j);
            bot1.SetFldValue("AppId", m_oConnState.loginInfo.appId, j);
            bot1.SetFldValueCurrentTime("CreTime", j);
            bot1.SetFldValue("EmType", CESEnum_mailType.emWi, j);
            bot1.SetFldValue("MailTo", ss1[j], j);
            bot1.SetFldValue("EmSubject", smtitle, j);
            bot1.SetFldValue("EmBody", smbody, j);
            bot1.SetFldValue("WiId", wiId, j);
            bot1.SetFldValue("State", CESEnum_mailState.mailWait, j);
            bot1.SetFldValue("RcId", rcId, j);
        }
        if (!bot1.Add2DB(-1, "EmId,AppId,CreTime,EmType,MailTo,EmSubject,EmBody,WiId,State,rcId"))
        {
            ThrowError(bot1.ErrInfo);
        }
    }
    
    /// <summary>
    /// Queues one IM row per enabled user with target client. The body is RemindText, or the task
    /// name when that is empty. A back notice gets a resource prefix. A deadline notice gets a
    /// prefix carrying DlDate and is scheduled for RmdTime; every other kind is sent now.
    /// </summary>
    void _CreateWiImq(cWorkItem wi, ESUsers users, CESEnum_ImQSourceType op)
    {
        BOTable bot1 = SubTable("ES_ImQ");
        bot1.ClearValues();

        string createName = wi.CreByName;
        System.DateTime dtNow = DateTime.Now;
        System.DateTime sendTime = dtNow;
        string txt = string.IsNullOrEmpty(wi.RemindText) ? wi.TName : wi.RemindText;
        if (op == CESEnum_ImQSourceType.wfBack)
        {
            txt = ResourceExternal.Name(53137) + txt;
        }
        else if (op == CESEnum_ImQSourceType.wfDeadLine)
        {
            txt = ResourceExternal.ErrMsg(53138, wi.DlDate.ToString()) + txt;
            sendTime = wi.RmdTime;
        }

        int rowId = 0;
        foreach (ESUser u1 in users)
        {
            if (u1.AccState != (int)CESEnum_AccState.disable)
            {
                bot1.SetFldValue("CreTime", dtNow, rowId);
                bot1.SetFldValue("UserId", u1.Id, rowId);
                bot1.SetFldValue("TaskId", 0, rowId);
                bot1.SetFldValue("AppId", st.loginInfo.appId, rowId);
                bot1.SetFldValue("ImBody", txt, rowId);
                bot1.SetFldValue("UserName", u1.Name, rowId);
                bot1.SetFldValue("UserLogin", u1.Login, rowId);
                bot1.SetFldValue("SendTime", sendTime, rowId);   // 提前发送提醒
                bot1.SetFldValue("SourceType", (int)op, rowId);
                bot1.SetFldValue("SourceId", wi.WiId, rowId);
                bot1.SetFldValue("State", (int)CESEnum_ImQSendState.notSend, rowId);
                bot1.SetFldValue("ErrDesc", "", rowId);
                bot1.SetFldValue("Target", CESEnum_ImQTarget.client, rowId);
                bot1.SetFldValue("FromDisp", wi.CreByName, rowId);
                rowId++;
            }
        }
        // When every user is disabled, no row exists and nothing is written.
        if (rowId == 0)
            return;

        if (!bot1.Add2DB())
            ThrowError(bot1.ErrInfo);
    }

    /// <summary>
    /// Builds the same rows as _CreateWiImq, the only difference being the app target. Keep the two
    /// methods in step when changing either one.
    /// </summary>
    void _CreateWiWxAndDing(cWorkItem wi, ESUsers users, CESEnum_ImQSourceType op)
    {
        BOTable bot1 = SubTable("ES_ImQ");
        bot1.ClearValues();
        string createName = wi.CreByName;
        DateTime dtNow = System.DateTime.Now;
        System.DateTime sendTime = dtNow;
        string txt = string.IsNullOrEmpty(wi.RemindText) ? wi.TName : wi.RemindText;
        if (op == CESEnum_ImQSourceType.wfBack)
        {
            txt = ResourceExternal.Name(53137) + txt;
        }
        else if (op == CESEnum_ImQSourceType.wfDeadLine)
        {
            txt = ResourceExternal.ErrMsg(53138, wi.DlDate.ToString()) + txt;
            sendTime = wi.RmdTime;
        }

        int rowId = 0;
        foreach (ESUser u1 in users)
        {
            if (u1.AccState != (int)CESEnum_AccState.disable)
            {
                bot1.SetFldValue("CreTime", dtNow, rowId);
                bot1.SetFldValue("UserId", u1.Id, rowId);
                bot1.SetFldValue("TaskId", 0, rowId);
                bot1.SetFldValue("AppId", st.loginInfo.appId, rowId);
                bot1.SetFldValue("ImBody", txt, rowId);
                bot1.SetFldValue("UserName", u1.Name, rowId);
                bot1.SetFldValue("UserLogin", u1.Login, rowId);
                bot1.SetFldValue("SendTime", sendTime, rowId);// 提前发送提醒
                bot1.SetFldValue("SourceType", (int)op, rowId);
                bot1.SetFldValue("SourceId", wi.WiId, rowId);
                bot1.SetFldValue("State", (int)CESEnum_ImQSendState.notSend, rowId);
                bot1.SetFldValue("ErrDesc", "", rowId);
                bot1.SetFldValue("Target", CESEnum_ImQTarget.app, rowId);
                bot1.SetFldValue("FromDisp", wi.CreByName, rowId);
                rowId++;
            }
        }
        if (rowId == 0)
            return;

        if (!bot1.Add2DB())
            ThrowError(bot1.ErrInfo);
    }
    // 工作项
    cWorkItem _CreateWi(CESType_Operator opUser, cWfTask wft, string wiid, string piId, string rcid, string sids, string desc, System.DateTime dlDate, System.DateTime rmdTime, string remindTxt, bool isFirstNode, string afid, bool first)
    {
        cWorkItem wi = new cWorkItem();
        wi.WiId = wiid;
        wi.CreBy = opUser.UserId;
        wi.CreByName = opUser.UserName;
        wi.CreBy_A = opUser.AgentId;
        wi.CreByName_A = opUser.AgentName;
        wi.State = CESEnum_wiState.wiState_Wait;
        wi.State1 = CESEnum_wiState1.wiState_Normal;
        wi.DlDate = dlDate;
        wi.RmdTime = rmdTime;
        wi.Desc = wft.TName + ": " + remindTxt;
        wi.RtId = wft.RtId;
        wi.RtName = wft.RtName;
        wi.RcId = rcid;
        wi.PId = wft.PId;
        wi.TId = wft.TId;
        wi.TName = wft.TName;
        wi.PiId = piId;
        wi.prevWi = sids;
        wi.toId = desc;
        wi.subWi = afid;
        // Transfer and in-task items are created already complete by the operator and have no
        // pending handler, so toId is cleared.
        if(wft.TType == CESEnum_wfTaskType.transTask || wft.TType == CESEnum_wfTaskType.InTask)
        {
            wi.State = CESEnum_wiState.wiState_Com;
            wi.ComBy = opUser.UserId;
            wi.ComByName = opUser.UserName;
            wi.ComBy_A = opUser.AgentId;
            wi.ComByName_A = opUser.AgentName;
            wi.toId = "";
        }
        // The bool is stored as 1 or 0.
        wi.First = first ? 1 : 0;
        wi.WiType = CESEnum_wiType.NormalWi;
        // WiType starts as NormalWi. A normal task changes it only for multi-fill or parallel
        // co-manner; multi-fill on the first node gives MultiFillVWi. Any other flag keeps
        // NormalWi.
        switch (wft.TType)
        {
            case CESEnum_wfTaskType.normalTask:
                switch (wft.Flag)
                {
                    case CESEnum_wftaskCoManner.MultiFill:
                        wi.WiType = isFirstNode ? CESEnum_wiType.MultiFillVWi : CESEnum_wiType.MultiFillWi;
                        break;
                    case CESEnum_wftaskCoManner.parallel:
                        wi.WiType = CESEnum_wiType.ParallelWi;
                        break;
                }
                break;
            case CESEnum_wfTaskType.JointTask:
                wi.WiType = CESEnum_wiType.JointWi;
                break;
            case CESEnum_wfTaskType.transTask:
                wi.WiType = CESEnum_wiType.TransWi;
                break;
            case CESEnum_wfTaskType.InTask:
                wi.WiType = CESEnum_wiType.InWi;
                break;
        }
        
        return wi;
    }

    // 取 PiId
    string _CreateWis(cWfTask wft, CESType_Operator opUser, string uids, string piId, string desc, string rcid, string kk = "", string rcDesc = "", DateTime dlDate = default(DateTime), DateTime rmdTime = default(DateTime), bool isFirstNode = false)
    {
        // Allocates one item id per handler, returned as a comma list. That list is also the
        // return value.
        string[] uid = uids.Split(',');
        int idCount = uid.Length;
        string piids = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdWiId, idCount);
        string[] ids = piids.Split(',');

        string rcids = "";

        //自由流的要单独检查数量
        if(idCount > 1 || isFirstNode)
        {
            // Extra case ids are needed only for handlers that get their own copy of the record.
            // On the first node every handler gets one (idCount ids); otherwise the first handler
            // keeps rcid (idCount - 1 ids). Example: handlers "7,8,9" off the first node take 2
            // ids, 8 and 9 getting copies. Read-only tasks share rcid and allocate none.
            if (!wft.IfReadOnly)
                rcids = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdRcId, isFirstNode ? idCount : idCount - 1);
        }
        // When nothing was allocated, this split gives one empty element. The else branch that
        // reads this array runs only when ids were allocated.
        string[] rcids1 = rcids.Split(',');

        cWorkItem wi = null;
        cWorkItems wis = new cWorkItems();
        string rc = "";

        ResetNoticeBuffer();
        for (int k = 0; k < uid.Length; k++)
        {
            if ((k == 0 && !isFirstNode) || wft.IfReadOnly)
                rc = rcid;
            else
            {
                rc = rcids1[isFirstNode ? k : k - 1];
                // Copies the ES_RepCase row of rcid into rc, then its table rows, pictures, links
                // and formats. This must happen before the item pointing at rc is saved.
                _CopyCase(rcid, wft.RtId, desc, rc, rcDesc);
                _CopyFmt(wft.RtId, rc, rcid, kk);
            }
            // The handler uid[k] goes into the desc slot, so each item's toId holds exactly one
            // handler.
            wi = _CreateWi(opUser, wft, ids[k], piId, rc, desc, uid[k], dlDate, rmdTime, rcDesc, false, "", false);
            wis.Add(wi.WiId, wi, 0);
        }

        // Notice rows are queued before the items are written by addWi.
        if (wft.IfSendSms || wft.IfSendEmail || wft.IfSendNews || wft.IfSendWxAndDing)
        {
            _CreateWis_Notice(opUser, wft, ref wis, kk, rcDesc);
        }

        
        // 创建数据到数据库
        wiRepo.addWi(wis);
     

        return piids;
    }

    /// <summary>
    /// Variant where all handlers share one record, and an extra summary item lists all created
    /// item ids in prevWi and subWi.
    /// </summary>
    string _CreateWis(cWfTask wft, CESType_Operator opUser, string uids, string piId, string desc, string rcid, string kk = "", string rcDesc = "", DateTime dlDate = default(DateTime), DateTime rmdTime = default(DateTime))
    {
        // Every handler item points at the same rcid, so no record is copied.
        string[] uid = uids.Split(',');
        int idCount = uid.Length;

        string piids = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdWiId, idCount);
        string[] ids = piids.Split(',');
        cWorkItem wi = null;
        cWorkItems wis = new cWorkItems();
        for (int k = 0; k < uid.Length; k++)
        {
            wi = _CreateWi(opUser, wft, ids[k], piId, rcid, desc, uid[k].ToString(), dlDate, rmdTime, rcDesc, false, "", false);
            wis.Add(wi.WiId, wi, 0);
        }
        // Notices go only to the handler items, because the summary item is added afterwards.
        if(wft.IfSendSms || wft.IfSendEmail || wft.IfSendNews || wft.IfSendWxAndDing)
        {
            _CreateWis_Notice(opUser, wft, ref wis, kk, rcDesc);
        }

        cWorkItem wix = new cWorkItem();
        string piidx = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdWiId, 1);
        // Takes one more id for the summary item, with an empty toId and default dates. Passing
        // isFirstNode as true makes a multi-fill task's summary a MultiFillVWi. It is saved in the
        // same batch, but its id is not part of the returned list.
        wix = _CreateWi(opUser, wft, piidx, piId, rcid, piids, "", default(System.DateTime), default(System.DateTime), "", true, piids, false);

        wis.Add(wix.WiId, wix, 0);
        wiRepo.addWi(wis);

        return piids;
    }

    /// <summary>
    /// Returns "" for a task that is not a joint task. Otherwise it picks an existing joint item or
    /// creates one, adds the handler if missing, completes the item, and returns its id.
    /// </summary>
    string _CreateWiForJoint(cWfTask wft, CESType_Operator op, string wfPath, string uids, ref string cases, ref cWorkflow wf, string rcId, string desc = "", string remindTxt = "", cWfTask t1 = null)
    {
        if (wft.TType != CESEnum_wfTaskType.JointTask)
            return "";

        bool find = false;
        cWorkItem dest = null;
        cWorkItems wis = wiRepo.getWorkItemsBelongToP(wft, wfPath, ref find);
        if (wis.Count == 0)
        {
            // When the repository finds nothing, cached items of this task with hhb 0 are used.
            // Incrementing hhb on the first one means later cache lookups, which require hhb 0,
            // skip it.
            if (wiCache.Exists(w => w.TId == wft.TId && w.hhb == 0))
            {
                wis.AddRange(wiCache.FindAll(w => w.hhb == 0 && w.TId == wft.TId));
                wis[0].hhb++;
            }
        }

        // Without data joining, any existing item becomes the destination. With data joining, an
        // item qualifies if the handler is already in its subWi list, or if the possible-sub
        // search yields ids; in that second case the matched cases' formats are copied into rcId
        // first.
        if (!wft.IfJointData)
        {
            find = wis.Count > 0;
            if (find)
                dest = wis.Item(0);
        }
        else
        {
            // 按数据汇合条件， 检查是当前处理人能处理
            string inIds = "";
            string inCases = "";
            foreach (cWorkItem wix in wis)
            {
                if (Pubfunc.f_itemExists(uids, wix.subWi, ","))
                {
                    find = true;
                    dest = wix;
                    break;
                }

                _FindPossibleSubOfJoint(wft, uids, rcId, desc, wix.subWi, ref inIds, ref inCases);
                if (!string.IsNullOrEmpty(inIds))
                {
                    _CopyFmt(wft.RtId, inCases, rcId, uids);
                    dest = wix;
                    find = true;
                    break;
                }
            }
        }

        string wiid = "";
        if (!find)
        {
            // For a new joint item, subWi starts as the unfinished incoming item ids with uids
            // appended.
            string uids1 = _FindPossibleSubOfJoint(wft, wfPath, uids, rcId, desc, t1);

            Pubfunc.f_appItemToList(uids, ref uids1, ",", false);

            wiid = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdWiId, 1);
            // 这里要生成汇合的审批信息， 当是新生成的情况下
            dest = _CreateWi(op, wft, wiid, wfPath, rcId, uids1, "", default(System.DateTime), default(System.DateTime), "", false, "",false);
            dest.subWi = uids1;
            
            // Saving and caching before completeWi lets a later call for the same task find this
            // item through the cache fallback.
            wiRepo.addWi(dest); // 先插入数据库
            wiCache.Add(dest);
        }
        else
        {
            wiid = dest.WiId;
            // 增加处理人
            if (!Pubfunc.f_itemExists(uids, dest.subWi, ","))
            {   // 待处理的人数加 1
                wiRepo.addSubWi(ref dest, uids);
            }
        }

        wiRepo.completeWi(op, wft, dest, ref cases, ref wf, desc);
       
        return dest.WiId;
    }
    /// <summary>
    /// Copies the rows of every created table of the template from fromRcId to rcId. It then copies
    /// pictures and links when present, and cell formats. The two ? placeholders are positional:
    /// toRcId fills the select list and fromRcId the where clause, so the SetCol order above must
    /// stay in this order.
    /// </summary>
    void _CopyFmt(string rtId, string rcId, string fromRcId = "", string sha = "")
    {
        ESRtTables ts = GetTaskRtTables(rtId);
        string sql1 = "";
        string sql2 = "";
        CLDBCommon.cESParams bop1 = new CLDBCommon.cESParams();
        DBHelper.SetCol(ref bop1, "toRcId", rcId, CLDBCommon.ESDataTypes.ces_wString);
        DBHelper.SetCol(ref bop1, "fromRcId", fromRcId, CLDBCommon.ESDataTypes.ces_wString);

        foreach (ESRtTable tb1 in ts)
        {
            if (tb1.Created)
            {
                sql2 = tb1.GetSqlInsertFldNames(true);
                // Only ExcelServerRcId is replaced by the new id; the other system columns are
                // copied unchanged.
                sql1 = "insert into {0}({1},ExcelServerRtId,ExcelServerRcId,ExcelServerWiId,ExcelServerRn,ExcelServerCn) select {1}," +
                    "ExcelServerRtId,?,ExcelServerWiId,ExcelServerRn,ExcelServerCn from {0} where ExcelServerRcId=?";
                sql1 = string.Format(sql1, tb1.RefName, sql2);

                m_oDba.ExecSql(ref sql1, bop1);
            }
        }

        bool hasPic = false;
        bool hasLink = false;
        bool hasFmt = false;
        bool hasAtt = false;
        string atts = "";
        ts.HasSpecialFld(ref hasPic, ref hasLink, ref hasAtt, ref atts, ref hasFmt, ref atts, ref hasAtt);
        if (hasPic)
        {
            casePicRepo.CopyCasePicsOrLinks(fromRcId, rcId, rtId, sha, CESEnum_PicOrLink.ePic);
        }
        if (hasLink)
        {
            casePicRepo.CopyCasePicsOrLinks(fromRcId, rcId, rtId, sha, CESEnum_PicOrLink.eLink);
        }
        if(hasFmt)
        {
            #region #21950 区分sql语句
            string sql = "insert into ES_CaseFormat(rcId,rtfId,r,c,sh,data,UpdTime) " +
              "select ?,rtfId,r,c,sh,data,getdate() from ES_CaseFormat where rcId=?";
            // MySQL and GBase use now() in place of getdate() for the update time.
            if (m_oDba.DBMSType == CLDBCommon.DBMSTypes.ces_MySql || m_oDba.DBMSType == CLDBCommon.DBMSTypes.ces_GBase)
            {
                sql = sql.Replace("getdate()", "now()");
            }
            m_oDba.ExecSql(ref sql, bop1);
            #endregion
        }
    }

    /// <summary>
    /// Uses the given record id, or allocates one when it is empty, and returns it. The source row
    /// is selected by toRcId and inserted under the new id with state rcDoing. Its filler columns
    /// are copied. Parameter order must match the placeholders: new id, RtId, State, WiId, RcDesc,
    /// then the source id.
    /// </summary>
    string _CopyCase(string toRcId, string rtId, string wiDesc, string newRcid = "", string remindTxt = "")
    {
        if (string.IsNullOrEmpty(newRcid))
        {
            newRcid = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdRcId, 1);
        }
        string sql = "";

        CLDBCommon.cESParams bop1 = new CLDBCommon.cESParams();
        string cols = "fillDept,fillUser,fillDate,fillDeptName,fillUserName,lstFiller,lstFillerName,lstFillDate" +
            ",replacerId_fill,replacerName_fill,replacerId_lstFill,replacerName_lstFill";

        #region #21443
        sql = @"insert into ES_RepCase(RcId,RtId,State,WiId,RcDesc,{0}) select ?,?,?,?,?,{0} from ES_RepCase where RcId=?";
        sql = string.Format(sql, cols);
        DBHelper.SetCol(ref bop1, "NewRcId", newRcid, CLDBCommon.ESDataTypes.ces_wString);
        DBHelper.SetCol(ref bop1, "RtId", rtId, CLDBCommon.ESDataTypes.ces_wString);
        DBHelper.SetCol(ref bop1, "State", (int)CESEnum_rcState.rcDoing, CLDBCommon.ESDataTypes.ces_Short);
        DBHelper.SetCol(ref bop1, "WiId", wiDesc, CLDBCommon.ESDataTypes.ces_wString);
        DBHelper.SetCol(ref bop1, "RcDesc", remindTxt, CLDBCommon.ESDataTypes.ces_wString);
        DBHelper.SetCol(ref bop1, "RcId", toRcId, CLDBCommon.ESDataTypes.ces_wString);

        m_oDba.ExecSql(ref sql, bop1);
        #endregion
        return newRcid;
    }

    // 汇合的
    string _FindPossibleSubOfJoint(cWfTask wft, string pId, string uids, string rcId, string desc, cWfTask t1 = null)
    {
        // Data joining cannot proceed without an entry task, so this throws before any query runs.
        if (wft.IfJointData && t1 == null)
        {
            ThrowError("Error on cProcInst._FindPossibleSubOfJoint: 在汇合点有数据汇合条件的情况下，必须指定接入点任务");
        }

        string inIds = "";
        cWorkflowRepo opWf = new cWorkflowRepo();
        opWf.Connect(m_oDba2Local);

        // With no incoming tasks configured, nothing can be joined and "" is returned.
        opWf.GetInTaskIds(wft.TId, ref inIds);
        if (string.IsNullOrEmpty(inIds))
            return "";

        // 还涉及到当处于在撤回的情况下，如果一个节点被撤回了
        BOTable bot1 = SubTable("ES_WorkItem");
        bot1.ClearValuesAndFilter();
        bot1.SetFilter("PiId", pId);
        bot1.SetFilterIn("TId", inIds);
        // States numerically below wiState_Com count as unfinished. Only those items of the
        // incoming tasks in path pId are collected.
        bot1.SetFilter("State", (int)CESEnum_wiState.wiState_Com, "<");
        if (!bot1.GetList(false, "WiId,WiType"))
            ThrowError(bot1.ErrInfo);

        // 这里不等于 欠参时
        string find = "";
        for (int i = 0; i < bot1.RecordNum; i++)
        {
            // Every unfinished item of an incoming task counts (this version has no owed-parameter item type).
            Pubfunc.f_appItemToList(bot1.GetFldText("WiId", i), ref find, ",", false);
        }

        // 找到了，还要检查是否符合数据汇合的条件
        if (!wft.IfJointData || string.IsNullOrEmpty(find))
            return find;

        string inIds1 = "";
        string inCases = "";
        // With data joining, the collected ids are narrowed by the overload. The formats of the
        // matched cases are copied into rcId, and only the matched ids are returned; no match
        // returns "".
        _FindPossibleSubOfJoint(wft, uids, rcId, desc, find, ref inIds1, ref inCases);
        if (string.IsNullOrEmpty(inIds1))
            return "";
        _CopyFmt(wft.RtId, inCases, rcId, uids);
        return inIds1;
    }
}
#pragma warning restore CS1998
