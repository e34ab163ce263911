using System.Collections.Generic;

namespace EsWeb.Models
{
    /// <summary>
    /// 规则数据源页面，数据流向页面二者模型内部包含对象相同，故定义公用的类
    /// </summary>
    #region
    public class TblDef
    {
        /// <summary>
        /// Shared by the rule data-source page and the data-flow page, so a change here affects
        /// both.
        /// </summary>
        public int Id;
        public string Name;
        public bool IsMain;
        public CESEnum_TabStyle Style;
        public List<FldDef> Flds;
    }

    /// <summary>
    /// Field definition within a table; StdType and StdId are kept beside Type and Id and are
    /// copied as they stand.
    /// </summary>
    public class FldDef
    {
        public int Type;
        public int Id;
        public string Name;
        public int StdType;
        public int StdId;
        public bool IsPk;
        /// <summary>The field's alias, and whether it groups the rows (the forms' filter fields).</summary>
        public string Alias;
        public bool IsGrp;
    }

    /// <summary>
    /// RtIds is a string, so several ids can travel in one value.
    /// </summary>
    public class RulesDsModel
    {
        /// <summary>
        /// 规则名称
        /// </summary>
        public string Name;

        /// <summary>
        /// 规则Id
        /// </summary>
        public int Id;

        /// <summary>
        /// 规则类型
        /// </summary>
        public string RtIds;

        /// <summary>The data table (its id, its name or id as the cax rules name it, its design object, its XML).</summary>
        public int DtId;
        public string DtNameOrId;
        public int DgnObjId;
        public string Xml;
    }
    #endregion
}
