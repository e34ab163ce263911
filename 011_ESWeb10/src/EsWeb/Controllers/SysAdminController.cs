/*
 * Serves the system administrator's endpoints: the system password, browsing the server's file
 * system, backup and restore of application databases and their network-disk folders, database
 * checks, login and access rules, application and data-sync management, database connection
 * settings, control of named services, notification channels, backup plans, logs and login-page
 * options. Nearly every action creates a repository, connects it with the connection state st
 * (some use thisConn.m_stateForEsCore3), calls it and turns the outcome into an ApiResult,
 * reporting failures through EchoError or an Api(-1, ...) result. Long jobs go through AsyncCall,
 * which runs the work on a new thread, records its progress under a token in Cache with
 * Util.SaveFile, and returns that token's state after at most two seconds, whether or not the work
 * has finished. Shared state used here includes Global.m_oSysSetting, Global.g_oIni,
 * NFSCmd.g_oNFSCmd, WebCache and several ini and config files on disk.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Web;
using System.Data;
using System.Xml;
using System.Web.Mvc;
using System.DirectoryServices;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Converters;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Data.SqlClient;
using EsWeb.Models;
using EsWeb.Utility;
using ESCore;

namespace EsWeb.Controllers
{
    /// <summary>
    /// The Auth filter with role SysAdmin sits on the class, so it covers every action below,
    /// including the async ones and the helpers they call.
    /// </summary>
    [Auth(Roles = "SysAdmin")]
    public class SysAdminController : SysManageController
    {
        # region 应用管理

        /// <summary>
        /// 修改系统管理口令
        /// </summary>
        /// <returns>失败返回错误信息</returns>
        public ApiResult ChangePwd()
        {
            // All three form fields must be present: a missing field gives null, and Trim on null
            // throws before any check runs. Values are trimmed, so leading and trailing spaces
            // never become part of the password.
            string sOld = Request["oldpw"].Trim();
            string sNew = Request["newpw"].Trim();
            string s2 = Request["newpw2"].Trim();

            // Only the two new-password fields are checked for blank here; the old password goes
            // to SetPwd unchecked, and SetPwd decides whether it matches.
            if(String.IsNullOrWhiteSpace(sNew) || String.IsNullOrWhiteSpace(s2))
                return Api(-1,mRm.GetString("R84136"));

            // The comparison uses the trimmed values, so "abc " and "abc" count as the same
            // password.
            if(sNew != s2)
                return Api(-1,mRm.GetString("R84135"));

            // SetPwd gets both old and new values; on failure the reply text is built as
            // "ErrNumber:ErrDescription" from the repository.
            ESSysSettingRepo oSet = new ESSysSettingRepo();
            oSet.Connect(st);
            if(!oSet.SetPwd(sOld,sNew))
                return Api(-1,oSet.ErrNumber+":"+oSet.ErrDescription);

            // Global.LogSysPwd is reached only after SetPwd succeeded, so a failed change is never
            // logged as the new password.
            Global.LogSysPwd(sNew);
            return Api();
        }


        /// <summary>
        /// 获取文件系统目录列表，显示在目录浏览面板
        /// </summary>
        /// <param name="path">当前目录/上层目录下包括的子目录</param>
        /// <param name="withFile">
        /// 1. true=返回目录+文件，如果存在对应的pattern文件，则pattern存储在errDescription属性
        /// 2. false[default]=返回目录
        /// </param>
        /// <param name="type">
        /// 0:数据库备份（column=column|path=path|真实路径
        /// 1:网盘配置（column=column|path=path|真实路径
        /// 2:证书（column=ca,clientca|path=crt,cer|真实路径
        /// 3:证书秘钥（column=key|path=key|真实路径
        /// 4:系统数据库本体
        /// </param>
        public ApiResult GetFsDir(string path,bool withFile = false,int type = 0)
        {
            // An empty path means the top level: instead of a folder listing the reply holds the
            // drives. A null path does not take this branch.
            if(path == "")
            {

                // Only fixed and removable drives are listed; network, optical and RAM drives are
                // dropped. For each drive, path and text are both the root name, such as "C:\",
                // and the list is sorted by that name.
                var drivers = DriveInfo.GetDrives()
                    .Where(o => o.DriveType == DriveType.Fixed || o.DriveType == DriveType.Removable)
                    .Select(t => new
                                 {   path = t.Name,
                                     text = t.Name
                                 } )
                    .OrderBy(t => t.path);

                return Api(new
                           {PATH = drivers});
            }

            // Subdirectories with the Hidden or System attribute flag are skipped; the rest are
            // sorted by full path. A path that does not exist makes GetDirectories throw.
            var dirs = new DirectoryInfo(path).GetDirectories()
                .Where(t =>     (t.Attributes & FileAttributes.Hidden) != FileAttributes.Hidden
                             && (t.Attributes & FileAttributes.System) != FileAttributes.System)
                .Select(t => new
                             {
                                 path = t.FullName,
                                 text = t.Name,
                             } )
                .OrderBy(t => t.path);

            // Without withFile the reply stops here with directories only, and type is ignored.
            if(!withFile)
                return Api(new
                           {PATH = dirs});

            // The file patterns depend on type. The backup extension comes from the DBMS: "bak"
            // for SQL Server, "dmp" for every other type, so type 0 on SQL Server searches
            // "ESDBBak_*.bak". A type outside 0 to 4 leaves the list empty, which gives no files
            // and an empty PATTERN.
            var defbak = new List<string>();
            var dmp = (st.dbmsType != CLDBCommon.DBMSTypes.MSSQLServer)?"dmp":"bak";
            if(type == 0)
                defbak.Add("ESDBBak_*."+dmp); //数据库备份
            else if(type == 1)
                defbak.Add("NFSInfo.xml"); //网盘配置
            else if(type == 2)
                defbak.AddRange(new [] {"*.cer","*.crt"}); //证书
            else if(type == 3)
                defbak.Add("*.key"); //证书秘钥
            else if(type == 4)
                defbak.Add("ESDBBak_*_ESSystem_*."+dmp); //系统数据库本体，目前只供sqlsevr使用

            // Each pattern is searched on its own and the results are appended, so type 2 runs two
            // searches, one for "*.cer" and one for "*.crt". Hidden and system files are skipped
            // just as for directories.
            var f = new List<FileInfo>();
            foreach(string s in defbak)
            {
                f.AddRange(new DirectoryInfo(path).GetFiles(s)
                    .Where(t =>     (t.Attributes & FileAttributes.Hidden) != FileAttributes.Hidden
                               && (t.Attributes & FileAttributes.System) != FileAttributes.System)
                               .ToList());
            }
            // Files from all patterns are merged and sorted by full path, so "*.cer" and "*.crt"
            // results are interleaved rather than grouped.
            var files = f.Select(t => new
                        {
                            path = t.FullName,
                            text = t.Name
                        } )
                .OrderBy(t => t.path);

            // PATTERN is the patterns joined with commas, such as "*.cer,*.crt" for type 2, so the
            // client can show which filter was applied.
            return Api(new
                       {PATH = dirs,FILE = files,PATTERN = String.Join(",",defbak)});
        }

        /// <summary>
        /// 创建目录
        /// </summary>
        /// <param name="path"></param>
        public ApiResult CreatePath(string path)
        {
            // The existence check keeps the action a no-op for an existing directory;
            // CreateDirectory also creates any missing parent folders.
            if(!Directory.Exists(path))
                Directory.CreateDirectory(path);

            return Api();
        }

        /// <summary>
        /// 重命名目录
        /// </summary>
        /// <param name="oldPath"></param>
        /// <param name="newPath"></param>
        public ApiResult RenamePath(string oldPath,string newPath)
        {
            // A move onto an existing directory is refused with "path exist" before Directory.Move
            // is tried.
            if(Directory.Exists(newPath))
                return Api(-1,"path exist");

            // Directory.Move renames or moves the whole tree; it throws if oldPath does not exist.
            Directory.Move(oldPath,newPath);

            return Api();
        }

        /// <summary>
        /// 获取可选应用列表
        /// </summary>
        public ApiResult GetApps()
        {
            // _GetApps is called with its default checkNfs = true, so the reply includes the
            // network-disk flags and the containsNfsTab and isFileLocalServ values.
            return Api(_GetApps());
        }

        /// <summary>
        /// 备份应用系统。
        /// </summary>
        /// <param name="ids">多个应用id</param>
        /// <param name="path">物理路径</param>
        /// <param name="filePath">指定备份文件路径，可以为null</param>
        /// <param name="type">0=选定的应用数据备份，1=system 数据备份，2=应用数据备份（含关联配置）</param>
        [ActionName("BackupAsync")]
        public ApiResult BackupAsync(List<int> ids,string path,string filePath,int type=0)
        {
            // The backup runs inside AsyncCall, so the reply is the token state after up to two
            // seconds, not the backup result.
            return AsyncCall(tk =>
            {
                ESBackUpRepo oBackUpRepo = new ESBackUpRepo();
                oBackUpRepo.Connect(st);
                string errMsg = "";
                // The first argument is 0 only when at most one id is given and type is not 1;
                // otherwise it is 1. So ids [5] with type 0 or 2 gives 0, ids [5,6] gives 1, and
                // ids [5] with type 1 gives 1. The ids are joined as "5,6". A null ids list throws
                // here, and AsyncCall records that as status -1.
                if(!oBackUpRepo.BackupApps(ids.Count <= 1 && type!=1?0:1,String.Join(",",ids),path,ref errMsg,filePath))
                    EchoError(oBackUpRepo);
            });

        }

        /// <summary>
        /// 获取修复应用列表
        /// </summary>
        /// <param name="path">备份文件</param>
        public ApiResult GetRestoreApps(string path)
        {
            // The application list is needed because each app's database gets its own backup file
            // name derived from the system backup file.
            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(st);
            cESApplications oApps = oAppRepo.GetAll();
            if(oAppRepo.ErrNumber != 0)
                EchoError(oAppRepo);

            // With no registered applications nothing can be restored, so the reply is an error
            // instead of an empty list.
            if(oApps.Count <= 0)
                return Api(-1,Util.GetString(mRm,"R38544","该系统无可还原应用"));

            // The per-app file name is made by turning "_ESSystem_" into a format slot. For path
            // "D:\bak\ESDBBak_X_ESSystem_1.bak" the pattern is "ESDBBak_X_{0}_1.bak", and app
            // database "App1" maps to "D:\bak\ESDBBak_X_App1_1.bak". Without "_ESSystem_" in the
            // name, every app maps to the same file.
            string sBakPath = Path.GetDirectoryName(path);
            string sFileName = Path.GetFileName(path).Replace("_ESSystem_","_{0}_");
            // The DBMS-specific manager is only used to ask whether each app's database already
            // exists on the server.
            IDBM20 oIDBM = IDBMFactory.CreateIDBM(st.dbmsType,st);

            cESRestore oRestore = new cESRestore();
            oRestore.Connect(st);
            // DBPATH in the reply is the system database path reported by cESRestore.
            string sESSystemDBPath = oRestore.GetESSystemDBPath();

            // Select is lazy, so CheckDbExists and File.Exists run when the result is enumerated
            // during serialization. btn1 is true only when the derived backup file exists next to
            // the system backup.
            var apps = oApps.Select(t => new
            {
                t.AppId,
                t.Db,
                t.AppName,
                dbExists = oIDBM.CheckDbExists(t.Db),
                dbPath = Path.Combine(sBakPath,string.Format(sFileName,t.Db)),
                btn1 = System.IO.File.Exists(Path.Combine(sBakPath,string.Format(sFileName,t.Db)))
            });

            return Api(new{
                       APPLIST = apps,
                       DBPATH = sESSystemDBPath});
        }

        /// <summary>
        /// 强制实施一个同步的过程， 使异步方式来等待其结果返回
        /// </summary>
        /// <param name="act">要执行的动作</param>
        /// <returns>成功失败的结果</returns>
        ApiResult AsyncCall(Action<string> act)
        {
            // The token joins the session id, the current tick count and a random number below
            // 1000, giving a form like "sid_<ticks>_42". It keys this job's progress in Cache.
            var tk = st.loginInfo.sesId + "_" + DateTime.Now.Ticks + "_" + new Random().Next(1000);
            // Progress 0 is stored before the thread starts, so a FileResult call made at once
            // already finds an entry for the token.
            Util.SaveFile(Cache,null,"","",tk,0);


            // The event is set only when the work succeeds; after an exception nothing sets it,
            // and the caller waits the full two seconds.
            var wait = new ManualResetEvent(false);


            // Any exception thrown inside act is caught here and stored as status -1 with its
            // message; a normal return stores 100. The act receives the token, so it can record
            // its own progress under the same key.
            Action<object> doNothing = (obj) =>
            {
                try
                {
                    act(tk);
                    Util.SaveFile(Cache,null,"","",tk,100);
                    wait.Set();
                }
                catch(Exception o)
                {
                    Util.SaveFile(Cache,null,"","",tk,-1,"",o.Message);
                }
            };
            // A dedicated thread runs the work; it keeps running after this request has returned.
            Thread async = new Thread(doNothing.Invoke);
            async.Start();

            // The wait is capped at 2000 ms, and the return value is ignored. A job that ends
            // sooner returns its final state at once; a longer job returns the state stored so
            // far, usually 0.
            wait.WaitOne(2000,false);

            // The reply is whatever Util.FileResult finds in Cache for the token at this moment.
            return Api(Util.FileResult(Cache,tk));
        }

        /// <summary>
        /// 检查口令是否正确
        /// </summary>
        /// <param name="pwd">口令</param>
        void CheckSysPwd(string pwd)
        {
            // CheckPwd is called with false as its second argument; a wrong password is reported
            // through EchoError. Callers run this on the worker thread before the work it guards.
            ESSysSettingRepo oSetting = new ESSysSettingRepo();
            oSetting.Connect(st);
            if(!oSetting.CheckPwd(pwd,false))
                EchoError(oSetting);
        }

        /// <summary>
        /// 恢复系统数据库
        /// </summary>
        /// <param name="pwd">系统管理口令</param>
        /// <param name="path">数据库备份路径</param>
        [ActionName("RestoreSysAsync")]
        public ApiResult RestoreSysAsync(string pwd,string path)
        {
            // The password check runs first inside the worker, then RestoreSystemDB restores from
            // the given backup file.
            return AsyncCall(tk =>
            {
                CheckSysPwd(pwd);

                cESRestore oRestore = new cESRestore();
                oRestore.Connect(st);
                if(!oRestore.RestoreSystemDB(path))
                    EchoError(oRestore);
            });
        }

        /// <summary>
        /// 清理备份库
        /// </summary>
        /// <param name="pwd">系统管理口令</param>
        /// <param name="dbs">备份库</param>
        [ActionName("ClrUnuseAppAsync")]
        public ApiResult ClrUnuseAppAsync(string pwd,List<string> dbs)
        {
            // The password is checked once before any database is touched.
            return AsyncCall(tk =>
            {
                CheckSysPwd(pwd);

                ESApplicationRepo oAppRepo = new ESApplicationRepo();
                oAppRepo.Connect(st);
                IDBM20 oIDBM = IDBMFactory.CreateIDBM(st.dbmsType,st);
                // Each name is looked up as an application database; only names with no registered
                // application (AppId 0) are dropped, so a database still used by an app is kept. A
                // lookup error is reported through EchoError. A null dbs list throws, which
                // AsyncCall records as -1.
                foreach(var db in dbs)
                {
                    cESApplication oApp = oAppRepo.GetOne(db);
                    if(oAppRepo.ErrNumber != 0)
                        EchoError(oAppRepo);

                    if(oApp.AppId == 0)
                        oIDBM.DropDB(db);
                }
            });
        }

        /// <summary>
        /// 删除应用系统
        /// </summary>
        /// <param name="pwd">系统管理口令</param>
        /// <param name="appId">应用id</param>
        /// <returns></returns>
        [ActionName("DelAppAsync")]
        public ApiResult DelAppAsync(string pwd,int appId)
        {
            return AsyncCall(tk =>
            {
                CheckSysPwd(pwd);

                ESApplicationRepo oAppRepo = new ESApplicationRepo();
                oAppRepo.Connect(st);
                // Delete is called with false as its second argument, and its boolean result is
                // not examined, so the token reaches 100 unless Delete throws.
                oAppRepo.Delete(appId,false);
            });
        }

        /// <summary>
        /// 新建应用系统
        /// </summary>
        /// <param name="appName">应用名</param>
        /// <param name="dbName">数据库名</param>
        /// <param name="dbPath">数据库路径</param>
        [ActionName("CreateAppAsync")]
        public ApiResult CreateAppAsync(string appName, string dbName, string dbPath)
        {
            return AsyncCall(tk =>
            {
                ESApplicationRepo oAppRepo = new ESApplicationRepo();
                oAppRepo.Connect(st);

                string sMsg = "";
                // The database name fills both Alias and Db.
                cESApplication oApp = new cESApplication()
                {
                    AppName = appName,
                    Alias = dbName,
                    Db = dbName,
                    DbPath = dbPath
                };
                // Uniqueness is checked before Create; CheckUnique fills sMsg, which is inserted
                // into the localized error text.
                if(!oAppRepo.CheckUnique(ref sMsg,oApp))
                    EchoError(-1, ResourceExternal.ErrMsg(Util.GetString(mRm,"R52623","新建应用系统失败，@"), sMsg));

                if(!oAppRepo.Create(oApp))
                    EchoError(oAppRepo);
            });
        }

        /// <summary>
        /// 恢复应用系统
        /// </summary>
        /// <param name="appId">应用id</param>
        /// <param name="pwd">系统管理口令</param>
        /// <param name="path">数据库备份路径</param>
        [ActionName("RestoreAsync")]
        public ApiResult RestoreAsync(int appId, string pwd, string path)
        {
            return AsyncCall(tk =>
            {
                //检查口令
                ESSysSettingRepo oSetting = new ESSysSettingRepo();
                oSetting.Connect(st);
                if(!oSetting.CheckPwd(pwd,false))
                    EchoError(oSetting);

                cESRestore oRestore = new cESRestore();
                oRestore.Connect(st);
                // RestoreDB restores the app's database from the backup file at path.
                if(!oRestore.RestoreDB(appId,path))
                    EchoError(oRestore);

                // After the restore, users are synchronized by ConsolidatedAccount with its
                // default empty db argument. Any failure there is swallowed, so the token still
                // reaches 100.
                ConsolidatedAccount();
            });
        }

        //统一管理打开账号
        private void ConsolidatedAccount(string db = "")
        {
            // The settings are read on every call. Users are synchronized only when the
            // ConsolidatedAccount option is on; with the option off, or settings missing, nothing
            // happens.
            try
            {
                ESSysSettingRepo oSysSetting = new ESSysSettingRepo();
                oSysSetting.Connect(st);
                cESSysSetting sSetting = oSysSetting.GetOption();
                if(sSetting != null && sSetting.ConsolidatedAccount)
                {
                    ESUserRepo oUserRepo = new ESUserRepo();
                    oUserRepo.Connect(st);
                    // A failed sync is turned into an exception, but the empty catch below
                    // swallows it together with every other exception, so callers never see a
                    // failure from this method.
                    if(!oUserRepo.SynchronousUserToOtherdb(db))
                        throw new Exception(oUserRepo.ErrDescription);
                }
            }
            catch(Exception)
            {
            }
        }

        #endregion

        #region 还原NFS管理器
        /// <summary>
        /// 获取配置目录
        /// </summary>
        /// <param name="appId">应用id</param>
        /// <param name="path">备份目录</param>
        public ApiResult GetRestoreNfs(int appId,string path)
        {
            // appId 0 selects every application; any other value selects only that one.
            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(st);
            cESApplications oApps = oAppRepo.GetAll();

            //1.获取有网盘的系统
            ESBackUpRepo oESBackUpRepo = new ESBackUpRepo();
            // FindNFSServer decides which apps have a network disk; apps without one are left out
            // of APPLIST entirely.
            oESBackUpRepo.Connect(st);
            var apps = new List<object>();
            foreach(cESApplication oApp in oApps)
            {
                if(oApp.AppId == appId || appId == 0)
                {
                    //看看有没有存储系统网盘
                    if(oESBackUpRepo.FindNFSServer(oApp.AppId))
                    {
                        string sNFSCfgPath = path; //直接指定

                        //自动定位配置文件
                        if(appId == 0)
                        {
                            // 1.全系统备份到ESDBBak
                            string sFileName = Path.GetFileNameWithoutExtension(path).Replace("_ESSystem_","_{0}_").Replace("ESDBBak_","nfs_");
                            // The extension was dropped by GetFileNameWithoutExtension, so the
                            // derived folder name carries no ".bak" or ".dmp".
                            sNFSCfgPath = Path.Combine(Path.GetDirectoryName(path), string.Format(sFileName, oApp.Db), "NFSInfo.xml");
                        }
                        else
                        {
                            // 2.以单个应用为基础的备份
                            string sFileName = Path.GetFileNameWithoutExtension(path).Replace("ESDBBak_","nfs_");
                            sNFSCfgPath = Path.Combine(Path.GetDirectoryName(path), sFileName, "NFSInfo.xml");

                        }
                        // path is the config file only when it exists; otherwise it is empty, and
                        // the app is still listed.
                        apps.Add(new
                        {   oApp.AppId,
                            oApp.AppName,
                            oApp.Db,
                            path = System.IO.File.Exists(sNFSCfgPath)?sNFSCfgPath:""
                        });
                    }
                }
            }
            return Api(new{APPLIST = apps});
        }

        /// <summary>
        /// 恢复系统网盘
        /// </summary>
        /// <param name="appId">应用id</param>
        /// <param name="db">数据库</param>
        /// <param name="path">网盘配置文件路径</param>
        public ApiResult RestoreNfsCfg(int appId,string db,string path)
        {
            // The caller may pass the NFSInfo.xml file itself or its folder; both are reduced to
            // the folder, which is what CompareDBwithXML and the later steps use.
            if(path.EndsWith("NFSInfo.xml"))
                path = Path.GetDirectoryName(path);


            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(st);
            cESApplications oApps = oAppRepo.GetAll();
            foreach(cESApplication oApp in oApps)
            {
                // Every app that matches (all apps when appId is 0) runs the comparison, each with
                // a fresh cESRestore. The call receives the requested appId.
                if(oApp.AppId == appId || appId == 0)
                {
                    //2.检查配置文件数据库与还原网盘是否存在
                    cESRestore oESRestore = new cESRestore();
                    oESRestore.Connect(st);
                    string sNoNAS = "";
                    // When the comparison returns true, a non-empty sNoNAS names network disks
                    // registered in the database but missing from the backup folder, and is
                    // reported as an error. Otherwise a non-empty ErrDescription is reported.
                    if(oESRestore.CompareDBwithXML(appId,path,ref sNoNAS))
                    {
                        if(!string.IsNullOrEmpty(sNoNAS))
                            EchoError(-1, ResourceExternal.ErrMsg(Util.GetString(mRm,"R44480","数据库中登记了系统网盘 @ ，在指定的网盘备份目录中不存在，请检查是否选错了目录"),sNoNAS));
                        if(!string.IsNullOrEmpty(oESRestore.ErrDescription))
                            EchoError(oESRestore);
                    }
                }
            }

            //已选应用系统为空
            if(string.IsNullOrEmpty(db))
                return Api();

            //3.获取选择应用系统名应用目录
            var nfs = new NFSFolderRepo();
            // The folder repository connects to the chosen application database, not to the system
            // database.
            nfs.Connect(st,db);
            cNFSFolders oNFSFolders = nfs.GetAll(new CESType_FolderFilter());

            // Each folder gets the id "Server\Folder", the same key RestoreNfsCheck and
            // RestoreNfsAsync use to match submitted items. pwd is always sent as an empty string.
            var folders = oNFSFolders.Select(t => new
                                              { id = t.ServerName +  "\\" + t.FolderName,
                                                  t.Ip,
                                                  t.WinUser,
                                                  t.Path,
                                                  t.AppId,
                                                  t.ServerId,
                                                  t.Port,
                                                  t.FolderName,
                                                  t.ServerName,
                                                  pwd = ""
                                              });

            return Api(new{folders});
        }

        /// <summary>
        /// 获取服务器目录
        /// </summary>
        /// <param name="db">数据库</param>
        private IEnumerable<object> GetNfsCfg(string db)
        {
            // Builds the same folder projection as the tail of RestoreNfsCfg, reading from the
            // given application database.
            NFSFolderRepo oNfsRepo = new NFSFolderRepo();
            oNfsRepo.Connect(st,db);
            cNFSFolders oNFSFolders = oNfsRepo.GetAll(new CESType_FolderFilter());

            return oNFSFolders.Select(t => new
            {   id = t.ServerName +  "\\" + t.FolderName,
                t.Ip,
                t.WinUser,
                t.Path,
                t.AppId,
                t.ServerId,
                t.Port,
                t.FolderName,
                t.ServerName,
                pwd = ""
            });
        }

        /// <summary>
        /// 递归计算文件夹大小
        /// </summary>
        private long GetDirectorySize(string path)
        {
            // Sums the byte lengths of every file under path, hidden ones included, going down
            // through all subfolders. A folder with files of 10 and 20 bytes and a subfolder
            // holding 5 bytes gives 35. A missing path throws.
            long size = 0;

            //统计文件
            string[] files = Directory.GetFiles(path);
            foreach (string file in files)
            {
                FileInfo fileInfo = new FileInfo(file);
                size += fileInfo.Length;
            }

            //递归统计子文件夹
            string[] dirs = Directory.GetDirectories(path);
            // Each subfolder adds its own full total, so the recursion depth equals the folder
            // nesting depth.
            foreach (string dir in dirs)
                size += GetDirectorySize(dir); //递归调用自身统计子文件夹

            return size;
        }

        /// <summary>
        /// 还原网盘检查并返回目录
        /// </summary>
        /// <param name="db">相对目录文件夹id</param>
        /// <param name="path">配置文件路径</param>
        /// <param name="appId">应用库</param>
        /// <param name="list">还原网盘集</param>
        public ApiResult RestoreNfsCheck(int appId,string db,string path,List<RestoreNfsModel> list)
        {
            //1.获取选择应用系统名应用目录
            var nfs = new NFSFolderRepo();
            // The folder list of the chosen application database is used to map each submitted
            // "Server\Folder" name back to its stored folder.
            nfs.Connect(st,db);
            cNFSFolders folderList = nfs.GetAll(new CESType_FolderFilter());
            cESRestore oESRestore = new cESRestore();
            oESRestore.Connect(st);

            // ff maps each submitted folder name to the message CheckFolders wrote into fc; iRight
            // becomes 1 if any folder fails.
            var ff = new Dictionary<string,string>();
            int iRight = 0;

            // Every submitted Name must equal some folder's "Server\Folder" id, because f is used
            // without a null check. A non-empty password is encrypted in place on the item, so the
            // second loop below sees the encrypted form.
            foreach(var it in list)
            {
                var f = folderList.Where(t => t.ServerName + "\\" + t.FolderName == it.Name).FirstOrDefault();
                if(!String.IsNullOrEmpty(it.Pwd))
                    it.Pwd = (new cNFSServer()).EncrpytWinUserPwd(it.Pwd);

                string fc = "";
                // A failed check does not stop the loop, so every folder gets its message in ff.
                if(!oESRestore.CheckFolders(appId,it.Ip,it.Port,it.WinUser,it.Pwd,f.FolderName,it.Path, ref fc))
                    iRight = 1;
                ff.Add(it.Name,fc);
            }//end foreach
            // If any folder failed, the per-folder messages are returned as normal data and the
            // space check is skipped.
            if(iRight ==1)
                return Api(new{folders=ff});

            //2.检查空间是否足够。检查备份NFSInfo.xml中的配置文件，授权文件，网盘。是否能还原
            XmlDocument oXmlDoc = new XmlDocument();
            // The backup's NFSInfo.xml holds each folder's original phyPath, which locates the
            // backed-up data inside the backup folder.
            oXmlDoc.Load(path);
            //重新加载网盘配置
            NFSCmd.GetNFSCmd(st);

            // The new document collects the space needed as root/server[@ip]/disk[@name][@space],
            // one server element per target ip and one disk element per drive.
            XmlDocument oNewXmlDoc = new XmlDocument();
            XmlElement oRoot = oNewXmlDoc.CreateElement("root");
            oNewXmlDoc.AppendChild(oRoot);

            foreach(var it in list)
            {
                var f = folderList.Where(t => t.ServerName + "\\" + t.FolderName == it.Name).FirstOrDefault();
                string ip = it.Ip;
                string winUser = it.WinUser;
                string winUserPwd = it.Pwd;
                string port = it.Port;
                string folderPath = it.Path;
                string folderName = f.FolderName;
                string folderIp = f.Ip;
                string folderServer = f.ServerName;

                //获取节点
                XmlNode node = oXmlDoc.SelectSingleNode($@"root/server[@ip='{folderIp}']/folder[@name='{folderName}']");
                if(node == null)
                    EchoError(-1, Util.GetString(mRm,"R6607","还原应用数据库失败，@"));

                // Only the last segment of phyPath is kept. For phyPath "E:\nfs\docs" on server
                // "SRV1" with the config in "D:\bak\nfs_X", the size is measured on
                // "D:\bak\nfs_X\SRV1\docs", and destDirName is "docs". A phyPath with no separator
                // makes Substring fail.
                string phyPath = Util.GetAttribute(node,"phyPath");
                long folderSize = GetDirectorySize(Path.Combine(Path.GetDirectoryName(path), folderServer + phyPath.Substring(phyPath.LastIndexOf(Path.DirectorySeparatorChar))));
                string destDirName = phyPath.Substring(phyPath.LastIndexOf(Path.DirectorySeparatorChar) + (1));
                //如果获取路径与备份一致不做处理
                if(!ComputerHelper.IsLocalHost(ip) || folderPath != Path.Combine(Path.GetDirectoryName(path),folderServer + destDirName))
                {
                    //本服务器
                    XmlElement server;
                    // The server element is reused for a second folder on the same ip, so the
                    // credentials and port written are those of the first folder seen for that ip.
                    node = oNewXmlDoc.SelectSingleNode($@"root/server[@ip='{ip}']");
                    if(node == null)
                    {
                        server = oNewXmlDoc.CreateElement("server");
                        oRoot.AppendChild(server);
                        oRoot.AppendChild(server);
                        server.SetAttribute("ip",ip);
                        server.SetAttribute("winUser",winUser);
                        server.SetAttribute("winUserPwd",winUserPwd);
                        server.SetAttribute("port",port);
                    }
                    else
                        server = (XmlElement)node;

                    // The drive is the first two characters of the target path, so "E:\data"
                    // counts against "E:". The target path must be a drive-letter path.
                    string diskName = folderPath.Substring(0,2);
                    node = server.SelectSingleNode($@"disk[@name='{diskName}']");
                    if(node == null)
                    {
                        XmlElement disk = oNewXmlDoc.CreateElement("disk");
                        server.AppendChild(disk);
                        disk.SetAttribute("name",diskName);
                        disk.SetAttribute("space",folderSize.ToString());
                    }
                    else
                        Util.SetAttribute(node,"space",(double.Parse(Util.GetAttribute(node,"space")) + folderSize).ToString());
                }
            }

            XmlDocument oNewXmlDiskInfoList = new XmlDocument();
            //选择的服务器在查看磁盘是否足够
            var nodes = oNewXmlDoc.SelectNodes("root/server");
            foreach(XmlElement node in nodes)
            {
                //查看服务器的盘符
                string sXml = NFSCmd.g_oNFSCmd.ListDisk(node.GetAttribute("ip"),(int.Parse(node.GetAttribute("port"))),node.GetAttribute("winUser"),node.GetAttribute("winUserPwd"));
                // An empty reply from ListDisk is treated as failure and reported with the NFS
                // command error text.
                if(String.IsNullOrEmpty(sXml))
                    EchoError(-1,NFSCmd.g_oNFSCmd.ErrDesc);

                oNewXmlDiskInfoList.LoadXml(sXml);

                // Reassigning nodes here does not disturb the outer loop, which keeps the
                // enumerator it took from the original server list.
                nodes = node.ChildNodes;
                foreach(XmlElement disk in nodes)
                {
                    // ListDisk's XML is expected as DiskInfoList/disk elements with name and
                    // freeSpace attributes; a drive missing from it is an error.
                    var diskNode = oNewXmlDiskInfoList.SelectSingleNode($@"DiskInfoList/disk[@name='{disk.GetAttribute("name")}']");
                    if(diskNode == null)
                        EchoError(-1,"loading ListDiskXml error!");
                    // Free space must be at least the total needed; freeSpace 120 with need 150
                    // fails, and exactly 150 passes.
                    if(double.Parse(Util.GetAttribute(diskNode,"freeSpace")) < double.Parse(disk.GetAttribute("space")))
                        EchoError(-1,Util.GetString(mRm,"R44478","服务器空间不足！"));
                }
            }
            return Api();
        }

        void CheckSpaceOnServer(string filePath,string ip,string port,string winUser,string winUserPwd,string restorePath)
        {
            // The space needed is the full size of the local backup folder, measured before the
            // remote drive is queried.
            long folderSize = GetDirectorySize(filePath);
            string oXmlDiskInfoList = "";
            XmlDocument oNewXmlDiskInfoList = new XmlDocument();
            // The shared NFS command object is created on first use and reused after that.
            if(NFSCmd.g_oNFSCmd == null)
                NFSCmd.GetNFSCmd(st);

            oXmlDiskInfoList = NFSCmd.g_oNFSCmd.ListDisk(ip,(int.Parse(port)),winUser,winUserPwd);
            if(string.IsNullOrEmpty(oXmlDiskInfoList))
                EchoError(NFSCmd.g_oNFSCmd.ErrNumber,NFSCmd.g_oNFSCmd.ErrDesc);

            oNewXmlDiskInfoList.LoadXml(oXmlDiskInfoList);
            long freeSpace = 0;
            // Only the drive of the restore path counts: "E:\restore\x" is checked against "E:".
            restorePath = restorePath.Substring(0,2);
            var node = (XmlElement)oNewXmlDiskInfoList.SelectSingleNode($@"DiskInfoList/disk[@name='{restorePath}']");
            // A drive missing from the disk list leaves freeSpace at 0, so any non-empty folder
            // fails the check, while an empty one passes.
            if(node != null)
                freeSpace = Int64.Parse(node.GetAttribute("freeSpace"));

            if(freeSpace < folderSize)
                EchoError(-1,Util.GetString(mRm,"R44478","服务器空间不足"));
        }

        /// <summary>
        /// 所有应用还原:如果备份来源与还原目标不一样进行还原
        /// </summary>
        /// <param name="list">应用集</param>
        [ActionName("RestoreNfsAllAsync")]
        public ApiResult RestoreNfsAllAsync(List<RestoreNfsAllModel> list)
        {
            return AsyncCall(tk =>
            {
                foreach(var it in list)
                {
                    // BkPath may name the NFSInfo.xml file; it is reduced to its folder, which is
                    // then uploaded as a whole.
                    if(it.BkPath.EndsWith("NFSInfo.xml"))
                        it.BkPath = Path.GetDirectoryName(it.BkPath);

                    // The copy is skipped only when the target host is this machine and the backup
                    // folder's parent equals the target path, ignoring case: BkPath
                    // "D:\bak\nfs_X_App1_1" with Path "d:\BAK" on the local host needs no copy.
                    if(!ComputerHelper.IsLocalHost(it.Ip) || Path.GetDirectoryName(it.BkPath).ToUpper() != it.Path.ToUpper() )
                    {
                        // Space is checked before any upload, so a short drive stops this item
                        // before data is sent.
                        CheckSpaceOnServer(it.BkPath,it.Ip,it.Port,it.WinUser,it.Pwd,it.Path);

                        if(NFSCmd.g_oNFSCmd == null)
                            NFSCmd.GetNFSCmd(st);

                        int upload_worker_id = 0;
                        // The whole backup folder is uploaded into it.Path, passing false and 0 as
                        // the two options. A failure is reported with the NFS command's own error
                        // number and text.
                        if(!NFSCmd.g_oNFSCmd.UploadFolder(it.Ip,int.Parse(it.Port),it.WinUser,it.Pwd,it.BkPath,it.Path,false,0,ref upload_worker_id))
                            EchoError(NFSCmd.g_oNFSCmd.ErrNumber,NFSCmd.g_oNFSCmd.ErrDesc);

                        cESRestore oESRestore = new cESRestore();
                        oESRestore.Connect(st);
                        // After the upload the database is pointed at the new location, the target
                        // path plus the backup folder's name, such as "E:\restore\nfs_X_App1_1".
                        if(!oESRestore.ChangeDBAfterRestoreSystemNFS(it.AppId, it.Ip,it.Port,it.WinUser,it.Pwd, Path.Combine(it.Path,Path.GetFileName(it.BkPath))))
                            EchoError(oESRestore);
                    }
                }//end foreach
            });
        }

        /// <summary>
        /// 单个应用还原:如果备份来源与还原目标不一样进行还原
        /// </summary>
        /// <param name="appId">应用id</param>
        /// <param name="db">数据库</param>
        /// <param name="path">配置文件路径</param>
        /// <param name="list">还原的应用系统网盘</param>
        [ActionName("RestoreNfsAsync")]
        public ApiResult RestoreNfsAsync(int appId, string db, string path,List<RestoreNfsModel> list)
        {
            return AsyncCall(tk =>
            {
                NFSFolderRepo nfs = new NFSFolderRepo();
                nfs.Connect(st,db);
                cNFSFolders folderList = nfs.GetAll(new CESType_FolderFilter());

                cESRestore oESRestore = new cESRestore();
                oESRestore.Connect(st);
                foreach(var it in list)
                {
                    // The submitted Name must match a folder's "Server\Folder" id in the chosen
                    // database. A non-empty password is encrypted before it is used.
                    var f = folderList.Where(t=> t.ServerName + "\\" + t.FolderName == it.Name).FirstOrDefault();
                    if(!String.IsNullOrEmpty(it.Pwd))
                        it.Pwd = (new cNFSServer()).EncrpytWinUserPwd(it.Pwd);
                    string ip = it.Ip;
                    string winUser = it.WinUser;
                    string winUserPwd = it.Pwd;
                    string port = it.Port;
                    string folderPath = it.Path;
                    string folderName = f.FolderName;
                    string folderServer = f.ServerName;
                    string folderPhyPath = f.Path;
                    // The backup copy of this folder is the config folder plus server name plus
                    // the last segment of the stored folder path: stored path "E:\nfs\docs" on
                    // "SRV1" with the config in "D:\bak\nfs_X" gives "D:\bak\nfs_X\SRV1\docs".
                    string folderSrc = Path.Combine(Path.GetDirectoryName(path), folderServer + folderPhyPath.Substring(folderPhyPath.LastIndexOf(Path.DirectorySeparatorChar)));

                    //如果备份来源与还原目标不一样进行还原
                    if(!ComputerHelper.IsLocalHost(ip) || folderPath != folderSrc)
                    {
                        // Each immediate subfolder of the backup copy is uploaded into the target
                        // path one at a time, so files lying directly in folderSrc are not passed
                        // to UploadFolder by this loop.
                        string[] filePathList = Directory.GetDirectories(folderSrc);
                        for(int i=0; i < filePathList.Length; i++)
                        {
                            if(NFSCmd.g_oNFSCmd == null)
                                NFSCmd.GetNFSCmd(st);

                            int upload_worker_id = 0;
                            if(!NFSCmd.g_oNFSCmd.UploadFolder(ip,int.Parse(port),winUser,winUserPwd,filePathList[i], folderPath,false,0,ref upload_worker_id))
                                EchoError(-1,NFSCmd.g_oNFSCmd.ErrDesc);

                        }
                    }
                    // The database record is updated for every item, including items whose upload
                    // was skipped, so the folder is registered at the chosen target in either
                    // case.
                    if(!oESRestore.ChangeDBAfterRestoreNFSFiles(appId,folderServer,ip,winUser,winUserPwd,folderName,folderPath))
                        EchoError(oESRestore);
                }
            });
        }
        #endregion
        #region 可用性检查

        /// <summary>
        /// 检查数据库可用性
        /// </summary>
        /// <param name="db">数据库</param>
        /// <param name="repair">修复与否</param>
        /// <param name="resave">重构数据库</param>
        public ApiResult CheckDb(string db,bool repair=false,bool resave=false)
        {
            // The DBMS-specific manager runs the check on the named database.
            IDBM20 oDbm = IDBMFactory.CreateIDBM(st.dbmsType,st);
            string error = "";
            //{invalids} 表名，记录纪录索引{ids}(sqlserver:"1,2,3",oracle:0x3A33)
            DataTable dataTable = oDbm.DBCheck(db, ref error);
            // The error string from DBCheck is a list of 1-based column numbers, which is turned
            // into column names: "2,5" becomes the names of the table's second and fifth columns,
            // joined with commas.
            if (!string.IsNullOrEmpty(error))
            {
                List<string> columns = new List<string>();
                foreach (string id in error.Split(','))
                {
                    columns.Add(dataTable.Columns[Int32.Parse(id) - 1].ColumnName);
                }
                error = string.Join(",", columns);
            }

            if(dataTable == null)
                EchoError(oDbm);
            // Without repair the whole table is returned as a single page: page 1, with page size
            // and total both equal to the row count.
            if(!repair)
                return Api(Util.MakeDataPage(dataTable,1,dataTable.Rows.Count,dataTable.Rows.Count,error));

            // DBRepair receives the table by ref and may replace it; resave is passed through. The
            // reply holds the table after repair, with the column list found by the check.
            if(!oDbm.DBRepair(db,ref dataTable,resave))
                EchoError(oDbm);

            return Api(Util.MakeDataPage(dataTable,1,dataTable.Rows.Count,dataTable.Rows.Count,error));
        }


        #endregion

        #region 安全管理


        /// <summary>
        /// 获取登录规则
        /// </summary>
        public ApiResult GetLoginRule()
        {
            ESGlobalSafeRepo oRepo = new ESGlobalSafeRepo();
            oRepo.Connect(st);
            // A null rule is reported through EchoError.
            CESType_LoginRule oLoginRule = oRepo.GetLoginRule();
            if(oLoginRule == null)
                EchoError(oRepo);

            ESHomeRepo oHomeRepo = new ESHomeRepo();
            oHomeRepo.Connect(st);
            // The home record supplies MaintainUser and UseSms, which are returned next to the
            // rule fields in a single flat object.
            ESHome oHome = oHomeRepo.GetOne(false, false);

            return Api(new
                       {
                           oLoginRule.PwdMinLen,
                           oLoginRule.PwdMaxDay,
                           oLoginRule.PwdCaseMixed,
                           oLoginRule.PwdNumCharMixed,
                           oLoginRule.PwdHasSpecialChar,
                           oLoginRule.PwdCycle,
                           oLoginRule.ChgPwdAtFstLogin,
                           oLoginRule.ResetPwdBySMS,
                           oLoginRule.ErrTimesAllowed,
                           oLoginRule.PwdExpNotLogin,
                           oLoginRule.AwakeAutomatically,
                           oLoginRule.SleepMinutes,
                           oHome.MaintainUser,
                           oHome.UseSms
                       });
        }

        /// <summary>
        /// 保存登录规则
        /// </summary>
        /// <param name="pwdMinLen">密码最小长度</param>
        /// <param name="pwdMaxDay">密码使用期限</param>
        /// <param name="pwdCaseMixed">密码大小写字母必须组合</param>
        /// <param name="pwdNumCharMixed">密码输入有数字字母验证码组合</param>
        /// <param name="pwdHasSpecialChar">密码输入有特殊字符验证码组合</param>
        /// <param name="pwdCycle">密码不能与最近历史密码重复次数</param>
        /// <param name="chgPwdAtFstLogin">初始化密码用户第一次登录强制进行修改密码</param>
        /// <param name="resetPwdBySMS">密码修改状态下必须通过短信验证会重置为密码</param>
        /// <param name="errTimesAllowed">登录出错允许次数</param>
        /// <param name="pwdExpNotLogin">密码过期不能登录ESW</param>
        /// <param name="awakeAutomatically">允许错误输入自动解锁（自动解锁时间不能超过锁定时间）</param>
        /// <param name="sleepMinutes">锁定时间（分钟）</param>
        /// <returns></returns>
        public ApiResult SaveLoginRule(int    pwdMinLen, int  pwdMaxDay, bool   pwdCaseMixed, bool    pwdNumCharMixed,
                                       bool   pwdHasSpecialChar, int  pwdCycle, bool chgPwdAtFstLogin, bool resetPwdBySMS, int errTimesAllowed,
                                       bool   pwdExpNotLogin, bool   awakeAutomatically, int  sleepMinutes)
{
            ESGlobalSafeRepo oRepo = new ESGlobalSafeRepo();
            oRepo.Connect(st);
            // The stored rule is read and then changed, so fields not set below keep their stored
            // values.
            CESType_LoginRule rule = oRepo.GetLoginRule();
            if(rule == null)
                EchoError(oRepo);

            rule.PwdMinLen          = pwdMinLen;
            rule.PwdMaxDay          = pwdMaxDay;
            rule.PwdCaseMixed       = pwdCaseMixed;
            rule.PwdNumCharMixed    = pwdNumCharMixed;
            rule.PwdHasSpecialChar  = pwdHasSpecialChar;
            rule.PwdCycle           = pwdCycle;
            rule.ChgPwdAtFstLogin   = chgPwdAtFstLogin;
            rule.ResetPwdBySMS      = resetPwdBySMS;
            rule.ErrTimesAllowed    = errTimesAllowed;
            // Blocking login after expiry only applies when passwords expire: pwdMaxDay 0 forces
            // it off whatever was submitted.
            rule.PwdExpNotLogin     = (rule.PwdMaxDay > 0) && pwdExpNotLogin;
            // errTimesAllowed 0 means no lockout, so automatic unlock is turned off and the lock
            // time becomes 0. With errTimesAllowed 5 and sleepMinutes 30, both are kept as sent.
            rule.AwakeAutomatically = (errTimesAllowed != 0) && awakeAutomatically;
            rule.SleepMinutes       = (errTimesAllowed != 0) ? sleepMinutes : 0;

            if(!oRepo.SetLoginRule(rule))
                EchoError(oRepo);

            return Api();
        }

        /// <summary>
        /// 获取用户
        /// </summary>
        ESUsers _GetAll()
        {
            // The repository is first queried for the current user, then the full user list is
            // returned.
            ESUserRepo oUserRepo = new ESUserRepo();
            oUserRepo.Connect(st);

            oUserRepo.GetOne(UserId);
            return oUserRepo.GetAll();
        }

        /// <summary>
        /// 获取访问规则
        /// </summary>
        /// <param name="global">
        /// 0：当前应用
        /// 1：全局
        /// </param>
        public ApiResult GetAclRule(int global = 0)
        {
            ESGlobalSafeRepo oRepo = new ESGlobalSafeRepo();
            // This rule is read through thisConn.m_stateForEsCore3 rather than st.
            oRepo.Connect(thisConn.m_stateForEsCore3);
            CESType_AclRule oAclRule = oRepo.GetAclRule();
            if(oAclRule == null)
                EchoError(oRepo);

            String rwUserNames   = "";
            String dlgUserNames  = "";
            String apiUserNames  = "";
            ESUsers oUsers = _GetAll();
            // Each user whose id appears in one of the three comma-separated id lists has its name
            // appended to the matching name list. With DesignAllUserIds "1,3", users 1 "u1" and 3
            // "u3" give rwUserNames "u1,u3".
            foreach(ESUser oUser in oUsers)
            {
                if(Pubfunc.f_itemExists(oUser.Id.ToString(), oAclRule.DesignAllUserIds, ","))
                   Pubfunc.f_appItemToList(oUser.Name, ref rwUserNames, ",", false);

                if(Pubfunc.f_itemExists(oUser.Id.ToString(), oAclRule.DesignAllViewUserIds, ","))
                   Pubfunc.f_appItemToList(oUser.Name, ref dlgUserNames, ",", false);

                if(Pubfunc.f_itemExists(oUser.Id.ToString(), oAclRule.DesignAllApiUserIds, ","))
                   Pubfunc.f_appItemToList(oUser.Name, ref apiUserNames, ",", false);
            }
            var oACLUser = new
            {   rwUserNames = rwUserNames ,
                dlgUserNames = dlgUserNames ,
                apiUserNames = apiUserNames,
                userList = oUsers.Select(t => new {
                    t.Id,
                    t.Name
                })
            };

            // Util.Mixin merges the rule's own fields with the name lists and the id/name user
            // list into one object.
            return Api(Util.Mixin(oAclRule, oACLUser));
        }

        /// <summary>
        /// 保存访问规则
        /// </summary>
        /// <param name="global">
        /// 0：当前应用
        /// 1：全局
        /// </param>
        public ApiResult SaveAclRule(int global = 0)
        {
            ESGlobalSafeRepo oRepo = new ESGlobalSafeRepo();
            oRepo.Connect(thisConn.m_stateForEsCore3);
            CESType_AclRule oAclRule = oRepo.GetAclRule();
            // The stored rule is loaded first, so only the fields read from the form change.
            // RWRoleSet is stored as 1 or 0 from a boolean field.
            oAclRule.RWScope = ConvertHelper.ToInt32(Request["RWScope"]);
            oAclRule.RWDeptSet = ConvertHelper.ToInt32(Request["RWDeptSet"]);
            oAclRule.RWRoleSet = (ConvertHelper.ToBoolean(Request["RWRoleSet"])) ? 1 : 0;
            oAclRule.DgnScope = ConvertHelper.ToInt32(Request["DgnScope"]);
            oAclRule.DgnDeptSet = ConvertHelper.ToInt32(Request["DgnDeptSet"]);
            oAclRule.ExcludeAdmin = ConvertHelper.ToBoolean(Request["ExcludeAdmin"]);
            oAclRule.RWHasDesignAuth = ConvertHelper.ToBoolean(Request["RWHasDesignAuth"]);
            // The three id lists are stored exactly as submitted; GetAclRule later matches user
            // ids against them as comma-separated lists.
            oAclRule.DesignAllUserIds = Request["DesignAllUserIds"];
            oAclRule.DesignAllViewUserIds = Request["DesignAllViewUserIds"];
            oAclRule.DesignAllApiUserIds = Request["DesignAllApiUserIds"];

            if(!oRepo.SetAclRule(oAclRule))
                EchoError(oRepo);

            return Api();
        }

        /// <summary>
        /// 获取临时表安全规则
        /// </summary>
        public ApiResult GetTmpSafe()
        {
            ESTmpSafeRepo oRepo = new ESTmpSafeRepo();
            // The temporary-table rule is read through thisConn.m_stateForEsCore3; a null result
            // is reported through EchoError.
            oRepo.Connect(thisConn.m_stateForEsCore3);
            ESTmpSafe oTmpSafe = oRepo.GetOne();
            if(oTmpSafe == null)
                EchoError(oRepo);

            return Api(new
                       {
                           oTmpSafe.DelTmpNeedPwd,
                           oTmpSafe.DelTmpDataNeedPwd,
                           oTmpSafe.AllowUnprotect,
                           oTmpSafe.DelPwd,
                           oTmpSafe.DelPwdType
                       });
        }

        /// <summary>
        /// 保存临时表安全规则
        /// </summary>
        public ApiResult SaveTmpSafe()
        {
            ESTmpSafeRepo oRepo = new ESTmpSafeRepo();
            oRepo.Connect(thisConn.m_stateForEsCore3);

            string txtNew = Request["txtNew"];
            int iOption = ConvertHelper.ToInt32(Request["option"]);
            bool delTmpNeedPwd = ConvertHelper.ToBoolean(Request["delTmpNeedPwd"]);
            bool delTmpDataNeedPwd = ConvertHelper.ToBoolean(Request["delTmpDataNeedPwd"]);
            // The delete password is upper-cased before saving, so "abc" and "ABC" are stored
            // alike. A missing delPwd field gives null and ToUpper throws.
            string delPwd = Request["delPwd"].ToUpper();
            bool allowUnprotect = ConvertHelper.ToBoolean(Request["allowUnprotect"]);
            int delPwdType = ConvertHelper.ToInt32(Request["delTmpType"]);


            // The third argument is always false. The last argument is true only when the current
            // database is not ESSystem and option is 0. delTmpType is cast straight to
            // CESEnum_PwdType.
            if(!oRepo.Save(delTmpNeedPwd, delTmpDataNeedPwd,false, allowUnprotect, txtNew, (CESEnum_PwdType)delPwdType, delPwd,
            st.db != "ESSystem" && (iOption == 0)))
                EchoError(oRepo);

            return Api();
        }
        #endregion

        #region 应用系统管理

        /// <summary>
        /// 获取应用
        /// </summary>
        /// <param name="appId">应用id</param>
        public ApiResult GetApp(int appId)
        {
            // appId 0 or below starts from a blank application with no departments, which is the
            // form for a new app.
            cESApplication oApp = new cESApplication();
            List<int> deptIds = new List<int>();

            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(st);
            if(appId > 0)
            {
                oApp = oAppRepo.GetOne(appId);

                ESDeptRepo oDeptRepo = new ESDeptRepo();
                oDeptRepo.Connect(thisConn.m_stateForEsCore3);
                deptIds = oDeptRepo.GetDeptAppList(appId);
            }
            // A stored icon is turned into a dynamic image path; with no icon the default
            // "/Images/AppIcon/0.png" under the host URL is used.
            oApp.Icon = !String.IsNullOrWhiteSpace(oApp.Icon)?Util.DynamicImgPath(oApp.Icon): GetHostUrl()+"/Images/AppIcon/0.png";

            var icons = new List<object>();
            string h = GetHostUrl();
            // Eight built-in icons, numbered 0 to 7, are offered, each as host URL plus
            // "/Images/AppIcon/n.png".
            for(int icon = 0; icon < 8; icon ++)
                icons.Add(new{icon, i=h+"/Images/AppIcon/"+icon+".png"});

            string rtDeptId = "" ;
            var depts = GetDeptList("",ref rtDeptId,1);
            var all = new List<object>();
            // Only departments bound to this app are returned in depts, each as id and name.
            foreach(var d in depts)
            {
                if(deptIds.Contains(d.Id))
                    all.Add(new{d.Id,d.Name});
            }

            //是否多容器配置
            //是否已配置同步
            ESSyncSettingRepo sRepo = new ESSyncSettingRepo();
            sRepo.Connect(st);
            // multiEnv is true whenever a sync setting exists for the app's database.
            ESSyncSetting syncset = sRepo.GetOne(oApp.Db);

            var dblist = new List<object>();
            // The exclusion list is every application database plus ESSystem, ESModel and ESUpg,
            // appended as a comma list and passed to GetDBList.
            string defaultDb = oAppRepo.GetAllAppDb();
            Pubfunc.f_appItemToList("ESSystem,ESModel,ESUpg",ref defaultDb,",",false);
            string sEnvDB = "";
            IDBM20 oDBM = IDBMFactory.CreateIDBM(st.dbmsType,st);
            if(!oDBM.GetDBList(ref sEnvDB,defaultDb,true))
                return Api(oDBM.ErrNumber,oDBM.ErrDescription);
            // GetDBList returns "name|value" pairs joined by commas; "db1|v1,db2|v2" becomes
            // [{n:"db1",v:"v1"},{n:"db2",v:"v2"}]. Each pair must contain a '|'.
            if(!string.IsNullOrEmpty(sEnvDB))
            {
                foreach(string sdb in sEnvDB.Split(','))
                {
                    var s = sdb.Split('|');
                    dblist.Add(new{
                        n = s[0],
                        v = s[1]
                    });
                }
            }



            return Api(new
                       {oApp,
                           deptIds = deptIds,
                           icons = icons,
                           depts = all,
                           multiEnv = syncset != null,
                           dblist = dblist
                       }
                      );
        }

        /// <summary>
        /// 上传应用图标
        /// </summary>
        public ApiResult UploadAppIcon(HttpPostedFileBase file,bool keepExt = false)
        {
            // A missing upload returns an error before anything is written.
            if(file == null)
                return Api(-1,mRm.GetString("R84273"));//文件有误

            // A name rejected by Util.IsForbiddonUploadFile gets a 403 reply and is not saved.
            if(Util.IsForbiddonUploadFile(file.FileName))
                return Api(-1,"forbidden 403",null,403);

            string pre = "app_";
            // The file name is "app_" plus ten random digits plus ".png" (or the upload's own
            // extension when keepExt is true), such as "app_0123456789.png".
            string name = RandomHelper.RandCode(10,RandomType.Numbers);
            string ext = !keepExt?".png":Path.GetExtension(file.FileName);//保存类型目前是png
            var fileName = pre + name + ext;
            // Icons go to an AppIcon folder inside the session work directory, which is created on
            // first use.
            var iconPath = Path.Combine(st.loginInfo.workDir, "AppIcon");
            if(!Directory.Exists(iconPath))
                Directory.CreateDirectory(iconPath);
            var fullPath = Path.Combine(iconPath, fileName);
            file.SaveAs(fullPath);

            // The reply carries the saved file's path made relative by Util.MakeRelative, which
            // SaveAppAsync later receives back as icon.
            return Api(new
                       {
                           icon = Util.MakeRelative(fullPath)
                       });
        }

        /// <summary>
        /// 保存应用系统
        /// </summary>
        /// <param name="appId">应用id，应用创建是才能修改数据库名。</param>
        /// <param name="appName">应用系统名</param>
        /// <param name="db">数据库名</param>
        [ActionName("SaveAppAsync")]
        public ApiResult SaveAppAsync(int appId,string appName, string db, string dbPath, string icon, string appDeptIds, bool withDB,bool sync)
        {
            return AsyncCall(tk =>
            {
                ESApplicationRepo oAppRepo = new ESApplicationRepo();
                oAppRepo.Connect(st);
                cESApplication oApp = new cESApplication();
                oApp.AppId      = appId;
                // An existing app is loaded first, so fields not set below keep their stored
                // values. A new app starts blank.
                if(oApp.AppId > 0)
                    oApp        = oAppRepo.GetOne(oApp.AppId);

                oApp.AppName    = appName;
                oApp.Alias      = db;
                oApp.Db         = db;
                oApp.DbPath     = dbPath;
                // CreTime is set to now on every save, updates included.
                oApp.CreTime    = DateTime.Now;
                // A "imgs/dynamic/" path is converted back with DeDynamicImgPath; any other value
                // has the host URL stripped and is mapped under the site root.
                if(icon.StartsWith("imgs/dynamic/"))
                    oApp.Icon   = Util.DeDynamicImgPath(icon.TrimStart('/')); // 旧版（初始5.0）应用列表图模式是图片模式，保存会去掉path前面根目录参数
                else
                    oApp.Icon   = Util.MapPath("~/"+icon.Replace(GetHostUrl(),""));

                ESDeptRepo oDeptRepo = new ESDeptRepo();
                oDeptRepo.Connect(st);
                // AppId 0 or below creates the app, with its database when withDB is true; a
                // positive AppId updates it.
                bool bOK = (oApp.AppId <= 0)?(!withDB?oAppRepo.Create(oApp):oAppRepo.CreateWithDB(oApp)):oAppRepo.Update(oApp);
                if(!bOK)
                    EchoError(oAppRepo);

                //删除旧应用绑定部门
                if(oApp.AppId > 0)
                    oDeptRepo.DelDeptApp(oApp.AppId);

                //保存应用相关部门
                if (!String.IsNullOrWhiteSpace(appDeptIds))
                {
                    // appDeptIds is a comma list of numeric ids; "1,2" binds departments 1 and 2.
                    // A non-numeric entry throws inside the worker.
                    foreach (string deptId in appDeptIds.Split(','))
                        oDeptRepo.SaveDeptApp(Convert.ToInt32(deptId), oApp.AppId);
                }

                // With sync set, the global home record is copied into the app's database.
                if(sync) //同步global表单
                {
                    ESHomeRepo oHomeRepo = new ESHomeRepo();
                    oHomeRepo.Connect(st);
                    ESHome oGlobalHome = oHomeRepo.GetOne(true, false);
                    oHomeRepo.SyncGlobalToApp(oGlobalHome, oApp.Db);
                }

                // Departments and their users are synchronized into the app database only when a
                // department list was given.
                if (!String.IsNullOrWhiteSpace(appDeptIds))
                    oDeptRepo.SyncGlobalDeptAndUser(appDeptIds, oApp.Db);

                // The cached application list is removed, so the next read reloads it with this
                // change.
                WebCache.Remove<cESApplications>("");
            });

        }

        /// <summary>
        /// 删除应用
        /// </summary>
        /// <param name="appId">应用id，不能无效，使用0会全部删除数据。</param>
        public ApiResult DelApp(int appId)
        {
            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(st);
            // A failed delete is reported through EchoError before the cache entry is removed.
            if(!oAppRepo.Delete(appId,false))
                EchoError(oAppRepo);

            // Cached application lists are cleared so the deleted app drops out of later lists.
            WebCache.Remove<cESApplications>("");
            return Api();
        }
        #endregion


        #region 数据同步

        /// <summary>
        /// 获取数据同步设置
        /// </summary>
        public ApiResult GetSyncSetting()
        {
            int appId = ConvertHelper.ToInt32(Request["AppId"]);

            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(thisConn.m_stateForEsCore3);
            // The app is read through thisConn.m_stateForEsCore3, and its database name keys the
            // sync setting.
            cESApplication oApp = oAppRepo.GetOne(appId);

            ESSyncSettingRepo oSyncRepo = new ESSyncSettingRepo();
            oSyncRepo.Connect(st);
            var syncset = oSyncRepo.GetOne(oApp.Db);
            // An app with no sync setting yet gets a blank setting bound to its database, so the
            // reply shape is the same either way.
            if(syncset == null)
            {
                syncset = new ESSyncSetting();
                syncset.DB = oApp.Db;
            }

            // For a Publisher, RefreshSyncInfo runs on a background thread, and the reply does not
            // wait for it.
            if(syncset.SyncRole == CESEnum_SyncRole.Publisher) //Dist服务器
            {
                var tid = new Thread(new ThreadStart(() =>
                {
                    oSyncRepo.RefreshSyncInfo();
                }));
                tid.IsBackground = true;
                tid.Start();
            }

            cNFSServer oObj = new cNFSServer();
            // The distribution server password is decrypted for display; an empty one stays empty.
            syncset.DistServer.WinPwd = !String.IsNullOrWhiteSpace(syncset.DistServer.WinPwd)?oObj.DecrpytWinUserPwd(syncset.DistServer.WinPwd):"";

            //订阅关系
            var subScopes = new List<object>();
            // Each subscriber lists its scope names, or an empty string when it has no scope entry
            // or the entry is null.
            foreach(var s in syncset.SubServers)
            {
                var scopeNames = "";
                if(syncset.Scopes.ContainsKey(s.SubServerId) && syncset.Scopes[s.SubServerId] !=  null)
                    scopeNames = syncset.Scopes[s.SubServerId].RtNames();

                subScopes.Add(new{
                    s.SubServerId,
                    s.SubServerNo,
                    s.SubServerName,
                    scopeNames = scopeNames
                });
            }//end foreach.


            //全局订阅关系
            var globalScopes = new ESSubscribeScopes();
            // Key 0 in Scopes holds the global subscription scope; without it an empty collection
            // is returned.
            if(syncset.Scopes.ContainsKey(0) && syncset.Scopes[0] !=  null)
                globalScopes = syncset.Scopes[0];

            return Api(new
                {
                    oMS = new
                    {
                        syncset.DB,
                        syncset.DistServer,
                        syncset.DistServerId,
                        syncset.DistServers,
                        syncset.ExistsInDB,
                        syncset.ListenPort,
                        syncset.MainServerIp,
                        syncset.MainServerPort,
                        Schedule = Util.Mixin(syncset.Schedule, new
                        {
                            scheduleDesc = syncset.Schedule.Cycle > 0 ? syncset.Schedule.Description() : ""
                        }),
                        syncset.Scopes,
                        syncset.SubServerName,
                        syncset.SubServerNo,
                        syncset.SubServers,
                        syncset.SyncId,
                        syncset.SyncRole,
                        syncset.UseSync
                    },
                    subScopes,
                    globalScopes
            });
        }

        /// <summary>
        /// 保存数据同步是否启用
        /// </summary>
        public ApiResult UserSync()
        {
            ESSyncSetting oSetting = ConvertHelper.ToJsonObj<ESSyncSetting>(Request["postJson"]);

            ESSyncSettingRepo oRepo = new ESSyncSettingRepo();
            ESSyncSetting oSync = new ESSyncSetting();
            oRepo.Connect(st);
            // Only the UseSync flag of an existing setting changes. SyncId 0 or an unknown id
            // leaves everything as it is and still reports success.
            if(oSetting.SyncId > 0)
            {
                oSync = oRepo.GetOne(oSetting.SyncId);
                if(oSync != null)
                {
                    oSync.UseSync = oSetting.UseSync;
                    if(!oRepo.Save(oSync))
                        return Api(-1,oRepo.ErrNumber + ":" + oRepo.ErrDescription);
                }
            }
            return Api();
        }

        /// <summary>
        /// 保存同步运行角色
        /// </summary>
        /// <returns>失败返回错误信息</returns>
        public ApiResult ChangeSyncRole()
        {
            ESSyncSetting oSetting = ConvertHelper.ToJsonObj<ESSyncSetting>(Request["postJson"]);
            int appId = ConvertHelper.ToInt32(Request["AppId"]);
            int iRole = ConvertHelper.ToInt32(Request["SyncRole"]);

            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(st);
            cESApplication oApp = oAppRepo.GetOne(appId);

            ESSyncSettingRepo oSyncRepo = new ESSyncSettingRepo();
            oSyncRepo.Connect(st);
            ESSyncSetting oSync = oSyncRepo.GetOne(oApp.Db);

            //如果角色不同则删除重新创建
            if(oSync !=  null && !(oSyncRepo.Delete(oSync.SyncId)))
                return Api(-1,oSyncRepo.ErrNumber + ":" + oSyncRepo.ErrDescription);

            oSync = new ESSyncSetting();
            oSync.DB            = oApp.Db;
            oSync.UseSync       = true;
            oSync.SyncRole      = (CESEnum_SyncRole)iRole;
            // The schedule comes from the posted JSON, with its start reset to now and its
            // interval forced to 1.
            oSync.Schedule      = oSetting.Schedule;
            oSync.Schedule.StartTime = DateTime.Now;
            oSync.Schedule.Interval = 1;
            // Role value 1 gets a new, empty distribution server record.
            if(iRole == 1)  //创建配送服务器
                oSync.DistServer = new ESDistServer();

            if(!oSyncRepo.Save(oSync))
                return Api(-1,oSyncRepo.ErrNumber + ":" + oSyncRepo.ErrDescription);

            return Api();
        }

        /// <summary>
        /// 保存配送服务器入口信息
        /// </summary>
        /// <param name="schedule">日程</param>
        public ApiResult SaveDistServer(ESSchedule schedule = null)
        {
            ESSyncSetting oSync = ConvertHelper.ToJsonObj<ESSyncSetting>(Request["postJson"]);

            ESSyncSettingRepo oRepo = new ESSyncSettingRepo();
            ESSyncSetting oMS = new ESSyncSetting();
            bool needRestart = false;

            oRepo.Connect(st);
            // For an existing setting the service needs a restart only if the listen port changes;
            // a new setting always triggers one.
            if(oSync.SyncId > 0)
            {
                oMS = oRepo.GetOne(oSync.SyncId);
                // 只更改端口号需要重启服务
                needRestart = oMS.ListenPort != oSync.ListenPort;
            }
            else
            {
                needRestart = true;
            }

            oMS.UseSync = oSync.UseSync;
            oMS.SyncRole = oSync.SyncRole;
            oMS.DB = oSync.DB;
            oMS.ListenPort =  oSync.ListenPort;
            // The previous distribution server is kept so CreateSyncInfo can receive it together
            // with the new one.
            var oldDistServer = oMS.DistServer;
            oMS.DistServer = oSync.DistServer;

            // The schedule is normalized: week days are reset to "0000000" unless the cycle is
            // weekly, months are cleared unless yearly, and one run a day forces interval 1 with
            // unit 0. A monthly cycle therefore saves neither week days nor months.
            if (schedule.Cycle != CESEnum_TimeUnit.tuWeek)
                schedule.Wks = "0000000";

            if (schedule.Cycle != CESEnum_TimeUnit.tuYear)
                schedule.Months = "";

            if(schedule.TimesOneDay == 1)
            {
                schedule.Interval = 1;
                schedule.ValUnit = 0;
            }

            oMS.Schedule = schedule;

            cNFSServer oObj = new cNFSServer();
            // The Windows password is encrypted just before saving, so the stored value is never
            // the plain text.
            oMS.DistServer.WinPwd = oObj.EncrpytWinUserPwd(oMS.DistServer.WinPwd);
            if(!oRepo.Save(oMS))
                return Api(-1,oRepo.ErrNumber + ":" + oRepo.ErrDescription);

            // Sync info is created only after a successful save.
            oRepo.CreateSyncInfo(oMS,oldDistServer);

            // The setting is reloaded by database name, so the reply shows what was actually
            // stored.
            oMS = oRepo.GetOne(oSync.DB);

            // Dist服务器重新启动使用最新配置
            if(needRestart)
                System.Threading.Tasks.Task.Factory.StartNew(() => {
                    ESSysAdmin.Service.Restart("ES_Sync_Server");
                });

            return Api(oMS);
        }

        /// <summary>
        /// 注册从服务器,二类从服务器无需用户主动设置注册信息
        /// </summary>
        public ApiResult RegSubServer()
        {
            ESSyncSetting jsonSetting = ConvertHelper.ToJsonObj<ESSyncSetting>(Request["postJson"]);
            int appId = ConvertHelper.ToInt32(Request["AppId"]);

            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(st);
            cESApplication oApp = oAppRepo.GetOne(appId);

            ESSyncSettingRepo oRepo = new ESSyncSettingRepo();
            oRepo.Connect(st);
            ESSyncSetting oMS = oRepo.GetOne(oApp.Db);
            // iSyncId stays 0 when no setting exists; that choice picks between registering and
            // renaming below.
            int iSyncId = 0;
            if(oMS == null)
                oMS = new ESSyncSetting();
            else
                iSyncId = oMS.SyncId;

            oMS.DB                  = oApp.Db;
            // Role, enable flag, main server address and subscriber name come from form fields;
            // the schedule comes from the posted JSON, with start reset to now and interval forced
            // to 1.
            oMS.SyncRole            = (CESEnum_SyncRole)ConvertHelper.ToInt32(Request["SyncRole"]);
            oMS.UseSync             = ConvertHelper.ToBoolean(Request["UseSync"]);
            oMS.MainServerIp        = ConvertHelper.ToString(Request["mainServerIp"]);
            oMS.MainServerPort      = ConvertHelper.ToInt32(Request["mainServerPort"]);
            oMS.SubServerName       = ConvertHelper.ToString(Request["subServerName"]);
            oMS.Schedule            = jsonSetting.Schedule;
            oMS.Schedule.StartTime  = DateTime.Now;
            oMS.Schedule.Interval = 1;

            SyncHelper oHelper = new SyncHelper(oRepo);
            SyncMsg msg = new SyncMsg();
            // A new subscriber sends a registration; an existing one sends a server-name change
            // with its known subscriber number.
            if(iSyncId == 0)
                msg.Op = CESEnum_Syncop.esopRegist;
            else
            {
                msg.Op = CESEnum_Syncop.esopChangeServerName;
                msg.SubServerNo = oMS.SubServerNo;
            }
            msg.Db = oMS.DB;
            msg.SubServerName = oMS.SubServerName;
            // 1.若通知主服务器成功根据返回值更新信件及文件服务器的相关配置及子服务器相关配置
            ESSyncSetting syncInfo = oHelper.NotifyMainServer(oMS.MainServerIp,oMS.MainServerPort,msg.ToXml());
            if(!String.IsNullOrWhiteSpace(oHelper.ErrMsg))
                return Api(-1,oHelper.ErrMsg);
            // A reply from the main server supplies the distribution server details, which replace
            // the local ones.
            if(syncInfo != null)
                oMS.DistServer = syncInfo.DistServer;

            if(!oRepo.Save(oMS))
                return Api(-1,oRepo.ErrNumber + ":" + oRepo.ErrDescription);

            return Api();
        }

        /// <summary>
        /// 删除从服务器
        /// </summary>
        public ApiResult DelSubServer()
        {
            string subServerId = ConvertHelper.ToString(Request["subServerId"]);

            ESSyncSettingRepo oRepo = new ESSyncSettingRepo();
            oRepo.Connect(st);
            // Subscribers are removed by the ids in the posted JSON list, joined as "3,7". A
            // missing or empty list removes nothing and still reports success.
            var list = ConvertHelper.ToJsonObj<List<ESSyncSubServer>>(Request["postJson"]);
            if(list != null && list.Count > 0)
            {
                string rm = string.Join(",", list.Select(o => o.SubServerId));
                if(!string.IsNullOrWhiteSpace(rm))
                    oRepo.DeleteSubServer(rm);
            }

            return Api();
        }

        /// <summary>
        /// 获取从服务器的数据
        /// </summary>
        public ApiResult GetSyncScope()
        {
            int appId = ConvertHelper.ToInt32(Request["AppId"]);
            int subServerId = ConvertHelper.ToInt32(Request["SubServerId"]);

            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(thisConn.m_stateForEsCore3);
            cESApplication oApp = oAppRepo.GetOne(appId);

            ESSyncSettingRepo oSyncRepo = new ESSyncSettingRepo();
            oSyncRepo.Connect(st);
            ESSyncSetting oSync = oSyncRepo.GetOne(oApp.Db);
            if(oSync == null)
            {
                oSync = new ESSyncSetting();
                oSync.DB = oApp.Db;
            }

            // The subscriber number of the requested subscriber is copied onto the setting, so the
            // reply carries it in oMS.
            var subServer = oSync.SubServers.FirstOrDefault(o => o.SubServerId == subServerId);
            if(subServer != null)
                oSync.SubServerNo = subServer.SubServerNo;

            var scopes = new ESSubscribeScopes();
            //订阅关系
            if(oSync.Scopes.ContainsKey(subServerId) && oSync.Scopes[subServerId] !=  null)
                scopes = oSync.Scopes[subServerId];

            return Api(new
                    {
                        oMS = oSync,
                        scopes
                    });
        }

        /// <summary>
        /// 取消暂存表的订阅，更新scopes.
        /// </summary>
        public ApiResult DelTmpScope()
        {
            ESSubscribeScopes list = ConvertHelper.ToJsonObj<ESSubscribeScopes>(Request["postJson"]);
            int appId = ConvertHelper.ToInt32(Request["AppId"]);
            int subServerId = ConvertHelper.ToInt32(Request["SubServerId"]);

            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(thisConn.m_stateForEsCore3);
            cESApplication oApp = oAppRepo.GetOne(appId);

            ESSyncSettingRepo oRepo = new ESSyncSettingRepo();
            oRepo.Connect(st);

            ESSyncSetting oSyncSetting = oRepo.GetOne(oApp.Db);

            var scopes = new ESSubscribeScopes();
            if(oSyncSetting.Scopes.ContainsKey(subServerId) && oSyncSetting.Scopes[subServerId] !=  null)
                scopes = oSyncSetting.Scopes[subServerId];

            var newScopes = new ESSubscribeScopes();
            // Scopes whose SsId appears in the posted list are dropped and the rest kept: existing
            // ids 1, 2 and 3 with posted 2 keep 1 and 3.
            foreach(var scope in scopes)
            {
                if(list.FirstOrDefault(o => o.SsId == scope.SsId) == null)
                    newScopes.Add(scope);
            }
            // The dictionary indexer replaces the entry, or adds it when the subscriber had none.
            oSyncSetting.Scopes[subServerId] = newScopes;


            if(!oRepo.Save(oSyncSetting))
                return Api(-1,oRepo.ErrNumber + ":" + oRepo.ErrDescription);

            // Sync info is created after the save, passing null as the previous distribution
            // server.
            oRepo.CreateSyncInfo(oSyncSetting, null);

            return Api(new{
                       scopes = newScopes
                       });
        }

        /// <summary>
        /// 保存临时表对象scopes到scopes.RtId
        /// </summary>
        public ApiResult SaveTmpScope()
        {
            //提交到表单:存在表就更新清空，不存在就创建
            ESSubscribeScopes list = ConvertHelper.ToJsonObj<ESSubscribeScopes>(Request["postJson"]);
            int appId = ConvertHelper.ToInt32(Request["AppId"]);
            int subServerId = ConvertHelper.ToInt32(Request["SubServerId"]);
            bool isSubAll = ConvertHelper.ToBoolean(Request["SubAll"]);
            string subServerNo = ConvertHelper.ToString(Request["SubServerNo"]);

            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(thisConn.m_stateForEsCore3);
            cESApplication oApp = oAppRepo.GetOne(appId);

            ESSyncSettingRepo oRepo = new ESSyncSettingRepo();
            oRepo.Connect(st);
            ESSyncSetting oSyncSetting = oRepo.GetOne(oApp.Db);
            //处理subSetver.SubServerNo
            var subServer = oSyncSetting.SubServers.FirstOrDefault(o => o.SubServerId == subServerId);
            // The subscriber number is changed on the loaded setting and stored with it by the
            // save below.
            if(subServer != null)
                subServer.SubServerNo = subServerNo;

            //旧订阅源
            if(oSyncSetting.Scopes.ContainsKey(subServerId) && oSyncSetting.Scopes[subServerId] !=  null)
            {
                if(isSubAll)
                    oSyncSetting.Scopes[subServerId] = new ESSubscribeScopes();
                else
                    oSyncSetting.Scopes[subServerId] = list;
            }
            else if(!isSubAll)
                oSyncSetting.Scopes[subServerId] = list;

            if(!oRepo.Save(oSyncSetting))
                return Api(-1,oRepo.ErrNumber + ":" + oRepo.ErrDescription);

            oRepo.CreateSyncInfo(oSyncSetting, null);

            return Api();
        }

        /// <summary>
        /// 获取临时表分类
        /// </summary>
        public ApiResult GetTmpClass()
        {
            int appId = ConvertHelper.ToInt32(Request["AppId"]);

            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(thisConn.m_stateForEsCore3);
            cESApplication oApp = oAppRepo.GetOne(appId);

            ESTmpClassRepo oContainerRepo = new ESTmpClassRepo();
            // Template classes are read from the app's own database, chosen by AppId.
            oContainerRepo.Connect(thisConn.m_stateForEsCore3,oApp.Db);
            ESTmpClasss oContainers = oContainerRepo.GetAll();
            if(oContainerRepo.ErrNumber != 0)
                return Api(-1,oContainerRepo.ErrNumber + ":" + oContainerRepo.ErrDescription);

            return Api(oContainers);
        }

        /// <summary>
        /// 获取的暂存表
        /// </summary>
        public ApiResult GetTmpList()
        {
            int appId = ConvertHelper.ToInt32(Request["AppId"]);
            int cid = ConvertHelper.ToInt32(Request["cid"]);

            //获得数据库
            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(thisConn.m_stateForEsCore3);
            cESApplication oApp = oAppRepo.GetOne(appId);

            //获取对应的model
            int pageId = ConvertHelper.ToInt32(Request["pageId"]);
            cTmpRepo oTmpRepo = new cTmpRepo();
            oTmpRepo.Connect(thisConn.m_stateForEsCore3,oApp.Db);
            // Templates of class cid are loaded and only those whose ObjType is objUnknown are
            // kept.
            var tmps = oTmpRepo.GetAll("",cid).ToList().Where(o => o.ObjType == CESEnum_objType.objUnknown).ToList();

            return Api(new{
                       tmps
                       });
        }

        /// <summary>
        /// 保存临时表对象scopes到scopes.RtId
        /// </summary>
        public ApiResult SaveTmpToScope()
        {
            cTmps list = ConvertHelper.ToJsonObj<cTmps>(Request["postJson"]);
            int appId = ConvertHelper.ToInt32(Request["AppId"]);
            int syncId = ConvertHelper.ToInt32(Request["SyncId"]);
            int subServerId = ConvertHelper.ToInt32(Request["subServerId"]);

            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(thisConn.m_stateForEsCore3);
            cESApplication oApp = oAppRepo.GetOne(appId);

            ESSyncSettingRepo oRepo = new ESSyncSettingRepo();
            oRepo.Connect(st);
            ESSyncSetting oSyncSetting = oRepo.GetOne(oApp.Db);

            //旧订阅源
            var scopes = new ESSubscribeScopes();
            // An empty posted list clears the subscriber's scopes, but only if an entry already
            // exists.
            if(list.Count == 0)
            {
                if(oSyncSetting.Scopes.ContainsKey(subServerId) && oSyncSetting.Scopes[subServerId] !=  null)
                    oSyncSetting.Scopes[subServerId] = scopes;
            }
            else
            {
                // With an existing entry the scopes are rebuilt from the posted list. A template
                // already subscribed keeps its scope object, with its direction and ids; a new one
                // gets direction All; templates not posted are dropped. Existing A and B with
                // posted B and C leave B kept, C added and A removed.
                if(oSyncSetting.Scopes.ContainsKey(subServerId) && oSyncSetting.Scopes[subServerId] !=  null)
                {
                    scopes = oSyncSetting.Scopes[subServerId];
                    var newScopes = new ESSubscribeScopes();
                    foreach(var tmp in list)
                    {
                        var scope = scopes.FirstOrDefault(o => o.RtId == tmp.RtId);
                        if(scope == null)
                        {
                            newScopes.Add(new ESSubscribeScope()
                            {
                                RtId = tmp.RtId,
                                SubServerId = subServerId,
                                SyncId = syncId,
                                Direction = CESEnum_SyncDirection.All
                            });
                        }
                        else
                        {
                            newScopes.Add(scope);
                        }//end if
                    }//end foreach.
                    oSyncSetting.Scopes[subServerId] = newScopes;
                }
                else
                {
                    // Without a usable entry every posted template becomes a new scope with
                    // direction All.
                    foreach(var tmp in list)
                    {
                        scopes.Add(new ESSubscribeScope()
                        {
                            RtId = tmp.RtId,
                            SubServerId = subServerId,
                            SyncId = syncId,
                            Direction = CESEnum_SyncDirection.All
                        });
                    }//end foreach.
                    // A key holding null is overwritten through the indexer; a missing key is
                    // added.
                    if(oSyncSetting.Scopes.ContainsKey(subServerId))
                        oSyncSetting.Scopes[subServerId] = scopes;
                    else
                        oSyncSetting.Scopes.Add(subServerId, scopes);
                }//end if
            }//end if

            if(!oRepo.Save(oSyncSetting))
                return Api(-1,oRepo.ErrNumber + ":" + oRepo.ErrDescription);

            return Api();
        }

        /// <summary>
        /// 获取所有临时表及分类
        /// </summary>
        public ApiResult GetTmpDtNames()
        {
            string rtId = ConvertHelper.ToString(Request["RtId"]);
            int appId = ConvertHelper.ToInt32(Request["AppId"]);

            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(thisConn.m_stateForEsCore3);
            cESApplication oApp = oAppRepo.GetOne(appId);

            ESRtTableRepo oDTRepo = new ESRtTableRepo();
            oDTRepo.Connect(thisConn.m_stateForEsCore3,oApp.Db);
            // Only tables of the given RtId are fetched, and their names are joined with commas.
            var dts = oDTRepo.GetAll(new CESType_FilterRtTable
                                     {
                                         RtId = rtId
                                     }
                                    );
            string dtNames = string.Join(",",dts.Select(o => o.Name));

            return Api(new{
                       dtNames,
                       db = oApp.Db
                       });
        }
        public ApiResult AdminEnterApp()
        {
            int appId = ConvertHelper.ToInt32(Request["AppId"]);
            ESApplicationRepo applicationRepo = new ESApplicationRepo();
            applicationRepo.Connect(thisConn.m_stateForEsCore3);
            cESApplication esApplication = applicationRepo.GetOne(appId);
            // The shared connection state is switched to the app's database and given user id 1,
            // name "admin" and every admin flag, so later requests on this connection act inside
            // that app with full rights.
            thisConn.m_stateForEsCore3.db                           = esApplication.Db;
            thisConn.m_stateForEsCore3.loginInfo.userId             = 1;
            thisConn.m_stateForEsCore3.loginInfo.userName           = "admin";
            thisConn.m_stateForEsCore3.loginInfo.isAdmin            = true;
            thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin        = true;
            thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin     = true;
            thisConn.m_stateForEsCore3.loginInfo.isAuthAdmin        = true;
            thisConn.m_stateForEsCore3.loginInfo.isDesigner         = true;
            thisConn.m_stateForEsCore3.loginInfo.chargeDeptId       = "";
            string url = "";
            // The session record takes its values from the state just changed, with a new GUID
            // token that expires four hours from now.
            CESType_Session session = (new CESType_Session()
            {
                Computer          = thisConn.m_stateForEsCore3.dtcHost,
                Ip                = Util.GetIp(Request, ref url),
                Db                = thisConn.m_stateForEsCore3.db,
                UserId            = thisConn.m_stateForEsCore3.loginInfo.userId,
                UserLogin         = thisConn.m_stateForEsCore3.loginInfo.userLogin,
                UserName          = thisConn.m_stateForEsCore3.loginInfo.userName,
                LoginType         = CESEnum_LoginType.logPC,
                OpenId            = thisConn.m_stateForEsCore3.loginInfo.openId,
                AuthToken         = Guid.NewGuid().ToString(),
                AuthTokenExpire   = DateTime.Now.AddHours(4),
                ServerName        = "",
            });
            ESSessionRepo esSessionRepo = new ESSessionRepo();
            // Sessions are stored in ESSystem; an empty session id means the session could not be
            // started, and the error is returned.
            esSessionRepo.Connect(thisConn.m_stateForEsCore3, "ESSystem");
            string sesId = esSessionRepo.BeginOne(session);
            if(sesId == "")
                return Api(-1, esSessionRepo.ErrDescription);
            thisConn.m_stateForEsCore3.loginInfo.sesId      =sesId;
            // The work directory is the "~/chart" folder plus the session id, and is created if
            // missing.
            thisConn.m_stateForEsCore3.loginInfo.workDir    = Util.MapPath("~/chart") + "\\" + st.loginInfo.sesId;
            if (!Directory.Exists(st.loginInfo.workDir))
                Directory.CreateDirectory(st.loginInfo.workDir);
            // The local DB key is the session id and database name joined by a space.
            thisConn.localDBKey                             = thisConn.SesId + " " + thisConn.m_stateForEsCore3.db;
            thisConn.localDba                               = EsWeb.Utility.ESWebCore.localDB.NewDB(st);
            ESUserRepo esuserRepo                           = new ESUserRepo();
            esuserRepo.Connect(st);
            thisConn.m_oUserOption                          = esuserRepo.GetOption(st.loginInfo.userId);
            // The default RtId is empty when the user has no stored options.
            thisConn.DftRtId                                = (thisConn.m_oUserOption==null)?"":thisConn.m_oUserOption.DftRtId;
            return Api();
        }
        #endregion

        #region 数据库连接

        /// <summary>
        /// 获取获取初始化数据
        /// </summary>
        public ApiResult GetServiceInit()
        {
            Dictionary<int, List<string>> dictAll = new Dictionary<int, List<string>>();
            CLDBCommon.DBAgent oDBAgent = new CLDBCommon.DBAgent();
            List<string> lstSQLDriverList = oDBAgent.GetSQLDriverList();
            // Driver names are matched to DBMS types by case-insensitive substring, in listed
            // order: "PostgreSQL Unicode" maps to PostgreSQL, and a driver matching none is left
            // out.
            Dictionary<string, CLDBCommon.DBMSTypes> difList = new Dictionary<string, CLDBCommon.DBMSTypes>
            {
                {"sql server", CLDBCommon.DBMSTypes.MSSQLServer},
                {"kingbase", CLDBCommon.DBMSTypes.Kingbase},
                {"dm", CLDBCommon.DBMSTypes.DM},
                {"postgresql",CLDBCommon.DBMSTypes.PostgreSQL}
            };
            foreach (string driveName in lstSQLDriverList)
            {
                int dbmsType = -1;
                foreach(var item in difList)
                {
                    if(driveName.Contains(item.Key,StringComparison.OrdinalIgnoreCase))
                    {
                        dbmsType = (int)item.Value;
                        break;
                    }
                }
                if(dbmsType != -1)
                {
                    // Drivers are grouped by the numeric DBMS type, so several drivers of one DBMS
                    // share a list.
                    if(!dictAll.ContainsKey(dbmsType))
                        dictAll.Add(dbmsType,new List<string>());
                    dictAll[dbmsType].Add(driveName);
                }
            }

            ServerIni oIni = new ServerIni();
            oIni.Read(Util.GetServerIniPath());

            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            string dbManageTool = oRepo.GetDBManageTool();


            // isDbLocalServICE tells the client whether the configured database server is this
            // machine.
            bool isDbLocalServICE = ComputerHelper.IsLocalHost(oIni.dbServer);
            List<string> localIp = ComputerHelper.GetLocalIp();

            // Each supported DBMS type is mapped to its dump program name, keyed by the type's
            // integer value.
            Dictionary<int, string> dict = difList.Values.Select(t => new
            {
                key     = t,
                value   = DBHelper.GetDumpexeName(t)
            })
            .ToDictionary(t => (int)t.key, t => t.value);
            var mProps = new
            {   driverName = oIni.driverName,
                dbmsType = oIni.dbmsType,
                server = !Global.g_bOnServer || !string.IsNullOrEmpty(oIni.server.Trim()) ? oIni.server : ComputerHelper.GetComputerName(),
                port = oIni.port,
                dbServer = oIni.dbServer,
                dbUid = oIni.dbUid,
                dbPwd = new string('*', oIni.dbPwd.Length),
                dbPort = oIni.dbPort,
                db = oIni.db,
                dbManageTool
            };
            return Api(new {
                mProps,
                isLocal = st.isLocal,
                sqlDrive = dictAll,
                sqlDbType = dict,
                isDbLocalServICE,
                localIp});
        }

        /// <summary>
        /// 连接测试
        /// </summary>
        /// <param name="dbmsType">数据库类型</param>
        /// <param name="dbServer">数据服务器IP</param>
        /// <param name="uid">用户ID</param>
        /// <param name="pwd">用户密码</param>
        /// <param name="dbPort">数据库连接端口</param>
        /// <param name="driverName">驱动名称</param>
        public ApiResult DbTest(string db,string pwd,string dbServer,int dbPort,string uid, CLDBCommon.DBMSTypes dbmsType, string driverName)
        {
            ServerIni oServerIni = new ServerIni();
            oServerIni.Read(Util.GetServerIniPath());
            //连接
            pwd = pwd == new string('*', oServerIni.dbPwd.Length) ? oServerIni.dbPwd : oServerIni.EncryPwd(pwd);
            CLDBCommon.DBAgent oDBAgent = new CLDBCommon.DBAgent();
            // The test connects to ESSystem, using ADO for SQL Server and ODBC for the other
            // types. The final argument is "postgres" for PostgreSQL and "security" otherwise.
            bool result = oDBAgent.CanConnect(dbmsType, dbServer, dbPort, "ESSystem", uid, pwd, true,
                (dbmsType == CLDBCommon.DBMSTypes.MSSQLServer) ? CLDBCommon.EnumDriverType.ADO : CLDBCommon.EnumDriverType.ODBC,
                driverName, "", "",
                dbmsType==CLDBCommon.DBMSTypes.PostgreSQL?"postgres":"security" );
            if(!result)
                return Api(-1,mRm.GetString("R84105") + oDBAgent.ErrDesc);

            return Api(0,mRm.GetString("R84104"));
        }

        /// <summary>
        /// 保存初始化
        /// </summary>
        /// <param name="db">数据库 (database)</param>
        /// <param name="pwd">密码 (dbPwd)</param>
        /// <param name="dbServer">数据库服务器IP(dbServer)</param>
        /// <param name="dbPort">数据库端口(dbPort)</param>
        /// <param name="uid">用户ID(dbUid)</param>
        /// <param name="dbmsType">数据库类型(dbmsType)</param>
        /// <param name="driverName">驱动名称(driverName)</param>
        /// <param name="server">服务器(server)</param>
        /// <param name="port">端口(port)</param>
        /// <param name="manageTool">数据库管理工具(dbManageTool)</param>
        /// <returns></returns>
        public ApiResult SaveServiceInit(string db,string pwd,string dbServer,int dbPort,string uid, CLDBCommon.DBMSTypes dbmsType, string driverName,string server,int port ,string manageTool)
        {
            try
            {
                ServerIni oServerIni = new ServerIni();
                oServerIni.Read(Util.GetServerIniPath());

                // For DM and Kingbase on a remote server a management tool folder is required, and
                // it must contain that DBMS's dump program.
                if(dbmsType == CLDBCommon.DBMSTypes.DM || dbmsType == CLDBCommon.DBMSTypes.Kingbase)
                {
                    bool isRemote = !ComputerHelper.IsLocalHost(dbServer);
                    if(isRemote)
                    {
                        //数据库管理工具目录无效
                        if(string.IsNullOrEmpty(manageTool))
                            return Api(new{dbManageToolManage = true});

                        //数据库管理工具目录(manageTool)无效
                        if(!System.IO.File.Exists(Path.Combine(manageTool,DBHelper.GetDumpexeName(dbmsType))))
                            return Api(new{dbManageToolManageInvalid = true});
                    }
                }

                // The same mask rule as in DbTest applies, and the connection is tested before
                // anything is written.
                pwd = pwd == new string('*', oServerIni.dbPwd.Length) ? oServerIni.dbPwd : oServerIni.EncryPwd(pwd);
                CLDBCommon.DBAgent oDBAgent = new CLDBCommon.DBAgent();
                bool result = oDBAgent.CanConnect(dbmsType, dbServer, dbPort, "ESSystem", uid, pwd, true,
                    (dbmsType == CLDBCommon.DBMSTypes.MSSQLServer) ? CLDBCommon.EnumDriverType.ADO : CLDBCommon.EnumDriverType.ODBC,
                    driverName, "", "",
                    dbmsType==CLDBCommon.DBMSTypes.PostgreSQL?"postgres":"security");
                if(!result)
                    return Api(-1, mRm.GetString("R84105") + oDBAgent.ErrDesc);

                // The ini file is rewritten only when at least one connection field differs from
                // what is stored.
                if(oServerIni.dbmsType != dbmsType || oServerIni.driverName != driverName || oServerIni.server != server || oServerIni.port != port || oServerIni.db != db ||
                oServerIni.dbPwd != pwd || oServerIni.dbServer != dbServer || oServerIni.dbPort != dbPort || oServerIni.dbUid != uid)
                {
                    oServerIni.dbmsType                 = dbmsType;
                    oServerIni.driverName               = driverName;
                    oServerIni.driverType               = (dbmsType == CLDBCommon.DBMSTypes.MSSQLServer) ? CLDBCommon.EnumDriverType.ADO : CLDBCommon.EnumDriverType.ODBC;
                    oServerIni.server                   = server;
                    oServerIni.port                     = port;
                    oServerIni.db                       = db;
                    oServerIni.dbPwd                    = pwd;
                    oServerIni.dbPwd2                   = pwd;
                    oServerIni.dbServer                 = dbServer;
                    oServerIni.dbPort                   = dbPort;
                    oServerIni.dbUid                    = uid;
                    oServerIni.connStrTemplate          = "";
                    // Every type other than SQL Server gets encoding "GBK"; SQL Server gets an
                    // empty encoding.
                    oServerIni.encoding                 = (dbmsType != CLDBCommon.DBMSTypes.MSSQLServer) ? "GBK" : "";
                    oServerIni.mainDatabase             = "ESMasterDB".ToLower();
                    oServerIni.Write(Util.GetServerIniPath());
                }



                // After the ini change, the static connection is rebuilt and ClearSqlServerConns
                // runs, so later work uses the new settings.
                EsWeb.Models.StateManager.GetStaticConn();
                new CLDBCommon.cDBAccessorCreator().ClearSqlServerConns();

                // The global flag is recomputed from the database server now in the ini file.
                Global.g_bOnDBServer = ComputerHelper.IsLocalHost(oServerIni.dbServer);
                var sRepo = new ESSysSettingRepo();
                sRepo.Connect(EsWeb.Models.StateManager.StaticConn);
                sRepo.SetManageTool(manageTool);

                // 重启服务
                ESSysAdmin.Service.Restart("ES_Server");
            }
            catch(Exception err)
            {
                return Api(-1, err.Message);
            }
            return Api();
        }
        #endregion

        #region 系统配置
        /// <summary>
        /// 获取服务运行状态
        /// </summary>
        public ApiResult GetStatus()
        {
            ESSysSettingRepo oSys = new ESSysSettingRepo();
            oSys.Connect(st);
            cESSysSetting oSet = oSys.GetOption();
            if(oSet == null)
                EchoError(oSys);

            Dictionary<string, bool> status = new Dictionary<string, bool>();
            //系统
            bool isRuning = ESSysAdmin.Service.CheckServiceRunning("ES_Server");
            status.Add("sys",isRuning);
            // SMS, mail and network-disk status are only reported when feature is above 0.
            if(st.loginInfo.feature > 0)//非免费
            {
                // 短信
                ESSmsSettingRepo oRepo = new ESSmsSettingRepo();
                oRepo.Connect(st);
                cESSmsSetting smsSetting = oRepo.GetOne();
                var smsIsRuning = ESSysAdmin.Service.CheckServiceRunning("ES_SMCServer");
                status.Add("sms",smsIsRuning);
                status.Add("sms_enable",smsSetting.IfUse);

                //邮件
                ESSmtpSetting oSmtp = oSys.GetSmtp();
                status.Add("smtp_enable",oSmtp.UseSmtp);
                //网盘
                var isNfsRuning = ESSysAdmin.Service.CheckServiceExists("ES_NFS_Service");
                if(isNfsRuning)
                    status.Add("nfs", ESSysAdmin.Service.CheckServiceRunning("ES_NFS_Service"));
            }
            //即时通讯
            if(ESSysAdmin.Service.CheckServiceExists("GalteNia"))
            {
                var imIsRuning = ESSysAdmin.Service.CheckServiceRunning("GalteNia");
                status.Add("im", imIsRuning);

                ESImSetting oIm = oSys.GetIm();
                status.Add("im_enable",oIm.UseIm);
            }

            //文档编辑器
            if(ESSysAdmin.Service.CheckServiceExists("ES_ShareDoc_Server"))
            {
                var sharedocIsRuning = ESSysAdmin.Service.CheckServiceRunning("ES_ShareDoc_Server");
                status.Add("sharedoc", sharedocIsRuning);

                ESShareDocSetting oShareDoc = oSys.GetShareDocSetting();
                status.Add("sharedoc_enable",oShareDoc.UseShareDoc);
            }

            // "ai" requires feature above 0 and all three services installed, and it is true only
            // when all three are running.
            if (st.loginInfo.feature > 0 &&
                ESSysAdmin.Service.CheckServiceExists("ES_AIServer")
                && ESSysAdmin.Service.CheckServiceExists("ES_AIMsgServer")
                && ESSysAdmin.Service.CheckServiceExists("ES_nginx"))
            {
                status.Add("ai", ESSysAdmin.Service.CheckServiceRunning("ES_AIServer")
                                && ESSysAdmin.Service.CheckServiceRunning("ES_AIMsgServer")
                                && ESSysAdmin.Service.CheckServiceRunning("ES_nginx"));

                ESAiSetting oShareDoc = oSys.GetAiSetting();
                status.Add("ai_enable", oShareDoc.UseAi);
            }

            return Api(new{status});
        }


        /// <summary>
        /// 控制服务
        /// </summary>
        /// <param name="prop">属性(sign)</param>
        /// <param name="cmd">命令（start,stop,restrat）</param>
        public ApiResult CtlService(string prop,string cmd)
        {
            // The command is applied to each named service; any cmd other than start, stop or
            // restart does nothing.
            Action<string> c = service =>
            {
                if(cmd == "start")
                    ESSysAdmin.Service.Start(service,true);
                else if(cmd == "stop")
                    ESSysAdmin.Service.Stop(service);
                else if(cmd == "restart")
                    ESSysAdmin.Service.Restart(service);
            };
            // "sys" controls ES_Server and ES_Sync_Server, and the messaging service too when
            // UseIm is on, so they start and stop together.
            if(prop == "sys")
            {
                c("ES_Server");
                c("ES_Sync_Server");

                // 即时通讯,处理同时起停问题
                    ESSysSettingRepo oSys = new ESSysSettingRepo();
                    oSys.Connect(st);
                    ESImSetting oIm = oSys.GetIm();
                    if(oIm.UseIm)
                        c("GalteNia");
            }
            else if(prop == "sms")
            {
                c("ES_SMCServer");
            }
            else if(prop == "nfs")
            {
                c("ES_NFS_Service");
            }
            else if(prop == "im")
            {
                c("GalteNia");
            }
            else if(prop == "sharedoc")
            {
                c("ES_ShareDoc_Server");
            }
            else if(prop == "ai")
            {
                // The three AI services are handled in this order.
                c("ES_AIServer");
                c("ES_AIMsgServer");
                c("ES_nginx");
            }

            return Api();
        }


        /// <summary>
        /// 获取服务日志
        /// </summary>
        /// <param name="prop">属性(sign)</param>
        public ApiResult GetServiceLog(string prop)
        {
            // Log files are read from the folder holding the server ini file; a missing file makes
            // StreamReader throw.
            Func<string, string> filetext = (name) =>
                {
                    string path = Path.GetDirectoryName(Util.GetServerIniPath());
                    string file = Path.Combine(path, name);
                    string text = "";
                    TextReader tr = new StreamReader(file, Encoding.UTF8);
                    text = tr.ReadToEnd();
                    tr.Close();

                    return text;
                };

            var file = "";
            if(prop == "sys")
            {
                file = "ES_Server.log";
            }
            else if(prop == "sms")
            {
                file = "ES_SMCServer.log";
            }
            else if(prop == "nfs")
            {
                file = "NFS_Service.log";
            }
            else if(prop == "im")
            {
                file = "GalteNia.log";
            }
            else if(prop == "sharedoc")
            {
                file = "ES_ShareDoc.log";
            }
            else if (prop == "ai")
            {
                // The AI log sits two folders down, in ais\logs\app.log.
                file = Path.Combine("ais", "logs", "app.log");
            }

            // An unknown prop gives an empty success reply without reading anything.
            if(string.IsNullOrEmpty(file))
                return Api();

            return Api(new{
                        file,
                        text = filetext(file)
                        });
        }

        /// <summary>
        /// 获取超时注销例外用户
        /// </summary>
        /// <param name="list"></param>
        public ApiResult GetTimeOutExceptionUsers(List<TimeOutExceptionUsersParam> list)
        {
            //获取应用列表
            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(st);
            cESApplications oApps = oAppRepo.GetAll();
            if(oApps == null)
                EchoError(oAppRepo);

            // A pseudo-app with id 0, the localized global address book name and database ESSystem
            // is put first, so global users are chosen like any app's users.
            cESApplication oFirst = new cESApplication();
            oFirst.AppId = 0;
            oFirst.AppName = Util.GetString(mRm, "R80872", "全局通讯录");
            oFirst.Db = "ESSystem";
            oApps.Insert(0, oFirst);

            // A null list is treated as empty, so every app appears with empty ids and names.
            if(list == null)
                list = new List<TimeOutExceptionUsersParam>();

            var all = new List<object>();
            foreach(cESApplication app in oApps)
            {
                string userIds = "";
                string userNames = "";
                // Submitted ids are matched by AppId, and the names are looked up in that app's
                // own database.
                var par = list.FirstOrDefault(o => o.AppId == app.AppId);
                if(par !=  null)
                {
                    userIds = par.UserIds;
                    userNames = GetUserNamesByIds(app.Db, userIds);
                }

                all.Add(new
                        {   appId = app.AppId,
                            appName = app.AppName,
                            db = app.Db,
                            userIds = userIds,
                            userNames = userNames
                        });
            }
            return Api(all);
        }

        /// <summary>
        /// 获取数据库里的id对应的名称
        /// </summary>
        /// <param name="db">数据库</param>
        /// <param name="inUserIds">数据库id</param>
        private string GetUserNamesByIds(string db, string inUserIds)
        {
            // An empty id list gives an empty string without a database query.
            if (String.IsNullOrEmpty(inUserIds))
                return "";

            ESUsers oUsers = null;
            ESUserRepo oUserRepo = new ESUserRepo();
            oUserRepo.Connect(st, db);
            oUsers = oUserRepo.GetList("", 0, inUserIds: inUserIds);
            // A null list or a non-zero error number throws, so the caller gets an exception
            // rather than partial names.
            if (oUsers == null)
                throw new Exception(oUserRepo.ErrDescription);
            if (oUserRepo.ErrNumber != 0)
                throw new Exception(oUserRepo.ErrDescription);

            string result = "";
            foreach (ESUser oUser in oUsers)
            {
                // Names are appended in list order, separated by commas, like "u1,u3".
                Pubfunc.f_appItemToList(oUser.Name, ref result, ",", false);
            }

            return result;
        }

        /// <summary>
        /// 获取系统选项
        /// </summary>
        public ApiResult GetSysOpt()
        {
            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            cESSysSetting oSet = oRepo.GetOption();
            if (oSet == null)
                EchoError(oRepo);

            //获取应用列表
            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(st);
            cESApplications oApps = oAppRepo.GetList("");
            if (oApps == null)
                EchoError(oAppRepo);

            //获取表单直连sql
            Dictionary<string,bool> directSql = new Dictionary<string,bool>();
            // Each app's home record is read from its own database for the DirectSql flag, keyed
            // by database name.
            foreach (cESApplication oApp in oApps)
            {
                ESHomeRepo oHomeRepo = new ESHomeRepo();
                oHomeRepo.Connect(st, oApp.Db);
                ESHome oHome = oHomeRepo.GetOne(true, false);
                if (oHome == null)
                    EchoError(oHomeRepo);

               directSql.Add(oApp.Db,oHome.DirectSql);
            }

            // Despite the name, depts holds one entry per application, with its name and database.
            var depts = oApps.Select(t => new
                                      { name = t.AppName,
                                          db = t.Db });
            var setting = new { oSet.TimeOut ,
                                oSet.SavePwdAllowed, oSet.ShowAutoLogin, oSet.RegUserEnabled,
                                oSet.RegEmailRequired,oSet.RegEmailNotify,oSet.AdminCantViewLog,
                                oSet.AdminCantDelLog,oSet.ConsolidatedAccount,oSet.MaintainUser
                              };

            return Api(new
            {   oSet = setting,
                depts = depts,
                moreWeekList = TimeOutExceptionUsersParam.FromXml(oSet.TimeOutExceptionUsers),
                directSql = directSql
            });
        }

        /// <summary>
        /// 保存系统选项
        /// </summary>
        /// <param name="timeOut">超时间隔（超时注销:单位为分钟（0为不注销））</param>
        /// <param name="savePwdAllowed">允许保存密码（登录信息）</param>
        /// <param name="showAutoLogin">显示自动登录提示（登录信息）</param>
        /// <param name="regUserEnabled">用户账号自助注册与管理（用户自助注册）</param>
        /// <param name="regEmailRequired">电子邮件地址必须填写（用户自助注册）</param>
        /// <param name="regEmailNotify">自助注册除了邮件安全性考虑</param>
        /// <param name="adminCantViewLog">逻辑删除的记录系统管理员也看不到</param>
        /// <param name="adminCantDelLog">逻辑删除的记录系统管理员也不能恢复或者彻底删除</param>
        /// <param name="consolidatedAccount">统一账号管理应用库</param>
        /// <param name="directSql">应用库指定使用SQL语句直连方式</param>
        public ApiResult SaveSysOpt(int timeOut, bool savePwdAllowed,bool showAutoLogin, bool regUserEnabled,
                                    bool regEmailRequired, bool regEmailNotify, bool adminCantViewLog, bool adminCantDelLog,
                                    bool consolidatedAccount,string consolidatedAccountDb,List<TimeOutExceptionUsersParam> timeOutExceptionUsers,
                                    [Bind(Prefix="directSql")]Dictionary<string,bool> directSql)
        {
            //保存全局配置
            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            cESSysSetting oSet = oRepo.GetOption();
            if (oSet == null)
                EchoError(oRepo);

            var oldTimeOut = oSet.TimeOut;
            oSet.TimeOut                    = timeOut;
            // Timeout 0 disables timed logout, so the exception users are cleared; any other value
            // stores the submitted list as XML.
            if (oSet.TimeOut == 0)
                oSet.TimeOutExceptionUsers = "";
            else
                oSet.TimeOutExceptionUsers = TimeOutExceptionUsersParam.ToXml(timeOutExceptionUsers);

            oSet.SavePwdAllowed             = savePwdAllowed;
            oSet.ShowAutoLogin              = showAutoLogin;
            // Self-registration and consolidated accounts can only be on when MaintainUser is on;
            // otherwise both are saved as false.
            oSet.RegUserEnabled             = oSet.MaintainUser && regUserEnabled;
            oSet.RegEmailRequired           = regEmailRequired;
            oSet.RegEmailNotify             = regEmailNotify;
            oSet.AdminCantViewLog           = adminCantViewLog;
            oSet.AdminCantDelLog            = adminCantDelLog;
            oSet.ConsolidatedAccount        = oSet.MaintainUser && consolidatedAccount;

            if (!oRepo.SetOption(oSet))
                EchoError(oRepo);

            //更新全局设置
            if (oldTimeOut != oSet.TimeOut)
                Util.SendESMsg(st, CESEnum_IMesop.esopNone);

            //统一应用管理账号
            if(oSet.MaintainUser && consolidatedAccount)
                ConsolidatedAccount(consolidatedAccountDb);

            //保存直连sql配置
            foreach(string sDb in directSql.Keys)
            {
                ESHomeRepo oHomeRepo = new ESHomeRepo();
                oHomeRepo.Connect(st, sDb);
                ESHome oHome = oHomeRepo.GetOne(true, false);
                if (oHome == null)
                    EchoError(oHomeRepo);

                if (oHome.DirectSql != directSql[sDb])
                {
                    oHome.DirectSql = directSql[sDb];
                    if (!oHomeRepo.Save(oHome, false, false, false))
                        EchoError(oHomeRepo);
                }
            }

            return Api();
        }

        /// <summary>
        /// 获取表单操作时间间隔设置
        /// </summary>
        public ApiResult GetOpInterval()
        {
            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            Dictionary<CESEnum_SysOpInterval, int> inteval = oRepo.GetSysOpInteval();

            if (oRepo.ErrNumber != 0)
                EchoError(oRepo);

            // When feature is 0 or below, the maximum query rows, query days and log days entries
            // are hidden; all entries are returned otherwise.
            var list = inteval.Where(t =>
                st.loginInfo.feature > 0
                || (t.Key != CESEnum_SysOpInterval.DataMaxQueryRows
                    && t.Key != CESEnum_SysOpInterval.DataQueryDays
                    && t.Key != CESEnum_SysOpInterval.LogDays));

            return Api(new
                       {list,
                           feature = st.loginInfo.feature
                       });
        }

        /// <summary>
        /// 保存表单操作时间间隔设置
        /// </summary>
        /// <param name="list">设置参数</param>
        public ApiResult SaveOpInterval(Dictionary<int, int> list)
        {
            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);

            if(!oRepo.SaveSysOpInteval(list))
                EchoError(oRepo);

            // The new intervals are broadcast after a successful save.
            Util.SendESMsg(st, CESEnum_IMesop.esopNone);

            return Api();
        }

        /// <summary>
        /// 获取短信服务设置
        /// </summary>
        public ApiResult GetSmsSetting()
        {
            ESSmsSettingRepo oRepo = new ESSmsSettingRepo();
            oRepo.Connect(st);
            cESSmsSetting oSet = oRepo.GetOne();
            if (oSet == null)
                EchoError(oRepo);

            //自定义平台配置信息
            Dictionary<string, string> platformInfo = null;
            // PlatformInfo is stored as one element whose attributes are the settings: <root a="1"
            // b="2"/> becomes {a:"1", b:"2"}. With nothing stored, platformInfo is null.
            if (!string.IsNullOrEmpty(oSet.PlatformInfo))
            {
                platformInfo = new Dictionary<string, string>();
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(oSet.PlatformInfo);
                XmlElement root = (XmlElement)doc.SelectSingleNode("root");
                foreach (XmlAttribute attr in root.Attributes)
                    platformInfo.Add(attr.Name, attr.Value);
            }
            return Api(new
            {  ifUse            = oSet.IfUse,
               smsSenderType    = oSet.SmsSenderType,
               sendSmsToUrl     = oSet.SendSmsToUrl,
               encodeUrl        = oSet.EncodeUrl,
               successFlag      = oSet.SuccessFlag,
               platformInfo     = platformInfo,
               regionCode       = oSet.RegionCode,
               commPort         = oSet.CommPort,
               modemType        = oSet.ModemType,
               settings         = oSet.Settings,
               handShaking      = oSet.HandShaking,
               smsCCode         = oSet.SmsCCode,
               keepTime         = oSet.KeepTime,
               keepTimeUnit     = oSet.KeepTimeUnit,
               maxNum           = oSet.MaxNum,
               timeSpace        = oSet.TimeSpace,
               smsLogin         = oSet.SmsLogin
            });
        }

        /// <summary>
        /// 保存短信服务设置
        /// </summary>
        /// <param name="ifUse">启用短信（UseSms)</param>
        /// <param name="smsSenderType">短信发送方式</param>
        /// <param name="sendSmsToUrl">短信调用URL</param>
        /// <param name="encodeUrl"></param>
        /// <param name="successFlag"></param>
        /// <param name="platformInfo"></param>
        /// <param name="commPort">短信串口号</param>
        /// <param name="modemType"></param>
        /// <param name="settings"></param>
        /// <param name="handShaking"></param>
        /// <param name="smsCCode"></param>
        /// <param name="maxNum"></param>
        /// <param name="timeSpace"></param>
        public ApiResult SaveSmsSetting(bool ifUse = false, int smsSenderType = (int)CESEnum_SmsSenderType.isSmsHttpPlatform, string sendSmsToUrl ="",
                                        bool encodeUrl = false,
                                        string successFlag = "", [Bind(Prefix="platformInfo")]Dictionary <string, string> platformInfo = null,
                                        CESEnum_ModemType modemType = CESEnum_ModemType.isGSM, string smsCCode = "", int commPort = 0, string settings = "9600,N,8,1",
                                        int handShaking = 0, string regionCode = "", int keepTime = 0, int keepTimeUnit = 0,
                                        int maxNum = 0, int timeSpace = 0,bool smsLogin = false
                                       )
        {
            ESSmsSettingRepo oRepo = new ESSmsSettingRepo();
            oRepo.Connect(st);
            cESSmsSetting oSet = oRepo.GetOne();

            //写基本信息
            oSet.IfUse                  = ifUse;
            oSet.SmsSenderType          = smsSenderType;
            //写http相关信息
            if (oSet.SmsSenderType == (int)CESEnum_SmsSenderType.isSmsHttpPlatform)
            {
                oSet.SendSmsToUrl       = sendSmsToUrl;
                oSet.SuccessFlag        = successFlag;
                oSet.EncodeUrl          = encodeUrl;
                oSet.PlatformInfo       = ToPlatformInfoXml(platformInfo);
            }
            else
            {
                oSet.ModemType          = modemType;
                oSet.SmsCCode           = smsCCode;
                oSet.CommPort           = commPort;
                oSet.Settings           = settings;
                oSet.HandShaking        = handShaking;
                oSet.RegionCode         = regionCode;
                // The modem path fixes the maximum message length at 70.
                oSet.MaxLen             = 70;
            }
            //写相关功能
            oSet.KeepTime               = keepTime;
            oSet.KeepTimeUnit           = keepTimeUnit;
            oSet.MaxNum                 = maxNum;
            oSet.TimeSpace              = timeSpace;
            oSet.SmsLogin               = smsLogin;

            if(!oRepo.Save(oSet))
                EchoError(oRepo);

            return Api();
        }

        string ToPlatformInfoXml(Dictionary<string, string> platformInfo)
        {
            // A null or empty dictionary gives an empty string rather than an empty element.
            if (platformInfo == null || platformInfo.Count == 0)
                return "";

            XmlDocument xmlDoc = new XmlDocument();

            XmlElement root = xmlDoc.CreateElement("root");
            xmlDoc.AppendChild(root);

            // Each key becomes an attribute of root, so keys must be valid XML names: {appid:"x"}
            // gives <root appid="x" />.
            foreach (string key in platformInfo.Keys)
                root.SetAttribute(key, platformInfo[key]);

            return root.OuterXml;
        }

        /// <summary>
        /// 测试通讯平台（短信）
        /// </summary>
        /// <param name="smsSenderType">通讯类型类型（1=http,2=Modem）</param>
        /// <param name="sendSmsToUrl"></param>
        /// <param name="encodeUrl"></param>
        /// <param name="successFlag"></param>
        /// <param name="platformInfo"></param>
        /// <param name="mobile">测试发送号码</param>
        /// <param name="content">测试发送内容</param>
        public ApiResult TestSmsPlatform(int smsSenderType = (int)CESEnum_SmsSenderType.isSmsHttpPlatform, string sendSmsToUrl="",
                                         bool encodeUrl = false,
                                         string successFlag = "", [Bind(Prefix="platformInfo")]Dictionary<string, string> platformInfo = null,
                                         string mobile = "", string content = "")
        {
                // The sender is built only from the submitted values, so an unsaved configuration
                // can be tested. A failed send is reported through EchoError.
                ESSmsHttpSender oSms = new ESSmsHttpSender();
                oSms.SendSmsToUrl       = sendSmsToUrl;
                oSms.SuccessFlag        = successFlag;
                oSms.EncodeUrl          = encodeUrl;
                oSms.PlatformInfo       = ToPlatformInfoXml(platformInfo);
                if(!oSms.SendOneMsg(mobile, content))
                    EchoError(oSms);

            return Api();
        }

        /// <summary>
        /// 测试短信猫（串口）
        /// </summary>
        /// <param name="modemType">短信猫接口类型（串口/802.3）</param>
        /// <param name="smsCCode">GSM 短信中心号码</param>
        /// <param name="commPort">COM 口号</param>
        /// <param name="settings">
        /// 波特率: 9600|4800|2400,
        /// 奇偶校验: 不校验(N)(None)|奇校验(O)(Odd parity)|偶校验(E)(Even parity)|标记(M)(Mark)|空白(S)(Space),
        /// 数据位: 8,
        /// 停止位: 1,
        /// </param>
        /// <param name="handShaking">流程控制: 1:XON/XOFF验证|2:启用硬件验证(RTS－CTS)|3:启用硬件验证(RTS － CTS 和 DTR－ DSR)|0:无验证, </param>
        /// <param name="regionCode">区域号</param>
        /// <param name="send">是否发送测试短信</param>
        /// <param name="mobile">接收测试短信手机号码</param>
        /// <param name="content">发送消息</param>
        /// <param name="recv">获取储存的短信</param>
        public ApiResult TestSmsModem(CESEnum_ModemType modemType = CESEnum_ModemType.isGSM,
                                        string smsCCode = "", int commPort = 0, string settings ="9600,N,8,1",
                                        int handShaking = 0, string regionCode = "", bool send = false,
                                        string mobile = "", string content="", bool recv = false
                                        )
        {
            ESSms.ESSms oTarget = new ESSms.ESSms();
            try
            {

                // While the SMS service is running, the test is refused with code -41326.
                if(ESSysAdmin.Service.CheckServiceRunning("ES_SMCServer"))
                    return Api(-41326, mRm.GetString("R84138"));//联系管理员

                oTarget.ModemType   = modemType;
                oTarget.SMSCCode    = smsCCode;
                oTarget.CommPort    = commPort;
                oTarget.Settings    = settings;
                oTarget.Handshaking = handShaking;
                oTarget.RegionCode  = regionCode;
                // 短信长度
                oTarget.MaxLen      = 70;

                // Init must succeed before any send or receive; errors are returned as the number
                // and description joined by a full-width colon.
                if(!oTarget.Init())
                    return Api(-1,oTarget.ErrNumber + "：" + oTarget.ErrDesc);

                if(send)
                {
                    if(!oTarget.SendMsgToCom(mobile,content))
                        return Api(-1,oTarget.ErrNumber + "：" + oTarget.ErrDesc);
                }

                string result = "";
                // Stored messages are read only when recv is true; otherwise Message is empty.
                if(recv)
                {
                    if(!oTarget.RecvMsg(ref result))
                        return Api(-1,oTarget.ErrNumber + "：" + oTarget.ErrDesc);
                }

                oTarget.Terminate();

                return Api(new
                           {Message = result});
            }
            catch(Exception err)
            {
                // Any exception is returned with its message and source.
                return Api(-1,err.Message + "：" + err.Source);
            }
        }


        /// <summary>
        /// 获取邮件服务设置
        /// </summary>
        public ApiResult GetMailSetting()
        {
            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            ESSmtpSetting oSmtp = oRepo.GetSmtp();
            if(oSmtp == null)
                EchoError(oRepo);

            return Api(
                new
                {smtpSetting = oSmtp}
            );
        }

        /// <summary>
        /// 保存邮件服务设置
        /// </summary>
        /// <param name="smtpServer">邮件接收服务器</param>
        /// <param name="smtpPort">端口</param>
        /// <param name="emailAccount">邮箱账号</param>
        /// <param name="emailAddress">邮箱地址</param>
        /// <param name="emailPassword">邮箱密码</param>
        /// <param name="nickName">通知者称谓</param>
        /// <param name="smtpAuth">服务器身份验证</param>
        /// <param name="useSSL">使用SSL</param>
        /// <param name="smtpMaxNum">待发邮件数量大于（0不限制）</param>
        public ApiResult SaveMailSetting(string smtpServer, int smtpPort, string emailAccount, string emailAddress, string emailPassword,
                                         string nickName, int smtpAuth, bool useSSL, int smtpMaxNum = 0)
        {
            ESSmtpSetting oSmtp = new ESSmtpSetting();
            oSmtp.SmtpServer    = smtpServer;
            oSmtp.SmtpPort      = smtpPort;
            oSmtp.EmailAccount  = emailAccount;
            oSmtp.EmailPassword = emailPassword;
            oSmtp.EmailAddress  = emailAddress;
            oSmtp.NickName      = nickName;
            oSmtp.SmtpAuth      = smtpAuth;
            oSmtp.UseSSL        = useSSL;

            string errMsg = "";
            try
            {
                // The connection is tested first; a failed test returns "test-fail:" plus the
                // error and saves nothing.
                if (!MailTestConnect(oSmtp, ref errMsg))
                    return Api(-1, errMsg);

                //保存邮件服务配置
                ESSysSettingRepo oSetting = new ESSysSettingRepo();
                oSetting.Connect(st);

                if (!oSetting.SetSmtp(oSmtp))
                    EchoError(oSetting);


                //重启服务
                var restart = new Action<string>(ESSysAdmin.Service.Restart);
                restart.BeginInvoke("ES_Server",null,null);
            }
            catch(Exception err)
            {
                return  Api(-1, err.Message);
            }

            return Api();
        }

        bool MailTestConnect(ESSmtpSetting smtp, ref string errMsg)
        {
            ESMailQ oMail = new ESMailQ();
            oMail.Connect(st);
            if (!oMail.TestConnect(smtp))
            {
                // The "test-fail:" prefix tells a failed test apart from other errors in the reply
                // text.
                errMsg = "test-fail:" + oMail.ErrDescription;
                return false;
            }
            return true;
        }

        /// <summary>
        /// 测试通讯平台（邮件)
        /// </summary>
        /// <param name="smtpServer">邮件接收服务器</param>
        /// <param name="smtpPort">端口</param>
        /// <param name="emailAccount">邮箱账号</param>
        /// <param name="emailAddress">邮箱地址</param>
        /// <param name="emailPassword">邮箱密码</param>
        /// <param name="nickName">通知者称谓</param>
        /// <param name="smtpAuth">服务器身份验证</param>
        /// <param name="useSSL">使用SSL</param>
        public ApiResult MailTest(string smtpServer, int smtpPort,  string emailAccount, string emailAddress, string emailPassword,
            string nickName, int smtpAuth, bool useSSL)
        {
            ESSmtpSetting oSmtp = new ESSmtpSetting();
            oSmtp.SmtpServer = smtpServer;
            oSmtp.SmtpPort = smtpPort;
            oSmtp.EmailAccount = emailAccount;
            oSmtp.EmailPassword = emailPassword;
            oSmtp.EmailAddress = emailAddress;
            oSmtp.NickName = nickName;
            oSmtp.SmtpAuth = smtpAuth;
            oSmtp.UseSSL = useSSL;

            string errMsg = "";
            if (!MailTestConnect(oSmtp, ref errMsg))
                return Api(-1, errMsg);

            return Api();
        }


        /// <summary>
        /// 获取系统网盘服务信息
        /// </summary>
        public ApiResult GetNfsSetting()
        {
            NFSServerIni oIni = new NFSServerIni();
            // Settings come from NFSServer.ini, located by ServerIni._GetIniFile.
            oIni.Read(ServerIni._GetIniFile("NFSServer.ini"));
            return Api(new
                {
                    cmdPort                     =oIni.CmdPort
                    , dataPort                  =oIni.DataPort
                    , esServerFixed             =oIni.EsServerFixed
                    , fixedEsServerIP           =oIni.FixedEsServerIP
                    , fixedEsServerPort         =oIni.FixedEsServerPort
                    , safeEsServerList          = oIni.SafeEsServerList
                    , useWindowsAuthentication  =oIni.UseWindowsAuthentication
                    , ipTransList               = oIni.IpTransList
                });
        }

        /// <summary>
        /// 保存系统网盘服务信息
        /// </summary>
        public ApiResult SaveNfsSetting(int cmdPort, int dataPort, bool esServerFixed, string fixedEsServerIP,  string safeEsServerList, bool useWindowsAuthentication, string ipTransList)
        {
            NFSServerIni oIni = new NFSServerIni();
            // The ini is read before writing, so keys not set here keep their stored values.
            oIni.Read(ServerIni._GetIniFile("NFSServer.ini"));
            oIni.CmdPort = cmdPort;
            oIni.DataPort = dataPort;
            oIni.EsServerFixed = esServerFixed;
            oIni.FixedEsServerIP = fixedEsServerIP;
            oIni.SafeEsServerList = safeEsServerList;
            oIni.UseWindowsAuthentication = useWindowsAuthentication;
            oIni.IpTransList = ipTransList;
            oIni.Write(ServerIni._GetIniFile("NFSServer.ini"));
            return Api();
        }

        /// <summary>
        /// 获取即时通讯设置
        /// </summary>
        public ApiResult GetImSetting()
        {
            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            ESImSetting oImSetting = oRepo.GetIm();
            if (oImSetting == null)
                EchoError(oRepo);

            return Api(
                new
                {
                    imSetting = Util.Mixin(oImSetting, new
                        {
                            client = Pubfunc.CheckImTargetEnable(Global.g_oIni.imTargetEnable, CESEnum_ImQTargetEnable.client),
                            wx = Pubfunc.CheckImTargetEnable(Global.g_oIni.imTargetEnable, CESEnum_ImQTargetEnable.wx),
                            ding = Pubfunc.CheckImTargetEnable(Global.g_oIni.imTargetEnable, CESEnum_ImQTargetEnable.ding),
                            fs = Pubfunc.CheckImTargetEnable(Global.g_oIni.imTargetEnable, CESEnum_ImQTargetEnable.fs),
                            imRemainingAction = Global.g_oIni.imRemainingAction == 1
                        })
                }
            );
        }

        /// <summary>
        /// 保存即时通讯设置
        /// </summary>
        /// <param name="useIm">使用内部即时通讯</param>
        /// <param name="imListenPort">通讯端口</param>
        /// <param name="imConnIpPort">远程访问IP串</param>
        /// <param name="enableETalk">启用企通短讯</param>
        /// <param name="imScreenShot">启用监控截图功能</param>
        /// <param name="imFileSend">禁止文件传送</param>
        /// <param name="client">ES客户端</param>
        /// <param name="wx">企通微讯</param>
        /// <param name="ding">钉钉</param>
        /// <param name="fs">飞书</param>
        public ApiResult SaveImSetting(bool useIm, int imListenPort, string imConnIpPort,
                                        bool enableETalk, bool imScreenShot, bool imFileSend,
                                        bool client, bool wx, bool ding, bool fs,
                                        bool remainingMsgAction
                                      )
        {
            //保存数据
            ESImSetting oVal = new ESImSetting()
            {
                UseIm               = useIm,
                ImListenPort        = imListenPort,
                ImConnIpPort        = imConnIpPort,
                EnableETalk         = enableETalk,
                ImScreenShot        = imScreenShot,
                ImFileSend          = imFileSend
            };

            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);

            if(!oRepo.SetIm(oVal))
                EchoError(oRepo);

            //即时推送通道
            var imTargetEnable = 0;
            // The enabled channels' values are summed. No channel gives -1, and all four give 0.
            if (client)
                imTargetEnable += (int)CESEnum_ImQTargetEnable.client;
            if (wx)
                imTargetEnable += (int)CESEnum_ImQTargetEnable.wx;
            if (ding)
                imTargetEnable += (int)CESEnum_ImQTargetEnable.ding;
            if (fs)
                imTargetEnable += (int)CESEnum_ImQTargetEnable.fs;
            if (imTargetEnable == 0)
                imTargetEnable = -1;
            if (client && wx && ding && fs)
                imTargetEnable = 0;

            // The ini is written only when the computed value differs from the current one.
            if (Global.g_oIni.imTargetEnable != imTargetEnable)
            {
                Global.g_oIni.imTargetEnable = imTargetEnable;
                Global.g_oIni.IniWrite("IM", "IMTARGETENABLE", Global.g_oIni.imTargetEnable.ToString());
            }

            //记录在线转网络节点链路断开、钉钉即时通讯消息发送超时、短信转码报错时操作
            var v = Global.g_oIni.imRemainingAction;
            // The remaining-action setting is stored as 1 or 0 and written only when it changes.
            if (v != (remainingMsgAction ? 1 : 0))
            {
                Global.g_oIni.imRemainingAction = remainingMsgAction ? 1 : 0;
                Global.g_oIni.IniWrite("IM", "REMAININGACTION", Global.g_oIni.imRemainingAction.ToString());
            }

            //同时设置通讯服务
            if(!useIm)
                ESSysAdmin.Service.Stop("GalteNia");
            else
                ESSysAdmin.Service.Restart("GalteNia");
            return Api();
        }


        /// <summary>
        /// 获取文档编辑服务器设置信息
        /// </summary>
        public ApiResult GetShareDocSetting()
        {
            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            ESShareDocSetting oShareDocSetting = oRepo.GetShareDocSetting();
            if (oShareDocSetting == null)
                EchoError(oRepo);

            return Api(
                new
                {
                    shareDocSetting = oShareDocSetting
                }
            );
        }

        /// <summary>
        /// 保存文档编辑服务器设置信息
        /// </summary>
        /// <param name="useShareDoc">启用文档编辑器</param>
        /// <param name="shareDocSvrListenPort">文档编辑器文件服务地址-端口</param>
        /// <param name="shareDocSvrIpPort">文档编辑器文件服务地址-IP</param>
        /// <param name="shareDocUseSSL">使用文档编辑器SSL传输</param>
        /// <param name="shareDocSvrSSLPort">文档编辑器SSL传输端口</param>
        /// <param name="shareDocSvrSSLCertFile">SSL加密文件路径</param>
        /// <param name="shareDocSvrSSLKeyFile">SSL密钥文件路径</param>
        public ApiResult SaveShareDocSetting(bool useShareDoc, int shareDocSvrListenPort, string shareDocSvrIpPort,
                                                bool shareDocUseSSL, int shareDocSvrSSLPort,
                                                string shareDocSvrSSLCertFile, string shareDocSvrSSLKeyFile, string shareDocSvrSSLIpPort)
        {
            // With SSL on, both the certificate and the key file must exist before anything is
            // saved.
            if (shareDocUseSSL)
            {
                if (!System.IO.File.Exists(shareDocSvrSSLCertFile))
                    EchoError(-1, Util.GetString(mRm,"R29129","cert 文件不存在，请重新输入"));
                if (!System.IO.File.Exists(shareDocSvrSSLKeyFile))
                    EchoError(-1, Util.GetString(mRm,"R29131","key 文件不存在，请重新输入"));
            }

            ESShareDocSetting oVal = new ESShareDocSetting()
            {
                UseShareDoc = useShareDoc,
                ShareDocSvrListenPort = shareDocSvrListenPort,
                ShareDocSvrIpPort = shareDocSvrIpPort,
                ShareDocUseSSL = shareDocUseSSL,
                ShareDocSvrSSLPort = shareDocSvrSSLPort,
                ShareDocSvrSSLCertFile = shareDocSvrSSLCertFile,
                ShareDocSvrSSLKeyFile = shareDocSvrSSLKeyFile,
                ShareDocSvrSSLIpPort = shareDocSvrSSLIpPort
            };

            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            if (!oRepo.SetShareDoc(oVal))
                EchoError(oRepo);

            // The service is stopped or started to match the new enable flag.
            if (!useShareDoc)
                ESSysAdmin.Service.Stop("ES_ShareDoc_Server");
            else
                ESSysAdmin.Service.Start("ES_ShareDoc_Server", true);

            return Api();
        }

        /// <summary>
        /// 获取AI设置
        /// </summary>
        public ApiResult GetAISetting()
        {
            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            ESAiSetting oAiSetting = oRepo.GetAiSetting();
            if (oAiSetting == null)
                EchoError(oRepo);

            // All AI config paths are built under the folder that holds the server ini file.
            string esInstallPath = Path.GetDirectoryName(ServerIni._GetIniFile(Util.GetServerIniPath()));
            string qzAicPath = Path.Combine(esInstallPath, "esweb", "aic", "config.json");
            string qzAisPath = Path.Combine(esInstallPath, "ais", ".env");
            string qzAimPath = Path.Combine(esInstallPath, "aim", ".env");
            string nginxPath = Path.Combine(esInstallPath, "nginx", "conf", "nginx.conf");

            string qzAicString = "";
            if (System.IO.File.Exists(qzAicPath))
            {
                TextReader tr = new StreamReader(qzAicPath, Encoding.UTF8);
                qzAicString = tr.ReadToEnd();
                tr.Close();
            }
            // A missing or empty config.json falls back to ports 5010 and 5011.
            if (string.IsNullOrEmpty(qzAicString))
                qzAicString = "{ \"port\":5010, \"port_ssl\":5011 }";

            Dictionary<string, object> dictAll = new Dictionary<string, object>
            {
                { "useAi", oAiSetting.UseAi },
            };

            AiCfg qzAic = JsonConvert.DeserializeObject<AiCfg>(qzAicString);

            // PORT and MAX_FILE_SIZE are read from the ais .env file, and PORT alone from the aim
            // .env file.
            TextCfgFile calbeZaConfig = new TextCfgFile(qzAisPath);
            dictAll.Add("aisPort", calbeZaConfig["PORT"]);
            dictAll.Add("fileLimit", calbeZaConfig["MAX_FILE_SIZE"]);

            calbeZaConfig = new TextCfgFile(qzAimPath);
            dictAll.Add("aimPort", calbeZaConfig["PORT"]);

            string sAiUrl = oAiSetting.AiUrl;
            if (string.IsNullOrEmpty(sAiUrl))
                sAiUrl = "[{\"server\":\"\",\"url\":\"\" }]";
            else if (!sAiUrl.StartsWith("["))
                sAiUrl = "[{\"server\":\"\",\"url\":\"" + sAiUrl + "\" }]";


            List<AiUrl> aiUrlConfig = JsonConvert.DeserializeObject<List<AiUrl>>(sAiUrl);

            TextCfgFile nginx = new TextCfgFile(nginxPath);
            // SSL counts as on when nginx.conf has a line matching the include of
            // calbeza_https.conf.
            dictAll.Add("useSSL", nginx.Contains(@"^(\s*)include\s+calbeza_https\.conf;"));

            //端口
            string nginxConfig = Path.Combine(Path.GetDirectoryName(nginxPath), "calbeza_http.conf");
            nginx = new TextCfgFile(nginxConfig);
            // The HTTP listen value defaults to "5010" when the setting is absent.
            string port = nginx.GetConf("server", "listen");
            if (String.IsNullOrEmpty(port))
                port = "5010";
            dictAll.Add("portOut", port);

            nginxConfig = Path.Combine(Path.GetDirectoryName(nginxPath), "calbeza_https.conf");
            nginx = new TextCfgFile(nginxConfig);
            port = nginx.GetConf("server", "listen");
            if (String.IsNullOrEmpty(port))
                port = "5011 ssl";
            // The SSL listen value has " ssl" removed: "5011 ssl" becomes "5011".
            dictAll.Add("portOutSSL", port.Replace(" ssl", "").Trim());

            var key = nginx.GetConf("server", "ssl_certificate_key");
            if (String.IsNullOrEmpty(key))
                key = "";
            // Quotes are trimmed and slashes turned into backslashes: "C:/certs/a.key" becomes
            // "C:\certs\a.key".
            dictAll.Add("keyFile", key.Trim('"').Replace(@"/", @"\"));

            var cert = nginx.GetConf("server", "ssl_certificate");
            if (String.IsNullOrEmpty(cert))
                cert = "";
            dictAll.Add("certFile", cert.Trim('"').Replace(@"/", @"\"));

            return Api(
                new
                {
                    calbeZa = dictAll,
                    calbeZaUrl = aiUrlConfig
                }
            );
        }
        #endregion
        #region 自动任务
        public ApiResult GetTaskSche(int page = 1, int size = 50, int type = 0)
        {
            ESAutoTaskRepo oRepo = new ESAutoTaskRepo();
            oRepo.Connect(st);
            CESType_FilterTaskSche oFilter = new CESType_FilterTaskSche();
            oFilter.StartDate = DateTime.MinValue;
            oFilter.EndDate = DateTime.MinValue;
            oFilter.TaskType = CESEnum_AutoTaskType.Unknown;

            // type 0 asks for all states (-1), 1 for finished (1), 2 for pending (0); any other
            // value leaves State at its default.
            switch(type)
            {
            case 0:
                oFilter.State = -1;  //全部
                break;
            case 1:
                oFilter.State = 1; //已完成
                break;
            case 2:
                oFilter.State = 0; //未完成
                break;
            }

            int totalRows = 0;
            var rows = oRepo.GetTaskScheLog(page, size, ref totalRows, oFilter);
            foreach(ESTaskSche t in rows)
            {
                // Finished and pending rows get localized messages; rows in any other state keep
                // their own message.
                if(t.State == 1)
                    t.Msg = Util.GetString(mRm, "R52871", "执行完毕");
                else if(t.State == 0)
                    t.Msg = Util.GetString(mRm, "R52872", "待执行");
                // Internal template task prefixes in task names are replaced by localized
                // "template: task" labels.
                t.TaskName = t.TaskName.Replace("tmp_dgn_deltask", Util.GetString(mRm, "R80071", "模板") + ":" + Util.GetString(mRm, "R80457", "清理任务"));
                t.TaskName = t.TaskName.Replace("tmp_dgn_fill", Util.GetString(mRm, "R80071", "模板") + ":" + Util.GetString(mRm, "R80294", "定时填报"));
                t.TaskName = t.TaskName.Replace("tmp_dgn_resavetask", Util.GetString(mRm, "R80071", "模板") + ":" + Util.GetString(mRm, "R83465", "重存表单"));
                t.TaskName = t.TaskName.Replace("tmp_dgn_initdatatask", Util.GetString(mRm, "R80071", "模板") + ":" + Util.GetString(mRm, "R80697", "初始化数据"));
            }

            return Api(new
            {  list = rows,
               TotalRows = totalRows
            });
        }

        /// <summary>
        /// 获取自动任务列表
        /// </summary>
        public ApiResult GetBakPlanList()
        {
            ESBKPlanRepo oRepo = new ESBKPlanRepo();
            oRepo.Connect(st);
            cESBKPlans oBKPlans = oRepo.GetAll();

            var list = oBKPlans.Select(t => new
                                        {
                                            t.TaskId,
                                            t.TaskName,
                                            t.Enable,
                                            scheduleDesc = t.Schedule.Description(),
                                            LastTime = t.LastTime
                                        } );
            return Api(list);
        }

        /// <summary>
        /// 获取任务
        /// </summary>
        /// <param name="taskId">任务id</param>
        public ApiResult GetBakPlan(int taskId)
        {
            ESBKPlanRepo oRepo = new ESBKPlanRepo();
            oRepo.Connect(st);
            cESBKPlan oBKPlan = oRepo.GetOne(taskId);
            var formProps = new
            {oBKPlan.TaskId,
                oBKPlan.TaskName,
                oBKPlan.Enable,
                oBKPlan.AppIds,
                oBKPlan.BkNFSFile,
                oBKPlan.DelNum,
                oBKPlan.DelOld,
                oBKPlan.DelUnit,
                oBKPlan.Path,
                oBKPlan.FilePath,
                schedule = Util.ToJsonObj(oBKPlan.Schedule)
            };

            // The plan's fields and the full app list from _GetApps, with NFS flags, are merged
            // into one reply.
            return Api(Util.Mixin(new
            {
                formProps
            }, _GetApps()));

        }

        /// <summary>
        /// 获取应用
        /// </summary>
        private object _GetApps(bool checkNfs = true)
        {
            ESApplicationRepo oAppRepo = new ESApplicationRepo();
            oAppRepo.Connect(st);
            cESApplications oApps = oAppRepo.GetAll();


            // With checkNfs false, only id, name and database are returned, with no ini reads or
            // network-disk lookups.
            if(!checkNfs)
            {
                return new
                {
                    apps = oApps.Select(t => new
                    {
                        t.AppId,
                        t.AppName,
                        t.Db
                    })
                };
            }

            ServerIni oServerIni = new ServerIni();
            oServerIni.Read(Util.GetServerIniPath());
            //判断DB是否为数据库服务器并且当前是本服务器
            bool isDbLocalServ = ComputerHelper.IsLocalHost(oServerIni.dbServer);
            bool isFileLocalServ = ComputerHelper.IsLocalHost(oServerIni.server);
            // containsNfsTab is true only when the file server is this machine and either the
            // database server is local or the DBMS is Kingbase or DM.
            bool containsNfsTab = isFileLocalServ && (isDbLocalServ || st.dbmsType == CLDBCommon.DBMSTypes.Kingbase
                || st.dbmsType == CLDBCommon.DBMSTypes.DM) ? true : false;

            List<string> nfsList = new List<string>();
            ESBackUpRepo oESBackupRepo = new ESBackUpRepo();
            oESBackupRepo.Connect(st);
            // Each app's network disk is looked up by database name, and containsNfs is true for
            // those found.
            foreach(cESApplication oApp in oApps)
            {

                //看看有没有存储系统网盘
                if(oESBackupRepo.FindNFSServer(oApp.Db))
                    nfsList.Add(oApp.Db);
            }

            return new
            {
                apps = oApps.Select(t => new
                {
                    t.AppId,
                    t.AppName,
                    t.Db,
                    containsNfs = nfsList.Contains(t.Db) ? true : false
                }),
                containsNfsTab = containsNfsTab,
                isFileLocalServ = isFileLocalServ
            };
        }

        /// <summary>
        /// 保存任务
        /// </summary>
        /// <param name="taskId">任务id</param>
        /// <param name="taskName">任务名称</param>
        /// <param name="appIds">任务名称</param>
        /// <param name="path">备份路径</param>
        /// <param name="bkNFSFile">备份系统网盘</param>
        /// <param name="filePath">网盘目录</param>
        /// <param name="delNum">自动删除n期前数据</param>
        /// <param name="delOld"></param>
        /// <param name="delUnit"></param>
        public ApiResult SaveBakPlan(int taskId, string taskName, string appIds, string path, bool bkNFSFile, string filePath, int delNum, bool delOld, int delUnit,
            ESSchedule schedule = null)
        {
            ESBKPlanRepo oRepo = new ESBKPlanRepo();
            oRepo.Connect(st);
            // taskId 0 creates a new plan; any other id loads the stored one to update.
            cESBKPlan oBKPlan = (taskId!=0)?oRepo.GetOne(taskId):(new cESBKPlan());

            oBKPlan.TaskName                        = taskName;
            oBKPlan.AppIds                          = appIds;
            oBKPlan.Path                            = path;
            oBKPlan.BkNFSFile                       = bkNFSFile;
            oBKPlan.FilePath                        = filePath;
            oBKPlan.DelNum                          = delNum;
            oBKPlan.DelOld                          = delOld;
            oBKPlan.DelUnit                         = delUnit;
            // The schedule is normalized as in SaveDistServer: week days reset unless weekly,
            // months cleared unless yearly, interval 1 and unit 0 for one run a day.
            if (schedule.Cycle != CESEnum_TimeUnit.tuWeek)
                schedule.Wks = "0000000";
            if (schedule.Cycle != CESEnum_TimeUnit.tuYear)
                schedule.Months = "";
            if(schedule.TimesOneDay == 1)
            {
                schedule.Interval = 1;
                schedule.ValUnit = 0;
            }
            oBKPlan.Schedule = schedule;

            if(!oRepo.Save(ref oBKPlan))
                EchoError(oRepo);

            // Saved plans are broadcast after a successful save.
            Util.SendESMsg(st, CESEnum_IMesop.esopNone);

            return Api();
        }

        /// <summary>
        /// 删除任务
        /// </summary>
        public ApiResult DelBakPlan(List<int> ids)
        {
            ESBKPlanRepo oRepo = new ESBKPlanRepo();
            oRepo.Connect(st);
            // Ids with no stored plan are skipped. The first failed delete returns at once, so
            // earlier deletions stay and no broadcast is sent.
            foreach(int id in ids)
            {
                cESBKPlan oBKPlan = oRepo.GetOne(id);
                if(oBKPlan != null)
                if(!oRepo.Delete(oBKPlan))
                    return Api(-1,oRepo.ErrNumber + ":" + oRepo.ErrDescription);
            }
            Util.SendESMsg(st, CESEnum_IMesop.esopNone);
            return Api();
        }

        /// <summary>
        /// 获取任务历史数据
        /// </summary>
        /// <param name="taskId">任务id</param>
        public ApiResult GetBakHistory(int taskId)
        {
            ESBKPlanRepo oRepo = new ESBKPlanRepo();
            oRepo.Connect(st);
            cESBKPlan oBKPlan = oRepo.GetOne(taskId);
            if (oBKPlan == null)
                EchoError(oRepo);

            ESSysLogRepo oLogRepo = new ESSysLogRepo();
            oLogRepo.Connect(st);
            // The task history is read for this task id with false as the second argument, and
            // converted to a DataTable.
            CLDBCommon.IESRecordset oIDS = oLogRepo.GetTaskHis(taskId,false);
            if (oIDS == null)
                EchoError(oLogRepo);

            DataTable dt = Util.ToDataTable(oIDS);
            return Api(new
            {  dataTable = dt,
               taskName = oBKPlan.TaskName
            });
        }
        #endregion

        #region 日志备份计划
        /// <summary>
        /// 获取单条任务
        /// </summary>
        /// <param name="taskId">任务id</param>
        public ApiResult GetLogBakPlan(int taskId)
        {
            ESLogBKPlanRepo oRepo = new ESLogBKPlanRepo();
            oRepo.Connect(st);
            ESLogBKPlan oBKPlan = oRepo.GetOne(taskId);
            // scope is always sent as an empty string.
            var formProps = new
            {
                oBKPlan.TaskId,
                oBKPlan.TaskName,
                oBKPlan.Enable,
                oBKPlan.AppIds,
                oBKPlan.DelNum,
                oBKPlan.DelOld,
                oBKPlan.DelUnit,
                oBKPlan.Path,
                oBKPlan.ClearLog,
                scope = "",
                schedule = Util.ToJsonObj(oBKPlan.Schedule)
            };

            ServerIni oServerIni = new ServerIni();
            oServerIni.Read(Util.GetServerIniPath());
            //判断当前是否为本服务器
            bool isFileLocalServ = ComputerHelper.IsLocalHost(oServerIni.server);
            return Api(Util.Mixin(new
            {
                formProps,
                isFileLocalServ = isFileLocalServ
            }, _GetApps(false)));
        }

        /// <summary>
        /// 保存log备份计划
        /// </summary>
        /// <param name="taskId">任务id</param>
        /// <param name="taskName">任务名</param>
        /// <param name="appIds">应用系统id串</param>
        /// <param name="path">目录</param>
        /// <param name="clearLog"></param>
        /// <param name="scope">备份范围 0= 数据，1=数据+网盘模板，2=数据+网盘</param>
        /// <param name="delNum"></param>
        /// <param name="delOld"></param>
        /// <param name="delUnit"></param>
        /// <param name="schedule">日程</param>
        public ApiResult SaveLogBakPlan(int taskId, string taskName, string appIds, string path, bool clearLog, int scope, int delNum, bool delOld, int delUnit, ESSchedule schedule = null)
        {
            ESLogBKPlanRepo oRepo = new ESLogBKPlanRepo();
            oRepo.Connect(st);

            var oOldBKPlan = oRepo.GetOne(taskId);
            ESLogBKPlan oBKPlan = (taskId!=0)?oRepo.GetOne(taskId):(new ESLogBKPlan());

            oBKPlan.TaskName                        = taskName;
            oBKPlan.AppIds                          = appIds;
            oBKPlan.Path                            = path;
            oBKPlan.ClearLog                       = clearLog;
            oBKPlan.DelNum                          = delNum;
            oBKPlan.DelOld                          = delOld;
            oBKPlan.DelUnit                         = delUnit;
            // The schedule is normalized the same way as for data backup plans before saving.
            if (schedule.Cycle != CESEnum_TimeUnit.tuWeek)
                schedule.Wks = "0000000";
            if (schedule.Cycle != CESEnum_TimeUnit.tuYear)
                schedule.Months = "";
            if(schedule.TimesOneDay == 1)
            {
                schedule.Interval = 1;
                schedule.ValUnit = 0;
            }
            oBKPlan.Schedule = schedule;

            if(!oRepo.Save(ref oBKPlan))
                EchoError(oRepo);

            Util.SendESMsg(st, CESEnum_IMesop.esopNone);

            return Api();
        }

        /// <summary>
        /// 执行备份计划
        /// </summary>
        /// <param name="taskId">任务id</param>
        /// <param name="taskName">任务名</param>
        /// <param name="appIds">应用系统id串</param>
        /// <param name="path">目录</param>
        /// <param name="clearLog"></param>
        /// <param name="scope">备份范围 0= 数据，1=数据+网盘模板，2=数据+网盘</param>
        /// <param name="delNum"></param>
        /// <param name="delOld"></param>
        /// <param name="delUnit"></param>
        /// <param name="schedule">日程</param>
        public ApiResult ExecLogBakPlan(int taskId, string taskName, string appIds, string path, bool clearLog, int scope, int delNum, bool delOld, int delUnit, ESSchedule schedule = null)
        {
            ESLogBKPlanRepo oRepo = new ESLogBKPlanRepo();
            oRepo.Connect(st);

            // The plan runs with the submitted fields without saving them; the schedule argument
            // is not applied.
            ESLogBKPlan oBKPlan = (taskId!=0)?oRepo.GetOne(taskId):(new ESLogBKPlan());

            oBKPlan.TaskName                        = taskName;
            oBKPlan.AppIds                          = appIds;
            oBKPlan.Path                            = path;
            oBKPlan.ClearLog                        = clearLog;
            oBKPlan.DelNum                          = delNum;
            oBKPlan.DelOld                          = delOld;
            oBKPlan.DelUnit                         = delUnit;

            if(!oRepo.Exec(oBKPlan))
                EchoError(oRepo);

            return Api();
        }

        /// <summary>
        /// 删除log任务
        /// </summary>
        /// <param name="ids">id串</param>
        public ApiResult DelLogBakPlan(List<int> ids)
        {
            ESLogBKPlanRepo oRepo = new ESLogBKPlanRepo();
            oRepo.Connect(st);
            // Ids with no stored plan are skipped; a failed delete is reported through EchoError.
            foreach(int id in ids)
            {
                ESLogBKPlan oBKPlan = oRepo.GetOne(id);
                if(oBKPlan != null)
                    if(!oRepo.Delete(oBKPlan))
                        EchoError(oRepo);
            }
            Util.SendESMsg(st, CESEnum_IMesop.esopNone);
            return Api();
        }

        /// <summary>
        /// 获取log备份计划列表
        /// </summary>
        public ApiResult GetLogBakPlanList()
        {
            ESLogBKPlanRepo oRepo = new ESLogBKPlanRepo();
            oRepo.Connect(st);
            ESLogBKPlans oBKPlans = oRepo.GetAll();
            if(oRepo.ErrNumber != 0)
                EchoError(oRepo);

            var list = oBKPlans.Select(t => new
                                        {
                                            t.TaskId,
                                            t.TaskName,
                                            t.Enable,
                                            scheduleDesc = t.Schedule.Description(),
                                            LastTime = t.LastTime
                                        } );
            return Api(list);
        }
        #endregion

        #region 全局安全设置
        /// <summary>
        /// 获取接入IP列表
        /// </summary>
        public ApiResult GetSafe()
        {
            ESSysSettingRepo oSet = new ESSysSettingRepo();
            oSet.Connect(st);
            cESSysSetting oSetting = oSet.GetOption();
            if(oSetting == null)
                EchoError(oSet);
            return Api(new
                       { oSetting.IpList
                       });
        }


        /// <summary>
        /// 保存接入IP列表
        /// </summary>
        /// <param name="ipList">IP列表</param>
        public ApiResult SaveSafe(string ipList)
        {
            ESSysSettingRepo oSysRepo = new ESSysSettingRepo();
            oSysRepo.Connect(st);
            cESSysSetting oSetting = oSysRepo.GetOption();
            if(oSetting == null)
                EchoError(oSysRepo);

            // The IP list is stored exactly as submitted, replacing the previous list.
            oSetting.IpList = ipList;
            oSysRepo.SetOption(oSetting);

            return Api();
        }
        #endregion

        #region 登录页面

        /// <summary>
        /// 获取登录页设置
        /// </summary>
        public ApiResult GetDisplay()
        {
            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            // The settings are reloaded into the shared Global.m_oSysSetting, so other code sees
            // this fresh copy.
            Global.m_oSysSetting = oRepo.GetOption();
            if(Global.m_oSysSetting == null)
                return Api(-1,oRepo.ErrNumber + ":" + oRepo.ErrDescription);

            string curLogoPath = "";
            string oldLogoPath = "";
            // When a stored login image exists, it is copied to LoginImage.png in the session work
            // directory and then deleted, so later steps work on the copy. logoPath points to that
            // copy.
            if(!string.IsNullOrWhiteSpace(Global.m_oSysSetting.LoginImage))
            {
                // Img 为当前存储的图片，先拷贝到工作目录，然后进行文件系统的相关操作保持逻辑统一
                const string logoName = "LoginImage";
                curLogoPath = st.loginInfo.workDir + Path.DirectorySeparatorChar + logoName + ".png";
                if(System.IO.File.Exists(Global.m_oSysSetting.LoginImage))
                {
                    if(System.IO.File.Exists(curLogoPath))
                        System.IO.File.Delete(curLogoPath);
                    System.IO.File.Copy(Global.m_oSysSetting.LoginImage, curLogoPath);
                    System.IO.File.Delete(Global.m_oSysSetting.LoginImage);
                }

                oldLogoPath = Util.MakeRelative(curLogoPath);
            }

            // Missing ads are treated as "[]", so ads is an empty list rather than null.
            string sAds = !string.IsNullOrEmpty(Global.m_oSysSetting.Ads) ? Global.m_oSysSetting.Ads : "[]";
            var ads =  Newtonsoft.Json.JsonConvert.DeserializeObject<List<Ad>>(sAds);

            return Api(new
                       {logoTile = Global.m_oSysSetting.LoginTitle,
                           logoWin = Global.m_oSysSetting.LoginWindowCaption,
                           newsUrl = Global.m_oSysSetting.LoginNewsUrl,
                           logoPath = curLogoPath,
                           logoSrc = !String.IsNullOrWhiteSpace(oldLogoPath) ? oldLogoPath + "?r=" + RandomHelper.RandCode(8) : "",
                           ads = ads
                       });
        }

        /// <summary>
        /// 修改登录选项
        /// </summary>
        /// <param name="file">Logo图片上传文件</param>
        public ApiResult SaveDisplay(HttpPostedFileBase file)
        {
            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            Global.m_oSysSetting = oRepo.GetOption();
            if(Global.m_oSysSetting == null)
                return Api(-1,oRepo.ErrNumber + ":" + oRepo.ErrDescription);

            Global.m_oSysSetting.LoginImage = "";
            Global.m_oSysSetting.LoginNewsUrl = "";
            string showTypes = Request["showTypes"];
            // showTypes is a comma list: "1" enables the image, "2" the news URL, "3" the ads.
            // "1,3" keeps image and ads and clears the news URL.
            string [] arrTypes = showTypes.Split(',');
            string curLogoPath = "";
            // The image is saved only when a file is uploaded and "1" is listed. Without a new
            // file, LoginImage is stored empty even if "1" is listed.
            if(file != null && arrTypes.Contains("1"))
            {
                if(Util.IsForbiddonUploadFile(file.FileName))
                    return Api(-1,"forbidden 403",null,403);

                const string logoName = "LoginImage";
                curLogoPath = st.loginInfo.workDir + Path.DirectorySeparatorChar + logoName + ".png";
                if(System.IO.File.Exists(curLogoPath))
                    System.IO.File.Delete(curLogoPath);
                file.SaveAs(curLogoPath);
            }
            Global.m_oSysSetting.LoginNewsUrl = "";
            if(arrTypes.Contains("2"))
            {
                // 启用新闻站点
                Global.m_oSysSetting.LoginNewsUrl = Request["LoginNewsUrl"]; // 保存新闻站点地址
            }
            Global.m_oSysSetting.LoginImage = curLogoPath;
            Global.m_oSysSetting.LoginTitle =Request["LoginTitle"];

            Global.m_oSysSetting.LoginWindowCaption =Request["LoginWindowCaption"];

            // HasLoginTitle follows whether the submitted title is non-blank.
            Global.m_oSysSetting.HasLoginTitle = !string.IsNullOrWhiteSpace(Global.m_oSysSetting.LoginTitle);
            Global.m_oSysSetting.Ads = "";
            if(arrTypes.Contains("3"))
            {
                // 此处取得的为视频广告配置数据
                Global.m_oSysSetting.Ads = Request["Ads"];
            }

            // The whole shared settings object is written back, including the fields cleared
            // above.
            oRepo.SetOption(Global.m_oSysSetting);
            return Api();
        }
        #endregion


        #region 任务错误提醒
        /// <summary>
        /// 获取任务错误提醒
        /// </summary>
        public ApiResult GetTaskErrRemind()
        {
            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            Global.m_oSysSetting = oRepo.GetOption();
            if(Global.m_oSysSetting == null)
                return Api(-1,oRepo.ErrNumber + ":" + oRepo.ErrDescription);

            XmlElement root = null;
            if(!String.IsNullOrEmpty(Global.m_oSysSetting.TaskErrRemind))
            {
                // TaskErrRemind is stored as XML with a taskTypes root and one item per task type.
                XmlDocument doc = new XmlDocument();doc.LoadXml(Global.m_oSysSetting.TaskErrRemind);
                root = (XmlElement) doc.SelectSingleNode("taskTypes");
            }

            List<EsWeb.Models.ESTaskErrRemind> list = new List<ESTaskErrRemind>();

            bool news, email, sms, sendToAdmin, sendToCreator, sendToOtherAdmin;

            // Every task type from WfDeadline through AutoFill is listed except AppSync, whether
            // or not the XML has an entry for it.
            for (int i = (int) CESEnum_AutoTaskType.WfDeadline; i <= (int) CESEnum_AutoTaskType.AutoFill; i++)
            {
                if (i == (int) CESEnum_AutoTaskType.AppSync)
                    continue;

                // A type without a stored item defaults to notifying the admin only, with every
                // channel off.
                news = email = sms = sendToCreator = sendToOtherAdmin = false;
                sendToAdmin = true;

                if  (root != null)
                {
                    XmlNode node = root.SelectSingleNode($@"item[@taskType='{i}']");

                    if (node != null)
                    {
                        // Each attribute counts as true only when it is 1; a missing attribute
                        // reads as 0.
                        news = Pubfunc.getNodeAttr(node, "news", 0) == 1;
                        email = Pubfunc.getNodeAttr(node, "email", 0) == 1;
                        sms = Pubfunc.getNodeAttr(node, "sms", 0) == 1;
                        sendToAdmin = Pubfunc.getNodeAttr(node, "sendToAdmin", 0) == 1;
                        sendToCreator = Pubfunc.getNodeAttr(node, "sendToCreator", 0) == 1;
                        sendToOtherAdmin = Pubfunc.getNodeAttr(node, "sendToOtherAdmin", 0) == 1;
                    }
                }

                list.Add(new ESTaskErrRemind()
                {
                    TaskTypeName = ESAutoTask.GetTaskTypeName((CESEnum_AutoTaskType)i),
                    TaskType = (CESEnum_AutoTaskType)i,
                    News = news,
                    Email = email,
                    Sms = sms,
                    SendToAdmin = sendToAdmin,
                    SendToCreator = sendToCreator,
                    SendToOtherAdmin = sendToOtherAdmin
                });

            }

             return Api(new
            {   list = list
            });

        }


        /// <summary>
        /// 保存任务错误提醒
        /// </summary>
        public ApiResult SaveTaskErrRemind()
        {
            List<EsWeb.Models.ESTaskErrRemind> list = ConvertHelper.ToJsonObj<List<EsWeb.Models.ESTaskErrRemind>>(Request["list"]);

            ESSysSettingRepo oRepo = new ESSysSettingRepo();
            oRepo.Connect(st);
            Global.m_oSysSetting = oRepo.GetOption();
            if(Global.m_oSysSetting == null)
                return Api(-1,oRepo.ErrNumber + ":" + oRepo.ErrDescription);

            // The whole list replaces the stored XML; types not posted lose their settings.
            Global.m_oSysSetting.TaskErrRemind = CreateTaskErrRemindXml(list);
            oRepo.SetOption(Global.m_oSysSetting);
            return Api();
        }

        //创建通知方式XML
        private string CreateTaskErrRemindXml(List<EsWeb.Models.ESTaskErrRemind> list)
        {
            XmlDocument doc = new XmlDocument();

            //根节点
            XmlElement root = doc.CreateElement("taskTypes");
            doc.AppendChild(root);

            //任务类型
            XmlElement e;

            // One item per list entry, with every flag written as "0" or "1", such as <item
            // taskType="n" news="1" email="0" ... />. An empty list gives "<taskTypes />".
            for (int i = 0; i < list.Count; i++)
            {
                e = doc.CreateElement("item");
                root.AppendChild(e);

                var itme = list[i];

                e.SetAttribute("taskType", ((int)itme.TaskType).ToString());
                e.SetAttribute("news", !itme.News ? "0" : "1");
                e.SetAttribute("email", !itme.Email ? "0" : "1");
                e.SetAttribute("sms", !itme.Sms ? "0" : "1");
                e.SetAttribute("sendToAdmin", !itme.SendToAdmin ? "0" : "1");
                e.SetAttribute("sendToCreator", !itme.SendToCreator ? "0" : "1");
                e.SetAttribute("sendToOtherAdmin", !itme.SendToOtherAdmin ? "0" : "1");
            }

            return root.OuterXml;
        }
        #endregion

        #region 系统审计
        /// <summary>
        /// 获取系统审计
        /// </summary>
        /// <param name="page">页码</param>
        /// <param name="size">显示条数（默认0）</param>
        /// <param name="sort">排序字段</param>
        /// <param name="order">排序方式(0=不排序，1=asc，2=desc)</param>
        /// <param name="type">查询类型(过滤条件 为空 或者全部搜索 为"")</param>
        /// <param name="start">开始日期</param>
        /// <param name="end">结束日期</param>
        /// <param name="kw">关键字</param>
        public ApiResult GetSysLog(int page = 1, int size=0, string sort="", int order = (int)CESEnum_OrdType.eOrderByNone,
                                string type = "", string start="", string end = "",string kw = "" )
        {
            // With no type, the filter spans from DateTime.MinValue to now.
            CESType_FilterSysLog oFilter = new CESType_FilterSysLog{
                StartDate               = DateTime.MinValue,
                EndDate                 = DateTime.Now,
                Desc                    = ""
            };

            switch(type)
                {
                // "today", "week" and "month" go back 0 days, 7 days or 1 month, each starting at
                // midnight and ending at today's date.
                case "today":
                    oFilter.StartDate       = DateTime.Now.Date;
                    oFilter.EndDate         = DateTime.Now.Date;
                    break;
                case "week":
                    oFilter.StartDate       = DateTime.Now.AddDays(-7).Date;
                    oFilter.EndDate         = DateTime.Now.Date;
                    break;
                case "month":
                    oFilter.StartDate       = DateTime.Now.AddMonths(-1).Date;
                    oFilter.EndDate         = DateTime.Now.Date;
                    break;
                case "find":
                    // "find" takes the submitted start, end and keyword.
                    oFilter.StartDate       = ConvertHelper.ToDateTime(start);
                    oFilter.EndDate         = ConvertHelper.ToDateTime(end);
                    oFilter.Desc            = kw;
                    break;
            }

            ESSysLogRepo oRepo = new ESSysLogRepo();
            oRepo.Connect(st);
            int totalRows = 0;

            string order_by = "OpTime desc";// default
            // A sort column is used only if it is made of word characters alone; a value with
            // spaces or punctuation keeps "OpTime desc". eOrderByNone also keeps the default.
            if(!String.IsNullOrEmpty(sort) && Regex.IsMatch(sort, @"^\w+\z"))
            {
                switch((CESEnum_OrdType)order)
                {
                    case CESEnum_OrdType.eOrderByNone:
                        break;
                    case CESEnum_OrdType.eOrderByAsc:
                        order_by = sort + " asc";
                        break;
                    case CESEnum_OrdType.eOrderByDesc:
                        order_by = sort + " desc";
                        break;
                }
            }

            CLDBCommon.IESRecordset oIdsResult = oRepo.GetAll(oFilter,ref totalRows, size, page, order_by);
            if(oIdsResult == null)
                EchoError(oRepo);
            DataTable dt = Util.ToDataTable(oIdsResult);

            return Api(Util.MakeDataPage(dt,page,size,totalRows));
        }

        /// <summary>
        /// 清空日志
        /// </summary>
        public ApiResult ClearSysLog()
        {
            ESSysLogRepo oRepo = new ESSysLogRepo();
            oRepo.Connect(st);
            if(!oRepo.ClearSysLog(false))
                EchoError(oRepo);

            return Api();
        }

        /// <summary>
        /// 导出日志
        /// </summary>
        public ActionResult SaveSysLog()
        {
            // An old export is deleted first, so the existence check after saving reflects only
            // this run.
            string saveFilePath = st.loginInfo.workDir + Path.DirectorySeparatorChar + "syslog.txt";
            if(System.IO.File.Exists(saveFilePath))
            {
                System.IO.File.Delete(saveFilePath);
            }
            ESSysLogRepo oRepo = new ESSysLogRepo();
            oRepo.Connect(st);
            if(!oRepo.SaveSysLog(saveFilePath))
                EchoError(oRepo);

            if(!System.IO.File.Exists(saveFilePath))
                return Api(-1, "save-syslog fail");

            // The export is sent back as a plain-text download named syslog.txt.
            return _File(saveFilePath, "text/plain", Path.GetFileName(saveFilePath));
        }
        #endregion

        #region 登录统计视图获取
        /// <summary>
        /// 获取登录统计
        /// </summary>
        /// <returns></returns>
        public ApiResult GetLoginStats()
        {
            int appId = ConvertHelper.ToInt32(Request["appId"]);
            DateTime month = ConvertHelper.ToDateTime(Request["date"]);

            ESLoginStatsRepo oRepo = new ESLoginStatsRepo();
            oRepo.Connect(st);
            ESLoginStatses res = oRepo.GetList(appId, month);

            ESLoginStatsRepo oDgnRepo = new ESLoginStatsRepo();
            oDgnRepo.Connect(st);
            // The login count for the app comes from GetLoginNumber and is returned next to the
            // monthly statistics.
            int countAllTodayDgn = oRepo.GetLoginNumber(appId);

            return Api(new{
                     logs = res,
                     countAllTodayDgn = countAllTodayDgn
            });
        }
        #endregion

        #region 登录日志
        /// <summary>
        /// 获取登录日志
        /// </summary>
        public ApiResult GetLoginLog()
        {
            int page = ConvertHelper.ToInt32(Request["pageId"]);
            int size = ConvertHelper.ToInt32(Request["pageSize"]);
            string dateType = Request["dateType"]; //日期类型
            string sort = Request["sort"]; //表头
            int order = ConvertHelper.ToInt32(Request["order"]);
            string search = Request["search"];
            DateTime startDate = ConvertHelper.ToDateTime((Request["startDate"]));
            DateTime endDate = ConvertHelper.ToDateTime((Request["endDate"]));
            string db = Request["db"];
            // Year 1 marks a date that was not supplied. With neither date given, the range comes
            // from dateType. The long-date string round trip drops the time of day and relies on
            // the current culture to parse it back.
            if(startDate.Year == 1 && endDate.Year == 1)
            {
                startDate = DateTime.Now;
                switch(dateType)
                {
                    case "today":
                        startDate = ConvertHelper.ToDateTime(startDate.ToString("D"));
                        endDate = startDate;
                        break;
                    case "yesterday":
                        startDate = ConvertHelper.ToDateTime(startDate.AddDays(-1).ToString("D"));
                        endDate = startDate;
                        break;
                    case "week":
                        // Weeks start on Monday: Sunday (0) is treated as 7. On a Wednesday (3),
                        // AddDays(-2) gives Monday and the end is Monday plus 6, the Sunday; on a
                        // Sunday, AddDays(-6) reaches the previous Monday.
                        int weekNum;
                        weekNum = ConvertHelper.ToInt32(((int)startDate.DayOfWeek).ToString("d"));
                        startDate = ConvertHelper.ToDateTime(startDate.AddDays(1 - (weekNum != 0 ? weekNum : 7)).ToString("D"));
                        endDate = ConvertHelper.ToDateTime(startDate.AddDays(6).ToString("D"));
                        break;
                    case "month":
                        // AddDays(1 - Day) moves to the first of the month: on the 17th that is
                        // AddDays(-16). The end is the day before the next month's first, such as
                        // the 30th in a 30-day month.
                        startDate = ConvertHelper.ToDateTime(startDate.AddDays(1 - startDate.Day).ToString("D"));
                        var nextMonthFirstDay = startDate.AddMonths(1);
                        endDate = ConvertHelper.ToDateTime(nextMonthFirstDay.AddDays(-1).ToString("D"));

                        break;
                    case "all":
                        // "all" starts at a fixed early date and ends now.
                        startDate = new DateTime(1900,1,1);
                        endDate = DateTime.Now;
                        break;
                    // An unknown dateType leaves start at now and end unset.
                    default:
                        break;
                }
            }
            else
            {
                // With one date given, a missing start becomes a fixed early date and a missing
                // end becomes now.
                if(startDate.Year == 1)
                    startDate = new DateTime(1900,1,1);
                if(endDate.Year == 1)
                    endDate = DateTime.Now;
            }

            int totalRows = 0;
            ESLoginLogRepo oRepo = new ESLoginLogRepo();
            // The log is read from the requested database, sorted by the given column and order.
            oRepo.Connect(st, db);
            CLDBCommon.IESRecordset oIdsResult = oRepo.GetAll(new CESType_FilterLoginLog
                                                 {startDate = startDate, endDate = endDate, likeStr = search, deptIds = "" },
                                                 ref totalRows, size, page, sort, (CESEnum_OrdType)order, false);
            if(oRepo.ErrNumber != 0)
                EchoError(oRepo);

            DataTable dt = Util.ToDataTable(oIdsResult);

            return Api(Util.MakeDataPage(dt,page,size,totalRows));
        }

        /// <summary>
        /// 清空
        /// </summary>
        public ApiResult ClearLoginLog(string db)
        {
            ESLoginLogRepo oRepo = new ESLoginLogRepo();
            // Clears the login log of the given database; a failure is reported through EchoError.
            oRepo.Connect(st, db);
            if(!oRepo.ClearLog())
                EchoError(oRepo);

            return Api();
        }

        /// <summary>
        /// 导出登录日志
        /// </summary>
        public ActionResult SaveLoginLog(string db)
        {
            string saveFilePath = st.loginInfo.workDir + Path.DirectorySeparatorChar + "loginLog.txt";
            if(System.IO.File.Exists(saveFilePath))
            {
                System.IO.File.Delete(saveFilePath);
            }
            ESLoginLogRepo oRepo = new ESLoginLogRepo();
            // The connection state used has its db replaced by the requested database, so the log
            // is exported from that app.
            CESTypeConnState newSt = st;
            // 更换数据库连接，传入自定义应用。
            newSt.db = db;
            oRepo.Connect(newSt);
            if(!oRepo.SaveLog(saveFilePath))
                EchoError(oRepo);

            // A missing file after SaveLog counts as failure even if SaveLog returned true.
            if(!System.IO.File.Exists(saveFilePath))
                return Api(-1, "save-loginLog fail");

            return _File(saveFilePath, "text/plain", Path.GetFileName(saveFilePath));
        }
        #endregion

        #region 表单实时刷新（websock）

        public ApiResult GetWsSetting()
        {
            // Settings are read from ws.config in the site root.
            EsWeb.Models.WebSocketSetting oSetting = EsWeb.Models.WebSocketSetting.FromXmlFile(Util.MapPath("~/ws.config"));

            return Api(new
            {
                ssl = oSetting.Ssl,
                name = oSetting.Name,
                password = !string.IsNullOrEmpty(oSetting.Pw) ? "******" : ""
            });
        }

        public ApiResult SaveWsSetting(HttpPostedFileBase file, string name, string pw, bool ssl = false)
        {
            EsWeb.Models.WebSocketSetting oSetting = EsWeb.Models.WebSocketSetting.FromXmlFile(Util.MapPath("~/ws.config"));

            // A save happens only when a certificate is uploaded, the name or SSL flag changes, or
            // the password is neither the mask nor equal to the stored one.
            bool save = file != null || oSetting.Name != name || !(pw == "******" || oSetting.Pw == pw) || oSetting.Ssl != ssl;
            if(save)
            {
                if(file != null)
                {
                    // The uploaded certificate is copied into memory and stored as bytes in the
                    // config.
                    MemoryStream ms =new  MemoryStream();
                    file.CopyTo(ms);
                    oSetting.Cert = ms.ToArray();
                    ms.Close();
                    save = true;
                }

                oSetting.Name = name;

                // The mask keeps the stored password; other values replace it. If nothing is
                // stored, even "******" is saved as the password.
                if(pw != "******" || string.IsNullOrEmpty(oSetting.Pw))
                    oSetting.Pw = pw;

                oSetting.Ssl = ssl;

                oSetting.ToXmlFile(Util.MapPath("~/ws.config"));
            }

            return Api();
        }
        #endregion
        #region AI-MODEL
        /// <summary>
        /// 获取AiModel配置
        /// </summary>
        public ApiResult GetAiModel()
        {
            ESAiModelParamRepo esAiModelParamRepo = new ESAiModelParamRepo();
            esAiModelParamRepo.Connect(st);
            // Model entries are read with false as the argument; a null list is reported through
            // EchoError.
            ESAiModelParams esAiModelParams = esAiModelParamRepo.GetList(false);
            if(esAiModelParams == null)
                EchoError(esAiModelParamRepo);
            return Api(new
            {
                list = esAiModelParams.Select(p => new
                {
                    p.is_default,
                    p.api_id,
                    p.api_key,
                    p.base_url,
                    p.builtin_id,
                    p.model_name,
                    p.name,
                    p.id,
                }),
            });
        }

        /// <summary>
        /// 删除AiModel配置
        /// </summary>
        public ApiResult DelAiModel(List<string> ids)
        {
            ESAiModelParamRepo esAiModelParamRepo = new ESAiModelParamRepo();
            esAiModelParamRepo.Connect(st);
            // Entries are deleted one by one, and each failure is reported through EchoError.
            foreach(string id in ids)
            {
                if(!esAiModelParamRepo.Delete(id))
                    EchoError(esAiModelParamRepo);
            }
            return Api();
        }
        #endregion
        #region AI-COZE
        /// <summary>
        /// 获取AiCoze配置
        /// </summary>
        public ApiResult GetAiCoze()
        {
            ESAiCozeParamRepo esAiCozeParamRepo = new ESAiCozeParamRepo();
            esAiCozeParamRepo.Connect(st);
            // A null list is reported through EchoError; bot id, pat and name are returned for
            // each entry.
            ESAiCozeParams esAiCozeParams = esAiCozeParamRepo.GetList();
            if(esAiCozeParams == null)
                EchoError(esAiCozeParamRepo);
            return Api(new
            {
                list = esAiCozeParams.Select(p => new
                {
                    p.bot_id,
                    p.pat,
                    p.name,
                }),
            });
        }
        #endregion
        #region WEB前端
        private string ReadKestrelPort(string path)
        {
            // A missing file gives an empty port.
            if(!System.IO.File.Exists(path))
                return "";

            var content = "";
            TextReader tr = new StreamReader(path, Encoding.UTF8);
            content = tr.ReadToEnd();
            tr.Close();

            try {
                var json = JsonConvert.DeserializeObject<JToken>(content);
                var valueNode = (JValue)json.SelectToken("$.Kestrel.Endpoints.Http.Url");
                var matchPortString = Regex.Match(valueNode.Value.ToString(), @":(?<val>\d+)");
                if(matchPortString.Success) {
                    return matchPortString.Result("${val}");
                }
                return "";
            } catch {
                return "";
            }
        }

        private void WriteKestrelPort(string path, string port)
        {
            // A missing file is left alone and no error is returned.
            if(!System.IO.File.Exists(path))
                return;

            var content = "";
            TextReader tr = new StreamReader(path, Encoding.UTF8);
            content = tr.ReadToEnd();
            tr.Close();

            var json = JsonConvert.DeserializeObject<JToken>(content);
            var node = json;
            node = json;
            // Unlike ReadKestrelPort, this has no catch, so bad JSON or a missing Url node throws.
            var valueNode = (JValue)node.SelectToken("$.Kestrel.Endpoints.Http.Url");
            var matchPortString = Regex.Match(valueNode.Value.ToString(), @":(?<val>\d+)");
            if(matchPortString.Success) {
                valueNode.Value = Regex.Replace(valueNode.Value.ToString(), @":(?<val>\d+)", ":" + port);
            }
            // The whole document is written back as indented JSON, even when no port was found to
            // replace.
            content = node.ToString();

            TextWriter rw = new StreamWriter(path, false, Encoding.UTF8);
            rw.Write(content);
            rw.Close();
        }
        #endregion
        #region ESWeb
        /// <summary>
        /// 获取esw配置
        /// </summary>
        public ApiResult GetESWebSetting()
        {
            var esInstallPath = Path.GetDirectoryName(Util.GetServerIniPath());
            // The ESWeb settings file is appsettings.json in the ESWeb folder beside the server
            // ini file.
            var appsettings = Path.Combine(esInstallPath, "ESWeb", "appsettings.json");
            return Api(new
            {
                port = ReadKestrelPort(appsettings)
            });
        }


        /// <summary>
        /// 保存esweb配置
        /// </summary>
        public ApiResult SaveESWebSetting(int port)
        {
            var esInstallPath = Path.GetDirectoryName(Util.GetServerIniPath());
            var appsettings = Path.Combine(esInstallPath, "ESWeb", "appsettings.json");
            // The port is written into the Kestrel HTTP URL of that file.
            WriteKestrelPort(appsettings, port.ToString());
            return Api();
        }
        #endregion
        #region ESBI

        /// <summary>
        /// 获取esbi配置
        /// </summary>
        public ApiResult GetESBISetting()
        {
            var esInstallPath = Path.GetDirectoryName(Util.GetServerIniPath());
            // The ESBI settings file is appsettings.json in the ESBI folder beside the server ini
            // file.
            var appsettings = Path.Combine(esInstallPath, "ESBI", "appsettings.json");
            return Api(new
            {
                port = ReadKestrelPort(appsettings)
            });
        }


        /// <summary>
        /// 保存esbi配置
        /// </summary>
        public ApiResult SaveESBISetting(int port)
        {
            var esInstallPath = Path.GetDirectoryName(Util.GetServerIniPath());
            var appsettings = Path.Combine(esInstallPath, "ESBI", "appsettings.json");
            // The same Kestrel URL rewrite is applied to the ESBI file.
            WriteKestrelPort(appsettings, port.ToString());
            return Api();
        }
        #endregion
    }
}
