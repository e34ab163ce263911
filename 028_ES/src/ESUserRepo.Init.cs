/*
 * Declares the schema of the user business object: it does no data access itself, but calls
 * inherited BOSet helpers to register the main table ES_User (read through ES_v_User), its
 * columns, two alternate keys, and a long series of sub-tables and views tied to a user, each
 * followed by its columns and its link back to the user. The calls follow one order throughout:
 * the main table and its fields first, then the keys on those fields, then for each sub-table an
 * AddSubTable call, its AddFldInSub calls and finally its AddFk or AddRestrictFk. A few AddFk
 * calls near the end name tables that get no sub-table registration here. Every AddFk on a table
 * whose name starts with ES_v_ passes none for both delete actions, and every other AddFk passes
 * cascade first.
 */
using System;
using System.Net.Mail;

using CLDBCommon;
using Microsoft.VisualBasic;
using System.IO;
using ESCore;
using Exception = System.Exception;


using System.Web.UI;



public partial class ESUserRepo : BOSet
{
    /// <summary>
    /// Override of the BOSet hook that fills in this object's table metadata. It is one straight
    /// sequence of registration calls with no branches, so its effect depends only on the order and
    /// arguments below. Field and table names are passed as plain strings, so a rename in the
    /// database has to be repeated in every call that spells the old name, including the sub-table
    /// name repeated in each AddFldInSub and AddFk.
    /// </summary>
    protected override void Init_()
    {
       // Registers ES_User as the main table and ES_v_User as the second name. The same two-name
       // pattern reappears for ES_UserOption with ES_v_UserOption and ES_NewRepBar with
       // ES_v_UserShortcut. This call comes first because every AddFldInMain call after it adds to
       // this main table, and MainTable.AddAk further down works on it.
       SetMainTable("ES_User", "ES_v_User", "", "", "", "");
       // fields in main table
        AddFldInMain("UserId", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // UType and BuiltIn are plain integer columns. ES_v_UserRs later exposes text forms of
        // them as UTypeDesc and BuiltInDesc, reusing the same display-name keys, so the grid and
        // the edit form show the same caption for the raw and the text form.
        AddFldInMain("UType", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_User_UType), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("BuiltIn", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_User_BuiltIn), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // DeptId is the integer department link. ES_v_DeptOrg is linked to the user through this
        // column rather than through UserId, so this field must stay declared in the main table
        // for that sub-table's link to resolve.
        AddFldInMain("DeptId", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // DeptNo, DeptName, DeptFullName and Path all pass true in the eighth position, a flag
        // shared in the main table only with FpEnabled, FpTemplate1, FpTemplate2 and SleepMn. They
        // hold department details next to DeptId, so changes to department data are expected to
        // surface here.
        AddFldInMain("DeptNo", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("DeptName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_DeptName), "", 0, false,
            CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("DeptFullName", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("Path", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        // FirstName and LastName are 50-character strings, and ES_UserRegInfoHis carries the same
        // two names at the same length. ES_UserRegInfo does not, so name parts are only kept in
        // the history table of the registration pair.
        AddFldInMain("FirstName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);       
            AddFldInMain("LastName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // UserName is 300 characters and is the only main-table field passed true in the twelfth
        // position. It is also one of the two alternate keys added after the field list, so two
        // users with the same name are expected to be rejected on save.
        AddFldInMain("UserName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_UserName), "", 300, false,
            CESEnum_SysId.none, false, "", "", 0, true, true, "", false, false, false);
        AddFldInMain("DispName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_DispName), "", 300, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // UserLogin is the second alternate key and is limited to 50 characters. The registration
        // tables ES_UserRegInfo and ES_UserRegInfoHis declare UserLogin with the same 50 limit, so
        // a value that fits there also fits here.
        AddFldInMain("UserLogin", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_UserLogin), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // UserPwd is a 200-character string, the same width used for UserPwd in both registration
        // tables. Paired with PwdType further down, the same pair shape appears in ES_ImUser,
        // ES_UserRegInfo, ES_UserRegInfoHis and ES_UserPwdHis.
        AddFldInMain("UserPwd", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // MobilePhone gets 200 characters while Email gets 50. The registration tables repeat both
        // widths, and ES_v_UserRs exposes both under the same display-name keys used here.
        AddFldInMain("MobilePhone", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_MobilePhone), "", 200, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("Email", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_Email), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // PwdDate is one of several datetime columns, such as LockDate, SmsVCodeTime,
        // EmailVCodeTime, LstLoginTime and UpdTime. All pass 0 as their size, as every non-string
        // field in this method does.
        AddFldInMain("PwdDate", CLDBCommon.ESDataTypes.es_dtDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // AccState is an integer state. ES_v_UserRs exposes its text form as AccStateDesc under
        // the same display-name key, so list views show a description while this column keeps the
        // number.
        AddFldInMain("AccState", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_User_AccState), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("RegState", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("LockDate", CLDBCommon.ESDataTypes.es_dtDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // Domain (200) and LdDn (256) are free string columns stored per user. No key or link is
        // declared on either, so nothing in this metadata constrains their content beyond length.
        AddFldInMain("Domain", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("LdDn", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // IpList and MacList share a 500-character limit. Because each is one string column, any
        // list of several addresses has to fit within those 500 characters as a single value.
        AddFldInMain("IpList", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("MacList", CLDBCommon.ESDataTypes.es_dtString, "", "", 500, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // SynLogin and ExitOnNewLogin are integers here. ES_v_UserRs declares ExitOnNewLogin as a
        // string and offers NotSynLogin as a string, so code reading the view must not treat those
        // values as the integers stored in this table.
        AddFldInMain("SynLogin", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ExitOnNewLogin", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // IsOuter and the four O-prefixed contact columns after it line up with IsOuter, Company,
        // Address, Zipcode and Telephone in ES_UserRegInfo. The widths match exactly: 256, 256, 20
        // and 50. That lets a registration row be copied into these columns without truncation.
        AddFldInMain("IsOuter", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OCompany", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OAddress", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OZipcode", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OTelephone", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("PwdNoChange", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // UseOtpAuth is an integer switch and OtpTokenId a 20-character string. No key or link is
        // declared on either in this metadata.
        AddFldInMain("UseOtpAuth", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OtpTokenId", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("NoAgent", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // ImId here is the column that ES_ImUser is linked on, rather than UserId. The widths
        // agree at 50 characters on both sides, so changing one width without the other could
        // break values that fit on only one side.
        AddFldInMain("ImId", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ImSignature", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // AddPwd is a 200-character string whose companion integer AddPwdType is declared further
        // down. The two sit apart in the list, so edits to one should be checked against the
        // other.
        AddFldInMain("AddPwd", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // RoleNames holds up to 2000 characters in one string column. ES_v_UserRs exposes the same
        // name under the same display-name key, while individual role rows live in ES_UserRole and
        // ES_v_UserRole.
        AddFldInMain("RoleNames", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_RoleNames), "", 2000, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("LoginCheckType", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 10, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // FpEnabled carries the eighth-position flag set on the department columns, while
        // FpGathered right after it does not. ES_v_UserRs exposes both as integers and adds
        // FpEnabledDesc and FpGatheredDesc as text.
        AddFldInMain("FpEnabled", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_User_FpEnabled), "", 0, false,
            CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("FpGathered", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_User_FpGathered), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // SmsVerify, SmsVCode and SmsVCodeTime form a trio of switch, 50-character code and
        // datetime. The Email trio below repeats the same shape. ES_v_UserRs lists SmsVerify and
        // EmailVerify as strings, unlike the integers here.
        AddFldInMain("SmsVerify", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_User_SmsVerify), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("SmsVCode", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("SmsVCodeTime", CLDBCommon.ESDataTypes.es_dtDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // EmailVerify, EmailVCode and EmailVCodeTime mirror the SMS trio field for field,
        // including the 50-character code width. A change to one trio's shape should normally be
        // made to the other as well.
        AddFldInMain("EmailVerify", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_User_EmailVerify), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("EmailVCode", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("EmailVCodeTime", CLDBCommon.ESDataTypes.es_dtDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("WxAccount", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_WxAccount), "", 100, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // LstLoginTime is a plain datetime with no key or link. It is the only login-time column
        // on the main table.
        AddFldInMain("LstLoginTime", CLDBCommon.ESDataTypes.es_dtDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // OrdNum passes an empty caption, like several other fields, so it has no display name of
        // its own. ES_v_UserRs also exposes OrdNum as an integer, so sorting by it can be done
        // from either.
        AddFldInMain("OrdNum", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // WxUserId, DingUserId and FsUserId share a 30-character limit, and OpenId after them has
        // 50. Each is an independent string column, and none is declared as a key.
        AddFldInMain("WxUserId", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 30, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("DingUserId", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 30, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("FsUserId", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 30, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OpenId", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // UpdTime on the main table is one of many UpdTime columns. ES_UserOption, ES_UserMgr,
        // ES_ImUser, ES_UserBanner, ES_UserPwdHis and ES_UserRole each declare their own, so every
        // table carries a separate timestamp.
        AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.es_dtDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // FpTemplate1 and FpTemplate2 pass true in both the eighth and fifteenth positions and are
        // the only main-table fields with the fifteenth flag. ES_UserOption also declares both
        // names, there with a 1000-character limit instead of 0.
        AddFldInMain("FpTemplate1", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, true, "", "", 0, false, true, "", true, false, false);
        AddFldInMain("FpTemplate2", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, true, "", "", 0, false, true, "", true, false, false);
        // SleepMn is an integer with the eighth-position flag and no caption. From here on many
        // calls are written on one line, but the argument order is the same as in the split calls
        // above.
        AddFldInMain("SleepMn", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        // MailAccount and MailAccountPwd are both 50-character strings stored directly on the user
        // row. No PwdType-style companion column is declared for MailAccountPwd.
        AddFldInMain("MailAccount", CLDBCommon.ESDataTypes.es_dtString, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("MailAccountPwd", CLDBCommon.ESDataTypes.es_dtString, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // AccessToken is the widest main-table string apart from RoleNames, at 1024 characters. A
        // value longer than that is not expected to fit the column as declared.
        AddFldInMain("AccessToken", CLDBCommon.ESDataTypes.es_dtString, "", "", 1024, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // LinkId is an integer. ES_v_UserRs exposes both LinkId and its text form LinkIdDesc, the
        // latter with the ES_User_LinkId display-name key.
        AddFldInMain("LinkId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("AddPwdType", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // PwdType pairs with UserPwd. The registration and history tables and ES_UserPwdHis
        // declare PwdType next to their own password column, so each stored password carries its
        // own type value.
        AddFldInMain("PwdType", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("P2", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            
        // unique index in main table
       MainTable.AddAk("UserLogin", 0);
        // The alternate keys come after the field list, because AddAk refers to columns by name
        // and both names must already be declared in the main table. UserLogin and UserName each
        // get a separate key, so each must be unique on its own, not only in combination.
        MainTable.AddAk("UserName", 0);
        // subtable ES_UserOption
        AddSubTable("ES_UserOption", "ES_v_UserOption", "", "", false, Enum_SaveAction.add, Enum_RelaType.One2One, "", "");
        // fields in subtable 1
        AddFldInSub("ES_UserOption", "UserId", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_UserOption, registered just above with the view ES_v_UserOption, is one-to-one with
        // the user and is the only sub-table whose save action is add. It stores per-user
        // interface preferences, and its UserId is flagged true in the sixth position, like the
        // main table's UserId.
        AddFldInSub("ES_UserOption", "DftRtId", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "DftWin", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "MoveDirect", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "UseDateObj", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "UseTreeObj", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "UsePicObj", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "TimeOnWork", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "TimeOnReport", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ShowField is a 2000-character string, the largest in ES_UserOption. Several other option
        // strings here, such as GridLayout and DataOption, pass 0 as their size instead.
        AddFldInSub("ES_UserOption", "ShowField", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "QryAutoFill", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "WaQuicken", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "ShowDoneWi", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // WiDateUnit and WiDateNum are two separate integers. Changing how one is read without the
        // other would break the pair.
        AddFldInSub("ES_UserOption", "WiDateUnit", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "WiDateNum", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "MultiPage", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // MultiPage and PageSize are independent integers. No range is declared in this metadata,
        // so any checks on PageSize have to happen where the value is used.
        AddFldInSub("ES_UserOption", "PageSize", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "DftBanner", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "DisplayHomePage", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "DisplayTitleBar", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // PrimaryTitle, PrimaryContentType and PrimaryContent form a title/type/content triple,
        // and the Assistant triple below repeats it exactly, each with a 100-character title and
        // two integers. Each triple follows its own Display switch, DisplayTitleBar and
        // DisplayAssistant.
        AddFldInSub("ES_UserOption", "PrimaryTitle", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "PrimaryContentType", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "PrimaryContent", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "DisplayAssistant", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "AssistantTitle", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "AssistantContentType", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "AssistantContent", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // GridLayout and DataOption are strings with size 0, while GridStyle below gets 500. The
        // size argument is set per field, with no shared value for option strings.
        AddFldInSub("ES_UserOption", "GridLayout", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // These FpTemplate1 and FpTemplate2 columns belong to ES_UserOption, not the main table.
        // They have the same names as two main-table fields but a 1000-character size, so a
        // maintainer must check which table a given read or write targets.
        AddFldInSub("ES_UserOption", "FpTemplate1", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "FpTemplate2", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "TodoOrderBy", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "TodoOrd", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "DataOption", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "ShowSubDirFile", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // From ShowRecentUse onward the option fields pass an empty caption. RecentUseNum is an
        // integer stored beside ShowRecentUse, and the Show* integers after it are independent
        // switches.
        AddFldInSub("ES_UserOption", "ShowRecentUse", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "RecentUseNum", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "ShowTodo", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "ShowDoing", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "ShowOffLineFillIn", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "ShowQuickFillInWeb", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "MbFirstPage", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // This UpdTime belongs to ES_UserOption, separate from the main table's UpdTime. Saving
        // the options row does not imply the main row's timestamp changes.
        AddFldInSub("ES_UserOption", "UpdTime", CLDBCommon.ESDataTypes.es_dtDatetime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // NoticeByMail, NoticeBySm and NoticeByIm are three independent integer switches. Any
        // combination, including all zero, can be stored.
        AddFldInSub("ES_UserOption", "NoticeByMail", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "NoticeBySm", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "NoticeByIm", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // GridStyle gets a 500-character limit, in contrast to GridLayout's size of 0.
        // CloseBookAutoRefresh after it is the last option field before the ES_UserOption link.
        AddFldInSub("ES_UserOption", "GridStyle", CLDBCommon.ESDataTypes.es_dtString, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserOption", "CloseBookAutoRefresh", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_UserOption
        AddFk("ES_UserOption", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // subtable ES_UserMgr
        AddSubTable("ES_UserMgr", "", GetDisplayName(Enum_DispName.ES_UserMgr), "", false, Enum_SaveAction.add, Enum_RelaType.One2One, "", "");
        // fields in subtable 2
        AddFldInSub("ES_UserMgr", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_UserMgr is the only sub-table registered with a display name, drawn from
        // Enum_DispName.ES_UserMgr, and like ES_UserOption it uses save action add and a
        // one-to-one relation. Its UserId is flagged in the sixth position and linked to the user
        // with a cascading delete.
        AddFldInSub("ES_UserMgr", "MgrType", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserMgr", "RoleId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserMgr", "DeptId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // MgrId is the column ES_UserMgr's restrict link uses. Together with MgrType, RoleId and
        // DeptId, the row stores one manager reference with context for a user.
        AddFldInSub("ES_UserMgr", "MgrId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserMgr", "UpdTime", CLDBCommon.ESDataTypes.es_dtDatetime, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_UserMgr
        AddFk("ES_UserMgr", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // Besides the cascading link on UserId, ES_UserMgr gets a restrict link to the ES_User
        // business object pairing UserId with MgrId. It is one of only two AddRestrictFk calls,
        // the other being on ES_v_SessionUser.
        AddRestrictFk("ES_UserMgr", ESEnum_BoNo.ES_User, "UserId", "MgrId");
        // subtable ES_ImUser
        AddSubTable("ES_ImUser", "", "", "", false, Enum_SaveAction.add_upd, Enum_RelaType.One2One, "ESSystem", "");
        // fields in subtable 3
        AddFldInSub("ES_ImUser", "ImId", CLDBCommon.ESDataTypes.es_dtString, "", "", 50, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_ImUser is keyed on ImId, not UserId, and is the only sub-table with save action
        // add_upd. It passes ESSystem in the eighth AddSubTable position, as ES_ImQ does. Its link
        // to the main table's ImId is the only AddFk passing cascade for both delete actions.
        AddFldInSub("ES_ImUser", "AppId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // Pwd and PwdType here repeat the password-plus-type pair of the main table. Pwd passes
        // size 0, unlike the 200 given to UserPwd.
        AddFldInSub("ES_ImUser", "Pwd", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_ImUser", "PwdType", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ESUserId is a separate integer column in ES_ImUser. The declared link runs through ImId
        // only, so nothing in this metadata ties ESUserId to the main UserId.
        AddFldInSub("ES_ImUser", "ESUserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_ImUser", "UpdTime", CLDBCommon.ESDataTypes.es_dtDatetime, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_ImUser
        AddFk("ES_ImUser", "ImId", "ImId", Enum_DelAction.cascade, Enum_DelAction.cascade);
        // subtable ES_UserRegInfo
        AddSubTable("ES_UserRegInfo", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2One, "", "");
        // fields in subtable 4
        AddFldInSub("ES_UserRegInfo", "UserId", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_UserRegInfo is one-to-one with the user but uses save action none, unlike
        // ES_UserOption and ES_UserMgr. Its UserId is flagged in the sixth position and linked
        // with a cascading delete, so the row follows the user's removal.
        AddFldInSub("ES_UserRegInfo", "IsOuter", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "RegTime", CLDBCommon.ESDataTypes.es_dtDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "UserName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "UserLogin", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // UserPwd and PwdType here match the main table's width of 200 and integer type. P2 after
        // them follows the same declaration as P2 in the main table.
        AddFldInSub("ES_UserRegInfo", "UserPwd", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "PwdType", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "P2", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "DeptName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "MobilePhone", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "Email", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // Company, Address, Zipcode and Telephone have the same widths as OCompany, OAddress,
        // OZipcode and OTelephone on the main table: 256, 256, 20 and 50.
        AddFldInSub("ES_UserRegInfo", "Company", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "Address", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "Zipcode", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "Telephone", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "UserDesc", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_UserRegInfo_UserDesc), "", 1000, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // RegState is also declared on the main table as an integer, so the state exists in two
        // places and both need to be kept in step by whichever code approves a registration.
        AddFldInSub("ES_UserRegInfo", "RegState", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // Approver (50 characters), DealTime and NoPassReason (1000 characters) record how the
        // registration was handled. ES_v_UserRs exposes all three under the same display-name keys
        // as here.
        AddFldInSub("ES_UserRegInfo", "Approver", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_UserRegInfo_Approver), "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "DealTime", CLDBCommon.ESDataTypes.es_dtDatetime, GetDisplayName(Enum_DispName.ES_UserRegInfo_DealTime), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfo", "NoPassReason", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_UserRegInfo_NoPassReason), "", 1000, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_UserRegInfo
        AddFk("ES_UserRegInfo", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // subtable ES_UserRegInfoHis
        AddSubTable("ES_UserRegInfoHis", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.None, "", "");
        // fields in subtable 5
        AddFldInSub("ES_UserRegInfoHis", "UserId", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_UserRegInfoHis has relation type None, the only sub-table with that value, and no
        // AddFk at all. Its rows are therefore not removed by a cascade when the user is deleted,
        // as far as this metadata declares.
        AddFldInSub("ES_UserRegInfoHis", "IsOuter", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "RegTime", CLDBCommon.ESDataTypes.es_dtDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "UserName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "UserLogin", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "UserPwd", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "PwdType", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "P2", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "DeptName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "MobilePhone", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "Email", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "Company", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "Address", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "Zipcode", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "Telephone", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "UserDesc", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_UserRegInfo_UserDesc), "", 1000, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "RegState", CLDBCommon.ESDataTypes.es_dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "Approver", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_UserRegInfo_Approver), "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "DealTime", CLDBCommon.ESDataTypes.es_dtDatetime, GetDisplayName(Enum_DispName.ES_UserRegInfo_DealTime), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "NoPassReason", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_UserRegInfo_NoPassReason), "", 1000, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // FirstName, LastName and WxAccount are the three fields the history table has beyond
        // ES_UserRegInfo, taking it from 20 to 23 columns. Their widths, 50, 50 and 100, match the
        // main table.
        AddFldInSub("ES_UserRegInfoHis", "FirstName", CLDBCommon.ESDataTypes.es_dtString, "", "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "LastName", CLDBCommon.ESDataTypes.es_dtString, "", "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRegInfoHis", "WxAccount", CLDBCommon.ESDataTypes.es_dtString, "", "", 100, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // subtable ES_v_DeptOrg
        AddSubTable("ES_v_DeptOrg", "", "", "", true, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 6
        AddFldInSub("ES_v_DeptOrg", "DeptId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_v_DeptOrg is the only AddSubTable call passing true in the fifth position. It is
        // linked on DeptId rather than UserId, with none for both delete actions, so its rows
        // follow the user's department.
        AddFldInSub("ES_v_DeptOrg", "OrgId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DeptOrg", "OrgNo", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DeptOrg", "OrgName", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DeptOrg", "OrgFullName", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DeptOrg", "OrgPath", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_v_DeptOrg
        AddFk("ES_v_DeptOrg", "DeptId", "DeptId", Enum_DelAction.none, Enum_DelAction.none);
        // subtable ES_v_UserSysRole
        AddSubTable("ES_v_UserSysRole", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 7
        AddFldInSub("ES_v_UserSysRole", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_v_UserSysRole declares fourteen integer flags from IsAdmin to IsAIUser, all read-only
        // view columns. It is linked on UserId with no delete action, as every ES_v_ table here
        // is.
        AddFldInSub("ES_v_UserSysRole", "IsAdmin", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsDesigner", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsDeptAdmin", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsDBAdmin", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsAuthAdmin", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsProcAdmin", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsNoticeAdmin", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsDocAdmin", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsDocUser", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsOwner", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsLogAdmin", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsNFSAdmin", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsDeptNFSAdmin", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserSysRole", "IsAIUser", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_v_UserSysRole
        AddFk("ES_v_UserSysRole", "UserId", "UserId", Enum_DelAction.none, Enum_DelAction.none);
        // subtable ES_v_RecentOpenTmp
        AddSubTable("ES_v_RecentOpenTmp", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 8
        AddFldInSub("ES_v_RecentOpenTmp", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_v_RecentOpenTmp rows carry RtId and RtName as strings and RecNo as an integer,
        // one-to-many per user. ES_v_RecentNewCase below has the same four columns plus
        // WebFillable.
        AddFldInSub("ES_v_RecentOpenTmp", "RtId", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_RecentOpenTmp", "RtName", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_RecentOpenTmp", "RecNo", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_v_RecentOpenTmp
        AddFk("ES_v_RecentOpenTmp", "UserId", "UserId", Enum_DelAction.none, Enum_DelAction.none);
        // subtable ES_v_RecentNewCase
        AddSubTable("ES_v_RecentNewCase", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 9
        AddFldInSub("ES_v_RecentNewCase", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_v_RecentNewCase repeats the shape of ES_v_RecentOpenTmp. Code that handles both views
        // can rely on UserId, RtId, RtName and RecNo being present in each.
        AddFldInSub("ES_v_RecentNewCase", "RtId", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_RecentNewCase", "RtName", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_RecentNewCase", "RecNo", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_RecentNewCase", "WebFillable", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_v_RecentNewCase
        AddFk("ES_v_RecentNewCase", "UserId", "UserId", Enum_DelAction.none, Enum_DelAction.none);
        // subtable ES_NewRepBar
        AddSubTable("ES_NewRepBar", "ES_v_UserShortcut", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 10
        AddFldInSub("ES_NewRepBar", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_NewRepBar is registered with ES_v_UserShortcut as its second name. UserId and RtId
        // are both flagged in the sixth position, while RtNo and RtName carry the eighth-position
        // flag instead, like the department columns of the main table.
        AddFldInSub("ES_NewRepBar", "RtId", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_NewRepBar", "RtNo", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, true, "", true, "", false, false, false, false);
        AddFldInSub("ES_NewRepBar", "RtName", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, true, "", true, "", false, false, false, false);
        // foreign keys for ES_NewRepBar
        AddFk("ES_NewRepBar", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // subtable ES_UserBanner
        AddSubTable("ES_UserBanner", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 11
        AddFldInSub("ES_UserBanner", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_UserBanner flags both UserId and BannerId in the sixth position and links to the user
        // with a cascading delete, so banner rows go away with the user.
        AddFldInSub("ES_UserBanner", "BannerId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserBanner", "UpdTime", CLDBCommon.ESDataTypes.es_dtDatetime, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_UserBanner
        AddFk("ES_UserBanner", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // subtable ES_v_DeptAdmin
        AddSubTable("ES_v_DeptAdmin", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 12
        AddFldInSub("ES_v_DeptAdmin", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_v_DeptAdmin pairs UserId with DeptId, and a user can appear with several departments
        // since the relation is one-to-many. The link uses none for both delete actions.
        AddFldInSub("ES_v_DeptAdmin", "DeptId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_v_DeptAdmin
        AddFk("ES_v_DeptAdmin", "UserId", "UserId", Enum_DelAction.none, Enum_DelAction.none);
        // subtable ES_URecent
        AddSubTable("ES_URecent", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 13
        AddFldInSub("ES_URecent", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_URecent flags three columns in the sixth position: UserId, RecType (50 characters)
        // and RecNo. Pk1 and RecTime are unflagged data columns, and the user link cascades on
        // delete.
        AddFldInSub("ES_URecent", "RecType", CLDBCommon.ESDataTypes.es_dtString, "", "", 50, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_URecent", "RecNo", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_URecent", "Pk1", CLDBCommon.ESDataTypes.es_dtString, "", "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_URecent", "RecTime", CLDBCommon.ESDataTypes.es_dtDatetime, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_URecent
        AddFk("ES_URecent", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // subtable ES_ImUserContact
        AddSubTable("ES_ImUserContact", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 14
        AddFldInSub("ES_ImUserContact", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_ImUserContact names contactId, alias and grpName in lower camel case unlike every
        // other column here. Since fields are matched by these strings, the spelling as written
        // must be kept.
        AddFldInSub("ES_ImUserContact", "contactId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_ImUserContact", "alias", CLDBCommon.ESDataTypes.es_dtString, "", "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_ImUserContact", "grpName", CLDBCommon.ESDataTypes.es_dtString, "", "", 50, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_ImUserContact
        AddFk("ES_ImUserContact", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // subtable ES_ImContactGrp
        AddSubTable("ES_ImContactGrp", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 15
        AddFldInSub("ES_ImContactGrp", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_ImContactGrp flags UserId and grpName and uses the same 50-character grpName as
        // ES_ImUserContact. Both tables link to the user with cascading deletes.
        AddFldInSub("ES_ImContactGrp", "grpName", CLDBCommon.ESDataTypes.es_dtString, "", "", 50, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_ImContactGrp
        AddFk("ES_ImContactGrp", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // subtable ES_v_SessionUser
        AddSubTable("ES_v_SessionUser", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 16
        AddFldInSub("ES_v_SessionUser", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_v_SessionUser gets no AddFk, only a restrict link to the ES_Session business object
        // on UserId. It is the second of the two AddRestrictFk calls in this method.
        AddRestrictFk("ES_v_SessionUser", ESEnum_BoNo.ES_Session, "UserId", "UserId");
        // subtable ES_v_UserMustChgPwd
        AddSubTable("ES_v_UserMustChgPwd", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 17
        AddFldInSub("ES_v_UserMustChgPwd", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_v_UserMustChgPwd declares UserId and UserLogin but no link of any kind. It is one of
        // four sub-tables left without AddFk, together with ES_UserRegInfoHis,
        // ES_v_UserDeptShouldBe and ES_v_UserRs.
        AddFldInSub("ES_v_UserMustChgPwd", "UserLogin", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // subtable ES_v_UserDeptShouldBe
        AddSubTable("ES_v_UserDeptShouldBe", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 18
        AddFldInSub("ES_v_UserDeptShouldBe", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_v_UserDeptShouldBe pairs a role with UserDeptIdShouldBe, an integer department id. No
        // link to the main table is declared for it.
        AddFldInSub("ES_v_UserDeptShouldBe", "RoleId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserDeptShouldBe", "RoleName", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserDeptShouldBe", "UserDeptIdShouldBe", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // subtable ES_v_UserRole
        AddSubTable("ES_v_UserRole", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 19
        AddFldInSub("ES_v_UserRole", "RoleId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_v_UserRole combines role, user and department columns in one row. DeptScope and
        // UserDeptId sit next to DeptId, so the role's department and the user's own department
        // are kept as separate values.
        AddFldInSub("ES_v_UserRole", "RoleName", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRole", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // The captions here come from user_name, user_login and userRole_deptName, not from the
        // ES_User_ keys the main table and ES_v_UserRs use. Changing a main-table caption
        // therefore does not change these.
        AddFldInSub("ES_v_UserRole", "UserName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.user_name), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRole", "UserLogin", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.user_login), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRole", "DeptScope", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRole", "DeptId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRole", "DeptName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.userRole_deptName), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRole", "UserDeptId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRole", "RoleBuiltIn", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRole", "DeptNo", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRole", "DeptFullName", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_v_UserRole
        AddFk("ES_v_UserRole", "UserId", "UserId", Enum_DelAction.none, Enum_DelAction.none);
        // subtable ES_v_UserRs
        AddSubTable("ES_v_UserRs", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 20
        AddFldInSub("ES_v_UserRs", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_v_UserRs is a wide read-only list view of users with no AddFk. Most columns reuse
        // main-table display-name keys, so its captions change together with the main table's.
        AddFldInSub("ES_v_UserRs", "UserName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_UserName), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "UserLogin", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_UserLogin), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "DeptId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "DeptName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_DeptName), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "Path", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "RoleNames", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_RoleNames), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "MobilePhone", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_MobilePhone), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "Email", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_Email), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // BuiltInDesc, AccStateDesc, FpEnabledDesc and FpGatheredDesc are string descriptions of
        // main-table integers. FpEnabled and FpGathered are also declared here as integers, so
        // both forms can be read from the view.
        AddFldInSub("ES_v_UserRs", "BuiltInDesc", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_BuiltIn), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "AccStateDesc", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_AccState), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "FpEnabledDesc", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_FpEnabled), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "FpGatheredDesc", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_FpGathered), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "FpEnabled", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "FpGathered", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "RegState", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "OrdNum", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "WxAccount", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_WxAccount), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "UserDesc", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_UserRegInfo_UserDesc), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "NoPassReason", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_UserRegInfo_NoPassReason), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "UTypeDesc", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_UType), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "LinkIdDesc", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_LinkId), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "Approver", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_UserRegInfo_Approver), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "DealTime", CLDBCommon.ESDataTypes.es_dtDatetime, GetDisplayName(Enum_DispName.ES_UserRegInfo_DealTime), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "DispName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_DispName), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "LinkId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "DeptFullName", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_DeptFullName), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // NotSynLogin, ExitOnNewLogin, SmsVerify and EmailVerify are strings in this view, while
        // the main table holds SynLogin, ExitOnNewLogin, SmsVerify and EmailVerify as integers.
        AddFldInSub("ES_v_UserRs", "NotSynLogin", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_NotSynLogin), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "ExitOnNewLogin", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_ExitOnNewLogin), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "SmsVerify", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_SmsVerify), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserRs", "EmailVerify", CLDBCommon.ESDataTypes.es_dtString, GetDisplayName(Enum_DispName.ES_User_EmailVerify), "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // subtable ES_v_UserMgr
        AddSubTable("ES_v_UserMgr", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 21
        AddFldInSub("ES_v_UserMgr", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_v_UserMgr exposes just UserId and MgrId. Unlike ES_UserMgr it uses none for both
        // delete actions and has no restrict link.
        AddFldInSub("ES_v_UserMgr", "MgrId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_v_UserMgr
        AddFk("ES_v_UserMgr", "UserId", "UserId", Enum_DelAction.none, Enum_DelAction.none);
        // subtable ES_v_BoAclUser_0
        AddSubTable("ES_v_BoAclUser_0", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 22
        AddFldInSub("ES_v_BoAclUser_0", "C", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_v_BoAclUser_0 declares eleven integer columns, from C through CanWatchWfProc, plus
        // ObjName, ObjType and UserId. The ones named by a single letter are used as they stand.
        AddFldInSub("ES_v_BoAclUser_0", "U", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_BoAclUser_0", "D", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_BoAclUser_0", "R", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_BoAclUser_0", "Prt", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_BoAclUser_0", "SaveLocal", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_BoAclUser_0", "Export", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_BoAclUser_0", "CreateWord", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_BoAclUser_0", "Lock", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_BoAclUser_0", "Unlock", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_BoAclUser_0", "CanWatchWfProc", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ObjName and ObjType describe the object each row of ES_v_BoAclUser_0 refers to. They
        // appear after the integer columns, and the link back to the user goes through UserId
        // only.
        AddFldInSub("ES_v_BoAclUser_0", "ObjName", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_BoAclUser_0", "ObjType", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_BoAclUser_0", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_v_BoAclUser_0
        AddFk("ES_v_BoAclUser_0", "UserId", "UserId", Enum_DelAction.none, Enum_DelAction.none);
        // subtable ES_UserPwdHis
        AddSubTable("ES_UserPwdHis", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 23
        AddFldInSub("ES_UserPwdHis", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_UserPwdHis keeps CreTime, Pwd and PwdType per row, one-to-many per user, and cascades
        // on the user's deletion. Pwd here passes size 0, unlike the 200 on the main table's
        // UserPwd.
        AddFldInSub("ES_UserPwdHis", "CreTime", CLDBCommon.ESDataTypes.es_dtDatetime, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserPwdHis", "Pwd", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserPwdHis", "PwdType", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserPwdHis", "UpdTime", CLDBCommon.ESDataTypes.es_dtDatetime, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_UserPwdHis
        AddFk("ES_UserPwdHis", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // subtable ES_WiTodo
        AddSubTable("ES_WiTodo", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 24
        AddFldInSub("ES_WiTodo", "WiId", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_WiTodo pairs a string WiId with UserId and cascades on delete. Neither column is
        // flagged in the sixth position.
        AddFldInSub("ES_WiTodo", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_WiTodo
        AddFk("ES_WiTodo", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // other foreign keys

        AddFk("ES_NfsAuth", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // ES_NfsAuth, ES_DMMANAGE, ES_DMAUTH and ES_Acl are linked without being registered as
        // sub-tables here. The two DM tables name their column USER_ID, showing that the two
        // column arguments to AddFk need not match.
        AddFk("ES_DMMANAGE", "UserId", "USER_ID", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk("ES_DMAUTH", "UserId", "USER_ID", Enum_DelAction.cascade, Enum_DelAction.none);
        // ES_Acl's link cascades on delete like the others in this group. Adding a new table that
        // holds a user id normally means adding a line like these.
        AddFk("ES_Acl", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // subtable ES_UserRole
        AddSubTable("ES_UserRole", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 25
        AddFldInSub("ES_UserRole", "RoleId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_UserRole flags RoleId and UserId in the sixth position. DeptIds is a single string
        // column, while ES_UserRole_Dept below holds one DeptId integer per row.
        AddFldInSub("ES_UserRole", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, true,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRole", "DeptScope", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // DeptIds is stored as one unsized string, so all department ids for a role assignment
        // live in this single column. ES_UserRole_Dept keeps them as separate integer rows
        // instead.
        AddFldInSub("ES_UserRole", "DeptIds", CLDBCommon.ESDataTypes.es_dtString, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRole", "UpdTime", CLDBCommon.ESDataTypes.es_dtDatetime, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_UserRole
        AddFk("ES_UserRole", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // subtable ES_UserRole_Dept
        AddSubTable("ES_UserRole_Dept", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        // fields in subtable 26
        AddFldInSub("ES_UserRole_Dept", "UserId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_UserRole_Dept has no flagged columns and a cascading user link. Each row pairs a role
        // and department for one user together with DeptScope, the same scope column ES_UserRole
        // uses.
        AddFldInSub("ES_UserRole_Dept", "RoleId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRole_Dept", "DeptScope", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_UserRole_Dept", "DeptId", CLDBCommon.ESDataTypes.es_dtInt, "", "", 0, false,
            CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // foreign keys for ES_UserRole_Dept
        AddFk("ES_UserRole_Dept", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // ES_UserAddProp is linked to the user with a cascading delete but is not registered as a
        // sub-table.
        AddFk("ES_UserAddProp", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
        // subtable ES_ImQ
        AddSubTable("ES_ImQ", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "ESSystem", "");
        // relations with other tables
        AddFk("ES_ImQ","UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);
    }
    
}
