/*
 * Handles dashboard components in four ways. It saves an uploaded image and records its web path
 * on the component. It clones a component together with its analysis rows. It builds map chart
 * series from a query result. It lays out a default dashboard from chosen table fields. All
 * methods are static and share no state, and they persist through this class's Add, Get, Update
 * and GenSQLTxt and the field, drill and filter BLL classes. In AutoCreate, each chart is added
 * first, then its fields, and only then is its SQL regenerated.
 */
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Web;
using System.Data.SqlClient;

namespace MiviBex.BLL
{
    public partial class ES_BIComponentBLL
    {
        #region "存储文件"
        public static RetInfo UploadFile(HttpPostedFile file, string fileFormName, MiviBex.Model.ES_BIComponentModel component, MiviBex.Model.ES_SesLogModel user, bool bgColor = false)
        {
            // A zero-length post counts as no upload, so success is returned and the component is
            // left unchanged.
            if (file.ContentLength == 0)
            {
                return new RetInfo(ErrCode.ERR_SUCCESS);
            }
            List<string> allowExts = new List<string> { ".jpg", ".png", ".gif", ".jpeg" };
            // The extension is lowered, so ".PNG" passes the same check as ".png".
            string ext = Path.GetExtension(file.FileName).ToLower();
            if (!allowExts.Contains(ext))
            {
                LogHelper.Error("上传" + ext + "文件，允许上传" + ConvertHelper.ToArrayString(allowExts.ToArray()));
                return new RetInfo(ErrCode.ERR_UPLOAD_FILE_TYPE, ErrCode.ERR_UPLOAD_FILE_TYPE.GetDescription(true));
            }

            string token = CommonHelper.GenToken();
            // relapath begins with a backslash. For ObjId 12, token "abc" and ".png" it is
            // "\12\abc.png", which the assignments below turn into "res/12/abc.png".
            string relapath = @"\" + component.ObjId + @"\" + token + ext;
            string uploadDir = @"Upload\bipic";
            // Each ObjId gets its own folder under BIROOT\Upload\bipic, created on first upload.
            if (!Directory.Exists(ConfigHelper.GetValue("BIROOT") + @"\" + uploadDir + @"\" + component.ObjId))
            {
                Directory.CreateDirectory(ConfigHelper.GetValue("BIROOT") + @"\" + uploadDir + @"\" + component.ObjId);
            }
            string fullPath = ConfigHelper.GetValue("BIROOT") + "\\" + uploadDir + relapath;
            file.SaveAs(fullPath);

            // StaticType 4 takes the path as button picture and 2 as static picture. Other types
            // only get it when bgColor is set. Only the in-memory model is changed here, and
            // nothing writes it back.
            if (component.StaticType == 4)
            {
                component.StaticButtonPic = "res/" + relapath.Replace("\\", "/").TrimStart(new char[] { '/' });
            }
            else if (component.StaticType == 2)
            {
                component.StaticPic = "res/" + relapath.Replace("\\", "/").TrimStart(new char[] { '/' });
            }
            if (bgColor)
            {
                component.BGColor = "res/" + relapath.Replace("\\", "/").TrimStart(new char[] { '/' });
            }
            return new RetInfo(ErrCode.ERR_SUCCESS);
        }
        #endregion
        #region "克隆图表"
        public static int CloneComponent(MiviBex.Model.ES_BIComponentModel srcComponent)
        {
            // Add inserts the source model itself and returns the new id. The loops below then
            // change CId and DrillId on the source's own child objects, so the passed-in model
            // ends up describing the clone.
            int cid = Add(srcComponent);

            // Only Type 3 components carry analysis fields, drills and a filter to copy. Other
            // types clone just the component row.
            if (srcComponent.Type == 3)
            {
                if (srcComponent.AnalyseFldList != null)
                {
                    foreach (MiviBex.Model.ES_BIAnalyseFldModel fld in srcComponent.AnalyseFldList)
                    {
                        fld.CId = cid;
                        //是否存在下钻设置
                        if (fld.DrillId > 0)
                        {
                            // The drill is found by the field's old DrillId, added under the new
                            // CId, and its new id written back. The field must be added after its
                            // drill so it stores the new id.
                            ES_BIAnalyseDrillModel drill = srcComponent.AnalyseDrillList.FirstOrDefault(b => b.DrillId == fld.DrillId);
                            drill.CId = cid;
                            fld.DrillId = ES_BIAnalyseDrillBLL.Add(drill);
                        }
                        ES_BIAnalyseFldBLL.Add(fld);
                    }
                }
                if (srcComponent.AnalyseFilter != null)
                {
                    srcComponent.AnalyseFilter.CId = cid;
                    ES_BIAnalyseFilterBLL.Add(srcComponent.AnalyseFilter);
                }
            }
            return cid;
        }
        #endregion

        #region "获取echart地图series"
        public static List<object> GetEChartMapSeries(MiviBex.Model.ES_BIComponentModel component, DataTable table, List<MiviBex.Model.ES_BITableGeoMatchModel> geoMatchList, ref string loadMapName, List<MiviBex.Model.ES_BIGeoModel> geoList)
        {
            //分组字段
            List<MiviBex.Model.ES_BIAnalyseFldModel> groupFlds = (component.Table == null) ? new List<MiviBex.Model.ES_BIAnalyseFldModel>() : component.AnalyseFldList.Where(b => b.Status == 1 && b.Axis == AxisType.METRICS_GROUP).ToList();
            //统计字段
            List<MiviBex.Model.ES_BIAnalyseFldModel> statFlds = (component.Table == null) ? new List<MiviBex.Model.ES_BIAnalyseFldModel>() : component.AnalyseFldList.Where(b => b.Status == 1 && b.Axis == AxisType.METRICS_STAT).ToList();

            List<object> series = new List<object>();
            #region "地图默认值"
            // Series are built only for ChartType 8 with a table. Anything else returns an empty
            // list and leaves loadMapName as passed.
            if (component.ChartType == 8 && table != null)
            {
                //地图map1下数据行政区匹配成功，设置属性geoCoord
                bool geoCoord = true;
                string provinceName = "";
                if (groupFlds.Count > 0 && statFlds.Count > 0 && table != null)
                {
                    //从统计开始
                    for (int i = groupFlds.Count; i < table.Columns.Count; i++)
                    {
                        List<object> data = new List<object>();
                        string statColName = table.Columns[i].ColumnName;
                        foreach (DataRow dr in table.Rows)
                        {
                            // Rows are matched by the text of their first column, and null becomes
                            // "(null)". An unmatched row keeps its raw value as the name and
                            // disables map selection.
                            MiviBex.Model.ES_BITableGeoMatchModel geoMatch = geoMatchList.FirstOrDefault(g => g.UserGeoName == (dr[0] == null ? "(null)" : dr[0].ToString()));
                            data.Add(new { name = geoMatch == null ? dr[0] : geoMatch.GeoName, value = dr[statColName] });
                            //没匹配上地域
                            if (geoMatch == null)
                            {
                                geoCoord = false;
                            }
                            //数据按省市匹配
                            if (geoMatch != null && !string.IsNullOrWhiteSpace(geoMatch.ParentGeoName))
                            {
                                // ParentGeoName loses its parentheses and is split on '-'. "(X-Y)"
                                // gives X and Y, each added with the row's value, followed by an
                                // area entry marked type 0.
                                string gpname = geoMatch.ParentGeoName.TrimStart(new char[] { '(' });
                                gpname = gpname.TrimEnd(new char[] { ')' });
                                string[] arr = gpname.Split(new char[] { '-' });
                                for (int j = 0; j < arr.Length; j++)
                                {
                                    //输出所有国家和省名字
                                    if (j == arr.Length - 1 && string.IsNullOrWhiteSpace(provinceName))
                                    {
                                        provinceName = arr[j];
                                    }
                                    else if (j == arr.Length - 1 && geoCoord && provinceName != arr[j])
                                    {
                                        geoCoord = false;
                                    }
                                    //输出 ["中国","北京",{name:'北京市',value:700}]
                                    data.Add(new { name = arr[j], value = dr[statColName] });
                                }
                                //输出好地域
                                data.Add(new { name = LangHelper.GetString("Chart_Area"), value = dr[statColName], type = 0 });
                            }
                        }
                        string name = ES_BIAnalyseFldBLL.GetFinalFldName(component.AnalyseFldList[i]);
                        series.Add(new { name = name, data = data });
                    }

                }
                // Only when every row matched and all share one province is loadMapName replaced.
                // It takes the MapName of the first geo whose GeoName is a prefix of that
                // province, and if none is found the passed value is kept.
                if (geoCoord&&!string.IsNullOrWhiteSpace(provinceName))
                {
                    MiviBex.Model.ES_BIGeoModel geo = geoList.FirstOrDefault(g => provinceName.StartsWith(g.GeoName));
                    loadMapName = geo==null?loadMapName:geo.MapName;
                }
            }
            #endregion
            return series;
        }
        #endregion

        #region "创建图表"
        public static void AutoCreate(MiviBex.Model.ES_BIDashBoardModel board, int tableId, List<MiviBex.Model.AutoCreateFld> selFld)
        {
            //指标
            //汇总指标
            //表格
            MiviBex.Model.ES_BITableModel table = ES_BITableBLL.Get(new MiviBex.Model.ES_BITableModel { TableId = tableId });
            // An unknown table id creates nothing at all.
            if (table == null)
            {
                return;
            }

            MiviBex.Model.ES_BIComponentModel c;
            //主题
            c = new MiviBex.Model.ES_BIComponentModel { ObjId = board.ObjId, Type = 1, StaticType = 1, FilterType = 0, Margin = "0,2,0,0", ChartType = 0, ChartStyle = 0, Title = table.TableName + LangHelper.GetString("Chart_Analysis"), StaticTxt = "<h1>" + table.TableName + "</h1>" + LangHelper.GetString("Chart_Fieldsummary") + "<br/>@FILTER" };
            c.TitleHtml = c.Title;
            int cid = Add(c);
            //指标
            int prow = 1;
            // Index components take their Margin start from prow and pcol. prow steps 1, 3, 5, 7,
            // 9, then resets to 1 as pcol advances. With six index fields the margins run 1,2 to
            // 9,2 and then 1,3, which leaves prow 3 and pcol 3 for the refresh button.
            int pcol = 2;
            foreach (AutoCreateFld f in selFld.Where(s => s.IsIndex == true))
            {
                c = new MiviBex.Model.ES_BIComponentModel { ObjId = board.ObjId, Type = 2, StaticType = 0, FilterType = 10, Margin = prow + "," + pcol + ",6,2", ChartType = 0, ChartStyle = 0, Title = f.fldname, FilterTableId = tableId, FilterTableFldIds = f.fld.ToString(), TableId = tableId };
                c.TitleHtml = c.Title;
                cid = Add(c);
                if (prow >= 9)
                {
                    prow = 1;
                    pcol++;
                }
                else
                {
                    prow += 2;
                }
            }
            //按钮
            c = new MiviBex.Model.ES_BIComponentModel {
                ObjId = board.ObjId,
                Type = 1,
                StaticType = 4,
                StaticButtonClick = 4,
                StaticButtonTheme = 1,
                StaticButtonType = 1,
                FilterType = 0,
                Margin = prow + "," + pcol + ",6,2",
                ChartType = 0,
                ChartStyle = 0,
                Title = "refresh",
                StaticTxt = "refresh",
                FilterTableId = 0,
                FilterTableFldIds = "",
                TableId = tableId
            };
            c.TitleHtml = c.Title;
            cid = Add(c);
            //指标
            pcol = pcol + 1;
            // Aggregate starts from an empty seed, so the suffix is empty if no selected field is an
            // index with a sum mode other than DoNotStat. With fields "A" and "B" the title ends in "_A_B".
            c = new MiviBex.Model.ES_BIComponentModel { ObjId = board.ObjId, Type = 3, StaticType = 0, FilterType = 0, Margin = "0," + pcol + ",18,4", ChartType = 4, ChartStyle = 1, ChartSize="5,5", Title = table.TableName +" "+ LangHelper.GetString("Chart_Summary") + selFld.Where(s => s.IsIndex == true && s.sum != SumMode.DoNotStat).Select(s => s.fldname).Aggregate("", (i, j) => i + "_" + j), TableId = tableId };
            c.TitleHtml = c.Title;
            cid = Add(c);
            // Ordering by sum puts fields without a sum mode first. A sum above zero selects axis
            // 3, otherwise 1, and every row uses OrderNum 1.
            foreach (AutoCreateFld f in selFld.OrderBy(s=>s.sum))
            {
                ES_BIAnalyseFldBLL.Add(new MiviBex.Model.ES_BIAnalyseFldModel { Axis = f.sum > 0 ? 3 : 1, CId = cid, OrderNum = 1, TableFldId = f.fld, Status = 1, SumMode = f.sum, Rename = f.fldname });
            }
            //重新生成查询语句
            c = ES_BIComponentBLL.Get(new MiviBex.Model.ES_BIComponentModel { CId = cid });
            c.SQLTxt = ES_BIComponentBLL.GenSQLTxt(c);
            ES_BIComponentBLL.Update(c);

            //表格
            c = new MiviBex.Model.ES_BIComponentModel { ObjId = board.ObjId, Type = 3, StaticType = 0, FilterType = 0, Margin = "0," + (pcol + 5) + ",18,5", ChartType = 1, ChartStyle = 0, Title = table.TableName, TableId = tableId };
            c.TitleHtml = c.Title;
            cid = Add(c);
            // Index fields come first. OrderBy is a stable sort, so fields in each group keep the
            // order they were selected in.
            foreach (AutoCreateFld f in selFld.OrderBy(s => s.IsIndex ? 0 : 1))
            {
                ES_BIAnalyseFldBLL.Add(new MiviBex.Model.ES_BIAnalyseFldModel { Axis = f.sum > 0 ? 3 : 1, CId = cid, OrderNum = 1, TableFldId = f.fld, Status = 1, SumMode = f.sum, Rename = f.fldname });
            }
            //重新生成查询语句
            c = ES_BIComponentBLL.Get(new MiviBex.Model.ES_BIComponentModel { CId = cid });
            c.SQLTxt = ES_BIComponentBLL.GenSQLTxt(c);
            ES_BIComponentBLL.Update(c);
        }
        #endregion
    }
}
