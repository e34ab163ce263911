/*
 * Describes one database column as a value type: name, value, data type, operator and flags.
 */
using CLDBCommon;

namespace IxbeNix.BusObj
{
    /// <summary>
    /// 数据库列描述
    /// </summary>
    public struct ESType_DbCol
    {
        public string Name;
        public object Value;
        public ESDataTypes type;
        public bool PlainText;
        public string Op;
        public bool NullValue;
    }
}
