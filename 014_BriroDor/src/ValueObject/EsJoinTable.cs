namespace BriroDor.ValueObject
{
    /// <summary>
    ///     主子表关联对象
    /// </summary>
    public class EsJoinTable
    {
        /// <summary>
        ///     子表名称
        /// </summary>
        public string TabName { get; set; }

        /// <summary>
        ///     关系字段名称
        /// </summary>
        public string FldName { get; set; }

        /// <summary>
        ///     本字段名称
        /// </summary>
        public string ThisFldName { get; set; }
    }
}
