using ProcRules;

/// <summary>
/// サーバに登録されている webapi_connect 一覧
/// </summary>
public class cRuleWebApiReaders : BOList<cRuleWebApiReader> {
    /// <summary>
    /// Adds no setup of its own; all behaviour comes from BOList.
    /// </summary>
    public cRuleWebApiReaders()
        : base() {

    }
}
