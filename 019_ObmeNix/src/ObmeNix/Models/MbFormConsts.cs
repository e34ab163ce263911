namespace ObmeNix.Models
{
    /// <summary>The keys of the mobile form's JSON: the main table's entry and the prefix of a field's entry (F + rtfId).</summary>
    public static class MbFormUiCellType
    {
        public const string mvtLoc = "t0";
        public const string mvtNo = "F";
    }

    /// <summary>The operation types of a file handed to EsFuncBook.ProcFileWithExistsFile: a picture, a document.</summary>
    public static class FldOptValues
    {
        public const string IU = "IU";
        public const string IT = "IT";
    }

    /// <summary>The markers around the summary field ids of a table's rowIndexSpec.</summary>
    public static class PublicConsts
    {
        public const string MINUS_PLUS_EQU = "<";
        public const string FAKE_EQU = ">";
    }

    /// <summary>A field's input style in a rule's result (its "s" entry); without one the field is read-only.</summary>
    public enum FldStyle
    {
        Readonly = 0,
    }
}

namespace ObmeNix.Resource
{
    /// <summary>The prefix of a resource key named by a number (the res keys R1, R2 …).</summary>
    public static class CSTProgGlo
    {
        public const string ResKeyNumPre = "R";
    }
}
