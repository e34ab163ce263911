/*
 * Carries a user's drill state (DrillId, Level) or linkage state (SrcCId), each with a list of
 * field id, name and value entries that starts empty.
 */
using System.Collections.Generic;

namespace MiviBex.Model
{
    public class ES_BIAnalyseUserDrillValueModel
    {
        public int TFid;
        public string TFName;
        public string TFValue;
    }

    public class ES_BIAnalyseUserDrillDataModel
    {
        public int DrillId;
        public int Level;
        public List<ES_BIAnalyseUserDrillValueModel> DrillParams = new List<ES_BIAnalyseUserDrillValueModel>();
    }

    /// <summary>
    /// Adds no members, but because List&lt;T&gt; is invariant a list of these can't be passed
    /// where a list of ES_BIAnalyseUserDrillValueModel is expected.
    /// </summary>
    public class ES_BIAnalyseUserLinkageValueModel : ES_BIAnalyseUserDrillValueModel
    {

    }
    public class ES_BIAnalyseUserLinkageDataModel
    {
        public int SrcCId;
        public List<ES_BIAnalyseUserLinkageValueModel> LinkageParams = new List<ES_BIAnalyseUserLinkageValueModel>();
    }

}
