using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Threading;

using System.Xml;
using System.Xml.XPath;

using CLDBCommon;
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json;
using EsWeb.Models;
using System.Web;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo : ESBaseObj
    {
        //取得格線上的本機暫存照片
#if false // copy: the built one stands in 011_ESWeb10
        public List<object> getTmpPics()
        {
            XmlNode picsNode = moTpRoot.SelectSingleNode("WebContent/pics");
            // Returns null, not an empty list, when the layout has no pics node.
            if (picsNode == null) { return null; }
            List<object> PcList = new List<object>(); // { sh, path, l, t, h, w,r,c }
            int sh = 0;
            string path;
            double l, t, h, w;
            string r, c;
            foreach (XmlElement picNode in picsNode.ChildNodes)
            {
                // Only pictures with utype "1" are returned.
                if (picNode.GetAttribute("utype") != "1") { continue; }
                // sh is stored 1-based and returned 0-based; position and size are converted from
                // points to pixels.
                sh = Util.GetAttributeInt(picNode, "sh", 0) - 1;
                path = picNode.GetAttribute("path");
                l = Pt2Px(Util.ParseDftDouble(picNode.GetAttribute("l"), 0d));
                t = Pt2Px(Util.ParseDftDouble(picNode.GetAttribute("t"), 0d));
                h = Pt2Px(Util.ParseDftDouble(picNode.GetAttribute("h"), 0d));
                w = Pt2Px(Util.ParseDftDouble(picNode.GetAttribute("w"), 0d));
                r = picNode.GetAttribute("r");
                c = picNode.GetAttribute("c");
                // The path is returned under the chart folder of the current session id.
                PcList.Add(new { sh = sh, path = "chart/" + m_conn.loginInfo.sesId + "/" + path, l = l, t = t, h = h, w = w, r = r, c = c });
            }
            return PcList; 
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public List<object> getFloatSigns()
        {
            List<object> FloatSignList = new List<object>();
            foreach (ESRtTable rtTab in rtTables)
            {
                // Only master tables are scanned, and only the first standard entry of a signature
                // field decides whether it floats.
                if (rtTab.Style != CESEnum_TabStyle.tsUMaster)
                {
                    continue;
                }
                foreach (ESRtField rtFld in rtTab.Fields)
                {
                    if (rtFld.IsSignature && rtFld.FldStdList.Count > 0 && rtFld.FldStdList[0].FldSign.Float)
                    {
                        FloatSignList.Add(new { fldid = rtFld.Id, SignStyle = rtFld.FldStdList[0].FldSign.Style });
                    }
                }
            }
            return FloatSignList;

        }
#endif
      
        //花時最多，約40%
        //地端模式下自XML檔，線上模式下自DB
        //若系統管理者未修改過格式(WebContent為null)則由系統自動產生XML
        //要注意若由系統自動產生了XML則要寫入DB中，以供之後列印聯單時使用
#if false // copy: the built one stands in 011_ESWeb10
        public bool MakeTpRoot_(ref XmlElement TpRoot, Dictionary<int, string> hFldsCss)
        {

            cTmp oTmp = new cTmp();
            cTmpRepo oTmpRepo = new cTmpRepo();
            oTmpRepo.Connect(m_conn, "", "");  //建構式;
            string sWebContentXml = oTmpRepo.GetCss(thisBook.RtId, false);

            // An empty stored layout stops the load with R84216.
            if (string.IsNullOrEmpty(sWebContentXml))
            {
                m_err.SetError(-1, mRm.GetString("R84216"), "", CESEnum_ErrType.NONE);
                return false;
            }

            // The exact value "a" is rejected separately with R84217.
            if (sWebContentXml == "a")
            {
                m_err.SetError(-1, mRm.GetString("R84217"), "", CESEnum_ErrType.NONE);
                return false;
            }

            XmlElement WebContentRoot = null;
            XmlDocument doc = new XmlDocument();
            // A null resolver keeps LoadXml from fetching external DTDs or entities.
            doc.XmlResolver = null;
            try
            {
                doc.LoadXml(sWebContentXml);
            }
            catch (Exception ex)
            {
                m_err.SetError(-1, mRm.GetString("R84218") + ex.Message, "", CESEnum_ErrType.NONE);
                return false;
            }

            WebContentRoot = doc.DocumentElement;
            TpRoot = doc.CreateElement("tp");
            // AppendChild moves the parsed WebContent element out of doc and under TpRoot, which
            // is never attached to doc, so reloading doc with the ts XML below does not discard
            // it.
            TpRoot.AppendChild(WebContentRoot);

            moWebContentRoot = WebContentRoot;
            moCsRoot = (XmlElement)WebContentRoot.SelectSingleNode("cs");
            moBkRoot = (XmlElement)WebContentRoot.SelectSingleNode("bk");
            moCssRoot = (XmlElement)WebContentRoot.SelectSingleNode("css");
            moOptions = (XmlElement)WebContentRoot.SelectSingleNode("options");
            moAutoFilter = (XmlElement)WebContentRoot.SelectSingleNode("autofilter");
            moChartsRoot = (XmlElement)WebContentRoot.SelectSingleNode("charts");
            moStsRoot = (XmlElement)WebContentRoot.SelectSingleNode("sts");
            moFormat = new ESFormat(moStsRoot);
            //"ts" == 各主索引、副檔的 def file
            //ts 節點無需存入DB，可直接由ESRtTable.GeneateXML()取得，這樣就無需存值(但不用存DB)
            string sn = "";
            //kgname向本機舘case_filo中撈出所存放的值後組成字串用以代替kgname(回傳於sn)
            string fillPropRules = case_FillPropFromLocal_(thisBook.RtId, thisBook.wftId, ref sn);

            ESRtTableRepo oESTabRepo = new ESRtTableRepo();
            oESTabRepo.ConnectLocal(Util.localDbKey(m_conn), "");


            string TsNodeXml = oESTabRepo.GenerateXML(m_oESTabs, true, thisBook.wftId, fillPropRules, thisBook.RtId, sn);
            // LoadXml replaces only doc's own tree; TsRoot is then moved under TpRoot the same way
            // WebContent was.
            doc.LoadXml(TsNodeXml);
            XmlElement TsRoot = doc.DocumentElement; //ts
            TpRoot.AppendChild(TsRoot);
            moTsNode = TsRoot; //記錄root之參考, 以方便搜尋之用

            //格式設定檔可讓User自行定義, 但亦可由程式自動產生 => 20130805不包含LoadRelGrp_
            bool isAutoGenerate = false;
            //把cs sts bk css放進 moWebContentRoot
            m_oWebContentHelper.LoadWebContent2DB(ref TpRoot, thisBook.kk, ref isAutoGenerate);

            //若為無設定格式檔時，系統預設值
            if (isAutoGenerate)
            {
                string sDefaultWCXml = TpRoot.SelectSingleNode("WebContent").OuterXml;
                // The generated layout is written back so later loads, including printing, read
                // the same WebContent; a failed save aborts with the repository's error.
                if (!oTmpRepo.SaveCss(thisBook.RtId, sDefaultWCXml))
                {
                    m_err.SetError(oTmpRepo.ErrNumber, oTmpRepo.ErrDescription, "", CESEnum_ErrType.NONE);

                    return false;
                }

            }


            m_hAllFormula = m_oWebContentHelper.GetAllFormula(thisBook.kk);
            using (IESRecordset rd = m_oWebContentHelper.GetIfsts(thisBook.kk)) // As IESRecordset
            {
                moIfFormat = new ESFormat(rd);
            }

            // MakeSheetInfo reads moBkRoot, moCsRoot, moTsNode and moWebContentRoot, so all must
            // be set first. It also assigns a new sheets list, so the calculator must be built
            // after it to receive the current list.
            MakeSheetInfo();//用到moWebContentRoot cs bk

            // The last argument is true only for login types N, T and J, the same types for which
            // calFormatConditions_All skips conditional formats.
            moCalculator = new ESCalculator(ref TpRoot, ref m_oXlBookData.cells, ref moFormat, ref moIfFormat,
                m_oXlBookData.sheets, m_oPushResult, m_hAllFormula, (m_conn.loginInfo.loginType == CESEnum_LoginType.ELoginN
                                                                        || m_conn.loginInfo.loginType == CESEnum_LoginType.ELoginT
                                                                        || m_conn.loginInfo.loginType == CESEnum_LoginType.ELoginJ)
                                                                        );//用到moStsRoot (FormatDf)

            MakeCssInfo(hFldsCss);
            MakeAutoFilterInfo();


            return true;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void MakeAutoFilterInfo()
        {
            // A new list is assigned each time, so it is empty, not null, when there is no
            // autofilter node.
            m_oXlBookData.autoFilterInfo = new List<AutoFilterInfo>();
            if (moAutoFilter == null) { return; }

            int r;
            int c;
            int sh;
            foreach (XmlNode node in moAutoFilter.ChildNodes)
            {
                r = Convert.ToInt32(Util.GetAttribute(node, "r"));
                c = Convert.ToInt32(Util.GetAttribute(node, "c"));
                // Attribute i holds the sheet of each filter.
                sh = Convert.ToInt32(Util.GetAttribute(node, "i"));
                m_oXlBookData.autoFilterInfo.Add(new AutoFilterInfo() { sh = sh, r = r, c = c });
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void LoadTpRoot(string tpRootXml)
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(tpRootXml);
            moTpRoot = doc.DocumentElement;
            moWebContentRoot = (XmlElement)moTpRoot.SelectSingleNode("./WebContent");
            moCsRoot = (XmlElement)moWebContentRoot.SelectSingleNode("cs");
            moBkRoot = (XmlElement)moWebContentRoot.SelectSingleNode("bk");
            moCssRoot = (XmlElement)moWebContentRoot.SelectSingleNode("css");
            moOptions = (XmlElement)moWebContentRoot.SelectSingleNode("options");
            moChartsRoot = (XmlElement)moWebContentRoot.SelectSingleNode("charts");
            moStsRoot = (XmlElement)moWebContentRoot.SelectSingleNode("sts");
            moTsNode = (XmlElement)moTpRoot.SelectSingleNode("./ts");

            if (thisBook.TpXml != tpRootXml)
            {
                // Sheet info is rebuilt only when the cached layout XML differs from the one being
                // loaded; otherwise the existing sheets list is kept and handed to the calculator
                // below.
                MakeSheetInfo();
                thisBook.TpXml = this.TpXml;
                // Json.NET writes XML attributes as "@name"; removing the @ after the quote gives
                // plain property names in the cached sts JSON.
                thisBook.StsXmlToJson = JsonConvert.SerializeXmlNode(moStsRoot).Replace("\"@", "\"");
            }
            moFormat = new ESFormat(moStsRoot);

            using (IESRecordset rd = m_oWebContentHelper.GetIfsts(thisBook.kk)) // As IESRecordset
            {
                moIfFormat = new ESFormat(rd);
            }

            //存格顏色判斷
            m_hAllFormula = m_oWebContentHelper.GetAllFormula(thisBook.kk);

            moCalculator = new ESCalculator(ref moTpRoot, ref m_oXlBookData.cells, ref moFormat, ref moIfFormat,
             m_oXlBookData.sheets, m_oPushResult, m_hAllFormula, (m_conn.loginInfo.loginType == CESEnum_LoginType.ELoginN
                                                                       || m_conn.loginInfo.loginType == CESEnum_LoginType.ELoginT
                                                                       || m_conn.loginInfo.loginType == CESEnum_LoginType.ELoginJ)
                                                                       );

            GetTables();

        }
#endif



        //建立css fonts borders 存放位置
#if false // copy: the built one stands in 011_ESWeb10
        private void MakeCssInfo(Dictionary<int, string> hFldsCss)
        {
            if (moCssRoot == null) { return; }
            cssXl cssx;
            string id;
            int fldid;
            string[] ids;
            //xl css
            foreach (XmlElement cssNode in moCssRoot.ChildNodes)
            {
                // Only xl entries become cell styles; the fonts and borders children are skipped
                // here and read below.
                if (cssNode.Name != "xl") { continue; }
                cssx = new cssXl() { wrapText = 0 };
                if (cssNode.HasAttribute("border")) { cssx.border = cssNode.GetAttribute("border"); }
                if (cssNode.HasAttribute("fontid")) { cssx.fontid = cssNode.GetAttribute("fontid"); }
                if (cssNode.HasAttribute("aw")) { cssx.wrapText = cssNode.GetAttribute("aw") == "1" ? 1 : 0; }
                if (cssNode.HasAttribute("align")) { cssx.align = cssNode.GetAttribute("align"); }
                if (cssNode.HasAttribute("color")) { cssx.color = cssNode.GetAttribute("color"); }
                if (cssNode.HasAttribute("color_RGB")) { cssx.color_RGB = cssNode.GetAttribute("color_RGB"); }
                if (cssNode.HasAttribute("shrinkToFit")) { cssx.shrinkToFit = cssNode.GetAttribute("shrinkToFit") == "1" ? 1 : 0; }
                id = cssNode.GetAttribute("id");
                // Ids must be unique: Dictionary.Add throws on a duplicate key, in cssLst,
                // hFldsCss, cssFonts and cssBorders alike.
                m_oXlBookData.cssLst.Add(id, cssx);

                if (cssNode.HasAttribute("flds"))
                {
                    ids = cssNode.GetAttribute("flds").Split(',');
                    foreach (string s in ids)
                    {
                        // A non-numeric entry becomes field id 0, and a field listed under two
                        // styles makes Add throw.
                        Int32.TryParse(s, out fldid);
                        hFldsCss.Add(fldid, id);
                    }
                }

            }

            //fonts
            XmlElement fontsroot = (XmlElement)moCssRoot.SelectSingleNode("fonts");

            cssfont cssf;
            if (fontsroot != null)
            {
                foreach (XmlElement cssFontNode in fontsroot.ChildNodes)
                {
                    cssf = new cssfont();
                    if (cssFontNode.HasAttribute("name")) { cssf.name = cssFontNode.GetAttribute("name"); };
                    if (cssFontNode.HasAttribute("size")) { cssf.size = GetFontSize(cssFontNode.GetAttribute("size")); };
                    if (cssFontNode.HasAttribute("color")) { cssf.color = cssFontNode.GetAttribute("color"); }
                    if (cssFontNode.HasAttribute("color_RGB")) { cssf.color_RGB = cssFontNode.GetAttribute("color_RGB"); }
                    if (cssFontNode.HasAttribute("style")) { cssf.style = cssFontNode.GetAttribute("style"); };
                    m_oXlBookData.cssFonts.Add(cssFontNode.GetAttribute("id"), cssf);
                }
            }
            //borders
            XmlElement borderroot = (XmlElement)moCssRoot.SelectSingleNode("borders");
            cssborder cssb;
            if (borderroot != null)
            {
                foreach (XmlElement cssBNode in borderroot.ChildNodes)
                {
                    cssb = new cssborder();
                    // An unparsable style or weight leaves 0, since TryParse sets its out value on
                    // failure.
                    if (cssBNode.HasAttribute("style")) { Int32.TryParse(cssBNode.GetAttribute("style"), out cssb.style); }
                    if (cssBNode.HasAttribute("weight")) { Int32.TryParse(cssBNode.GetAttribute("weight"), out cssb.weight); }
                    if (cssBNode.HasAttribute("color")) { cssb.color = cssBNode.GetAttribute("color"); }
                    if (cssBNode.HasAttribute("color_RGB")) { cssb.color_RGB = cssBNode.GetAttribute("color_RGB"); }
                    m_oXlBookData.cssBorders.Add(cssBNode.GetAttribute("id"), cssb);
                }
            }
        }
#endif


        //fontSize單位若為pt需轉成pixel
#if false // copy: the built one stands in 011_ESWeb10
        private string GetFontSize(string fontSize)
        {
            // Only values ending in "pt" are converted; others pass through unchanged. E.g. "12pt"
            // becomes Math.Round(Pt2Px(12)) + "px", and an unparsable number gives "0px".
            if (!fontSize.EndsWith("pt")) { return fontSize; }
            string s = fontSize.Substring(0, fontSize.Length - 2);
            double d = 0;
            double.TryParse(s, out d);
            return Math.Round(Pt2Px(d)) + "px";
        }
#endif

        //將Local轉貼過來的值讀出
#if false // copy: the built one stands in 011_ESWeb10
        private string case_FillPropFromLocal_(string rtId, int tId, ref string fldIdsHasAutoIdBeforeSave)
        {
            string ret = "";
            cESParams oParam = new CLDBCommon.cESParams();
            oParam.SetText(0, "RtId", rtId);
            oParam.SetInt(1, "TId", tId);
            IESRecordset oDt = m_oLocalDba.SelectTable("Rt_FillProp", "*", oParam, null, null, null, null);
            using (oDt)
            {
                // Only the first matching row is read, by column index 1 and 4; with no row the
                // result is "" and the ref argument keeps its value.
                if (!oDt.eof)
                {
                    ret = (string)oDt.get_fieldsText((object)1);
                    fldIdsHasAutoIdBeforeSave = (string)oDt.get_fieldsText((object)4);
                }
            }
            return ret;
        }
#endif
        //包含所有工作表

#if false // copy: the built one stands in 011_ESWeb10
        private void calFormatConditions_All()
        {
            // Conditional formats are skipped for login types N, T and J unless
            // AppApplyConditionFormat is set.
            if (!AppApplyConditionFormat)
            {
                // 增加判斷是否為線上覆核
                if (m_conn.loginInfo.loginType == CESEnum_LoginType.ELoginN
                    || m_conn.loginInfo.loginType == CESEnum_LoginType.ELoginT
                    || m_conn.loginInfo.loginType == CESEnum_LoginType.ELoginJ)
                    return;
            }

            Dictionary<string, Dictionary<string, object>> hFakeCss = new Dictionary<string, Dictionary<string, object>>(); //模擬css記錄 ' 用以呼叫moCalc.calFormatConditions而未真的產生css
            Dictionary<string, ESWebFmtCond> hFcs = m_oWebContentHelper.GetAllFcs(thisBook.kk, 0, 0, 0, true);
            foreach (string sKey in hFcs.Keys)
            {
                moCalculator.calFormatConditions(hFcs[sKey], ref hFakeCss);
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void MakeSheetInfo()
        {
            m_oXlBookData.sheets = new List<sheet>();

            // en-US makes double.TryParse read '.' as the decimal point whatever the server
            // culture; the previous culture is put back after the loop.
            CultureInfo oldCI = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US");
            int visibleSheetIndex = -1;
            bool isHide;

            int rn = 0;
            int cn = 0;
            int r1 = 0;
            int c1 = 0;
            int r2 = 0;
            int c2 = 0;

            sheet sh;
            foreach (XmlElement shNode in moBkRoot.ChildNodes)
            {
                // i is 1-based; a missing or non-numeric value gives 0. no is passed as is to the
                // range, merge and table lookups, while sh.no stores no - 1.
                int.TryParse(shNode.GetAttribute("i"), out int no);
                sh = new sheet();
                isHide = shNode.HasAttribute("hide") && shNode.GetAttribute("hide") == "1";
                // index counts only visible sheets, so a hidden sheet shares the index of the
                // visible one before it, or -1 if there is none; e.g. visible, hidden, visible
                // gives 0, 0, 1.
                if (!isHide) { visibleSheetIndex++; }
                // sheet 是 Json 物件 應該是企求 index 從零開始
                sh.name = shNode.GetAttribute("n");
                sh.index = visibleSheetIndex; //要把隱藏的工作表算進去？yes
                sh.no = no - 1; //代表tsNode中的i沒有列入隱藏工作表 例如sh i 1為隱藏 則sh i 0 就是1
                sh.isHide = isHide;
                sh.bg = shNode.GetAttribute("bg");
                // 20150302 module追加工作表保護
                sh.protect = thisBook.ProtectType == CESEnum_ProtectType.modify || (Util.Attr(shNode, "p", 0) == 1 && thisBook.ProtectType == CESEnum_ProtectType.modifyTable_GridSetting);

                // GetParmasRng zeroes its outputs first, so r1 > 0 marks a sheet with a parameter
                // range and a sheet cannot inherit the previous sheet's values.
                GetParmasRng(no, ref r1, ref c1, ref r2, ref c2);
                if (r1 > 0)
                {
                    sh.rngPramsR1 = r1;
                    sh.rngPramsC1 = c1;
                    sh.rngPramsR2 = r2;
                    sh.rngPramsC2 = c2;
                }

                GetMaxRowCol(shNode, no, ref rn, ref cn);
                // The sheet must be large enough to hold the parameter range; with no range r2 and
                // c2 are 0 and change nothing.
                rn = Math.Max(rn, r2);
                cn = Math.Max(cn, c2);
                sh.rows = rn;
                sh.cols = cn;
                sh.rowsLoaded = 0;

                //布局與版面配置設定

                sh.displayHeader = true;
                sh.displayGridline = true;

                //設定格寬與格高（預設值）
                string valueW = "56"; //56 px
                string valueH = "18"; //18 px
                //待更新布局內容
                if (!isHide && shNode.ChildNodes.Count > 0)
                {
                    XmlElement att_standard = shNode.SelectSingleNode("att").SelectSingleNode("standard") as XmlElement;
                    if (att_standard != null)
                    {

                        #region 檢查 user 是否有更新布局內容 => font_fsize ...

                        //2013/10/17 改新，再android 上跑會出現null object
                        //若使用下列方式，系統會瘋狂載入，至少10秒以上
                        sh.displayHeader = att_standard.GetAttribute("header") == "1";
                        sh.displayGridline = att_standard.GetAttribute("gridline") == "1";
                        sh.zero = Util.GetAttributeInt(att_standard, "zero", 0);

                        valueW = att_standard.GetAttribute("width");
                        valueH = att_standard.GetAttribute("height");
                        sh.fontname = att_standard.GetAttribute("fontname");
                        int fontSize = 10;
                        int.TryParse(att_standard.GetAttribute("fontsize"), out fontSize);
                        // Points are converted to pixels and then truncated toward zero by the int
                        // cast.
                        fontSize = (int)Pt2Px(fontSize);
                        sh.fontsize = fontSize + "px";

                        //凍結開始
                        sh.splitHorizontal = Util.GetAttributeInt(att_standard, "splitrow", 0);
                        //凍結啟始直
                        sh.splitVertical = Util.GetAttributeInt(att_standard, "splitcolumn", 0);

                        //=========================布局與版面配置設定改為由Client端補足==========================

                        #endregion
                    }
                }

                //若沒值則按照系統預設值來處理
                double.TryParse(valueH, out sh.rowHeight);
                sh.rowHeight = Pt2Px(sh.rowHeight);

                double.TryParse(valueW, out sh.colWidth);
                sh.colWidth = Pt2Px(sh.colWidth);

                //取得merge區域 => 排除width==0的格 並取得max rng有值的該格範圍最小  需取合併儲存格的最小大，以利計算merge時不match到未打開工作表的data - 20150116
                GetMaxRngOfMerged(shNode, no, ref r1, ref r2, ref c1, ref c2);
                if (r1 > 0 && r2 > 0)
                {
                    sh.rngMergedColMinR1 = r1;
                    sh.rngMergedColMaxR2 = r2; //相鄰格merge時其row範圍之最大值
                }
                if (c1 > 0 && c2 > 0)
                {
                    sh.rngMergedRowMinC1 = c1;
                    sh.rngMergedRowMaxC2 = c2; //相鄰格merge時其col範圍之最大值
                }

                sh.rowsHeight = new List<RowHeight>();
                r1 = 0;
                r2 = 0;
                XmlElement rowheight = (XmlElement)shNode.SelectSingleNode("att/rows/rowheight[@height='0']");
                if (rowheight != null)
                {
                    foreach (XmlElement seg in rowheight.ChildNodes)
                    {
                        int.TryParse(seg.GetAttribute("r1"), out r1);
                        int.TryParse(seg.GetAttribute("r2"), out r2);
                        // Stored row ranges are 1-based; the list holds 0-based r1 and r2.
                        // Zero-height groups are added first, then sized groups.
                        sh.rowsHeight.Add(new RowHeight { r1 = r1 - 1, r2 = r2 - 1, height = 0 });
                    }
                }
                double rowheight_h = 0;
                // @height>0 is compared numerically by XPath, so every positive height group is
                // read, each height converted from points to pixels.
                XmlNodeList rowheight_list = shNode.SelectNodes("att/rows/rowheight[@height>0]");
                foreach (XmlElement it in rowheight_list)
                {
                    double.TryParse(it.GetAttribute("height"), out rowheight_h);
                    foreach (XmlElement seg in it.ChildNodes)
                    {
                        int.TryParse(seg.GetAttribute("r1"), out r1);
                        int.TryParse(seg.GetAttribute("r2"), out r2);
                        sh.rowsHeight.Add(new RowHeight { r1 = r1 - 1, r2 = r2 - 1, height = Pt2Px(rowheight_h) });
                    }
                }
                //取得所有儲存格一樣的Row高度 - 20130220
                rowheight = (XmlElement)shNode.SelectSingleNode("att/rows");
                if ((rowheight != null) && rowheight.HasAttribute("useStandardHeight"))
                {
                    string sIndexes = rowheight.GetAttribute("useStandardHeight");
                    if (!string.IsNullOrEmpty(sIndexes))
                    {
                        // Stays null when the attribute is absent or empty.
                        sh.useStandardHeight = new List<string>(sIndexes.Split(','));
                    }
                }

                sh.colsWidth = new List<ColWidth>();
                c1 = 0; c2 = 0;
                // XmlElement(col寬==0) 
                XmlElement colwidth = (XmlElement)shNode.SelectSingleNode("att/cols/colwidth[@width='0']");
                if (colwidth != null)
                {
                    foreach (XmlElement seg in colwidth.ChildNodes)
                    {
                        int.TryParse(seg.GetAttribute("c1"), out c1);
                        int.TryParse(seg.GetAttribute("c2"), out c2);
                        // Column ranges are turned into 0-based c1 and c2 the same way as rows.
                        sh.colsWidth.Add(new ColWidth { c1 = c1 - 1, c2 = c2 - 1, width = 0 });
                    }
                }
                double colwidth_w = 0;
                XmlNodeList colwidth_list = shNode.SelectNodes("att/cols/colwidth[@width>0]");
                foreach (XmlElement it in colwidth_list)
                {
                    double.TryParse(it.GetAttribute("width"), out colwidth_w);
                    foreach (XmlElement seg in it.ChildNodes)
                    {
                        int.TryParse(seg.GetAttribute("c1"), out c1);
                        int.TryParse(seg.GetAttribute("c2"), out c2);
                        sh.colsWidth.Add(new ColWidth { c1 = c1 - 1, c2 = c2 - 1, width = Pt2Px(colwidth_w) });
                    }
                }
                //==========================布局與版面配置設定改為由Client端補足==========================

                m_oXlBookData.sheets.Add(sh);
            }

            System.Threading.Thread.CurrentThread.CurrentCulture = oldCI;
        }
#endif



        //各工作表追加工作表參數範圍
#if false // copy: the built one stands in 011_ESWeb10
        private void GetParmasRng(int no, ref int r1, ref int c1, ref int r2, ref int c2)
        {
            r1 = 0; c1 = 0; r2 = 0; c2 = 0;
            m_oWebContentHelper.GetParmasRng_fs(thisBook.kk, no, ref r1, ref c1, ref r2, ref c2);
        }
#endif


#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 各個工作表的範圍最大值
        /// 1.資料量     t/k[random]
        /// 2.格線格式   t/defF
        /// 3.cs
        /// 4.pics
        /// </summary>
        private void GetMaxRowCol(XmlElement shNode, int no, ref int rn, ref int cn)
        {
            int begin;
            int offset;
            int.TryParse(shNode.GetAttribute("c1"), out begin);
            int.TryParse(shNode.GetAttribute("cn"), out offset);
            // c1 and cn are a start and a count, so the last column is start + count - 1; e.g.
            // c1=3, cn=10 gives 12, then 13 after the +1 below.
            cn = begin + offset - 1;

            int.TryParse(shNode.GetAttribute("r1"), out begin);
            int.TryParse(shNode.GetAttribute("rn"), out offset);
            rn = begin + offset - 1;

            // 有任一變數為零 則不須動作
            if ((rn == 0) | (cn == 0)) { return; }

            rn = Math.Max(rn + 1, 0);
            cn = Math.Max(cn + 1, 0);

            XmlElement tReqCol = null;
            //各索引檔最後一筆資料的值
            tReqCol = (XmlElement)moTsNode.SelectSingleNode("t[@sh='" + no + "' and not(@r2 < preceding-sibling::t[@sh='" + no + "']/@r2) and not(@r2 < following-sibling::t[@sh='" + no + "']/@r2)]");
            if (tReqCol != null)
            {
                int.TryParse(tReqCol.GetAttribute("r2"), out begin);
                // The row count takes r2 as is, while the column count below adds 1 to c2.
                rn = Math.Max(rn, begin);
            }
            tReqCol = (XmlElement)moTsNode.SelectSingleNode("t[@sh='" + no + "' and not(@c2 < preceding-sibling::t[@sh='" + no + "']/@c2) and not(@c2 < following-sibling::t[@sh='" + no + "']/@c2)]");
            if (tReqCol != null)
            {
                int.TryParse(tReqCol.GetAttribute("c2"), out begin);
                cn = Math.Max(cn, begin + 1);
            }

            int _r1 = 0;
            int _c1 = 0;
            //格線格式最後一筆格線格式的值
            m_oWebContentHelper.GetParmasRng_fcs(thisBook.kk, no, ref _r1, ref _c1);
            rn = Math.Max(rn, _r1);
            cn = Math.Max(cn, _c1);

            //照片最後一張的值
            XmlElement PcsRoot = (XmlElement)moWebContentRoot.SelectSingleNode("pics");
            if (PcsRoot != null)
            {
                // Same max selection as for tables, but over pc elements anywhere under pics via
                // the preceding and following axes, ignoring those without a positive r2.
                tReqCol = (XmlElement)PcsRoot.SelectSingleNode(".//*[@sh='" + no + "' and @r2>0 and not(@r2 < preceding::pc[@sh='" + no + "' and @r2>0]/@r2) and not (@r2 <following::pc[@sh='" + no + "' and @r2>0]/@r2)]");
                if (tReqCol != null)
                {
                    int.TryParse(tReqCol.GetAttribute("r2"), out begin);
                    rn = Math.Max(rn, begin);
                }
                tReqCol = (XmlElement)PcsRoot.SelectSingleNode(".//*[@sh='" + no + "' and @c2>0 and not(@c2 < preceding::pc[@sh='" + no + "' and @c2>0]/@c2) and not (@c2 <following::pc[@sh='" + no + "' and @c2>0]/@c2)]");
                if (tReqCol != null)
                {
                    int.TryParse(tReqCol.GetAttribute("c2"), out begin);
                    cn = Math.Max(cn, begin);
                }
            }
        }
#endif

        //各個工作表的範圍最大值
        //1.資料量     t/k[random]
        //2.格線格式   t/defF
        //3.cs
        //4.pics
        //jExcel 6.5.0 20131120
        //取得Merge儲存格區域 => 不考慮width = 0的情形 => 後來有說明etag有width = 0需判斷 *********
        //並取得多個Merge連接合併儲存格的最大範圍 => 單一儲存格是寫#C#，多格則寫#C1#C2#
        //Workaround for an JExcel bug, load the entire first row before the load vertically spanned cell.
#if false // copy: the built one stands in 011_ESWeb10
        private void GetMaxRngOfMerged(XmlElement shNode, int no, ref int Common_r1, ref int Common_r2, ref int Common_c1, ref int Common_c2)
        {
            // All four outputs are reset, so a sheet with no merged cells yields zeros, which the
            // caller treats as no range.
            Common_r1 = 0; Common_r2 = 0; Common_c1 = 0; Common_c2 = 0; //r1指的是<c>裡面的r1 而非此區域最小值

            //Get Merged Cells rows data 
            int r1 = 0, r2 = 0;
            int Max_r1 = 0, Max_r2 = 0;

            XmlElement tReqCol = (XmlElement)moCsRoot.SelectSingleNode("cssh[@i=" + no + "]");  //工作表元素

            // Only cells spanning columns (c2 > 0) feed the row range, and only cells with r2 > 0
            // feed the column range below.
            XmlNodeList cellList = tReqCol.SelectNodes("c[@c2>0]");
            foreach (XmlElement cell in cellList)  //<c>元素
            {
                int.TryParse(cell.GetAttribute("r1"), out r1);

                // A cell without r2 counts as a single row.
                r2 = r1;
                if (cell.HasAttribute("r2"))
                {
                    int.TryParse(cell.GetAttribute("r2"), out r2);
                }

                // Max_r1 keeps the smallest r1, with 0 meaning unset; e.g. cells covering rows 3-5
                // and 2-2 give Common_r1 = 2 and Common_r2 = 5.
                if (Max_r1 > r1 || Max_r1 == 0)  //以最小的<c> r1值存入Max_r1
                {
                    Max_r1 = r1;
                }
                if (Max_r2 < r2 || Max_r2 == 0)  //以最大的<c> r2值存入Max_r2
                {
                    Max_r2 = r2;
                }
            }
            Common_r1 = Max_r1;
            Common_r2 = Max_r2;

            //Get Merged Cells cols data
            int c1 = 0, c2 = 0;
            int Max_c1 = 0, Max_c2 = 0;

            cellList = tReqCol.SelectNodes("c[@r2>0]");

            foreach (XmlElement cell in cellList)
            {
                int.TryParse(cell.GetAttribute("c1"), out c1);

                c2 = c1;
                if (cell.HasAttribute("c2"))
                {
                    int.TryParse(cell.GetAttribute("c2"), out c2);
                }

                // Same rule for columns: smallest c1, largest c2, with c2 defaulting to c1.
                if (Max_c1 > c1 || Max_c1 == 0)
                {
                    Max_c1 = c1;
                }
                if (Max_c2 < c2 || Max_c2 == 0)
                {
                    Max_c2 = c2;
                }
            }
            Common_c1 = Max_c1;
            Common_c2 = Max_c2;
        }
#endif
        #region Chart
#if false // copy: the built one stands in 011_ESWeb10
        public List<object> ChartList
        {
            get { return chartList; }
        }
#endif
        #endregion

        #region 仿照wftRepo
#if false // copy: the built one stands in 011_ESWeb10
        private object GetRng(XmlNode node)
        {
            if (node == null)
            {
                return null;
            }

            return new
            {
                r1 = Convert.ToInt32(Util.GetAttribute(node, "r1")),
                r2 = Convert.ToInt32(Util.GetAttribute(node, "r2")),
                c1 = Convert.ToInt32(Util.GetAttribute(node, "c1")),
                c2 = Convert.ToInt32(Util.GetAttribute(node, "c2"))
            };
        }
#endif
        #endregion
        //並沒有填值進入儲存格
#if false // copy: the built one stands in 011_ESWeb10
        private List<List<List<cell>>> MakeArrv(Dictionary<int, string> hFldsCss, string ChangedFlds = "")
        {
            // Clear must run first so Update works on a grid sized to the current sheets.
            Clear();
            Update(hFldsCss, ChangedFlds);

            return m_oXlBookData.cells;
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void Clear()
        {
            //ref cell:只記錄填表人User輸入的值
            //sCase:全部
            //開宗明義為null
            try
            {
                //cell ref => 所有解譯數值，數值是跟著表單取得的id
                m_oXlBookData.cells.Clear();

                // Grid shape is cells[sheet][row][col], all 0-based, one entry per sheet in sheets
                // order with rows × cols cells whose v and txt are empty. A sheet with 0 rows or
                // cols gets an empty list.
                for (int i = 0; i <= m_oXlBookData.sheets.Count - 1; i++)
                {
                    List<List<cell>> colB = new List<List<cell>>();
                    m_oXlBookData.cells.Add(colB);
                    sheet shData = m_oXlBookData.sheets[i];

                    for (int row = 1; row <= shData.rows; row++)
                    {
                        //（1）整個col為null
                        List<cell> rowB = new List<cell>();
                        colB.Add(rowB);

                        for (int col = 1; col <= shData.cols; col++)
                        {
                            //（2）col裡面再填入null值（'自col的第1格開始，填入滿所有格）
                            cell cellRef = new cell() { v = "", txt = "" };
                            //cell值已ref to cellref
                            rowB.Add(cellRef);

                        }//for col
                    }
                }//for shData.
            }
            catch (XmlException ex)
            {
                throw ex;
            }
        }
#endif
        // ChangedFlds="TableID:Treqs1,Treqs2;Table2D:Treqs3,Treqs4"
        // Note: 不能再使用tNode! 必需先廣泛update所有tNode，再挑選欲更新之parent tNode
        // Note: FEIcd54367，條件格式到 parent col 會變黑
#if false // copy: the built one stands in 011_ESWeb10
        private void Update(Dictionary<int, string> hFldsCss, string ChangedFlds)
        {
            // Table cells are processed only for visible books, cs cells always.
            if (thisBook.Visible)
            {
                ProcCellInTab_(hFldsCss);
            }

            ProcCellInCs_();
            //非唯讀
            if (!thisBook.IsReadOnly)
            {
                // Runs only for editable books; kk is bound as a parameter.
                string sql = "update case_dd set waiting=0 where kk=? and waiting=1";
                cESParams oParam = new CLDBCommon.cESParams();
                oParam.SetText(0, "kk", thisBook.kk);
                m_oLocalDba.ExecSql(ref sql, oParam);
            }
            // A new book shows only the changed fields, and only when there are any; an existing
            // book reloads all its data.
            if (thisBook.IsNew && ChangedFlds.Length > 0)
            {
                showDataOnFlds(ChangedFlds, false); //這邊吃的Trouble不大，但需驗證EffectiveAutoId/DM之類的
            }
            else if (!thisBook.IsNew)  //只有在非暫存檔 才執行showDataOnOpenCase
            {
                showDataOnOpenCase_(true);
                
            }

            // Formulas run before validation and conditional formats so those see computed values.
            calFomulasOnPageLoad(false); // 先計算
            if (thisBook.Visible)
            {
                ProcCellDataValidation(); //加強嚴格控管
                calFormatConditions_All(); //FR#E41758 & 延續問題上網處理送出E208. 移除E208中需要再calFormatConditions_And的處理
                if (!thisBook.IsReadOnly && thisBook.LockFormula)
                {
                    //需要先運算過才lock 否則會跟著變顏色
                    case_LockFormula();
                }
                // Runs last, after any formula locking.
                AppendAuto2ArrV();
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal void showDataOnFlds(string flds, bool CallByOpenCase = true, bool withmark = false, bool callForShowAutoId = false, bool callForEncode = false, bool callForDecode = false)
        {
            // Expected form "Table:f1,f2;Table2:f3"; each entry must contain ':', or indexing [1]
            // throws.
            string[] fldsByTable = flds.Split(new string[] { ";" }, StringSplitOptions.RemoveEmptyEntries); //Remove Empty Entries is a MUST!
            XlTable thisTable;
            int fc;
            string thisTableFlds;
            Rules myRule = new Rules(this, m_conn);
            for (fc = 0; fc < fldsByTable.Length; fc++)
            {
                thisTable = m_oTabs.GetByName(fldsByTable[fc].Split(':')[0]);
                thisTableFlds = fldsByTable[fc].Split(':')[1];
                // Master tables always use showData_1_; for other tables withmark takes precedence
                // over the detail styles.
                if (thisTable.Style == CESEnum_TabStyle.tsUMaster)
                {
                    showData_1_(thisTable, CallByOpenCase, thisTableFlds, "", "", callForDecode);
                }
                else if (withmark)
                {
                    showData_match(thisTable, CallByOpenCase, thisTableFlds, true, "", "", false, false);
                }
                else if (thisTable.Style == CESEnum_TabStyle.tsUDetailPrefix || thisTable.Style == CESEnum_TabStyle.tsUDetail)
                {
                    showData_n_(thisTable, CallByOpenCase, thisTableFlds, "", 1, "");
                }
                else
                {
                    showData_match(thisTable, CallByOpenCase, thisTableFlds, false, "", "", false, false);
                }
                // Rules are skipped only when both callForShowAutoId and callForEncode are set.
                if (callForShowAutoId && callForEncode) { continue; }
                myRule.Rule_TriggerRule(thisTableFlds, thisTable);
            } // end for fc
            // Auto ids gathered from all tables are made in one call; table names are the part
            // before '.', deduplicated, e.g. "T1.a,T1.b,T2.c" gives "T1,T2".
            if (myRule.TriggerList.AutoIds.Count > 0)
            {
                string autoids = string.Join(",", myRule.TriggerList.AutoIds);
                string tableNames = string.Join(",", myRule.TriggerList.AutoIds.Select(t => t.Split('.')[0]).Distinct());
                MakeAutoIdOnFldChged(autoids, tableNames, false);
            }
            // Brcodes entries are handled the same way through EncodeOnFldChged.
            if (myRule.TriggerList.Brcodes.Count > 0)
            {
                string brcodes = string.Join(",", myRule.TriggerList.Brcodes);
                string tableNames = string.Join(",", myRule.TriggerList.Brcodes.Select(t => t.Split('.')[0]).Distinct());
                EncodeOnFldChged(brcodes, tableNames, null, false);
            }
        }
#endif
    }
}
