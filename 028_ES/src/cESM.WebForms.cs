using System;
using System.Collections.Generic;
using System.Xml;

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
    public bool BackWorkItem(string wiId, ref string delIds, string rcId, string rtId, string kk, ref string backWi)
    {
        cSaveResult result = new cSaveResult();
        return BackWorkItem(wiId, ref delIds, rcId, rtId, kk, ref backWi, ref result);
    }

    /// <summary>The save without the cases to save again (reSaveRcIds), which the caller does not read.</summary>
    public bool CaseSave(string kk, string rtId, string rcId, ref string fldsHasAutoId, ref string prompt, ref string openIds, ref string wiIds,
        bool isNewCase, string wiId = "", int wftId = 0, string wftName = "", bool temporary = false, int userId = 0, string nextWfts = "",
        bool wiReadOnly = false, string formFile = "", string location = "", bool isCaxForm = false)
    {
        string reSaveRcIds = "";
        return CaseSave(kk, rtId, rcId, ref fldsHasAutoId, ref prompt, ref openIds, ref wiIds, ref reSaveRcIds, isNewCase, wiId, wftId, wftName,
            temporary, userId, nextWfts, wiReadOnly, formFile, location, isCaxForm);
    }

    /// <summary>The template's tables for the user, without the rights and options, which the caller does not read.</summary>
    public bool GetBenchTmpTable(ref ESRtTables tabs, string rtId, int userId, int tId)
    {
        cUserTmpAcl acl = new cUserTmpAcl();
        return GetBenchTmpTable(ref tabs, ref acl, rtId, userId, new ESCore3.CESType_UserOption(), tId);
    }

    /// <summary>The list's form: marks the case open and tells whether it opened read-only; the last flag has no counterpart here.</summary>
    public bool MarkOpen(string rcId, string wiId, ref bool ifReadOnly, bool readOnly, bool fromList)
    {
        return MarkOpen(rcId, wiId, readOnly, ref ifReadOnly);
    }

    /// <summary>
    /// The to-do list's batch submit: each checked-out work item (wiIds, with its case at the same
    /// place in rcIds) takes the values in datas (Data elements with Id and v), as the return batch
    /// does, and is submitted as the automatic commit submits one item; all in one transaction.
    /// </summary>
    public bool DealWis(string rtId, string wiIds, string datas, string rcIds)
    {
        ResetCaseState();
        ClearRuleCaches();
        EnsureRuleAgent();
        ClearErr();
        bool inTrans = false;
        try
        {
            BeginTrans(ref inTrans);
            string[] arrId = wiIds.Split(',');
            string[] arrRcId = rcIds.Split(',');
            cTmpRepo tRepo = new cTmpRepo();
            tRepo.Connect(m_oConnState, "", "");
            tRepo.PrepareLocalTemplate(localDB, rtId);
            cWorkItemRepo iRepo = new cWorkItemRepo();
            iRepo.Connect(m_oDba);
            // The step of the first work item is used for the whole batch.
            cWorkItem oWi = iRepo.getWorkItem(arrId[0]);
            if (oWi == null)
            {
                ThrowError(iRepo.ErrInfo);
            }
            int uId = curOperator.UserId;
            InitLockAndHiddenInf(rtId, uId, oWi.TId, false);
            localDB.ClearCaseTables();
            curRtTables = GetRtTables(rtId);
            // The fields the client gave a value for are not searched again.
            List<AutoValueFld> flds = GetFldStds(rtId, lockAndHiddenInf.FldsHasAuth, true);
            if (!string.IsNullOrEmpty(datas))
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(datas);
                foreach (XmlElement row in xmlDoc.DocumentElement.ChildNodes)
                {
                    int ccls = Pubfunc.getNodeAttr(row, "Id", 0);
                    flds.RemoveAll(f => f.RtfId == ccls);
                }
            }
            cRuleQrys rules = GetRuleQuerys(rtId, oWi.TId);
            cSaveResult result = new cSaveResult();
            for (int i = 0; i < arrId.Length; i++)
            {
                LoadCaseAndPreset(arrId[i], rtId, arrRcId[i], arrId[i], uId, datas, flds, false);
                RunQryRule(rules, rtId, arrRcId[i], oWi.TName, uId, arrId[i], sharedRuleAgent);
                if (!SaveCase(arrId[i], rtId, arrRcId[i], ref result, false, arrId[i], oWi.TId, oWi.TName, false, uId))
                {
                    RollbackTrans(ref inTrans);
                    return false;
                }
            }
            return CommitTrans(ref inTrans);
        }
        catch (Exception e)
        {
            SetErr("Error in cESM.DealWis: " + e.Message, CESEnum_ErrType.Customed, "");
            RollbackTrans(ref inTrans);
            return false;
        }
        finally
        {
            EndTrans(inTrans);
            try
            {
                // The T{id} tables are dropped on every outcome; curRtTables may still be null.
                foreach (ESRtTable rt in curRtTables)
                {
                    localDba.DeleteTable("T" + rt.Id.ToString());
                }
            }
            catch
            { }
        }
    }
}
