namespace MiviBex.BLL
{
    /// <summary>
    /// 全局字典: the codes of the global dictionaries that the chart engine reads.
    /// </summary>
    public class ES_DictionaryBLL
    {
        /// <summary>Date grouping of a date field (ES_BIAnalyseFld.DateGroupType); 0 is none.</summary>
        public const int GlobalDict_DateGroupType_Year = 1;
        public const int GlobalDict_DateGroupType_HalfYear = 2;
        public const int GlobalDict_DateGroupType_Quarter = 3;
        public const int GlobalDict_DateGroupType_Month = 4;
        public const int GlobalDict_DateGroupType_Week = 5;
        public const int GlobalDict_DateGroupType_Day = 6;
        public const int GlobalDict_DateGroupType_DateTime = 7;
    }
}
