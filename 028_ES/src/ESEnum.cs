// States stored in the ES_RepCase, ES_IdUsed and ES_Tmp columns that ESSessionRepo resets when
// sessions end (the numbers are those the core's SQL writes: cESM, ESStdAutoIdRepo, cTmpRepo).
namespace ESEnum
{
    /// <summary>ES_RepCase.OpenState.</summary>
    public enum CESEnum_DocumentOpenState
    {
        NotOpen = 0,
        ShareEditing = 2
    }

    /// <summary>ES_IdUsed.State: issued to a session, used by a saved case, taken again by a reopened case.</summary>
    public enum CESEnum_IdUsedStates
    {
        Aactive = 1,
        RepCaseUsed = 3
    }

    /// <summary>How a delete task deletes (the task list compares it by number).</summary>
    public enum CESEnum_DeleteType
    {
    }

    /// <summary>ES_Tmp.IfCheckout.</summary>
    public enum CESEnum_YesOrNot
    {
        No = 0,
        Yes = 1
    }
}
