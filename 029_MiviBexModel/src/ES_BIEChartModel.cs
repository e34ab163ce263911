/*
 * Holds three string parts of a chart, each empty rather than null when new.
 */
using MiviBex.Common;

namespace MiviBex.Model
{
    /// <summary>
    /// 报表图表信息对象类
    /// </summary>
    public class ES_BIEChartModel
    {
        public string AsixName="";
        public string Series="";
        public string Data="";
    }
}
