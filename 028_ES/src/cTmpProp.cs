/*
 * Holds template settings and sheet layout data. cTmpProp, cTmpPropInfo and cTmpCaxProp are plain
 * field bags with defaults, and cTmpProp also offers an encrypted form of its protect password.
 * cTmpSheets collects cTmpSheet entries, derives an overall protection level from their flags, and
 * converts the whole list to and from a compact XML string through one XmlDocument it owns.
 */
using System;
using CLDBCommon;

/// <summary>
/// excel文件约定信息
/// </summary>
public class cTmpProp
{
    /// <summary>The local table of the template's field links (the case book looks up a special field's link table there).</summary>
    public string DataDicLocalFieldLinkSuite { get { return "ES_v_RtfLink"; } }
    public bool SelLockedCell = false;

    public bool LockFormula = false;       
               
    public bool ProtectOnOpen = false;

    public bool NoPaste = false;
    public bool PasteVOnly = false;


    public bool CheckValid = false;
    public bool CheckDataType = false;

    public bool SaveFile = false;
    public bool IgnoreFile = false;
    public bool PopWinOnSave = false;
    public bool PromptNext = false;       //保存文件后是否提示操作结果    
    public bool PromptNextSilent = false;       //保存文件后是否提示静默下一步
    public CESEnum_PromptPrint PromptPrint = CESEnum_PromptPrint.noneAutoPrint;

    public bool WebFillable = false;

    public bool CanDownload = false;
    public bool MakeWeb = false;

    public CESEnum_ProtectType ProtectType = CESEnum_ProtectType.noProtect;

    public bool NoSaveNoPrint = false;

    public bool QrySaveLocal = false;
    public bool QryClosePromptSave = false;        // 关闭时提示保存

    public bool SetFormat = false;

    public bool LocalUnprotect = false;
    public bool CloseAfterSave = false;
    public bool NoPromptAfterSave = false;

    public bool MakeThumbnail = false;

    public bool PopMsgBoxOnClose = false;
    public bool DisableExlEventWhenGetFinger = false;
    public bool DisableExlEventWhenStdListFill = false;


    public CESEnum_ExportFileType ExportFileType = CESEnum_ExportFileType.WordOrExcelOnly;
    public bool CalculationFormula = false;
    public bool CalculationFormulaUpd = false;
    public bool TimingSave = false;
    /// <summary>
    /// Read together with TimingSaveIntervalUnit, which defaults to seconds.
    /// </summary>
    public int TimingSaveInterval = 0;
    public CESEnum_TimeUnit TimingSaveIntervalUnit = CESEnum_TimeUnit.tuSecond;

    public bool SaveFileInNFS = false;

    public bool InheritNFS = true;

    public bool UseWfPrintRead = true;

    public int PrintTimes = 0;

    public string ProtectPwd { get; set; }
    /// <summary>
    /// Encrypted view of ProtectPwd using SM4 with one fixed key in both directions, so a value
    /// produced by the getter decrypts back through the setter. A null or empty password maps to an
    /// empty string either way, and then nothing is encrypted or decrypted.
    /// </summary>
    internal string ProtectPwdEncrypted
    {
        get
        {
            if (String.IsNullOrEmpty(this.ProtectPwd))
            {
                return "";
            }
            return DBHelper.EncryptSM4(ProtectPwd, "<SM4_KEY_PLACEHOLDER>");
        }
        set
        {
            if (String.IsNullOrEmpty(value))
            {
                this.ProtectPwd = "";
                return;
            }
            this.ProtectPwd = DBHelper.DecryptSM4(value, "<SM4_KEY_PLACEHOLDER>");
        }
    }
    public bool ProtectOnExport = false;
    public bool ProtectOnExportChg = false;
    public bool ExportSysCol = false;
    public bool AllowSysCol = false;
    public bool MergeLink = false;
    public bool RuleCycle = false;
    public bool ForbiddenCopyNew = false;
    public bool ForbiddenSearch = false;
    public int RepType = 0;
    public int RepCycle = 0;
    public int CycleType = 0;
    public int AutoFillRtfId = 0;
    public string AutoSaveFillRtfIds = "";
    public bool EnableShareDoc = false;
    public bool LockSyncData = false;
    public bool ThumbShowInGrid = false;

    /// <summary>
    /// 是否使用鼠标移入缩略图的行来显示内容，不设默认使用页面上的显示方式
    /// </summary>
    public bool MouseEnterShowPic = false;

    public CESEnum_WaterMarkingUseType WaterMarkingUseType { get; set; }

    public ESWaterMarking ESWaterMarking = new ESWaterMarking();

    public bool RelDocSelfDel = false;
    public bool RelDocAdminDel = false;
    public CESEnum_WorkSectionPromptUseType WorkSectionPromptUseType { get; set; }
    public bool PasteKeepFormula = false;
    public bool ShowRelDocMark = false;
    public bool NoSaveNoExport = false;
    public bool WebFormCenter = false;
    public bool UsePicObj = true;
    public bool CustomOrd = false;
    public bool RestoreAutoFilter = true;
    public string WorkSectionPromptStyle = "";
}
public class cTmpPropInfo
{
    public CesEnum_WfEnable WfEnable = CesEnum_WfEnable.NoWf;
    public bool AdvRead = false;
    public bool AdvFill = false;
    public bool HiddenFld = false;
    public bool IfLockByExp = false;
    public bool IfLockDeleteByExp = false;
    public bool IfHidByExp = false;
}
/// <summary>
/// excel文件约定的数据格式
/// </summary>
public class cTmpCaxProp
{
    public int Op = 0;
    public int DocMatch = 0;
    public string RtId = "";
    public string BindDocType = "";
}

/// <summary>
/// One sheet's entry. R1, C1, Rn and Cn travel as integers next to Id, No and Name, while Tabs and
/// Flds are plain strings carried through XML unchanged.
/// </summary>
public class cTmpSheet
{
    public int Id = 0;
    public string No = "";
    public string Name = "";
    public bool IfProtect = false;
    public int R1 = 0;
    public int C1 = 0;
    public int Rn = 0;
    public int Cn = 0;

    public string Flds = "";
    public string Tabs = "";
}

public class cTmpSheets : BOList<cTmpSheet>
{
    /// <summary>
    /// Hides the base Add so each sheet is stored under its Name as key together with its Id;
    /// FromXml also adds through here.
    /// </summary>
    public new void Add(cTmpSheet item)
    {
        this.Add(item.Name, item, item.Id);
    }

    /// <summary>
    /// Derived from the sheets' IfProtect flags: with 3 sheets, 3 protected gives protectAll, 1
    /// gives protectPartial and 0 gives noProtect. An empty list is also noProtect.
    /// </summary>
    public CESEnum_ProtectType ProtectType
    {
        get
        {
            int n = 0;
            int cnt = this.Count;

            if (cnt == 0)
            {
                return CESEnum_ProtectType.noProtect;
            }

            foreach (cTmpSheet x in this)
            {
                if (x.IfProtect)
                {
                    n++;
                }
            }

            if (n == cnt)
            {
                return CESEnum_ProtectType.protectAll;
            }
            if (n == 0)
            {
                return CESEnum_ProtectType.noProtect;
            }
            return CESEnum_ProtectType.protectPartial;
        }
    }

    /// <summary>
    /// Writes a bk element with one sh element per sheet, in list order, using the short attribute
    /// names that FromXml reads back. With exportTabs false, the tabs and flds attributes are
    /// written empty. The root is created by the shared document but never attached to it; only its
    /// OuterXml is returned.
    /// </summary>
    public string ToXml(bool exportTabs = true)
    {
        System.Xml.XmlElement root = m_oXmlDoc.CreateElement("bk");
        System.Xml.XmlElement eleSheet = null;
        cTmpSheet sheet = null;

        for (int i = 0; i < this.Count; i++)
        {
            sheet = this.Item(i);
            eleSheet = m_oXmlDoc.CreateElement("sh");

            eleSheet.SetAttribute("i", sheet.Id.ToString());
            eleSheet.SetAttribute("no", sheet.No);
            eleSheet.SetAttribute("n", sheet.Name);
            eleSheet.SetAttribute("r1", sheet.R1.ToString());
            eleSheet.SetAttribute("c1", sheet.C1.ToString());
            eleSheet.SetAttribute("rn", sheet.Rn.ToString());
            eleSheet.SetAttribute("cn", sheet.Cn.ToString());

            eleSheet.SetAttribute("p", sheet.IfProtect ? "1" : "0");
            eleSheet.SetAttribute("tabs", exportTabs ? sheet.Tabs : "");
            eleSheet.SetAttribute("flds", exportTabs ? sheet.Flds : "");

            root.AppendChild(eleSheet);
        }
        return root.OuterXml;
    }

    /// <summary>
    /// Rebuilds the list from a string made by ToXml. The list is cleared first, so a parse error,
    /// or a non-element child whose cast in foreach throws, returns false with whatever sheets were
    /// added so far. Missing attributes fall back to 0 or empty, and only p equal to 1 marks a
    /// sheet protected.
    /// </summary>
    public bool FromXml(string s)
    {
        try
        {
            this.Clear();
            m_oXmlDoc.LoadXml(s);
            System.Xml.XmlElement root = m_oXmlDoc.DocumentElement;

            cTmpSheet sheet = null;
            foreach (System.Xml.XmlElement ele in root.ChildNodes)
            {
                sheet = new cTmpSheet();
                sheet.Id = Pubfunc.getNodeAttr(ele, "i", 0);
                sheet.No = Pubfunc.getNodeAttr(ele, "no", "");
                sheet.Name = Pubfunc.getNodeAttr(ele, "n", "");
                sheet.R1 = Pubfunc.getNodeAttr(ele, "r1", 0);
                sheet.C1 = Pubfunc.getNodeAttr(ele, "c1", 0);
                sheet.Rn = Pubfunc.getNodeAttr(ele, "rn", 0);
                sheet.Cn = Pubfunc.getNodeAttr(ele, "cn", 0);
                sheet.IfProtect = Pubfunc.getNodeAttr(ele, "p", 0) == 1;
                sheet.Tabs = Pubfunc.getNodeAttr(ele, "tabs", "");
                sheet.Flds = Pubfunc.getNodeAttr(ele, "flds", "");
                
                this.Add(sheet);
            }
            return true;
        }
        catch
        {
            return false;
        }
    }

    /// <summary>
    /// Shared by ToXml and FromXml; each FromXml call replaces its contents through LoadXml.
    /// </summary>
    System.Xml.XmlDocument m_oXmlDoc = new System.Xml.XmlDocument();
}
