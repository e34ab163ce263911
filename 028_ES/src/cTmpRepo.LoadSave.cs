/*
 * Reads a template object (cTmp) out of the repository's sub-tables and writes one back. LoadTmp
 * first lets the base class fill the shared cBO fields. It then fills the template fields from
 * ES_Tmp, ES_TmpProp and ES_TMP_CAXPROP, and from ES_TmpSheet only on a full load. The later
 * loaders match rows on bo.RtId, which Load_ES_Tmp may replace, so the call order matters. SaveTmp
 * runs the other way: base fields through _SetBO0, then row 0 of ES_Tmp, then SetTmpAdd_1,
 * SetPropValues and SetCaxPropValues. Several fields keep a second copy of the loaded value
 * (RtId_0, RtNo_0, Name_0 and the lower-case expression fields), and SaveTmp passes some of them
 * alongside the current values.
 */
using System;
using CLDBCommon;
using Newtonsoft.Json;
using System.Collections.Concurrent;

using System.Drawing;

public partial class cTmpRepo : cBORepo
{        
    /// <summary>
    /// Adds nothing of its own and only defers to the base implementation.
    /// </summary>
    protected override void GetBO_()
    {
        base.GetBO_();
    }

    /// <summary>
    /// Builds a new cTmp for row Rt_idx of the main table. Template fields come from sub-tables
    /// matched by ObjId or RtId, so rows of other templates in those tables are skipped.
    /// </summary>
    private cTmp LoadTmp(int Rt_idx = 0, bool mf__IsIgnoreRecState = true, bool IsFullLoad = false)
    {
        cTmp bo = new cTmp();
        // The cBO variable is needed because a C# ref argument must have exactly the parameter's
        // declared type, so a cTmp variable cannot be passed to _GetBO0 directly.
        cBO cboo = bo;
        _GetBO0(ref cboo, Rt_idx, mf__IsIgnoreRecState , mf__IsIgnoreRecState );
        
        // This is only a provisional id. Load_ES_Tmp overwrites RtId and RtId_0 when it finds the
        // ES_Tmp row whose ObjId equals bo.ObjId. If no row matches, the later loaders match on
        // this main-table value instead.
        bo.RtId = MainTable.GetFldValue<string>("RtId", Rt_idx);
        bo.RtId_0 = bo.RtId;        
        // Must run before the three loaders below, because they select their rows by comparing
        // with bo.RtId.
        Load_ES_Tmp(ref bo);  
        Load_ES_TmpProp(ref bo);
        Load_ES_TmpCaxProp(ref bo);
        // Without IsFullLoad, bo.Sheets is left as the constructor made it, so callers that need
        // sheets must ask for a full load.
        if (IsFullLoad) Load_ES_TmpSheet(ref bo);
        
        // Enable is read with no row index, and MbEnable becomes true only when that value is
        // exactly 1, so 2 gives false. With an empty ES_MbFunc, MbEnable keeps its constructed
        // value.
        BOTable subTable = SubTable("ES_MbFunc"); 
        if (subTable.RecordNum != 0)
        {
            bo.MbEnable = subTable.GetFldValue<int>("Enable") == 1 ;
        }

        return bo;
    }

    /// <summary>
    /// Scans ES_Tmp in order and copies the first row whose ObjId equals bo.ObjId, then stops. If
    /// no row matches, bo is left as it was.
    /// </summary>
    private void Load_ES_Tmp(ref cTmp bo)
    {
        BOTable tbl1 = null;
        tbl1 = SubTable("ES_Tmp");
        for (int i = 0; i < tbl1.RecordNum; i++)
        {
            if (bo.ObjId == tbl1.GetFldValue<int>("ObjId", i))
            {                
                // The main table (ES_BO) has no RtId: the template's id is ES_Tmp's.
                bo.RtId = bo.RtId_0 = tbl1.GetFldValue<string>("RtId", i);
                bo.RtNo = tbl1.GetFldValue<string>("RtNo", i);
                bo.RtNo_0 = bo.RtNo; //用來看這個 cTmp 對象讀出來後有沒有改過 RtNo 值
                bo.RtName = tbl1.GetFldValue<string>("RtName", i);
                // SaveTmp passes Name_0 as the loaded value next to the current name when it
                // writes RtName.
                bo.Name_0 = bo.RtName;
                bo.State = tbl1.GetFldValue<int>("State", i);
                // Integer flags become bool by testing for non-zero, so a stored 2 reads as true,
                // just like 1.
                bo.QryOnly = tbl1.GetFldValue<int>("QryOnly", i) != 0;
                bo.CheckOutBy = tbl1.GetFldValue<string>("CheckoutByName", i);
                // The stored integer is cast straight to the enum without a range check. A number
                // that has no named member still yields an enum value of that number.
                bo.PrtType = (CESEnum_ProtectType)tbl1.GetFldValue<int>("ProtectType", i);
                // The password is copied in its stored, encrypted form, and nothing here decrypts
                // it.
                bo.Prop.ProtectPwdEncrypted = tbl1.GetFldValue<string>("RtPwd", i);
                bo.IfLockByExp = tbl1.GetFldValue<int>("IfLockByExp", i) != 0;
                bo.LockExpText = tbl1.GetFldValue<string>("LockExpText", i);
                // lockExpText, lockExpSpec and the matching delete and hide fields start as copies of
                // the stored text and spec, so later edits can be compared with what was read.
                bo.lockExpText = bo.LockExpText;
                bo.LockExpSpec = tbl1.GetFldValue<string>("LockExpSpec", i);
                bo.lockExpSpec = bo.LockExpSpec;
                // The column name and the property name differ here (LockDependDate into
                // LockExpDependDate). SaveTmp writes the same pairing back.
                bo.LockExpDependDate = tbl1.GetFldValue<int>("LockDependDate", i) != 0;
                bo.Prop.MakeWeb = tbl1.GetFldValue<int>("IfMakeWeb", i) != 0;
                // The Ver column feeds Version. When SaveTmp runs with IsUploadOperVer set, it
                // ignores this value.
                bo.Version = tbl1.GetFldValue<int>("Ver", i);
                bo.IndexType = tbl1.GetFldValue<int>("IndexType", i);
                bo.IndexDesc = tbl1.GetFldValue<string>("IndexDesc", i);
                bo.IndexSpec = tbl1.GetFldValue<string>("IndexSpec", i);
                bo.HasNoticeExp = tbl1.GetFldValue<int>("HasNoticeExp", i) != 0;
                bo.FileFormat = tbl1.GetFldValue<int>("FileFormat", i);
                bo.IsCaxForm = tbl1.GetFldValue<int>("IsCaxForm", i) != 0;
                bo.IfLockDeleteByExp = tbl1.GetFldValue<int>("IfLockDeleteByExp", i) != 0;
                bo.LockDeleteExpText = tbl1.GetFldValue<string>("LockDeleteExpText", i);
                bo.lockDeleteExpText = bo.LockDeleteExpText;
                bo.LockDeleteExpSpec = tbl1.GetFldValue<string>("LockDeleteExpSpec", i);
                bo.lockDeleteExpSpec = bo.LockDeleteExpSpec;
                // The column is LockDeleteDependDate, and the property is LockDeleteExpDependDate.
                bo.LockDeleteExpDependDate = tbl1.GetFldValue<int>("LockDeleteDependDate", i) != 0;
                bo.OrdNum = tbl1.GetFldValue<int>("OrdNum", i);

                // The Dts and JoinCond strings are copied without the read-time duplicate that the
                // expression text and spec fields get.
                bo.LockDts = tbl1.GetFldValue<string>("LockDts", i);
                bo.LockJoinCond = tbl1.GetFldValue<string>("LockJoinCond", i);
                bo.LockDeleteDts = tbl1.GetFldValue<string>("LockDeleteDts", i);
                bo.LockDeleteJoinCond = tbl1.GetFldValue<string>("LockDeleteJoinCond", i);
                
                bo.IfHidByExp = tbl1.GetFldValue<int>("IfHidByExp", i) != 0;
                bo.HidExpText = tbl1.GetFldValue<string>("HidExpText", i);
                bo.hidExpText = bo.HidExpText;
                bo.HidExpSpec = tbl1.GetFldValue<string>("HidExpSpec", i);
                bo.hidExpSpec = bo.HidExpSpec;
                // The column is HidDependDate, and the property is HidExpDependDate.
                bo.HidExpDependDate = tbl1.GetFldValue<int>("HidDependDate", i) != 0;
                bo.HidDts = tbl1.GetFldValue<string>("HidDts", i);
                bo.HidJoinCond = tbl1.GetFldValue<string>("HidJoinCond", i);                
                
                break;
            }
        }

    }

    /// <summary>
    /// Copies the first ES_TmpProp row whose RtId string equals bo.RtId into bo.Prop, then stops.
    /// String == compares ordinally and is case-sensitive, so "T01" does not match "t01". If
    /// nothing matches, bo.Prop keeps its defaults.
    /// </summary>
    private void Load_ES_TmpProp(ref cTmp bo)
    {
        BOTable tbl1 = null;
        tbl1 = SubTable("ES_TmpProp");
        for (int i = 0; i < tbl1.RecordNum; i++)
        {
            if (bo.RtId == tbl1.GetFldValue<string>("RtId", i))
            {                
                bo.Prop.SelLockedCell = tbl1.GetFldValue<int>("SelLockedCell", i) != 0;
                bo.Prop.LockFormula = tbl1.GetFldValue<int>("LockFormula", i) != 0;
                bo.Prop.NoPaste = tbl1.GetFldValue<int>("NoPaste", i) != 0;
                bo.Prop.PasteVOnly = tbl1.GetFldValue<int>("PasteVOnly", i) != 0;
                bo.Prop.CheckValid = tbl1.GetFldValue<int>("CheckValid", i) != 0;
                bo.Prop.CheckDataType = tbl1.GetFldValue<int>("CheckDataType", i) != 0;
                bo.Prop.SaveFile = tbl1.GetFldValue<int>("SaveFile", i) != 0;
                bo.Prop.PopWinOnSave = tbl1.GetFldValue<int>("PopWinOnSave", i) != 0;
                bo.Prop.PromptNext = tbl1.GetFldValue<int>("PromptNext", i) != 0;
                bo.Prop.PromptNextSilent = tbl1.GetFldValue<int>("PromptNextSilent", i) != 0;
                // Enumerated settings are stored as integers and cast directly, with no check that
                // the number is a defined member.
                bo.Prop.PromptPrint = (CESEnum_PromptPrint)tbl1.GetFldValue<int>("PromptPrint", i);
                bo.Prop.WebFillable = tbl1.GetFldValue<int>("WebFillable", i) != 0;
                bo.Prop.CanDownload = tbl1.GetFldValue<int>("CanDownload", i) != 0;
                bo.Prop.NoSaveNoPrint = tbl1.GetFldValue<int>("NoSaveNoPrint", i) != 0;
                bo.Prop.QrySaveLocal = tbl1.GetFldValue<int>("QrySaveLocal", i) != 0;
                bo.Prop.QryClosePromptSave = tbl1.GetFldValue<int>("QryClosePromptSave", i) != 0;
                bo.Prop.SetFormat = tbl1.GetFldValue<int>("SetFormat", i) != 0;
                bo.Prop.LocalUnprotect = tbl1.GetFldValue<int>("LocalUnprotect", i) != 0;
                bo.Prop.CloseAfterSave = tbl1.GetFldValue<int>("CloseAfterSave", i) != 0;
                bo.Prop.NoPromptAfterSave = tbl1.GetFldValue<int>("NoPromptAfterSave", i) != 0;
                bo.Prop.MakeThumbnail = tbl1.GetFldValue<int>("MakeThumbnail", i) != 0;
                bo.Prop.IgnoreFile = tbl1.GetFldValue<int>("IgnoreFile", i) != 0;
                bo.Prop.PopMsgBoxOnClose = tbl1.GetFldValue<int>("PopMsgBoxOnClose", i) != 0;
                bo.Prop.DisableExlEventWhenGetFinger = tbl1.GetFldValue<int>("DisableExlEventWhenGetFinger", i) != 0;
                bo.Prop.DisableExlEventWhenStdListFill = tbl1.GetFldValue<int>("DisableExlEventWhenStdListFill", i) != 0;
                bo.Prop.ProtectOnOpen = tbl1.GetFldValue<int>("ProtectOnOpen", i) != 0;
                // Unlike the other enumerated settings, this one is requested from GetFldValue
                // directly as the enum type rather than read as an int and then cast.
                bo.Prop.ExportFileType = tbl1.GetFldValue<CESEnum_ExportFileType>("ExportFileType", i);
                bo.Prop.CalculationFormula = tbl1.GetFldValue<int>("CalculationFormula", i) != 0;
                bo.Prop.CalculationFormulaUpd = tbl1.GetFldValue<int>("CalculationFormulaUpd", i) != 0;
                bo.Prop.TimingSave = tbl1.GetFldValue<int>("TimingSave", i) != 0;
                // The interval is only a count, and its meaning depends on TimingSaveIntervalUnit.
                // For example, 5 with a minutes unit and 5 with a seconds unit are different
                // periods.
                bo.Prop.TimingSaveInterval = tbl1.GetFldValue<int>("TimingSaveInterval", i);
                bo.Prop.TimingSaveIntervalUnit = (CESEnum_TimeUnit)tbl1.GetFldValue<int>("TimingSaveIntervalUnit", i);
                bo.Prop.InheritNFS = tbl1.GetFldValue<int>("InheritNFS", i) != 0;
                bo.Prop.SaveFileInNFS = tbl1.GetFldValue<int>("SaveFileInNFS", i) != 0;
                bo.Prop.UseWfPrintRead = tbl1.GetFldValue<int>("UseWfPrintRead", i) != 0;
                bo.Prop.PrintTimes = tbl1.GetFldValue<int>("PrintTimes", i);
                bo.Prop.ProtectOnExport = tbl1.GetFldValue<int>("ProtectOnExport", i) != 0;
                bo.Prop.ProtectOnExportChg = tbl1.GetFldValue<int>("ProtectOnExportChg", i) != 0;
                bo.Prop.AllowSysCol = tbl1.GetFldValue<int>("AllowSysCol", i) != 0;
                bo.Prop.MergeLink = tbl1.GetFldValue<int>("MergeLink", i) != 0;
                bo.Prop.RuleCycle = tbl1.GetFldValue<int>("RuleCycle", i) != 0;
                bo.Prop.ForbiddenCopyNew = tbl1.GetFldValue<int>("ForbiddenCopyNew", i) != 0;

                // The string is kept as stored, and nothing here splits or checks it.
                bo.Prop.AutoSaveFillRtfIds = tbl1.GetFldValue<string>("AutoSaveFillRtfIds", i);
                bo.Prop.AutoFillRtfId = tbl1.GetFldValue<int>("AutoFillRtfId", i);
                bo.Prop.WaterMarkingUseType = (CESEnum_WaterMarkingUseType)tbl1.GetFldValue<int>("WaterMarkingUseType", i);
                bo.Prop.ExportSysCol = tbl1.GetFldValue<int>("ExportSysCol", i) != 0;
                bo.Prop.EnableShareDoc = tbl1.GetFldValue<int>("EnableShareDoc", i) != 0;
                bo.Prop.LockSyncData = tbl1.GetFldValue<int>("LockSyncData", i) != 0;
                bo.Prop.ThumbShowInGrid = tbl1.GetFldValue<int>("ThumbShowInGrid", i) != 0;
                bo.Prop.MouseEnterShowPic = tbl1.GetFldValue<int>("MouseEnterShowPic", i) != 0;
                bo.Prop.RelDocSelfDel = tbl1.GetFldValue<int>("RelDocSelfDel", i) != 0;
                bo.Prop.RelDocAdminDel = tbl1.GetFldValue<int>("RelDocAdminDel", i) != 0;
                bo.Prop.PasteKeepFormula = tbl1.GetFldValue<int>("PasteKeepFormula", i) != 0;
                bo.Prop.ShowRelDocMark = tbl1.GetFldValue<int>("ShowRelDocMark", i) != 0;
                bo.Prop.ForbiddenSearch = tbl1.GetFldValue<int>("ForbiddenSearch", i) != 0;
                bo.Prop.UsePicObj = tbl1.GetFldValue<int>("UsePicObj", i) != 0;
                bo.Prop.RestoreAutoFilter = tbl1.GetFldValue<int>("RestoreAutoFilter", i) != 0;
                bo.Prop.NoSaveNoExport = tbl1.GetFldValue<int>("NoSaveNoExport", i) != 0;
                bo.Prop.WebFormCenter = tbl1.GetFldValue<int>("WebFormCenter", i) != 0;
                bo.Prop.CustomOrd = tbl1.GetFldValue<int>("CustomOrd", i) != 0;                
                bo.Prop.WorkSectionPromptUseType = (CESEnum_WorkSectionPromptUseType)tbl1.GetFldValue<int>("WorkSectionPromptUseType", i);
                bo.Prop.WorkSectionPromptStyle = tbl1.GetFldValue<string>("WorkSectionPromptStyle", i);
                break;
            }
        }
    }

    /// <summary>
    /// Replaces the caller's reference itself. The caller gets null when ES_TmpWaterMarking has no
    /// records, or otherwise a new object filled from row idx.
    /// </summary>
    private void LoadWaterMarking(ref ESWaterMarking bo, int idx = 0)
    {
        BOTable tbl1 = SubTable("ES_TmpWaterMarking");
        if (tbl1.RecordNum == 0)
        {
            bo = null;
            return;
        }
        bo = new ESWaterMarking();
        bo.RtId = tbl1.GetFldValue<string>("RtId", idx);
        bo.SheetId = tbl1.GetFldValue<int>("SheetId", idx);
        bo.UseFor = (CESEnum_WaterMarkingUseFor)tbl1.GetFldValue<int>("UseFor", idx);
        // WaterMarkingStyle goes into Type, and WaterMarkingContent goes into Word.
        bo.WaterMarking.Type = tbl1.GetFldValue<int>("WaterMarkingStyle", idx);
        bo.WaterMarking.Word = tbl1.GetFldValue<string>("WaterMarkingContent", idx);
        bo.WaterMarking.FontName = tbl1.GetFldValue<string>("WaterMarkingFontName", idx);
        bo.WaterMarking.FontSize = tbl1.GetFldValue<int>("WaterMarkingFontSize", idx);
        bo.WaterMarking.Angle = tbl1.GetFldValue<int>("WaterMarkingAngle", idx);
        bo.WaterMarking.Opacity = tbl1.GetFldValue<int>("WaterMarkingOpacity", idx);
        // Color.FromArgb(int) reads the 32-bit value as alpha, red, green and blue from the high
        // byte down. For example, -16776961 (0xFF0000FF) gives opaque blue, and a stored 0 gives
        // fully transparent black.
        bo.WaterMarking.FontColor = Color.FromArgb(tbl1.GetFldValue<int>("WaterMarkingFontColor", idx));
        bo.WaterMarking.ImageFormat = tbl1.GetFldValue<string>("WaterMarkingImageFormat", idx);
        // GetFldSource returns the field's raw content, which is handled as a base64 image. An
        // empty or null result leaves ImagePath and Image unset.
        string imagePath = tbl1.GetFldSource("WaterMarkingImage", idx);
        if (!string.IsNullOrEmpty(imagePath))
        {
            // The file name is a random number followed by ImageFormat, placed under
            // m_sSourceFilePath. ImageFormat must therefore be read before this line. The same
            // base64 text is both written to that file and decoded into an in-memory bitmap.
            string flagImagePath = Pubfunc.FileSpec(m_sSourceFilePath, Pubfunc.RandomNo()
                + bo.WaterMarking.ImageFormat);
            ESWaterMarking.SaveBase64Image(imagePath, flagImagePath);
            bo.WaterMarking.ImagePath = flagImagePath;
            bo.WaterMarking.Image = ESWaterMarking.Base64ToBitmap(imagePath);
        }

        // The image size is read from its own columns, whether or not an image was present.
        bo.WaterMarking.ImgWidth = tbl1.GetFldValue<int>("ImgWidth", idx);
        bo.WaterMarking.ImgHeight = tbl1.GetFldValue<int>("ImgHeight", idx);
    }

    /// <summary>
    /// Copies BindDocType, Op and DocMatch from the first ES_TMP_CAXPROP row whose RT_ID equals
    /// bo.RtId. This table uses upper-case column names, unlike the other sub-tables here. With no
    /// match, bo.CaxProp is left untouched.
    /// </summary>
    private void Load_ES_TmpCaxProp(ref cTmp bo)
    {
        BOTable tbl1 = null;

        tbl1 = SubTable("ES_TMP_CAXPROP");
        for (int i = 0; i < tbl1.RecordNum; i++)
        {
            if (bo.RtId == tbl1.GetFldValue<string>("RT_ID", i))
            {
                cTmpCaxProp p2 = bo.CaxProp;

                p2.BindDocType = tbl1.GetFldValue<string>("BIND_CAXDOCTYPE", i);

                p2.Op = tbl1.GetFldValue<int>("OP", i);
                p2.DocMatch = tbl1.GetFldValue<int>("DOC_MATCH", i);

                break;
            }
        }
    }

    /// <summary>
    /// Unlike the other loaders, this does not stop at the first match. Every row whose RtId equals
    /// bo.RtId is appended to bo.Sheets in table order, so three rows with two matches add two
    /// sheets. Entries already in bo.Sheets are kept.
    /// </summary>
    private void Load_ES_TmpSheet(ref cTmp bo)
    {
        BOTable tbl1 = null;
        tbl1 = SubTable("ES_TmpSheet");
        cTmpSheet p2 = null;
        for (int i = 0; i < tbl1.RecordNum; i++)
        {
            if (bo.RtId == tbl1.GetFldValue<string>("RtId", i))
            {
                p2 = new cTmpSheet();
                p2.Id = tbl1.GetFldValue<int>("SheetId", i);
                p2.No = tbl1.GetFldValue<string>("SheetNo", i);
                p2.Name = tbl1.GetFldValue<string>("SheetName", i);
                // R1, C1, Rn and Cn are copied as stored integers, with no check on their ranges.
                p2.R1 = tbl1.GetFldValue<int>("R1", i);
                p2.C1 = tbl1.GetFldValue<int>("C1", i);
                p2.Rn = tbl1.GetFldValue<int>("Rn", i);
                p2.Cn = tbl1.GetFldValue<int>("Cn", i);
                p2.IfProtect = tbl1.GetFldValue<int>("IfProtect", i) != 0;
                bo.Sheets.Add(p2);
            }
        }
    }
    
    /// <summary>
    /// Adds nothing of its own and only defers to the base implementation.
    /// </summary>
    protected override void SetBO_()
    {
        base.SetBO_();
    }
    /// <summary>
    /// Writes the template into row 0 of each sub-table touched. The base cBO fields are set first
    /// through _SetBO0, using the same cBO-variable approach as LoadTmp.
    /// </summary>
    private void SaveTmp(ref cTmp bo, string sRtFileContent = "", bool IsUploadOperVer = false)
    {
        cBO cboo = bo;
        _SetBO0(ref cboo, true, true);

        int idx = 0;

        BOTable tbl1 = SubTable("ES_Tmp");
        // RtId, RtNo and RtName are written together with the values captured at load time
        // (RtId_0, RtNo_0, Name_0). For RtNo and RtName, the current values come from bo.No and
        // bo.Name.
        tbl1.SetFldValue("RtId", bo.RtId, bo.RtId_0, idx);
        tbl1.SetFldValue("ObjId", bo.ObjId, idx);
        tbl1.SetFldValue("RtNo", bo.No, bo.RtNo_0, idx);
        tbl1.SetFldValue("RtName", bo.Name, bo.Name_0, idx);
        tbl1.SetFldValue("State", bo.State, idx);
        tbl1.SetFldValue("ClassId", bo.ClassId, idx);
        tbl1.SetFldValue("QryOnly", bo.QryOnly ? 1 : 0, idx);

        tbl1.SetFldValue("ProtectType", bo.Prop.ProtectType, idx);
        tbl1.SetFldValue("RtPwd", bo.Prop.ProtectPwdEncrypted, idx);

        tbl1.SetFldValue("IfLockByExp", bo.IfLockByExp ? 1 : 0, idx);
        tbl1.SetFldValue("LockExpText", bo.LockExpText, idx);
        tbl1.SetFldValue("LockExpSpec", bo.LockExpSpec, idx);
        tbl1.SetFldValue("LockDependDate", bo.LockExpDependDate ? 1 : 0, idx);
        tbl1.SetFldValue("IfMakeWeb", bo.Prop.MakeWeb ? 1 : 0, idx);
        // With IsUploadOperVer, the text Ver+1 is passed with state plainText instead of as a
        // value. This bases the new version on the stored column rather than on bo.Version.
        if (IsUploadOperVer)
        {
            tbl1.SetFldValue("Ver", "Ver+1", idx, false, null, Enum_FldValueState.plainText);
        }
        else
        {
            tbl1.SetFldValue("Ver", bo.Version, idx);
        }
        tbl1.SetFldValue("IndexType", bo.IndexType, idx);
        tbl1.SetFldValue("IndexDesc", bo.IndexDesc, idx);
        tbl1.SetFldValue("IndexSpec", bo.IndexSpec, idx);

        tbl1.SetFldValue("HasNoticeExp", bo.HasNoticeExp ? 1 : 0, idx);

        tbl1.SetFldValue("FileFormat", bo.FileFormat, idx);
        tbl1.SetFldValue("IsCaxForm", bo.IsCaxForm ? 1 : 0, idx);
        tbl1.SetFldValue("IfLockDeleteByExp", bo.IfLockDeleteByExp ? 1 : 0, idx);

        tbl1.SetFldValue("LockDeleteExpText", bo.LockDeleteExpText, idx);
        tbl1.SetFldValue("LockDeleteExpSpec", bo.LockDeleteExpSpec, idx);
        tbl1.SetFldValue("LockDeleteDependDate", bo.LockDeleteExpDependDate ? 1 : 0, idx);

        tbl1.SetFldValue("OrdNum", bo.OrdNum, idx);

        tbl1.SetFldValue("LockDts", bo.LockDts, idx);
        tbl1.SetFldValue("LockJoinCond", bo.LockJoinCond, idx);
        tbl1.SetFldValue("LockDeleteDts", bo.LockDeleteDts, idx);
        tbl1.SetFldValue("LockDeleteJoinCond", bo.LockDeleteJoinCond, idx);

        // UpdTime is set by the table helper to the current time on every save, whatever changed.
        tbl1.SetFldValueCurrentTime("UpdTime", idx);

        tbl1.SetFldValue("IfHidByExp", bo.IfHidByExp ? 1 : 0, idx);
        tbl1.SetFldValue("HidExpText", bo.HidExpText, idx);
        tbl1.SetFldValue("HidExpSpec", bo.HidExpSpec, idx);
        tbl1.SetFldValue("HidDependDate", bo.HidExpDependDate ? 1 : 0, idx);
        tbl1.SetFldValue("HidDts", bo.HidDts, idx);
        tbl1.SetFldValue("HidJoinCond", bo.HidJoinCond, idx);

        // sRtFileContent is passed through to SetTmpAdd_1. An empty string means the stored
        // template file is not written.
        SetTmpAdd_1(bo, sRtFileContent);
        SetPropValues(bo);

        SetCaxPropValues(bo);

    }

    /// <summary>
    /// Fills row 0 of ES_TmpAdd. RtId is written with its load-time value, just as in ES_Tmp.
    /// </summary>
    private void SetTmpAdd_1(cTmp bo, string sRtFileContent)
    {
        int idx = 0;
        BOTable tbl = SubTable("ES_TmpAdd");
        tbl.SetFldValue("RtId", bo.RtId, bo.RtId_0, idx);
        // The isNull state sets Css to null, and the empty string passed as the value is not what
        // gets stored.
        tbl.SetFldValue("Css", "", idx, false, null, Enum_FldValueState.isNull);
        if (!string.IsNullOrEmpty(sRtFileContent))
        {
            // The file content goes in as the fifth argument while the value argument is left
            // empty. TmpFile is only set when content was supplied.
            tbl.SetFldValue("TmpFile", "", idx, false, sRtFileContent);
        }

    }    
}
