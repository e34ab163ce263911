/*
 * Stores Excel template (cTmp) definitions in the ES_ tables through cBORepo sub-tables. Add
 * creates a template, UpdateProp rewrites its properties together with ACL, rule and index data
 * references, watermark, mobile function entry and lock triggers, and SaveFile, SaveSheets and
 * SaveCss store the workbook file, the sheet layout and the style text. Each public write stages
 * field values on row 0, or one row per sheet, of a BOTable. It then opens a transaction with
 * BeginTrans(ref trans), pushes rows with Add, Update, Update2DB or Add2DB, commits, and calls
 * EndTrans(trans) in finally. SaveSheets can join an outside accessor's transaction, and SaveFile
 * calls it while its own transaction is open.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Text.RegularExpressions;

/// <summary>
/// Excel模板类(for c#)
/// </summary>

public partial class cTmpRepo:cBORepo
{
    // The reference helper that Connect joins to this repository's connection and transaction (cTmpRepo.cs).
    ESDataRef dataRefMgr => Helper;

    /// <summary>
    /// Copies the settings of x.Prop into row 0 of the ES_TmpProp sub-table without touching the
    /// database; booleans become 1 or 0, PromptPrint, TimingSaveIntervalUnit and
    /// WorkSectionPromptUseType are cast to int, and ExportFileType, TimingSaveInterval,
    /// PrintTimes, the AutoFill ids, WaterMarkingUseType and WorkSectionPromptStyle are passed as
    /// they are.
    /// </summary>
    void SetPropValues(cTmp x)
    {
        // i stays 0 throughout, so all properties fill a single row.
        int i = 0;
        cTmpProp prop = x.Prop;

        BOTable tbProp = this.SubTable("ES_TmpProp");
        // RtId is the only field given both the current id and the original x.RtId_0 through the
        // key-style overload; every other field uses the overload that takes just a value and a
        // row.
        tbProp.SetFldValue("RtId", x.RtId, x.RtId_0, i, null, Enum_FldValueState.normal, true);
        tbProp.SetFldValue("SelLockedCell", prop.SelLockedCell ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("LockFormula", prop.LockFormula ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("NoPaste", prop.NoPaste ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("PasteVOnly", prop.PasteVOnly ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("CheckValid", prop.CheckValid ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("CheckDataType", prop.CheckDataType ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("SaveFile", prop.SaveFile ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("PopWinOnSave", prop.PopWinOnSave ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("PromptNext", prop.PromptNext ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("PromptNextSilent", prop.PromptNextSilent ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("PromptPrint", (int)prop.PromptPrint, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("WebFillable", prop.WebFillable ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("CanDownload", prop.CanDownload ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("NoSaveNoPrint", prop.NoSaveNoPrint ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("QrySaveLocal", prop.QrySaveLocal ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("QryClosePromptSave", prop.QryClosePromptSave ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("SetFormat", prop.SetFormat ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("LocalUnprotect", prop.LocalUnprotect ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("CloseAfterSave", prop.CloseAfterSave ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("NoPromptAfterSave", prop.NoPromptAfterSave ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("MakeThumbnail", prop.MakeThumbnail ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("IgnoreFile", prop.IgnoreFile ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("PopMsgBoxOnClose", prop.PopMsgBoxOnClose ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("DisableExlEventWhenGetFinger", prop.DisableExlEventWhenGetFinger ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("DisableExlEventWhenStdListFill", prop.DisableExlEventWhenStdListFill ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("ProtectOnOpen", prop.ProtectOnOpen ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("ExportFileType", prop.ExportFileType, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("CalculationFormula", prop.CalculationFormula ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("CalculationFormulaUpd", prop.CalculationFormulaUpd ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("TimingSave", prop.TimingSave ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("TimingSaveInterval", prop.TimingSaveInterval, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("TimingSaveIntervalUnit", (int)prop.TimingSaveIntervalUnit, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("InheritNFS", prop.InheritNFS ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("SaveFileInNFS", prop.SaveFileInNFS ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("UseWfPrintRead", prop.UseWfPrintRead ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("PrintTimes", prop.PrintTimes, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("ProtectOnExport", prop.ProtectOnExport ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("ProtectOnExportChg", prop.ProtectOnExportChg ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("AllowSysCol", prop.AllowSysCol ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("MergeLink", prop.MergeLink ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("RuleCycle", prop.RuleCycle ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("ForbiddenCopyNew", prop.ForbiddenCopyNew ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("AutoSaveFillRtfIds", prop.AutoSaveFillRtfIds, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("AutoFillRtfId", prop.AutoFillRtfId, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("WaterMarkingUseType", prop.WaterMarkingUseType, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("ExportSysCol", prop.ExportSysCol ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("EnableShareDoc", prop.EnableShareDoc ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("LockSyncData", prop.LockSyncData ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("ThumbShowInGrid", prop.ThumbShowInGrid ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("MouseEnterShowPic", prop.MouseEnterShowPic ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("RelDocSelfDel", prop.RelDocSelfDel ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("RelDocAdminDel", prop.RelDocAdminDel ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("PasteKeepFormula", prop.PasteKeepFormula ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("ShowRelDocMark", prop.ShowRelDocMark ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("ForbiddenSearch", prop.ForbiddenSearch ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("UsePicObj", prop.UsePicObj ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("RestoreAutoFilter", prop.RestoreAutoFilter ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("NoSaveNoExport", prop.NoSaveNoExport ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("WebFormCenter", prop.WebFormCenter ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("CustomOrd", prop.CustomOrd ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("WorkSectionPromptUseType", (int)prop.WorkSectionPromptUseType, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbProp.SetFldValue("WorkSectionPromptStyle", prop.WorkSectionPromptStyle, i, false, null, Enum_FldValueState.normal, true, false, true);
    }

    /// <summary>
    /// Stages x.CaxProp on row 0 of ES_TMP_CAXPROP, keyed by RT_ID with the current and original
    /// ids; this table uses upper-case column names, so new fields must follow its naming rather
    /// than ES_TmpProp's. UpdateProp saves this table only when withCaxProp is true.
    /// </summary>
    void SetCaxPropValues(cTmp x)
    {
        int i = 0;
        cTmpCaxProp prop = x.CaxProp;

        BOTable tbCaxProp = this.SubTable("ES_TMP_CAXPROP");
        tbCaxProp.SetFldValue("RT_ID", x.RtId, x.RtId_0, i, null, Enum_FldValueState.normal, true);
        tbCaxProp.SetFldValue("BIND_CAXDOCTYPE", prop.BindDocType, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbCaxProp.SetFldValue("OP", prop.Op, i, false, null, Enum_FldValueState.normal, true, false, true);
        tbCaxProp.SetFldValue("DOC_MATCH", prop.DocMatch, i, false, null, Enum_FldValueState.normal, true, false, true);
    }

    /// <summary>
    /// Stages one ES_TmpSheet row per entry of x.Sheets, with the loop index doubling as the row
    /// number, so sheet 0 goes to row 0 and sheet 1 to row 1; each row repeats the template RtId.
    /// With no sheets nothing is staged. SaveSheets inserts these rows after deleting the old ones.
    /// </summary>
    void SetSheetValues(cTmp x)
    {
        BOTable tbSheet = this.SubTable("ES_TmpSheet");
        cTmpSheet xSheet = null;
        for (int i = 0; i < x.Sheets.Count; i++)
        {
            xSheet = x.Sheets.Item(i);
            tbSheet.SetFldValue("RtId", x.RtId, x.RtId_0, i, null, Enum_FldValueState.normal, true, false);
            tbSheet.SetFldValue("SheetId", xSheet.Id, i, false, null, Enum_FldValueState.normal, true, false, true);
            tbSheet.SetFldValue("SheetNo", xSheet.No, i, false, null, Enum_FldValueState.normal, true, false, true);
            tbSheet.SetFldValue("SheetName", xSheet.Name, i, false, null, Enum_FldValueState.normal, true, false, true);
            tbSheet.SetFldValue("R1", xSheet.R1, i, false, null, Enum_FldValueState.normal, true, false, true);
            tbSheet.SetFldValue("C1", xSheet.C1, i, false, null, Enum_FldValueState.normal, true, false, true);
            tbSheet.SetFldValue("Rn", xSheet.Rn, i, false, null, Enum_FldValueState.normal, true, false, true);
            tbSheet.SetFldValue("Cn", xSheet.Cn, i, false, null, Enum_FldValueState.normal, true, false, true);
            tbSheet.SetFldValue("IfProtect", xSheet.IfProtect ? 1 : 0, i, false, null, Enum_FldValueState.normal, true, false, true);
        }
    }

    /// <summary>
    /// Creates a template record. It assigns a fresh id, a default index spec, a design ACL entry
    /// for the logged-in user and, when dftProp is true, a set of default properties. It then
    /// inserts the ES_TmpAdd and ES_TmpProp rows in one transaction and logs the action on success.
    /// The caller's object receives the new RtId and defaults. There is no catch, so exceptions
    /// from SaveTmp or the insert reach the caller after EndTrans runs.
    /// </summary>
    public bool Add(ref cTmp x,string fileName, bool dftProp = true)
    {
        bool trans = false;

        // The id is one value drawn from the SysIdTmpId sequence with ".1" appended, so a sequence
        // value of 1024 gives RtId "1024.1".
        try
        {
            //Id、dft的值赋上
            x.RtId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdTmpId, 1).ToString() + ".1";
            // This default index spec is what UpdateProp later scans with fixShtAndColRegex to
            // build the summary data reference.
            x.IndexSpec = "<{vDate}>,<{vDept}>,<{vUserName}>";

            // The creator gets a design ACL entry with all four rights (Dgn, Map, Qry, Rewrite)
            // set, filled from the current login.
            cBODesignAci bodUser = new cBODesignAci();
            bodUser.DesignerId = m_oConnState.loginInfo.userId;
            bodUser.DesignerName = m_oConnState.loginInfo.userName;
            bodUser.Dgn = true;
            bodUser.Map = true;
            bodUser.Qry = true;
            bodUser.Rewrite = true;
            x.DesignAcl.Add(bodUser);

            // With dftProp true these flags are switched on and WorkSectionPromptUseType is set to
            // system before saving; with false, x.Prop is saved with whatever values the caller
            // left in it.
            if (dftProp)
            {
                //这两个默认属性发布，兼容原来
                x.Prop.LockFormula = true;
                x.Prop.ProtectOnOpen = true;

                x.Prop.PromptNext = true;
                x.Prop.SetFormat = true;

                x.Prop.DisableExlEventWhenGetFinger = true;
                x.Prop.DisableExlEventWhenStdListFill = true;

                x.Prop.ProtectOnExport = true;
                x.Prop.ProtectOnExportChg = true;

                x.Prop.MergeLink = true;
                x.Prop.ExportSysCol = true;

                x.Prop.WorkSectionPromptUseType = CESEnum_WorkSectionPromptUseType.system;
            }

            // SaveTmp runs before the transaction opens, so anything it prepares is in place before
            // the insert.
            SaveTmp(ref x, fileName,false);

            // From here on, EndTrans(trans) in the finally block covers every exit, including the
            // early return false when the insert fails.
            BeginTrans(ref trans);

            string tbNames = "ES_TmpAdd,ES_TmpProp";
            // The sub-tables named in tbNames go to this.Add; on failure false is returned before
            // CommitTrans runs.
            if (!this.Add(true, tbNames, true))
            {
                return false;
            }

            bool re = this.CommitTrans(ref trans);

            // The log is written only after a successful commit; 52836 serves as both the log
            // state and the message id given to GetErrMsg with the template name, and LogAction's
            // result does not change the return value.
            if (re)  //记日志
            {
                int logState = 52836;
                int errId = 52836;
                this.LogAction(logState, this.GetErrMsg(errId, x.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, "");
            }
            return re;
        }
        finally
        {
            this.EndTrans(trans);
        }
    }

    /// <summary>
    /// Stores the workbook file, the sheet layout, or both, for an existing template and bumps its
    /// version in one transaction. fileName is a path whose contents go into the TmpFile blob;
    /// shXml is the sheet XML handed to SaveSheets. compatibleDownward reaches ES_Tmp.FileFormat
    /// only through SaveSheets, so it has effect only when shXml is given.
    /// </summary>
    public bool SaveFile(string rtId, string fileName,string shXml, CESEnum_fileFormat compatibleDownward = CESEnum_fileFormat.xls)
    {
        // With neither a file nor sheet XML there is nothing to store, so true is returned without
        // opening a transaction or incrementing the version.
        if (string.IsNullOrEmpty(fileName) && string.IsNullOrEmpty(shXml))
        {
            return true;
        }
        this.ClearValues();

        bool trans =false;

        try
        {
            this.BeginTrans(ref trans);

            if (!string.IsNullOrEmpty(fileName))
            {
                BOTable tbExlTmp = this.SubTable("ES_TmpAdd");
                tbExlTmp.ClearValues();
                // RtId gets the same value as current and original, and the Update2DB below is
                // limited to the TmpFile column, so no other column of the row is written.
                tbExlTmp.SetFldValue("RtId", rtId, rtId, 0, null, Enum_FldValueState.normal, true, false); 

                //直接从文件上传
                tbExlTmp.SetFldBlob("TmpFile", fileName, 0);

                // A failed blob update goes to ThrowError with the table's error info; the catch
                // blocks below record any exception through SetErr and return false.
                if (!tbExlTmp.Update2DB(-1, "", "TmpFile"))
                {
                    this.ThrowError(tbExlTmp.ErrInfo);
                }
            }

            // SaveSheets runs while this method's transaction is open, begins its own and records
            // its own errors, so its false is returned as is and the finally block ends this
            // transaction without CommitTrans having run.
            if (!string.IsNullOrEmpty(shXml) && !this.SaveSheets(rtId, shXml,compatibleDownward))
            {
                return false;
            }

            // IncrementVer is reached for every save that got this far, whether the file, the
            // sheets or both were written.
            if (!this.IncrementVer(rtId))
            {
                return false;
            }

            return this.CommitTrans(ref trans);
        }
        catch (ESCustomedException e)
        {
            // An ESCustomedException is passed whole to SetErr; any other exception is wrapped as
            // a Customed error carrying its message.
            this.SetErr(e);
            return false;
        }
        catch (Exception e)
        {
            this.SetErr("Error in cTmp.SaveFile: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(trans);
        }
    }

    /// <summary>
    /// Replaces a template's sheet list from shXml. It writes the protection type and file format
    /// to ES_Tmp, forces four properties off under logic protection, deletes every existing
    /// ES_TmpSheet row for rtId and inserts one row per parsed sheet. When dba is given, the
    /// repository joins that accessor's transaction before beginning its own. Errors are recorded
    /// with SetErr and reported as false, not thrown.
    /// </summary>
    internal bool SaveSheets(string rtId, string shXml, CESEnum_fileFormat compatibleDownward = CESEnum_fileFormat.xls, CLDBCommon.IDBAccessor dba = null)
    {
        this.ClearValues();

        // A scratch cTmp with RtId and RtId_0 both set to rtId carries the parsed sheets, so the
        // rows SetSheetValues stages have matching current and original keys.
        cTmp x = new cTmp();
        x.RtId = rtId;
        x.RtId_0 = rtId;
        x.Sheets.FromXml(shXml);

        if(dba != null)
        {
            this.JoinTrans(dba);
        }

        bool trans = false;

        try
        {
            this.BeginTrans(ref trans);

            BOTable tb = this.SubTable("ES_Tmp");
            tb.SetFldValue("RtId", rtId, rtId, 0, null, Enum_FldValueState.normal, true, false);
            // Update2DB writes only ProtectType and FileFormat, so the other ES_Tmp columns of the
            // row keep their stored values.
            tb.SetFldValue("ProtectType", (int)x.Sheets.ProtectType, 0, false, null, Enum_FldValueState.normal, true, false, true);
            tb.SetFldValue("FileFormat", (int)compatibleDownward, 0, false, null, Enum_FldValueState.normal, true, false, true);
            if (!tb.Update2DB(-1, "", "ProtectType,FileFormat"))
            {
                this.ThrowError(tb.ErrInfo);
            }

            // Under logic protection (no sheet protected in Excel) the four settings below are forced off in the stored
            // properties, whatever the template itself asked for. Saving sheets can therefore
            // overwrite values that UpdateProp wrote earlier.
            if (x.Sheets.ProtectType == CESEnum_ProtectType.noProtect) //逻辑保护时，强制将以下定义的属性置为false
            {
                tb = this.SubTable("ES_TmpProp");
                tb.SetFldValue("RtId", rtId, rtId, 0, null, Enum_FldValueState.normal, true, false);
                tb.SetFldValue("LockFormula", 0, 0, false, null, Enum_FldValueState.normal, true, false, true);
                tb.SetFldValue("CalculationFormula", 0, 0, false, null, Enum_FldValueState.normal, true, false, true);
                tb.SetFldValue("CalculationFormulaUpd", 0, 0, false, null, Enum_FldValueState.normal, true, false, true);
                tb.SetFldValue("SetFormat", 0, 0, false, null, Enum_FldValueState.normal, true, false, true);
                if (!tb.Update2DB(-1, "", "LockFormula,CalculationFormula,CalculationFormulaUpd,SetFormat"))
                {
                    this.ThrowError(tb.ErrInfo);
                }
            }

            // Delete-then-insert: every ES_TmpSheet row whose RtId equals rtId is removed before
            // the new rows are staged, so sheets absent from shXml do not survive the save.
            tb = this.SubTable("ES_TmpSheet");
            tb.SetFilter("RtId", rtId, "=", null, false);
            if (!tb.Delete(true, 0, -1))
            {
                this.ThrowError(tb.ErrInfo);
            }
            this.SetSheetValues(x);
            // Add2DB inserts the rows SetSheetValues staged; a failed delete or insert goes to
            // ThrowError before CommitTrans is reached.
            if (!tb.Add2DB(-1, "", false, -1, false, true))
            {
                this.ThrowError(tb.ErrInfo);
            }

            return this.CommitTrans(ref trans);
        }
        catch (ESCustomedException e)
        {
            this.SetErr(e);
            return false;
        }
        catch (Exception e)
        {
            this.SetErr("Error in cTmp.SaveFile: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(trans);
        }
    }

    /// <summary>
    /// Writes css into the Css blob of the template's ES_TmpAdd row, changing only that column.
    /// Values are staged before BeginTrans. If Update2DB fails, false is returned with no SetErr
    /// call here, and any exception becomes a Customed error.
    /// </summary>
    public bool SaveCss(string rtId, string css)
    {
        BOTable tbExlTmp = this.SubTable("ES_TmpAdd");
        tbExlTmp.ClearValues();
        //不要切换到主表。添加时主表没保存，没有归属感。
        tbExlTmp.SetFldValue("RtId", rtId, rtId, 0, null, Enum_FldValueState.normal, true, false);
        tbExlTmp.SetFldBlob("Css", css);

        bool trans = false;
        try
        {
            this.BeginTrans(ref trans);

            if (!tbExlTmp.Update2DB(-1, "", "Css"))
            {
                return false;
            }

            return this.CommitTrans(ref trans);
        }
        catch (Exception e)
        {
            this.SetErr("Error in cTmp.SaveCss: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(trans);
        }
    }

    /// <summary>
    /// Reads the Css blob of the template's ES_TmpAdd row. An empty string comes back both when the
    /// read fails, with an error set through SetErr, and when no row matches rtId, with no error
    /// set, so callers can tell these apart only through the error info.
    /// </summary>
    public string GetCss(string rtId,bool withPic = false)
    {
        // Outside app 3 the read is timed; "a" is returned when its counter is not found.
        if(m_oConnState.loginInfo.appNo != 3)
        {
            // Count takes the connection state by ref along with the database, template id and
            // user id, and its int result is the handle passed to Stop.
            int tmpAcl = PerFormance.Count(ref this.m_oConnState, this.m_oConnState.db, rtId, this.m_oConnState.loginInfo.userId);
            if (!PerFormance.Stop(this.m_oConnState.db, tmpAcl))
            {
                return "a";
            }
        }

        BOTable tbExlTmp = this.SubTable("ES_TmpAdd");
        tbExlTmp.ClearValuesAndFilter();
        tbExlTmp.SetFilter("RtId", rtId, "=", null, false);
        // GetOne fetches only the Css field of the row filtered by RtId.
        if (!tbExlTmp.GetOne("Css", false))
        {
            this.SetErr(tbExlTmp.ErrInfo);
            return "";
        }
        if (tbExlTmp.RecordNum == 0)
        {
            return "";
        }

        if(withPic)
        {
            // With withPic set, MoveTmpPics(rtId) is called before the style text is returned.
            this.MoveTmpPics(rtId);
        }

        // Row 0 is the single row GetOne read.
        return tbExlTmp.GetFldSource("Css", 0);
    }

    /// <summary>
    /// Sets only the IfMakeWeb flag (1 or 0) of the ES_Tmp row for rtId in its own transaction; a
    /// failed update returns false with no SetErr call here.
    /// </summary>
    public bool UpdatePropMakeWeb(string rtId, bool makeWeb)
    {
        BOTable tb = this.SubTable("ES_Tmp");
        tb.ClearValues();
        tb.SetFldValue("RtId", rtId,rtId, 0, null, Enum_FldValueState.normal, true, false);
        tb.SetFldValue("IfMakeWeb", makeWeb ? 1 : 0, 0, false, null, Enum_FldValueState.normal, true, false, true);

        bool trans = false;

        try
        {
            this.BeginTrans(ref trans);

            if (!tb.Update2DB(-1, "", "IfMakeWeb"))
            {
                return false;
            }

            return this.CommitTrans(ref trans);
        }
        catch (Exception e)
        {
            this.SetErr("Error in cTmp.UpdatePropMakeWeb: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(trans);
        }
    }
    /// <summary>
    /// Saves a template's properties and the data hung on them in one transaction: the ES_Tmp and
    /// ES_TmpProp rows and, optionally, ACL tables, CAX properties and the mobile function entry.
    /// It then rebuilds watermark rows, data references and lock, delete and hide triggers. Rule
    /// and ACL relations are parsed and SaveTmp runs before the transaction opens; data references
    /// and triggers are written after the table update and before commit. On success x is refreshed
    /// from the database; any exception becomes a Customed error and false.
    /// </summary>
    public bool UpdateProp(ref cTmp x,bool withAcl = true,bool withCaxProp = false,bool updBlob = true,bool withMbEnable = false)
    {
        // relas1 holds relations parsed from the rule expressions, one per reference type; relas2
        // holds ACL relations keyed by an int id and stays empty unless withAcl is true.
        Dictionary<Enum_DataRef_RefType, ESType_RuleRelation> relas1 = new Dictionary<Enum_DataRef_RefType, ESType_RuleRelation>();
        Dictionary<int, ESType_RuleRelation> relas2 = new Dictionary<int, ESType_RuleRelation>();

        bool trans = false;

        try
        {
            string tbNames = "ES_Tmp,ES_TmpProp";

            //注意要将related_name定义好
            this.ParseRuleExp(ref x, ref relas1);
            if (withAcl)
            {
                this.PrepareAclRelations(ref x, ref relas2);
                tbNames += ",ES_Acl,ES_AclDept";
            }

            // SaveTmp gets an empty file name and true here, where Add passes a file name and
            // false.
            SaveTmp(ref x, "", true);

            this.BeginTrans(ref trans);

            // Watermark rows with UseFor 2 for this template are deleted on every call and
            // re-added only under custom use, so moving WaterMarkingUseType away from custom
            // removes the stored watermark.
            if(!this.DeleteWaterMarking(x.RtId))
            {
                return false;
            }

            //基本设置--更多：水印
            if (x.Prop.WaterMarkingUseType == CESEnum_WaterMarkingUseType.custom)
            {
                //一个表格只允许保留一种类型的水印
                //导出水印
                x.Prop.ESWaterMarking.UseFor = CESEnum_WaterMarkingUseFor.Export;
                // The watermark is tagged for export use and given this template's id before it is
                // written.
                x.Prop.ESWaterMarking.RtId = x.RtId;
                if (!this.AddWaterMarking(x.Prop.ESWaterMarking))
                {
                    return false;
                }
            }

            //多一个属性要更新
            if (withCaxProp)
            {
                tbNames += ",ES_TMP_CAXPROP";
            }

            string names = "";
            // names stays empty when updBlob is true, so Update gets no column list; when false it
            // holds the main table's field names minus LogoImgData, so the logo image blob is left
            // out of the update.
            if (!updBlob)
            {
                names = this.MainTable.FldNames(EnumFldPrefix.none, false, false, true, false, "", false, false, true, false, false, true);
                Pubfunc.f_removeItemFromList("LogoImgData", ref names, ",");
            }

            if (!this.Update(true, tbNames, true, names))
            {
                return false;
            }

            if(withMbEnable)
            {
                // The mobile function entry is looked up by template id; FuncId 0 means none
                // exists yet, and a new one is filled in from the template, with DirectFill set
                // for query-only templates.
                MbFuncInfoRepository repos = new MbFuncInfoRepository();
                repos.Connect(this.st);
                MbFuncInfo info = repos.GetFuncInfoByLinkId(x.RtId, false);
                if (info.FuncId == 0)
                {
                    //首次启用
                    if (x.QryOnly)
                    {
                        info.DirectFill = true;
                    }
                    info.LinkId = x.RtId;
                    info.FuncName = x.Name;
                    info.FuncNo = x.No;
                    info.LinkType = 0;
                    // LinkType was set to 0 just above, so the inventory list repository gets
                    // false as its second argument; an empty list is saved and its ListId after
                    // Save becomes the function's form list.
                    MbInventoryListRepository repoIL = new MbInventoryListRepository(this.st, info.LinkType == 1);
                    MbInventoryList list = new MbInventoryList();
                    repoIL.Save(list);
                    info.FormList = list.ListId;
                }
                // Enable follows x.MbEnable on every call, for new and existing entries alike.
                info.Enable = x.MbEnable;
                //启用时如果名称有更新，需同步更新
                if (x.Name_0 != x.Name && info.FuncName == x.Name_0)
                {
                    // The function name follows a rename only while it still equals the old
                    // template name: with Name_0 "A", Name "B" and FuncName "A" it becomes "B",
                    // while a FuncName of "C" is kept.
                    info.FuncName = x.Name;
                }
                // A failed save copies the repository's error into this one and returns false
                // before any data reference is written.
                if (!repos.Save(ref info, false))
                {
                    this.SetErr(repos.ErrInfo);
                    return false;
                }
            }


            ESType_RuleRelation rela = null;

            //表格定义内容
            foreach (Enum_DataRef_RefType key in relas1.Keys)
            {
                rela = relas1[key];
                // Each rule relation is stored against the template id with an empty last
                // argument, while each ACL relation below is stored as eRefInCustomQry against its
                // own int key with the template id as last argument.
                dataRefMgr.SetDataRef(key, x.RtId, rela.RelaRtts, rela.RelaRtfs, rela.RelaDataTables, rela.RelaDataFields,"");
            }
            foreach (int key in relas2.Keys)
            {
                rela = relas2[key];
                dataRefMgr.SetDataRef(Enum_DataRef_RefType.eRefInCustomQry, key.ToString(), rela.RelaRtts, rela.RelaRtfs, rela.RelaDataTables, rela.RelaDataFields,x.RtId);
            }

            //索引
            System.Text.RegularExpressions.MatchCollection match = fixShtAndColRegex.Matches(x.IndexSpec);
            // Group 1 of each IndexSpec match is appended to RelaRtts and group 2 to RelaRtfs as
            // comma lists; because the relation is created fresh, the summary reference is set
            // even when nothing matches, carrying the relation's initial values.
            rela = new ESType_RuleRelation();
            for (int i=0; i<match.Count; i++)
            {
                Pubfunc.f_appItemToList(match[i].Groups[1].Value, ref rela.RelaRtts, ",", false);
                Pubfunc.f_appItemToList(match[i].Groups[2].Value, ref rela.RelaRtfs, ",", false);
            }
            dataRefMgr.SetDataRef(Enum_DataRef_RefType.eRefInSummary, x.RtId, rela.RelaRtts, rela.RelaRtfs, rela.RelaDataTables, rela.RelaDataFields, "");

            //数据锁定
            if(x.LockExpSpec != x.lockExpSpec)
            {
                // Each trigger is re-added only when the spec differs from its lower-case-named
                // counterpart; the last argument is 0 here, 1 for the delete constraint and 2 for
                // data hiding.
                this.AddTrigger_DependDate(x.RtId, x.LockExpSpec, x.LockExpDependDate, 0);
            }

            //删除约束
            if (x.LockDeleteExpSpec != x.lockDeleteExpSpec)
            {
                this.AddTrigger_DependDate(x.RtId, x.LockDeleteExpSpec, x.LockDeleteExpDependDate, 1);
            }

            //数据隐藏
            if (x.HidExpSpec != x.hidExpSpec)
            {
                this.AddTrigger_DependDate(x.RtId, x.HidExpSpec, x.HidExpDependDate, 2);
            }

            bool re = this.CommitTrans(ref trans);
            if (re)
            {
                // RefreshByDB_ runs only after a successful commit, so x is left as the caller
                // passed it when the save fails.
                x.RefreshByDB_();
            }
            return re;
        }
        catch (Exception e)
        {
            this.SetErr("Error in cTmp.UpdateProp: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(trans);
        }
    }

    /// <summary>
    /// Deletes the ES_TmpWaterMarking rows matching sRtId and UseFor 2. It opens no transaction of
    /// its own, so inside UpdateProp it is part of the caller's transaction. Errors are recorded
    /// with SetErr and reported as false.
    /// </summary>
    bool DeleteWaterMarking(string sRtId)
    {
        try
        {
            BOTable tb = this.SubTable("ES_TmpWaterMarking");
            tb.ClearValuesAndFilter();
            tb.SetFilter("RtId", sRtId, "=", null, false);
            tb.SetFilter("UseFor", 2, "=", null, false);
            if(!tb.Delete(true))
            {
                this.SetErr(tb.ErrInfo);
                return false;
            }

            return true;
        }
        catch(Exception e)
        {
            this.SetErr("Error in cTmp.DeleteWaterMarking: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// Stages x on row 0 through SetWaterMarkingValues and inserts it; the Add2DB result is
    /// returned as is, with no SetErr call on failure.
    /// </summary>
    private bool AddWaterMarking(ESWaterMarking x)
    {
        try
        {
            BOTable tb = this.SubTable("ES_TmpWaterMarking");
            tb.ClearValuesAndFilter();
            this.SetWaterMarkingValues(x);

            return tb.Add2DB();
        }
        catch(Exception e)
        {
            this.SetErr("Error in cTmp.AddWaterMarking: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// Writes one watermark's settings into a row of ES_TmpWaterMarking. RtId (with x._RtId as
    /// original), SheetId 0 and UseFor go through the key-style overload with both values, and the
    /// font colour is stored as its ARGB int.
    /// </summary>
    private void SetWaterMarkingValues(ESWaterMarking x, int row = 0)
    {
        BOTable tb = this.SubTable("ES_TmpWaterMarking");
        tb.SetFldValue("RtId", x.RtId, x._RtId, row, null, Enum_FldValueState.normal, true, false);
        tb.SetFldValue("SheetId", 0, 0, row, null, Enum_FldValueState.normal, true, false);
        tb.SetFldValue("WaterMarkingStyle", x.WaterMarking.Type, row, false, null, Enum_FldValueState.normal, true, false, true);
        tb.SetFldValue("WaterMarkingContent", x.WaterMarking.Word, row, false, null, Enum_FldValueState.normal, true, false, true);
        tb.SetFldValue("WaterMarkingFontName", x.WaterMarking.FontName, row, false, null, Enum_FldValueState.normal, true, false, true);
        tb.SetFldValue("WaterMarkingFontSize", x.WaterMarking.FontSize, row, false, null, Enum_FldValueState.normal, true, false, true);
        tb.SetFldValue("WaterMarkingFontColor", x.WaterMarking.FontColor.ToArgb(), row, false, null, Enum_FldValueState.normal, true, false, true);
        tb.SetFldValue("WaterMarkingAngle", x.WaterMarking.Angle, row, false, null, Enum_FldValueState.normal, true, false, true);
        // The image is stored as a Base64 blob from BitmapToBase64 in its own format; an empty
        // result or a missing image stores the isNull state instead. The bitmap is disposed once
        // converted, so x.WaterMarking.Image must not be used after this call.
        if (x.WaterMarking.Image != null)
        {
            string imgStr = ESWaterMarking.BitmapToBase64(x.WaterMarking.Image ,x.WaterMarking.ImageFormat);
            if (string.IsNullOrEmpty(imgStr))
            {
                tb.SetFldValue("WaterMarkingImage", null, row, false, null, Enum_FldValueState.isNull, true, false, true);
            }
            else
            {
                tb.SetFldBlob("WaterMarkingImage", imgStr, row);
            }

            x.WaterMarking.Image.Dispose();
        }
        else
        {
            tb.SetFldValue("WaterMarkingImage", null, row, false, null, Enum_FldValueState.isNull, true, false, true);
        }
        tb.SetFldValue("WaterMarkingImageFormat", x.WaterMarking.ImageFormat, row, false, null, Enum_FldValueState.normal, true, false, true);
        tb.SetFldValue("WaterMarkingOpacity", x.WaterMarking.Opacity, row, false, null, Enum_FldValueState.normal, true, false, true);
        tb.SetFldValue("WaterMarkingPosition", x.WaterMarking.Position, row, false, null, Enum_FldValueState.normal, true, false, true);
        tb.SetFldValue("UseFor", (int)x.UseFor, (int)x.UseFor, row, null, Enum_FldValueState.normal, true, false);
        tb.SetFldValue("ImgWidth", x.WaterMarking.ImgWidth, row, false, null, Enum_FldValueState.normal, true, false, true);
        tb.SetFldValue("ImgHeight", x.WaterMarking.ImgHeight, row, false, null, Enum_FldValueState.normal, true, false, true);
    }

    /// <summary>
    /// Calls UpdateProp with withCaxProp and updBlob fixed to true, so the ES_TMP_CAXPROP row and
    /// the blob fields are saved on every call.
    /// </summary>
    public bool UpdateProp_CS(ref cTmp x,bool withAcl = true,bool withMbEnable = false)
    {
        return this.UpdateProp(ref x, withAcl, true, true,withMbEnable);
    }

}
