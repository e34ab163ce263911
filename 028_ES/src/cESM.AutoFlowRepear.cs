using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Linq;
using ClESRule;
using Newtonsoft.Json;
using ICSharpCode.SharpZipLib.Zip;

public partial class cESM : BaseDBOperator
{
    #region 业务逻辑：自动流程

    private bool CommitCaseTrans(ref bool bInTrans, string sInfo)
    {
        if (!CommitTrans(ref bInTrans))
        {
            return false;
        }

        return true;
    }
    private bool HasMessageRules()
    {
        if (rulesCache.Count == 0)
        {
            return false;
        }

        foreach (cRules rules in rulesCache.Values)
        {
            foreach (cRuleBase rule in rules)
            {
                if (rule.RuleType == Enum_RuleType.eRuleMessage)
                {
                    return true;
                }
            }
        }

        return false;
    }

    private void FindPicLinkSpecialFlds(ref bool hasPic, ref bool hasLink, ref bool hasSpecial, bool ifPrepare = true)
    {
        foreach (ESRtTable tab in curRtTables)
        {
            foreach (ESRtField fld in tab.Fields)
            {
                if (!fld.IsVirtual)
                {
                    if (!hasPic)
                    {
                        if (fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                        {
                            hasPic = true;
                        }
                    }

                    if (!hasLink)
                    {
                        if (fld.BaseType == CESEnum_BaseType.esBaseTypeLink)
                        {
                            hasLink = true;
                        }
                    }

                    if (!hasSpecial)
                    {
                        if (fld.FldSpecial)
                        {
                            hasSpecial = true;
                        }
                    }
                }
            }
        }

        if (hasPic || hasLink)
        {
            if (ifPrepare)
            {
                casePicRepo.BeginBatch();
            }
        }
    }

    /// <summary>
    /// 保存案件
    /// </summary>
    /// <param name="rcId">案件编号</param>
    /// <param name="wiId">工作项编号</param>
    /// <param name="userId">操作者ID</param>
    /// <param name="autoCommitType">自动提交类型</param>
    /// <returns></returns>
    private bool SaveCase(string dataKey, string rtId, string rcId, ref cSaveResult saveResult, bool ifAdd = false, string wiId = "", int step = 0, string routeId = "", bool ifTmpSave = false, int userId = 0, string extInfo = "", bool ifNoRule = false, bool hasPic = false, bool hasLink = false, bool hasSpecial = false, bool ifConvert = false, string extParam = "", string memo = "", Enum_AutoCommitType autoCommitType = Enum_AutoCommitType.None)
    {
        if (userId == 0)
        {
            userId = curOperator.UserId;
        }

        CESType_Operator oper = GetOperator(userId);
        EnsureRuleAgent();
        sharedRuleAgent.InitForApp(rtId, userId, rcId, dataKey, routeId, curRtTables, null, false);

        if (step != 0 && !string.IsNullOrEmpty(wiId))
        {
            cWorkItemRepo wiRepo = new cWorkItemRepo();
            wiRepo.Connect(m_oDba); wiRepo.setWorkItemNextWiCompNums(step, wiId);
        }

        if (!ifTmpSave && !SyncQueueImport)
        {
            if (!FillAutoIds(dataKey, rtId, step, rcId, wiId, ref saveResult.fldsHasAutoId, ref saveResult.BigTableHasAutoId, "", userId))
            {
                return false;
            }
        }

        Dictionary<string, string> picLinkMap = new Dictionary<string, string>();

        if (hasPic)
        {
            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.Connect(localDba);
            bool tmpFlag = tmpRepo.NeedMakeThumbnail(rtId);
            casePicRepo.CaseSave(CESEnum_PicOrLink.ePic, dataKey, rtId, rcId, lockAndHiddenInf.FldsHasAuth, curRtTables, ref picLinkMap, ifAdd, tmpFlag, true);
        }

        if (hasLink)
        {
            casePicRepo.CaseSave(CESEnum_PicOrLink.eLink, dataKey, rtId, rcId, lockAndHiddenInf.FldsHasAuth, curRtTables, ref picLinkMap, ifAdd, false, true);
        }

        if (hasSpecial)
        {
            cRepCaseRepo repCaseRepo = new cRepCaseRepo();
            repCaseRepo.JoinTrans(this);
            repCaseRepo.SaveCaseFormats(dataKey, rcId, ifAdd);
        }

        foreach (ESRtTable tab in curRtTables)
        {
            if (tab.Created)
            {
                SaveTabData(tab, dataKey, rcId, ifAdd, wiId, ifTmpSave, "", picLinkMap);
            }
        }

        if (!string.IsNullOrEmpty(wiId))
        {
            sharedRuleAgent.sysVarValues.Clear();
            if (ifAdd)
            {
                sharedRuleAgent.sysVarValues.Add(RulePubFunc.cst_SysVar_Starter, oper.UserName);
            }
            else
            {
                sharedRuleAgent.sysVarValues.Add(RulePubFunc.cst_SysVar_Starter, procInstRepo.GetStarterName(rcId));
            }
        }

        string actionName = sharedRuleAgent.FillSpecText(lockAndHiddenInf.IndexSpec, ResourceExternal.LoadResString(53135, "FinishFlow"));
        if (actionName.Contains("<T"))
        {
            ThrowError("Error in cESM._CaseSave: " + ResourceExternal.ErrMsg(53136));
        }

        StartPagingInfo(rtId, ref rcId, ref oper, actionName, ifConvert, wiId, ifAdd && ifTmpSave ? 0 : 1, false);

        bool ifEnd = false;
        if (!string.IsNullOrEmpty(wiId))    //案件或自动提交
        {
            bool ifSuspend = false;
            string prompt = saveResult.sPrompt;
            string openIds = saveResult.OpenIds;
            string newWiIds = saveResult.newNormalWiIds;
            procInstRepo.SubmitWorkItem(oper, rcId, dataKey, wiId, ref ifSuspend, ref ifEnd, ref prompt, ref openIds, ref newWiIds, ifTmpSave, actionName, autoCommitType, false, false, extInfo, extParam, step, rtId);
            saveResult.sPrompt = prompt;
            saveResult.OpenIds = openIds;
            saveResult.newNormalWiIds = newWiIds;
            msgOp = CESEnum_IMesop.esopSubmitWi;
        }

        if (!ifTmpSave)
        {
            ExecRules(ref saveResult, rtId, rcId, dataKey, userId, step, routeId, false, true, false, ifAdd ? true : ifEnd, null, memo);
            cTmpRepo repo = joinedTmpRepo;
            if (repo == null)
            {
                repo = new cTmpRepo();
                repo.JoinTrans(this);
            }

            cTmp tmp = localTmp;
            if (tmp == null)
            {
                tmp = repo.GetOne_Local(rtId, m_sLocalDbKey);
            }

            if (tmp.IfLockByExp)
            {
                repo.AddTrigger_DependDate(rtId, 0, 5, rcId, wiId);
            }

            if (tmp.IfLockDeleteByExp)
            {
                repo.AddTrigger_DependDate(rtId, 1, 5, rcId, wiId);
            }

            if (tmp.IfHidByExp)
            {
                repo.AddTrigger_DependDate(rtId, 2, 5, rcId, wiId);
            }

            if (tmp.HasNoticeExp)
            {
                ESTmpNoticeRepo noticeRepo = new ESTmpNoticeRepo();
                noticeRepo.JoinTrans(this);
                noticeRepo._RenewStateAfterCaseSave(rtId, rcId);
            }
        }

        if (!ifTmpSave)
        {
            CESEnum_SyncQueueOp syncOp;
            if (ifAdd)
            {
                if (string.IsNullOrEmpty(wiId))
                {
                    syncOp = CESEnum_SyncQueueOp.Add;
                }
                else
                {
                    syncOp = CESEnum_SyncQueueOp.FstDo;
                }
            }
            else if (string.IsNullOrEmpty(wiId))
            {
                syncOp = CESEnum_SyncQueueOp.Upd;
            }
            else
            {
                syncOp = CESEnum_SyncQueueOp.Do;
            }

            InsertSyncQueue(syncOp, st.db, rtId, rcId, wiId, "", extInfo, false, step, dataKey);
        }

        string logTitle = "";
        string logDetail = "";
        if (ifTmpSave)
        {
            logTitle = GetErrMsg(53119);
            logDetail = logTitle + ", " + actionName;
        }
        else
        {
            logTitle = GetErrMsg(53118);
            if (autoCommitType == Enum_AutoCommitType.None)
            {
                logTitle = GetErrMsg(53141);
            }
            if (string.IsNullOrEmpty(routeId))
            {
                logDetail = logTitle + ", " + actionName;
            }
            else
            {
                logDetail = logTitle + ", " + routeId + ", " + wiId + ", " + actionName;
            }
            if (autoCommitType != Enum_AutoCommitType.None)
            {
                logDetail = ResourceExternal.LoadResString("53180", "(自动提交)") + logDetail;
            }
        }

        DBHelper.LogAction(m_oDba, m_oConnState, logTitle, logDetail, rtId, rcId, wiId, CESEnum_LogType.UserOperation);
        return true;
    }

    private void SaveTabData(ESRtTable tab, string dataKey, string rcId, bool ifAdd = false, string wiId = "", bool ifTmpSave = false, string excludeFldIds = "", Dictionary<string, string> picLinkMap = null)
    {
        bool tmpExists = false;
        string tmpTable = "S" + m_oConnState.loginInfo.sesId + "_T" + tab.Id;
        if (tab.Style != CESEnum_TabStyle.simple)
        {
            if (tab.Style != CESEnum_TabStyle.cross)
            {
                tmpExists = DBHelper.TableExists(m_oDba, tmpTable);
            }
            else
            {
                tmpExists = DBHelper.ViewExists(m_oDba, tmpTable);
            }
        }

        if (tmpExists)
        {
            try
            {
                IDBAccessor dba = DBHelper.CreateDba(st, "");
                ESRtFieldRepo fldRepo = new ESRtFieldRepo();
                fldRepo.Connect(dba);
                fldRepo.EncryptFields(tmpTable, tab.Fields, Enum_DataEncrypt_TriggerType.ByCaseSave, true, tab.Style == CESEnum_TabStyle.cross, dataKey);
                if (!dba.CommitTrans())
                {
                    dba.RollbackTrans(); ThrowError(dba.errDescription);
                }
            }
            catch (Exception err)
            {
                ThrowError(err.Message);
            }
        }

        bool hasWi = !string.IsNullOrEmpty(wiId);
        string rtId = tab.RtId;
        BOTable mainTab = tab.GetExcuBOTable(m_oDba.DBMSType, "", false); mainTab.JoinTrans(this);
        BOTable wiTab = null;
        if (hasWi)
        {
            wiTab = tab.GetExcuBOTable(m_oDba.DBMSType, "_wi"); wiTab.JoinTrans(this);
        }

        bool ifUpdate = tab.Style == CESEnum_TabStyle.simple && !ifAdd;
        if (hasWi)
        {
            wiTab.SetFilter("ExcelServerWiId", wiId);
            if (!wiTab.Delete())
            {
                ThrowError(wiTab.ErrInfo);
            }
        }

        if (ifUpdate)
        {
            mainTab.SetFilter("ExcelServerRcId", rcId);
            if (!mainTab.GetOne("ExcelServerRn"))
            {
                ThrowError(mainTab.ErrInfo);
            }
            ifUpdate = mainTab.RecordNum > 0;
        }

        if (!ifAdd && !ifTmpSave)
        {
            if (tab.Style != CESEnum_TabStyle.simple)
            {
                mainTab.SetFilter("ExcelServerRcId", rcId);
                if (!mainTab.Delete(true, 0, tab.SupportTrans))
                {
                    ThrowError(mainTab.ErrInfo);
                }
            }
        }

        string updFlds = "";
        string addFlds = "";
        string wiFlds = "";
        CLDBCommon.IESRecordset rs = null;
        try
        {
            if (!tmpExists) //YQC-1782
            {
                BOTable tmpTab = tab.GetBOTable();
                tmpTab.Connect(localDba);
                tmpTab.SetFilter("kk", dataKey);
                rs = tmpTab.GetRs();
                if (rs == null)
                {
                    ThrowError(tmpTab.ErrInfo);
                }
                if (tab.Style == CESEnum_TabStyle.simple)
                {
                    if (rs.eof)
                    {
                        ThrowError(ResourceExternal.Name(53140));
                    }
                }
                else
                {
                    if (rs.eof)
                    {
                        return;
                    }
                }
            }

            bool ifInclude = false;
            foreach (ESRtField fld in tab.Fields)
            {
                ifInclude = !string.IsNullOrEmpty(excludeFldIds) ? !Pubfunc.f_itemExists(fld.Id.ToString(), excludeFldIds, ",") : true;
                if (!fld.IsVirtual)
                {
                    if (!fld.IsIdentity)
                    {
                        Pubfunc.f_appItemToList(fld.RealName, ref addFlds);
                        Pubfunc.f_appItemToList(fld.RealName, ref updFlds);
                    }
                    if (ifInclude)
                    {
                        Pubfunc.f_appItemToList(fld.RealName, ref wiFlds);
                    }
                }
            }

            string sysFlds = "ExcelServerRtId,ExcelServerRcId,ExcelServerRn,ExcelServerCn,ExcelServerWiId,ExcelServerCHG,ExcelServerRC1";
            Pubfunc.f_appItemToList(sysFlds, ref addFlds);
            Pubfunc.f_appItemToList(sysFlds, ref wiFlds);

            //YQC-903
            bool skipEmpty = false;
            ESRtField keyFld = null;
            if (tab.Style == CESEnum_TabStyle.cross && tab.NotSaveEmptyVal)
            {
                skipEmpty = true;
                keyFld = tab.Fields.FirstOrDefault(f => f.HeadMark == 0);
            }

            object val = null;

            int rowIdx = 0;
            int rowNo = 0;
            int colNo = 0;

            bool justFirst = !tmpExists && rs.rowCount > 1;
            while (!tmpExists && !rs.eof)  //YQC-751
            {
                if (skipEmpty && keyFld != null)
                {
                    object keyVal = rs.get_fields("F" + keyFld.Id.ToString());
                    bool isEmpty = keyVal == null || keyVal.ToString() == "";
                    if (isEmpty)
                    {
                        rs.MoveNext();
                        continue;
                    }
                }
                rowNo = rs.get_fieldsInt("rn", 0);
                if (rowNo == 0)
                {
                    rowNo = rowIdx + 1;
                }

                colNo = rs.get_fieldsInt("cn", 0);
                mainTab.SetFldValue("ExcelServerRtId", rtId, rowIdx);
                mainTab.SetFldValue("ExcelServerRcId", rcId, rowIdx);
                mainTab.SetFldValue("ExcelServerRn", rowNo, rowIdx);
                mainTab.SetFldValue("ExcelServerCn", colNo, rowIdx);
                mainTab.SetFldValue("ExcelServerWiId", wiId, rowIdx);
                mainTab.SetFldValue("ExcelServerCHG", 0, rowIdx);
                mainTab.SetFldValue("ExcelServerRC1", "", rowIdx);
                if (hasWi)
                {
                    wiTab.SetFldValue("ExcelServerRtId", rtId, rowIdx);
                    wiTab.SetFldValue("ExcelServerRcId", rcId, rowIdx);
                    wiTab.SetFldValue("ExcelServerRn", rowNo, rowIdx);
                    wiTab.SetFldValue("ExcelServerCn", colNo, rowIdx);
                    wiTab.SetFldValue("ExcelServerWiId", wiId, rowIdx);
                    wiTab.SetFldValue("ExcelServerCHG", 0, rowIdx);
                    wiTab.SetFldValue("ExcelServerRC1", "", rowIdx);
                }

                foreach (ESRtField rtFld in tab.Fields)
                {
                    if (!rtFld.IsIdentity && !rtFld.IsVirtual)
                    {
                        if (!Pubfunc.f_itemExists(rtFld.Id.ToString(), excludeFldIds, ","))
                        {
                            val = rs.get_fields("F" + rtFld.Id.ToString());
                            if (val == null)
                            {
                                if (rtFld.BaseType == CESEnum_BaseType.esBaseTypeString || rtFld.BaseType == CESEnum_BaseType.esBaseTypePic || rtFld.BaseType == CESEnum_BaseType.esBaseTypeLink)
                                {
                                    val = "";
                                }
                            }

                            if (rtFld.BaseType == CESEnum_BaseType.esBaseTypeDate && rtFld.TimeFmt == CESEnum_TimeFmt.pureTime && val != null)
                            {
                                if (((DateTime)val).Year != 1899)
                                {
                                    val = new DateTime(1899, 12, 30, ((DateTime)val).Hour, ((DateTime)val).Minute, ((DateTime)val).Second);
                                }
                            }

                            if (rtFld.BaseType == CESEnum_BaseType.esBaseTypeString && val != null && val.ToString() != "")
                            {
                                if (val.ToString().StartsWith("(DownloadUrlToBeGenerated)"))
                                {
                                    string urlKey = val.ToString().Split('|')[0].Replace("(DownloadUrlToBeGenerated)", "");
                                    string url = val.ToString().Split('|')[1];
                                    string fileKey = "";
                                    if (picLinkMap.ContainsValue(urlKey))
                                    {
                                        fileKey = picLinkMap.FirstOrDefault(kv => kv.Value == urlKey).Key;
                                        if (!string.IsNullOrEmpty(fileKey))
                                        {
                                            url = string.Format(url, fileKey, Pubfunc.MD5_Str(rcId));
                                            val = "(DownloadUrlNeedSM3)" + url;
                                        }
                                        else
                                        {
                                            val = "";
                                        }
                                    }
                                    else
                                    {
                                        val = "";
                                    }
                                }
                                if (val.ToString().StartsWith("(DownloadUrlNeedSM3)"))
                                {
                                    val = DBHelper.CasePicLinkDownloadUrlEncryptSM3(val);
                                }
                            }

                            if (rtFld.DataEncrypt)
                            {
                                if (rtFld.BaseType == CESEnum_BaseType.esBaseTypeString || rtFld.BaseType == CESEnum_BaseType.esBaseTypeNText)
                                {
                                    if (val != null && val.ToString() != "")
                                    {
                                        val = DBHelper.DataEncryptSM4(val);
                                    }
                                }
                            }
                            mainTab.SetFldValue(rtFld.RealName, val, rowIdx, false, null, Enum_FldValueState.normal, true, justFirst, false);
                            if (hasWi)
                            {
                                wiTab.SetFldValue(rtFld.RealName, val, rowIdx);
                            }
                        }
                    }
                }
                rs.MoveNext();
                rowIdx++;
            }
        }
        catch (Exception err)
        {
            throw new ESProgException(err.Message);
        }
        finally
        {
            if (rs != null)
            {
                rs.Dispose();
            }
        }

        if (!ifTmpSave)
        {
            if (tab.Style == CESEnum_TabStyle.simple && ifUpdate)
            {
                mainTab.SetFilter("ExcelServerRcId", rcId);
                if (!mainTab.UpdateByFilter(updFlds, tab.SupportTrans))
                {
                    ThrowError(mainTab.ErrInfo);
                }
                SetBOTable(mainTab);
            }
            else
            {
                mainTab.SetFilter("ExcelServerRcId", rcId);
                if (!mainTab.Delete(true, 0, tab.SupportTrans))
                {
                    ThrowError(mainTab.ErrInfo);
                }
                if (tmpExists)
                {
                    InsertIntoPhysicalTable(tab, dataKey, rcId, wiId, addFlds, mainTab.TableName);
                }
                else
                {
                    if (!mainTab.Add2DB(-1, addFlds, false, tab.SupportTrans, false, true))
                    {
                        ThrowError(mainTab.ErrInfo);
                    }
                    SetBOTable(mainTab);
                }
            }
        }

        if (hasWi)
        {
            wiTab.SetFilter("ExcelServerWiId", wiId);
            wiTab.Delete();
            if (tmpExists)
            {
                InsertIntoPhysicalTable(tab, dataKey, rcId, wiId, wiFlds, wiTab.TableName);
            }
            else
            {
                if (!wiTab.Add2DB(-1, wiFlds, true))
                {
                    ThrowError(wiTab.ErrInfo);
                }
                SetBOTable(wiTab);
            }
        }
    }

    /// <summary>
    /// 往物理表插数据，通过物理表来操作会有问题，因为表结构从外部连接文件传入，与物理表结构不同
    /// </summary>
    private void InsertIntoPhysicalTable(ESRtTable tab, string dataKey, string rcId, string wiId, string fldNames, string tableName)
    {
        string tmpTable = "S" + m_oConnState.loginInfo.sesId + "_T" + tab.Id;
        string selList = "";
        string sql = "";
        sql = "insert into {0} ({1}) select {2} from {3} where kk='{4}'";
        string cond = "";
        if (tab.Style == CESEnum_TabStyle.cross && tab.NotSaveEmptyVal)
        {
            ESRtField keyFld = tab.Fields.FirstOrDefault(f => f.HeadMark == 0);
            if (keyFld != null)
            {
                cond = " and F{0} is not null";
                cond = string.Format(cond, keyFld.Id.ToString());
                sql += cond;
            }
        }
        foreach (string fldName in fldNames.Split(','))
        {
            switch (fldName)
            {
                case "ExcelServerRtId":
                    Pubfunc.f_appItemToList("'" + EscapeSqlLiteral(tab.RtId) + "'", ref selList);
                    break;
                case "ExcelServerRcId":
                    Pubfunc.f_appItemToList("'" + EscapeSqlLiteral(rcId) + "'", ref selList);
                    break;
                case "ExcelServerRn":
                    Pubfunc.f_appItemToList("rn", ref selList);
                    break;
                case "ExcelServerCn":
                    if (tab.Style == CESEnum_TabStyle.cross)
                    {
                        Pubfunc.f_appItemToList("cn", ref selList);
                    }
                    else
                    {
                        Pubfunc.f_appItemToList("0", ref selList);
                    }
                    break;
                case "ExcelServerWiId":
                    Pubfunc.f_appItemToList("'" + EscapeSqlLiteral(wiId) + "'", ref selList);
                    break;
                case "ExcelServerRC1":
                    Pubfunc.f_appItemToList("''", ref selList, ",", true);
                    break;
                case "ExcelServerCHG":
                    Pubfunc.f_appItemToList("0", ref selList, ",", true);
                    break;
                default:
                    foreach (ESRtField rtFld in tab.Fields)
                    {
                        if (DBHelper._pureFldName(rtFld.Name, m_oDba.DBMSType) == DBHelper._pureFldName(fldName, m_oDba.DBMSType))
                        {
                            Pubfunc.f_appItemToList("F" + rtFld.Id, ref selList);
                            break;
                        }
                    }
                    break;
            }
        }
        string fmt = sql;
        sql = string.Format(fmt, tableName, fldNames, selList, tmpTable, EscapeSqlLiteral(dataKey));
        CLDBCommon.cESParams pars = new CLDBCommon.cESParams();
        m_oDba.ExecSql(ref sql, pars);
    }

    private static string EscapeSqlLiteral(string value)
    {
        return value == null ? "" : value.Replace("'", "''");
    }
    #endregion

    #region 重新提交(Repear)相关的

    /// <summary>
    /// 重新提交工作项
    /// </summary>
    /// <param name="saveResult">里面的rcId不赋值，该参数暂时不要使用</param>
    /// <param name="ifCheckUndo">如果是以批量派单、快速派单之类的方式回退WI，则不做检查;但呢么就不触发规则了</param>
    /// <returns></returns>
    public bool RepearWorkItem(string wiId, ref string delWiIds, ref cSaveResult saveResult, bool ifCheckUndo = true)
    {
        bool bInTrans = false, btmpData = false;
        ClearErr();
        try
        {
            ResetCaseState();
            ClearRuleCaches();
            BeginTrans(ref bInTrans);

            btmpData = BeginPicBatch();

            cWorkItemRepo cwirepo = new cWorkItemRepo();
            cwirepo.JoinTrans(this);
            cWorkItem cwi = cwirepo.getWorkItem(wiId);
            if (cwi == null)
            {
                ThrowError(cwirepo.ErrInfo);
            }
            if (cwi.First == 0)
            {
                return true;
            }

            string sRcIds = ""; //存储所有待处理的case
            if (cwi.State == CESEnum_wiState.wiState_Com)
            {
                //对完成的提交WI由于会触发产生下个WI的规则，所以先UndoWi
                cWorkItems cwis = null;
                reverseCommit(wiId, ref delWiIds, ref sRcIds, ref cwis, ref saveResult, true, ifCheckUndo, false, "");
                cwi = cwis.Item(wiId);//更新WI的规则-如果自动创建WI的规则中被重新创建，则要保留原来的refId
            }

            RestoreWiToPending(cwi, ref delWiIds);
            Pubfunc.f_appItemToList(cwi.RcId, ref sRcIds);

            InsertSyncQueue(CESEnum_SyncQueueOp.Repear, st.db, cwi.RtId, "", wiId); //YQC-1883 入队列

            DBHelper.LogAction(m_oDba, m_oConnState, GetErrMsg(35527), GetErrMsg(35528, new string[] { wiId + ":" + cwi.Desc }), cwi.RtId, cwi.RcId, wiId);

            //YQC-1950 回退的案件需释放已占用的自增号，否则再次提交会触发注定失败的唯一性检查，故此处有意补偿
            if (!string.IsNullOrEmpty(delWiIds))
            {
                ESStdAutoIdRepo esaidrepo = new ESStdAutoIdRepo();
                esaidrepo.JoinTrans(this);
                esaidrepo.FreeUsed_(m_oDba, "", delWiIds);
#if !WebMode
                delSmQSend(delWiIds, m_oDba);
#endif
            }

            PackDeletedRules(rulesCache);

            casePicRepo.AddDelCases(sRcIds);

            if (CommitTrans(ref bInTrans))
            {
                if (btmpData)
                {
                    casePicRepo.ApplyDelete();
                    casePicRepo.EndBatch();
                }

                cIMA.SendMsgNotify(st, CESEnum_IMesop.esopDelWi);

                if (CanSendToFw())
                {
                    string empty = string.Empty;
                    QueueFwNotice(empty, delWiIds);
                }

                return true;
            }
            else
            {
                return false;
            }
        }
        catch (Exception e)
        {
            SetErr("Error in cESM.RepearWorkItem: " + e.Message);
            if (btmpData)
            {
                casePicRepo.ClearBatch();
            }

            return false;
        }
        finally
        {
            EndTrans(bInTrans);
        }
    }

    private void RestoreWiToPending(cWorkItem wi, ref string delWiIds)
    {
        //将案件工作项恢复到待提交状态

        if (wi.First == 0)
        {
            return;
        }
        if (wi.State == CESEnum_wiState.wiState_Com)
        {
            return;
        }

        ESRtTableRepo esrttabrepo = new ESRtTableRepo();
        ESRtTables esrttabs = GetRtTables(wi.RtId);
        foreach (ESRtTable esrttab in esrttabs)
        {
            if (esrttab.Created)
            {
                esrttabrepo.CleanCaseData(esrttab, m_oDba, wi.RcId);
            }
        }

        if (wi.State1 == CESEnum_wiState1.wiState_Save)
        {
            wi.State1 = CESEnum_wiState1.wiState_Normal;
        }

        cWorkItemRepo cwirepo = new cWorkItemRepo();
        cwirepo.JoinTrans(this);
        cwirepo.deleteWorkItem(wi, ref delWiIds);

        //重复提交前清空子表中案件关联的子表数据YQC-1884
        cRepCaseRepo ferepo = new cRepCaseRepo();
        ferepo.JoinTrans(this);
        ferepo.ResetState(wi.RcId);

        //清空自增序列YQC-2197yqc-2385
        ESStdAutoIdRepo esaidrepo = new ESStdAutoIdRepo();
        if (!esaidrepo.FreeUsed_(m_oDba, wi.RcId))
        {
            ThrowError(esaidrepo.ErrInfo);
        }
    }
    #endregion
}
