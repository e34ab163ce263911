/*
 * Implements the SQL Server variant of IDBM20: existence checks, creating and dropping databases,
 * backup with a read-back check, restore that relocates files, shrinking, listing databases,
 * version queries and linked servers. Linked-server lookups read master's sysservers through the
 * base main table set up in Init_. Identifiers are wrapped by QuoteName and string literals
 * escaped by QuoteLiteral before they are spliced into SQL text; values that can be bound are
 * passed in cESParams against ? placeholders. Most methods report failure through SetErr and a
 * false or zero result; DBOnWindows and GetVersion let exceptions reach the caller.
 */
using System;

using CLDBCommon;
using System.Data.SqlClient;
using System.Net.Sockets;
using Microsoft.Win32;
using System.Drawing;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Data.Odbc;
using System.Data.SqlTypes;
using System.Data.Common;
using CLNetSF;










namespace CLDBCOMMON
{
    /// <summary>
    /// SQL Server implementation of IDBM20; the constructor calls Init_ so the main table is mapped
    /// before CheckLinkSvrExists reads from it.
    /// </summary>
    public class IDBMSqlServer : IDBM20
    {
        /// <summary>
        /// 初始化
        /// </summary>
        public IDBMSqlServer()
        {
            // Must run before any linked-server lookup, because CheckLinkSvrExists filters and
            // reads the fields declared in Init_.
            Init_();
        }

        /// <summary>
        /// Maps the base main table onto sysservers and declares the six columns that
        /// CheckLinkSvrExists filters on or reads; srvid is the only field whose sixth argument is
        /// true, and datasource is given length 4000 while the rest get 128.
        /// </summary>
        protected override void Init_()
        {
            // The last argument names master, so the main table is read from that database
            // whatever database the connection currently uses.
            base.SetMainTable("sysservers", "", "", "", "", "master");
            base.AddFldInMain("srvid", ESDataTypes.eInt, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            base.AddFldInMain("srvname", ESDataTypes.eString, "", "", 128, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            base.AddFldInMain("srvproduct", ESDataTypes.eString, "", "", 128, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            base.AddFldInMain("providername", ESDataTypes.eString, "", "", 128, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            base.AddFldInMain("datasource", ESDataTypes.eString, "", "", 4000, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            base.AddFldInMain("catalog", ESDataTypes.eString, "", "", 128, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        }

        protected override void GetBO_()
        {
            // Business-object loading is not offered by this class; any base path that reaches
            // GetBO_ gets a NotSupportedException.
            throw new NotSupportedException();
        }

        protected override void SetBO_()
        {
            throw new NotSupportedException();
        }



        /// <summary>
        /// 创建主库
        /// </summary>
        /// <param name="db"></param>
        /// <returns></returns>
        public override bool CreateMainDB(string db)
        {
            // Creating or dropping the main database is not supported here; both methods throw
            // instead of returning false.
            throw new NotSupportedException();
        }

        /// <summary>
        /// 主库的删除
        /// </summary>
        /// <param name="db"></param>
        public override bool DropMainDB(string db)
        {
            throw new NotSupportedException();
        }

        public override bool CheckMainDBExists(string db)
        {
            // Returns true for any name without querying the server.
            return true;
        }

        /// <summary>
        /// 检查某dbName是否有效(不区分大小写)
        /// </summary>
        /// <param name="dbName">数据库名</param>
        /// <returns></returns>
        public override bool CheckDbExists(string dbName)
        {
            // Looks the name up in master's sysdatabases and succeeds when at least one row comes
            // back. BeginTrans is never called here, so blnAutoTrans stays false when EndTrans
            // receives it in finally.
            this.ClearErr();
            bool blnAutoTrans = false;
            try
            {
                cESParams oPs = new cESParams();
                // The "=" operator turns this parameter into an equality filter on the name
                // column.
                oPs.SetText(0, "name", dbName, false, false, "=");
                IESRecordset oReSet = m_oDba.SelectTable("sysdatabases", "dbid", oPs, null, "master");
                // A non-zero errNumber on the shared accessor means the select failed; its
                // description becomes this object's error and the method returns false rather than
                // reporting a missing database.
                if (m_oDba.errNumber != 0)
                {
                    this.SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
                    return false;
                }
                if (oReSet.rowCount == 0)
                {
                    return false;
                }
                return true;

            }
            catch (Exception ex)
            {
                this.SetErr("Error in IDBM.CheckDbExists:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(blnAutoTrans);
            }
        }

        /// <summary>
        /// 还原数据库，如数据库还没有建立，将停止还原
        /// </summary>
        /// <param name="db">数据库名</param>
        /// <param name="bkPath">备份文件路径，如设为空字符串将会从链接计算</param>
        /// <param name="bkFileName">备份文件名</param>
        /// <returns>true:成功，false:失败</returns>
        public override bool RestoreDB(string db, string bkPath, string bkFileName, CESTypeConnState st, string manageTool, bool withLog = true)
        {

            // Called before the try block, so an exception from DBOnWindows reaches the caller
            // instead of being turned into SetErr. The flag selects the path separator and how
            // FileSpec joins bkPath and bkFileName.
            bool blnOnWindows = this.DBOnWindows();
            string bpChar = Pubfunc.DirectorySeparatorChar(blnOnWindows);
            string bkFullName = Pubfunc.FileSpec(bkPath, bkFileName, blnOnWindows);

            string rdbName = db;
            this.ClearErr();
            string sSql = "";
            string sSql2 = "";
            cESParams oPs = new cESParams();
            string toFileName = "";
            string toFileNameLog = "";
            string fromFileName = "";
            string fromFileNameLog = "";
            string newFileName = "";
            string oldName = "";

            try
            {
                // A second accessor built from st runs the file listing, session kills, restore
                // and owner change; the existence check and the shrink go through m_oDba instead.
                IDBAccessor dba = DBHelper.CreateDba(st);

                // Restore only overwrites an existing database; when the target is absent, SetErr
                // gets code 40800 with the name and nothing is run.
                if (!this.CheckDbExists(rdbName))
                {
                    this.SetErr(40800, rdbName);
                    return false;
                }
                // RESTORE FILELISTONLY returns one row per file stored in the backup, with
                // LogicalName, PhysicalName and Type; its row count decides which way the move
                // clauses are built.
                sSql = string.Format("restore filelistonly from disk = '{0}'", QuoteLiteral(bkFullName));
                IESRecordset oRs1 = dba.ExecQuery(sSql, oPs);
                int fileMax = oRs1.rowCount;

                // sysFiles of the target database gives the physical paths its files occupy now;
                // these are the destinations of the moves.
                IESRecordset oRs2 = dba.SelectTable("sysFiles",
                    "fileId,fileName", oPs, null, rdbName);

                // When both the backup and the target have exactly two files, the backup's data
                // and log files are moved onto the target's existing paths. Example: backup files
                // X_data (D) and X_log (L), target fileId 1 at D:\d\Y.mdf and fileId 2 at
                // D:\d\Y_log.ldf give move 'X_data' to 'D:\d\Y.mdf', move 'X_log' to
                // 'D:\d\Y_log.ldf', replace.
                if (fileMax == 2 && oRs2.rowCount == 2)
                {
                    while (!oRs2.eof)
                    {
                        // fileId 1 is taken as the data file; any other fileId is taken as the log
                        // file.
                        if (oRs2.get_fieldsInt("fileId") == 1)
                        {
                            toFileName = oRs2.get_fieldsText("fileName").Trim();
                        }
                        else
                        {
                            toFileNameLog = oRs2.get_fieldsText("fileName").Trim();
                        }
                        oRs2.MoveNext();
                    }
                    while (!oRs1.eof)
                    {
                        // Type "D" marks a data file; any other type is treated as the log file,
                        // so the last non-D row wins.
                        if (oRs1.get_fieldsText("type") == "D")
                        {
                            fromFileName = oRs1.get_fieldsText("LogicalName").Trim();
                        }
                        else
                        {
                            fromFileNameLog = oRs1.get_fieldsText("LogicalName").Trim();
                        }
                        oRs1.MoveNext();
                    }
                    // REPLACE lets the restore overwrite the existing database even though the
                    // backup may come from a database with another name.
                    sSql = string.Format("restore database {0} from disk = '{1}' with move '{2}' to '{3}' ,move '{4}' to '{5}' ,replace",
                        QuoteName(rdbName), QuoteLiteral(bkFullName), QuoteLiteral(fromFileName), QuoteLiteral(toFileName), QuoteLiteral(fromFileNameLog), QuoteLiteral(toFileNameLog));
                }
                else
                {
                    // With any other file count, the directory of the first sysFiles row is kept
                    // including its trailing separator: D:\data\Y.mdf becomes D:\data\. With no
                    // separator in the path, LastIndexOf gives -1, Remove(0) leaves an empty
                    // string and the files move to bare names.
                    newFileName = oRs2.get_fieldsText("fileName");
                    int p1 = newFileName.LastIndexOf(bpChar);
                    newFileName = newFileName.Remove(p1 + 1);
                    int i3 = 0;
                    // Each backup file adds a move clause ending in a comma, and the final "
                    // replace " completes the WITH list, so the statement is valid however many
                    // files the backup holds.
                    sSql = string.Format("restore database {0} from disk = '{1}' with ", QuoteName(rdbName), QuoteLiteral(bkFullName));
                    while (!oRs1.eof)
                    {
                        i3++;
                        fromFileName = oRs1.get_fieldsText("LogicalName").Trim();
                        oldName = oRs1.get_fieldsText("PhysicalName").Trim();
                        p1 = oldName.LastIndexOf(bpChar);
                        // Each file keeps its own file name from the backup but takes the target's
                        // directory: E:\old\X_2.ndf becomes D:\data\X_2.ndf. When the backup path
                        // uses the other separator, LastIndexOf returns -1 and the whole old path
                        // is appended.
                        oldName = newFileName + oldName.Substring(p1 + 1);
                        sSql += string.Format(" move '{0}' to '{1}', ", QuoteLiteral(fromFileName), QuoteLiteral(oldName));
                        oRs1.MoveNext();
                    }
                    sSql += " replace ";//kill不影响接下来的链接还原
                }


                // The true argument limits this to a Windows server reached through an ODBC
                // driver; in that case the statement is passed through SqlHelper._insteadQuotes
                // and then ExecSqlCmd, and the result replaces sSql.
                if (this.DBOnWindows(true))
                {
                    sSql = SqlHelper.ExecSqlCmd(SqlHelper._insteadQuotes(sSql));
                }

                // RESTORE needs exclusive access to the database, so every sp_who session on the
                // target that has a host name and is not running CHECKPOINT is killed first.
                IESRecordset oRs3 = dba.ExecQuery("sp_who", oPs);
                while (!oRs3.eof)
                {
                    // The database name is compared with ordinal, case-sensitive string equality,
                    // so a session listed under a differently cased name is not killed.
                    if (oRs3.get_fieldsText("dbName", "") == rdbName)
                    {
                        if (!string.IsNullOrEmpty(oRs3.get_fieldsText("hostName", "")))
                        {
                            if (oRs3.get_fieldsText("cmd", "").ToUpper().Trim() != "CHECKPOINT")
                            {
                                //过滤Checkpoint进程
                                sSql2 = " kill " + oRs3.get_fieldsInt("spId", 0).ToString(); 
                                dba.ExecSql(ref sSql2, oPs);
                            }
                        }
                    }
                    oRs3.MoveNext();
                }
                // The accessor's pending work is committed and its connection closed before the
                // restore statement runs.
                dba.CommitTrans();
                dba.CloseConn();

                //第一步是将数据库关闭，如果将来封装程序包，需要设置时可以不reset其他程序的链接，需要rest状态检查和其他程序的链接
                dba.ExecSql(ref sSql, oPs);
                dba.CommitTrans();

                // A non-zero errNumber after the restore and its commit ends the method with the
                // accessor's description as the error.
                if (dba.errNumber != 0)
                {
                    this.SetErr(dba.errDescription, CESEnum_ErrType.Customed);
                    return false;
                }
                dba.CloseConn();
                // The shrink runs through m_oDba, not the restore accessor, and its outcome does
                // not affect the result.
                ShrinkDataBase(rdbName);
                #region 设置数据库关闭自动压缩触发器
                dba.CommitTrans();
                dba.CloseConn();
                // The restored database gets the same AUTO_CLOSE OFF and AUTO_SHRINK OFF settings
                // that CreateDB applies to new databases.
                sSql = string.Format("ALTER DATABASE {0} SET AUTO_CLOSE OFF,AUTO_SHRINK OFF", QuoteName(rdbName));
                dba.ExecSql(ref sSql);
                dba.CommitTrans();
                #endregion

                //还原数据库的时候，可以尝试修改数据库owener
                try
                {
                    // Reads the login that owns the restored database. When it is not sa and no
                    // SQL or Windows user or group of that name exists inside the database,
                    // ownership is reassigned to that login. Any exception here is swallowed, so
                    // this step never makes the restore fail.
                    oPs.Clear();
                    oPs.SetText(0, "name", db, false, false, null);
                    oRs3 = dba.ExecQuery("SELECT SUSER_SNAME(owner_sid) AS Current_Owner_Login FROM sys.databases WHERE name = ?", oPs);
                    if (!oRs3.eof) {
                        var hostLog = oRs3.get_fieldsText(0, "");
                        // Ordinal comparison, so only the exact lowercase "sa" skips the owner
                        // handling.
                        if (String.CompareOrdinal(hostLog, "sa") != 0)
                        {
                            //不是sa的情况; 当拥有者为windowsuser或windowsGroup时候，需要自行变更到其他账号上
                            sSql = string.Format("SELECT name, type_desc FROM {0}.sys.database_principals WHERE type_desc IN ('SQL_USER','WINDOWS_USER','WINDOWS_GROUP') and name =?", QuoteName(db));
                            oPs.Clear();
                            oPs.SetText(0, "name", hostLog, false, false, null);
                            oRs3 = dba.ExecQuery(sSql, oPs);
                            // ALTER AUTHORIZATION is refused when the intended owner is already
                            // mapped to a user in that database, so the change only runs when no
                            // matching principal was found.
                            if (oRs3.eof)
                            {
                                //account doesnot exits then  修改owner为他
                                sSql = string.Format("USE {0};", QuoteName(db));
                                dba.ExecSql(ref sSql);
                                dba.CommitTrans();
                                sSql = string.Format("ALTER AUTHORIZATION ON DATABASE::{0} TO {1};", QuoteName(db), QuoteName(hostLog));
                                dba.ExecSql(ref sSql);
                                dba.CommitTrans();

                            }

                        }

                    }

                } 
                catch
                {
                    
                }
                // Reached once the restore itself has succeeded, whatever the owner step did.
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in IDBM.Restore:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }

        public override void ShrinkDataBase(string dbName)
        {
            // Target percent 0 with TRUNCATEONLY only releases free space at the end of the files
            // to the operating system; no pages are moved.
            string sSql = " DBCC SHRINKDATABASE(" + QuoteName(dbName) + ",0,TRUNCATEONLY)";
            cESParams oPs = new cESParams();
            m_oDba.ExecSql(ref sSql, oPs);
        }


        /// <summary>
        /// 判定是否空字符串是NULL
        /// </summary>
        public override bool EmptystrIsNull()
        {
            // Not supported by this class; callers get a NotSupportedException, not a false
            // result.
            throw new NotSupportedException();
        }

        /// <summary>
        /// 确定大小写敏感
        /// </summary>
        /// <returns></returns>
        public override bool CheckCaseSensitive()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// 删除一个数据库
        /// </summary>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public override bool DropDB(string dbName)
        {
            // Sends one batch that does nothing when the name is not in master..sysdatabases, so
            // dropping a missing database succeeds. Otherwise SINGLE_USER WITH ROLLBACK IMMEDIATE
            // rolls back and disconnects other sessions so the drop is not blocked.
            this.ClearErr();
            bool blnAutoTrans = false;
            try
            {
                // BeginTrans may set blnAutoTrans; the same flag must reach CommitTrans and
                // EndTrans so only a transaction started here is ended here.
                this.BeginTrans(ref blnAutoTrans);
                cESParams oPs = new cESParams();
                string sSql = "";
                string ssqlexists = "";
                ssqlexists =string.Format( "if exists(select * from master..sysdatabases where name= N'{0}') begin " ,QuoteLiteral(dbName));
                sSql = ssqlexists + string.Format(" alter database {0} set single_user with Rollback immediate ",QuoteName(dbName));
                sSql = sSql + " drop database " + QuoteName(dbName) + " end ";
                bool bln = m_oDba.ExecSql(ref sSql, oPs);
                if (!bln)
                {
                    this.SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
                    return false;
                }
                
                // The method's result is the result of the commit.
                return this.CommitTrans(ref blnAutoTrans);

            }
            catch (Exception ex)
            {
                this.SetErr("Error in IDBM.DropDB:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(blnAutoTrans);
            }
            
        }

        /// <summary>
        /// 创建库
        /// </summary>
        /// <param name="db">库名</param>
        /// <returns>操作成功为true,操作失败为false;</returns>
        public override bool CreateDB(string db, string dbPath)
        {

            this.ClearErr();
            bool blnAutoTrans = false;
            try
            {
                this.BeginTrans(ref blnAutoTrans);

                // The separator follows the server's operating system, because the file paths are
                // read by the server, not by this process.
                string bpChar = Pubfunc.DirectorySeparatorChar(this.DBOnWindows());

                // Template for the new database: a 10MB data file and a 5MB log file, each growing
                // by 5MB, with the collation name that ResourceExternal.Name returns for 40814.
                string sbsqlUpdFile = "CREATE DATABASE {0} ON(Name = {1},"
                    + "FileName = '{2}',"
                    + "Size = 10MB,FILEGROWTH =5MB)"
                    + " LOG ON(NAME = {3},"
                    + "FILENAME = '{4}',"
                    + "SIZE =5MB,"
                    + "FILEGROWTH=5MB)"
                    + " COLLATE " + ResourceExternal.Name(40814);
                // Example: db Sales with dbPath D:\data on Windows gives logical files
                // [Sales_data] and [Sales_log] at D:\data\Sales_data.mdf and
                // D:\data\Sales_log.ldf. A dbPath that ends in a separator produces a doubled one.
                string sSql = string.Format(sbsqlUpdFile, QuoteName(db), QuoteName(db + "_data"), QuoteLiteral(dbPath + bpChar + db + "_data.mdf"), QuoteName(db + "_log"), QuoteLiteral(dbPath + bpChar + db + "_log.ldf"));
                bool bln = m_oDba.ExecSql(ref sSql);
                if (!bln)
                {
                    this.SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
                    return false;
                }
                // CREATE DATABASE is committed on its own before the ALTER runs; a failed commit
                // returns false with the database possibly already created.
                if (!this.CommitTrans(ref blnAutoTrans))
                {
                    return false;
                }

                // Resetting the flag makes it describe only the second BeginTrans, which is the
                // one the finally block ends.
                blnAutoTrans = false;
                this.BeginTrans(ref blnAutoTrans);

                #region 设置自动压缩
                sSql = string.Format("ALTER DATABASE {0} SET AUTO_CLOSE OFF,AUTO_SHRINK OFF", QuoteName(db));
                bln = m_oDba.ExecSql(ref sSql);
                if (!bln)
                {
                    this.SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
                    return false;
                }
                return this.CommitTrans(ref blnAutoTrans);
                #endregion
              

            }
            catch (Exception ex)
            {
                this.SetErr("Error in IDBM.CreateDB:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(blnAutoTrans);
            }

        }


        /// <summary>
        /// 备份数据库
        /// </summary>
        /// <param name="db">数据库名</param>
        /// <param name="bkPath">备份路径</param>
        /// <param name="bkFileName">备份文件名</param>
        /// <returns>true:成功，false:失败</returns>
        public override bool BackupDB(string db, string bkPath, string bkFileName, CESTypeConnState st, string manageTool, bool withLog = true)
        {
            // Resolved outside the try, so a failure of the version query reaches the caller as an
            // exception.
            bool blnOnWindows = this.DBOnWindows();

            string bkFullName = Pubfunc.FileSpec(bkPath, bkFileName, blnOnWindows);
            bool blnAutoTrans = false;
            try
            {
                this.BeginTrans(ref blnAutoTrans);
                // WITH INIT overwrites any backup sets already in the file, so afterwards the file
                // holds only this backup.
                string sSql = string.Format(" BACKUP DATABASE {0} TO DISK = '{1}' with init ",
                    QuoteName(db), QuoteLiteral(bkFullName));
                // Same rewriting as in RestoreDB, used only for a Windows server reached through
                // ODBC.
                if (this.DBOnWindows(true))
                {
                    sSql = SqlHelper.ExecSqlCmd(SqlHelper._insteadQuotes(sSql));
                }
                bool bln = m_oDba.ExecSql(ref sSql);
                if (!bln)
                {
                    this.SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
                    return false;
                }
                // The backup is committed before verification; a failed commit returns false
                // without checking the file.
                bln = this.CommitTrans(ref blnAutoTrans);
                if (!bln)
                {
                    return false;
                }

                this.BeginTrans(ref blnAutoTrans);
                // RESTORE VERIFYONLY reads the new backup file back to check that it is readable.
                // A failed check returns false; otherwise the return value comes from the commit that follows.
                sSql = string.Format("restore verifyonly from disk = '{0}'", QuoteLiteral(bkFullName));
                bln = m_oDba.ExecSql(ref sSql);
                if (!bln)
                {
                    this.SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
                    return false;
                }
                bln = this.CommitTrans(ref blnAutoTrans);
                return bln;

            }
            catch (Exception ex)
            {
                this.SetErr("Error in IDBM.BackupDB:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(blnAutoTrans);
            }
        }

        /// <summary>
        /// 检查连接的服务器是否已经存在
        /// </summary>
        /// <param name="name">连接标识</param>
        public override bool CheckLinkSvrExists(string name, ref DBMSTypes dbmsType, ref string dataSrc, ref int port, ref string catalog)
        {
            bool bln;
            try
            {
                // Filters sysservers on an exact srvname; when GetOne fails, ThrowError raises the
                // table's error, which the catch below turns into SetErr and false.
                this.MainTable.SetFilter("srvname", name, "=", null, false);
                bln = this.MainTable.GetOne("");
                if (!bln)
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                }
                bln = false;
                // The ref outputs are only written when a row was found; otherwise the caller's
                // values stay untouched.
                bln = (this.MainTable.RecordNum > 0);
                if (bln)
                {
                    catalog = this.MainTable.GetFldValue<string>("catalog");
                    string datasource = this.MainTable.GetFldValue<string>("datasource");
                    // datasource holds host or host,port: "srv01,1433" gives dataSrc srv01 and
                    // port 1433. With no comma or more than one, port keeps its value; a
                    // non-numeric port makes int.Parse throw and the method return false.
                    string[] d = datasource.Split(',');
                    dataSrc = d[0];
                    if (d.Length == 2)
                    {
                        port = int.Parse(d[1]);
                    }
                    // Provider names are matched exactly and case-sensitively. MSDASQL, which
                    // AddLinkSrv writes for the MySQL types, reads back as dbUnKown, and an
                    // unlisted provider leaves dbmsType unchanged.
                    switch ((this.MainTable.GetFldValue<string>("providername")))
                    {
                        case "SQLOLEDB":
                            dbmsType = DBMSTypes.dbMsSql;
                            break;
                        case "Microsoft.Jet.OLEDB.4.0":
                        case "Microsoft.ACE.OLEDB.12.0":
                            dbmsType = DBMSTypes.dbAccess;
                            break;
                        case "MSDAORA":
                            dbmsType = DBMSTypes.dbOracle;
                            break;
                        case "ORAOLEDB.Oracle":
                            dbmsType = DBMSTypes.dbOracleOracleOleDb;
                            break;
                        case "Sybase.ASEOLEDBProvider":
                            dbmsType = DBMSTypes.dbSybase;
                            break;
                        case "MSDASQL":
                            dbmsType = DBMSTypes.dbUnKown;
                            break;
                        case "ASAProv.90":
                            dbmsType = DBMSTypes.dbSybaseAsaOleDb;
                            break;
                        default:
                            break;
                    }

                }
                return bln;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in IDBM.CheckLinkSvrExists:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }


        /// <summary>
        /// 在Db里移去一个连服务器的名称
        /// </summary>
        /// <param name="name">连接名</param>
        /// <returns>true:成功，false:失败</returns>
        public override bool RemoveLinkSvr(string name)
        {
            try
            {
                // A name that is not found counts as already removed and returns true; a failed
                // lookup also reaches this path, because CheckLinkSvrExists returns false then.
                cESParams oPs = new cESParams();
                DBMSTypes newDbType = DBMSTypes.dbMsSql;
                string newDataSrc = "";
                int newPort = 0;
                string newCatalog = "";
                if (!this.CheckLinkSvrExists(name, ref newDbType, ref newDataSrc, ref newPort, ref newCatalog))
                {
                    return true;
                }
                // 'droplogins' also drops the login mappings of the linked server, which
                // sp_dropserver otherwise refuses to leave behind.
                string sSql = "sp_dropserver '" + QuoteLiteral(name) + "' , 'droplogins'";
                m_oDba.ExecSql(ref sSql, oPs);
                // The result comes from the commit only.
                return m_oDba.CommitTrans();
            }
            catch (Exception ex)
            {
                this.SetErr("Error in IDBM.RemoveLinkSvr:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }

        /// <summary>
        /// 添加DB的连接服务器
        /// </summary>
        /// <param name="name">链接名</param>
        /// <param name="dbmsType">连接的数据库类型</param>
        /// <param name="dataSrc">数据源</param>
        /// <param name="port">端口</param>
        /// <param name="db">库名</param>
        /// <param name="uid">登录用户名</param>
        /// <param name="pwd">登录密码</param>
        /// <returns>true:成功，false:失败</returns>
        public override bool AddLinkSrv(string name, DBMSTypes dbmsType, string dataSrc, int port = 0, string db = "", string uid = "", string pwd = "")
        {
            try
            {
                // Each branch builds an sp_addlinkedserver call whose ? placeholders are bound by
                // position through the oPs indexes. A type with no branch adds no server but still
                // reaches the login mapping and the commit, and the method returns true.
                string sSql = "";
                cESParams oPs = new cESParams();
                if (dbmsType == DBMSTypes.dbMsSql)
                {
                    sSql = "sp_addlinkedserver @server=?,@srvproduct='',@provider='SQLOLEDB',@datasrc=?,@catalog=?";
                    oPs.SetText(0, "server", name);
                    oPs.SetText(1, "datasrc", dataSrc);
                    oPs.SetText(2, "catalog", db);
                    m_oDba.ExecSql(ref sSql, oPs);
                }
                else if (dbmsType == DBMSTypes.dbAccess)
                {
                    string provider = "";
                    // The suffix test is case-sensitive: only a lowercase ".accdb" selects the ACE
                    // provider; everything else gets the Jet provider.
                    if (dataSrc.EndsWith(".accdb"))
                    {
                        provider = "Microsoft.ACE.OLEDB.12.0";

                    }
                    else
                    {
                        provider = "Microsoft.Jet.OLEDB.4.0";
                    }
                    sSql = "sp_addlinkedserver @server = ?,@srvproduct='OLE DB Provider for Jet',@provider='" + provider + "',@datasrc=?,@catalog=?";
                    oPs.SetText(0, "name", name);
                    oPs.SetText(1, "dataSrc", dataSrc);
                    oPs.SetText(2, "catalog", db);
                    // A password is passed to the provider as a provider string; without one,
                    // @provstr is left out of the call.
                    if (!string.IsNullOrEmpty(pwd))
                    {
                        sSql += ",@provstr = ? ";
                        oPs.SetText(3, "provstr", ":pwd = " + pwd);
                    }

                    m_oDba.ExecSql(ref sSql, oPs);
                }
                else if (dbmsType == DBMSTypes.dbOracle)
                {
                    sSql = "sp_addlinkedserver @server=?,@srvproduct='Oracle',@provider='MSDAORA',@datasrc=?,@catalog=?";
                    oPs.SetText(0, "name", name);
                    oPs.SetText(1, "dataSrc", dataSrc);
                    oPs.SetText(2, "cataLog", db);
                    m_oDba.ExecSql(ref sSql, oPs);

                }
                else if (dbmsType == DBMSTypes.dbOracleOracleOleDb)
                {
                    //重要
                    sSql = "sp_MSset_oledb_prop 'ORAOLEDB.Oracle', N'AllowInProcess', 1 ";
                    // Sets the AllowInProcess and DynamicParameters properties of the
                    // ORAOLEDB.Oracle provider to 1 and commits them before the server is added.
                    m_oDba.ExecSql(ref sSql, oPs);
                    sSql = "sp_MSset_oledb_prop 'ORAOLEDB.Oracle', N'DynamicParameters', 1 ";
                    m_oDba.ExecSql(ref sSql, oPs);
                    m_oDba.CommitTrans();

                    // @location carries FetchSize=2000 as a provider setting for this server.
                    sSql = "sp_addlinkedserver @server=?,@srvproduct='Oracle',@provider='ORAOLEDB.Oracle',@datasrc=?,@catalog=?,@location=N'FetchSize=2000'";
                    oPs.SetText(0, "name", name);
                    oPs.SetText(1, "dataSrc", dataSrc);
                    oPs.SetText(2, "catalog", db);
                    m_oDba.ExecSql(ref sSql, oPs);

                    #region 参考文档 https://msdn.microsoft.com/zh-cn/library/ms175879(v=sql.110).aspx
                    // Enabling "rpc out" allows remote procedure calls to be sent through the new
                    // linked server. oPs is cleared because this call binds only the server name.
                    sSql = "sp_serveroption @server=?, @optname=N'rpc out', @optvalue=N'true'";
                    oPs.Clear();
                    oPs.SetText(0, "name", name);
                    m_oDba.ExecSql(ref sSql, oPs);
                    #endregion

                }
                else if (dbmsType == DBMSTypes.dbSybase)
                {
                #region Sybase ASE OLEDB部分
                    int p2 = 0;
                    // A port of 0 falls back to 5000, so port 0 ends the provider string with
                    // "Server Port Address = 5000".
                    p2 = port == 0 ? 5000 : port;
                    string conStrOleDB = "Provider=Sybase.ASEOLEDBProvider;";
                    // Without a user ID the provider string uses sa with an empty password.
                    if (!string.IsNullOrEmpty(uid))
                    {
                        conStrOleDB += " User ID = " + uid + ";pwd = " + pwd + ";";
                    }
                    else
                    {
                        conStrOleDB += "User ID = sa;pwd=;";
                    }
                    conStrOleDB += "Persist Security Info=False;";
                    conStrOleDB = conStrOleDB + "Server Name = " + dataSrc + ";";
                    conStrOleDB = conStrOleDB + "Server Port Address = " + p2;
                    // For this provider @datasrc and @location are null; host, port and
                    // credentials travel only in the provider string bound to @provstr.
                    sSql = "sp_addlinkedserver @server=?,@srvproduct='',";
                    sSql += "@provider='Sybase.ASEOLEDBProvider',";
                    sSql += "@datasrc=null,@location=null,";
                    sSql += "@provstr=?,@catalog=?";
                    oPs.SetText(0, "name", name);
                    oPs.SetText(1, "provstr", conStrOleDB);
                    oPs.SetText(2, "cataLog", db);
                    m_oDba.ExecSql(ref sSql, oPs);
                #endregion
                }
                else if (dbmsType == DBMSTypes.dbMySql || dbmsType == DBMSTypes.dbMySql5 || dbmsType == DBMSTypes.dbMySql4 || dbmsType == DBMSTypes.dbMySql3 || dbmsType == DBMSTypes.dbMaria)
                {
                    sSql = "sp_addlinkedserver @server=?,@srvproduct='',@provider=MSDASQL,@datasrc=?,@catalog=?";
                    oPs.SetText(0, "name", name);
                    oPs.SetText(1, "dataSrc", dataSrc);
                    // dbMySql and dbMySql4 get an empty catalog; the other MySQL types and dbMaria
                    // get db.
                    oPs.SetText(2, "catalog", dbmsType == DBMSTypes.dbMySql || dbmsType == DBMSTypes.dbMySql4 ? "" : db);
                    m_oDba.ExecSql(ref sSql, oPs);

                }
                else if (dbmsType == DBMSTypes.dbSybaseAsaOleDb)
                {
                    //指定端口会失败，分离库后会连，关闭会更失败
                    sSql = "sp_addlinkedserver @server=?,@srvproduct='',@provider='ASAProv.90',@datasrc=?";
                    oPs.SetText(0, "name", name);
                    oPs.SetText(1, "dataSrc", dataSrc);
                    dba.ExecSql(ref sSql, oPs);

                }

                // With @locallogin NULL and @useself False, every local login connects to the
                // linked server with the given remote user and password.
                if (!string.IsNullOrEmpty(uid))
                {
                    sSql = "sp_addlinkedsrvlogin @rmtsrvname = ?, @useself = 'False', @locallogin = NULL, @rmtuser = ?, @rmtpassword = ?";
                    oPs.Clear();
                    oPs.SetText(0, "name", name);
                    oPs.SetText(1, "uid", uid);
                    oPs.SetText(2, "pwd", pwd);
                    m_oDba.ExecSql(ref sSql, oPs);
                }
                // All calls of the chosen branch and the login mapping are committed together at
                // the end.
                m_oDba.CommitTrans();
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in IDBM.AddLinkSrv:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }

        /// <summary>
        /// 获取数据库的兼容性版本数据
        /// </summary>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public override int GetDbCompatibilityLevel(string dbName)
        {
            // Returns sys.databases.compatibility_level for the name, or 0 when no row matches or
            // the query throws; only the error state tells these two cases apart.
            this.ClearErr();
            try
            {
                cESParams oPs = new cESParams();
                oPs.SetText(0, "name", dbName);
                string sSql = "select compatibility_level from sys.databases where name=?";
                IESRecordset oRs = m_oDba.ExecQuery(sSql, oPs);

                if (oRs.rowCount > 0)
                {
                    return oRs.get_fieldsInt("compatibility_level", 0);
                }
            }
            catch (Exception ex)
            {
                this.SetErr("Error in IDBM.GetDbCompatibilityLevel:" + ex.Message, CESEnum_ErrType.Customed);
            }
            return 0;
        }



        /// <summary>
        /// 获取数据库的版本数据
        /// </summary>
        /// <param name="vers"></param>
        /// <param name="ver"></param>
        /// <returns></returns>
        public override bool GetVersion(ref string vers, ref long ver)
        {
            try
            {
                cESParams oPs = new cESParams();
                // SERVERPROPERTY('productversion') returns a dotted string; the text before the
                // first dot becomes the numeric major version. Example: "15.0.2000.5" gives vers
                // "15.0.2000.5" and ver 15.
                IESRecordset oRs = dba.ExecQuery("select cast(serverproperty('productversion') as nvarchar)", oPs);
                vers = oRs.get_fieldsText(0, "");

                int p1 = vers.IndexOf('.');
                if (p1 >= -1)
                {
                    string v = vers.Substring(0, p1);
                    // ver is only written when the leading part is numeric; otherwise it keeps the
                    // caller's value.
                    if (Pubfunc.IsNumeric(v))
                    {
                        ver = long.Parse(v);
                    }
                }
                // The empty using block only disposes the recordset.
                using (oRs)
                {

                }
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// 执行SQL脚本文件
        /// </summary>
        /// <param name="scriptFile">脚本的文件名（包括路经）</param>
        public override void ExecScriptFile(string dbName, string scriptFile, string uid, string pwd)
        {
            // Forwards to the five-argument overload with "go" as the fifth argument.
            ExecScriptFile(dbName, scriptFile, uid, pwd, "go");
        }

        public override bool GetDBList(ref string dbInfos, string exceptDBs = "", bool exceptSysDB = true)
        {
            // dbInfos is reset first, so a failure leaves it empty.
            ClearErr();
            dbInfos = "";
            try
            {
                int i = 0;
                cESParams oPs = new cESParams();
                if (exceptSysDB)
                {
                    // The four system databases have dbid 1 to 4, so dbid > 4 keeps only user
                    // databases.
                    oPs.SetInt(i, "dbid", 4, false, ">");
                    i++;
                }
                if (!string.IsNullOrEmpty(exceptDBs))
                {
                    // Each comma-separated name adds a "<>" filter at the next index. Example:
                    // exceptSysDB true with exceptDBs "a,b" binds dbid>4 at 0, name<>a at 1,
                    // name<>b at 2 and the filename filter at 3. Names are not trimmed, so "a, b"
                    // excludes " b".
                    foreach (string dbName in exceptDBs.Split(','))
                    {
                        oPs.SetText(i, "name", dbName, false, false, "<>");
                        i++;
                    }
                }
                // Rows with an empty filename are always excluded.
                oPs.SetText(i, "filename", "", false, false, "<>");
                i++;

                IESRecordset oRs = m_oDba.SelectTable("sysdatabases",
                    "name,filename",
                    oPs, null, "master");

                if (m_oDba.errNumber != 0)
                {
                    this.SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
                    return false;
                }
                bool blnOnWindows = DBOnWindows();
                while (!oRs.eof)
                {
                    // Each database is appended as "name|path", where the path comes from
                    // GetPureFilePath applied to its file name using the server's separator rules.
                    Pubfunc.f_appItemToList(oRs.get_fieldsText(0, "") + "|" + Pubfunc.GetPureFilePath(oRs.get_fieldsText(1, ""), blnOnWindows), ref dbInfos);
                    oRs.MoveNext();
                }
                return true;
            }
            catch (Exception ex)
            {
                SetErr("Error in IDBM.GetDBList:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }

        }

        /// <summary>
        /// 数据库是否是运行在WINDOWS环境下
        /// </summary>
        /// <returns></returns>
        public override bool DBOnWindows(bool checkIsOdbc = false)
        {
            try
            {
                // @@version contains "on Windows" for servers running on Windows; the text is
                // lowercased before the search. The query runs on every call, so each call costs a
                // round trip.
                string sSql = "select @@version as version";//Microsoft SQL Server 2000 - Intel X86
                cESParams oPs = new cESParams();
                IESRecordset oRs = dba.ExecQuery(sSql, oPs);

                using (oRs)
                {
                    // With checkIsOdbc true, the result also requires the connection's driver type
                    // to be odbc; with false, only the operating system matters.
                    return (oRs.get_fieldsText(0, "").ToLower().IndexOf("on windows") > -1) && (!checkIsOdbc || (m_oConnState.dbDriverType == EnumDriverType.odbc));
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public override CesEnum_DBCompatibilityMode GetDBCompMode()
        {
            // Delegates to DBHelper with this object's accessor.
            return DBHelper.GetDBCompMode(this.m_oDba);
        }

        /// <summary>
        /// 修改schemaName的名称
        /// </summary>
        /// <param name="oldName"></param>
        /// <param name="newName"></param>
        /// <returns></returns>
        public override bool ModifySchemaName(string oldName, string newName)
        {
            // Not implemented; every call throws.
            throw new Exception("未实现");
        }

        /// <summary>
        /// 将标识符用方括号括起并转义
        /// </summary>
        private static string QuoteName(string name)
        {
            // Closing brackets are doubled as T-SQL requires inside brackets: "a]b" becomes
            // "[a]]b]", and null becomes "[]".
            return "[" + (name ?? "").Replace("]", "]]") + "]";
        }

        /// <summary>
        /// 转义字符串常量中的单引号
        /// </summary>
        private static string QuoteLiteral(string value)
        {
            // Only doubles single quotes, so the caller supplies the surrounding quotes: it's
            // becomes it''s, and null becomes an empty string.
            return (value ?? "").Replace("'", "''");
        }
    }
}
