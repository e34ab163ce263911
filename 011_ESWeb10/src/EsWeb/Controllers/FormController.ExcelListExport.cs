/*
 * Produces a table export in the background so the request returns at once, with progress and the
 * finished file stored under the token `tk` through `Util.SaveFile`. After checking the login, it
 * queues one work item on the thread pool and returns an empty string. In that item, `type` 1
 * builds an rc file, `type` 2 zips picture files taken from picture-link columns, and any other
 * value builds a list workbook, or a zip when attachments are included. If any step throws, the
 * error message is stored under the same token with progress -1.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Http;
using System.Linq.Expressions;
using ESBasic;

using EsWeb.Models;

using ESBasic.ObjectManagement;
using System.Data;
using System.IO;

using ClESRule;






using Newtonsoft.Json;


using NPOI.HPSF;
using Util = EsWeb.Models.Util;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using NPOI.HSSF.Util;

using NPOI.XWPF.UserModel;
using NPOI.OpenXmlFormats.Dml.WordProcessing;

using CLDBCommon;
using System.Threading;
using NPOI.SS.Util;

namespace EsWeb.Controllers
{
    public partial class FormController : BaseApiController
    {
        #region 导出
        /// <summary>
        /// 导出为excel列表文件。
        /// </summary>
        public Object ExportExcelList(string rtId, bool isAll, bool attach, int type, List<string> names, string sort, int order, string grp, string filter, string kw,
            bool protect, bool subdir, List<string> ids, string picLinkFlds, string fileTypes, string tk, bool sysCol, bool isTodo, bool isDone, int wftId, CESEnum_ExportFileType exportFileType, bool unzip, string globalFilter)
        {
            // An `EmpId` of -1 means the caller is not logged in, so the call fails here before
            // any background work is queued.
            if (EmpId == -1)
            {
                throw new Exception("请重新登录。");
            }

            ManualResetEvent wait = new ManualResetEvent(false);
            ThreadPool.QueueUserWorkItem((obj) =>
            {
                try
                {
                    if (type == 1)
                    {
                        string rcFile = CreateRcFileForExport(rtId, names, isAll, sort, order, grp, filter, kw, ids,
                        (int a) =>
                        {
                            // Progress callback: each percentage reported while the rc file is
                            // built is stored under `tk` with no file attached.
                            Util.SaveFile(Cache, null, "", "", tk, a, "", "", "");
                        }, protect, subdir, attach, exportFileType, globalFilter);  // 先生成rc文件；

                        // The content type comes from the file extension, so "a.rc" gives
                        // "application/rc". Progress 100 marks the file as ready.
                        Util.SaveFile(Cache, null, Path.GetFileName(rcFile), "application/" + Path.GetExtension(rcFile).Trim('.'), tk, 100, "",
                            "", rcFile);
                    }
                    else if (type == 2)
                    {
                        // 根据图片链接列生成图片文件

                        Dictionary<int, string> oDicPdf = new Dictionary<int, string>();
                        // `picLinkFlds` holds comma-separated entries of four colon-separated
                        // parts. For example, "3:x:y:z" adds "x:y:z" to group 3. A non-numeric
                        // first part or fewer than four parts throws, and the catch below reports
                        // that failure.
                        string[] tmp = picLinkFlds.Split(',');

                        for (int i = 0; i < tmp.Length; i++)
                        {
                            var s = tmp[i];
                            string[] s1 = s.Split(':');

                            int a = int.Parse(s1[0]);
                            if (!oDicPdf.ContainsKey(a))
                            {
                                oDicPdf.Add(a, "");
                            }
                            string newPdf = oDicPdf[a];
                            Pubfunc.f_appItemToList(s1[1] + ":" + s1[2] + ":" + s1[3], ref newPdf);
                            oDicPdf[a] = newPdf;
                        }

                        // When everything is exported or no rows were picked, the same query is
                        // run again and the row ids are read from the `_rcId` column.
                        if (isAll || ids == null || ids.Count() == 0)
                        {
                            DataTable dtData = null;

                            // 重新找到id；
                            string sRcNames = "";
                            dtData = this.GetRcForExport(rtId, ref sRcNames, sort, order, grp, filter, kw, ids == null ? "" : string.Join(",", ids), null, false, false, 0, false, "");

                            ids = dtData.Rows.Cast<DataRow>().Select(row => row["_rcId"].ToString()).ToList();
                        }

                        DateTime now = DateTime.Now;
                        // The timestamp in yyMMddHHmmss form, 12 digits, becomes the download file
                        // name.
                        string sNow = now.ToString("yyMMddHHmmss");

                        MemoryStream memoryStream = this.CreatePicLinkFileForExport(rtId, ids, oDicPdf, unzip);

                        Util.SaveFile(Cache, memoryStream, sNow + ".zip", "application/x-zip-compressed", tk, 100, "", "", "");
                    }
                    else
                    {
                        DateTime now = DateTime.Now;
                        string sNow = now.ToString("yyMMddHHmmss");

                        MemoryStream memoryStream = this.CreateListFileForExport(rtId, sNow, isAll, sort, order, grp, filter, kw, ids, attach, sysCol, isTodo, isDone, wftId, globalFilter);

                        // Including attachments means several files, so they are packed as a zip.
                        // Otherwise a single .xlsx is stored.
                        if (attach)
                        {
                            Util.SaveFile(Cache, memoryStream, sNow + ".zip", "application/x-zip-compressed", tk, 100, "", "", "");
                        }
                        else
                        {
                            Util.SaveFile(Cache, memoryStream, sNow + ".xlsx", "application/excel", tk, 100, "", "", "");
                        }
                    }
                    wait.Set();
                }
                catch (Exception exp)
                {
                    // Progress -1 with the exception message lets whoever polls `tk` see that the
                    // export failed.
                    Util.SaveFile(Cache, null, "", "", tk, -1, "", exp.Message, "");
                    wait.Set();
                }
            });

            // The result is never returned here; the caller fetches it later by the token.
            return "";
        }

        #endregion
    }
}
