/*
 * Plain data holders for a workbook case and its rules, made of public fields or auto-properties
 * with no behavior. CaseBookInfo carries most of CaseBook's fields plus typed rule lists, cell
 * sizes, protection and export options, and flags for the web view, while CaseBook keeps several
 * rule collections as strings. Reference-type members, including every list and the dictionary,
 * start as null unless an initializer is shown, so readers must check them before use.
 */
using ESBasic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Web;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// Visible and IsNew default to true; every other field starts at its type default (false, 0 or
    /// null).
    /// </summary>
    public class CaseBook
    {
        public bool Visible = true;
        public bool IsNew = true;
        public string RtId;
        public string RcId;
        public string WiId;
        public string Flag;
        public bool IsReadOnly;
        public string RtName;
        public bool WiIsTempSaved;
        
        public string piId;
        public int wftId;
        public string wftName;

        public string kk;
        public string Para;
        public string AepUrl;


        public bool IsNotice;
        public bool IsLink;
        public bool hasTransData;

        public bool CanSaveTempWi;
        public bool CanUntreadWi;

        public bool NoTempSave;
        public bool IsNewWi;
        public bool ForbidCopy;
        public string LinkFlds;

        public bool QryOnly;


        public long TipDelay;

        public bool canPrintCase;

        public string fn;
        public long version;

        /// <summary>
        /// These rule members are strings here, whereas CaseBookInfo declares RulesManul and
        /// RulesInterval as typed lists, so their values cannot be copied directly between the two
        /// classes.
        /// </summary>
        public string RulesManul;
        public string RulesMenu;
        public string RulesInterval;
        public string BtnSaveCaption;
        public int isFirst;

        public bool bLogoutAfterCommit;
        public bool RCIsEqualMArrV;
        public bool LockFormula;
        public bool bSaveRetData;
        public bool bWiIsReadOnly;

        public bool CanDeleteDetails;
        public bool PromptNext;
        public bool PromptNextSilent;
        public bool NoPromptAfterSave;
        public bool CanWatchWfProc;

        public string OpenWiId;
        public bool bCaseEdit;
        public bool bCaseRedo;


    }
    /// <summary>
    /// Declared with auto-properties, unlike the field-based classes around it; Json.NET reads and
    /// writes both kinds.
    /// </summary>
    public class RuleInputParam
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Val { get; set; }
    }
    public class CaseBookRule
    {
        public string Id;
        public string Name;
        public Enum_RuleType Type;
        public string Op;

        /// <summary>
        /// Null until assigned, so code that iterates it must check for null first.
        /// </summary>
        public List<int> FillFlds;
    }
    public class CaseBookRuleManul
    {
        public string Id;
        public string Name;
        public Enum_RuleType Type;
        public string Desc;
        public bool Hide;
        public bool Menu;
    }

    public class CaseBookRuleInterval
    {
        public string Id;
        public string Name;
        /// <summary>
        /// Nothing here limits Sec, so zero or negative values are stored as given.
        /// </summary>
        public int Sec;
        public bool HasStopCond;
        public bool CanStart;
    }
    /// <summary>
    /// CaseBookInfo keeps a list of these in BarcodeSize; Width and Height are 0 when not set.
    /// </summary>
    public class FldCellSize
    {
        //一般仅是二维码 条形码 
        public int Id { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
    }

    /// <summary>
    /// The attribute marks the type for runtime serializers such as BinaryFormatter, which store
    /// its fields; every type held in those fields must also be serializable for that to succeed.
    /// </summary>
    [Serializable]
    public class CaseBookInfo
    {
        public string TpXml;
        public string TpXml_old;
        public string StsXmlToJson;
        public string RtId;
        public string RcId;
        public string WiId;
        public string Flag;
        public bool IsReadOnly;
        public string RtName;
        public bool WiIsTempSaved;
        public bool Visible = true;
        public bool IsNew = true;
        public string piId;
        public int wftId;
        public string wftName;

        public string kk;
        public string Para;
        public string AepUrl;

        public bool IsNotice;
        public bool IsLink;
        public bool hasTransData;

        public bool CanSaveTempWi;
        public bool CanUntreadWi;

        public bool NoTempSave;
        public bool IsNewWi;
        public bool ForbidCopy;
        public string LinkFlds;

        public bool QryOnly;


        public long TipDelay;

        public bool canPrintCase;

        public bool PopWinOnSave;

        public bool PromptPrint;

        /// <summary>
        /// file name of this case.
        /// </summary>
        public string fn;
        public long version;
        public bool NoSaveNoPrint;

        public bool TimingSave;
        public int TimingSaveInterval;//定时保存的时间间隔
        public int TimingSaveIntervalUnit;//定时保存的时间间隔的单位
        public bool SelLockedCell;
        public bool SetFormat;//设置 单元格格式
        public bool SaveFile;//保存文件
        public bool LocalUnprotect;//本地解保护
        public bool CalculationFormula;
        public bool CalculationFormulaUpd;
        /// <summary>
        /// 加保护的方式
        /// </summary>
        public CESEnum_ProtectType ProtectType;


        /// <summary>
        /// All the rule lists and BarcodeSize start as null, not as empty lists.
        /// </summary>
        public List<RuleInputParam> RulesParam;
        public List<CaseBookRule> RulesAll;
        public List<CaseBookRuleManul> RulesManul; //手动规则
        public List<CaseBookRule> RulesOnOpen; //打开时执行的状态 规则
        public List<CaseBookRule> MailRulesOnSave;
        public List<CaseBookRuleInterval> RulesInterval;//间歇规则
        public List<CaseBookRule> RulesPreSave;
        public List<FldCellSize> BarcodeSize;
        public string BtnSaveCaption;
        public int isFirst;

        public bool bLogoutAfterCommit;
        public bool RCIsEqualMArrV;
        public bool LockFormula;
        public bool bSaveRetData;
        public bool bWiIsReadOnly;

        public bool CanDeleteDetails;
        public bool PromptNext;
        public bool PromptNextSilent;
        public bool NoPromptAfterSave;
        public bool CanWatchWfProc;

        public string OpenWiId;
        public bool bCaseEdit;
        public bool bCaseRedo;
        public string PrintProp;

        /*视图需要的属性*/
        public bool CheckValid; //开启校验规则
        public bool CheckDataType;//开启类型校验
        public bool CloseAfterSave; //保存后关闭
        public bool ProtectOnExport;
        public bool ProtectOnExportChg;
        public bool SaveLocal; //保存到本地
        public bool Export; //导出
        public bool WebFillable; //在线填报
        public bool CanUnLock; //解锁
        public bool CaseLocked; //锁定状态
        public bool NfsErr; //无网盘
        public bool CanUnprotect; //解保护
        /// <summary>
        /// ProtectSheetIds, ProtectPwd, WorkSectionPromptStyle, XlsFilePath and AutoSaveFillRtfIds
        /// start as empty strings, so they can be read without a null check unless someone later
        /// sets them to null.
        /// </summary>
        public string ProtectSheetIds = "";
        public string ProtectPwd = "";
        public bool ForbiddenCopyNew; //关闭禁止复制到外部
        public bool ForbiddenSearch; //关闭搜索
        public bool isWps; //wps 按键
        public bool NoPaste; //关闭粘帖
        public bool PasteVOnly; //只粘贴值
        /// <summary>
        /// Maps string keys to values of any type and stays null until assigned.
        /// </summary>
        public Dictionary<string, object> vInDb;

        /// <summary>
        /// ExportFileType and WorkSectionPromptUseType have explicit defaults; ProtectType has
        /// none, so it starts at the enum's zero value.
        /// </summary>
        public CESEnum_ExportFileType ExportFileType = CESEnum_ExportFileType.WordOrExcelOnly;

        public CESEnum_WorkSectionPromptUseType WorkSectionPromptUseType = CESEnum_WorkSectionPromptUseType.custom;
        public string WorkSectionPromptStyle = "";

        public bool EnableShareDoc; //是否启用文件共享
        public bool LockSyncData;

        public string XlsFilePath = "";
        public string AutoSaveFillRtfIds = "";

        public bool NoSaveNoExport;
        public bool WebFormCenter;
    }

}
