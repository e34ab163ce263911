/*
 * Holds one rule symbol as three public fields: its text, its ESRuleSymbolType and a value string.
 */
using System.Web;

using ESBasic;
using ESBasic.ObjectManagement;

using System.Web.Services;

namespace ClESRule
{
    internal struct RuleSymbol
    {
        public string Text;

        public ClESRule.ESRuleSymbolType SymbolType;

        public string Value;
    }

}
