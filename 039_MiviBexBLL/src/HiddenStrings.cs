using System;

// The product hides some of its strings (SQL name templates, XML attribute names) behind a
// string table that is not in the repository. These members only let the files that call them
// build: they decode nothing, and a call fails.
namespace TsYBTD0tckDDkr1FXR
{
    internal static class FrIjFp3GZxrgQNl1ds
    {
        internal static string XU3RWLyrqS(int id)
        {
            throw new NotSupportedException("hidden string " + id + ": its table is not in the repository");
        }
    }
}

namespace MiviBex.BLL
{
    public partial class ES_BITableLogicBLL
    {
        static string ZhCN(string hidden)
        {
            throw new NotSupportedException("hidden string: its table is not in the repository");
        }
    }
}

namespace ESBasic.Helpers
{
    /// <summary>The marker before the part name of a date-part field expression.</summary>
    public static class StringHelper
    {
        public const string UniformFieldExpression = "\"";
    }
}
