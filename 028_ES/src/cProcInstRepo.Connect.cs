/*
 * Sets up how the process instance repository joins a database transaction, and holds its private
 * state. JoinTrans(x, sqliteDB) joins the base transaction and passes this instance to the work
 * item and case repositories. It keeps the local database and connects the WeChat, DingTalk and Fs
 * app repositories with the connection state, its db set to "ESSystem". The one-argument overload
 * throws, so callers must supply a LocalDB.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using ESBasic;
using ESBasic.ObjectManagement;



    /// <summary>
    /// 流程实例的仓储类，所有的服务端的流程实例必须由这个类维护。
    /// </summary>
    public partial class cProcInstRepo : BOSet1
    {
        public cProcInstRepo()
        {
            Init_();
        }

        /// <summary>
        /// 加入事务
        /// </summary>
        /// <param name="x"></param>
        public void JoinTrans(BaseDBOperator x, LocalDB sqliteDB)
        {
            // The base join runs before the child repositories join, because they are handed this
            // instance rather than x.
            base.JoinTrans(x);
            this.wiRepo.JoinTrans(this);
            this.caseRepo.JoinTrans(this);
            this.localDB = sqliteDB;
            // The app repositories connect with the database name "ESSystem" and empty second and
            // third arguments.
            CESTypeConnState state = base.st;
            state.db = "ESSystem";
            //微信账户仓储
            this.wxAppRepo.Connect(state, "", "");
            this.dingAppRepo.Connect(state, "", "");
            this.fsAppRepo.Connect(state, "", "");
        }

        /// <summary>
        /// The new modifier hides the base overload only when called through a cProcInstRepo
        /// reference; through a BOSet1 reference the base method still runs.
        /// </summary>
        public new void JoinTrans(BaseDBOperator x)
        {
            throw new Exception("please call JoinTrans(BaseDBOperator x, LocalDB sqliteDB)");
        }

        private cWorkItemRepo wiRepo = new cWorkItemRepo();
        private cRepCaseRepo caseRepo = new cRepCaseRepo();
        private Dictionary<string, ESRtTables> rtTablesCache = new Dictionary<string, ESRtTables>();
        private ESStdAutoIds stdAutoIds = new ESStdAutoIds();
        private ESStdAutoIdRepo stdAutoIdRepo;
        //微信小程序参数存储仓储
        private WxAppRepository wxAppRepo = new WxAppRepository();
        private ESCasePic casePicRepo;
        private DingAppRepository dingAppRepo = new DingAppRepository();
        private FsAppRepository fsAppRepo = new FsAppRepository();
        private LocalDB localDB;
        private Dictionary<int, bool> mobileAppCache = new Dictionary<int, bool>();
        /// <summary>
        /// The constructor starts inactive, with zero counts and sizes and no buffer list; syncRoot
        /// is a separate lock object for each instance.
        /// </summary>
        class BufferState
        {
            public BufferState()
            {
                this.active = false;
                this.count = 0;
                this.buffers = null;
                this.size = 0;
            }
            public bool active;
            public int count;
            public List<byte[]> buffers;
            public int size;
            public object syncRoot = new object();
        }
        private BufferState bufferState = new BufferState();
        private NoticeBuffer noticeBuffer = new NoticeBuffer();
        /// <summary>
        /// 缓存
        /// </summary>
        internal List<cWorkItem> wiCache = new List<cWorkItem>();
    }

