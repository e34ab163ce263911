/*
 * Loads and saves server, database, advanced, es_ui and imListan settings in an INI file located
 * by _GetIniFile. Read also normalizes the password entries and writes them back, so reading can
 * change the file. Keys that describe the driver are read and written only when driverType is not
 * MSSQL. dbPwd_0 and dbPwd2_0 record the password values last read or written.
 */
using System;
using System.IO;
using CLDBCommon;

public class ServerIni: IniHelper
{
    public string server;
    public int port;
    public int max_fd_size;
    public string driverName = "";
    public string connStrTemplate = "";
    public string dtcHost;
    public string encoding = "";
    public string dbServer;
    public int dbPort;
    public string dbUid;
    public string dbPwd;
    public string dbPwd2;
    public string db;
    public string mainDatabase = "";
    public string entryDb = "";
    public CLDBCommon.DBMSTypes dbmsType;
    private string dbPwd_0;
    private string dbPwd2_0;
    public string dbPwdType;
    public CLDBCommon.EnumDriverType driverType;
    public int fwInterval;
    public bool fwDisabled;
    public int enablePrompt;
    public string imPort;
    public int imTargetEnable;
    public int imRemainingAction;

    /// <summary>A database password as the file keeps it (dbPwd, encrypted).</summary>
    public string EncryPwd(string pwd)
    {
        return ES_Pub_Functions.DBHelper.EncryptDbPwd_(pwd);
    }

    public void Read(string iniFile)
    {
        // An empty result means no candidate file was found and leads to the exception below.
        string filepath = _GetIniFile(iniFile);
        if (filepath != "")
        {
            Init(filepath);
            // No default is given, so a missing server key yields an empty string.
            server = IniRead("server", "server");
            port = IniRead_int("server", "port", 7777);
            max_fd_size = IniRead_int("server", "max_fd_size", 400);
            dtcHost = IniRead("database", "dtcHost", "");
            // The stored integer is cast straight to the enum, so an unlisted number still
            // converts without error.
            dbmsType = (CLDBCommon.DBMSTypes)IniRead_int("database", "dbmsType", 0);
            dbServer = IniRead("database", "dbServer", "");
            dbPort = IniRead_int("database", "dbPort", 0);
            dbUid = IniRead("database", "dbUid", "");
            dbPwd = IniRead("database", "dbPwd", "");
            dbPwdType = IniRead("database", "dbPwdType", "");
            db = IniRead("database", "database", "");

            fwInterval = IniRead_int("advanced", "fwinterval", 60);
            // Only exactly 1 disables. Any other number leaves fwDisabled false.
            fwDisabled = (IniRead_int("advanced", "fwdisabled", 0) == 1);

            enablePrompt = IniRead_int("es_ui", "enablePrompt", 1);

            imPort = IniRead("imListan", "port", "8888");
            imTargetEnable = IniRead_int("imListan", "enableTar", 0);
            imRemainingAction = IniRead_int("imListan", "remainingAction", 0);

            // dbPwd2 is only read when a type is present. Matching passwords clear the type, e.g.
            // dbPwdType=2 with dbPwd=abc and dbPwd2=abc becomes "" and is rewritten below.
            if (!string.IsNullOrEmpty(dbPwdType))
            {
                dbPwd2 = IniRead("database", "dbPwd2", "");
                if (dbPwd == dbPwd2)
                {
                    dbPwdType = "";
                }
            }
            // Reached when the type was missing or both passwords matched. dbPwd is written back
            // unchanged and copied into dbPwd2, so the file ends with type 1 and equal passwords.
            if (string.IsNullOrEmpty(dbPwdType))
            {
                IniWrite("database", "dbPwd", dbPwd);
                IniWrite("database", "dbPwdType", "1");
                dbPwdType = "1";
                dbPwd2 = dbPwd;
                IniWrite("database", "dbPwd2", dbPwd2);
            }
            // Snapshot of the password values as loaded; Write refreshes it after saving.
            dbPwd_0 = dbPwd;
            dbPwd2_0 = dbPwd2;
            // Defaults to MSSQL when the key is absent, in which case the driver keys below are
            // skipped and keep their field defaults.
            driverType = (CLDBCommon.EnumDriverType)IniRead_int("database", "driverType", (int)(EnumDriverType.MSSQL));
            if (driverType != EnumDriverType.MSSQL)
            {
                driverName = IniRead("database", "driverName");
                connStrTemplate = IniRead("database", "connStrTemplate", "");
                encoding = IniRead("database", "encoding", "");
                mainDatabase = IniRead("database", "mainDatabase", "");
                entryDb = IniRead("database", "entryDb", "");
                // Empty entryDb falls back to a name whose case depends on dbmsType: upper case
                // for MSSQL, lower case otherwise.
                if (entryDb == "")
                {
                    if (dbmsType == DBMSTypes.MSSQL)
                        entryDb = "ENTRYDB";
                    else
                        entryDb = "entrydb";
                }
            }
        }
        else
        {
            throw new Exception(string.Format("无法读取配置文件artery_server.ini! 请尝试修改环境变量{0}", iniFile));
        }
    }

    public void Write(string iniFile)
    {
        // Resolves the path the same way Read does, so an existing file found elsewhere is updated
        // instead of one at the literal iniFile path.
        iniFile = _GetIniFile(iniFile);
        Init(iniFile);
        IniWrite("server", "server", server);
        // Zero is treated as unset: port 0 is saved as 7777 and max_fd_size 0 as 400, matching
        // Read's defaults.
        IniWrite("server", "port", (port == 0) ? "7777" : port.ToString());
        IniWrite("server", "max_fd_size", (max_fd_size == 0) ? "400" : max_fd_size.ToString());
        IniWrite("database", "dtcHost", dtcHost);
        IniWrite("database", "dbmsType", ((int)dbmsType).ToString());
        IniWrite("database", "dbServer", dbServer);
        IniWrite("database", "dbPort", dbPort.ToString());
        IniWrite("database", "dbUid", dbUid);
        IniWrite("database", "dbPwd", dbPwd);
        IniWrite("database", "dbPwd2", dbPwd2);
        IniWrite("database", "dbPwdType", dbPwdType);
        // A null db is written as an empty value rather than passed through as null.
        IniWrite("database", "database", string.IsNullOrEmpty(db) ? ("") : db);
        dbPwd_0 = dbPwd;
        dbPwd2_0 = dbPwd2;
        IniWrite("database", "driverType", ((int)driverType).ToString());
        // Mirrors Read: for MSSQL these keys are not written, and any existing entries stay in the
        // file untouched.
        if (driverType != EnumDriverType.MSSQL)
        {
            IniWrite("database", "driverName", driverName);
            IniWrite("database", "connStrTemplate", connStrTemplate);
            IniWrite("database", "encoding", encoding);
            IniWrite("database", "mainDatabase", mainDatabase);
            IniWrite("database", "entryDb", entryDb);
        }
    }

    /// <summary>
    /// Returns iniFile if it exists. Otherwise it searches for the bare file name in the base
    /// directory, its parent and grandparent, then each IM_SERVER_CFG entry, and returns the first
    /// hit. It returns "" when nothing matches or any step throws.
    /// </summary>
    public static string _GetIniFile(string iniFile)
    {
        string filePath;
        try
        {
            if (File.Exists(iniFile))
            {
                filePath = iniFile;
            }
            else
            {
                int pos;
                string fileName;
                string exeFile;
                string envVar;
                string[] dirVec;
                string path;
                DirectoryInfo t;
                fileName = iniFile;
                // Strips the directory part, e.g. C:\cfg\a.ini becomes a.ini on Windows. A name
                // without a separator is used as given.
                pos = iniFile.LastIndexOf(Path.DirectorySeparatorChar);
                if (pos >= 0)
                {
                    fileName = iniFile.Substring(pos + 1);
                }
                // BaseDirectory is joined without inserting a separator.
                exeFile = AppDomain.CurrentDomain.BaseDirectory + fileName;
                if (File.Exists(exeFile))
                {
                    return exeFile;
                }

                t = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent;
                if (t != null)
                {
                    path = t.FullName + Path.DirectorySeparatorChar + fileName;
                    if (File.Exists(path))
                    {
                        return path;
                    }
                    if (t.Parent != null)
                    {
                        path = t.Parent.FullName + Path.DirectorySeparatorChar + fileName;
                        if (File.Exists(path))
                        {
                            return path;
                        }
                    }
                }

                envVar = Environment.GetEnvironmentVariable("IM_SERVER_CFG");
                if (String.IsNullOrEmpty(envVar))
                {
                    return "";
                }
                // Entries are tried from last to first, so with D:\a;D:\b the file in D:\b wins
                // when both exist.
                dirVec = envVar.Split(new Char[] { ';' });
                for (int i = dirVec.Length - 1; i >= 0; --i)
                {
                    path = dirVec[i] + Path.DirectorySeparatorChar + fileName;
                    if (File.Exists(path))
                    {
                        return path;
                    }
                }
                filePath = "";
            }
        }
        catch (Exception)
        {
            // Any exception during the search, such as an invalid path, is swallowed and reported
            // as not found.
            filePath = "";
        }
        return filePath;
    }
}
