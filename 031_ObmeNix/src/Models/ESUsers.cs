/*
 * Provides web view models for system users, import linking, workflow progress and form layout.
 * ESUsers wraps an ESUserRepo and loads users into itself, keyed by login. It also matches WeChat
 * or DingTalk import members to system users by mobile number, writing the app user id back
 * through the repository. ESWfSchedule reads work item rows for an item id and merges consecutive
 * rows of the same item into WfNode entries. FormLayoutInfo loads a function point, its form
 * layout, scenarios and workflow tasks in one Init call. AssUser, ChgPwd and WfNode only hold
 * values.
 */
using System;
using System.Collections.Generic;
using System.Web;
using CLDBCommon;

namespace ObmeNix.Models
{
    /// <summary>
    /// Web视图层，系统用户列表，继承自Dictionary，以便于输出JSON格式
    /// </summary>
    public class ESUsers : Dictionary<string, ESUser>
    {
        /// <summary>
        /// ESUser 对象的仓储
        /// </summary>
        private ESUserRepo m_oRepository;

        /// <summary>
        /// 错误信息
        /// </summary>
        public CESError err
        {
            get
            {
                // There is no error state of its own: each read returns whatever the repository's
                // last call left in ErrInfo.
                return m_oRepository.ErrInfo;
            }
        }

        /// <summary>
        /// 默认构造函数
        /// </summary>
        public ESUsers()
        {
            // Connect is not called here, unlike the constructor that takes a connection state.
            m_oRepository = new ESUserRepo();
        }

        /// <summary>
        /// 带数据库连接状态的构造函数
        /// </summary>
        /// <param name="st">已连接的数据库状态</param>
        public ESUsers(CESTypeConnState st)
        {
            m_oRepository = new ESUserRepo();
            // Binds the repository to the caller's connection state, so the later GetList, GetOne
            // and Save calls run on it.
            m_oRepository.Connect(st);
        }

        /// <summary>
        /// 获取部门下属全部员工，以员工登录名做KEY
        /// </summary>
        /// <param name="deptId">部门Id</param>
        public void GetAll(int deptId = 0)
        {
            // Clearing first makes each call replace the contents. Without it, a second call would
            // make Add throw on logins already present.
            Clear();
            // global:: names a type called ESUsers in the global namespace, not this class. It is
            // the list type that GetList returns.
            global::ESUsers list = null;

            // A deptId of 0 uses the two-argument overload. Any other value passes -1 as the third
            // argument and the department id, as a string, as the fourth.
            if (deptId == 0) list = m_oRepository.GetList("", 0);
            else list = m_oRepository.GetList("", 0, -1, deptId.ToString());

            for (int i = 0; i < list.Count; i++)
            {
                // Dictionary.Add throws ArgumentException on a duplicate key. Two users with the
                // same Login therefore stop the load instead of the later one overwriting the
                // first.
                Add(list[i].Login, list[i]);
            }

            return;
        }

        /// <summary>
        /// 获取关联的用户列表
        /// </summary>
        /// <param name="oImpUser">导入的成员</param>
        /// <param name="fromDingOrWx">0-微信；1-钉钉</param>
        public List<AssUser> GetAssUsers(ImportUser oImpUser, int fromDingOrWx)
        {
            // The result holds one entry for each selected member whose mobile is not "". A
            // fromDingOrWx other than 0 or 1, or 1 while LoginInfo.feature is below 4, skips both
            // loops and returns an empty list.
            List<AssUser> userList = new List<AssUser>();
            AssUser assUser;
            ESUser oUser;
            
            // 从微信导入的成员
            if (fromDingOrWx == 0)
            {
                foreach (WxUser u in oImpUser.SelectedWXUsers.Values)
                {
                    // The entry is built before the mobile check. On continue it is dropped, so a
                    // member without a mobile does not appear in the result at all, not even with
                    // a message.
                    assUser = new AssUser();
                    assUser.WxUserId = u.userid;
                    assUser.AppUserName = u.name;
                    assUser.Phone = u.mobile;

                    if (u.mobile == "")
                    {
                        continue; // 没有手机号，不能关联系统用户
                    }

                    // The match test below uses Login != "", so the code relies on GetOne
                    // returning an object whose Login is "" when no user has this mobile.
                    oUser = m_oRepository.GetOne(u.mobile, CESEnum_UserFilterType.Mobile);

                    if (oUser.Login != "")
                    {
                        assUser.ESUserName = oUser.Name;
                        assUser.Email = oUser.Email;
                        assUser.ESUserId = oUser.Id;
                        // Storing the WeChat id on the system user and saving it is what links the
                        // two accounts. The entry counts as matched whatever Save does; any error
                        // stays in the repository and shows through err.
                        oUser.WxUserId = u.userid; // 更新微信Id
                        m_oRepository.Save(ref oUser, false, false, false);
                    }
                    else
                    {
                        // For a user with no match, only AssResult is added. ESUserName and Email
                        // stay null and ESUserId stays 0.
                        assUser.AssResult = Resource.ResourceControl.LoadResString(ESCore3.ESConstDic.NoMatchField, "手机号");
                    }

                    userList.Add(assUser);
                }
            }
            else if (fromDingOrWx == 1 && LoginInfo.feature >= 4)
            {
                // Mirrors the WeChat loop over the selected DingTalk members, but this branch runs
                // only when LoginInfo.feature is 4 or more.
                foreach (DingUser u in oImpUser.SelectedDingUsers.Values)
                {
                    assUser = new AssUser();
                    assUser.DingUserId = u.userid;
                    assUser.AppUserName = u.name;
                    assUser.Phone = u.mobile;

                    if (u.mobile == "")
                    {
                        continue; // 没有手机号，不能关联系统用户
                    }

                    oUser = m_oRepository.GetOne(u.mobile, CESEnum_UserFilterType.Mobile);

                    if (oUser.Login != "")
                    {
                        assUser.ESUserName = oUser.Name;
                        assUser.Email = oUser.Email;
                        assUser.ESUserId = oUser.Id;
                        // Only DingUserId is changed here; the user's stored WxUserId is left as
                        // it was.
                        oUser.DingUserId = u.userid; // 更新钉钉Id
                        m_oRepository.Save(ref oUser, false, false, false);
                    }
                    else
                    {
                        assUser.AssResult = Resource.ResourceControl.LoadResString(ESCore3.ESConstDic.NoMatchField, "手机号");
                    }

                    userList.Add(assUser);
                }
            }

            return userList;
        }
    }


    /// <summary>
    /// Web视图层，导入成员时，用于保存中间数据
    /// </summary>
    public class AssUser
    {
        /// <summary>
        /// GetAssUsers fills every AssUser it returns with the app id, AppUserName and Phone.
        /// ESUserName, Email and ESUserId are set only on a match, and AssResult only when nothing
        /// matched.
        /// </summary>
        private string m_WxUserId;

        /// <summary>
        /// 微信UserId
        /// </summary>
        public string WxUserId
        {
            get { return m_WxUserId; }
            set { m_WxUserId = value; }
        }

        private string m_DingUserId;

        /// <summary>
        /// 钉钉UserId
        /// </summary>
        public string DingUserId
        {
            get { return m_DingUserId; }
            set { m_DingUserId = value; }
        }

        private string m_ESUserName;

        /// <summary>
        /// 系统用户名
        /// </summary>
        public string ESUserName
        {
            get { return m_ESUserName; }
            set { m_ESUserName = value; }
        }
        private string m_AppUserName;

        /// <summary>
        /// 微信/钉钉 APP用户名
        /// </summary>
        public string AppUserName
        {
            get { return m_AppUserName; }
            set { m_AppUserName = value; }
        }
        private string m_Email;

        /// <summary>
        /// 邮箱
        /// </summary>
        public string Email
        {
            get { return m_Email; }
            set { m_Email = value; }
        }
        private string m_Phone;

        /// <summary>
        /// 手机
        /// </summary>
        public string Phone
        {
            get { return m_Phone; }
            set { m_Phone = value; }
        }
        private string m_AssResult;

        /// <summary>
        /// 关联结果
        /// </summary>
        public string AssResult
        {
            get { return m_AssResult; }
            set { m_AssResult = value; }
        }

        /// <summary>
        /// An int, so it reads 0 for an unmatched member rather than null.
        /// </summary>
        private int m_ESUserId;

        /// <summary>
        /// 系统用户ID
        /// </summary>
        public int ESUserId
        {
            get { return m_ESUserId; }
            set { m_ESUserId = value; }
        }
    }

    /// <summary>
    /// Web视图层，修改密码数据包
    /// </summary>
    public class ChgPwd
    {
        /// <summary>
        /// 原密码
        /// </summary>
        private string m_OldPd;

        /// <summary>
        /// 原密码
        /// </summary>
        public string OldPd
        {
            // Values are only stored. Nothing in this class compares NewPd with ConfirmPd or
            // checks OldPd.
            get { return m_OldPd; }
            set { m_OldPd = value; }
        }
        /// <summary>
        /// 新密码
        /// </summary>
        private string m_NewPd;

        /// <summary>
        /// 新密码
        /// </summary>
        public string NewPd
        {
            get { return m_NewPd; }
            set { m_NewPd = value; }
        }
        /// <summary>
        /// 确认
        /// </summary>
        private string m_ConfirmPd;

        /// <summary>
        /// 确认
        /// </summary>
        public string ConfirmPd
        {
            get { return m_ConfirmPd; }
            set { m_ConfirmPd = value; }
        }
    }

    public class WfNode
    {
        private string m_PrevWi = "";
        public string PrevWi
        {
            get { return m_PrevWi; }
            set { m_PrevWi = value; }
        }
        private string m_ToDoUser = "";
        public string ToDoUser
        {
            get { return m_ToDoUser; }
            set { m_ToDoUser = value; }
        }
        private string m_TaskName = "";
        public string TaskName
        {
            get { return m_TaskName; }
            set { m_TaskName = value; }
        }
        private string m_WiDesc = "";
        public string WiDesc
        {
            get { return m_WiDesc; }
            set { m_WiDesc = value; }
        }
        private string m_ComDate;
        public string ComDate
        {
            get { return m_ComDate; }
            set { m_ComDate = value; }
        }
        private string m_ComByName;
        public string ComByName
        {
            get { return m_ComByName; }
            set { m_ComByName = value; }
        }
        private int m_State;
        public int State
        {
            get { return m_State; }
            set { m_State = value; }
        }
        private string m_WiId;

        public string WiId
        {
            get { return m_WiId; }
            set { m_WiId = value; }
        }
        private int m_ComBy;

        public int ComBy
        {
            get { return m_ComBy; }
            set { m_ComBy = value; }
        }
        private string m_StateDesc;

        public string StateDesc
        {
            get { return m_StateDesc; }
            set { m_StateDesc = value; }
        }
        private int m_WiType;

        public int WiType
        {
            get { return m_WiType; }
            set { m_WiType = value; }
        }
        private string m_RcId;

        public string RcId
        {
            get { return m_RcId; }
            set { m_RcId = value; }
        }
    }

    /// <summary>
    /// ESWf日程
    /// </summary>
    public class ESWfSchedule
    {
        /// <summary>
        /// The work item repository supplies the rows and the process id. The self ACL repository
        /// decides whether the current user sees only rows that concern them.
        /// </summary>
        private WxWorkItemsRepository m_WxWorkItemsRepository;
        private WxWfSelfAclUserRepository m_WxWfSelfAclUserRepository;

        /// <summary>
        /// 用户Id
        /// </summary>
        private int m_iUserId;

        /// <summary>
        /// 默认构造函数
        /// </summary>
        public ESWfSchedule()
        {
            m_WxWorkItemsRepository = new WxWorkItemsRepository();
            m_WxWfSelfAclUserRepository = new WxWfSelfAclUserRepository();
        }

        /// <summary>
        /// 带数据库连接状态的构造函数
        /// </summary>
        /// <param name="st">已连接的数据库状态</param>
        public ESWfSchedule(CESTypeConnState st)
        {
            m_WxWorkItemsRepository = new WxWorkItemsRepository();
            m_WxWfSelfAclUserRepository = new WxWfSelfAclUserRepository();

            m_WxWorkItemsRepository = new WxWorkItemsRepository(st);
            m_WxWfSelfAclUserRepository = new WxWfSelfAclUserRepository(st);

            // The user id drives the self-only filter in GetList. The default constructor leaves
            // it at 0.
            m_iUserId = st.loginInfo.userId;
        }
        /// <summary>
        /// Rows are merged only while they arrive consecutively with the same WiId, so the grouping
        /// depends on the order the repository returns them. The result has one WfNode per run of
        /// rows.
        /// </summary>
        public List<WfNode> GetList(string wiId)
        {
            List<WfNode> wfNodeList = new List<WfNode>();
            List<WorkItem> workItemList = m_WxWorkItemsRepository.GetList(wiId);
            int i = 0;
            string WiId = "";
            string prevWi = "";
            // The process id is looked up from the item id so that IsShowSelf can be asked per
            // process and per user.
            string piId = m_WxWorkItemsRepository.GetPiId(wiId);
            bool bShowSelf = m_WxWfSelfAclUserRepository.IsShowSelf(piId, m_iUserId);

            foreach (WorkItem workItemTemp in workItemList)
            {
                // With bShowSelf set, rows neither completed by nor assigned to the current user
                // are skipped. A skipped row does not change WiId, so rows around it can still
                // merge.
                if (bShowSelf == true && workItemTemp.ComBy != m_iUserId && workItemTemp.UserId != m_iUserId) continue;
                // WiId holds the previous kept row's id, so a new node starts when the id changes.
                // It also starts when the previous id was "": this always covers the first row,
                // and it means rows with an empty id are never merged.
                if (WiId.CompareTo(workItemTemp.WiId) != 0 || WiId.CompareTo("") == 0)
                {
                    WfNode wfNode = new WfNode();
                    WiId = workItemTemp.WiId;
                    // prevWi keeps the PrevWi of the group's first row. Later rows are compared
                    // only against it.
                    prevWi = workItemTemp.PrevWi;
                    wfNode.WiId = workItemTemp.WiId;
                    wfNode.TaskName = workItemTemp.TaskName;
                    wfNode.ToDoUser = workItemTemp.toDoUser;
                    wfNode.PrevWi = workItemTemp.PrevWi;
                    wfNode.WiDesc = workItemTemp.WiDesc;
                    // A completion date is kept only for State 2 with a non-empty date; any other
                    // state shows "".
                    if (workItemTemp.State == 2 && workItemTemp.ComDate.CompareTo("") != 0)
                    {
                        wfNode.ComDate = workItemTemp.ComDate;
                    }
                    else
                    {
                        wfNode.ComDate = "";
                    }
                    wfNode.ComByName = workItemTemp.ComByName;
                    wfNode.ComBy = workItemTemp.ComBy;
                    wfNode.WiType = workItemTemp.WiType;
                    wfNode.RcId = workItemTemp.RcId;
                    wfNode.State = workItemTemp.State;
                    // An exact match on one of the three state constants is replaced by its
                    // localized resource string. These case labels compile only because the
                    // constants are const strings.
                    switch (workItemTemp.StateDesc)
                    {
                        case WxConstDic.wi_state0:
                            wfNode.StateDesc = workItemTemp.StateDesc.Replace(WxConstDic.wi_state0, Resource.ResourceControl.LoadResString(WxConstDic.wi_state0_mobile, "等待"));
                            break;
                        case WxConstDic.wi_state1:
                            wfNode.StateDesc = workItemTemp.StateDesc.Replace(WxConstDic.wi_state1, Resource.ResourceControl.LoadResString(WxConstDic.wi_state1_mobile, "进行"));
                            break;
                        case WxConstDic.wi_state2:
                            wfNode.StateDesc = workItemTemp.StateDesc.Replace(WxConstDic.wi_state2, Resource.ResourceControl.LoadResString(WxConstDic.wi_state2_mobile, "办结"));
                            break;
                        // Otherwise the first state constant found inside the text is replaced by
                        // its resource string, checked in the order 0, 1, 2. Text containing none
                        // of them is copied unchanged.
                        default:
                            if (workItemTemp.StateDesc.IndexOf(WxConstDic.wi_state0mobile) >= 0)
                            {
                                wfNode.StateDesc = workItemTemp.StateDesc.Replace(WxConstDic.wi_state0mobile, Resource.ResourceControl.LoadResString(WxConstDic.wi_state0mobile, "等待"));
                            }
                            else if (workItemTemp.StateDesc.IndexOf(WxConstDic.wi_state1mobile) >= 0)
                            {
                                wfNode.StateDesc = workItemTemp.StateDesc.Replace(WxConstDic.wi_state1mobile, Resource.ResourceControl.LoadResString(WxConstDic.wi_state1mobile, "进行"));
                            }
                            else if (workItemTemp.StateDesc.IndexOf(WxConstDic.wi_state2mobile) >= 0)
                            {
                                wfNode.StateDesc = workItemTemp.StateDesc.Replace(WxConstDic.wi_state2mobile, Resource.ResourceControl.LoadResString(WxConstDic.wi_state2mobile, "办结"));
                            }
                            else
                            {
                                wfNode.StateDesc = workItemTemp.StateDesc;
                            }
                            break;
                    }
                    wfNodeList.Add(wfNode);
                    // i always equals wfNodeList.Count, so i - 1 in the else branch is the node of
                    // the current group.
                    i = i + 1;
                }
                else
                {
                    if (workItemTemp.toDoUser.CompareTo("") != 0)
                    {
                        wfNodeList[i - 1].ToDoUser = wfNodeList[i - 1].ToDoUser + "," + workItemTemp.toDoUser;
                    }
                    // Example: rows of item A with PrevWi P1, P2, P2 give "P1 P2 P2". Each row is
                    // compared with P1 only, not with the previous row.
                    if (workItemTemp.PrevWi.CompareTo(prevWi) != 0)
                    {
                        wfNodeList[i - 1].PrevWi = wfNodeList[i - 1].PrevWi + " " + workItemTemp.PrevWi;
                    }
                }
            }
            return wfNodeList;
        }
    }

    /// <summary>
    /// 表单(布局) 信息
    /// </summary>
    public class FormLayoutInfo: ESBaseObj
    {
        /// <summary>
        /// Plain auto-property override required by ESBaseObj; nothing in this class reads it.
        /// </summary>
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// 功能点信息 对象的仓储
        /// </summary>
        private MbFuncInfoRepository m_oMbFuncInfoRep;

        /// <summary>
        /// 列表信息 对象的仓储
        /// </summary>
        private MbListRepository m_oMbListRep;

        /// <summary>
        /// 场景信息 对象的仓储
        /// </summary>
        private MbScenarioRepository m_oMbScenarioRep;

        /// <summary>
        /// 工作流任务信息 对象的仓储
        /// </summary>
        private WfTaskRepository m_oWfTaskRep;

        /// <summary>
        /// 功能点Id
        /// </summary>
        private int m_iFuncId;

        /// <summary>
        /// 功能点
        /// </summary>
        private MbFuncInfo m_oMbFuncInfo;

        /// <summary>
        /// 表单
        /// </summary>
        private MbList m_oMbFormList;

        /// <summary>
        /// 场景
        /// </summary>
        private List<MbScenario> m_oScenarioList;

        /// <summary>
        /// 工作流任务
        /// </summary>
        private List<WfTask> m_oWfTaskList;

        /// <summary>
        /// 默认构造函数
        /// </summary>
        public FormLayoutInfo()
        {
            // The repositories stay null here, so Init needs an object made by the constructor
            // that takes a connection state.
            m_oMbFuncInfo = new MbFuncInfo();
            m_oScenarioList = new List<MbScenario>();
            m_oWfTaskList = new List<WfTask>();
        }

        /// <summary>
        /// 带数据库连接状态的构造函数
        /// </summary>
        /// <param name="st">已连接的数据库状态</param>
        /// <param name="funcId">功能点Id</param>
        public FormLayoutInfo(CESTypeConnState st, int funcId)
        {
            m_oMbFuncInfo = new MbFuncInfo();
            m_oScenarioList = new List<MbScenario>();
            m_oWfTaskList = new List<WfTask>();

            // The function id is stored for Init; nothing is read until Init runs.
            m_iFuncId = funcId;

            m_oMbFuncInfoRep = new MbFuncInfoRepository(st);
            m_oMbListRep = new MbListRepository(st);
            m_oMbScenarioRep = new MbScenarioRepository(st);
            m_oWfTaskRep = new WfTaskRepository(st);
        }

        /// <summary>
        /// 功能点
        /// </summary>
        public MbFuncInfo MbFuncInfo
        {
            get
            {
                return m_oMbFuncInfo;
            }
        }

        /// <summary>
        /// 表单布局
        /// </summary>
        public MbList MbFormList
        {
            get { return m_oMbFormList; }
        }

        /// <summary>
        /// 场景
        /// </summary>
        public List<MbScenario> ScenarioList
        {
            get
            {
                return m_oScenarioList;
            }
        }

        /// <summary>
        /// 工作流任务
        /// </summary>
        public List<WfTask> WfTaskList
        {
            get
            {
                return m_oWfTaskList;
            }
        }

        /// <summary>
        /// 初始化表单布局信息
        /// </summary>
        public bool Init()
        {
            // 获取功能点信息
            m_oMbFuncInfo = m_oMbFuncInfoRep.GetOne(m_iFuncId);

            // A FormList of 0 means no form. MbFormList then keeps its earlier value, which is
            // null after construction.
            if (m_oMbFuncInfo.FormList != 0) // 如果功能点定义了表单
            {
                // 获取表单(布局) 信息
                m_oMbFormList = m_oMbListRep.GetOne(m_oMbFuncInfo.FormList, (int)CESEnum_MbListType.Forms);
            }

            // 读取场景
            m_oScenarioList = m_oMbScenarioRep.GetAll(m_iFuncId);

            // Only the scenario repository's error is examined. On failure, its description is
            // copied into this object's ErrInfo as a General error, and Init stops before the
            // workflow tasks are loaded.
            if (m_oMbScenarioRep.ErrInfo.ErrNumber != 0)
            {
                base.ErrInfo.SetError(m_oMbScenarioRep.ErrInfo.ErrDescription, CESEnum_ErrType.General);
                return false;
            }

            // Only workflow-linked function points load tasks, with LinkId as the workflow key.
            // Otherwise WfTaskList keeps its earlier value, empty after construction.
            if (m_oMbFuncInfo.LinkType == (int)CESEnum_LinkType.WorkFlow) // 功能点有关联流程，要设置流程
            {
                m_oWfTaskList = m_oWfTaskRep.GetAll(m_oMbFuncInfo.LinkId);
            }

                // True means the scenario step reported no error and the conditional loads ran.
                return true;
        }
    }
}
