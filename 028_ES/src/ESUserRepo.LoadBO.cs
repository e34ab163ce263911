/*
 * Copies user records between this repository's tables and ESUser objects, in both directions.
 * getBoClone reads one row of MainTable into a new ESUser. It then always adds org data, and by
 * its flags adds rights, recent templates, shortcuts, charged departments and options, each from
 * sub-table rows located for that same row through LocateInSubTable. GetBO_ uses it on row 0 to
 * set the current user. setWithBO goes the other way: it writes an ESUser into MainTable,
 * ES_UserMgr, ES_ImUser and, on request, ES_UserRegInfo, locating the stored rows by the id, name
 * and login captured at load, then calls InitOptionData (when asked) and InitRoleData.
 * setDefaultOption fills a user's options from the system home settings, which are loaded once and
 * cached in m_Home.
 */
using ESBasic;
using System;
using System.Collections.Generic;
using System.Linq;

public partial class ESUserRepo : BOSet
{
    /// <summary>
    /// Home settings read by setDefaultOption; loaded on first use through a new ESHomeRepo and
    /// reused for every later reset on this instance.
    /// </summary>
    private ESHome m_Home;

    /// <summary>
    ///     获取信息
    /// </summary>
    /// <param name="nIndex"></param>
    /// <param name="bRightInfo"></param>
    /// <param name="bRecent"></param>
    /// <param name="bChargeDept"></param>
    /// <param name="bOption"></param>
    /// <returns></returns>
    private ESUser getBoClone(int nIndex = 0, bool bRightInfo = false,
        bool bRecent = false,
        bool bChargeDept = false,
        bool bOption = false)
    {
        // Builds a user from row nIndex of MainTable. Each optional flag pulls one more group of
        // sub-table data located for that same row, so callers load only what they ask for.
        // Integer flag columns turn into true only when they hold exactly 1; 0, 2 or any other
        // value reads as false.
        var boClone = new ESUser();

        //在数据库中存储的原值，用于保存时定位记录！
        boClone.ExistsInDB = true;
        boClone.Id = MainTable.GetFldValue<Int32>("UserId", nIndex);

        boClone.UType = (CESEnum_UserType)MainTable.GetFldValue<Int32>("UType", nIndex);
        boClone.BuiltIn = (MainTable.GetFldValue<Int32>("BuiltIn", nIndex) == 1);
        boClone.DeptId = MainTable.GetFldValue<Int32>("DeptId", nIndex);
        boClone.DeptName = MainTable.GetFldValue<string>("DeptName", nIndex);
        boClone.DeptNo = MainTable.GetFldValue<string>("DeptNo", nIndex);
        boClone.DeptFullName = MainTable.GetFldValue<string>("DeptFullName", nIndex);
        boClone.DeptPath = MainTable.GetFldValue<string>("Path", nIndex);
        boClone.FirstName = MainTable.GetFldValue<string>("FirstName", nIndex);
        boClone.LastName = MainTable.GetFldValue<string>("LastName", nIndex);
        boClone.Name = MainTable.GetFldValue<string>("UserName", nIndex);        
        boClone.DispName = MainTable.GetFldValue<string>("DispName", nIndex);        
        boClone.Login = MainTable.GetFldValue<string>("UserLogin", nIndex);
        // The password hash and P2 go into internal fields and are written back unchanged by
        // setWithBO, which also copies them into ES_ImUser and ES_UserRegInfo.
        boClone._pwdHash = MainTable.GetFldValue<string>("UserPwd", nIndex);
        boClone.PwdType = (CESEnum_PwdType)MainTable.GetFldValue<Int32>("PwdType", nIndex);
        boClone._pwd = MainTable.GetFldValue<string>("P2", nIndex);        
        boClone.MobilePhone = MainTable.GetFldValue<string>("MobilePhone", nIndex);        
        boClone.Email = MainTable.GetFldValue<string>("Email", nIndex);
        boClone.PwdDate = MainTable.GetFldValue<DateTime>("PwdDate", nIndex);
        boClone.AccState = MainTable.GetFldValue<Int32>("AccState", nIndex);
        boClone.RegState = (CESEnum_UserRegState)MainTable.GetFldValue<Int32>("RegState", nIndex);

        boClone.Domain = MainTable.GetFldValue<string>("Domain", nIndex);
        boClone.LdDn = MainTable.GetFldValue<string>("LdDn", nIndex);        
        boClone.IpList = MainTable.GetFldValue<string>("IpList", nIndex);
        boClone.MacList = MainTable.GetFldValue<string>("MacList", nIndex);
        boClone.SynLogin = (MainTable.GetFldValue<Int32>("SynLogin", nIndex) == 1);
        boClone.IsOuter = (MainTable.GetFldValue<Int32>("IsOuter", nIndex) == 1);
        boClone.SleepMn = MainTable.GetFldValue<Int32>("SleepMn", nIndex);        
        boClone.MailAccount = MainTable.GetFldValue<string>("MailAccount", nIndex);
        boClone.MailAccountPwd = MainTable.GetFldValue<string>("MailAccountPwd", nIndex);        
        boClone.AccessToken = MainTable.GetFldValue<string>("AccessToken", nIndex);

        // OuterInfo is dereferenced with no null check, so a new ESUser must already carry one.
        boClone.OuterInfo.Company = MainTable.GetFldValue<string>("OCompany", nIndex);
        boClone.OuterInfo.Address = MainTable.GetFldValue<string>("OAddress", nIndex);
        boClone.OuterInfo.Zipcode = MainTable.GetFldValue<string>("OZipcode", nIndex);
        boClone.OuterInfo.Telephone = MainTable.GetFldValue<string>("OTelephone", nIndex);

        boClone.PwdNoChange = (MainTable.GetFldValue<Int32>("PwdNoChange", nIndex) == 1);
        boClone.UseOtpAuth = (MainTable.GetFldValue<Int32>("UseOtpAuth", nIndex) == 1);
        boClone.OtpTokenId = MainTable.GetFldValue<string>("OtpTokenId", nIndex);
        boClone.NoAgent = (MainTable.GetFldValue<Int32>("NoAgent", nIndex) == 1);
        
        boClone.RoleNames = this.MainTable.GetFldValue<string>("RoleNames", nIndex);
        //1.59
        string sLoginCheckType = MainTable.GetFldValue<string>("LoginCheckType", nIndex);
        // LoginCheckType holds digit codes, and each flag is true when its digit appears anywhere
        // in the string. Example: "0,2" sets CheckGeneral and CheckFpOnly and leaves CheckLoginFp
        // false. getLoginCheckType writes the same form back.
        boClone.CheckGeneral = (sLoginCheckType.IndexOf("0") >= 0);
        boClone.CheckLoginFp = (sLoginCheckType.IndexOf("1") >= 0);
        boClone.CheckFpOnly = (sLoginCheckType.IndexOf("2") >= 0);
        //End
        boClone.FpGathered = (MainTable.GetFldValue<Int32>("FpGathered", nIndex) == 1);
        boClone.SmsVerify = (MainTable.GetFldValue<Int32>("SmsVerify", nIndex) == 1);
        boClone.SmsVCode = MainTable.GetFldValue<string>("SmsVCode", nIndex);
        boClone.SmsVCodeTime = MainTable.GetFldValue<DateTime>("SmsVCodeTime", nIndex);
        boClone.EmailVerify = MainTable.GetFldValue<Int32>("EmailVerify", nIndex) == 1;
        boClone.EmailVCode = MainTable.GetFldValue<string>("EmailVCode", nIndex);
        boClone.EmailVCodeTime = MainTable.GetFldValue<DateTime>("EmailVCodeTime", nIndex);


        // setWithBO writes NULL for LstLoginTime, LockDate and SmsVCodeTime when they equal
        // 1899-12-30, so that date is the value these members must hold to mean "no date".
        boClone.LstLoginTime = MainTable.GetFldValue<DateTime>("LstLoginTime", nIndex);
        boClone.LockDate = MainTable.GetFldValue<DateTime>("LockDate", nIndex);
        boClone.WxAccount = MainTable.GetFldValue<string>("WxAccount", nIndex);
        boClone.ExitOnNewLogin = (MainTable.GetFldValue<Int32>("ExitOnNewLogin", nIndex) == 1);
        boClone.OrdNum = MainTable.GetFldValue<int>("OrdNum", nIndex);
        boClone.WxUserId = this.MainTable.GetFldValue<string>("WxUserId", nIndex);
        boClone.DingUserId = this.MainTable.GetFldValue<string>("DingUserId", nIndex);
        boClone.FsUserId = this.MainTable.GetFldValue<string>("FsUserId", nIndex);
        boClone.OpenId = this.MainTable.GetFldValue<string>("OpenId", nIndex);

        // Snapshot of the key values as loaded. setWithBO passes them as the original values for
        // UserId, UserName and UserLogin, and builds the old IM id from _originalLogin, so a
        // changed id, name or login still locates the stored rows.
        boClone._originalId = boClone.Id;
        boClone._originalName = boClone.Name;
        boClone._originalLogin = boClone.Login;

        boClone.LinkId = MainTable.GetFldValue<int>("LinkId", nIndex);
        // Org lookup runs for every load, unlike the flagged sections below.
        getOrgId(ref boClone, nIndex);
        // A section that is not requested is not touched at all, so those members keep whatever a
        // new ESUser starts with.
        if (bRightInfo)
        {
            getRightInfo(ref boClone, nIndex);
        }
        if (bRecent)
        {
            getRecentFillTmps(ref boClone, nIndex);
            getRecentDgnTmps(ref boClone, nIndex);
            getShortCuts(ref boClone, nIndex);
        }
        if (bChargeDept)
        {
            getChargeDeptIds(ref boClone, nIndex);
        }
        if (bOption)
        {
            getOption(ref boClone, nIndex);
        }

        return boClone;
    }

    /// <summary>
    /// 7.0
    /// </summary>
    /// <param name="boClone"></param>
    /// <param name="nIndex"></param>
    private void loadAuthList(ref ESUser boClone, int nIndex)
    {
        // Reads every row of the sub-table, not only rows located for nIndex, and appends one
        // UserAuth per row to AuthList without clearing it first.
        BOTable tb = this.SubTable("ES_v_BoAclUser_0");
        UserAuth ua;
        for (int i = 0; i < tb.RecordNum; i++)
        {
            ua = new UserAuth();

            ua.C = tb.GetFldValue<int>("C", i) == 1;
            ua.U = tb.GetFldValue<int>("U", i) == 1;
            ua.D = tb.GetFldValue<int>("D", i) == 1;

            ua.R = tb.GetFldValue<int>("R", i) == 1;

            ua.Prt = tb.GetFldValue<int>("Prt", i) == 1;
            ua.SaveLocal = tb.GetFldValue<int>("SaveLocal", i) == 1;
            ua.Export = tb.GetFldValue<int>("Export", i) == 1;

            ua.CreateWord = tb.GetFldValue<int>("CreateWord", i) == 1;

            // The stored columns are named Lock and Unlock; they map to CanLock and CanUnlock.
            ua.CanLock = tb.GetFldValue<int>("Lock", i) == 1;
            ua.CanUnlock = tb.GetFldValue<int>("Unlock", i) == 1;

            ua.CanWatchWfProc = (tb.GetFldValue<int>("CanWatchWfProc", i) == 1);

            ua.ObjName = tb.GetFldValue<string>("ObjName", i);
            ua.ObjType = (CESEnum_objType)tb.GetFldValue<int>("ObjType", i);

            ua.UserId = tb.GetFldValue<int>("UserId", i);

            boClone.AuthList.Add(ua);
        }
    }

    private void getRightInfo(ref ESUser boClone, int nIndex = 0)
    {
        string key = "ES_v_UserSysRole";
        // LocateInSubTable hands back the located rows as comma-separated row indices, or "" when
        // there are none. Only the first located row is used here; with no row the rights flags
        // stay as they were.
        string rows = LocateInSubTable(key, nIndex);
        if (rows == "") return;
        int n = Int32.Parse(rows.Split(',')[0]);

        BOTable tb = this.SubTable(key);

        boClone.IsAdministrator = tb.GetFldValue<Int32>("IsAdmin", n) == 1;
        // IsAdministrator implies every other right: a row with IsAdmin = 1 and IsDBAdmin = 0
        // still gives IsDBAdmin true. It is set first so that the lines below can read it.
        boClone.IsDesigner = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsDesigner", n) == 1;
        boClone.IsOwner = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsOwner", n) == 1;
        boClone.IsDeptAdmin = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsDeptAdmin", n) == 1;
        boClone.IsProcAdmin = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsProcAdmin", n) == 1;
        boClone.IsNoticeAdmin = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsNoticeAdmin", n) == 1;
        boClone.IsAuthAdmin = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsAuthAdmin", n) == 1;
        boClone.IsDocAdmin = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsDocAdmin", n) == 1;
        boClone.IsDocUser = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsDocUser", n) == 1;
        boClone.IsDBAdmin = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsDBAdmin", n) == 1;
        boClone.IsLogAdmin = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsLogAdmin", n) == 1;
        
        boClone.IsNfsAdmin = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsNFSAdmin", n) == 1;//7.0
        boClone.IsDeptNfsAdmin = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsDeptNFSAdmin", n) == 1;//7.0
        boClone.IsAIUser = boClone.IsAdministrator || tb.GetFldValue<Int32>("IsAIUser", n) == 1;//7.0
    }

    private void getOrgId(ref ESUser boClone, int nIndex)
    {
        string key = "ES_v_DeptOrg";
        string rows = LocateInSubTable(key, nIndex);
        // With no located org rows, the org members keep their defaults.
        if (rows == "") return;

        int n = 0;

        BOTable tb = this.SubTable(key);

        List<Tuple<int, string,int>> list = new List<Tuple<int, string, int>>();
        // Collects (OrgId, OrgPath, row index) for each located row so that one row can be chosen
        // by path.
        foreach (string s in rows.Split(','))
        {
            n = int.Parse(s);            
            
            list.Add(new Tuple<int, string, int>(tb.GetFldValue<int>("OrgId", n), tb.GetFldValue<string>("OrgPath", n),n));
        }
        
        // Sorts by OrgPath with string.Compare and takes the last entry, so the greatest path
        // wins. Example: "/1/" and "/1/4/" share a prefix, the longer one sorts later, and its row
        // supplies the org fields. A null path sorts first.
        list.Sort((a, b) =>string.Compare(a.Item2,b.Item2));

        n = list.Last().Item3;

        // Re-reads all four org fields from the chosen row index n.
        boClone.OrgId = tb.GetFldValue<Int32>("OrgId", n);        
        boClone.OrgNo = tb.GetFldValue<string>("OrgNo", n);
        boClone.OrgName = tb.GetFldValue<string>("OrgName", n);
        boClone.OrgFullName = tb.GetFldValue<string>("OrgFullName", n);
    }


    /// <summary>
    ///     获取最近使用工作，首页，关联分发工作等
    /// </summary>
    /// <param name="boClone"></param>
    /// <param name="nIndex"></param>
    private void getRecentDgnTmps(ref ESUser boClone, int nIndex = 0)
    {
        string key = "ES_v_RecentOpenTmp";
        string rows = LocateInSubTable(key, nIndex);
        // An empty result is stored explicitly, so a reused ESUser keeps no earlier list.
        if (rows == "")
        {
            boClone.RecentDgnTmps = "";
            return;
        }

        var tb = this.SubTable(key);
        // Stored as "ids|names": the RtId list and the RtName list of the located rows, each built
        // with LinkFldValue using ",", joined by a single "|".
        boClone.RecentDgnTmps = tb.LinkFldValue("RtId", rows, ",") + "|" + tb.LinkFldValue("RtName", rows, ",");


        return;
    }
    private void getRecentFillTmps(ref ESUser boClone, int nIndex = 0)
    {
        string str = "";
        // The string overload does the lookup; this wrapper only stores its result on the user.
        getRecentFillTmps(ref str, nIndex);
        //2.2
        boClone.RecentFillTmps = str;
    }

    /// <summary>
    /// Same "ids|names" build as getRecentDgnTmps, but over ES_v_RecentNewCase, returned through
    /// the ref string.
    /// </summary>
    private void getRecentFillTmps(ref string s, int nIndex = 0)
    {
        string key = "ES_v_RecentNewCase";
        string rows = LocateInSubTable(key, nIndex);
        if (rows == "")
        {
            s = "";
            return;
        }

        var tb = this.SubTable(key);
        s = tb.LinkFldValue("RtId", rows, ",") + "|" + tb.LinkFldValue("RtName", rows, ",");
    }


    /// <summary>
    ///     获取最近使用工作，首页，关联分发工作等
    /// </summary>
    /// <param name="boClone"></param>
    /// <param name="nIndex"></param>
    private void getShortCuts(ref ESUser boClone, int nIndex = 0)
    {
        // Shortcuts use the same "ids|names" form, taken from ES_NewRepBar rows located for this
        // user.
        string key = "ES_NewRepBar";
        string rows = LocateInSubTable(key, nIndex);
        if (rows == "")
        {
            boClone.ShortCuts = "";
            return;
        }

        var tb = SubTable(key);
        boClone.ShortCuts = tb.LinkFldValue("RtId", rows, ",") + "|" + tb.LinkFldValue("RtName", rows, ",");

        return;
    }

    private void getChargeDeptIds(ref ESUser boClone, int nIndex = 0)
    {
        string key = "ES_v_DeptAdmin";
        string rows = LocateInSubTable(key, nIndex);
        if (rows == "")
        {
            boClone.ChargeDeptIds = "";
            return;
        }

        var tb = SubTable(key);
        // Only department ids are linked, with no "|names" part, unlike the recent lists.
        boClone.ChargeDeptIds = tb.LinkFldValue("DeptId", rows, ",");
    }


    private void getOption(ref ESUser boClone, int nIndex)
    {
        string key = "ES_UserOption";
        string rows = LocateInSubTable(key, nIndex);
        // With no option row, Options stays as it was; only the first located row is read.
        if (rows == "") return;
        int n = Int32.Parse(rows.Split(',')[0]);

        var tb = this.SubTable(key);
        // A fresh CESType_UserOption replaces Options as a whole, so any member not read below
        // takes that type's defaults rather than the user's earlier values.
        var option = new CESType_UserOption();

        option.DftRtId = tb.GetFldValue<string>("DftRtId", n);
        option.DftWin = tb.GetFldValue<int>("DftWin", n);
        option.MoveDirect = tb.GetFldValue<int>("MoveDirect", n);

        option.UseDateObj = tb.GetFldValue<int>("UseDateObj", n) == 1;
        option.UseTreeObj = tb.GetFldValue<int>("UseTreeObj", n) == 1;
        option.UsePicObj = tb.GetFldValue<int>("UsePicObj", n) == 1;

        option.TimeOnWork = (tb.GetFldValue<int>("TimeOnWork", n) == 1);
        option.TimeOnReport = (tb.GetFldValue<int>("TimeOnReport", n) == 1);

        option.ShowField = tb.GetFldValue<string>("ShowField", n);

        option.QryAutoFill = (tb.GetFldValue<int>("QryAutoFill", n) == 1);
        option.WaQuicken = (tb.GetFldValue<int>("WaQuicken", n) == 1);

        // Enum members are cast straight from stored integers, with no range check.
        option.ShowDoneWi = (CESEnum_ShowDoneWi)tb.GetFldValue<int>("ShowDoneWi", n);
        option.WiDateUnit = (CESEnum_TimeUnit)tb.GetFldValue<int>("WiDateUnit", n);
        option.WiDateNum = tb.GetFldValue<int>("WiDateNum", n);

        option.MultiPage = (tb.GetFldValue<int>("MultiPage", n) == 1);
        option.PageSize = tb.GetFldValue<int>("PageSize", n);
        option.DftBanner = tb.GetFldValue<int>("DftBanner", n);

        option.DisplayHomePage = (tb.GetFldValue<int>("DisplayHomePage", n) == 1);//3.1
        option.DisplayTitleBar = (tb.GetFldValue<int>("DisplayTitleBar", n) == 1);
        option.PrimaryTitle = tb.GetFldValue<string>("PrimaryTitle", n);
        option.PrimaryContentType = (CESEnum_UserContentType)tb.GetFldValue<int>("PrimaryContentType", n);
        option.PrimaryContent = tb.GetFldValue<int>("PrimaryContent", n);
        option.DisplayAssistant = (tb.GetFldValue<int>("DisplayAssistant", n) == 1);
        option.AssistantTitle = tb.GetFldValue<string>("AssistantTitle", n);
        option.AssistantContentType = (CESEnum_UserContentType)tb.GetFldValue<int>("AssistantContentType", n);
        option.AssistantContent = tb.GetFldValue<int>("AssistantContent", n);

        option.TodoOrderBy = tb.GetFldValue<int>("TodoOrderBy", n);
        option.TodoOrd = tb.GetFldValue<int>("TodoOrd", n);

        option.DataOption = tb.GetFldValue<string>("DataOption", n);

        option.ShowSubDirFile = tb.GetFldValue<int>("ShowSubDirFile", n) == 1;

        option.ShowRecentUse = tb.GetFldValue<int>("ShowRecentUse", n) == 1;
        option.RecentUseNum = tb.GetFldValue<int>("RecentUseNum", n);
        option.ShowTodo = tb.GetFldValue<int>("ShowTodo", n) == 1;
        option.ShowDoing = tb.GetFldValue<int>("ShowDoing", n) == 1;
        option.ShowOffLineFillIn = tb.GetFldValue<int>("ShowOffLineFillIn", n) == 1;//1.59
        option.ShowQuickFillInWeb = tb.GetFldValue<int>("ShowQuickFillInWeb", n) == 1;
        option.MbFirstPage = (CESEnum_MbFirstPage)tb.GetFldValue<int>("MbFirstPage", n);//3.1
        option.NoticeByMail = (tb.GetFldValue<int>("NoticeByMail", n) == 1);
        option.NoticeBySm = (tb.GetFldValue<int>("NoticeBySm", n) == 1);
        option.NoticeByIm = (tb.GetFldValue<int>("NoticeByIm", n) == 1);
        option.GridStyle = tb.GetFldValue<string>("GridStyle", n);
        option.CloseBookAutoRefresh = (tb.GetFldValue<int>("CloseBookAutoRefresh", n) == 1);//3.4

        boClone.Options = option;
    }

    /// <summary>
    ///     获取查询清单
    /// </summary>
    protected override void GetBO_()
    {
        // Loads row 0 with every optional flag left false, so m_oCurUser gets the main fields and
        // org data only, with no rights, recent lists, charged departments or options.
        m_oCurUser = getBoClone();
    }


    /// <summary>
    /// Inverse of the parsing in getBoClone. Set flags are joined with commas in the order 0, 1, 2:
    /// all three give "0,1,2", and CheckLoginFp plus CheckFpOnly give "1,2". With none set it
    /// returns "0", so such a user reads back with CheckGeneral true.
    /// </summary>
    private string getLoginCheckType(ESUser boClone)
    {
        string ls = "";
        if (boClone.CheckGeneral)
            ls = "0";

        if (boClone.CheckLoginFp)
        {
            if (ls != "")
                ls = ls + ",";
            ls = ls + "1";
        }

        if (boClone.CheckFpOnly)
        {
            if (ls != "")
                ls = ls + ",";
            ls = ls + "2";
        }

        if (ls == "")
            ls = "0";

        return ls;
    }

    /// <summary>
    ///     数据库中更新
    /// </summary>
    /// <param name="boClone"></param>
    /// <param name="bUpdateRight"></param>
    private void setWithBO(ESUser boClone, bool bUpdateRight = false, bool bUpdateMgr = false, int nIndex = 0, bool resetPwd = false, bool bUpdateOption = false)
    {
        // IM ids have the form login@database. The old id uses the login captured at load, so a
        // login change moves the ES_ImUser row instead of missing it.
        string sImId = boClone.Login + "@" + this.m_oConnState.db;
        string sOldImId = boClone._originalLogin + "@" + this.m_oConnState.db;

        // The three-value overload takes the new value, the original value that locates the stored
        // record, and the row.
        MainTable.SetFldValue("UserId", boClone.Id, boClone._originalId, nIndex);
        MainTable.SetFldValue("UType", boClone.UType, nIndex);//2.2
        MainTable.SetFldValue("BuiltIn", boClone.BuiltIn ? 1 : 0, nIndex);//2.3
        MainTable.SetFldValue("DeptId", boClone.DeptId, nIndex);
        MainTable.SetFldValue("FirstName", boClone.FirstName, nIndex);
        MainTable.SetFldValue("LastName", boClone.LastName, nIndex);
        MainTable.SetFldValue("UserName", boClone.Name, boClone._originalName, nIndex);
        MainTable.SetFldValue("DispName", boClone.DispName, nIndex);//7.0
        MainTable.SetFldValue("UserLogin", boClone.Login, boClone._originalLogin, nIndex);
        MainTable.SetFldValue("UserPwd", boClone._pwdHash, nIndex); 
        MainTable.SetFldValue("PwdType", boClone.PwdType, nIndex);//3.3
        MainTable.SetFldValue("P2", boClone._pwd, nIndex);//5.1
        MainTable.SetFldValue("MobilePhone", boClone.MobilePhone, nIndex);//3.1
        MainTable.SetFldValue("Email", boClone.Email, nIndex);
        MainTable.SetFldValue("AccState", boClone.AccState, nIndex);
        MainTable.SetFldValue("RegState", boClone.RegState, nIndex);

        MainTable.SetFldValue("Domain", boClone.Domain, nIndex);
        MainTable.SetFldValue("LdDn", boClone.LdDn, nIndex);
        MainTable.SetFldValue("IpList", boClone.IpList, nIndex);
        MainTable.SetFldValue("MacList", boClone.MacList, nIndex);
        MainTable.SetFldValue("SynLogin", boClone.SynLogin ? 1 : 0, nIndex);//1.419
        MainTable.SetFldValue("ExitOnNewLogin", boClone.ExitOnNewLogin ? 1 : 0, nIndex);//1.419
        MainTable.SetFldValue("IsOuter", boClone.IsOuter ? 1 : 0, nIndex);

        MainTable.SetFldValue("OCompany", boClone.OuterInfo.Company, nIndex);
        MainTable.SetFldValue("OAddress", boClone.OuterInfo.Address, nIndex);
        MainTable.SetFldValue("OZipcode", boClone.OuterInfo.Zipcode, nIndex);
        MainTable.SetFldValue("OTelephone", boClone.OuterInfo.Telephone, nIndex);

        MainTable.SetFldValue("PwdNoChange", boClone.PwdNoChange ? 1 : 0, nIndex);
        MainTable.SetFldValue("UseOtpAuth", boClone.UseOtpAuth ? 1 : 0, nIndex);
        MainTable.SetFldValue("OtpTokenId", boClone.OtpTokenId, nIndex);
        MainTable.SetFldValue("NoAgent", boClone.NoAgent ? 1 : 0, nIndex);

        MainTable.SetFldValue("ImId", sImId, nIndex);//1.418
        MainTable.SetFldValue("RoleNames", boClone.RoleNames, nIndex);

        //1.59
        MainTable.SetFldValue("LoginCheckType", this.getLoginCheckType(boClone), nIndex);

        MainTable.SetFldValue("SmsVerify", (boClone.SmsVerify ? 1 : 0), nIndex);
        MainTable.SetFldValue("SmsVCode", boClone.SmsVCode, nIndex);
        MainTable.SetFldValue("EmailVerify", boClone.EmailVerify ? 1 : 0, nIndex);
        MainTable.SetFldValue("EmailVCode", boClone.EmailVCode, nIndex);
        //End
        MainTable.SetFldValue("WxAccount", boClone.WxAccount, nIndex);
        MainTable.SetFldValue("OrdNum", boClone.OrdNum, nIndex);
        MainTable.SetFldValue("WxUserId", boClone.WxUserId, nIndex);
        MainTable.SetFldValue("DingUserId", boClone.DingUserId, nIndex);
        MainTable.SetFldValue("FsUserId", boClone.FsUserId, nIndex);
        MainTable.SetFldValue("OpenId", boClone.OpenId, nIndex);

        MainTable.SetFldValue("LinkId", boClone.LinkId, nIndex);

        MainTable.SetFldValue("MailAccount", boClone.MailAccount, nIndex);//7.0
        MainTable.SetFldValue("MailAccountPwd", boClone.MailAccountPwd, nIndex);//7.0

        MainTable.SetFldValue("FpGathered", boClone.FpGathered ? 1 : 0, nIndex);

        // When the object carries an access token, the stored AccessToken is set to empty; when it
        // carries none, the field is not written at all.
        if (!string.IsNullOrEmpty(boClone.AccessToken))
            MainTable.SetFldValue("AccessToken", "", nIndex);

        // Reset path: LockDate, SmsVCodeTime and LstLoginTime are written as NULL and PwdDate gets
        // the current time, so the object's own values for these four are ignored.
        if (resetPwd)
        {
            MainTable.SetFldValue("LockDate", null, nIndex, false, null, Enum_FldValueState.isNull);//1.61
            MainTable.SetFldValue("SmsVCodeTime", null, nIndex, false, null, Enum_FldValueState.isNull);
            MainTable.SetFldValue("LstLoginTime", null, nIndex, false, null, Enum_FldValueState.isNull);
            MainTable.SetFldValueCurrentTime("PwdDate", nIndex);
        }
        else
        {
            // Otherwise the object's PwdDate is kept. LstLoginTime, SmsVCodeTime and LockDate are
            // each written as NULL when they equal 1899-12-30, which the code treats as empty, and
            // as the date itself otherwise.
            MainTable.SetFldValue("PwdDate", boClone.PwdDate, nIndex);
            //2.1
            if (boClone.LstLoginTime == new DateTime(1899, 12, 30))//为空
                MainTable.SetFldValue("LstLoginTime", null, nIndex, false, null, Enum_FldValueState.isNull);
            else
                MainTable.SetFldValue("LstLoginTime", boClone.LstLoginTime, nIndex);
            //3.3修复SQL2014
            if (boClone.SmsVCodeTime == new DateTime(1899, 12, 30))//为空
                MainTable.SetFldValue("SmsVCodeTime", null, nIndex, false, null, Enum_FldValueState.isNull);
            else
                MainTable.SetFldValue("SmsVCodeTime", boClone.SmsVCodeTime, nIndex);
            if (boClone.LockDate == new DateTime(1899, 12, 30))//为空
                MainTable.SetFldValue("LockDate", null, nIndex, false, null, Enum_FldValueState.isNull);
            else
                MainTable.SetFldValue("LockDate", boClone.LockDate, nIndex);
        }

        // Defaults must be copied into Options before InitOptionData runs, or a reset would save
        // the user's old options.
        if (resetPwd) setDefaultOption(ref boClone);

        // Option rows are written only on a reset or when bUpdateOption is set; otherwise stored
        // options are left alone.
        if (resetPwd || bUpdateOption) InitOptionData(boClone.Options, boClone.Id, nIndex);

        //管理员
        var tb = this.SubTable("ES_UserMgr");
        // UserId in ES_UserMgr is always rekeyed, even when bUpdateMgr is false, so an id change
        // also reaches the manager row.
        tb.SetFldValue("UserId", boClone.Id, boClone._originalId, nIndex);
        if (bUpdateMgr)
        {
            tb.SetFldValue("MgrType", boClone.UserMgr.MgrType, nIndex);//2.2
            tb.SetFldValue("RoleId", boClone.UserMgr.RoleId, nIndex);
            tb.SetFldValue("DeptId", boClone.UserMgr.DeptId, nIndex);
            tb.SetFldValue("MgrId", boClone.UserMgr.MgrId, nIndex);
        }

        //1.418
        tb = SubTable("ES_ImUser");
        // The IM row is located by the old IM id and moved to the new one, along with the new and
        // original user id.
        tb.SetFldValue("ImId", sImId, sOldImId, nIndex);
        tb.SetFldValue("ESUserId", boClone.Id, boClone._originalId, nIndex);
        tb.SetFldValue("Pwd", boClone._pwdHash, nIndex);
        tb.SetFldValue("PwdType", boClone.PwdType, nIndex);
        // AppId is passed as both the new and the original value, taken from the current
        // connection's login info.
        tb.SetFldValue("AppId", this.m_oConnState.loginInfo.appId, this.m_oConnState.loginInfo.appId, nIndex);
        //End


        if (bUpdateRight)
        {
            // Registration info is written only when bUpdateRight is set.
            tb = this.SubTable("ES_UserRegInfo");
            tb.SetFldValue("UserId", boClone.Id, boClone._originalId, nIndex);
            tb.SetFldValue("RegState", boClone.RegState, nIndex);
            tb.SetFldValue("IsOuter", boClone.IsOuter ? 1 : 0, nIndex);

            // RegTime gets the database's own system-time expression, marked plainText, so it is
            // written as SQL text rather than as a quoted value.
            tb.SetFldValue("RegTime", this.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), nIndex, false, null, Enum_FldValueState.plainText);
            tb.SetFldValue("UserName", boClone.Name, nIndex);
            tb.SetFldValue("UserLogin", boClone.Login, nIndex);
            tb.SetFldValue("UserPwd", boClone._pwdHash, nIndex);
            tb.SetFldValue("PwdType", boClone.PwdType, nIndex);
            tb.SetFldValue("P2", boClone._pwd, nIndex);
            tb.SetFldValue("DeptName", boClone.DeptName, nIndex);
            tb.SetFldValue("MobilePhone", boClone.MobilePhone, nIndex);
            tb.SetFldValue("Email", boClone.Email, nIndex);
            tb.SetFldValue("UserDesc", boClone.UserDesc, nIndex);
        }

        // Role data is always written last, after every table value for this user has been set.
        InitRoleData(boClone);
    }

    /// <summary>
    ///     用系统首页设置初始化用户选项
    /// </summary>
    /// <param name="boClone"></param>
    private void setDefaultOption(ref ESUser boClone)
    {
        // The first call connects a new ESHomeRepo with the current connection state and caches
        // its result; later resets reuse it.
        if (m_Home == null)
        {
            var homeRepo = new ESHomeRepo();
            homeRepo.Connect(m_oConnState, "", "");
            m_Home = homeRepo.GetOne(true, false);
        }

        var uiOption = m_Home.UiOption;
        // Only these listed members are copied from the home settings; every other option keeps
        // the value it already had on the user.
        boClone.Options.TodoOrd = uiOption.TodoOrd;
        boClone.Options.TodoOrderBy = uiOption.TodoOrderBy;
        boClone.Options.MultiPage = uiOption.MultiPage;
        boClone.Options.PageSize = uiOption.PageSize;
        boClone.Options.ShowDoneWi = uiOption.ShowDoneWi;
        boClone.Options.WiDateUnit = uiOption.WiDateUnit;
        boClone.Options.WiDateNum = uiOption.WiDateNum;
        boClone.Options.ShowRecentUse = uiOption.ShowRecentUse;
        boClone.Options.RecentUseNum = uiOption.RecentUseNum;
        // The home setting stores this as an integer, so only 1 maps to true.
        boClone.Options.ShowOffLineFillIn = (uiOption.ShowOffLineFillIn == 1);
        boClone.Options.MbFirstPage = uiOption.MbFirstPage;
        boClone.Options.UseDateObj = uiOption.UseDateObj;
        boClone.Options.UseTreeObj = uiOption.UseTreeObj;
        boClone.Options.UsePicObj = uiOption.UsePicObj;
        boClone.Options.CloseBookAutoRefresh = uiOption.CloseBookAutoRefresh;
        boClone.Options.DftBanner = uiOption.DftBanner;
        boClone.Options.DftRtId = uiOption.DftRtId;
    }

}
