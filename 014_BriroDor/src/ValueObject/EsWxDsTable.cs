namespace BriroDor.ValueObject
{
    /// <summary>
    ///     微信数据源表
    /// </summary>
    public class EsWxDsTable
    {
        /// <summary>
        ///     实际名称
        /// </summary>
        public string RealName { get; set; }

        /// <summary>
        ///     类型
        /// </summary>
        public string Type { get; set; }

        /// <summary>
        ///     模式
        /// </summary>
        public string Schem { get; set; }

        /// <summary>
        ///     Catalog
        /// </summary>
        public string Catalog { get; set; }

        /// <summary>
        ///     是否选择
        /// </summary>
        public bool Checked { get; set; }

        /// <summary>
        ///     显示名
        /// </summary>
        public string DisplayName { get; set; }
    }
}
