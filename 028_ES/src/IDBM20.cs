/*
 * Declares the per-DBMS database management operations (create, drop, backup, restore, linked
 * servers, version queries) for subclasses to implement. It also holds shared routines for running
 * SQL script files and for checking and repairing a project database. DBCheck builds a DataTable
 * of findings. Column 0 holds the check type, column 1 the state (1 = needs repair), column 2 an
 * object name, and columns 3 to 5 display text. DBRepair reads that same table and dispatches each
 * failed row to a repair helper, so the two methods must agree on the column layout and type
 * numbers. The check, repair and script routines each take the connection state from m_oConnState,
 * set the target database, and open their own accessor through DBHelper.CreateDba.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;

/// <summary>
/// Abstract base for database-management objects. Concrete subclasses are chosen by IDBMFactory
/// according to the DBMS type.
/// </summary>
public abstract class IDBM20 : BOSet
{
    /// <summary>
    /// Init_ is called from the base constructor, so a subclass override runs before the subclass's
    /// own constructor body.
    /// </summary>
    public IDBM20()
    {
        this.Init_();
    }

    /// <summary>
    /// Delegates to DBHelper using the accessor held by the BOSet base.
    /// </summary>
    public bool ExistsNullDB(string db)
    {
        return DBHelper.ExistsNullDB(this.m_oDba, db);
    }

    /// <summary>
    /// The members below are left to each DBMS-specific subclass.
    /// </summary>
    public abstract bool CheckDbExists(string dbName);
    public abstract bool CheckLinkSvrExists(string name, ref CLDBCommon.DBMSTypes dbmsType, ref string dataSrc, ref int port, ref string catalog);
    public abstract bool CreateDB(string db, string dbPath);
    public abstract bool AddLinkSrv(string name, CLDBCommon.DBMSTypes dbmsType, string dataSrc, int port = 0, string db = "", string uid = "", string pwd = "");
    public abstract bool BackupDB(string db, string bkPath, string bkFileName, CESTypeConnState st, string manageTool, bool withLog = true);
    public abstract bool RemoveLinkSvr(string name);
    public abstract bool RestoreDB(string db, string bkPath, string bkFileName, CESTypeConnState st, string manageTool, bool withLog = true);
    public abstract void ShrinkDataBase(string dbName);

    public abstract bool DropDB(string dbName);

    public abstract bool GetVersion(ref string vers, ref long ver);

    public abstract int GetDbCompatibilityLevel(string dbName);

    protected override void Init_()
    {
    }

    public abstract void ExecScriptFile(string dbName, string scriptFile, string uid, string pwd);

    /// <summary>
    /// Runs a script file batch by batch. Lines are gathered until a line consisting only of
    /// splitToken, and each gathered batch is executed and committed separately. A batch that fails
    /// does not stop later batches. Every failure message is collected, and one combined exception
    /// is thrown after the file is closed.
    /// </summary>
    protected void ExecScriptFile(string dbName, string scriptFile, string uid, string pwd, string splitToken)
    {
        FileStream fileStream = null;
        StreamReader streamReader = null;
        string msg = "";
        // Clears any earlier error state before this run.
        this.ClearErr();
        try
        {
            if (!File.Exists(scriptFile))
            {
                // Thrown inside the try, so the outer catch turns it into the collected message
                // that is thrown at the end.
                throw new Exception(ResourceExternal.ErrMsg(40813, new string[] { scriptFile }));
            }
            CESTypeConnState stateConn = this.m_oConnState;
            stateConn.db = dbName;
            stateConn.uid = uid;
            stateConn.pwd = pwd;
            // The supplied password is flagged as plain text before the accessor is created with
            // these credentials.
            stateConn.pwdPlain = 1;
            IDBAccessor dba = DBHelper.CreateDba(stateConn, "");
            bool saveBlockComment = false;
            fileStream = new FileStream(scriptFile, FileMode.Open);
            // Reads the script with the system's default ANSI encoding.
            streamReader = new StreamReader(fileStream, System.Text.Encoding.Default);
            string str2 = "";
            while (!streamReader.EndOfStream)
            {
                // Lines are trimmed, so indentation never affects the comment or separator tests
                // below.
                string str3 = streamReader.ReadLine().Trim();
                // Whole-line "--" comments and blank lines never reach a batch. A "--" comment
                // placed after code on the same line stays in the batch text.
                if ((str3 == "") || str3.StartsWith("--"))
                {
                    continue;
                }
                // A block comment opened and closed on one line is skipped as a whole.
                if (str3.StartsWith("/*") && str3.EndsWith("*/"))
                {
                    continue;
                }
                if (str3.StartsWith("/*"))
                {
                    saveBlockComment = true;
                }
                else if (saveBlockComment && str3.EndsWith("*/"))
                {
                    saveBlockComment = false;
                }
                else if (!saveBlockComment)
                {
                    // The line is lowered before comparing, so splitToken must be passed in lower
                    // case. With ";" as the token, only a line holding a lone ";" splits; "select
                    // 1;" stays part of the current batch.
                    if (str3.ToLower().Trim() != splitToken)
                    {
                        // Each kept line is appended after a newline, so every batch starts with a
                        // newline.
                        str2 = string.Format("{0}{1}{2}", str2, Environment.NewLine, str3);
                        continue;
                    }
                    // Consecutive separators with nothing between them execute nothing.
                    if (!string.IsNullOrEmpty(str2.Trim()))
                    {
                        int i = 0;
                        // Retries the batch only when the error text contains ",timeout expired".
                        // Attempt i waits i seconds before the next try, so there are up to 21
                        // attempts with waits of 1+2+…+20 = 210 seconds.
                        while (true)
                        {
                            try
                            {
                                i++;
                                if (!dba.ExecSql(ref str2, (cESParams)null, null, false, null))
                                {
                                    throw new Exception(dba.errDescription);
                                }
                                dba.CommitTrans();
                                break;
                            }
                            catch (Exception exception)
                            {
                                if (exception.Message.Contains(",timeout expired") && (i <= 20))
                                {
                                    Thread.Sleep(i * 1000);
                                    continue;
                                }
                                if (!string.IsNullOrEmpty(msg))
                                {
                                    msg = string.Format("{0}{1}", msg, Environment.NewLine);
                                }
                                // Other errors, and the 21st timeout, record the error with the
                                // failing batch text appended after " -- ". The loop then moves on
                                // to the next batch.
                                msg = string.Format("{0}{1} -- {2}", msg, ResourceExternal.ErrMsg(40812, new string[] { scriptFile, exception.Message }), str2);
                                break;
                            }
                        }
                        str2 = "";
                    }
                }
            }
            // Text after the last separator, or a whole file with no separator at all, is executed
            // here with the same retry rules.
            if (!string.IsNullOrEmpty(str2.Trim()))
            {
                int j = 0;
                while (true)
                {
                    try
                    {
                        j++;
                        if (!dba.ExecSql(ref str2, (cESParams)null, null, false, null))
                        {
                            throw new Exception(dba.errDescription);
                        }
                        dba.CommitTrans();
                        break;
                    }
                    catch (Exception exception2)
                    {
                        if (exception2.Message.Contains(",timeout expired") && (j <= 20))
                        {
                            Thread.Sleep(j * 1000);
                            continue;
                        }
                        if (!string.IsNullOrEmpty(msg))
                        {
                            msg = string.Format("{0}{1}", msg, Environment.NewLine);
                        }
                        msg = msg + ResourceExternal.ErrMsg(40812, new string[] { scriptFile, exception2.Message }) + " -- " + str2;
                        break;
                    }
                }
                str2 = "";
            }
        }
        catch (Exception exception3)
        {
            if (!string.IsNullOrEmpty(msg))
            {
                msg = string.Format("{0}{1}", msg, Environment.NewLine);
            }
            msg = msg + ResourceExternal.ErrMsg(40812, new string[] { scriptFile, exception3.Message });
        }
        finally
        {
            if (streamReader != null)
            {
                streamReader.Close();
                streamReader = null;
            }
            if (fileStream != null)
            {
                fileStream.Close();
                fileStream = null;
            }
        }
        // Raised only after the reader and stream are closed. One exception lists every failed
        // batch.
        if (!string.IsNullOrEmpty(msg))
        {
            throw new Exception(msg);
        }
    }

    public abstract bool GetDBList(ref string dbInfos, string exceptDBs = "", bool exceptSysDB = true);

    /// <summary>
    /// True for the four ODBC-family DBMS types (dmODBC, dmESOdbc, dmESOdbcOracle, dmESOdbcMySql)
    /// and false for any other.
    /// </summary>
    public bool FdsIsODBC(DBMSTypes dbmsType)
    {
        if (((dbmsType != DBMSTypes.dmODBC) && (dbmsType != DBMSTypes.dmESOdbc)) && ((dbmsType != DBMSTypes.dmESOdbcOracle) && (dbmsType != DBMSTypes.dmESOdbcMySql)))
        {
            return false;
        }
        return true;
    }

    /// <summary>
    /// 检测数据库。检查系统设置问题，建议修复的项目
    /// </summary>
    public DataTable DBCheck(string db, ref string hiddenCol)
    {
        try
        {
            DataRow row;
            DataTable ret = new DataTable();
            ret.Columns.Add("type", typeof(int));
            ret.Columns.Add("state", typeof(int));
            ret.Columns.Add("objName");
            ret.Columns.Add(ResourceExternal.LoadResString("40820", "检测项目"));
            ret.Columns.Add(ResourceExternal.LoadResString("40821", "检测结果"));
            ret.Columns.Add(ResourceExternal.LoadResString("40822", "修复结果"));
            // Hands the caller the fixed list "1,2,3" of hidden columns.
            hiddenCol = "1,2,3";

            // 建立共用连接
            CESTypeConnState stateConn = this.m_oConnState;
            stateConn.db = db;
            IDBAccessor dba = DBHelper.CreateDba(stateConn, "");

            // 添加检测项目
            row = ret.NewRow();
            row[0] = 0;
            row[1] = 0;
            row[3] = ResourceExternal.LoadResString("40823", "数据表索引");
            row[4] = ResourceExternal.LoadResString("40824", "检测成功");
            if (!this.CheckIndex(dba))
            {
                row[1] = 1;
                row[4] = ResourceExternal.LoadResString("40825", "模板数据表缺少系统索引。");
            }
            ret.Rows.Add(row);

            row = ret.NewRow();
            row[0] = 1;
            row[1] = 0;
            row[3] = ResourceExternal.LoadResString("40826", "定界符");
            row[4] = ResourceExternal.LoadResString("40824", "检测成功");
            if (!this.EmptyBrackets(dba))
            {
                row[1] = 1;
                row[4] = ResourceExternal.LoadResString("40827", "定界符与当前数据库不符。");
            }
            ret.Rows.Add(row);

            row = ret.NewRow();
            row[0] = 2;
            row[1] = 0;
            row[3] = ResourceExternal.LoadResString("40828", "系统视图");
            row[4] = ResourceExternal.LoadResString("40824", "检测成功");
            // Only the presence of ES_v_HomeInfo is tested. The other system views are not
            // checked.
            if (!DBHelper.ViewExists(dba, "ES_v_HomeInfo"))
            {
                row[1] = 1;
                row[4] = ResourceExternal.LoadResString("40829", "系统视图需要重新创建。");
            }
            ret.Rows.Add(row);

            // 添加检测不通过的自定义视图
            Dictionary<string, string> dsView = this.GetInvalidViews(dba);
            // Custom-view rows start with state 1 and carry the view name in column 2, which
            // RepairCustomView later uses to reload the view.
            foreach (string key in dsView.Keys)
            {
                row = ret.NewRow();
                row[0] = 3;
                row[1] = 1;
                row[2] = key;
                row[3] = ResourceExternal.LoadResString("40830", "自定义视图");
                row[4] = dsView[key];
                ret.Rows.Add(row);
            }
            return ret;
        }
        catch (Exception ex)
        {
            this.SetErr(ex);
            return null;
        }
    }

    // 是否存在系统索引
    private bool CheckIndex(IDBAccessor dba)
    {
        ESDBTableRepo repo = new ESDBTableRepo();
        repo.Connect(dba);
        CESType_FilterTable flt = new CESType_FilterTable();
        flt.createdOnly = true;
        flt.noView = true;
        flt.simpleInfo = true;
        flt.tableType = 1;
        ESDBTables dts = repo.GetAll(flt, false, false);
        if (dts == null)
        {
            this.ThrowError(repo.ErrInfo);
        }
        if (dts.Count == 0)
        {
            return true;
        }
        string tab = dts.Item(0).Name;
        string idxName = string.Format("{0}_{1}", tab, "idx1");
        return DBHelper.CheckIndexExists(dba, tab, idxName);
    }

    // 返回检测不通过的自定义视图
    private Dictionary<string, string> GetInvalidViews(IDBAccessor dba)
    {
        Dictionary<string, string> views = new Dictionary<string, string>();

        // 获取自定义视图清单
        ESDBViewRepo viRepo = new ESDBViewRepo();
        ((BOSet)viRepo).Connect(dba);
        ESDBViews vis = viRepo.GetAll("");
        if (vis == null)
        {
            this.ThrowError(viRepo.ErrInfo);
        }
        if (vis.Count == 0)
        {
            return views;
        }

        // 测试执行自定义视图
        IESRecordset rs = null;
        string sql = "";
        foreach (ESDBView vi in vis)
        {
            if (!DBHelper.ViewExists(dba, vi.Name))
            {
                views.Add(vi.Name, ResourceExternal.ErrMsg(ResourceExternal.LoadResString("40831", "自定义视图 @ 不存在。"), new string[] { vi.Name }));
                continue;
            }
            // Fetches at most one row so the test stays cheap. openGauss uses LIMIT 1 in place of
            // TOP 1.
            sql = string.Format("select top 1 * from {0} as a", vi.Name);
            if (dba.DBMSType == DBMSTypes.dmOpenGauss)
            {
                sql = string.Format("select * from {0} as a limit 1", vi.Name);
            }
            try
            {
                rs = dba.ExecQuery(sql, null, null);
                if (dba.errNumber != 0)
                {
                    views.Add(vi.Name, ResourceExternal.ErrMsg(ResourceExternal.LoadResString("40832", "测试执行视图 @ 失败：@"), new string[] { vi.Name, dba.errDescription }));
                }
            }
            catch (System.Exception ex)
            {
                views.Add(vi.Name, ResourceExternal.ErrMsg(ResourceExternal.LoadResString("40832", "测试执行视图 @ 失败：@"), new string[] { vi.Name, ex.Message }));
            }
            finally
            {
                if (rs != null)
                {
                    rs.Dispose();
                }
            }
        }
        return views;
    }

    // 是否定界符与当前数据库不符
    private bool EmptyBrackets(IDBAccessor dba)
    {
        ESDBTableRepo dbtRepo = new ESDBTableRepo();
        dbtRepo.Connect(dba);
        CESType_FilterTable flt = new CESType_FilterTable();
        flt.simpleInfo = true;
        flt.tableType = 2;
        ESDBTables dts = dbtRepo.GetAll(flt, true, false);
        if (dts == null)
        {
            this.ThrowError(dbtRepo.ErrInfo);
        }
        if (dts.Count == 0 || dts.Item(0).Fields.Count == 0)
        {
            return true;
        }
        string fld = dts.Item(0).Fields.Item(0).RealName;
        string fldb = SqlHelper.AddSquareBrackets(fld, dba.DBMSType);
        return fld == fldb;
    }

    // 修复数据库问题
    // resaveSpec = true时重新保存项目规格说明信息。
    public bool DBRepair(string db, ref DataTable dt, bool resaveSpec)
    {
        try
        {
            if (dt.Rows.Count == 0)
            {
                return true;
            }
            DataRow row;
            int i;
            for (i = 0; i < dt.Rows.Count; i++)
            {
                row = dt.Rows[i];
                // The casts assume column 1 holds int values, as DBCheck creates it.
                if ((int)row[1] == 1)    // Should Repair
                {
                    row[5] = ResourceExternal.LoadResString("40833", "待修复");
                }
            }

            // 建立共用连接
            CESTypeConnState stateConn = this.m_oConnState;
            stateConn.db = db;
            IDBAccessor dba = DBHelper.CreateDba(stateConn, "");
            int j;
            CesEnum_DBCheckType ty;
            string rt;
            for (j = 0; j <= (dt.Rows.Count - 1); j++)
            {
                row = dt.Rows[j];
                if ((int)row[1] != 0)
                {
                    // Relies on the type numbers written by DBCheck matching the
                    // CesEnum_DBCheckType values.
                    ty = (CesEnum_DBCheckType)((int)row[0]);
                    rt = "";
                    switch (ty)
                    {
                        case CesEnum_DBCheckType.SysIdx:

                            rt = this.RepairIndex(dba);
                            break;
                        case CesEnum_DBCheckType.SquareBrackets:

                            rt = this.RepairBrackets(dba);
                            break;
                        case CesEnum_DBCheckType.SysView:

                            rt = this.RepairSystemView(db, dba);
                            break;
                        case CesEnum_DBCheckType.CustomView:

                            rt = this.RepairCustomView(stateConn, row[2].ToString());
                            break;
                    }

                    // record result
                    if (rt == "")
                    {
                        rt = ResourceExternal.LoadResString("40834", "修复完成");
                        row[1] = 0;
                    }
                    row[5] = rt;

                    // A failed index repair lets the loop continue. Any other failed repair
                    // returns at once, skipping the remaining rows and ResaveSpec.
                    if (ty != CesEnum_DBCheckType.SysIdx)
                    {
                        if ((int)row[1] != 0)
                        {
                            return true;
                        }
                    }
                }
            }

            // 是否重新保存项目规格说明信息
            if (resaveSpec)
            {
                // ResaveSpec throws on failure, and the catch below turns that into a false
                // result.
                this.ResaveSpec(stateConn);
            }
            return true;
        }
        catch (Exception ex)
        {
            this.SetErr(ex);
            return false;
        }
    }

    // 修复系统索引
    private string RepairIndex(IDBAccessor dba)
    {
        try
        {
            dba.BeginTrans();
            ESRtTableRepo tabRepo = new ESRtTableRepo();
            tabRepo.Connect(dba);
            CESType_FilterRtTable flt = new CESType_FilterRtTable();
            flt.CreatedOnly = true;
            ESRtTables tabs = tabRepo.GetAll(flt, false, false, false, true);
            if (tabs == null)
            {
                this.ThrowError(tabRepo.ErrInfo);
            }
            if (tabs.Count == 0)
            {
                return "";
            }

            // Both index column lists come from SqlHelper.SysFldName. idx1 covers the record id
            // and workflow id system fields, and idx2 covers the workflow id alone.
            string idxFlds = SqlHelper.SysFldName(CESEnum_SysFld.sysRcId) + "," + SqlHelper.SysFldName(CESEnum_SysFld.sysWiId);

            // use ',' to avoid repairing same table.
            string chkTabs = "";
            // chkTabs is a comma-separated list of tables already handled, so a table listed twice
            // is rebuilt once. Tables absent from the database are skipped.
            foreach (ESRtTable tab in tabs)
            {
                string tabName = tab.Name;
                if (Pubfunc.f_itemExists(tabName, chkTabs, ","))
                {
                    continue;
                }
                if (!DBHelper.TableExists(dba, tabName))
                {
                    continue;
                }

                // 添加到已检测表列表
                Pubfunc.f_appItemToList(tabName, ref chkTabs, ",", false);
                // 删除旧索引
                DBHelper.DropIndex(dba, tabName, "idx_rcwi_", true);
                DBHelper.DropIndex(dba, tabName, "idx1", true);
                DBHelper.DropIndex(dba, tabName, "idx2", true);
                // 创建新索引
                DBHelper.CreateIndex(dba, tabName, string.Format("{0}_{1}", tabName, "idx1"), idxFlds, false, false, true);
                DBHelper.CreateIndex(dba, tabName, string.Format("{0}_{1}", tabName, "idx2"), SqlHelper.SysFldName(CESEnum_SysFld.sysWiId), false, false, true);

                // 非简单表
                if (tab.Style != CESEnum_TabStyle.simple)
                {
                    // 创建rn序号索引时会自动删除原有的索引
                    DBHelper.CreateIndex(dba, tabName, string.Format("{0}_{1}", tabName, "idxrn"), SqlHelper.SysFldName(CESEnum_SysFld.sysRn), false, false, true);
                }

                // 创建_wi表的必要索引
                string tabName_wi = tabName + "_wi";
                if (DBHelper.TableExists(dba, tabName_wi))
                {
                    DBHelper.CreateIndex(dba, tabName_wi, string.Format("{0}_{1}", tabName_wi, "idx1"), idxFlds, false, false, true);
                    DBHelper.CreateIndex(dba, tabName_wi, string.Format("{0}_{1}", tabName_wi, "idx2"), SqlHelper.SysFldName(CESEnum_SysFld.sysWiId), false, false, true);
                }
            }

            // A failed commit is raised so that the catch rolls back and reports it.
            if (!dba.CommitTrans())
            {
                this.ThrowError(dba.errDescription);
            }
            return "";
        }
        catch (Exception ex)
        {
            dba.RollbackTrans();
            return ex.Message;
        }
    }

    // 定界符
    private string RepairBrackets(IDBAccessor dba)
    {
        try
        {
            // 修复数据表字段定界符
            if (!this.EmptyBrackets(dba))
            {
                string sql = "";
                cESParams ps = new cESParams();
                dba.BeginTrans();
                if (dba.DBMSType == DBMSTypes.dmODBC)
                {
                    // Strips one character from each end of names already wrapped in [ ] or double
                    // quotes; "[Qty]" becomes "Qty". In SQL Server LIKE, '[[]%]' matches a literal
                    // leading '['.
                    sql = "update ES_DataField set ES_DataField.RealName = substring(ES_DataField.RealName,2,Len(ES_DataField.RealName)-2)";
                    sql = sql + " from ES_DataTable t";
                    sql = sql + " where ES_DataField.DtId=t.DtId and isnull(t.DsId,0)=0 and (ES_DataField.RealName like '[[]%]' or ES_DataField.RealName like '\"%\"')";
                    dba.ExecSql(ref sql, ps, null, false, null);
                    // Then wraps every such field name in square brackets, so "Qty" becomes
                    // "[Qty]" and names that had no delimiters gain them too.
                    sql = "update ES_DataField set ES_DataField.RealName = '[' + ES_DataField.RealName + ']'";
                    sql = sql + " from ES_DataTable t";
                    sql = sql + " where ES_DataField.DtId=t.DtId and isnull(t.DsId,0)=0";
                    dba.ExecSql(ref sql, ps, null, false, null);
                }
                else if (dba.DBMSType == DBMSTypes.dmDM)
                {
                    sql = "update ES_DataField set ES_DataField.RealName = substring(ES_DataField.RealName,2,Len(ES_DataField.RealName)-2)";
                    sql = sql + " from ES_DataTable t";
                    sql = sql + " where ES_DataField.DtId=t.DtId and isnull(t.DsId,0)=0 and (ES_DataField.RealName like '[%]' or ES_DataField.RealName like '\"%\"')";
                    dba.ExecSql(ref sql, ps, null, false, null);
                    // DM wraps names in double quotes, concatenated with ||.
                    sql = "update ES_DataField set ES_DataField.RealName = '\"' || ES_DataField.RealName || '\"'";
                    sql = sql + " from ES_DataTable t";
                    sql = sql + " where ES_DataField.DtId=t.DtId and isnull(t.DsId,0)=0";
                    dba.ExecSql(ref sql, ps, null, false, null);
                }
                else if (dba.DBMSType == DBMSTypes.dmKingbaseES)
                {
                    sql = "update ES_DataField set ES_DataField.RealName = substring(ES_DataField.RealName,2,Length(ES_DataField.RealName)-2)";
                    sql = sql + " from ES_DataTable t";
                    sql = sql + " where ES_DataField.DtId=t.DtId and COALESCE(t.DsId,0)=0 and (ES_DataField.RealName like '[%]' or ES_DataField.RealName like '\"%\"')";
                    dba.ExecSql(ref sql, ps, null, false, null);
                    sql = "update ES_DataField set ES_DataField.RealName = fCONCAT('\"', ES_DataField.RealName, '\"')";
                    sql = sql + " from ES_DataTable t";
                    sql = sql + " where ES_DataField.DtId=t.DtId and COALESCE(t.DsId,0)=0";
                }
                else if (dba.DBMSType == DBMSTypes.dmOpenGauss)
                {
                    sql = "update ES_DataField set ES_DataField.RealName = substring(ES_DataField.RealName,2,Length(ES_DataField.RealName)-2)";
                    sql = sql + " from ES_DataTable t";
                    sql = sql + " where ES_DataField.DtId=t.DtId and COALESCE(t.DsId,0)=0 and (ES_DataField.RealName like '[%]' or ES_DataField.RealName like '\"%\"')";
                    dba.ExecSql(ref sql, ps, null, false, null);
                    sql = "update ES_DataField set ES_DataField.RealName = CONCAT('\"', ES_DataField.RealName, '\"')";
                    sql = sql + " from ES_DataTable t";
                    sql = sql + " where ES_DataField.DtId=t.DtId and COALESCE(t.DsId,0)=0";
                }
                else
                {
                    // Unlisted DBMS types return this message without starting the domain step.
                    return "未知的数据库";
                }
                dba.CommitTrans();
            }
            // Text数据类型重建的处理流程。
            ESDataDomainRepo domRepo = new ESDataDomainRepo();
            domRepo.Connect(dba);
            ESDataDomains doms = domRepo.GetAll("");
            if (doms == null)
            {
                this.ThrowError(domRepo.ErrInfo);
            }
            ESDataDomain dom;
            int i;
            string innerType;
            // For each NText domain, the expected inner type is computed for dmODBC whatever the
            // current DBMS is. The domain is saved again only when its stored InnerType differs.
            for (i = 0; i <= (doms.Count - 1); i++)
            {
                dom = doms.Item(i);
                if (dom.BaseType == CESEnum_BaseType.esBaseTypeNText)
                {
                    innerType = DBHelper.TypeSpec(CESEnum_BaseType.esBaseTypeNText, 0, 0, DBMSTypes.dmODBC);
                    if (innerType != dom.InnerType)
                    {
                        if (!domRepo.Save(ref dom))
                        {
                            this.ThrowError(domRepo.ErrInfo);
                        }
                    }
                }
            }
            return "";
        }
        catch (Exception ex)
        {
            return ex.Message;
        }
    }

    // 创建系统视图
    private string RepairSystemView(string db, IDBAccessor dba)
    {
        string step = "";
        try
        {
            ServerIni si = new ServerIni();
            // Database credentials come from server.ini in the application base directory. The two
            // view lists come from ESSystem.ini and ESApp.ini in the current working directory,
            // which may be a different folder.
            si.Read(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.ini"));
            string iniFile = Path.Combine(Directory.GetCurrentDirectory(), "ESSystem.ini");
            if (!File.Exists(iniFile))
            {
                throw new Exception("Cannot find ini file " + iniFile);
            }

            step = string.Format("Create {0} SysView:", "ESSystem");
            this.CreateSysDataViews("ESSystem", iniFile, si.dbUid, si.dbPwd);

            iniFile = Path.Combine(Directory.GetCurrentDirectory(), "ESApp.ini");
            if (!File.Exists(iniFile))
            {
                throw new Exception("Cannot find ini file " + iniFile);
            }

            step = string.Format("Create {0} SysView:", db);
            this.CreateSysDataViews(db, iniFile, si.dbUid, si.dbPwd);

            // 视图中的引用,替换DataTable中RealName字段的内容
            string sql = "";
            if (dba.DBMSType == DBMSTypes.dmODBC)
            {
                // On SQL Server, references become database..object form, so 'ESSystem.X' becomes
                // 'ESSystem..X'; 'ESSystem.' is 9 characters. Other DBMS types turn 'ESSystem..X'
                // back into 'ESSystem.X'; 'ESSystem..' is 10 characters.
                sql = "update ES_DataTable set RealName = REPLACE(RealName, 'ESSystem.','ESSystem..') where BuiltIn= 1 and SUBSTRING(RealName, 1, 9)='ESSystem.'";
            }
            else
            {
                sql = "update ES_DataTable set RealName = REPLACE(RealName, 'ESSystem..','ESSystem.') where BuiltIn= 1 and SUBSTRING(RealName, 1, 10)='ESSystem..'";
            }
            dba.ExecSql(ref sql, null, null, false, null);
            dba.CommitTrans();
            return "";
        }
        catch (Exception ex)
        {
            return step + ex.Message;
        }
    }

    // 创建系统视图(ESSysDatatable  和 PubDebug)
    private void CreateSysDataViews(string db, string fiile, string uid, string pwd)
    {
        string line;
        string fn;
        string uLine;
        string crtViews = "";
        StreamReader sr = File.OpenText(fiile);
        while (!sr.EndOfStream)
        {
            line = sr.ReadLine().Trim();
            if (string.IsNullOrEmpty(line))
            {
                continue;
            }
            uLine = line.ToLower();
            // Matching is case-insensitive. A line is kept if it does not start with "es_", or
            // starts with "es_v_" or "es_p_". Lines starting with "data_" or "mb_tables" are
            // dropped, as are the exact names "dm_tables", "caxform" and "esbi". So
            // "ES_v_HomeInfo" is kept and "ES_Users" is not.
            if (((!uLine.StartsWith("ES_".ToLower()) || uLine.StartsWith("ES_v_".ToLower()) || uLine.StartsWith("ES_p_".ToLower()))) && !uLine.StartsWith("data_".ToLower()) && !uLine.StartsWith("Mb_Tables".ToLower()) && (((uLine != "DM_Tables".ToLower()) && (uLine != "CaxForm".ToLower())) && (uLine != "ESBI".ToLower())))
            {
                Pubfunc.f_appItemToList(line, ref crtViews, ",", true);
            }
        }
        sr.Close();
        if (string.IsNullOrEmpty(crtViews))
        {
            return;
        }
        // Scripts live in a DBMS-specific subfolder beside the ini file. Unlisted DBMS types use
        // the ini file's own folder.
        string dir = Path.GetFullPath(fiile);
        fn = Path.GetDirectoryName(dir);
        // The DBMS type is read from this object's own dba, not from the accessor used by the
        // repair.
        if (this.dba.DBMSType == DBMSTypes.dmKingbaseES)
        {
            fn = Path.Combine(fn, "KingbaseES");
        }
        else if (this.dba.DBMSType == DBMSTypes.dmDM)
        {
            fn = Path.Combine(fn, "DM");
        }
        else if (this.dba.DBMSType == DBMSTypes.dmODBC)
        {
            fn = Path.Combine(fn, "MsSql");
        }
        else if (this.dba.DBMSType == DBMSTypes.dmOpenGauss)
        {
            fn = Path.Combine(fn, "openGauss");
        }

        char[] separator = new char[] { ',' };
        string[] views = crtViews.Split(separator);
        // SQL Server scripts are split on lines holding only "go", and the other DBMS types on
        // lines holding only ";". For example, "ES_v_HomeInfo" on SQL Server runs "<ini
        // folder>/MsSql/ES_v_HomeInfo.sql".
        string splitToken = (this.dba.DBMSType == DBMSTypes.dmODBC) ? "go" : ";";
        for (int i = 0; i <= (views.Length - 1); i++)
        {
            uLine = views[i];
            fiile = Path.Combine(fn, uLine + ".sql");
            this.ExecScriptFile(db, fiile, uid, pwd, splitToken);
        }
    }

    // 修复定制视图
    private string RepairCustomView(CESTypeConnState sc, string viewName)
    {
        bool allIgnore = false;
        try
        {
            ESDBViewRepo viRepo = new ESDBViewRepo();
            viRepo.Connect(sc, "", "");
            ESDBView vi = viRepo.GetOne(viewName);
            if (vi == null)
            {
                this.ThrowError(viRepo.ErrInfo);
            }
            // Set before saving, so a failed save of a hand-written SQL view gets the message
            // telling the user to rewrite it in the client. If loading the view fails first, the
            // flag is still false and the plain message is returned.
            allIgnore = (vi.DefineType == CESEnum_ViewDefineType.DirectSql);
            if (!viRepo.Save(ref vi, "", ""))
            {
                this.ThrowError(viRepo.ErrInfo);
            }
            return "";
        }
        catch (Exception ex)
        {
            string msg = ex.Message;
            if (allIgnore)
            {
                msg = string.Format("{0}({1})", ResourceExternal.LoadResString("40835", "手写视图重建失败，请到客户端重新编写并保存视图。"), msg);
            }
            return msg;
        }
    }

    // 重新保存项目规格说明信息
    private void ResaveSpec(CESTypeConnState sc)
    {
        cESM obj = new cESM();
        obj.Connect(sc, "", "");

        if (!obj.ResaveSpec())
        {
            this.ThrowError(obj.ErrInfo);
        }
    }

    public abstract bool CheckMainDBExists(string db);
    public abstract bool CreateMainDB(string db);
    public abstract bool DropMainDB(string db);

    // 字符型输入空字符串时,系统设为该值
    public abstract bool EmptystrIsNull();

    public abstract bool CheckCaseSensitive();
    public abstract bool DBOnWindows(bool checkIsOdbc = false);

    public abstract CesEnum_DBCompatibilityMode GetDBCompMode();

    public abstract bool ModifySchemaName(string oldName, string newName);
}
