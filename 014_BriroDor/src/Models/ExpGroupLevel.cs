namespace BriroDor.Models
{
    /// <summary>
    /// How an entry of the expression catalogue is laid out: a group element, a group element
    /// whose children carry a type, or a type root described by attributes only. Its integer value
    /// is written as the entry's var_type attribute.
    /// </summary>
    public enum ExpGroupLevel
    {
        e_XmlVarType_Element = 0,
        e_XmlVarType_Element_WithType = 1,
        e_XmlVarType_AttrOnly = 2,
    }

    /// <summary>One operator line of the catalogue: its tokens, separated by "|", and the group they are listed under.</summary>
    public struct tyOperatorDef
    {
        public string Content;
        public string OpType;
    }
}
