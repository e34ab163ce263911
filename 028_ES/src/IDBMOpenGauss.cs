/*
 * Manages openGauss storage for the application at two levels. The main database is a real
 * database: it is created, dropped and found through pg_catalog. Each application "DB" is a schema
 * inside the main database: it is created, dropped and listed through information_schema. All SQL
 * runs through the shared m_oDba accessor. Callers get a bool back, while the error details go
 * into the state reset by ClearErr and filled by SetErr, usually from m_oDba.errNumber and
 * errDescription. Schema operations bracket their work with BeginTrans and EndTrans, passing a
 * flag between them.
 */
using System;

public class IDBMOpenGauss : IDBM20
{
    public IDBMOpenGauss()
    {
        Init_();
    }
    protected override void Init_()
    {


    }

    public override bool DropMainDB(string db)
    {
        ClearErr();
        try
        {
            //先断开连接实例
            m_oDba.CloseConn();
            // The name is lowercased and double-quoted, so it matches the folded name that
            // CreateMainDB stores: "ESMasterDB" becomes "esmasterdb".
            string strSql = string.Format("drop database if exists \"{0}\" ", db.ToLower());
            // The ExecSql result is ignored; only m_oDba.errNumber, read after the commit, decides
            // success.
            m_oDba.ExecSql(ref strSql);
            m_oDba.CommitTrans();
            if (m_oDba.errNumber != 0)
            {
                SetErr(m_oDba.errDescription, m_oDba.errNumber);
                return false;
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in IDBMOpenGauss.CreateMainDB:" + ex.Message, CESEnum_ErrType.Customed);
        }
        return false;
    }
    public override bool CreateMainDB(string db)
    {
        //创建数据库的时候没有发现像mssql是两种模式，默认兼容模式先为B模式
        ClearErr();
        try
        {
            // The name is unquoted, so the server folds it to lowercase. That is why the existence
            // check lowercases its argument.
            string strSql = $"create database {db} dbcompatibility='B';";
            // If the statement with the compatibility clause fails, it is retried as a plain
            // create database.
            if (!m_oDba.ExecSql(ref strSql))
            {
                // A PostgreSQL server (the family openGauss comes from) has no compatibility modes.
                strSql = $"create database {db};";
                m_oDba.ExecSql(ref strSql);
            }
            m_oDba.CommitTrans();
            if (m_oDba.errNumber != 0)
            {
                SetErr(m_oDba.errDescription, m_oDba.errNumber);
                return false;
            }

            //兼容大小写
            strSql = $"alter database {db} set enable_ignore_case_in_dquotes to on;";
            m_oDba.ExecSql(ref strSql);
            strSql = $"set enable_ignore_case_in_dquotes=on;";
            m_oDba.ExecSql(ref strSql);
            m_oDba.CommitTrans();
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in IDBMOpenGauss.CreateMainDB:" + ex.Message, CESEnum_ErrType.Customed);
        }
        return false;
    }

    public override bool CheckMainDBExists(string db)
    {
        ClearErr();
        try
        {
            CLDBCommon.cESParams oSqlStr = new CLDBCommon.cESParams();
            // The name is lowercased to match the folded value in datname.
            oSqlStr.SetText(0, "datname", db.ToLower());
            CLDBCommon.IESRecordset rs = m_oDba.SelectTable("pg_catalog.pg_database", "datname", oSqlStr);
            if (m_oDba.errNumber != 0)
            {
                SetErr(m_oDba.errDescription);
                return false;
            }
            else if (rs.rowCount == 0)
            {
                return false;
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in IDBMOpenGauss.CheckMasterDBExists:" + ex.Message);
            return false;
        }
    }

    public override bool CheckDbExists(string dbName)
    {
        ClearErr();
        try
        {
            CLDBCommon.cESParams oSqlStr = new CLDBCommon.cESParams();
            oSqlStr.SetText(0, "schema_name", dbName.ToLower());
            // The lookup is limited to catalog esmasterdb, so a schema with the same name in
            // another database is not found.
            oSqlStr.SetText(1, "catalog_name", "esmasterdb");
            CLDBCommon.IESRecordset rs = m_oDba.SelectTable("information_schema.schemata", "schema_name", oSqlStr);
            if (m_oDba.errNumber != 0)
            {
                SetErr(m_oDba.errDescription);
                return false;
            }
            else if (rs.rowCount == 0)
            {
                return false;
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in IDBMOpenGauss.CheckDbExists:" + ex.Message);
            return false;
        }
    }
    public override bool RestoreDB(string db, string bkPath, string bkFileName, CESTypeConnState st, string manageTool, bool withLog = true)
    {
        throw new Exception("未实现");
    }

    public override void ShrinkDataBase(string dbName)
    {
        throw new Exception("未实现");
    }

    public override bool EmptystrIsNull()
    {
        throw new Exception("未实现");
    }



    public override bool CheckCaseSensitive()
    {
        ClearErr();
        bool blnIsTrans = false;
        try
        {
            // The flag set here is handed to EndTrans in the finally block. That runs on every
            // exit: early returns, exceptions and the normal return.
            BeginTrans(ref blnIsTrans);
            //兼容大小写
            CLDBCommon.cESParams oSqlStr = new CLDBCommon.cESParams();
            string sqlStr = $"show enable_ignore_case_in_dquotes";
            CLDBCommon.IESRecordset dataRS = m_oDba.ExecQuery(sqlStr, oSqlStr);
            // This reads the first field of the result and treats any value other than the exact
            // text "on" as off.
            bool caseOn = dataRS.get_fieldsText(0) == "on";
            if (!caseOn)
            {
                // The setting is applied to ESMasterDB (folded to esmasterdb) and to the current
                // session. The commit goes straight through m_oDba, and its error number is
                // checked afterwards.
                sqlStr = $"alter database ESMasterDB set enable_ignore_case_in_dquotes to on;";
                m_oDba.ExecSql(ref sqlStr);
                sqlStr = $"set enable_ignore_case_in_dquotes=on;";
                m_oDba.ExecSql(ref sqlStr);
                m_oDba.CommitTrans();
                if (m_oDba.errNumber != 0)
                {
                    SetErr("Error in IDBM.CheckCaseSensitive:" + m_oDba.errDescription, CESEnum_ErrType.Customed);
                    return false;
                }
            }

            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in IDBM.CheckCaseSensitive:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(blnIsTrans);
        }
    }

    public override bool DropDB(string dbName)
    {
        ClearErr();
        bool blnIsTrans = false;
        try
        {
            BeginTrans(ref blnIsTrans);

            CLDBCommon.cESParams oSqlStr = new CLDBCommon.cESParams();
            // Cascade also drops every object inside the schema. The name is concatenated
            // unquoted, so it is folded to lowercase like the other names.
            string strSql = "drop schema if exists " + dbName + " cascade ";   //删除对应的schema
            bool blnRet = m_oDba.ExecSql(ref strSql, oSqlStr);
            if (!blnRet)
            {
                SetErr(m_oDba.errDescription, m_oDba.errNumber);
                return false;
            }

            return CommitTrans(ref blnIsTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in IDBM.DropDB:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(blnIsTrans);
        }

    }

    public override bool CreateDB(string db, string dbPath)
    {
        int iTimes = 0;
        // Each pass resets the error state and the transaction flag. The finally block calls
        // EndTrans even when continue starts the next pass.
        while (true)//这里加入一个While循环用以应对创建Schema的时候报错“to load extension dolphin” 
        {
            ClearErr();
            bool blnIsTrans = false;
            try
            {
                BeginTrans(ref blnIsTrans);
                CLDBCommon.cESParams oSqlStr = new CLDBCommon.cESParams();
                // "if not exists" makes a repeated pass harmless once the schema exists.
                string strSql = "create schema if not exists " + db;   //创建同名的schema
                bool blnRet = m_oDba.ExecSql(ref strSql, oSqlStr);
                if (!blnRet)
                {
                    SetErr(m_oDba.errDescription, m_oDba.errNumber);
                    return false;
                }


                // iTimes counts commit attempts. Retries go on while it is at most 10, so a
                // persistent dolphin error gives 11 commits and 10 sleeps of 5000 ms, about 50
                // seconds, before false is returned.
                iTimes++;
                blnRet = CommitTrans(ref blnIsTrans);
                // Only a commit failure whose message contains that extension text is retried. Any
                // other failure returns at once.
                if (!blnRet && m_oDba.errDescription.Contains("to load extension dolphin") && iTimes <= 10)
                {
                    System.Threading.Thread.Sleep(5000);
                    continue;
                }

                return blnRet;
            }
            catch (Exception ex)
            {
                SetErr("Error in IDBM.CreateDB:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(blnIsTrans);
            }
        }
    }


    public override bool BackupDB(string db, string bkPath, string bkFileName, CESTypeConnState st, string manageTool, bool withLog = true)
    {
        throw new Exception("未实现");
    }

    public override bool CheckLinkSvrExists(string name, ref CLDBCommon.DBMSTypes dbmsType, ref string dataSrc, ref int port, ref string catalog)
    {
        throw new Exception("未实现");
    }

    public override bool RemoveLinkSvr(string name)
    {
        throw new Exception("未实现");
    }

    public override bool AddLinkSrv(string name, CLDBCommon.DBMSTypes dbmsType, string dataSrc, int port = 0, string db = "", string uid = "", string pwd = "")
    {
        throw new Exception("未实现");
    }
    public override int GetDbCompatibilityLevel(string dbName)
    {
        // The same level, 90, is returned for every dbName.
        return 90;
    }


    public override bool GetVersion(ref string vers, ref long ver)
    {
        throw new Exception("未实现");
    }

    public override void ExecScriptFile(string dbName, string scriptFile, string uid, string pwd)
    {
        // This delegates to the overload, with ";" as the statement separator.
        ExecScriptFile(dbName, scriptFile, uid, pwd, ";");

    }

    public override bool GetDBList(ref string dbInfos, string exceptDBs = "", bool exceptSysDB = true)
    {
        ClearErr();
        // dbInfos is cleared first, so an early failure leaves it empty.
        dbInfos = "";
        try
        {
            string strSql = "SELECT schema_name FROM information_schema.schemata s ";

            if (exceptSysDB)
            {
                // The built-in openGauss schemas are added to the caller's exclusion list, so only
                // application schemas remain.
                Pubfunc.f_appItemToList("pg_toast,cstore,pkg_service,dbe_perf,snapshot,blockchain,coverage,xmltype,pg_catalog,public,sqladvisor,dbe_pldebugger,dbe_pldeveloper,dbe_sql_util,information_schema,db4ai,dolphin_catalog,performance_schema", ref exceptDBs);
            }
            if (!string.IsNullOrEmpty(exceptDBs))
            {
                // Single quotes are doubled first, then the items are quoted. For example, "a,b'c"
                // becomes "'a','b''c'" inside NOT IN.
                exceptDBs = "'" + exceptDBs.Replace("'", "''").Replace(",", "','") + "'";
                strSql += string.Format("WHERE schema_name NOT IN ({0})", exceptDBs);
            }
            // This is the only query point. A failure is detected through errNumber, not through
            // the returned recordset.
            CLDBCommon.IESRecordset rs = m_oDba.CommitQuery(strSql);
            if (m_oDba.errNumber != 0)
            {
                SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
                return false;
            }
            while (!rs.eof)
            {
                // Each schema name gets a trailing "|" before being appended to dbInfos.
                Pubfunc.f_appItemToList(rs.get_fieldsText(0) + "|", ref dbInfos);
                rs.MoveNext();
            }

            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in IDBM.GetDBList:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    public override bool DBOnWindows(bool checkIsOdbc = false)
    {
        throw new Exception("未实现");
    }

    public override CesEnum_DBCompatibilityMode GetDBCompMode()
    {
        // The mode is worked out by DBHelper from the same m_oDba accessor.
        return DBHelper.GetDBCompMode(m_oDba);
    }

    public override bool ModifySchemaName(string oldName, string newName)
    {
        throw new Exception("未实现");
    }
}
