/*
 * Keeps a user's extra properties and their pictures, walks manager links, gathers fingerprint
 * templates for login matching, handles verification codes for password reset, checks an import
 * batch in a scratch table, and copies users between the application databases and the global
 * ESSystem database. Several writes run inside the repository's own transaction through
 * BeginTrans, CommitTrans and EndTrans, with a savepoint flag passed by reference, and GetTable
 * joins its table to that same transaction. Cross-database work opens a fresh ESUserRepo per
 * database with Connect and saves through it, while OtherAppDbs supplies the databases other than
 * the current one. SetVerCode has to run before ResetPwd on the same instance, because it stores
 * the validity period that the mail carries. Registration audit and the recycle bin move rows
 * between ES_UserRegInfo, ES_UserRegInfoHis and ES_User with plain SQL.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using CLDBCommon;
using Newtonsoft.Json;

/// <summary>
/// 用户数据访问类
/// </summary>
public partial class ESUserRepo : BOSet
{
    /// <summary>
    /// Writes the 50 extra-property columns of user p_iUserId into ES_UserAddProp, first storing
    /// picture files for columns whose setting is a picture; returns false with the error recorded
    /// on failure. When p_oDba is given, the work joins that accessor's transaction before
    /// BeginTrans, so it commits or rolls back together with the caller's work.
    /// </summary>
    private bool SetAddProp(CESType_UserAddProp p_vt, int p_iUserId, ESAddPropSettings p_oAPSettings, bool p_blnIsNew, IDBAccessor p_oDba = null)
    {
        bool blnSavePoint = false;

        try
        {
            if (p_oDba != null) JoinTrans(p_oDba);
            BeginTrans(ref blnSavePoint);

            int i = 0;
            string strV;
            string strKeyFld = "UserId";
            object objV;
            ESAddPropSetting oAPS;

            List<CESType_PicOrLinkInfo> lstNeedSavePicOrLinks = new List<CESType_PicOrLinkInfo>();
            CESType_PicOrLinkInfo tagPicOrLinkInfo;

            string vstrFileName = "", vstrJustFileName = "";
            bool blnIsValidPath;
            // GetTable also sets strKeyFld to "UserId" plus only the columns a setting defines,
            // and that list is what Add2DB or Update2DB writes below.
            BOTable oTable = GetTable(p_oAPSettings, ref strKeyFld);

            // 如果有指定是更新还是新增，则以指定为准（数据转换时用的）
            if (!p_blnIsNew)
            {
                // Even when the caller asks for an update, the row is looked up first: a failed
                // query throws into the catch, and with no row found p_blnIsNew becomes true so
                // the save inserts instead. Example: user 12 with no ES_UserAddProp row and
                // p_blnIsNew false ends in Add2DB.
                oTable.SetFilter("UserId", p_iUserId);
                if (!oTable.GetOne())
                {
                    ThrowError(oTable.ErrInfo);
                }
                p_blnIsNew = oTable.RecordNum == 0;
                // The lookup's filter and values are cleared so they don't carry into the row
                // being built.
                oTable.ClearValuesAndFilter();
            }

            oTable.SetFldValue("UserId", p_iUserId, p_iUserId);

            // Columns are named APF01 to APF50, the number padded to two digits: i = 7 gives
            // "APF07".
            for (i = 1; i <= 50; i++)
            {
                strV = "APF" + i.ToString().PadLeft(2, '0');
                blnIsValidPath = true;
                objV = p_vt.List[strV];
                oAPS = p_oAPSettings.Item(strV);
                // Only columns whose setting has the picture base type take this path; every other
                // value is written as it came from p_vt.List.
                if ((oAPS != null) && (oAPS.BaseType == CESEnum_BaseType.esBaseTypePic))
                {
                    tagPicOrLinkInfo = new CESType_PicOrLinkInfo();
                    if (objV == null)
                    {
                        // 如果该目录之前有图片，则会删除
                        tagPicOrLinkInfo.no = "";
                    }
                    else if (!System.IO.File.Exists(objV.ToString()))
                    {
                        // A value that isn't an existing file path stays out of the picture list,
                        // and the column below gets that value unchanged.
                        blnIsValidPath = false;
                    }
                    else
                    {
                        // A valid file gets a new picture number from the system id sequence; the
                        // column stores this number, not the path.
                        tagPicOrLinkInfo.no = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdPicNo, 1);
                        vstrFileName = Pubfunc.GetPureFileName(objV.ToString(), ref vstrJustFileName);
                        tagPicOrLinkInfo.fileName = vstrFileName;
                        tagPicOrLinkInfo.sourcePath = objV.ToString();
                        // The file type comes from the pure file name, with ".png" passed to
                        // GetFileExtend as its third argument.
                        tagPicOrLinkInfo.fileType = Pubfunc.GetFileExtend(vstrFileName, true, ".png");
                    }
                    if (blnIsValidPath)
                    {
                        // The record id ties a picture to user and column: user 12 and column
                        // APF03 give "12_APF03", and SavePicOrLinks deletes and reinserts by this
                        // id.
                        tagPicOrLinkInfo.rcId = p_iUserId + "_" + strV;
                        tagPicOrLinkInfo.rtfId = oAPS.Id;
                        tagPicOrLinkInfo.sh = 0;
                        tagPicOrLinkInfo.r = 0;
                        tagPicOrLinkInfo.c = 0;
                        tagPicOrLinkInfo.useFor = CESEnum_CasePicUseFor.addProp;

                        lstNeedSavePicOrLinks.Add(tagPicOrLinkInfo);
                        // From here on the column value is the picture number, or "" for a cleared
                        // picture.
                        objV = tagPicOrLinkInfo.no;
                    }
                }

                oTable.SetFldValue(strV, objV);
            }

            // 保存所有图片文件
            SavePicOrLinks(lstNeedSavePicOrLinks);

            bool ret;
            // Both branches write only the columns listed in strKeyFld; the update finds the row
            // by UserId.
            if (p_blnIsNew)
            {
                ret = oTable.Add2DB(-1, strKeyFld, true);
            }
            else
            {
                ret = oTable.Update2DB(-1, "UserId", strKeyFld);
            }

            // On a failed write the error is recorded and false returned without CommitTrans,
            // leaving the finally block's EndTrans to close the transaction state.
            if (!ret)
            {
                SetErr(oTable.ErrInfo);
                return false;
            }
            return CommitTrans(ref blnSavePoint);
        }
        catch (Exception ex)
        {
            // Exceptions raised anywhere in the body become a custom error and a false result.
            SetErr("Error in User.SetAddProp: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            // EndTrans runs on every exit path, early returns included, with the savepoint flag
            // that BeginTrans set.
            EndTrans(blnSavePoint);
        }
    }

    /// <summary>
    /// 批量保存扩展属性，如果匹配不上用于保存的用户属性，则不保存
    /// </summary>
    /// <param name="p_lstUsers">用户属性列表</param>
    /// <returns>成功否</returns>
    private bool SaveAddProp(ESUsers p_lstUsers, bool p_blnIsNew)
    {
        // An empty list succeeds at once, without loading settings or opening a transaction.
        if (p_lstUsers.Count == 0) return true;
        bool blnSavePoint = false;
        try
        {
            int vintCount = 0;
            ESAddPropSettingRepo oAPRepo = new ESAddPropSettingRepo();
            oAPRepo.Connect(m_oDba);

            // The property settings are loaded once and shared by every SetAddProp call in the
            // loop.
            ESAddPropSettings lstAPSetting = oAPRepo.GetAll(ref vintCount);

            // BeginTrans comes after the settings load, so the per-user saves run inside one
            // transaction that CommitTrans closes.
            BeginTrans(ref blnSavePoint);
            foreach (ESUser tagUserEx in p_lstUsers)
            {
                // A user whose _originalId is 0 is saved as new; otherwise SetAddProp still falls back to
                // insert when no row exists.
                SetAddProp(tagUserEx.AddProp, tagUserEx.Id, lstAPSetting, tagUserEx._originalId == 0);

            }
            return CommitTrans(ref blnSavePoint);
        }
        catch (Exception ex)
        {
            SetErr("Error in User.SaveAddProp: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(blnSavePoint);
        }
    }

    /// <summary>
    /// Collects into p_strAllUserId every user reachable downward from p_strUserId through manager
    /// links, one level per recursive call. Each level drops ids already collected, so the
    /// recursion stops once a level adds nothing, even when links form a loop. Example: start "1"
    /// with all "1"; level one finds "2,3" and all becomes "1,2,3"; level two finds "4" and all
    /// becomes "1,2,3,4"; level three finds nothing new and returns.
    /// </summary>
    internal void CheckHighLevel(string p_strUserId, ref string p_strAllUserId)
    {
        string subNodes = GetSubNodes(p_strUserId);
        Pubfunc.f_setMinus(ref subNodes, p_strAllUserId);

        if (!string.IsNullOrEmpty(subNodes))
        {
            Pubfunc.f_mergeSet(subNodes, ref p_strAllUserId);
            CheckHighLevel(subNodes, ref p_strAllUserId);
        }
    }

    /// <summary>
    /// Returns the UserId values of ES_v_UserMgr rows whose MgrId is in the list, joined as one
    /// list, with the input ids themselves removed; a failed query throws.
    /// </summary>
    internal string GetSubNodes(string p_strUserMgrIds)
    {
        BOTable oTable = SubTable(CESDefine.ES_v_UserMgr);
        oTable.ClearValuesAndFilter();
        oTable.SetFilterIn("MgrId", p_strUserMgrIds);
        if (!oTable.GetList(false, "UserId"))
            ThrowError(oTable.ErrInfo);
        string strNewBirds = oTable.LinkFldValue("UserId");
        Pubfunc.f_setMinus(ref strNewBirds, p_strUserMgrIds);
        return strNewBirds;
    }

    /// <summary>
    /// The reverse lookup: the MgrId values of rows whose UserId is in the list, with no ids
    /// removed from the result; a failed query throws.
    /// </summary>
    internal string GetHighLevels(string p_strUserMgrIds)
    {
        BOTable oTable = SubTable(CESDefine.ES_v_UserMgr);
        oTable.ClearValuesAndFilter();
        oTable.SetFilterIn("UserId", p_strUserMgrIds);
        if (!oTable.GetList(false, "MgrId"))
            ThrowError(oTable.ErrInfo);
        string strNewBirds = oTable.LinkFldValue("MgrId");
        return strNewBirds;
    }

    /// <summary>
    /// Loads the given users with five columns into an ESUsers list keyed by user name, each added
    /// with 0 as the third argument, where GetUserInfos passes the user id.
    /// </summary>
    internal ESUsers GetMgrsInfo(string p_strUserIds)
    {
        ESUsers lstEx = new ESUsers();

        MainTable.ClearValuesAndFilter();

        //查询条件
        MainTable.SetFilterIn("UserId", p_strUserIds);

        if (!MainTable.GetList(false, "UserId,UserName,Email,MobilePhone,UserLogin"))
            ThrowError(MainTable.ErrInfo);

        ESUser tagUserEx = null;
        for (int i=0;i<MainTable.RecordNum;i++)
        {
            // getBoClone builds a user from row i of MainTable, so it has to run after the GetList
            // above and before MainTable is reset.
            tagUserEx = getBoClone(i);
            lstEx.Add(tagUserEx.Name, tagUserEx, 0);
        }

        return lstEx;
    }

    /// <summary>
    /// 按范围来搜索用户
    /// </summary>
    /// <returns>true false,看 ErrInfo</returns>
    internal bool getLoginUserList(CESEnum_ScopeOfFpMatch p_enmScopeOfFpMatch, CESEnum_RtnTypeOnFpMatched p_enmRtnTypeOnFpMatched,
                 CESEnum_FldMeanForFpMatch p_enmFldMeanForFpMatch, bool p_blnIsNewRec, string p_strTodoWiId, string p_strFldValue,
                 ref string p_strRtnUserInfos, ref string p_strFpTemplatesList)
    {

        // Filters are cleared first, then only users with gathered fingerprints (fpGathered = 1)
        // are kept; the scope below narrows further.
        this.ClearValuesAndFilter();
        MainTable.SetFilter("fpGathered", 1);
        // 共用变量
        BOTable oTable = null;
        bool blnJoinOnTb = true; // true mt left join ta; false ta left join mt

        // 范围设置
        switch (p_enmScopeOfFpMatch)
        {
            // This scope keeps only the user logged in on this connection.
            case CESEnum_ScopeOfFpMatch.kUserOnThisSession:

                MainTable.SetFilter("UserId", m_oConnState.loginInfo.userId);

                break;
            case CESEnum_ScopeOfFpMatch.kUsersCanLoginWithFp:

                MainTable.SetFilter("FpEnabled", 1);

                break;
            case CESEnum_ScopeOfFpMatch.kUsersThisWiTodo:

                if (p_blnIsNewRec) // 新增除了输入人，其余无效
                {
                    MainTable.SetFilter("UserId", m_oConnState.loginInfo.userId);
                }
                else
                {
                    oTable = SubTable(CESDefine.ES_WiTodo);
                    oTable.SetFilter("WiId", p_strTodoWiId);
                    blnJoinOnTb = false;
                }

                break;
            // The field scope matches users by name or login on the main table, or by department
            // number, department full name or role name through the user-role view, which then
            // drives the join.
            case CESEnum_ScopeOfFpMatch.kUsersInFldScope:

                switch (p_enmFldMeanForFpMatch)
                {
                    case CESEnum_FldMeanForFpMatch.kMatchUserName:

                        MainTable.SetFilter("UserName", p_strFldValue);

                        break;
                    case CESEnum_FldMeanForFpMatch.kMatchUserLogin:

                        MainTable.SetFilter("UserLogin", p_strFldValue);

                        break;
                    case CESEnum_FldMeanForFpMatch.kMatchDeptNo:

                        oTable = SubTable(CESDefine.ES_v_UserRole);
                        oTable.SetFilter("DeptNo", p_strFldValue);
                        blnJoinOnTb = false;

                        break;
                    case CESEnum_FldMeanForFpMatch.kMatchDeptFullName:

                        oTable = SubTable(CESDefine.ES_v_UserRole);
                        oTable.SetFilter("DeptFullName", p_strFldValue);
                        blnJoinOnTb = false;

                        break;
                    case CESEnum_FldMeanForFpMatch.kMatchRoleName:

                        oTable = SubTable(CESDefine.ES_v_UserRole);
                        oTable.SetFilter("RoleName", p_strFldValue);
                        blnJoinOnTb = false;

                        break;
                }

                break;
        }

        // 返回设置
        string strFin = "";
        // The chosen return column is read from each matched row and paired with its templates;
        // kRtnConst returns the user id.
        switch (p_enmRtnTypeOnFpMatched)
        {
            case CESEnum_RtnTypeOnFpMatched.kRtnUserName:
                strFin = "UserName";

                break;
            case CESEnum_RtnTypeOnFpMatched.kRtnUserLogin:
                strFin = "UserLogin";

                break;
            case CESEnum_RtnTypeOnFpMatched.kRtnConst:
                strFin = "UserId";

                break;
        }

        // The query reads the return column plus both template columns; a failed __GetMtable call
        // ends the method with false.
        string strFieldList = strFin + ",fpTemplate1,fpTemplate2";
        if (!this.__GetMtable(false, blnJoinOnTb,
            false, false, "", strFieldList))
        {
            return false;
        }

        string strTemplate = "";
        // Each non-empty template adds one entry to each output list, so the two lists stay
        // aligned position by position: a user with both templates appears twice in
        // p_strRtnUserInfos, once per template. The ref lists are appended to, not reset first.
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            // 累加
            strTemplate = MainTable.GetFldText("fpTemplate1", i);
            if (!string.IsNullOrEmpty(strTemplate))
            {
                Pubfunc.f_appItemToList(MainTable.GetFldText(strFin, i), ref p_strRtnUserInfos);
                Pubfunc.f_appItemToList(strTemplate, ref p_strFpTemplatesList);
            }

            strTemplate = MainTable.GetFldText("fpTemplate2", i);
            if (!string.IsNullOrEmpty(strTemplate))
            {
                Pubfunc.f_appItemToList(MainTable.GetFldText(strFin, i), ref p_strRtnUserInfos);
                Pubfunc.f_appItemToList(strTemplate, ref p_strFpTemplatesList);
            }
        }

        return true;
    }

    /// <summary>
    /// Loads the given users with department, role and link columns; each entry is keyed by name
    /// with the user id as third argument, and a failed query throws.
    /// </summary>
    internal ESUsers GetUserInfos(string p_strUserIds)
    {
        ClearValuesAndFilter();
        MainTable.SetFilterIn("UserId", p_strUserIds);

        if (!MainTable.GetList(false, "UserId,UserName,DeptId,DeptName,UserLogin,RoleNames,DeptNo,LinkId"))
            ThrowError(MainTable.ErrInfo);

        ESUsers lstEx = new ESUsers();

        ESUser tagUserEx = null;
        for (int i=0;i<MainTable.RecordNum;i++)
        {
            tagUserEx = getBoClone(i);
            lstEx.Add(tagUserEx.Name, tagUserEx, tagUserEx.Id);
        }

        return lstEx;
    }

    /// <summary>
    /// Maps each user id in ES_v_UserRs to its login; when the view returns an id more than once,
    /// the first login read is kept and later ones are skipped.
    /// </summary>
    internal Dictionary<int, string> GetUid2LoginHashTable()
    {
        Dictionary<int, string> dicUid2LoginTable = new Dictionary<int, string>();
        BOTable oBo = SubTable(CESDefine.ES_v_UserRs);
        oBo.ClearFilter();

        IESRecordset oRs = oBo.GetRs(false, "UserId,UserLogin");
        if (oRs == null) { SetErr(oBo.ErrInfo); }
        // The using block disposes the recordset once the read loop ends.
        using (oRs)
        {
            while (!oRs.eof)
            {
                if (!dicUid2LoginTable.ContainsKey(oRs.get_fieldsInt("UserId")))//ES-4634
                {
                    dicUid2LoginTable.Add(oRs.get_fieldsInt("UserId"), oRs.get_fieldsText("UserLogin"));
                }
                oRs.MoveNext();
            }
        }

        return dicUid2LoginTable;
    }

    /// <summary>
    /// The web's password reset (frmPubResetPwd), before a login: a new code of the login, valid validPeriod minutes and kept
    /// as the SMS login's code is (ESUser1Repo.SetVerCode); needSend tells the page to send it by SMS (SendVerCode), as it
    /// does when the system uses SMS.
    /// </summary>
    public bool SetVerCode(string userLogin, int validPeriod, ref string verCode, ref bool needSend)
    {
        // The code is made and stored through a second repository connected from this one's state;
        // its error is copied here on failure.
        ESUser1Repo codes = new ESUser1Repo();
        codes.Connect(m_oConnState, "", "");
        if (!codes.SetVerCode(userLogin, validPeriod, ref verCode))
        {
            SetErr(codes.ErrInfo);
            return false;
        }
        // The period is kept on this instance for ResetPwd, which mails it with the code; without
        // this call the mail carries 0.
        m_verCodePeriod = validPeriod;
        ESSysSettingRepo settings = new ESSysSettingRepo();
        settings.Connect(m_oConnState, "", "");
        // needSend only reflects the UseSms system option; nothing is sent here.
        needSend = settings.GetOption().UseSms;
        return true;
    }

    /// <summary>
    /// Period set by the last SetVerCode call on this instance and read by ResetPwd; 0 until that
    /// call runs.
    /// </summary>
    private int m_verCodePeriod;

    /// <summary>
    /// The password reset's other way for the code: mailed to the login's address, as the e-mail login's code goes
    /// (ESUserConnSvr1Repo.SendEmailVerCode), when the system sends mail; false, with the reason, when it can't go that way.
    /// </summary>
    public bool ResetPwd(string userLogin, string verCode)
    {
        ESSysSettingRepo settings = new ESSysSettingRepo();
        settings.Connect(m_oConnState, "", "");
        // The user is looked up by login (esByNo); an unknown login returns false without setting
        // a message here.
        ESUser user = GetOne(userLogin, CESEnum_KeyName.esByNo);
        if (user == null) return false;
        // Mail is refused when the UseSmtp option is off or the user has no e-mail address; either
        // case records the message and returns false.
        if (!settings.GetOption().UseSmtp || string.IsNullOrEmpty(user.Email))
        {
            SetErr("The code of " + userLogin + " can't be mailed: the system sends no mail or the user has no address.");
            return false;
        }
        ESUserConnSvr1Repo mail = new ESUserConnSvr1Repo();
        mail.Connect(m_oConnState);
        // The mail carries the code the caller passes in and the period stored by SetVerCode.
        mail.SendEmailVerCode(user.Name, user.Id, user.Email, verCode, m_verCodePeriod);
        return true;
    }

    /// <summary>Checks the login's code (ESUser1Repo.VerifyCode); errResult tells a wrong code from an expired one.</summary>
    public bool VerifyCode(string userLogin, string verCode, ref CESEnum_LoginErrResult errResult)
    {
        ESUser1Repo codes = new ESUser1Repo();
        codes.Connect(m_oConnState, "", "");
        // On a wrong or expired code the reason comes back through errResult and the other
        // repository's message is copied here.
        if (codes.VerifyCode(userLogin, verCode, ref errResult)) return true;
        SetErr(codes.ErrInfo);
        return false;
    }

    /// <summary>
    /// Queues a verification SMS for the user described by userInfo, a comma list of name, id and
    /// mobile number such as "name,12,phone". A non-numeric id makes int.Parse throw, and fewer
    /// than three parts make the array index throw.
    /// </summary>
    public void SendVerCode(string userInfo, string verCode, int validPeriod)
    {
        string[] ary = userInfo.Split(',');
        string vUserName = ary[0];
        int vUserId = int.Parse(ary[1]);
        string vMobilePhone = ary[2];

        ESSysSettingRepo oW = new ESSysSettingRepo();
        oW.Connect(m_oConnState, "", "");
        cESSysSetting vOpt = oW.GetOption();

        ESSmsSettingRepo oRepo = new ESSmsSettingRepo();
        oRepo.Connect(st, "", "");
        // The text is built from the login title, or message 21216 when the title is empty, plus
        // the code, the period and the application name; an empty text throws with the SMS
        // repository's error.
        string vSmText = oRepo.MakeSmsTxt(0,
            string.IsNullOrEmpty(vOpt.LoginTitle) ? GetErrMsg(21216) : vOpt.LoginTitle,
            verCode, validPeriod, st.loginInfo.appName);
        if (string.IsNullOrEmpty(vSmText))
        {
            ThrowError(oRepo.ErrInfo);
        }

        // The message is queued, not sent: state wait, type verify, priority 6, stamped with local
        // time; a failed push throws.
        CESType_SmSend vstrSm = new CESType_SmSend();
        vstrSm.AppId = m_oConnState.loginInfo.appId;
        vstrSm.MobilePhone = vMobilePhone;
        vstrSm.Pri = 6;
        vstrSm.UserId = vUserId;
        vstrSm.SmText = vSmText;
        vstrSm.SmType = CESEnum_SmType.smVerify;
        vstrSm.State = CESEnum_SmState.smwait;
        vstrSm.UserName = vUserName;
        vstrSm.CreTime = DateTime.Now;
        //vstrSm.OutBoxNo  不用准备该属性

        ESSmsQ Q = new ESSmsQ();
        Q.Connect(m_oConnState, "", "");
        if (!Q.Push(vstrSm))
        {
            ThrowError(Q.ErrInfo);
        }
    }

    /// <summary>
    /// Checks one page of imported users through checkInitData with role-name checking always on,
    /// which also means the in-batch duplicate checks on name and login are skipped.
    /// </summary>
    public IESRecordset checkInitDataByPage(bool hasDeptNo, bool hasDeptName, int maxCols, object[,] arrCol, object[,] arrV, int allColsNum = 14)
    {
        return checkInitData(hasDeptNo, hasDeptName, true, arrCol, arrV, allColsNum);
    }

    /// <summary>
    /// Loads the import rows into a scratch table, marks each row with check results against
    /// ES_Dept, the role functions and ES_User, and returns the whole table as a recordset. The SQL
    /// below reads F1 as department number, F2 as department name, F5 as user name, F7 as login and
    /// F12 as role names. arrCol pairs a source column of arrV ([i,0]) with a target F number
    /// ([i,1]).
    /// </summary>
    private IESRecordset checkInitData(bool hasDeptNo, bool hasDeptName, bool hasRoleName, object[,] arrCol, object[,] arrV, int allColsNum = 14)
    {
        // 列序号从1开始
        string sql = "";
        cESParams vaPrm = new cESParams();

        //1. 创建一个临时表
        bool blnIsSqlSrv = !(m_oDba.DBMSType == DBMSTypes.enmMSSql);
        string tbName = "#InitUsers";
        if (blnIsSqlSrv) tbName = "InitUsers" + Pubfunc.RandomNo();

        BOTable oTable = new BOTable();
        oTable.SetTableName(tbName, "", "", "", "");

        // 字段
        oTable.AddField("Id", ESDataTypes.EsInteger, "");
        for (int i = 1; i <= allColsNum; i++)
        {
            oTable.AddField("F" + i.ToString(), ESDataTypes.EsString, "", "", 2000);
        }
        oTable.AddField("roleIds", ESDataTypes.EsString, "", "", 200);
        oTable.AddField("deptId", ESDataTypes.EsInteger, "", "", 15);
        oTable.AddField("roleNameExists", ESDataTypes.EsString, "", "", 2000);
        oTable.AddField("nameExist", ESDataTypes.EsInteger);
        oTable.AddField("loginExist", ESDataTypes.EsInteger);
        oTable.AddField("nameDuplicate", ESDataTypes.EsInteger);
        oTable.AddField("loginDuplicate", ESDataTypes.EsInteger);
        oTable.AddField("roleDeptExists", ESDataTypes.EsString, "", "", 2000);
        oTable.AddField("PwdLegal", ESDataTypes.EsInteger);
        // roleNameNotExists exists only when hasRoleName, and only then does the role update below
        // write it.
        if (hasRoleName) oTable.AddField("roleNameNotExists", ESDataTypes.EsInteger);

        // The table joins the accessor's transaction and the transaction begins before Create, so
        // creation, indexes and the fill run together.
        oTable.JoinTrans(m_oDba);
        m_oDba.BeginTrans();

        if (!oTable.Create())
        {
            ThrowError(oTable.ErrInfo);
        }
        // Indexes on Id, F5 and F7 serve the row-to-row duplicate checks and the ES_User lookups
        // by name and login.
        DBHelper.CreateIndex(m_oDba, oTable.TableName, "idx_Id", "Id", false, false, false);
        DBHelper.CreateIndex(m_oDba, oTable.TableName, "idx_F5", "F5", false, false, false);
        DBHelper.CreateIndex(m_oDba, oTable.TableName, "idx_F7", "F7", false, false, false);

        // 填充到列表
        int cols = arrV.GetLength(0);

        string fldName = "";
        // Each arrCol row copies one source column into one F column for every data row; a null or
        // 0 target skips it. Example: arrCol[i,0] = 3 and arrCol[i,1] = 5 put arrV[k,3] into F5 of
        // record k-1, for k from 1 up to the length of arrV's first dimension.
        for (int i = 0; i < arrCol.GetLength(0); i++)
        {
            if (arrCol[i, 1] != null)
            {
                int j = (int)arrCol[i, 1];
                if (j != 0)
                {
                    fldName = string.Format("F{0}", j);
                    for (int k = 1; k <= cols; k++)
                    {
                        oTable.SetFldValue(fldName, arrV[k, (int)arrCol[i, 0]], k - 1, false, null, Enum_FldValueState.normal, true, false);
                    }
                }
            }
        }

        // All defined field names are written except Id, which this fill never sets; the duplicate
        // checks later compare Id between rows to find which came first.
        string strFNs = oTable.FldNames(EnumFldPrefix.none, false, false, false, false, "", false, false, false, false, false, true);
        Pubfunc.f_removeItemFromList("Id", ref strFNs);

        if (!oTable.Add2DB(-1, strFNs))
        {
            ThrowError(oTable.ErrInfo);
        }

        // With department numbers, rows whose F1 matches ES_Dept.deptNo get the department id and
        // have F1 and F2 rewritten from ES_Dept.
        if (hasDeptNo)
        {
            // Both SQL forms do the same join; the form chosen by the flag puts the alias after
            // the table name, and in the later updates calls the functions without the dbo prefix.
            if (blnIsSqlSrv)
            {
                sql = "update " + tbName +
                  " a set a.F1 = b.deptNo,a.F2 = b.deptName,a.deptId = b.deptId " +
                  "from ES_Dept b where a.F1 <> '' and b.deptNo = a.F1";
            }
            else
            {
                sql = "update a set a.F1 = b.deptNo,a.F2 = b.deptName,a.deptId = b.deptId " +
                     "from " + tbName + " a,ES_Dept b where a.F1 <> '' and b.deptNo = a.F1";
            }
            m_oDba.ExecSql(ref sql, vaPrm, null, false, null);
        }
        // Department names are matched only for rows still at deptId 0: first against the full
        // name, then against the short name, so a full-name match is never overwritten by the
        // short-name pass.
        if (hasDeptName)
        {
            if (blnIsSqlSrv)
            {
                sql = "update " + tbName +
                  " a set a.F1 = b.deptNo,a.F2 = b.deptName,a.deptId = b.deptId " +
                  "from ES_Dept b where a.deptId = 0 and a.F2 <> '' and b.FullName = a.F2";
            }
            else
            {
                sql = "update a set a.F1 = b.deptNo,a.F2 = b.deptName,a.deptId = b.deptId " +
                       "from " + tbName + " a,ES_Dept b where a.deptId = 0 and a.F2 <> '' and b.FullName = a.F2";
            }
            m_oDba.ExecSql(ref sql, vaPrm, null, false, null);
            if (blnIsSqlSrv)
            {
                sql = "update " + tbName +
                  " a set a.F1 = b.deptNo,a.F2 = b.deptName,a.deptId = b.deptId " +
                  "from ES_Dept b where a.deptId = 0 and a.F2 <> '' and b.deptName = a.F2";
            }
            else
            {
                sql = "update a set a.F1 = b.deptNo,a.F2 = b.deptName,a.deptId = b.deptId " +
                      "from " + tbName + " a,ES_Dept b where a.deptId = 0 and a.F2 <> '' and b.deptName = a.F2";
            }
            m_oDba.ExecSql(ref sql, vaPrm, null, false, null);
        }

        // Rows with role text in F12 get role ids and the existing role names from the database
        // functions, plus the not-found flag when hasRoleName.
        if (blnIsSqlSrv)
        {
            sql = "update " + tbName +
                  " a set a.roleIds = fJoinRoleIds(a.F12),a.roleNameExists = fJoinRoleNames(a.F12)";
            if (hasRoleName) sql += ",a.roleNameNotExists = fCheckRoleNameNotExists(a.F12)";
            sql += " where a.F12 <> ''";
        }
        else
        {
            sql = "update a set a.roleIds = dbo.fJoinRoleIds(a.F12),a.roleNameExists = dbo.fJoinRoleNames(a.F12)";
            if (hasRoleName) sql += ",a.roleNameNotExists = dbo.fCheckRoleNameNotExists(a.F12)";
            sql += " from " + tbName + " a where a.F12 <> ''";
        }

        m_oDba.ExecSql(ref sql, vaPrm, null, false, null);

        // Role-department validity is checked only for rows that found a department and at least
        // one role.
        if (blnIsSqlSrv)
        {
            sql = "update " + tbName + " a set a.roleDeptExists = " +
                  "fCheckRoles(a.deptId,a.roleNameExists) " +
                  "where a.deptId > 0 and a.roleIds <> ''";
        }
        else
        {
            sql = "update a set a.roleDeptExists = " +
                  "dbo.fCheckRoles(a.deptId,a.roleNameExists) " +
                  "from " + tbName + " a " +
                  "where a.deptId > 0 and a.roleIds <> ''";
        }
        m_oDba.ExecSql(ref sql, vaPrm, null, false, null);

        // Within the batch a row is a duplicate when an earlier row (smaller Id) has the same name
        // or login, so the first occurrence stays unmarked. Example: Ids 1, 2, 3 with F5 "a", "b",
        // "a" mark only row 3.
        if (!hasRoleName)
        {
            if (blnIsSqlSrv)
            {
                sql = "update " + tbName + " a set a.nameDuplicate = 1 " +
                      "where a.F5 <> '' and exists (select 1 from " + tbName + " b " +
                      "where b.Id < a.Id and b.F5 = a.F5)";
            }
            else
            {
                sql = "update a set a.nameDuplicate = 1 " +
                      "from " + tbName + " a where a.F5 <> '' and exists (select 1 from " + tbName + " b " +
                      "where b.Id < a.Id and b.F5 = a.F5)";
            }
            m_oDba.ExecSql(ref sql, vaPrm, null, false, null);

            if (blnIsSqlSrv)
            {
                sql = "update " + tbName + " a set a.loginDuplicate = 1 " +
                      "where a.F7 <> '' and exists (select 1 from " + tbName + " b " +
                      "where b.Id < a.Id and b.F7 = a.F7)";
            }
            else
            {
                sql = "update a set a.loginDuplicate = 1 " +
                      "from " + tbName + " a where a.F7 <> '' and exists (select 1 from " + tbName + " b " +
                      "where b.Id < a.Id and b.F7 = a.F7)";
            }
            m_oDba.ExecSql(ref sql, vaPrm, null, false, null);
        }

        // nameExist and loginExist flag rows whose name or login already belongs to a user in
        // ES_User.
        if (blnIsSqlSrv)
        {
            sql = "update " + tbName + " a set a.nameExist = 1 where a.F5 <> '' and " +
                  "exists (select 1 from ES_User b where b.userName = a.F5)";
        }
        else
        {
            sql = "update a set a.nameExist = 1 from " + tbName + " a where a.F5 <> '' and " +
                  "exists (select 1 from ES_User b where b.userName = a.F5)";
        }
        m_oDba.ExecSql(ref sql, vaPrm, null, false, null);

        if (blnIsSqlSrv)
        {
            sql = "update " + tbName + " a set a.loginExist = 1 where a.F7 <> '' and " +
                  "exists (select 1 from ES_User b where b.userLogin = a.F7)";
        }
        else
        {
            sql = "update a set a.loginExist = 1 from " + tbName + " a where a.F7 <> '' and " +
                  "exists (select 1 from ES_User b where b.userLogin = a.F7)";
        }
        m_oDba.ExecSql(ref sql, vaPrm, null, false, null);

        //'2. 返回结果
        IESRecordset oRs = null;
        // All rows with their flags are read back through CommitQuery; the caller owns the
        // returned recordset.
        sql = string.Format("select * from {0}", tbName);
        oRs = m_oDba.CommitQuery(sql, vaPrm, null);

        // On the non-MS SQL branch the named table is dropped in its own transaction after the
        // read.
        if (blnIsSqlSrv)
        {
            m_oDba.BeginTrans();

            DBHelper.DropTable(m_oDba, tbName);
            m_oDba.CommitTrans();
        }

        return oRs;
    }

    public string GetMessageBeforeDelete(string userIds)
    {
        if (string.IsNullOrEmpty(userIds)) return "";

        IESRecordset oRs = null;
        string errMsg = "";
        try
        {
            cESParams prm = new cESParams();
            int caseCnt = 0;
            int wiDoneCnt = 0;
            int wiTodoCnt = 0;
            string strNm;
            string strSql;
            //按1999个用户分组
            List<string> lstUser = new List<string>();
            // The null-function name is filled in first, before the joins that carry their own {0}
            // are appended; the second Format at each batch then puts the id list into every
            // remaining {0}.
            strSql = string.Format("select {0}(t1.cnt,0),{0}(t2.cnt,0),{0}(t3.cnt,0),u.UserName", SqlHelper.IsNullFunc(m_oDba.DBMSType));
            strSql += " from ES_User u";
            strSql += " left join (select count(1) cnt,FillUser uId from ES_RepCase where FillUser in ({0}) group by FillUser) t1 on u.UserId = t1.uId";
            strSql += " left join (select count(1) cnt,ComBy uId from ES_v_Wi_done where ComBy in ({0}) group by ComBy) t2 on u.UserId = t2.uId";
            strSql += " left join (select count(1) cnt,TodoUserId uId from ES_v_Wi_todo where TodoUserId in ({0}) group by TodoUserId) t3 on u.UserId = t3.uId";
            strSql += " where u.UserId in ({0})";
            string[] arrUser = userIds.Split(',');
            string strTmp = "";
            for (int i = 0, j = 0; i < arrUser.Length; i++, j++)
            {
                // Each id is parsed and written back as an integer, so a non-number throws and
                // only digits reach the SQL. j counts ids in the current batch; a batch runs when
                // j reaches 1999 or at the last id, then j and the list start again.
                lstUser.Add(int.Parse(arrUser[i]).ToString());
                if (j == 1999 || i == arrUser.Length - 1)
                {
                    strTmp = string.Format(strSql, string.Join(",", lstUser.ToArray()));
                    oRs = m_oDba.ExecQuery(strTmp, prm);
                    // A batch that yields no row ends the method with an empty string.
                    if (oRs.eof || oRs.rowCount == 0)
                    {
                        return "";
                    }
                    while (!oRs.eof)
                    {
                        caseCnt = oRs.get_fieldsInt(0);
                        wiDoneCnt = oRs.get_fieldsInt(1);
                        wiTodoCnt = oRs.get_fieldsInt(2);
                        strNm = oRs.get_fieldsText(3);
                        if (caseCnt != 0 || wiDoneCnt != 0 || wiTodoCnt != 0)
                        {
                            Pubfunc.f_appItemToList(GetErrMsg(21219, strNm
                                , caseCnt.ToString(), wiDoneCnt.ToString(), wiTodoCnt.ToString()), ref errMsg, ",", false);
                        }
                        oRs.MoveNext();
                    }
                    j = 0;
                    lstUser.Clear();
                }
            }
            // The closing text R21220 is added once, only when some user was listed.
            if (!string.IsNullOrEmpty(errMsg))
            {
                errMsg += ResourceExternal.LoadResString("R21220", "");
            }
        }
        finally
        {
            if (oRs != null) oRs.Dispose();
        }
        return errMsg;
    }

    /// <summary>
    /// 获取用户的管理权
    /// </summary>
    /// <param name="userId">用户id</param>
    /// <returns></returns>
    public ESUser GetUserAuth(int userId)
    {
        try
        {
            ESUser user = new ESUser();
            // The user's rows are loaded from ES_v_BoAclUser_0 into a sub-table before
            // loadAuthList is called for the new user with 0.
            BOTable oTable = SubTable(CESDefine.ES_v_BoAclUser_0);
            oTable.Connect(m_oConnState, "", "", "");
            oTable.SetFilter("UserId", userId);
            oTable.GetList(false, "");//注意有些表不能用*，如userv

            loadAuthList(ref user, 0);
            return user;
        }
        catch (Exception ex)
        {
            // Any exception is recorded and null returned.
            SetErr("Error in ESUserRepo.GetUserAuth: " + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// 同步用户
    /// </summary>
    /// <param name="maindb">主库</param>
    /// <returns></returns>
    public bool SynchronousUserToOtherdb(string maindb = "")
    {
        // Makes the application databases hold the same users: each database's users are loaded,
        // each user missing from another database by both name and login is added there as new,
        // and when maindb is one of them the others take its passwords.
        bool blnSavePoint = false;
        try
        {
            BeginTrans(ref blnSavePoint);
            ESApplicationRepo oW = new ESApplicationRepo();
            oW.Connect(m_oConnState, CESDefine.ESSystem, "");
            string alldbs = oW.GetAllAppDb();//所有数据库
            // No application database means nothing to do, and that counts as success.
            if (string.IsNullOrEmpty(alldbs))
            {
                return true;
            }
            string[] dbs = alldbs.Split(',');

            Dictionary<string, ESUsers> hashs = new Dictionary<string, ESUsers>();
            ESUsers users = null;
            ESUserRepo tmpRepo;
            // Each database's full user list is kept keyed by database name; a failed load stops
            // with that repository's error, and a repeated database name makes Dictionary.Add
            // throw into the catch.
            for (int i = 0; i < dbs.Length; i++)
            {
                tmpRepo = new ESUserRepo();
                tmpRepo.Connect(m_oConnState, dbs[i], "");
                users = tmpRepo.GetAll(true);
                if (users == null)
                {
                    SetErr(tmpRepo.ErrDescription, CESEnum_ErrType.Customed);
                    return false;
                }
                hashs.Add(dbs[i], users);
            }

            //缺少的补齐
            ESUser newUser;
            ESUsers tmpUsers;
            // Every ordered pair of different databases is visited, so a user of A missing in B is
            // added to B and one of B missing in A is added to A.
            foreach (KeyValuePair<string, ESUsers> item in hashs)
            {
                tmpUsers = item.Value;
                foreach (KeyValuePair<string, ESUsers> item2 in hashs)
                {
                    if (item2.Key == item.Key)
                        continue;
                    users = item2.Value;
                    tmpRepo = new ESUserRepo();
                    tmpRepo.Connect(m_oConnState, item2.Key, "");
                    foreach (ESUser userex in tmpUsers)
                    {
                        newUser = users.Item(userex.Name);
                        // A user counts as present when the target list has the same name or the
                        // same login.
                        if (newUser == null && !users.ExistLogin(userex.Login))
                        {
                            // newUser is the same object as the source list's entry, so the
                            // cleared id, department and roles show in that entry too. It is saved
                            // as new with id 0 and no department or roles, then added to the
                            // target list so later passes see it.
                            newUser = userex;
                            newUser.Id = 0;
                            newUser.DeptId = 0;
                            newUser.DeptName = "";
                            newUser.DeptNo = "";
                            newUser.DeptPath = "";
                            newUser.RoleNames = "";
                            if (!tmpRepo.Save(ref newUser, false, false, false, null, null, false))
                            {
                                throw new Exception(tmpRepo.ErrDescription);
                            }

                            users.Add(newUser.Name, newUser, 0);
                        }
                    }
                }
            }

            // Passwords are copied only when maindb names one of the loaded databases; rows are
            // matched on both name and login across the two databases.
            if (!string.IsNullOrEmpty(maindb) && hashs.ContainsKey(maindb))
            {
                string sql;
                foreach (KeyValuePair<string, ESUsers> item in hashs)
                {
                    if (item.Key == maindb)
                        continue;
                    //更改密码
                    sql = "update " + item.Key + "..ES_User set UserPwd = b.UserPwd, PwdDate = GETDATE(), UpdTime = GETDATE() ";
                    sql += "from " + item.Key + "..ES_User a, " + maindb + "..ES_User b ";
                    sql += "where a.UserName = b.UserName and a.UserLogin = b.UserLogin";
                    // GETDATE() becomes now() for Oracle 12 and MySQL, and database..table becomes
                    // database.table on any DBMS other than MS SQL: db2..ES_User turns into
                    // db2.ES_User.
                    if (m_oDba.DBMSType == DBMSTypes.enmOracle12 || m_oDba.DBMSType == DBMSTypes.enmMySql)
                    {
                        sql = sql.Replace("GETDATE()", "now()");
                    }
                    //不是sqlsrv的话，要替换..
                    if (m_oDba.DBMSType != DBMSTypes.enmMSSql)
                    {
                        sql = sql.Replace(item.Key + "..", item.Key + ".");
                        sql = sql.Replace(maindb + "..", maindb + ".");
                    }
                    m_oDba.ExecSql(ref sql);
                }
            }

            return CommitTrans(ref blnSavePoint);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESUserRepo.SynchronousUserToOtherdb: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(blnSavePoint);
        }
    }

    /// <summary>
    /// 同步用户到新程序库
    /// </summary>
    /// <param name="db"></param>
    /// <returns></returns>
    public bool SynchronousUserToThisdb(string db)
    {
        // Copies into database db the users of the first application database listed, each through
        // Save: built-in users keep their id, department and roles, others are saved as new with
        // id 0 and no department or roles.
        bool blnSavePoint = false;
        try
        {
            BeginTrans(ref blnSavePoint);
            ESApplicationRepo oW = new ESApplicationRepo();
            oW.Connect(m_oConnState, "", "");
            string strAlldbs = oW.GetAllAppDb();//所有数据库
            if (string.IsNullOrEmpty(strAlldbs))
            {
                return true;
            }
            string[] strDBs = strAlldbs.Split(',');

            ESUsers users = null;
            ESUser newUser;

            ESUserRepo tmpRepo;
            tmpRepo = new ESUserRepo();
            tmpRepo.Connect(m_oConnState, strDBs[0], "");
            users = tmpRepo.GetAll(true);
            if (users == null)
            {
                SetErr(tmpRepo.ErrDescription, CESEnum_ErrType.Customed);
                return false;
            }

            tmpRepo = new ESUserRepo();
            tmpRepo.Connect(m_oConnState, db, "");

            foreach (ESUser userex in users)
            {
                newUser = userex;
                if (!userex.BuiltIn)
                {
                    newUser.Id = 0;
                    newUser.DeptId = 0;
                    newUser.DeptName = "";
                    newUser.DeptNo = "";
                    newUser.DeptPath = "";
                    newUser.RoleNames = "";
                }
                tmpRepo.Save(ref newUser, false, false, false, null, null, false);
            }

            return CommitTrans(ref blnSavePoint);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESUserRepo.SynchronousUserToThisdb: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(blnSavePoint);
        }
    }

    /// <summary>
    /// The table of the users' extra properties, ES_UserAddProp: its key UserId and the 50 columns APF01..APF50, typed
    /// as their settings say. flds is set to the columns to write: UserId and the ones a setting defines (only those
    /// stand in the table).
    /// </summary>
    private BOTable GetTable(ESAddPropSettings settings, ref string flds)
    {
        BOTable t = new BOTable();
        t.SetTableName("ES_UserAddProp", "", "", "", "");
        t.AddField("UserId", ESDataTypes.esInteger, "", "", 0, true);
        flds = "UserId";
        for (int i = 1; i <= 50; i++)
        {
            string name = "APF" + i.ToString().PadLeft(2, '0');
            ESAddPropSetting x = settings.Item(name);
            // A column without a setting is still declared, as a string of length 0, so the table
            // always has all 50; only defined columns go into flds. Example: settings for APF01
            // and APF03 give flds "UserId,APF01,APF03".
            t.AddField(name, x == null ? ESDataTypes.esString : DBHelper.DataTypeString2Enum(x.DataType), "", "", x == null ? 0 : x.L);
            if (x != null)
            {
                flds += "," + name;
            }
        }
        // The table joins this repository's transaction, so its writes commit or roll back with
        // the caller's work.
        t.JoinTrans(this);
        return t;
    }

    /// <summary>The extra properties (ES_UserAddProp) of user userId, by column name; empty when the user has none.</summary>
    private CESType_UserAddProp GetAddProp(int userId, ESAddPropSettings settings)
    {
        CESType_UserAddProp p = new CESType_UserAddProp();
        p.UserId = userId;
        string flds = "";
        BOTable t = GetTable(settings, ref flds);
        t.SetFilter("UserId", userId);
        // Only the columns in flds are read; a failed query throws.
        if (!t.GetOne(flds))
        {
            ThrowError(t.ErrInfo);
        }
        foreach (string name in flds.Split(','))
        {
            // With no row RecordNum is 0, and the list stays empty apart from the UserId set
            // above.
            if (name != "UserId" && t.RecordNum > 0)
            {
                p.List[name] = t.GetFldValue<object>(name, 0);
            }
        }
        return p;
    }

    /// <summary>
    /// Stores the pictures of extra properties in ES_CasePic under their record id (user id + "_" + column): the
    /// pictures there before are removed, and the file sourcePath is written under the new number, unless the number is
    /// empty (the picture is cleared).
    /// </summary>
    private void SavePicOrLinks(List<CESType_PicOrLinkInfo> pics)
    {
        foreach (CESType_PicOrLinkInfo x in pics)
        {
            // Each record id is first cleared by a parameterised delete, so saving again replaces
            // rather than adds; a failed statement throws with the accessor's error.
            cESParams ps = new cESParams();
            ps.SetText(0, "RcId", x.rcId);
            string sql = "delete from ES_CasePic where RcId=?";
            if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
            if (string.IsNullOrEmpty(x.no))
            {
                continue;
            }
            ps = new cESParams();
            ps.SetText(0, "RcId", x.rcId);
            // The nine parameters are set in the order of the ? placeholders in the insert; the
            // picture parameter is given the source file path.
            ps.SetText(1, "No", x.no);
            ps.SetInt(2, "RtfId", x.rtfId);
            ps.SetText(3, "Name", x.fileName);
            ps.SetText(4, "Type", x.fileType);
            ps.SetInt(5, "Sh", x.sh);
            ps.SetInt(6, "R", x.r);
            ps.SetInt(7, "C", x.c);
            ps.SetBlob(8, "Pic", x.sourcePath);
            sql = "insert into ES_CasePic (RcId,No,RtfId,Name,Type,Sh,R,C,Pic) values (?,?,?,?,?,?,?,?,?)";
            if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
        }
    }

    /// <summary>The application databases other than this one, as a list.</summary>
    private List<string> OtherAppDbs()
    {
        ESApplicationRepo oW = new ESApplicationRepo();
        oW.Connect(m_oConnState, CESDefine.ESSystem, "");
        List<string> dbs = new List<string>();
        // Empty entries and the current database, compared without case, are skipped; the list
        // comes from GetAllAppDb on an ESSystem connection.
        foreach (string db in oW.GetAllAppDb().Split(','))
        {
            if (db != "" && !db.Equals(m_oDba.db, StringComparison.OrdinalIgnoreCase))
            {
                dbs.Add(db);
            }
        }
        return dbs;
    }

    /// <summary>
    /// Writes user userId of this database into database db: as user targetId there (0 adds it), in department deptId
    /// (0 keeps that user's own, or the root for a new one), linked to linkId, with no roles. Throws on failure.
    /// </summary>
    private void SaveCopyIn(string db, int userId, int targetId, int deptId, int linkId, bool withRegInfo, bool withRoles)
    {
        // A user missing here throws with this repository's error.
        ESUser c = GetOne(userId);
        if (c == null)
        {
            ThrowError(ErrInfo);
        }
        ESUserRepo tmpRepo = new ESUserRepo();
        tmpRepo.Connect(m_oConnState, db, "");
        // With targetId 0 no lookup is made and the copy is saved as new; otherwise ExistsInDB
        // follows whether that user exists there.
        ESUser old = targetId == 0 ? null : tmpRepo.GetOne(targetId);
        c.Id = targetId;
        c.ExistsInDB = old != null;
        // A non-zero deptId wins; with 0, an existing target keeps its own department and a new
        // one gets 0. Example: deptId 0 and a target in department 8 keeps 8.
        c.DeptId = deptId != 0 || old == null ? deptId : old.DeptId;
        c.DeptName = "";
        c.DeptNo = "";
        c.DeptPath = "";
        c.RoleNames = "";
        c.LinkId = linkId;
        // A failed save throws with the other repository's error.
        if (!tmpRepo.Save(ref c, false, withRegInfo, withRoles, null, null, false))
        {
            ThrowError(tmpRepo.ErrInfo);
        }
    }

    /// <summary>
    /// When the accounts of all application databases are managed as one (ConsolidatedAccount), copies user x, just
    /// saved here, to each other application database: under the id of the user of the same name or login there, else
    /// as a new user, as SynchronousUserToOtherdb does.
    /// </summary>
    private void SynchronousUser(ESUser x, bool isNew, bool withRegInfo, bool withRoles)
    {
        ESSysSettingRepo setRepo = new ESSysSettingRepo();
        setRepo.Connect(m_oConnState, CESDefine.ESSystem);
        cESSysSetting option = setRepo.GetOption(false);
        // Nothing is copied when the system options can't be read, when accounts aren't
        // consolidated, or when this connection is on ESSystem itself.
        if (option == null || !option.ConsolidatedAccount || m_oDba.db.Equals(CESDefine.ESSystem, StringComparison.OrdinalIgnoreCase))
        {
            return;
        }
        foreach (string db in OtherAppDbs())
        {
            ESUserRepo tmpRepo = new ESUserRepo();
            tmpRepo.Connect(m_oConnState, db, "");
            ESUsers users = tmpRepo.GetAll(true);
            if (users == null)
            {
                ThrowError(tmpRepo.ErrInfo);
            }
            // The match is by name first; failing that, the last user in the list whose login
            // equals x.Login, ignoring case, is taken.
            ESUser same = users.Item(x.Name);
            if (same == null)
            {
                foreach (ESUser u in users)
                {
                    if (string.Equals(u.Login, x.Login, StringComparison.OrdinalIgnoreCase)) same = u;
                }
            }
            // No match means targetId 0, so SaveCopyIn adds x as new there; the copy keeps x's
            // LinkId, and department 0 leaves a matched user's department as it is.
            SaveCopyIn(db, x.Id, same == null ? 0 : same.Id, 0, x.LinkId, withRegInfo, withRoles);
        }
    }

    /// <summary>Deletes, in every application database, the users linked (LinkId) to the global users of the comma list ids just deleted from ESSystem.</summary>
    private void SynchronousLinkedUser(string ids)
    {
        // Runs only for a non-empty list and only on an ESSystem connection; anywhere else it
        // returns at once.
        if (string.IsNullOrEmpty(ids) || !m_oDba.db.Equals(CESDefine.ESSystem, StringComparison.OrdinalIgnoreCase))
        {
            return;
        }
        foreach (string db in OtherAppDbs())
        {
            ESUserRepo tmpRepo = new ESUserRepo();
            tmpRepo.Connect(m_oConnState, db, "");
            // GetUserIdsInApp gives the ids of that database's users linked to ids; an empty
            // result skips the delete, and a failed Delete_n throws.
            string linked = tmpRepo.GetUserIdsInApp(ids), deleted = "", failNames = "";
            if (linked != "" && !tmpRepo.Delete_n(linked, ref deleted, ref failNames, false))
            {
                ThrowError(tmpRepo.ErrInfo);
            }
        }
    }

    /// <summary>
    /// Writes the global user u of ESSystem into the users linked to it (LinkId) in every application database; a new
    /// global user (isNew) is added to each as a linked user in department deptId (0: the root).
    /// </summary>
    public bool SyncGlobalUserToApp(ESUser u, int deptId = 0, bool isNew = false)
    {
        try
        {
            foreach (string db in OtherAppDbs())
            {
                ESUserRepo tmpRepo = new ESUserRepo();
                tmpRepo.Connect(m_oConnState, db, "");
                string linked = tmpRepo.GetUserIdsInApp(u.Id.ToString());
                // A new global user with no linked user yet is added once as a linked copy (LinkId
                // = u.Id); when linked users exist, each is overwritten instead, and a user that
                // isn't new and has none is left alone.
                if (linked == "" && isNew)
                {
                    SaveCopyIn(db, u.Id, 0, deptId, u.Id, false, false);
                }
                // Empty entries are dropped, so an empty linked list makes this loop do nothing.
                foreach (string id in linked.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    SaveCopyIn(db, u.Id, int.Parse(id), deptId, u.Id, false, false);
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            // A failure in any database ends the loop and is recorded as the error.
            SetErr(ex);
            return false;
        }
    }

    /// <summary>
    /// Tells the IM server that user u logs in anew (esopLogin), so that it takes the account's changed or cleared
    /// password; sent only when notifyIm.
    /// </summary>
    private void InvokeOnLogin(ESUser u, bool isIm, bool notifyIm, bool withSession)
    {
        if (!notifyIm)
        {
            return;
        }
        cMsgInfoNew m = new cMsgInfoNew();
        m.UserInfo.Uid = u.Id.ToString();
        m.UserInfo.UserLogin = u.Login;
        m.UserInfo.UserName = u.Name;
        m.UserInfo.Db = m_oConnState.db;
        m.UserInfo.Server = m_oConnState.server;
        m.UserInfo.IsIm = isIm;
        // The session id is sent only when withSession; the message carries this connection's
        // database and server.
        if (withSession)
        {
            m.UserInfo.SessionId = m_oConnState.loginInfo.sesId;
        }
        m.MsgInfo.ESop = CESEnum_IMesop.esopLogin;
        cIMA.SendMsgNotify(m_oConnState, m);
    }

    /// <summary>Saves the global user u here (ESSystem); SyncGlobalUserToApp then writes it into the applications.</summary>
    public bool SaveGlobalUser(ref ESUser u)
    {
        return Save(ref u, false, false, true);
    }

    /// <summary>Deletes the global user id here (ESSystem); Delete removes the users linked to it in the applications.</summary>
    public bool DeleteGlobalUser(int id)
    {
        return Delete(id);
    }

    /// <summary>Deletes, in every application database, the users linked to the global user u.</summary>
    public bool SyncGlobalUserDel(ESUser u)
    {
        try
        {
            SynchronousLinkedUser(u.Id.ToString());
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
    }

    /// <summary>Adds or updates the users in one transaction; stops at the first error.</summary>
    public bool ImportUsers(ESUsers users)
    {
        bool bt = false;
        try
        {
            BeginTrans(ref bt);
            for (int i = 0; i < users.Count; i++)
            {
                // The item is copied to a local first because Save takes it by ref, which an
                // indexer can't supply.
                ESUser u = users[i];
                if (!Save(ref u, false, false, true))
                {
                    // A failed Save throws so that the catch rolls back every user saved so far in
                    // this call.
                    ThrowError(ErrInfo);
                }
            }
            return CommitTrans(ref bt);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            RollbackTrans(ref bt);
            return false;
        }
        finally
        {
            EndTrans(bt);
        }
    }

    /// <summary>Adds or updates the global users here (ESSystem) and writes each into the applications.</summary>
    public bool ImportGlobalUsers(ESUsers users)
    {
        // The import commits before any copying, so a failed copy later leaves the imported global
        // users in place.
        if (!ImportUsers(users))
        {
            return false;
        }
        foreach (ESUser u in users)
        {
            // Each user is copied with its own department and isNew true, which adds a linked copy
            // only where none exists yet; the first failure stops the loop.
            if (!SyncGlobalUserToApp(u, u.DeptId, true))
            {
                return false;
            }
        }
        return true;
    }

    /// <summary>The users of every application database (one entry each, not keyed), null on an error.</summary>
    public ESUsers GetAllUsersInApps()
    {
        ESUsers all = new ESUsers();
        foreach (string db in OtherAppDbs())
        {
            ESUserRepo tmpRepo = new ESUserRepo();
            tmpRepo.Connect(m_oConnState, db, "");
            ESUsers users = tmpRepo.GetAll();
            if (users == null)
            {
                SetErr(tmpRepo.ErrInfo);
                return null;
            }
            // Lists are appended as they come, so a user present in several databases appears once
            // per database; the current database is not included.
            all.AddRange(users);
        }
        return all;
    }

    /// <summary>The users (column UserId) of the departments deptIds and their sub-departments.</summary>
    public IESRecordset GetRsInDepts(string deptIds, ref string ordFlds, ref string styFlds)
    {
        // A department's sub-departments are those whose Path starts with its Path, joined with
        // ||: p.Path "01" matches s.Path "0102". ordFlds and styFlds are left as the caller passed
        // them.
        string sql = "select u.UserId from ES_User u where u.DeptId in (select s.DeptId from ES_Dept s, ES_Dept p where p.DeptId in ("
            + IdList(deptIds) + ") and (s.DeptId = p.DeptId or s.Path like p.Path || '%'))";
        return m_oDba.ExecQuery(sql, new cESParams());
    }

    /// <summary>
    /// One page (pageIndex from 0, all when pageSize is 0) of the users of department deptId (0: all) and its
    /// sub-departments whose name, login, phone or mail is like search, sorted by sort (order 1 ascending); count gets
    /// the total, ordFlds the columns, styFlds none (no column is drawn as a picture).
    /// </summary>
    public IESRecordset GetRs(string deptId, string search, out int count, out string ordFlds, out string styFlds, int pageSize,
        int pageIndex, string sort, int order, bool outerOnly, bool withDisabled)
    {
        ordFlds = "UserId,UserName,DispName,UserLogin,DeptId,DeptName,MobilePhone,Email,AccState,RoleNames,LinkId";
        styFlds = "";
        string where = " where 1 = 1";
        cESParams ps = new cESParams();
        int n = 0;
        int id;
        // A deptId that isn't a number, or is 0, means no department filter.
        if (int.TryParse(deptId, out id) && id != 0)
        {
            where += " and u.DeptId in (select s.DeptId from ES_Dept s, ES_Dept p where p.DeptId = ? and (s.DeptId = p.DeptId or s.Path like p.Path || '%'))";
            ps.SetInt(n++, "DeptId", id);
        }
        if (!string.IsNullOrEmpty(search))
        {
            where += " and (u.UserName like ? or u.UserLogin like ? or u.MobilePhone like ? or u.Email like ?)";
            // The same search text fills all four placeholders and is bound as given, so any
            // wildcard has to be in search itself; parameter positions follow n, department first.
            for (int i = 0; i < 4; i++) ps.SetText(n++, "Search" + i, search);
        }
        // outerOnly keeps users flagged IsOuter; unless withDisabled, only users with AccState 0
        // or null remain.
        if (outerOnly) where += " and coalesce(u.IsOuter, 0) = 1";
        if (!withDisabled) where += " and coalesce(u.AccState, 0) = 0";
        string from = " from ES_User u left join ES_Dept d on d.DeptId = u.DeptId";
        // The total is counted with the same filters before paging; a failed count gives 0.
        IESRecordset rs = m_oDba.ExecQuery("select count(*)" + from + where, ps);
        count = rs == null ? 0 : rs.get_fieldsInt(0, 0);
        rs?.Dispose();
        // sort is used only when it equals one of the ordFlds names, else the order is OrdNum then
        // UserId. order 1 is ascending and any other value descending: sort "UserName" with order
        // 2 gives "UserName desc".
        string orderBy = ordFlds.Split(',').Contains(sort ?? "") ? sort + (order == 1 ? "" : " desc") : "u.OrdNum, u.UserId";
        string sql = "select u.UserId, u.UserName, u.DispName, u.UserLogin, u.DeptId, d.DeptName, u.MobilePhone, u.Email, u.AccState, u.RoleNames, u.LinkId"
            + from + where + " order by " + orderBy;
        // Paging uses limit and offset: pageSize 10 and pageIndex 2 give limit 10 offset 20, and a
        // negative index counts as 0.
        if (pageSize > 0) sql += " limit " + pageSize + " offset " + (pageSize * Math.Max(pageIndex, 0));
        return m_oDba.ExecQuery(sql, ps);
    }

    /// <summary>The users (column UserId) holding a role of user userId, in department rootDeptId and below when it is given.</summary>
    public IESRecordset GetUserLists(int userId, string rootDeptId, string exceptUserIds)
    {
        // Users sharing any role with userId, userId itself included when it has a role; distinct
        // keeps one row per user however many roles are shared.
        string sql = "select distinct b.UserId from ES_UserRole a join ES_UserRole b on b.RoleId = a.RoleId join ES_User u on u.UserId = b.UserId where a.UserId = ?";
        cESParams ps = new cESParams();
        ps.SetInt(0, "UserId", userId);
        if (!string.IsNullOrEmpty(rootDeptId))
        {
            sql += " and u.DeptId in (select s.DeptId from ES_Dept s, ES_Dept p where p.DeptId in (" + IdList(rootDeptId)
                + ") and (s.DeptId = p.DeptId or s.Path like p.Path || '%'))";
        }
        return m_oDba.ExecQuery(sql, ps);
    }

    /// <summary>The extra properties of the users uIds (comma list), by user id.</summary>
    public Dictionary<int, CESType_UserAddProp> GetUsersAddProp(string uIds, ESAddPropSettings settings)
    {
        Dictionary<int, CESType_UserAddProp> props = new Dictionary<int, CESType_UserAddProp>();
        try
        {
            foreach (string s in IdList(uIds).Split(','))
            {
                int id = int.Parse(s);
                // Ids of 0 or below and repeated ids are skipped; each remaining id costs one
                // GetAddProp query.
                if (id > 0 && !props.ContainsKey(id)) props.Add(id, GetAddProp(id, settings));
            }
        }
        catch (Exception ex)
        {
            // An error stops the loop, but the entries built so far are still returned with the
            // error recorded.
            SetErr(ex);
        }
        return props;
    }

    /// <summary>The registrations (ES_UserRegInfo) in state state, with the department chosen for each; limited to the departments deptIds (and below) when they are given.</summary>
    public IESRecordset GetRs_reg(CESEnum_UserRegState state, string deptIds)
    {
        // The department comes from the account in ES_User, not from the registration; with
        // deptIds given, a registration without an account drops out because its DeptId is null.
        string sql = "select r.UserId, r.UserName, r.UserLogin, r.DeptName, u.DeptId, r.MobilePhone, r.Email, r.Company, r.Address, r.Telephone,"
            + " r.UserDesc, r.RegTime, r.RegState, r.Approver, r.DealTime, r.NoPassReason, r.IsOuter"
            + " from ES_UserRegInfo r left join ES_User u on u.UserId = r.UserId where r.RegState = ?";
        cESParams ps = new cESParams();
        ps.SetInt(0, "RegState", (int)state);
        if (!string.IsNullOrEmpty(deptIds))
        {
            sql += " and u.DeptId in (select s.DeptId from ES_Dept s, ES_Dept p where p.DeptId in (" + IdList(deptIds)
                + ") and (s.DeptId = p.DeptId or s.Path like p.Path || '%'))";
        }
        // Rows come oldest registration first; a null result records the accessor's error.
        IESRecordset rs = m_oDba.ExecQuery(sql + " order by r.RegTime", ps);
        if (rs == null) SetErr(m_oDba.errDescription);
        return rs;
    }

    /// <summary>
    /// Passes (in department deptId, 0 keeps it, with the roles roleIds) or rejects (with reason) the registrations of the
    /// users userIds: the registration and the account take the state, the approver and the time.
    /// </summary>
    public bool RegAudit(string userIds, bool passed, int deptId, string roleIds, string reason, int global = 0)
    {
        bool bt = false;
        try
        {
            BeginTrans(ref bt);
            // Every id gets the same outcome, and the whole list commits or rolls back together.
            CESEnum_UserRegState state = passed ? CESEnum_UserRegState.passed : CESEnum_UserRegState.rejected;
            foreach (string s in IdList(userIds).Split(','))
            {
                int id = int.Parse(s);
                cESParams ps = new cESParams();
                ps.SetInt(0, "RegState", (int)state);
                ps.SetText(1, "Approver", m_oConnState.loginInfo.userName ?? "");
                ps.SetText(2, "NoPassReason", reason ?? "");
                ps.SetInt(3, "UserId", id);
                // DealTime is set by the database (localtimestamp) and Approver is the logged-in
                // user's name.
                string sql = "update ES_UserRegInfo set RegState = ?, Approver = ?, DealTime = localtimestamp, NoPassReason = ? where UserId = ?";
                if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
                // deptId is bound twice because the placeholders are positional: 0 keeps the
                // account's department, any other value replaces it.
                sql = "update ES_User set RegState = ?, DeptId = case when ? = 0 then DeptId else ? end where UserId = ?";
                ps = new cESParams();
                ps.SetInt(0, "RegState", (int)state);
                ps.SetInt(1, "DeptId", deptId);
                ps.SetInt(2, "DeptId2", deptId);
                ps.SetInt(3, "UserId", id);
                if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
                // Each role in roleIds is inserted for the user with DeptScope 0, whichever
                // outcome was chosen; an empty roleIds adds none.
                foreach (string r in string.IsNullOrEmpty(roleIds) ? new string[0] : IdList(roleIds).Split(','))
                {
                    ps = new cESParams();
                    ps.SetInt(0, "UserId", id);
                    ps.SetInt(1, "RoleId", int.Parse(r));
                    sql = "insert into ES_UserRole (UserId, RoleId, DeptScope) select ?, ?, 0";
                    if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
                }
            }
            return CommitTrans(ref bt);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            RollbackTrans(ref bt);
            return false;
        }
        finally
        {
            EndTrans(bt);
        }
    }

    /// <summary>Moves the rejected registrations of the users userIds into the recycle bin (ES_UserRegInfoHis) and deletes their accounts.</summary>
    public bool DelAuditNoPass(string userIds)
    {
        // The rejected state is both the filter on the source rows and the state stored in the
        // bin.
        return MoveRegInfo(userIds, "ES_UserRegInfo", "ES_UserRegInfoHis", (int)CESEnum_UserRegState.rejected, true);
    }

    /// <summary>Takes the registrations of the users userIds back from the recycle bin: they wait for an audit again, with their accounts.</summary>
    public bool RollbackRegUser(string userIds, int global)
    {
        // Restoring applies no state filter: each listed row comes back as waiting and gets an
        // account if it has none.
        return MoveRegInfo(userIds, "ES_UserRegInfoHis", "ES_UserRegInfo", (int)CESEnum_UserRegState.waiting, false);
    }

    /// <summary>
    /// Column list shared by the insert and the select in MoveRegInfo; in the select, RegState is
    /// replaced by the target state as a literal.
    /// </summary>
    private const string RegInfoCols = "UserId, IsOuter, RegTime, UserName, UserLogin, UserPwd, PwdType, P2, DeptName, MobilePhone, Email, Company, Address, Zipcode, Telephone, UserDesc, RegState, Approver, DealTime, NoPassReason";

    /// <summary>Moves registrations between ES_UserRegInfo and its recycle bin; the account is deleted with it, or added again in state.</summary>
    private bool MoveRegInfo(string userIds, string from, string to, int state, bool delete)
    {
        bool bt = false;
        try
        {
            BeginTrans(ref bt);
            // Steps in order: clear the target rows of these ids, copy the source rows with the
            // new state, delete or re-add the accounts, then delete from the source only the ids
            // that reached the target.
            string ids = IdList(userIds);
            // Clearing first keeps a repeated move from leaving two rows for one id.
            string sql = "delete from " + to + " where UserId in (" + ids + ")";
            if (!m_oDba.ExecSql(ref sql, new cESParams())) ThrowError(m_oDba.errDescription);
            // With state 2, for example, the select reads "... UserDesc, 2, Approver ..."; when
            // deleting, only source rows already in that state are copied.
            sql = "insert into " + to + " (" + RegInfoCols + ") select " + RegInfoCols.Replace("RegState", state.ToString()) + " from " + from
                + " where UserId in (" + ids + ")" + (delete ? " and RegState = " + state : "");
            if (!m_oDba.ExecSql(ref sql, new cESParams())) ThrowError(m_oDba.errDescription);
            // Deleting removes the accounts of the ids now in the target; restoring adds accounts
            // only for ids without one, with AccState 0, the display name set to the user name,
            // and the department whose DeptNo is '_out' for outer users or '_root' otherwise.
            sql = delete
                ? "delete from ES_User where UserId in (select UserId from " + to + " where UserId in (" + ids + "))"
                : "insert into ES_User (UserId, UserName, DispName, UserLogin, UserPwd, PwdType, P2, MobilePhone, Email, IsOuter, RegState, AccState, DeptId)"
                  + " select UserId, UserName, UserName, UserLogin, UserPwd, PwdType, P2, MobilePhone, Email, IsOuter, " + state + ", 0,"
                  + " (select d.DeptId from ES_Dept d where d.DeptNo = case when coalesce(r.IsOuter, 0) = 1 then '_out' else '_root' end)"
                  + " from " + from + " r where UserId in (" + ids + ") and not exists (select 1 from ES_User x where x.UserId = r.UserId)";
            if (!m_oDba.ExecSql(ref sql, new cESParams())) ThrowError(m_oDba.errDescription);
            // Only ids that reached the target leave the source, so rows that failed the state
            // filter stay where they were.
            sql = "delete from " + from + " where UserId in (select UserId from " + to + " where UserId in (" + ids + "))";
            if (!m_oDba.ExecSql(ref sql, new cESParams())) ThrowError(m_oDba.errDescription);
            return CommitTrans(ref bt);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            RollbackTrans(ref bt);
            return false;
        }
        finally
        {
            EndTrans(bt);
        }
    }
}
