/// <summary>
/// Options of a query rule, kept as a comma-separated list in the rule's Op: the fill options of
/// Enum_esRuleOp (0 to 8) and its disabled flag, then the options of CAD-generated query rules.
/// </summary>
public enum Enum_RuleQryOp
{
    eOpDisabled = Enum_esRuleOp.eDisabled,
    eOpCascadeViewData = 10,
    eOpNoActionByCadReader = 11
}
