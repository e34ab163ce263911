/*
 * Upgrades the ESSystem database and application databases by running SQL scripts listed in ini
 * files. UpgESSystem_ and UpgAppDB_ read the stored version and stop when Pubfunc.vergt puts it
 * above the new one. Otherwise they hand a script list to ExecuteScripts2DB, which runs only
 * groups whose bracketed version header passes the check against the old version. Each then writes
 * the new version and, for older versions, calls the SM4 resave routines. Progress and errors are
 * returned through logMsg and hasErrorInLog and are not thrown.
 */
using System;
using CLDBCommon;
using System.IO;

public class modPackDB_1
{
    /// <summary>
    /// logMsg is assigned, not appended, at the start, so any earlier text in it is lost. A missing
    /// ES_SysInfo row leaves the stored version as an empty string.
    /// </summary>
    public static void UpgESSystem_(string newVersion, IDBAccessor dba, 
        IDBM20 dbm, string dbUid, string dbPwd, 
        ref string logMsg, ref bool hasErrorInLog,
		Int64 dbmsVersion = 8)
    {
        IESRecordset recordset1 = null;
        try
        {
            logMsg = "====== upgrade ESSystem to " + newVersion + " begin:";
            string versionInDB = "";
            recordset1 = dba.SelectTable("ES_SysInfo", "version", null, "", "ESSystem");
            if (!recordset1.eof)
            {
                versionInDB = recordset1.get_fieldsText("version");
            }
            //--- 库中的版本高于新版本时不进行版本更新
            if (Pubfunc.vergt(versionInDB,  newVersion))
            {
                logMsg = logMsg + Environment.NewLine + "the version of database is " + versionInDB + ", no need to upgrade";
                return;
            }

			// Scripts for Kingbase, DaMeng, SQL Server and openGauss sit in their own subfolder of
			// the startup folder, and PackSysDB.ini is read from that folder.
			string dbScriptFolder = "";
			dbScriptFolder = modInitDBFunc.StartupPath();
			if (dbm.dba.DBMSType == DBMSTypes.Kingbase)
			{
				dbScriptFolder += Path.DirectorySeparatorChar + "KingbaseES";
			}
			else if (dbm.dba.DBMSType == DBMSTypes.DaMeng)
			{
				dbScriptFolder += Path.DirectorySeparatorChar + "DM";
			}
			else if (dbm.dba.DBMSType == DBMSTypes.MicrosoftSQLServer)
			{
				dbScriptFolder += Path.DirectorySeparatorChar + "MsSql";
			}
			else if(dbm.dba.DBMSType == DBMSTypes.OpenGauss)
			{
				dbScriptFolder += Path.DirectorySeparatorChar + "openGauss";
			}

            string fileNames = "";
            string PackSysDB = dbScriptFolder + Path.DirectorySeparatorChar + "PackSysDB.ini";

			string errMsg = "";
            // A missing, unreadable or empty ini each ends the upgrade with a log line, before any
            // script runs or the version is written.
            if (!ReadIni2Str(PackSysDB, ref fileNames, ref errMsg))
            {
                logMsg = logMsg + Environment.NewLine + "error in opening ini file [" + PackSysDB + "], cannot upgrade application database. " + errMsg;
                return;//--- 没有数据库中脚本ini文件
            }
            if (string.IsNullOrEmpty(fileNames))
            {
                logMsg = logMsg + Environment.NewLine + "the file [" + PackSysDB + "] is empty.";
                return;
            }
			if (dba.DBMSType == DBMSTypes.MicrosoftSQLServer)//--- mssql判断版本
			{
				string fileNames2 = "";
				// The extra SQL Server list comes from the startup folder itself, not the MsSql
				// subfolder. dbmsVersion above 8 picks PackSysDB_2005.ini, otherwise
				// PackSysDB_2000.ini. A missing extra file is ignored; otherwise its names are
				// appended after the first list.
				if (dbmsVersion > 8)
				{
					PackSysDB = modInitDBFunc.StartupPath() + Path.DirectorySeparatorChar + "PackSysDB_2005.ini";
				}
				else
				{
					PackSysDB = modInitDBFunc.StartupPath() + Path.DirectorySeparatorChar + "PackSysDB_2000.ini";
				}
				if (ReadIni2Str(PackSysDB, ref fileNames2, ref errMsg))
				{
					if (!string.IsNullOrEmpty(fileNames2))
					{
						fileNames = fileNames + "," + fileNames2;
					}
				}
			}
			// Script failures are logged inside ExecuteScripts2DB and do not stop the version from
			// being written below.
			ExecuteScripts2DB(fileNames, "ESSystem", versionInDB, dbm, dbUid, dbPwd, ref logMsg, ref hasErrorInLog);
            cESParams fieldValue1 = new cESParams();
            fieldValue1.SetText(0, "version", newVersion);
            dba.UpdateTable("ES_SysInfo", fieldValue1, null, "ESSystem");
            logMsg = logMsg + Environment.NewLine + "upgrade ESSystem ok";

				// The SM4 resave runs only after the new version is stored, and only when
				// Pubfunc.verlt(versionInDB, "21.1.0") holds.
				if (Pubfunc.verlt(versionInDB, "21.1.0"))
				{
					modPackDBResaveDataWithSM4.UpgSysDataResaveWithSM4(dba);
				}
        }
        catch (Exception ex)
        {
            logMsg = logMsg + Environment.NewLine + "error:" + ex.Message;
        }
        finally
        {
            if (recordset1 != null)
            {
                recordset1.Close();
            }
        }
    }

    /// <summary>
    /// 按比对版本号逐一执行
    /// </summary>
    /// <param name="scriptList"></param>
    /// <param name="dbName"></param>
    private static void ExecuteScripts2DB(string scriptList, string dbName, string oldVersion, IDBM20 dbm, string dbUid, string dbPwd, ref string logMsg, ref bool hasErrorInLog)
    {
        try
        {

            //--- 根据版本号进行比对，按版本顺序依次执行脚本
            //--- [6339.31.9870.12],BA,Business,Business_mssql,mdgFixed,mdgPublic_2003,mdgCommon_2003
            //--- [6339.31.9870.13],BA,Business,Business_mssql,upgFixed

            string[] list = scriptList.Split(new char[] { ',' });
            string currItem = "";
            string appVer = "";
            string sql = "";
            for (int i = 0; i < list.Length; i++)
            {
                currItem = list[i].Trim();
                if (string.IsNullOrEmpty(currItem))
                {
                    continue;
                }
                // An item "[x]" opens a group. Later names run only while appVer is set and
                // Pubfunc.verle(oldVersion, appVer) holds, so names before the first header never
                // run.
                if (currItem.StartsWith("["))//--- 相当于开启一个模块脚本集
                {
                    // Substring drops the first and last characters, so a header must end with
                    // "]". For example, "[6339.31.9870.13]" gives 6339.31.9870.13.
                    appVer = currItem.Substring(1, currItem.Length - 2).Trim();
                    continue;
                }
                if (string.IsNullOrEmpty(appVer) || !Pubfunc.verle(oldVersion, appVer))
                {
                    continue;//--- 版本不匹配
                }

				sql = "";

				// Each name runs on its own. A failing script is logged and sets hasErrorInLog,
				// while the loop goes on to the next name.
				modInitDBFunc.ExecDbScripts_1_(dbm, dbName, dbUid, dbPwd, currItem, ref sql);

				// On success the log gets the script name; on failure it gets the message from
				// ExecDbScripts_1_.
				if (string.IsNullOrEmpty(sql))
				{
					logMsg = logMsg + Environment.NewLine + currItem;
				}
				else
				{
					hasErrorInLog = true;
					logMsg = logMsg + Environment.NewLine + sql;
				}
			}

        }
        catch (Exception ex)
        {
            hasErrorInLog = true;
            logMsg = logMsg + Environment.NewLine + "error:" + ex.Message;
        }
    }

    /// <summary>
    /// Joins the trimmed, non-blank lines of iniFile with commas into str and returns true. Any
    /// exception, such as a missing file, returns false with the message in errMsg and leaves str
    /// unchanged. The reader is closed in finally on both paths.
    /// </summary>
    public static bool ReadIni2Str(string iniFile, ref string str, ref string errMsg)
    {
        StreamReader sReader = null;
        try
        {

            string line;
            string items = "";
            sReader = File.OpenText(iniFile);
            while (!sReader.EndOfStream)
            {
                line = sReader.ReadLine().Trim();
                if (string.IsNullOrEmpty(line))
                {
                    continue;
                }
                Pubfunc.f_appItemToList(line, ref items, ",", true);
            }
            str = items;
            return true;
        }
        catch (Exception ex)
        {
            errMsg = ex.Message;
            return false;
        }
        finally
        {
            if (sReader != null)
            {
                sReader.Close();
            }
        }
    }

    /// <summary>
    /// 获取监测库
    /// </summary>
    /// <param name="dba"></param>
    /// <returns></returns>
    public static string GetAppDBs_(IDBAccessor dba)
    {
        // The result always starts with ESModel. The Db value of each ES_Application row in
        // ESSystem is appended through Pubfunc.f_appItemToList with its default arguments.
        string result = "ESModel";
        IESRecordset recordset = dba.SelectTable("ES_Application", "Db", null, "", "ESSystem");
        while (!recordset.eof)
        {
            Pubfunc.f_appItemToList(recordset.get_fieldsText("Db"), ref result);
            recordset.MoveNext();
        }
        return result;
    }

    /// <summary>
    /// Reads the first column of the first ES_HomeInfo row. A nonzero value gives true; no row or
    /// any exception gives false.
    /// </summary>
    public static bool ShowErrorOnUpgradeDB(IDBAccessor dba)
    {
        IESRecordset recordset = null;
        try
        {
            recordset = dba.SelectTable("ES_HomeInfo", "ShowErrorOnUpgradeDB");
            if (!recordset.eof)
            {
                int ver = recordset.get_fieldsInt(0);
                return (ver != 0);
            }
        }
        catch (Exception ex)
        {
        }
        finally
        {
            if (recordset != null)
            {
                recordset.Close();
            }
        }
        return false;
    }

    /// <summary>
    /// Follows the same flow as UpgESSystem_ for one application database, with the script list
    /// supplied by the caller and errors setting hasErrorInLog. A database without an ES_HomeInfo
    /// row or without a version column is treated as version 9.0.
    /// </summary>
    public static void UpgAppDB_(string newVersion, string dbName, IDBAccessor dba, 
        IDBM20 dbm, string dbUid, string dbPwd, 
        string scriptList, ref string logMsg, ref bool hasErrorInLog)
    {
        IESRecordset recordset1 = null;
        try
        {
            logMsg = "====== upgrade " + dbName + " to " + newVersion + " begin:";
            string versionInDB = "9.0";
            recordset1 = dba.SelectTable("ES_HomeInfo", "*", null, "", dbName);
            if (!recordset1.eof)
            {
				//--- 因发现建库脚本不统一, 有的以*的方式建成, 因此需要此判断. 20230608
				for (int i = 0; i < recordset1.fieldCount; i++)
				{
					// The column name is compared in lower case, so Version or VERSION also match;
					// get_fieldsText falls back to 9.0 as well.
					if (recordset1.get_fieldName(i).ToLower() == "version")
					{
						versionInDB = recordset1.get_fieldsText("version", "9.0");
					}
				}

            }
			if (Pubfunc.vergt(versionInDB, newVersion))
            {
                logMsg = logMsg + Environment.NewLine + "the version of database is " + versionInDB + ", no need to upgrade";
                return;
            }
            logMsg = logMsg + Environment.NewLine + "the version of database is " + versionInDB;

            ExecuteScripts2DB(scriptList, dbName, versionInDB, dbm, dbUid, dbPwd, ref logMsg, ref hasErrorInLog);
            cESParams fieldValue1 = new cESParams();
            fieldValue1.SetText(0, "version", newVersion);
            dba.UpdateTable("ES_HomeInfo", fieldValue1, null, dbName);
            logMsg = logMsg + Environment.NewLine + "upgrade " + dbName + " ok";

				// Versions that pass verlt against 21.1.0 get the full SM4 resave. Otherwise, when
				// Pubfunc.verle(versionInDB, "21.1.73") holds, only the workflow resave runs, so
				// the two never both run.
				if (Pubfunc.verlt(versionInDB, "21.1.0"))
				{
					modPackDBResaveDataWithSM4.UpgAppDataResaveWithSM4(dba, dbName);
				}
				else if (Pubfunc.verle(versionInDB, "21.1.73"))
				{
					modPackDBResaveDataWithSM4.ResaveWorkFlowPSpecFor21173(dba, dbName);
				}
        }
        catch (Exception ex)
        {
            hasErrorInLog = true;
            logMsg = logMsg + Environment.NewLine + ex.Message;
        }
        finally
        {
            if (recordset1 != null)
            {
                recordset1.Close();
            }
        }
    }
}
