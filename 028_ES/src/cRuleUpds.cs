using ClESRule;

/// <summary>
/// Collection of update rules.
/// </summary>
public class cRuleUpds : BOList<cRuleUpd>
{
	// A public sub new constructor
	public cRuleUpds()
	{}
}
