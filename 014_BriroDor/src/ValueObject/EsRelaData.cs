namespace BriroDor.ValueObject
{
    /// <summary>
    ///     关系数据对象
    /// </summary>
    public class EsRelaData
    {
        /// <summary>
        ///     关系表头结构描述串
        /// </summary>
        public string RelaRtts { get; set; }

        /// <summary>
        ///     关系表体结构描述串
        /// </summary>
        public string RelaRtfs { get; set; }

        /// <summary>
        ///     机器名，库名，表名，流水号
        /// </summary>
        public string RelaDataTables { get; set; }

        /// <summary>
        ///     机器名.库名.表名.版本号
        /// </summary>
        public string RelaDatafields { get; set; }
    }
}
