/*
 * Marks linkage condition values; it adds no members to ES_BIAnalyseUserDrillValueModel and only
 * calls its constructor.
 */
namespace MiviBex.Model
{
    /// <summary>
    /// 联动条件值对象类 继承使用仪表板过滤值类
    /// </summary>
    public class ES_BIAnalyseUserLinkageValueModel : ES_BIAnalyseUserDrillValueModel
    {
        public ES_BIAnalyseUserLinkageValueModel()
            : base()
        {
        }
    }
}
