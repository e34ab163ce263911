/*
 * Describes one column as a business object uses it: its table, names, alias or expression, data
 * type, length and decimals, key and identity flags, and how a blob maps to a file. Alongside that
 * metadata it holds lists for current, filter and old values, a list of value states, and a
 * BOFilter instance that lives as long as the field.
 */
using System.Collections.Generic;
using CLDBCommon;
public class BOFld
{
    public bool BlobIsFile { get; set; }
    public string DftBlobFileName { get; set; }
    public string BlobFileExt { get; set; }
    public string TableName { get; set; }
    public string FldName { get; set; }
    public string FldNameDisp { get; set; }
    public string FldAlias { get; set; }
    public string FldExpr { get; set; }


        public string Collate;


        public CLDBCommon.ESDataTypes DataType { get; set; }
        public int Len { get; set; }


        public bool ReadOnly { get; set; }
        public CESEnum_SysId SysIdName { get; set; }
        public bool IsPk { get; set; }
        public short AkId { get; set; }
        public bool NoRead;//有些string field不需要放在result set內(省掉network的傳輸time),其value會產生空字串
        public bool IsIdentity;
        public bool UseDefaultWhenNull;
        public bool Asterisk;
        public bool Encrypted;
        public bool IsHierarchyid;


            /// <summary>
            /// Each list is created with the field, so reading it never meets null even before any
            /// value is added.
            /// </summary>
            List<object> m_vals = new List<object>();
            List<object> m_filterVals = new List<object>();
            List<object> m_oldVals = new List<object>();
        int m_iDec;
        string m_sInnerType;
        public bool IsAbstractFld { get; set; }



            List<Enum_FldValueState> m_valueStates = new List<Enum_FldValueState>();

        public int Dec
        {
            set
            {
                m_iDec = value;
            }
            get
            {
                return m_iDec; 
            }
        }



        public int ColIndexInRs
        {
        get;
        set;
        }
    /// <summary>
    /// 本欄位 (於 通用呼叫方式時) 的過濾方式
    /// </summary>
    public BOFilter Filter
    {
        // Returns the same BOFilter every time and has no setter, so a filter is changed through
        // op, val1, val2 or vals on this instance.
        get
        {
            return m_oFilter;
        }
    }


        BOFilter m_oFilter = new BOFilter();

        /// <summary>
        /// Static, so one map is shared by every BOFld rather than built per field.
        /// </summary>
        static Dictionary<ESDataTypes, string> m_hDbDataTypeToJavaType = new Dictionary<ESDataTypes, string>();


        public string InnerType
        {
            get { return m_sInnerType; }
            set { m_sInnerType = value; }
        }
}
