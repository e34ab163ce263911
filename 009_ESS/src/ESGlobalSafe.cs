using CLDBCommon;
using System;
using Newtonsoft.Json;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
//
public class CESType_LoginRule : BOItem
{

    //================ rules

    //
    public int PwdMinLen;
    public int PwdMaxDay;
    //
    public bool PwdCaseMixed;
    public bool PwdNumCharMixed;
    public bool PwdHasSpecialChar;
    public string SpecialChars;

    //
    public int PwdCycle;          //密码历史最大保留多少次?
    //
    public int ErrTimesAllowed;
    //---------- session status: if user login failed for n times, user status becomes 'sleeping'
    public bool AwakeAutomatically;    //到期自动唤醒
    public int SleepMinutes;           //睡眠多少分钟后自动醒来?
    public bool AwakeManually;          //同一浏览器中输入正确验证码可唤醒

    //===================== for new user
    public bool ChgPwdAtFstLogin;
    //
    public bool ResetPwdBySMS;
    public bool PwdExpNotLogin;

    //================================================================================
    public CESType_LoginRule()
    {
        // SpecialChars starts empty rather than null so code that reads it before a load does not
        // hit a null string.
        SpecialChars = "";
    }

    //================================================================================
    internal override void RefreshByDB_()
    {

    }

    //==========================================================
    //  return T/F + error info
    public bool CheckLoginPwd(string pwd)
    {
        // A PwdMinLen of zero or less turns the length check off. A null pwd throws here, since
        // the length is read before anything else.
        if (PwdMinLen > 0 && pwd.Length < PwdMinLen)
        {
            SetErr(3005);
            return false;
        }


        int upperLetterCnt = 0;
        int lowLetterCnt = 0;
        int digitCnt = 0;
        int SpecialCharCnt = 0;
        int Hanzi = 0;

        int ascii;
        for (int k = 0; k < pwd.Length; k++)
        {
            // Each char is a UTF-16 code unit widened to int, so ascii ranges 0..65535 and a
            // surrogate pair counts as two units, neither of which hits any range below.
            ascii = pwd[k]; //把字符转为ASCII码值比较
            if (ascii >= 'a' && ascii <= 'z')
            {     //小写字符
                lowLetterCnt++;
            }
            if (ascii >= 'A' && ascii <= 'Z')
            {     //大写字符
                upperLetterCnt++;
            }
            if (ascii >= '0' && ascii <= '9')
            { //数字
                digitCnt++;
            }
            // Only the fixed ASCII symbols listed below count as special; the configurable
            // SpecialChars field is not consulted here, so changing it does not change what
            // passes.
            if (ascii == 33)
            {//!
                SpecialCharCnt++;
            }
            if (ascii >= 35 && ascii <= 38)
            {//#$%&
                SpecialCharCnt++;
            }
            if (ascii >= 40 && ascii <= 47)
            {//()*+,-./
                SpecialCharCnt++;
            }
            if (ascii >= 61 && ascii <= 64)
            {//=>?@
                SpecialCharCnt++;
            }
            if (ascii == 91)
            {//[
                SpecialCharCnt++;
            }
            if (ascii >= 93 && ascii <= 95)
            {//]^_
                SpecialCharCnt++;
            }
            if (ascii == 123 || ascii == 125)
            {//{}
                SpecialCharCnt++;
            }
            // The first range covers code points 19968..40869, the common CJK ideograph block. A
            // C# char is unsigned, so ascii is never negative and the second clause never matches.
            if (ascii > 19967 && ascii < 40870 || ascii < -1 * 19967 && ascii > -1 * 40870)
            {  //汉字
                Hanzi++;
            }
        }

        // Any single ideograph rejects the password before the mixing rules are looked at, so 3019
        // takes precedence over 3006..3010.
        if (Hanzi > 0)
        {
            SetErr(3019);
            return false;
        }

        //密码必须区分大小写的时候
        if (PwdCaseMixed)
        {
            if (lowLetterCnt == 0)
            {
                SetErr(3006);
                return false;
            }
            if (upperLetterCnt == 0)
            {
                SetErr(3007);
                return false;
            }
        }

        //字符和数字进行混合
        if (PwdNumCharMixed)
        {
            // Letters of either case satisfy this rule; "abc1" passes while "1234" fails with 3008
            // and "abcd" fails with 3009.
            if (lowLetterCnt + upperLetterCnt == 0)
            {
                SetErr(3008);
                return false;
            }
            if (digitCnt == 0)
            {
                SetErr(3009);
                return false;
            }
        }

        //字符和数字加符号混合
        if (PwdHasSpecialChar)
        {
            // With PwdHasSpecialChar on, "Abc12345" fails with 3010 and "Abc12345!" passes; the
            // rule does not require letters or digits by itself.
            if (SpecialCharCnt == 0)
            {
                SetErr(3010);
                return false;
            }
        }
        return true;
    }
}

public class ESGlobalSafe : BOItem
{
    //
    public CESType_LoginRule LoginRule;
    public CESType_AclRule AclRule;

    //================================================================================
    public ESGlobalSafe()
    {
        LoginRule = new CESType_LoginRule();
        AclRule = new CESType_AclRule();
    }

    //================================================================================
    internal override void RefreshByDB_()
    {
        // The policy row is treated as already present, so saving this item updates it rather than
        // inserting a new row.
        ExistsInDB = true;
    }
}
//
#if DUPLICATE_COPY // the clear copy of ESGlobalSafeRepo is 028_ES/src/ESGlobalSafeRepo.cs
public class ESGlobalSafeRepo : BOSet
{
    const int lngTransactionTimeOut = 3000;


    ESGlobalSafe GlobalSafe;

    //======================================
    public ESGlobalSafeRepo()
    {
        GlobalSafe = new ESGlobalSafe();
        Init_();
    }

    //======================================
    protected override void Init_()
    {
        SetMainTable(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18234));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18264), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18272), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18294), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18316), ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18340), ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18368), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18388), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18414), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18440), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18468), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18494), ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18524), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18548), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18576), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18604), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18630), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18660), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18690), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18724), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18746), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18782), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18812), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18852), ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
    }

    //==========================================================
    private CESType_LoginRule GetLoginRule_FromDBA()
    {
        CESType_LoginRule x = new CESType_LoginRule();
        int mainTblNo = 0;

        x.PwdMinLen = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18884), mainTblNo);
        x.PwdMaxDay = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18906), mainTblNo);
        string tmp = MainTable.GetFldValue<string>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18928), mainTblNo);
        // The three password flags share one string field, one character each in the order case,
        // digits, special; the field must hold at least three characters or Substring throws.
        x.PwdCaseMixed = tmp.Substring(0, 1) == eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18952);
        x.PwdNumCharMixed = tmp.Substring(1, 1) == eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18958);
        x.PwdHasSpecialChar = tmp.Substring(2, 1) == eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18964);
        x.SpecialChars = MainTable.GetFldValue<string>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18970), mainTblNo);

        x.PwdCycle = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(18998), mainTblNo);
        x.ErrTimesAllowed = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19018), mainTblNo);
        // Integer columns hold the boolean settings; only the value 1 reads as true, any other
        // stored value reads as false.
        x.AwakeAutomatically = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19044), mainTblNo) == 1;
        x.SleepMinutes = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19070), mainTblNo);
        x.AwakeManually = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19098), mainTblNo) == 1;
        x.ChgPwdAtFstLogin = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19124), mainTblNo) == 1;
        x.ResetPwdBySMS = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19160), mainTblNo) == 1;
        return x;
    }
    //==========================================================
    private CESType_AclRule GetAclRule_FromDBA()
    {
        int mainTblNo = 0;
        CESType_AclRule x = new CESType_AclRule();
        x.RWScope = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19190), mainTblNo);
        x.RWDeptSet = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19214), mainTblNo);
        x.RWRoleSet = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19242), mainTblNo);

        x.DgnScope = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19270), mainTblNo);
        x.DgnDeptSet = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19296), mainTblNo);
        x.DgnRoleSet = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19326), mainTblNo);

        x.ExcludeAdmin = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19356), mainTblNo) == 1;
        x.RWHasDesignAuth = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19390), mainTblNo) == 1;
        x.AdminDesignAll = MainTable.GetFldValue<int>(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19430), mainTblNo) == 1;
        return x;
    }

    //==============================================================================================
    protected override void GetBO_()
    {
    }

    //==============================================================================================
    private void LoginRule_Write2DBA(CESType_LoginRule x)
    {
        int mainTblNo = 0;
        // The same two-argument-plus-row call form appears in AclRule_Write2DBA and SetTmpPwd
        // before each write; all writes target row 0, the single policy row.
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19462), 1, 1, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19470), x.PwdMinLen, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19492), x.PwdMaxDay, mainTblNo);
        // The three flags are packed in the same order they are unpacked in GetLoginRule_FromDBA,
        // so the order of these three terms must stay matched to that method.
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19514), (x.PwdCaseMixed ? eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19544) : eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19538))
                    + (x.PwdNumCharMixed ? eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19556) : eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19550)) + (x.PwdHasSpecialChar ? eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19568) : eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19562)), mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19574), x.SpecialChars, mainTblNo);

        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19602), x.PwdCycle, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19622), x.ErrTimesAllowed, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19648), x.AwakeAutomatically ? 1 : 0, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19674), x.SleepMinutes, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19702), x.AwakeManually ? 1 : 0, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19728), x.ChgPwdAtFstLogin ? 1 : 0, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19764), x.ResetPwdBySMS ? 1 : 0, mainTblNo);

    }
    //==============================================================================================
    private void AclRule_Write2DBA(CESType_AclRule x)
    {
        int mainTblNo = 0;
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19794), 1, 1, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19802), x.RWScope, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19826), x.RWDeptSet, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19854), x.RWRoleSet, mainTblNo);

        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19882), x.DgnScope, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19908), x.DgnDeptSet, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19938), x.DgnRoleSet, mainTblNo);

        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(19968), x.ExcludeAdmin ? 1 : 0, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20002), x.RWHasDesignAuth ? 1 : 0, mainTblNo);
        MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20042), x.AdminDesignAll ? 1 : 0, mainTblNo);

    }

    //==========================================================
    protected override void SetBO_()
    {
    }
    //
    //================================================================
    private bool Filter()
    {
        // The previous filter is cleared first so a filter left by another call cannot narrow this
        // lookup of the single policy row.
        MainTable.ClearFilter();
        MainTable.SetFilter(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20074), 1, eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20082)); 
        bool ok = MainTable.GetOne();
        if (!ok)
        {
            // The table's own error text is copied so callers of GetLoginRule and GetAclRule see
            // why the read failed.
            SetErr(MainTable.ErrInfo);
            return false;
        }

        return true;
    }

    //================================================================
    public CESType_LoginRule GetLoginRule()
    {
        bool ok = Filter();
        if (!ok)
        {
            return null;
        }

        // Filter succeeding is not enough; an empty result still returns null with error 3001
        // rather than a rule object filled with defaults.
        if (MainTable.RecordNum == 0)
        {
            SetErr(3001);
            return null;
        }

        return GetLoginRule_FromDBA();
    }

    //==========================================================
    public bool SetLoginRule(CESType_LoginRule x)
    {
        // Field values are set on the in-memory row before the transaction starts; only Update2DB
        // inside the transaction sends them to the database.
        LoginRule_Write2DBA(x);

        //
        // Transaction
        bool blnTransOwnerIsMe = false;
        try
        {
            BeginTrans(ref blnTransOwnerIsMe);
            string idfldname = eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20088);
            // Update2DB runs with -1 and an empty string, matching on idfldname; the same form is
            // used by the other two savers.
            bool ok = MainTable.Update2DB(-1, "", idfldname);
            // The commit runs whether or not Update2DB succeeded, so a failed update is still
            // committed and only the returned flag reports the failure.
            CommitTrans(ref blnTransOwnerIsMe);

            // A log entry is written only after a successful update, using code 3003 both as the
            // action code and as the key for its message text.
            if (ok)
                LogAction(3003, GetErrMsg(3003), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            return ok;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            // EndTrans runs on every path, including exceptions, and receives the ownership flag
            // so only the caller that opened the transaction closes it.
            EndTrans(blnTransOwnerIsMe);
        }

    }

    //================================================================
    public CESType_AclRule GetAclRule()
    {
        bool ok = Filter();
        if (!ok)
        {
            return null;
        }

        // As in GetLoginRule, an empty table yields null with its own error code 3013.
        if (MainTable.RecordNum == 0)
        {
            SetErr(3013);
            return null;
        }

        return GetAclRule_FromDBA();
    }

    //==========================================================
    public bool SetAclRule(CESType_AclRule x)
    {
        AclRule_Write2DBA(x);

        //
        // Transaction
        bool blnTransOwnerIsMe = false;
        try
        {
            BeginTrans(ref blnTransOwnerIsMe);
            string idfldname = eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20356)

                + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20544);
            bool ok = MainTable.Update2DB(-1, "", idfldname);
            // As in SetLoginRule, the commit is not conditional on ok, and the log entry with code
            // 3015 is written only on success.
            CommitTrans(ref blnTransOwnerIsMe);

            if (ok)
                LogAction(3015, GetErrMsg(3015), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);

            return ok;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(blnTransOwnerIsMe);
        }

    }

    //==============================================================================================
    public bool SetTmpPwd(string pwd, IDBAccessor dba = null)
    {
        bool blnTransOwnerIsMe = false;
        try
        {
            // Passing a dba joins that outer accessor's transaction before BeginTrans, so
            // BeginTrans can report that this method does not own it and the caller's commit
            // decides.
            if (dba != null)
            {
                JoinTrans(dba);
            }
            BeginTrans(ref blnTransOwnerIsMe);
            MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20616), 1, 1);
            // The temporary password is written as given; no CheckLoginPwd rule is applied to it
            // here.
            MainTable.SetFldValue(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20624), pwd, 0);
            bool ok = MainTable.Update2DB(-1, "", eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20654));
            // On failure this returns before CommitTrans and without setting an error, so the
            // caller sees false with whatever error Update2DB left; EndTrans in finally still
            // runs.
            if (!ok)
            {
                return false;
            }
            
            CommitTrans(ref blnTransOwnerIsMe);

            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(blnTransOwnerIsMe);
        }
    }
}
#endif
