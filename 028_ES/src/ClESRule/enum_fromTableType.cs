using ESBasic;
using ESBasic.Formula;
using ESBasic.ObjectManagement;

using ESBasic.RuleConfigExp;

using ClESRule;


namespace ClESRule
{
    /// <summary>
    /// Values follow declaration order, so tbGeneral is 0 and the default. Inserting a member
    /// before tbRepCase renumbers the members after it.
    /// </summary>
    public enum enum_fromTableType
    {
        /// <summary>
        /// 一般的符号
        /// </summary>
        tbGeneral,

        /// <summary>
        /// 临时表
        /// </summary>
        tbTempTable,

        tbFormVar,//当前规则执行时的表单系统变量

        /// <summary>
        /// 本表单的原始数据：即 OriginalDataRow
        /// </summary>
        tbThisFormData,  // :this

        tbRepCase //报表中的数据源表名

    }

    
}
