using System;
using System.Collections.Generic;
using System.Linq;

namespace BriroDor.ValueObject
{
    /// <summary>
    /// 微信统计查询
    /// </summary>
    public class EsWxQry
    {
        /// <summary>
        /// 表?数据ID
        /// ?数::zh-cn:表?数据ID::
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// 统计查询所属微?号ID
        /// ?数::zh-cn:统计查询所属微?号ID::
        /// ?数::en:Wx Mp ID::
        /// </summary>
        public int WxMpId { get; set; }
        /// <summary>
        /// ?称，显示于列表框
        /// ?数::zh-cn:?称，显示于列表框::
        /// ?数::en:Qry Name::
        /// </summary>
        public string QryName { get; set; }
        /// <summary>
        /// 数据?ID？
        /// ?数::zh-cn:数据?ID？::
        /// ?数::en:Dt ID::
        /// </summary>
        public int DtId { get; set; }
        /// <summary>
        /// Dt ID?
        /// ?数::zh-cn:Dt?? ID::
        /// </summary>
        public string DtName { get; set; }
        /// <summary>
        /// ?填表??筛?
        /// ?数::zh-cn:?填表??筛？::
        /// ?数::en:Filter::
        /// </summary>
        public string Filter { get; set; }
        /// <summary>
        /// 描述及要求
        /// ?数::zh-cn:描述及要求::
        /// ?数::en:Spec::
        /// </summary>
        public string Spec { get; set; }
        /// <summary>
        /// 创建人
        /// ?数::zh-cn:创建人::
        /// ?数::en:C Uid::
        /// </summary>
        public int CreUId { get; set; }
        /// <summary>
        /// 创建人?称
        /// ?数::zh-cn:创建人?称::
        /// </summary>
        public string CreUName { get; set; }
        /// <summary>
        /// 创建日期
        /// ?数::zh-cn:创建日期::
        /// ?数::en:Cre Time::
        /// </summary>
        public DateTime CreTime { get; set; }
        /// <summary>
        /// 修改人
        /// ?数::zh-cn:修改人::
        /// ?数::en:Upd U Id::
        /// </summary>
        public int UpdUId { get; set; }
        /// <summary>
        /// 修改人?称
        /// ?数::zh-cn:修改人?称::
        /// </summary>
        public string UpdUName { get; set; }
        /// <summary>
        /// 修改日期
        /// ?数::zh-cn:修改日期::
        /// ?数::en:Upd Time::
        /// </summary>
        public DateTime UpdTime { get; set; }
        /// <summary>
        /// 非创建者也可修改
        /// ?数::zh-cn:非创建者也可修改::
        /// ?数::en:Other Can Upd::
        /// </summary>
        public bool OtherCanUpd { get; set; }
        /// <summary>
        /// 是否只查指定人员的数据
        /// ?数::zh-cn:是否只查指定人员的数据::
        /// ?数::en:Use Is Null::
        /// </summary>
        public int UseIsNull { get; set; }
        /// <summary>
        /// 字段列表
        /// ?数::zh-cn:字段列表::
        /// </summary>
        public IEnumerable<EsWxQryFld> FldList { get; set; }
        /// <summary>
        /// 构造函数
        /// </summary>
        /// <summary>The further columns EsWxQryManager saves (InsOrUpdFieldNames).</summary>
        public string MainRetCol { get; set; }
        public string Instr { get; set; }
        public string RuleName { get; set; }
        public string Remark { get; set; }

        public EsWxQry()
        {
            // Starts with an empty list so a new query has no fields and FldIds returns an empty
            // string instead of hitting the null branch.
            FldList = new List<EsWxQryFld>();
            // A new query can be changed by users other than its creator unless this is turned
            // off.
            OtherCanUpd = true;
        }

        /// <summary>
        /// 将FldList内的所有Id列，用逗号组合在一起
        /// </summary>
        public string FldIds()
        {
            // FldList has a public setter, so it can still be set to null after construction; that
            // case gives an empty string.
            if (FldList == null)
            {
                return "";
            }
            // Count() walks the whole sequence, and the loop below walks it again, so a lazily
            // built sequence is enumerated twice.
            if (FldList.Count() == 0)
            {
                // This early return is needed because Substring(1) on an empty result would throw
                // ArgumentOutOfRangeException.
                return "";
            }
            string resultStr = "";
            foreach (EsWxQryFld FldItem in FldList)
            {
                resultStr = resultStr + "," + FldItem.FldId.ToString();
            }

            // Every item adds a leading comma, so cutting the first character leaves commas only
            // between items. The null and empty checks above guarantee at least one character is
            // here.
            return resultStr.Substring(1);
        }
    }

    /// <summary>
    /// 微信统计查询字段
    /// </summary>
    public class EsWxQryFld
    {
        /// <summary>
        /// 表?数据ID
        /// ?数::zh-cn:表?数据ID::
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// 统计查询ID
        /// ?数::zh-cn:统计查询ID::
        /// ?数::en:Wx Qry ID::
        /// </summary>
        public int WxQryId { get; set; }
        /// <summary>
        /// 统计查询名称
        /// ?数::zh-cn:统计查询名称::
        /// ?数::en:Wx Qry Name::
        /// </summary>
        public string WxQryName { get; set; }
        /// <summary>
        /// 字段ID
        /// ?数::zh-cn:字段ID::
        /// ?数::en:Fld ID::
        /// </summary>
        public int FldId { get; set; }
        /// <summary>
        /// 字段名
        /// ?数::zh-cn:字段名::
        /// ?数::en:Fld Name::
        /// </summary>
        public string FldName { get; set; }
        /// <summary>
        /// 字段显示名
        /// ?数::zh-cn:字段显示名::
        /// ?数::en:Disp Name::
        /// </summary>
        public string DispName { get; set; }
        /// <summary>
        /// 0--手工设置；1--仅记录序号；2--仅记录编码；4--仅记录姓名；8-主键；16-从属阶层；32-机构层级；64-机构名称 ;128-角色;256-职务
        /// ?数::zh-cn:0--手工设置；1--仅记录序号；2--仅记录编码；4--仅记录姓名；8-主键；16-从属阶层；32-机构层级；64-机构名称 ;128-角色;256-职务::
        /// </summary>
        public int OrdType { get; set; }
        /// <summary>
        /// 是否隐藏
        /// ?数::zh-cn:是否隐藏::
        /// ?数::en:Is Hidden::
        /// </summary>
        public bool IsHidden { get; set; }
        /// <summary>
        /// 是否筛选列
        /// ?数::zh-cn:是否筛选列::
        /// ?数::en:Is Filter::
        /// </summary>
        public bool IsFilter { get; set; }
        /// <summary>
        /// 序号？同时最终显示顺序
        /// ?数::zh-cn:序号？同时最终显示顺序::
        /// ?数::en:Ord Num::
        /// </summary>
        public int OrdNum { get; set; }
        /// <summary>
        /// 是否选中
        /// ?数::zh-cn:是否选中::
        /// ?数::en:Checked::
        /// </summary>
        public bool Checked { get; set; }
        /// <summary>
        /// 字段真实名
        /// ?数::zh-cn:字段真实名::
        /// ?数::en:Real Name::
        /// </summary>
        public string RealName { get; set; }
        /// <summary>
        /// 字段基础类型
        /// ?数::zh-cn:字段基础类型::
        /// ?数::en:Base Type::
        /// </summary>
        public int BaseType { get; set; }
        /// <summary>The further columns EsWxQryManager saves with each field (FkFldNames).</summary>
        public int ColWidth { get; set; }
        public int InWrModel { get; set; }
        public string Remark { get; set; }
    }

    /// <summary>
    /// 微信回复规则填充
    /// </summary>
    public class EsWxReplyFill
    {
        /// <summary>
        /// 表?数据ID
        /// ?数::zh-cn:表?数据ID::
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// 回复规则ID
        /// ?数::zh-cn:回复规则ID::
        /// </summary>
        public int RuleId { get; set; }
        /// <summary>
        /// 回复规则名称
        /// ?数::zh-cn:回复规则名称::
        /// </summary>
        public string RuleName { get; set; }
        /// <summary>
        /// 真实名称
        /// ?数::zh-cn:真实名称::
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// 表达式
        /// ?数::zh-cn:表达式::
        /// ?数::en:Expr::
        /// </summary>
        public string Expr { get; set; }
        /// <summary>The further columns EsWxReplyRuleManager saves with each fill (FkFldNames).</summary>
        public int OrdType { get; set; }
        public int OrdNo { get; set; }
        public int ColNo { get; set; }
        public int DataType { get; set; }
        public bool AllowHtmlCode { get; set; }
    }
}
