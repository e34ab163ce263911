/*
 * Declares a serializable BOSet subclass whose only state is a system log repository reference,
 * null until assigned.
 */
using System;
using System.Web;

using IxbeNix;
using IxbeNix.Services;
using IxbeNix.BusObj;
using IxbeNix.DAL;

namespace IxbeNix.BusObj
{
    #region Out-BO
    [Serializable]
    public class ESSmsSettingRepo : BOSet
    {
        #region 公共函数
        private ESSysLogRepo m_ESSysLogRepo = null;

        #endregion

    }
    #endregion
}
