/*
 * Defines the per-column settings of a list definition and a BOList collection that holds them;
 * ESStdList keys each entry by its FldId, writes most of these settings to XML and reads them when
 * it builds SQL.
 */
using CLModel;

namespace ECLBO
{
    public class CESType_ListFld
    {
        public CESType_ListFld()
        {
        }

        public string FldName = "";     //数据字典中的字段名
        /// <summary>
        /// ESStdList.AddListFld uses this id, as a string, as the collection key, and GenSql uses
        /// it to look up the stored field name for sort columns.
        /// </summary>
        public int FldId = 0;           //字段ID，对应数据字典中的_ID
        public string DispName = "";    //显示名称
        public string RealName = "";    //真正显示的名称，表格头上的名字
        public CESEnum_OrdType OrdType = CESEnum_OrdType.eOrderByNone;   //排序模式，只有Grp列表模式下才有效
        public bool IsReturnText = false;  //返回值的字段是否显示文本
        public bool Hidden = false;        //是否在表格中隐藏（选择数据时）

        public bool DispTotal = false; //显示合计（只适用于数值等可以合计）

        public bool IsGrp = false;         //是否分组相关（当为分组模式时有效）

        public int BaseType = 0;           //该值表示巡礼呢的基本类型，如果不相符，比如数值型对象，则需要用基础数据的类型
        //这种情况并不常见，但是为了让统计图准确，则需要配置该属性
        //这种情况主要为统计功能误用（一般必须固定所有列的基本类型是一致的才可以分组）

        public string TreeName = "";       //用来链接的分类树的名称 = Tree的Name
        /// <summary>
        /// A non-zero value marks the column as the tree link column that ESStdList.TreeLinkFldName
        /// and TreeLinkFldBaseType look for.
        /// </summary>
        public int TreeId = 0;             //用来链接的分类树的ID = Tree的ID
        public int TreeFldId = 0;          //链接时候用来过滤的树的字段
    }

    /// <summary>
    /// 列表字段的集合，仅仅存放列表字段的BO
    /// </summary>
    public class ListFlds : BOList<CESType_ListFld>
    {
        public ListFlds()
            : base()
        {
        }
    }
}
