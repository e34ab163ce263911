using System.Collections.Generic;
using MiviBex.Common;

namespace MiviBex.Model
{
    /// <summary>
    /// 用户联动数据类
    /// </summary>
    public class ES_BIAnalyseUserLinkageDataModel
    {
        /// <summary>
        /// 组件取数获取组件的CId
        /// </summary>
        public int SrcCId;
        /// <summary>
        /// 联动参数列表
        /// </summary>
        public List<ES_BIAnalyseUserLinkageValueModel> LinkageParams = new List<ES_BIAnalyseUserLinkageValueModel>();
    }
}
