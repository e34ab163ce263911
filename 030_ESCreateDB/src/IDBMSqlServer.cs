  /*
   * Manages SQL Server databases and linked servers on top of the base database-manager class,
   * building T-SQL text and running it through the accessors m_oDba or dba. The constructor
   * registers master's sysservers as the main table, which CheckLinkSvrExists filters by name and
   * RemoveLinkSvr relies on. Create, drop and backup wrap their statements in the base class's
   * BeginTrans, CommitTrans and EndTrans, and report failures through SetErr and a false return.
   * RestoreDB works through an accessor built from the connection state: it kills sessions on the
   * target, restores with file moves, then shrinks the database and resets its options. Names and
   * literals are escaped by QuoteName and QuoteText before being formatted into SQL.
   */
  using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Linq;
 
/* SqlServer数据库管理类。   
 */
public class IDBMSqlServer:IDBM20 {
  public IDBMSqlServer()
    : base() {
    // Init_ runs here so the main-table schema is registered before any linked-server lookup uses
    // MainTable.
    this.Init_();
  }

  /// <summary>
  /// Maps the main table onto master's sysservers. srvid is the only field added with the extra
  /// true argument, and the text fields are sized 128, or 4000 for datasource.
  /// </summary>
  protected override void Init_() {
    this.SetMainTable("sysservers", "", "", "", "", "master");
    this.AddFldInMain("srvid", CLDBCommon.ESDataTypes.Integer, "", "", 0, true);
    this.AddFldInMain("srvname", CLDBCommon.ESDataTypes.Text, "", "", 128);
    this.AddFldInMain("srvproduct", CLDBCommon.ESDataTypes.Text, "", "", 128);
    this.AddFldInMain("providername", CLDBCommon.ESDataTypes.Text, "", "", 128);
    this.AddFldInMain("datasource", CLDBCommon.ESDataTypes.Text, "", "", 4000);
    this.AddFldInMain("catalog", CLDBCommon.ESDataTypes.Text, "", "", 128);
  }

  /// <summary>
  /// Reports every name as existing without querying the server.
  /// </summary>
  public override bool CheckMainDBExists(string db) {
    return true;
  }

  /*检查一个数据库是否存在
  */
  public override bool CheckDbExists(string dbName) {
    ClearErr();
    bool beginTrans = false;
    try {
      cESParams pa = new cESParams();
      pa.SetText(0, "name", dbName, false, false, "=");
      // Looks the name up in master.sysdatabases with an equality filter. An accessor error is
      // copied into this object's error state and also returns false, so the return value alone
      // does not separate a failed query from a missing database.
      IESRecordset rs = this.m_oDba.SelectTable("sysdatabases", "dbid", pa, null, "master");
      if (m_oDba.errNumber != 0) {
        SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
        return false;
      }
      else if (rs.rowCount == 0) {
        return false;
      }
      else {
        return true;
      }
    }
    catch (Exception ex) {
      SetErr("Error in IDBM.CheckDbExists:" + ex.Message, CESEnum_ErrType.Customed);
      return false;
    }
    finally {
      EndTrans(beginTrans);
    }
  }

  /* 恢复数据库备份
   * bkfileName 可以是路径和文件名，也可以仅仅文件名。
   * */
  public override bool RestoreDB(string db, string bkPath, string bkFileName, CESTypeConnState st,
     string manageTool, bool withLog = true) {
    // Each DBOnWindows call queries the server; its answer picks the path separator and the backup
    // file spec used below.
    bool dbOnWindow = DBOnWindows();
    string sp = Pubfunc.DirectorySeparatorChar(dbOnWindow);
    string restorefile = Pubfunc.FileSpec(bkPath, bkFileName, dbOnWindow);
    string newDBName = db;
    ClearErr();

    string sql = "";
    string sql2 = "";
    cESParams pa = new cESParams();
    int index;

    // These two counts decide between the single-file restore path and the data-plus-log restore
    // path.
    int fileLstCount = 0, sysfilesCount = 0;
    bool isSingleDB = false;

    //用于在SQLSERVER2000中，换库名时不能修复创建时的MDF、LDF文件的问题
    string data = "", log = "",
        srcData = "", srcLog = "", path = "",
        logicalName = "", physicalName = "";

    try {
      // The session kills, the restore and the option changes run through this accessor created
      // from st rather than through m_oDba.
      IDBAccessor dba = DBHelper.CreateDba(st);

      // The target must already exist, because its sysFiles rows supply the physical paths the
      // restored files are moved to. A missing database raises error 40817 with the name, and the
      // outer catch turns that into a false return.
      if (!CheckDbExists(newDBName))
        ThrowError(40817, newDBName);


      // RESTORE FILELISTONLY returns one row per file in the backup, with the LogicalName,
      // PhysicalName and type columns read below.
      sql = string.Format("restore filelistonly from disk = '{0}'", QuoteText(restorefile));
      //获取备份文件信息
      IESRecordset frs = dba.ExecQuery(sql, pa);
      fileLstCount = frs.rowCount;

      // sysFiles is read in the context of the target database and gives its current files.
      IESRecordset rs = dba.SelectTable("sysFiles", "fileId,fileName", pa, null, newDBName);
      sysfilesCount = rs.rowCount;
      /*区分单文件和两个文件的方法
       * 如果(备份的文件数==2)and(sysdatabases的信息中有两个fileID，1，2)
       * 就认为是两个文件。否则认为是单文件备份。
      */
      isSingleDB = !((fileLstCount == 2) && (sysfilesCount == 2));
      if (isSingleDB) {
        //单文件方式。移动文件到新的目录下
        path = rs.get_fieldsText("fileName");
        index = path.LastIndexOf(sp);
        path = path.Remove(index + 1);

        sql = string.Format("restore database {0} from disk = '{1}' with ", QuoteName(newDBName), QuoteText(restorefile));
        // Each backup file keeps its own file name but moves into that directory, e.g. a
        // PhysicalName of D:\Old\x_log.ldf becomes C:\Data\x_log.ldf. Every MOVE clause ends with
        // a comma so REPLACE can follow it.
        while (!frs.eof) {
          logicalName = frs.get_fieldsText("LogicalName").Trim();
          physicalName = frs.get_fieldsText("PhysicalName").Trim();
          index = physicalName.LastIndexOf(sp);
          physicalName = path + physicalName.Substring(index + 1);
          sql += string.Format(" move '{0}' to '{1}', ", QuoteText(logicalName), QuoteText(physicalName));
          frs.MoveNext();
        }
        sql += " replace ";
      }
      else {
        //DUl File方式 

        while (!frs.eof) {
          // Type D marks the data file and any other type is taken as the log; if two rows share a
          // kind, the later row wins.
          if (frs.get_fieldsText("type") == "D")
            srcData = frs.get_fieldsText("LogicalName").Trim();
          else
            srcLog = frs.get_fieldsText("LogicalName").Trim();
          frs.MoveNext();
        }

        while (!rs.eof) {
          // fileId 1 is taken as the data file and any other id as the log file.
          if (rs.get_fieldsInt("fileId") == 1)
            data = rs.get_fieldsText("fileName").Trim();
          else
            log = rs.get_fieldsText("fileName").Trim();
          rs.MoveNext();
        }

        // The backup's logical names are moved onto the target's existing physical files, and
        // REPLACE lets the restore overwrite that database.
        sql = string.Format("restore database {0} from disk = '{1}' with move '{2}' to '{3}' ,move '{4}' to '{5}' ,replace", QuoteName(newDBName), QuoteText(restorefile), QuoteText(srcData), QuoteText(data), QuoteText(srcLog), QuoteText(log));
      }

      // Only when the server reports Windows is the statement passed through
      // SqlHelper._insteadQuotes and then SqlHelper.ExecSqlCmd, and the returned text replaces
      // sql.
      if (dbOnWindow)
        // linux指定了windows恢复时，不能用这句
        sql = SqlHelper.ExecSqlCmd(SqlHelper._insteadQuotes(sql));


      //用于断开其中的用户链接
      IESRecordset dr = dba.ExecQuery("sp_who");
      // sp_who lists sessions. Those on the target database that have a host name and are not
      // running CHECKPOINT are killed by spid, so the restore can get exclusive access.
      while (!dr.eof) {
        if (dr.get_fieldsText("dbName", "") == newDBName) {
          if ((dr.get_fieldsText("hostName", "") != "") && (dr.get_fieldsText("cmd", "").ToUpper().Trim() != "CHECKPOINT")) {
            sql2 = " kill " + dr.get_fieldsInt("spId", 0).ToString();
            dba.ExecSql(ref sql2);
          }
        }
        dr.MoveNext();
      }

      // Pending work is committed and the connection is closed before the restore runs, since
      // RESTORE cannot run inside a user transaction.
      dba.CommitTrans();
      dba.CloseConn();
      dba.ExecSql(ref sql);
      dba.CommitTrans();

      // A nonzero error number on the restore accessor ends the method with false.
      if (dba.errNumber != 0) {
        SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
        return false;
      }
      else {
        dba.CloseConn();

        // ShrinkDataBase runs through m_oDba, not through dba.
        ShrinkDataBase(newDBName);

        dba.CommitTrans();
        dba.CloseConn();

        // Applies the same options to the restored database that CreateDB sets on a new one.
        sql = string.Format("ALTER DATABASE {0} SET AUTO_CLOSE OFF,AUTO_SHRINK OFF", QuoteName(newDBName));
        dba.ExecSql(ref sql);
        dba.CommitTrans();
        // The ownership step is best effort: any exception inside it is swallowed and the restore
        // still reports true.
        try {
          pa.Clear();
          pa.SetText(0, "name", db, false, false, null);
          // Reads the login that owns the database named db, which is the same name as newDBName.
          dr = dba.ExecQuery("SELECT SUSER_SNAME(owner_sid) AS Current_Owner_Login FROM sys.databases WHERE name = ?", pa);
          if (!dr.eof) {
            string self = dr.get_fieldsText(0);
            // If the owner is not sa and has no SQL user, Windows user or Windows group principal
            // in the restored database, ownership is reassigned to that same login with ALTER
            // AUTHORIZATION.
            if (string.CompareOrdinal(self, "sa") != 0) {
              sql = string.Format("SELECT name, type_desc FROM {0}.sys.database_principals WHERE type_desc IN ('SQL_USER','WINDOWS_USER','WINDOWS_GROUP') and name =?", QuoteName(db));
              pa.Clear();
              pa.SetText(0, "name", self, false, false, null);
              dr = dba.ExecQuery(sql, pa);
              if (dr.eof) {
                sql = string.Format("USE {0};", QuoteName(db));
                dba.ExecSql(ref sql);
                dba.CommitTrans();
                sql = string.Format("ALTER AUTHORIZATION ON DATABASE::{0} TO {1};", QuoteName(db), QuoteName(self));
                dba.ExecSql(ref sql);
                dba.CommitTrans();
              }
            }
          }
        }
        catch {
        }
        return true;
      }
    }
    catch (Exception ex) {
      SetErr("Error in IDBM.Restore:" + ex.Message, CESEnum_ErrType.Customed);
      return false;
    }
  }

  public override void ShrinkDataBase(string dbName) {
    //设置回收日志空间
    string sql2 = " DBCC SHRINKDATABASE(" + QuoteName(dbName) + ",0,TRUNCATEONLY)";
    cESParams pa = new cESParams();
    m_oDba.ExecSql(ref sql2, pa);

  }

  ///删除一个数据库
  public override bool DropDB(string dbName) {
    ClearErr();
    bool beginTrans = false;
    try {
      // The whole drop is one batch guarded by IF EXISTS, so a missing database makes the batch do
      // nothing and still commit.
      BeginTrans(ref beginTrans);
      cESParams pa = new cESParams();

      string fsql = "";
      string sql = "";

      //刪除數據庫時，首先要把數據庫設置爲單用戶狀態
      fsql = string.Format("if exists(select * from master..sysdatabases where name= N'{0}') begin ", QuoteText(dbName));
      // ROLLBACK IMMEDIATE rolls back other sessions' open transactions and disconnects them, so
      // open connections do not block DROP DATABASE.
      sql = fsql + string.Format(" alter database {0} set single_user with Rollback immediate ", QuoteName(dbName));
      sql = sql + " drop database " + QuoteName(dbName) + " end ";

      bool f = m_oDba.ExecSql(ref sql, pa);

      if (!f) {
        SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
        return false;
      }
      else {
        return CommitTrans(ref beginTrans);
      }
    }
    catch (Exception ex) {
      SetErr("Error in IDBM.DropDB:" + ex.Message, CESEnum_ErrType.Customed);
      return false;
    }
    finally {
      EndTrans(beginTrans);
    }
  }

  ///创建数据库
  public override bool CreateDB(string db, string dbPath) {
    ClearErr();
    bool beginTrans = false;
    try {
      BeginTrans(ref beginTrans);
      string sp = Pubfunc.DirectorySeparatorChar(DBOnWindows());
      // The data file starts at 10MB and the log at 5MB, and both grow by 5MB. The files are
      // dbPath plus separator plus db_data.mdf and db_log.ldf; db Sales with dbPath D:\Db on
      // Windows gives D:\Db\Sales_data.mdf. The collation name comes from ResourceExternal.Name.
      string sql = string.Format(@"CREATE DATABASE {0} ON(Name = {1},FileName = '{2}',Size = 10MB,FILEGROWTH =5MB) LOG ON(NAME = {3},FILENAME = '{4}',SIZE =5MB,FILEGROWTH=5MB) COLLATE " + ResourceExternal.Name(40814), QuoteName(db), QuoteName(db + "_data"), QuoteText(dbPath + sp + db + "_data.mdf"), QuoteName(db + "_log"), QuoteText(dbPath + sp + db + "_log.ldf"));
      bool f = m_oDba.ExecSql(ref sql, null);
      if (!f) {
        SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
        return false;
      }
      // CREATE DATABASE is committed on its own so the database exists before the ALTER runs in a
      // second transaction.
      if (!CommitTrans(ref beginTrans)) {
        return false;
      }
      // The flag is reset so the second BeginTrans can mark a new transaction, and finally passes
      // that state to EndTrans.
      beginTrans = false;
      BeginTrans(ref beginTrans);

      sql = string.Format("ALTER DATABASE {0} SET AUTO_CLOSE OFF,AUTO_SHRINK OFF", QuoteName(db));
      f = m_oDba.ExecSql(ref sql, null);
      if (!f) {
        SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
        return false;
      }
      return CommitTrans(ref beginTrans);
    }
    catch (Exception ex) {
      SetErr("Error in IDBM.CreateDB:" + ex.Message, CESEnum_ErrType.Customed);
      return false;
    }
    finally {
      EndTrans(beginTrans);
    }
  }

  public override bool BackupDB(string db, 
    string bkPath, string bkFileName, CESTypeConnState st,
    string manageTool, bool withLog = true) {
    //格式化备份文件名
    bool dbOnWindow = DBOnWindows();
    // FileSpec joins bkPath and bkFileName with the separator for the server's operating system.
    string bkFile = Pubfunc.FileSpec(bkPath, bkFileName, dbOnWindow);
    bool beginTrans = false;
    try {
      BeginTrans(ref beginTrans);
      // WITH INIT overwrites any backup sets already in the file instead of appending to them.
      string sql = string.Format(" BACKUP DATABASE {0} TO DISK = '{1}' with init ", QuoteName(db), QuoteText(bkFile));
      // DBOnWindows(true) also requires an ODBC driver, so the SqlHelper rewrap applies only to
      // Windows servers reached over ODBC.
      if (DBOnWindows(true))
        sql = SqlHelper.ExecSqlCmd(SqlHelper._insteadQuotes(sql));
      bool f = m_oDba.ExecSql(ref sql);
      if (!f) {
        SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
        return false;
      }
      f = CommitTrans(ref beginTrans);
      if (!f)
        return false;
      BeginTrans(ref beginTrans);
      // RESTORE VERIFYONLY reads the new backup back in a second transaction, and the method
      // returns the outcome of that transaction's commit.
      sql = string.Format("restore verifyonly from disk = '{0}'", QuoteText(bkFile));
      m_oDba.ExecSql(ref sql);
      f = CommitTrans(ref beginTrans);
      return f;
    }
    catch (Exception ex) {
      SetErr("Error in IDBM.BackupDB:" + ex.Message, CESEnum_ErrType.Customed);
      return false;
    }
    finally {
      EndTrans(beginTrans);
    }
  }

  public override bool CheckLinkSvrExists(string name, ref CLDBCommon.DBMSTypes dbmsType, ref string dataSrc, ref int port, ref string catalog) {
    try {
      // Filters the sysservers main table by srvname. If GetOne fails, its error info is thrown,
      // caught below and returned as false.
      MainTable.SetFilter("srvname", name, "=");
      if (!MainTable.GetOne())
        ThrowError(MainTable.ErrInfo);
      // The ref parameters are written only when a row is found; otherwise callers keep their
      // initial values.
      bool rt = (MainTable.RecordNum > 0);
      if (rt) {
        catalog = MainTable.GetFldValue<string>("catalog");
        string ds = MainTable.GetFldValue<string>("datasource");
        // datasource may carry a port after a comma: host,1433 sets dataSrc to host and port to
        // 1433. With no comma, or with more than one, port is left unchanged, and a non-numeric
        // port ends in the catch.
        string[] d = ds.Split(',');
        dataSrc = d[0];
        if (d.Length == 2) {
          port = int.Parse(d[1]);
        }
        // Provider names map back to DBMSTypes. MSDASQL maps to Excel, and an unlisted provider
        // leaves dbmsType as it was passed in.
        switch (MainTable.GetFldValue<string>("providername")) {
          case "SQLOLEDB":
            dbmsType = CLDBCommon.DBMSTypes.MsSqlServer;
            break;
          case "Microsoft.Jet.OLEDB.4.0":
          case "Microsoft.ACE.OLEDB.12.0":
            dbmsType = CLDBCommon.DBMSTypes.Access;
            break;
          case "MSDAORA":
            dbmsType = CLDBCommon.DBMSTypes.Oracle;
            break;
          case "ORAOLEDB.Oracle":
            dbmsType = CLDBCommon.DBMSTypes.ORayManOCIDriver;
            break;
          case "Sybase.ASEOLEDBProvider":
            dbmsType = CLDBCommon.DBMSTypes.Sybase;
            break;
          case "MSDASQL":
            dbmsType = CLDBCommon.DBMSTypes.Excel;
            break;
          case "ASAProv.90":
            dbmsType = CLDBCommon.DBMSTypes.SqlAnywhere;
            break;
        }
      }
      return rt;
    }
    catch (Exception ex) {
      SetErr("Error in IDBM.CheckLinkSvrExists:" + ex.Message, CESEnum_ErrType.Customed);
      return false;
    }
  }

  public override bool RemoveLinkSvr(string name) {
    try {
      cESParams pr = new cESParams();
      DBMSTypes d = CLDBCommon.DBMSTypes.MsSqlServer;
      string dataSrc = "";
      int port = 0;
      string catalog = "";
      // A server that is not found, or whose lookup fails, counts as already removed, and the
      // method returns true.
      if (!CheckLinkSvrExists(name, ref d, ref dataSrc, ref port, ref catalog)) {
        return true;
      }
      // droplogins also removes the server's login mappings; without it, sp_dropserver refuses
      // while such mappings exist.
      string tmpSql = "sp_dropserver ? , 'droplogins'";
      pr.SetText(0, "name", name);
      bool f = m_oDba.ExecSql(ref tmpSql, pr);
      return m_oDba.CommitTrans();
    }
    catch (Exception ex) {
      SetErr("Error in IDBM.RemoveLinkSvr:" + ex.Message, CESEnum_ErrType.Customed);
      return false;
    }
  }

  public override bool AddLinkSrv(string name, DBMSTypes dbmsType, string dataSrc, int port = 0, string db = "", string uid = "", string pwd = "") {
    try {
      string sql = "";
      cESParams pr = new cESParams();
      // Each branch fills the positional ? parameters in the order they appear in its SQL text.
      if (dbmsType == DBMSTypes.MsSqlServer) {
        sql = "sp_addlinkedserver @server=?,@srvproduct='',@provider='SQLOLEDB',@datasrc=?,@catalog=?";

        pr.SetText(0, "server", name);
        pr.SetText(1, "datasrc", dataSrc);
        pr.SetText(2, "catalog", db);
        m_oDba.ExecSql(ref sql, pr);
      }
      else if (dbmsType == DBMSTypes.Access) {
        string provider = "Microsoft.Jet.OLEDB.4.0";
        // A .accdb file needs the ACE 12.0 provider; any other file uses Jet 4.0.
        if (dataSrc.EndsWith(".accdb")) {
          provider = "Microsoft.ACE.OLEDB.12.0";
        }
        sql = @"sp_addlinkedserver @server = ?,@srvproduct='OLE DB Provider for Jet',@provider='" + provider + @"',@datasrc=?,@catalog=?";
        pr.SetText(0, "name", name);
        pr.SetText(1, "dataSrc", dataSrc);
        pr.SetText(2, "catalog", db);
        if (!string.IsNullOrEmpty(pwd)) {
          sql += ",@provstr = ? ";
          pr.SetText(3, "provstr", ":pwd = " + pwd);
        }
        m_oDba.ExecSql(ref sql, pr);
      }
      else if (dbmsType == DBMSTypes.Oracle) {
        sql = "sp_addlinkedserver @server=?,@srvproduct='Oracle',@provider='MSDAORA',@datasrc=?,@catalog=?";
        pr.SetText(0, "name", name);
        pr.SetText(1, "dataSrc", dataSrc);
        pr.SetText(2, "cataLog", db);
        m_oDba.ExecSql(ref sql, pr);
      }
      else if (dbmsType == DBMSTypes.ORayManOCIDriver) {
        // Before the Oracle OLE DB linked server is added, the provider is set to load in process
        // and to accept dynamic parameters, and these settings are committed first.
        sql = "sp_MSset_oledb_prop 'ORAOLEDB.Oracle', N'AllowInProcess', 1 ";
        m_oDba.ExecSql(ref sql, pr);
        sql = "sp_MSset_oledb_prop 'ORAOLEDB.Oracle', N'DynamicParameters', 1 ";
        m_oDba.ExecSql(ref sql, pr);
        m_oDba.CommitTrans();

        sql = "sp_addlinkedserver @server=?,@srvproduct='Oracle',@provider='ORAOLEDB.Oracle',@datasrc=?,@catalog=?,@location=N'FetchSize=2000'";
        pr.SetText(0, "name", name);
        pr.SetText(1, "dataSrc", dataSrc);
        pr.SetText(2, "catalog", db);
        m_oDba.ExecSql(ref sql, pr);

        // rpc out lets remote procedure calls be sent to the linked server. The parameters are
        // cleared first because this call takes only the name.
        sql = "sp_serveroption @server=?, @optname=N'rpc out', @optvalue=N'true'";
        pr.Clear();
        pr.SetText(0, "name", name);
        m_oDba.ExecSql(ref sql, pr);
      }
      else if (dbmsType == DBMSTypes.Sybase) {
        int p = 0;
        // A port of 0 means the default, so port 0 gives Server Port Address = 5000.
        p = port == 0 ? 5000 : port;
        string _ConnectionString = "Provider=Sybase.ASEOLEDBProvider;";
        // Without uid, the provider string uses User ID sa with an empty password; @datasrc is
        // null, so the server and port come from this string.
        if (!string.IsNullOrEmpty(uid)) {
          _ConnectionString += " User ID = " + uid + ";pwd = " + pwd + ";";
        }
        else {
          _ConnectionString += "User ID = sa;pwd=;";
        }
        _ConnectionString += "Persist Security Info=False;";
        _ConnectionString += "Server Name = " + dataSrc + ";";
        _ConnectionString += "Server Port Address = " + p;
        sql = "sp_addlinkedserver @server=?,@srvproduct='',";
        sql += "@provider='Sybase.ASEOLEDBProvider',";
        sql += "@datasrc=null,@location=null,";
        sql += "@provstr=?,@catalog=?";
        pr.SetText(0, "name", name);
        pr.SetText(1, "provstr", _ConnectionString);
        pr.SetText(2, "cataLog", db);
        m_oDba.ExecSql(ref sql, pr);
      }
      else if (
        dbmsType == DBMSTypes.Paradox ||
        dbmsType == DBMSTypes.SqlCe ||
        dbmsType == DBMSTypes.Foxpro ||
        dbmsType == DBMSTypes.Firebird ||
        dbmsType == DBMSTypes.MySql) {
        sql = "sp_addlinkedserver @server=?,@srvproduct='',@provider=MSDASQL,@datasrc=?,@catalog=?";
        pr.SetText(0, "name", name);
        pr.SetText(1, "dataSrc", dataSrc);
        // Paradox and Foxpro get an empty catalog, and the other types sent through MSDASQL pass
        // db.
        pr.SetText(2, "catalog", dbmsType == DBMSTypes.Paradox || dbmsType == DBMSTypes.Foxpro ? "" : db);
        m_oDba.ExecSql(ref sql, pr);
      }
      else if (dbmsType == DBMSTypes.SqlAnywhere) {
        sql = "sp_addlinkedserver @server=?,@srvproduct='',@provider='ASAProv.90',@datasrc=?";
        pr.SetText(0, "name", name);
        pr.SetText(1, "dataSrc", dataSrc);
        // This branch runs through dba rather than m_oDba.
        dba.ExecSql(ref sql, pr);
      }
      // The parameters are rebuilt so the remote login is mapped to uid and pwd.
      if (!string.IsNullOrEmpty(uid)) {
        // With @useself False and @locallogin NULL, every local login connects to the remote
        // server as uid with pwd.
        sql = "sp_addlinkedsrvlogin @rmtsrvname = ?, @useself = 'False', @locallogin = NULL, @rmtuser = ?, @rmtpassword = ?";
        pr.Clear();
        pr.SetText(0, "name", name);
        pr.SetText(1, "uid", uid);
        pr.SetText(2, "pwd", pwd);
        if (!m_oDba.ExecSql(ref sql, pr)) {
          SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
          return false;
        }
      }
      // Without uid, no login mapping is added, and the method returns true unless an exception
      // was raised.
      m_oDba.CommitTrans();
      return true;
    }
    catch (Exception ex) {
      SetErr("Error in IDBM.AddLinkSrv:" + ex.Message, CESEnum_ErrType.Customed);
      return false;
    }
  }

  public override int GetDbCompatibilityLevel(string dbName) {
    ClearErr();
    try {
      cESParams pa = new cESParams();
      pa.SetText(0, "name", dbName);
      string sql = "select compatibility_level from sys.databases where name=?";
      IESRecordset rs = m_oDba.ExecQuery(sql, pa);
      // An unknown name and an exception both return 0, but only the exception sets an error.
      if (rs.rowCount > 0) {
        return rs.get_fieldsInt("compatibility_level");
      }
    }
    catch (Exception ex) {
      SetErr("Error in IDBM.GetDbCompatibilityLevel:" + ex.Message, CESEnum_ErrType.Customed);
    }
    return 0;
  }

  public override bool GetVersion(ref string vers, ref long ver) {//用这个方法代替了服务器端的判断SqlServer函数：7,2000,2005
    try {
      cESParams pr = new cESParams();
      IESRecordset _ds = dba.ExecQuery("select cast(serverproperty('productversion') as nvarchar)", pr);
      vers = _ds.get_fieldsText(0);
      // vers keeps the full dotted text, and the part before the first dot becomes ver when it is
      // numeric, so 15.0.2000.5 gives ver 15.
      int p = vers.IndexOf('.');
      if (p >= -1) {
        string ss = vers.Substring(0, p);
        if (Pubfunc.IsNumeric(ss))
          ver = long.Parse(ss);
      }
      using (_ds) {
      }
      return true;
    }
    catch (Exception ex) {
      throw ex;
    }
  }

  public override void ExecScriptFile(string dbName, string scriptFile, string uid, string pwd) {
    // Delegates to the overload with go as the batch separator.
    ExecScriptFile(dbName, scriptFile, uid, pwd, "go");
  }

  public override bool GetDBList(ref string dbInfos, string exceptDBs = "", bool exceptSysDB = true) {
    ClearErr();
    dbInfos = "";
    try {
      int fldCount = 0;
      cESParams pr = new cESParams();
      if (exceptSysDB) {
        // dbid greater than 4 leaves out the four system databases master, tempdb, model and msdb.
        pr.SetInt(fldCount, "dbid", 4, false, ">");
        fldCount++;
      }
      if (!string.IsNullOrEmpty(exceptDBs)) {
        // Each comma-separated name adds its own <> condition, so a,b adds name<>a and name<>b.
        // fldCount keeps the parameter positions consecutive.
        foreach (string s in exceptDBs.Split(',')) {
          pr.SetText(fldCount, "name", s, false, false, "<>");
          fldCount++;
        }
      }
      // Rows with an empty filename are excluded.
      pr.SetText(fldCount, "filename", "", false, false, "<>");
      fldCount++;
      IESRecordset rs = m_oDba.SelectTable("sysdatabases", "name,filename", pr, null, "master");
      if (m_oDba.errNumber != 0) {
        SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed);
        return false;
      }
      else {
        bool dbOnWindow = DBOnWindows();
        while (!rs.eof) {
          // Each row adds name|path to dbInfos with a comma separator, where path is
          // GetPureFilePath applied to the database's file name.
          Pubfunc.f_appItemToList(rs.get_fieldsText(0) + "|" + Pubfunc.GetPureFilePath(rs.get_fieldsText(1), dbOnWindow), ref dbInfos, ",", false);
          rs.MoveNext();
        }
        return true;
      }
    }
    catch (Exception ex) {
      SetErr(ResourceExternal.Name(40816)+ex.Message, CESEnum_ErrType.Customed);
      return false;
    }
  }

  public override bool DBOnWindows(bool checkIsOdbc = false) {
    try {
      string sql = "select @@version as version";
      cESParams pr = new cESParams();
      IESRecordset rs = dba.ExecQuery(sql, pr);
      using (rs) {
        // The server counts as Windows when @@version contains on windows in any letter case. With
        // checkIsOdbc, the connection's driver must also be ODBC. Each call sends a new query.
        return rs.get_fieldsText(0).ToLower().IndexOf("on windows") > -1 &&
          (!checkIsOdbc || (m_oConnState.dbDriverType == CLDBCommon.EnumDriverType.ODBC));
      }
    }
    catch (Exception ex) {
      throw ex;
    }
  }
  
  public override CLDBCommon.CesEnum_DBCompatibilityMode GetDBCompMode() {
    // Delegates to DBHelper using m_oDba.
    return DBHelper.GetDBCompMode(m_oDba);
  }

  public override bool ModifySchemaName(string oldName,string newName) {
    throw new Exception("未实现");
  }

  private static string QuoteName(string name) {
    // Wraps the name in brackets and doubles any ], so a]b becomes [a]]b], and null becomes [].
    return "[" + (name ?? "").Replace("]", "]]") + "]";
  }

  private static string QuoteText(string text) {
    // Doubles single quotes for use inside a '...' literal, so it's becomes it''s, and null
    // becomes an empty string.
    return (text ?? "").Replace("'", "''");
  }
}
