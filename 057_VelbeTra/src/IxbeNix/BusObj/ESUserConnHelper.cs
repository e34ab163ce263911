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

        /// <summary>Reads the login request a client sends to LoginOnServer (JSON).</summary>
        public static void LoginInfoDeseria(string loginInfo, out CommonLib.CESTypeConnApplyInfo connApplyInfo)
        {
            connApplyInfo = Newtonsoft.Json.JsonConvert.DeserializeObject<CommonLib.CESTypeConnApplyInfo>(loginInfo);
        }

        /// <summary>Writes the session info LoginOnServer hands back to the client (JSON).</summary>
        public static string SessionInfoSeria(CommonLib.CESTypeSessionInfo sesInfo)
        {
            return Newtonsoft.Json.JsonConvert.SerializeObject(sesInfo);
        }

    }
    #endregion
}
