/*
 * Enumerations for filter date ranges, audit repair actions, workflow record creation, database
 * compatibility mode, document-to-record matching and sort field usage.
 */
namespace VelbeTra
{
    /// <summary>
    /// 页面搜索条件匹配类型
    /// </summary>
    public enum CESEnum_FilterDateType
    {
        /// <summary>
        /// CesUserDefined is 0, the default of an unassigned field; the preset ranges run from 1 to
        /// 12.
        /// </summary>
        CesUserDefined = 0,

        CesToday = 1,

        CesYesterday = 2,

        CesWeek = 3,

        CesMonth = 4,

        CesQuarter = 5,

        CesYear = 6,

        CesTomorrow = 7,

        CesLastWeek = 8,

        CesWithin3days = 9,

        CesWithin2weeks = 10,

        CesWithin2months = 11,

        CesWithin6months = 12,
    }

    /// <summary>
    /// 工作审计修复数据类型
    /// </summary>
    public enum CesEnum_RepairDataOp
    {
        Repair = 0,

        Del = 1
    }

    /// <summary>
    /// 进入流程是否产生记录.注意与Fld_WorkAuto进行对比
    /// </summary>
    public enum CesEnum_WfEnable
    {
        /// <summary>
        /// 不使用工作流
        /// </summary>
        NoWf = -1,

        /// <summary>
        /// 不产生工作Rc记录
        /// </summary>
        No = 0,

        /// <summary>
        /// 产生工作Rc记录
        /// </summary>
        Yes = 1
    }

    public enum CesEnum_DBCompatibilityMode
    {
        /// <summary>
        /// NotGet is 0, so a field of this type that was never assigned reads as NotGet rather than
        /// Oracle or MySql.
        /// </summary>
        NotGet = 0,

        Oracle = 1,

        MySql = 2
    }

    public enum CesEnum_DocMatch
    {
        EveryDocHasOneRc = 0,

        EveryRevisionHasOneRc = 1
    }

    public enum CesEnum_SortFldUseType
    {
        Std = 0,

        Rule = 1,

        Tmp = 2
    }
}
