/*
 * Serves the template designer's requests for one report template. It saves posted fields into the
 * template's tables, takes an uploaded workbook as the template file, reads and writes print page
 * setup, and edits table and field structure. Each action creates a repository and connects it
 * with the session state (st or thisConn.m_stateForEsCore3). A false return from the repository
 * goes to EchoError, and results are wrapped by Api. SaveStyleFlds sends the post to
 * Save_NewTable, Save_Add or Save_Map, and these share NewRtTable and AddFldsToTab. Several
 * structure edits end with CacheHelper.ClearTmpCache so that later reads see the change.
 */
using System;
using System.Web;
using System.Web.Hosting;
using System.Web.Mvc;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Data;
using System.Collections.Generic;
using System.Linq;
using EsWeb.Models;
using EsWeb.Utility;
using ESBasic;
using ESBasic.ObjectManagement;
using Fleck;


namespace EsWeb.Controllers
{
    public partial class TmpDesignController : BaseApiController
    {
        #region 保存字段样式
        /// <summary>
        /// 保存字段样式
        /// </summary>
        public ApiResult SaveStyleFlds()
        {
            // Request["flds"] carries the whole post as JSON: template and sheet ids, optType,
            // style flags, table names and the defFlds list.
            var objPost = JsonConvert.DeserializeObject<PostStyleFlds>(Request["flds"]);
            var filter = new CESType_FilterRtTable
            {
                RtId = objPost.rtId,
                SheetId = objPost.sheetId
            };
            var rep = new ESRtTableRepo();
            rep.Connect(st, "","");
            // These are the template's tables on the posted sheet only; Save_Add and Save_Map
            // search them by name, and Save_NewTable does not use them.
            ESRtTables rtTables = rep.GetAll(filter, true, false, false, false);
            if (objPost.simple)
            {
                // A simple table gets style value 1, and NewRtTable then skips all
                // extension-direction settings for it.
                objPost.style = 1;
            }
            // result stays 0 when optType is not 1, 2 or 3, or when Save_Add finds no table by
            // that name; the version is then not incremented.
            int result = 0;
            if (objPost.optType == 1)//新建
            {
                result = Save_NewTable(rtTables, objPost, -1);
            }
            else if (objPost.optType == 2)//添加
            {
                result = Save_Add(rtTables, objPost, -1);
            }
            else if (objPost.optType == 3)//映射
            {
                result = Save_Map(rtTables, objPost);
            }
            // Each Save_* returns a table Id, so a positive value means a table was written and
            // the template version must move on.
            if (result > 0)
            {
                var repTmp = new cTmpRepo();
                repTmp.Connect(st, "", "");
                if (!repTmp.IncrementVer(objPost.rtId)) //更新模板版本号
                {
                    EchoError(repTmp);
                }
            }
            var rtRep = new ESRtTableRepo();
            rtRep.Connect(st, "", "");
            // This reload uses the rtId overload, not the sheet filter, so the client gets every
            // table of the template with its updated fields and Ids.
            ESRtTables newRtTables = rtRep.GetAll(objPost.rtId, true, false, false, false);
            return Api(new
            {
                Result = result,
                RtTables = newRtTables
                
            });
        }

        /// <summary>
        /// 新建表：以提交的表名、样式和字段建一张取数表并建其数据表（optCreate 为 1 时）；返回新表的 Id，sheetId 为 -1 时用提交的表页
        /// </summary>
        private int Save_NewTable(ESRtTables rtTables, PostStyleFlds objPost, int sheetId)
        {
            // SaveStyleFlds passes -1, so NewRtTable falls back to the posted sheetId.
            var t = NewRtTable(objPost, objPost.newTableName, sheetId);
            AddFldsToTab(t, objPost, null);
            var rep = new ESRtTableRepo();
            rep.Connect(st, "", "");
            // The returned value is t.Id as it stands after Add; the second argument asks for the
            // data table too when optCreate is 1.
            if (!rep.Add(ref t, objPost.optCreate == 1))
            {
                EchoError(rep);
            }
            return t.Id;
        }

        /// <summary>
        /// 添加字段：把提交的新字段加到已有的表（tableName）并保存；返回该表的 Id
        /// </summary>
        private int Save_Add(ESRtTables rtTables, PostStyleFlds objPost, int sheetId)
        {
            // A negative sheetId turns off the sheet check; rtTables is already filtered by sheet
            // in SaveStyleFlds.
            var t = rtTables.FirstOrDefault(x => x.Name == objPost.tableName && (sheetId < 0 || x.SheetId == sheetId));
            if (t == null)
            {
                return 0;
            }
            AddFldsToTab(t, objPost, null);
            var rep = new ESRtTableRepo();
            rep.Connect(st, "", "");
            // Only the field list of an existing table changes here; AddFldsToTab has already
            // renumbered old fields and appended the new ones.
            if (!rep.UpdateFlds(ref t, false))
            {
                EchoError(rep);
            }
            return t.Id;
        }

        /// <summary>
        /// 映射：提交的字段映射到已有数据表（mapTableId）的字段（MapFld），加到已有的表（tableName）或新建的表，表绑定到该数据表；返回表的 Id
        /// </summary>
        private int Save_Map(ESRtTables rtTables, PostStyleFlds objPost)
        {
            var dbRep = new ESDBTableRepo();
            dbRep.Connect(st, "", "");
            // AddFldsToTab reads dbt.Fields to resolve each new field's MapFld name, and
            // MapToTable takes dbt.Id.
            var dbt = dbRep.GetOne(objPost.mapTableId, true);
            if (dbt == null)
            {
                EchoError(dbRep);
            }
            var rep = new ESRtTableRepo();
            rep.Connect(st, "", "");
            // An existing table is matched by name alone. Otherwise a new one is named
            // newTableName, or mapTableName when that is empty. For example, newTableName "" and
            // mapTableName "Orders" give a table named "Orders".
            var t = rtTables.FirstOrDefault(x => x.Name == objPost.tableName)
                ?? NewRtTable(objPost, string.IsNullOrEmpty(objPost.newTableName) ? objPost.mapTableName : objPost.newTableName, -1);
            AddFldsToTab(t, objPost, dbt);
            if (!rep.MapToTable(ref t, dbt.Id))
            {
                EchoError(rep);
            }
            return t.Id;
        }

        /// <summary>
        /// Builds an ESRtTable in memory only; callers persist it. A negative sheetId means the
        /// posted sheet, and the int style is cast straight to CESEnum_TabStyle.
        /// </summary>
        private ESRtTable NewRtTable(PostStyleFlds objPost, string name, int sheetId)
        {
            var t = new ESRtTable
            {
                RtId = objPost.rtId,
                SheetId = sheetId < 0 ? objPost.sheetId : sheetId,
                Name = name,
                Style = (CESEnum_TabStyle)objPost.style
            };
            // 扩展方向只对非简单表有效，交叉表取第二组
            if (!objPost.simple)
            {
                // Each style copies only the flag it uses; any other style leaves both direction
                // flags at their defaults.
                if (t.Style == CESEnum_TabStyle.byRow)
                {
                    t.ExtDownward = objPost.extDownward;
                }
                else if (t.Style == CESEnum_TabStyle.byCol)
                {
                    t.ExtRightward = objPost.extRightward;
                }
                else if (t.Style == CESEnum_TabStyle.cross)
                {
                    t.ExtDownward = objPost.extDownward2;
                    t.ExtRightward = objPost.extRightward2;
                }
            }
            return t;
        }

        /// <summary>
        /// 提交的字段按顺序编号；Id 为 0 的是新字段，取其区域、数据域，映射时绑定数据表中 MapFld 的字段
        /// </summary>
        private void AddFldsToTab(ESRtTable t, PostStyleFlds objPost, ESDBTable dbt)
        {
            var dds = new ESDataDomainRepo();
            dds.Connect(st, "", "");
            // All data domains are loaded once before the loop and matched to each new field by
            // name.
            var allDataDm = dds.GetAll("");
            // The position in defFlds becomes No for old and new fields alike, so the posted order
            // is the field order. For example, [Id 7, new field] gives field 7 No 0 and the new
            // field No 1.
            for (int i = 0; i < objPost.defFlds.Count; i++)
            {
                var df = objPost.defFlds[i];
                // A non-zero Id is an existing field that only gets renumbered; an Id not found in
                // the table is skipped.
                if (df.Id != 0)
                {
                    var old = t.Fields.ItemById(df.Id);
                    if (old != null) { old.No = i; }
                    continue;
                }
                int r1 = 0, c1 = 0, r2 = 0, c2 = 0;
                // Parses the range text into start row/column and end row/column, which become
                // Rf/Cf and Rt/Ct below.
                if (!xlFunc.rngBound(df.DataRng, ref r1, ref c1, ref r2, ref c2))
                {
                    EchoError(-1, df.DataRng);
                }
                df.RtId = t.RtId;
                df.SheetId = t.SheetId;
                df.No = i;
                df.Rf = r1;
                df.Cf = c1;
                df.Rt = r2;
                df.Ct = c2;
                // If no domain has this DataType name, IsIdentity and L keep their posted values.
                var dd = allDataDm.FirstOrDefault(d => d.Name == df.DataType);
                if (dd != null)
                {
                    df.IsIdentity = dd.IsIdentity;
                    df.L = dd.DataLen;
                }
                // A mapped field binds to the base field whose name equals MapFld. An unmapped
                // field gets a generated RealName; for example, Name "Qty" becomes
                // "RealField_Qty_".
                if (dbt != null)
                {
                    var baseFld = dbt.Fields.FirstOrDefault(f => f.Name == df.MapFld);
                    if (baseFld == null)
                    {
                        EchoError(-1, df.MapFld);
                    }
                    df.BaseFldId = baseFld.Id;
                }
                else
                {
                    df.RealName = "RealField_" + df.Name + "_";
                }
                df.DtName = t.Name;
                // The field is only added in memory; Save_NewTable, Save_Add or Save_Map persists
                // it.
                t.Fields.Add(df);
            }
        }
        #endregion


        /// <summary>
        /// 检查DT中是否有引列，有则不允许删除
        /// </summary>
        public ApiResult CheckDtExists(string dtName)
        {
            var rep = new ESDBTableRepo();
            rep.Connect(st, "", "");
            // Only the boolean is returned; the client decides whether to block deletion.
            bool exist = rep.CheckDtExist(dtName);
            return Api(exist);
        }
        #region 上传模板样式
        /// <summary>
        /// 上传模板样式
        /// </summary>
        public ApiResult SaveTmpStyle(HttpPostedFileBase file ,string rtId,string shXml,string dtSheet,string fldRng, string rtName = "", bool makeWeb = false)
        {
            shXml = HttpUtility.UrlDecode(shXml);//解码中文

            //上传的优化模板目录
            string root = Util.MapPath("~/chart") + Path.DirectorySeparatorChar + thisConn.m_stateForEsCore3.loginInfo.sesId + "_u";
            // Uploads go to a per-session folder with the "_u" suffix, apart from the folder that
            // the print actions use.
            if (!Directory.Exists(root))
            {
                Directory.CreateDirectory(root);
            }

            // The file name is checked before anything is written to disk.
            if (Util.IsForbiddonUploadFile(file.FileName))
            {
                return Api(-1, "forbidden 403", null, 403);
            }

            string fileName = "";
            // rtId plus a 10-character random code keeps repeated uploads in one session apart.
            // The path always ends in .xlsx because the workbook is re-saved in that format below.
            string tmpPath = root + Path.DirectorySeparatorChar + rtId + "_" + RandomHelper.RandCode(10) + ".xlsx";
            // rtId comes from the request, so the combined path is resolved and must stay under
            // root; otherwise the action returns 403 before saving anything.
            if (!IsInsideFolder(root, tmpPath))
            {
                return Api(-1, "forbidden 403", null, 403);
            }
            string name = file.FileName;
            // The checks compare the lower-cased name, so "Plan.XLSM" passes while any .xlsb is
            // refused with its own message.
            if (name.ToLower().EndsWith(".xlsb"))
            {
                return Api(-1, Util.GetString(mRm, "R84198", "暂不支持xlsb格式"));
            }
            if (!name.ToLower().EndsWith(".xls") && !name.ToLower().EndsWith(".xlsx") && !name.ToLower().EndsWith(".xlsm"))
            {
                return Api(-1, mRm.GetString("R84024"));
            }
            // A file can exist here only if the random code repeats.
            if (System.IO.File.Exists(tmpPath))
            {
                System.IO.File.Delete(tmpPath);
            }
            file.SaveAs(tmpPath);

            // Loading the upload and saving it over the same path in 2016 format turns .xls or
            // .xlsm content into xlsx, which matches the path. On failure the exception message is
            // returned and the temp file stays.
            try
            {
                var workbook = new Spire.Xls.Workbook();
                workbook.LoadFromFile(tmpPath);
                workbook.SaveToFile(tmpPath, Spire.Xls.ExcelVersion.Version2016);
            }
            catch (Exception ex)
            {               
                return Api(-1, ex.Message);
            }

            var repTmp = new cTmpRepo();
            repTmp.Connect(st, "", "");
            // newTmp is used later by UpdateSheetsProtect and UpdateProp; its FileFormat is set to
            // match the converted file.
            var newTmp = repTmp.GetOne(rtId, CESEnum_KeyName.esByRt, false, true);
            newTmp.FileFormat = (int)CESEnum_fileFormat.xlsx;
            if (!repTmp.SaveFile(rtId, tmpPath, shXml, CESEnum_fileFormat.xlsx)) //文件及样式数据
            {
                EchoError(repTmp);
            }
            if (!repTmp.UpdateSheetsProtect(newTmp)) //表页保护状态信息
            {
                EchoError(repTmp);
            }

            var rtRep = new ESRtTableRepo();
            rtRep.Connect(st, "", "");
            // These tables are read before TmpSave runs; they are returned as Tmps and serialized
            // to rttXml for the web content.
            var rtTables = rtRep.GetAll(rtId, true, false, false, false);
            if (makeWeb)
            {
                // WebFillable is saved first, then TmpSave_TmpPic builds its output from the
                // converted workbook at tmpPath.
                newTmp.Prop.WebFillable = true;
                if (!repTmp.UpdateProp(ref newTmp, true, false, true,false))
                {
                    EchoError(repTmp);
                }
                TmpSaveHelper.TmpSave_TmpPic(rtId, st.loginInfo.workDir, st, tmpPath);
            }
            #region 二级公式
            var cEsm = new cESM();
            cEsm.Connect(st, "", "");
            string allFmsApp = "";
            // TmpSave fills allFmsApp by ref; a non-empty value later suppresses web CSS
            // generation and is returned as FmsApp.
            if (!cEsm.TmpSave(ref allFmsApp, rtId, tmpPath, shXml, dtSheet, fldRng, CESEnum_fileFormat.xlsx))
            {
                EchoError(cEsm);
            }
            #endregion

            // This runs whether makeWeb is true or false, passing the flag through.
            if (!repTmp.UpdatePropMakeWeb(rtId, makeWeb)) //验证报表是否支持web模式
            {
                EchoError(repTmp);
            }

            string allCss = "";
            // When no CSS is built, allCss stays "" and SaveCss below is still called with that
            // empty string.
            if (string.IsNullOrWhiteSpace(allFmsApp) && makeWeb) //只有当制作了网络表模板才需要css
            {
                string scriptCode = "";
                string rttXml = rtTables.GenerateXML(false, "", "", null);
                // On failure scriptCode carries the message that goes to EchoError.
                if (!TmpSaveHelper.TmpCreateWebContent(tmpPath, ref allCss, shXml, rttXml, st.loginInfo.workDir,ref scriptCode))
                {
                    EchoError(-1,scriptCode);
                }
            }
            if (!repTmp.SaveCss(rtId, allCss))
            {
                EchoError(repTmp);
            }

            // The CheckIn result is not checked here, unlike in TmpAfterClose.
            repTmp.CheckIn(rtId);


            #region 保存模板历史版本
            // The history row is saved first (by ref), and then the workbook and CSS are attached
            // to it; neither return value is checked.
            var histRep = new cTmpHistoryRepo();
            histRep.Connect(st, "", "");
            var hist = new cTmpHistory();
            hist.RtId = rtId;
            hist.CreUid = st.loginInfo.userId;
            hist.CreUName = st.loginInfo.userName;
            hist.CreTime = DateTime.Now;
            histRep.Save(ref hist);
            histRep.SaveFile(hist, tmpPath, allCss);
            #endregion

            return Api(new
            {
                FileName = Pubfunc.GetPureFileName(file.FileName, ref fileName),
                Tmps = rtTables,
                FmsApp = allFmsApp
            });
        }
        #endregion
       

        /// <summary>
        /// Both paths are normalized with GetFullPath, and the base gets exactly one trailing
        /// separator so that a sibling folder such as "s1x" does not match "s1". The comparison
        /// ignores case. For example, folder "C:\chart\s1" and path "C:\chart\s1\..\s2\a.xlsx"
        /// resolve to "C:\chart\s2\a.xlsx", which does not start with "C:\chart\s1\", so the result
        /// is false.
        /// </summary>
        internal static bool IsInsideFolder(string folder, string path)
        {
            string baseDir = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string fullPath = Path.GetFullPath(path);
            return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
        }

        #region 报表模板签入再签出后的关闭模板操作
        /// <summary>
        ///  报表模板签入再签出后的关闭模板操作
        /// </summary>
        public ApiResult TmpAfterClose(string rtId)
        {
            var rep = new cTmpRepo();
            rep.Connect(st, "", "");
            // Unlike the CheckIn at the end of SaveTmpStyle, a failure here is reported through
            // EchoError.
            if (!rep.CheckIn(rtId))
            {
                EchoError(rep);
            }
            return Api();
        }
        #endregion

        #region 删除工作流
        /// <summary>
        /// 删除工作流
        /// </summary>
        public ApiResult DeleteWorkflow(string rtId, string pwd)
        {
            // The selector tells CheckOpPwd which setting to consult, DelTmpNeedPwd; on failure a
            // localized message is returned and no workflow is removed.
            if (!CheckOpPwd(pwd, s => s.DelTmpNeedPwd))
            {
                return Api(-1, Util.GetString(mRm, "R84325", "密码不正确。"));
            }
            var bizRep = new cESM();
            bizRep.Connect(st, "", "");
            if (!bizRep.RemoveWf(rtId))
            {
                EchoError(bizRep);
            }

            return Api();
        }
        #endregion

        #region 模板打印页面属性和设置
        /// <summary>
        /// 模板打印页面属性和设置
        /// </summary>
        public ApiResult PrintPropSetup(string rtId)
        {
            // The print actions use the session folder without the "_u" suffix and a fixed name
            // rtId.xlsx, with the same containment check as the upload.
            string root = Util.MapPath("~/chart") + Path.DirectorySeparatorChar + thisConn.m_stateForEsCore3.loginInfo.sesId;
            string tmpPath = root + Path.DirectorySeparatorChar + rtId + ".xlsx";
            if (!IsInsideFolder(root, tmpPath))
            {
                return Api(-1, "forbidden 403", null, 403);
            }

            PrintPageModel model = PrintHelper.Print_ShowPropSetup(st, rtId, tmpPath, "", -1);
            if (model.WaterMark != null)
            {
                // Desc2Spec_ is called with false here and with true when RefreshExcelPageSetup
                // receives the watermark back.
                model.WaterMark.Word = Desc2Spec_(0, rtId, model.WaterMark.Word, false);
            }

            Dictionary<string, string> dic = new Dictionary<string, string>();

            // Paper sizes come from the server process's default printer settings and are
            // flattened into numbered keys. With two sizes the keys are papers_0_* and papers_1_*,
            // plus paperCount "2".
            System.Drawing.Printing.PrintDocument p = new System.Drawing.Printing.PrintDocument();
            var k = p.PrinterSettings.PaperSizes;
            for (int i = 0; i < k.Count; i++)
            {
                dic.Add("papers_" + i + "_name", k[i].PaperName);//名字
                dic.Add("papers_" + i + "_no", k[i].RawKind + "");//编号
                dic.Add("papers_" + i + "_width", (k[i].Width) + "");//宽度
                dic.Add("papers_" + i + "_height", (k[i].Height) + "");//高度
            }
            dic.Add("paperCount", k.Count + "");

            // The font list is the set of fonts installed on the server.
            System.Drawing.Text.InstalledFontCollection fonts = new System.Drawing.Text.InstalledFontCollection();
            return Api(new { Model = model, PaperSize = dic, InstallFonts = fonts.Families });
        }
        #endregion

        #region 刷新Excel页面布局
        /// <summary>
        /// 刷新Excel页面布局
        /// </summary>
        public ApiResult RefreshExcelPageSetup(string rtId)
        {
            //post过来的页面数据
            PrintPageModel pageSetup = ConvertHelper.ToJsonObj<PrintPageModel>(Request["PrintPage"]);
            if (pageSetup.WaterMark != null)
            {
                if (!string.IsNullOrEmpty(pageSetup.WaterMark.Image))
                {
                    // A data URL keeps only the text after the first "base64,"; for example,
                    // "data:image/png;base64,XYZ" becomes "XYZ". A value without that marker is
                    // kept as is.
                    pageSetup.WaterMark.Image = pageSetup.WaterMark.Image.Contains("base64,") ? System.Text.RegularExpressions.Regex.Split(pageSetup.WaterMark.Image, "base64,")[1] : pageSetup.WaterMark.Image;
                }
                pageSetup.WaterMark.Word = Desc2Spec_(0, rtId, pageSetup.WaterMark.Word, true);
            }

            string root = Util.MapPath("~/chart") + Path.DirectorySeparatorChar + thisConn.m_stateForEsCore3.loginInfo.sesId;
            string tmpPath = root + Path.DirectorySeparatorChar + rtId + ".xlsx";
            if (!IsInsideFolder(root, tmpPath))
            {
                return Api(-1, "forbidden 403", null, 403);
            }

            // Page setup is written into the session workbook first, and then that file is stored
            // as the template file.
            PrintHelper.SaveExcelPageSetup(st, rtId, pageSetup, tmpPath);

            cTmpRepo tmpRep = new cTmpRepo();
            tmpRep.Connect(st, "", "");
            cTmp tmp = tmpRep.GetOne(rtId, CESEnum_KeyName.esByRt, false, false);
            tmp.FileFormat = (int)CESEnum_fileFormat.xlsx;
            // null is passed where SaveTmpStyle passes the sheet XML.
            if (!tmpRep.SaveFile(rtId, tmpPath, null, CESEnum_fileFormat.xlsx))//文件及样式数据
            {
                EchoError(tmpRep);
            }
            return Api();

        }
        #endregion

        #region 数据结构设计

        /// <summary>
        /// 获取数据结构设计
        /// </summary>
        public ApiResult GetDataFlds()
        {
            string rtId = Request["RtId"];
            var rep = new ESRtTableRepo();
            rep.Connect(thisConn.m_stateForEsCore3, "", "");
            var rtTables = rep.GetAll(rtId, true, false, false, true);//Deep更深，包含了独立区域信息
            if (rtTables==null)
            {
                EchoError(rep);
            }

            foreach (var table in rtTables)
            {
                //标签颜色
                table.LabelColorHtml = DataFmtParam.ToRgbString(table.LabelColor+"");
                //指标数据格式化
                foreach (var fld in table.Fields)
                {
                    if (!string.IsNullOrWhiteSpace(fld.DataFormat))
                    {
                        // DataFormat XML is replaced by camel-case JSON only in these returned
                        // objects; nothing is saved.
                        var param = DataFmtParam.FromXmlString(fld.DataFormat, true);
                        fld.DataFormat = ConvertHelper.ToCamelJson(param);
                    }
                }
                //附件数据格式化
                foreach (var fld in table.AttchFields)
                {
                    if (!string.IsNullOrWhiteSpace(fld.DataFormat))
                    {
                        var param = DataFmtParam.FromXmlString(fld.DataFormat, true);
                        fld.DataFormat = ConvertHelper.ToCamelJson(param);
                    }
                }
            }
            return Api(rtTables);
        }

        /// <summary>
        /// 保存表信息
        /// </summary>
        public ApiResult SaveTable()
        {
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            var rep = new ESRtTableRepo();
            rep.Connect(thisConn.m_stateForEsCore3, "", "");
            var rtTable = rep.GetOne(rttId);
            if (rtTable == null)
            {
                EchoError(rep);
            }

            rtTable.Name = Request["Name"];
            // Name and RealName are both set from the posted Name.
            rtTable.RealName = ConvertHelper.ToString(Request["Name"]);
            rtTable.ExtDownward = ConvertHelper.ToBoolean(Request["ExtDownward"]);
            rtTable.ExtRightward = ConvertHelper.ToBoolean(Request["ExtRightward"]);
            rtTable.Hidden = ConvertHelper.ToBoolean(Request["Hidden"]);
            rtTable.Alias = Request["Alias"];
            rtTable.Required = ConvertHelper.ToBoolean(Request["Required"]);
            // ShowType 0 maps to ByCol and any other value to ByRowCol; StatisticPos 0 maps to
            // BelowTable and any other value to Leading; StatisticType is cast directly.
            rtTable.ShowType = ConvertHelper.ToInt32(Request["ShowType"]) == 0 ? CESEnum_CrossTabShowType.ByCol : CESEnum_CrossTabShowType.ByRowCol;
            rtTable.StatisticPos = ConvertHelper.ToInt32(Request["StatisticPos"]) == 0 ? CESEnum_StatisticPos.BelowTable : CESEnum_StatisticPos.Leading;
            rtTable.StatisticType = (CESEnum_StatisticType)ConvertHelper.ToInt32(Request["StatisticType"]);

            rtTable.LabelColor = DataFmtParam.FromRgbString(Request["LabelColorHtml"]);
            // A parsed colour of 0 is stored as -1 instead.
            if (rtTable.LabelColor == 0)
            {
                rtTable.LabelColor = -1;
            }
            rtTable.NotSaveEmptyVal = ConvertHelper.ToBoolean(Request["notSaveEmptyVal"]);

            if (!rep.Update(ref rtTable))
            {
                EchoError(rep);
            }
            // The cache entry for this template and table is cleared after the update so that
            // later reads see the new values.
            CacheHelper.ClearTmpCache(rtTable.RtId, st, Cache,rttId, true);
            return Api();
        }
        /// <summary>
        /// 指标图片转链接
        /// </summary>
        public ApiResult ChangePic2Link(string rtId, int rttId, List<string> flds)
        {
            var rep = new ESRtTableRepo();
            rep.Connect(st, "", "");
            var rttAll = rep.GetAll(rtId, true, false, false, false);
            if (rttAll == null)
            {
                EchoError(rep);
            }
            // The table is picked by rttId from the template's tables, and each posted field name
            // is converted separately.
            var rtTable = rttAll.FirstOrDefault(dtl => dtl.Id == rttId);
            var esmCon = new cESM();
            esmCon.Connect(st, "", "");

            foreach (var fldn in flds)
            {
                esmCon.ChangePic2Link(rtTable,fldn, null);
            }

            return Api();
        }
        /// <summary>
        /// 保存表数据结构（指标）
        /// </summary>
        public ApiResult SaveRtTableFlds()
        {
            string rtId = Request["RtId"];
            var rttRep = new ESRtTableRepo();
            rttRep.Connect(thisConn.m_stateForEsCore3, "", "");
            ESRtTables rttAll = rttRep.GetAll(rtId, true, false, false, false);
            if (rttAll == null)
            {
                EchoError(rttRep);
            }
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            var dbMgr = rttAll.FirstOrDefault(dtm => dtm.Id == rttId);

            // rtTableJson is URL-decoded before parsing into the posted field list.
            List<PostESRtField> postRtTable = ConvertHelper.ToJsonObj <List<PostESRtField>>(HttpUtility.UrlDecode(Request["rtTableJson"]));


            #region 处理图片变化
            var ddRep = new ESDataDomainRepo();
            ddRep.Connect(thisConn.m_stateForEsCore3, "", "");
            var allDataDm = ddRep.GetAll("");

            var rtfRep = new ESRtFieldRepo();
            rtfRep.Connect(thisConn.m_stateForEsCore3, "", "");
            var listChangeImgFld = new List<string>();//数据类型为图形的指标集名
            string[] extTypes = {
                Util.GetString(mRm, "R84274", "附件"),
                Util.GetString(mRm, "R84275", "附件盒子"),
                Util.GetString(mRm, "R84276", "图形"),
                Util.GetString(mRm, "R84277", "定位"),
                Util.GetString(mRm, "R84278", "地址")
            };//不允许更改的指标类型
            // Posted values are applied only when the posted count equals the table's field count.
            // Otherwise no field changes, but SaveTabFlds still runs.
            if (dbMgr.Fields.Count == postRtTable.Count)
            {
                for (int i = 0; i < postRtTable.Count; i++)
                {
                    // Each posted entry is matched to a domain by DataDmId and to a table field by
                    // Id.
                    var dType = allDataDm.FirstOrDefault(dtn => dtn.Id == postRtTable[i].DataDmId);
                    var tFld = dbMgr.Fields.FirstOrDefault(dtp => dtp.Id == postRtTable[i].Id);
                    // A field whose new type name is one of the localized names above has its
                    // standard links removed. The match works by name, so it depends on domain
                    // names equal to these resource strings.
                    if (extTypes.Contains(dType.Name))
                    {
                        if (!rtfRep.RemoveStds(ref tFld))
                        {
                            EchoError(rtfRep);
                        }
                    }
                    // This reads the field's SpecialBaseType before its BaseType is overwritten
                    // below, and lists picture-typed fields stored as url.
                    if (dType.BaseType == CESEnum_BaseType.esBaseTypePic && tFld.SpecialBaseType == CESEnum_SpecialBaseType.url)
                    {
                        listChangeImgFld.Add(tFld.Name);
                    }

                    tFld.IsPk = postRtTable[i].IsPk;
                    tFld.DataType = dType.Name;
                    tFld.BaseType = dType.BaseType;
                    tFld.InnerType = dType.InnerType;
                    tFld.DataRng = postRtTable[i].DataRng;
                    tFld.NotNull = postRtTable[i].NotNull;
                    tFld.Locked = postRtTable[i].Locked;
                    tFld.Hidden = postRtTable[i].Hidden;
                    tFld.IsFindFld = postRtTable[i].IsFindFld;
                    tFld.NoClear = postRtTable[i].NoClear;
                    tFld.IsMerge = postRtTable[i].IsMerge;
                    // MergeDependFld is reset to 0 when the field is not merged.
                    tFld.MergeDependFld = postRtTable[i].IsMerge ? postRtTable[i].MergeDependFld : 0;
                    tFld.FldSpecial = postRtTable[i].FldSpecial;
                    tFld.IsVirtual = postRtTable[i].IsVirtual;
                    tFld.Alias = postRtTable[i].Alias;
                    tFld.Prompt = postRtTable[i].Prompt;
                    tFld.FillPrompt = postRtTable[i].FillPrompt;
                    tFld.DateAutoPopup = postRtTable[i].DateAutoPopup;
                    tFld.DataEncrypt = postRtTable[i].DataEncrypt;
                    tFld.DataDecrypt = postRtTable[i].DataDecrypt;
                    tFld.No = postRtTable[i].No;
                    tFld.DispTotal = postRtTable[i].DispTotal;
                }
            }

            #endregion


            var rep = new cESM();
            rep.Connect(thisConn.m_stateForEsCore3, "", "");
            // SaveTabFlds receives this table and all the template's tables by ref.
            if (!rep.SaveTabFlds(ref dbMgr, ref rttAll))
            {
                EchoError(rep);
            }
            CacheHelper.ClearTmpCache(dbMgr.RtId, st, Cache,rttId, true);
            // After the save, the first listed field that has picture data makes the action return
            // the whole list as ListFld; otherwise a plain result is returned.
            if (listChangeImgFld.Count > 0)
            {
                var cEsm = new cESM();
                cEsm.Connect(st, "", "");
                bool needSave = false;
                foreach (var fld in listChangeImgFld)
                {
                    needSave = cEsm.HasPicData(dbMgr, fld);
                    if (needSave)
                    {
                        return Api(new { ListFld = listChangeImgFld });
                    }
                }
            }
            return Api();
        }

        /// <summary>
        /// 删除指标
        /// </summary>
        public ApiResult DelFlds()
        {
            // The trailing comma is trimmed, so "3,5," splits into ["3","5"]; empty entries are
            // skipped in the loop.
            string fldIds = Request["fldIds"].TrimEnd(',');
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            string rtId = Request["RtId"];
            var rep = new ESRtTableRepo();
            rep.Connect(thisConn.m_stateForEsCore3, "", "");
            var rttAll = rep.GetAll(rtId, true, false, false, true);
            var dbMgr = rttAll.FirstOrDefault(dtq => dtq.Id == rttId);
            string[] ids = fldIds.Split(',');
            for (int i = 0; i < ids.Length; i++)
            {
                var fldId = ids[i];
                if (!string.IsNullOrWhiteSpace(fldId))
                {
                    // Only ids present in this table are deleted, one at a time. int.Parse throws
                    // on a non-numeric id. A DeleteFlds error containing "(0)" maps to the R84096
                    // message, and any other error goes to EchoError.
                    if (dbMgr.Fields.ContainsId(int.Parse(fldId)) && !rep.DeleteFlds(ref dbMgr, fldId))
                    {
                        if (rep.ErrDescription.Contains("Error in ESRtField.DeleteFlds: (0)"))
                        {
                            return Api(-1, mRm.GetString("R84096"));
                        }
                        else
                        {
                            EchoError(rep);
                        }
                    }
                }
            }


            //删除相关附件
            var delAttIds = dbMgr.AttchFields.Where(dtr => ids.Contains(dtr.BindRtfId + "")).Select(att => att.Id).ToList<int>();
            if (delAttIds.Count > 0)
            {
                var attRep = new ESAttchFieldRepo();
                attRep.Connect(st, "", "");
                foreach (var id in delAttIds)
                {
                    if (!attRep.Delete(id))
                    {
                        EchoError(attRep);
                    }
                }
            }

            CacheHelper.ClearTmpCache(rtId, st, Cache,rttId, true);
            return Api();
        }

        /// <summary>
        /// 撤消建数据表
        /// </summary>
        public ApiResult CancelTable()
        {
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            var rep = new ESRtTableRepo();
            rep.Connect(thisConn.m_stateForEsCore3, "", "");
            var rtTable = rep.GetOne(rttId);
            // rtTable is passed by ref, and its RtId is read afterwards to clear the cache.
            if (!rep.UnCreateTable(ref rtTable))
            {
                EchoError(rep);
            }
            CacheHelper.ClearTmpCache(rtTable.RtId, st, Cache,rttId, true);
            return Api();
        }

        /// <summary>
        /// 新建数据表
        /// </summary>
        public ApiResult CreateTable()
        {
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            var rep = new ESRtTableRepo();
            rep.Connect(thisConn.m_stateForEsCore3, "", "");
            var rtTable = rep.GetOne(rttId);
            // A table that is already created is left alone; this action clears no cache.
            if (!rtTable.Created)
            {
                if (!rep.Create(ref rtTable))
                {
                    EchoError(rep);
                }
            }
            return Api();
        }

        /// <summary>
        /// 删除数据表
        /// </summary>
        public ApiResult DelTable()
        {
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            var rep = new ESRtTableRepo();
            rep.Connect(thisConn.m_stateForEsCore3, "", "");
            var rtTable = rep.GetOne(rttId);
            // The table's RtId is read after Delete to clear the cache.
            if (!rep.Delete(rtTable))
            {
                EchoError(rep);
            }
            CacheHelper.ClearTmpCache(rtTable.RtId, st, Cache,rttId, true);
            return Api();
        }

        /// <summary>
        /// 清除标准指标
        /// </summary>
        public ApiResult ClearStd()
        {
            int rtfId = ConvertHelper.ToInt32(Request["RtfId"]);
            var rep = new ESRtFieldRepo();
            rep.Connect(thisConn.m_stateForEsCore3, "", "");
            var rtField = rep.GetOne(rtfId);
            // The RemoveStds result is not checked; the cache is cleared with the field's own RtId
            // and RttId.
            rep.RemoveStds(ref rtField);
            CacheHelper.ClearTmpCache(rtField.RtId, st, Cache,rtField.RttId, true);
            return Api();
        }
        #endregion

        #region 指标
        /// <summary>
        /// 获取单指标属性
        /// </summary>
        public ApiResult GetRTField()
        {
            int rtfId = ConvertHelper.ToInt32(Request["RtfId"]);
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            var rep = new ESRtTableRepo();
            rep.Connect(thisConn.m_stateForEsCore3, "", "");
            var rtTable = rep.GetOne(rttId);
            // An Id not among the table's fields is looked up as an attachment field instead. If
            // neither is found, the null item is still mixed with Style.
            var item = rtTable.Fields.FirstOrDefault(dtt => dtt.Id == rtfId);
            if (item == null)
            {
                //附件或附件盒子
                var repAtt = new ESAttchFieldRepo();
                repAtt.Connect(st, "", "");
                var attItem = repAtt.GetOne(rtfId);
                if (attItem != null)
                {
                    return Api(Util.Mixin(attItem, new { Style = rtTable.Style }));
                }
            }
            // Util.Mixin adds the table's Style to the returned field so the client knows the
            // table layout.
            return Api(Util.Mixin(item, new { Style = rtTable.Style }));
        }

        /// <summary>
        /// 获取RTFields
        /// </summary>
        public ApiResult GetRTFields()
        {
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            var rep = new ESRtTableRepo();
            rep.Connect(thisConn.m_stateForEsCore3, "", "");
            var rtTable = rep.GetOne(rttId);
            // The fields of the table as GetOne loaded it are returned without the DataFormat
            // conversion that GetDataFlds applies.
            return Api(rtTable.Fields);
        }
        #endregion

    }
}
