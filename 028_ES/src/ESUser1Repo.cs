/*
 * Maps the ES_User table, read through the ES_v_User view, and its ES_UserPwdHis history table
 * onto ESUser1 objects, and carries out account operations on them. These cover lookup by id or by
 * one of several login keys, a password change checked against the login rule and past passwords,
 * SMS and e-mail verification codes, and locking or unlocking a user in the current database or
 * across the databases listed in ES_Application. Init_ registers the schema once, from the
 * constructor. Every operation then works through the shared MainTable, whose filters and values
 * persist between calls on one instance, so most methods clear them first. Lookups pass through
 * InternalGetOne_ and SetUserBase_, and every writing method passes its open-transaction flag to
 * EndTrans in a finally block.
 */
using System;

/// <summary>
/// Relies on the MainTable, SubTable, transaction, connection and error members it inherits from
/// BOSet. One instance holds one connection and one table state at a time.
/// </summary>
public class ESUser1Repo : BOSet
{
    #region Enum definitions

    /// <summary>
    /// Base for this class's error numbers. Codes are raised as offsets from it, so
    /// _firstErrorNumber + 31 gives 1131 and _firstErrorNumber + 9 gives 1109.
    /// </summary>
    private const int _firstErrorNumber = 1100; // 错误码增加常量  2021年10月16日

    /// <summary>
    /// Names some of the offsets: user_not_found is 1131, user_found_error is 1109,
    /// can_not_delete_super_of_other_user is 1107 and can_not_delete_logon_user is 1185.
    /// InternalGetOne_ raises the first two as literal sums rather than through this enum.
    /// </summary>
    private enum em_Err
    {
        user_not_found = _firstErrorNumber + 31,
        user_found_error = _firstErrorNumber + 9,
        can_not_delete_super_of_other_user = _firstErrorNumber + 7,
        can_not_delete_logon_user = _firstErrorNumber + 85,

        Undefined = -1
    }

    #endregion

    #region Abstract methods

    /// <summary>
    /// Both overrides are empty. Mapping a row to an ESUser1 is done by SetUserBase_, and writes
    /// set column values on MainTable directly.
    /// </summary>
    override protected void GetBO_()
    {
    }
    override protected void SetBO_()
    {
    }
    #endregion
    #region Constructors
    /// <summary>
    /// 无参构造
    /// </summary>
    public ESUser1Repo()
    {
        // Runs schema registration so the columns, alternate keys and history sub-table exist
        // before any lookup or update on this instance.
        Init_();
    }
    /// <summary>
    /// Registers main table ES_User, read through ES_v_User, then its columns, two alternate keys
    /// and the ES_UserPwdHis sub-table. The column names given here are the same string literals
    /// the other methods read and write, so renaming a column means changing those calls as well.
    /// </summary>
    override protected void Init_()
    {
        //设置主表
		SetMainTable("ES_User", "ES_v_User", "", "", "", "");
        //设置主表字段
        AddFldInMain("UserId", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("UType", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_User_UType), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("BuiltIn", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_User_BuiltIn), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("DeptId", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("DeptNo", CLDBCommon.ESDataTypes.nvarchar, "", "", 0, false,
            CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("DeptName", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_User_DeptName), "", 0, false,
            CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("DeptFullName", CLDBCommon.ESDataTypes.nvarchar, "", "", 0, false,
            CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("Path", CLDBCommon.ESDataTypes.nvarchar, "", "", 0, false,
            CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("FirstName", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("LastName", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("UserName", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_User_UserName), "", 300, false,
            CESEnum_SysId.none, false, "", "", 0, true, true, "", false, false, false);
        AddFldInMain("DispName", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_User_DispName), "", 300, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("UserLogin", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_User_UserLogin), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // UserPwd is read into ESUser1.PwdSM3SM4 and P2 into PwdMd5SM4. ChgPwd writes both of them
        // together with PwdType.
        AddFldInMain("UserPwd", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("MobilePhone", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_User_MobilePhone), "", 200, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("Email", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_User_Email), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("PwdDate", CLDBCommon.ESDataTypes.datetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("AccState", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_User_AccState), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("RegState", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("LockDate", CLDBCommon.ESDataTypes.datetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("Domain", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("LdDn", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("IpList", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("MacList", CLDBCommon.ESDataTypes.nvarchar, "", "", 500, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("SynLogin", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
			CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ExitOnNewLogin", CLDBCommon.ESDataTypes.integer, "", "", 0, false,
			CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("IsOuter", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OCompany", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OAddress", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OZipcode", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OTelephone", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("PwdNoChange", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        //扩增字段
        AddFldInMain("UseOtpAuth", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
			CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OtpTokenId", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("NoAgent", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ImId", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ImSignature", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("AddPwd", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // RoleNames has the widest text limit of the main columns, at 2000.
        AddFldInMain("RoleNames", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_User_RoleNames), "", 2000, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("LoginCheckType", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 10, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("FpEnabled", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_User_FpEnabled), "", 0, false,
            CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("FpGathered", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_User_FpGathered), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("SmsVerify", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_User_SmsVerify), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // SmsVCode and SmsVCodeTime are written by SetVerCode and read by VerifyCode. The
        // EmailVCode pair below is written by SetEmailVerCode and read by VerifyEmailCode.
        AddFldInMain("SmsVCode", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("SmsVCodeTime", CLDBCommon.ESDataTypes.datetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("EmailVerify", CLDBCommon.ESDataTypes.integer, GetDisplayName(Enum_DispName.ES_User_EmailVerify), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("EmailVCode", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("EmailVCodeTime", CLDBCommon.ESDataTypes.datetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("WxAccount", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_User_WxAccount), "", 100, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("LstLoginTime", CLDBCommon.ESDataTypes.datetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OrdNum", CLDBCommon.ESDataTypes.integer, "", "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("WxUserId", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 30, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("DingUserId", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 30, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("FsUserId", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 30, false,
			CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OpenId", CLDBCommon.ESDataTypes.nvarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
			CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.datetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.datetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("FpTemplate1", CLDBCommon.ESDataTypes.nvarchar, "", "", 0, false,
            CESEnum_SysId.none, true, "", "", 0, false, true, "", true, false, false);
        AddFldInMain("FpTemplate2", CLDBCommon.ESDataTypes.nvarchar, "", "", 0, false,
            CESEnum_SysId.none, true, "", "", 0, false, true, "", true, false, false);
        AddFldInMain("SleepMn", CLDBCommon.ESDataTypes.integer, "", "", 0, false,
			CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        // CheckPwdRule_ tests LinkId > 0 on the loaded user, and SetUserBase_ copies it into
        // ESUser1.LinkId.
        AddFldInMain("LinkId", CLDBCommon.ESDataTypes.integer, "", "", 0, false,
			CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("AddPwdType", CLDBCommon.ESDataTypes.integer, "", "", 0, false,
			CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("PwdType", CLDBCommon.ESDataTypes.integer, "", "", 0, false,
			CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("P2", CLDBCommon.ESDataTypes.nvarchar, "", "", 0, false,
			CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        // UserLogin and UserName are registered as alternate keys. The lookups in GetOne(string,
        // ...) filter on these and the other identifier columns.
        MainTable.AddAk("UserLogin", 0);
        MainTable.AddAk("UserName", 0);

        // One user row to many history rows. ChgPwd appends one row on each change, and
        // CheckPwdRule_ reads them newest first by CreTime.
        AddSubTable("ES_UserPwdHis", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");

        AddFldInSub("ES_UserPwdHis", "UserId", CLDBCommon.ESDataTypes.integer, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserPwdHis", "CreTime", CLDBCommon.ESDataTypes.datetime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserPwdHis", "Pwd", CLDBCommon.ESDataTypes.nvarchar, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserPwdHis", "PwdType", CLDBCommon.ESDataTypes.integer, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserPwdHis", "UpdTime", CLDBCommon.ESDataTypes.datetime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // Links history rows to ES_User by UserId. The first delete action is cascade and the
        // second is none.
        AddFk("ES_UserPwdHis", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
    }
    #endregion
	///主表操作
    /// <summary>
    /// 按ID加载用户
    /// </summary>
    /// <param name="userId">用户Id</param>
    /// <returns>当被操作的库中没有用户信息时，返回null。出错时返回null，此时ErrInfo被设置为错误信息。</returns>
    public ESUser1 GetOne(int userId, CLDBCommon.IDBAccessor dba = null)
    {
        // MainTable keeps filters and values from whatever ran before on this instance. Without
        // clearing them, a leftover filter would narrow this lookup.
        ClearFilter();
        ClearValues();
        MainTable.SetFilter("UserId", userId);
        // Returns null both when no row matches and on error. ErrInfo tells them apart: 1131 for
        // no row, and 1109 when an existing error description was wrapped.
        return InternalGetOne(dba);
    }
    /// <summary>
    /// 按照指定的查询关键字名称查询一条记录
    /// </summary>
    /// <param name="keyName">查询关键字名称</param>
    /// <param name="nameOrLogin">指定的关键字取值</param>
    /// <returns>如果操作无异常，并在数据库中找到了相应记录，则返回对应的记录；如果执行无异常，但数据库中没有对应记录，则返回null；如果执行过程中有异常，则返回null，并将ErrInfo置为相应信息。</returns>
    public ESUser1 GetOne(string nameOrLogin, CESEnum_KeyName keyName, CLDBCommon.IDBAccessor dba = null, string mainFlds = "")
    {
        ClearFilter();
        ClearValues();

        // Chooses the column that nameOrLogin is matched against. For example, esByNo filters
        // UserLogin and esbyname filters UserName.
        switch (keyName)
        {
            case CESEnum_KeyName.esbyname:
                MainTable.SetFilter("UserName", nameOrLogin);
                break;
            case CESEnum_KeyName.esByNo:
                MainTable.SetFilter("UserLogin", nameOrLogin);
                break;
            case CESEnum_KeyName.esByDingUserId:
                MainTable.SetFilter("DingUserId", nameOrLogin);
                break;
            case CESEnum_KeyName.esByWxUserId:
                MainTable.SetFilter("WxUserId", nameOrLogin);
                break;
            case CESEnum_KeyName.esByWxMiniOpenId:
                MainTable.SetFilter("OpenId", nameOrLogin);
                break;
            case CESEnum_KeyName.esByFsUserId:
                MainTable.SetFilter("FsUserId", nameOrLogin);
                break;
            // Any key not listed falls back to a UserId filter of 0, so the lookup runs on id 0
            // instead of failing here.
            default:
                MainTable.SetFilter("UserId", 0);
                break;

        }
        // mainFlds is passed through to the base GetOne. ChgPwd supplies a comma-separated column
        // list here, so only those columns are fetched for it.
        return InternalGetOne(dba, false, mainFlds);
    }
    /// <summary>
    /// 具体获取一条用户记录的
    /// </summary>
    /// <returns></returns>
    private ESUser1 InternalGetOne(CLDBCommon.IDBAccessor dba = null, bool fromRepo = false, string mainFlds = "")
    {
        try
        {
            // A false result means InternalGetOne_ has already set ErrInfo, either for a failed
            // query or for no matching row.
            if (!InternalGetOne_(dba, fromRepo, mainFlds))
            {
                return null;
            }
            ESUser1 user = new ESUser1();
            // The returned user is the one SetUserBase_ builds from row 0 of the loaded MainTable.
            user = SetUserBase_();
            return user;


        }
        catch (System.Exception error)
        {
            // Exceptions from mapping are turned into ErrInfo and a null result, the same return
            // used for no row.
            SetErr(error);
            return null;
        }

    }
    /// <summary>
    /// 设置用户对象属性
    /// </summary>
    /// <returns></returns>
    private ESUser1 SetUserBase_(int iRowPosition = 0)
    {
        // Copies the row at iRowPosition, 0 by default, into a fresh ESUser1 marked as existing in
        // the database. Integer flag columns become true only when they equal Enum_Logic.yes, so
        // any other stored value, including 0, reads as false.
        ESUser1 user = new ESUser1();
        user.ExistsInDB = true;

        user.Id = MainTable.GetFldValue<System.Int32>("UserId", iRowPosition);
        // UType and PwdType are cast straight from the stored integers into their enums, with no
        // range check.
        user.UType = (CESEnum_UserType)MainTable.GetFldValue<int>("UType", iRowPosition);
        user.BuiltIn = (MainTable.GetFldValue<int>("BuiltIn", iRowPosition) == (Int32)Enum_Logic.yes);
        user.FirstName = MainTable.GetFldValue<System.String>("FirstName", iRowPosition);
        user.LastName =  MainTable.GetFldValue<System.String>("LastName", iRowPosition);
        user.Name =  MainTable.GetFldValue<System.String>("UserName", iRowPosition);
        user.DispName = MainTable.GetFldValue<System.String>("DispName", iRowPosition);
        user.Login = MainTable.GetFldValue<System.String>("UserLogin", iRowPosition);
        // Both stored password forms and PwdType are copied, so VerifyPwd on the returned user can
        // work with whichever form the row holds.
        user.PwdSM3SM4 = MainTable.GetFldValue<System.String>("UserPwd", iRowPosition);
        user.PwdType = (CESEnum_PwdType)MainTable.GetFldValue<int>("PwdType", iRowPosition);
        user.PwdMd5SM4 = MainTable.GetFldValue<System.String>("P2", iRowPosition);
        user.MobilePhone = MainTable.GetFldValue<System.String>("MobilePhone", iRowPosition);
        user.PwdDate = MainTable.GetFldValue<System.DateTime>("PwdDate", iRowPosition);
        user.AccState = MainTable.GetFldValue<System.Int32>("AccState", iRowPosition);
        user.RegState = (MainTable.GetFldValue<System.Int32>("RegState", iRowPosition));
        user.Domain = MainTable.GetFldValue<System.String>("Domain", iRowPosition);
        user.LdDn = MainTable.GetFldValue<System.String>("LdDn", iRowPosition);
        user.IpList = MainTable.GetFldValue<System.String>("IpList", iRowPosition);
        user.MacList = MainTable.GetFldValue<System.String>("MacList", iRowPosition);
        user.SynLogin = (MainTable.GetFldValue<System.Int32>("SynLogin", iRowPosition) == (Int32)Enum_Logic.yes);
        user.SleepMn = MainTable.GetFldValue<System.Int32>("SleepMn", iRowPosition);
        user.UseOtpAuth = (MainTable.GetFldValue<System.Int32>("UseOtpAuth", iRowPosition) == (Int32)Enum_Logic.yes);
        user.OtpTokenId =  MainTable.GetFldValue<System.String>("OtpTokenId", iRowPosition);
        MainTable.GetFldValue<System.String>("LoginCheckType", iRowPosition);
        user.SmsVerify = (MainTable.GetFldValue<System.Int32>("SmsVerify", iRowPosition) == (Int32)Enum_Logic.yes);
        user.Email = MainTable.GetFldValue<System.String>("Email", iRowPosition);
        user.EmailVerify = (MainTable.GetFldValue<System.Int32>("EmailVerify", iRowPosition) == (Int32)Enum_Logic.yes);
        user.ExitOnNewLogin = (MainTable.GetFldValue<System.Int32>("ExitOnNewLogin", iRowPosition) == (Int32)Enum_Logic.yes);
        // OrigId, OrigName and OrigLogin record the key values as loaded from the row.
        user.OrigId = user.Id;
        user.OrigName = user.Name;
        user.OrigLogin = user.Login;
        user.LinkId = MainTable.GetFldValue<System.Int32>("LinkId", iRowPosition);
        return user;
    }
    /// <summary>
    /// 执行单条用户查询的方法
    /// </summary>
    /// <param name="dba">外部传入的连接</param>
    /// <returns></returns>
    private bool InternalGetOne_(CLDBCommon.IDBAccessor dba = null, bool fromRepo = false, string mainFlds = "")
    {
        try
        {
            // When the caller passes an accessor, the read joins that accessor's transaction
            // instead of running on this instance's own.
            if (dba != null)
            {
                JoinTrans(dba);
            }

            if (GetOne(fromRepo, "", mainFlds))
            {
                // A successful query can still return no rows. That case is turned into an error,
                // so the method only returns true when at least one row is loaded.
                if (MainTable.RecordNum == 0)
                {
                    // A description already present in ErrInfo is wrapped into error 1109 with its
                    // number appended. For example, description "x" with number 5 becomes the
                    // argument "x(5)". Otherwise 1131 is raised.
                    if (ErrInfo.ErrDescription != "")
                    {
                        SetErr(_firstErrorNumber + 9, new string[] { ErrInfo.ErrDescription + "(" + ErrInfo.ErrNumber  + ")" });
                    }
                    else
                    {
                        SetErr(_firstErrorNumber + 31);
                    }
                    return false;
                }
                return true;
            }
            else
            {
                return false;
            }
        }
        catch (System.Exception error)
        {
            SetErr(error);
            return false;
        }
    }
    /// <summary>
    /// Changes the password of the user with login userLogin. The steps run in order: load the user
    /// with only the password-related columns, check the old password unless reset is true, then
    /// check the new password against the login rule and history. After that, one transaction
    /// updates ES_User, inserts a history row, writes an audit entry and commits.
    /// </summary>
    public bool ChgPwd(string oldPwd, string newPwd, string userLogin, CLDBCommon.IDBAccessor dba = null, bool reset = false)
    {
        bool bTransOpen = false;
        try
        {
            ClearValues();
            MainTable.SetFilter("UserLogin", userLogin);
            ESUser1 cu = GetOne(userLogin, CESEnum_KeyName.esByNo, null, "UserId,UserPwd,UserName,UserLogin,PwdType,P2");
            if (cu == null)
            {
                return false;
            }
            // reset true skips the old-password check entirely. A wrong old password raises error
            // 1129.
            if (!reset && !cu.VerifyPwd(oldPwd))
            {
                SetErr(_firstErrorNumber + 29);
                return false;
            }
            // CheckPwdRule_ calls GetOne(userId), which clears and reloads MainTable with this
            // user's full row. The field values set below are applied to that reloaded state.
            if (!CheckPwdRule_(newPwd, cu.Id))
            {
                return false;
            }
            //修改当前用户的密码，将新密码写入数据库中
            BeginTrans(ref bTransOpen);
            // The values written below are read from cu after Pwd is assigned, so they are
            // whatever ESUser1 derives from the new password.
            cu.Pwd = newPwd;
            MainTable.SetFldValue("UserPwd", cu.PwdSM3SM4);
            MainTable.SetFldValue("PwdType", cu.PwdType);
            MainTable.SetFldValue("P2", cu.PwdMd5SM4);
            // PwdDate gets the database's own system-time expression, marked plainText like the
            // other dbFuncSpec values in this class.
            MainTable.SetFldValue("PwdDate", dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime),0,false,null, Enum_FldValueState.plainText);
            BOTable pwdHisTable = SubTable("ES_UserPwdHis");
            // The history row stores the same password form and type as the user row, so
            // CheckPwdRule_ can later compare against it with ESUser1.CheckPwd.
            pwdHisTable.SetFldValue("UserId", cu.Id);
            pwdHisTable.SetFldValue("Pwd", cu.PwdSM3SM4);
            pwdHisTable.SetFldValue("PwdType", cu.PwdType);
            // No key column is named here. Only UserPwd, PwdDate, PwdType and P2 are written, to
            // the row MainTable holds from the lookups above.
            if (!MainTable.Update2DB(-1, "", "UserPwd,PwdDate,PwdType,P2"))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            // Only UserId, Pwd and PwdType are inserted. CreTime, which CheckPwdRule_ sorts on, is
            // not in the list.
            if (!pwdHisTable.Add2DB(-1, "UserId,Pwd,PwdType"))
            {
                SetErr(pwdHisTable.ErrInfo);
                return false;
            }
            // When the connection state has no logged-in user id (0), the changed user's id, login
            // and name are filled in before the audit entry is written with m_oConnState.
            if (m_oConnState.loginInfo.userId == 0)
            {
                m_oConnState.loginInfo.userId = cu.Id;
                m_oConnState.loginInfo.userLogin = cu.Login;
                m_oConnState.loginInfo.userName = cu.Name;
            }
            // Message 1130 is used both as the title and as the text of the audit entry.
            ESLogItem sAuditLog = new ESLogItem(GetErrMsg(_firstErrorNumber + 30), GetErrMsg(_firstErrorNumber + 30),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            DBHelper.LogAction(sAuditLog, m_oDba, m_oConnState);
            return CommitTrans(ref bTransOpen);
        }
        catch (System.Exception error)
        {
            SetErr(error);
            return false;
        }
        finally
        {
            // EndTrans receives the flag on every exit, including the early returns after
            // BeginTrans and the catch path.
            EndTrans(bTransOpen);
        }
    }
    /// <summary>
    /// 检查修改后的密码是否满足条件。
    /// </summary>
    /// <param name="newPwd">要修改为的密文密码</param>
    /// <param name="userId">指定用户Id</param>
    /// <returns>如果满足修改密码要求则返回true，否则返回false</returns>
    private bool CheckPwdRule_(string newPwd, int userId)
    {
        // Loads the user by id to read LinkId, connects a global-safety repository, and gets the
        // login rule from it. The new password must pass the rule and must not match any of the
        // newest PwdCycle history entries. Errors are stored on this instance.
        ESGlobalSafeRepo r = new ESGlobalSafeRepo();
        // This GetOne clears and reloads MainTable, which ChgPwd relies on for its update.
        ESUser1 u = GetOne(userId);
        if (u == null)
        {
            return false;
        }
        if (u.LinkId > 0)
        {
            r.Connect(m_oConnState, "", "");
        }
        else
        {
            r.Connect(m_oConnState, "", "");
        }
        CESType_LoginRule loginRule = r.GetLoginRule();

        // A missing rule counts as failure, and the repository's error is copied into this
        // instance.
        if (loginRule == null)
        {
            SetErr(r.ErrInfo);
            return false;
        }
        // The password is checked against the rule's own conditions first. If it fails, the rule's
        // error is copied.
        bool bRelt = loginRule.CheckLoginPwd(newPwd);
        if (!bRelt)
        {
            SetErr(loginRule.ErrInfo);
            return false;
        }


        string pwd = "";
        CESEnum_PwdType pwdType;
        bool bExists = false;
        // The history is compared only when the rule sets a password cycle. The cycle value then
        // caps how many history rows are checked.
        if (loginRule.PwdCycle != (int)CESEnum_PwdCycle.none)
        {
            BOTable pwdHisTable = SubTable("ES_UserPwdHis");
            pwdHisTable.ClearValuesAndFilter();
            pwdHisTable.SetFilter("UserId", userId);
            // Sorting by CreTime descending puts the newest passwords first, so the cap keeps the
            // most recent ones.
            CLDBCommon.IESRecordset rs = pwdHisTable.GetRs(false, "", "CreTime desc");
            int count1 = rs.rowCount;
            // Example: with 8 history rows and PwdCycle 5, only the 5 newest are compared. With 3
            // rows and PwdCycle 5, all 3 are compared.
            if (count1 > loginRule.PwdCycle)
            {
                count1 = loginRule.PwdCycle;
            }
            if (count1 > 0)
            {
                for (int i = 0; i < count1; i++)
                {
                    // Each history row's own PwdType is passed, so entries stored under a
                    // different password type are still compared correctly.
                    pwdType = (CESEnum_PwdType)rs.get_fieldsInt((Object)"PwdType");
                    pwd = rs.get_fieldsText("Pwd");
                    bExists = ESUser1.CheckPwd(newPwd, pwd, pwdType);
                    if (bExists)
                    {
                        // A match with any compared entry rejects the password with error 1127, as
                        // a customised message.
                        SetErr(GetErrMsg(_firstErrorNumber + 27), CESEnum_ErrType.Customed);
                        return false;
                    }
                    rs.MoveNext();
                }
            }
        }
        return true;
    }

    /// <summary>
    /// 锁定用户
    /// </summary>
    /// <param name="loginName"></param>
    /// <returns></returns>
    internal bool LockUser(string loginName)
    {
        // Locks the account whose login is loginName in the currently connected database. It sets
        // AccState to locked and LockDate to the database time, logs the action and commits.
        // LockGlobalUser calls it once per application database.
        bool bTransOpen = false;
        try
        {
            MainTable.ClearValues();
            MainTable.SetFldValue("AccState", (int)CESEnum_UserState.locked);
            MainTable.SetFldValue("LockDate", dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), 0,false,null, Enum_FldValueState.plainText);
            // The login is given both as value and as condition. Together with the "UserLogin" key
            // named in Update2DB it selects the row, while only AccState and LockDate are written.
            MainTable.SetFldValue("UserLogin", loginName, loginName);
            BeginTrans(ref bTransOpen);
            if (!MainTable.Update2DB(-1, "UserLogin", "AccState,LockDate"))
            {
                return false;
            }
            // If the log entry fails, the method returns before commit, so the lock is not
            // committed either.
            if (!LogAction(_firstErrorNumber + 23, GetErrMsg(_firstErrorNumber + 41, loginName),
                CESEnum_AppNo.Service, CESEnum_LogType.UserOperation, "", "", "", false, ""))
            {
                return false;
            }
            return CommitTrans(ref bTransOpen);
        }
        catch (System.Exception error)
        {
            SetErr("Error in User.LockUser: " + error.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bTransOpen);
        }
    }

    /// <summary>
    /// 确认验证码是否正确。
    /// </summary>
    /// <param name="userLogin">用户登录名</param>
    /// <param name="verCode">验证码明文</param>
    /// <param name="errorInfo">如果验证码不正确，则返回错误类型，包括：验证码错误，验证码已过期等</param>
    /// <returns>如果验证正确，则返回true；如果验证码不正确，则返回false；如果验证过程出错，并且错误的类型也不是验证码错误或验证码已过期，则返回false且将错误类型设置为示验证过程出错</returns>
    public bool VerifyCode(string userLogin, string verCode, ref CESEnum_LoginErrResult errorInfo)
    {
        // Only the filter is cleared here. The filter requires both the login and the code to
        // match, so an unknown login and a wrong code both end in the no-row branch with
        // kloginVerCodeErr.
        MainTable.ClearFilter();
        MainTable.SetFilter("UserLogin", userLogin);
        MainTable.SetFilter("SmsVCode", verCode);
        // A failed query returns false with ErrInfo set but leaves errorInfo unchanged.
        if (!MainTable.GetOne("SmsVCodeTime"))
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }
        if (MainTable.RecordNum > 0)
        {
            ESSysSettingRepo sysSettingRepo = new ESSysSettingRepo();
            sysSettingRepo.Connect(m_oConnState);
            cESSysSetting sysSetting = (cESSysSetting)sysSettingRepo.GetOption();
            // When SMS verification is enabled and case is not ignored, the stored code is
            // compared again with string.Compare, which is case-sensitive. Any difference in case
            // is reported as kloginVerCodeErr.
            if (sysSetting.SmsVerifyType != (int)CESEnum_SmsVerifyType.none)
            {
                if (!sysSetting.SmsVerifyIgnoreCase)
                {
                    if (string.Compare(MainTable.GetFldText("SmsVCode"), verCode) != 0)
                    {
                        errorInfo = CESEnum_LoginErrResult.kloginVerCodeErr;
                        SetErr(21212);
                        return false;
                    }
                }
            }
            // The code stays valid only while the stored expiry is later than the application's
            // current time. Example: a code set at 10:00 with a 5-minute period expires at 10:05.
            // A check at 10:04 passes, and one at exactly 10:05 fails, because Compare must return
            // more than 0.
            if (DateTime.Compare(Convert.ToDateTime(MainTable.GetFldText("SmsVCodeTime")), DateTime.Now) > 0)
            {
                return true;
            }
            else
            {
                errorInfo = CESEnum_LoginErrResult.kloginVerCodeExpireTime;
                SetErr(21215);
                return false;
            }
        }
        else
        {
            errorInfo = CESEnum_LoginErrResult.kloginVerCodeErr;
            SetErr(21212);
            return false;
        }
    }

    /// <summary>
    /// Generates a new e-mail verification code and stores it with an expiry validPeriod minutes
    /// after the database's current time. The code is returned through verCode for the caller to
    /// send. There is no catch block, so exceptions propagate after EndTrans has run.
    /// </summary>
    public bool SetEmailVerCode(string userLogin, Int32 validPeriod, ref string verCode)
    {
        bool bTransOpen = false;
        try
        {
            //产生6位随机数。
            verCode = Pubfunc.RandomNumber(6);
            string dbFunc = dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime);
            MainTable.ClearValues();//条件设置要在信息设置之前，因为信息设置内不能加入条件使用到的字段
            MainTable.SetFldValue("UserLogin", userLogin, userLogin);
            MainTable.SetFldValue("EmailVCode", verCode);
            // dm5 and km use interval arithmetic on a timestamp, and every other database type
            // uses DATEADD. Example: validPeriod 10 gives "DATEADD(MINUTE, 10, " followed by the
            // system-time function text and ")".
            if (DBMSType2 == CLDBCommon.DBMSTypes.dm5 || DBMSType2 == CLDBCommon.DBMSTypes.km)//DaMeng
            {
                MainTable.SetFldValue("EmailVCodeTime", string.Format("timestamp'{0}' + '{1} MINUTE'::INTERVAL", dbFunc, validPeriod.ToString()), 0, false, null, Enum_FldValueState.plainText);
            }
            else
            {
                MainTable.SetFldValue("EmailVCodeTime", "DATEADD(MINUTE, " + validPeriod + ", " + dbFunc + ")", 0, false, null, Enum_FldValueState.plainText);
            }
            BeginTrans(ref bTransOpen);
            // The login named as key selects the row, and only EmailVCode and EmailVCodeTime are
            // written.
            if (!MainTable.Update2DB(-1, "UserLogin", "EmailVCode,EmailVCodeTime"))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            if (!CommitTrans(ref bTransOpen))
            {
                return false;
            }
            return true;
        }
        finally
        {
            EndTrans(bTransOpen);
        }
    }

    /// <summary>
    /// Works like VerifyCode for the e-mail code, but without the settings lookup or the
    /// case-sensitive second comparison. Only existence and expiry are checked.
    /// </summary>
    public bool VerifyEmailCode(string userLogin, string verCode, ref CESEnum_LoginErrResult errorInfo)
    {
        MainTable.ClearFilter();
        MainTable.SetFilter("UserLogin", userLogin);
        MainTable.SetFilter("EmailVCode", verCode);
        if (!MainTable.GetOne("EmailVCodeTime"))
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }
        // No row means the login or the code did not match, which is reported as
        // kloginEmailVerCodeErr with error 21212. An expired code gives
        // kloginEmailVerCodeExpireTime with 21215.
        if (MainTable.RecordNum > 0)
        {
            if (DateTime.Compare(Convert.ToDateTime(MainTable.GetFldText("EmailVCodeTime")), DateTime.Now) > 0)
            {
                return true;
            }
            else
            {
                errorInfo = CESEnum_LoginErrResult.kloginEmailVerCodeExpireTime;
                SetErr(21215);
                return false;
            }
        }
        else
        {
            errorInfo = CESEnum_LoginErrResult.kloginEmailVerCodeErr;
            SetErr(21212);
            return false;
        }
    }

    /// <summary>
    /// 设置用户Id。serch为true时同时作为更新条件，否则只作为字段值
    /// </summary>
    /// <param name="userKeyValue">主键</param>
    /// <param name="serch">是否作为条件</param>
    private void SetUserValueFilter_(int userKeyValue, bool serch = true)
    {
        // If MainTable already holds exactly one row with this UserId, its values are kept as they
        // are. Example: after GetOne(5), UnlockUser(5) only overwrites AccState and LockDate on
        // the loaded row.
        if (MainTable.RecordNum == 1 && MainTable.GetFldValue<int>("UserId", 0) == userKeyValue)
        {
            return;
        }
        MainTable.ClearValues();
        if (serch)
        {
            // Passing the id twice makes it the condition as well as the value. With serch false
            // it is only a value.
            MainTable.SetFldValue("UserId", userKeyValue, userKeyValue);
            return;
        }
        MainTable.SetFldValue("UserId", userKeyValue);
    }
    /// <summary>
    /// Clears the lock on one user in the current database. AccState becomes normal and LockDate is
    /// set to null, then the action is logged and committed. userName only changes the log text and
    /// falls back to the id when empty.
    /// </summary>
    public bool UnlockUser(int userId, string userName = "")
    {
        bool bTransOpen = false;
        try
        {
            SetUserValueFilter_(userId);
            MainTable.SetFldValue("AccState", (int)CESEnum_UserState.normal);
            // LockDate is marked isNull, so the column is cleared rather than set to the text
            // "null".
            MainTable.SetFldValue("LockDate", "null", 0, false, null, Enum_FldValueState.isNull);
            BeginTrans(ref bTransOpen);
            if (!MainTable.Update2DB(-1, "", "AccState,LockDate"))
            {
                return false;
            }
            // As in LockUser, a failed log entry returns false before commit.
            if (!LogAction(_firstErrorNumber + 46, GetErrMsg(_firstErrorNumber + 46, (userName == "" ? userId.ToString() : userName)),
                CESEnum_AppNo.AdminConsole, CESEnum_LogType.UserOperation, "", "", "", false, ""))
            {
                return false;
            }
            return CommitTrans(ref bTransOpen);
        }
        catch (System.Exception error)
        {
            SetErr("Error in User.UnlockUser: " + error.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bTransOpen);
        }
    }

    /// <summary>
    /// SMS counterpart of SetEmailVerCode. It stores a new code in SmsVCode with its expiry in
    /// SmsVCodeTime, which VerifyCode checks later. Exceptions propagate after EndTrans has run.
    /// </summary>
    public bool SetVerCode(string userLogin, Int32 validPeriod, ref string verCode)
    {
        bool bTransOpen = false;
        try
        {
            string dbFunc = dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime);
            //产生6位随机数。
            verCode = Pubfunc.RandomNumber(6);
            MainTable.ClearValues();//条件设置要在信息设置之前，因为信息设置内不能加入条件使用到的字段
            MainTable.SetFldValue("UserLogin", userLogin, userLogin);
            MainTable.SetFldValue("SmsVCode", verCode);
            if (DBMSType2 == CLDBCommon.DBMSTypes.dm5 || DBMSType2 == CLDBCommon.DBMSTypes.km)//DaMeng
            {
                // The expiry is built as database-side text from the database's system time plus
                // validPeriod minutes, so it uses the database clock, not the application's.
                MainTable.SetFldValue("SmsVCodeTime", string.Format("timestamp'{0}' + '{1} MINUTE'::INTERVAL", dbFunc, validPeriod.ToString()), 0, false, null, Enum_FldValueState.plainText);
            }
            else
            {
                MainTable.SetFldValue("SmsVCodeTime", "DATEADD(MINUTE, " + validPeriod + ", " + dbFunc + ")", 0, false, null, Enum_FldValueState.plainText);
            }
            
            BeginTrans(ref bTransOpen);
            if (!MainTable.Update2DB(-1, "UserLogin", "SmsVCode,SmsVCodeTime"))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            if (!CommitTrans(ref bTransOpen))
            {
                return false;
            }
            return true;
        }
        finally
        {
            EndTrans(bTransOpen);
        }
    }

    /// <summary>
    /// Locks userLogin in the ESSystem database, records the action in the system log and commits.
    /// It then reads the Db column of ES_Application and calls LockUser in every listed database
    /// except the one that was connected on entry. The connection is switched back in finally.
    /// </summary>
    public bool LockGlobalUser(string userLogin)
    {
        bool bTransOpen = false;
        // The database name connected on entry is kept in currentDb. It is used for the log text,
        // for skipping that database in the loop, and for reconnecting in finally.
        string currentDb = st.db;
        try
        {
            Connect(st, "ESSystem");
            MainTable.ClearValues();
            MainTable.SetFldValue("AccState", (int)CESEnum_UserState.locked);
            MainTable.SetFldValue("LockDate", dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), 0, false, null, Enum_FldValueState.plainText);
            MainTable.SetFldValue("UserLogin", userLogin, userLogin);
            
            BeginTrans(ref bTransOpen);
            if (!MainTable.Update2DB(-1, "UserLogin", "AccState,LockDate"))
            {
                return false;
            }            
            ESSysLogRepo sSysLog = new ESSysLogRepo();
            sSysLog.Connect(st, "ESSystem");
            // The log title is message 1141 with "[]" removed. The text prefixes the entry
            // database's name to the message for this login.
            sSysLog.Add(new ESLogItem(GetErrMsg(_firstErrorNumber + 41, "").Replace("[]",""), currentDb + ": " + GetErrMsg(_firstErrorNumber + 41, userLogin), CESEnum_AppNo.SysConsole, CESEnum_LogType.UserOperation, ""));
            // The ESSystem update is committed before the per-database loop, so those later locks
            // run outside this transaction.
            bool bRelt = CommitTrans(ref bTransOpen);



            BOTable appTable = new BOTable();
            appTable.Connect(st, "ESSystem", "", "");
            appTable.SetTableName("ES_Application");
            appTable.AddField("Db", CLDBCommon.ESDataTypes.nvarchar);
            // Reading the application list throws through ThrowError on failure, which the catch
            // below turns into a "LockGlobalUser" error.
            if (!appTable.GetList())
            {
                ThrowError(appTable.ErrInfo);
            }
            if (appTable.RecordNum == 0) 
            {
                return true;
            }
            string dbName = "";
            for (Int32 i = 0; i < appTable.RecordNum; i++)
            {
                dbName = appTable.GetFldText("Db", i);
                // Example: with currentDb "A" and listed databases A, B and C, LockUser runs on B
                // and C only.
                if (string.CompareOrdinal(dbName, currentDb) == 0)
                {
                    continue;
                }
                // Each Connect switches this instance to the next database, and LockUser clears
                // MainTable values and opens its own transaction there.
                Connect(st, dbName, "");
                LockUser(userLogin);
            }
            // The returned value is the ESSystem commit result taken before the loop.
            return bRelt;
        }
        catch (System.Exception error)
        {
            SetErr("Error in User.LockGlobalUser: " + error.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bTransOpen);
            // Reconnecting to currentDb runs on every exit, so the instance is left on the
            // database it started with.
            Connect(st, currentDb);
        }
    }
    /// <summary>
    /// Unlocks userId in the ESSystem database only, writes a system-log entry and commits.
    /// userName only changes the log text. The connection on entry is restored in finally.
    /// </summary>
    public bool UnlockGlobalUser(int userId, string userName = "")
    {
        bool bTransOpen = false;
        string currentDb = st.db;
        try
        {
            Connect(st, "ESSystem");
            // After switching to ESSystem, the id selects the row to update unless MainTable
            // already holds exactly that user's single row.
            SetUserValueFilter_(userId);
            MainTable.SetFldValue("AccState", (int)CESEnum_UserState.normal);
            MainTable.SetFldValue("LockDate", "null", 0, false, null, Enum_FldValueState.isNull);
            
            BeginTrans(ref bTransOpen);
            if (!MainTable.Update2DB(-1, "", "AccState,LockDate"))
            {
                return false;
            }
            ESSysLogRepo sSysLog = new ESSysLogRepo();
            sSysLog.Connect(st, "ESSystem");
            // The log text is the entry database name, message 1146, and the user name, or the id
            // when the name is empty, in square brackets.
            sSysLog.Add(new ESLogItem(GetErrMsg(_firstErrorNumber + 46, "").Replace("[]", ""), 
                currentDb + ": " + GetErrMsg(_firstErrorNumber + 46, "") + " [" + (userName == "" ? userId.ToString() : userName) + "]", CESEnum_AppNo.SysConsole, CESEnum_LogType.UserOperation, ""));
            return CommitTrans(ref bTransOpen);
        }
        catch (System.Exception error)
        {
            SetErr("Error in User.UnlockGlobalUser: " + error.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bTransOpen);
            // Restores the connection to the database that was connected before the switch to
            // ESSystem.
            Connect(st, currentDb);
        }
    }
}
