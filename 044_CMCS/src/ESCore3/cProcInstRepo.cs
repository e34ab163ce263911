/*
 * A repository of business objects, built on BOSet1, that must be enlisted in a database
 * transaction before use. The two-argument JoinTrans enlists the base, passes this repository to
 * the work-item and case repositories so they join through it, and keeps the local SQLite
 * database. It then connects the WeChat, DingTalk and Feishu app repositories against the
 * "ESSystem" database.
 */
using System;
using System.Data.SQLite;
using System.Collections.Generic;
using CLDBCommon;
using REGCI;
using ClTableAttrMap;
using ESBasic.Owner;
using ESBasic;
using ESBasic.Loggers;
using ESBasic.Helpers;
using ESBasic.ObjectManagement.Trans;
using ESBasic.Cache;
using ESBasic.ObjectManagement.Managers;
using ESBasic.Collections;

namespace ESCore3
{    
    /// <summary>
    /// BO的集合
    /// </summary>
    public partial class cProcInstRepo: BOSet1
    {
        private ESStdAutoIdRepo autoIdRepo;
        private ESCasePic casePic;
        LocalDB localDb;
        /// <summary>
        /// 参加数据库事务
        /// </summary>
        public void JoinTrans(BaseDBOperator x, LocalDB sqliteDB)
        {
            // The base is enlisted first, and then this repository is handed to the work-item and
            // case repositories.
            base.JoinTrans(x);
            this.workItemRepo.JoinTrans(this);
            this.repCaseRepo.JoinTrans(this);  
            this.localDb = sqliteDB;
            // All three app repositories connect with the db name set to "ESSystem" and empty
            // remaining arguments.
            CESTypeConnState state = this.st;
            state.db = "ESSystem";
            this.wxAppRepo.Connect(state, "", "");
            this.dingAppRepo.Connect(state, "", "");
            this.fsAppRepo.Connect(state, "", "");
        }
        /// <summary>
        /// 参加数据库事务
        /// </summary>
        public new void JoinTrans(BaseDBOperator x)
        {            
            // This hides the base overload and always throws, so every caller must also supply the
            // local SQLite database.
            throw new Exception("please call JoinTrans(BaseDBOperator x, LocalDB sqliteDB)");
        }
        private cWorkItemRepo workItemRepo = new cWorkItemRepo();
        private cRepCaseRepo repCaseRepo = new cRepCaseRepo();
        private Dictionary<string, ESRtTables> rtTables = new Dictionary<string, ESRtTables>();
        private ESStdAutoIds autoIds = new ESStdAutoIds();
        private WxAppRepository wxAppRepo = new WxAppRepository();
        private DingAppRepository dingAppRepo = new DingAppRepository();
        private FsAppRepository fsAppRepo = new FsAppRepository();
        private Dictionary<int, bool> flagsById = new Dictionary<int, bool>();
        private fq fqHelper = new fq();
        internal List<cWorkItem> workItems = new List<cWorkItem>();
        public cProcInstRepo()
        {
            base.Init_();
        }
    }
}
