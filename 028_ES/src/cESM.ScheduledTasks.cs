/*
 * Commits pending auto-commit work items and runs the scheduled jobs that visit every application
 * database. GetTasksToCommit packs each pending item into a string and groups the strings by
 * template id (rtId). CommitDataWriterWorkItems splits those strings again. For each item it loads
 * the case into local tables, applies preset values and rule queries, then saves and commits it in
 * its own transaction. The jobs (reminders, auto-commit, lock upkeep, agent revocation, query
 * schedule refresh) each point a connection state at one application's database after another and
 * collect per-database errors into one message. Session termination, batch check-in and calls to
 * database procedures and functions are also here.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Xml;

public partial class cESM : BaseDBOperator
{
    /// <summary>
    /// 提交表格、报表中的数据采集任务
    /// </summary>
    /// <param name="commitWiIds">提交成功的任务ID</param>
    /// <param name="autoCommitOnServer">是否自动提交服务器上的数据采集任务</param>
    /// <param name="sendMsg">是否发送消息</param>
    /// <returns>
    /// 无错误返回true
    /// 存在错误返回false
    /// 
    /// </returns>
    public bool CommitDataWriterWorkItems
    (
        ref string commitWiIds, 
        bool autoCommitOnServer = false, 
        bool sendMsg = false, 
        CLDBCommon.DBAgent dbAgent = null
    )
    {
        // Resets the error state, so ErrInfo read after a failed SaveCase or commit comes from
        // this run.
        ClearErr();

        // 获得要自动提交的任务
        Dictionary<string, string> dctToCommit = GetTasksToCommit(curOperator.UserId, autoCommitOnServer);
        // With nothing pending, the method returns before any repository is connected or any
        // transaction is opened.
        if ((dctToCommit.Count == 0)) { return true; }

        string sRtIds = "";
        string[] sRtIds_array = null;
        string sWiId = "";
        string sRcId = "";
        int iTId = 0;
        int iUserId = 0;
        string sTName = "";
        string sWiIds = "";
        string[] srtIds_sArr = null;
        cTmpRepo oTmpRepoe = new cTmpRepo();
        oTmpRepoe.Connect(this.m_oConnState, "", this.m_sLocalDbKey);
        cSaveResult oSr = new cSaveResult();
        bool blnRet = false;
        bool bTrans = false;
        string sAutoCommitData = "";
        Dictionary<string, string> dctFileFormat = new Dictionary<string, string>();
        string sFileExt = "";
        string sWiDesc = "";
        // Error text layout: "(RtName-TName-RcId-WiId-WiDesc)message". For example, template
        // "Sales", step "Check", case "R1", item "W1", description "Q1" and message "bad" give
        // "(Sales-Check-R1-W1-Q1)bad".
        string errref = @"({0}-{1}-{2}-{3}-{4}){5}";
        // Holds the whole packed entry strings that failed, not just ids. Later passes skip them,
        // and the method returns true only while this list is empty.
        List<string> lstErr2attemptCommit = new List<string>();

        // Counts the entries actually tried in the current pass. Zero means every returned entry
        // was already in the failed list, and the loop below uses that to stop.
        int iRtStateCnt = 0;
        cRuleQrys obRqs;
        bool bExeRQ = false;
        Enum_AutoCommitType objActType;
        cRuleAgent oRuleAgt = new cRuleAgent();
        oRuleAgt.Connect(this.st, "", this.m_sLocalDbKey);
        string sFileDownLoadPath;

        try
        {
            // Each pass works through everything returned so far, then queries again, so items
            // that became pending during the pass are taken on the next one.
            while (dctToCommit.Count > 0)
            {
                // Opens the pass's first transaction. After each entry it is committed or rolled
                // back and then reopened, so entries never share one transaction.
                BeginTrans(ref bTrans);

                // 对象规则有可能被修改了，所以需清空之后重新加载
                rulesCache.Clear();
                // Both caches are emptied at the start of every pass. Rules and work items loaded
                // in an earlier pass are therefore not reused after saves may have changed them.
                procInstRepo.wiCache.Clear();
                iRtStateCnt = 0;

                foreach (string sKey in dctToCommit.Keys)
                {
                    // The local template for this rtId must be ready before any case of it is
                    // loaded into the local tables.
                    oTmpRepoe.PrepareLocalTemplate(this.localDB, sKey);

                    // Rule queries are fetched once per rtId and reused by every entry under that
                    // key in RunQryRule.
                    obRqs = this.GetRuleQuerys(sKey, iTId);

                    // curRtTables is shared state. SaveCase works with it, and the error messages
                    // below take RtName from its first table.
                    curRtTables = GetRtTables(sKey);

                    sRtIds = dctToCommit[sKey];
                    // 将给出的任务信息用##@@分割，并存于sRtIds_array数组
                    sRtIds_array = sRtIds.Split(new string[] { "##@@" }, StringSplitOptions.None);

                    for (int iRtIdCnt = 0; iRtIdCnt < sRtIds_array.Length; iRtIdCnt++)
                    {
                        if ((!lstErr2attemptCommit.Contains(sRtIds_array[iRtIdCnt])))
                        {
                            // Entry fields, in the order GetTasksToCommit writes them: RcId, WiId,
                            // TId, TName, UserId, WiDesc, ExecRuleQry flag, AutoCommitType.
                            srtIds_sArr = sRtIds_array[iRtIdCnt].Split(new string[] { "@|#$" }, StringSplitOptions.None);
                            iRtStateCnt += 1;

                            // 解析
                            sRcId = srtIds_sArr[0];
                            sWiId = srtIds_sArr[1];
                            // int.Parse runs outside the inner try blocks. A non-numeric TId or
                            // UserId therefore reaches the outer catch and ends the whole run with
                            // false.
                            iTId = int.Parse(srtIds_sArr[2]);
                            sTName = srtIds_sArr[3];
                            iUserId = int.Parse(srtIds_sArr[4]);
                            sWiDesc = srtIds_sArr[5];
                            //是否执行 rule query
                            bExeRQ = srtIds_sArr[6] == "1";
                            objActType = (Enum_AutoCommitType)int.Parse(srtIds_sArr[7]);
                            // sWiIds holds only this entry's WiId. It is the id list passed to
                            // SaveCase and CommitCaseTrans, and after the loop it still holds the
                            // last entry's id.
                            sWiIds = sWiId;

                            // Sets up lock and hidden-field information for this template, user
                            // and step before the case is loaded. LoadCaseAndPreset reads
                            // lockAndHiddenInf when it fills standard values.
                            InitLockAndHiddenInf(sKey, iUserId, iTId, false);

                            // 需要以任务ID获取附件文件下载路径
                            cESParams oParams = new cESParams();
                            DBHelper.SetCol(ref oParams, "rcId", sRcId);
                            sFileDownLoadPath = "";
                            // A file path is only built for cases that have an ES_RcAdd row.
                            // Otherwise sFileDownLoadPath stays empty.
                            using (IESRecordset rsRcAdd = this.m_oDba.ExecQuery("select PhyFileName from ES_RcAdd Where rcId = ?", oParams))
                            {
                                if (!rsRcAdd.eof)
                                {
                                    // dctFileFormat keeps the extension per rtId for the whole
                                    // run, so ES_Tmp is read at most once per template.
                                    if (dctFileFormat.ContainsKey(sKey))
                                    {
                                        sFileExt = dctFileFormat[sKey];
                                    }
                                    else
                                    {
                                        oParams = new cESParams();
                                        DBHelper.SetCol(ref oParams, "rtId", sKey);
                                        using (IESRecordset ds1 = this.m_oDba.ExecQuery("select FileFormat from ES_Tmp Where rtId = ?", oParams))
                                        {
                                            // Reads FileFormat from the first row and maps it
                                            // through FileFormat2Type, which falls back to "xls".
                                            sFileExt = FileFormat2Type((CESEnum_fileFormat)ds1.get_fieldsInt("FileFormat", 0));
                                            dctFileFormat.Add(sKey, sFileExt);
                                        }
                                    }
                                    // For example, case "R1" with the xlsx format gives "R1.xlsx".
                                    // GetFormFile receives this path by ref and may change it
                                    // before SaveCase uses it.
                                    sFileDownLoadPath = sRcId + "." + sFileExt;

                                    var obFF = new ESFormFileRepo();
                                    obFF.Connect(st, "", "");
                                    obFF.GetFormFile(sRcId, ref sFileDownLoadPath, sWiIds, st.db);
                                }
                            }

                            // 自动提交
                            sAutoCommitData = "";
                            // Preset values are only gathered for AutoCommitType 0 or
                            // SenderIsSelf. Other types, such as ByCond, load the case without
                            // them.
                            if ((objActType == 0
                                    || objActType == Enum_AutoCommitType.SenderIsSelf))
                            {
                                // Gives "" when no workflow field has AutoCommitData, and
                                // LoadCaseAndPreset then writes no field updates.
                                sAutoCommitData = this.GetAutoCommitDataXml(sKey, iTId);
                                if ((this.sharedRuleAgent != null))
                                {
                                    // 清除hash表中对应的用户信息，以保证该hash表中的key和锁表中的key一致
                                    this.sharedRuleAgent.ClearUserInfo();
                                }
                            }
                            // Loading fills the local tables that RunQryRule and SaveCase work on,
                            // so it has to come before both.
                            LoadCaseAndPreset(sWiIds, sKey, sRcId, sWiId, iUserId, sAutoCommitData);

                            if (bExeRQ)
                            {
                                // Arguments go in by position: the case id lands in the parameter
                                // named passing_wiId, TName in saveFromName, and the work item id
                                // in passing_stdIds.
                                this.RunQryRule(obRqs, sKey, sRcId, sTName, iUserId, sWiIds, oRuleAgt);
                            }
                            
                            try
                            {
                                // On success oSr carries newNormalWiIds, which are added to
                                // commitWiIds below.
                                bool blOk = this.SaveCase(sWiIds, sKey, sRcId, ref oSr, false, sWiId, iTId, sTName, false, iUserId,
                                                    "", false, false, false, false, false, "", sFileDownLoadPath, objActType);

                                // A failed save records the error and marks the entry as failed.
                                // It rolls back and reopens the transaction so the next entry
                                // starts clean, and continue skips the commit and the id
                                // collection.
                                if (!blOk)
                                {
                                    // 记录失败的任务，后续不再重试
                                    SetErr((string.Format(errref, curRtTables.Item(0).RtName, sTName, sRcId, sWiId, sWiDesc, ErrInfo.ErrDescription))
                                    , CESEnum_ErrType.Customed, "");
                                    if (!lstErr2attemptCommit.Contains(sRtIds_array[iRtIdCnt]))
                                        lstErr2attemptCommit.Add(sRtIds_array[iRtIdCnt]);

                                    RollbackTrans(ref bTrans);
                                    BeginTrans(ref bTrans);
                                    continue;
                                }
                            }
                            catch (Exception ex)
                            {
                                // The log entry goes through a separately created accessor that
                                // commits on its own, so it is kept even though the main
                                // transaction is rolled back right after.
                                var wDBA = DBHelper.CreateDba(this.st, "");
                                DBHelper.LogAction(wDBA, m_oConnState, GetErrMsg(53141, new string[0])
                                            , string.Format(errref, curRtTables.Item(0).RtName, sTName, sRcId, sWiId, sWiDesc, ex.Message)
                                            , sKey, sRcId, sWiId, CESEnum_LogType.UserOperation);
                                wDBA.CommitTrans();
                                wDBA.CloseConn();
                                SetErr((string.Format(errref, curRtTables.Item(0).RtName, sTName, sRcId, sWiId, sWiDesc, ex.Message))
                                        , CESEnum_ErrType.Customed, "");
                                if ((!lstErr2attemptCommit.Contains(sRtIds_array[iRtIdCnt])))
                                    lstErr2attemptCommit.Add(sRtIds_array[iRtIdCnt]);
                                RollbackTrans(ref bTrans);
                                BeginTrans(ref bTrans);
                                continue;
                            }
                            
                            // Only entries that saved successfully reach this point. Their WiId
                            // and any new item ids from SaveCase are appended to commitWiIds with
                            // comma separators.
                            Pubfunc.f_appItemToList(sWiId, ref commitWiIds, ",", false);

                            Pubfunc.f_appItemToList(oSr.newNormalWiIds, ref commitWiIds, ",", false);

                            try
                            {
                                // Committing after each entry means a later entry's failure cannot
                                // undo cases already committed.
                                bool blnRet1 = CommitCaseTrans(ref bTrans, sWiIds);
                                if (!blnRet1)
                                {
                                    // As in the save catch, the log is written and committed
                                    // through its own accessor before the main transaction is
                                    // rolled back.
                                    CLDBCommon.IDBAccessor tmpDba = DBHelper.CreateDba(this.st, "");
                                    DBHelper.LogAction(tmpDba, m_oConnState, GetErrMsg(53141, new string[0])
                                            , string.Format(errref, curRtTables.Item(0).RtName, sTName, sRcId, sWiId, sWiDesc, ErrInfo.ErrDescription)
                                            , sKey, sRcId, sWiId, CESEnum_LogType.UserOperation);

                                    tmpDba.CommitTrans();
                                    tmpDba.CloseConn();
                                    SetErr((string.Format(errref, curRtTables.Item(0).RtName, sTName, sRcId, sWiId, sWiDesc, ErrInfo.ErrDescription))
                                        , CESEnum_ErrType.Customed, "");
                                    if (!lstErr2attemptCommit.Contains(sRtIds_array[iRtIdCnt]))
                                        lstErr2attemptCommit.Add(sRtIds_array[iRtIdCnt]);
                                    RollbackTrans(ref bTrans);
                                }
                            }
                            catch (Exception ex)
                            {
                                // Here the log goes through m_oDba, the main accessor, and only
                                // then is RollbackTrans called.
                                DBHelper.LogAction(m_oDba, m_oConnState, GetErrMsg(53141, new string[0])
                                        , string.Format(errref, curRtTables.Item(0).RtName, sTName, sRcId, sWiId, sWiDesc, ex.Message)
                                        , sKey, sRcId, sWiId, CESEnum_LogType.UserOperation);

                                SetErr("Error in cESM.CommitDataWriterWorkItems: " + ex.Message, CESEnum_ErrType.Customed, "");
                                if (!lstErr2attemptCommit.Contains(sRtIds_array[iRtIdCnt]))
                                    lstErr2attemptCommit.Add(sRtIds_array[iRtIdCnt]);

                                RollbackTrans(ref bTrans);
                            }

                            // **提交数据后，重新开始一个新的事务
                            BeginTrans(ref bTrans);
                        }
                    }
                }

                // Handles the rules marked deleted in rulesCache during this pass before the
                // pass's last commit.
                PackDeletedRules(rulesCache);

                // A failed final commit ends the run with false at once. No further passes run and
                // no message is sent, and the finally block still calls EndTrans.
                blnRet = CommitCaseTrans(ref bTrans, sWiIds);
                if (!blnRet)
                {
                    return false;
                }

                // 再次查询是否还有要自动提交的任务
                if (autoCommitOnServer)
                {
                    // The userId given to GetTasksToCommit only decides which user a multi-user
                    // item is committed as. The flag alone picks the query. If nothing was tried,
                    // the loop stops when no entry is left or all returned entries have already
                    // failed.
                    if (iRtStateCnt == 0)
                    {
                        dctToCommit = GetTasksToCommit(curOperator.UserId, false);
                        if (dctToCommit.Count == 0 || !HasUntriedTask(dctToCommit, lstErr2attemptCommit)) { break; }
                    }
                    else
                    {
                        // After a pass that tried entries, server auto-commit items are queried
                        // first, and the current user's items are used only when none remain.
                        dctToCommit = GetTasksToCommit(0, true);
                        if (dctToCommit.Count == 0)
                        {
                            dctToCommit = GetTasksToCommit(curOperator.UserId, false);
                        }
                    }
                }
                else
                {
                    // Without server mode, a pass that tried nothing means every returned entry
                    // already failed, and the loop ends.
                    if (iRtStateCnt == 0) { break; }
                    dctToCommit = GetTasksToCommit(curOperator.UserId, false);
                }

                // A non-zero msgOp sends one notification after each pass.
                if (this.msgOp != 0)
                {
                    cIMA.SendMsgNotify(this.st, this.msgOp);
                }
            }

            // 发送任务提交成功的消息给服务器
            if (sendMsg && !string.IsNullOrEmpty(commitWiIds))
            {
                cSendMessage.Init(base.m_oConnState.server, base.m_oConnState.port, base.m_oConnState.proxy, base.m_oConnState.db);
                cSendMessage.SendESMsg(CESEnum_IMesop.esopSubmitWi, "", "", "", commitWiIds, "", "", 0, "", dbAgent);
            }

            // True only if no entry failed in any pass. Committed entries stay committed either
            // way.
            return (lstErr2attemptCommit.Count == 0);
        }
        catch (Exception er)
        {
            // Only server mode writes the unexpected error to the action log. Both modes set the
            // error and return false.
            if (autoCommitOnServer)
                DBHelper.LogAction(this.m_oConnState, GetErrMsg(53141, new string[0])
                    , er.Message
                    , "", "", "", CESEnum_LogType.UserOperation);

            SetErr("Error in cESM.CommitDataWriterWorkItems: " + er.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            // Runs on every exit, including the early false return after the final commit, and
            // closes a transaction that may still be open.
            EndTrans(bTrans);
        }
    }

    /// <summary>
    /// <para>获取指定用户要自动提交的任务</para>
    /// <para>返回：表格ID1
    ///            ##@@表格ID2</para>
    /// </summary>
    /// <param name="userId">用户ID</param>
    /// <param name="autoCommit">是否自动提交</param>
    /// <returns></returns>
    private Dictionary<string, string> GetTasksToCommit(int userId, bool autoCommit = false)
    {
        // Rows must come grouped by RtId. A group is written to the dictionary when RtId changes,
        // so an RtId that appears again after another one would make Dictionary.Add throw.
        var obDT = this.procInstRepo.GetAutoCommitTable(autoCommit);
        Dictionary<string, string> dct意义待定 = new Dictionary<string, string>();

        // An empty table gives an empty dictionary, which the caller treats as nothing to commit.
        if (obDT.RecordNum == 0) { return dct意义待定; }

        string sLastRtId = "";
        string T1 = "";
        string W1 = "";
        string R1 = "";
        string R2 = "";
        string tName = "";
        string minorN = "";
        string nom1999 = "";
        string sWiDesc = "";

        bool bR5 = false;

        // Remembers each WiId already handled. Only the first row of a WiId yields an entry, and
        // later rows of it serve only as candidates in the user scan below.
        Dictionary<string, int> nothing1 = new Dictionary<string, int>();

        Enum_AutoCommitType eact = Enum_AutoCommitType.SenderIsSelf;

        for (int i = 0; i < obDT.RecordNum; i++)
        {
            T1 = obDT.GetFldText("RtId", i);
            W1 = obDT.GetFldText("WiId", i);
            eact = (Enum_AutoCommitType)obDT.GetFldValue<int>("AutoCommitType", i, false);

            // WiId不相同则处理，否则重复
            if (!nothing1.ContainsKey(W1))
            {
                nothing1.Add(W1, 0);
                nom1999 = "";
                // Picks the user to commit as. Types 0 and SenderIsSelf use the row's UserId.
                // Other types scan all rows of the same WiId and stop at the first row with State1
                // = 1 (taking ComBy) or the first row whose UserId equals userId. Otherwise they
                // keep the first row's UserId. For example, rows (7, State1 0), (9, State1 0),
                // (State1 1, ComBy 4): userId 9 gives "9", and userId 0 gives "4".
                switch (eact)
                {
                    case 0:
                        nom1999 = obDT.GetFldText("UserId", i);
                        break;
                    case Enum_AutoCommitType.SenderIsSelf:
                        nom1999 = obDT.GetFldText("UserId", i);
                        break;
                    default:
                        for (int j = 0; j < obDT.RecordNum; j++)
                        {
                            if (obDT.GetFldText("WiId", j) == W1)
                            {
                                if (obDT.GetFldValue<int>("State1", j, false) == 1)
                                {
                                    nom1999 = obDT.GetFldText("ComBy", j);
                                    break;
                                }
                                
                                if (obDT.GetFldText("UserId", j) == userId.ToString())
                                {
                                    nom1999 = userId.ToString();
                                    break;
                                }

                                if (string.IsNullOrEmpty(nom1999))
                                {
                                    nom1999 = obDT.GetFldText("UserId", j);
                                }
                            }
                        }
                        break;
                }
                
                R1 = obDT.GetFldText("RcId", i);
                R2 = obDT.GetFldText("TId", i);
                tName = obDT.GetFldText("TName", i);
                sWiDesc = obDT.GetFldText("WiDesc", i);

                // 是否执行规则查询
                bR5 = obDT.GetFldValue<int>("ExecRuleQry", i, false) != 0;

                // For ByCond, the case is loaded into local tables and CondSpec is checked with a
                // new rule agent while the list is being built. int.Parse throws if no user was
                // found. A false answer drops the item, and its WiId stays in nothing1.
                if (eact == Enum_AutoCommitType.ByCond)
                {
                    LoadCaseAndPreset(W1, T1, R1, W1, int.Parse(nom1999));
                    var agent = new cRuleAgent();
                    agent.Connect(this.m_oConnState, "", this.m_sLocalDbKey);
                    agent.InitForApp(T1, int.Parse(nom1999), R1, W1, tName, null, null, true);
                    bool bAnswerIsTrue = agent.AnswerIsTrue(obDT.GetFldText("CondSpec", i), T1, R1, W1, tName);
                    if (!bAnswerIsTrue) continue;
                }

                // On a new RtId, the previous group's joined string is stored and a new group
                // starts.
                if (T1 != sLastRtId)
                {
                    if (sLastRtId != "")
                    {
                        dct意义待定.Add(sLastRtId, minorN);
                    }

                    minorN = "";
                    sLastRtId = T1;
                }

                // Entry example: "R1@|#$W1@|#$3@|#$Step@|#$7@|#$desc@|#$1@|#$0". Entries in a
                // group are joined with "##@@", the separators CommitDataWriterWorkItems splits
                // on.
                Pubfunc.f_appItemToList(string.Format("{0}@|#${1}@|#${2}@|#${3}@|#${4}@|#${5}@|#${6}@|#${7}",
                                        R1, W1, R2, tName, nom1999, sWiDesc, bR5 ? "1" : "0", (int)eact), ref minorN
                        , "##@@", false);
            }
        }
        // Stores the last group, which the loop only writes when RtId changes.
        if (minorN != "")
        {
            dct意义待定.Add(sLastRtId, minorN);
        }

        return dct意义待定;
    }

    /// <summary>
    /// Returns true when at least one returned task has not failed yet.
    /// </summary>
    private static bool HasUntriedTask(Dictionary<string, string> dct, List<string> failed)
    {
        // Compares whole packed entries against the failed list, the same strings
        // CommitDataWriterWorkItems records. An empty dictionary gives false.
        foreach (string sVal in dct.Values)
        {
            foreach (string sRt in sVal.Split(new string[] { "##@@" }, StringSplitOptions.None))
            {
                if (!failed.Contains(sRt)) { return true; }
            }
        }
        return false;
    }

    private string FileFormat2Type(CESEnum_fileFormat fileFormat = CESEnum_fileFormat.xls)
    {
		// "xls" is the result for xls itself and for any value not listed.
		var str = "xls";
		switch (fileFormat)
		{
			case CESEnum_fileFormat.xls:
				break;
			case CESEnum_fileFormat.xlsx:
				str = "xlsx";
				break;
			case CESEnum_fileFormat.xlsm:
				str = "xlsm";
				break;
			case CESEnum_fileFormat.xlsb:
				str = "xlsb";
				break;
            default:
                break;
		}
		return str;
	}


    /// <summary>
    /// This builds the preset values of the fields as, for example, &lt;Datas&gt;&lt;Data Id="5"
    /// v="abc"/&gt;&lt;/Datas&gt;. Fields with an empty AutoCommitData are left out.
    /// </summary>
    /// <summary>
    /// Loads case rcId (work item wiId) into the local tables under kk for a save made here as
    /// userId: its rows, pictures and links; the preset values autoCommitData
    /// (GetAutoCommitDataXml: Data Id=RtfId v=value) are written over its fields, and the standard
    /// values of stdList (GetFldStds) filled in.
    /// </summary>
    private cRuleQrys GetRuleQuerys(string rtId, int wftId)
    {
        // Reads the rules matching this rtId and wftId under the fixed Op and RuleType filter
        // values.
        cRuleQryRepo cRuleQryRepo = new cRuleQryRepo();
        cRuleQryRepo.Connect(m_oConnState, "");
        CESType_FilterRule cESType_FilterRule = new CESType_FilterRule();
        cESType_FilterRule.rtIds = rtId;
        cESType_FilterRule.wftId = wftId;
        cESType_FilterRule.Op = 7.ToString();
        cESType_FilterRule.RuleType = 0.ToString();
        cRuleQrys cRuleQrys = cRuleQryRepo.GetAll(cESType_FilterRule);
        // A null result is turned into an exception through ThrowError, so callers never get null
        // back.
        if (cRuleQrys == null)
        {
            ThrowError(cRuleQryRepo.ErrInfo);
        }
        return cRuleQrys;
    }

    private void RunQryRule(cRuleQrys rules, string rtIds, string passing_wiId, string saveFromName, int saveUserId, string passing_stdIds, cRuleAgent ruleAgent)
    {
        // With no rules there is nothing to run, and the agent is left untouched.
        if (rules == null || rules.Count == 0)
        {
            return;
        }
        // The same agent is reused for every entry in a run. Resetting first clears any queue left
        // from the previous entry.
        ruleAgent.Reset();
        ruleAgent.InitForApp(rtIds, saveUserId, passing_wiId, passing_stdIds, saveFromName, null, null, true);
        for (int i = 0; i < rules.Count; i++)
        {
            ruleAgent.AppendRuleObj(rules.Item(i), true);
        }
        cRuleQry cRuleQry = null;
        bool stopMe = false;
        string passingString = "";
        int itemId = 0;
        // Pops the queued rules until none remain. A rule runs when its ExecConSpec is empty or
        // evaluates true, and the values ApplyQry returns by ref are not read here.
        while (!ruleAgent.IsEmpty)
        {
            cRuleBase aRule = null;
            ruleAgent.Pop(ref aRule);
            cRuleQry = (cRuleQry)aRule;
            if (cRuleQry.ExecConSpec.Length <= 0 || ruleAgent.AnswerIsTrue(cRuleQry.ExecConSpec, rtIds, passing_wiId, passing_stdIds, saveFromName))
            {
                ruleAgent.ApplyQry(false, ref stopMe, ref stopMe, ref passingString, ref stopMe, ref itemId, false);
            }
        }
        // Resetting again leaves the agent empty for the next case.
        ruleAgent.Reset();
    }

    private void LoadCaseAndPreset(string kk, string rtId, string rcId, string wiId, int userId, Dictionary<int, string> vals, List<AutoValueFld> stdList, bool isImport)
    {
        // The field values (field id -> value) go in as the autoCommit data's Id/v elements.
        XmlDocument doc = new XmlDocument();
        // Builds the same Datas/Data Id/v layout that the string overload parses. An empty
        // dictionary passes "", so no field is updated.
        doc.AppendChild(doc.CreateElement("Datas"));
        foreach (KeyValuePair<int, string> kv in vals)
        {
            XmlElement data = doc.CreateElement("Data");
            data.SetAttribute("Id", kv.Key.ToString());
            data.SetAttribute("v", kv.Value);
            doc.DocumentElement.AppendChild(data);
        }
        LoadCaseAndPreset(kk, rtId, rcId, wiId, userId, vals.Count > 0 ? doc.OuterXml : "", stdList, isImport);
    }

    private void LoadCaseAndPreset(string kk, string rtId, string rcId, string wiId, int userId, string autoCommitData = "", List<AutoValueFld> stdList = null, bool isImport = false)
    {
        // Reloads curRtTables for rtId, replacing whatever the caller set, because field lookups
        // below depend on it.
        curRtTables = GetRtTables(rtId);
        // The case's rows are loaded first, then its pictures and links, all under the local key
        // kk.
        LoadCaseTables(kk, rtId, rcId, wiId, isImport);
        casePicRepo.Db2Local_(CESEnum_PicOrLink.ePic, kk, rcId);
        casePicRepo.Db2Local_(CESEnum_PicOrLink.eLink, kk, rcId);
        if (!string.IsNullOrEmpty(autoCommitData))
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(autoCommitData);
            foreach (XmlElement data in doc.DocumentElement.ChildNodes)
            {
                // Data elements whose Id matches no field of the template are skipped.
                ESRtField fld = curRtTables.FindFld(int.Parse(data.GetAttribute("Id")));
                if (fld == null) continue;
                ESRtTable tab = curRtTables.ItemById(fld.RttId);
                // Local table name: for example, table 12 gives "T12", and as a cross-style table
                // with HeadMark "A" it gives "T12_A". The column is "F" plus the field id.
                string table = "T" + tab.Id + (tab.Style == CESEnum_TabStyle.cross ? "_" + fld.HeadMark : "");
                cESParams ps = new cESParams();
                ps.SetText(0, "v", data.GetAttribute("v"));
                ps.SetText(1, "kk", kk);
                string sql = "update " + table + " set F" + fld.Id + "=? where kk=?";
                // Every local row with this kk gets the value. A failed update throws with the
                // accessor's message.
                if (!localDba.ExecSql(ref sql, ps)) ThrowError(localDba.errDescription);
            }
        }
        // Standard values are filled only when a non-empty list is given. The xml that
        // FillAutoIdsAndSysVars writes back is not used here.
        if (stdList != null && stdList.Count > 0)
        {
            string xml = "";
            FillAutoIdsAndSysVars(rtId, kk, userId, lockAndHiddenInf.FldsHasAuth, m_oConnState.loginInfo.sesId, rcId, ref xml, wiId, stdList);
        }
    }

    private string GetAutoCommitDataXml(string rtId, int tId)
    {
        cWorkflowRepo obWR = new cWorkflowRepo();
        // Reads workflow field settings through the local accessor, not the main database
        // connection.
        obWR.Connect(this.localDba);

        var obWFs = new cWftFlds();
        obWR.InitWftFlds(rtId, tId, ref obWFs);

        // No fields for this template and step means no preset XML.
        if (obWFs == null || obWFs.Count == 0) { return ""; }

        var obXD = new XmlDocument();
        var obXE = obXD.CreateElement("Datas");
        XmlElement obXE_Childs;
        foreach (CESType_wftFld obWF in obWFs)
        {
            // Only fields with AutoCommitData become Data elements. For example, RtfId 8 with "x"
            // gives <Datas><Data Id="8" v="x" /></Datas>.
            if (!string.IsNullOrEmpty(obWF.AutoCommitData))
            {
                obXE_Childs = obXD.CreateElement("Data");
                obXE_Childs.SetAttribute("Id", obWF.RtfId.ToString());
                obXE_Childs.SetAttribute("v", obWF.AutoCommitData);

                obXE.AppendChild(obXE_Childs);
            }
        }

        // If no field carried a value, "" is returned, and LoadCaseAndPreset then skips the update
        // loop.
        if (obXE.ChildNodes.Count == 0) { return ""; }

        return obXE.OuterXml;
    }

    /// <summary>
    /// 根据目标数据，以获得其ID
    /// </summary>
    /// <param name="objId">业务ID</param>
    /// <param name="objType">目标类型</param>
    /// <returns></returns>
    public string GetRtId(int objId, CESEnum_objType objType)
    {
        // Each object type has its own table and id column, and the row is looked up by ObjId.
        ClearErr();
        
        BOTable reObj = null;
        string repId = "";

        switch (objType)
        {
            case CESEnum_objType.objRt:
            {
                var repObj = new cTmpRepo();
                reObj = repObj.SubTable("ES_Tmp");
                repId = "rtId";
                break;
            }
            case CESEnum_objType.objWord:
            {
                var repObj = new ESTmpWordRepo();
                reObj = repObj.MainTable;
                repId = "rtId";
                break;
            }
            case CESEnum_objType.objQry:
            {
                var repObj = new ESQryRepo();
                reObj = repObj.SubTable("ES_StdQry");
                repId = "StdId";
                break;
            }
            case CESEnum_objType.objSmsQry:
            {
                var repObj = new ESSmCmdQryRepo();
                reObj = repObj.SubTable("ES_SmQry");
                repId = "CmdId";
                break;
            }
            // Only the four listed types are handled. For any other, reObj stays null and the
            // Connect call throws NullReferenceException to the caller.
            default:
                break;
        }
        reObj.Connect(this.m_oDba);
        reObj.SetFilter("ObjId", objId);
        // When no row is found, the repository's error is copied and "" is returned.
        if (!reObj.GetOne(repId))
        {
            SetErr(reObj.ErrInfo);
            return "";
        }
        var reDT = reObj.GetFldText(repId, 0);
        return reDT;
    }

    #region 生成催办邮件
    /// <summary>
    /// 生成催办邮件
    /// </summary>
    /// <returns></returns>
    public bool MakeReminderMails()
    {
        try
        {
            ESApplicationRepo repApp = new ESApplicationRepo();
            repApp.Connect(this.st, "", "");
            cESApplications objApps = repApp.GetAll();
            if (objApps == null)
            {
                SetErr(repApp.ErrInfo);
                return false;
            }

            // The same connection state is pointed at each application's database and appId in
            // turn.
            CESTypeConnState objConnState = this.st;
            string sErrInfo = "";

            foreach (cESApplication objApp in objApps)
            {
                objConnState.db = objApp.Db;
                objConnState.loginInfo.appId = objApp.AppId;

                cWorkItemRepo objWIRep = new cWorkItemRepo();
                objWIRep.Connect(objConnState);
                // A null list is an error for this database only. Its number and text are
                // collected, and the loop moves on.
                cWorkItems objWIs = objWIRep.getNormalWiUnReadOrComLst();
                if (objWIs == null)
                {
                    SetErr(objWIRep.ErrInfo);
                    sErrInfo += "(" + objConnState.db + "," + objWIRep.ErrNumber.ToString() + ")" + objWIRep.ErrDescription + "\n";
                    continue;
                }

                // Databases with no matching work items send no notices.
                if (objWIs.Count == 0)
                    continue;

                cProcInstRepo objProcInstRep = new cProcInstRepo();
                objProcInstRep.Connect(objConnState);
                // A failure to send notices is collected as "(db,number)description" plus a
                // newline, and the next database still runs.
                if (!objProcInstRep.SendDeadlineNotices(objWIs))
                {
                    sErrInfo += "(" + objConnState.db + "," + objProcInstRep.ErrNumber.ToString() + ")" + objProcInstRep.ErrDescription + "\n";
                    continue;
                }
            }
            // Any collected error makes the whole call return false, even though the other
            // databases were processed.
            if (sErrInfo.Length > 0)
            {
                SetErr(sErrInfo, CESEnum_ErrType.Customed);
                return false;
            }
            return true;
        }
        catch (Exception ex)
        {
            // An unexpected exception stops the remaining databases and the method falls through
            // to false.
            SetErr(ex);
        }

        return false;
    }
    #endregion

    #region 自动提交
    /// <summary>
    /// 自动提交
    /// </summary>
    /// <returns></returns>
    public bool AutoCommit()
    {
        ESApplicationRepo repApp = new ESApplicationRepo();
        repApp.Connect(this.st, "", "");
        cESApplications objApps = repApp.GetAll();
        if (objApps == null)
        {
            SetErr(repApp.ErrInfo);
            return false;
        }

        CESTypeConnState objConnState = this.st;
        string sErrInfo = "";

        foreach (cESApplication objApp in objApps)
        {
            try
            {
                objConnState.db = objApp.Db;
                objConnState.loginInfo.appId = objApp.AppId;
                string sIds = "";

                // A fresh cESM per database runs the commit in server mode without its own
                // message. The collected ids come back in sIds.
                cESM objESM = new cESM();
                objESM.Connect(objConnState);
                if (!objESM.CommitDataWriterWorkItems(ref sIds,true,false))
                {
                    sErrInfo += "(" + objConnState.db + ")" + objESM.ErrDescription + "\n";
                    // A failed commit is recorded in the summary and also reported through
                    // NotifyTaskExecErr with this database's name.
                    NotifyTaskExecErr(0, CESEnum_AutoTaskType.WfDeadline, objConnState.db, 1, objESM.ErrDescription);
                }

                // The notice is queued when there is no fwSetting or when both FWSyscode and FWUrl
                // are set.
                if (objESM.fwSetting == null
                    || (
                        !string.IsNullOrEmpty(objESM.fwSetting.FWSyscode)
                        && !string.IsNullOrEmpty(objESM.fwSetting.FWUrl)
                        ))
                {
                    objESM.QueueFwNotice(sIds, sIds);
                }

                // One submit message per database is sent with all ids committed there, even if
                // some entries failed.
                if (sIds.Length > 0)
                {
                    cSendMessage.Init(m_oConnState.server, m_oConnState.port, m_oConnState.proxy, "");
                    cSendMessage.SendESMsg(CESEnum_IMesop.esopSubmitWi, "", "", "", sIds, "", "", 0, "");
                }
            }
            catch (Exception ex)
            {
                // An exception in one database is collected, and the loop goes on to the next.
                sErrInfo += "(" + objConnState.db + ")" + ex.Message + "\n";
            }
        }

        // After the loop this object is connected again with this.st.
        Connect(this.st, "", "");

        if (sErrInfo.Length > 0)
        {
            SetErr(sErrInfo, CESEnum_ErrType.Customed);
            return false;
        }
        return true;
    }
    #endregion

    #region 履行锁表维护
    /// <summary>
    /// 履行锁表维护
    /// </summary>
    /// <returns></returns>
    public bool SetLocks()
    {
        ESApplicationRepo repApp = new ESApplicationRepo();
        repApp.Connect(this.st, "", "");
        cESApplications objApps = repApp.GetAll();
        if (objApps == null)
        {
            SetErr(repApp.ErrInfo);
            return false;
        }

        CESTypeConnState objConnState = this.st;
        string sErrInfo = "";

        foreach (cESApplication objApp in objApps)
        {
            try
            {
                objConnState.db = objApp.Db;
                objConnState.loginInfo.appId = objApp.AppId;

                // Each database gets its own accessor. The repository joins its transaction, so
                // the three view updates are committed together.
                CLDBCommon.IDBAccessor objDBA = DBHelper.CreateDba(objConnState, "");
                cTmpRepo objTmpRepo = new cTmpRepo();
                objTmpRepo.JoinTrans(objDBA);
                objTmpRepo.LockViewsDependDate();
                objTmpRepo.LockDeleteViewsDependDate();
                objTmpRepo.HideViewsDependDate();
                objDBA.CommitTrans();
            }
            catch (Exception ex)
            {
                // No rollback is called here. The message is collected and the next database is
                // still processed.
                sErrInfo += "(" + objConnState.db + ")" + ex.Message + "\n";
            }
        }

        if (sErrInfo.Length > 0)
        {
            SetErr(sErrInfo, CESEnum_ErrType.Customed);
            return false;
        }
        return true;
    }
    #endregion

    #region 处理ES_Notices中ufnoticetime为null的记录
    /// <summary>
    /// 处理ES_Notices中ufnoticetime为null的记录
    /// </summary>
    /// <returns></returns>
    public bool SetNoticeState()
    {
        ESTmpNoticeRepo objTmpNoticeRepo = new ESTmpNoticeRepo();
        objTmpNoticeRepo.Connect(this.st, "", "");
        // A failure copies the repository's error and returns false.
        if (!objTmpNoticeRepo._RenewTodayTmpNoticesInOtherDb())
        {
            SetErr(objTmpNoticeRepo.ErrInfo);
            return false;
        }
        return true;
    }
    #endregion

    #region 解除代理人
    /// <summary>
    /// 解除代理人
    /// </summary>
    public void RevokeAgent()
    {
        ESApplicationRepo repApp = new ESApplicationRepo();
        repApp.Connect(this.st, "", "");
        cESApplications objApps = repApp.GetAll();
        if (objApps == null)
        {
            SetErr(repApp.ErrInfo);
            return;
        }

        CESTypeConnState objConnState = this.st;
        string sErrInfo = "";

        foreach (cESApplication objApp in objApps)
        {
            try
            {
                objConnState.db = objApp.Db;
                objConnState.loginInfo.appId = objApp.AppId;

                ESAgentSetRepo objESAgentSetRepo = new ESAgentSetRepo();
                objESAgentSetRepo.Connect(objConnState);
                // Revocation runs per database. Because the method returns nothing, errors can
                // only be seen through ErrInfo afterwards.
                objESAgentSetRepo.Revoke();
            }
            catch (Exception ex)
            {
                sErrInfo += "(" + objConnState.db + ")" + ex.Message + "\n";
            }
        }

        if (sErrInfo.Length > 0)
        {
            SetErr(sErrInfo, CESEnum_ErrType.Customed);
        }
    }
    #endregion


    #region 刷新计划
    /// <summary>
    /// 刷新计划
    /// </summary>
    public void QryRefreshSch()
    {
        ClearErr();
        ESApplicationRepo repApp = new ESApplicationRepo();
        repApp.Connect(this.st, "", "");
        cESApplications objApps = repApp.GetAll();
        if (objApps == null)
        {
            SetErr(repApp.ErrInfo);
            return;
        }

        CESTypeConnState objConnState = this.st;
        string sErrInfo = "";

        foreach (cESApplication objApp in objApps)
        {
            try
            {
                objConnState.db = objApp.Db;
                objConnState.loginInfo.appId = objApp.AppId;

                ESQryRepo repObj = new ESQryRepo();
                repObj.Connect(objConnState);
                // A null list is collected as an error for that database. An empty list is
                // skipped.
                cESQrys objs = repObj.GetAll(false, "", true);
                if (objs == null)
                {
                    sErrInfo += "(" + objConnState.db + ")" + repObj.ErrDescription + "\n";
                    continue;
                }
                else if (objs.Count > 0)
                {
                    foreach (cESQry obj in objs)
                    {
                        // repObj is connected again with this.st before each refresh.
                        repObj.Connect(this.st);
                        repObj.RefreshSch(obj);
                    }
                }
            }
            catch (Exception ex)
            {
                sErrInfo += "(" + objConnState.db + ")" + ex.Message + "\n";
            }
        }

        if (sErrInfo.Length > 0)
        {
            SetErr(sErrInfo, CESEnum_ErrType.Customed);
        }
    }
    #endregion

    #region 终结会话
    /// <summary>
    /// 终结会话
    /// </summary>
    /// <param name="sesId"></param>
    /// <returns></returns>
    public bool TerminateSession(string sesId, string mark = "")
    {
        try
        {
            ClearErr();
            ESSessionRepo objESSessionRepObj = new ESSessionRepo();
            objESSessionRepObj.Connect(this.st);
            // A failed terminate is turned into an exception and ends up as the "Error in
            // cESM.TerminateSession" message with false.
            if (!objESSessionRepObj.Terminate(sesId, mark))
            {
                ThrowError(objESSessionRepObj.ErrInfo);
            }
            // Ending this object's own session also clears the current operator's UserId.
            if (sesId == this.m_oConnState.loginInfo.sesId)
            {
                this.curOperator.UserId = 0;
            }
            try
            {
                // A failure to send the termination notice is ignored, and the call still returns
                // true.
                cIMA.SendTerminateSessionMsg2GalteNia(this.st, sesId);
            }
            catch
            {

            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in cESM.TerminateSession:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }
    #endregion

    #region 任务管理模块 批量撤销指派
    public bool CheckIn(string rcIds, string wiIds, bool ignoreSesId = false, bool sameSesCheck = true)
    {
        bool blnrt = false;
        ClearErr();
        try
        {
            // Case check-in, work item deletion and the release of auto ids share one transaction,
            // so they commit or roll back together.
            BeginTrans(ref blnrt);
            // An empty rcIds or wiIds skips that part.
            if (!string.IsNullOrEmpty(rcIds))
            {
                cRepCaseRepo objCRR = new cRepCaseRepo();
                objCRR.JoinTrans(this);
                objCRR.CheckIn(rcIds, ignoreSesId);
            }
            if (!string.IsNullOrEmpty(wiIds))
            {
                cWorkItemRepo objWIR = new cWorkItemRepo();
                objWIR.JoinTrans(this);
                objWIR.deleteWis(wiIds, ignoreSesId);
            }
            // When session ids are ignored, ordered auto ids for these cases and items are also
            // freed under the current session id.
            if (ignoreSesId)
            {
                ESStdAutoIdRepo objESSARep = new ESStdAutoIdRepo();
                objESSARep.JoinTrans(this);
                if (!objESSARep.FreeOrdered(rcIds, wiIds, this.m_oConnState.loginInfo.sesId))
                {
                    ThrowError(objESSARep.ErrInfo);
                }
            }
            // The commit result is the return value.
            bool rt = CommitTrans(ref blnrt);

            return rt;
        }
        catch (Exception ex)
        {
            SetErr("Error in cESM.CheckIn: " + ex.Message, CESEnum_ErrType.Customed);
            // Any exception rolls back all steps done so far in this call.
            RollbackTrans(ref blnrt);
            return false;
        }
        finally
        {
            EndTrans(blnrt);
        }
    }
    #endregion


    /// <summary>
    /// Executes the procedure.
    /// </summary>
    /// <param name="procName">Name of the proc.</param>
    /// <param name="execType">Type of the exec.</param>
    /// <param name="rs">The rs.</param>
    /// <param name="args">The arguments.</param>
    /// <returns></returns>
    public bool ExecProcedure(string procName, int execType, ref IESRecordset rs, params object[] args)
    {
        //获取指定的过程
        try
        {
            ClearErr();
            // Only letters, digits, underscore, dot, brackets, #, @ and $ are accepted in the
            // name. Anything else, or a null name, throws and becomes false.
            if (!Regex.IsMatch(procName ?? "", @"^[\w\.\[\]#@$]+$"))
            {
                throw new ArgumentException("Invalid procedure name.");
            }
            string strsql = "";
            cESParams ps = new cESParams();
            // For example, procedure "p" with args (5, "a") gives "exec p ?, ?" with v0 = "5" and
            // v1 = "a". Every argument is sent as its ToString text.
            strsql = "exec " + procName;
            if (args.Length > 0)
            {
                for (int i = 0; i < args.Length; i++)
                {
                    if (i > 0) strsql += ",";
                    strsql += " ?";
                    DBHelper.SetCol(ref ps, "v" + i.ToString(), args[i].ToString());
                }
            }
            // Type 0 runs the call and commits at once. Any other type returns the recordset
            // through rs.
            if (execType == 0)
            {
                m_oDba.ExecSql(ref strsql, ps);

                m_oDba.CommitTrans();

                return true;
            }
            rs = m_oDba.ExecQuery(strsql, ps);
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in ExecProcedure: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }


    /// <summary>
    /// 通过数据库中的自定义函数得到记录集
    /// </summary>
    /// <param name="funcName">函数名</param>
    /// <param name="rs">返回的记录集</param>
    /// <param name="args">参数</param>
    /// <returns></returns>
    public bool getByDBFunction(string funcName, ref IESRecordset rs, params object[] args)
    {
        IESRecordset tmpRs = null;
        try
        {
            ClearErr();
            string strsql = "";
            cESParams ps = new cESParams();
            // Finds out whether the function returns a single value or a table. The default query
            // reads the type from sysobjects, and the Oracle and PostgreSQL/GaussDB branches
            // report "NO" for a single-value function.
            strsql = "Select type from sysobjects where name = ?";
            if (m_oDba.DBMSType == DBMSTypes.Oracle)
            {
                strsql = "select PIPELINED as type from sysobjects,user_procedures where sysobjects.id=user_procedures.object_id and object_type='FUNCTION' and sysobjects.schid=CURRENT_SCHID and object_name=?";
            }
            else if (m_oDba.DBMSType == DBMSTypes.PostgreSQL || m_oDba.DBMSType == DBMSTypes.GaussDB)
            {
                strsql = "SELECT CASE routine_type WHEN 'FUNCTION' THEN 'NO' ELSE 'YES' END AS type";
                strsql += " FROM information_schema.routines r";
                strsql += " WHERE specific_schema=CURRENT_SCHEMA AND (routine_type='FUNCTION' OR routine_type IS null) and routine_name=?";
            }
            // The name is lowercased for the lookup.
            DBHelper.SetCol(ref ps, "name", funcName.ToLower());
            tmpRs = m_oDba.ExecQuery(strsql, ps);
            // No matching function throws, and the call ends with false.
            if (tmpRs.eof)
            {
                ThrowError(string.Format("There is no user-defined function named {0}.", funcName));
            }
            string fkind = tmpRs.get_fieldsText("type");
            string sfparam = "";
            ps.Clear();
            if (args.Length > 0)
            {
                for (int i = 0; i < args.Length; i++)
                {
                    if (i > 0) sfparam += ",";
                    sfparam += "?";
                    // Parameter types: int becomes esInt, double and decimal become esNumeric,
                    // DateTime becomes esDateTime, and everything else is sent as a string.
                    DBHelper.SetColObject(ref ps, "v" + i.ToString(), args[i], args[i] is int ? ESDataTypes.esInt : args[i] is double || args[i] is decimal ? ESDataTypes.esNumeric : args[i] is DateTime ? ESDataTypes.esDateTime : ESDataTypes.esString);
                }
            }
            // For example, args (3, "x") give "(?,?)". With no args the list is "()".
            sfparam = "(" + sfparam + ")";
            if (m_oDba.DBMSType == DBMSTypes.MSSQLServer7_0)
            {
                // On SQL Server the function is called with the dbo schema prefix.
                funcName = "dbo." + funcName;
            }
            // A single-value function is selected directly, as in "select f(?)". Table functions
            // use "select * from f(?)", or "select * from table(f(?))" on Oracle.
            if (fkind == "FN" || fkind == "NO")
            {//***返回一个值
                strsql = "select " + funcName + sfparam;
            }
            else
            {
                if (m_oDba.DBMSType == DBMSTypes.Oracle)
                {
                    strsql = "select * from table(" + funcName + sfparam + ")";
                }
                else
                {
                    strsql = "select * from " + funcName + sfparam;
                }
            }
            rs = m_oDba.ExecQuery(strsql, ps);
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in cESM.getByDBFunction: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            // Only the lookup recordset is disposed here. The recordset returned in rs stays open
            // for the caller.
            if (tmpRs != null)
            {
                ((IDisposable)tmpRs).Dispose();
            }
        }
    }
}
