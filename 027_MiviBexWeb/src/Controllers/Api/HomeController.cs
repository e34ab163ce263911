/*
 * Exports BI report data as downloadable files through Web API and also stores two small per-user
 * settings. ExportComponent and ExportBoard load a component or a dashboard. The GetDownLoadStream
 * overloads apply the posted filters and build a DataSet. GetResponse writes that DataSet as xls
 * or pdf under ~/UpFiles, optionally embedding a watermarked picture decoded from the request, and
 * returns it as an attachment. ExportBoard runs CheckRights before exporting, and each generated
 * file is deleted by a background task shortly after the response is built.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;

namespace MiviBex.Web.Controllers.Api
{
    /// <summary>
    /// API控制类
    /// </summary>
    [Area("api")]
    public class HomeController : BaseApiController
    {
        #region Private Methods
        /// <summary>
        /// pos is the index in the request URL where "/api/home" begins; the text before it is the
        /// site root used to fetch the finished file back. The method returns the 404 response
        /// built further down unless the file is written, exists and is fetched.
        /// </summary>
        public HttpResponseMessage GetResponse(DataSet ds, string fileName, int pos, byte[] picArr)
        {
            try
            {

                // The name is passed through FilterInvalidChar before it is mapped under
                // ~/UpFiles.
                fileName = fileName.FilterInvalidChar();
                fileName = GetHttpContext().ServerMapPath("~/UpFiles/" + fileName);

                bool flag = false;
                string fileImage = "";

                // The picture is saved beside the target with ".jpg" appended, so
                // "Sales-12-yyyyMMdd.xls" gives "Sales-12-yyyyMMdd.xls.jpg".
                string fileSrc = fileName + ".jpg";

                // DrawWords fills these by ref, and they are passed on only to WritePDF.
                int wordWidth = 0, wordHeight = 0;

                if (picArr != null)
                {
                    if (ImageHelper.SaveFile(picArr, fileSrc))
                    {
                        // Watermark settings always come from the record with Id 1; colours
                        // containing "rgba" go through ColorToRgba, others through
                        // ColorTranslator.FromHtml, for example "#FF0000".
                        ES_BIWaterMarkModel water = ES_BIWaterMarkBLL.Get(new ES_BIWaterMarkModel { Id = 1 });

                        Color color = water.Color.ToLower().Contains("rgba") ? water.Color.ToLower().ColorToRgba() : ColorTranslator.FromHtml(water.Color);

                        // DrawWords returns the path of the new watermarked image, so the raw .jpg
                        // can be deleted. If SaveFile fails, fileImage stays empty and the export
                        // carries no picture.
                        fileImage = WaterImageHelper.DrawWords(fileSrc, color, ref wordWidth, ref wordHeight, water.WaterWord, (FontFamilys)water.FontFamily, (FontStyle)water.FontStyle, (ImagePosition)water.Position, water.FontSize);

                        if (File.Exists(fileSrc))
                        {
                            File.Delete(fileSrc);
                        }
                    }
                }

                // The extension decides the output: xls goes to ExcelHelper and pdf to PDFHelper.
                // Any other name returns the watermarked image itself; without an image, fileName
                // becomes empty, the existence check fails and the 404 stands.
                if (fileName.ToLower().EndsWith("xls") || fileName.ToLower().EndsWith("pdf"))
                {
                    if (string.IsNullOrWhiteSpace(fileImage))
                    {
                        flag = fileName.ToLower().EndsWith("xls") ? ExcelHelper.WriteExcel(ds, fileName, null) : PDFHelper.WritePDF(ds, fileName, null, 0, 0);
                    }
                    else
                    {
                        // The whole image is loaded into memory and the stream is closed before
                        // the temporary image file is deleted below.
                        using (var filestream = new FileStream(fileImage, FileMode.Open, FileAccess.Read))
                        {
                            byte[] imageArr = new byte[filestream.Length];
                            filestream.Read(imageArr, 0, imageArr.Length);
                            flag = fileName.ToLower().EndsWith("xls") ? ExcelHelper.WriteExcel(ds, fileName, imageArr) : PDFHelper.WritePDF(ds, fileName, imageArr, wordWidth, wordHeight);
                        }

                        if (File.Exists(fileImage))
                        {
                            File.Delete(fileImage);
                        }
                    }
                }
                else
                {
                    fileName = fileImage;
                    flag = true;
                }

                // 404 is the default and is replaced only on a successful fetch.
                HttpResponseMessage res = new RetInfo(ErrCode.ERROR_NOTFOUNDRES, LangHelper.GetString("R65571")).ToResMsg(HttpStatusCode.NotFound);

                if (flag)
                {

                    string shortFileName = Path.GetFileName(fileName);
                    if (!string.IsNullOrWhiteSpace(fileName) && File.Exists(fileName))
                    {
                        // The file is fetched over HTTP from the same site. For a URL ending
                        // "/app/api/home/ExportBoard", the prefix up to pos ends in "/app", so the
                        // request goes to "/app/UpFiles/" plus the short name. The timeout is set
                        // to 60 s.
                        HttpWebRequest request = (HttpWebRequest)WebRequest.Create(base.Request.RequestUri.ToString().SafeSubString(0, pos) + "/UpFiles/" + shortFileName);

                        //默认超时时间是100秒
                        request.Timeout = 60000;

                        // The stream is not read here; StreamContent reads it when the response
                        // body is sent.
                        Stream strm = request.GetResponse().GetResponseStream();

                        if (strm != null)
                        {
                            res = new HttpResponseMessage(HttpStatusCode.OK);

                            res.Content = new StreamContent(strm);

                            // 设置文件类型

                            res.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");

                            // 设置下载文件名称

                            if (GetHttpContext().Request.Browser.Browser != "Firefox")
                            {
                                // Browsers other than Firefox get the name UTF-8 URL-encoded, with
                                // "+" turned back into spaces, so non-ASCII names keep their form
                                // in Content-Disposition.
                                shortFileName = HttpUtility.UrlEncode(Encoding.UTF8.GetBytes(shortFileName)).Replace("+", " ");
                            }

                            res.Content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment")
                            {
                                FileName = Path.GetFileName(shortFileName)
                            };

                            // No-cache headers make each export download afresh.
                            res.Headers.Add("pragma", "no-cache");
                            res.Headers.Add("cache-control", "no-cache");
                        }
                    }
                }

                //删除临时文件
                Task.Factory.StartNew(() =>
                {
                    // The 500 ms pause runs on a background thread. fileName here is either the
                    // xls/pdf path or the watermark image path.
                    if (File.Exists(fileName))
                    {
                        System.Threading.Thread.Sleep(500);
                        File.Delete(fileName);
                    }
                });
                return res;
            }
            catch (Exception e)
            {
                // Any exception becomes a 404 carrying the exception message.
                var resM = new RetInfo(ErrCode.ERROR_NOTFOUNDRES, e.Message).ToResMsg(HttpStatusCode.NotFound);
                throw new HttpResponseException(resM);
            }
        }

        /// <summary>
        /// Single-component export always produces xls, named "Title-CId-yyyyMMdd.xls", or
        /// "CId-yyyyMMdd.xls" when the title is blank.
        /// </summary>
        private HttpResponseMessage GetDownLoadStream(ES_BIComponentModel c)
        {
            string fileName = (string.IsNullOrWhiteSpace(c.Title) ? "" : c.Title + "-") + c.CId + "-" + DateTime.Now.ToString("yyyyMMdd") + ".xls";
            HttpRequest request = GetRequest();

            string base64Info = request["base64Info"];

            byte[] picArr = null;
            if (!string.IsNullOrWhiteSpace(base64Info))
            {
                // base64Info is split on "base64," and the second piece is decoded, as in a data
                // URL such as "data:image/png;base64,...".
                picArr = Convert.FromBase64String(base64Info.Split(new[] { "base64," }, StringSplitOptions.RemoveEmptyEntries)[1]);
            }

            //动态条件查询条件
            ES_BIComponentBLL.GetDynamicFilter(c, request["filterWhere"]);

            // The search runs on a lowercased copy so the route's casing does not matter; -1 is
            // rejected further down.
            int rowPos = base.Request.RequestUri.ToString().ToLower().IndexOf("/api/home");

            // drillSkip is -1 when absent, and "reset" forces 0. Any value of 0 or more runs
            // SkipDrillFilter before GetDrillFilter applies drillData, and the linkage filter is
            // applied last.
            int drillSkip = ConvertHelper.ToInt32(request["drillSkip"] ?? "-1");

            if (ConvertHelper.ToBoolean(request["reset"]))
            {
                drillSkip = 0;
            }

            if (drillSkip > -1)
            {
                //下钻查询条件
                ES_BIComponentBLL.SkipDrillFilter(c, drillSkip);
            }
            //下钻查询条件
            ES_BIComponentBLL.GetDrillFilter(c, request["drillData"]);

            //联动查询条件
            ES_BIComponentBLL.GetLinkageFilter(c, request["linkageData"]);

            // This check runs after the filters are applied, so a URL without "/api/home" still
            // gets the filters set before the 404 is thrown.
            if (rowPos < 0)
            {
                var resM = new RetInfo(ErrCode.ERROR_NOTFOUNDRES, LangHelper.GetString("R65571")).ToResMsg(HttpStatusCode.NotFound);
                throw new HttpResponseException(resM);
            }

            DataSet ds = new DataSet();

            // Pivot tables are exported from the HTML posted in "htmlTable" plus CId rather than
            // re-queried. The table is named after the title, or the CId, followed by
            // "_pivotTable".
            if (c.ChartType == (int)ChartType.PivotTable)
            {
                var htmlTable = request["htmlTable" + c.CId].String2HtmlTable();
                var dt = htmlTable.HtmlTable2DataTable();
                dt.TableName = (string.IsNullOrWhiteSpace(c.Title) ? c.CId.ToString() : c.Title) + "_pivotTable";
                ds.Tables.Add(dt);
            }
            else
            {
                //取出全部数据
                string tempsql = "";

                // Other chart types are queried for the current user; the SQL text returned
                // through tempsql is discarded.
                ds.Tables.Add(ES_BIComponentBLL.GetTable(c, BaseInfo.UserModel, ref tempsql));
            }

            return GetResponse(ds, fileName, rowPos, picArr);
        }

        /// <summary>
        /// 导出大屏
        /// </summary>
        /// <param name="model"></param>
        /// <param name="type"></param>
        /// <returns></returns>
        private HttpResponseMessage GetDownLoadStream(ES_BIDashBoardModel model, string type = "xls")
        {
            // type becomes the extension, and GetResponse builds a document only for xls or pdf.
            string fileName = model.BoardName + "-" + model.ObjId + "-" + DateTime.Now.ToString("yyyyMMdd") + "." + type;
            HttpRequest request = GetRequest();

            string base64Info = request["base64Info"];

            byte[] picArr = null;
            if (!string.IsNullOrWhiteSpace(base64Info))
            {
                picArr = Convert.FromBase64String(base64Info.Split(new[] { "base64," }, StringSplitOptions.RemoveEmptyEntries)[1]);
            }

            int rowPos = base.Request.RequestUri.ToString().ToLower().IndexOf("/api/home");

            if (rowPos < 0)
            {
                var resM = new RetInfo(ErrCode.ERROR_NOTFOUNDRES, LangHelper.GetString("R65571")).ToResMsg(HttpStatusCode.NotFound);
                throw new HttpResponseException(resM);
            }

            // All components of the board are loaded, but only those with Type 3 are exported.
            List<ES_BIComponentModel> list = ES_BIComponentBLL.GetList(new ES_BIComponentModel { ObjId = model.ObjId }, false);

            DataSet ds = new DataSet();
            //仅仅到出报表组件
            foreach (var c in list.Where(o => o.Type == 3))
            {
                DataTable dt = null;

                if (c.ChartType == (int)ChartType.PivotTable)
                {
                    var htmlTable = request["htmlTable" + c.CId].String2HtmlTable();
                    dt = htmlTable.HtmlTable2DataTable();
                    dt.TableName = (string.IsNullOrWhiteSpace(c.Title) ? c.CId.ToString() : c.Title) + "_pivotTable";
                    // A DataSet cannot hold two tables with the same name, so a clash adds the
                    // CId. Two pivots titled "Sales" with CId 7 and 9 become "Sales_pivotTable"
                    // and "Sales_9_pivotTable".
                    if (ds.Tables.Contains(dt.TableName))
                    {
                        dt.TableName = c.Title + "_" + c.CId + "_pivotTable";
                    }
                }
                else
                {
                    // Each component is reloaded by CId, and the same request filters are applied
                    // to every non-pivot component.
                    var cm = ES_BIComponentBLL.Get(new ES_BIComponentModel { CId = c.CId });
                    //动态条件查询条件
                    ES_BIComponentBLL.GetDynamicFilter(cm, request["filterWhere"]);

                    int drillSkip = ConvertHelper.ToInt32(request["drillSkip"] ?? "-1");

                    if (ConvertHelper.ToBoolean(request["reset"]))
                    {
                        drillSkip = 0;
                    }

                    if (drillSkip > -1)
                    {
                        //下钻查询条件
                        ES_BIComponentBLL.SkipDrillFilter(cm, drillSkip);
                    }
                    //下钻查询条件
                    ES_BIComponentBLL.GetDrillFilter(cm, request["drillData"]);

                    //联动查询条件
                    ES_BIComponentBLL.GetLinkageFilter(cm, request["linkageData"]);

                    string tempsql = "";
                    dt = ES_BIComponentBLL.GetTable(cm, BaseInfo.UserModel, ref tempsql);
                }

                // Null tables are skipped rather than added.
                if (dt != null)
                {
                    ds.Tables.Add(dt);
                }
            }

            return GetResponse(ds, fileName, rowPos, picArr);
        }

        /// <summary>
        /// Admins pass without a check; other users pass only when CheckDashBoardRights returns OK.
        /// </summary>
        private bool CheckRights(ES_BIDashBoardModel board)
        {

            if (!ES_DtDesignAclBLL.IsAdmin(BaseInfo.UserModel))
            {
                //看权限
                ErrCode error = ES_SesLogBLL.CheckDashBoardRights(BaseInfo.UserModel, board.ObjId);

                if (error != ErrCode.OK)
                {
                    return false;
                }
            }
            return true;
        }

        #endregion
        /// <summary>
        /// 导出组件数据文件
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public object ExportComponent(int cid)
        {
            ES_BIComponentModel c = ES_BIComponentBLL.Get(new ES_BIComponentModel { CId = cid });
            return GetDownLoadStream(c);
        }

        /// <summary>
        /// 导出大屏数据文件
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public object ExportBoard(int objId, string type = "xls")
        {
            // A rights failure yields 403 rather than running the export.
            ES_BIDashBoardModel model = ES_BIDashBoardBLL.Get(new ES_BIDashBoardModel { ObjId = objId });

            if (CheckRights(model))
            {
                return GetDownLoadStream(model, type);
            }

            var resM = new RetInfo(ErrCode.ERROR_NOTFOUNDRES, LangHelper.GetString("R65571")).ToResMsg(HttpStatusCode.Forbidden);
            throw new HttpResponseException(resM);

        }

        /// <summary>
        /// 设置是否显示引导菜单
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public object ShowGuide()
        {

            HttpRequest request = GetRequest();
            // Only an existing guide record is updated; with none, nothing is stored and true is
            // still returned.
            bool showGuide = ConvertHelper.ToBoolean(request["ShowGuide"]);
            ES_BIGuideModel entity = ES_BIGuideBLL.Get(new ES_BIGuideModel { UserId = BaseInfo.UID });
            if (entity != null)
            {
                entity.ShowGuide = showGuide;
                ES_BIGuideBLL.Update(entity);
            }
            return true.ToResMsg();
        }

        [HttpPost]
        public object ResetTokenExpire()
        {


            //重新计算token过期时间
            ES_SesLogBLL.ResetTokenExpire();

            // Returns true after the token expiry is recalculated.
            return true.ToResMsg();

        }

    }
}
