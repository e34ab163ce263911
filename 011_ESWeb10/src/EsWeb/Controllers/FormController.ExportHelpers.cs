/*
 * Builds export payloads for the form controller. One path turns a saved query's results into an
 * Excel workbook, and another zips a record type's pictures and attachments. The rest return
 * DataTables of record and sub-table data. In the query path, the query is loaded and its filters
 * applied, rows are fetched and hidden columns dropped. With files, pictures and links are
 * downloaded into a per-call temp directory and their cells become LinkVal objects. With
 * sub-tables, values gathered from the main rows filter one extra sheet per sub-table. The session
 * state `st`, resource manager `mRm` and `thisConn` come from the base controller and are shared
 * by every method.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Http;
using CLDBCommon;
using System.IO;
using Newtonsoft.Json;
using Fleck;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
    public partial class FormController : BaseApiController
    {
        #region 公共导出方法
        /// <summary>
        /// Collects the non-empty cell values of picture/signature columns and of link columns as
        /// codes, downloads them into dir, then rewrites each matching cell as a LinkVal. Its Path
        /// holds only the local file name, so the workbook points at files by name. Columns match a
        /// field by FldName or Alias. Cells whose code is not in the returned dictionary keep their
        /// original value.
        /// </summary>
        void DealQryPicLinkFldForExport(DataTable dt, cESQryFlds flds, string dir)
        {
            // picFlds is a deferred query, so Count() and each foreach below re-run it against
            // dt.Columns; the column set is not changed here, so every run gives the same names.
            var picFlds = from DataColumn col in dt.Columns where flds.Any(o=>(o.FldName == col.ColumnName || o.Alias == col.ColumnName) && (o.IsPicFld || o.IsSignFld)) select col.ColumnName;
            var picCodes = new List<string>();
            if (picFlds.Count() > 0)
            {
                foreach (DataRow row in dt.Rows)
                {
                    foreach (var fld in picFlds)
                    {
                        if (!String.IsNullOrEmpty(row[fld].ToString()))
                        {
                            picCodes.Add(row[fld].ToString());
                        }
                    }
                    
                }
            }
            var linkFlds = from DataColumn col in dt.Columns where flds.Any(o => (o.FldName == col.ColumnName || o.Alias == col.ColumnName) && (o.IsLinkFld)) select col.ColumnName;
            var linkCodes = new List<string>();
            if (linkFlds.Count() > 0)
            {
                foreach (DataRow row in dt.Rows)
                {
                    foreach (var fld in linkFlds)
                    {
                        if (!String.IsNullOrEmpty(row[fld].ToString()))
                        {
                            linkCodes.Add(row[fld].ToString());
                        }
                    }
                }
            }
            // The directory and connection are set up only when at least one code exists; with no
            // picture or link values, nothing is downloaded and dt is left as it was.
            if (picCodes.Count > 0 || linkCodes.Count > 0)
            {
                if (!Directory.Exists(dir))
                {
                    Directory.CreateDirectory(dir);
                }
                var casePic = new ESCasePic();
                casePic.Connect(st);
                if (picCodes.Count > 0)
                {
                    //下载文件到本地
                    var nwPics = casePic.GetPicsToLocal(String.Join(",", picCodes.Distinct()), dir);
                    foreach (DataRow row in dt.Rows)
                    {
                        foreach (var fld in picFlds)
                        {
                            var resDispPic = row[fld].ToString();
                            if (!string.IsNullOrEmpty(resDispPic) && nwPics.ContainsKey(resDispPic))
                            {
                                // For pictures, No and Disp are both the code itself; only Path
                                // comes from the download.
                                row[fld] = new EsWeb.Utility.ESWebCore.LinkVal() { No = resDispPic, Disp = resDispPic, Path = Path.GetFileName(nwPics[resDispPic]) };
                            }
                        }
                    }
                }
                if (linkCodes.Count > 0)
                {
                    var nwLinks = new Dictionary<string, string>();
                    // nwLinks is filled with code to display text and the return value maps code
                    // to local path; both are looked up with the same code below.
                    var attPaths = casePic.GetLinksToLocal(String.Join(",", linkCodes.Distinct()), dir, nwLinks);
                    foreach (DataRow row in dt.Rows)
                    {
                        foreach (var fld in linkFlds)
                        {
                            var resDispPic = row[fld].ToString();
                            if (!string.IsNullOrEmpty(resDispPic) && nwLinks.ContainsKey(resDispPic))
                            {
                                // Disp here is the display text from nwLinks, unlike pictures,
                                // which show the raw code.
                                row[fld] = new EsWeb.Utility.ESWebCore.LinkVal() { No = resDispPic, Disp = nwLinks[resDispPic], Path = Path.GetFileName(attPaths[resDispPic]) };
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Zips the pictures and attachments of the records in ids for rtId. Files are written to a
        /// fresh temp directory and read into memory streams keyed by their path relative to that
        /// directory. The streams are then zipped and the directory deleted.
        /// </summary>
        MemoryStream CreatePicLinkFileForExport(string rtId, List<string> ids, Dictionary<int, string> dic, bool unzip = false)
        {

            var tab = GetTmpTables(rtId, 0);
            // The tick suffix gives each call its own directory; GetFullPath normalises it so its
            // length matches the prefix of the paths GetFiles returns.
            var tmpDir = Util.SesWorkDir(st) + System.IO.Path.DirectorySeparatorChar + "t" + DateTime.Now.Ticks;
            tmpDir = System.IO.Path.GetFullPath(tmpDir);
            if (!Directory.Exists(tmpDir))
            {
                Directory.CreateDirectory(tmpDir);
            }
            var pic = new cESM();
            pic.Connect(st);
            pic.PicLinkToLocal(tab, String.Join(",", ids), dic, tmpDir, unzip);

            DBHelper.LogAction(st, Util.GetString(mRm, "R84659", "导出图片/附件"), Util.GetString(mRm, "R84659", "导出图片/附件"), rtId, "", "", CESEnum_LogType.Backup);

            var zpDic = new Dictionary<string, MemoryStream>();
            if (Directory.Exists(tmpDir))
            {
                var files = Directory.GetFiles(tmpDir, "*",SearchOption.AllDirectories);
                foreach (var file in files)
                {                   
                    // The key keeps the leading separator, e.g. tmpDir "C:\w\t123" and file
                    // "C:\w\t123\a\p.jpg" give "\a\p.jpg".
                    zpDic.Add(file.Substring(tmpDir.Length), ExportUtil.GetMemoryStream(file));
                }
            }
            // All file contents are already held in memory, so the directory can be removed once
            // the zip is built.
            var strem = ExportUtil.Zip(zpDic);
            if (Directory.Exists(tmpDir))
            {
                Directory.Delete(tmpDir, true);
            }
            return strem;
        }

        /// <summary>
        /// Exports a saved query's list as an Excel stream. With withFile, the workbook and the
        /// downloaded pictures and attachments are zipped together. With withSub, each sub-table
        /// gets its own sheet, filtered by values taken from the main rows.
        /// </summary>
        MemoryStream CreateListFileForExportQry(int qryId, bool isAll = false, bool withFile = false, string name = "", string sort = "", int order = 0, string grp = "", string filter = "", string kw = "", int page = 0, int size = 0, bool withSub = false, string globalFilter="")
        {
            var tmpDir = Util.SesWorkDir(st) + System.IO.Path.DirectorySeparatorChar + "t" + DateTime.Now.Ticks;
            tmpDir = System.IO.Path.GetFullPath(tmpDir);

            var ds = new DataSet();
            var qryRepo = new ESQryRepo();
            qryRepo.Connect(st);
            var qry = qryRepo.GetOne(qryId, true, UserId, false);
            if (qry == null)
            {
                EchoError(qryRepo);
            }
            // Export is refused with error -1 when the query's bExport flag is false.
            if (!qry.bExport)
            {
                EchoError(-1, Util.GetString(mRm, "R84061", "您没有此操作权限"));
            }
            
            if (!String.IsNullOrEmpty(filter))
            {
                filter = GetFilter(filter);
            }
            if (!String.IsNullOrEmpty(globalFilter))
            {
                var gf = GetGlobalFilter(qry.Name, globalFilter);
                filter = qry.AppendFilterConds(filter, gf);
            }

            int itemCnt = 0;
            var hidenFlds = "";
            // isAll overrides the caller's paging with size 0 and page 1, the same pair used for
            // the sub-table queries below.
            if (isAll)
            {
                size = 0;
                page = 1;
            }
            var rs = qryRepo.GetData(qry, ref itemCnt, ref hidenFlds, size, page, filter, Util.ToGroupFilter(grp), false, sort, (CESEnum_OrdType)order, Util.ToKeywordFilter(kw));
            var dt = Util.ToDataTable(rs, Util.GetLinkFldNames(qry.Flds));
            if (qryRepo.ErrNumber != 0)
            {
                EchoError(qryRepo);
            }
            //主表附属查询的条件字段
            var mainFldCond = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (withSub)
            {
                foreach (var tab in qry.SubTabs)
                {
                    var mainFlds = qry.GetMainTabConfFld(tab.DtId);
                    foreach (var fld in mainFlds)
                    {
                        var fieldName = string.IsNullOrEmpty(fld.Alias) ? fld.FldName : fld.Alias;
                        if (!mainFldCond.ContainsKey(fieldName))
                        {
                            mainFldCond.Add(fieldName, "");
                        }
                    }   
                }
                // "_rcId" collects the record ids of the main rows; it later becomes mKeyStr for
                // each sub-table query.
                mainFldCond.Add("_rcId", "");
                SetMainFldCondData(rs, ref mainFldCond);
            }
            //获取要隐藏的列
            var hidenCols = hidenFlds.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            // A column is dropped when its caption starts with "<" or is listed in hidenFlds
            // returned by GetData.
            var hidCol = from DataColumn dc in dt.Columns where dc.Caption.IndexOf("<") == 0 || hidenCols.Contains(dc.Caption) select dc.Caption;

            //删除隐藏列
            foreach (var col in hidCol.ToList())
            {
                dt.Columns.Remove(col);
            }

            if (withFile)
            {
                // Must run after hidden columns are removed so only exported picture and link
                // columns are downloaded.
                DealQryPicLinkFldForExport(dt, qry.Flds, tmpDir);
            }
            // The sheet name comes from the query name with invalid characters filtered out.
            dt.TableName = qry.Name.FilterInvalidChar();
            ds.Tables.Add(dt);

            //是否带出附属子查询的清单
            if (withSub)
            {
                foreach (var tab in qry.SubTabs)
                {
                    var mainFlds = qry.GetMainTabConfFld(tab.DtId);
                    var mKeyStr = !mainFldCond.ContainsKey("_rcId") ? "" : mainFldCond["_rcId"];
                    // The sub-table filter is built from the main-row values gathered by
                    // SetMainFldCondData, restricted to the fields configured for this sub-table.
                    var filterSub = Util.ToQryCond(mainFldCond, mainFlds);
                    hidenFlds = "";
                    // Size 0 and page 1 are passed here for every sub-table, whatever paging the
                    // main list used.
                    rs = qryRepo.GetData(qry, ref itemCnt, ref hidenFlds, 0, 1, filterSub, Util.ToGroupFilter(grp), false, sort, (CESEnum_OrdType)order, Util.ToKeywordFilter(kw), 0, tab.DtId, "", mKeyStr);
                    dt = Util.ToDataTable(rs, Util.GetLinkFldNames(tab.Flds));
                    if (qryRepo.ErrNumber != 0)
                    {
                        EchoError(qryRepo);
                    }
                    if (withFile)
                    {
                        DealQryPicLinkFldForExport(dt, tab.Flds, tmpDir);
                    }
                    dt.TableName = tab.DtName;
                    ds.Tables.Add(dt);
                }
            }
            

            //按临时目录中的文件和表格数据生成Excel文件
            var strem = ExportUtil.Export2Excel(ds);
            if (withFile)
            {
                var zpDic = new Dictionary<string, MemoryStream>();
                if (Directory.Exists(tmpDir))
                {
                    var files = Directory.GetFiles(tmpDir, "*", SearchOption.AllDirectories);
                    foreach (var file in files)
                    {
                        zpDic.Add(file.Substring(tmpDir.Length), ExportUtil.GetMemoryStream(file));
                    }
                }
                // The workbook sits at the zip root under name + ".xlsx", beside the downloaded
                // files whose keys start with a separator.
                zpDic.Add(name + ".xlsx", strem);
                strem = ExportUtil.Zip(zpDic);
                if (Directory.Exists(tmpDir))
                {
                    Directory.Delete(tmpDir, true);
                }
            }
            //记录日志
            DBHelper.LogAction(st, Util.GetString(mRm, "R83281", "导出数据清单"), Util.GetString(mRm, "R81309", "自定义查询") + ":" + qry.Name, "", "", "", CESEnum_LogType.Backup);
            return strem;
        }

        /// <summary>
        /// Walks every row of rs and appends the value of each field named in mainFldCond to that
        /// key's list. Record ids are joined with "," and other values with "|*1+|-0|". The cursor
        /// is rewound to the first row before and after the walk.
        /// </summary>
        private void SetMainFldCondData(CLDBCommon.IESRecordset rs, ref Dictionary<string, string> mainFldCond)
        {
            //只能先移动到第一条 用来求字段数组
            rs.MoveFirst();
            while (!rs.eof)
            {
                for (int i = 0; i < rs.fieldCount; i++)
                {
                    var field = rs.get_fieldName(i);
                    if (mainFldCond.ContainsKey(field))
                    {
                        var fldValStr = mainFldCond[field];
                        // The field is compared in lower case, so any casing of "_rcid" takes the
                        // comma branch.
                        if (field.ToLower() == "_rcid")
                        {
                            //_rcid不需要后面的码值对应

                            Pubfunc.f_appItemToList(rs.get_fields(field)+"", ref fldValStr, ",", false);
                        }
                        else
                        {
                            Pubfunc.f_appItemToList(rs.get_fields(field) + "", ref fldValStr, "|*1+|-0|", false);
                        }
                        mainFldCond[field] = fldValStr;
                    }
                }
                rs.MoveNext();
            }
            rs.MoveFirst();
        }

        /// <summary>
        /// Fetches sub-table rows for the records in ids. Columns whose caption starts with "&lt;"
        /// are always removed. Columns listed as hidden are removed unless sysCol keeps them as
        /// system columns: "_rcid" always, "_rn" for non-simple tables, and also "_cn" for cross
        /// tables. When attach is false, no link-field names are passed to the table conversion.
        /// </summary>
        DataTable GetSubForExport(ESRtTable tab, List<string> ids, bool sysCol = false, bool attach = true)
        {
            //从系统记录获取子表数据
            int itemCnt = 0;
            var hidenFlds = "";
            var get = new cGetData();
            get.Connect(st);
            var rs = get.GetData(tab, ref itemCnt, ref hidenFlds, String.Join(",", ids), "");
            var dt = Util.ToDataTable(rs, attach ? Util.GetLinkFldNames(tab.Fields) : null);
            var exportSysCol = new List<string>();
            if (sysCol)
            {
                exportSysCol.Add("_rcid");
                if (tab.Style != CESEnum_TabStyle.simple)
                {
                    exportSysCol.Add("_rn");
                }
                if (tab.Style == CESEnum_TabStyle.cross)
                {
                    exportSysCol.Add("_cn");
                }
            }
            //获取要隐藏的列
            var hidenCols = hidenFlds.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            // Captions are lowercased before the system-column check, so "_RcId" still matches
            // "_rcid".
            var hidCol = from DataColumn dc in dt.Columns where dc.Caption.IndexOf("<") == 0 || (hidenCols.Contains(dc.Caption) && !exportSysCol.Contains(dc.Caption.ToLower())) select dc.Caption;
            //删除隐藏列
            foreach (var col in hidCol.ToList())
            {
                dt.Columns.Remove(col);
            }
            return dt;
        }

        DataTable GetRcForExport(string rtId, ref string hidFlds, string sort = "", int order = 0, string grp = "", string filter = "", string kw = "", string rcIds = "", List<string> links = null, bool isTodo = false, bool isDone = false, int wftId = 0, bool seachAllDetall = false, string globalFilter="")
        {
            var rtTabs = GetTmpTables(rtId, 0);
            int itemCnt = 0;
            
            if (!String.IsNullOrEmpty(filter))
            {
                filter = GetFilter(filter);
            }
            if (!String.IsNullOrEmpty(globalFilter))
            {
                // rtTabs[0] supplies the main table name here and in each data call below.
                var gf = GetGlobalFilter(rtTabs[0].RtName, globalFilter);
                filter = rtTabs.AppendFilterConds(filter, gf);
            }


            var get = new cGetData();
            get.Connect(st);
            

            // The shown-field setting is read from the user's options under the "export" key.
            var sugShFilds = Util.GetShowField(thisConn.m_oUserOption, "export", "");

            CLDBCommon.IESRecordset rs;
            if (isTodo)
            {
                rs = get.GetData_todo(rtId, rtTabs, rtTabs[0].Name, wftId, ref itemCnt, ref hidFlds, thisConn.m_oUserOption, 0, 0, st.loginInfo.userId, Util.ToGroupFilter(grp), filter, sugShFilds, Util.ToKeywordFilter(kw), sort, (CESEnum_OrdType)order, "", rcIds, !seachAllDetall);
            }
            else if (isDone)
            {
                rs = get.GetData_done(rtId, rtTabs, rtTabs[0].Name, wftId, ref itemCnt, ref hidFlds, thisConn.m_oUserOption, 0, 0, st.loginInfo.userId, Util.ToGroupFilter(grp), filter, sugShFilds, Util.ToKeywordFilter(kw), sort, (CESEnum_OrdType)order, "", false, rcIds);
            }else
            {
                rs = get.GetData(rtId, rtTabs, rtTabs[0].Name, ref itemCnt, ref hidFlds, thisConn.m_oUserOption, 0, 0, st.loginInfo.userId, Util.ToGroupFilter(grp), filter, sugShFilds, Util.ToKeywordFilter(kw), sort, (CESEnum_OrdType)order, "", rcIds);
            }
            // A null recordset means the data call failed, and the error is reported from the
            // cGetData instance.
            if (rs == null)
            {
                EchoError(get);
            }
            return Util.ToDataTable(rs, links);
        }
        #endregion
    }
}
