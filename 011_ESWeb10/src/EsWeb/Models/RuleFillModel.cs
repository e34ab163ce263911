/*
 * One fill rule entry for a field: its id and name, a type code, expression text, an operator
 * code, an order and a lock flag.
 */
using System;

namespace EsWeb.Models
{
    public class RuleFillModel
    {
        public int FldId { get; set; }
        public string FldName { get; set; }
        public int Type { get; set; }
        public string Exp { get; set; }
        public int Op { get; set; }
        public int Ord { get; set; }
        public bool Lock { get; set; }
    }
}
