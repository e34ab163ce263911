/*
 * Extends cESApplication with a creation time and three int settings; an unset CreTime reads as
 * DateTime.MinValue.
 */
using System;

namespace MiviBex.Model
{
    public class ES_ApplicationModel : cESApplication
    {
        public System.DateTime CreTime { get; set; }
        public int NfsEnable { get; set; }
        public int NfsMenuEnable { get; set; }
        public int SaveFileInNfs { get; set; }
        
    }
}
