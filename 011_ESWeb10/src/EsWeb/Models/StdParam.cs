/*
 * Form models used around Std items: a tree node that can nest children, a tree grade field with
 * its order, a list field that can be built from CESType_ListFld, and a value-set row.
 */
using System.Collections.Generic;
using System.Web;

namespace EsWeb.Models
{
    /// <summary>
    /// Tree node linked to its parent through the Parent id string. Children is never created by
    /// the class, so it stays null until a caller sets it.
    /// </summary>
    public class StdTreeItemParam
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Parent { get; set; }

        public List<StdTreeItemParam> Children { get; set; }
    }

    /// <summary>
    /// A field id and name together with its CESEnum_OrdType ordering.
    /// </summary>
    public class StdTreeGradeFldParam
    {
        public int FldId { get; set; }
        public string FldName { get; set; }
        public CESEnum_OrdType OrdType { get; set; }
    }

    public class StdListFldParam
    {
        public int FldId { get; set; }
        public string FldName { get; set; }
        public CESEnum_OrdType OrdType { get; set; }
        public bool Hidden { get; set; }
        public bool IsReturnText { get; set; }
        public string DispName { get; set; }
        public bool DispTotal { get; set; }
        public bool IsGrp { get; set; }
        public string TreeName { get; set; }
        public int TreeFldId { get; set; }
        public int TreeId { get; set; }
        public int BaseType { get; set; }

        /// <summary>
        /// Copies all twelve properties from the matching members of fld, one to one, with no
        /// conversion or defaulting; a null fld throws.
        /// </summary>
        public static StdListFldParam Parse(CESType_ListFld fld)
        {
            return new StdListFldParam()
            {
                FldId=fld.FldId,
                FldName=fld.FldName,
                OrdType=fld.OrdType,
                Hidden=fld.Hidden,
                IsReturnText=fld.IsReturnText,
                DispName=fld.DispName,
                DispTotal=fld.DispTotal,
                IsGrp=fld.IsGrp,
                TreeId=fld.TreeId,
                TreeFldId=fld.TreeFldId,
                TreeName=fld.TreeName,
                BaseType=fld.BaseType
            };
        }
    }

    /// <summary>
    /// Besides the Value and DispStr row, carries a Val string and an integer Id.
    /// </summary>
    public class ValSetParam
    {
        public string Val { get; set; }
        public int Id { get; set; }
        /// <summary>A static dropdown's row as the designer posts it: the value kept and the text shown.</summary>
        public string Value { get; set; }
        public string DispStr { get; set; }
    }
}
