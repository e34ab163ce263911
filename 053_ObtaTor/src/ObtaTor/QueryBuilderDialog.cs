/*
 * Declares private types nested in a partial dialog class: a record holding a source kind, name,
 * alias and expression, a start/end integer pair, and two enums of source kinds and clause scopes.
 */
using Microsoft.VisualBasic;
using System.Windows.Forms;

namespace ObtaTor {
    partial class QueryBuilderDialog : BaseDialogForm {

        private struct SourceEntry {
            public SourceKind Kind;
            public string Name;
            public string Alias;
            public string Expression;
        }

        private struct RowRange {
            public int Start;
            public int End;
        }

        private enum SourceKind {
            Tables,
            Table,
            Fields,
            Field,

            Group,
            Order,
            AttchFlds,
            AttchFld,
        }

        /// <summary>
        /// Explicit values 0 to 4 fix each member's integer.
        /// </summary>
        private enum ClauseScope {
            Table = 0,
            Fields = 1,
            All = 2,
            Group = 3,
            Order = 4,
        }

    }
}
