/*
 * Holds one work item's data as public and internal fields, and derives values from those fields.
 * The derived values are a localized state or auto-commit label, counts of comma-separated id
 * lists, and type and completion checks. CompareTo uses OrderTime, completion, TypeOrder and
 * CreDate as successive sort keys. cWorkItems is a BOList of these items.
 */
using System;
namespace CynoRen.CLES.Core {
public class cWorkItem : BOItem, IComparable {
    public string WiId = "";
    public string RcId = "";
    public int TId = 0;
    public int First = 0;
    public int CreBy = 0;
    public string CreByName = "";
    public int CreBy_A = 0;
    public string CreByName_A = "";
    public DateTime CreDate = new DateTime();
    public DateTime DlDate = new DateTime();
    public string Desc = "";
    public int ComBy = 0;
    public string ComByName = "";
    public int ComBy_A = 0;
    public string ComByName_A = "";
    public DateTime ComDate = new DateTime();
    public int CheckOutBy = 0;
    public string CheckOutByName = "";
    public int RtnBy = 0;
    public string RtnByName = "";
    public DateTime RtnTime = new DateTime();
    public int PId = 0;
    public string PiId = "";
    public bool IfDel = false;
    public bool IfReadOnly = false;
    public bool BackData = false;
    public CESEnum_wfrmdManner IfRemind;
    public CESEnum_wftimeUnit ReUnit;
    public int ReNum = 0;
    public string RemindText = "";
    public DateTime RmdTime = new DateTime();
    public bool QuickOpen = false;
    public bool LogoutAfterCommit = false;
    public bool SaveRetData = false;
    public CESEnum_wfTaskReturnType ReturnType;
    /// <summary>
    /// Starts as None, for which AutoCommitDesc yields an empty string.
    /// </summary>
    public Enum_AutoCommitType AutoCommitType = Enum_AutoCommitType.None;
    public string TName = "";
    public string SavePrompt = "";
    public string RtId = "";
    public string RtName = "";
    public string NoticeTitle = "";
    public string NoticeSpec = "";
    public string MailTo = "";
    /// <summary>
    /// Primary key in CompareTo: an earlier OrderTime sorts first, whatever the other keys hold.
    /// </summary>
    internal DateTime OrderTime = new DateTime();
    /// <summary>
    /// Comma-separated sub-item ids, counted by SubWiCount.
    /// </summary>
    internal string subWi = "";
    internal string ComSubWiIds = "";
    internal CESEnum_wftaskCoManner wftaskCoManner = CESEnum_wftaskCoManner.unknown;
    internal bool CoFlag = false;
    internal int CoNum = 0;
    internal string ExtData1 = "";
    internal string ExtData2 = "";
    /// <summary>
    /// Comma-separated ids counted by CoWiCount.
    /// </summary>
    internal string CoWiIds = "";
    // Work-item links and counters that the process and work-item repositories keep on the item.
    internal string prevWi = "";
    internal string nextWi = "";
    internal string toUser = "";
    internal string toId = "";
    internal bool hom = false;
    internal bool hon = false;
    internal bool hop = false;
    internal int hhb = 0;
    internal bool canWatchWfProc = false;
    internal bool needDel = false;
    internal bool isRouteOrOutWi = false;
    internal bool delByProcess = false;
    public int SubWiNum = 0;
    public int SubWiComp = 0;
    internal DateTime prevWiLstComDate = new DateTime();
    public CESEnum_wiState State;
    public CESEnum_wiState1 State1;
    public CESEnum_wiType WiType;
    public bool Commit = false;
    /// <summary>
    /// Returning is allowed for every ReturnType except cantBackTo.
    /// </summary>
    public bool CanReturn {
        get {
            return (ReturnType != CESEnum_wfTaskReturnType.cantBackTo);
        }
    }
    /// <summary>
    /// Builds the label from GetErrMsg codes and appends a name in parentheses for saved, returned
    /// and opened items, for example "code 35506 text(CheckOutByName)". A Wait item whose State1
    /// matches none of the inner cases, or any unmatched State, yields an empty string.
    /// </summary>
    public string StateDesc {
        get {
            string strDesc = "";
            switch (State) {
            case CESEnum_wiState.wiState_Wait:
                switch (State1) {
                case CESEnum_wiState1.wiState_Normal:
                    strDesc = GetErrMsg(35503);
                    break;
                case CESEnum_wiState1.wiState_Save:
                    strDesc = GetErrMsg(35504) + "(" + ComByName + ")";
                    break;
                case CESEnum_wiState1.wiState_Back:
                    strDesc = GetErrMsg(35505) + "(" + RtnByName + ")";
                    break;
                }
                break;
            case CESEnum_wiState.wiState_Open:
                strDesc = GetErrMsg(35506) + "(" + CheckOutByName + ")";
                break;
            case CESEnum_wiState.wiState_Com:
                strDesc = GetErrMsg(35507);
                break;
            case CESEnum_wiState.wiState_No:
                strDesc = GetErrMsg(35508);
                break;
            }
            return strDesc;
        }
    }
    /// <summary>
    /// Each case loads a resource string by key, with the Chinese text as the fallback. Any type
    /// without a case, such as None, gives "".
    /// </summary>
    internal string AutoCommitDesc {
        get {
            string desc = "";
            switch (AutoCommitType) {
            case Enum_AutoCommitType.DeadLine:
                desc = ResourceExternal.LoadResString("R35559", "到期自动提交");
                break;
            case Enum_AutoCommitType.ByURule:
                desc = ResourceExternal.LoadResString("R35560", "回写公式提交");
                break;
            case Enum_AutoCommitType.SenderIsSelf:
                desc = ResourceExternal.LoadResString("R35561", "交办人是本人自动提交");
                break;
            case Enum_AutoCommitType.ByCond:
                desc = ResourceExternal.LoadResString("R35562", "满足条件自动提交");
                break;
            }
            return desc;
        }
    }
    /// <summary>
    /// Counts entries by splitting on commas, so "a,b,c" gives 3 and null or "" gives 0. Empty
    /// segments also count, so "a,," gives 3.
    /// </summary>
    internal int SubWiCount {
        get {
            if (string.IsNullOrEmpty(subWi)) {
                return 0;
            }
            return subWi.Split(',').Length;
        }
    }
    internal int ComSubWiCount {
        get {
            if (string.IsNullOrEmpty(ComSubWiIds)) {
                return 0;
            }
            return ComSubWiIds.Split(',').Length;
        }
    }
    /// <summary>
    /// JointWi is forced to 8 and every other type uses its numeric enum value. This is the third
    /// sort key in CompareTo.
    /// </summary>
    internal int TypeOrder {
        get {
            if (WiType == CESEnum_wiType.JointWi) {
                return 8;
            } else {
                return ((int)WiType);
            }
        }
    }
    /// <summary>
    /// Finished means completed (Com) or in state No. CompareTo uses this to put unfinished items
    /// first.
    /// </summary>
    internal bool IsFinished {
        get {
            return (State == CESEnum_wiState.wiState_Com || State == CESEnum_wiState.wiState_No);
        }
    }
    /// <summary>
    /// MultiFillVWi is not excluded here, so such an item is both a normal type and a coop type.
    /// </summary>
    internal bool IsNormalType {
        get {
            return (
                WiType != CESEnum_wiType.TransWi &&
                WiType != CESEnum_wiType.JointWi &&
                WiType != CESEnum_wiType.InWi &&
                WiType != CESEnum_wiType.ParallelTransWi);
        }
    }
    internal bool IsCoopType {
        get {
            return (
                WiType == CESEnum_wiType.TransWi ||
                WiType == CESEnum_wiType.ParallelTransWi ||
                WiType == CESEnum_wiType.JointWi ||
                WiType == CESEnum_wiType.InWi ||
                WiType == CESEnum_wiType.MultiFillVWi);
        }
    }
    internal bool IsMultiType {
        get {
            return (WiType == CESEnum_wiType.JointWi || WiType == CESEnum_wiType.MultiFillVWi);
        }
    }
    /// <summary>
    /// Uses the same comma-split counting as SubWiCount, applied to nextWi; prevCount does the same
    /// for prevWi.
    /// </summary>
    internal int NextCount {
        get {
            return string.IsNullOrEmpty(nextWi) ? 0 : nextWi.Split(',').Length;
        }
    }
    internal int prevCount {
        get {
            return string.IsNullOrEmpty(prevWi) ? 0 : prevWi.Split(',').Length;
        }
    }
    internal int CoWiCount {
        get {
            if (string.IsNullOrEmpty(CoWiIds)) {
                return 0;
            }
            return CoWiIds.Split(',').Length;
        }
    }
    /// <summary>
    /// An item is read-only when IfReadOnly is set, or when it waits in any State1 other than Save.
    /// For example, a returned item in Wait/Back is read-only, while one in Wait/Save is not.
    /// </summary>
    internal bool IsReadOnlyState {
        get {
            if (IfReadOnly) {
                return true;
            }
            if (State == CESEnum_wiState.wiState_Wait &&
                State1 != CESEnum_wiState1.wiState_Save) {
                return true;
            }
            return false;
        }
    }
    internal override void RefreshByDB_() {
    }
    /// <summary>
    /// The cast succeeds for null, and the first field read then throws. A wrong type throws at the
    /// cast. Both failures are rethrown by the catch below.
    /// </summary>
    public int CompareTo(object obj) {
        try {
            cWorkItem other = (cWorkItem)obj;
            bool[] LT = new bool[4];
            bool[] GT = new bool[4];
            bool[] EQ = new bool[4];
            LT[0] = (this.OrderTime < other.OrderTime);
            GT[0] = (this.OrderTime > other.OrderTime);
            EQ[0] = (this.OrderTime == other.OrderTime);
            // Completion key: an unfinished item sorts before a finished one, and among finished
            // items the earlier ComDate comes first.
            LT[1] = (!this.IsFinished && other.IsFinished) || (this.IsFinished && other.IsFinished && (this.ComDate < other.ComDate));
            GT[1] = (!this.IsFinished && other.IsFinished) || (this.ComDate > other.ComDate);
            // A tie on this key needs both items unfinished, or both finished with the same ComDate.
            EQ[1] = (this.IsFinished == other.IsFinished) && (!this.IsFinished || this.ComDate == other.ComDate);
            LT[2] = (this.TypeOrder < other.TypeOrder);
            GT[2] = (this.TypeOrder > other.TypeOrder);
            EQ[2] = (this.TypeOrder == other.TypeOrder);
            // Earlier creation date sorts first; equal creation dates fall through to EQ[3].
            LT[3] = (this.CreDate < other.CreDate);
            EQ[3] = (this.CreDate == other.CreDate);
            // The result is 0 when all keys tie; the key order is OrderTime, then completion, then
            // TypeOrder, then CreDate.
            if (EQ[0] && EQ[1] && EQ[2] && EQ[3]) {
                return 0;
            }
            // Returns -1 when this item is less on the first key that does not tie, and 1
            // otherwise. Example: with equal OrderTime, an unfinished item against a finished one
            // gives EQ[0] and LT[1], so the result is -1. A later CreDate on all-tied earlier keys
            // gives 1.
            return ((LT[0] || (EQ[0] && LT[1]) || (EQ[0] && EQ[1] && LT[2]) || (EQ[0] && EQ[1] && EQ[2] && LT[3])) ? -1 : 1);
        } catch (Exception e) {
            // Every failure surfaces as a plain Exception carrying only the original message.
            throw new Exception(e.Message);
        }
    }
}
/// <summary>
/// Collection type for work items; all of its behavior comes from BOList.
/// </summary>
public class cWorkItems : BOList<cWorkItem> {
}
}
