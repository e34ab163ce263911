/*
 * Creates, drops, backs up and restores SQL Server databases, reads server and database details,
 * runs script files, and adds or removes linked servers, all through the accessors inherited from
 * BOSet. The constructor maps the master sysservers table. CheckLinkSvrExists reads linked-server
 * rows through that mapping, and RemoveLinkSvr depends on that lookup before it drops a server.
 * CreateDB, DropDB and BackupDB wrap their statements in the base BeginTrans/CommitTrans/EndTrans
 * bracket. RestoreDB first requires the target database to exist through CheckDbExists, then calls
 * ShrinkDataBase after the restore. Database names and file paths placed into SQL text go through
 * QuoteLiteral or QuoteName, while linked-server calls pass values as positional parameters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CLDBCommon;
using System.IO;

/// <summary>
/// this class is used to manager the database.
/// </summary>
public class cIDBM : BOSet
{
    /// <summary>
    /// Construction sets up the sysservers mapping right away through Init_, so CheckLinkSvrExists
    /// and RemoveLinkSvr can use MainTable with no further setup.
    /// </summary>
    public cIDBM()
        : base()
    {
        Init_();
    }
    /// <summary>
    /// Maps the main table to sysservers in the master database and declares six of its columns;
    /// CheckLinkSvrExists later reads srvname, datasource, providername and catalog from the row
    /// this mapping loads.
    /// </summary>
    protected override void Init_()
    {
        SetMainTable("sysservers", "", "", "", "", "master");
        AddFldInMain("srvid", ESDataTypes.ESDT_Int, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("srvname", ESDataTypes.ESDT_Varchar, "", "", 128, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("srvproduct", ESDataTypes.ESDT_Varchar, "", "", 128, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("providername", ESDataTypes.ESDT_Varchar, "", "", 128, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("datasource", ESDataTypes.ESDT_Varchar, "", "", 4000, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("catalog", ESDataTypes.ESDT_Varchar, "", "", 128, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
    }
    /// <summary>
    /// this function is define by cIDBM
    /// </summary>
    protected override void GetBO_()
    {
    }

    /// <summary>
    /// this function is define by cIDBM
    /// </summary>
    protected override void SetBO_()
    {
    }

    //escape a value written inside a sql string literal
    private static string QuoteLiteral(string value)
    {
        // A null value becomes an empty string, and each single quote is doubled so the value
        // cannot end the surrounding literal; for example a'b becomes a''b.
        return value == null ? "" : value.Replace("'", "''");
    }

    //escape a value written as a sql identifier
    private static string QuoteName(string value)
    {
        // Wraps the value in square brackets and doubles each closing bracket; x]y becomes [x]]y],
        // and null becomes [].
        return "[" + (value ?? "").Replace("]", "]]") + "]";
    }

    /// <summary>
    /// if database has exists?
    /// </summary>
    /// <param name="dbName">db name that possable exists</param>
    /// <returns>result</returns>
    public bool CheckDbExists(string dbName)
    {
        // Returns true only when master's sysdatabases holds a row for the name; a query error is
        // recorded with SetErr and also returns false, so callers must read the error state to
        // tell a missing database from a failed lookup.
        ClearErr();
        bool cRet = false;
        try
        {
            cESParams oPams = new cESParams();
            // The name reaches the query as an equality filter value rather than as SQL text, so
            // no quoting is needed here.
            oPams.SetText(0, "name", dbName, false, false, "=");
            IESRecordset oRds = this.m_oDba.SelectTable("sysdatabases", "dbid", oPams, null, "master", null);
            if (this.m_oDba.errNumber != 0)
            {
                SetErr(this.m_oDba.errDescription, CESEnum_ErrType.Customed, "");
                return false;
            }
            if (oRds.rowCount == 0)
            {
                return false;
            }

            return true;
        }
        catch (Exception eError)
        {
            SetErr("Error in IDBM.CheckDbExists:" + eError.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(cRet);
        }
    }
    /// <summary>
    /// restore database
    /// </summary>
    /// <param name="dbName">db name that preper restore</param>
    /// <param name="bkFile">the file that containing backup data</param>
    /// <returns>the result</returns>
    public bool RestoreDB(string dbName, string bkFile)
    {
        // Restores a backup file over an existing database. It reads the backup's file list and
        // the target's current files, and builds a RESTORE WITH MOVE and REPLACE statement so the
        // restored files land in the target's locations. It then ends other sessions on the
        // target, runs the restore, shrinks the database and turns off auto-close and auto-shrink.
        ClearErr();
        string sSql = "";
        
        try
        {

            //full database properties
            string sPrimaryPath = "";
            string sLogPath = "";
            string sPrimaryDataName = "";
            string sLogName = "";
            string sPrimaryDataName1 = "";
            string sLogName1 = "";
            string sTempPath = "";

            //get database low permission account
            cESParams oCesPam = new cESParams();

            // The restore steps run on a separate accessor created from the current connection
            // state, while ShrinkDataBase still goes through m_oDba.
            IDBAccessor odba = DBHelper.CreateDba(m_oConnState, "");

            //when the object database not exists,throw exception
            if (!this.CheckDbExists(dbName))
            {
                // The target must already exist, because its sysFiles rows supply the destination
                // paths; a missing database sets error 40800 with the name as its argument, and no
                // restore statement is built.
                SetErr(40800, new string[] { dbName });
                return false;
            }

            //get backup info of file 
            //example: RESTORE FILELISTONLY FROM DISK = 'c:\admin.bak';
            sSql = string.Format("restore filelistonly from disk = '{0}'", QuoteLiteral(bkFile));
            // RESTORE FILELISTONLY returns one row per file in the backup, with the LogicalName,
            // PhysicalName and type columns that the loops below read.
            IESRecordset oRdsOri = odba.ExecQuery(sSql, oCesPam, null);

            int iFile = oRdsOri.rowCount;

            //get primary and log file infos
            IESRecordset oRdsDesFile = odba.SelectTable(
                "sysFiles", "fileId,fileName", oCesPam, null, dbName);

            //bool variable,it is useful when restore
            bool bMove = iFile == 2 && oRdsDesFile.rowCount == 2;

            //when restore db,build sentece by filelilst
            if (bMove)
            {
                // In sysFiles, fileId 1 is taken as the primary data file; every other row
                // overwrites sLogPath, so with two rows the non-primary file's path ends up there.
                for (; !oRdsDesFile.eof; oRdsDesFile.MoveNext())
                {
                    //check whether database file
                    if (oRdsDesFile.GetFieldInt("fileId", 0) == 1)
                    {
                        sPrimaryPath = oRdsDesFile.GetFieldText(
                            "fileName", null).Trim();
                    }
                    else
                    {
                        sLogPath = oRdsDesFile.GetFieldText(
                            "fileName", null).Trim();
                    }
                }
                // Backup rows of type D give the data logical name, and every other type is
                // treated as the log, so the two names pair with the two paths found above.
                for (; !oRdsOri.eof; oRdsOri.MoveNext())
                {
                    //check whether database logical filename
                    if (oRdsOri.GetFieldText("type", null) == "D")
                    {
                        sPrimaryDataName = oRdsOri.GetFieldText(
                            "LogicalName", null).Trim();
                    }
                    else
                    {
                        sLogName = oRdsOri.GetFieldText(
                            "LogicalName", null).Trim();
                    }
                }

                // Each MOVE clause relocates one logical file to a physical path, and REPLACE lets
                // the restore overwrite the existing database of that name.
                sSql = string.Format(
                    "restore database {0} from disk = '{1}' " +
                    "with move '{2}' to '{3}' ," +
                    "move '{4}' to '{5}' ," +
                    "replace",
                    QuoteName(dbName), QuoteLiteral(bkFile),
                    QuoteLiteral(sPrimaryDataName), QuoteLiteral(sPrimaryPath),
                    QuoteLiteral(sLogName), QuoteLiteral(sLogPath));
            }
            else
            {
                //if not ,build sentence by ori physicalName
                //exist file may have different location with file in backup file
                //so here,use default primary file path
                int iIndex;
                string sPhyName;


                // Only the current row of sysFiles is read, which right after SelectTable is its
                // first row; that file's directory becomes the destination for every file in the
                // backup.
                sPhyName = oRdsDesFile.GetFieldText("fileName", null);
                iIndex = sPhyName.LastIndexOf("\\");
                // Remove keeps the text up to and including the last backslash, so D:\data\x.mdf
                // gives D:\data\ with its trailing separator.
                sPhyName = sPhyName.Remove(iIndex + 1);

                int iCunt = 0;
                //build restore sentence
                sSql = string.Format(
                    "restore database {0} from disk = '{1}' with ",
                    QuoteName(dbName), QuoteLiteral(bkFile));

                for (; !oRdsOri.eof; oRdsOri.MoveNext())
                {
                    iCunt++;
                    sPrimaryDataName1 = oRdsOri.GetFieldText(
                        "LogicalName", null).Trim();
                    sTempPath = oRdsOri.GetFieldText("PhysicalName", null).Trim();
                    iIndex = sTempPath.LastIndexOf("\\");
                    // Each backup file keeps its own file name but takes the target directory;
                    // with the directory above, a PhysicalName of C:\old\y_log.ldf becomes
                    // D:\data\y_log.ldf.
                    sTempPath = sPhyName + sTempPath.Substring(iIndex + 1);
                    //format sentence
                    sSql += string.Format(
                        " move '{0}' to '{1}', ",
                        QuoteLiteral(sPrimaryDataName1), QuoteLiteral(sTempPath));
                }
                // Every MOVE clause ends with a comma, so appending REPLACE completes the WITH
                // option list.
                sSql += " replace ";
            }

            //kill other process,note: this must call before restore sentence
            IESRecordset oRds = odba.ExecQuery("sp_who", oCesPam, null);

            // sp_who lists sessions; each one on the target database with a non-empty host name
            // and a command other than CHECKPOINT is ended with KILL, because a restore needs the
            // database free of other connections.
            for (; !oRds.eof; oRds.MoveNext())
            {
                if (oRds.GetFieldText("dbName", "") == dbName
                    && !string.IsNullOrEmpty(oRds.GetFieldText("hostName", ""))
                    && oRds.GetFieldText("cmd", "").ToUpper().Trim() != "CHECKPOINT")
                {
                    // The session id is read as an integer and formatted, so only a number is
                    // appended to the KILL text.
                    string sCmd = " kill " + oRds.GetFieldInt("spId", 0).ToString();

                    odba.ExecSql(ref sCmd, oCesPam, null, false);
                }
            }
            // Committing and closing here finishes the kill statements before the restore
            // statement runs on the same accessor object.
            odba.CommitTrans();
            odba.CloseConn();

            //execute recover sentence
            odba.ExecSql(ref sSql, oCesPam, null, false);

            //process exception
            odba.CommitTrans();

            // The restore is judged by odba.errNumber after the commit; a nonzero number returns
            // false before any shrink or option change.
            if (odba.errNumber != 0)
            {
                SetErr(this.m_oDba.errDescription, CESEnum_ErrType.Customed, "");
                return false;
            }
            odba.CloseConn();
            // After a successful restore the database is shrunk, then auto-close and auto-shrink
            // are switched off, the same options CreateDB sets on new databases.
            ShrinkDataBase(dbName);
            //process exception
            odba.CommitTrans();
            odba.CloseConn();
            //change database shrink strategy
            sSql = string.Format(
                "ALTER DATABASE {0} SET " +
                "AUTO_CLOSE OFF,AUTO_SHRINK OFF", QuoteName(dbName));
            odba.ExecSql(ref sSql, null, null, false);
            //process exception
            odba.CommitTrans();
            return true;
        }
        catch (Exception eError)
        {
            SetErr("Error in IDBM.Restore:" + eError.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }
    //object is shrink database
    public void ShrinkDataBase(string dbName)
    {
        // DBCC SHRINKDATABASE with target 0 and TRUNCATEONLY releases unused space at the end of
        // the files without moving pages; the name is bracket-quoted.
        string sql = " DBCC SHRINKDATABASE(" + QuoteName(dbName) + ",0,TRUNCATEONLY)";
        cESParams oText = new cESParams();
        this.m_oDba.ExecSql(ref sql, oText, null, false);
    }
    /// <summary>
    /// drop database
    /// </summary>
    /// <param name="dbName">object database name</param>
    /// <returns>result</returns>
    public bool DropDB(string dbName)
    {
        // Drops the database inside the base transaction bracket; EndTrans in finally runs on
        // every path, including the early returns.
        ClearErr();
        bool bRet = false;
        try
        {
            BeginTrans(ref bRet);
            cESParams oCesPam = new cESParams();
            string sSql1 = "";
            string sConfirm = "";
            // The existence check and the drop form one batch, so a name absent from sysdatabases
            // runs nothing and still counts as success; the name is quoted as a literal for the
            // check and as an identifier for ALTER and DROP.
            sConfirm = string.Format("if exists(select * from master..sysdatabases where name= '{0}') begin ", QuoteLiteral(dbName));

            //close this database other links, then drop database
            sSql1 = sConfirm + string.Format(" alter database {0} set single_user with Rollback immediate ", QuoteName(dbName));
            sSql1 = sSql1 + " drop database " + QuoteName(dbName) + " end ";
            bool bResult = this.m_oDba.ExecSql(ref sSql1, oCesPam, null, false);
            //if falid
            if (!bResult)
            {
                SetErr(this.m_oDba.errDescription, CESEnum_ErrType.Customed, "");
                return false;
            }
            return CommitTrans(ref bRet);
        }
        catch (Exception eError)
        {
            SetErr("Error in IDBM.DropDB:" + eError.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bRet);
        }
    }
    /// <summary>
    /// create database
    /// </summary>
    /// <param name="db">object name</param>
    /// <param name="dbPath">project path of this database</param>
    /// <returns>the result of create operation</returns>
    public bool CreateDB(string db, string dbPath)
    {
        ClearErr();
        bool bRemain = false;
        string sSql;
        try
        {
            //transance
            BeginTrans(ref bRemain);

            //build database
            sSql = string.Format("CREATE DATABASE {0} ON" +
                "(Name = {1},FileName = '{2}',Size = 10MB,FILEGROWTH =5MB)" +
                " LOG ON(NAME = {3},FILENAME = '{4}',SIZE =5MB,FILEGROWTH=5MB) COLLATE " + ResourceExternal.Name(40814),
                QuoteName(db), QuoteName(db + "_data"),
                QuoteLiteral(dbPath + "\\" + db + "_data.mdf"),
                QuoteName(db + "_log"),
                QuoteLiteral(dbPath + "\\" + db + "_log.ldf"));
                
            bool bRet = this.m_oDba.ExecSql(ref sSql, null, null, false);
            if (!bRet)
            {
                SetErr(this.m_oDba.errDescription, CESEnum_ErrType.Customed, "");
                return false;
            }

            //change database shrink strategy
            sSql = string.Format(
                "ALTER DATABASE {0} SET " +
                "AUTO_CLOSE OFF,AUTO_SHRINK OFF", QuoteName(db));
            // If setting these options fails, the method returns false after the CREATE DATABASE
            // has already run.
            bRet = this.m_oDba.ExecSql(ref sSql, null, null, false);
            if (!bRet)
            {
                SetErr(this.m_oDba.errDescription, CESEnum_ErrType.Customed, "");
                return false;
            }
            return CommitTrans(ref bRemain);
        }
        catch (Exception eError)
        {
            SetErr("Error in IDBM.CreateDB:" + eError.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bRemain);
        }
    }
    /// <summary>
    /// backup database
    /// </summary>
    /// <param name="db">object database name</param>
    /// <param name="bkFile">backup file which will be save as</param>
    /// <returns>the result of backup operation</returns>
    public bool BackupDB(string db, string bkFile)
    {
        // Backs up and then verifies the file in two separate transactions; the backup is
        // committed before RESTORE VERIFYONLY reads the file, so a failed verification returns
        // false with the file already written.
        bool bRet = false;
        try
        {
            //active transance
            BeginTrans(ref bRet);
            // WITH INIT overwrites any backup sets already in the file, so afterwards the file
            // holds only this backup.
            string sSql = string.Format(
                " BACKUP DATABASE {0} TO " +
                "DISK = '{1}' with init ", QuoteName(db), QuoteLiteral(bkFile));
            bool sResult = this.m_oDba.ExecSql(
                ref sSql, null, null, false);
            if (!sResult)
            {
                SetErr(this.m_oDba.errDescription, CESEnum_ErrType.Customed, "");
                return false;
            }

            //commit transance
            sResult = CommitTrans(ref bRet);
            if (!sResult)
            {
                return false;
            }

            //verify backup file
            BeginTrans(ref bRet);
            sSql = string.Format(
                "restore verifyonly from disk = '{0}'", QuoteLiteral(bkFile));
            if (!this.m_oDba.ExecSql(ref sSql, null, null, false))
            {
                SetErr(this.m_oDba.errDescription, CESEnum_ErrType.Customed, "");
                return false;
            }
            return CommitTrans(ref bRet);
        }
        catch (Exception eError)
        {
            SetErr("Error in IDBM.InitDB:" + eError.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bRet);
        }
    }
    /// <summary>
    /// link server if exists?
    /// </summary>
    /// <param name="name">server name that possable exists</param>
    /// <returns>result</returns>
    public bool CheckLinkSvrExists(string name, ref DBMSTypes dbmsType, ref string dataSrc, ref int port, ref string catalog)
    {
        // When a sysservers row matches the name, the ref arguments are filled from it; when none
        // matches, they keep the values the caller passed in.
        try
        {
            // GetOne loads the rows matching the srvname filter into MainTable, and a load failure
            // goes to ThrowError with MainTable's error info.
            this.MainTable.SetFilter("srvname", name, "=", null);
            bool b = this.MainTable.GetOne("", false);
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            bool bRet = false;
            // RecordNum greater than zero is the existence answer; RemoveLinkSvr also reads
            // RecordNum after this call.
            bRet = this.MainTable.RecordNum > 0;
            if (bRet)
            {
                catalog = this.MainTable.GetFldValue<string>("catalog", 0);
                //dataSrc
                //Sybase:IP,port
                //Other Provider,dataSrc
                string strDataSrc = this.MainTable.GetFldValue<string>("datasource", 0);
                // The datasource column holds either a plain data source or host,port. For
                // example, host,5000 gives dataSrc host and port 5000, and a value without a comma
                // leaves port unchanged. With more than one comma, port also stays unchanged and
                // dataSrc takes the first part. A non-numeric port makes int.Parse throw, which
                // ends in the catch and a false result.
                string[] split = strDataSrc.Split(',');
                dataSrc = split[0];
                if (split.Length == 2)
                {
                    port = int.Parse(split[1]);
                }

                // Maps the stored provider name back to a DBMSTypes value, mirroring the providers
                // AddLinkSrv writes; a provider not listed leaves dbmsType as passed in.
                switch (this.MainTable.GetFldValue<string>("providername", 0))
                {
                    case "SQLOLEDB":
                        dbmsType = DBMSTypes.DBMS_MSServer;
                        break;
                    case "Microsoft.ACE.OLEDB.12.0":
                    case "Microsoft.Jet.OLEDB.4.0":
                        dbmsType = DBMSTypes.DBMS_Access;
                        break;
                    case "MSDAORA": dbmsType = DBMSTypes.DBMS_Oracle; break;
                    case "ORAOLEDB.Oracle": dbmsType = DBMSTypes.DBMS_Oracle10; break;
                    case "Sybase.ASEOLEDBProvider": dbmsType = DBMSTypes.DBMS_Sybase; break;
                    case "MSDASQL": dbmsType = DBMSTypes.DBMS_ODBC; break;
                    case "ASAProv.90": dbmsType = DBMSTypes.DBMS_Txt; break;
                }
            }

            return bRet;
        }
        catch (Exception eError)
        {
            SetErr("Error in IDBM.CheckLinkSvrExists:" + eError.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    public bool FdsIsODBC(DBMSTypes dbmsType)
    {
        // Returns true only for DBMS_MSServer2003, DBMS_MSServer2005, DBMS_MSServer2008 and
        // DBMS_MSServer2012; every other value, DBMS_MSServer2014 included, gives false.
        if (dbmsType == DBMSTypes.DBMS_MSServer2003)
        {
            return true;
        }
        else if (dbmsType == DBMSTypes.DBMS_MSServer2005)
        {
            return true;
        }
        else if (dbmsType == DBMSTypes.DBMS_MSServer2008)
        {
            return true;
        }
        else if (dbmsType == DBMSTypes.DBMS_MSServer2012)
        {
            return true;
        }
        else
        {
            return false;
        }
    }

    public bool RemoveLinkSvr(string name)
    {
        try
        {
            cESParams oPams = new cESParams();
            DBMSTypes dbmsType = DBMSTypes.DBMS_MSServer;
            string dataSrc = "";
            int prot = 0;
            string catalog = "";
            // Only existence matters here, and the ref results are ignored; when the lookup
            // reports no server and MainTable holds no row, there is nothing to drop and the call
            // counts as success.
            if (!CheckLinkSvrExists(name, ref dbmsType, ref dataSrc, ref prot, ref catalog)
                && this.MainTable.RecordNum == 0)
            {
                return true;
            }
            // The droplogins option makes sp_dropserver also remove the remote login mappings,
            // such as those AddLinkSrv adds, before dropping the server.
            string strSql = "sp_dropserver ? , 'droplogins'";
            oPams.SetText(0, "name", name);
            m_oDba.ExecSql(ref strSql, oPams, null, false);
            // The value returned is the commit's result.
            return m_oDba.CommitTrans();
        }
        catch (Exception eError)
        {
            SetErr("Error in IDBM.RemoveLinkSvr:" + eError.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }
    /// <summary>
    /// Registers a linked server with sp_addlinkedserver, using a provider chosen by dbmsType, and
    /// passes values as positional parameters in the order they are set. It then adds a remote
    /// login mapping when uid is given and commits on m_oDba. A dbmsType with no branch below adds
    /// no server but still reaches the login step.
    /// </summary>
    public bool AddLinkSrv(string name, DBMSTypes dbmsType, string dataSrc, int port = 0, string db = "", string uid = "", string pwd = "")
    {
        try
        {
            string sSql = "";
            cESParams oPams = new cESParams();
            if (dbmsType == DBMSTypes.DBMS_MSServer)
            {
                sSql = "sp_addlinkedserver @server=?,@srvproduct='',@provider='SQLOLEDB',@datasrc=?,@catalog=?";
                oPams.SetText(0, "server", name);
                oPams.SetText(1, "datasrc", dataSrc);
                oPams.SetText(2, "catalog", db);
                m_oDba.ExecSql(ref sSql, oPams, null, false);
            }
            else if (dbmsType == DBMSTypes.DBMS_Access)
            {
                //detect accessdb access access2007 
                //Microsoft.ACE.OLEDB.12.0
                //Microsoft.Jet.OLEDB.4.0
                string provider = "";
                // A data source ending in .accdb selects the first provider string, and anything
                // else selects the second; the chosen name is written into the SQL text, and
                // CheckLinkSvrExists maps either one back to DBMS_Access.
                if (dataSrc.EndsWith(".accdb"))
                {
                    provider = "Microsoft.ACE.OLEDB.12.0";
                }
                else
                {
                    provider = "Microsoft.Jet.OLEDB.4.0";
                }

                sSql = "sp_addlinkedserver @server = ?,@srvproduct='OLE DB Provider for Jet',@provider='" + provider + "',@datasrc=?,@catalog=?";
                oPams.SetText(0, "name", name);
                oPams.SetText(1, "dataSrc", dataSrc);
                oPams.SetText(2, "catalog", db);

                // A password travels only inside the provider string, as the text :pwd = followed
                // by the password, added as a fourth parameter.
                if (!string.IsNullOrEmpty(pwd))
                {
                    //accessdb pwd
                    sSql += ",@provstr = ? ";
                    oPams.SetText(3, "provstr", ":pwd = " + pwd);
                }
                m_oDba.ExecSql(ref sSql, oPams, null, false);
            }
            else if (dbmsType == DBMSTypes.DBMS_Oracle)
            {
                sSql = "sp_addlinkedserver @server=?,@srvproduct='Oracle',@provider='MSDAORA',@datasrc=?,@catalog=?";
                oPams.SetText(0, "name", name);
                oPams.SetText(1, "dataSrc", dataSrc);
                oPams.SetText(2, "cataLog", db);
                m_oDba.ExecSql(ref sSql, oPams, null, false);
            }
            else if (dbmsType == DBMSTypes.DBMS_Oracle10)
            {
                // For this type, two provider options are set and committed before the server is
                // added with a FetchSize location. rpc out is then enabled, with oPams cleared
                // first because sp_serveroption takes only the server name as a parameter.
                sSql = "sp_MSset_oledb_prop 'ORAOLEDB.Oracle', N'AllowInProcess', 1 ";
                m_oDba.ExecSql(ref sSql, oPams, null, false);
                sSql = "sp_MSset_oledb_prop 'ORAOLEDB.Oracle', N'DynamicParameters', 1 ";
                m_oDba.ExecSql(ref sSql, oPams, null, false);
                m_oDba.CommitTrans();

                sSql = "sp_addlinkedserver @server=?,@srvproduct='Oracle',@provider='ORAOLEDB.Oracle',@datasrc=?,@catalog=?,@location=N'FetchSize=2000'";
                oPams.SetText(0, "name", name);
                oPams.SetText(1, "dataSrc", dataSrc);
                oPams.SetText(2, "catalog", db);
                m_oDba.ExecSql(ref sSql, oPams, null, false);
                sSql = "sp_serveroption @server=?, @optname=N'rpc out', @optvalue=N'true'";
                oPams.Clear();
                oPams.SetText(0, "name", name);
                m_oDba.ExecSql(ref sSql, oPams, null, false);
            }
            else if (dbmsType == DBMSTypes.DBMS_Sybase)
            {
                int iPort = 0;
                // Port 0 means the default 5000; for example, dataSrc host with port 0 ends the
                // provider string with Server Name = host;Server Port Address = 5000.
                iPort = port == 0 ? 5000 : port;
                string provStr = "Provider=Sybase.ASEOLEDBProvider;";
                // With no uid, the provider string falls back to the fixed User ID written in the
                // else branch instead of the caller's credentials.
                if (!string.IsNullOrEmpty(uid))
                {
                    provStr += " User ID = " + uid + ";pwd = " + pwd + ";";
                }
                else
                {
                    provStr += "User ID = sa;pwd=;";
                }
                provStr += "Persist Security Info=False;";
                provStr += "Server Name = " + dataSrc + ";";
                provStr += "Server Port Address = " + iPort;

                sSql = "sp_addlinkedserver @server=?,@srvproduct='',";
                sSql += "@provider='Sybase.ASEOLEDBProvider',";
                // Data source and location are null for this type because the server and port
                // travel inside @provstr.
                sSql += "@datasrc=null,@location=null,";
                sSql += "@provstr=?,@catalog=?";
                oPams.SetText(0, "name", name);
                oPams.SetText(1, "provstr", provStr);
                oPams.SetText(2, "cataLog", db);
                m_oDba.ExecSql(ref sSql, oPams, null, false);
            }
            else if (dbmsType == DBMSTypes.DBMS_MSServer2003
                || dbmsType == DBMSTypes.DBMS_MSServer2005
                || dbmsType == DBMSTypes.DBMS_MSServer2008
                || dbmsType == DBMSTypes.DBMS_MSServer2012
                || dbmsType == DBMSTypes.DBMS_MSServer2014)
            {
                sSql = "sp_addlinkedserver @server=?,@srvproduct='',@provider=MSDASQL,@datasrc=?,@catalog=?";
                oPams.SetText(0, "name", name);
                oPams.SetText(1, "dataSrc", dataSrc);
                // For DBMS_MSServer2003 and DBMS_MSServer2008 the catalog is sent empty, and the
                // other three types in this branch send db.
                oPams.SetText(2, "catalog",
                    (dbmsType == DBMSTypes.DBMS_MSServer2003 || dbmsType == DBMSTypes.DBMS_MSServer2008) ? "" : db);
                m_oDba.ExecSql(ref sSql, oPams, null, false);
            }
            else if (dbmsType == DBMSTypes.DBMS_Txt)
            {
                // This type registers only the name and data source, with no catalog parameter.
                sSql = "sp_addlinkedserver @server=?,@srvproduct='',@provider='ASAProv.90',@datasrc=?";
                oPams.SetText(0, "name", name);
                oPams.SetText(1, "dataSrc", dataSrc);

                dba.ExecSql(ref sSql, oPams, null, false);
            }

            // A login mapping is added only when uid is given. Every type passes the server
            // name with the remote user and password.
            if (!string.IsNullOrEmpty(uid))
            {
                // Setting @useself to False with a NULL @locallogin maps every local login to the
                // given remote user and password.
                sSql = "sp_addlinkedsrvlogin @rmtsrvname = ?, @useself = 'False', @locallogin = NULL, @rmtuser = ?, @rmtpassword = ?";
                oPams.Clear();
                oPams.SetText(0, "name", name);
                oPams.SetText(1, "uid", uid);
                oPams.SetText(2, "pwd", pwd);
                m_oDba.ExecSql(ref sSql, oPams, null, false);
            }

            // The method returns true whenever no exception is thrown, after one commit that
            // covers the calls above.
            m_oDba.CommitTrans();
            return true;
        }
        catch (Exception eError)
        {
            SetErr("Error in IDBM.AddLinkSrv:" + eError.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// 取兼容性级别
    /// </summary>
    public int GetDbCompatibilityLevel(string dbName)
    {
        // Returns 0 both when no database has the name and when an exception occurs; only the
        // exception is also recorded with SetErr.
        ClearErr();
        try
        {
            cESParams oPams = new cESParams();
            oPams.SetText(0, "name", dbName);
            string strSql1 = "SELECT compatibility_level FROM sys.databases WHERE name = ?";
            IESRecordset oRds = dba.ExecQuery(strSql1, oPams, null);
            if (oRds.rowCount > 0)
            {
                return oRds.GetFieldInt("compatibility_level", 0);
            }
        }
        catch (Exception eError)
        {
            SetErr("Error in IDBM.GetDbCompatibilityLevel:" + eError.Message, CESEnum_ErrType.Customed, "");
        }
        return 0;
    }

    // <summary>
    // 取SQL Server版本号
    // </summary>
    public bool GetVersion(ref string vers, ref long ver)
    {
        try
        {
            cESParams oPams = new cESParams();
            //ver = 8 is SQL Server 2000
            IESRecordset oRds = this.dba.ExecQuery("select cast(serverproperty('productversion') as nvarchar)", oPams, null);
            vers = oRds.GetFieldText(0, "");
            int i = vers.IndexOf('.');
            if (i >= -1)
            {
                string s = vers.Substring(0, i);
                if (Pubfunc.IsNumeric(s))
                {
                    ver = long.Parse(s);
                }
            }
            // The using block only disposes the recordset once the values have been read.
            using (oRds)
            {
            }
            return true;
        }
        catch (Exception eError)
        {
            // Unlike most methods here, any failure is rethrown to the caller instead of being
            // recorded with SetErr.
            throw eError;
        }
    }
    /// <summary>
    /// 执行脚本
    /// </summary>
    /// <param name="dbName">数据库名</param>
    /// <param name="scriptFile">脚本文件</param>
    public void ExecScriptFile(string dbName, string scriptFile, string uid, string pwd)
    {
        // Runs a script file batch by batch on a new accessor for dbName under the given login. A
        // failing batch does not stop later ones; all collected messages are thrown together as
        // one exception at the end, after the file is closed.
        ClearErr();
        FileStream fs = null;
        StreamReader sr = null;
        //执行过程中，容错
        string sError = "";
        try
        {
            // A missing file throws here, and the outer catch turns that into a collected message,
            // so the method still ends by throwing.
            if (!File.Exists(scriptFile))
            {
                throw new Exception(ResourceExternal.ErrMsg(40813, new string[] { scriptFile }));
            }

            //创建连接对象
            CESTypeConnState connState = this.m_oConnState;
            connState.db = dbName;
            connState.uid = uid;
            connState.pwd = pwd;
            connState.pwdPlain = 1;
            // The accessor is built from m_oConnState after its db, uid and pwd are set to the
            // arguments and pwdPlain to 1.
            IDBAccessor oDba = DBHelper.CreateDba(connState, "");

            bool bRemark = false;
            string line;
            string script = "";
            //读脚本文件
            fs = new FileStream(scriptFile, FileMode.Open);
            sr = new StreamReader(fs, System.Text.Encoding.Default);
            while (!sr.EndOfStream)
            {
                // Lines are trimmed first, so indented comment markers and an indented GO are
                // still recognised.
                line = sr.ReadLine().Trim();
                if (string.IsNullOrEmpty(line))
                {
                    continue;
                }
                if (line.StartsWith("/*") && line.EndsWith("*/"))
                {
                    //写成一行的注释
                    continue;
                }
                if (line.StartsWith("/*"))
                {
                    bRemark = true;
                    continue;
                }
                if (bRemark && line.EndsWith("*/"))
                {
                    bRemark = false;
                    continue;
                }
                //如果前面已经是批处理注释开始，则忽略本行内容
                if (bRemark)
                {
                    continue;
                }
                // GO is matched case-insensitively, and only when it is the whole line; it is
                // never sent but ends the current batch, so CREATE TABLE t(a int), GO, SELECT 1 on
                // three lines run as two batches.
                if (line.ToLower().Trim() == "go")
                {
                    if (!string.IsNullOrEmpty(script.Trim()) )
                    {
                        // A failing batch is recorded with message 40812, the file name, the error
                        // and the batch text, and reading continues with the next batch.
                        try
                        {
                            if (!oDba.ExecSql(ref script))
                            {
                                throw new Exception(oDba.errDescription);
                            }
                            oDba.CommitTrans();
                        }
                        catch (Exception eError)
                        {
                            if (!string.IsNullOrEmpty(sError))
                            {
                                sError += Environment.NewLine;
                            }
                            sError += ResourceExternal.ErrMsg(40812, new string[] { scriptFile, eError.Message }) + " -- " + script;
                        }
                        // The buffer is reset after a non-empty batch runs, whether it succeeded
                        // or not.
                        script = "";
                    }
                }
                else 
                {
                    if (string.IsNullOrEmpty(line))
                    {
                        script += Environment.NewLine + line;
                        continue;
                    }
                    script += Environment.NewLine + line;
                }
            }
            // Text after the last GO, or a whole file without GO, runs here as a final batch with
            // the same error collection.
            if (!string.IsNullOrEmpty(script.Trim()))
            {
                try
                {
                    if (!oDba.ExecSql(ref script))
                    {
                        throw new Exception(oDba.errDescription);
                    }
                    oDba.CommitTrans();
                }
                catch (Exception eError)
                {
                    if (!string.IsNullOrEmpty(sError))
                    {
                        sError += Environment.NewLine;
                    }
                    sError += ResourceExternal.ErrMsg(40812, new string[] { scriptFile, eError.Message }) + " -- " + script;
                }
                script = "";
            }
        }
        catch (Exception eError)
        {
            // Failures outside a batch, such as a missing file or a failed open, are appended in
            // the same format but without batch text.
            if (!string.IsNullOrEmpty(sError))
            {
                sError += Environment.NewLine;
            }
            sError += ResourceExternal.ErrMsg(40812, new string[] { scriptFile, eError.Message });
        }
        finally
        {
            if (sr != null)
            {
                sr.Close();
                sr = null;
            }
            if (fs != null)
            {
                fs.Close();
                fs = null;
            }
        }
        // Because this runs after finally, the stream is already closed when the combined message
        // is thrown, with one failure per line.
        if (!string.IsNullOrEmpty(sError))
        {
            throw new Exception(sError);
        }
    }
    /// <summary>
    /// 取数据库列表
    /// </summary>
    /// <param name="dbInfos">存储数据库列表(库名称|库路径),以","分隔</param>
    /// <param name="exceptSysDB">除外系统数据库</param>
    /// <param name="exceptDBs">除外库</param>
    public bool GetDBList(ref string dbInfos, string exceptDBs = "", bool exceptSysDB = true)
    {
        // Builds dbInfos as comma-separated name|directory entries from master's sysdatabases,
        // each filter below adding one more condition at the next parameter index.
        ClearErr();
        dbInfos = "";
        try
        {
            int i = 0;
            cESParams oPams = new cESParams();
            if (exceptSysDB)
            {
                // With exceptSysDB set, only rows with a dbid greater than 4 are kept.
                oPams.SetInt(i, "dbid", 4, false, ">");
                i++;
            }
            if (!string.IsNullOrEmpty(exceptDBs))
            {
                // Each comma-separated name in exceptDBs adds its own <> condition, so a,b
                // excludes both databases.
                foreach (string s in exceptDBs.Split(','))
                {
                    oPams.SetText(i, "name", s, false, false,"<>");
                    i++;
                }
            }
            // Rows whose filename is empty are left out, so Path.GetDirectoryName below always
            // gets a path.
            oPams.SetText(i, "filename", "", false, false,"<>");
            i++;
            IESRecordset oRds = this.m_oDba.SelectTable("sysdatabases", "name,filename", oPams, null, "master");
            if (this.m_oDba.errNumber != 0)
            {
                SetErr(this.m_oDba.errDescription, CESEnum_ErrType.Customed, "");
                return false;
            }
            for (; !oRds.eof; oRds.MoveNext())
            {
                // Each entry joins the name with the folder of its file; for example, sales with
                // D:\db\sales.mdf gives sales|D:\db, appended to dbInfos with a comma separator.
                Pubfunc.f_appItemToList(oRds.GetFieldText(0) + "|" + Path.GetDirectoryName(oRds.GetFieldText(1)), ref dbInfos, ",", false);
            }
            return true;
        }
        catch (Exception eError)
        {
            SetErr("Error in IDBM.GetDBList:" + eError.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    public bool ExistsNullDB(string db)
    {
        // Delegates the check for the named database to DBHelper.ExistsNullDB on this object's
        // accessor.
        return DBHelper.ExistsNullDB(this.m_oDba, db);
    }
}
