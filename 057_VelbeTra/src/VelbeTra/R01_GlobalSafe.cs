/*
 * Global security settings as data: ESGlobalSafe bundles a login rule (password length, age,
 * character mix, lockout and wake-up options) with an access-control rule (read-write and design
 * scopes), and ESGlobalSafeRepo holds one ESGlobalSafe plus its own error numbers.
 */
using System;
using System.Xml.Serialization;
using CLDBCommon;


namespace VelbeTra
{
    // 用户登录后台管理库后,可见的内容
    // 通含了除类别之外的所有内容.
    public class ESGlobalSafeRepo : BOSet
    {
        const int cnnErrOffSet = 3000;
        ESGlobalSafe globalSafe;
        enum ErrNos
        {
            /// <summary>
            /// Codes start after cnnErrOffSet: 3001, then 3002 and 3003 by implicit increment, then
            /// 3013 and 3015 set explicitly; Undefined is -1.
            /// </summary>
            loginRule_not_found = cnnErrOffSet + 1,
            fail_to_get_loginRule,
            set_loginRule,
            aclRule_not_found = cnnErrOffSet + 13,
            set_aclRule = cnnErrOffSet + 15,
            Undefined = -1
        }
    }

    // 登录规则
    public class CESType_LoginRule : BOItem
    {
        //登录限制
        public int PwdMinLen;
        public int PwdMaxDay;
        public bool PwdCaseMixed;
        public bool PwdNumCharMixed;
        public bool PwdHasSpecialChar;

        public string SpecialChars;  // 特殊字符
        public int PwdCycle;
        public int ErrTimesAllowed;

        public bool AwakeAutomatically;
        public int SleepMinutes;

        public bool AwakeManually;
        public bool ChgPwdAtFstLogin;
        public bool ResetPwdBySMS;
        public bool PwdExpNotLogin;
    }

    // 访问控制规则
    [Serializable]
    public class CESType_AclRule
    {
        /// <summary>
        /// Only CESType_AclRule is [Serializable]; its scope and set values are plain ints whose
        /// meanings are not defined here.
        /// </summary>
        public int RWScope;
        public int RWDeptSet;
        public int RWRoleSet;
        public int DgnScope;
        public int DgnDeptSet;
        public int DgnRoleSet;
        public bool ExcludeAdmin;
        public bool RWHasDesignAuth;
        public string DesignAllUserIds;
        public string DesignAllViewUserIds;
        public string DesignAllApiUserIds;
    }

    // 全局安全设置
    public class ESGlobalSafe : BOItem
    {
        public CESType_LoginRule LoginRule;
        public CESType_AclRule AclRule;
    }
}
