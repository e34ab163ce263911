using System;

/// <summary>
/// The forms in which the VB web site (ESWeb10) calls the case manager: the same operations
/// without the save result, which they drop.
/// </summary>
public partial class cESM : BaseDBOperator
{
    public bool CheckOut(string rcIds, string wiIds)
    {
        DateTime openTime = DateTime.Now;
        return CheckOut(ref openTime, false, ref rcIds, ref wiIds);
    }

    public bool CaseDelete(string rcIds, string rtId, bool inTrans, string ruleName)
    {
        cSaveResult result = new cSaveResult();
        return CaseDelete(rcIds, rtId, ref result, inTrans, ruleName);
    }

    public bool Undo(string wiId, ref string delWiIds, ref string delRcIds, bool undoAllNextSteps)
    {
        cSaveResult result = new cSaveResult();
        return Undo(wiId, ref delWiIds, ref delRcIds, ref result, undoAllNextSteps);
    }

    public bool RepearWorkItem(string wiId, ref string delWiIds, bool ifCheckUndo)
    {
        cSaveResult result = new cSaveResult();
        return RepearWorkItem(wiId, ref delWiIds, ref result, ifCheckUndo);
    }

    public bool DeleteProc(string rcId, ref string delWiIds, bool inTrans, string ruleName)
    {
        cSaveResult result = new cSaveResult();
        return DeleteProc(rcId, ref delWiIds, ref result, inTrans, ruleName);
    }

    public bool BatchBackWorkItem(string rtId, string wiIds, string datas, string rcIds, ref string delIds)
    {
        cSaveResult result = new cSaveResult();
        return BatchBackWorkItem(rtId, wiIds, datas, rcIds, ref delIds, ref result);
    }
}
