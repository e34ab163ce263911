/*
 * Declares a serializable BOSet subclass. It holds a session, a product short-name string, a
 * timeout constant and an error enum.
 */
using System;
using System.Collections.Generic;
using System.Web;

using IxbeNix;
using IxbeNix.Services;
using IxbeNix.BusObj;
using IxbeNix.DAL;
using CLDBCommon;

namespace IxbeNix.BusObj
{
    #region 用户会话集

    [Serializable]
    public class ESSessionRepo : BOSet
    {

        const int DEFAULT_SQL_TIMEOUT = 55500;

        #region ErrCode 错误代码
        private enum ErrCode
        {
            Undefined = -1,
        }
        #endregion

        #region 类级变量

        private CESType_Session m_SessionToUse;
        private String PRODUCTSHORTNAME;

        #endregion

        /// <summary>
        /// This field is static, so one dictionary, initially null, is shared by every instance.
        /// </summary>
        private static Dictionary<int, string> m_Dict = null;
    }
    #endregion
}
