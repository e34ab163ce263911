/*
 * Declares a BaseDBOperator subclass that holds an ESHome field and an enum of password check
 * modes numbered 0 to 3.
 */
using CLDBCommon;

namespace IxbeNix.BusObj
{
    public class ESUserConnSvr1Repo : BaseDBOperator
    {
        private ESHome m_Home;

        /// <summary>
        /// 密码校验方式
        /// </summary>
        private enum PwdCheckType
        {
            normal = 0,
            pwdIsMd5 = 1,
            notVerifyPwd = 2,
            pwdIsSM3 = 3,
        }
    }
}
