/*
 * Loads, saves and deletes user records through a main user table and its sub-tables (roles, role
 * departments, options, quick-entry bars, registration and manager data), inside transactions that
 * join a caller's accessor when one is given. Save checks a new password against the login rules
 * and password history, fills defaults for new users, writes the main row and the chosen
 * sub-tables, logs the action and optionally synchronises linked users before committing. After
 * the commit it may also create a mail account over HTTP and store it in a second transaction.
 * Deletion runs in chunks of at most 2000 ids, drops ids refused by the delete restrictions, and
 * then removes deleted ids from workflow authorisation scopes. Queries set a filter on the shared
 * MainTable and clone the fetched rows into ESUser objects, and most entry points clear the
 * leftover filter and values first.
 */
using System;
using System.Data;
using System.IO;
using System.Text;
using CLDBCommon;
using System.Net;

public partial class ESUserRepo : BOSet
{
    #region private--宣告用來承接當次新增、查詢到的任一筆資料的ESUser物件
    /// <summary>
    /// SetBO_ binds this instance through setWithBO. Save then replaces it with the user being
    /// saved, so later calls within the same save see that user's Id.
    /// </summary>
    ESUser m_oCurUser = new ESUser();//用來承接、記錄 當次新增、查詢到的任一筆資料的ESUser物件
    #endregion
    #region Private--InitRoleData 依指定使用者的角色清單(ESUser1.r00),為BOTable ES_UserRole新增相對應的多筆Role資料
    /// <summary>
    /// Appends ES_UserRole rows for every role of x. For each role with DeptScope 1 it also adds
    /// one ES_UserRole_Dept row per department id that parses as an integer. It neither clears nor
    /// checks rows that are already there.
    /// </summary>
    private void InitRoleData(ESUser x)
    {
        BOTable td0 = SubTable("ES_UserRole");//一般角色
        BOTable td1 = SubTable("ES_UserRole_Dept");
        // Role rows start after the rows already present. With 2 existing rows and 3 roles, the
        // new rows land at indexes 2, 3 and 4.
        int i = td0.RecordNum;
        ESUserRole erl = null;
        for (int j = 0; j < x.Roles.Count; j++)
        {
            erl = x.Roles.Item(j);
            //为BOTable ES_UserRole赋值
            td0.SetFldValue("UserId", x.Id, i + j, false);
            td0.SetFldValue("RoleId", erl.RoleId.ToString(), i + j, false);
            td0.SetFldValue("DeptScope", erl.DeptScope, i + j, false);
            td0.SetFldValue("DeptIds", erl.DeptIds, i + j, false);
            // Department rows are only built for scope 1 with a non-empty list. Other scopes keep
            // the raw DeptIds text on the role row only.
            if (erl.DeptScope == 1 && !String.IsNullOrEmpty(erl.DeptIds))
            {
                String[] d1;
                Int32 k = 0;
                // RemoveEmptyEntries drops empty items, and TryParse below skips items that are
                // not numbers. For "3,,x,7" that gives the pieces "3", "x" and "7", so two
                // department rows are written, with DeptId 3 and DeptId 7.
                d1 = erl.DeptIds.Split(new Char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (String s in d1)
                {
                    if (Int32.TryParse(s, out k))
                    {
                        // Each department row is added on its own through AddNewRecord, and the
                        // returned index addresses the fields of that row.
                        int lastIndex = td1.AddNewRecord(1);
                        td1.SetFldValue("UserId", x.Id, lastIndex, false);
                        td1.SetFldValue("RoleId", erl.RoleId, lastIndex, false);
                        td1.SetFldValue("DeptScope", erl.DeptScope, lastIndex, false);
                        td1.SetFldValue("DeptId", k, lastIndex, false);
                    }
                }
            }
        }
    }
    #endregion
    #region Private--InitNewRepBarData 为BOTable ES_NewRepBar赋值
    /// <summary>
    /// Rewrites ES_NewRepBar from the comma list newRepBars, one row per item. With a non-zero
    /// userId the main table is first set to that user. With 0 the user is taken from main row 0.
    /// Split keeps empty items, so "" still yields one row with an empty RtId, and a null list
    /// throws on Split.
    /// </summary>
    private void InitNewRepBarData(string newRepBars, int userId = 0)
    {
        int theId = userId;
        Int32 seq = userId;
        if (theId != 0)
        {
            // Values are reset only when the main table is empty or row 0 holds a different user.
            // This keeps sub-rows of another user from being written together with this one.
            if (MainTable.RecordNum == 0 || (MainTable.GetFldValue<int>("UserId", 0, false) != theId))
            {
                ClearValues();
                MainTable.SetFldValue("UserId", theId, seq);
            }
        }
        else
        {
            theId = MainTable.GetFldValue<int>("UserId", 0, false);
            seq = MainTable.GetFldValue<int>("UserId", 0, true);
        }

        BOTable td = SubTable("ES_NewRepBar");
        // Existing bar rows are cleared, so the list replaces the bars rather than adding to them.
        // For "5,9" the rows 0 and 1 get RtId "5" and "9".
        td.ClearValues();
        int i;
        string[] repBars = newRepBars.Split(',');
        for (i = 0; i <= repBars.Length - 1; i++)
        {
            td.SetFldValue("RtId", repBars[i], i, false);
            td.SetFldValue("UserId", theId, seq, i);
        }
    }
    #endregion
    #region Private--InitOptionData 为BOTable ES_UserOption 赋值
    /// <summary>
    /// Writes every field of option into the single ES_UserOption row at rowIndex. Like the bar
    /// method, it takes the user from main row 0 when userId is 0.
    /// </summary>
    private void InitOptionData(CESType_UserOption option, int userId = 0, int rowIndex = 0)
    {
        int theId = userId;
        Int32 seq = userId;
        if (theId == 0)
        {
            theId = MainTable.GetFldValue<int>("UserId", 0, false);
            seq = MainTable.GetFldValue<int>("UserId", 0, true);
        }
        BOTable td = SubTable("ES_UserOption");

        td.SetFldValue("UserId", theId, seq, rowIndex);
        td.SetFldValue("DftRtId", option.DftRtId, rowIndex, false);
        td.SetFldValue("DftWin", option.DftWin, rowIndex, false);
        td.SetFldValue("MoveDirect", option.MoveDirect, rowIndex, false);
        // Boolean options are stored as numbers, so true becomes 1 and false becomes 0. The same
        // mapping is used for every "? 1 : 0" field below.
        td.SetFldValue("UseDateObj", (option.UseDateObj) ? 1 : 0, rowIndex, false);
        td.SetFldValue("UseTreeObj", (option.UseTreeObj) ? 1 : 0, rowIndex, false);
        td.SetFldValue("UsePicObj", (option.UsePicObj) ? 1 : 0, rowIndex, false);//图片对象
        td.SetFldValue("TimeOnWork", (option.TimeOnWork) ? 1 : 0, rowIndex, false);//工作提示时间--number
        td.SetFldValue("TimeOnReport", (option.TimeOnReport) ? 1 : 0, rowIndex, false);//报表提示时间--number
        td.SetFldValue("ShowField", option.ShowField, rowIndex, false);
        td.SetFldValue("QryAutoFill", (option.QryAutoFill) ? 1 : 0, rowIndex, false);
        td.SetFldValue("WaQuicken", (option.WaQuicken) ? 1 : 0, rowIndex, false);
        // ShowDoneWi is stored as its integer value, not as its name.
        td.SetFldValue("ShowDoneWi", (int)(option.ShowDoneWi), rowIndex, false);
        td.SetFldValue("WiDateUnit", option.WiDateUnit, rowIndex, false);
        td.SetFldValue("WiDateNum", option.WiDateNum, rowIndex, false);
        //分页显示--number
        td.SetFldValue("MultiPage", (option.MultiPage) ? 1 : 0, rowIndex, false);
        //每页内容数量--number
        td.SetFldValue("PageSize", option.PageSize, rowIndex, false);
        td.SetFldValue("DftBanner", option.DftBanner, rowIndex, false);//默认案件横幅工具
        td.SetFldValue("DisplayHomePage", (option.DisplayHomePage) ? 1 : 0, rowIndex, false);
        td.SetFldValue("DisplayTitleBar", (option.DisplayTitleBar) ? 1 : 0, rowIndex, false);
        td.SetFldValue("PrimaryTitle", option.PrimaryTitle, rowIndex, false);
        td.SetFldValue("PrimaryContentType", option.PrimaryContentType, rowIndex, false);
        td.SetFldValue("PrimaryContent", option.PrimaryContent, rowIndex, false);
        td.SetFldValue("DisplayAssistant", (option.DisplayAssistant) ? 1 : 0, rowIndex, false);
        td.SetFldValue("AssistantTitle", option.AssistantTitle, rowIndex, false);
        td.SetFldValue("AssistantContentType", option.AssistantContentType, rowIndex, false);
        td.SetFldValue("AssistantContent", option.AssistantContent, rowIndex, false);

        td.SetFldValue("TodoOrderBy", option.TodoOrderBy, rowIndex, false);
        td.SetFldValue("TodoOrd", option.TodoOrd, rowIndex, false);

        td.SetFldValue("DataOption", option.DataOption, rowIndex, false);//数据处理选项
        td.SetFldValue("ShowSubDirFile", option.ShowSubDirFile ? 1 : 0, rowIndex, false);//是否显示子目录 file
        td.SetFldValue("ShowRecentUse", option.ShowRecentUse ? 1 : 0, rowIndex, false);//是否显示-最近使用建
        td.SetFldValue("RecentUseNum", option.RecentUseNum, rowIndex, false);
        td.SetFldValue("ShowTodo", option.ShowTodo ? 1 : 0, rowIndex, false);
        td.SetFldValue("ShowDoing", option.ShowDoing ? 1 : 0, rowIndex, false);
        //端上设置
        td.SetFldValue("ShowOffLineFillIn", (option.ShowOffLineFillIn) ? 1 : 0, rowIndex, false);
        td.SetFldValue("ShowQuickFillInWeb", (option.ShowQuickFillInWeb) ? 1 : 0, rowIndex, false);
        td.SetFldValue("MbFirstPage", option.MbFirstPage, rowIndex, false);
        td.SetFldValue("NoticeByMail", option.NoticeByMail, rowIndex, false);
        td.SetFldValue("NoticeBySm", option.NoticeBySm, rowIndex, false);
        td.SetFldValue("NoticeByIm", option.NoticeByIm, rowIndex, false);
        td.SetFldValue("GridStyle", option.GridStyle, rowIndex, false);
        td.SetFldValue("CloseBookAutoRefresh", option.CloseBookAutoRefresh ? 1 : 0, rowIndex, false);
    }
    #endregion
    #region 类初始化、及修改原始数据对象结构
    protected override void SetBO_()
    {
        // This is the same setWithBO call Save makes, but with registration info, manager data and
        // the new-record flag all off, at row 0.
        setWithBO(m_oCurUser, false, false, 0, false, false);
    }
    public ESUserRepo()
    {
        //类对象初始化
        Init_();
    }
    #endregion

    #region Private--GetRootDeptId 获取根部门Id
    /// <summary>
    /// 获取部门目录树的根
    /// </summary>
    /// <param name="isOuter">false-获取逻辑角色树的根部门；true-获取外聘角色的根部门；</param>
    private Int32 GetRootDeptId(bool isOuter = false)
    {
        // Chooses the department key to look up. "_out" is used for outer users and "_root"
        // otherwise. The database name is compared after lower-casing, so "ESSystem" in any casing
        // switches the inner key to "_groot".
        string flag = isOuter ? "_out" : "_root";
        if (flag == "_root" && m_oDba.db.ToLower() == "essystem")
        {
            flag = "_groot";
        }
        ESDeptRepo rpt = new ESDeptRepo();
        // The department lookup joins this repository's accessor, so it reads within the
        // transaction that is currently open.
        rpt.JoinTrans(m_oDba);
        ESDept root = rpt.GetOne(flag, false);
        if (root == null)
        {
            // When no root department is found, 0 is returned. Save then keeps DeptId 0 for a new
            // user.
            return 0;
        }
        return root.Id;

    }
    #endregion

    #region Public--SaveOpenId 保存用户OpenId
    /// <summary>
    /// Sets OpenId on every user row whose UserLogin equals loginName. Only the OpenId column is
    /// updated. On failure the main table's error is copied and false is returned.
    /// </summary>
    public bool SaveOpenId(string loginName, string openId)
    {
        this.ClearErr();
        ClearValuesAndFilter();
        MainTable.SetFldValue("OpenId", openId, 0, false);
        MainTable.SetFilter("UserLogin", loginName);
        // Row 0 holds the new value, and UpdateByFilter applies the named column to every row the
        // filter matches.
        if (!MainTable.UpdateByFilter("OpenId"))
        {
            this.SetErr(MainTable.ErrInfo);
            return false;
        }
        return true;

    }
    #endregion

    #region Public--SaveWxUserId 保存企业微信用户Id
    /// <summary>
    /// Works like SaveOpenId but writes the WxUserId column.
    /// </summary>
    public bool SaveWxUserId(string loginName, string WxUserId)
    {
        this.ClearErr();
        ClearValuesAndFilter();
        MainTable.SetFldValue("WxUserId", WxUserId, 0, false);
        MainTable.SetFilter("UserLogin", loginName);
        if (!MainTable.UpdateByFilter("WxUserId"))
        {
            this.SetErr(MainTable.ErrInfo);
            return false;
        }
        return true;

    }
    #endregion

    #region Public--Save 保存用户信息
    // 保存指定用户信息至用户库
    public bool Save(
        ref ESUser x,
        bool withMgr = false,
        bool withRegInfo = false,
        bool withRoles = false,
        IDBAccessor dba = null,
        ESAddPropSettings addPropSettings = null,
        bool synchronousUser = true
    )
    {
        if (dba != null)
        {
            // Joining dba makes the save part of the caller's transaction rather than one of its
            // own.
            JoinTrans(dba);
        }
        bool bt = false;
        try
        {
            // bt is passed by reference to BeginTrans, CommitTrans and the EndTrans in finally.
            // Every return path, including each early false, therefore ends through EndTrans with
            // the same flag.
            BeginTrans(ref bt);
            // 检查用户密码强度
            if (x.pwdOnlyInMemory && !Dully(x._pwdString, x.Id) )
            {
                return false;
            }

            // A user counts as new when its Id is 0 or it is not in the database. A user with a
            // preset Id that is missing from the database keeps that Id and is added.
            bool isNew = x.Id == 0 || !x.ExistsInDB;
            if (isNew)
            {
                if (x.Id == 0)
                {
                    // A new Id is drawn from the user-id system sequence, one value at a time.
                    // OrdNum then copies it, so Id 57 gives OrdNum 57.
                    x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdUserId, 1);
                }

                x.OrdNum = x.Id;
                if (x.DeptId == 0)
                {
                    // A new user without a department is placed under the root of the outer or the
                    // inner tree, depending on IsOuter.
                    x.DeptId = GetRootDeptId(x.IsOuter);
                }
                // Each empty messaging id (Wx, Ding, Fs) defaults to the login name.
                if (String.IsNullOrEmpty(x.WxUserId))
                {
                    x.WxUserId = x.Login;
                }
                if (String.IsNullOrEmpty(x.DingUserId))
                {
                    x.DingUserId = x.Login;
                }
                if (String.IsNullOrEmpty(x.FsUserId))
                {
                    x.FsUserId = x.Login;
                }
                // Every new user starts with mail, SMS and IM notices switched on, overriding
                // whatever the caller had set.
                x.Options.NoticeByMail = true;
                x.Options.NoticeBySm = true;
                x.Options.NoticeByIm = true;
            }
            //用于方便函数调用中对对象成员Id的引用
            m_oCurUser = x;
            // Values are cleared before setWithBO, so rows left from an earlier call cannot be
            // saved with this user.
            ClearValues();
            //　设置主要信息
            setWithBO(x, withRegInfo, withMgr, 0, isNew, false);

            //正式保存数据库 ---------------------------------------------
            bool s = false;
            if (addPropSettings != null)
            {
                // Extension properties are written before the main record. If they fail, the
                // method returns false before the add or update is attempted.
                s = SetAddProp(x.AddProp, x.Id, addPropSettings, isNew, dba);
                if (!s)
                {
                    return false;
                }
            }

            // addTables is the comma list of sub-tables saved along with the main row. ES_UserMgr
            // is only part of it when updating.
            string addTables = "";
            if (isNew)
            {
                addTables = (withRegInfo) ? "ES_UserRegInfo" : "";
                if (withRoles)
                {
                    Pubfunc.f_appItemToList("ES_UserRole", ref addTables, "," );
                }
                if (withRoles)
                {
                    Pubfunc.f_appItemToList("ES_UserRole_Dept", ref addTables, ",");
                }
                s = Add(false, addTables, true);
                // The add is logged before s is checked, so an add attempt gets a log entry even
                // when it fails.
                ESLogItem lm = new ESLogItem(GetErrMsg(1103), GetErrMsg(1137, x.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                DBHelper.LogAction(lm,m_oDba,m_oConnState);
                if (!s)
                {
                    return false;
                }
            }
            else
            {
                //Update 指定ID的系统用户
                addTables = (withMgr) ? "ES_UserMgr" : "";
                // The separator is added only when a name is already present. For example, withMgr
                // plus withRegInfo gives "ES_UserMgr,ES_UserRegInfo".
                if (withRegInfo)
                {
                    if (addTables != "")
                    {
                        addTables = addTables + ",";
                    }
                    addTables = addTables + "ES_UserRegInfo";
                }
                if (withRoles)
                {
                    Pubfunc.f_appItemToList("ES_UserRole", ref addTables, ",");
                }
                if (withRoles)
                {
                    Pubfunc.f_appItemToList("ES_UserRole_Dept", ref addTables, ",");
                }
                s = Update(false, addTables, false, "");
                if (!s)
                {
                    return false;
                }

                // For the system database, which this line compares with exact case, the log goes
                // through a separate ESSysLogRepo connected with the connection state. Other
                // databases log through DBHelper on the current accessor.
                if (m_oDba.db == "ESSystem")
                {
                    ESSysLogRepo log1 = new ESSysLogRepo();
                    log1.Connect(m_oConnState);
                    log1.Add(new ESLogItem(GetErrMsg(1105), GetErrMsg(1138, x.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, ""));

                }
                else
                {
                    ESLogItem lm = new ESLogItem(GetErrMsg(1105), GetErrMsg(1138, x.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                    DBHelper.LogAction(lm, m_oDba, m_oConnState);
                }
            }

            if (synchronousUser)
            {
                // Synchronisation runs before the commit, so it happens inside the same open
                // transaction.
                SynchronousUser(x, isNew, true, false);
            }

            s = CommitTrans(ref bt);
            if (s)
            {
                // The user's modified state is reset only when the commit succeeded.
                x.ClearModifyState();
            }

            // A mail account is created only after the commit, and only when the user has none,
            // AccState is 0 and a mail configuration exists. If creation fails, Save returns false
            // even though the user itself was already committed.
            if (String.IsNullOrEmpty(x.MailAccount) && x.AccState == 0 && HasMailConfig())
            {
                string strAccount = "", strPswd = "";
                if (createMailAccount(x.Id, ref strAccount, ref strPswd))
                {
                    MainTable.SetFldValue("MailAccount", strAccount, 0, false);
                    MainTable.SetFldValue("MailAccountPwd", strPswd, 0, false);
                    // The account and password are stored in a transaction of their own, through
                    // Update2DB on the main table.
                    BeginTrans(ref bt);
                    MainTable.Update2DB(-1);
                    CommitTrans(ref bt);
                    x.MailAccount = strAccount;
                    x.MailAccountPwd = strPswd;
                }
                else
                {
                    return false;
                }
            }
            return s;
        }
        catch (Exception e)
        {
            SetErr(e);
            SetErr("Error in ESUserRepo.Save: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bt);
        }

    }
    #endregion

    #region Private--HasMailConfig 是否存在邮箱服务配置
    /// <summary>
    /// Reports whether a mail service configuration exists, judged only by the configuration file's
    /// text being non-empty.
    /// </summary>
    private bool HasMailConfig()
    {
        string cfg = ServerIni._GetIniFile("huaweiConfig.xml");
        return !string.IsNullOrEmpty(cfg);
    }
    #endregion

    #region Private--createMailAccount 创建华为邮箱账号
    /// <summary>
    /// Builds an account name and password, signs the request and posts the account as JSON to the
    /// mail service. A reply that does not report success sets error -1775 with the service's
    /// message.
    /// </summary>
    private bool createMailAccount(int userId, ref string account, ref string pswd)
    {
        string key = Pubfunc.MD5_Str1("<MAIL_API_KEY>");
        string timeStamp = Pubfunc.GetTimeStamp();
        // The account name is the connection's database name and the user id, lower-cased and
        // joined by an underscore, before the fixed mail domain. Database "Sales" with user 42
        // gives "sales_42".
        account = (m_oConnState.db + "_" + userId).ToLower() + "@mailhost.example";
        pswd = "<MAIL_PWD_PREFIX>" + Pubfunc.RandomNumber();
        // The signature is the MD5 of the action, app id, email and timestamp, followed by the
        // hashed key. It is sent with the timestamp in the query string.
        string sign = String.Format("action=createUser&appid=<MAIL_APP_ID>&email={0}&time={1}{2}", account, timeStamp, key);
        sign = Pubfunc.MD5_Str1(sign);
        string url = $"https://www.cndnsapi.com/email/clientmanagement?action=createUser&appid=<MAIL_APP_ID>&sign={sign}&time={timeStamp}";
        string dataPost =$"{{\"domain\":\"mailhost.example\",\"email\":\"{account}\",\"password\":\"{pswd}\",\"size\":\"0\"}}";
        string dateRecieve = "";
        httpRequest(url, dataPost, ref dateRecieve);
        bool result = false;
        // A non-empty reply is parsed as a JSON object, and its message field becomes the error
        // text when success is not reported.
        if (!string.IsNullOrEmpty(dateRecieve))
        {
            var JObject = (Newtonsoft.Json.Linq.JObject)Newtonsoft.Json.JsonConvert.DeserializeObject(dateRecieve);
            result = JObject["success"].ToString() == "true";
            if (!result)
            {
                SetErr(JObject["message"].ToString(), -1775, CESEnum_ErrType.Customed);
                return false;
            }
            
        }
        return true;
    }
    #endregion

    #region Private--httpRequest 
    /// <summary>
    /// Sends dataPost as a UTF-8 JSON body using the upper-cased method, then reads the whole
    /// response as UTF-8 into dateRecieve. On any exception, dateRecieve receives the exception
    /// message and false is returned.
    /// </summary>
    private static bool httpRequest(string requestUrl, string dataPost, ref string dateRecieve, string method = "post")
    {
            try
            {
                dateRecieve = "";
                Encoding encoding = Encoding.UTF8;
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(requestUrl);
                request.Accept = $"text/html,application/xhtml+xml,application/json,*/*";
                request.ContentType = "application/json";
                request.Method = method.ToUpper().ToString();
                byte[] buffer = encoding.GetBytes(dataPost);
                request.ContentLength = buffer.Length;
                // ContentLength is set from the encoded byte count before the body is written,
                // because the request stream expects exactly that many bytes.
                request.GetRequestStream().Write(buffer, 0, buffer.Length);
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                using (StreamReader reader = new StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8))
                {
                    dateRecieve = reader.ReadToEnd();
                }
                return string.IsNullOrEmpty(dateRecieve);
            }
            catch (Exception ex)
            {
                dateRecieve = ex.Message;
                return false;
            }
    }
    #endregion

    #region Private--Dully 检查密码过时
    /**
     * 
     * 检查 "修改密码"功能主要方法
     * 
     * **/
    bool Dully(String pwdNew, Int32 userId)
    {
        // Selects where the login rules and password history are read from. New users (id 0) and
        // unlinked users use the current transaction. Users with LinkId above 0 use a separate
        // connection to the system database.
        bool link = false;//用户是否通过LinkId与集团横向连接
        ESGlobalSafeRepo gsr = new ESGlobalSafeRepo();
        if (userId == 0)
        {
            gsr.JoinTrans(m_oDba);
        }
        else
        {
            ESUser u = GetOne(userId);
            if (u == null)
            {
                // An existing id that cannot be loaded fails the check.
                return false;
            }
            if (u.LinkId > 0)
            {
                link = true;
                gsr.Connect(m_oConnState, "ESSystem", "");
            }
            else
            {
                gsr.JoinTrans(m_oDba);
            }
        }

        //获取密码规则
        CESType_LoginRule x = gsr.GetLoginRule();
        if (x == null)
        {
            SetErr(gsr.ErrInfo);
            return false;
        }
        //1检查用户输入的密码
        bool c = x.CheckLoginPwd(pwdNew);
        if (!c)
        {
            SetErr(x.ErrInfo);
            return false;
        }
        //2.检查老的用户密码版本
        string oldpwdStr = "";//
        CESEnum_PwdType oldpwdType;
        bool isSame = false;
        // History is checked only for existing users and only when PwdCycle is non-zero.
        if (x.PwdCycle != 0 && userId != 0)
        {
            BOTable b1 = SubTable("ES_UserPwdHis");
            if (link)//已与横向角色集团连接过
            {
                // For linked users, the history table is connected to the system database, so it
                // is read from there instead of from the current database.
                b1.Connect(m_oConnState, "ESSystem");
            }
            b1.ClearValuesAndFilter();
            b1.SetFilter("UserId", userId);
            IESRecordset i1 = b1.GetRs(false, "", "CreTime desc");
            int x1 = i1.rowCount;
            // Only the newest PwdCycle entries are compared, ordered by CreTime descending. With
            // PwdCycle 3 and 5 stored passwords, the three most recent are checked; with 2 stored,
            // both are checked.
            if (x1 > x.PwdCycle)
            {
                x1 = x.PwdCycle;
            }
            if (x1 > 0)
            {
                for (int j1 = 0; j1 < x1; j1++)
                {
                    oldpwdType = (CESEnum_PwdType)i1.get_fieldsInt("PwdType");
                    oldpwdStr = i1.get_fieldsText("Pwd", "");
                    // A match against any of the compared old passwords, checked with that entry's
                    // own PwdType, rejects the new one with message 1127.
                    isSame = ESUser1.CheckPwd(pwdNew, oldpwdStr, oldpwdType);
                    if (isSame)
                    {
                        SetErr(GetErrMsg(1127), CESEnum_ErrType.Customed);
                        return false;
                    }
                    i1.MoveNext();
                }
            }


        }

        return true;


    }
    #endregion
    #region Public--Delete_n 根据要删除的用户清单，删除相应的多个用户
    /// <summary>
    /// Deletes the users in the comma list IdsToDelete in chunks of 2000. An empty string returns
    /// true and deletes nothing. The first failing chunk stops the run, and the chunks before it
    /// stay deleted.
    /// </summary>
    public bool Delete_n(String IdsToDelete, ref string IdsDeleted, ref string failNames,bool synchronousUser = true)
    {
        if (IdsToDelete == "")
        {
            return true;
        }
        string[] aryIdsToDelete = IdsToDelete.Split(',');
        // The chunk array is fixed at 2000 slots. With 4500 ids, DelUserByArray is called with
        // 2000, 2000 and then 500 ids.
        string[] aryIdSub = new string[2000];
        Int32 i = 0;
        Int32 j = 0;
        while (i < aryIdsToDelete.Length)
        {
            aryIdSub[j] = aryIdsToDelete[i];
            // A chunk is flushed when it is full or when the last id has been placed.
            if (j == 1999 || i == aryIdsToDelete.Length - 1)
            {
                if (!DelUserByArray(aryIdSub, ref IdsDeleted, ref failNames,synchronousUser))
                {
                    return false;
                }
                //把计算数组变量j，修改为-1
                j = -1;
                //下面一句话可以清除数组 aryIdSub 的内容！
                Array.Clear(aryIdSub, 0, aryIdSub.Length);
            }
            i = i + 1;
            j = j + 1;
        }
        //删除掉 USER 关联的一些相关表数据
        DeleteRegardTableData(IdsDeleted);
        return true;
    }
    #endregion

    #region Private--DelUserByArray 删除一组指定用户
    /// <summary>
    /// Filters on the chunk's ids, asks RestrictDeleteKeys which of them may not be deleted, and
    /// deletes the rest. Kept ids are appended to IdsDeleted. An id that is not a number throws in
    /// Int32.Parse and ends as an error with false.
    /// </summary>
    private bool DelUserByArray(string[] aryId, ref String IdsDeleted, ref String failNames, bool synchronousUser= true)
    {
        try
        {
            ClearFilter();
            // Slots are filled from the front, so an empty first slot means the chunk holds
            // nothing to delete.
            if (String.IsNullOrEmpty(aryId[0]))
            {
                return true;
            }
            MainTable.SetFilter("UserId", Int32.Parse(aryId[0]), "in");
            for (int i = 1; i < aryId.Length; i++)
            {
                if (!String.IsNullOrEmpty(aryId[i]))
                {
                    MainTable.AddValue2Filter("UserId", Int32.Parse(aryId[i]));
                }

            }

            //数据准备阶段----返回无权限删除的数据，从操作的用户信息列表中剔除出来
            string refuseId = RestrictDeleteKeys(ref failNames, "UserName", ",");
            ClearFilter();
            bool b = true;
            for (int i = 0; i < aryId.Length; i++)//用户要求删除的数据集合
            {
                // Both sides are wrapped in commas so that whole ids are matched. With refuseId
                // "4,9", the id "4" is skipped, while "14" is not, because ",4,9," does not
                // contain ",14,".
                if (!String.IsNullOrEmpty(aryId[i]) && ("," + refuseId + ",").IndexOf("," + aryId[i] + ",") < 0)
                {
                    if (b)
                    {
                        MainTable.SetFilter("UserId", Int32.Parse(aryId[i]), "in");
                        b = false;
                    }
                    else
                    {
                        MainTable.AddValue2Filter("UserId", Int32.Parse(aryId[i]));
                    }
                    if (IdsDeleted != "")
                    {
                        IdsDeleted = IdsDeleted + ",";
                    }
                    IdsDeleted = IdsDeleted + aryId[i].ToString();
                }
            }
            // When every id was refused, nothing is deleted and the call counts as success.
            if (b)
            {
                return true;
            }
            if (synchronousUser)
            {
                // Synchronisation gets the whole IdsDeleted string, including ids from earlier
                // chunks, before this chunk is deleted.
                SynchronousLinkedUser(IdsDeleted);
            }
           

            return Delete(true, true, false);
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
    }
    #endregion

    #region Public--Delete 删除指定Id用户
    /// <summary>
    /// Deletes one user and returns true when no such user exists. Its basic fields and name are
    /// loaded first, so the log entry can name the user after the row is gone.
    /// </summary>
    public bool Delete(int id, IDBAccessor dba = null)
    {
        bool bt = false;
        try
        {
            MainTable.SetFilter("UserId", id);
            if (!MainTable.GetOne((BasicFldsOfMain() + ",UserName"), false))
            {
                // A failed lookup returns false before any transaction is opened.
                return false;
            }
            if (MainTable.RecordNum == 0)
            {
                return true;//数据不存在，不必要再执行删除！
            }
            string oldName = MainTable.GetFldText("UserName", 0);

            BeginTrans(ref bt);

            // Deletion, synchronisation of linked users, clean-up of related data and logging all
            // run inside one transaction, which is committed at the end.
            if (!Delete(false, false, true))
            {
                return false;
            }

            SynchronousLinkedUser(id.ToString());
            DeleteRegardTableData(id.ToString());

            ESLogItem lm = new ESLogItem(GetErrMsg(1108), GetErrMsg(1139, oldName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            DBHelper.LogAction(lm, m_oDba, m_oConnState);

            return CommitTrans(ref bt);
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            EndTrans(bt);
        }


    }
    #endregion
    #region Private-DeleteRegardTableData
    //删除相关表数据
    private void DeleteRegardTableData(string ids)
    {
        string sql;
        bool bt = false;
        try
        {
            BeginTrans(ref bt);
            sql = String.Format("select tId,UserIds from ES_WftAuthScope Where ScopeType = {0}", ((int)CESEnum_wfScopeType.User).ToString());
            IESRecordset rs = m_oDba.ExecQuery(sql);
            string[] aryDelId;
            string strNew = "";
            string strSql = "";
            int oldTid = 0;
            string delFld = "";
            bool delFlag = false;
            for (int i = 0; i < rs.rowCount; i++)
            {
                if (!String.IsNullOrEmpty(rs.get_fieldsText(1)))
                {
                    delFlag = false;
                    aryDelId = ids.Split(',');
                    // The stored list is wrapped in commas so that only whole ids match. For
                    // UserIds "3,7,12" and ids "7", this gives ",3,7,12,", then ",3,12,", trimmed
                    // to "3,12".
                    delFld = "," + rs.get_fieldsText(1) + ",";
                    for (int j = 0; j < aryDelId.Length; j++)
                    {
                        if (delFld.Contains(","+aryDelId[j]+","))
                        {
                            delFld = delFld.Replace("," + aryDelId[j] + ",", ",");
                            delFlag = true;
                        }
                    }
                    if (delFlag)
                    {
                        strNew = delFld.Trim(new char[] { ',' });
                        oldTid = rs.get_fieldsInt(0);
                        if (String.IsNullOrEmpty(strNew))
                        {
                            strSql = String.Format("delete ES_WftAuthScope where tId ={0} and ScopeType = '{1}' ", oldTid, ((int)CESEnum_wfScopeType.User).ToString());
                            DBHelper.InsertData2_d_(m_oDba, m_oConnState, "", "ES_WftAuthScope", "ES_WftAuthScope", String.Format("tId ={0} and ScopeType = {1}", oldTid, ((int)CESEnum_wfScopeType.User).ToString()), null);
                        }
                        else
                        {
                            // Single quotes in the new list are doubled before it goes into the
                            // SQL literal.
                            strSql = String.Format("update ES_WftAuthScope set UserIds = '{0}', UpdTime=getdate() where tId = {1} and ScopeType = {2}", strNew.Replace("'", "''"), oldTid, ((int)CESEnum_wfScopeType.User).ToString());
                            // On MySQL the update time uses now() in place of getdate().
                            if (m_oDba.DBMSType == DBMSTypes.mySQLDB || m_oDba.DBMSType == DBMSTypes.mySql8DB)
                            {
                                strSql = strSql.Replace("getdate()", "now()");
                            }
                        }
                        m_oDba.ExecSql(ref strSql);
                    }
                }
                rs.MoveNext();
            }
            CommitTrans(ref bt);
        }
        catch (Exception ex)
        {
            ThrowError(ex.Message);
        }
        finally
        {
            EndTrans(bt);
        }

    }
    #endregion
    #region Private--GetOneRec_ 返回指定 where 条件下的用户记录
    /// <summary>
    /// Loads the record matching the current filter, together with related views chosen by the
    /// flags. ES_v_DeptOrg is always included. For example, withSysRole with withOption gives
    /// "ES_v_DeptOrg,ES_v_UserSysRole,ES_UserOption".
    /// </summary>
    private bool GetOneRec_(
        IDBAccessor dba = null,
        bool withRdOnly = false,
        bool withSysRole = false,
        bool withChargeDept = false,
        bool withOption = false,
        string mainFlds = ""
    )
    {
        try
        {
            if (dba != null)
            {
                JoinTrans(dba);
            }

            string brTbls = "ES_v_DeptOrg";
            if (withSysRole) 
            { 
                brTbls += ",ES_v_UserSysRole"; 
            }
            if (withChargeDept)
            {
                brTbls += ",ES_v_DeptAdmin";
            }

            if (withOption) 
            { 
                brTbls += ",ES_UserOption"; 
            }           
            bool b = GetOne(withRdOnly, brTbls, mainFlds, true, false);
            if (!b)
            {
                return false;
            }
            // Finding no record is a failure. The earlier error is wrapped as message 1109 with
            // its description and number, or message 1131 is set when there was no error.
            if (MainTable.RecordNum == 0)
            {
                if (ErrInfo.ErrDescription != "")
                {
                    SetErr(1109, new string[] { ErrInfo.ErrDescription + "(" + ErrInfo.ErrNumber + ")" });
                }
                else
                {
                    SetErr(1131);
                }
                return false;
            }
            return true;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
    }

    #endregion

    #region Private--GetOne_ 获取用户对象具体数据信息
    /// <summary>
    /// 返回当前设定的 where 条件下的用户对象
    /// </summary>
    /// <param name="dba"></param>
    /// <param name="withRdOnly"></param>
    /// <param name="withSysRole"></param>
    /// <param name="withUiCustom"></param>
    /// <param name="withChargeDept"></param>
    /// <param name="withOption"></param>
    /// <param name="mainFlds"></param>
    /// <param name="addPropSettings">扩展字段的配置设置。如果不使用扩展字段，请输入null。</param>
    /// <returns></returns>
    private ESUser GetOne_(
        IDBAccessor dba = null,
        bool withRdOnly = false,
        bool withSysRole = false,
        bool withUiCustom = false,
        bool withChargeDept = false,
        bool withOption = false,
        string mainFlds = "",
        ESAddPropSettings addPropSettings = null
        )

    {
        // Clones main row 0 into an ESUser with the same sub-parts that were loaded. UI custom
        // data and extension properties are added only when requested. Any failure returns null
        // with the error set.
        try
        {
            if (!GetOneRec_(dba, withRdOnly, withSysRole, withChargeDept, withOption, mainFlds))
            {
                return null;
            }
            ESUser x = new ESUser();
            x = getBoClone(0, withSysRole, false, withChargeDept, withOption);
            if (withUiCustom)
            {
                RefreshUiCustom(ref x);
            }
            if (addPropSettings != null)
            {
                x.AddProp = GetAddProp(x.Id, addPropSettings);
            }
            return x;

        }
        catch (Exception ex)
        {
            SetErr(ex);
            return null;
        }

    }
    #endregion
    #region Public--GetOne 通过Id获取用户
    /// <summary>
    /// 返回指定Id的用户对象
    /// </summary>
    /// <param name="userId"></param>
    /// <param name="dba"></param>
    /// <param name="withSysRole"></param>
    /// <param name="withUiCustom"></param>
    /// <param name="withChargeDept"></param>
    /// <param name="withOption"></param>
    /// <param name="addPropSettings">扩展字段的配置设置。如果不使用扩展字段，输入null。</param>
    /// <returns></returns>
    public ESUser GetOne(
        int userId,
        IDBAccessor dba = null,
        bool withSysRole = false,
        bool withUiCustom = false,
        bool withChargeDept = false,
        bool withOption = false,
        ESAddPropSettings addPropSettings = null
        )
    {
        // Values and filter are both cleared, then the filter is set to the single UserId.
        // Read-only fields are not loaded.
        ClearValuesAndFilter();
        MainTable.SetFilter("UserId", userId);
        return GetOne_(dba, false, withSysRole, withUiCustom, withChargeDept, withOption,"",addPropSettings);
    }
    #endregion

    #region Public--GetOne 通过登陆名获取用户
    /// <summary>
    /// 按照指定的 where 条件 返回第一个符合条件的用户对象 （条件现在只可以 是UserName或UserLogin） 
    /// </summary>
    /// <param name="nameOrLogin">(UserName或UserLogin字段)</param>
    /// <param name="keyName"></param>
    /// <param name="dba"></param>
    /// <param name="withSysRole"></param>
    /// <param name="withUiCustom"></param>
    /// <param name="withChargeDept"></param>
    /// <param name="withOption"></param>
    /// <param name="mainFlds"></param>
    /// <returns></returns>
    public ESUser GetOne(
        string nameOrLogin,
        CESEnum_KeyName keyName,
        IDBAccessor dba = null,
        bool withSysRole = false,
        bool withUiCustom = false, 
        bool withChargeDept = false,
        bool withOption = false,
        string mainFlds = ""
    )
    {
        ClearValuesAndFilter();
        // A keyName other than these two sets no filter at all.
        switch (keyName)
        {
            case CESEnum_KeyName.esbyname:
                MainTable.SetFilter("UserName", nameOrLogin);
                break;
            case CESEnum_KeyName.esByNo:
                MainTable.SetFilter("UserLogin", nameOrLogin);
                break;
        }
        return GetOne_(dba, false, withSysRole, withUiCustom, withChargeDept, withOption, mainFlds, null);
    }
    #endregion

    #region Public--GetOne 按照登录方式
    /// <summary>
    /// 使用指定方式登录
    /// 以用户Info='info' 作为符合条件的where 查询字段！
    /// 一般查询返回一个记录即可！因为支持的登录时TYPE,无论时UserLogin、调送方式 、邮箱 、微信ID、 openId，都是需要对应的API保障其唯一性的！
    /// 故此  分页相关查询字段未使用
    /// </summary>
    /// <param name="info"></param>
    /// <param name="type"></param>
    /// <returns></returns>
    public ESUser GetOne(string info, CESEnum_UserFilterType type)
    {
        // Only the filter is cleared here, so values left in the tables stay. Any type not listed,
        // including the aliases equal to 0, filters on UserLogin.
        this.ClearFilter();
        string field = "UserLogin";
        switch (type)
        {
            case CESEnum_UserFilterType.userName:
                field = "UserName";
                break;
            case CESEnum_UserFilterType.mobilePhone:
                field = "MobilePhone";
                break;
            case CESEnum_UserFilterType.email:
                field = "Email";
                break;
            case CESEnum_UserFilterType.openId:
                field = "OpenId";
                break;
        }
        MainTable.SetFilter(field, info);
        // Only the main row is cloned, with no roles, departments or options. A failed query
        // returns null.
        bool x = GetOne(false, "", "", true, false);
        if (x)
        {
            return getBoClone(0, false, false, false, false);
        }
         return null;

    }


    #endregion

    #region Public--GetRecentNewCase  获取最近新增案件搜藏
    /// <summary>
    /// Returns text built by getRecentFillTmps from the user's recent new cases, newest RecNo
    /// first. A failed query throws ESProgException with the view's error.
    /// </summary>
    public string GetRecentNewCase(Int32 uId, Int32 recentUseNum, bool onlyWebFillable = false)
    {
        ClearErr();
        MainTable.SetFldValue("UserId", uId, uId);
        BOTable x = SubTable("ES_v_RecentNewCase");
        x.ClearValuesAndFilter();
        x.SetFilter("UserId", uId);
        if (onlyWebFillable)
        {
            x.SetFilter("WebFillable", 1);
        }
        // The row limit is recentUseNum, or 10 when it is zero or negative. A value of 0 therefore
        // loads at most 10 rows.
        if (!x.GetList(false, "", "RecNo desc", false, (recentUseNum <= 0) ? 10 : recentUseNum))
        {
            throw new ESProgException(x.ErrDescription);
        }
        string r = "";
        getRecentFillTmps(ref r, 0);
        return r;

    }
    #endregion

    #region Public--GetAll / UpdateUserState
    /// <summary>Every user of the database, keyed by lower-case login (by name when byName); null on an error.</summary>
    public ESUsers GetAll(bool byName = false)
    {
        ClearValuesAndFilter();
        if (!GetList(true, false, "", true))
        {
            return null;
        }
        ESUsers users = new ESUsers();
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            // Each row i of the main table is cloned into its own user object.
            ESUser u = getBoClone(i);
            // The login key is lower-cased with the current culture's rules before it is added.
            users.Add(byName ? u.Name : u.Login.ToLower(), u, u.Id);
        }
        return users;
    }

    /// <summary>The designers (and administrators) that the user userId works with: those of the user's organisation
    /// orgId (every one when orgId is 0), the user included; null on an error.</summary>
    public ESUsers GetAllDesigner(int userId, int deptId, int orgId)
    {
        // Loads every user along with the system-role view and then filters in memory. A user is
        // kept when it is a designer or is userId itself, and when orgId is 0 or matches the
        // user's OrgId.
        ClearValuesAndFilter();
        if (!GetList(true, false, "", false, "", "ES_v_UserSysRole"))
        {
            return null;
        }
        ESUsers users = new ESUsers();
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            ESUser u = getBoClone(i, true);
            if ((u.IsDesigner || u.Id == userId) && (orgId == 0 || u.OrgId == orgId))
            {
                users.Add(u.Login.ToLower(), u, u.Id);
            }
        }
        return users;
    }

    /// <summary>The ids, in this database, of the users linked to the global users in the comma list linkIds.</summary>
    public string GetUserIdsInApp(string linkIds)
    {
        // An empty or null list returns "" without querying. Otherwise only the UserId column of
        // the rows whose LinkId is in the list is loaded and joined.
        if (string.IsNullOrEmpty(linkIds))
        {
            return "";
        }
        ClearValuesAndFilter();
        MainTable.SetFilterIn("LinkId", linkIds);
        if (!MainTable.GetList(false, "UserId"))
        {
            ThrowError(MainTable.ErrInfo);
        }
        return MainTable.LinkFldValue("UserId", "");
    }

    /// <summary>Sets AccState of the users in the comma list userIds.</summary>
    public bool UpdateUserState(string userIds, CESEnum_UserState state)
    {
        // Writes the numeric value of state into AccState for every user whose id is in the list.
        // On failure the main table's error is copied and false is returned.
        ClearValuesAndFilter();
        MainTable.SetFilterIn("UserId", userIds);
        MainTable.SetFldValue("AccState", (int)state);
        if (!MainTable.UpdateByFilter("AccState"))
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }
        return true;
    }
    #endregion

}

    /// <summary>
    /// Selects the field GetOne(string, CESEnum_UserFilterType) filters on. Counting from userName
    /// = 1 gives mobilePhone 2, email 3 and openId 4. Mobile and Cm are aliases of 2 and 4, and
    /// every name equal to 0 takes the switch's default, UserLogin.
    /// </summary>
    public enum CESEnum_UserFilterType 
    {
        userName=1,
        mobilePhone,
        email,
        openId,

        // ObmeNix's spellings: by login (0 falls back to it), by mobile phone, by the mini program's open id.
        USER_LOGIN = 0, UserLogin = 0, Mobile = mobilePhone, Cm = openId,
        // EsWeb's LDAP import: a directory user by login.
        eCESEnum_UserLDUser = 0,
    }
