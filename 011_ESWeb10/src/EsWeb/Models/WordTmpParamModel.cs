/*
 * One template parameter: id, name, type code, the Std item it refers to, the Multi flag, a
 * description and ListFill JSON text.
 */
using System;

namespace EsWeb.Models
{
    public class WordTmpParamModel
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public int Type { get; set; }
        public string StdName { get; set; }
        public int StdId { get; set; }
        /// <summary>
        /// 是否支待多个
        /// </summary>
        public bool Multi { get; set; }
        public string Desc { get; set; }

        /// <summary>
        /// 读取列表的字段选择JSON
        /// </summary>
        public string ListFill { get; set; }
    }
}
