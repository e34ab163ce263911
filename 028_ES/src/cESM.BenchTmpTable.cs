/*
 * Builds workbench metadata and helper rows for template tables. It reads table definitions, user
 * permissions and hidden-field lists into an ESRtTables collection, and fills automatic values,
 * dropdown dictionaries and form-control data for the record whose kk value is given. Template
 * metadata is read through localDB and localDba, while user info, permissions, value sets and the
 * finished-node view go through m_oDba. FillAutoValuesAndDicts runs FillAutoIdsAndSysVars before
 * InitDictValues, and InitDictValues writes case_dd and case_dd_rf rows before AddDictValues adds
 * case_dd_v rows under the same stdId_specialBaseType name. Most public entry points catch
 * exceptions, record them with SetErr and return false, while the private helpers report failures
 * through ThrowError.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;

public partial class cESM : BaseDBOperator {

        /// <summary>
        /// 取节点tId上设为隐藏的字段id串；hiddenByDefaultFlds为true时，返回rtId中去掉此前已完成节点非隐藏字段后的字段id串
        /// </summary>
    private String GetHiddenFldIds(int tId, bool    hiddenByDefaultFlds = false, string firstWiIdToReactivate = "", string rtId = "")
        {
            //查询
            BOTable rfs = localDB.GetLocalTable("", true);
            // First query, read through localDba: the RtfId of every field flagged Hidden = 1 at
            // node tId, joined with commas.
            rfs.Connect(localDba);
            rfs.SetFilter("TId", tId, "=", null, false);
            rfs.SetFilter("Hidden", 1, "=", null, false);
            if (!rfs.GetList(false, "RtfId", "", false, 0, false))
            {
                ThrowError(rfs.ErrInfo);
            }
            // With no hidden fields at this node the method returns an empty string at once, even
            // when hiddenByDefaultFlds is true, so the reset computation below is skipped.
            if (rfs.RecordNum == 0) { return ""; }
            string rtfIdsHidden = rfs.LinkFldValue("RtfId", "", ",");

            // Default mode stops here and returns the node's hidden list as a comma-separated id
            // string.
            if (!hiddenByDefaultFlds) { return rtfIdsHidden; }

            // Reset mode reads the view ES_v_WftFinishedBefore through m_oDba for the TIds linked
            // to work item firstWiIdToReactivate. Only the WiId and TId columns are declared
            // because only those are filtered and read.
            BOTable bcs_v = new BOTable();
            bcs_v.Connect(m_oDba);
            bcs_v.SetTableName("ES_v_WftFinishedBefore", "", "", "", "");
            bcs_v.AddField("WiId", ESDataTypes.ct_String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            bcs_v.AddField("TId", ESDataTypes.ct_int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            bcs_v.SetFilter("WiId", firstWiIdToReactivate, "=", null, false);
            if (!bcs_v.GetList(false, "TId", "TId", false, 0, false))
            {
                ThrowError(bcs_v.ErrInfo);
            }

            string completedTIds = bcs_v.LinkFldValue("TId", "", ",");
            // rfs is reused, so its values and filters are cleared first. Otherwise the earlier
            // TId and Hidden = 1 filters would combine with the new TId-in-list filter.
            rfs.ClearValuesAndFilter();
            rfs.SetFilterIn("TId", completedTIds, false, ',');
            // Fields that were visible (Hidden = 0) at any of those finished nodes.
            rfs.SetFilter("Hidden", 0, "=", null, false);
            if (!rfs.GetList(false, "RftId", "", false, 0, false))
            {
                ThrowError(rfs.ErrInfo);
            }
            string rtfIdsDefault = rfs.LinkFldValue("RtfId", "", ",");
            // Visible-before fields minus this node's hidden fields. Example: hidden here {3,4}
            // and visible at finished nodes {1,2,3} leaves {1,2}.
            Pubfunc.f_setMinus(ref rtfIdsDefault, rtfIdsHidden, ',');

            BOTable rtrs = localDB.GetLocalTable("", true);
            rtrs.SetFilter("RtId", rtId, "=", null, false);
            if (!rtrs.GetList(false, "RtfId", "", false, 0, false))
            {
                ThrowError(rtrs.ErrInfo);
            }
            string rtfIdsResetable = rtrs.LinkFldValue("RtfId", "", ",");
            // All fields of rtId minus that set is the result. Continuing the example, fields
            // {1,2,3,4,5} minus {1,2} returns "3,4,5": this node's hidden fields plus any field
            // never shown at an earlier finished node.
            Pubfunc.f_setMinus(ref rtfIdsResetable, rtfIdsDefault, ',');
            return rtfIdsResetable;
        }

        /// <summary>
        /// 干：对记录kk中为空的自增自动ID、系统变量字段取值填入，再初始化值集标准的字典
        /// </summary>
        private void FillAutoValuesAndDicts(string rtId, string kk, int userId, string rtfIds, string sesId, string rcId, ref string xml, string wiId = "")
        {
            //执行自增与系统变量标准
            FillAutoIdsAndSysVars(rtId, kk, userId, rtfIds, sesId, rcId, ref xml, wiId, null);
            //初始化值集标准的字典
            InitDictValues(rtId, kk, rtfIds);
        }

        /// <summary>
        /// 获取user信息并执行自增自动id,执行系统变量
        /// </summary>
        private void FillAutoIdsAndSysVars(string rtId, string kk, int userId, string rtfIds, string sesId, string rcId, ref string xml, string wiId = "", List<AutoValueFld> stdList = null)
        {
            // When the caller passes no prepared list, the standards of rtId's fields in rtfIds
            // are loaded. An empty list ends the method with xml unchanged.
            List<AutoValueFld> items = stdList;
            if (items == null)
            {
                items = GetFldStds(rtId, rtfIds, false);
            }
            if (items.Count == 0) { return; }
            // sysVal (keyed by built-in id) and sysValByName hold the user's information. They are
            // filled lazily by the first auto-id or system-variable item and reused by later ones.
            Dictionary<int, object> sysVal = new Dictionary<int, object>();
            Dictionary<string, object> sysValByName = null;
            // autoIdRepo is joined to this object's transaction through JoinTrans before any item
            // is processed.
            ESStdAutoIdRepo autoIdRepo = new ESStdAutoIdRepo();
            autoIdRepo.JoinTrans(this);
            string tbl = "";
            string preTbl = "";
            string c2 = "";
            object sysVal_val = null;
            // One BOTable on localDba is re-pointed at each item's table and column in turn
            // instead of being created per item.
            BOTable tab = new BOTable();
            tab.Connect(localDba);
            AutoValueFld item;
            ESRtTable rt;
            ESRtField fld;
            string autoIds = "";
            for (int i = 0; i < items.Count; i++)
            {
                item = items[i];
                sysVal_val = null;
                // Physical names are built from ids: table T{RttId}, with _{HeadMark} appended for
                // Style 4 items, and column F{RtfId}. For example, RttId 12, Style 4, HeadMark 3
                // and RtfId 7 give table T12_3 and column F7.
                tbl = "T" + item.RttId.ToString();
                if (item.Style == 4) { tbl = tbl + "_" + item.HeadMark.ToString(); }
                c2 = "F" + item.RtfId.ToString();
                tab.SetTableName(tbl, "", "", "", "");
                tab.AddField(c2, DBHelper.BaseType2DataType(item.BaseType, item.L, item.D), "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
                tab.AddField("kk", ESDataTypes.ct_String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
                // Only the row whose kk equals the given kk is examined.
                tab.SetFilter("kk", kk, "=", null, false);
                // Auto-ids, and system variables whose StdValRefresh is 0, are filled only when
                // the column is null or empty. A system variable with a nonzero StdValRefresh
                // matches the row regardless, so it is overwritten on every call.
                if (item.StdType != CESEnum_StdType.stdSysvar || item.StdValRefresh == 0)
                {
                    tab.SetFilterNullOrEmpty(c2);
                }
                // The one-row probe only decides whether to act. If no row matches, the item is
                // skipped and left out of xml, and the recordset is disposed before any update.
                using (IESRecordset rs = tab.GetRs(false, "kk", "", 1, false, false, false))
                {
                    if (rs == null) { ThrowError(tab.ErrInfo); }
                    if (rs.eof) { continue; }
                }
                // Auto-id items look up their table and field definitions for rtId and hand the
                // work to AssignAutoIds, which accumulates into autoIds and receives sysValByName.
                if (item.StdType == CESEnum_StdType.stdAutoId)
                {
                    ESRtTables ESRts = GetRtTables(rtId);
                    rt = ESRts.ItemById(item.RttId);
                    fld = rt.Fields.ItemById(item.RtfId);
                    // User info is loaded only while sysVal is still empty, so normally once per
                    // call.
                    if (sysVal.Count == 0)
                    {
                        RulePubFunc.f_getUserInfo(ref sysVal, ref sysValByName, m_oDba, userId, true, m_oConnState.loginInfo.sesId);
                    }
                    AssignAutoIds(kk, rtId, rcId, wiId, rt, fld, ESRts, ref autoIds, true, userId, sysValByName);
                }
                else if (item.StdType == CESEnum_StdType.stdSysvar)
                {
                    if (sysVal.Count == 0)
                    {
                        RulePubFunc.f_getUserInfo(ref sysVal, ref sysValByName, m_oDba, userId, true, m_oConnState.loginInfo.sesId);
                    }
                    // A built-in id missing from sysVal writes null into the column.
                    if (sysVal.ContainsKey(item.StdBuiltInId)) { sysVal_val = sysVal[item.StdBuiltInId]; }
                    tab.ClearValues();
                    tab.SetFldValue(c2, sysVal_val, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    // UpdateByFilter reuses the kk and null-or-empty filters set for the probe, so
                    // it targets the same rows the probe looked at.
                    if (!tab.UpdateByFilter(c2, -1)) { ThrowError(tab.ErrInfo); }
                }

                // xml collects each handled column, grouped by table. A new table starts a "T..:"
                // group, separated by ";" after the first, and further columns of the same table
                // are added with ",", e.g. T12:F7,F8;T15:F2. Only consecutive items of one table
                // are merged, items of other StdTypes are also listed when their row matched, and
                // the first group gets no leading ";" even if the caller passed non-empty xml.
                if (tbl != preTbl)
                {
                    if (preTbl != "") { xml =xml+";"; }
                    xml = xml+ tbl + ":";
                    preTbl = tbl;
                }
                else { xml = xml + ","; }
                xml = xml + c2;
            }
        }

        /// <summary>
        /// 干：根据rtId、rtfIds取字段的标准信息
        /// </summary>
        private List<AutoValueFld> GetFldStds(string rtId, string rtfIds, bool extended = false)
        {
            // Delegates to ESRtFieldRepo on localDba and passes the extended flag through
            // unchanged.
            ESRtFieldRepo rtfRepo = new ESRtFieldRepo();
            rtfRepo.Connect(localDba);
            return rtfRepo.GetAutoValueFlds(rtId, rtfIds, extended);
        }
        /// <summary>
        /// 干：取rtId中StdType=3的字段，保存到case_dd与case_dd_rf，再初始化各字典的值
        /// </summary>
        private void InitDictValues(string rtId, string kk, string rtfIds)
        {
            // Loads the dropdown-standard fields (stdDropdown) of rtId, limited to rtfIds unless
            // rtfIds is "*". When there are none, nothing is written.
            BOTable ht = null;
            ht = localDB.GetLocalTable("", true);
            ht.SetFilter("RtId", rtId, "=", null, false);
            if (rtfIds != "*")
            {
                ht.SetFilterIn("RtfId", rtfIds, false, ',');
            }
            ht.SetFilter("StdType", (int)CESEnum_StdType.stdDropdown, "=", null, false);
            if (!ht.GetList(false, "RtfId,BaseType,RttId,StdId,StdName,StdMia,SpecialBaseType,Locked", "", false, 0, false))
            {
                ThrowError(ht.ErrInfo);
            }
            if (ht.RecordNum == 0) { return; }
            // case_dd gets one row per distinct standard and special base type, and case_dd_rf
            // gets one row per field. Both buffers are cleared first so only this call's rows are
            // added.
            BOTable ddDivTab = localDB.GetLocalTable("case_dd");
            ddDivTab.ClearValues();
            BOTable rsDivTab = localDB.GetLocalTable("case_dd_rf");
            rsDivTab.ClearValues();
            List<string> stdIdAndBaseTypes = new List<string>();
            int tempBaseType = 0;
            string stdIdAndBaseType = "";
            int stdId = 0;
            int record_num = 0;
            for (int i = 0; i < ht.RecordNum; i++)
            {
                stdId = ht.GetFldValue<int>("StdId", i, false);
                tempBaseType = ht.GetFldValue<int>("SpecialBaseType", i, false);
                // The key is StdId and SpecialBaseType joined by "_": StdId 7 with SpecialBaseType
                // 31 gives "7_31". Two fields sharing a standard but differing in SpecialBaseType
                // get separate case_dd rows.
                stdIdAndBaseType = string.Format("{0}_{1}", stdId, tempBaseType);
                if (!stdIdAndBaseTypes.Contains(stdIdAndBaseType))
                {
                    stdIdAndBaseTypes.Add(stdIdAndBaseType);//编号_类型
                    // New case_dd rows go at index RecordNum, after the rows already set. canedit
                    // comes from StdMia and waiting is set to 1.
                    record_num = ddDivTab.RecordNum;
                    ddDivTab.SetFldValue("kk", kk, record_num, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    ddDivTab.SetFldValue("cboName", stdIdAndBaseType, record_num, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    ddDivTab.SetFldValue("colOnSheet", 0, record_num, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    ddDivTab.SetFldValue("ddType", 1, record_num, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    ddDivTab.SetFldValue("canedit", ht.GetFldValue<int>("StdMia", i, false), record_num, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    ddDivTab.SetFldValue("baseType", ht.GetFldValue<int>("BaseType", i, false), record_num, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    ddDivTab.SetFldValue("waiting", 1, record_num, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    ddDivTab.SetFldValue("SpecialBaseType", tempBaseType, record_num, false, (object)null, Enum_FldValueState.normal, true, false, true);
                }
                // Every field gets a case_dd_rf row at index i that points at its key through
                // cboName, so several fields can share one case_dd entry.
                rsDivTab.SetFldValue("kk", kk, i, false, (object)null, Enum_FldValueState.normal, true, false, true);
                rsDivTab.SetFldValue("cboName", stdIdAndBaseType, i, false, (object)null, Enum_FldValueState.normal, true, false, true);
                rsDivTab.SetFldValue("rtfId", ht.GetFldValue<int>("RtfId", i, false), i, false, (object)null, Enum_FldValueState.normal, true, false, true);
                rsDivTab.SetFldValue("rttId", ht.GetFldValue<int>("RttId", i, false), i, false, (object)null, Enum_FldValueState.normal, true, false, true);
                rsDivTab.SetFldValue("rn", 0, i, false, (object)null, Enum_FldValueState.normal, true, false, true);
                rsDivTab.SetFldValue("cn", 0, i, false, (object)null, Enum_FldValueState.normal, true, false, true);
                rsDivTab.SetFldValue("locked", ht.GetFldValue<int>("Locked", i, false), i, false, (object)null, Enum_FldValueState.normal, true, false, true);
            }
            // Rows are written in bulk by Add2DB after the loop, case_dd first and then
            // case_dd_rf.
            if (!ddDivTab.Add2DB(-1, "", true, -1, false, true))
            {
                ThrowError(ddDivTab.ErrInfo);
            }
            if (!rsDivTab.Add2DB(-1, "", true, -1, false, true))
            {
                ThrowError(rsDivTab.ErrInfo);
            }
            // The standards behind those fields are then read with their data-source settings:
            // BuiltInId, DsType and Expr.
            string stdIds = ht.LinkFldValue("StdId", "", ",");
            BOTable bt = localDB.GetLocalTable("", true);
            bt.SetFilterIn("StdId", stdIds, false, ',');
            if (!bt.GetList(false, "StdId,StdName,BuiltInId,DsType,Expr,DtId", "", false, 0, false))
            {
                ThrowError(bt.ErrInfo);
            }
            try
            {
                // For each standard row, the first key in stdIdAndBaseTypes with a matching StdId
                // supplies the special base type, and AddDictValues fills case_dd_v under that
                // key. Because of the break, there is one AddDictValues call per standard row, so
                // a second key with the same StdId is not filled here.
                for (int i = 0; i < bt.RecordNum; i++)
                {
                    stdId = bt.GetFldValue<int>("StdId", i, false);
                    for (int j = 0; j < stdIdAndBaseTypes.Count; j++)
                    {
                        int[] idbt = Pubfunc.ToIntArray(stdIdAndBaseTypes[j], '_');
                        if (idbt[0] == stdId)
                        {
                            tempBaseType = idbt[1];
                            AddDictValues(kk, stdId, bt.GetFldValue<int>("BuiltInId", i, false), bt.GetFldValue<int>("DsType", i, false), bt.GetFldValue<string>("Expr", i, false), tempBaseType);
                            break;
                        }
                    }
                }
            }
            catch (Exception msg)
            {
                // Any exception while filling values is passed to ThrowError with only its message
                // text.
                ThrowError(msg.Message);
            }
        }

        /// <summary>
        /// 干：按照builtInId、dsType取字典值，SpecialBaseType=31、32时按空格拆分取值，全部添加至case_dd_v
        /// </summary>
        private void AddDictValues(string kk, int stdid, int builtInId, int dsType, string expr, int specialBaseType)
        {
            // rs is disposed in the finally block on every path, including the early return when
            // there are no rows.
            IESRecordset rs = null;
            try
            {
                // Values come from one of three sources: a rule expression (BuiltInId 0 and DsType
                // 1), a fixed query for the built-in department, role or user list, or the
                // standard's ES_StdValSet rows in vNo order (BuiltInId 0 and DsType 0).
                if (builtInId == 0 && dsType == 1)
                {
                    /* 表达式型 */
                    cRuleAgent rule = new cRuleAgent();
                    rule.Connect(m_oConnState, "", m_sLocalDbKey);
                    // The expression is evaluated by cRuleAgent on the current connection state
                    // and local db key, and the resulting recordset is then run through SM4
                    // decryption as a whole.
                    rs = rule.ApplySimple(expr, 0, 1, "", "", "", "", null, true);
                    if (rule.ErrNumber != 0) { ThrowError(rule.ErrInfo); }
                    rs = DBHelper.DataDecryptSM4_rs(rs, "");
                }
                else
                {
                    string sql = "";
                    cESParams prams = new cESParams();
                    // A nonzero builtInId takes precedence over dsType.
                    if (builtInId != 0)
                    {
                        switch ((Enum_esSysStd)builtInId)
                        {
                            case Enum_esSysStd.esCboDept:
                                sql = "select deptName from es_dept order by path";
                                break;
                            case Enum_esSysStd.esCboRole:
                                sql = "select roleName from es_role where canassign=1";
                                break;
                            case Enum_esSysStd.esCboUser:
                                sql = "select userName from es_user";
                                break;
                        }
                    }
                    else if (dsType == 0)
                    {
                        // The standard id is bound as the single integer parameter of the query.
                        sql = "select value from ES_StdValSet where stdId=? order by vNo";
                        DBHelper.SetCol(ref prams, "stdId", stdid, ESDataTypes.ct_int, false, null, false, -1);
                    }
                    rs = m_oDba.ExecQuery(sql, prams, null);
                }
                // An empty result writes nothing to case_dd_v.
                if (rs.eof) return;

                int i = -1;
                BOTable table = localDB.GetLocalTable("case_dd_v");
                // The case_dd_v buffer is cleared so only this standard's values are added, and i
                // is the row index of each value.
                table.ClearValues();
                // cboName uses the same stdId_specialBaseType form as InitDictValues, so the
                // values attach to the matching case_dd row.
                string c2 = stdid + "_" + specialBaseType.ToString();
                string txt = "";
                while(!rs.eof)
                {
                    ++i;
                    table.SetFldValue("kk", kk, i, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    // Only the first column is read, and a null value becomes an empty string.
                    txt = rs.get_fields(0) == null ? "" : rs.get_fields(0).ToString();
                    // Special base types 31 and 32 split the text on spaces: 31 keeps the first
                    // token, and 32 keeps the second token, or the whole text when there is no
                    // space. For "100 5", 31 stores "100" and 32 stores "5"; other types and empty
                    // text store the text unchanged.
                    if (specialBaseType == 31 && !string.IsNullOrEmpty(txt))
                        table.SetFldValue("v", txt.Split(' ')[0], i, false, (object)null, Enum_FldValueState.normal, true, false, true);//最大值
                    else if (specialBaseType == 32 && !string.IsNullOrEmpty(txt))
                    {
                        if (txt.Split(' ').Length > 1) table.SetFldValue("v", txt.Split(' ')[1], i, false, (object)null, Enum_FldValueState.normal, true, false, true);//最小值
                        else table.SetFldValue("v", txt, i, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    }                           
                    else
                        table.SetFldValue("v", txt, i, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    table.SetFldValue("cboName", c2, i, false, (object)null, Enum_FldValueState.normal, true, false, true);
                    rs.MoveNext();
                }
                // The recordset is closed before the rows are written with Add2DB.
                rs.Close();
                if (!table.Add2DB(-1, "", true, -1, false, true))
                {
                    ThrowError(table.ErrInfo);                           
                }
            }
            finally
            {
                if (rs != null) { rs.Dispose(); }
            }
        }
        /*包装控件维护*/
        private void FillFormControls(string rtId, string kk)
        {
            // Loads the form-control-standard fields (stdFormControl) of rtId. When there are
            // none, nothing is written.
            BOTable bt = null;
            bt = localDB.GetLocalTable("", true);
            bt.SetFilter("RtId", rtId, "=", null, false);
            bt.SetFilter("StdType", (int)CESEnum_StdType.stdFormControl, "=", null, false);
            if (!bt.GetList(false, "RtfId,StdId", "", false, 0, false))
            {
                ThrowError(bt.ErrInfo);
            }
            if (bt.RecordNum == 0) { return; }
            // One case_formcontrol row per field, holding kk, rtfId and stdId, is added first. The
            // later steps only update these rows by stdId and kk.
            BOTable table = localDB.GetLocalTable("case_formcontrol");
            table.ClearValuesAndFilter();
            int stdId = 0;
            int record_num = 0;
            for (int i = 0; i < bt.RecordNum; i++)
            {
                stdId = bt.GetFldValue<int>("StdId", i, false);
                record_num = table.RecordNum;
                table.SetFldValue("kk", kk, record_num, false, (object)null, Enum_FldValueState.normal, true, false, true);
                table.SetFldValue("rtfId", bt.GetFldValue<int>("RtfId", i, false), record_num, false, (object)null, Enum_FldValueState.normal, true, false, true);
                table.SetFldValue("stdId", bt.GetFldValue<int>("stdId", i, false), record_num, false, (object)null, Enum_FldValueState.normal, true, false, true);
            }
            if (!table.Add2DB(-1, "", true, -1, false, true))
            {
                ThrowError(table.ErrInfo);
            }
            // The standards' data-source settings (t_dd) and control settings (t_fc) are read
            // next. If either is empty, the method ends with only the rows above written, and
            // their data and control columns are left unset.
            string stdIds = bt.LinkFldValue("StdId", "", ",");
            BOTable t_dd = localDB.GetLocalTable("", true);
            t_dd.SetFilterIn("StdId", stdIds, false, ',');
            if (!t_dd.GetList(false, "StdId,StdName,DsType,Expr,BuiltInId,DtId", "", false, 0, false))
            {
                ThrowError(t_dd.ErrInfo);
            }
            if (t_dd.RecordNum == 0) { return; }
            BOTable t_fc = localDB.GetLocalTable("", true);
            t_fc.SetFilterIn("StdId", stdIds, false, ',');
            if (!t_fc.GetList(false, "StdId,ControlType,MaxOfRow,SplitChar", "", false, 0, false))
            {
                ThrowError(t_fc.ErrInfo);
            }
            if (t_fc.RecordNum == 0) { return; }
            // sear_sp maps each StdId to the SplitChar of its first control row.
            Dictionary<int, string> sear_sp = new Dictionary<int, string>();
            for (int i = 0; i < t_fc.RecordNum; i++)
            {
                stdId = t_fc.GetFldValue<int>("StdId", i, false);
                if (!sear_sp.ContainsKey(stdId))
                {
                    sear_sp.Add(stdId, t_fc.GetFldValue<string>("SplitChar", i, false));
                }
            }
            try
            {
                int dsType = 0;
                string expr = "";
                string sql = "";
                string v = "";
                string sp = "";
                cESParams prams = new cESParams();
                IESRecordset rs = null;
                for (int i = 0; i < t_dd.RecordNum; i++)
                {
                    stdId = t_dd.GetFldValue<int>("StdId", i, false);
                    dsType = t_dd.GetFldValue<int>("DsType", i, false);
                    expr = t_dd.GetFldValue<string>("Expr", i, false);
                    // DsType 1 evaluates Expr through cRuleAgent, and DsType 0 reads ES_StdValSet
                    // for the stdId in vNo order. prams is recreated each time so parameters from
                    // an earlier standard do not carry over.
                    if (dsType == 1)
                    {
                        cRuleAgent rule = new cRuleAgent();
                        rule.Connect(m_oConnState, "", m_sLocalDbKey);
                        rs = rule.ApplySimple(expr, 0, 1, "", "", "", "", null, true);
                        if (rule.ErrNumber != 0) { ThrowError(rule.ErrInfo); }
                    }
                    else
                    {
                        prams = new cESParams();
                        if (dsType == 0)
                        {
                            sql = "select value from ES_StdValSet where stdId=? order by vNo";
                            DBHelper.SetCol(ref prams, "stdId", stdId, ESDataTypes.ct_int, false, null, false, -1);
                        }
                        rs = m_oDba.ExecQuery(sql, prams, null);
                    }
                    // A standard whose query yields no rows leaves its data column untouched.
                    if (rs != null && !rs.eof)
                    {
                        // Values are appended into v using the control's SplitChar as separator,
                        // or "," when it has none. For example, values A and B with SplitChar "|"
                        // give "A|B".
                        sp = sear_sp.ContainsKey(stdId) && !string.IsNullOrEmpty(sear_sp[stdId]) ? sear_sp[stdId] : ",";
                        v = "";
                        // The using block disposes rs once all rows have been read.
                        using (rs)
                        {
                            while (!rs.eof)
                            {
                                expr = rs.get_fields(0) == null ? "" : rs.get_fields(0).ToString();
                                // Only string values from an expression are decrypted, one value
                                // at a time, unlike AddDictValues, which decrypts the whole
                                // recordset.
                                if (dsType == 1 && rs.get_fieldType(0) == ESDataTypes.ct_String) /* 对于从表达式得到的数据值，需要解密 */
                                    expr = DBHelper.DataDecryptSM4(expr);
                                Pubfunc.f_appItemToList(expr, ref v, sp, false);
                                rs.MoveNext();
                            }
                        }
                        // The joined list is stored in the data column of every case_formcontrol
                        // row with this stdId and kk.
                        table.ClearValuesAndFilter();
                        table.SetFilter("stdId", stdId, "=", null, false);
                        table.SetFilter("kk", kk, "=", null, false);
                        table.SetFldValue("data", v, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
                        if (!table.UpdateByFilter("data", -1)) { ThrowError(table.ErrInfo); }
                    }
                }
            }
            catch (Exception msg)
            {
                ThrowError(msg.Message);
            }
            // Control type, items per row and split character from each t_fc row are copied to the
            // matching case_formcontrol rows. If several t_fc rows share one StdId, they update
            // the same rows and the last one wins.
            for (int i = 0; i < t_fc.RecordNum; i++)
            {
                stdId = t_fc.GetFldValue<int>("StdId", i, false);
                int controlType = t_fc.GetFldValue<int>("ControlType", i, false);
                int maxOfRow = t_fc.GetFldValue<int>("MaxOfRow", i, false);
                string splitChar = t_fc.GetFldValue<string>("SplitChar", i, false);
                table.ClearValuesAndFilter();
                table.SetFilter("stdId", stdId, "=", null, false);
                table.SetFilter("kk", kk, "=", null, false);
                table.SetFldValue("ct", controlType, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
                table.SetFldValue("maxOfRow", maxOfRow, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
                table.SetFldValue("splitChar", splitChar, 0, false, (object)null, Enum_FldValueState.normal, true, false, true);
                if (!table.UpdateByFilter("ct,maxOfRow,splitChar", -1))
                {
                    ThrowError(table.ErrInfo);
                }
            }
        }


        /// <summary>
        /// 取指定工作台表的工作台信息，保存到tabs
        /// </summary>
        /// <input name="tabs">返回工作台下辖表信息</input>
        /// <input name="userTmpAcl">返回用户在工作台上的功能权限</input>
        /// <input name="rtId">工作台id</input>
        /// <input name="userId">登录用户</input>
        /// <input name="userOption">界面配置信息</input>
        /// <input name="tId">流程节点</input>
        /// <input name="getTmpAuthAndHiddenFlds">是否取权限与隐藏字段</input>
        /// <input name="excludeHidden">是否排除隐藏表</input>
        public bool GetBenchTmpTable(ref ESRtTables tabs, ref cUserTmpAcl userTmpAcl, string rtId, int userId, CESType_UserOption userOption, int tId = 0, bool getTmpAuthAndHiddenFlds = true, bool excludeHidden = true)
        {
            try
            {
                // Errors are cleared first so that ErrInfo after a false return reflects only this
                // call.
                ClearErr();
                bool bLocalDBExisted = false;
                int iIneedState = 0;
                // CheckTmpVersion reports whether the template exists locally, plus a state value.
                // That value is passed to CacheTemplate only when the template exists.
                localDB.CheckTmpVersion(rtId, ref bLocalDBExisted, ref iIneedState, false);
                if (bLocalDBExisted)
                    localDB.CacheTemplate(rtId, iIneedState, bLocalDBExisted);
                ESRtTableRepo rtTableRepo = new ESRtTableRepo();
                rtTableRepo.Connect(localDba);
                // Only created tables of rtId are returned, and hidden tables are included only
                // when excludeHidden is false.
                CESType_FilterRtTable filter = new CESType_FilterRtTable();
                filter.CreatedOnly = true;
                filter.ExcludeHidden = excludeHidden;
                filter.RtId = rtId;
                tabs = rtTableRepo.GetAll(filter, true, false, true, false);
               
                foreach (ESRtTable rt in tabs)
                {
                    // Each table records the DBMS type of dba.
                    rt.DBMSType2 = dba.DBMSType;
                }
                // Permission and hidden-field data, then the template's AllowSysCol property, are
                // added only when getTmpAuthAndHiddenFlds is true. A false result from the auth
                // step is returned as is, with tabs already filled.
                if (getTmpAuthAndHiddenFlds)
                {
                    if (!GetBenchTmpTable_auth(ref tabs, ref userTmpAcl, rtId, userId, userOption, tId)) return false;
                    cTmpRepo tmpRepo = new cTmpRepo();
                    cTmp tmp = new cTmp();
                    tmp.RtId = rtId;
                    tmpRepo.GetProp_Local(m_sLocalDbKey, ref tmp);
                    tabs.AllowSysCol = tmp.Prop.AllowSysCol;
                }
                return true;
            }
            catch (Exception exp)
            {
                // Exceptions are recorded through SetErr with the method name, and the call
                // returns false.
                SetErr("Error in ESM.GetBenchTmpTable: " + exp.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// 干:取指定工作台上，用户userId的权限数据、功能权限及隐藏字段，节点tId上隐藏的字段一并加入
        /// </summary>
        public bool GetBenchTmpTable_auth(ref ESRtTables tabs, ref cUserTmpAcl userTmpAcl, string rtId, int userId, CESType_UserOption userOption, int tId = 0)
        {
            try
            {
                ClearErr();
                string roleIds = "", hiddenFlds = "", authData = "";
                cTmpRepo tmpRepo = new cTmpRepo();
                tmpRepo.Connect(m_oDba);
                // GetUserAuthData_ returns the permission data string and also fills roleIds and
                // userTmpAcl through ref.
                authData = tmpRepo.GetUserAuthData_(rtId, userId, tId, ref roleIds, ref userTmpAcl);
               
                // crx receives the role ids before any hidden fields are appended, and the b*
                // flags copy userTmpAcl.
                tabs.crx = roleIds;
                tabs.bPrint = userTmpAcl.print;
                tabs.bExport =  userTmpAcl.export ; 
                tabs.bExportList = userTmpAcl.exportList;
                tabs.bInitData = userTmpAcl.initData;
                tabs.bInitPic = userTmpAcl.initPic;
                tabs.bWfProc = userTmpAcl.wfProc;
                tabs.bBatchUpd = userTmpAcl.batchUpd;
                // For a nonzero tId, the fields hidden at that node are appended to the same
                // roleIds list, which then becomes cry and each table's HiddenFlds.
                if (tId != 0)
                {
                    hiddenFlds = GetHiddenFldIds(tId, false, "", "");
                    if (!string.IsNullOrEmpty(hiddenFlds))
                    {
                        Pubfunc.f_appItemToList(hiddenFlds, ref roleIds, ",", false);
                    }
                }
                tabs.cry = roleIds;
                // Hidden fields from the user's interface option are computed once and, like
                // authData, assigned to every table. The same call also sets each matched table's
                // field order.
                string hiddenFldsByUserDefault = GetUserOptionHiddenFlds(userOption, tabs);
                foreach (ESRtTable rt in tabs)
                {
                    rt.AuthData = authData;//应该是权限数据
                    rt.HiddenFlds = roleIds;
                    rt.HiddenFldsOnWorkbench = hiddenFldsByUserDefault;
                }
                return true;
            }
            catch (Exception exp)
            {
                SetErr("Error in ESM.GetTmpTable_auth: " + exp.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// 取指定工作台表的Word工作台信息及用户权限数据，保存到tabs
        /// </summary>
        public bool GetBenchTmpTable_Word(ref ESRtTables tabs, string rtId, int userId)
        {
            try
            {
                ClearErr();
                bool bLocalDBExisted = false;
                // Unlike GetBenchTmpTable, the template is prepared with PrepareTemplate, and a
                // false result ends the call without setting an error here.
                if (!localDB.PrepareTemplate(rtId, ref bLocalDBExisted)) { return false; }
                ESRtTableRepo rtTableRepo = new ESRtTableRepo();
                rtTableRepo.Connect(localDba);
                CESType_FilterRtTable filter = new CESType_FilterRtTable();
                filter.CreatedOnly = true;
                filter.ExcludeHidden = true;
                filter.RtId = rtId;
                // Hidden tables are always excluded, and the permission string from ESTmpWordRepo
                // is the same for every table.
                tabs = rtTableRepo.GetAll(filter, true, false, false, false);
                string authData = "";
                ESTmpWordRepo wordRepo = new ESTmpWordRepo();
                wordRepo.Connect(m_oDba);
                authData = wordRepo.getAuths(rtId, userId);
                foreach (ESRtTable rt in tabs)
                {
                    rt.AuthData = authData;
                }
                return true;
            }
            catch (Exception exp)
            {
                SetErr("Error in ESM.GetBenchTmpTable_Word: " + exp.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// 干：解析界面配置信息(userOption)中各表的hidden、fldsord，返回合并后的隐藏字段，并设置各表在工作台上的字段顺序
        /// </summary>
        private string GetUserOptionHiddenFlds(CESType_UserOption userOption, ESRtTables tabs)
        {
            // A null option or an empty DataOption gives an empty result and leaves every table's
            // field order unchanged.
            if (userOption == null || string.IsNullOrEmpty(userOption.DataOption)) return "";
            System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
            // DataOption is parsed as XML. Malformed XML makes LoadXml throw, and
            // GetBenchTmpTable_auth's catch turns that into a false result.
            xmlDoc.LoadXml(userOption.DataOption);
            System.Xml.XmlNode root = xmlDoc.SelectSingleNode(@"root");
            if (root == null || root.ChildNodes.Count == 0) return "";
            System.Xml.XmlNode nodeT; string sFldsHidden="" , sFldOrder=""; 
            string hiddenFldsByUserDefault = "";
            for (int i = 0; i < tabs.Count; i++)
            {
                // Each table is matched to a child of root named rtt whose id attribute equals the
                // table's Id, e.g. <rtt id="12" hidden="3,4" fldsord="4,3"/>.
                nodeT = root.SelectSingleNode(string.Format(@"rtt[@id='{0}']", tabs[i].Id));

                if (nodeT != null)
                {
                    sFldsHidden = ((System.Xml.XmlElement)nodeT).GetAttribute("hidden");
                    if (!string.IsNullOrEmpty(sFldsHidden))
                    {
                        // The hidden lists of all matched tables are merged into one
                        // comma-separated set.
                        Pubfunc.f_mergeSet(sFldsHidden, ref hiddenFldsByUserDefault, ',');
                    }
                    // A missing fldsord attribute yields an empty string, which still overwrites
                    // FldsOrdOnWorkbench. Tables without an rtt node keep their previous order.
                    sFldOrder = ((System.Xml.XmlElement)nodeT).GetAttribute("fldsord");
                    tabs[i].FldsOrdOnWorkbench = sFldOrder;
                }
            }
            return hiddenFldsByUserDefault;
        }

        /// <summary>
        /// 检查记录（wiId为空时）或工作项的签出状态，checkBycurrentUser返回是否由当前用户签出
        /// </summary>
        public bool CheckoutState(string rcId, string wiId, string sesId, ref bool checkBycurrentUser)
        {
            try
            {
                ClearErr();
                // An empty wiId checks record rcId; otherwise work item wiId is checked. Either
                // way the answer for session sesId comes back in checkBycurrentUser, and the
                // return value only signals that no exception occurred.
                if (string.IsNullOrEmpty(wiId))
                {
                    cRepCaseRepo caseRepo = new cRepCaseRepo();
                    caseRepo.Connect(m_oDba);
                    caseRepo.IsCheckedOutBy(rcId, sesId, ref checkBycurrentUser);
                }
                else
                {
                    cWorkItemRepo WIRepo = new cWorkItemRepo();
                    WIRepo.Connect(m_oDba);
                    WIRepo.getWiReadOnlyOrCheckedOut(wiId, sesId, ref checkBycurrentUser);
                }
                return true;
            }
            catch (Exception exp)
            {
                SetErr("Error in cESM.CheckoutState: " + exp.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// 取能转入到工作流某节点wftId，关联的字段id集合rtfIds
        /// </summary>
        public bool GetFldIdNextWftActor(int wftId, ref string rtfIds)
        {
            // Delegates to cWorkflowRepo on localDba and returns its result. Unlike the other
            // public methods, there is no exception handler here.
            cWorkflowRepo wftrepo = new cWorkflowRepo();
            wftrepo.Connect(localDba);

            return wftrepo.GetActorFldIds(wftId, ref rtfIds);
        }

        /// <summary>
        /// 干：当保存到数据库时，如果某些字段的值还为空值时，先按自增标准取值填入
        /// </summary>
        /// <input name="kk">dd table kk</input>
        /// <input name="rtId">工作台ID</input>
        /// <input name="tId">tid</input>
        /// <input name="rcId">rcid</input>
        /// <input name="wiId">wiid</input>
        /// <input name="fldsWithNewId">返回填入了新值的字段，T表id:F字段id</input>
        /// <input name="fldsByBindChg">指定要处理的表与字段（表名:字段,字段;表名:字段）。为空时按rtId取需自增的字段</input>
        /// <input name="userId">userId</input>
        public bool CreAutoIdBeforeSave(string kk, string rtId, int tId, string rcId, string wiId, ref string fldsWithNewId, string fldsByBindChg = "", int userId = 0)
        {
            // The ids collected in autoIds are discarded, and only fldsWithNewId is handed back.
            string autoIds = "";
            return FillAutoIds(kk, rtId, tId, rcId, wiId, ref fldsWithNewId, ref autoIds, fldsByBindChg, userId);
        }

        /// <summary>
        /// 干:根据当前值是否为空及autoTypeRule，进行取值后填入
        /// </summary>
        private bool FillAutoIds(string kk, string rtId, int tId, string rcId, string wiId, ref string fldsWithNewId, ref string autoIds, string fldsByBindChg = "", int userId = 0)
        {
            try
            {
                ClearErr();
                // bFilterIsned is true when the caller named the fields, and its negation is
                // passed to AssignAutoIds.
                bool bFilterIsned = !string.IsNullOrEmpty(fldsByBindChg);
                string tbname_fldname = "";
                if (string.IsNullOrEmpty(fldsByBindChg))
                {//未指定字段时，按rtId、tId取需自增的字段，已取过则直接使用
                    // Without a field list, lockAndHiddenInf is rebuilt only when rtId or tId
                    // differs from the cached pair. Its FldsHasAutoIdBefSave list is then used.
                    if (lockAndHiddenInf.RtId != rtId || lockAndHiddenInf.TId != tId)//没有获取过
                    {
                        SetLockAndHiddenInf(rtId, tId);
                    }
                    tbname_fldname = lockAndHiddenInf.FldsHasAutoIdBefSave;
                }
                else
                {
                    tbname_fldname = fldsByBindChg;
                }

                //格式：t:f1,f2;t2:f3,f4
                if (string.IsNullOrEmpty(tbname_fldname)) { return true; }//没有需要自增的字段，直接返回
                // Table and field definitions for rtId are fetched once and shared by all segments
                // below.
                ESRtTables ESRts = GetRtTables(rtId);

                string[] arr1 = tbname_fldname.Split(';');
                string tbName = "", flds = "";
                string[] arr2 = null;
                ESRtTable rt = null;
                ESRtField fld = null;
                string firstTbName = "";
                for (int j = 0; j < arr1.Length; j++)
                {
                    // Each ";" segment is split at ":" into a table name and a comma list of field
                    // names, which are looked up by name. Segments with no ":" or an empty part
                    // are skipped.
                    if (Pubfunc.SplitStr(arr1[j], ":", ref tbName, ref flds) && !string.IsNullOrEmpty(tbName)
                        && !string.IsNullOrEmpty(flds))
                    {
                        rt = ESRts.Item(tbName);
                        if (rt.Created == true) //由于发布更新脚本中包括了一些不存在的字段,会影响流程制作的整个界面，所以忽略
                        {
                            arr2 = flds.Split(',');
                            for (int k = 0; k < arr2.Length; k++)
                            {
                                fld = rt.Fields.Item(arr2[k]);
                                // Virtual fields are skipped. Each other field goes through
                                // AssignAutoIds and is then recorded in fldsWithNewId.
                                if (!fld.IsVirtual)
                                {
                                    AssignAutoIds(kk, rtId, rcId, wiId, rt, fld, ESRts, ref autoIds, !bFilterIsned, userId, null);

                                    if (rt.Name == firstTbName)
                                        Pubfunc.f_appItemToList(string.Format("F{0}", fld.Id), ref fldsWithNewId, ",", false);
                                    else
                                        Pubfunc.f_appItemToList(string.Format("T{0}:F{1}", rt.Id, fld.Id), ref fldsWithNewId, ";", false);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                // Any exception is reported under the CreAutoIdBeforeSave name and yields false.
                // Fields handled before the exception stay in fldsWithNewId.
                SetErr("Error in ESM.CreAutoIdBeforeSave: " + exp.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            return true;
        }
}
