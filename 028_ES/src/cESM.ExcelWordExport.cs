/*
 * Exports a rule's matched records either as new cases or as Word documents. Save2Excel loads the
 * matched rows into a local temp table and groups them into cases. It then reserves one case id
 * per group, optionally starts workflows, saves each case, and finally writes picture and link
 * values into the destination tables. Save2Word groups the rows with save2WordGetGroups and fills
 * the local destination tables. It downloads pictures through GetPicsToLocal into the wordPic
 * directory, then builds one Word file per group, or a single file when the template uses mail
 * merge. Both methods rely on class state such as localDB, localDba, m_oDba and the rule caches.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using CLDBCommon;
    /// <summary>
    /// 把表记录保存为excel
    /// </summary>
    public partial class cESM : BaseDBOperator
    {
        /// <summary>
        /// 保存导出到excel文件中
        /// </summary>
        private void Save2Excel(ref cSaveResult b, IESRecordset recMatchTmp, cRuleBase r, string recordList, int connCacheId, string refFile, bool isDataValidationList = false, bool batchRuleCanPic = false)
        {
            // An empty match set leaves b untouched: nothing is loaded, reserved or saved.
            if (recMatchTmp.eof)
            {
                return;
            }

            string tmpPath;
            // Pictures and links resolve against the temp session key when it is set; recordList is only the
            // fallback path.
            if (string.IsNullOrEmpty(tmpSession.Key))
            {
                tmpPath = recordList;
            }
            else
            {
                tmpPath = tmpSession.Key;
            }

            String destRtId = r.RtIdDest;
            string ruleId = r.RuleId;
            // The matched rows are copied into a local temp table for the rule, and the returned
            // recSrc is handed to GroupNewCaseRows below to build the groups.
            BOTable recSrc = LoadTempTable(ruleId, recMatchTmp);

            string tmpStr = "";
            // The template is loaded only when batchRuleCanPic is false; otherwise localDB is used as
            // it already stands.
            if (!batchRuleCanPic)
            {
                cTmpRepo tmpRepo = new cTmpRepo();
                tmpRepo.Connect(m_oConnState, "", "");
                // tmpStr is only a scratch out buffer for all three ref arguments here; it is
                // reused later for the per-table tag lists and in FillAutoIdsAndSysVars.
                tmpRepo.PrepareLocalTemplate(localDB, destRtId, ref tmpStr, ref tmpStr, ref tmpStr, CESEnum_fileFormat.xls, true);
                localDB.ClearCaseTables();
            }
            // curRtTables is set here because the field lookups below and the picture and link
            // pass read it.
            curRtTables = GetRtTables(destRtId);

            cRuleNewCase newCaseRule;
            // Rule definitions are cached in newCaseRuleCache per rule id, so repeated calls for one rule read
            // the repository once.
            if (newCaseRuleCache.ContainsKey(r.RuleId))
            {
                newCaseRule = newCaseRuleCache[r.RuleId];
            }
            else
            {
                cRuleNewCaseRepo ruleRepo = new cRuleNewCaseRepo();
                ruleRepo.Connect(m_oDba);
                newCaseRule = ruleRepo.GetOne(r.RuleId, false);
                newCaseRuleCache.Add(r.RuleId, newCaseRule);
            }

            Dictionary<string, CaseGroup> groups = new Dictionary<string, CaseGroup>();
            // GroupNewCaseRows fills groups keyed by group key. An empty result means no case is
            // created and the method returns.
            GroupNewCaseRows(newCaseRule, ruleId, connCacheId, ref groups, recSrc);

            if (groups.Count == 0)
            {
                return;
            }

            CaseGroup curGroup = null;

            // One id is reserved per group in a single call; the split array is indexed in the
            // same order as groups.Keys, so the loop below pairs the i-th key with the i-th id.
            String wiIds = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdRcId, groups.Count);
            string[] sWiIds = wiIds.Split(',');
            int ix = -1;
            Dictionary<String, String> keys = new Dictionary<string, string>();
            cRcOperators opers = new cRcOperators();
            CESType_RcOperator oper = null;
            // sessionUserId stays 0 until the first operator is resolved, and it is then passed to
            // InitLockAndHiddenInf below.
            int sessionUserId = 0;

            // Each group gets its reserved id in RcId, and keys maps that id back to the group key.
            // UserId is replaced by the resolved operator's user id, and the first group's user
            // becomes the session user passed to afterWorkflowStart.
            foreach (string kk1 in groups.Keys)
            {
                ix += 1;
                curGroup = groups[kk1];
                curGroup.RcId = sWiIds[ix];

                keys.Add(sWiIds[ix], kk1);

                oper = new CESType_RcOperator();
                oper.RcId = curGroup.RcId;
                oper.opUser = GetOperator(curGroup.UserId);
                opers.Add(oper);
                curGroup.UserId = oper.opUser.UserId;
                if (sessionUserId == 0)
                {
                    sessionUserId = oper.opUser.UserId;
                }
            }

            string grpKey = "";
            string newWiIds = "";
            string workerNames = "";
            int modified = 0;
            string workers = "";
            bool isStartedFlow;

            // Whether the destination has a workflow is cached per destination in startedFlowCache, so later
            // calls skip the repository.
            if (!startedFlowCache.ContainsKey(destRtId))
            {
                cWorkflowRepo aa = new cWorkflowRepo();
                aa.Connect(m_oDba);
                isStartedFlow = aa.HasWorkflow(destRtId, true);
                startedFlowCache.Add(destRtId, isStartedFlow);
            }
            else
            {
                isStartedFlow = startedFlowCache[destRtId];
            }

            Boolean autoCommit = false;

            if (isStartedFlow)
            {
                // HasWorkflowSender is cached per destination in workflowSenderCache. When it is true, autoCommit
                // is forced on; otherwise it is the inverse of the rule's AutoCommit flag.
                if (!workflowSenderCache.ContainsKey(destRtId))
                {
                    cWorkflowRepo bb = new cWorkflowRepo();
                    bb.Connect(localDba);
                    workflowSenderCache.Add(destRtId, bb.HasWorkflowSender(destRtId));
                }
                autoCommit = (workflowSenderCache[destRtId] ? true : !newCaseRule.AutoCommit);

                // StartCase receives the reserved ids in wiIds. It returns the new work item ids
                // and worker names as comma lists, plus modified and workers, which every SaveCase
                // call below uses.
                StartCase(destRtId, wiIds, ref newWiIds, ref workerNames, ref modified, ref workers, opers);
                Pubfunc.f_mergeSet(newWiIds, ref b.newNormalWiIds, ',');

                // The loop reads riIds_c and rNameS_c by the same index as sWiIds. StartCase must
                // therefore return one entry per reserved id, in the same order: ids "7,8" pair
                // with work items "w1,w2" one to one.
                string[] riIds_c = newWiIds.Split(',');
                string[] rNameS_c = workerNames.Split(',');
                for (int i2 = 0; i2 < sWiIds.Length; i2++)
                {
                    grpKey = keys[sWiIds[i2]];
                    curGroup = groups[grpKey];
                    curGroup.WiId = riIds_c[i2];
                    curGroup.WorkerName = rNameS_c[i2];
                }
            }

            // isInclHyper is set when a picture field is filled and isInclLink when a link field
            // is filled; both are passed on to SaveCase.
            bool isInclHyper = false;
            bool isInclLink = false;

            // tags maps a destination table id to a comma list of its picture and link column
            // names; fields 12 and 15 of table 3 give {3: "F12,F15"}. This list later becomes the
            // column list of the per-table select.
            Dictionary<int, string> tags = new Dictionary<int, string>();
            ESRtField fld = null;
            foreach (CESType_URuleFillRt kv1 in newCaseRule.FillManner)
            {
                fld = curRtTables.FindFld(kv1.RtfIdDest);
                if (fld.BaseType == CESEnum_BaseType.esBaseTypePic || fld.BaseType == CESEnum_BaseType.esBaseTypeLink)
                {
                    if (!isInclHyper && fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                    {
                        isInclHyper = true;
                    }
                    if (!isInclLink && fld.BaseType == CESEnum_BaseType.esBaseTypeLink)
                    {
                        isInclLink = true;
                    }

                    //按表分组图片和链接字段
                    if (tags.ContainsKey(kv1.RttId))
                    {
                        tmpStr = tags[kv1.RttId];
                    }
                    else
                    {
                        tmpStr = "";
                        tags.Add(kv1.RttId, tmpStr);
                    }
                    Pubfunc.f_appItemToList("F" + kv1.RtfIdDest.ToString(), ref tmpStr, ",", false);
                    tags[kv1.RttId] = tmpStr;
                }
            }

            // InitLockAndHiddenInf sets lockAndHiddenInf, whose FldsHasAuth is read by the next
            // two calls, so it must run first.
            InitLockAndHiddenInf(destRtId, sessionUserId, modified, false);

            // When no field definitions come back, FillAutoIdsAndSysVars is skipped for every
            // group.
            List<AutoValueFld> linkDefs = GetFldStds(destRtId, lockAndHiddenInf.FldsHasAuth, false);
            bool hasLinkDefs = linkDefs.Count > 0;

            string rcId = "";
            string wiId = "";
            string workerName = "";
            // One cSaveResult is reused for all groups and cleared before each save, so only its
            // merged lists reach b.
            cSaveResult saveRes = new cSaveResult();
            IESRecordset rs = null;
            BOTable rtBo = null;
            foreach (CaseGroup rd in groups.Values)
            {
                rcId = rd.RcId;
                wiId = rd.WiId;
                workerName = rd.WorkerName;
                grpKey = rd.grpKey;
                // curGroup still holds the last group from the loops above, so every group uses that
                // group's UserId here, not its own.
                if (hasLinkDefs)
                {
                    FillAutoIdsAndSysVars(destRtId, grpKey, curGroup.UserId, lockAndHiddenInf.FldsHasAuth, m_oConnState.loginInfo.sesId, rcId, ref tmpStr, wiId, linkDefs);
                }
                saveRes.clear();
                // SaveCase stores the group's rows under rcId, with the wiId the group holds; that
                // value is set only when a workflow was started. isInclHyper is passed in two
                // argument positions.
                SaveCase(grpKey, destRtId, rcId, ref saveRes, true, wiId, modified, workers, autoCommit, rd.UserId, "", false, isInclHyper, isInclLink, isInclHyper, true, workerName, "", Enum_AutoCommitType.None);
                Pubfunc.f_mergeSet(saveRes.newNormalWiIds, ref b.newNormalWiIds, ',');
                Pubfunc.f_mergeSet(saveRes.ReSaveRcIds, ref b.ReSaveRcIds, ',');
                if (newCaseRule.IfQuickOpen)
                {
                    // OpenIds collects "rcId:wiId" pairs, such as "101:55", for the cases to open.
                    Pubfunc.f_appItemToList(string.Format("{0}:{1}", rcId, wiId), ref b.OpenIds, ",", false);
                }
                if (newCaseRule.ReSave)
                {
                    Pubfunc.f_appItemToList(rcId, ref b.ReSaveRcIds, ",", false);
                }
            }
            // MarkUsed runs after all groups are saved, with both the reserved ids and the work
            // item ids; newWiIds is empty when no workflow started.
            stdAutoIdRepo.MarkUsed(wiIds, newWiIds);

            // Without picture or link fields there is nothing left to write.
            if (tags.Count == 0)
            {
                return;
            }

            //写入图片和链接要素的值
            string fldNames = "";
            string fldName = "";
            string fldVal = "";
            int fldId = 0;
            int rowNo = 0;
            int row = 0;
            int col = 0;
            CESEnum_PicOrLink picOrLink;
            string linkVal = "";
            // The update targets one cell of a case by table, case, row and column. The column
            // number passed is always 0 and the row is rowNo.
            string sqlUpdate = "update {0} set {1}=?  where ExcelServerRtId=? and ExcelServerRcId=? and ExcelServerRn=? and ExcelServerCn=?";
            cESParams ps = new cESParams();
            string sql = "";
            ESRtTable rt = null;
            // picKeys maps a picture value to its GetPicMd5 result and lives across all groups.
            // picLinks is renewed per group and maps "fieldId|md5" to the stored link, so a
            // picture repeated in one field of one group is copied only once.
            Dictionary<string, string> picLinks = new Dictionary<string, string>();
            Dictionary<string, string> picKeys = new Dictionary<string, string>();
            foreach (CaseGroup bf1 in groups.Values)
            {
                grpKey = bf1.grpKey;
                rcId = bf1.RcId;
                picLinks = new Dictionary<string, string>();
                foreach (int rtId in tags.Keys)
                {
                    rt = curRtTables.ItemById(rtId);
                    rtBo = rt.GetBOTable();
                    rtBo.Connect(localDba);
                    rtBo.ClearValuesAndFilter();
                    // Only this group's rows are read: the local table is filtered on kk equal to
                    // the group key, and only the picture and link columns listed in tags are
                    // selected.
                    rtBo.SetFilter("kk", grpKey, "=", null, false);
                    fldNames = tags[rtId];
                    rs = rtBo.GetRs(false, fldNames, "", 0, false, false, false);
                    using (rs)
                    {
                        if (rs == null)
                        {
                            ThrowError(rtBo.ErrInfo);
                        }
                        if (rs.eof)
                        {
                            // A table with no rows for this group is skipped, and continue moves
                            // to the next table.
                            continue;
                        }
                        rowNo = 0;
                        while (!rs.eof)
                        {
                            // rowNo counts from 1 in the order the rows are returned. It is used
                            // both for AdjustRowCol and as ExcelServerRn in the update.
                            rowNo++;
                            for (int ic = 0; ic < rs.fieldCount; ic++)
                            {
                                fldName = rs.get_fieldName(ic);
                                fldVal = rs.get_fieldsText(ic, "");
                                if (!string.IsNullOrEmpty(fldVal))
                                {
                                    // Column names have the form F<id>, so "F12" gives field id
                                    // 12.
                                    fldId = int.Parse(fldName.Substring(1));
                                    fld = rt.Fields.ItemById(fldId);
                                    picOrLink = fld.BaseType == CESEnum_BaseType.esBaseTypePic ? CESEnum_PicOrLink.ePic : CESEnum_PicOrLink.eLink;
                                    // AdjustRowCol turns the table style, field and record number
                                    // into the sheet row and column passed to the copy calls.
                                    AdjustRowCol(rt.Style, fld, rowNo, 0, ref row, ref col);
                                    linkVal = "";
                                    if (fld.BaseType == CESEnum_BaseType.esBaseTypePic && !picKeys.ContainsKey(fldVal))
                                    {
                                        picKeys.Add(fldVal, GetPicMd5(tmpPath, fldVal));
                                    }
                                    // Links never use this cache: for a link field the condition
                                    // is false, so the else branch runs and a new copy is made
                                    // every time.
                                    if (fld.BaseType == CESEnum_BaseType.esBaseTypePic && picLinks.ContainsKey(fldId + "|" + picKeys[fldVal]))
                                    {
                                        linkVal = picLinks[fldId + "|" + picKeys[fldVal]];
                                    }
                                    else
                                    {
                                        // With isDataValidationList the class's own CopyPicOrLink
                                        // is used with refFile; otherwise casePicRepo copies the
                                        // value into the field.
                                        if (isDataValidationList)
                                        {
                                            CopyPicOrLink(picOrLink, fldVal, ref linkVal, destRtId, rcId, tmpPath, grpKey, fld.SheetId, fldId, row, col, true, refFile);
                                        }
                                        else
                                        {
                                            casePicRepo.CopyToField(picOrLink, ref linkVal, fldVal, destRtId, refFile, tmpPath, false, rcId, fld.SheetId, fldId, row, col, 1);
                                        }
                                        if (fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                                        {
                                            picLinks.Add(fldId + "|" + picKeys[fldVal], linkVal);
                                        }
                                    }
                                    // An empty linkVal leaves the column unchanged.
                                    if (!string.IsNullOrEmpty(linkVal))
                                    {
                                        ps.Clear();
                                        DBHelper.SetCol(ref ps, "fld", linkVal, ESDataTypes.esString, false, null, false, -1);
                                        DBHelper.SetCol(ref ps, "rtId", destRtId, ESDataTypes.esString, false, null, false, -1);
                                        DBHelper.SetCol(ref ps, "rcId", rcId, ESDataTypes.esString, false, null, false, -1);
                                        DBHelper.SetCol(ref ps, "rn", rowNo, ESDataTypes.esInteger, false, null, false, -1);
                                        DBHelper.SetCol(ref ps, "cn", 0, ESDataTypes.esInteger, false, null, false, -1);
                                        // With autoCommit the work-item table rt.Name + "_wi" is
                                        // updated, bracketed for the DBMS; otherwise the table's
                                        // RefName is used. The column is the field's RealName.
                                        sql = string.Format(sqlUpdate, autoCommit ? SqlHelper.AddSquareBrackets(rt.Name + "_wi", m_oDba.DBMSType) : rt.RefName, fld.RealName);
                                        // ps is cleared and refilled for each value. Parameters
                                        // are bound by position to the ? marks in the order value,
                                        // rtId, rcId, rn, cn, whatever their names.
                                        m_oDba.ExecSql(ref sql, ps, null, false, null);
                                    }
                                }
                            }
                            rs.MoveNext();
                        }
                    }
                }
            }
        }

        /// <summary>把表记录填入word模板</summary>
        private void Save2Word(ref cSaveResult b, IESRecordset recMatchTmp, cRuleBase r, string caseKey, bool picByName = false)
        {
            // No matched rows means no document is written and b is unchanged.
            if (recMatchTmp.eof)
            {
                return;
            }
            string ruleId = r.RuleId;
            // The matched rows go into a local temp table named by the rule id; save2WordGetGroups
            // and its inserts read and update that table.
            LoadTempTable(ruleId, recMatchTmp);
            cRuleNewWordRepo wordRepo = new cRuleNewWordRepo();
            wordRepo.Connect(m_oDba);
            cRuleNewWord newWordRule = wordRepo.GetOne(r.RuleId, false);
            ESRtTableRepo rts = new ESRtTableRepo();
            rts.Connect(st, "", "");
            // All destination tables of the Word rule are loaded; a null result is raised as an
            // error carrying the repository's message.
            ESRtTables rtsAll = rts.GetAll(newWordRule.RtIdDest, true, false, false, false);
            if (rtsAll == null)
            {
                ThrowError(rts.ErrInfo);
            }
            bool rtsIsAttach = false;
            // When PrepareTemplate returns false, nothing is written; when rtsIsAttach is set, each
            // destination table is first bound to localDba via ctr.
            if (!localDB.PrepareTemplate(newWordRule.RtIdDest, ref rtsIsAttach))
            {
                return;
            }
            if (rtsIsAttach)
            {
                foreach (ESRtTable rt in rtsAll)
                {
                    rts.Create_BigTempTable_(rt, localDba);
                }
            }

            Dictionary<string, CaseGroup> groups = new Dictionary<string, CaseGroup>();
            // save2WordGetGroups gives each temp row a group key in kk and fills the local T<id>
            // tables with the distinct rows of each group.
            save2WordGetGroups(newWordRule, ruleId, ref groups);
            if (groups.Count == 0)
            {
                return;
            }

            // The template is looked up by the rule's RtIdDest, while the tables above come from
            // newWordRule.RtIdDest.
            string destRtId = r.RtIdDest;
            ESTmpWordRepo tmpRepo = new ESTmpWordRepo();
            tmpRepo.Connect(st, "", "");
            ESTmpWord tmp = tmpRepo.GetOne(destRtId, CESEnum_KeyName.esById, true, "", false, true);
            // The output directory is created on demand and is not cleared by this method.
            string wordDir = GetWordTmpDir();
            if (!Directory.Exists(wordDir))
            {
                Directory.CreateDirectory(wordDir);
            }
            // pics maps picture values found in recMatchTmp to local file paths in the wordPic
            // directory. GetPicsToLocal leaves recMatchTmp at its first row.
            Dictionary<string, string> pics = GetPicsToLocal(recMatchTmp, rtsAll, caseKey, picByName, true, "");

            string fileName;
            Dictionary<string, Dictionary<string, object>> tabData = new Dictionary<string, Dictionary<string, object>>();
            string tabKey;
            Dictionary<string, object> fldData = new Dictionary<string, object>();
            ArrayList vals;
            ESRtField fld = null;
            WordData wd = null;
            IESRecordset rs;
            cESParams ps;
            string picKey;
            string grpKey = "";
            string sql = "";
            int ret;
            foreach (CaseGroup bf1 in groups.Values)
            {
                grpKey = bf1.grpKey;
                // Without mail merge, tabData is renewed for each group, giving one file per
                // group. With mail merge, it carries the data of all groups into one file written
                // after the loop.
                if (!tmp.MailMerge)
                {
                    tabData = new Dictionary<string, Dictionary<string, object>>();
                }
                foreach (ESRtTable rt in rtsAll)
                {
                    // Each destination table T<id> is read for this group only; the table id goes
                    // into the SQL text and the group key is a parameter.
                    sql = "select * from T" + rt.Id + " where kk=?";
                    ps = new cESParams();
                    ps.SetText(0, "kk", grpKey, false, false, null);
                    using (rs = localDba.ExecQuery(sql, ps, null))
                    {
                        if (rs.eof)
                        {
                            continue;
                        }
                        if (!tmp.MailMerge)
                        {
                            // fldData is renewed per table only without mail merge. With mail
                            // merge, the same dictionary gathers the values of all tables and
                            // groups, and every tabKey then refers to it.
                            fldData = new Dictionary<string, object>();
                        }
                        while (!rs.eof)
                        {
                            // The last column of each row is not read. Of the rest, only columns
                            // whose name starts with f or F are field columns, and the number
                            // after the first letter locates the field.
                            for (int ic = 0; ic < rs.fieldCount - 1; ic++)
                            {
                                if (rs.get_fieldName(ic).ToLower().StartsWith("f"))
                                {
                                    wd = new WordData();
                                    fld = rtsAll.FindFld(int.Parse(rs.get_fieldName(ic).Substring(1)));
                                    if (fld != null)
                                    {
                                        // Values collect per field name as an ArrayList holding
                                        // one WordData per row, so a field read from three rows
                                        // holds three entries in row order.
                                        if (fldData.ContainsKey(fld.Name))
                                        {
                                            vals = (ArrayList)fldData[fld.Name];
                                        }
                                        else
                                        {
                                            vals = new ArrayList();
                                        }
                                        wd.BaseType = fld.BaseType;
                                        wd.DataFormat = fld.DataFormat;
                                        if (wd.BaseType == CESEnum_BaseType.esBaseTypeDate)
                                        {
                                            wd.TimeFmt = fld.TimeFmt;
                                        }
                                        if (wd.BaseType == CESEnum_BaseType.esBaseTypePic)
                                        {
                                            // A picture value is replaced by its local path when
                                            // GetPicsToLocal found it; otherwise the raw value is
                                            // kept.
                                            picKey = rs.get_fieldsText(ic, null);
                                            if (pics.ContainsKey(picKey))
                                            {
                                                wd.Val = pics[picKey];
                                            }
                                            else
                                            {
                                                wd.Val = picKey;
                                            }
                                        }
                                        else
                                        {
                                            wd.Val = rs.get_fields(ic, Missing.Value);
                                        }
                                        vals.Add(wd);
                                        if (fldData.ContainsKey(fld.Name))
                                        {
                                            fldData[fld.Name] = vals;
                                        }
                                        else
                                        {
                                            fldData.Add(fld.Name, vals);
                                        }
                                    }
                                }
                            }
                            rs.MoveNext();
                        }
                    }
                    if (fldData.Count > 0)
                    {
                        // Tables are keyed by "T" + id + "|" + numeric style, such as "T3|1"; a
                        // later write under the same key replaces the earlier entry.
                        tabKey = "T" + rt.Id + "|" + (int)rt.Style;
                        if (tabData.ContainsKey(tabKey))
                        {
                            tabData[tabKey] = fldData;
                        }
                        else
                        {
                            tabData.Add(tabKey, fldData);
                        }
                    }
                }
                if (!tmp.MailMerge)
                {
                    // The file name comes from the template's naming rule over this group's
                    // tabData plus the template's extension, and the file is written into wordDir.
                    fileName = tmp.MakeFileName(CESEnum_TmpWordNamingRule.create, tabData, "", rtsAll) + tmp.FileExt(true);
                    ret = XmlWord.FillDataToWord(tmp, tabData, wordDir + fileName, st, true);
                    // FillDataToWord reports failure with a negative result. Only -1 and -2 are
                    // raised as exceptions with resource texts; other negative values pass without
                    // error.
                    if (ret < 0)
                    {
                        if (ret == -1)
                        {
                            throw new Exception(ResourceExternal.Name(53146));
                        }
                        if (ret == -2)
                        {
                            throw new Exception(ResourceExternal.Name(53147));
                        }
                    }
                    // The file name is queued for opening when the rule asks for quick open or
                    // when running on the web.
                    if (newWordRule.IfQuickOpen || DBHelper.ExecOnWeb())
                    {
                        Pubfunc.f_appItemToList(fileName, ref b.OpenWordFiles, ",", false);
                    }
                }
            }
            // In mail merge mode, one file is written from the tabData built across all groups;
            // the method has already returned if there were no groups.
            if (tmp.MailMerge)
            {
                fileName = tmp.MakeFileName(CESEnum_TmpWordNamingRule.create, tabData, "", rtsAll) + tmp.FileExt(true);
                ret = XmlWord.FillDataToWord(tmp, tabData, wordDir + fileName, st, true);
                if (ret < 0)
                {
                    if (ret == -1)
                    {
                        throw new Exception(ResourceExternal.Name(53146));
                    }
                    if (ret == -2)
                    {
                        throw new Exception(ResourceExternal.Name(53147));
                    }
                }
                if (newWordRule.IfQuickOpen || DBHelper.ExecOnWeb())
                {
                    Pubfunc.f_appItemToList(fileName, ref b.OpenWordFiles, ",", false);
                }
            }
            // The downloaded pictures are removed once all files are written, while the Word files
            // in wordDir stay.
            ClearWordPicDir(m_oConnState);
        }

        /// <summary>
        /// Returns the picture download directory under the work directory, ending with a
        /// separator, and creates it when absent.
        /// </summary>
        private static string GetWordPicDir(CESTypeConnState connState)
        {
            string dir = DBHelper.GetKKWkDir(connState, "") + Path.DirectorySeparatorChar + "wordPic" + Path.DirectorySeparatorChar;
            if (!Directory.Exists(dir))
            {
                Directory.CreateDirectory(dir);
            }
            return dir;
        }

        private static void ClearWordPicDir(CESTypeConnState connState)
        {
            // GetWordPicDir creates the directory if needed just before it is deleted with all its
            // content; any IO error is ignored.
            string dir = GetWordPicDir(connState);
            try
            {
                if (Directory.Exists(dir))
                {
                    Directory.Delete(dir, true);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns the Word output directory under the work directory, ending with a separator;
        /// unlike GetWordPicDir, it does not create it.
        /// </summary>
        private string GetWordTmpDir()
        {
            return DBHelper.GetKKWkDir(m_oConnState, "") + Path.DirectorySeparatorChar + "wordTmpFile" + Path.DirectorySeparatorChar;
        }

        private void ClearWordTmpDir()
        {
            // Deletes the output directory with all its files; failures are ignored.
            string dir = GetWordTmpDir();
            try
            {
                if (Directory.Exists(dir))
                {
                    Directory.Delete(dir, true);
                }
            }
            catch
            {
            }
        }

        /// <summary>按填充字段把记录分组，并写入各目标表</summary>
        private void save2WordGetGroups(cRuleNewWord newWordRule, string ruleId, ref Dictionary<string, CaseGroup> groups)
        {
            string fldName;
            string joinWhere = "";
            bool allSimple = true;
            string fldList;
            Dictionary<int, string> tabFlds = new Dictionary<int, string>();
            // For each filled field, a simple-style field adds an equality term to joinWhere,
            // where ifnull makes a null equal to an empty string; F12 gives
            // "ifnull(s1.F12,'')=ifnull(@t.F12,'')". Any other style clears allSimple. tabFlds
            // builds the select list for each table, starting with kk and rn, where rn is 1 or 0
            // depending on the style of that table's first field.
            foreach (CESType_URuleFillRt kv in newWordRule.FillManner)
            {
                fldName = "F" + kv.RtfIdDest;
                if (kv.Style == CESEnum_TabStyle.simple)
                {
                    Pubfunc.f_appItemToList("ifnull(s1.@f,'')=ifnull(@t.@f,'')".Replace("@f", fldName), ref joinWhere, " and ", false);
                }
                else
                {
                    allSimple = false;
                }
                if (tabFlds.ContainsKey(kv.RttId))
                {
                    fldList = tabFlds[kv.RttId];
                    Pubfunc.f_appItemToList(fldName, ref fldList, ",", false);
                    tabFlds[kv.RttId] = fldList;
                }
                else
                {
                    if (kv.Style == CESEnum_TabStyle.simple)
                    {
                        fldList = "kk,1 as rn," + fldName;
                    }
                    else
                    {
                        fldList = "kk,0 as rn," + fldName;
                    }
                    tabFlds.Add(kv.RttId, fldList);
                }
            }

            Dictionary<string, string> kkMap = new Dictionary<string, string>();
            string sql = "";
            string grpKey = "";
            CaseGroup bf1 = null;
            int grpNo = 0;
            string oldKk;
            cESParams ps;
            // With no simple field, every row gets the same random key, so the loop below produces
            // a single group.
            if (string.IsNullOrEmpty(joinWhere))
            {
                grpKey = Pubfunc.GetRndName() + grpNo.ToString();
                sql = "update " + ruleId + " set kk=?";
                ps = new cESParams();
                ps.SetText(0, "kk", grpKey, false, false, null);
                localDba.ExecSql(ref sql, ps, null, false, null);
                kkMap.Add("1", grpKey);
            }
            else if (allSimple)
            {
                sql = "update @t set kk=_ROWID_";
                sql = sql.Replace("@t", ruleId);
                localDba.ExecSql(ref sql, (cESParams)null, null, false, null);
            }
            else
            {
                // With mixed styles, kk becomes the smallest row id among rows with equal
                // simple-field values. Rows 1, 2 and 3 with F5 = A, B, A get kk 1, 2, 1 and form
                // two groups.
                sql = "update @t set kk=(select min(_ROWID_) from @t s1 where " + joinWhere + ")";
                sql = sql.Replace("@t", ruleId);
                localDba.ExecSql(ref sql, (cESParams)null, null, false, null);
            }

            sql = "select kk as a,_ROWID_ as b";
            sql = sql + " from " + ruleId;
            // Each distinct kk value is replaced by a fresh random name plus a counter, so old kk
            // 1 becomes that name plus "1". Rows whose kk was already seen reuse its group key,
            // and each row is updated by its row id.
            using (IESRecordset rs = localDba.ExecQuery(sql, (cESParams)null, null))
            {
                while (!rs.eof)
                {
                    oldKk = rs.get_fieldsText(0, null);
                    if (kkMap.ContainsKey(oldKk))
                    {
                        grpKey = kkMap[oldKk];
                        if (!groups.ContainsKey(grpKey))
                        {
                            bf1 = new CaseGroup();
                            bf1.grpKey = grpKey;
                            groups.Add(grpKey, bf1);
                        }
                    }
                    else
                    {
                        grpNo++;
                        grpKey = Pubfunc.GetRndName() + grpNo.ToString();
                        kkMap.Add(oldKk, grpKey);
                        bf1 = new CaseGroup();
                        bf1.grpKey = grpKey;
                        groups.Add(grpKey, bf1);
                    }
                    sql = "update " + ruleId + " set kk=? where rowid=" + rs.get_fieldsInt(1, 0);
                    ps = new cESParams();
                    ps.SetText(0, "kk", grpKey, false, false, null);
                    localDba.ExecSql(ref sql, ps, null, false, null);
                    rs.MoveNext();
                }
            }

            // For each table, the distinct group rows are copied into the local T<id> table.
            // Removing "1 as" and "0 as" turns the select list "kk,1 as rn,F12" into the insert
            // columns "kk, rn,F12". The rule table needs an rcId column for the order by.
            foreach (int tabId in tabFlds.Keys)
            {
                fldName = tabFlds[tabId];
                fldName = fldName.Replace("1 as", "");
                fldName = fldName.Replace("0 as", "");
                sql = "insert into T" + tabId + "(" + fldName + ")";
                sql = sql + " select distinct " + tabFlds[tabId] + " from " + ruleId + " order by rcId";
                localDba.ExecSql(ref sql, (cESParams)null, null, false, null);
            }
        }

        /// <summary>把记录集中的图片下载到本地目录，返回 图片标识-本地路径</summary>
        private Dictionary<string, string> GetPicsToLocal(IESRecordset rs, ESRtTables rts, string caseKey, bool byName = false, bool byFldId = true, string tabName = "")
        {
            Dictionary<string, string> pics = new Dictionary<string, string>();
            string picDir = GetWordPicDir(m_oConnState);
            string picIds = "";
            ESRtField fld = null;
            // The recordset is rewound before the scan and again after it, so the caller reads it
            // from its first row.
            rs.MoveFirst();
            while (!rs.eof)
            {
                for (int ic = 0; ic < rs.fieldCount; ic++)
                {
                    // With byFldId, columns named F<id> are looked up by id. Otherwise, columns
                    // whose name starts with excelserver are skipped and the rest are found by
                    // tabName and column name.
                    if (byFldId)
                    {
                        if (!rs.get_fieldName(ic).ToLower().StartsWith("f"))
                        {
                            continue;
                        }
                        fld = rts.FindFld(int.Parse(rs.get_fieldName(ic).Substring(1)));
                    }
                    else
                    {
                        if (rs.get_fieldName(ic).ToLower().StartsWith("excelserver"))
                        {
                            continue;
                        }
                        fld = rts.FindFld(tabName, rs.get_fieldName(ic));
                    }
                    // Each picture value found is added to picIds, a comma list later passed to
                    // ESCasePic.
                    if (fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                    {
                        Pubfunc.f_appItemToList(rs.get_fieldsText(ic, null), ref picIds, ",", false);
                    }
                }
                rs.MoveNext();
            }
            rs.MoveFirst();
            if (!string.IsNullOrEmpty(picIds))
            {
                ESCasePic casePic = new ESCasePic();
                casePic.Connect(st, "", "");
                // ESCasePic downloads the listed pictures into picDir and returns value-to-path
                // pairs.
                pics = casePic.GetPicsToLocal(picIds, picDir, true);
                string missed = "";
                foreach (string picId in picIds.Split(','))
                {
                    if (!pics.ContainsKey(picId))
                    {
                        Pubfunc.f_appItemToList(picId, ref missed, ",", false);
                    }
                }
                // When some ids are not returned, rows of the local case_pic table for caseKey are
                // added as a fallback, keyed by name or by no depending on byName. Existing keys
                // are never overwritten.
                if (!string.IsNullOrEmpty(missed))
                {
                    string sql = "select * from case_pic where kk=?";
                    cESParams ps = new cESParams();
                    ps.SetText(0, "kk", caseKey, false, false, null);
                    using (IESRecordset picRs = localDba.ExecQuery(sql, ps, null))
                    {
                        string picKey;
                        while (!picRs.eof)
                        {
                            if (byName)
                            {
                                picKey = picRs.get_fieldsText("name", null);
                            }
                            else
                            {
                                picKey = picRs.get_fieldsText("no", null);
                            }
                            if (!pics.ContainsKey(picKey))
                            {
                                pics.Add(picKey, picRs.get_fieldsText("path", null));
                            }
                            picRs.MoveNext();
                        }
                    }
                }
            }
            return pics;
        }
    }

