/*
 * Holds one fill-manner setting for the web layer and moves it to and from the core rule types.
 * For ESRuleQry_FillSet, the constructor reads the same ten fields that Bind writes back, so a
 * value loaded and then bound comes back unchanged. A field added to the class has to be added to
 * both of those members. From the other three rule types, only Desc is taken in.
 */
using ESCore;
using System.ComponentModel.DataAnnotations;

namespace EsWeb.Models
{
    public class FillMannerInfo
    {
        /// <summary>
        /// 目标表单Id
        /// </summary>
        public int RttIdDest;

        /// <summary>
        /// 目标数据集名称
        /// </summary>
        public string DtNameDest = "";

        //目标表单类型
        public CESEnum_TabStyle DestTabStyle = CESEnum_TabStyle.byRow;
        public bool IfClearDataFld; //目标明细表结构一致是否清空原有数据行
        /// <summary>
        /// 是否删除原有数据行
        /// </summary>
        public bool IfDelRow; //删除源数据行
        /// <summary>
        /// 当目标表单同名字段没有数据，用源表单的同名字段补充
        /// </summary>
        public bool FillIfNotMatch;
        public bool FillAtTop;
        public bool IfReOrder;
        public bool FillFirstOp;

        /// <summary>
        /// 规则或方案说明
        /// </summary>
        public string Desc = "";

        /// <summary>
        /// Keeps the field defaults: target id 0, empty DtNameDest and Desc, the byRow table style,
        /// and every flag false.
        /// </summary>
        public FillMannerInfo()
        {
        }

        /// <summary>
        /// Copies all ten fields one-to-one from the query fill set; this is the read half of the
        /// pair whose write half is the matching Bind overload.
        /// </summary>
        public FillMannerInfo(ESRuleQry_FillSet fillSet)
        {
            RttIdDest = fillSet.RttIdDest;
            DtNameDest = fillSet.DtNameDest;
            DestTabStyle = fillSet.DestTabStyle;
            IfClearDataFld = fillSet.IfClearDataFld;
            IfDelRow = fillSet.IfDelRow;
            FillIfNotMatch = fillSet.FillIfNotMatch;
            FillAtTop = fillSet.FillAtTop;
            IfReOrder = fillSet.IfReOrder;
            Desc = fillSet.Desc;
            FillFirstOp = fillSet.FillFirstOp;
        }

        /// <summary>
        /// Only Desc comes over from this rule type; every other field keeps its default, as with
        /// the next two constructors.
        /// </summary>
        public FillMannerInfo(ESRuleNewWord_FillManner fillSet)
        {
            Desc = fillSet.Desc;
        }

        public FillMannerInfo(cURule_SetManner fillSet)
        {
            Desc = fillSet.Desc;
        }

        public FillMannerInfo(ESRuleNewC_FillManner fillSet)
        {
            Desc = fillSet.Desc;
        }

        /// <summary>
        /// Writes the fields into the caller's object in place, overwriting what it held; nothing
        /// is returned, so the caller goes on using its own reference.
        /// </summary>
        public void Bind(ESRuleQry_FillSet fillSet)
        {
            fillSet.RttIdDest = RttIdDest;
            fillSet.DtNameDest = DtNameDest;
            fillSet.DestTabStyle = DestTabStyle;
            fillSet.IfClearDataFld = IfClearDataFld;
            fillSet.IfDelRow = IfDelRow;
            fillSet.FillIfNotMatch = FillIfNotMatch;
            fillSet.FillAtTop = FillAtTop;
            fillSet.IfReOrder = IfReOrder;
            fillSet.Desc = Desc;
            fillSet.FillFirstOp = FillFirstOp;
        }

        public void Bind(ESRuleNewWord_FillManner fillSet)
        {
        }

        public void Bind(cURule_SetManner fillSet)
        {
        }

        public void Bind(ESRuleNewC_FillManner fillSet)
        {
        }
    }
}
