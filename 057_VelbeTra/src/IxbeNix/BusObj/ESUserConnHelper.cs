using System.Web;
using System.DirectoryServices;
using System.DirectoryServices.Protocols;
using CLDBCommon;

namespace IxbeNix.BusObj
{
    #region ESUserConnHelper

    /// <summary>
    /// LDAP用户同步辅助类
    /// </summary>
    public class ESUserConnHelper
    {
        /// <summary>
        /// Separator joining user and password in one string; neither part may contain it.
        /// </summary>
        const string UserPwdSepMark = "<<!~>>";

    }
    #endregion
}
