/*
 * One template field: its ids, name, type code, the Std item it draws from, a hidden flag, data
 * format text, base type, ListFill JSON and the DFApplyToStdList flag.
 */
using System;

namespace EsWeb.Models
{
    public class WordTmpFldModel
    {
        public int Id { get; set; }
        public int RtfId { get; set; }
        public string Name { get; set; }
        public int Type { get; set; }
        public string StdName { get; set; }
        public int StdId { get; set; }
        public CESEnum_StdType StdType { get; set; }
        public bool Hidden { get; set; }
        public string DataFormat { get; set; }
        public CESEnum_BaseType BaseType { get; set; }

        /// <summary>
        /// 读取列表的字段选择JSON
        /// </summary>
        public string ListFill { get; set; }

        public bool DFApplyToStdList { get; set; }
    }
}
