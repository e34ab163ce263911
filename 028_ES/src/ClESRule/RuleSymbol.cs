using System.Web;

using ESBasic;
using ESBasic.Security;
using ESBasic.Db;
using ESBasic.ObjectManagement;
using ESBasic.CheckNail;
using ESBasic.MathEx;
using ESBasic.Timing;

using System.Web.Services;
using ESBasic.Logger;

namespace ClESRule
{
    /// <summary>
    /// This is a struct, so assignment copies it, and setting a field on a copy leaves the original
    /// unchanged.
    /// </summary>
    internal struct RuleSymbol
    {
        public string Text;

        public ClESRule.ESRuleSymbolType SymbolType;

        public string Value;
    }

}
