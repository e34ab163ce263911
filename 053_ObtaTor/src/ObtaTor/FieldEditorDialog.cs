/*
 * Declares private nested types for the field editor dialog: numbered field property keys, parts
 * of a select, a record tying a field binding to its label, value and hint, and a start/end
 * integer pair.
 */
using System;
using System.Windows.Forms;

namespace ObtaTor;

partial class FieldEditorDialog : BaseDialogForm {
    /// <summary>
    /// PrimaryKey is fixed at 1, so each later member counts up from there and no member takes 0,
    /// the enum's default value.
    /// </summary>
    private enum FieldProperty {
        PrimaryKey = 1, FldName, Range, DataType, InnerType, NotNull, NotNullCond, NoEdit, Hidden, IsFindFld, StdName, NoClear, IsMerge, MergeDependFld, MergeDependFldName, Special, IsVirtual, DateAutoPopup, DataEncrypt, DataDecrypt, Link, FieldId, BaseType, OldName, StandardId, AliasName, Prompt, FillPrompt, InputFinger, DataFormat, AttchType, Attch
    }
    private enum SelectPart {
        Table, Fields, All, Group, Order
    }
    private struct FieldInfo {
        public FieldBinding Binding; public string Label; public string Value; public string Hint;
    }
    private struct IndexRange {
        public int Start; public int End;
    }
}
