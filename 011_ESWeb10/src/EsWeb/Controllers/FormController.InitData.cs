/*
 * Backs a form controller's export, file download, watermark preview, record deletion and
 * initial-data import actions. Export renders one document per record from the record type's
 * template into a timestamped folder under the session work directory, optionally converts the
 * results to PDF, and returns either the single file or a zip of the folder. Initial-data import
 * is staged: GetInitTbls resets the cached state for a record type that has no workflow, and each
 * GetExcelData call reads an uploaded workbook into one table of that state and filters it.
 * GetInitTblData then pages through what was stored. The state is cached under a key built only
 * from the record type id, and a detail table's filtering reads the main table's stored rows, so
 * the main table must be loaded first.
 */
using System.Collections.Generic;

using System.Web.Mvc;
using EsWeb.Models;
using CLDBCommon;
using Fleck;
using System;
using ICSharpCode.SharpZipLib.Zip;
using System.IO;
using System.Linq;
using EsWeb.Utility;
using System.Text.RegularExpressions;
using System.Data;

namespace EsWeb.Controllers
{
    public partial class FormController : BaseApiController
    {
        /// <summary>
        /// Returns the path of the exported file, or of a zip when more than one file was produced.
        /// proc receives progress percentages: 3 after the records are resolved, 5 after the
        /// template is loaded, up to 95 over the record loop, and 60 to 100 during PDF conversion.
        /// </summary>
        private string CreateRcFileForExport(
            string rtId,
            List<string> names,
            bool isAll = false,
            string sort = "",
            int order = 0,
            string grp = "",
            string filter = "",
            string kw = "",
            List<string> ids = null,
            Action<int> proc = null,
            bool protect = false, bool subdir = false, bool attach = false,
            CESEnum_ExportFileType exportFileType = CESEnum_ExportFileType.WordOrExcelOnly,
            string globalFilter = "")
        {
            // The tick count gives each export its own folder, so files from separate exports
            // never collide.
            var dir = st.loginInfo.workDir + Path.DirectorySeparatorChar + DateTime.Now.Ticks;
            if (!Directory.Exists(dir)) Directory.CreateDirectory(dir);

            var rcId = false;
            // A "rcId" entry in names means file names may include field values, so the record
            // rows must be loaded and field ids mapped to their column captions.
            if (names.Exists(t => t == "rcId")) rcId = true;
            var fld2Name = new Dictionary<string, string>();
            var tbl = GetRtTables(rtId);
            if (rcId)
            {
                var fld = tbl[0];
                foreach (var fldName in fld.Fields)
                {
                    // Keys are field ids as strings, so numeric entries of names can be looked up
                    // directly; the value is the alias when set, otherwise the name.
                    fld2Name.Add(fldName.Id.ToString(), string.IsNullOrEmpty(fldName.Alias) ? fldName.Name : fldName.Alias);
                }
            }

            var tblData = (DataTable)null;
            // Full rows are needed when exporting everything or when naming by field values;
            // otherwise only the ids are known, and a one-column table of ids stands in for the
            // row set.
            if (isAll || rcId)
            {
                var total = "";
                tblData = GetRcForExport(rtId, ref total, sort, order, grp, filter, kw, String.Join(",", ids), null, false, false, 0, false, globalFilter);
                if (isAll)
                {
                    // When isAll is set, the record ids come from the query result rather than
                    // from the caller.
                    ids = tblData.Rows.Cast<DataRow>().Select(t => t["_rcId"].ToString()).ToList();
                }
            }
            else
            {
                tblData = new DataTable();
                tblData.Columns.Add("_rcId");
                foreach (var id in ids)
                {

                    tblData.Rows.Add(new[] { id });
                }
            }


            proc?.Invoke(3);


            var tmpRepo = new cTmpRepo();
            tmpRepo.Connect(st);
            var cTmp = tmpRepo.GetOne(rtId, CESEnum_KeyName.esByRt, false, true);
            var name = "";
            var ext = "";
            // GetTmpFile fills name and ext by reference; ext is later appended to every candidate
            // file name.
            if (!tmpRepo.GetTmpFile(rtId, ref name, ref ext, (CESEnum_fileFormat)cTmp.FileFormat))
            {
                throw new Exception(tmpRepo.ErrDescription);
            }
            // A template-level export type overrides the caller's value unless the template keeps
            // the default WordOrExcelOnly.
            if (cTmp.Prop.ExportFileType != CESEnum_ExportFileType.WordOrExcelOnly)
            {
                exportFileType = cTmp.Prop.ExportFileType;
            }
            var pwd = "";
            var wmImgPath = "";
            if (protect)
            {
                pwd = cTmp.Prop.ProtectPwd;
                // The template password wins; without one, a password is fetched for the current
                // session, from the "ESSystem" connection when the user is linked (userLinkId >
                // 0).
                if (string.IsNullOrEmpty(pwd))
                {
                    string pb = "";
                    var tmpSafeRepo = new ESTmpSafeRepo();
                    if (st.loginInfo.userLinkId > 0)
                        tmpSafeRepo.Connect(st, "ESSystem");
                    else
                        tmpSafeRepo.Connect(st);
                    if (!tmpSafeRepo.GetPwd(st.loginInfo.sesId, ref pb))
                    {
                        throw new Exception(tmpSafeRepo.ErrDescription);
                    }
                    pwd = pb;
                }
                // Watermark type 1 needs a rendered image on disk. It is written under workDir,
                // not the export folder, so it is not part of the returned files.
                if (cTmp.Prop.ESWaterMarking != null && cTmp.Prop.ESWaterMarking.WaterMarking.Type == 1)
                {
                    wmImgPath = st.loginInfo.workDir + Path.DirectorySeparatorChar + RandomHelper.RandCode(10) + cTmp.Prop.ESWaterMarking.WaterMarking.ImageFormat;
                    cTmp.Prop.ESWaterMarking.WaterMarking.CreatePic(ref wmImgPath, false);
                    cTmp.Prop.ESWaterMarking.WaterMarking.ImagePath = wmImgPath;
                }
            }


            proc?.Invoke(5);

            var oDicPdf = new Dictionary<string, string>();
            var no = 0;
            foreach (DataRow row in tblData.Rows)
            {
                no++;
                var rcId2 = row["_rcId"].ToString();


                //匹配Excel名称
                var exportName = "";
                // File names are built from names in order: "tmp" adds the template name, "no"
                // adds the 1-based row number, and a numeric id adds that field's value. For
                // example, names ["tmp","no"] with template name "Order" on the 2nd row gives
                // "_Order_2", trimmed to "Order_2".
                foreach (var n in names)
                {
                    if (n == "tmp")
                        exportName += "_" + cTmp.RtName;
                    if (n == "no")
                        exportName += "_" + no;
                    if (Regex.IsMatch(n, @"^\d+$"))
                    {
                        if (fld2Name.ContainsKey(n))
                        {
                            exportName += "_" + row[fld2Name[n]].ToString();
                        }
                    }
                }
                // Every part starts with "_", so removing the first character drops the leading
                // separator.
                exportName = exportName.Substring(1);

                // On a name clash in the export folder, suffixes start at (2): idx is
                // pre-incremented from 1. If "Order_2.xlsx" exists and "Order_2(2).xlsx" does not,
                // the name becomes "Order_2(2)".
                if (System.IO.File.Exists(dir + Path.DirectorySeparatorChar + exportName + ext))
                {
                    var idx = 1;
                    while (System.IO.File.Exists(dir + Path.DirectorySeparatorChar + exportName + "(" + (++idx) + ")" + ext)) ;
                    exportName = exportName + "(" + idx + ")";
                }

                //导出表单
                var path = subdir ? (dir + Path.DirectorySeparatorChar + exportName) : dir;
                if (!Directory.Exists(path)) Directory.CreateDirectory(path);
                // The watermark is passed only for protected exports. oDicPdf is handed to every
                // call, and any entries it gets come from here, since this is the only call that
                // receives it.
                EsWeb.Utility.ExportUtil.Export(
                    st,
                    thisConn.localDba,
                    rtId,
                    rcId2,
                    path,
                    exportName,
                    name,
                    exportFileType,
                    pwd,
                    cTmp.Prop.SelLockedCell,
                    attach,
                    protect ? cTmp.Prop.ESWaterMarking : null,
                    tbl,
                    oDicPdf);

                //写日志
                var cRepRepo = new cRepCaseRepo();
                cRepRepo.Connect(st);
                var cRep = cRepRepo.GetOne(rcId2);
                // Each exported record writes its own user-operation log entry, using the record's
                // description and workflow instance.
                var summary = Util.GetString(mRm, "R84309", "导出表单");
                var detail = summary + ", " + cRep.Desc;
                DBHelper.LogAction(st, summary, detail, cRep.RtId, rcId2, cRep.WiId,
                    CESEnum_LogType.UserOperation);

                //进度90
                proc?.Invoke(((int)((no * 90 / tblData.Rows.Count) * (oDicPdf.Count <= 0 ? 1 : 0.6))) + 5);
            }

            if (oDicPdf.Count > 0)
            {
                PdfOperator.Excel2PDF(oDicPdf, p => { proc?.Invoke((int)(60 + p * 0.4)); });
                // When the requested type is plain Word/Excel, the dictionary's key files are
                // deleted after conversion, so only the converted output remains in the folder.
                if (exportFileType == CESEnum_ExportFileType.WordOrExcelOnly)
                {
                    foreach (var str in oDicPdf.Keys)
                    {
                        System.IO.File.Delete(str);
                    }
                }
            }

            // Subfolders are included, so subdir exports are collected as well.
            var paths = Directory.GetFiles(dir, "*", SearchOption.AllDirectories);
            var ret = paths[0];
            if (paths.Length > 1)
            {
                ret = dir + ".zip";
                var zip = ZipFile.Create(ret);
                zip.BeginUpdate();
                foreach (var fileName in paths)
                {
                    // Entry names are relative to the export folder, which keeps any per-record
                    // subfolders inside the archive.
                    zip.Add(fileName, fileName.Substring(dir.Length + 1));
                }
                zip.CommitUpdate();
                zip.Close();
                // The zip is written beside the folder, not inside it, so the folder can be
                // removed; a failed delete is ignored and the zip path is still returned.
                try { Directory.Delete(dir, true); } catch { }

            }
            return ret;
        }

        /// <summary>
        /// The token must equal the MD5 of no plus the session id; any mismatch is reported as a
        /// missing file, so the session that issued the link is the only one that can open it.
        /// </summary>
        public ActionResult GetPicLink(String tk, String no, CESEnum_PicOrLink type)
        {
            if (tk != Util.Md5(no + st.loginInfo.sesId)) throw new FileNotFoundException();
            // A file already in the work directory whose path contains no is reused; otherwise it
            // is fetched through picToLocal.
            var path = Directory.GetFiles(st.loginInfo.workDir).Where(t => t.Contains(no)).FirstOrDefault();
            if (String.IsNullOrEmpty(path))
            {
                var repo = new cESM();
                repo.Connect(st);
                path = repo.picToLocal(no, (int)type);
                if (String.IsNullOrEmpty(path))
                {
                    EchoError(repo);
                }
            }
            var isPic = System.Text.RegularExpressions.Regex.IsMatch(path, @"(bmp|jpg|jpeg|png|gif)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            var name = Path.GetFileName(path);
            // Picture names drop everything up to and including the first underscore, so
            // "abc_photo.png" is served as "photo.png". A name without "_" is unchanged, because
            // IndexOf returns -1 and the substring then starts at 0.
            if (type == CESEnum_PicOrLink.ePic) name = name.Substring(name.IndexOf("_") + 1);
            // The content type is "images/" plus the extension for bmp, jpg, jpeg, png and gif,
            // and "application/" plus the extension for anything else.
            return _File(path, (!isPic ? "application/" : "images/") + Path.GetExtension(path).TrimStart('.'), name);
        }

        public ActionResult GetWaterMarkingPreview(string waterMarkJson)
        {
            PostWaterMark water = ConvertHelper.ToJsonObj<PostWaterMark>(waterMarkJson);
            ESWaterMarking mWater = new ESWaterMarking();
            var waterDef = mWater.WaterMarking;
            waterDef.Type = water.Type;
            waterDef.Word = water.Word;
            waterDef.WordDesc = water.WordDesc;
            waterDef.FontName = water.FontName;
            waterDef.FontSize = water.FontSize;
            waterDef.Angle = water.Angle;
            // An image is decoded only for non-zero types; type 0 keeps Image null.
            waterDef.Image = water.Type == 0 ? null : PrintHelper.Base64ToImage(water.Image);
            waterDef.Opacity = water.Opacity;
            waterDef.Width = water.Width;
            waterDef.Height = water.Height;
            waterDef.Position = water.Position;
            waterDef.ImgWidth = water.ImgWidth;
            waterDef.ImgHeight = water.ImgHeight;

            string fontColor = water.FontColor;
            // FontColor is read as three hex pairs after the first character, so it needs at least
            // seven characters. Whatever the variable names say, the three-argument Color.FromArgb
            // overload takes red, green and blue at full opacity, so "#FF8000" gives (255,128,0).
            int alpha = Convert.ToInt32("0x" + fontColor.Substring(1, 2), 16);
            int red = Convert.ToInt32("0x" + fontColor.Substring(3, 2), 16);
            int green = Convert.ToInt32("0x" + fontColor.Substring(5, 2), 16);
            waterDef.FontColor = System.Drawing.Color.FromArgb(alpha, red, green);
            string imgpath = st.loginInfo.workDir + Path.DirectorySeparatorChar + "wmPreview.png";
            string name = Path.GetFileName(imgpath);
            // The preview is always rendered at 500×500, overriding the posted size.
            waterDef.Width = 500;
            waterDef.Height = 500;
            // Every preview writes to the same wmPreview.png in the session work directory,
            // replacing the previous one.
            waterDef.CreatePic(ref imgpath, true);
            // Forces a collection and runs pending finalizers before the file is handed to _File.
            GC.Collect();
            GC.WaitForPendingFinalizers();
            return _File(imgpath, "images/" + Path.GetExtension(imgpath).TrimStart('.'), name);
        }

        public ApiResult Delete(
            string rcId,
            List<string> rcIds,
            string rtId
            )
        {
            // A single rcId is accepted when no list is given, and duplicates are removed before
            // the delete.
            if (rcIds == null) rcIds = new List<string> { rcId };
            rcIds = rcIds.Distinct().ToList();
            var repo = new EsWeb.Utility.ESWebCore.WebBookRepo(st);
            if (!repo.Delete(rcIds, rtId)) EchoError(repo);

            return Api();
        }

        public ApiResult GetInitTbls(string rtId)
        {
            var tbls = GetTabDefs(rtId, false, false, false, 0, false);
            foreach (var tbl in tbls.Where(t => t.IsMain))
            {
                tbl.IsMain = true;
            }

            //验证是否有办理过审批
            int totalRec = 0;

            var repo = new cWorkflowRepo();
            repo.Connect(st);
            var hasWf = repo.HasWorkflow(rtId, true);

            if (hasWf)
            {
                // The task list is comma-separated; each entry starting with "ACT:" is returned
                // together with its position in the full list.
                var tmp = repo.GetWfTasks(rtId, ref totalRec).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                var acts = tmp.Select((t, i) => new zs<string, string> { a = t, idx = i }).Where(t => t.a.StartsWith("ACT:"));
                return Api(new { tbls, hasWf, acts, totalRec });
            }

            // The cached import state is reset only when the record type has no workflow.
            SetInitData(rtId, new InitDataModel());
            return Api(new { tbls, hasWf });
        }

        /// <summary>
        /// Staged initial-data import for one record type: imported rows by table id, and each
        /// table's relations to MainTblId.
        /// </summary>
        class InitDataModel
        {
            public int MainTblId { get; set; }
            public Dictionary<int, DataTable> Tables { get; set; } = new Dictionary<int, DataTable>();
            public Dictionary<int, List<InitDataRelModel>> Rels { get; set; } = new Dictionary<int, List<InitDataRelModel>>();
            public List<InitDataRelModel> GetTableRels(int tblId)
            {
                // tblId must already be a key in Rels: the indexer throws for a missing key, and
                // the fallback to the main table's relations applies only when the stored value is
                // null.
                if (tblId == MainTblId) return null;
                var ret = Rels[tblId];
                if (ret == null) ret = Rels[MainTblId];
                return ret;
            }
        }
        public class InitDataRelModel
        {
            /// <summary>
            /// In GetExcelData, RefFldId 0 marks a relation with no main-table field chosen and
            /// fails the match. OpId 6 makes the filter compare the main-table column with '0'
            /// instead of with a detail value.
            /// </summary>
            public int FldId { get; set; }
            public int OpId { get; set; }
            public int RefFldId { get; set; }
            /// <summary>The main table's field and the detail table's field that join a detail row to its main row.</summary>
            public string MainFld { get; set; }
            public string SubFld { get; set; }
        }

        /// <summary>A table of an initial-data import (by name) with the relations that join it to the main table.</summary>
        public class InitDataRelsModel
        {
            public string Name { get; set; }
            public List<InitDataRelModel> Rels { get; set; } = new List<InitDataRelModel>();
        }

        InitDataModel GetInitData(string rtId)
        {
            // The key depends only on rtId. A missing entry yields a new, uncached model, and
            // nothing is stored until SetInitData is called.
            var ret = Cache.Get<InitDataModel>("INIT_DATA_" + rtId);
            if (ret == null) ret = new InitDataModel();
            return ret;
        }

        void SetInitData(string rtId, InitDataModel datas)
        {
            Cache.Set("INIT_DATA_" + rtId, datas);
        }

        public ApiResult GetInitTblData(string rtId, int tblId, int page, int size)
        {
            var idata = GetInitData(rtId);
            if (!idata.Tables.ContainsKey(tblId)) return Api();
            var data = idata.Tables[tblId];
            var total = data.Rows.Count;
            // Clone copies only the schema; rows (page-1)*size up to page*size-1 are copied,
            // clipped at total. For example, page 2, size 10, total 15 copies rows 10–14.
            var ndata = data.Clone();
            for (var i = (page - 1) * size; i < Math.Min(total, page * size); i++)
            {
                ndata.Rows.Add(data.Rows[i].ItemArray);
            }
            return Api(Util.MakeDataPage(ndata, page, size, total));
        }

        public ApiResult GetExcelData(string rtId, string key, int tblId, int mainId, string fillerFld, List<InitDataRelModel> rels)
        {
            // ".xls" and ".xls_" keys are read as the old binary format; every other key is read
            // as xlsx.
            CESEnum_fileFormat fileFormat = key.EndsWith(".xls") || key.EndsWith(".xls_") ? CESEnum_fileFormat.xls : CESEnum_fileFormat.xlsx;
            var excelPath = st.loginInfo.workDir + Path.DirectorySeparatorChar + key;
            var workRoot = Path.GetFullPath(st.loginInfo.workDir + Path.DirectorySeparatorChar);
            // The resolved path must stay under the session work directory; a key that escapes it,
            // for example with "..", is reported as a missing file.
            if (!Path.GetFullPath(excelPath).StartsWith(workRoot, StringComparison.OrdinalIgnoreCase)) throw new FileNotFoundException();
            var datas = ExcelHelper.ReadExcel(excelPath, false, fileFormat);
            // Only the first sheet is imported.
            var dt = datas.Tables[0];
            var tbls = GetTmpTables(rtId, 0);
            var tbl = tbls.Where(t => t.Id == tblId).FirstOrDefault();
            // A table with primary-key fields is treated as the one to deduplicate against the
            // database further down.
            var isMain = !String.IsNullOrEmpty(tbl.PkFlds);
            if (tblId == mainId && !string.IsNullOrEmpty(fillerFld) && !dt.Columns.Contains(fillerFld))
            {
                return Api(-1, "not match", new { fldMatch = false, fldList = new List<string> { fillerFld } });
            }
            var fldMatch = false;
            string ColName(ESRtField f) => string.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias;
            var notMatchFlds = new List<string>();
            // Columns are matched by field alias, or by name when there is no alias. One matching
            // column is enough for fldMatch, but every primary-key field must have a column.
            foreach (var fld in tbl.Fields)
            {
                var name = string.IsNullOrEmpty(fld.Alias) ? fld.Name : fld.Alias;
                if (dt.Columns.Contains(name))
                {
                    fldMatch = true;
                }
                else if (fld.IsPk)
                {
                    notMatchFlds.Add(name);
                }
                if (fld.BaseType == CESEnum_BaseType.esBaseTypeDate)
                {
                    if (dt.Columns.Contains(name))
                    {
                        foreach (DataRow row in dt.Rows)
                        {
                            var s = row[name].ToString();
                            double db;
                            // Purely numeric date cells are Excel serial day numbers; FromOADate
                            // turns them into DateTime text, and other text is left as is.
                            if (Regex.IsMatch(s, @"^\d+(\.)?(\d+)?$") && double.TryParse(s, out db))
                            {
                                var dtime = DateTime.FromOADate(db);
                                row[name] = dtime.ToString();
                            }
                        }
                    }
                }
                else if (fld.BaseType == CESEnum_BaseType.esBaseTypeNum)
                {
                    if (dt.Columns.Contains(name))
                    {
                        foreach (DataRow row in dt.Rows)
                        {
                            var s = row[name];
                            // Empty numeric cells become 0.
                            if (s == DBNull.Value)
                                row[name] = 0;
                        }
                    }
                }
            }
            if (tblId != mainId)
            {
                // For a detail table, relations whose main-table field is still unset (RefFldId 0)
                // count as unmatched columns.
                notMatchFlds.AddRange(rels.Where(t => t.RefFldId == 0).Select(t => ColName(tbl.Fields[t.FldId])));
            }
            var isMatchSuccess = notMatchFlds.Count == 0;
            if (!fldMatch || !isMatchSuccess)
            {
                return Api(-1, "not match", new { fldMatch, isMatchSuccess, fldList = notMatchFlds });
            }
            else
            {
                var idata = GetInitData(rtId);
                idata.MainTblId = mainId;
                idata.Tables[tblId] = dt;
                idata.Rels[tblId] = rels;
                // Helper columns whose names start with "_sheetNo" are dropped before the table is
                // stored.
                var rm = idata.Tables[tblId].Columns.Cast<DataColumn>().Where(t => t.ColumnName.StartsWith("_sheetNo")).Select(t => t.ColumnName).ToArray();
                foreach (var n in rm) idata.Tables[tblId].Columns.Remove(n);
                if (mainId != tblId && rels != null && rels.Count > 0)
                {
                    // Here the main table must already be stored, or the dictionary indexer
                    // throws.
                    var parentDt = idata.Tables[mainId];
                    // relFilter is a composite format string whose placeholder numbers are
                    // RefFldId and FldId - 1. string.Format fills them positionally from the
                    // per-row array built in relation order, and the result is evaluated with
                    // DataTable.Select on the main table.
                    var relFilter = string.Join(" and ", rels.Select(t => t.OpId == 6 ? "{" + t.RefFldId + "}='0'" : "{" + t.RefFldId + "}='{" + (t.FldId - 1) + "}'"));
                    // Detail rows with no matching main row are removed. The loop runs backward so
                    // that RemoveAt does not shift rows not yet visited.
                    for (var i = dt.Rows.Count - 1; i >= 0; i--)
                    {
                        var row = dt.Rows[i];
                        var rowRelFilter = string.Format(relFilter, rels.Select(t => t.OpId == 6 ? t.FldId.ToString() : row[ColName(tbl.Fields[(t.FldId - 1)])].ToString()).ToArray());
                        if (parentDt.Select(rowRelFilter).Count() == 0)
                        {
                            dt.Rows.RemoveAt(i);
                        }
                    }
                }
                List<string> pkList = new List<string>();
                //匹配主键
                if (isMain)
                {
                    List<string> dupPkCols = new List<string>();
                    List<string> allPkCols = new List<string>();
                    string pkColVals;

                    ESRtFields pkFields = tbl.Fields;
                    IEnumerable<string> u = pkFields.Where(t => t.IsPk).Select(t => t.Name);
                    // Keys are the primary-key values joined with ", ". A key seen twice in the
                    // file goes to dupPkCols; each first sighting goes to allPkCols.
                    foreach (DataRow r1 in dt.Rows)
                    {
                        pkColVals = String.Join(", ", u.Select(field => r1[ColName(tbl.Fields.Item(field))]).ToArray());
                        if (allPkCols.Contains(pkColVals))
                            dupPkCols.Add(pkColVals);
                        else
                            allPkCols.Add(pkColVals);
                    }
                    string flds = String.Join(", ", tbl.Fields.Select(t => t.Name));

                    var db = DBHelper.CreateDba(st);
                    CLDBCommon.cESParams p = new CLDBCommon.cESParams();
                    // Loads every row of the target table so that file keys already present in the
                    // database end up in pkList.
                    var rs = db.ExecQuery("select " + flds + " from " + tbl.Name, p, null);
                    var dt1 = Util.ToDataTable(rs);

                    foreach (DataRow r1 in dt1.Rows)
                    {
                        pkColVals = String.Join(", ", u.Select(field => r1[field]).ToArray());

                        if (allPkCols.Contains(pkColVals))
                            pkList.Add(pkColVals);
                        else
                            allPkCols.Add(pkColVals);
                    }
                    // The staged table is rebuilt without rows whose key exists in the database,
                    // and only the first row of each duplicated key is kept. For example, file
                    // keys A, B, B, C with C already stored leave A and the first B, and pkList is
                    // [C].
                    if (pkList.Count > 0 || dupPkCols.Count > 0)
                    {
                        List<string> seenpkList1 = new List<string>();
                        DataTable dtTmpData = dt.Clone();
                        foreach (DataRow row in dt.Rows)
                        {
                            var cols = String.Join(", ", u.Select(field => row[field]).ToArray());
                            if (!pkList.Contains(cols))
                            {
                                if (dupPkCols.Contains(cols))
                                {
                                    if (!seenpkList1.Contains(cols))
                                    {
                                        dtTmpData.Rows.Add(row.ItemArray);
                                        seenpkList1.Add(cols);
                                    }
                                }
                                else
                                {
                                    dtTmpData.Rows.Add(row.ItemArray);
                                }

                            }
                        }
                        idata.Tables[tblId] = dtTmpData;
                    }
                }
                SetInitData(rtId, idata);
                // Returns the number of rows staged for this table and the keys skipped because
                // they already exist.
                return Api(new { recsSetupTotal = idata.Tables[tblId].Rows.Count, pkList });
            }
        }
    }
}
