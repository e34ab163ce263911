/*
 * Writes picture references into a case's local tables: it generates barcode PNG files per record,
 * attaches an existing picture file to a field, and clears picture fields again. Each per-row
 * routine maps the record's rn/cn through AdjustRowCol to a sheet cell, then deletes or moves the
 * case_pic entry at that cell. It then sets the field value and mark on the source table and
 * buffers new case_pic rows, which one Add2DB writes after the loop. Other members read case or
 * template metadata tables, run the picture-and-link batch insert inside a transaction, return a
 * file-server password, extract a picture file locally and look up the highest-revision rcId
 * linked to a document.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;
using Newtonsoft.Json;
    /// <summary>
    /// 个案管理API类
    /// </summary>
    public partial class cESM : BaseDBOperator
    {
  
        /// <summary>
        /// Generates one barcode image per record in rsOfPara, which must carry rn, cn and an F{id}
        /// column for each bound field. Records that yield no content get their picture removed and
        /// their field cleared. The others get a new PNG, the field set to its file name and a
        /// buffered case_pic row. Failures are reported through ThrowError rather than a return
        /// value.
        /// </summary>
        private void CreateBarcodePic(string currKk, string repId, string no, CESEnum_TabStyle styleOfTab, ESRtField fieldOfRtFld,
    CLDBCommon.IESRecordset rsOfPara, string picSize, ESRtTable rttOfFld)
        {
            // An empty recordset leaves every table untouched and skips the barcode definition
            // lookup.
            if (rsOfPara.eof)
                return;
            ESStd2dBarCodeRepo repoForBarCode = new ESStd2dBarCodeRepo();
            repoForBarCode.Connect(this.st, "", "");
            // The barcode definition is found by the field's StdId; CodeType, SplitChars, logo,
            // size and link settings below all come from it.
            ESStd2dBarCode barCode = repoForBarCode.GetOne((int)fieldOfRtFld.StdId);
            if (barCode == null)
                this.ThrowError(repoForBarCode.ErrInfo);

            //因都为正方形设置值以限定的宽度值为准
            int picWidth = 258;
            int picHeight = 258;

            // picSize is "width\height", split on a backslash. For a QR code each side is first
            // raised to at least 258, then both are cut to the smaller side, so "300\400" gives
            // 300x300 and "100\500" gives 258x258. Other code types take the given sizes exactly,
            // with no 258 floor, and int.Parse throws on non-numeric parts.
            if (!string.IsNullOrEmpty(picSize))
            {
                string strw, strh;
                strw = ""; strh = "";

                Pubfunc.SplitStr(picSize, "\\", ref strw, ref strh);

                if (barCode.CodeType == CESEnum_CodeType.kQRCode)
                {
                    //为大是正方形
                    if (int.Parse(strw) > picWidth)
                        picWidth = int.Parse(strw);
                    if (int.Parse(strh) > picHeight)
                        picHeight = int.Parse(strh);
                    //修正选择问题

                    if (picWidth > picHeight)
                        picWidth = picHeight;
                    else
                        picHeight = picWidth;
                }
                else
                {
                    picWidth = int.Parse(strw);
                    picHeight = int.Parse(strh);
                }
            }
            // iw is the shorter side and is stored as both w and h in case_pic, so a 300x100
            // barcode is recorded as 100x100.
            int iw = picWidth > picHeight ? picHeight : picWidth;

            string barCodeInfo = "";
            string value = "";
            string filea, fileName;
            bool isValid = false;
            string dir = DBHelper.GetKKWkDir(m_oConnState, currKk);
            EsBarcode.BarcodeHelper barCodeHelper = new EsBarcode.BarcodeHelper();

            int recNo, colNo, rn = 0, cn = 0;
            // tab buffers new case_pic rows by index ii, while rsBll writes the file name back
            // into the field's own table.
            BOTable tab = this.localDB.GetLocalTable("case_pic", true);
            int ii = 0;
            BOTable rsBll = rttOfFld.GetBOTable();
            rsBll.Connect(localDba);
            // rtss is used below to look up the date format of each bound field.
            ESRtTables rtss = GetRtTables(repId);
            while (!rsOfPara.eof)
            {
                isValid = true;
                barCodeInfo = "";
                // Web-link barcodes collect bound values into a JSON map instead of joining them
                // into text, and they treat empty values as absent rather than invalid.
                bool isWebLink = barCode.BuiltIn && barCode.BuiltInId == (int)CESEnum_SysBarCodeType.webLink;
                Dictionary<Int32, String> dicBind = new Dictionary<Int32, String>();
                foreach (ESRtFldStd_BindTo binder in fieldOfRtFld.FldIdBinds)
                {
                    // A zero BindRtfId adds one separator to the text, leaving an empty part
                    // between values.
                    if (binder.BindRtfId == 0)
                        barCodeInfo += barCode.SplitChars;
                    else
                    {
                        value = rsOfPara.get_fields(string.Format("F{0}", binder.BindRtfId), "").ToString();
                        if (isWebLink)
                        {
                            // Values are keyed by PartId; Dictionary.Add throws if two bindings
                            // share the same PartId.
                            if (!string.IsNullOrEmpty(value))
                                dicBind.Add(binder.PartId, value);
                        }
                        else
                        {
                            // For plain barcodes, one empty bound value makes the whole record
                            // invalid, and its old picture is cleared further down.
                            if (string.IsNullOrEmpty(value))
                            {
                                isValid = false;
                                break;
                            }
                            ESRtField bindFld = rtss.FindFld(binder.BindRtfId);
                            // Date fields keep only the part before the first space for pure
                            // dates, or the second space-separated part for pure times, so "d t"
                            // becomes "d" or "t".
                            if (bindFld != null && bindFld.BaseType == CESEnum_BaseType.esBaseTypeDate)
                            {
                                if (bindFld.TimeFmt == CESEnum_TimeFmt.pureDate)
                                    value = value.Split(' ')[0];
                                else if (bindFld.TimeFmt == CESEnum_TimeFmt.pureTime)
                                    value = value.Split(' ')[1];
                            }
                            // When the first field standard asks for field names, each part is
                            // prefixed with the bound field's name and resource text 53154.
                            if (fieldOfRtFld.FldStdList[0].BarcodeContainFldName)
                                value = bindFld.Name + ResourceExternal.Name(53154) + value;
                            Pubfunc.f_appItemToList(value, ref barCodeInfo, barCode.SplitChars, true);
                        }
                    }
                }

                if (isWebLink)
                {
                    // A web link with no non-empty bound values skips the record entirely; unlike
                    // an invalid plain barcode, it keeps its existing picture and field value.
                    if (dicBind.Count == 0)
                    {
                        rsOfPara.MoveNext();
                        continue;
                    }

                    string webUrl = ""; ESRtFldStd ss = fieldOfRtFld.FldStdList[0];
                    bool isOuterLink = (ss.LinkType == CesEnum_2dBarcodeLinkType.OuterLink);
                    if (isOuterLink)
                    {
                        webUrl = barCode.WebUrl;
                        //截断 Form/NewForm?db= 及其后的内容（不区分大小写），再统一拼接
                        if (webUrl.IndexOf("Form/NewForm?db=", StringComparison.CurrentCultureIgnoreCase) > -1)
                            webUrl = webUrl.Substring(0, webUrl.IndexOf("Form/NewForm?db=", StringComparison.CurrentCultureIgnoreCase));
                        if (!webUrl.StartsWith("http://", StringComparison.CurrentCultureIgnoreCase) && !webUrl.StartsWith("https://", StringComparison.CurrentCultureIgnoreCase))
                            webUrl = "http://" + webUrl;
                        if (!webUrl.EndsWith("/"))
                            webUrl += "/";
                        webUrl += string.Format("Form/NewForm?db={0}&rtId={1}", st.db, ss.LinkRtId);
                    }
                    else//es app方式打开表
                        webUrl = string.Format("esapp://fill/{0}/{1}",st.db, ss.LinkRtId);
                    //添加参数
                    barCodeInfo = string.Format("{0}data={1}", (isOuterLink ? "&" : "?"), System.Web.HttpUtility.UrlEncode((JsonConvert.SerializeObject(dicBind))));
                    barCodeInfo = webUrl + barCodeInfo;
                    isValid = true;
                }
                if (!isValid)
                {
                    // Invalid record: the cell is mapped with AdjustRowCol in the same way as for
                    // a new picture, so that the matching case_pic entry is found and deleted.
                    recNo = rsOfPara.get_fieldsInt("rn", 0);
                    colNo = rsOfPara.get_fieldsInt("cn", 0);
                    AdjustRowCol(styleOfTab, fieldOfRtFld, recNo, colNo, ref rn, ref cn);

                    //delete from pic table before update or insert
                    tab.ClearFilter();
                    tab.SetFilter("kk", currKk);
                    tab.SetFilter("rtfId", fieldOfRtFld.Id);
                    tab.SetFilter("r", rn);
                    tab.SetFilter("c", cn);
                    if (!tab.Delete(true, 0, -1))
                        this.ThrowError(tab.ErrInfo);

                    rsBll.ClearValuesAndFilter();
                    rsBll.SetFilter("kk", currKk);
                    // A null rn or cn in the source row is matched with a null-or-empty filter,
                    // because get_fieldsInt would read it as 0 and miss that row.
                    if (rsOfPara.get_fields("rn", System.Reflection.Missing.Value) == null)
                        rsBll.SetFilterNullOrEmpty("rn");
                    else
                        rsBll.SetFilter("rn", recNo);
                    if (rsOfPara.get_fields("cn", System.Reflection.Missing.Value) == null)
                        rsBll.SetFilterNullOrEmpty("cn");
                    else
                        rsBll.SetFilter("cn", colNo);
                    // The field is emptied and mark set to 1 on every row that matches kk, rn and
                    // cn.
                    rsBll.SetFldValue("mark", 1);
                    rsBll.SetFldValue(string.Format("F{0}", fieldOfRtFld.Id), "");
                    if (!rsBll.UpdateByFilter(string.Format("mark,F{0}", fieldOfRtFld.Id), -1))
                        this.ThrowError(rsBll.ErrInfo);

                    rsOfPara.MoveNext();
                    continue;
                }
                // The name is repId_no_ plus a random name with spaces replaced and the loop
                // index. GetPathNotRepeat may change both the path and fileName, so fileName is
                // taken back by ref before it is stored.
                fileName = repId + "_" + no + "_" + (Pubfunc.GetRndName().Replace(" ", "_") + ii.ToString());
                filea = dir + System.IO.Path.DirectorySeparatorChar + fileName + ".png";
                filea = Pubfunc.GetPathNotRepeat(filea, ref fileName);
                barCodeHelper.EncodeAndSaveFile(barCodeInfo, barCode.CodeType, picWidth, picHeight, barCode.HasLogo,
                    barCode.LogoPath, filea, barCode.PureBarcode, barCode.TextStyle, ((int)barCode.ErrorCorrectionLevel), barCode.ProtectiveStrip);

                // A second copy named fileName_1.png is written beside the image; only the first
                // path goes into case_pic.
                System.IO.File.Copy(filea,
                    dir + System.IO.Path.DirectorySeparatorChar + fileName
                    + "_1.png");
                barCodeInfo = "";
                recNo = rsOfPara.get_fieldsInt("rn", 0);
                colNo = rsOfPara.get_fieldsInt("cn", 0);
                AdjustRowCol(styleOfTab, fieldOfRtFld, recNo, colNo, ref rn, ref cn);

                //delete from pic table before update or insert
                tab.ClearFilter();
                tab.SetFilter("kk", currKk);
                tab.SetFilter("rtfId", fieldOfRtFld.Id);
                tab.SetFilter("r", rn);
                tab.SetFilter("c", cn);
                // Any earlier case_pic entry at this cell is deleted before the new one is
                // buffered, keeping one entry per case, field and cell.
                if (!tab.Delete(true, 0, -1))
                    this.ThrowError(tab.ErrInfo);

                rsBll.ClearValuesAndFilter();
                rsBll.SetFilter("kk", currKk);
                if (rsOfPara.get_fields("rn", System.Reflection.Missing.Value) == null)
                    rsBll.SetFilterNullOrEmpty("rn");
                else
                    rsBll.SetFilter("rn", recNo);
                if (rsOfPara.get_fields("cn", System.Reflection.Missing.Value) == null)
                    rsBll.SetFilterNullOrEmpty("cn");
                else
                    rsBll.SetFilter("cn", colNo);
                rsBll.SetFldValue("mark", 1);
                // The field stores the bare file name, without directory or extension.
                rsBll.SetFldValue(string.Format("F{0}", fieldOfRtFld.Id), fileName);

                if (!rsBll.UpdateByFilter(string.Format("mark,F{0}", fieldOfRtFld.Id), -1))
                    this.ThrowError(rsBll.ErrInfo);

                // Buffers the new case_pic row at index ii with state 1, an empty no and type
                // .png.
                tab.SetFldValue("kk", currKk, ii);
                tab.SetFldValue("no", "", ii);
                tab.SetFldValue("state", 1, ii);
                tab.SetFldValue("name", fileName, ii);
                tab.SetFldValue("type", ".png", ii);

                tab.SetFldValue("path", filea, ii);
                tab.SetFldValue("rtfId", fieldOfRtFld.Id, ii);
                tab.SetFldValue("sh", fieldOfRtFld.SheetId, ii);

                tab.SetFldValue("r", rn, ii);
                tab.SetFldValue("c", cn, ii);
                tab.SetFldValue("w", iw, ii);
                tab.SetFldValue("h", iw, ii);

                // ii counts only generated images, so the buffered rows stay contiguous.
                ii = ii + 1;
                rsOfPara.MoveNext();
            }

            // All buffered rows are written in one Add2DB; nothing is inserted when every record
            // was skipped or invalid.
            if (tab.RecordNum > 0)
                if (!tab.Add2DB(-1, "", true, -1))
                    this.ThrowError(tab.ErrInfo);
        }



        /// <summary>
        /// Records one existing picture file for field rtfId on every row of table rttId in case
        /// kk. The field gets fileName, and case_pic gets an entry at the cell given by
        /// AdjustRowCol. Exceptions are reported through SetErr and a false result.
        /// </summary>
        public bool InsertPicToLocalDB(String kk, String rtId, int rttId, int rtfId,
            String fileName, String path, int w = 102, int h = 126)
        {
            ClearErr();
            // The template, table and field lookups sit outside the try, so a failure there is not
            // turned into a false result.
            ESRtTables rts = GetRtTables(rtId);
            ESRtTable rt = rts.ItemById(rttId);
            ESRtField rtf = rt.Fields.ItemById(rtfId);
            String sql = "";
            CLDBCommon.cESParams param = new CLDBCommon.cESParams();
            CLDBCommon.IESRecordset rs = null;
            try
            {
                String flds = "", tbls = "", criteria = "";
                // With rt.Id 5, rtf.Id 12 and a binding to table 7 field 30, this builds "select
                // T5.rn,T5.cn,T5.F12,T7.F30 as F30 from T5,T7 where T5.kk=? and T7.kk=?".
                flds += string.Format("T{0}.rn,T{0}.cn,T{0}.F{1}", rt.Id, rtf.Id);
                tbls += string.Format("T{0}", rt.Id);
                criteria += string.Format("T{0}.kk=?", rt.Id);
                DBHelper.SetCol(ref param, "kk", kk);
                foreach (ESRtFldStd_BindTo fd in rtf.FldIdBinds)
                {
                    if (fd.BindRtfId != 0)
                    {
                        Pubfunc.f_appItemToList(string.Format("T{0}.F{1} as F{1}", 
                            fd.BindRttId, fd.BindRtfId), ref flds, ",", false);
                        // A bound field in another table adds that table and its own kk condition;
                        // the tables are related only through kk.
                        if (fd.BindRttId != rt.Id)
                        {

                            Pubfunc.f_appItemToList(string.Format(@"T{0}", fd.BindRttId), ref tbls, ",", false);
                            string oldCriteria = criteria;
                            Pubfunc.f_appItemToList(string.Format(@"T{0}.kk=?", fd.BindRttId), ref criteria, " and ", false);
                            // A kk parameter is added only when the condition was actually
                            // appended, keeping one parameter per ? placeholder.
                            if (criteria != oldCriteria)
                                DBHelper.SetCol(ref param, string.Format("kk{0}", fd.BindRttId), kk);

                        }
                    }
                }

                sql = string.Format("select {0} from {1} where {2}",
                    flds, tbls, criteria);
                rs = localDba.ExecQuery(sql, param);
                // No rows for the case means nothing changes and the call still succeeds.
                if (rs.eof) return true;
                Int32 recNo = 0, colNo = 0, rn = 0, cn = 0;
                BOTable tab = this.localDB.GetLocalTable("case_pic", true);
                int ii = 0;
                BOTable rsBll = rt.GetBOTable();
                rsBll.Connect(localDba);
                while (!rs.eof)
                {
                    recNo = rs.get_fieldsInt("rn", 0);
                    colNo = rs.get_fieldsInt("cn", 0);

                    AdjustRowCol(rt.Style, rtf, recNo, colNo, ref rn, ref cn);

                    //delete from pic table before update or insert
                    tab.ClearFilter();
                    tab.SetFilter("kk", kk);
                    tab.SetFilter("rtfId", rtf.Id);
                    tab.SetFilter("r", rn);
                    tab.SetFilter("c", cn);
                    if (!tab.Delete(true, 0, -1))
                        this.ThrowError(tab.ErrInfo);

                    rsBll.ClearValuesAndFilter();
                    rsBll.SetFilter("kk", kk);
                    // Unlike CreateBarcodePic, rn and cn are always matched as numbers, so a null
                    // rn read as 0 filters on 0.
                    rsBll.SetFilter("rn", recNo);
                    rsBll.SetFilter("cn", colNo);
                    rsBll.SetFldValue("mark", 1);


                    // Every matching row gets the same fileName and, below, the same path.
                    rsBll.SetFldValue(string.Format("F{0}", rtf.Id), fileName);
                    if (!rsBll.UpdateByFilter(
                        string.Format("mark,F{0}", rtf.Id), -1))
                        this.ThrowError(rsBll.ErrInfo);

                    tab.SetFldValue("kk", kk, ii);
                    tab.SetFldValue("no", "", ii);
                    tab.SetFldValue("state", 1, ii);
                    tab.SetFldValue("name", fileName, ii);
                    tab.SetFldValue("type", ".png", ii);

                    tab.SetFldValue("path", path, ii);
                    tab.SetFldValue("rtfId", rtf.Id, ii);
                    tab.SetFldValue("sh", rtf.SheetId, ii);

                    tab.SetFldValue("r", rn, ii);
                    tab.SetFldValue("c", cn, ii);
                    // w and h default to 102 and 126 and are stored as given, not squared.
                    tab.SetFldValue("w", w, ii);
                    tab.SetFldValue("h", h, ii);

                    ii = ii + 1;
                    rs.MoveNext();
                }

                if (tab.RecordNum > 0)
                    if (!tab.Add2DB(-1, "", true, -1))
                        this.ThrowError(tab.ErrInfo);
                return true;
            }
            catch (Exception e)
            {
                // Deletes and updates already done for earlier rows are not undone here; only the
                // buffered case_pic inserts are lost.
                SetErr("Error in cESM.InsertPicToLocalDB: " + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                if (rs != null)
                    rs.Dispose();
            }
        }


        /// <summary>
        /// Clears field rtfId on each row of table rttId in case kk. The case_pic entries at each
        /// row's cell are moved to cell 0,0 instead of being deleted, and the field is set to
        /// replaceStr with mark 0. On an exception it returns false with the error set.
        /// </summary>
        public bool DeletePicFromLocalDB(String kk, String rtId, int rttId, int rtfId, string replaceStr="")
        {
            ClearErr();
            ESRtTables rts = GetRtTables(rtId);
            ESRtTable rt = rts.ItemById(rttId);
            ESRtField rtf = rt.Fields.ItemById(rtfId);
            String sql = "";
            CLDBCommon.cESParams param = new CLDBCommon.cESParams();
            CLDBCommon.IESRecordset rs = null;
            try
            {
                String flds = "", tbls = "", criteria = "";
                flds += string.Format("T{0}.rn,T{0}.cn,T{0}.F{1}", rt.Id, rtf.Id);
                tbls += string.Format("T{0}", rt.Id);
                criteria += string.Format("T{0}.kk=?", rt.Id);
                DBHelper.SetCol(ref param, "kk", kk);

                sql = string.Format("select {0} from {1} where {2}",
                    flds, tbls, criteria);

                rs = localDba.ExecQuery(sql, param);
                if (rs.eof) return true;

                Int32 recNo = 0, colNo = 0, rn = 0, cn = 0;
                BOTable tab = this.localDB.GetLocalTable("case_pic", true);
                BOTable rsBll = rt.GetBOTable();
                rsBll.Connect(localDba);
                while (!rs.eof)
                {
                    recNo = rs.get_fieldsInt("rn", 0);
                    colNo = rs.get_fieldsInt("cn", 0);
                    AdjustRowCol(rt.Style, rtf, recNo, colNo, ref rn, ref cn);

                    tab.ClearFilter();
                    tab.SetFilter("kk", kk);
                    tab.SetFilter("rtfId", rtf.Id);
                    tab.SetFilter("r", rn);
                    tab.SetFilter("c", cn);
                    tab.SetFldValue("r", 0);
                    tab.SetFldValue("c", 0);
                    // Moving entries to r=0, c=0 detaches them from the sheet cell while keeping
                    // the case_pic rows.
                    if (!tab.UpdateByFilter("r,c", -1))
                        this.ThrowError(tab.ErrInfo);


                    rsBll.ClearValuesAndFilter();
                    rsBll.SetFilter("kk", kk);
                    // When rn and cn are both 0, the update is filtered by kk alone and touches
                    // every row of the case; otherwise it targets that one row.
                    if (recNo>0 || colNo>0)
                        {
                            rsBll.SetFilter("rn", recNo);
                            rsBll.SetFilter("cn", colNo);
                            }
                    rsBll.SetFldValue("mark", 0);

                    rsBll.SetFldValue(string.Format("F{0}", rtf.Id), replaceStr);
                    if (!rsBll.UpdateByFilter(string.Format("mark,F{0}", rtf.Id), -1))
                        this.ThrowError(rsBll.ErrInfo);

                    rs.MoveNext();
                }

                return true;
            }
            catch (Exception e)
            {
                SetErr("Error in cESM.DeletePicFromLocalDB: " + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                if (rs != null)
                    rs.Dispose();
            }
        }


        /// <summary>
        /// Loads one metadata table into rs. Case tables are filtered on rcId and template tables
        /// on rtId, while ES_v_Acl is filtered on the objIds of the template's ES_Tmp rows.
        /// tableName is matched case-insensitively.
        /// </summary>
        public bool GetCaseInfo(String tableName, String rcId, String rtId, ref CLDBCommon.IESRecordset rs)
        {
            ClearErr();
            try
            {
                String sql = "";
                CLDBCommon.cESParams param = new CLDBCommon.cESParams();

                switch (tableName.ToLower())
                {
                    case "es_repcase":
                    case "es_casepic":
                    case "es_caselink":
                    case "es_workitem":
                    case "es_v_witodo":
                    case "es_log":
                        DBHelper.SetCol(ref param, "rcId", rcId);
                        rs = m_oDba.SelectTable(tableName, "*", param);
                        break;
                    case "es_tmp":
                    case "es_tmpprop":
                    case "es_tmpsheet":
                    case "es_v_rtts":
                    case "es_v_rtfs":
                    case "es_v_rtfstd":
                    case "es_v_rtfidbind":
                    case "es_v_rtflink":
                    case "es_v_dataref":
                    case "es_wftask":
                        DBHelper.SetCol(ref param, "rtId", rtId);
                        rs = m_oDba.SelectTable(tableName, "*", param);
                        break;
                    case "es_v_acl":
                        sql = "select * from ES_v_Acl where objId in (select objId from ES_Tmp where rtId=?)";
                        DBHelper.SetCol(ref param, "rtId", rtId);
                        rs = m_oDba.ExecQuery(sql, param);
                        break;
                    // An unrecognised name leaves rs as passed in and still returns true.
                    default:
                        break;
                }                
                return true;
            }
            catch (Exception e)
            {
                SetErr("Error in cESM.GetCaseInfo: " + e.Message, CESEnum_ErrType.Customed);
                // After a failure rs is reset to null, so the caller must not reuse an older
                // recordset.
                rs = null;
                return false;
            }
        }
        

        /// <summary>
        /// 批量插入图片&链接关联记录
        /// </summary>
        /// <param name="arrPl"></param>
        /// <param name="picCount"></param>
        /// <param name="linkCount"></param>
        /// <returns></returns>
        public bool BatchInsPicOrLink(CESType_PicOrLinkInfo[,] arrPl, int picCount, int linkCount)
        {
            bool bToRollback = false;
            ClearErr();
            try
            {
                // All pictures and links are inserted within one transaction.
                BeginTrans(ref bToRollback);

                if (!this.casePicRepo.InsertPicsAndLinks(arrPl, picCount, linkCount))
                {
                    SetErr(this.casePicRepo.ErrInfo);
                    return false;
                }
                bool ret = CommitTrans(ref bToRollback);
                return ret;
            }
            catch (Exception e)
            {
                SetErr("Error in cESM.BatchInsPicOrLink: " + e.Message, CESEnum_ErrType.Customed);
                RollbackTrans(ref bToRollback);
                return false;
            }
            finally
            {
                // EndTrans runs on every path, including the early return and the exception path
                // after RollbackTrans.
                EndTrans(bToRollback);
            }
        }


        /// <summary>
        /// 获取图片附件读取口令
        /// </summary>
         public string GetSysPwd()
         {
            // The repository value is returned as is; the error state is neither cleared nor set.
            return this.casePicRepo.FileServerSysPwd();
         }

        /// <summary>
        /// 获取PAX文件的实际路径，如果为监管端附件，则提取至本地，再返回
        /// 修改为返回根目录的名字
        /// </summary>
        /// <param name="kk">pax文件名</param>
        /// <param name="no">附件卷宗号</param>
        /// <param name="isFromNo">attachment is from source or one copy file</param>
        /// <returns>本地的物理路径</returns>
        public string SrcPicToLocal(String kk, String no,int isFromNo=0)
        {
            string dir = "";
            try
            {
                ClearErr();
                // WritePicFile fills dir by ref, and that value is returned as set; if it throws,
                // the result is "" and the error is recorded.
                this.casePicRepo.WritePicFile(kk, no, ref dir, isFromNo, false);
                return dir;
            }
            catch (Exception e)
            {
                SetErr(e.Message, CESEnum_ErrType.Customed);
                return "";
            }

        }
        /// <summary>
        /// 根据传入的docId查询caxOfficeId和caxrcId,目前应该使用rcId
        /// 如果想建立一个文档从属于多个案件的关系，需要新建其他的专用表来生成关系
        /// * 例如想建立 ES_DMDOC_RC 这样的单对多的关系
        /// </summary>
        public string GetCaxRcId(int docId, string rtId)
        {

           string retCaxRcId = "";

           CLDBCommon.cESParams param = new CLDBCommon.cESParams();

           // The variable holds the SQL text, not the result. The query picks the RC_ID with the
           // highest REVISION among ES_DMDOC_RC rows for docId with CAXFORM=1 whose case belongs
           // to template rtId.
           retCaxRcId = "select top 1 RC_ID as rcId from ES_DMDOC_RC a, ES_RepCase b" 
               + "  where a.DOC_ID=? and a.CAXFORM=1 and b.rtId=? and "
               + "     a.RC_Id=b.rcId " 
               + " order by a.REVISION DESC" ;

           // SQLite has no TOP, so the same query ends with LIMIT 1 instead.
           if (m_oDba.DBMSType == CLDBCommon.DBMSTypes.SQLite)
           {
               retCaxRcId = "select RC_ID as rcId from ES_DMDOC_RC a, ES_RepCase b" 
                   + "  where a.DOC_ID=? and a.CAXFORM=1 and b.rtId=? and "
                   + "     a.RC_Id=b.rcId " 
                   + " order by a.REVISION DESC limit 1";
           }

           // Parameters are added in the order of the ? placeholders: docId first, then rtId.
           DBHelper.SetCol(ref param, "docId", docId);
           DBHelper.SetCol(ref param, "rtId", rtId);

           CLDBCommon.IESRecordset rs = null;
           ClearErr();
           try
           {
               rs = m_oDba.ExecQuery(retCaxRcId, param);
               // No matching document link returns "" with no error set, just as a failure does
               // apart from the error.
               if (rs.eof) return "";

               string result = rs.get_fieldsText("rcId", "");
               return result;

           }
           catch (Exception e)
           {
               SetErr("Error in cESM.GetCaxRcId: " + e.Message, CESEnum_ErrType.Customed);
               return "";
           }
           finally
           {
               if (rs != null)
                   rs.Dispose();
           }
        }

        public void setCaxCaller(ref object entry)
        {
        }
  

    }


    /// <summary>Ids of the built-in barcode standards (ES_FillStd.BuiltInId): webLink encodes its bound values as a web link.</summary>
    public enum CESEnum_SysBarCodeType
    {
        /// <summary>
        /// CreateBarcodePic compares BuiltInId with this value only when the barcode definition is
        /// built-in.
        /// </summary>
        webLink = 1,
    }
