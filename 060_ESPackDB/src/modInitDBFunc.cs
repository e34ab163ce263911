/*
 * Builds and fills the ESUpg upgrade database and runs database creation scripts. CreateESUpg_
 * creates ESUpg through CreateDB_1 when it is missing. WriteFile2ESUpgDB_ then inserts one sysfile
 * row per listed file found on disk and loads each file's bytes as a blob. SaveLicA_ afterwards
 * writes text into two of those rows, so it must run after the insert. CreateDB_1 turns an ini
 * file of script names into calls to ExecDbScripts_1_, which runs each name as a .sql file from a
 * folder chosen by DBMS type. WriteVersion2DB_ and WriteDBManageTool_ store single values in
 * system tables.
 */
using System;
using System.Linq;
using System.IO;
using CLDBCommon;
using System.Windows.Forms;


public class modInitDBFunc
{
	/// <summary>
	/// 获取程序启动目录
	/// </summary>
	/// <returns></returns>
	public static string StartupPath()
	{
		return Application.StartupPath;
	}

	/// <summary>
	/// 获取当前根目录, 这里指的就是执行文件所在的目录
	/// </summary>
	/// <returns></returns>
	public static string CurrentDirectory()
	{
		return Application.StartupPath;
	}

    /// <summary>
    /// Returns true once ESUpg is filled and committed. newDb reports whether the database was
    /// created in this call. False comes back only when CreateDB_1 returns false; other failures
    /// are printed and rethrown.
    /// </summary>
    public static bool CreateESUpg_(CESTypeConnState st, string dbPath, ref bool newDb, string version = "")
    {
        try
        {
            CESTypeConnState myState = st;
            if (myState.dbmsType == CLDBCommon.DBMSTypes.MicrosoftSQLServer)
            {
                // On SQL Server the manager is built against master, since ESUpg may not exist
                // yet; db is switched to ESUpg before any accessor is created.
                myState.db = "master";
            }
            var mDbm = IDBMFactory.CreateIDBM(myState.dbmsType, myState);
            myState.db = "ESUpg";
            newDb = false;
            IDBAccessor mDba;

            // When ESUpg already exists, DeleteTable is called on sysfile with a null condition
            // before WriteFile2ESUpgDB_ inserts its rows afresh.
            if (mDbm.CheckDbExists("ESUpg"))
            {
                mDba = DBHelper.CreateDba(myState);
                mDba.DeleteTable("sysfile", null, "ESUpg");
            }
            else
            {
                string iniFileName = Path.Combine(StartupPath(), "ESUpg.ini");
                // The ini path is resolved against the startup folder.
                if (!CreateDB_1(mDbm, "ESUpg", dbPath, iniFileName, st.uid, myState.pwd, 8))
                {
                    return false;
                }
                newDb = true;
                mDba = DBHelper.CreateDba(myState);
            }


            WriteFile2ESUpgDB_(mDba);
            // The file named il in the startup folder feeds SaveLicA_. If that file is missing,
            // sysfile stays as WriteFile2ESUpgDB_ wrote it.
            SaveLicA_(mDba, System.IO.Path.Combine(StartupPath(), "il"));
            // An empty version leaves updateInfo alone; otherwise its version column is set with a
            // null condition.
            if (!string.IsNullOrEmpty(version))
            {
                cESParams fieldValue1 = new cESParams();
                fieldValue1.SetText(0, "version", version);
                mDba.UpdateTable("updateInfo", fieldValue1, null, "ESUpg");
            }
            mDba.CommitTrans();
            return true;
        }
        catch (Exception ex)
        {
            Console.WriteLine(ex.ToString());
            throw ex;
        }
    }

    private static void SaveLicA_(IDBAccessor dba, string licFile)
	{
		if (!File.Exists(licFile))
		{
			return;
		}
		string str2;
		string items = "";
		StreamReader reader = File.OpenText(licFile);
        int lineNo = 0;
		while (!reader.EndOfStream)
		{
			lineNo++;
			str2 = reader.ReadLine();
            switch (lineNo)
            {
                case 1:
                case 3:
                case 5:
                case 7:
                    str2 += "\r\n";
                    Pubfunc.f_appItemToList(str2, ref items, "", true);
                    break;
                default:
                    if (lineNo >= 9)
                    {
                        str2 += "\n";
                        Pubfunc.f_appItemToList(str2, ref items, "", true);
                    }
                    break;
            }
		}
		reader.Close();
		cESParams fields = new cESParams();
		cESParams condition = new cESParams();
		// WriteFile2ESUpgDB_ numbers found files 1, 2, 3 in the order of ESUpgFile.txt, so ids 8
		// and 13 are the eighth and thirteenth found entries.
		condition.SetInt(0, "fileId", 8);
		fields.SetText(0, "tmpAdd", items);
		// Unlike the other writes in CreateESUpg_, these updates pass no database name;
		// CreateESUpg_ calls CommitTrans after this method returns.
		dba.UpdateTable("sysfile", fields, condition);

		cESParams params1 = new cESParams();
		cESParams params2 = new cESParams();
		params2.SetInt(0, "fileId", 13);
		params1.SetText(0, "tmpAdd", items);
		dba.UpdateTable("sysfile", params1, params2);

	}

	/// <summary>
	/// Reads ESUpgFile.txt, where each line gives a file name followed by ifNeedReg, folder,
	/// coverExists and a text field. A line whose file exists neither under source nor in the
	/// startup folder is skipped and takes no fileId. All kept lines go to sysfile in one insert,
	/// then each file's bytes are loaded as a blob matched by fileName.
	/// </summary>
	private static void WriteFile2ESUpgDB_(IDBAccessor dba)
	{
		try
		{
			string filePath;
            string fileName;
            string str8;
            string str9;
            string str10;
            string str11;
            string str12;
            string fileNames = "";
			int fileId = 0;
			int num2;
			int folder;
            int coverExists;
            string[] fields;
            string line;
			string path = Path.Combine(StartupPath(), "ESUpgFile.txt");
			if (!File.Exists(path))
			{
				return;
			}
			StreamReader reader = File.OpenText(path);
			cESParams fieldValue1 = new cESParams();
			while (!reader.EndOfStream)
			{
				line = reader.ReadLine().Trim();
				fields = line.Split(new char[] { ',' });
				fileName = fields[0];
				filePath = CurrentDirectory() + Path.DirectorySeparatorChar + "source" + Path.DirectorySeparatorChar + fileName;
				// A blank line yields an empty name, which File.Exists rejects in both folders, so
				// that line is skipped.
				if (!File.Exists(filePath))
				{
					filePath = StartupPath() + Path.DirectorySeparatorChar + fileName;
					if (!File.Exists(filePath))
					{
						continue;
					}
				}
				// A found line with fewer than five comma-separated parts, or a non-number in
				// parts two to four, throws here and aborts the whole load through the outer
				// catch.
				num2 = int.Parse(fields[1]);
				folder = int.Parse(fields[2]);
				coverExists = int.Parse(fields[3]);
				str8 = fields[4];
				// The fifth field is stored as given in tmpDel, and in tmpAdd and tmpEnt after SM4
				// encryption under two different keys. tmpSpec holds the encrypted current time,
				// and tmpDesc holds that result encrypted again.
				str9 = DBHelper.EncryptSM4(str8, "<SM4_KEY_1>");
                str10 = DBHelper.EncryptSM4(DateTime.Now.ToString(), "<SM4_KEY_2>");
                str11 = DBHelper.EncryptSM4(str10, "<SM4_KEY_3>");
                str12 = DBHelper.EncryptSM4(str8, "<SM4_KEY_4>");

				// fileId counts only found lines. With lines a, b, c where b's file is missing, a
				// gets 1 and c gets 2.
				fileId++;
				// Each line's Sets at the fixed slot indexes 0 to 9 add the next row of fieldValue1,
				// so the one insert after the loop writes a row for every line.
				fieldValue1.SetInt(0, "fileId", fileId);
				fieldValue1.SetText(1, "fileName", fileName);
				fieldValue1.SetInt(2, "ifNeedReg", num2);
				fieldValue1.SetInt(3, "folder", folder);
				fieldValue1.SetInt(4, "coverExists", coverExists);
                fieldValue1.SetText(5, "tmpDel", str8);
                fieldValue1.SetText(6, "tmpAdd", str9);

                fieldValue1.SetText(7, "tmpSpec", str10);
                fieldValue1.SetText(8, "tmpDesc", str11);
                fieldValue1.SetText(9, "tmpEnt", str12);

                Pubfunc.f_appItemToList(fileName, ref fileNames, ",", false);
			}
			reader.Close();


            //--- 当录入的行较多时，执行会导致超时
            int tryCount = 0;
            // Only errors whose message contains ",timeout expired" are retried. Attempt n sleeps
            // n seconds before the next, so at most seven attempts run with 1+2+...+6 = 21 seconds
            // of waiting. The seventh failure, or any other error, is rethrown.
            while (true)
            {
                try
                {
                    tryCount++;
                    dba.InsertTable("sysfile", fieldValue1);
                    dba.CommitTrans();
                    break;
                }
                catch (Exception ex)
                {
                    if (ex.Message.Contains(",timeout expired") && tryCount <= 6)
                    {
                        System.Threading.Thread.Sleep(1000 * tryCount);
                    }
                    else
                    {
                        throw ex;
                    }
                }
            }

			string[] foundNames;
            cESParams fieldValue2;
            cESParams condition;
			// fileId above zero means at least one row was inserted; with none, the blob pass is
			// skipped.
			if (fileId > 0)
			{
				// fileNames holds only names that were found; blobs are loaded from "source", or else
				// from the startup folder.
				foundNames = fileNames.Split(new char[] { ',' });
				for (num2 = 0; num2 < foundNames.Length; num2++)
				{
                    modMain.showMsg(foundNames[num2]);
                    fieldValue2 = new cESParams();
                    condition = new cESParams();
                    fileName = foundNames[num2];
                    filePath = CurrentDirectory() + Path.DirectorySeparatorChar + "source" + Path.DirectorySeparatorChar + fileName;
                    // The path is resolved again in the same source-then-startup order. A file no
                    // longer present at this point is skipped without error.
                    if (!File.Exists(filePath))
                    {
                        filePath = StartupPath() + Path.DirectorySeparatorChar + fileName;
                    }
                    if (File.Exists(filePath))
                    {
                        condition.SetText(0, "fileName", fileName);
                        fieldValue2.SetBlob(0, "content", filePath);
                        //--- 当录入的数据较大时，执行会导致超时
                        int blobTryCount = 0;
                        // This uses the same timeout retry as the insert: up to seven attempts
                        // with waits of 1 to 6 seconds. Each blob is committed on its own.
                        while (true)
                        {
                            try
                            {
                                blobTryCount++;
                                dba.SetBlob("sysfile", fieldValue2, condition);
                                dba.CommitTrans();
                                break;
                            }
                            catch (Exception ex)
                            {
                                if (ex.Message.Contains(",timeout expired") && blobTryCount <= 6)
                                {
                                    System.Threading.Thread.Sleep(1000 * blobTryCount);
                                }
                                else
                                {
                                    throw ex;
                                }
                            }
                        } 
                    }
                }
			}
		}
		catch (Exception ex2)
		{
			// Errors are printed with a tag and rethrown, so CreateESUpg_ prints and rethrows them
			// as well.
			Console.WriteLine("error277:" + ex2.ToString());
            throw ex2;
		}
		finally
		{
		}
	}



	/// <summary>
	/// 创建空白数据库
	/// </summary>
	/// <param name="dbm"></param>
	/// <param name="dbName"></param>
	/// <param name="dbPath"></param>
	/// <param name="iniFileName"></param>
	/// <param name="dbUid"></param>
	/// <param name="dbPwd"></param>
	/// <param name="dbmsVersion"></param>
	public static bool CreateDB_1(IDBM20 dbm, string dbName, string dbPath, string iniFileName, string dbUid, string dbPwd, Int64 dbmsVersion = 8)
	{

        try
        {
            // The progress text comes from resource 41200, falling back to the given Chinese text,
            // and is formatted with dbName by ResourceControl.GetErrMsg.
            modMain.showMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(41200, "正在创建数据库 @ ......"), dbName));
            // Outside SQL Server, the database is created only when CheckDbExists reports it
            // missing; SQL Server uses ExistsNullDB for the same test. Either way, a failed
            // CreateDB throws with the manager's ErrDescription.
            if (dbm.dba.DBMSType != CLDBCommon.DBMSTypes.MicrosoftSQLServer)
            {
                if (!dbm.CheckDbExists(dbName))
                {
                    if (!dbm.CreateDB(dbName, dbPath))
                    {
                        throw new Exception(dbm.ErrDescription);
                    }
                } 
            }
            else
            {
                if (!dbm.ExistsNullDB(dbName))
                {
                    if (!dbm.CreateDB(dbName, dbPath))
                    {
                        throw new Exception(dbm.ErrDescription);
                    }
                } 
            }


            // An empty ini name means create only: no scripts run and the call reports success.
            if (string.IsNullOrEmpty(iniFileName))
            {
                return true;
            }

            if (!File.Exists(iniFileName))
            {
                throw new Exception("Cannot find ini file " + iniFileName);
            }

            ExecDbScripts_(dbm, dbName, iniFileName, dbUid, dbPwd);

            return true;
        }
        catch (Exception ex)
        {
            // Every failure, including a missing ini or a script error from ExecDbScripts_, leaves
            // as a new exception starting with "Fail to create" and the database name. This method
            // therefore never returns false.
            throw new Exception("Fail to create " + dbName + ": " + ex.Message);
        }
	}

	/// <summary>
	/// Turns the ini file into a comma list of its non-blank trimmed lines and runs them as scripts
	/// taken from the ini's own folder, plus the DBMS subfolder that ExecDbScripts_1_ adds. With
	/// passErr false a script error is thrown; with passErr true it is dropped.
	/// </summary>
	public static void ExecDbScripts_(IDBM20 dbm, string dbName, string iniFileName, string dbUid, string dbPwd, bool passErr = false)
	{
		modMain.showMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(41201, "初始化数据库 @ ......"), dbName));
		string iniDir;
        string line;
		string iniStr = "";
		int fileCount = 0;
        StreamReader reader = File.OpenText(iniFileName);
		while (!reader.EndOfStream)
		{
			line = reader.ReadLine().Trim();
			if (!string.IsNullOrEmpty(line))
			{
				Pubfunc.f_appItemToList(line, ref iniStr, ",", true);
			}
			// fileCount counts blank lines too. An ini holding only blank lines still calls
			// ExecDbScripts_1_, which returns at once on the empty list.
			fileCount++;
		}
		reader.Close();
		// GetFullPath resolves a relative ini name against the current working directory before
		// its folder is taken.
		string fullPath = System.IO.Path.GetFullPath(iniFileName);
		iniDir = System.IO.Path.GetDirectoryName(fullPath);
		Console.WriteLine(iniDir);
		if (fileCount > 0)
		{
            string errMsg = "";
			ExecDbScripts_1_(dbm, dbName, dbUid, dbPwd, iniStr, ref errMsg, iniDir);
            if (!passErr && !string.IsNullOrEmpty(errMsg))
            {
                throw new Exception(errMsg);
            }
		}

	}

	/// <summary>
	/// Runs each comma-separated name as scriptDir\name.sql in order and stops at the first
	/// failure. That failure is reported through errMsg, not thrown, and later scripts do not run;
	/// errMsg is left untouched on success. Example: fileNames "a,b" on DaMeng with scriptPath C:\x
	/// runs C:\x\DM\a.sql, then C:\x\DM\b.sql.
	/// </summary>
	public static void ExecDbScripts_1_(IDBM20 dbm, string dbName, string dbUid, string dbPwd, string fileNames, ref string errMsg, string scriptPath = "")
	{
		string scriptName = "";
		try
		{
			if (string.IsNullOrEmpty(fileNames))
			{
				return;
			}
			string scriptDir;
			if (!string.IsNullOrEmpty(scriptPath))
			{
				scriptDir = scriptPath;
			}
			else
			{
				scriptDir = StartupPath();
			}
			// Only these four DBMS types get a subfolder; any other type reads scripts straight
			// from scriptDir.
			if (dbm.dba.DBMSType == DBMSTypes.Kingbase)
			{
				scriptDir += Path.DirectorySeparatorChar + "KingbaseES";
			}
			else if (dbm.dba.DBMSType == DBMSTypes.DaMeng)
			{
				scriptDir += Path.DirectorySeparatorChar + "DM";
			}
			else if (dbm.dba.DBMSType == DBMSTypes.MicrosoftSQLServer)
			{
				scriptDir += Path.DirectorySeparatorChar + "MsSql";
			}
			else if (dbm.dba.DBMSType == DBMSTypes.OpenGauss)
			{
				scriptDir += Path.DirectorySeparatorChar + "openGauss";
			}

			foreach (string name in fileNames.Split(new char[] { ',' }))
			{
				scriptName = name;
				string scriptFile = scriptDir + Path.DirectorySeparatorChar + scriptName + ".sql";

				dbm.ExecScriptFile(dbName, scriptFile, dbUid, dbPwd);
			}
		}
		catch (Exception ex)
		{
			// scriptName holds the failing name, or is empty when the failure happens before the
			// loop starts.
			errMsg = "error in executing " + scriptName + ": " + ex.Message;
		}
	}


	/// <summary>
	/// Sets the version column in updateInfo of ESUpg, in ES_SysInfo of ESSystem, and in
	/// ES_HomeInfo of ESModel and of every name in the comma list appDbs. It then commits once at
	/// the end.
	/// </summary>
	public static void WriteVersion2DB_(CESTypeConnState st, string version, string appDbs)
	{
		IDBAccessor dba = DBHelper.CreateDba(st);
		cESParams field = new cESParams();
		field.SetText(0, "version", version);
		dba.UpdateTable("updateInfo", field, null, "ESUpg");
		dba.UpdateTable("ES_SysInfo", field, null, "ESSystem");
		dba.UpdateTable("ES_HomeInfo", field, null, "ESModel");
		if (!string.IsNullOrEmpty(appDbs))
		{
			string[] appDbNames = appDbs.Split(new char[] { ',' });
			for (int i = 0; i < appDbNames.Length; i++)
			{
				dba.UpdateTable("ES_HomeInfo", field, null, appDbNames[i]);
			}
		}
        dba.CommitTrans();

	}

	/// <summary>
	/// Stores path in the DBManageTool column of ES_SysInfo in ESSystem and commits.
	/// </summary>
	public static void WriteDBManageTool_(CESTypeConnState st, string path)
	{
		IDBAccessor dba = DBHelper.CreateDba(st);
		cESParams fieldValue1 = new cESParams();
		fieldValue1.SetText(0, "DBManageTool", path);
		dba.UpdateTable("ES_SysInfo", fieldValue1, null, "ESSystem");
        dba.CommitTrans();
	}
}
