/*
 * Imports templates from XML and maintains their stored pieces in the repository tables: sheets,
 * protection, picture blobs, access lists, ordering, version and dependency lookups. FromXml reads
 * the template's attributes into a cTmp, then adds the record if it has no RtId and saves its
 * properties. FromXml_WaterMarking then parses the nested watermark XML and saves it against that
 * same RtId. Writes run inside BeginTrans and CommitTrans, and each finally calls EndTrans with
 * the same flag that BeginTrans set. Failures are reported either by a false return with SetErr,
 * or by an exception raised through ThrowError.
 */
using System;
using System.Linq;
using CLDBCommon;
using System.Xml;
using Newtonsoft.Json;

public partial class cTmpRepo : cBORepo
{
    /// <summary>
    /// Fills x from tmpNode attributes and then adds the template if it is new and saves its
    /// properties, all in one transaction. Flags are stored as integers, and only the value 1 reads
    /// as true, so an attribute of 2 gives false. Most missing attributes default to 0 or empty.
    /// Some default to 1 or 2 instead: fileFormat, DisableExlEventWhenStdListFill, ExportSysCol and
    /// RestoreAutoFilter default to 1, and WorkSectionPromptUseType defaults to 2. Returns false
    /// when Add, UpdateProp or the commit fails, or when any exception is caught.
    /// </summary>
    public bool FromXml(XmlElement tmpNode, string tmpFolder, ref cTmp x)
    {
        //id
        x.Name = Pubfunc.getNodeAttr(tmpNode, "rtName","");
        x.No = Pubfunc.getNodeAttr(tmpNode, "rtNo", "");
        x.QryOnly = Pubfunc.getNodeAttr(tmpNode, "QryOnly",0) == 1;
        x.FileFormat = Pubfunc.getNodeAttr(tmpNode, "fileFormat", 1);
        // This value is replaced further down whenever ClassFullName is present, so the class name
        // wins over the numeric id.
        x.ClassId = Pubfunc.getNodeAttr(tmpNode, "classId",0);
        x.LockDts = Pubfunc.getNodeAttr(tmpNode, "LockDts", "");
        x.LockDeleteDts = Pubfunc.getNodeAttr(tmpNode, "LockDeleteDts", "");
        x.HidDts = Pubfunc.getNodeAttr(tmpNode, "HidDts", "");

        #region prop
        x.Prop.SelLockedCell = Pubfunc.getNodeAttr(tmpNode, "SelLockedCell", 0) == 1;
        x.Prop.LockFormula = Pubfunc.getNodeAttr(tmpNode, "LockFormula", 0) == 1;
        x.Prop.NoPaste = Pubfunc.getNodeAttr(tmpNode, "NoPaste", 0) == 1;
        x.Prop.PasteVOnly = Pubfunc.getNodeAttr(tmpNode, "PasteVOnly", 0) == 1;
        x.Prop.CheckValid = Pubfunc.getNodeAttr(tmpNode, "CheckValid", 0) == 1;
        x.Prop.CheckDataType = Pubfunc.getNodeAttr(tmpNode, "CheckDataType", 0) == 1;
        x.Prop.SaveFile = Pubfunc.getNodeAttr(tmpNode, "saveFile", 0) == 1;
        x.Prop.PopWinOnSave = Pubfunc.getNodeAttr(tmpNode, "PopWinOnSave", 0) == 1;
        x.Prop.PromptNext = Pubfunc.getNodeAttr(tmpNode, "PromptNext", 0) == 1;
        x.Prop.PromptNextSilent = Pubfunc.getNodeAttr(tmpNode, "PromptNextSilent", 0) == 1;
        x.Prop.PromptPrint = (CESEnum_PromptPrint)Pubfunc.getNodeAttr(tmpNode, "PromptPrint", 0);
        x.Prop.WebFillable = Pubfunc.getNodeAttr(tmpNode, "WebFillable", 0) == 1;
        x.Prop.CanDownload = Pubfunc.getNodeAttr(tmpNode, "canDownLoad", 0) == 1;
        x.Prop.MakeWeb = Pubfunc.getNodeAttr(tmpNode, "makeWeb", 0) == 1;
        x.Prop.ProtectType = (CESEnum_ProtectType)Pubfunc.getNodeAttr(tmpNode, "protectType", 0);
        x.Prop.ProtectPwd = Pubfunc.getNodeAttr(tmpNode, "protectPwd", "");
        x.Prop.NoSaveNoPrint = Pubfunc.getNodeAttr(tmpNode, "noSaveNoPrint", 0) == 1;
        // Assigned on x itself, not on x.Prop, even though it sits among the property reads; the
        // class lookup below reads it from x.
        x.ClassFullName = Pubfunc.getNodeAttr(tmpNode, "ClassFullName", "");
        x.Prop.QrySaveLocal = Pubfunc.getNodeAttr(tmpNode, "qrySaveLocal", 0) == 1;
        x.Prop.QryClosePromptSave = Pubfunc.getNodeAttr(tmpNode, "qryClosePromptSave", 0) == 1;
        x.Prop.LocalUnprotect = Pubfunc.getNodeAttr(tmpNode, "localUnprotect", 0) == 1;
        x.Prop.SetFormat = Pubfunc.getNodeAttr(tmpNode, "setFormat", 0) == 1;
        x.Prop.MakeThumbnail = Pubfunc.getNodeAttr(tmpNode,"makeThumbnail",0) == 1;
        x.Prop.IgnoreFile = Pubfunc.getNodeAttr(tmpNode, "ignoreFile", 0) == 1;
        x.Prop.PopMsgBoxOnClose = Pubfunc.getNodeAttr(tmpNode, "PopMsgBoxOnClose",0) == 1;
        x.Prop.ProtectOnOpen = Pubfunc.getNodeAttr(tmpNode, "ProtectOnOpen", 0) == 1;
        x.Prop.DisableExlEventWhenGetFinger = Pubfunc.getNodeAttr(tmpNode, "DisableExlEventWhenGetFinger", 0) == 1;
        x.Prop.DisableExlEventWhenStdListFill = Pubfunc.getNodeAttr(tmpNode, "DisableExlEventWhenStdListFill", 1) == 1;
        x.Prop.CalculationFormula = Pubfunc.getNodeAttr(tmpNode, "CalculationFormula", 0) == 1;
        x.Prop.CalculationFormulaUpd = Pubfunc.getNodeAttr(tmpNode, "CalculationFormulaUpd", 0) == 1;
        x.Prop.ExportFileType = (CESEnum_ExportFileType)Pubfunc.getNodeAttr(tmpNode, "ExportFileType", 0);
        x.Prop.TimingSave = Pubfunc.getNodeAttr(tmpNode, "TimingSave", 0) == 1;
        x.Prop.TimingSaveInterval = Pubfunc.getNodeAttr(tmpNode, "TimingSaveInterval", 0);
        x.Prop.TimingSaveIntervalUnit = (CESEnum_TimeUnit)Pubfunc.getNodeAttr(tmpNode, "TimingSaveIntervalUnit", 0);
        x.Prop.InheritNFS = Pubfunc.getNodeAttr(tmpNode, "InheritNFS", 0) == 1;
        x.Prop.SaveFileInNFS = Pubfunc.getNodeAttr(tmpNode, "SaveFileInNFS", 0) == 1;
        x.Prop.UseWfPrintRead = Pubfunc.getNodeAttr(tmpNode, "UseWfPrintRead", 0) == 1;
        x.Prop.PrintTimes = Pubfunc.getNodeAttr(tmpNode, "PrintTimes", 0);
        x.Prop.ProtectOnExport = Pubfunc.getNodeAttr(tmpNode, "ProtectOnExport", 0) == 1;
        x.Prop.ProtectOnExportChg = Pubfunc.getNodeAttr(tmpNode, "ProtectOnExportChg", 0) == 1;
        x.Prop.AllowSysCol = Pubfunc.getNodeAttr(tmpNode, "AllowSysCol", 0) == 1;
        x.Prop.MergeLink = Pubfunc.getNodeAttr(tmpNode, "MergeLink", 0) == 1;
        x.Prop.RuleCycle = Pubfunc.getNodeAttr(tmpNode, "RuleCycle", 0) == 1;
        x.Prop.ForbiddenCopyNew = Pubfunc.getNodeAttr(tmpNode, "ForbiddenCopyNew", 0) == 1;
        x.Prop.ExportSysCol = Pubfunc.getNodeAttr(tmpNode, "ExportSysCol", 1) == 1;
        x.Prop.EnableShareDoc = Pubfunc.getNodeAttr(tmpNode, "EnableShareDoc", 0) == 1;
        x.Prop.LockSyncData = Pubfunc.getNodeAttr(tmpNode, "LockSyncData", 0) == 1;
        x.Prop.ThumbShowInGrid = Pubfunc.getNodeAttr(tmpNode, "ThumbShowInGrid", 0) == 1;
        x.Prop.MouseEnterShowPic = Pubfunc.getNodeAttr(tmpNode, "MouseEnterShowPic", 0) == 1;
        x.Prop.RelDocSelfDel = Pubfunc.getNodeAttr(tmpNode, "RelDocSelfDel", 0) == 1;
        x.Prop.RelDocAdminDel = Pubfunc.getNodeAttr(tmpNode, "RelDocAdminDel", 0) == 1;
        x.Prop.PasteKeepFormula = Pubfunc.getNodeAttr(tmpNode, "PasteKeepFormula", 0) == 1;
        x.Prop.ShowRelDocMark = Pubfunc.getNodeAttr(tmpNode, "ShowRelDocMark", 0) == 1;
        x.Prop.ForbiddenSearch = Pubfunc.getNodeAttr(tmpNode, "ForbiddenSearch", 0) == 1;
        x.Prop.UsePicObj = Pubfunc.getNodeAttr(tmpNode, "UsePicObj", 0) == 1;
        x.Prop.RestoreAutoFilter = Pubfunc.getNodeAttr(tmpNode, "RestoreAutoFilter", 1) == 1;
        x.Prop.NoSaveNoExport = Pubfunc.getNodeAttr(tmpNode, "noSaveNoExport", 0) == 1;
        x.Prop.WebFormCenter = Pubfunc.getNodeAttr(tmpNode, "WebFormCenter", 0) == 1;
        x.Prop.CustomOrd = Pubfunc.getNodeAttr(tmpNode, "CustomOrd", 0) == 1;
        #endregion

        #region 工作概要
        x.Prop.WorkSectionPromptUseType = (CESEnum_WorkSectionPromptUseType)Pubfunc.getNodeAttr(tmpNode, "WorkSectionPromptUseType", 2);
        x.Prop.WorkSectionPromptStyle = Pubfunc.getNodeAttr(tmpNode, "WorkSectionPromptStyle", "");
        #endregion
        #region 原典
        x.IsCaxForm = Pubfunc.getNodeAttr(tmpNode, "IsCaxForm", 0) == 1;

        x.CaxProp.BindDocType = Pubfunc.getNodeAttr(tmpNode, "BindDocType","");
        x.CaxProp.DocMatch = Pubfunc.getNodeAttr(tmpNode, "DocMatch", 0);
        #endregion
        #region 抽屉
        x.LogoPath = Pubfunc.getNodeAttr(tmpNode, "LogoExportPath", "");
        // The attribute holds a path relative to the import folder and is joined by plain
        // concatenation with no separator added. For example, tmpFolder "C:\imp\" and "logo.bmp"
        // give "C:\imp\logo.bmp". An empty attribute leaves LogoPath empty rather than becoming
        // the bare folder.
        if (!string.IsNullOrEmpty(x.LogoPath))
        {
            x.LogoPath = tmpFolder + x.LogoPath;
        }
        #endregion

        x.Prop.WaterMarkingUseType = (CESEnum_WaterMarkingUseType)Pubfunc.getNodeAttr(tmpNode, "WaterMarkingUseType", 0);

        #region just use in xmlimprot for old version

        int _classId = 0;
        // Resolves the class by its full name through a separate ESTmpClassRepo on this
        // repository's connection state. The result, which may be whatever GetClassIdByFullName
        // returns for an unknown name, overwrites the classId attribute read earlier.
        if (!string.IsNullOrEmpty(x.ClassFullName))
        {
            ESTmpClassRepo tpRt = new ESTmpClassRepo();
            tpRt.Connect(m_oConnState);
            _classId = tpRt.GetClassIdByFullName(x.ClassFullName);
            x.ClassId = _classId;
            
        }
        #endregion

        Boolean flag = false;
        try
        {
            BeginTrans(ref flag);

            // Captured before Add, because Add takes x by ref and the later UpdateProp call needs
            // to know whether the record existed before this import.
            Boolean new_tmp = string.IsNullOrEmpty(x.RtId);

            //update
            if (string.IsNullOrEmpty(x.RtId))
            {
                // Only templates without an RtId are inserted. An existing RtId means the record
                // is updated in place.
                if (!Add(ref x,"", false))
                {
                    return false;
                }
            }

            // The fourth argument is true for an existing template and false for one just added.
            if (!UpdateProp(ref x,false,true,!new_tmp,false))
            {
                return false;
            }

            // Only a successful commit yields true. The early returns above skip CommitTrans, and
            // EndTrans still runs in finally.
            Boolean flag1 = CommitTrans(ref flag);

            return flag1;
        }
        catch (Exception ex)
        {
            RollbackTrans(ref flag);
            SetErr("Error in cTmpRepo.FromXml: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// Loads the export watermark stored under TmpProp/WaterMarking and saves it with the
    /// template's properties. It copies x.RtId into the watermark, so it relies on x already having
    /// its id, as it does after FromXml. A missing node returns true and changes nothing.
    /// </summary>
    public bool FromXml_WaterMarking(XmlElement tmpNode, ref cTmp x, ESRtTables rtts)
    {
        XmlNode nd = tmpNode.SelectSingleNode("TmpProp/WaterMarking");
        if (nd == null)
        {
            return true;
        }
        // The node's inner text is itself an XML document and is parsed on its own. This parse
        // happens before the try, so malformed text surfaces as an XmlException to the caller
        // rather than as a false return.
        XmlDocument waterXd = new XmlDocument();
        waterXd.LoadXml(nd.InnerText);
        // An existing watermark object is reused and overwritten by FromXml. A new one is created
        // only when none is attached.
        if (x.Prop.ESWaterMarking == null)
        {
            x.Prop.ESWaterMarking = new ESWaterMarking();
        }
        x.Prop.ESWaterMarking.FromXml(waterXd.DocumentElement, false);
        x.Prop.ESWaterMarking.RtId = x.RtId;
        x.Prop.ESWaterMarking.UseFor = CESEnum_WaterMarkingUseFor.Export;
        // Must run after FromXml fills WordDesc, because it derives Word from that readable text
        // using the tables in rtts.
        WordDescToFieldIds(ref x.Prop.ESWaterMarking, rtts);

        Boolean flag = false;
        try
        {
            BeginTrans(ref flag);
            // The third argument is true here, unlike a new-template call in FromXml, because the
            // template already exists by this point.
            if (!UpdateProp(ref x, false, false, true, false))
            {
                return false;
            }
            Boolean flag1 = CommitTrans(ref flag);
            return flag1;
        }
        catch (Exception ex)
        {
            RollbackTrans(ref flag);
            SetErr("Error in cTmpRepo.FromXml_WaterMarking: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// 将水印文字中的 表名.字段名 替换为 T表Id.F字段Id
    /// </summary>
    private void WordDescToFieldIds(ref ESWaterMarking waterMarking, ESRtTables rtts)
    {
        // With no readable text, Word is left untouched, so any stored id-form text survives.
        if (string.IsNullOrEmpty(waterMarking.WaterMarking.WordDesc))
        {
            return;
        }
        // Word starts as a copy of WordDesc, and each matching placeholder is then replaced in
        // turn. WordDesc itself keeps the readable names.
        waterMarking.WaterMarking.Word = waterMarking.WaterMarking.WordDesc;
        string descName, idName;
        foreach (ESRtTable rtt in rtts)
        {
            // Only simple-style tables take part, so placeholders that name fields of other table
            // styles stay in readable form.
            if (rtt.Style != CESEnum_TabStyle.simple)
            {
                continue;
            }
            foreach (ESRtField fld in rtt.Fields)
            {
                // The readable name uses the alias when one is set, otherwise the raw name, for
                // both table and field. For example, table "Order" with no alias and field alias
                // "Qty", with ids 3 and 12, turns "<Order.Qty>" into "<T3.F12>". Only text inside
                // angle brackets matches.
                descName = (string.IsNullOrEmpty(rtt.Alias) ? rtt.Name : rtt.Alias) + "." + (string.IsNullOrEmpty(fld.Alias) ? fld.Name : fld.Alias);
                idName = "T" + rtt.Id + ".F" + fld.Id;
                descName = "<" + descName + ">";
                idName = "<" + idName + ">";
                waterMarking.WaterMarking.Word = waterMarking.WaterMarking.Word.Replace(descName, idName);
            }
        }
    }

    /// <summary>
    /// 将水印文字中的 T表Id.F字段Id 替换为 表名.字段名
    /// </summary>
    private void FieldIdsToWordDesc(string rtId, ref ESWaterMarking waterMarking)
    {
        // The reverse of WordDescToFieldIds. It loads every table on the template through its own
        // ESRtTableRepo on dba, and throws with that repository's error text when loading returns
        // null.
        ESRtTableRepo tableRepo = new ESRtTableRepo();
        tableRepo.Connect(dba);
        ESRtTables rtts = tableRepo.GetRtTablesOnRt(rtId, true);
        if (rtts == null)
        {
            throw new Exception(tableRepo.ErrDescription);
        }
        waterMarking.WaterMarking.WordDesc = waterMarking.WaterMarking.Word;
        string idName, descName;
        // Unlike the forward mapping, there is no style filter here, so fields of every table
        // style are turned back into names. For example, "<T3.F12>" becomes "<Order.Qty>".
        foreach (ESRtTable rtt in rtts)
        {
            foreach (ESRtField fld in rtt.Fields)
            {
                idName = "T" + rtt.Id + ".F" + fld.Id;
                descName = (string.IsNullOrEmpty(rtt.Alias) ? rtt.Name : rtt.Alias) + "." + (string.IsNullOrEmpty(fld.Alias) ? fld.Name : fld.Alias);
                idName = "<" + idName + ">";
                descName = "<" + descName + ">";
                waterMarking.WaterMarking.WordDesc = waterMarking.WaterMarking.WordDesc.Replace(idName, descName);
            }
        }
    }


    /// <summary>
    /// 清除临时草稿的图片
    /// </summary>
    /// <param name="rtId"></param>
    public void ClearTmpPic(string rtId)
    {
        // Deletes every ES_TmpPic row for rtId. There is no catch, so a failure raised by
        // ThrowError propagates after EndTrans runs.
        Boolean flag = false;
        try
        {
            BeginTrans(ref flag);
            BOTable table = SubTable("ES_TmpPic");
            // Clears values and filters left on the shared sub-table by an earlier call, so only
            // the RtId filter applies to the delete.
            table.ClearValuesAndFilter();
            table.SetFilter("RtId", rtId);
            if (!table.Delete(true))
            {
                ThrowError(table.ErrInfo);
            }
            CommitTrans(ref flag);
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// Inserts one picture row for rtId, read as a blob from the file at path, and returns the new
    /// picture number. Rows are always stored with file type ".bmp" and use type 1. Errors are
    /// thrown, not returned.
    /// </summary>
    public string AddTmpPic(string rtId, string path)
    {
        Boolean flag = false;
        try
        {
            BeginTrans(ref flag);
            // The picture number is drawn from the system id generator inside the transaction,
            // before the row is built, so the returned value is the key that was written.
            string picNo = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdPicNo);
            BOTable table = SubTable("ES_TmpPic");
            table.SetFldValue("PicNo", picNo);
            table.SetFldValue("RtId", rtId);
            table.SetFldBlob("Img", path);
            table.SetFldValue("fileType", ".bmp");
            table.SetFldValue("useType", 1);
            if (!table.Add2DB())
            {
                ThrowError(table.ErrInfo);
            }
            CommitTrans(ref flag);
            return picNo;
        }
        finally
        {
            EndTrans(flag);
        }
    }


    /// <summary>
    /// 判断输入的名称，编号是否已经存在
    /// </summary>
    /// <param name="x"></param>
    /// <param name="newName"></param>
    /// <param name="newNo"></param>
    /// <returns></returns>
    public bool IsUnique(cTmp x, string newName, string newNo, ref string msg)
    {
        // Returns true without querying when both the name and the number equal the values held in
        // Name_0 and RtNo_0, so an unchanged pair passes without a database check.
        if (newName == x.Name_0 && newNo == x.RtNo_0) return true;
 
        BOTable table = this.SubTable("ES_Tmp");
        table.ClearValues();
        // Each field is given the new value together with the template's current value for row 0,
        // and CheckUnique then tests both against ES_Tmp. On a conflict, msg receives the table's
        // error description and the method returns false.
        table.SetFldValue("RtNo", newNo, x.No, 0);
        table.SetFldValue("RtName", newName, x.Name, 0);
        Boolean result = table.CheckUnique();
        if (!result)
        {
            msg = table.ErrDescription;
        }
        return result;
    }

    /// <summary>
    /// 判断输入的名称，编号是否已经存在
    /// </summary>
    /// <param name="no"></param>
    /// <param name="name"></param>
    /// <returns></returns>
    public bool IsUnique(string no, string name, ref bool NoIsUnique, ref bool NameIsUnique)
    {
        // Checks the number and the name separately and reports each result through its own ref
        // flag. The return value is always true, so callers must read NoIsUnique and NameIsUnique.
        BOTable table = this.SubTable("ES_Tmp");
        table.ClearValues();
        table.SetFldValue("RtNo", no);
        NoIsUnique = table.CheckUnique();

        // Values are cleared between the two checks so that the name check does not also carry the
        // number.
        table.ClearValues();
        table.SetFldValue("RtName", name);
        NameIsUnique = table.CheckUnique();

        return true;
    }

    /// <summary>
    /// Copies the access list of the template named fromRtName onto theRt and saves it. Copying
    /// from a template with the same name returns true and does nothing.
    /// </summary>
    public Boolean CopyAuth(string fromRtName, ref cTmp theRt)
    {
        if (fromRtName == theRt.Name) return true;
        //get auth
        if (!GetAcl(ref theRt, fromRtName))
        {
            return false;
        }

        cBOAci acl = null;
        for (int i = 0; i < theRt.Acl.Count; i++)
        {
            acl = theRt.Acl.Item(i);
            //clear some props
            acl.AuthId = 0;
            acl.AdvUpd.FillFlds = "";
            acl.AdvUpd.HiddenFlds = "";

            acl.AdvRead.ByFlds = "";
            acl.AdvRead.ExpDesc = "";
            acl.AdvRead.ExpSpec = "";
            acl.AdvRead.ExpDts = "";
            acl.AdvRead.ExpJoinCond = "";
            // A by-data read scope depends on the emptied read expressions, so it is widened to
            // All. For example, a source entry limited by data becomes readable in full on the
            // copy.
            if (acl.AdvRead.ReadScope == CESEnum_TmpReadScope.byData)
            {
                acl.AdvRead.ReadScope = CESEnum_TmpReadScope.All;
            }
        }

        // UpdateAcl writes the entries and increments the template version in its own transaction.
        return UpdateAcl(ref theRt);
    }

    /// <summary>
    /// Copies theRt's access list to every object named in toRtNames that has ObjType 1. The ids
    /// are looked up first, outside the transaction. Then the ES_Acl and ES_AclDept rows staged for
    /// each id are written together.
    /// </summary>
    public Boolean CopyAuth(ref cTmp theRt, string toRtNames)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", 1);
        MainTable.SetFilterIn("ObjName", toRtNames);
        // Only ObjId is fetched. Names that match no row are simply skipped, because the loop runs
        // over RecordNum.
        if (!MainTable.GetList(false, "ObjId"))
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }
        Int32 _objId;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            _objId = MainTable.GetFldValue<Int32>("ObjId", i);
            // Only stages rows on the sub-tables for this target id. Nothing reaches the database
            // until UpdateSubTable runs below.
            _SetBO_CopyAcl(theRt.Acl, _objId);
        }

        bool flag = false;
        try
        {
            BeginTrans(ref flag);
            if (!UpdateSubTable("ES_Acl", true))
            {
                return false;
            }
            if (!UpdateSubTable("ES_AclDept", true))
            {
                return false;
            }
            return CommitTrans(ref flag);
        }
        catch (Exception ex)
        {
            SetErr("Error in cTmp.CopyAuth: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// Returns the SheetName values of every sheet on rtId, combined by LinkFldValue. On a query
    /// failure it records the error and returns "".
    /// </summary>
    public string getSheet(string rtId)
    {
        BOTable table = SubTable("ES_TmpSheet");
        table.ClearValuesAndFilter();
        table.SetFilter("RtId", rtId);
        if (!table.GetList(false, "SheetName"))
        {
            SetErr(table.ErrInfo);
            return "";
        }
        return table.LinkFldValue("SheetName");
    }

    public Boolean GetSheets(ref cTmp x)
    {
        // Resets the repository's values and filters, then loads all sheet rows for x.RtId.
        // Load_ES_TmpSheet copies them into x.
        ClearValuesAndFilter();
        BOTable table = SubTable("ES_TmpSheet");
        table.SetFilter("RtId", x.RtId);
        if (!table.GetList())
        {
            SetErr(table.ErrInfo);
            return false;
        }

        Load_ES_TmpSheet(ref x);
        return true;
    }

    /// <summary>
    /// Saves the template's protect type and each sheet's IfProtect flag in one transaction. Errors
    /// raised through ThrowError are caught here, and a false return carries the error.
    /// </summary>
    public Boolean UpdateSheetsProtect(cTmp x)
    {
        Boolean flag = false;
        try
        {
            BeginTrans(ref flag);

            //1草稿属性
            ClearValues();
            BOTable table = SubTable("ES_Tmp");
            table.SetFldValue("RtId", x.RtId, x.RtId);
            table.SetFldValue("ProtectType", (int)x.Prop.ProtectType);

            // The column list limits the update to ProtectType, so other ES_Tmp columns keep their
            // stored values.
            if (!table.Update2DB(-1, "", "ProtectType"))
            {
                ThrowError(table.ErrInfo);
            }

            //2表单
            //update protect
            table = SubTable("ES_TmpSheet");
            int rowCount = 0;
            // Each sheet occupies its own row index, keyed by RtId and SheetId. For example, three
            // sheets fill rows 0 to 2, and a single Update2DB then writes IfProtect for all of
            // them.
            foreach (cTmpSheet sheet in x.Sheets)
            {
                table.SetFldValue("RtId", x.RtId, x.RtId, rowCount);
                table.SetFldValue("SheetId", sheet.Id, sheet.Id, rowCount);
                table.SetFldValue("IfProtect", sheet.IfProtect ? 1 : 0, rowCount);
                rowCount++; 
            }

            if (!table.Update2DB(-1, "", "IfProtect"))
            {
                ThrowError(table.ErrInfo);
            }

            return CommitTrans(ref flag);
        }
        catch (ESCustomedException ep)
        {
            SetErr(ep);
            return false;
        }
        catch (Exception ex)
        {
            SetErr("Error in cTmp.UpdateSheetsProtect: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// Collects the ids and names of templates that x depends on into the comma lists rtIds and
    /// rtNames. The sources are rules, workflow tasks, field links, standard lists, template
    /// actions, attached detail tables, locked or hidden detail tables, and dependent views.
    /// Returns false with the error set on any exception.
    /// </summary>
    public bool GetDependTmps(cTmp x, ref string rtIds, ref string rtNames)
    {
        IESRecordset rs = null;
        try
        {
            string sql = "";
            //数据规则
            sql = "select c.rtId,d.rtName from ES_Rules a,ES_RuleRel_Rtts b,ES_RTTS c,ES_Tmp d where a.rtId = ? and b.ruleId = a.ruleId and c.rttId = b.rttId and c.rtId = d.rtId";
            sql += " union ";
            sql += " select c.rtId,d.rtName from ES_Rules a,ES_RuleRel_DT b,ES_RTTS c,ES_Tmp d where a.rtId = ? and b.ruleId = a.ruleId and c.dtId = b.dtId and c.rtId = d.rtId";
            //workflow
            sql += " union ";
            // Workflow tasks count only when pIdNew is non-zero, and the dependency is the task's
            // rtIdNew.
            sql = sql + " select a.rtIdNew,b.rtName from es_wfTask a,ES_Tmp b where a.rtId = ? and a.pIdNew <> 0 and b.rtId = a.rtIdNew";
            //规则中的其他草稿
            sql = sql + " union ";
            sql = sql + " select d.rtId,d.rtName from ES_Rules a,ES_RuleNewCase b,ES_Tmp d where a.rtId = ? and b.ruleId = a.ruleId and d.rtId = b.RtIdDest";
            sql = sql + " union ";
            sql = sql + " select d.rtId,d.rtName from ES_Rules a,ES_RuleDelCase b,ES_Tmp d where a.rtId = ? and b.ruleId = a.ruleId and b.RtIdDest = d.rtId";
            sql = sql + " union ";
            sql = sql + " select d.rtId,d.rtName from ES_Rules a,ES_RuleInsDetail b,ES_Tmp d where a.rtId = ? and b.ruleId = a.ruleId and b.RtIdDest = d.rtId";
            //文档连接
            sql = sql + " union ";
            // Only link types 1 and 3 count as field links to another template.
            sql = sql + " select b.rtId,c.rtName from es_rtfs a,es_rtflink b,ES_Tmp c where a.rtId = ? and (a.linkType = 1 or a.linkType = 3) and b.rtfId = a.rtfId and c.rtId = b.rtId";
            //标准列表填充
            sql = sql + " union ";
            sql += " select d.rtId,e.rtName from es_rtfs a, es_rtf_std b, es_fillstd c, es_rtts d, es_tmp e where a.rtId = ? and a.rtfId = b.RtfId and b.stdId = c.stdId and c.dtId = d.DtId and d.rtId = e.rtId";
            //草稿填充词
            sql = sql + " union ";
            sql = sql + " select d.rtId,d.rtName from ES_Rules a,ES_RuleNewWord b,ES_TmpWord d where a.rtId = ? and b.ruleId = a.ruleId and d.rtId = b.RtIdDest";
            //arith link
            sql = sql + " union ";
            sql += "   select e.rtId,e.rtName from es_rtfs a, es_rtf_std b, es_tmp e where  a.rtId = ? and a.rtfId = b.RtfId and b.LinkRtId = e.rtId ";
            //草稿动作
            sql += " union ";
            sql += " select e.rtId,e.rtName from es_tmpaction a, es_tmp e where  a.rtId = ? and a.type = 1 and a.Target = e.rtId ";
            //新增从表的依赖
            sql = sql + " union ";
            // Attached fields of type 2 name a detail table. Every template that uses that detail
            // table, found through es_v_rtts, is a dependency.
            sql = sql + " select rtId,rtName from es_v_rtts where exists (select 1 from ES_AttchFld where RtId = ? and AttchType = 2 and Dt = es_v_rtts.DtName)";

            // Locked, delete-locked and hidden detail tables are merged into one comma list.
            // Templates using any of them are added through a literal IN clause, not a parameter.
            string dts = x.LockDts;
            if (!string.IsNullOrEmpty(x.LockDeleteDts))
            {
                Pubfunc.f_mergeSet(x.LockDeleteDts,ref dts);
            }
            if (!string.IsNullOrEmpty(x.HidDts))
            {
                Pubfunc.f_mergeSet(x.HidDts, ref dts);
            }
            if (!string.IsNullOrEmpty(dts))
            {
                // Quotes are doubled before each comma becomes a quoted boundary. For example,
                // "A,B'C" becomes "'A','B''C'".
                dts = "'" + dts.Replace("'", "''").Replace(",", "','") + "'";
                sql = sql + " union ";
                sql = sql + " select rtId,rtName from es_v_rtts where dtName in (" + dts + ")";
            }

            CLDBCommon.cESParams p = new CLDBCommon.cESParams();
            // The query above contains exactly 12 placeholders, one for each union branch before
            // the optional IN clause. Each one is bound to x.RtId, so adding a branch with a "?"
            // requires raising this count.
            for (int i = 0; i < 12; i++)
            {
                DBHelper.SetCol(ref p, "rtId" + i.ToString(), x.RtId, CLDBCommon.ESDataTypes.esString);
            }

            rs = m_oDba.ExecQuery(sql, p);
            while (!rs.eof)
            {
                // Each row adds its id and name to the two lists, so the lists stay in step with
                // each other.
                Pubfunc.f_appItemToList(rs.get_fieldsText("rtId"), ref rtIds, ",");
                Pubfunc.f_appItemToList(rs.get_fieldsText("rtName"), ref rtNames, ",");
                rs.MoveNext();
            }

            //获取依赖草稿的视图
            string depViewIds = GetDependViews(x.RtId);
            if (!string.IsNullOrEmpty(depViewIds))
            {
                // View ids come back as a comma list. Each one goes through int.Parse, so a
                // non-numeric entry throws, and the catch turns that into a false return.
                string[] viewAry = depViewIds.Split(',');
                ESDBViewRepo viewRepo = new ESDBViewRepo();
                viewRepo.Connect(m_oConnState);
                for (int i = 0; i < viewAry.Length;i++ )
                {
                    viewRepo.GetDependTmps(int.Parse(viewAry[i]), ref rtIds, ref rtNames);
                }
            }

            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in cTmp.GetDependTmps: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            if (rs != null)
            {
                rs.Dispose();
            }
        }
    }

    /// <summary>
    /// 更新草稿的版本
    /// </summary>
    /// <returns></returns>
    public Boolean IncrementVer(string rtId)
    {
        // The repository values are cleared before the row is built, so only RtId and Ver are set
        // for the update.
        ClearValues();
        BOTable table = this.SubTable("ES_Tmp");
        table.SetFldValue("RtId", rtId, rtId, 0);
        // "Ver+1" is passed as plain text rather than as a value. The update therefore sets Ver to
        // the stored value plus one, with no prior read of the version.
        table.SetFldValue("Ver", "Ver+1", 0, false, null, Enum_FldValueState.plainText);
        Boolean flag = false;
        try
        {
            BeginTrans(ref flag);
            // The column list limits the update to Ver. A failed update returns false before the
            // cache refresh and the commit.
            if (!table.Update2DB(-1, "", "Ver"))
            {
                SetErr(table.ErrInfo);
                return false;
            }
            //更新缓存
            if (!TouchUpdateInfo(rtId))
            {
                return false;
            }

            return CommitTrans(ref flag);
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// Returns true when rtId has at least one field that is active (State 1), belongs to a simple
    /// table and is marked as primary key. A false return covers both "no such field" and a query
    /// failure, which also sets the error.
    /// </summary>
    public bool hasPk(string rtId)
    {
        ESRtFieldRepo frp = new ESRtFieldRepo();
        BOTable tb = frp.MainTable;
        // The field repository's main table is connected directly to this repository's database
        // access object, so the query does not go through that repository's own connection.
        tb.Connect(m_oDba);
        tb.SetFilter("RtId", rtId);
        tb.SetFilter("State", 1);
        tb.SetFilter("Style", (int)CESEnum_TabStyle.simple);
        tb.SetFilter("IfPk", 1);
        if (!tb.GetOne("RtfId"))
        { 
            SetErr(tb.ErrInfo);
            return false;
        }

        return tb.RecordNum > 0;

    }

    /// <summary>
    /// 更新草稿的权限
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public Boolean UpdateAcl(ref cTmp x)
    {
        // Saves x's access list through SetAcl and then increments the template version.
        // IncrementVer opens its own BeginTrans and EndTrans pair while this one is still open.
        Boolean flag = false;
        try
        {
            BeginTrans(ref flag);

            //1权限
            if (!SetAcl(ref x))
            {
                return false;
            }
            //2版本
            if (!IncrementVer(x.RtId))
            {
                return false;
            }
            return CommitTrans(ref flag);
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// 更新草稿的顺序
    /// </summary>
    /// <param name="list"></param>
    /// <returns></returns>
    public Boolean UpdateOrder(cTmps list)
    {
        // Builds one row per template in list order, keyed by RtId and carrying its OrdNum. For
        // example, a list of three templates fills rows 0 to 2.
        ClearValuesAndFilter();
        BOTable table = SubTable("ES_Tmp");

        cTmp rt = null;
        for (int i = 0; i < list.Count; i++)
        {
            rt = list.Item(i);
            table.SetFldValue("RtId", rt.RtId, rt.RtId, i);
            table.SetFldValue("OrdNum", rt.OrdNum, i);
        }
        Boolean flag = false;
        try
        {
            BeginTrans(ref flag);
            // Only OrdNum is written, so the rest of each template's record is left as stored.
            if (!table.Update2DB(-1, "", "OrdNum"))
            {
                SetErr(table.ErrInfo);
                return false;
            }
            return CommitTrans(ref flag);
        }
        catch (Exception ex)
        {
            SetErr("Error in cTmp.UpdateOrder: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// Updates only AutoSaveFillRtfIds and AutoFillRtfId on the ES_TmpProp row of rtId, in one
    /// transaction. Returns false with the error set on failure.
    /// </summary>
    public bool UpdateMbTmpProp(string rtId, int autoFillRtfId, string autoSaveFillRtfIds)
    {
        ClearValuesAndFilter();
        BOTable table = SubTable("ES_TmpProp");
        table.SetFldValue("RtId", rtId, rtId, 0);
        table.SetFldValue("AutoSaveFillRtfIds", autoSaveFillRtfIds);
        table.SetFldValue("AutoFillRtfId", autoFillRtfId);
        bool flag = false;
        try
        {
            BeginTrans(ref flag);
            if (!table.Update2DB(-1, "", "AutoSaveFillRtfIds,AutoFillRtfId"))
            {
                SetErr(table.ErrInfo);
                return false;
            }
            return CommitTrans(ref flag);
        }
        catch (Exception ex)
        {
            SetErr("Error in cTmp.UpdateMbTmpProp: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }
}
