/*
 * Carries out the IDBM20 management operations at schema level. Existence checks and the schema
 * list read the SYSOBJECTS catalogue. Create and drop run schema DDL through the base class's
 * BeginTrans/CommitTrans/EndTrans helpers on the inherited m_oDba connection. Backup and restore
 * build a command line for dexp.exe or dimp.exe and judge the tool's console output. The tool
 * folder comes from the manageTool argument or, when that is empty, from the DM_HOME environment
 * variable plus bin. RestoreDB calls DropDB before importing, and most methods report failure by
 * setting the shared error state through SetErr and returning false.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;
using System.IO;
using System.Security;
using Microsoft.Win32;
using CLDBCommon;

public class IDBMDM : IDBM20
{
	public IDBMDM()
	{
		Init_();
	}
	#region "公共部分"
	protected override void Init_() { }
	/// <summary>
	/// 判断一个主数据库是否存在
	/// </summary>
	/// <param name="db">数据库名称</param>
	/// <returns>是否存在</returns>
	public override bool CheckMainDBExists(string db)
	{
		// Returns true without querying the server or touching the error state, so callers never
		// see a missing main database.
		return true;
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
			// Two equality conditions, NAME = dbName and TYPE$ = 'SCH', limit the lookup to schema
			// objects with exactly this name.
			oParams.SetText(0, "name", dbName, false, false, null);
			oParams.SetText(1, "TYPE$", "SCH", false, false, null);
			CLDBCommon.IESRecordset rs = m_oDba.SelectTable("SYSOBJECTS", "NAME", oParams);
			// A query failure is copied into this object's error state and also returns false, so
			// callers must check the error to tell a failed lookup from a missing schema.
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
			SetErr("Error in IDBMDM.CheckDbExists:" + ex.Message, CESEnum_ErrType.Customed, "");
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
		// The log name is derived from the backup name: x.dmp gives restore_x.log, while a name
		// without .dmp is kept whole after the prefix.
		string logFileName = "restore_" + bkFileName.Replace(".dmp", ".log");
		try
		{
			#region 连接字符串
			string dbPwd = st.pwd;
			// A pwdPlain of 0 marks a stored password that is decrypted with DBHelper.DecryptInner
			// before it goes on the command line.
			if (st.pwdPlain == 0)
				dbPwd = DBHelper.DecryptInner(st.pwd, false);
			// Each embedded double quote is quadrupled (a"b becomes a""""b) to match the triple
			// double quotes that wrap the user and password in the command template.
			dbPwd = dbPwd.Replace("\"", "\"\"\"\"");
			#endregion
			#region 获取备份时使用的数据库名
			string remapSchema = "";
			// The source schema is read out of the file name. In ESDBBak_7_A_B_1.0.2.dmp the lazy
			// group stops at the first underscore followed by a three-part dotted number, so it
			// captures A_B. With target db Sales, remapSchema becomes "A_B":"Sales".
			Regex re = new Regex(@"ESDBBak_\d+_(.*?)_\d+\.\d+\.\d+");
			if (re.IsMatch(bkFileName))
			{
				remapSchema = re.Matches(bkFileName)[0].Groups[1].Value;
				remapSchema = "\"" + remapSchema + "\":\"" + db + "\"";
			}
			else
				{
				// A file name that does not fit the pattern is rejected before DropDB runs, so the
				// existing schema is left untouched.
				SetErr(ResourceExternal.LoadResString("40816", "您选择的还原文件不正确，请检查。"), CESEnum_ErrType.Customed, ""); 	
				return false;
			}
			#endregion
			#region manageTool
			if (string.IsNullOrEmpty(manageTool))
			{
				// Only a DM_HOME lookup gets bin appended; a caller-supplied manageTool must
				// already be the folder that holds dimp.exe.
				manageTool = GetManageToolPath();
				if (string.IsNullOrEmpty(manageTool))
				{
					SetErr("Not Found $DM_HOME", CESEnum_ErrType.Customed, "");
					return false;
				}
				manageTool = Path.Combine(manageTool, "bin");
			}
			#endregion
			// The target schema is dropped before the import starts, and it stays dropped if the
			// import later fails.
			if (!DropDB(db))
				return false;
			string dimpOutput = "";
			// Placeholders: {0} user, {1} password, {2}:{3} server and port, {4} and {5} backup
			// folder and file, {6} schema remap, {7} log file name, {8} the NOLOGFILE flag, {9}
			// the full path of dimp.exe.
			string cmdArgs = "\"{9}\" \"\"\"{0}\"\"\"/\"\"\"{1}\"\"\"@{2}:{3} " +
				"DIRECTORY=\"{4}\" FILE=\"{5}\" REMAP_SCHEMA=\"{6}\" " +
				"IGNORE=N COMPILE=Y INDEXFIRST=N TABLE_FIRST=Y COMMIT_ROWS=5000 " +
				"FAST_LOAD=N TABLE_EXISTS_ACTION=REPLACE LOG=\"{7}\" LOG_WRITE=N " +
				"DUMMY=Y NOLOGFILE={8}";
			string cmdExec = string.Format(cmdArgs, st.uid, dbPwd,
				st.dbServer, st.dbPort, bkPath, bkFileName, remapSchema,
				logFileName, withLog ? "N" : "Y", 
				Path.Combine(manageTool, "dimp.exe"));
			Pubfunc.runCmd(cmdExec, ref dimpOutput, true);
			// Success is accepted from DmResultChecker or from the tool's Chinese message that the
			// import ended successfully without warnings. Any other output is reported as a
			// failure that points to the log in the backup folder.
			if (DmResultChecker.IsImportSuccess(dimpOutput) || dimpOutput.Contains("成功终止导入, 没有出现警告"))
				return true;
			SetErr(ResourceExternal.LoadResString("40817", "还原失败，详细请查看备份目录下的日志。" + Pubfunc.FileSpec(bkPath, logFileName)),
				CESEnum_ErrType.Customed, "");
			return false;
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
	/// 判断大小写是否敏感
	/// </summary>
	/// <returns></returns>
	public override bool CheckCaseSensitive()
	{
		ClearErr();
		bool tran = false;
		try
		{
			// The flag set by BeginTrans is handed to EndTrans in the finally block on every exit
			// path, including the early returns below.
			BeginTrans(ref tran);
			CLDBCommon.cESParams param = new CLDBCommon.cESParams();
			string sql = "select case_sensitive()";
			CLDBCommon.IESRecordset reSet = m_oDba.ExecQuery(sql, param);
			// Returns true when case_sensitive() yields 0, and also when no row comes back; an
			// exception returns false with the error set.
			if (!reSet.eof)
				return (reSet.get_fieldsInt(0, 0) == 0);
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
	// DM keeps each database as a schema of the one instance, so the main database is a schema too.
	public override bool CreateMainDB(string db) { return CreateDB(db, ""); }
	public override bool DropMainDB(string db) { return DropDB(db); }
	public override bool EmptystrIsNull()
	{
		throw new Exception("未实现");
	}
	#region "模式相关"
	/// <summary>
	/// 删除一个模式
	/// </summary>
	/// <param name="dbName">模式名称</param>
	/// <returns>是否成功</returns>
	public override bool DropDB(string dbName)
	{
		ClearErr();
		bool tran = false;
		try
		{
			BeginTrans(ref tran);
			CLDBCommon.cESParams param = new CLDBCommon.cESParams();
			// With if exists, a missing schema still counts as success, and cascade removes the
			// objects inside the schema together with it.
			string sql = "drop schema if exists " + dbName + " cascade ";
			bool succ = m_oDba.ExecSql(ref sql, param);
			if (!succ)
			{
				SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
				return false;
			}
			// The result is that of the commit, so a statement that ran but failed to commit still
			// reports false.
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
	/// 创建一个模式
	/// </summary>
	/// <param name="db">模式名称</param>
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
			// Unlike DropDB there is no existence guard, so creating a schema that already exists
			// fails and is reported through SetErr.
			string sql = "create schema " + db;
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
	/// 备份模式
	/// </summary>
	/// <param name="db">数据库名称</param>
	/// <param name="bkPath">备份文件目录</param>
	/// <param name="bkFileName">备份文件名称</param>
	/// <returns>是否成功</returns>
	public override bool BackupDB(string db, string bkPath, string bkFileName, 
		CESTypeConnState st, string manageTool, bool withLog = true)
	{
		// Same log naming as RestoreDB but with a backup_ prefix, so x.dmp gives backup_x.log.
		string logFileName = "backup_" + bkFileName.Replace(".dmp", ".log");
		try
		{
			#region 连接字符串
			string dbPwd = st.pwd;
			if (st.pwdPlain == 0)
				dbPwd = DBHelper.DecryptInner(st.pwd, false);
			dbPwd = dbPwd.Replace("\"", "\"\"\"\"");
			#endregion
			#region manageTool
			if (string.IsNullOrEmpty(manageTool))
			{
				manageTool = GetManageToolPath();
				if (string.IsNullOrEmpty(manageTool))
				{
					SetErr("Not Found $DM_HOME", CESEnum_ErrType.Customed, "");
					return false;
				}
				manageTool = Path.Combine(manageTool, "bin");
			}
			#endregion
			string dexpOutput = "";
			// Same argument layout as the restore command, except {6} fills SCHEMAS with the
			// single schema db and {9} is the path of dexp.exe.
			string cmdArgs = "\"{9}\" \"\"\"{0}\"\"\"/\"\"\"{1}\"\"\"@{2}:{3} " +
				"DIRECTORY=\"{4}\" FILE=\"{5}\" SCHEMAS=\"{6}\" " +
				"TABLESPACE=N DROP=N LOG=\"{7}\" LOG_WRITE=N DUMMY=Y NOLOGFILE={8}";
			string cmdExec = string.Format(cmdArgs, st.uid, dbPwd,
				st.dbServer, st.dbPort, bkPath, bkFileName, db, 
				logFileName, withLog ? "N" : "Y", 
				Path.Combine(manageTool, "dexp.exe"));
			Pubfunc.runCmd(cmdExec, ref dexpOutput, true);
			// The Chinese text checked here is the tool's message that the export ended
			// successfully without warnings; DmResultChecker.IsExportSuccess is the other accepted
			// test.
			if (dexpOutput.Contains("成功终止导出, 没有出现警告") || DmResultChecker.IsExportSuccess(dexpOutput))
				return true;
			SetErr(ResourceExternal.LoadResString("40818", "备份失败，详细请查看备份目录下的日志。") + Pubfunc.FileSpec(bkPath, logFileName),
				CESEnum_ErrType.Customed, "");
			return false;
		}
		catch (Exception ex)
		{
			SetErr("Error in IDBM.BackupDB:" + ex.Message, CESEnum_ErrType.Customed, "");
			return false;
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
		try
		{
			int i = 0;
			cESParams oParams = new cESParams();
			IESRecordset rs;
			// When exceptSysDB is true, four built-in schema names are excluded. Each condition
			// takes the next free parameter slot, because i counts the slots already filled.
			if (exceptSysDB)
			{
				oParams.SetText(i, "name", "SYS", false, false, "<>");
				++i;
				oParams.SetText(i, "name", "SYSAUDITOR", false, false, "<>");
				++i;
				oParams.SetText(i, "name", "SYSDBA", false, false, "<>");
				++i;
				oParams.SetText(i, "name", "SYSSSO", false, false, "<>");
				++i;
			}
			if (!string.IsNullOrEmpty(exceptDBs))
			{
				// Each comma-separated entry adds another not-equal condition on the name. An
				// empty entry from a doubled comma adds one too, and surrounding spaces are kept,
				// so " b" does not exclude b.
				foreach (string s in exceptDBs.Split(','))
				{
					oParams.SetText(i, "name", s, false, false, "<>");
					++i;
				}
			}
            // The schema-type condition is added last, at whatever index i has reached after the
            // exclusions.
            oParams.SetText(i, "type$", "SCH", false, false, null);
            ++i;
            rs = m_oDba.SelectTable("sysobjects", "name", oParams);
            if (m_oDba.errNumber != 0)
            {
                SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed, "");
                return false;
            }

            while (!rs.eof)
            {
                // Each name gets a trailing | and is appended to dbInfos with a comma separator.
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
 
    private string GetManageToolPath()
    {
        // Returns null when DM_HOME is unset; both callers treat null and empty alike and then
        // append bin themselves.
        return Environment.GetEnvironmentVariable("DM_HOME");
    }

    public override CesEnum_DBCompatibilityMode GetDBCompMode()
    {
        // Delegates to DBHelper with this object's connection.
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
		throw new Exception("未实现");
    }
}
