/*
 * Plain data holder of four auto-properties; unset strings stay null and integers stay zero.
 */
using System;

namespace BriroDor.ValueObject
{
    public class EsWxMbFunc
    {
        public int FuncId { get; set; }
        public String FuncName { get; set; }
        public int LinkType { get; set; }
        public String LinkId { get; set; }
    }
}
