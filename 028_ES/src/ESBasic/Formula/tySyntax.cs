namespace ESBasic.Formula
{
    /// <summary>
    /// One operator-syntax entry of the expression hints: the syntax text ('|' separates
    /// alternatives), its symbol class and the category caption it is grouped under.
    /// </summary>
    public struct tySyntax
    {
        public string Syntax;
        public ClESRule.ESRuleSymbolType FuncTypeLine;
        public string FuncCat;
    }
}
