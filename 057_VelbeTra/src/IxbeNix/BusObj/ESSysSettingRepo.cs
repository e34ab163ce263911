/*
 * Declares a serializable BOSet subclass with a system log repository reference, initially null,
 * and a default day count of 6.
 */
using System;
using System.Web;
using CLDBCommon;
using System.IO.Compression;
using Newtonsoft.Json;

namespace IxbeNix.BusObj
{
    #region Out-BO
    [Serializable]
    public class ESSysSettingRepo : BOSet
    {
        //默认的更新指定天数前数据
        private const int DefaultNotLogDay = 6;  

        #region 公共函数
        private ESSysLogRepo m_ESSysLogRepo = null;

        #endregion

    }

    #endregion
}
