 

/*
 * Declares the start numbers of the custom error ranges and the categories an error can belong to.
 * CESError records one error's number, description, type, source, location and method name, and
 * whether the user must log in again.
 */
namespace Cn.Com.Easy.Server.Basic.Errors
{
    #region Custom errors number defined

    /// <summary>
    /// Custom Error number defined
    /// </summary>
    public enum CESEnum_CustomErrStart : int
    {
        // Derived Classes from CESException
        ErrDBUtility = 1000,
        ErrBO = 200,
        /// <summary>
        /// Same value as ErrStart and KeyExists in BOList.
        /// </summary>
        ErrBOTable = 10100,
        ErrBoSet = 10200,
        ErrBOList = 10400,
        /// <summary>
        /// Same value 1000 as ErrDBUtility, so the two names are equal, and converting 1000 to a
        /// name yields only one of them.
        /// </summary>
        ErrDept = 1000,
        ErrUser = 1100,
        ErrRole = 1200,
        ErrHome = 55600,
        ErrRoleGroup = 55400,
        ErrRoleClass = 60100,
        ErrGlobalSafe = 3000,
        ErrTmpSafe = 33300,

        ErrSession = 55500,
        ErrDataDomain = 4400,
        ErrAutoId = 1500,
        ErrRule = 6300,

        ErrRuleAgent = 37200,
        ErrStdDropdown = 38700,
        ErrStdList = 36000, //"标准列表控件出错！";
        ErrStdTree = 37100, //"标准树型控件出错！";
        ErrRuleQryFillManner = 35600,
        ErrWebApi = 85800, 
        ErrStdFormControl =86100, //标准表单控件 86100至86200

        ErrNothing = 0,             //No Error
    }

    #endregion

    #region CESErrorCustom  2019/7/15: 重构异常类
    /// <summary>
    /// 异常类型
    /// </summary>
    public enum CESEnum_ErrType
    {
        Customed=0,
        ProgramErr = 1,
        COMErr = 2,
        DBErr = 3,
        UserError=4,
        WxInterface = 5,
        ESWebCore=6,
        DingInterface=7,
        FeiShuInterface =8,
        /// <summary>
        /// Undefined is -1 while Customed is 0, so an unset CESEnum_ErrType field reads as
        /// Customed, not Undefined.
        /// </summary>
        Undefined=-1
    }

    /// <summary>
    /// 异常详情
    /// </summary>
    public class CESError
    {
        private string _errMethodName; //= "发生ESS服务器错误位置";
        private int _errNumber; //= "编号";
        private string _errDescription; //= "错误描述";
        private CESEnum_ErrType _errType;//= "错误类型";
        private string _errSource;//= "错误源";
        private string _errLocation;//= "发生VB错误位置" 

        private bool _needRelogin;//清单ERROR对应 需要重启动会话（用户需要重新登录）
        public bool NeedRelogin
        {
            get { return _needRelogin; }
            set { _needRelogin = value; }
        }

        /// <summary>
        /// Only NeedRelogin has a public setter; these properties have getters only, so outside
        /// code can read them but not change them.
        /// </summary>
        public int ErrNumber { get { return _errNumber; } }
        public string ErrDescription { get { return _errDescription; } }
        public string ErrSource { get { return _errSource; } }
        public CESEnum_ErrType ErrType { get { return _errType; } }
        public string ErrLocation { get { return _errLocation; } }
        public string ErrMethodName { get { return _errMethodName; } }
    }
    #endregion
}
