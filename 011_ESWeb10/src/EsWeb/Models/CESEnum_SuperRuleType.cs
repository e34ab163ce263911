namespace EsWeb.Models
{
    /// <summary>The kinds of rules a rule filter takes (CESType_FilterRule.SuperRuleType, an int of flags: 1 the workflow's, 2 the template's own).</summary>
    public static class CESEnum_SuperRuleType
    {
        public const int BizRule = 2;
    }
}
