/*
 * Declares a BOSet subclass holding an XmlDocument template header and a system log repository,
 * initially null.
 */
using System.Web;
using System.Xml;
using CLDBCommon;
using System.Net.Mail;

namespace IxbeNix.BusObj
{
    #region Out-BO 短信任务队列
    public class ESSmsQ : BOSet
    {
        #region 类级变量
        /// <summary>
        /// 定义短信模版
        /// </summary>
        XmlDocument m_xdMbHeader;

        private ESSysLogRepo m_ESSysLogRepo = null;
        #endregion
    }
    #endregion
}
