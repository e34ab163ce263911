namespace EsWeb.Models
{
    /// <summary>The aggregate codes of a KPI measure (MbKpiItem.StaticType, an int; MbKpiRepository.OpDicStr).</summary>
    public static class CESEnum_StaticType
    {
        /// <summary>The record count, count(*).</summary>
        public const int opCount = 19;
    }
}
