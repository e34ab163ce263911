/// <summary>
/// State of a case record (ES_RepCase.State) as the transfer piece of cProcInstRepo names it: 1 is a case in
/// effect, the state the case queries select (cACMgr, cESDbQueryRepo); 0 is one whose work item was undone.
/// </summary>
public enum CESEnum_caseState
{
    normal = 1
}
