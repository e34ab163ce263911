/*
 * Builds the report-template schema by feeding the inherited cBORepo registration methods from the
 * Init_ override of cTmpRepo. After base.Init_() it registers the main table ES_Tmp with its
 * columns and two alternate keys. It then walks through a series of related tables and ES_v_
 * views, each in its own braced block that calls AddSubTable, then AddFldInSub once per column,
 * then AddFk to tie the table back to ES_Tmp, in most cases on RtId. Three AddFk links to tables
 * not declared here, and a closing _Init_MbTables call, end the sequence. No state is kept in this
 * class; everything passes straight to the base class in the order the calls are written.
 */
using System.Data.OleDb;
using System.Security.AccessControl;
using CLDBCommon;
using ClESNfs;
using System.Security.Cryptography;
using ICSharpCode.SharpZipLib.Zip;
using ClESRule;
using System.Web.UI;
using Newtonsoft.Json.Linq;
using System.Web.Script.Serialization;
using System.Security.Cryptography.X509Certificates;
using System.Collections.Concurrent;
using System.DirectoryServices.Protocols;
using System.Threading;
using System.Windows;
using System.Web.UI.WebControls;
using System.Xml.Schema;
using ICSharpCode.SharpZipLib.Core;
using Newtonsoft.Json;
using NPOI.HSSF.UserModel;
using NPOI.XSSF.UserModel;
using NPOI.HSSF.Util;
using NPOI.SS.UserModel;
using System.Web.ClientServices;
using NPOI.SS.Util;
using NPOI.HSSF.Model;
using NPOI.XSSF.Streaming;
using Spire.Pdf;
using System.Web.Caching;
using NPOI.SS.Formula.Functions;
using ICSharpCode.SharpZipLib.GZip;
using System.DirectoryServices;
using System.Web;


	public partial class cTmpRepo : cBORepo {
        /// <summary>
        /// Overrides the base registration hook. It takes no input and returns nothing; its whole
        /// effect is the ordered series of Add* calls on inherited members. Adding, removing or
        /// retyping a column here changes what the base class is told about that table, so edit the
        /// matching block rather than adding calls outside it.
        /// </summary>
        protected override void Init_() {

            // Runs the base registrations first, so whatever cBORepo sets up is in place before
            // this class adds its own tables. Moving this call below the additions would change
            // the order in which the base sees the registrations.
            base.Init_();
            {
                // Each table gets its own braced block so that the local sTN can be declared again
                // in the next block. Without the braces, the repeated string sTN declarations
                // would not compile.
                string sTN = "ES_Tmp";
                // This is the only AddSubTable call here that passes Enum_SaveAction.add_upd;
                // every other call passes none. It shares the true fifth argument with ES_TmpProp
                // and ES_TMP_CAXPROP, and the One2One relation type with ES_TmpProp alone.
                AddSubTable(sTN, "", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One, ""); //主表
                //系统自動创建一个字段作为UID  
                AddFldInSub(sTN, "RtId", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
                // ObjId is an int column of length 0. Every int, date and blob column in this
                // method is given length 0, and so are several strings. ES_Tmp is linked on ObjId
                // by the five-argument AddFk at the end of this block.
                AddFldInSub(sTN, "ObjId", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                // RtNo and RtName are the only ES_Tmp columns with display-name keys of their own,
                // ES_Tmp_RtNo and ES_Tmp_RtName. All the other ES_Tmp columns look up
                // ES_HomeInfo_Id. These two are also the columns passed to AddAk below.
                AddFldInSub(sTN, "RtNo", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_Tmp_RtNo), "", 50);
                AddFldInSub(sTN, "RtName", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_Tmp_RtName), "", 100);
                AddFldInSub(sTN, "State", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "ClassId", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "QryOnly", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "IfCheckout", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "CheckoutBy", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "CheckoutByName", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
                AddFldInSub(sTN, "CheckoutBySesId", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
                AddFldInSub(sTN, "ProtectType", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "RtPwd", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
                // The lock, lock-delete and hide settings each follow one layout. An int flag
                // (IfLockByExp, IfLockDeleteByExp, IfHidByExp) comes with a 2000-length Text and
                // Spec pair, an int DependDate, a 1000-length Dts and a 4000-length JoinCond. For
                // the lock group, the Dts and JoinCond columns are declared further down, after
                // OrdNum.
                AddFldInSub(sTN, "IfLockByExp", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "LockExpText", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
                AddFldInSub(sTN, "LockExpSpec", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
                AddFldInSub(sTN, "LockDependDate", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "IfMakeWeb", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "Ver", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "IndexType", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "IndexDesc", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000);
                AddFldInSub(sTN, "IndexSpec", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000);
                AddFldInSub(sTN, "HasNoticeExp", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "FileFormat", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "IsCaxForm", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "IfLockDeleteByExp", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "LockDeleteExpText", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
                AddFldInSub(sTN, "LockDeleteExpSpec", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
                AddFldInSub(sTN, "LockDeleteDependDate", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "OrdNum", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "LockDts", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000);
                AddFldInSub(sTN, "LockJoinCond", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000);
                AddFldInSub(sTN, "LockDeleteDts", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000);
                AddFldInSub(sTN, "LockDeleteJoinCond", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000);
                // An UpdTime column of type ESDataTypes.dt appears in eight of the tables declared
                // here. In ES_Tmp, ES_TmpProp and ES_TmpWaterMarking further columns follow it; in
                // the others it is the last column.
                AddFldInSub(sTN, "UpdTime", ESDataTypes.dt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "IfHidByExp", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "HidExpText", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
                AddFldInSub(sTN, "HidExpSpec", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
                AddFldInSub(sTN, "HidDependDate", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "HidDts", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000);
                AddFldInSub(sTN, "HidJoinCond", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000);
                // This is the five-argument AddFk form: one table name, then two column names,
                // both ObjId here. It is not the parent/child pair used by the six-argument calls
                // later on. The first delete action is cascade. The second delete action is none
                // in every AddFk call in this method.
                AddFk("ES_Tmp", "ObjId", "ObjId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
                AddAk("ES_Tmp", "RtNo");  //报表编号AK
                // RtNo and RtName go to AddAk in two separate calls, one column each, not as one
                // combined list.
                AddAk("ES_Tmp", "RtName");
            }
            {
                // ES_TmpProp is the second One2One table. Like ES_Tmp it passes true as the fifth
                // AddSubTable argument, but its save action is none.
                string sTN = "ES_TmpProp";
                AddSubTable(sTN, "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One, ""); //二级表
                //系统自動创建一个字段作为UID  
                AddFldInSub(sTN, "RtId", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
                // Almost every ES_TmpProp column is an int option of length 0. The exceptions are
                // the RtId string, the UpdTime date, and two strings also of length 0:
                // AutoSaveFillRtfIds and WorkSectionPromptStyle.
                AddFldInSub(sTN, "SelLockedCell", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "LockFormula", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "NoPaste", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "PasteVOnly", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "CheckValid", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "CheckDataType", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "SaveFile", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "PopWinOnSave", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "PromptNext", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "PromptNextSilent", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "PromptPrint", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "WebFillable", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "CanDownload", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "NoSaveNoPrint", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "QrySaveLocal", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "QryClosePromptSave", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "TmpKind", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "StatCycle", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "CycleType", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "SetFormat", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "LocalUnprotect", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "CloseAfterSave", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "NoPromptAfterSave", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "MakeThumbnail", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "IgnoreFile", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "PopMsgBoxOnClose", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "DisableExlEventWhenGetFinger", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "DisableExlEventWhenStdListFill", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "ProtectOnOpen", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "ExportFileType", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "CalculationFormula", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "CalculationFormulaUpd", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "TimingSave", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "TimingSaveInterval", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "TimingSaveIntervalUnit", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "InheritNFS", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "SaveFileInNFS", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "UseWfPrintRead", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "UpdTime", ESDataTypes.dt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "PrintTimes", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "ProtectOnExport", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "ProtectOnExportChg", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "AllowSysCol", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "MergeLink", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "RuleCycle", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "ForbiddenCopyNew", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                // From here on, most columns pass an empty string as the display name instead of
                // the ES_HomeInfo_Id lookup. ThumbShowInGrid and MouseEnterShowPic are the only
                // later columns in this block that still call GetDisplayName.
                AddFldInSub(sTN, "AutoSaveFillRtfIds", ESDataTypes.str, "", "", 0);
                AddFldInSub(sTN, "AutoFillRtfId", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "WaterMarkingUseType", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "ExportSysCol", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "EnableShareDoc" , ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "LockSyncData" , ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "ThumbShowInGrid" , ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "MouseEnterShowPic" , ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "RelDocSelfDel", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "RelDocAdminDel", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "PasteKeepFormula", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "ShowRelDocMark",ESDataTypes.int_, "", "", 0);

                AddFldInSub(sTN, "ForbiddenSearch" , ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "UsePicObj" , ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "RestoreAutoFilter" , ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "NoSaveNoExport",ESDataTypes.int_, "", "", 0);

                AddFldInSub(sTN, "WebFormCenter", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "CustomOrd", ESDataTypes.int_, "", "", 0);

                AddFldInSub(sTN, "WorkSectionPromptUseType", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "WorkSectionPromptStyle", ESDataTypes.str, "", "", 0);

                // This is the six-argument AddFk form: parent table, child table, parent column,
                // child column, then the two delete actions. Cascade comes first here, as it does
                // for most RtId child tables. The ES_RepCase, ES_WorkFlow, ES_Rtts and ES_v_
                // blocks pass none in that position.
                AddFk("ES_Tmp", "ES_TmpProp", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            }   
            { 
                string sTN = "ES_TmpSheet";
                // This is the first One2Many table. From here on, every AddSubTable call passes
                // false as the fifth argument except ES_TMP_CAXPROP.
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                //系统自動创建一个字段作为UID  
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 20, true);
                // SheetId also takes the trailing true, so ES_TmpSheet has two flagged columns,
                // RtId and SheetId. ES_Tmp and ES_TmpProp each flag only RtId.
                AddFldInSub(sTN, "SheetId", ESDataTypes.int_, "", "", 0, true);
                AddFldInSub(sTN, "SheetNo", ESDataTypes.str, "", "", 20);
                AddFldInSub(sTN, "SheetName", ESDataTypes.str, "", "", 256);
                AddFldInSub(sTN, "R1", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "C1", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "Rn", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "Cn", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "IfProtect", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "UpdTime", ESDataTypes.dt, "", "", 0);
                // This is the same cascade link on RtId as ES_TmpProp. The sheet rows hang off the
                // template by RtId alone, even though SheetId is flagged as well.
                AddFk("ES_Tmp", "ES_TmpSheet", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            }
            { 
                string sTN = "ES_SheetProp";
                // ES_SheetProp is registered as a separate One2Many table under ES_Tmp, not under
                // ES_TmpSheet. Its AddFk names ES_Tmp as the parent, even though it also carries a
                // SheetId column.
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                //系统自動创建一个字段作为UID  
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 20, true);
                // ES_SheetProp flags four columns with the trailing true: RtId, PropType, PropName
                // and SheetId. That is the most of any table in this method; ES_TmpWaterMarking is
                // next with three.
                AddFldInSub(sTN, "PropType", ESDataTypes.int_, "", "", 0, true);
                AddFldInSub(sTN, "PropName", ESDataTypes.str, "", "", 20, true);
                AddFldInSub(sTN, "SheetId", ESDataTypes.int_, "", "", 0, true);
                // PropValue1, PropValue2 and DisplayValue are each limited to 128 characters,
                // while PropName, one of the flagged columns, is limited to 20.
                AddFldInSub(sTN, "PropValue1", ESDataTypes.str, "", "", 128);
                AddFldInSub(sTN, "PropValue2", ESDataTypes.str, "", "", 128);
                AddFldInSub(sTN, "DisplayValue", ESDataTypes.str, "", "", 128);
                AddFldInSub(sTN, "UpdTime", ESDataTypes.dt, "", "", 0);
                AddFk("ES_Tmp", "ES_SheetProp", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            }
            { 
                string sTN = "ES_TmpAdd";
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                //系统自動创建一个字段作为UID  
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 20, true);
                AddFldInSub(sTN, "TmpFile", ESDataTypes.blob, "", "", 0);
                // TmpFile and Css are both blob columns, but only Css uses the eleven-argument
                // AddFldInSub overload. Its extra values are false, CESEnum_SysId.none, false, an
                // empty string and false. The WaterMarkingImage blob further down is the only
                // other call that uses this form.
                AddFldInSub(sTN, "Css", ESDataTypes.blob, "", "", 0, false, CESEnum_SysId.none, false, "", false);
                AddFldInSub(sTN, "UpdTime", ESDataTypes.dt, "", "", 0);
                AddFk("ES_Tmp", "ES_TmpAdd", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            }
            { 
                string sTN = "ES_TmpPic";
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                //系统自動创建一个字段作为UID  
                AddFldInSub(sTN, "PicNo", ESDataTypes.str, "", "", 50, true);
                // In ES_TmpPic the trailing true is on PicNo, not RtId. RtId here is a plain
                // 20-character column, but it is still the child column that the AddFk at the end
                // of the block links on.
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 20);
                AddFldInSub(sTN, "Img", ESDataTypes.blob, "", "", 0);
                AddFldInSub(sTN, "FileType", ESDataTypes.str, "", "", 20);
                AddFldInSub(sTN, "UseType", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "H", ESDataTypes.real_, "", "", 0);
                AddFldInSub(sTN, "W", ESDataTypes.real_, "", "", 0);
                AddFldInSub(sTN, "L", ESDataTypes.real_, "", "", 0);
                AddFldInSub(sTN, "T", ESDataTypes.real_, "", "", 0);
                AddFldInSub(sTN, "Sh", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "R", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "C", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "IsNew", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "IsMove", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "UpdTime", ESDataTypes.dt, "", "", 0);
                // Cascade is passed first again, matching ES_TmpProp, ES_TmpSheet, ES_SheetProp
                // and ES_TmpAdd above.
                AddFk("ES_Tmp", "ES_TmpPic", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            }
            //临时报表CAX属性
            {
                string sTN = "ES_TMP_CAXPROP";
                // Column names in this table are upper case with underscores, so its identifier is
                // RT_ID rather than RtId. Like ES_Tmp and ES_TmpProp it passes true as the fifth
                // AddSubTable argument, but it is One2Many.
                AddSubTable(sTN, "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                //系统自動创建一个字段作为UID  
                AddFldInSub(sTN, "RT_ID", ESDataTypes.str, "", "", 20, true);
                AddFldInSub(sTN, "BIND_CAXDOCTYPE", ESDataTypes.str, "", "", 20);
                AddFldInSub(sTN, "OP", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "DOC_MATCH", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "UpdTime", ESDataTypes.dt, "", "", 0);

                // The parent column RtId is paired with the child column RT_ID. Apart from the
                // ES_URecent link, which pairs RtId with Pk1, this is the only six-argument AddFk
                // whose two column names differ. Renaming either column means updating this call
                // as well.
                AddFk("ES_Tmp", "ES_TMP_CAXPROP", "RtId", "RT_ID", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            }
            {
                string sTN = "ES_RepCase";
                // ES_RepCase is declared without the UID comment used in the blocks above. Its
                // flagged column, RcId, carries a trailing UID comment instead.
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); 
                AddFldInSub(sTN, "RcId", ESDataTypes.str, "", "", 20 , true); //UID
                // RtId here is a plain 20-character column that carries the link back to ES_Tmp,
                // while RcId is the flagged identifier.
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 20 ); 
                // LockState and LockInServer, LockDeleteState and LockDeleteInServer, and HidState
                // and HidInServer are three int pairs. By name they line up with the lock,
                // lock-delete and hide column groups on ES_Tmp.
                AddFldInSub(sTN, "LockState", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub(sTN, "LockInServer", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub(sTN, "WiId", ESDataTypes.str, "", "", 20 ); 
                AddFldInSub(sTN, "CommitByDataWriter", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub(sTN, "LockDeleteState", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub(sTN, "LockDeleteInServer", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub(sTN, "HidState", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub(sTN, "HidInServer", ESDataTypes.int_, "", "", 0 ); 
                // Here the first delete action is none, which is the only difference from the
                // cascade links above. ES_WorkFlow, ES_Rtts and every ES_v_ block use the same
                // none setting.
                AddFk("ES_Tmp", "ES_RepCase", "RtId", "RtId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);
            }
            {
                string sTN = "ES_WorkFlow";
                // ES_WorkFlow is declared with a single column, RtId, which is the only column the
                // AddFk below names.
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); 
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 20); 
                AddFk("ES_Tmp", "ES_WorkFlow", "RtId", "RtId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);
            }
            {
                string sTN = "ES_v_TmpAclUser";
                // The ES_v_ tables declare RtId with length 0 instead of 20. None of their
                // AddFldInSub calls passes the trailing flag, and each is linked with none as its
                // first delete action.
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 0);
                AddFldInSub(sTN, "RoleId", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "UserId", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "C", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "U", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "D", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "R", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "Prt", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "SaveLocal", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "Export", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "W", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "Oper", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "Dgn", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "InitData", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "DeleteDetails", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "InitPic", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "CanWatchWfProc", ESDataTypes.int_, "", "", 0);
                // This link uses none in both delete positions, like the other ES_v_ blocks, so
                // ES_v_TmpAclUser takes no cascade from ES_Tmp.
                AddFk("ES_Tmp", "ES_v_TmpAclUser", "RtId", "RtId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);
            }
            {
                string sTN = "ES_v_TmpUserData";
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 0);
                AddFldInSub(sTN, "UserId", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "Fill", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "Todo", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "Deal", ESDataTypes.int_, "", "", 0);
                AddFk("ES_Tmp", "ES_v_TmpUserData", "RtId", "RtId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);
            }
            {
                string sTN = "ES_v_ValidAgent";
                // In this block RtId is declared last, after UserId and AgentUserId, whereas most
                // blocks declare it first.
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                AddFldInSub(sTN, "UserId", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "AgentUserId", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 0);
                AddFk("ES_Tmp", "ES_v_ValidAgent", "RtId", "RtId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);
            }
            {
                string sTN = "ES_Rtts";
                // ES_Rtts keeps the 20-character RtId of the non-view tables, but like ES_RepCase
                // and ES_WorkFlow its link passes none.
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 20 );
                AddFldInSub(sTN, "Style", ESDataTypes.int_, "", "", 0 );
                AddFk("ES_Tmp", "ES_Rtts", "RtId", "RtId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);
            }
            { string sTN = "ES_v_TmpAclUser_r";
                // This is the largest ES_v_ table. Besides its int columns it carries three
                // strings, ByFlds, ExpSpec and HiddenFlds, each of length 0. Several column names
                // repeat those of ES_v_TmpAclUser.
                AddSubTable(sTN, "" , "" ,"",false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many , "" );  //二级表
                AddFldInSub( sTN, "RtId", ESDataTypes.str, "", "", 0 ); 
                AddFldInSub( sTN, "UserId", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "R", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "ReadScope", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "PartInProc", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "FillBySub", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "FillBySuper", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "ByFlds", ESDataTypes.str, "", "", 0 ); 
                AddFldInSub( sTN, "ExpSpec", ESDataTypes.str, "", "", 0 ); 
                AddFldInSub( sTN, "HiddenFlds", ESDataTypes.str, "", "", 0 ); 
                AddFldInSub( sTN, "C", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "U", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "D", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "SelfUpd", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "Export", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "ExportList", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "Prt", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "Lock", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "Unlock", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "InitData", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "DeleteDetails", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "InitPic", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "CanWatchWfProc", ESDataTypes.int_, "", "", 0 ); 
                AddFldInSub( sTN, "BatchUpd", ESDataTypes.int_, "", "", 0 ); 
                AddFk( "ES_Tmp", "ES_v_TmpAclUser_r", "RtId", "RtId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none); 
            }            
            {
                string sTN = "ES_v_Rtfs";
                // ES_v_Rtfs declares only two columns, RtId and the int BaseType.
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 0 );
                AddFldInSub(sTN, "BaseType", ESDataTypes.int_, "", "", 0 );
                AddFk("ES_Tmp", "ES_v_Rtfs", "RtId", "RtId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);
            }
            {
                string sTN = "ES_v_UserMenu";
                // ES_v_UserMenu carries both ObjId and RtId, but it is linked through ObjId, not
                // RtId.
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                AddFldInSub(sTN, "ObjId", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 0);
                AddFldInSub(sTN, "ItmType", ESDataTypes.str, "", "", 0);
                AddFldInSub(sTN, "UserId", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "ObjType", ESDataTypes.int_, "", "", 0);
                // This uses the five-argument AddFk form, naming ES_v_UserMenu and ObjId on both
                // sides. It passes none first, unlike the ES_Tmp ObjId link, which passes cascade.
                AddFk("ES_v_UserMenu", "ObjId", "ObjId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);
            }
            //工作事项提示卡
            {
                string sTN = "ES_NewRepBar";
                // ES_NewRepBar declares only RtId, and it is the only block that spells out false
                // for the trailing flag instead of leaving it off.
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                //系统自動创建一个字段作为UID  
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 20, false);
                AddFk("ES_Tmp", "ES_NewRepBar", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            }
            //报表文件
            {
                string sTN = "ES_RtfLink";
                // Neither RtfId nor RtId is flagged in ES_RtfLink, and RtfId is an int while RtId
                // is a 20-character string.
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                //系统自動创建一个字段作为UID  
                AddFldInSub(sTN, "RtfId", ESDataTypes.int_, "", "", 0);
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 20);
                AddFk("ES_Tmp", "ES_RtfLink", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            }
            //用户数据授权
            {
                string sTN = "ES_UserDataFilter";
                // ES_UserDataFilter declares RtId and UserId without flags and is linked with
                // cascade, unlike the ES_v_ tables that also carry UserId.
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                //系统自動创建一个字段作为UID  
                AddFldInSub(sTN, "RtId", ESDataTypes.str, "", "", 20);
                AddFldInSub(sTN, "UserId", ESDataTypes.int_, "", "", 0);
                AddFk("ES_Tmp", "ES_UserDataFilter", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            }
            //用户最近登录列表
            AddFk("ES_Tmp", "ES_URecent", "RtId", "Pk1", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            //水印
            {
                string sTN = "ES_TmpWaterMarking";
                AddSubTable(sTN, "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, ""); //二级表
                // ES_TmpWaterMarking goes back to passing the ES_HomeInfo_Id display name for
                // every column.
                AddFldInSub(sTN, "RtId", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
                AddFldInSub(sTN, "SheetId", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
                AddFldInSub(sTN, "WaterMarkingStyle", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "WaterMarkingContent", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
                AddFldInSub(sTN, "WaterMarkingFontName", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
                AddFldInSub(sTN, "WaterMarkingFontSize", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "WaterMarkingFontColor", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "WaterMarkingAngle", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                // WaterMarkingImage is the second blob sent through the eleven-argument overload,
                // with the same trailing values as Css; the call continues on the next line.
                AddFldInSub(sTN, "WaterMarkingImage", ESDataTypes.blob, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
                CESEnum_SysId.none, false, "", false);
                AddFldInSub(sTN, "WaterMarkingImageFormat", ESDataTypes.str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "WaterMarkingOpacity", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "WaterMarkingPosition", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                // UseFor also takes the trailing true, making it the third flagged column of
                // ES_TmpWaterMarking alongside RtId and SheetId.
                AddFldInSub(sTN, "UseFor", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
                AddFldInSub(sTN, "UpdTime", ESDataTypes.dt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                // ImgWidth and ImgHeight are declared after UpdTime, at the end of the block.
                AddFldInSub(sTN, "ImgWidth", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFldInSub(sTN, "ImgHeight", ESDataTypes.int_, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
                AddFk("ES_Tmp", "ES_TmpWaterMarking", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            }
            // Like ES_URecent above, ES_Tmp_OpGroup and ES_TmpAction get a cascade link on RtId
            // with no AddSubTable or AddFldInSub calls in this method.
            AddFk("ES_Tmp", "ES_Tmp_OpGroup", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            AddFk("ES_Tmp", "ES_TmpAction", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            // _Init_MbTables runs last, after every sub table and link has been registered. It
            // receives the main table name, its RtId column and the name LinkId.
            _Init_MbTables("ES_Tmp", "RtId", "LinkId"); //主表
        }

    }

