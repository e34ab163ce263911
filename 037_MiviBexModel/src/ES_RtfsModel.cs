/*
 * Describes one field tied to RtId, SheetId, RttId, FldId and StdId, with a data range, display,
 * printing, ordering and grouping flags, link and tree options, and a group of fingerprint
 * settings. Every member is an independent auto-property with no checks, so related groups must be
 * kept consistent by the code that fills them.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
namespace MiviBex.Model
{
    public class ES_RtfsModel
    {
        public int RtfId { get; set; }
        /// <summary>
        /// RtId is a string while RtfId, RttId and FldId are ints; RtId also appears as a string on
        /// ES_RttsModel, ES_TmpModel and ES_RulesModel, and RttId as an int on ES_RttsModel.
        /// </summary>
        public string RtId { get; set; }
        public int SheetId { get; set; }
        public int StdId { get; set; }
        public int OccurNo { get; set; }
        public int FldId { get; set; }
        public int RttId { get; set; }
        public int RtfNo { get; set; }
        /// <summary>
        /// DataRng is a string kept next to the four int members that follow; nothing here derives
        /// one from the other.
        /// </summary>
        public string DataRng { get; set; }
        public int Rf { get; set; }
        public int Rt { get; set; }
        public int Cf { get; set; }
        public int Ct { get; set; }
        public int IsIndex { get; set; }
        public string FullName { get; set; }
        /// <summary>
        /// Flags such as NotNull, IfHidden and Locked are ints, not bools, so any int value is
        /// accepted; a new instance has them all at 0.
        /// </summary>
        public int NotNull { get; set; }
        public int IfHidden { get; set; }
        public int NoClear { get; set; }
        public int Locked { get; set; }
        public string FldAlias { get; set; }
        public string FldPrompt { get; set; }
        public int HeadMark { get; set; }
        public int OrdNo { get; set; }
        public int OrdType { get; set; }
        public int GrpNo { get; set; }
        public int GrpOrdType { get; set; }
        public int LinkType { get; set; }
        public int LinkRtFld { get; set; }
        public string TreeFilter { get; set; }
        public string TreeFilterSpec { get; set; }
        public string ListGrpSpec { get; set; }
        public int TreeSeparateFill { get; set; }
        /// <summary>
        /// StdLstIsMultiSel sits where ES_RtfStdModel has ListMultiSel; the names differ, though
        /// both are ints.
        /// </summary>
        public int StdLstIsMultiSel { get; set; }
        public string ListFill { get; set; }
        public int Overprint { get; set; }
        public int NotPrint { get; set; }
        public int IsFindFld { get; set; }
        public int LogUpd { get; set; }
        public int IsMerge { get; set; }
        public int MergeDependFld { get; set; }
        public int InExprWfLink { get; set; }
        public int InExprTmpLock { get; set; }
        public int InExprTmpNotice { get; set; }
        public int StdValRefresh { get; set; }
        public int FldSpecial { get; set; }
        public int StdType { get; set; }
        /// <summary>
        /// The members from InputFingerPrint through FpTmpFldId form one group; its two Rtn strings
        /// stay null until set while its ints read 0.
        /// </summary>
        public int InputFingerPrint { get; set; }
        public int RtnTypeOnFpMatched { get; set; }
        public string RtnOnFpMatched { get; set; }
        public string RtnOnFpMatchFail { get; set; }
        public int ScopeOfFpMatch { get; set; }
        public int RtfIdForFpMatch { get; set; }
        public int FldMeanForFpMatch { get; set; }
        public string LinkOpSpec { get; set; }
        public int FpTmpSource { get; set; }
        public int FpTmpDtId { get; set; }
        public int FpTmpFldId { get; set; }
        public int ShowFldId { get; set; }
        public string DataFormat { get; set; }
        
    }
}
