/*
 * Imports spreadsheet data sets into report tables and cases, and saves physical tables,
 * re-mapping rules when table or field names change. It also checks menu and content permissions
 * against per-user ACL views, opens and closes a local database, guards against conflicting opens
 * of a case, gathers fingerprint templates, regenerates barcodes and hashes signed field values.
 * Import runs inside one transaction: each ExcelServerRcId found in the data is replaced by a
 * newly allocated id, rows are buffered per table in BOTable objects, then case records and
 * optional location rows are written before commit. Signature hashing and barcode generation read
 * the local database through localDba, with SQL built from numeric table and field ids. Most
 * public methods clear the error state first and report failure as a false result with SetErr
 * rather than by throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using CLDBCommon;
using System.Xml.XPath;
using System.Security.Cryptography;

    public partial class cESM : BaseDBOperator
    {
        #region 外部应用接口（只提供数据入数据库的功能）
        /// <summary>
        /// Imports each sheet of ds whose name matches a created table in rtts, stamping every row
        /// with rtId. It then creates one case per distinct ExcelServerRcId and, when dt_lo has
        /// rows, inserts location rows. Every write shares one transaction, so any ThrowError or
        /// other exception lands in the catch, rolls back and yields false with the message stored.
        /// </summary>
        public bool ImportData15(ESRtTables rtts, DataSet ds, string rtId, DataTable dt_lo)
        {
            bool transPending = false;
            ClearErr();
            try
            {
                // Every table in ds is read through the ExcelServerRcId column, including sheets
                // skipped later, so a table without that column makes the DataRow indexer throw
                // and the import fails.
                List<string> rcIds = new List<string>();
                foreach (DataTable dt in ds.Tables)
                {
                    foreach (DataRow dr in dt.Rows)
                    {
                        rcIds.Add(dr["ExcelServerRcId"].ToString());
                    }
                }
                // Distinct keeps first-seen order, so ss[k] pairs with ids[k]. For example, rows
                // carrying a, b, a give ss = {a, b} and exactly two allocated ids.
                string[] ss = rcIds.Distinct<string>().ToArray();
                int rcCount = ss.Length;
                // Allocates rcCount new case ids in one call and returns them as a comma-separated
                // string. The mapping loop relies on the split giving at least rcCount entries in
                // the same order.
                string idRange = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdRcId, rcCount);
                string[] ids = idRange.Split(',');
                Dictionary<string, string> excelId2RealId = new Dictionary<string, string>();
                for (int k = 0; k < rcCount; k++)
                {
                    excelId2RealId.Add(ss[k].ToString(), ids[k]);
                }

                BOTable x = null;
                // One BOTable per created table, each joined to this object's transaction so that
                // its Add2DB writes commit or roll back together with the case rows.
                Dictionary<string, BOTable> rttName2BO = new Dictionary<string, BOTable>();
                foreach (ESRtTable table in rtts)
                {
                    if (table.Created)
                    {
                        x = table.GetExcuBOTable(dba.DBMSType);
                        x.JoinTrans(this);
                        rttName2BO.Add(table.Name, x);
                    }
                }

                string tn = "";
                ESRtTable rtt = null;
                string fe = "";  // excel field name
                ESRtField rtf = null;
                object fv = null;
                int rn = -1;
                bool isNull = false;
                bool hasData = false;

                // transPending is passed by reference to every transaction call, so CommitTrans,
                // RollbackTrans and the finally block all see whether the transaction is still
                // open.
                BeginTrans(ref transPending);
                for (int i = 0; i < ds.Tables.Count; i++)  // sheetIndex
                {
                    tn = ds.Tables[i].TableName;
                    // A sheet is skipped silently when it has no matching table, or when its table
                    // is not created, has no fields, or the sheet has no rows. Only a sheet that
                    // passes these checks sets hasData.
                    if (!rtts.ContainsKey(tn)) continue;
                    rtt = rtts.Item(tn);
                    if (!rtt.Created || rtt.Fields.Count == 0 || ds.Tables[i].Rows.Count == 0) continue;
                    hasData = true;
                    x = rttName2BO[tn];
                    // rn is the row slot inside this table's BOTable buffer. It restarts at 0 for
                    // each sheet because each table has its own buffer, and it always equals j.
                    rn = -1;
                    for (int j = 0; j < ds.Tables[i].Rows.Count; j++)  // rowIndex
                    {
                        rn++;

                        x.SetFldValue("ExcelServerRtId", rtId, rn);
                        for (int c = 0; c < ds.Tables[i].Columns.Count; c++)  // columnIndex
                        {
                            fe = ds.Tables[i].Columns[c].ColumnName;
                            fv = ds.Tables[i].Rows[j][c];
                            // DBNull becomes plain null so that isNull, computed later for mapped
                            // columns, can mark the value with the DbNull state.
                            if (fv is System.DBNull)
                            {
                                fv = null;
                            }
                            isNull = false;
                            // The id from the spreadsheet is swapped for its allocated id. Because
                            // the dictionary was built from every row, the lookup error below only
                            // fires for a value the dictionary lacks.
                            if (fe == "ExcelServerRcId")
                            {
                                string oldHelpKey = fv.ToString();
                                if (!excelId2RealId.ContainsKey(oldHelpKey))
                                {
                                    ThrowError(string.Format("{0} is not found.", oldHelpKey));
                                }
                                string realId = excelId2RealId[oldHelpKey];
                                fv = realId;
                            }
                            else if (c < ds.Tables[i].Columns.Count - 2)
                            {
                                if (!rtt.Fields.ContainsKey(fe))
                                {
                                    ThrowError(string.Format("Field '{0}' is not defined in table '{1}'", fe, rtt.Name));
                                }
                                rtf = rtt.Fields.Item(fe);
                                // An identity field cannot receive imported values, so error 53110
                                // is raised with the table and field names.
                                if (rtf.IsIdentity) ThrowError(53110, rtt.Name, fe);
                                // For date fields, a numeric string is first parsed to a double. A
                                // double is then read as an OLE Automation serial, counted in days
                                // from the 1899-12-30 base.
                                if (rtf.DBField.BaseType == CESEnum_BaseType.esBaseTypeDate)
                                {
                                    double dt = 0;
                                    if (fv is string && double.TryParse(fv.ToString(), out dt))
                                    {
                                        fv = dt;
                                    }
                                    if (fv is double)
                                    {
                                        // A negative serial is converted by adding seconds to the
                                        // base and kept as text: -1.5 becomes -129600 seconds, a
                                        // day and a half before the base. A non-negative serial
                                        // goes through FromOADate, so 1.5 gives a DateTime a day
                                        // and a half after the base.
                                        if ((double)fv < 0)
                                        {
                                            fv = (new DateTime(1899, 12, 30, 0, 0, 0)).AddSeconds((double)fv * 24 * 3600).ToString();
                                        }
                                        else
                                        {
                                            fv = DateTime.FromOADate((double)fv);
                                        }
                                    }
                                }
                                // The value is stored under the field's physical RealName rather
                                // than the spreadsheet column name.
                                fe = rtf.RealName;
                                isNull = fv == null;
                            }
                            x.SetFldValue(fe, fv, rn, false, null, isNull ? Enum_FldValueState.DbNull : Enum_FldValueState.normal, true);
                        }
                    }

                    // add data to database
                    if (!x.Add2DB(-1, "", true, -1, false, true))
                    {
                        // Each sheet's buffered rows are written in a single Add2DB call after its
                        // last row, and a failure carries the table's ErrInfo into the catch.
                        ThrowError(x.ErrInfo);
                    }
                }
                // When no sheet contributed rows, the method returns true before creating any case
                // or location row and without calling CommitTrans.
                if (!hasData) return true;

                // add cases to database
                ESUserRepo userRepo = new ESUserRepo();
                userRepo.Connect(m_oDba);
                // The filler recorded on each new case is built from the logged-in user's
                // department and identity.
                ESUser user = userRepo.GetOne(m_oConnState.loginInfo.userId);
                CESType_Operator operId = new CESType_Operator();
                operId.DeptId = user.DeptId;
                operId.DeptName = user.DeptName;
                operId.UserId = user.Id;
                operId.UserLogin = user.Login;
                operId.UserName = user.Name;
                cRepCaseRepo rcR = new cRepCaseRepo();
                // The case repository joins the same transaction, so the cases roll back together
                // with the table rows if a later step fails.
                rcR.JoinTrans(this);
                cRepCase rc = null;
                // One case is added per allocated id. Ids taken from sheets that were skipped
                // above get cases too.
                foreach (string rcId_ in excelId2RealId.Values)
                {
                    rc = new cRepCase();
                    rc.Id = rcId_;
                    rc.RtId = rtId;
                    rc.Filler = operId;
                    rc.State = 1;

                    if (!rcR.AddCase(ref rc))
                    {
                        ThrowError(rcR.ErrInfo);
                    }
                }

                // 如果给定了定位器，那么就给rc和rcp做定位器绑定
                if (dt_lo != null && dt_lo.Rows.Count > 0)
                {
                    cESParams x1 = null;
                    for (int i1 = 0; i1 < dt_lo.Rows.Count; i1++)
                    {
                        // Each dt_lo row becomes one parameter set inserted into ES_Location.
                        // Columns are copied as character values, except that RtfName and
                        // ExcelServerRcId are translated first.
                        x1 = new cESParams();
                        for (int j = 0; j < dt_lo.Columns.Count; j++)
                        {
                            fe = dt_lo.Columns[j].ColumnName;
                            fv = dt_lo.Rows[i1][j];
                            // 将外部定义的相对系统定义的修改为系统的
                            if (fe == "RtfName")
                            {
                                // RtfName is read as "table.field". The parts before and after the
                                // first dot locate the field, whose Id is then stored under column
                                // RtfId. A value with no dot makes the [1] index throw.
                                string rttName = fv.ToString().Split('.')[0];
                                string fdName = fv.ToString().Split('.')[1];
                                rtf = rtts.FindFld(rttName, fdName);

                                if (rtf == null)
                                {
                                    ThrowError(string.Format("{0} is not found.", fe));
                                }
                                fv = rtf.Id;
                                fe = "RtfId";
                            }
                            else if (fe == "ExcelServerRcId")
                            {
                                // The case id is translated with the same map used for the table
                                // rows, so location rows point at the newly created cases.
                                string excelServerRId = fv.ToString();
                                if (!excelId2RealId.ContainsKey(excelServerRId))
                                {
                                    ThrowError(string.Format("{0} is not found.", excelServerRId));
                                }
                                string realServerRId = excelId2RealId[excelServerRId];
                                fv = realServerRId;
                            }

                            // The column index is passed so that each row of the location table
                            // fills its own parameter set, which is inserted once the row is done.
                            DBHelper.SetColObject(ref x1, fe, fv, ESDataTypes.ESChar, false, null, false, j);
                        }
                        dba.InsertTable("ES_Location", x1);
                    }
                }

                // Commit happens only after all sheets, cases and location rows succeed, and its
                // outcome is the method's result.
                bool ok = CommitTrans(ref transPending);
                return ok;
            }
            catch (Exception ex)
            {
                SetErr("Error in cESM.ImportData15: " + ex.Message, CESEnum_ErrType.Customed);
                // Rollback is called after the error is recorded, so ErrInfo keeps the prefixed
                // message even if the rollback itself runs into trouble.
                RollbackTrans(ref transPending);
                return false;
            }
            finally
            {
                // Runs on every exit path, including the early return when no sheet had data, with
                // the final transPending state.
                EndTrans(transPending);
            }
        }

        #endregion

        #region 数据库物理表创建、修改的业务接口
        /// <summary>
        /// 带字段注册的创建、修改物理表
        /// </summary>
        /// <param name="tables"></param>
        /// <returns></returns>
        public bool SaveRegFldsTablesInBatch(ref ESDBTables tables)
        {
            // Saves the tables in collection order, each with its Name_0 as the name before
            // editing. The loop stops at the first failure and returns false, and this loop does
            // not undo tables that were already saved.
            ESDBTable dt = null;
            string oldName = null;
            for (int i = 0; i < tables.Count; i++)
            {
                dt = tables.Item(i);
                oldName = dt.Name_0;
                if (!saveRegFldsTable(ref dt, oldName))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// An Id of 0 marks a new table, for which no rename detection is done. For an existing
        /// table, a changed table name or any field whose old name is non-empty and differs from
        /// its new name triggers RedefineRules after the save.
        /// </summary>
        public bool saveRegFldsTable(ref ESDBTable dt, string oldName)
        {
            bool bNew = dt.Id == 0;
            bool modifyField = false;
            ClearErr();

            string strModifiedFlds = "";
            if (!bNew)
            {
                // Renaming the table alone is enough to redefine rules, even when no field
                // changed.
                modifyField = dt.Name != oldName;  // dt.Name为新表名

                foreach (ESDBField field in dt.Fields)
                {
                    // 如果修改前字段名为空，那么就是新建
                    // 如果修改前字段名不为空，那么就是修改了字段
                    // 如果修改前后的字段名已经相同，那么就不用操作
                    if (field.Name != field.Name_0)
                    {
                        // An empty Name_0 means the field is new, so it is not treated as a
                        // rename. Renames build a list such as "A:B,C:D", as old:new pairs joined
                        // by commas.
                        if (!string.IsNullOrEmpty(field.Name_0))
                        {
                            Pubfunc.f_appItemToList(string.Format("{0}:{1}", field.Name_0, field.Name), ref strModifiedFlds, ",");
                            modifyField = true;
                        }
                    }
                }
            }

            ESDBTableRepo saveObj = new ESDBTableRepo();
            saveObj.JoinTrans(this);

            bool transPending = false;
            try
            {
                // The save and the rule redefinition share one transaction, so a failed save
                // leaves the rules untouched.
                BeginTrans(ref transPending);
                if (!saveObj.Save(ref dt))
                    ThrowError(saveObj.ErrInfo);

                if (modifyField) RedefineRules(dt.Name, oldName, strModifiedFlds, 0, "", 0, "");

                return CommitTrans(ref transPending);
            }
            catch (Exception ex)
            {
                SetErr("Error in cESM.SaveRegFldsTable: " + ex.Message, CESEnum_ErrType.Customed);
                RollbackTrans(ref transPending);
                return false;
            }
        }

        /// <summary>
        /// 检查对象若使用case的合法性。比如如果是低级用户，需检查该对象是否有以case类型开放。
        /// </summary>
        /// <returns></returns>
        public bool CheckObjAuth(int bannerId, int itemId, ref CESEnum_objType objType, ref string itmType, ref string id)
        {
            ClearErr();

            cESParams cpg = new cESParams();
            string sql = "";
            int builtInId = 0;
            IESRecordset irs = null;
            // 如果bannerId传0，则表示只检查是否有特定功能菜单的权限
            try
            {
                // With bannerId 0, builtInId stays 0, so the banner check is skipped and the item
                // check below still runs. Otherwise the banner must appear in the user's ACL view,
                // or false is returned.
                if (bannerId != 0)
                {
                    sql = "select BannerId,BuiltInId from ES_Banner, ES_v_BOAclUser where ObjId=? and UserId=? and ObjId=BannerId";
                    // The parameters fill the ? placeholders by position, so the SetCol order must
                    // match the order of ? in the SQL, whatever names are passed.
                    DBHelper.SetCol(ref cpg, "objId", bannerId);
                    DBHelper.SetCol(ref cpg, "userId", m_oConnState.loginInfo.userId);
                    irs = m_oDba.ExecQuery(sql, cpg);
                    if (irs.eof) return false;
                    builtInId = irs.get_fieldsInt("BuiltInId");
                }
                // 只有BuiltInId为0或4的banner才检查item
                if (builtInId != 0 && builtInId != 4)
                {
                    // Returns true without checking the item, leaving objType, itmType and id
                    // unchanged.
                    return true;
                }
                // With itemId 0, true is returned and the out parameters keep their incoming
                // values.
                if (itemId != 0)
                {
                    cpg.Clear();
                    sql = "select objType,itmType,Id from ES_v_UserMenu a where a.objId=? and a.userId=?";
                    DBHelper.SetCol(ref cpg, "objId", itemId);
                    DBHelper.SetCol(ref cpg, "UserId", m_oConnState.loginInfo.userId);
                    if (bannerId != 0)
                    {
                        // When a banner is given, the item must also belong to that banner and the
                        // banner must be visible to the same user. The extra parameter is appended
                        // last to match its placeholder.
                        sql += " and exists(select 1 from ES_v_BOAclUser b,ES_v_BannerItem c \r\n              where c.bannerId=?\r\n              and b.userId=a.userId\r\n              and b.objId=c.bannerId\r\n              and c.objId=a.objId)";
                        DBHelper.SetCol(ref cpg, "bannerId", bannerId);
                    }
                    irs = m_oDba.ExecQuery(sql, cpg);
                    if (irs.eof) return false;

                    // Only the first matching menu row fills the out parameters.
                    objType = (CESEnum_objType)irs.get_fieldsInt("objType");
                    itmType = irs.get_fieldsText("itmType");
                    id = irs.get_fields("Id").ToString();
                }
                return true;
            }
            catch (Exception ex)
            {
                SetErr("Error in cESM.CheckObjAuth: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                if (irs != null) irs.Dispose();
            }
        }

        /// <summary>
        /// 检查用户对对象是否具有指定级别的权限
        /// </summary>
        /// <returns></returns>
        public bool CheckContentAuth(int objId, int userId, int r)
        {
            // Returns true when any ACL row for the object and user has a level r at or above the
            // requested level. A query error also yields false, so callers tell the two apart
            // through the error info.
            ClearErr();

            cESParams cpg = new cESParams();
            string sql = "";
            IESRecordset irs = null;
            try
            {
                sql = "select objId from ES_v_BOAclUser where objId=? and userId=? and r>=?";
                DBHelper.SetCol(ref cpg, "objId", objId);
                DBHelper.SetCol(ref cpg, "userId", userId);
                DBHelper.SetCol(ref cpg, "r", r);
                irs = m_oDba.ExecQuery(sql, cpg);
                if (irs.eof) return false;
                return true;
            }
            catch (Exception ex)
            {
                SetErr("Error in cESM.CheckContentAuth: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                if (irs != null) irs.Dispose();
            }
        }
        #endregion

        #region 获取数据

        public bool OpenLocalDB()
        {
            ClearErr();
            try
            {
                // Opens the local database with the current connection state and the stored local
                // key. Any exception becomes a false result.
                localDB.OpenLocalDB(m_oConnState, m_sLocalDbKey);
                return true;
            }
            catch (Exception ex)
            {
                SetErr("Error in cESM.OpenLocalDB: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }

        /// <summary>
        /// Reads maxId from the ES_SysId row whose idName is 18. With no such row initialisation is
        /// allowed. Otherwise it is allowed only when maxId is below 0 or above 2, so 1 gives false
        /// and 3 gives true. A failed read throws to the caller, as nothing here catches it.
        /// </summary>
        bool AllowLocalDbInit()
        {
            bool allow = true;
            BOTable x = new BOTable();
            x.Connect(m_oDba);
            x.SetTableName("ES_SysId", "", "", "", "ESSystem");
            x.AddField("idName", ESDataTypes.ESInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            x.AddField("maxId", ESDataTypes.ESInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
            x.SetFilter("idName", 18);
            if (!x.GetOne("maxId"))
            {
                ThrowError(x.ErrInfo);
            }
            if (x.RecordNum > 0)
            {
                int maxId = x.GetFldValue<int>("maxId");
                allow = maxId < 0 || maxId > 2;
            }
            return allow;
        }

        public void CloseLocalDB()
        {
            // Setting localDB to null makes repeated calls, and any later DumpDB, do nothing.
            if (localDB == null) return;
            localDB.CloseLocalDB();
            localDB = null;
        }
        public void DumpDB(ref string dbFileName)
        {
            if (localDB == null) return;
            // The copy goes to LocalDB.db in the application's base directory. dbFileName is left
            // unchanged when no local database is open.
            string strFile = AppDomain.CurrentDomain.BaseDirectory + @"LocalDB.db";
            localDB.CopyDBToFile(strFile);
            dbFileName = strFile;
        }
        #endregion        

        #region 打开标记
        /// <summary>
        /// 并发保护
        /// </summary>
        /// <returns></returns>
        public bool MarkOpen(string rcId, string wiId, bool readOnly, ref bool ifReadOnly)
        {
            // An editable open first reads EnableShareDoc from the refreshed template. A work
            // item, if given, is validated and may set ifReadOnly. The case's lock state then
            // decides whether another user blocks the open. A read-only request only runs the work
            // item check and CheckState.
            ClearErr();            
            try
            {
                bool enableShareDoc = false;
                if (!readOnly)
                {
                    cTmp c = GetTmpFromLocalWithRefreshTmp(rcId);
                    enableShareDoc = c.Prop.EnableShareDoc;
                }

                if (!string.IsNullOrEmpty(wiId))
                {
                    cWorkItemRepo wiR = new cWorkItemRepo();
                    wiR.Connect(m_oConnState);
                    // validWiOpen receives readOnly and the share flag and may set ifReadOnly,
                    // which the lock check below takes into account.
                    if (!wiR.validWiOpen(wiId, curOperator.UserId, readOnly, enableShareDoc, ref ifReadOnly))
                    {
                        ThrowError(wiR.ErrInfo);
                    }
                }
                bool thisMayBeLocked = false;
                string userName = "";
                bool offLine = false;
                string userLogin = "";
                string lastModTime = "";
                bool locked = false;
                string userId = "";
                int state = 0;
                cRepCaseRepo rcR = new cRepCaseRepo();
                rcR.Connect(m_oConnState);
                rcR.CheckState(rcId, ref userLogin, ref lastModTime, ref thisMayBeLocked, ref userName, ref userId, ref offLine, ref locked, ref state);
                if (!readOnly)
                {
                    // An editable open with no work item requires CheckState to report offLine,
                    // otherwise error 53109 is thrown.
                    if (!offLine && string.IsNullOrEmpty(wiId)) ThrowError(53109);
                    // 对于静态版，如果是线下打开，那么就不能判断是否锁定了
                    // 对于动态版，如果是新建状态打开，那么就不能判断是否锁定了
                    if (!enableShareDoc || (enableShareDoc && state == 1))
                    {
                        if (thisMayBeLocked && !ifReadOnly && !locked)
                        {
                            // This path returns false directly with message 53108 naming the other
                            // user, bypassing the catch, so the message carries no method prefix.
                            SetErr(ResourceExternal.ErrMsg(53108, userName), 53108, CESEnum_ErrType.Customed);
                            return false;
                        }
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                SetErr("Error in cESM.MarkOpen: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }
        #endregion

        #region 指纹

        public bool GetFpTmp(ESRtField f, bool newCase, string wiId, string v, ref string userIds, ref string userTmps)
        {
            ClearErr();
            try
            {
                ESUserRepo o = new ESUserRepo();
                o.Connect(m_oConnState);
                // Delegates to the user repository, passing the field's match scope, return type
                // and meaning together with the case context. On failure the repository's error is
                // copied here.
                if (!o.getLoginUserList(f.ScopeOfFpMatch, f.RtnTypeOnFpMatched, f.FldMeanForFpMatch, newCase, wiId, v, ref userIds, ref userTmps))
                {
                    SetErr(o.ErrInfo);
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                SetErr("Error in cESM.GetFpTmp: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }

        // 从表格去指纹模板，默认控件的多值是用,分隔开的，所以在组装比对模板的时候需要用","来分隔
        public bool GetFpTmpFromCase(ESRtField f, ref string showContents, ref string fpTemplates)
        {
            // The method returns false before the error state is cleared when templates do not
            // come from a case field (FpTmpSource 1: FpTmpTable/FpTmpFld, as ESRtField writes them).
            if (f.FpTmpSource != 1)
            {
                // This early return leaves any earlier error info in place, because ClearErr has
                // not yet run.
                return false;
            }
            ClearErr();
            //字段：指纹模板所在表格字段，姓名所在表格字段
            string sql = "";
            cESParams p = new cESParams();
            IESRecordset irs = null;
            //切分出表格名
            try
            {
                // Looks up the template field and the display field together. The row whose base
                // type is the fingerprint type supplies the table and template column, and any
                // other row supplies the display column.
                sql = "select tabRealName,fldRealName,baseType from ES_v_DataField where fldId in (?,?)";
                DBHelper.SetCol(ref p, "id1", f.FpTmpFldId);
                DBHelper.SetCol(ref p, "id1", f.ShowFld);

                irs = m_oDba.ExecQuery(sql, p);
                if (irs.eof)
                {
                    return true;
                }

                string tn = "";
                string fn = "";
                string fn2 = "";
                while (!irs.eof)
                {
                    if (irs.get_fieldsInt("BaseType") == (int)CESEnum_BaseType.esBaseTypeFpTmp)
                    {
                        tn = irs.get_fieldsText("tabRealName");
                        fn = irs.get_fieldsText("fldRealName");
                    }
                    else
                    {
                        fn2 = irs.get_fieldsText("fldRealName");
                    }
                    irs.MoveNext();
                }

                // Without a template column there is nothing to read, so false is returned without
                // setting an error.
                if (string.IsNullOrEmpty(tn) || string.IsNullOrEmpty(fn))
                {
                    return false;
                }

                if (string.IsNullOrEmpty(fn2))
                {
                    // Only rows with a non-empty template value are read, and the display column
                    // is added when it exists.
                    sql = string.Format("select {0} from {1} where {0}<>''", fn, tn);
                }
                else
                {
                    sql = string.Format("select {0},{1} from {2} where {0}<>''", fn, fn2, tn);
                }

                p.Clear();
                irs = m_oDba.ExecQuery(sql, p);
                if (irs.eof)
                {
                    return true;
                }

                while (!irs.eof)
                {
                    // Templates are appended comma-separated. When a template holds two values
                    // such as "t1,t2", the display value X is appended twice, giving "X,X", so
                    // each template position still has a matching display entry.
                    Pubfunc.f_appItemToList(irs.get_fieldsText(0), ref fpTemplates, ",", true);
                    if (!string.IsNullOrEmpty(fn2))
                    {
                        Pubfunc.f_appItemToList(irs.get_fields(1).ToString(), ref showContents, ",", true);
                        //如果是多值指纹，需要额外追加下用户职能(因为是多值时原来是用,分隔开的)
                        if (irs.get_fieldsText(0).Contains(","))
                        {
                            Pubfunc.f_appItemToList(irs.get_fields(1).ToString(), ref showContents, ",", true);
                        }
                    }
                    irs.MoveNext();
                }
                return true;
            }
            catch (Exception ex)
            {
                SetErr("Error in cESM.GetFpTmpFromCase: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                if (irs != null) irs.Dispose();
            }
        }
        #endregion

        #region 条码
        public bool CreBarcode(string kk, string rtId, int tId, string rcId, string fldsByBindChg)
        {
            // A login feature level below 2, or an empty change list, returns true without doing
            // anything.
            if (st.loginInfo.feature < 2) { return true; }
            if (string.IsNullOrEmpty(fldsByBindChg)) { return true; }
            ClearErr();

            try
            {
                // 如果模板与表格关系变了，需要重新生成模板的条码配置属性
                if (lockAndHiddenInf.RtId != rtId || lockAndHiddenInf.TId != tId)
                {
                    SetLockAndHiddenInf(rtId, tId);
                }
                ESRtTables rtts = GetRtTables(rtId);

                // fldsByBindChg holds ';'-separated entries. Each entry is passed to SplitStr with
                // ':' to get a table name and a field list, and entries whose table is missing or
                // has Id 0 are skipped.
                string[] bindChgArry = fldsByBindChg.Split(';');
                string rttName = "", tmpFdName = "";
                ESRtTable rtt = null;

                for (int i = 0; i < bindChgArry.Length; i++)
                {
                    Pubfunc.SplitStr(bindChgArry[i], ":", ref rttName, ref tmpFdName);
                    rtt = rtts.Item(rttName);
                    if (rtt != null && rtt.Id != 0)
                        CreateFieldBarcodes(kk, rtId, rcId, tmpFdName, rtt);
                }

                return true;
            }
            catch (Exception ex)
            {
                SetErr("Error in cESM.CreBarcode: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }
        #endregion

        #region 签名
        /// <summary>
        /// Reads the listed field values for record kk from the local database and returns the MD5
        /// of those values joined with "|||". An empty flds hashes the empty string. An invalid
        /// field reference throws an ArgumentException, since this method has no catch.
        /// </summary>
        public string GetSignFldsValues(string kk, string rtId, string flds)
        {
            string strFldsValues = "";
            string fldValue = null;
            string viewSql = "";
            string rttName;
            string fdName;
            string specHeadMark;
            string[] flds_;
            cESParams p = new cESParams();
            IESRecordset irs = null;
            ESRtTables rtts = new ESRtTables();
            // Doubling single quotes keeps kk inside its quoted SQL literal, since the queries are
            // built by string formatting.
            string safeKk = kk == null ? null : kk.Replace("'", "''");

            try
            {
                if (flds != "")
                {
                    // flds is a "||"-separated list of "table.field" references made of numeric
                    // ids, such as "12.3||15.7".
                    flds_ = flds.Split(new string[] { "||" }, StringSplitOptions.RemoveEmptyEntries);

                    //获取有special head 的报表表格ID串
                    rtts = GetRtTables(rtId);
                    string T_ids = "";
                    foreach (ESRtTable rtt in rtts)
                    {
                        if (rtt.Style == CESEnum_TabStyle.cross)
                        {
                            Pubfunc.f_appItemToList(rtt.Id.ToString(), ref T_ids, ",", false);
                        }
                    }
                    // Wrapping the list in commas lets Contains match whole ids only: ",12,3,"
                    // contains ",3," but not ",1,".
                    T_ids = "," + T_ids + ",";

                    foreach (string fld in flds_)
                    {
                        rttName = fld.Split('.')[0];
                        fdName = fld.Split('.')[1];
                        // Both ids must be ASCII digits only, because they are pasted directly
                        // into table and column names.
                        if (!IsDigitsOnly(rttName) || !IsDigitsOnly(fdName))
                        {
                            throw new ArgumentException(string.Format("Invalid field reference '{0}'.", fld), "flds");
                        }
                        if (!T_ids.Contains("," + rttName + ","))
                        {
                            string sqlFmt = "select T{0}.F{1} as V from T{0} where kk = '{2}'";
                            Pubfunc.f_appItemToList(string.Format(sqlFmt, rttName, fdName, safeKk), ref viewSql, " union all ", false);
                        }
                        else
                        {
                            // Cross-style tables keep values in a per-head-mark table. With table
                            // 15, field 7 and head mark 2, the query reads T15_2.F7 from T15_2.
                            specHeadMark = rtts.Item(string.Concat("T", rttName)).Fields.Item(string.Concat("F", fdName)).HeadMark.ToString();
                            string sqlFmt = "select T{0}.F{1} as V from T{0} where kk = '{2}'";
                            Pubfunc.f_appItemToList(string.Format(sqlFmt, rttName + '_' + specHeadMark, fdName, safeKk), ref viewSql, " union all ", false);
                        }
                    }

                    // All parts run as one "union all" query, and the values are joined in the
                    // order the query returns them.
                    irs = localDba.ExecQuery(viewSql, p);
                    if (!irs.eof)
                    {
                        while (!irs.eof)
                        {
                            if (irs.get_fields(0) != null)
                                fldValue = irs.get_fields(0).ToString();
                            else
                                fldValue = "";
                            Pubfunc.f_appItemToList(fldValue, ref strFldsValues, "|||", true);
                            irs.MoveNext();
                        }
                    }
                }
            }
            finally
            {
                if (irs != null) irs.Dispose();
            }
            return Pubfunc.MD5_Str(strFldsValues);
        }

        /// <summary>
        /// Returns false for null or empty input and true only when every character is in '0' to
        /// '9'.
        /// </summary>
        private static bool IsDigitsOnly(string s)
        {
            if (string.IsNullOrEmpty(s)) return false;
            foreach (char ch in s)
            {
                if (ch < '0' || ch > '9') return false;
            }
            return true;
        }
        #endregion

        #region 定位器
        /// <summary>
        /// fdNames holds comma-separated "name|fl" pairs. For each field found in rtt, a query
        /// reads rn, cn and the field from T&lt;rtt.Id&gt;, plus every bound field, with each table
        /// filtered to the same kk. Non-empty results go to CreateBarcodePic along with fl.
        /// </summary>
        void CreateFieldBarcodes(string cr, string rtId, string rcId, string fdNames, ESRtTable rtt)
        {
            string[] fla = fdNames.Split(',');
            string fn, fl;
            ESRtField rtf;
            string flds, ts, cs;
            cESParams p;
            IESRecordset irs;
            string safeCr = cr == null ? null : cr.Replace("'", "''");

            flds = "";
            fn = "";
            fl = "";
            rtf = null;
            ts = "";
            cs = "";
            p = new cESParams();
            irs = null;
            try
            {
                for (int g = 0; g < fla.Length; g++)
                {
                    Pubfunc.SplitStr(fla[g], "|", ref fn, ref fl);
                    rtf = rtt.Fields.Item(fn);
                    if (rtf == null) continue;

                    flds = string.Format("T{0}.rn,T{0}.cn,T{0}.F{1}", rtt.Id, rtf.Id);
                    ts = string.Format("T{0}", rtt.Id);
                    cs = string.Format("T{0}.kk='{1}'", rtt.Id, safeCr);
                    foreach (ESRtFldStd_BindTo bindTo in rtf.FldIdBinds)
                    {
                        if (bindTo.BindRtfId != 0)
                        {
                            // A bound field adds a column, and its table is added to the FROM and
                            // WHERE lists only when it differs from rtt. For example, with rtt 5,
                            // field 9 and binding T7.F2, the query is select
                            // T5.rn,T5.cn,T5.F9,T7.F2 as F2 from T5,T7 where T5.kk='c' and
                            // T7.kk='c'.
                            Pubfunc.f_appItemToList(string.Format("T{0}.F{1} as F{1}", bindTo.BindRttId, bindTo.BindRtfId), ref flds, ",");
                            if (bindTo.BindRttId != rtt.Id)
                            {
                                Pubfunc.f_appItemToList(string.Format("T{0}", bindTo.BindRttId), ref ts, ",");
                                Pubfunc.f_appItemToList(string.Format("T{0}.kk='{1}'", bindTo.BindRttId, safeCr), ref cs, " and ", false);
                            }
                        }
                    }
                    string sql = string.Format("select {0} from {1} where {2}", flds, ts, cs);
                    // The previous field's recordset is disposed before it is replaced. The last
                    // one is released in the finally block.
                    if (irs != null) irs.Dispose();
                    irs = localDba.ExecQuery(sql, p);
                    if (!irs.eof)
                    {
                        CreateBarcodePic(cr, rtId, rcId, rtt.Style, rtf, irs, fl, rtt);
                    }
                }
            }
            finally
            {
                if (irs != null) irs.Dispose();
            }
        }
        #endregion
    }

