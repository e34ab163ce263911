/*
 * Carries out the IDBM20 management operations for a KingbaseES server. Main databases are
 * created, dropped and looked up in pg_catalog.pg_database, while the program's own databases are
 * schemas listed in information_schema.schemata. Schema create, drop and rename and the setting
 * queries use the base class's transaction helpers on the shared m_oDba connection, while the
 * main-database DDL calls ExecSql and CommitTrans directly. Backup and restore run sys_dump.exe
 * and sys_restore.exe against ESMasterDB, from a folder given by the caller or found by
 * GetManageToolPath. BackupDB may lowercase a mixed-case schema with ModifySchemaName for the dump
 * and rename it back in its finally block.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.IO;
using System.Security;
using Microsoft.Win32;
using CLDBCommon;

public class IDBMKingbaseES : IDBM20
{
	public IDBMKingbaseES()
	{
		Init_();
	}
	#region "公共部分"
	protected override void Init_() { }
	/// <summary>
	/// 删除数据库
	/// </summary>
	/// <param name="db">数据库名称</param>
	/// <returns>是否成功</returns>
	public override bool DropMainDB(string db)
	{
		ClearErr();
		try
		{
			m_oDba.CloseConn();
			// The name is wrapped in double quotes with inner quotes doubled, so its case is kept
			// and my"db becomes "my""db". A null name becomes an empty quoted identifier.
			string sql = string.Format("drop database if exists \"{0}\" ", (db ?? "").Replace("\"", "\"\""));
			m_oDba.ExecSql(ref sql);
			m_oDba.CommitTrans();
			// Failure is judged from errNumber after both the statement and the commit, not from
			// ExecSql's return value.
			if (m_oDba.errNumber != 0)
			{
				SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
				return false;
			}
			return true;
		}
		catch (Exception ex)
		{
			SetErr("Error in IDBMKingbaseES.CreateMainDB:" + ex.Message, CESEnum_ErrType.Customed, "");
		}
		return false;
	}
	/// <summary>
	/// 创建数据库
	/// </summary>
	/// <param name="db">数据库名称</param>
	/// <returns>是否成功</returns>
	public override bool CreateMainDB(string db)
	{
		ClearErr();
		try
		{
			// Unlike DropMainDB, the name goes in unquoted. The new database is owned by system
			// and copied from template0.
			string sql = "create database " + db + " with owner = \"system\" template template0;";
			m_oDba.ExecSql(ref sql);
			m_oDba.CommitTrans();
			if (m_oDba.errNumber != 0)
			{
				SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
				return false;
			}
			return true;
		}
		catch (Exception ex)
		{
			SetErr("Error in IDBMKingbaseES.CreateMainDB:" + ex.Message, CESEnum_ErrType.Customed, "");
		}
		return false;
	}
	/// <summary>
	/// 判断一个主数据库是否存在
	/// </summary>
	/// <param name="db">数据库名称</param>
	/// <returns>是否存在</returns>
	public override bool CheckMainDBExists(string db)
	{
		ClearErr();
		try
		{
			CLDBCommon.cESParams oParams = new CLDBCommon.cESParams();
			oParams.SetText(0, "datname", db, false, false, null);
			// Matches datname exactly, and zero rows means the database does not exist. A query
			// error also returns false, but leaves the error set.
			CLDBCommon.IESRecordset rs = m_oDba.SelectTable("pg_catalog.pg_database", "datname", oParams);
			if (m_oDba.errNumber != 0)
			{
				SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed, "");
				return false;
			}
			if (rs.rowCount == 0)
				return false;
			return true;
		}
		catch (Exception ex)
		{
			SetErr("Error in IDBMKingbaseES.CheckMasterDBExists:" + ex.Message, CESEnum_ErrType.Customed, "");
			return false;
		}
	}
	/// <summary>
	/// 判断一个数据库是否存在
	/// </summary>
	/// <param name="dbName">数据库名称</param>
	/// <returns>是否存在</returns>
	public override bool CheckDbExists(string dbName)
	{
		ClearErr();
		try
		{
			CLDBCommon.cESParams oParams = new CLDBCommon.cESParams();
			// Looks the name up among the schemata visible on the current connection, so this
			// checks a schema rather than a main database.
			oParams.SetText(0, "schema_name", dbName, false, false, null);
			CLDBCommon.IESRecordset rs = m_oDba.SelectTable("information_schema.schemata", "schema_name", oParams);
			if (m_oDba.errNumber != 0)
			{
				SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed, "");
				return false;
			}
			if (rs.rowCount == 0)
				return false;
			return true;
		}
		catch (Exception ex)
		{
			SetErr("Error in IDBMKingbaseES.CheckDbExists:" + ex.Message, CESEnum_ErrType.Customed, "");
			return false;
		}
	}
	/// <summary>
	/// 还原数据库
	/// </summary>
	/// <param name="db">数据库名称</param>
	/// <param name="bkPath">备份文件目录</param>
	/// <param name="bkFileName">备份文件名称</param>
	/// <returns>是否成功</returns>
	public override bool RestoreDB(string db, string bkPath, string bkFileName, CESTypeConnState st, 
		string manageTool, bool withLog = true)
	{
		// Folder and file are joined with the platform separator, and the result is passed to
		// sys_restore.exe with -e.
		string backupFile = bkPath + Path.DirectorySeparatorChar + bkFileName;
		try
		{
			#region 连接字符串
			string dbPwd = st.pwd;
			if (st.pwdPlain == 0)
				dbPwd = DBHelper.DecryptInner(st.pwd, false);
			dbPwd = dbPwd.Replace("\"", "\"\"\"\"");
			#endregion
			#region 获取备份时使用的架构名
			string remapSchema = "";
			Regex re = new Regex(@"ESDBBak_\d+_(.*?)_\d+\.\d+\.\d+");
			// Same file-name pattern as the other adapter: ESDBBak_7_A_B_1.0.2.dmp yields A_B.
			// That captured name goes to the restore tool with -g and the target db with -G.
			if (re.IsMatch(bkFileName))
			{
				remapSchema = re.Matches(bkFileName)[0].Groups[1].Value;
			}
			else
			{
				SetErr(ResourceExternal.LoadResString("40816", "您选择的还原文件不正确，请检查。"), CESEnum_ErrType.Customed, "");
				return false;
			}
			#endregion
			#region manageTool
			if (string.IsNullOrEmpty(manageTool))
			{
				manageTool = GetManageToolPath();
			}
			// GetManageToolPath returns an empty string on failure after setting its own error,
			// which this shorter message then replaces.
			if (manageTool == "")
			{
				SetErr("Not Found manageTool.", CESEnum_ErrType.Customed, "");
				return false;
			}
			#endregion
			// The target schema is dropped and recreated empty before the restore runs, so the
			// dump loads into a fresh schema under the target name.
			if (!DropDB(db)) return false;
			if (!CreateDB(db, "")) return false;
			string kbrestoreOutput = "";
			// Placeholders: {0} user, {1} password, {2} and {3} host and port, {4} source schema,
			// {5} target schema, {6} dump file, {7} the sys_restore.exe path. The database is
			// always ESMasterDB.
			string cmdExec = string.Format("\"{7}\" -U{0} -9{1} -h{2} -p{3} -dESMasterDB -g\"{4}\" -G\"{5}\" -e \"{6}\"", 
				st.uid, dbPwd, st.dbServer, st.dbPort, remapSchema, db, backupFile,
				Path.Combine(manageTool, "sys_restore.exe"));
			Pubfunc.runCmd(cmdExec, ref kbrestoreOutput, true);
			return true;
		}
		catch (Exception ex)
		{
			SetErr("Error in IDBM.RestoreDB:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
		}
	}
	/// <summary>
	/// 收缩数据库
	/// </summary>
	/// <param name="dbName"></param>
	/// <returns></returns>
	public override void ShrinkDataBase(string dbName)
	{
		throw new Exception("未实现");
	}
	#endregion
	#region 系统标识
	/// <summary>
	/// 确认是否空串视为null
	/// </summary>
	/// <returns></returns>
	public override bool EmptystrIsNull()
	{
		ClearErr();
		bool tran = false;
		try
		{
			BeginTrans(ref tran);
			CLDBCommon.cESParams param = new CLDBCommon.cESParams();
			string sql = "SELECT setting FROM sys_settings WHERE name='ora_input_emptystr_isnull';";
			CLDBCommon.IESRecordset reSet = m_oDba.ExecQuery(sql, param);
			if (!reSet.eof)
				return (reSet.get_fieldsText(0, null) == "off");
			return true;
		}
		catch (Exception ex)
		{
			SetErr("Error in IDBM.EmptystrIsNull:" + ex.Message, CESEnum_ErrType.Customed, "");
			return false;
		}
		finally
		{
			EndTrans(tran);
		}
	}
	/// <summary>
	/// 判断大小写是否敏感
	/// </summary>
	/// <returns></returns>
	public override bool CheckCaseSensitive()
	{
		ClearErr();
		bool tran = false;
		try
		{
			BeginTrans(ref tran);
			CLDBCommon.cESParams param = new CLDBCommon.cESParams();
			string sql = "SHOW enable_ci";
			CLDBCommon.IESRecordset reSet = m_oDba.ExecQuery(sql, param);
			if (!reSet.eof)
				return (reSet.get_fieldsText(0, null) == "on");
			return true;
		}
		catch (Exception ex)
		{
			SetErr("Error in IDBM.CheckCaseSensitive:" + ex.Message, CESEnum_ErrType.Customed, "");
			return false;
		}
		finally
		{
			EndTrans(tran);
		}
	}
	#endregion
	#region "数据库相关"
	/// <summary>
	/// 删除一个数据库
	/// </summary>
	/// <param name="dbName">数据库名称</param>
	/// <returns>是否成功</returns>
	public override bool DropDB(string dbName)
	{
		ClearErr();
		bool tran = false;
		try
		{
			BeginTrans(ref tran);
			CLDBCommon.cESParams param = new CLDBCommon.cESParams();
			// With if exists, a missing schema counts as success, which lets RestoreDB proceed for
			// a new target name; cascade removes everything inside the schema.
			string sql = "drop schema if exists " + dbName + " cascade ";
			bool succ = m_oDba.ExecSql(ref sql, param);
			if (!succ)
			{
				SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
				return false;
			}
			return CommitTrans(ref tran);
		}
		catch (Exception ex)
		{
			SetErr("Error in IDBM.DropDB:" + ex.Message, CESEnum_ErrType.Customed, "");
			return false;
		}
		finally
		{
			EndTrans(tran);
		}
	}
	/// <summary>
	/// 创建一个数据库
	/// </summary>
	/// <param name="db">数据库名称</param>
	/// <param name="dbPath">文件目录</param>
	/// <returns>是否成功</returns>
	public override bool CreateDB(string db, string dbPath)
	{
		ClearErr();
		bool tran = false;
		try
		{
			BeginTrans(ref tran);
			CLDBCommon.cESParams param = new CLDBCommon.cESParams();
			// With if not exists, the call succeeds whether or not the schema is already there,
			// including right after DropDB in RestoreDB.
			string sql = "create schema if not exists " + db;
			bool succ = m_oDba.ExecSql(ref sql, param);
			if (!succ)
			{
				SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
				return false;
			}
			return CommitTrans(ref tran);
		}
		catch (Exception ex)
		{
			SetErr("Error in IDBM.CreateDB:" + ex.Message, CESEnum_ErrType.Customed, "");
			return false;
		}
		finally
		{
			EndTrans(tran);
		}
	}
	/// <summary>
	/// 备份数据库
	/// </summary>
	/// <param name="db">数据库名称</param>
	/// <param name="bkPath">备份文件目录</param>
	/// <param name="bkFileName">备份文件名称</param>
	/// <returns>是否成功</returns>
	public override bool BackupDB(string db, string bkPath, string bkFileName, CESTypeConnState st, 
		string manageTool, bool withLog = true)
	{
		string schemaName = db;
		bool needModifySchemaName = false;
		string backupFile = bkPath + Path.DirectorySeparatorChar + bkFileName;
		try
		{
			//注：sys_dump在传递其数据给pg_dump时似乎忽略了对schema大小写的保留情况，
			//导致sys_dump+pg_dump无法正确备份大小写混合的schema。
			//由于数据盒的schema名称可以是大小写混合的，因此需要特殊处理。
			if (db.ToLower() != db && DBHelper.GetDBCompMode(m_oDba) == CesEnum_DBCompatibilityMode.MySql)
			{
				// Example: in MySql mode SalesBox is renamed to salesbox, dumped under that name,
				// and renamed back in finally. If this first rename fails, the backup stops before
				// anything is dumped.
				if (!ModifySchemaName(db, db.ToLower()))
					return false;
				schemaName = db.ToLower();
				needModifySchemaName = true;
			}
			string dbPwd = st.pwd;
			if (st.pwdPlain == 0)
				dbPwd = DBHelper.DecryptInner(st.pwd, false);
			// Quotes in the password are quadrupled exactly as in RestoreDB.
			dbPwd = dbPwd.Replace("\"", "\"\"\"\"");
			#region manageTool
			if (string.IsNullOrEmpty(manageTool))
			{
				manageTool = GetManageToolPath();
			}
			if (manageTool == "")
			{
				SetErr("Not Found manageTool.", CESEnum_ErrType.Customed, "");
				return false;
			}
			#endregion
			// Any older file at the target path is deleted first, so the existence and size checks
			// after the dump reflect only this run.
			if (File.Exists(backupFile))
				File.Delete(backupFile);
			string kbdumpOutput = "";
			// 注：kb_dump请使用-n传递参数schemaname。
			string cmdExec = string.Format("\"{6}\" -U{0} -9{1} -h{2} -p{3} -dESMasterDB -n\"{4}\" -Fc -f \"{5}\"", 
				st.uid, dbPwd, st.dbServer, st.dbPort, schemaName, backupFile,
				Path.Combine(manageTool, "sys_dump.exe"));
			Pubfunc.runCmd(cmdExec, ref kbdumpOutput, true);
			// The tool's console output is not examined. Success is judged from the file it
			// writes: a missing file is a failure, and an empty one is deleted and also treated as
			// a failure.
			if (!File.Exists(backupFile))
			{
				SetErr(ResourceExternal.LoadResString("40819", "备份失败。"), CESEnum_ErrType.Customed, "");
				return false;
			}
			var f = new FileInfo(backupFile);
			if (f.Length == 0)
			{
				f.Delete();
				SetErr(ResourceExternal.LoadResString("40819", "备份失败。"), CESEnum_ErrType.Customed, "");
				return false;
			}
			return true;
		}
		catch (Exception ex)
		{
			SetErr("Error in IDBM.BackupDB:" + ex.Message, CESEnum_ErrType.Customed, "");
			return false;
		}
		finally
		{
			// Runs on every exit after a rename, including a failed dump or an exception, so the
			// schema gets its mixed-case name back; the rename's own result does not change what
			// BackupDB returns.
			if (needModifySchemaName)
				ModifySchemaName(db.ToLower(), db);
		}
	}
 
	// 获取管理工具路径。
	private string GetManageToolPath()
	{
		// TOP 1 takes a single configuration-file path. The query runs on a separate connection
		// built from m_oConnState and disposed by the using block.
		string sql = "SELECT TOP 1 sourcefile FROM sys_settings WHERE SOURCE='configuration file'";
		using (var dba = DBHelper.CreateDba(this.m_oConnState))
        {
            // Exceptions from this query are outside the inner try, so they propagate to the
            // calling method's catch.
            string configFile = dba.ExecQuery(sql).get_fieldsText(0, "");
            if (string.IsNullOrEmpty(configFile))
            {
                SetErr("Error in IDBM.BackupDB: not found install path.", CESEnum_ErrType.Customed, "");
                return "";
            }
            string binDir = Path.GetDirectoryName(configFile);
            // kingbase.opts is looked for in the same folder as the configuration file.
            var ssFile = Pubfunc.FileSpec(binDir, "kingbase.opts");
            try
            {
                using (StreamReader sr = new StreamReader(ssFile))
                {
                    string buf = sr.ReadLine();
                    // The first line is cut just before kingbase.exe and slashes become the
                    // platform separator, so D:/kb/bin/kingbase.exe -D data gives D:\kb\bin\ on
                    // Windows. A line without kingbase.exe, or an empty file, throws here and is
                    // caught below, which returns an empty string.
                    return buf.Substring(0, buf.IndexOf("kingbase.exe")).Replace('/', Path.DirectorySeparatorChar);
                }
            }
            catch (Exception ex)
            {
                SetErr("Error in IDBM.GetDumpExePath: " + ex.Message, CESEnum_ErrType.Customed, "");
                return "";
            }
        }
	}
	#endregion
	#region "链接服务器相关"
	/// <summary>
	/// 检查一个链接服务器是否存在
	/// </summary>
	/// <param name="name">链接服务器名称</param>
	/// <param name="dbmsType">外部资源类型</param>
	/// <param name="dataSrc">外部资源名称</param>
	/// <param name="port">端口号</param>
	/// <param name="catalog">数据库</param>
	/// <returns>是否成功</returns>
	public override bool CheckLinkSvrExists(string name, ref CLDBCommon.DBMSTypes dbmsType, ref string dataSrc
		, ref int port, ref string catalog)
	{
		throw new Exception("未实现");
	}
	/// <summary>
	/// 删除一个链接服务器
	/// </summary>
	/// <param name="name">链接服务器名称</param>
	/// <returns>是否成功</returns>
	public override bool RemoveLinkSvr(string name)
	{
		throw new Exception("未实现");
	}
	/// <summary>
	/// 新增一个链接服务器
	/// </summary>
	/// <param name="name">链接服务器名称</param>
	/// <param name="dbmsType">外部资源类型</param>
	/// <param name="dataSrc">外部资源名称</param>
	/// <param name="port">端口号</param>
	/// <param name="db">数据库</param>
	/// <param name="uid">用户名</param>
	/// <param name="pwd">密码</param>
	/// <returns>是否成功</returns>
	public override bool AddLinkSrv(string name, CLDBCommon.DBMSTypes dbmsType, string dataSrc, int port = 0
		, string db = "", string uid = "", string pwd = "")
	{
		throw new Exception("未实现");
	}
	#endregion
	#region "特殊属性"
	/// <summary>
	/// 获取数据库兼容度
	/// </summary>
	/// <param name="dbName"></param>
	/// <returns></returns>
	public override int GetDbCompatibilityLevel(string dbName)
	{
		return 90;
	}
	#endregion
	#region "相关版本问题"
	/// <summary>
	/// 获取数据库版本
	/// </summary>
	/// <param name="vers"></param>
	/// <param name="ver"></param>
	/// <returns></returns>
	public override bool GetVersion(ref string vers, ref long ver)
	{
		throw new Exception("未实现");
	}
	#endregion

	/// <summary>
	/// 执行脚本
	/// </summary>
	/// <param name="scriptFile"></param>
	public override void ExecScriptFile(string dbName, string scriptFile, string uid, string pwd)
	{
        // Forwards to the five-argument overload with ; as the last argument.
        ExecScriptFile(dbName, scriptFile, uid, pwd, ";");
	}

	/// <summary>
	/// 获取数据库列表
	/// </summary>
	/// <param name="dbInfos"></param>
	/// <param name="exceptDBs"></param>
	/// <param name="exceptSysDB"></param>
	/// <returns></returns>
	public override bool GetDBList(ref string dbInfos, string exceptDBs = "", bool exceptSysDB = true)
	{
		ClearErr();
		dbInfos = "";
		// session库有其特殊作用，程序不应当操作之。
        List<string> exceptSysDBs = new List<string>() { "pg_toast", "pg_bitmapindex", "pg_temp_1", "pg_toast_temp_1", "pg_catalog" 
			, "public", "information_schema", "sysaudit", "src_restrict", "sysmac" , "anon", "SYS_HM", "sys_catalog"
			, "sys", "dbms_sql", "wmsys", "perf", "xlog_record_read", "session"};
		try
		{
			string strSQL = "SELECT schema_name FROM information_schema.schemata s ";
			if (exceptSysDB)
			    Pubfunc.f_appItemToList(string.Join(",", exceptSysDBs) , ref exceptDBs);
			if (!string.IsNullOrEmpty(exceptDBs))
			{
				// The comma list becomes SQL string literals with quotes doubled: a,o'b turns into
				// 'a','o''b', giving WHERE schema_name NOT IN ('a','o''b'). A name that contains a
				// comma cannot be excluded, because the comma always splits it.
				exceptDBs = "'" + exceptDBs.Replace("'", "''").Replace(",", "','") + "'";
				strSQL += string.Format("WHERE schema_name NOT IN ({0})", exceptDBs);
			}
			CLDBCommon.IESRecordset rs = m_oDba.CommitQuery(strSQL);
			if (m_oDba.errNumber != 0)
			{
				SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed, "");
				return false;
			}
			while (!rs.eof)
			{
				// Each name gets a trailing | and is appended to dbInfos with a comma separator,
				// the same shape the DM adapter returns.
				Pubfunc.f_appItemToList(rs.get_fieldsText(0) + "|", ref dbInfos, ",", false);
				rs.MoveNext();
			}
			return true;
		}
		catch (Exception ex)
		{
			SetErr("Error in IDBM.GetDBList:" + ex.Message, CESEnum_ErrType.Customed, "");
			return false;
		}
	}
	/// <summary>
	/// 数据库是否安装在Windows
	/// </summary>
	/// <param name="checkIsOdbc">if true, as odbc set data in odbc.ini while ado set data in Windows registry</param>
	/// <returns></returns>
	public override bool DBOnWindows(bool checkIsOdbc = false)
	{
		throw new Exception("未实现");
	}

	public override CesEnum_DBCompatibilityMode GetDBCompMode()
	{
		// Delegates to DBHelper with this object's connection, the same mode test BackupDB uses
		// before lowercasing a schema.
		return DBHelper.GetDBCompMode(m_oDba);
	}

    /// <summary>
    /// 重命名模式
    /// </summary>
    /// <param name="oldName"></param>
    /// <param name="newName"></param>
    /// <returns></returns>
    public override bool ModifySchemaName(string oldName, string newName)
    {
		ClearErr();
        bool tran = false;
        try
        {
			// Identical names return true at once, before any transaction is started.
			if (oldName == newName) return true;
            BeginTrans(ref tran);
			string strTemplate = "ALTER SCHEMA \"{0}\" RENAME TO \"{1}\"";
			string sql;
			bool bResult;
			cESParams oParams = new cESParams();
			// A change in case only, such as Sales to sales, first moves the schema to
			// Sales123456. The second rename below then starts from that temporary name, because
			// oldName is reassigned.
			if (oldName.ToLower() == newName.ToLower())
			{
				// 先搞一个临时名字来绕开，好傻啊
				sql = string.Format(strTemplate, oldName.Replace("\"", "\"\""), (oldName + "123456").Replace("\"", "\"\""));
				bResult = m_oDba.ExecSql(ref sql, oParams);
				if (!bResult)
				{
					SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
					return false;
				}
				oldName = oldName + "123456";
			}
			// Both names are quoted with inner quotes doubled, so the exact case of newName is
			// kept.
			sql = string.Format(strTemplate, oldName.Replace("\"", "\"\""), newName.Replace("\"", "\"\""));
			bResult = m_oDba.ExecSql(ref sql, oParams);
			if (!bResult)
			{
				SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
				return false;
			}
            // Both renames are committed together. If either statement fails, the method returns
            // false before this commit, and the finally block still hands tran to EndTrans.
            return CommitTrans(ref tran);
        }
        catch (Exception ex)
        {
            SetErr("Error in IDBM.ModifySchemaName:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(tran);
        }
    }
}
