/*
 * Holds two static lookup tables that map integer mode codes to the text names used for summing
 * and quick-calculation modes.
 */
using System.Collections.Generic;
using CLDBCommon;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;
using ESCore3;
using Newtonsoft.Json;

namespace MiviBex.BLL
{
    public partial class ES_BIComponentBLL
    {

        #region 字典
        /// <summary>
        /// Only codes 0 and 1 exist here; reading any other key through the indexer throws
        /// KeyNotFoundException.
        /// </summary>
        static Dictionary<int, string> SumModeDict = new Dictionary<int, string>()
        {
            {0,"Sum"},
            {1,"Count"}
        };

        static Dictionary<int, string> FastCalModeDict = new Dictionary<int, string>()
        {
            //求和、平均值、最大值、最小值、按比例
            {0,"SUM"},
            {1,"AVG"},
            {2,"MAX"},
            {3,"MIN"},
            {4,"BL"}
        };

        #endregion
    }
}
