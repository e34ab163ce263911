using ES;
using System;

namespace BriroDor.Models
{
    /// <summary>
    /// Plain data holder with public fields and no constructor, so FldName and DataType start null,
    /// the Boolean flags start false, and DsId starts at zero until assigned.
    /// </summary>
    public class FldInfo
    {
        /// <summary>
        /// 字段名稱
        /// </summary>
        public String FldName;
        /// <summary>
        /// 基本型別
        /// </summary>
        public Enum_ExpDataType BaseType;
        /// <summary>
        /// 完整型別
        /// </summary>
        public String DataType;
        /// <summary>
        /// 系統欄位
        /// </summary>
        public Boolean BuiltIn;
        /// <summary>
        /// 是否檢視
        /// </summary>
        public Boolean IsView;
        /// <summary>
        /// 主檔辨識
        /// </summary>
        public Int32 DsId;
        /// <summary>
        /// 是否可以對應
        /// </summary>
        public Boolean IfCanMap;
    }
}
