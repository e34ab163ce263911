/*
 * Belongs to the cESM rule engine and holds three row-driven helpers that work on a recordset
 * produced by a rule: one copies picture and link cells into a destination table, one queues mails
 * with their attachments, and one creates or updates users. FillPicAndLinkFlds loads the rule's
 * fill manners and keeps only the picture and link fields. For each source row it resolves the
 * template field through GetRtfInfo, copies the picture or link, and updates the matching row in
 * the main table and, when required, in the "_wi" history table. GetRtfInfo caches its lookups in
 * the shared rtfInfoCache, and the picture copy uses the shared casePicRepo, curRtTables and
 * tmpSession. QueueRuleMails fills BOTables built by BuildMailQueueTable and BuildMailAttTable,
 * which join this object's transaction, and writes them once after the loop. UpdateUserInfo saves
 * each user through a repository joined to the same transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;
using System.Reflection;
using Newtonsoft.Json;
using System.IO;
using System.DirectoryServices;
using System.Reflection.Emit;

public partial class cESM : BaseDBOperator
{
    // 填充目的表中的图片和链接字段
    void FillPicAndLinkFlds(IESRecordset rs, cRuleBase rule, bool hasTrans, string destColLabel, string defaultPrefix, bool forceCopy = false)
    {
        // The prefix is the session key when one is set, otherwise defaultPrefix. It is passed on
        // to GetPicMd5, CopyPicOrLink and CopyToField, so the same prefix reaches every copy made
        // in this call.
        string prefix = "";
        if (string.IsNullOrEmpty(this.tmpSession.Key))
        {
            prefix = defaultPrefix;
        }
        else
        {
            prefix = this.tmpSession.Key;
        }

        // 先获取要填充的表
        ESDBTableRepo tableRepo = new ESDBTableRepo();
        tableRepo.Connect(base.m_oDba);
        // The destination table is loaded with its fields because later steps resolve field ids to
        // BaseType and RealName through destTable.Fields, and build the SQL from RefName and
        // RealName.
        ESDBTable destTable = tableRepo.GetOne(rule.DtIdDest, true, true, false);

        // 先获取填充方式
        cURule_SetManner manners = null;
        // Only update rules and insert-detail rules load a fill manner list here, each through its
        // own repository.
        switch (rule.RuleType)
        {
            case Enum_RuleType.eRuleUpd:
                cRuleUpdRepo cRuleUpdRepo = new cRuleUpdRepo();
                cRuleUpdRepo.Connect(base.m_oDba);
                manners = cRuleUpdRepo.getSetMannerById(rule.RuleId);
                break;
            case Enum_RuleType.eRuleInsDetail:
                cRuleInsDetailRepo cRuleInsDetailRepo = new cRuleInsDetailRepo();
                cRuleInsDetailRepo.Connect(base.m_oDba);
                manners = cRuleInsDetailRepo.GetManner_(rule.RuleId);
                break;
            default:
                break;
        }
        // Keys are destination field ids and values are fill expressions, for picture and link
        // fields only. Dictionary.Add throws ArgumentException if two manners name the same
        // picture or link field.
        Dictionary<int, string> fillExprs = new Dictionary<int, string>();
        int fldId = 0;
        ESDBField field = null;
        foreach (CESType_URuleFill current in manners)
        {
            fldId = current.FldIdDest;
            field = destTable.Fields.ItemById(fldId);
            // A manner whose destination field id is not in the destination table is reported
            // through ThrowError with the manner's text.
            if (field == null)
            {
                base.ThrowError(string.Format("填充方式 {0} 在填充目的表中找不到对应字段。", current.ToString()));
            }
            if (field.BaseType == CESEnum_BaseType.esBaseTypePic || field.BaseType == CESEnum_BaseType.esBaseTypeLink)
            {
                fillExprs.Add(field.Id, current.Expr);
            }
        }

        // When the rule fills no picture or link field, the recordset is not walked at all.
        if (fillExprs.Count == 0)
        {
            return;
        }

        string rtId = "";
        string rcId = "";
        int rn = 0;
        int cn = 0;
        string srcValue = "";
        string cellRef = "";
        string fillValue = "";
        string colName = "";
        int colIndex = 0;
        // Only the where clause passes through string.Format here, so it gets the DBMS null
        // function that makes a NULL ExcelServerCn compare as 0. The " set {0}=? " part stays a
        // literal placeholder and is filled with the column name for each field. The ? markers
        // expect the parameters in the order fld, rtId, rcId, rn, cn.
        string updSql = "update " + destTable.RefName(true) + " set {0}=? " + string.Format(" where ExcelServerRtId=? and ExcelServerRcId=? and ExcelServerRn=? and {0}(ExcelServerCn,0)=?", SqlHelper.IsNullFunc(this.st.dbmsType));
        // The history table name is the real table name plus "_wi", bracketed for the current DBMS
        // when used in SQL.
        string hisTable = destTable.RealName + "_wi";
        string hisTableRef = SqlHelper.AddSquareBrackets(hisTable, this.st.dbmsType);
        string hisUpdSql = "";
        // History rows are updated only when the rule asks for it, the rule has no DsId, and the
        // history table exists. The history statement is the main one with the table reference
        // swapped, so it keeps the same placeholders and parameter order.
        if (rule.UpdWfHisData && rule.DsId == 0 && DBHelper.CheckTableExists(base.m_oDba, hisTable))
        {
            hisUpdSql = updSql.Replace(destTable.RefName(true), hisTableRef);
        }
        CLDBCommon.cESParams sqlParams = new CLDBCommon.cESParams();
        string sqlStr = "";
        CESEnum_PicOrLink picOrLink = CESEnum_PicOrLink.ePic;
        // drawnPics maps "rcId|rtfId|picKey" to a value already produced in this call, for example
        // "R1|12|k" to its stored picture. picKeys caches GetPicMd5() per cell reference, so GetPicMd5() runs
        // once per distinct cellRef.
        Dictionary<string, string> drawnPics = new Dictionary<string, string>();
        Dictionary<string, string> picKeys = new Dictionary<string, string>();
        bool found = false;
        // Each row is keyed by ExcelServerRtId, ExcelServerRcId, ExcelServerRn and ExcelServerCn.
        // These four values become the where parameters of every update made for that row.
        while (!rs.eof)
        {
            rtId = rs.get_fieldsText("ExcelServerRtId", null);
            rcId = rs.get_fieldsText("ExcelServerRcId", null);
            rn = rs.get_fieldsInt("ExcelServerRn", 0);
            cn = rs.get_fieldsInt("ExcelServerCn", 0);
            // Rows missing a template id or record id, and rows whose template id is not in the
            // comma-separated destTable.MapByRtIds, are skipped without writing.
            if (string.IsNullOrEmpty(rtId) || string.IsNullOrEmpty(rcId))
            {
                rs.MoveNext();
            }
            else if (!Pubfunc.f_itemExists(rtId, destTable.MapByRtIds, ","))
            {
                rs.MoveNext();
            }
            else
            {
                foreach (int destFldId in fillExprs.Keys)
                {
                    // Each filled field is read from the column "F<fieldId>", for example "F12".
                    // The column right after it, colIndex + 1, is read as the cell reference, so
                    // the recordset must keep that pair of columns adjacent.
                    colName = "F" + destFldId.ToString();
                    colIndex = rs.get_fieldIndex(colName);
                    srcValue = rs.get_fieldsText(colIndex, null);
                    fillValue = srcValue;
                    cellRef = rs.get_fieldsText(colIndex + 1, null);
                    // When both the stored value and the cell reference are empty, the column is
                    // set to "" in the main table, and in the history table when that applies. No
                    // copy is attempted.
                    if (string.IsNullOrEmpty(srcValue) && string.IsNullOrEmpty(cellRef))
                    {
                        sqlParams.Clear();
                        DBHelper.SetCol(ref sqlParams, "fld", "", ESDataTypes.ct_str, false, null, false, -1);
                        DBHelper.SetCol(ref sqlParams, "rtId", rtId, ESDataTypes.ct_str, false, null, false, -1);
                        DBHelper.SetCol(ref sqlParams, "rcId", rcId, ESDataTypes.ct_str, false, null, false, -1);
                        DBHelper.SetCol(ref sqlParams, "rn", rn, ESDataTypes.ct_long, false, null, false, -1);
                        DBHelper.SetCol(ref sqlParams, "cn", cn, ESDataTypes.ct_long, false, null, false, -1);
                        field = destTable.Fields.ItemById(destFldId);  // 注意可能还有wi history 保存
                        sqlStr = string.Format(updSql, field.RealName);
                        m_oDba.ExecSql(ref sqlStr, sqlParams);
                        if (!string.IsNullOrEmpty(hisUpdSql))
                        {
                            sqlStr = string.Format(hisUpdSql, field.RealName);
                            m_oDba.ExecSql(ref sqlStr, sqlParams);
                        }
                        continue;
                    }

                    // 填充值可以为图片或链接
                    field = destTable.Fields.ItemById(destFldId);
                    // The destination field's base type decides whether CopyPicOrLink, CopyToField
                    // or DeletePicOrLink treat the value as a picture or as a link.
                    picOrLink = (field.BaseType == CESEnum_BaseType.esBaseTypePic) ? CESEnum_PicOrLink.ePic : CESEnum_PicOrLink.eLink;
                    // Without a cell reference the stored value becomes empty, and any source
                    // value goes to casePicRepo.DeletePicOrLink instead.
                    if (string.IsNullOrEmpty(cellRef))
                    {
                        fillValue = "";
                        if (!string.IsNullOrEmpty(srcValue))
                        {
                            casePicRepo.DeletePicOrLink(picOrLink, rcId, srcValue);
                        }
                    }
                    else
                    {
                        int rtfId = 0;
                        int sheetId = 0;
                        int rf = 0;
                        int cf = 0;
                        // GetRtfInfo leaves rtfId at 0 when the template has no mapping for this
                        // field. The field is then skipped, and no update is written for it in
                        // this row.
                        this.GetRtfInfo(rtId, destFldId, ref rtfId, ref sheetId, ref rf, ref cf);
                        if (rtfId == 0)
                        {
                            continue;
                        }
                        // found is true when the fill expression names a field of a created table
                        // as "Table.Field". Such fields are filled through casePicRepo.CopyToField; all others, or
                        // every field when forceCopy is set, go through CopyPicOrLink.
                        found = false;
                        // Only created runtime tables take part, and the search stops at the first
                        // table whose field appears in this fill expression.
                        foreach (ESRtTable current in this.curRtTables)
                        {
                            if (current.Created)
                            {
                                foreach (ESRtField current2 in current.Fields)
                                {
                                    if (fillExprs[destFldId].Contains(current.Name + "." + current2.Name))
                                    {
                                        found = true;
                                        break;
                                    }
                                }
                                if (found)
                                {
                                    break;
                                }
                            }
                        }

                        // Only picture fields get a key, so link values are copied again on every
                        // row and never reuse an earlier result.
                        if (field.BaseType == CESEnum_BaseType.esBaseTypePic && !picKeys.ContainsKey(cellRef))
                        {
                            picKeys.Add(cellRef, this.GetPicMd5(prefix, cellRef));
                        }
                        // The reuse key combines record id, template field id and the picture key.
                        // For example, two rows of record R1 whose cell references give the same
                        // key for field 12 copy the picture once, and the second row writes the
                        // value stored for "R1|12|<key>".
                        if (field.BaseType == CESEnum_BaseType.esBaseTypePic && drawnPics.ContainsKey(rcId + "|" + rtfId + "|" + picKeys[cellRef]))         // 之前已经绘制过相同的图形
                        {
                            fillValue = drawnPics[rcId + "|" + rtfId + "|" + picKeys[cellRef]];
                        }
                        else
                        {
                            if (forceCopy || !found)
                            {
                                // Both copy paths return the new stored value through the ref
                                // fillValue, and this value is written to the column below.
                                this.CopyPicOrLink(picOrLink, cellRef, ref fillValue, rtId, rcId, prefix, "", sheetId, rtfId, rf, cf, true, destColLabel);
                            }
                            else
                            {
                                this.casePicRepo.CopyToField(picOrLink, ref fillValue, cellRef, rtId, destColLabel, prefix, hasTrans, rcId, sheetId, rtfId, rf, cf, 1);
                            }
                            if (field.BaseType == CESEnum_BaseType.esBaseTypePic)
                            {
                                // The result is recorded only after a copy, so a later row with
                                // the same record, field and picture key takes the branch above.
                                drawnPics.Add(rcId + "|" + rtfId + "|" + picKeys[cellRef], fillValue);
                            }
                        }
                    }
                    // The parameters are rebuilt for each field in the order the ? markers expect;
                    // the value is fillValue, which may be empty after a delete.
                    sqlParams.Clear();
                    DBHelper.SetCol(ref sqlParams, "fld", fillValue, ESDataTypes.ct_str, false, null, false, -1);
                    DBHelper.SetCol(ref sqlParams, "rtId", rtId, ESDataTypes.ct_str, false, null, false, -1);
                    DBHelper.SetCol(ref sqlParams, "rcId", rcId, ESDataTypes.ct_str, false, null, false, -1);
                    DBHelper.SetCol(ref sqlParams, "rn", rn, ESDataTypes.ct_long, false, null, false, -1);
                    DBHelper.SetCol(ref sqlParams, "cn", cn, ESDataTypes.ct_long, false, null, false, -1);
                    // Here field is the one looked up for destFldId before the copy, so the column
                    // name matches the value being written.
                    sqlStr = string.Format(updSql, field.RealName);
                    m_oDba.ExecSql(ref sqlStr, sqlParams);
                    // The history table receives the same value with the same where keys.
                    if (!string.IsNullOrEmpty(hisUpdSql))
                    {
                        sqlStr = string.Format(hisUpdSql, field.RealName);
                        m_oDba.ExecSql(ref sqlStr, sqlParams);
                    }
                }
                // The recordset advances only after every filled field of the row has been
                // handled.
                rs.MoveNext();
            }
        }
    }
    
    /// <summary>
    /// Looks up the template field id, sheet id and the rf and cf values of a template field in
    /// ES_v_Rtfs, keyed by template id and field id. The outputs are zeroed first, so a lookup that
    /// finds no row hands zeros back to the caller.
    /// </summary>
    private void GetRtfInfo(string rtId, int fldId, ref int rtfId, ref int sheetId, ref int rf, ref int cf)
    {
        rtfId = 0;
        sheetId = 0;
        rf = 0;
        cf = 0;
        // The results are cached in rtfInfoCache under "rtId_fldId", for example "R5_12". Misses are not
        // cached, so an absent mapping is queried again on each call.
        string cacheKey = string.Format("{0}_{1}", rtId, fldId);
        RtfInfo rtfInfo = null;
        if (this.rtfInfoCache.ContainsKey(cacheKey))
        {
            rtfInfo = this.rtfInfoCache[cacheKey];
        }
        else
        {
            BOTable bOTable = new BOTable();
            bOTable.Connect(base.m_oDba);
            // The view is filtered on both RtId and FldId, and a single row is read from it.
            bOTable.SetTableName("ES_v_Rtfs", "", "", "", "");
            bOTable.AddField("RtId", ESDataTypes.ct_str, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            bOTable.AddField("FldId", ESDataTypes.ct_long, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            bOTable.AddField("RtfId", ESDataTypes.ct_long, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            bOTable.AddField("SheetId", ESDataTypes.ct_long, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            bOTable.AddField("Rf", ESDataTypes.ct_long, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            bOTable.AddField("Cf", ESDataTypes.ct_long, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            bOTable.SetFilter("RtId", rtId, "=", null, false);
            bOTable.SetFilter("FldId", fldId, "=", null, false);

            // A failed query is reported through ThrowError with the BOTable error text. An empty
            // result returns with the outputs still 0 and adds nothing to the cache.
            if (!bOTable.GetOne("RtfId,SheetId,Rf,Cf", false))
            {
                ThrowError("Error in cESM._GetRtfInfo: " + bOTable.ErrDescription);
            }
            if (bOTable.RecordNum == 0)
            {
                return;
            }
            rtfInfo = new RtfInfo();
            rtfInfo.RtId = rtId;
            rtfInfo.FldId = fldId;
            rtfInfo.RtfId = bOTable.GetFldValue<int>("RtfId", 0, false);
            rtfInfo.SheetId = bOTable.GetFldValue<int>("SheetId", 0, false);
            rtfInfo.Rf = bOTable.GetFldValue<int>("Rf", 0, false);
            rtfInfo.Cf = bOTable.GetFldValue<int>("Cf", 0, false);
            // The entry is keyed by the string built above, so later calls for the same template
            // and field skip the query.
            this.rtfInfoCache.Add(cacheKey, rtfInfo);
        }
        rtfId = rtfInfo.RtfId;
        sheetId = rtfInfo.SheetId;
        rf = rtfInfo.Rf;
        cf = rtfInfo.Cf;
    }

    /// <summary>
    /// Queues one mail per recordset row. Each row takes the next id from a block of email ids
    /// allocated up front, and gets optional picture and link attachment rows and an optional form
    /// file attachment.
    /// </summary>
    void QueueRuleMails(IESRecordset rs, cRuleBase rule, string rcId, string wkDirKey, string xlsFile = "")
    {
        // An empty recordset returns before the rule is loaded and before any email ids are
        // allocated.
        if (rs.eof)
        {
            return;
        }
        cRuleInsDTRepo cRuleInsDTRepo = new cRuleInsDTRepo();
        cRuleInsDTRepo.Connect(base.m_oDba);
        cRuleInsDT ruleInsDt = cRuleInsDTRepo.GetOne(rule.RuleId, false);
        if (ruleInsDt == null)
        {
            base.ThrowError(cRuleInsDTRepo.ErrInfo);
        }

        // 是否要附附件
        bool attachForm = ruleInsDt.AttForm;
        // The form is attached only when the rule enables it and a file path was passed in.
        attachForm = (attachForm && !string.IsNullOrEmpty(xlsFile));

        // 要附附件时，获取附件字段
        string attShowRtfIds = "";
        if (attachForm)
        {
            attShowRtfIds = ruleInsDt.AttShowRtfIds;
        }

        // 获取正常Xls形态的附件文件名
        string fileDir = "";
        string fileExt = "";
        string pdfFile = "";
        bool hasXlsFileName = false;
        int pos;
        // A bare file name, one with no directory separator, is placed in the working directory
        // resolved from wkDirKey. For example "a.xlsx" becomes "<workdir>" + separator + "a.xlsx".
        // Otherwise fileDir is the part before the last separator.
        if (!string.IsNullOrEmpty(xlsFile))
        {
            pos = -1;
            pos = xlsFile.LastIndexOf(Path.DirectorySeparatorChar);
            if (pos < 0)
            {
                fileDir = DBHelper.GetKKWkDir(base.m_oConnState, wkDirKey);
                xlsFile = fileDir + Path.DirectorySeparatorChar + xlsFile;
            }
            else
            {
                fileDir = xlsFile.Substring(0, pos);
            }
            // The extension keeps its leading dot, for example ".xlsx". It is later used to build
            // attachment names and the PDF path.
            pos = xlsFile.LastIndexOf('.');
            fileExt = xlsFile.Substring(pos);
            // The XlsFileName column is detected case-insensitively, and only when a file was
            // passed, so per-row attachment names apply only then.
            for (int i = 0; i < rs.fieldCount; i++)
            {
                if (rs.get_fieldName(i).ToLower() == "xlsfilename")
                {
                    hasXlsFileName = true;
                    break;
                }
            }
        }

        // 获取“展示表格的附属字段”
        string attRtfIds = ruleInsDt.AttRtfIds;
        ESRtFields attRtFields = new ESRtFields();
        if (!string.IsNullOrEmpty(attRtfIds))
        {
            ESRtFieldRepo eSRtFieldRepo = new ESRtFieldRepo();
            eSRtFieldRepo.Connect(this.localDba);
            // Field definitions are read through localDba, not m_oDba.
            attRtFields = eSRtFieldRepo.GetFields(attRtfIds);
        }
        int rowCount = rs.rowCount;
        // One email id is allocated per row of the recordset, as a comma-separated list.
        // emIds[row] relies on the loop visiting exactly rowCount rows.
        string sysId_s = DBHelper.GetSysId_s(base.m_oConnState, CESEnum_SysId.SysIdEmailId, rowCount, "ESSystem");
        string[] emIds = sysId_s.Split(new char[]
        {
            ','
        });
        BOTable mailTable = BuildMailQueueTable();
        BOTable attTable = BuildMailAttTable();   // 主表和附件表
        int row = 0;
        string sqlStr = "";
        CLDBCommon.cESParams sqlParams = new CLDBCommon.cESParams();
        while (!rs.eof)
        {
            // Each mail row takes its own email id, the shared record id, the current time, and
            // the app id, type, recipients, subject and body of the source row.
            mailTable.SetFldValue("EmId", emIds[row], row, false, null, Enum_FldValueState.normal, true, false, true);
            mailTable.SetFldValue("AppId", rs.get_fieldsInt("AppId", 0), row, false, null, Enum_FldValueState.normal, true);
            mailTable.SetFldValue("rcId", rcId, row, false, null, Enum_FldValueState.normal, true);
            mailTable.SetFldValue("EmType", rs.get_fieldsInt("EmType", 0), row, false, null, Enum_FldValueState.normal, true);
            mailTable.SetFldValueCurrentTime("CreTime", row);
            mailTable.SetFldValue("MailTo", rs.get_fields("MailTo", ""), row, false, null, Enum_FldValueState.normal, true);
            mailTable.SetFldValue("EmSubject", rs.get_fields("EmSubject", ""), row, false, null, Enum_FldValueState.normal, true);
            mailTable.SetFldValue("EmBody", rs.get_fields("EmBody", ""), row, false, null, Enum_FldValueState.normal, true);
            // 保存表格中包含的Rtf的id
            if (attRtFields.Count > 0)
            {
                // For each picture or link field shown with the mail, an insert runs at once. It
                // copies the non-empty values of that field for this record into ES_MailQAtt with
                // attType 1 for pictures and 2 for links. These rows are written immediately,
                // while the mail rows are written only after the loop.
                foreach (ESRtField current in attRtFields)
                {
                    sqlParams.Clear();
                    DBHelper.SetCol(ref sqlParams, "emId", emIds[row], ESDataTypes.ct_str, false, null, false, -1);
                    DBHelper.SetCol(ref sqlParams, "rcId", rcId, ESDataTypes.ct_str, false, null, false, -1);
                    DBHelper.SetCol(ref sqlParams, "rtfId", current.Id, ESDataTypes.ct_long, false, null, false, -1);
                    if (current.BaseType == CESEnum_BaseType.esBaseTypePic)
                    {
                        sqlStr = "insert into ESSystem..ES_MailQAtt(emId,rcId,picNo,linkNo,attType) select ?,dt.ExcelServerRcId,{0},'',1 from {1} dt,ES_v_Rtfs f where dt.ExcelServerRcId=? and f.RtfId=? and f.baseType=6 and {0} is not null and {0}<>''";
                        sqlStr = string.Format(sqlStr, current.RealName, current.DtName);
                    }
                    if (current.BaseType == CESEnum_BaseType.esBaseTypeLink)
                    {
                        sqlStr = "insert into ESSystem..ES_MailQAtt(emId,rcId,picNo,linkNo,attType) select ?,dt.ExcelServerRcId,'',{0},2 from {1} dt,ES_v_Rtfs f where dt.ExcelServerRcId=? and f.RtfId=? and f.baseType=7 and {0} is not null and {0}<>''";
                        sqlStr = string.Format(sqlStr, current.RealName, current.DtName);
                    }
                    // On DBMSs other than SQL Server, the "ESSystem.." database prefix becomes
                    // "ESSystem.".
                    if (m_oDba.DBMSType != DBMSTypes.eSqlSVR)
                    {
                        sqlStr = sqlStr.Replace("ESSystem..", "ESSystem.");
                    }
                    m_oDba.ExecSql(ref sqlStr, sqlParams);
                }
            }

            if (attachForm)
            {
                // The attachment name defaults to record id plus extension, for example "R1.xlsx".
                // A non-empty XlsFileName value in the row replaces the base name.
                string attName = rcId + fileExt;
                if (hasXlsFileName && rs.get_fields("XlsFileName", Missing.Value).ToString() != "")
                {
                    attName = rs.get_fields("XlsFileName", Missing.Value).ToString() + fileExt;
                }

                attTable.SetFldValue("EmId", emIds[row], row, false, null, Enum_FldValueState.normal, true);

                // The form file uses AttType 0, as opposed to the 1 and 2 used for picture and
                // link rows above. Partial is 1 when only extracted tables are sent.
                attTable.SetFldValue("AttType", 0, row, false, null, Enum_FldValueState.normal, true);
                attTable.SetFldValue("RcId", rcId, row, false, null, Enum_FldValueState.normal, true);
                attTable.SetFldValue("PicNo", "", row, false, null, Enum_FldValueState.normal, true);
                attTable.SetFldValue("LinkNo", "", row, false, null, Enum_FldValueState.normal, true);
                attTable.SetFldValue("Partial", (string.IsNullOrEmpty(attShowRtfIds) ? 0 : 1), row, false, null, Enum_FldValueState.normal, true);

                string attFile;
                // The extracted file is expected in the same directory, named after the rule with
                // the same extension. If it does not exist, the full form file is attached
                // instead.
                if (!string.IsNullOrEmpty(attShowRtfIds))        // 附件中发送抽取出来的表
                {
                    attFile = fileDir + Path.DirectorySeparatorChar + ruleInsDt.RuleName + fileExt;
                    if (!File.Exists(attFile))
                    {
                        attFile = xlsFile;
                    }
                } else
                {
                    attFile = xlsFile;
                }
                if (ruleInsDt.AttPdf)
                {
                    // The PDF path replaces the extension in the file path. An existing PDF is
                    // reused; otherwise Spire converts the file. If conversion fails, the original
                    // file and name are attached.
                    pdfFile = attFile.Replace(fileExt, ".pdf");
                    if (File.Exists(pdfFile) || SpireHelper.SpireHelper.Excel2PDF(attFile, pdfFile))
                    {
                        attTable.SetFldBlob("XLsFile", pdfFile, row);
                        attTable.SetFldValue("FileName", attName.Replace(fileExt, ".pdf"), row, false, null, Enum_FldValueState.normal, true);
                    } else
                    {
                        attTable.SetFldBlob("XLsFile", attFile, row);
                        attTable.SetFldValue("FileName", attName, row, false, null, Enum_FldValueState.normal, true);
                    }
                } else
                {
                    attTable.SetFldBlob("XLsFile", attFile, row);
                    attTable.SetFldValue("FileName", attName, row, false, null, Enum_FldValueState.normal, true);
                }
            }
            row++;
            rs.MoveNext();
        }
        // All mail rows are written in a single Add2DB after the loop, and attachment rows only
        // when a form was attached; each failure goes to ThrowError.
        if (!mailTable.Add2DB(-1, "", true, -1, false, true))
        {
            base.ThrowError(mailTable.ErrInfo);
        }
        if (attachForm && !attTable.Add2DB(-1, "", true, -1, false, true))
        {
            base.ThrowError(attTable.ErrInfo);
        }
    }

    // 构建邮件发送的邮件表
    private BOTable BuildMailQueueTable()
    {
        // Describes ES_MailQ in the ESSystem database for QueueRuleMails. Joining this object's
        // transaction makes its Add2DB part of the same unit of work as the other writes.
        BOTable eSBOTable = new BOTable();
        eSBOTable.JoinTrans(this);
        eSBOTable.SetTableName("ES_MailQ", "", "", "", "ESSystem");
        eSBOTable.AddField("EmId", ESDataTypes.ct_str, "", "", 20, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("AppId", ESDataTypes.ct_long, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("CreTime", ESDataTypes.ct_datetime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("EmType", ESDataTypes.ct_long, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("MailTo", ESDataTypes.ct_str, "", "", 2000, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("EmSubject", ESDataTypes.ct_str, "", "", 200, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("EmBody", ESDataTypes.ct_str, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("WiId", ESDataTypes.ct_str, "", "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("State", ESDataTypes.ct_long, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("rcId", ESDataTypes.ct_str, "", "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        return eSBOTable;
    }

    // 构建邮件发送的附件表    
    private BOTable BuildMailAttTable()
    {
        // Describes ES_MailQAtt in the ESSystem database with the columns QueueRuleMails sets for
        // the form attachment. XlsFile is a blob that SetFldBlob fills from a file path.
        BOTable eSBOTable = new BOTable();
        eSBOTable.JoinTrans(this);
        eSBOTable.SetTableName("ES_MailQAtt", "", "", "", "ESSystem");
        eSBOTable.AddField("EmId", ESDataTypes.ct_str, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("AttType", ESDataTypes.ct_long, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("RcId", ESDataTypes.ct_str, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("PicNo", ESDataTypes.ct_str, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("LinkNo", ESDataTypes.ct_str, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("FileName", ESDataTypes.ct_str, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("Partial", ESDataTypes.ct_long, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        eSBOTable.AddField("XlsFile", ESDataTypes.ct_blob, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        return eSBOTable;
    }

    // 更新人员信息
    private void UpdateUserInfo(IESRecordset rs, cRuleBase rule, string rcId, string wkDirKey)
    {
        // An empty recordset returns before any repository is opened.
        if (rs.eof)
        {
            return;
        }
        ESHomeRepo eSHomeRepo = new ESHomeRepo();
        eSHomeRepo.Connect(this.st, "", "");
        // The home page configuration supplies the SynLogin and ExitOnNewLogin defaults given to
        // newly created users.
        ESHome home = eSHomeRepo.GetOne(true, false);  // 获取首页配置

        cRuleInsDTRepo cRuleInsDTRepo = new cRuleInsDTRepo();
        cRuleInsDTRepo.Connect(base.m_oDba);
        cRuleInsDT ruleInsDt = cRuleInsDTRepo.GetOne(rule.RuleId, false);
        if (ruleInsDt == null)
        {
            base.ThrowError(cRuleInsDTRepo.ErrInfo);
        }
        ESUserRepo eSUserRepo = new ESUserRepo();
        // All users and departments are loaded once, and every row is matched against these
        // in-memory lists.
        eSUserRepo.JoinTrans(this);  // 使用本对象的事务进行存储
        ESUsers allUsers = eSUserRepo.GetAll();
        ESDeptRepo eSDeptRepo = new ESDeptRepo();
        eSDeptRepo.JoinTrans(this);
        ESDepts depts = eSDeptRepo.GetList(-1, "");
        // The root department is the fallback when a department lookup finds nothing.
        ESDept rootDept = eSDeptRepo.GetOne("_root", false);
        ESUsers changedUsers = new ESUsers();

        string name = "";
        // "notSetManner" marks a column absent from the recordset, so the matching property is
        // left unchanged, while an empty value from a present column does overwrite it. Name and
        // login use "" instead, so they are never set to an empty value.
        string dispName = "notSetManner";
        string deptFullName = "notSetManner";
        string login = "";
        string wxAccount = "notSetManner";
        string mobilePhone = "notSetManner";
        string email = "notSetManner";
        string wxUserId = "notSetManner";
        string dingUserId = "notSetManner";
        string fsUserId = "notSetManner";
        int accState = -1;
        int newCount = 0;
        while (!rs.eof)
        {
            // Every variable is reset per row, so a value from one row never carries over to the
            // next.
            name = "";
            dispName = "notSetManner";
            deptFullName = "notSetManner";
            login = "";
            wxAccount = "notSetManner";
            mobilePhone = "notSetManner";
            email = "notSetManner";
            wxUserId = "notSetManner";
            dingUserId = "notSetManner";
            fsUserId = "notSetManner";
            accState = -1;
            // TryGetFieldIndex returns -1 for a missing column, and each optional column is read
            // only when present.
            if (rs.TryGetFieldIndex("UserName") > -1)
            {
                name = rs.get_fieldsText("UserName", "");
            }
            if (rs.TryGetFieldIndex("DispName") > -1)
            {
                dispName = rs.get_fieldsText("DispName", "");
            }
            if (rs.TryGetFieldIndex("DeptFullName") > -1)
            {
                deptFullName = rs.get_fieldsText("DeptFullName", "");
            }
            if (rs.TryGetFieldIndex("UserLogin") > -1)
            {
                login = rs.get_fieldsText("UserLogin", "");
            }
            if (rs.TryGetFieldIndex("WxAccount") > -1)
            {
                wxAccount = rs.get_fieldsText("WxAccount", "");
            }
            if (rs.TryGetFieldIndex("MobilePhone") > -1)
            {
                mobilePhone = rs.get_fields("MobilePhone", "").ToString();
            }
            if (rs.TryGetFieldIndex("Email") > -1)
            {
                email = rs.get_fieldsText("Email", "");
            }
            if (rs.TryGetFieldIndex("WxUserId") > -1)
            {
                wxUserId = rs.get_fieldsText("WxUserId", "");
            }
            if (rs.TryGetFieldIndex("DingUserId") > -1)
            {
                dingUserId = rs.get_fieldsText("DingUserId", "");
            }
            if (rs.TryGetFieldIndex("FsUserId") > -1)
            {
                fsUserId = rs.get_fieldsText("FsUserId", "");
            }
            if (rs.TryGetFieldIndex("AccState") > -1)
            {
                accState = rs.get_fieldsInt("AccState", 0);
            }

            ESUser eSUser = null;
            foreach (ESUser current in allUsers)
            {
                // The first existing user that shares any non-empty identifier counts as the same
                // person: name, login, mobile phone, email or one of the three messaging ids.
                if ((!string.IsNullOrEmpty(name) && current.Name == name) || (!string.IsNullOrEmpty(login) && current.Login == login) || (!string.IsNullOrEmpty(mobilePhone) && current.MobilePhone == mobilePhone) || (!string.IsNullOrEmpty(email) && current.Email == email) || (!string.IsNullOrEmpty(wxUserId) && current.WxUserId == wxUserId) || (!string.IsNullOrEmpty(dingUserId) && current.DingUserId == dingUserId) || (!string.IsNullOrEmpty(fsUserId) && current.FsUserId == fsUserId))
                {
                    eSUser = current;
                    break;
                }
            }
            // An existing user is left untouched unless the rule enables updating existing users.
            if (eSUser != null && !ruleInsDt.UpdWhenExists)
            {
                rs.MoveNext();
            }
            else
            {
                if (eSUser == null) // 新增状态下，以下字段设置缺省
                {
                    eSUser = new ESUser();
                    newCount++;
                    // 以下字段设置缺省值
                    eSUser.SynLogin = home.UiOption.SynLogin;      // 首页配置-用户记忆
                    eSUser.ExitOnNewLogin = home.UiOption.ExitOnNewLogin;    // 首页配置-“退出”
                }

                ESDept eSDept;
                // With no DeptFullName column, the department with the fixed name used here is
                // looked up instead.
                if (deptFullName != "notSetManner")
                {
                    eSDept = depts.Find(s => s.FullName == deptFullName);
                }
                else
                {
                    eSDept = depts.Find(s => s.Name == "当前终端部门");
                }
                if (name != "")
                {
                    eSUser.Name = name;
                }
                if (dispName != "notSetManner")
                {
                    eSUser.DispName = dispName;
                }
                // The department is set when the column is present or the user is new (Id 0). If
                // the lookup fails, the root department is used.
                if (deptFullName != "notSetManner" || eSUser.Id == 0)
                {
                    eSUser.DeptId = ((eSDept == null) ? rootDept.Id : eSDept.Id);
                }
                if (login != "")
                {
                    eSUser.Login = login;
                }
                if (wxAccount != "notSetManner")
                {
                    eSUser.WxAccount = wxAccount;
                }
                if (mobilePhone != "notSetManner")
                {
                    eSUser.MobilePhone = mobilePhone;
                }
                if (email != "notSetManner")
                {
                    eSUser.Email = email;
                }
                if (wxUserId != "notSetManner")
                {
                    eSUser.WxUserId = wxUserId;
                }
                if (dingUserId != "notSetManner")
                {
                    eSUser.DingUserId = dingUserId;
                }
                if (fsUserId != "notSetManner")
                {
                    eSUser.FsUserId = fsUserId;
                }

                if (accState != -1)
                {
                    // A state that is not a defined CESEnum_UserState value is reported through
                    // ThrowError with a resource string.
                    if (!Enum.IsDefined(typeof(CESEnum_UserState), accState))
                    {
                        base.ThrowError(ResourceExternal.LoadResString("R35884", "指定的用户状态不存在"));
                    }
                    eSUser.AccState = accState;
                }
                // A user still lacking a name or a login after the merge is not added to the list
                // of users to save.
                if (eSUser.Name == "" || eSUser.Login == "")       // 以下是保存，一定要饶过不合要求的添加
                {
                    rs.MoveNext();
                }
                else
                {
                    changedUsers.Add(eSUser);
                    rs.MoveNext();
                }
            }
        }
        // Nothing is saved, and no ids are allocated, when no row produced a user to save.
        if (changedUsers.Count == 0)
        {
            return;
        }
        // 为新增人员分配id
        int newId = 0;
        if (newCount > 0)
        {
            // A block of newCount user ids is requested, and the returned value is used as the
            // first of consecutive ids. For example, a return of 100 with three new users gives
            // them 100, 101 and 102.
            newId = DBHelper.GetSysId(base.m_oConnState, CESEnum_SysId.SysIdUserId, newCount, "");
        }
        ESAddPropSettingRepo eSAddPropSettingRepo = new ESAddPropSettingRepo();
        eSAddPropSettingRepo.Connect(this.st, "", "");
        int settingCount = 0;
        // All additional property settings are loaded once and passed to each Save.
        ESAddPropSettings propSettings = eSAddPropSettingRepo.GetAll(ref settingCount, true);
        for (int idx = 0; idx < changedUsers.Count; idx++)
        {
            ESUser saveUser = changedUsers[idx];
            if (saveUser.Id == 0)
            {
                saveUser.Id = newId;
                newId++;
            }
            // Each user is saved through the repository joined to this transaction; the first
            // failure is reported through ThrowError with the repository's error text.
            if (!eSUserRepo.Save(ref saveUser, false, false, false, null, propSettings, true))
            {
                base.ThrowError(eSUserRepo.ErrInfo);
            }
        }
    }
}
