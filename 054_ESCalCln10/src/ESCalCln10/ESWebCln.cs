/*
 * Fills an Excel template with report data through NPOI. ExcelOption loads the .xls or .xlsx
 * template and parses two XML strings: a data XML (rc/d) and a layout XML (tp/ts) that places each
 * table and field in 1-based sheet cells. Repeating tables are first expanded by inserting copies
 * of their template row or column (InsertRC), with formulas, merged regions, column widths and
 * defined names shifted to match, and FlushTableRange rewrites the layout coordinates in m_oTs so
 * every later lookup sees the moved positions. SetData then runs twice over the same tables, first
 * with m_bDealPic false to write values, hyperlinks and merges, then with it true to place
 * pictures only, each cell going through ProcOneCell_. An optional background image and sheet
 * protection follow, and Save writes the file, patching styles.xml when a font has charset 0; the
 * instance fields carry state between these steps, which ExcelOption calls in this order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Xml;
using NPOI.SS.Util;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using System.Text.RegularExpressions;
using NPOI.HSSF.UserModel;
using System.Drawing;
using ICSharpCode.SharpZipLib.Zip;
using System.Reflection;
using NPOI.OpenXml4Net.OPC;
using System.Linq.Expressions;

namespace ESCalCln10
{
    public class ESWebCln : Base
    {
        /// <summary>
        /// Holds one data field's value v and its display text txt, collected from the record XML
        /// so a table can be filled by key lookup instead of repeated XPath queries.
        /// </summary>
        class cellV
        {
            public string txt { get; set; }
            public string v { get; set; }
        }
        /// <summary>
        /// Lets SharpZipLib's ZipFile.Add take a string as an entry: the text is encoded as UTF-8
        /// once into a MemoryStream, and GetSource hands back that same stream on every call.
        /// </summary>
        class StringDataSource : IStaticDataSource
        {
            private Stream Stream { get; set; }

            public StringDataSource(string text)
            {
                // The stream starts at position 0, so a reader gets the whole text from the start.
                this.Stream = new MemoryStream(Encoding.UTF8.GetBytes(text));
            }

            public Stream GetSource()
            {
                return Stream;
            }
        }

        #region 静态变量
        //
        // 行、列的最大值
        private const int cstMaxRow2003 = 65536;
        private const int cstMaxCol2003 = 256;
        /// <summary>
        /// These two are the row and column ceilings used when Pubfunc.IsExcel2003 rejects the
        /// extension; the two above apply when it accepts it. CanInsertRC compares a sheet's used
        /// size plus the rows or columns to insert against them.
        /// </summary>
        private const int cstMaxRow2007 = 1048576;
        private const int cstMaxCol2007 = 16384;
        #endregion
        /// <summary>
        /// Matches A1-style tokens with an optional $ before the column and before the row, such as
        /// B7 or $C$12; ExpandFormula uses it both to list addresses and to replace them.
        /// </summary>
        private Regex m_oRegexExcelAddress = new Regex(@"\$?[a-zA-Z]+\$?\d+");
        /// <summary>
        /// Takes the column part of one token, keeping a leading $ so an absolute column can be
        /// recognised and left alone.
        /// </summary>
        private Regex m_oRegexLetter = new Regex(@"\$?[a-zA-Z]+");
        /// <summary>
        /// Takes the first run of digits of a token together with a $ right before it, so "$B5"
        /// yields "5" while "B$5" yields "$5".
        /// </summary>
        private Regex m_oRegexNum = new Regex(@"\$?\d+");
        #region class 变量
        //
        // WorkBook
        private IWorkbook m_oBook;
        //
        // XmlElement
        private XmlElement m_oDs;
        /// <summary>
        /// Layout root tp/ts: one t element per table with sheet (sh), style (s) and 1-based r1,
        /// c1, r2, c2 bounds, and f children per field with their own bounds and attributes such as
        /// bt, hm, isUrl and merge. Insertions rewrite these bounds in place through
        /// FlushTableRange.
        /// </summary>
        private XmlElement m_oTs;
        private XmlElement m_oSTS;
        //
        // 输出文件扩展名
        private string m_sExt;
        //
        // 输出路径
        private string m_sPath;

        /// <summary>
        /// Selects the pass: false writes values and builds merges, true only places pictures.
        /// ProcOneCell_ and the merge steps of SetData_n and SetData_nx test it.
        /// </summary>
        bool m_bDealPic = false;
        #endregion

        #region 总体控制
        //
        //
        public void ExcelOption(
            string tmpFile,
            string path,
            string fileName,
            string tpSpec,
            string rcSpec,
            string pwd = "",
            bool selLockedCell = false,
            string waterMarkPic = "")
        {
            // Runs the whole export: load, expand, fill in two passes, watermark, protect, save. A
            // false from either SetData pass returns before anything is saved; any exception is
            // passed to SetErr, and the workbook is closed in every case.
            try
            {
                m_sPath = path;

                string rcDesc = rcSpec;
                string tpDesc = tpSpec;

                //
                // 保证capicom.dll的正确版本
                if (string.IsNullOrEmpty(tpDesc))
                {
                    // An empty layout string stops the run with error code 1 before the template
                    // is even opened.
                    SetErr(1, ResourceExternal1.LoadResString(1, "请检查服务端和客户端的 capicom.dll 文件版本是否正确，该文件需为 2.1.0.0 及以上。"));
                    return;
                }

                //
                // 读取 Excel 模板
                m_sExt = Pubfunc.GetFileExt(tmpFile);
                FileStream fs = new FileStream(tmpFile, FileMode.Open, FileAccess.Read);
                // When Pubfunc.IsExcel2003 accepts the extension, the binary format is tried
                // first; if that constructor throws, the file is reopened from the start and read
                // as .xlsx, so m_sExt and the loaded workbook type can differ.
                if (Pubfunc.IsExcel2003(m_sExt))
                {
                    //
                    // 尝试2003模式读取，若不成功，则按2007读取
                    try
                    {
                        m_oBook = new HSSFWorkbook(fs);
                    }
                    catch
                    {
                        //
                        // 关闭流，重新开启，读取2007，不然后面SaveAs是关闭了流的
                        fs.Close();
                        fs = new FileStream(tmpFile, FileMode.Open, FileAccess.Read);
                        m_oBook = new XSSFWorkbook(fs);
                    }
                }
                else
                {
                    m_oBook = new XSSFWorkbook(fs);
                }
                // The template file is not needed after loading; the workbook is later written to
                // a new file by Save.
                fs.Close();

                //
                // 导入数据集和表格格式信息
                XmlDocument oDoc = new XmlDocument();
                oDoc.LoadXml(rcDesc);
                // rc/d holds one t per data table (attribute i) with record children r, each
                // holding f fields with a field id i, a value v and a display text txt; tables
                // carry their record counts as rn, or rn1 and rn2 for cross tables.
                m_oDs = (XmlElement)oDoc.SelectSingleNode("rc/d");

                oDoc.LoadXml(tpDesc);
                // The same XmlDocument is reloaded with the layout string; the layout elements
                // selected here are the ones the later steps read and change.
                m_oTs = (XmlElement)oDoc.SelectSingleNode("tp/ts");
                m_oSTS = (XmlElement)oDoc.SelectSingleNode("tp/WebContent/sts");

                //
                // 
                ExpandTables();
                // Rows and columns for every table are inserted before any value is written, so
                // all layout coordinates are final first. When pictures are placed in the second
                // pass, the merged regions built in the first pass already exist, and AddPic sizes
                // each picture to its merged area.
                m_bDealPic = false;
                if (!SetData(rcSpec, tpSpec))
                {
                    return;
                }
                m_bDealPic = true;
                if (!SetData(rcSpec, tpSpec))
                {
                    return;
                }

                //
                // 设置背景水印
                if (m_oBook is XSSFWorkbook && File.Exists(waterMarkPic))
                {
                    // 将背景图片添加到 workbook 中
                    byte[] bytes;
                    // The whole image file is read into memory before it is added to the workbook.
                    using (FileStream fileStream = new FileStream(waterMarkPic, FileMode.Open))
                    {
                        bytes = new byte[fileStream.Length];
                        fileStream.Read(bytes, 0, bytes.Length);
                        fileStream.Close();
                    }
                    // The image is registered once in the workbook; every sheet then gets its own
                    // relationship pointing at that one picture part.
                    int pictureIdx = m_oBook.AddPicture(bytes, PictureType.PNG);
                    XSSFPictureData pict = (XSSFPictureData)m_oBook.GetAllPictures()[pictureIdx];

                    // 将背景图片添加到 sheet 中
                    XSSFSheet sheet;
                    PackagePart sheetPart;
                    PackageRelationship pkgRelationship;
                    string prId = "";
                    // Runs over every sheet, so each sheet shows the same background.
                    for (int i = 0; i < m_oBook.NumberOfSheets; i++)
                    {
                        sheet = (XSSFSheet)m_oBook.GetSheetAt(i);
                        sheetPart = sheet.GetPackagePart();
                        // package part 与  package relationship 并不是相同的概念
                        // 
                        // 将 PackagePart 关联到 PackageRelationship，并将这种关系添加到 PackagePart 的集合中
                        // 该方法返回的值是关联的唯一标识
                        pkgRelationship = sheetPart.AddRelationship(pict.GetPackagePart().PartName, TargetMode.Internal,
                          "http://schemas.openxmlformats.org/officeDocument/2006/relationships/image");

                        // The relationship id is what the sheet's background picture element
                        // refers to.
                        prId = pkgRelationship.Id;
                        AddWaterMarking(sheet, prId);  // 利用反射设置背景水印图片
                    }
                }

                //
                // WorkSheet 都保护了的情况下，解锁的单元格都不可选择
                foreach (ISheet sheet in m_oBook)
                {
                    sheet.ForceFormulaRecalculation = false;
                    sheet.ForceFormulaRecalculation = true;  //重新计算公式，这样能确保保留解锁时，公式的计算值能被保护
                    // A non-empty pwd protects every sheet with it; an empty one leaves the
                    // template's protection as it is.
                    if (string.IsNullOrEmpty(pwd) == false)
                    {
                        sheet.ProtectSheet(pwd);
                    }
                    // Only .xlsx sheets that are protected, and only when the caller did not ask
                    // for locked cells to stay selectable, get the selection restriction.
                    if (selLockedCell == false && sheet.Protect && sheet is XSSFSheet)
                    {
                        setSelLockedCell((XSSFSheet)sheet);
                    }
                }

                //
                // 保存结果
                Save(fileName);
            }
            catch (Exception excp)
            {
                SetErr(excp);
            }
            finally
            {
                // Closing the workbook here covers a normal end, an early return and an exception
                // alike.
                if (m_oBook != null)
                {
                    m_oBook.Close();
                }
            }
        }

        //
        // 利用反射设置背景水印图片，参数结点名称和r:id
        private void AddWaterMarking(XSSFSheet sheet, string relaId)
        {
            // The sheet's CT_Worksheet is fetched by reflection through the non-public
            // GetCTWorksheet method, and its picture element is set to the relationship id. Any
            // failure is swallowed, leaving that sheet without a background.
            try
            {
                var wks = sheet.GetType().GetMethod("GetCTWorksheet", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(sheet, null);
                var pict = new NPOI.OpenXmlFormats.Spreadsheet.CT_SheetBackgroundPicture();
                pict.id = relaId;

                // 设置CT_SheetBackgroundPicture
                ((NPOI.OpenXmlFormats.Spreadsheet.CT_Worksheet)wks).picture = pict;
            }
            catch { }
        }

        /// <summary>
        /// Sets selectLockedCells on the sheet's protection element through the same reflection
        /// path as AddWaterMarking; under the OOXML schema, true on a protected sheet forbids
        /// selecting locked cells. Errors are ignored.
        /// </summary>
        public void setSelLockedCell(XSSFSheet sheet)
        {
            try
            {
                var wks = sheet.GetType().GetMethod("GetCTWorksheet", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(sheet, null);

                ((NPOI.OpenXmlFormats.Spreadsheet.CT_Worksheet)wks).sheetProtection.selectLockedCells=true;
            }
            catch { }
        }

        //
        // 保存
        private void Save(string fileName)
        {
            // 见DataSet/SaveExcel()
            if (string.IsNullOrEmpty(m_sPath)) return;
            // Either an empty output path or an empty name ends the save without writing a file
            // and without setting an error.
            if (string.IsNullOrEmpty(fileName)) return;

            fileName = Pubfunc.pureString(fileName, "\\/:*?\"\"<>|[]");
            // The name is capped at 210 characters before the template's extension is appended.
            if (fileName.Length > 210) fileName = fileName.Substring(0, 210);
            string fn = Pubfunc.FileSpec(m_sPath, fileName + m_sExt);
            // An existing file of the same name is deleted and recreated below.
            if (File.Exists(fn)) File.Delete(fn);

            // Set when any font of an .xlsx workbook has Charset 0; only then is styles.xml
            // rewritten after the workbook is serialised.
            bool charset2NonZero = false;
            if (m_oBook is XSSFWorkbook)
            {
                for (short i = 0; i < m_oBook.NumberOfFonts; i++)
                {
                    if (m_oBook.GetFontAt(i).Charset == 0)
                    {
                        charset2NonZero = true;
                        break;
                    }
                }
            }

            // bug修正：当客户端为繁体系统时,在xlsx文件里面rPr标签下的charset标签的val属性会被设置为128；
            // 但是当客户端系统为香港（或英文系统）时，office的设置的默认字体“new times roman”，则charset属性为0构造添加保存，在office2013在打开的时候会把charset修改为128（这是office2013的bug，如果总用户中只有office2013，考虑修改这个bug）；
            // 解决方法：在保存之前修改charset属性，如果charset的值大于0，在保存之前将val属性删除，当charset为0时，添加val属性，其属性值为0。

            MemoryStream memoryStream = new MemoryStream();

            // Serialises the whole package into memory; the second argument keeps the stream open
            // so ZipFile can read it as an archive afterwards.
            m_oBook.Write(memoryStream, true);

            if (charset2NonZero)
            {
                // styles.xml is read out, repaired by RepairXml, deleted and re-added from the
                // repaired text inside one BeginUpdate and CommitUpdate pair.
                ZipFile zip = new ZipFile(memoryStream);
                ZipEntry ze = zip.GetEntry("xl/styles.xml");

                string newStyleStr = RepairXml(zip, ze);

                zip.BeginUpdate();
                zip.Delete(ze);

                zip.Add(new StringDataSource(newStyleStr), "xl/styles.xml");
                zip.CommitUpdate();
                zip.Close();
            }

            using (FileStream excelStream = new FileStream(fn, FileMode.Create, FileAccess.Write))
            {
                // The file receives the bytes of memoryStream, whether or not styles.xml was
                // replaced.
                byte[] excelBytes = memoryStream.ToArray();
                excelStream.Write(excelBytes, 0, excelBytes.Length);
                excelStream.Flush();
                excelStream.Close();
            }

            memoryStream.Close();
            memoryStream.Dispose();
        }

        /// <summary>
        /// Reads styles.xml as UTF-8 and gives every font charset element that has no val attribute
        /// a val of "0"; elements that already carry val are left unchanged. Prefix d is bound to
        /// the root's namespace because an XPath 1.0 query cannot match default-namespace elements
        /// without a prefix.
        /// </summary>
        private static string RepairXml(ZipFile zip, ZipEntry ze)
        {
            Stream stream = zip.GetInputStream(ze);
            StreamReader reader = new StreamReader(stream, Encoding.UTF8);
            string xmlStr = reader.ReadToEnd();

            reader.Close();
            stream.Close();

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(xmlStr);

            XmlNamespaceManager xnm = new XmlNamespaceManager(xmlDoc.NameTable);
            xnm.AddNamespace("d", xmlDoc.DocumentElement.NamespaceURI);

            foreach (XmlElement element in xmlDoc.SelectNodes("d:styleSheet/d:fonts/d:font/d:charset", xnm))
            {
                if (!element.HasAttribute("val"))
                    element.SetAttribute("val", "0"); // 设置charset默认属性
            }

            return xmlDoc.OuterXml;
        }
        #endregion

        #region 做表格

        // 展开模板
        private void ExpandTables()
        {
            int dtId;

            int style = 0;
            int r1 = 0;
            int r2 = 0;
            int c1 = 0;
            int c2 = 0;
            int shIdx = 0;
            int rn = 0;
            int cn = 0;

            // Runs only the insertion half of SetData_n and SetData_nx (onlyExpand true) for each
            // data table. Afterwards GetTableDefined reports the grown bounds, so the later fill
            // passes compute zero rows or columns to add and insert nothing again. Simple tables
            // never grow and are skipped, as is a data table with no layout entry.
            XmlNodeList childs = m_oDs.SelectNodes("t");
            foreach (XmlElement child in childs)
            {
                // The i attribute must be an integer; a missing or non-numeric one throws, and the
                // exception ends the run in ExcelOption's catch.
                dtId = Int32.Parse(child.GetAttribute("i"));
                if (GetTableDefined(dtId, ref style, ref rn, ref cn, ref shIdx, ref r1, ref c1, ref r2, ref c2))
                {
                    switch ((Public.CESEnum_TabStyle)style)
                    {
                        case Public.CESEnum_TabStyle.byRow:
                        case Public.CESEnum_TabStyle.byCol:
                            SetData_n(dtId, true);
                            break;
                        case Public.CESEnum_TabStyle.cross:
                            SetData_nx(dtId, true);
                            break;
                    }
                }
            }

        }
        //
        // 逐个表格输入数据
        private bool SetData(string rcSpec, string tpSpec)
        {
            int dtId;

            int style = 0;
            int r1 = 0;
            int r2 = 0;
            int c1 = 0;
            int c2 = 0;
            int shIdx = 0;
            int rn = 0;
            int cn = 0;

            // Tables are filled in the document order of rc/d. The first table whose filler
            // returns false stops the pass and makes ExcelOption return without saving; a data
            // table with no layout entry is skipped.
            XmlNodeList childs = m_oDs.SelectNodes("t");
            foreach (XmlElement child in childs)
            {
                dtId = Int32.Parse(child.GetAttribute("i"));

                if (GetTableDefined(dtId, ref style, ref rn, ref cn, ref shIdx, ref r1, ref c1, ref r2, ref c2))
                {

                    switch ((Public.CESEnum_TabStyle)style)
                    {
                        case Public.CESEnum_TabStyle.simple:
                            if (SetData_1(dtId) == false)
                            {
                                return false;
                            }
                            break;
                        case Public.CESEnum_TabStyle.byRow:
                        case Public.CESEnum_TabStyle.byCol:
                            if (SetData_n(dtId) == false)
                            {
                                return false;
                            }
                            break;
                        case Public.CESEnum_TabStyle.cross:
                            if (SetData_nx(dtId) == false)
                            {
                                return false;
                            }
                            break;
                    }
                }
            }

            return true;
        }

        //
        // 
        private bool SetData_1(int dtId)
        {
            XmlElement oFld;
            XmlNodeList oEles;

            int fldId = 0;
            string optValue = "";
            string optTxt = "";
            int r1 = 0;
            int c1 = 0;
            int r2 = 0;
            int c2 = 0;
            int shIdx = 0;
            Public.CESEnum_BaseType bt;

            // Only the sheet number comes from the table's layout; each field's position is looked
            // up separately below.
            XmlElement dt = (XmlElement)m_oTs.SelectSingleNode("t[./@i=" + dtId + "]");
            shIdx = int.Parse(dt.GetAttribute("sh"));
            // Layout sheet numbers are 1-based while GetSheetAt is 0-based.
            ISheet sh = m_oBook.GetSheetAt(shIdx - 1);
            bool isUrl = false;

            // Every f field of every record of this table is visited; a field with an empty v is
            // skipped and leaves the template cell as it is.
            oEles = m_oDs.SelectNodes("t[./@i=" + dtId + "]/r/f");
            foreach (XmlElement oEle in oEles)
            {
                fldId = int.Parse(oEle.GetAttribute("i"));
                optValue = oEle.GetAttribute("v");
                if (!string.IsNullOrEmpty(optValue))
                {
                    // The field is searched in all layout tables, so the first f with this id
                    // anywhere in tp/ts supplies the position, bt and isUrl.
                    oFld = (XmlElement)m_oTs.SelectSingleNode("t/f[./@i=" + fldId.ToString() + "]");
                    if (oFld != null)
                    {
                        r1 = int.Parse(oFld.GetAttribute("r1"));
                        c1 = int.Parse(oFld.GetAttribute("c1"));
                        r2 = int.Parse(oFld.GetAttribute("r2"));
                        c2 = int.Parse(oFld.GetAttribute("c2"));
                        bt = (Public.CESEnum_BaseType)int.Parse(oFld.GetAttribute("bt"));

                        isUrl = int.Parse(oFld.GetAttribute("isUrl")) == 1;

                        optTxt = oEle.GetAttribute("txt");

                        // Only the field's top-left corner is written, converted to 0-based row
                        // and column.
                        ProcOneCell_(sh, r1 - 1, c1 - 1, optValue, bt, fldId, isUrl, optTxt);
                    }
                }
            }

            // Always true; failures in this method surface as exceptions.
            return true;
        }

        //
        //         
        private bool SetData_n(int dtId, bool onlyExpand = false)
        {
            int style = 0;
            int r1 = 0;
            int r2 = 0;
            int c1 = 0;
            int c2 = 0;
            int shIdx = 0;
            int rn = 0;
            int cn = 0;
            //
            // 取定义与格式
            if (GetTableDefined(dtId, ref style, ref rn, ref cn, ref shIdx, ref r1, ref c1, ref r2, ref c2) == false)
            {
                return false;
            }
            // shIdx in the layout is 1-based.
            ISheet sh = m_oBook.GetSheetAt(shIdx - 1);

            XmlElement dt = (XmlElement)m_oDs.SelectSingleNode("t[./@i=" + dtId + "]");
            int dataRn = 0;
            // rn on the data table is the record count; with zero records the table is neither
            // expanded nor filled, and the template rows stay as they are.
            int rn2exp = Int32.Parse(dt.GetAttribute("rn"));
            if (rn2exp == 0)
            {
                return true;
            }
            int start = 0;

            // For byRow the template row is the table's first row (start, 0-based) and dataRn its
            // row count; for byCol the template column is the table's last column and dataRn its
            // column count. Example: byRow r1 5, r2 5 gives start 4 and dataRn 1; with rn2exp 4,
            // addNum is 3 and InsertRC copies sheet row 5 into rows 6 to 8.
            if (style == (int)Public.CESEnum_TabStyle.byRow)
            {
                start = r1 - 1;
                dataRn = rn;
            }
            else if (style == (int)Public.CESEnum_TabStyle.byCol)
            {
                start = c2 - 1;
                dataRn = cn;
            }

            int addNum = rn2exp - dataRn;

            // Zero or negative addNum means the template already has room for every record, so
            // nothing is inserted.
            if (addNum > 0)
            {
                if (InsertRC(dtId, (Public.CESEnum_TabStyle)style, shIdx - 1, start, addNum, r1 - 1, r2 - 1, c1 - 1, c2 - 1) == false)
                {
                    return false;
                }

                // After a column insert, each defined name _ESF plus field id has the column of
                // its trailing $COL$ROW cell moved right by addNum, so the names follow the
                // widened table.
                if (style == (int)Public.CESEnum_TabStyle.byCol)
                {
                    XmlElement rootTs = (XmlElement)((XmlElement)m_oTs.SelectSingleNode("t[./@i=" + dtId + "]"));
                    foreach (XmlElement child in rootTs.ChildNodes)
                    {
                        string hmid = child.GetAttribute("i");
                        if (!string.IsNullOrEmpty(hmid))
                        {
                            string name = "_ESF" + hmid;
                            IName _cn = m_oBook.GetName(name);
                            _cn.RefersToFormula = ExpandColRefers(_cn.RefersToFormula, addNum);
                        }
                    }
                }
            }
            // ExpandTables stops here; the fill passes continue below.
            if (onlyExpand)
            {
                return true;
            }

            int fldId = 0;
            int row = 0;
            int hm = 0;
            int col = 0;
            Public.CESEnum_BaseType bt;
            bool isUrl = false;

            /////
            XmlElement dt2 = (XmlElement)m_oTs.SelectSingleNode("t[./@i=" + dtId + "]");
            // Records are indexed by "n_fieldId", where n is the record's n attribute; for a
            // repeated key the first record wins.
            Dictionary<string, cellV> vValues = new Dictionary<string, cellV>();
            //// 批处理记录节点
            foreach (XmlElement oRow in dt.ChildNodes)
            {
                if (oRow.Name != "r") continue;
                string rid = oRow.GetAttribute("n");
                foreach (XmlElement oCell in oRow.ChildNodes)
                {
                    if (oCell.Name != "f") continue;
                    string fid = oCell.GetAttribute("i");
                    string key = rid + "_" + fid;
                    if (!vValues.ContainsKey(key))
                    {
                        vValues.Add(key, new cellV() { txt = oCell.GetAttribute("txt"), v = oCell.GetAttribute("v") });
                    }
                }
            }
            // Each layout field is filled at every record position; positions without a record or
            // with an empty v keep the template content.
            foreach (XmlElement child in dt2.ChildNodes)
            {
                fldId = Int32.Parse(child.GetAttribute("i"));

                row = Int32.Parse(child.GetAttribute("r1"));
                col = Int32.Parse(child.GetAttribute("c1"));
                r2 = Int32.Parse(child.GetAttribute("r2"));
                c2 = Int32.Parse(child.GetAttribute("c2"));
                bt = (Public.CESEnum_BaseType)Int32.Parse(child.GetAttribute("bt"));
                isUrl = Int32.Parse(child.GetAttribute("isUrl")) == 1;
                cellV _v;
                string key;
                if (style == (int)Public.CESEnum_TabStyle.byRow)
                {
                    // The key index is i - start, with start the table's 0-based first row.
                    // Example: table r1 5, field r1 5, rn2exp 3: i runs 5 to 7, keys 1 to 3,
                    // written to 0-based rows 4 to 6 in the field's column.
                    for (int i = row; i < row + rn2exp; i++)
                    {
                        key = string.Format("{0}_{1}", i - start, fldId);
                        if (vValues.TryGetValue(key, out _v))
                        {
                            if (!string.IsNullOrEmpty(_v.v))
                            {
                                ProcOneCell_(sh, i - 1, col - 1, _v.v, bt, fldId, isUrl, _v.txt);
                            }
                        }
                    }
                }
                else if (style == (int)Public.CESEnum_TabStyle.byCol)
                {
                    // Here the key index counts from the field's own first column: i - col + 1
                    // runs from 1 to rn2exp along the field's row.
                    for (int i = col; i < col + rn2exp; i++)
                    {
                        key = string.Format("{0}_{1}", i - col + 1, fldId);
                        if (vValues.TryGetValue(key, out _v))
                        {
                            if (!string.IsNullOrEmpty(_v.v))
                            {
                                ProcOneCell_(sh, row - 1, i - 1, _v.v, bt, fldId, isUrl, _v.txt);
                            }
                        }
                    }
                }
            }

            // 是否合并单元格
            if (m_bDealPic)
            {
                return true;
            }
            // Merging runs only in the value pass, so regions are built once from the written
            // values. A field with merge 1 merges equal neighbours over its expanded range; a
            // non-zero mergeDependFld names a second field whose values must also match, so runs
            // never cross a change in that field.
            int r3 = 0, c3 = 0, r4 = 0, c4 = 0, shIdx2 = 0;
            int merge = 0;
            foreach (XmlElement child in dt2.ChildNodes)
            {
                fldId = Int32.Parse(child.GetAttribute("i"));
                merge = Int32.Parse(child.GetAttribute("merge"));
                if (merge == 1)
                {
                    // GetFldRng rereads the field's bounds, which FlushTableRange has already
                    // widened.
                    if (GetFldRng(fldId, ref shIdx, ref r1, ref c1, ref r2, ref c2, ref hm) == false)
                    {
                        return false;
                    }
                    int mergeFldId = Int32.Parse(child.GetAttribute("mergeDependFld"));

                    if (mergeFldId != 0 && GetFldRng(mergeFldId, ref shIdx2, ref r3, ref c3, ref r4, ref c4, ref hm) == false)
                    {
                        return false;
                    }
                    MergeCell(sh, r1, c1, r2, c2, (Public.CESEnum_TabStyle)style, mergeFldId != 0, r3, c3, r4, c4);
                }
            }
            return true;
        }

        //行列标题公式扩展
        private string ExpandColRefers(string formula, int num)
        {
            // Only a reference that ends the formula in $COL$ROW form is moved; any other formula
            // is returned unchanged. The letters become a 1-based number, num is added, and the
            // result is turned back into letters. Example: "Sheet1!$C$4" with num 2: C is 3, plus
            // 2 is 5, giving "Sheet1!$E$4".
            Match m = Regex.Match(formula, @"\$(?<col>[A-Z]*)\$(?<row>\d+)$");
            if (m.Success)
            {
                string col = m.Result("${col}");
                string row = m.Result("${row}");
                string c = col;
                int index = 0;
                int upperA = 'A';
                for (int i = 0; i < c.Length; i++)
                {
                    index = index * 26 + (c[i] - upperA + 1);
                }
                index += num;
                c = "";
                int tmp = index;
                // Bijective base 26, where a remainder of 0 stands for Z. Example: 27 gives
                // remainder 1 (A) and leaves 1, which becomes A, so 27 is AA.
                while (tmp > 26)
                {
                    var mo = tmp % 26;
                    if (mo == 0)
                        mo = 26;
                    tmp = (tmp - mo) / 26;
                    c = (char)(upperA + mo - 1) + c;
                }
                c = (char)(upperA + tmp - 1) + c;
                // Replace changes every occurrence of the old $COL$ROW text in the formula, not
                // only the trailing one.
                return formula.Replace("$" + col + "$" + row, "$" + c + "$" + row);
            }
            return formula;
        }
        /// <summary>
        ///  扩展报表杂结构，多表头，交叉结构
        /// </summary>
        /// <param name="dtId"></param>
        /// <param name="onlyExpand"></param>
        /// <returns></returns>
        private bool SetData_nx(int dtId, bool onlyExpand = false)
        {
            int style = 0;
            int r1 = 0;
            int r2 = 0;
            int c1 = 0;
            int c2 = 0;
            int shIdx = 0;
            int rn = 0;
            int cn = 0;
            // 取定义与格式
            if (GetTableDefined(dtId, ref style, ref rn, ref cn, ref shIdx, ref r1, ref c1, ref r2, ref c2) == false)
            {
                return false;
            }
            int dataRn1 = 0;
            int dataRn2 = 0;
            XmlElement dt = (XmlElement)m_oDs.SelectSingleNode("t[./@i=" + dtId + "]");
            // rn1 and rn2 are the record counts along rows and along columns; when both are 0 the
            // table keeps its template form.
            dataRn1 = Int32.Parse(dt.GetAttribute("rn1"));
            dataRn2 = Int32.Parse(dt.GetAttribute("rn2"));
            if (dataRn1 == 0 && dataRn2 == 0)
            {
                return true;
            }
            int addNum = 0;
            // rn and cn, until now the body's template size from the hm=0 field, become the rows
            // and columns still to add. Example: body rows 4 to 4 (rn 1) with rn1 3 gives rn 2; a
            // zero or negative result inserts nothing.
            rn = dataRn1 - rn;
            cn = dataRn2 - cn;

            //
            // 插入行列
            int r1_1 = 0;
            int c1_1 = 0;
            int r2_1 = 0;
            int c2_1 = 0;
            int shIdx_1 = 0;
            // This overload returns the whole table's bounds, not the body's; its rows limit the
            // column copy below.
            GetTableDefined(dtId, ref shIdx_1, ref r1_1, ref c1_1, ref r2_1, ref c2_1);
            // Columns are inserted first, after the body's last column (0-based c2 - 1) and over
            // all table rows; rows are then inserted after the body's first row. addNum here holds
            // the insert position, not a count.
            if (cn > 0)
            {
                addNum = c2 - 1;

                if (InsertRC(dtId, Public.CESEnum_TabStyle.byCol, shIdx - 1, addNum, cn, r1_1 - 1, r2_1 - 1, c1 - 1, c2 - 1) == false)
                {
                    return false;
                }
            }

            if (rn > 0)
            {
                addNum = r1 - 1;

                if (InsertRC(dtId, Public.CESEnum_TabStyle.byRow, shIdx - 1, addNum, rn, r1 - 1, r2 - 1, 0, 0) == false)
                {
                    return false;
                }
            }

            if (onlyExpand)
            {
                return true;
            }

            int fldId = 0;
            int hm = 0;
            int col = 0;
            Public.CESEnum_BaseType bt;
            ISheet sh = m_oBook.GetSheetAt(shIdx - 1);
            bool isUrl = false;

            // 开始取数据
            XmlElement dt2 = (XmlElement)m_oTs.SelectSingleNode("t[./@i=" + dtId + "]");
            // Maps each layout field id to its hm, which decides how that field's data is keyed.
            Dictionary<string, string> dictHm = new Dictionary<string, string>();
            foreach (XmlElement fld in dt2)
            {
                dictHm.Add(fld.GetAttribute("i"), fld.GetAttribute("hm"));
            }
            Dictionary<string, cellV> vValues = new Dictionary<string, cellV>();
            //// 批处理记录节点
            foreach (XmlElement oRow in dt.ChildNodes)
            {
                if (oRow.Name != "r") continue;
                // 匹配调整,rid,cid为坐标
                string rid = oRow.GetAttribute("x");
                string cid = oRow.GetAttribute("y");
                foreach (XmlElement oCell in oRow.ChildNodes)
                {
                    if (oCell.Name != "f") continue;
                    string fid = oCell.GetAttribute("i");
                    // Body fields are keyed "x_y_fieldId"; a field whose hm is "1" is keyed by x
                    // alone and one whose hm is "2" by y alone; the first record for a key wins.
                    string key = rid + "_" + cid + "_" + fid;
                    if (dictHm[fid] == "1") key = rid + "_" + fid;
                    if (dictHm[fid] == "2") key = cid + "_" + fid;
                    if (!vValues.ContainsKey(key))
                    {
                        vValues.Add(key, new cellV() { txt = oCell.GetAttribute("txt"), v = oCell.GetAttribute("v") });
                    }
                }
            }
            foreach (XmlElement fld in dt2)
            {
                col = Int32.Parse(fld.GetAttribute("hm"));
                fldId = Int32.Parse(fld.GetAttribute("i"));

                bt = (Public.CESEnum_BaseType)Int32.Parse(fld.GetAttribute("bt"));
                isUrl = Int32.Parse(fld.GetAttribute("isUrl")) == 1;
                // hm picks the fill: a row-head field runs down its column for dataRn1 rows from
                // the body's first row, a column-head field runs across its row for dataRn2
                // columns from the body's first column, and a body field (hm 0) lands at each
                // record's own position.
                switch (col)
                {
                    // 列表头
                    case (int)Public.CESEnum_HmType.esRowHead:
                        int c2_2 = Int32.Parse(fld.GetAttribute("c1"));
                        cellV _v;
                        for (int i = r1; i < r1 + dataRn1; i++)
                        {
                            // The key uses the absolute 1-based sheet row i, so a row head is
                            // found only when its record's x equals that row.
                            string key2 = string.Format("{0}_{1}", i, fldId);
                            if (vValues.TryGetValue(key2, out _v))
                            {
                                if (!string.IsNullOrEmpty(_v.v))
                                {
                                    ProcOneCell_(sh, i - 1, c2_2 - 1, _v.v, bt, fldId, isUrl, _v.txt);
                                }
                            }
                        }
                        break;
                    case (int)Public.CESEnum_HmType.esColHead:
                        int row2 = Int32.Parse(fld.GetAttribute("r1"));
                        cellV _v2;
                        for (int i = c1; i < c1 + dataRn2; i++)
                        {
                            // Likewise the key uses the absolute 1-based sheet column i, matched
                            // against the records' y.
                            string key2 = string.Format("{0}_{1}", i, fldId);
                            if (vValues.TryGetValue(key2, out _v2))
                            {
                                if (!string.IsNullOrEmpty(_v2.v))
                                {
                                    ProcOneCell_(sh, row2 - 1, i - 1, _v2.v, bt, fldId, isUrl, _v2.txt);
                                }
                            }
                        }
                        break;
                    case 0:
                        // Every child of the data table is read here, with x taken as the 1-based
                        // sheet row and y as the 1-based sheet column.
                        foreach (XmlElement row_1 in dt.ChildNodes)
                        {
                            int col_1 = Int32.Parse(row_1.GetAttribute("x"));
                            int row3 = Int32.Parse(row_1.GetAttribute("y"));
                            string key = string.Format("{0}_{1}_{2}", col_1, row3, fldId);
                            cellV _v4;
                            if (vValues.TryGetValue(key, out _v4))
                            {
                                if (!string.IsNullOrEmpty(_v4.v))
                                {
                                    ProcOneCell_(sh, col_1 - 1, row3 - 1, _v4.v, bt, fldId, isUrl, _v4.txt);
                                }
                            }
                        }
                        break;
                }
            }

            // 是否合并单元格
            if (m_bDealPic)
            {
                return true;
            }

            // As in SetData_n, merges are built only in the value pass; a row-head field merges
            // runs down its rows, any other field merges runs across its columns.
            int r3 = 0, c3 = 0, r4 = 0, c4 = 0, shIdx2 = 0;
            int merge = 0;
            foreach (XmlElement fld in dt2)
            {
                fldId = Int32.Parse(fld.GetAttribute("i"));
                merge = Int32.Parse(fld.GetAttribute("merge"));
                if (merge == 1)
                {
                    if (GetFldRng(fldId, ref shIdx, ref r1, ref c1, ref r2, ref c2, ref hm) == false)
                    {
                        return false;
                    }
                    int mergeFldId = Int32.Parse(fld.GetAttribute("mergeDependFld"));

                    if (mergeFldId != 0 && GetFldRng(mergeFldId, ref shIdx2, ref r3, ref c3, ref r4, ref c4, ref hm) == false)
                    {
                        return false;
                    }
                    MergeCell(sh, r1, c1, r2, c2, hm == (int)Public.CESEnum_HmType.esRowHead ? Public.CESEnum_TabStyle.byRow : Public.CESEnum_TabStyle.byCol,
                      mergeFldId != 0, r3, c3, r4, c4);
                }
            }
            return true;
        }

        ///////////////////////////////////////////Insert列

        private bool InsertRC(int dtId, Public.CESEnum_TabStyle style, int sh, int start, int addNum,
          int r1 = 0, int r2 = 0, int c1 = 0, int c2 = 0)
        {
            // Inserts addNum copies of the template row or column at 0-based start on sheet index
            // sh, then shifts the layout coordinates through FlushTableRange. Returns false with
            // error 2 when the sheet would pass its format limits, or when re-adding a merged
            // region on a new row throws.
            ISheet oSh = m_oBook.GetSheetAt(sh);
            IRow oRow, copyRow;
            ICell destCell = null;
            ICell srcCell = null;

            //
            // 是否超出云耀边界
            if (CanInsertRC(oSh, addNum, style, start) == false)
            {
                SetErr(2, ResourceExternal1.LoadResString(2, "插入行(列)后超过Excel的最大允许行(列)数。"));
                return false;
            }

            //
            // 插入复制行
            if (style == Public.CESEnum_TabStyle.byRow)
            {
                // 取源行
                copyRow = oSh.GetRow(start);
                // A missing template row is created so the copy below has a row to read.
                if (copyRow == null) copyRow = oSh.CreateRow(start);

                //
                // 移出插入的行后，合并区域会自动变成下面的行，应该位于start + 1 + addNum行
                // 因此，将合并区域取出，移出、添加进去实现自动合并
                int numMr = oSh.NumMergedRegions;
                // All merged regions are removed before shifting and re-added afterwards with
                // adjusted rows, so regions below the template end up addNum rows lower. Removal
                // runs from the last index down so earlier indexes stay valid.
                List<CellRangeAddress> cs = new List<CellRangeAddress>();
                for (int i = numMr - 1; i >= 0; i--)
                {
                    cs.Add(oSh.GetMergedRegion(i));
                    oSh.RemoveMergedRegion(i);
                }

                // Only when no row exists after start is the last row moved down by start + 1 -
                // LastRowNum before the general shift.
                if (start + 1 > oSh.LastRowNum) oSh.ShiftRows(oSh.LastRowNum, oSh.LastRowNum, start + 1 - oSh.LastRowNum, true, false);
                //
                // 插入行
                try
                {
                    // A failing shift is ignored and the copy below still runs.
                    oSh.ShiftRows(start + 1, oSh.LastRowNum, addNum, true, false);
                }
                catch
                {
                }

                foreach (var cr in cs)
                {
                    // Regions starting at start + 1 or lower move down by addNum; the template
                    // row's own regions and those above stay where they were.
                    if (cr.FirstRow >= start + 1)
                    {
                        cr.FirstRow += addNum;
                        cr.LastRow += addNum;
                    }
                    oSh.AddMergedRegion(cr);
                }

                //
                // 复制行
                IRow newRow = null;
                // Each new row gets the template's height (unless its first cell wraps text), and
                // each cell its style and cell type; formulas are shifted by i - start rows.
                // Example: start 4 with A5*B5: for i 5 the offset is 1, giving A6*B6.
                for (int i = start + 1; i < (start + 1 + addNum); i++)
                {
                    newRow = oSh.GetRow(i);
                    if (oSh.GetRow(i) == null)
                    {
                        oSh.CreateRow(i);
                        newRow = oSh.GetRow(i);
                    }

                    if (newRow != null && copyRow.FirstCellNum != -1)
                    {
                        //
                        // 行高
                        if (!copyRow.GetCell(copyRow.FirstCellNum).CellStyle.WrapText)
                        {
                            newRow.Height = copyRow.Height;
                        }

                        for (int j = copyRow.FirstCellNum; j < copyRow.LastCellNum; j++)
                        {
                            srcCell = copyRow.GetCell(j);
                            if (srcCell != null)
                            {
                                destCell = newRow.GetCell(j);
                                if (destCell == null)
                                {
                                    destCell = newRow.CreateCell(j);
                                }
                                destCell.CellStyle = srcCell.CellStyle;
                                destCell.SetCellType(srcCell.CellType);
                                if (destCell.CellType == CellType.Formula)
                                {
                                    // 扩展公式
                                    destCell.SetCellFormula(ExpandFormula(srcCell.CellFormula, i - start, 0));
                                }
                            }
                        }
                    }

                    // 合并行
                    try
                    {
                        // Single-row merges on the template row are repeated on every new row with
                        // the same columns.
                        foreach (CellRangeAddress c in cs)
                        {
                            if (c.FirstRow == start && c.LastRow == start) { oSh.AddMergedRegion(new CellRangeAddress(i, i, c.FirstColumn, c.LastColumn)); }
                        }
                    }
                    catch (Exception e)
                    {
                        SetErr(e);
                        return false;
                    }
                }

                // The r2 - r1 rows below the inserted block also take the template row height,
                // unless the template's first cell wraps text.
                if (copyRow.FirstCellNum == -1 || copyRow.GetCell(copyRow.FirstCellNum).CellStyle.WrapText == false)
                {
                    for (int i = start + 1 + addNum; i < (start + 1 + addNum) + (r2 - r1); i++)
                    {
                        oRow = oSh.GetRow(i);
                        if (oRow != null)
                        {
                            oRow.Height = copyRow.Height;
                        }
                    }
                }

            }
            else if (style == Public.CESEnum_TabStyle.byCol)
            {
                // For a column insert the merged regions are again lifted out and re-added, with
                // those starting at start + 1 or to the right moved right by addNum.
                int numMr = oSh.NumMergedRegions;
                List<CellRangeAddress> cs = new List<CellRangeAddress>();
                for (int i = numMr - 1; i >= 0; i--)
                {
                    cs.Add(oSh.GetMergedRegion(i));
                    oSh.RemoveMergedRegion(i);
                }
                int colNumMax = 0;
                int colNum = 0;
                //加入列
                for (int i = oSh.FirstRowNum; i <= oSh.LastRowNum; i++)
                {
                    copyRow = oSh.GetRow(i);
                    if (copyRow == null)
                    {
                        copyRow = oSh.CreateRow(i);
                    }

                    colNum = copyRow.LastCellNum - 1;
                    colNumMax = Math.Max(colNumMax, colNum);

                    // Cells right of the template's last column c2 move right by addNum, from the
                    // far end down so none is overwritten before it is copied; each vacated
                    // position gets a fresh empty cell.
                    for (int j = colNum; j > c2; j--)
                    {
                        copyRow.CopyCell(j, j + addNum);
                        copyRow.CreateCell(j);
                    }
                }
                foreach (var cr in cs)
                {
                    if (cr.FirstColumn>=start+1)
                    {
                        cr.FirstColumn += addNum;
                        cr.LastColumn += addNum;
                    }
                    oSh.AddMergedRegion(cr);
                }
                // Widths and hidden flags of those columns move with them: a hidden column is
                // unhidden and its target hidden, otherwise its width is copied to the target.
                for (int j = colNumMax; j > c2; j--)
                {
                    if (oSh.IsColumnHidden(j))
                    {
                        oSh.SetColumnHidden(j, false);
                        oSh.SetColumnHidden(j + addNum, true);
                    }
                    else
                    {
                        oSh.SetColumnWidth(j + addNum, oSh.GetColumnWidth(j));
                    }
                }

                // Formulas anywhere on the sheet that refer to the shifted columns are rewritten
                // before the template column is copied.
                ExpandColFormula(oSh, start + 1, addNum);
                // Within the table's rows r1 to r2 (0-based), the template column is copied one
                // step right addNum times; each copy takes its source's width and, for a formula,
                // the source formula shifted one column. Example: start 3 (column D), addNum 2: D
                // goes to E, then E to F, and D2 becomes E2 and then F2.
                for (int i = r1; i <= r2; i++)
                {
                    copyRow = oSh.GetRow(i);
                    for (int j = 0; j < addNum; j++)
                    {
                        copyRow.CopyCell(start + j, start + j + 1);
                        oSh.SetColumnWidth(start + j + 1, oSh.GetColumnWidth(start + j));
                        srcCell = copyRow.GetCell(start + j);
                        if (srcCell == null)
                        {
                            srcCell = copyRow.CreateCell(start + j);
                        }
                        destCell = copyRow.GetCell(start + j + 1);
                        if (destCell == null)
                        {
                            destCell = copyRow.CreateCell(start + j + 1);
                        }
                        if (destCell.CellType == CellType.Formula)
                        {
                            destCell.SetCellFormula(ExpandFormula(srcCell.CellFormula, 0, 1));
                        }
                    }
                }
            }

            //
            // 刷新范围
            FlushTableRange(dtId, style, sh + 1, start + 1, addNum);

            return true;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="formula"></param>
        /// <param name="offsetX">行偏移量  offsetX>0,向下偏移 ，offsetX<0,向上偏移 </param>
        /// <param name="offsetY">列偏移量  offsetY>0,向左偏移 ，offsetX<0,向右偏移 </param>
        /// <returns></returns>
        private string ExpandFormula(string formula, int offsetX, int offsetY)
        {
            // An empty formula becomes an empty string; zero offsets return the formula unchanged.
            if (string.IsNullOrEmpty(formula)) return "";
            if (offsetX == 0 && offsetY == 0) return formula;
            try
            {
                // Collects A1-style tokens other than those starting with ESF or EST; with none
                // left the formula is returned as is.
                string[] s = ExcelAdress(formula);
                if (s.Length == 0)
                {
                    return formula;
                }
                Dictionary<string, string> newCollection = new Dictionary<string, string>();
                //Row : 行号;Col : 列标
                string newFormula, col, row, num;
                int coli;
                foreach (string str in s)
                {
                    // Each distinct token is worked out once: the first letter run is its column
                    // and the first digit run its row, and a part carrying a $ keeps its value.
                    if (!newCollection.ContainsKey(str))
                    {
                        newFormula = "";
                        col = "";//列标
                        row = "";//行号
                        num = "";//数字索引
                        if (m_oRegexLetter.IsMatch(str))
                        {
                            col = m_oRegexLetter.Matches(str)[0].Value;
                        }
                        if (m_oRegexNum.IsMatch(str))
                        {
                            row = m_oRegexNum.Matches(str)[0].Value;
                        }

                        //
                        // 列不加绝对引用前缀
                        if (!string.IsNullOrEmpty(col) && !col.StartsWith("$") && offsetY != 0)
                        {
                            // CellReference works with 0-based column indexes, so a positive
                            // offsetY moves right: B with offsetY 1 becomes C.
                            coli = CellReference.ConvertColStringToIndex(col); //获得列的索引
                            coli = coli + offsetY;
                            col = CellReference.ConvertNumToColString(coli); //重新获得列标
                        }
                        newFormula = col;
                        //
                        // 行不加绝对引用前缀
                        if (!string.IsNullOrEmpty(row) && !row.StartsWith("$") && offsetX != 0)
                        {
                            // Example with offsetX 2: A5 becomes A7 and $B5 becomes $B7, while A$5
                            // stays A$5.
                            row = (int.Parse(row) + offsetX).ToString();
                        }
                        newFormula = newFormula + row;
                        newCollection.Add(str, newFormula);
                    }
                }

                //替换Excel字母或数字地址
                // Each whole address token is replaced once, so a shorter address is never
                // changed inside a longer one.
                formula = m_oRegexExcelAddress.Replace(formula, mt => newCollection.ContainsKey(mt.Value) ? newCollection[mt.Value] : mt.Value);

                return formula;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// 提取出Excel单元格地址，如A1、C6形式
        /// </summary>
        /// <param name="str"></param>
        /// <returns></returns>
        private string[] ExcelAdress(string str)
        {
            //公式中的某些定义名称可能会含有像 A1 这样的形式，如 SheetTableNames.ES_ARRAY_[ATable1_*]
            List<string> lstdata = new List<string>();
            if (m_oRegexExcelAddress.IsMatch(str))
            {
                foreach (Match m in m_oRegexExcelAddress.Matches(str))
                {
                    // The regex cannot start a match on an underscore, so inside a name such as
                    // _ESF12 it matches ESF12; dropping tokens that start with ESF or EST keeps
                    // such names from being rewritten.
                    if (!m.Value.StartsWith("ESF") && !m.Value.StartsWith("EST"))
                    {
                        lstdata.Add(m.Value);
                    }
                }
            }
            return lstdata.ToArray();
        }


        //
        // 是否可以插入这么多行
        private bool CanInsertRC(ISheet sh, int addNum, Public.CESEnum_TabStyle style, int start)
        {
            int rn = 0;
            int cn = 0;
            bool retVal = false;

            // rn counts the used rows, LastRowNum being 0-based; cn is the template row's
            // LastCellNum plus one. A missing template row is created here as a side effect.
            rn = sh.LastRowNum + 1;
            IRow minRow = sh.GetRow(start);
            if (minRow == null) minRow = sh.CreateRow(start);
            cn = minRow.LastCellNum + 1;


            // The limits follow m_sExt, not the loaded workbook type. Example: for an .xls
            // extension with LastRowNum 65530, rn is 65531; adding 10 gives 65541, above 65536, so
            // the insert is refused.
            if (Pubfunc.IsExcel2003(m_sExt))
            {
                if (style == Public.CESEnum_TabStyle.byRow)
                {
                    if (cstMaxRow2003 >= (rn + addNum)) retVal = true;
                }
                else if (style == Public.CESEnum_TabStyle.byCol)
                {
                    if (cstMaxCol2003 >= (cn + addNum)) retVal = true;
                }
            }
            else
            {
                if (style == Public.CESEnum_TabStyle.byRow)
                {
                    if (cstMaxRow2007 >= (rn + addNum)) retVal = true;
                }
                else if (style == Public.CESEnum_TabStyle.byCol)
                {
                    if (cstMaxCol2007 >= (cn + addNum)) retVal = true;
                }
            }

            // Any style other than byRow or byCol leaves retVal false, which InsertRC reports as
            // error 2.
            return retVal;
        }

        //
        // 刷新表格边界
        private void FlushTableRange(int dtId, Public.CESEnum_TabStyle style, int shIdx, int p, int addNum)
        {
            // Updates the layout XML after addNum rows or columns were inserted at 1-based
            // position p on 1-based sheet shIdx, so later lookups land on the moved cells. Other
            // tables are matched by sheet only: a row insert does not compare their columns and a
            // column insert does not compare their rows.
            int r2, c2;
            XmlElement rootTab;

            //
            // 刷新表格边界
            if (style == Public.CESEnum_TabStyle.byRow)
            {
                rootTab = (XmlElement)m_oTs.SelectSingleNode("t[./@i=" + dtId + "]");
                if (rootTab != null)
                {
                    r2 = Int32.Parse(rootTab.GetAttribute("r2"));
                    //
                    // 底端边界
                    if (p >= Int32.Parse(rootTab.GetAttribute("r1")) && p <= r2)
                    {
                        // The table grows only when p lies inside its own rows. Each field except
                        // column heads then gets r2 set to the table's new bottom, not to its own
                        // r2 plus addNum.
                        rootTab.SetAttribute("r2", (r2 + addNum).ToString());
                        foreach (XmlElement child in rootTab.ChildNodes)
                        {
                            //
                            // 复写层底单元格
                            if (Int32.Parse(child.GetAttribute("hm")) != (int)Public.CESEnum_HmType.esColHead)
                            {
                                child.SetAttribute("r2", (r2 + addNum).ToString());
                            }
                        }
                    }
                }

                XmlNodeList oTables;
                //
                // 位于当前表格顶端右侧表格左边界
                oTables = m_oTs.SelectNodes("t[@sh='" + shIdx + "' and ./@i!=" + dtId + " and @r1<=" + p + " and @r2>=" + p + "]");
                // Other tables spanning row p grow by addNum; their fields wholly below p move
                // down and fields reaching p grow. XPath compares @r1 and @r2 with p as numbers.
                foreach (XmlElement oTb in oTables)
                {
                    oTb.SetAttribute("r2", (Int32.Parse(oTb.GetAttribute("r2")) + addNum).ToString());

                    foreach (XmlElement child in oTb.ChildNodes)
                    {
                        if (Int32.Parse(child.GetAttribute("r1")) > p)
                        {
                            child.SetAttribute("r1", (Int32.Parse(child.GetAttribute("r1")) + addNum).ToString());
                            child.SetAttribute("r2", (Int32.Parse(child.GetAttribute("r2")) + addNum).ToString());
                        }
                        else if (Int32.Parse(child.GetAttribute("r2")) >= p)
                        {
                            child.SetAttribute("r2", (Int32.Parse(child.GetAttribute("r2")) + addNum).ToString());
                        }
                    }
                }

                //
                // 位于当前表格及之下的表格
                oTables = m_oTs.SelectNodes("t[@sh='" + shIdx + "' and ./@i!=" + dtId + " and @r1>" + p.ToString() + "]");
                // Tables starting below p move down as a whole, with all their fields.
                foreach (XmlElement oTb in oTables)
                {
                    oTb.SetAttribute("r1", (Int32.Parse(oTb.GetAttribute("r1")) + addNum).ToString());
                    oTb.SetAttribute("r2", (Int32.Parse(oTb.GetAttribute("r2")) + addNum).ToString());

                    foreach (XmlElement child in oTb.ChildNodes)
                    {
                        child.SetAttribute("r1", (Int32.Parse(child.GetAttribute("r1")) + addNum).ToString());
                        child.SetAttribute("r2", (Int32.Parse(child.GetAttribute("r2")) + addNum).ToString());
                    }
                }
            }
            else if (style == Public.CESEnum_TabStyle.byCol)
            {
                rootTab = (XmlElement)m_oTs.SelectSingleNode("t[./@i=" + dtId + "]");
                if (rootTab != null)
                {
                    c2 = Int32.Parse(rootTab.GetAttribute("c2"));
                    //
                    // 右侧边界
                    if (p >= Int32.Parse(rootTab.GetAttribute("c1")) && p <= c2)
                    {
                        // In its own table, row-head fields right of p move right, and every field
                        // that is not a row head gets c2 set to the table's new right edge.
                        rootTab.SetAttribute("c2", (c2 + addNum).ToString());
                        foreach (XmlElement child in rootTab.ChildNodes)
                        {
                            // 复写行左侧单元格
                            if (Int32.Parse(child.GetAttribute("hm")) == (int)Public.CESEnum_HmType.esRowHead &&
                              Int32.Parse(child.GetAttribute("c1")) > p)
                            {
                                child.SetAttribute("c1", (Int32.Parse(child.GetAttribute("c1")) + addNum).ToString());
                                child.SetAttribute("c2", (Int32.Parse(child.GetAttribute("c2")) + addNum).ToString());
                            }
                            if (Int32.Parse(child.GetAttribute("hm")) != (int)Public.CESEnum_HmType.esRowHead)
                            {
                                child.SetAttribute("c2", (c2 + addNum).ToString());
                            }
                        }
                    }
                }

                //
                // 位于当前表格右侧，并且在底端边界附近
                XmlNodeList oTables;
                oTables = m_oTs.SelectNodes("t[./@sh='" + shIdx + "' and ./@i!=" + dtId + " and @c1<" + p + " and @c2>=" + p + "]");
                // Other tables with c1 < p <= c2 grow by addNum; their fields at or right of p
                // move, and those reaching p grow.
                foreach (XmlElement oTb in oTables)
                {
                    oTb.SetAttribute("c2", (Int32.Parse(oTb.GetAttribute("c2")) + addNum).ToString());

                    foreach (XmlElement child in oTb.ChildNodes)
                    {
                        if (Int32.Parse(child.GetAttribute("c1")) >= p)
                        {
                            child.SetAttribute("c1", (Int32.Parse(child.GetAttribute("c1")) + addNum).ToString());
                            child.SetAttribute("c2", (Int32.Parse(child.GetAttribute("c2")) + addNum).ToString());
                        }
                        else if (Int32.Parse(child.GetAttribute("c2")) >= p)
                        {
                            child.SetAttribute("c2", (Int32.Parse(child.GetAttribute("c2")) + addNum).ToString());
                        }
                    }
                }

                //
                // 位于当前表格右侧表格
                oTables = m_oTs.SelectNodes("t[./@sh='" + shIdx + "' and ./@i!=" + dtId + " and @c1>=" + p.ToString() + "]");
                // Tables whose left edge is at or right of p move right as a whole, with all their
                // fields.
                foreach (XmlElement oTb in oTables)
                {
                    oTb.SetAttribute("c1", (Int32.Parse(oTb.GetAttribute("c1")) + addNum).ToString());
                    oTb.SetAttribute("c2", (Int32.Parse(oTb.GetAttribute("c2")) + addNum).ToString());

                    foreach (XmlElement child in oTb.ChildNodes)
                    {
                        child.SetAttribute("c1", (Int32.Parse(child.GetAttribute("c1")) + addNum).ToString());
                        child.SetAttribute("c2", (Int32.Parse(child.GetAttribute("c2")) + addNum).ToString());
                    }
                }
            }
        }

        #endregion

        #region 公共方法

        #region 获取必要信息
        // 获取表格的定义
        private bool GetTableDefined(int dtId, ref int style, ref int rn, ref int cn, ref int shIdx,
          ref int r1, ref int c1, ref int r2, ref int c2)
        {
            // Reads a table's style, 1-based bounds and sheet from the layout and derives its
            // template size: simple is 1 by 1, byRow sets only rn and byCol only cn, leaving the
            // other as the caller passed it. Example: byRow r1 5, r2 7 gives rn 3. Returns false
            // when the layout or the table is missing.
            XmlElement root = m_oTs;
            if (root == null) return false;

            XmlElement table = (XmlElement)root.SelectSingleNode("t[./@i=" + dtId + "]");
            if (table == null) return false;

            style = Int32.Parse(table.GetAttribute("s"));
            r1 = Int32.Parse(table.GetAttribute("r1"));
            c1 = Int32.Parse(table.GetAttribute("c1"));
            r2 = Int32.Parse(table.GetAttribute("r2"));
            c2 = Int32.Parse(table.GetAttribute("c2"));
            shIdx = Int32.Parse(table.GetAttribute("sh"));

            switch ((Public.CESEnum_TabStyle)style)
            {
                case Public.CESEnum_TabStyle.simple:
                    rn = 1;
                    cn = 1;
                    break;
                case Public.CESEnum_TabStyle.byRow:
                    rn = r2 - r1 + 1;
                    break;
                case Public.CESEnum_TabStyle.byCol:
                    cn = c2 - c1 + 1;
                    break;
                case Public.CESEnum_TabStyle.cross:
                    // For a cross table, bounds and size come from the body field (hm 0) when one
                    // exists, otherwise from the table itself.
                    XmlElement oNode = (XmlElement)root.SelectSingleNode("t[./@i=" + dtId + "]/f[./@hm=0]");
                    if (oNode != null)
                    {
                        r1 = int.Parse(oNode.GetAttribute("r1"));
                        c1 = int.Parse(oNode.GetAttribute("c1"));
                        r2 = int.Parse(oNode.GetAttribute("r2"));
                        c2 = int.Parse(oNode.GetAttribute("c2"));
                    }
                    rn = r2 - r1 + 1;
                    cn = c2 - c1 + 1;
                    break;
                default:
                    // An unknown style reports no size, so no rows or columns are derived from it.
                    rn = 0;
                    cn = 0;
                    break;
            }

            return true;
        }

        /// <summary>
        /// Same lookup without the style logic: always the t element's own bounds and sheet, even
        /// for a cross table.
        /// </summary>
        private bool GetTableDefined(int dtId, ref int shIdx, ref int r1, ref int c1, ref int r2, ref int c2)
        {
            XmlElement root = m_oTs;
            if (root == null) return false;

            XmlElement table = (XmlElement)root.SelectSingleNode("t[./@i=" + dtId + "]");
            if (table == null) return false;

            r1 = Int32.Parse(table.GetAttribute("r1"));
            c1 = Int32.Parse(table.GetAttribute("c1"));
            r2 = Int32.Parse(table.GetAttribute("r2"));
            c2 = Int32.Parse(table.GetAttribute("c2"));
            shIdx = Int32.Parse(table.GetAttribute("sh"));

            return true;
        }

        /// <summary>
        /// Finds the first field with this id in any layout table and returns its 1-based bounds
        /// and hm; shIdx is not assigned here.
        /// </summary>
        private bool GetFldRng(int fldId, ref int shIdx, ref int r1, ref int c1, ref int r2, ref int c2, ref int hm)
        {
            XmlElement root = m_oTs;
            if (root == null) return false;

            XmlElement fld = (XmlElement)root.SelectSingleNode("t/f[./@i=" + fldId + "]");
            if (fld == null) return false;

            r1 = Int32.Parse(fld.GetAttribute("r1"));
            c1 = Int32.Parse(fld.GetAttribute("c1"));
            r2 = Int32.Parse(fld.GetAttribute("r2"));
            c2 = Int32.Parse(fld.GetAttribute("c2"));
            hm = Int32.Parse(fld.GetAttribute("hm"));

            return true;
        }

        #endregion

        #region  单元格处理

        //
        // 为一个单元格填写值，有关注释3的原理地址
        // http://poi.apache.org/spreadsheet/quick-guide.html#Formulas
        private void ProcOneCell_(ISheet sh, int r, int c,
          string v, Public.CESEnum_BaseType bt, int fldId, bool isUrl, string txt)
        {
            // r and c are 0-based. An empty v leaves the cell untouched; a whitespace-only v is
            // also skipped for numbers and dates, which could not be parsed.
            if (string.IsNullOrEmpty(v)) { return; }
            if (string.IsNullOrWhiteSpace(v))  // 空格
            {
                if (bt == Public.CESEnum_BaseType.esBaseTypeNum || bt == Public.CESEnum_BaseType.esBaseTypeDate)
                {
                    return;
                }
            }
            // In the picture pass every non-picture field is skipped, so values are not written a
            // second time.
            if (m_bDealPic && bt != Public.CESEnum_BaseType.esBaseTypePic)
            {
                return;
            }
            IRow row = sh.GetRow(r);
            // Missing rows and cells are created, so a field can land outside the template's used
            // area.
            if (row == null) row = sh.CreateRow(r);
            ICell cell = row.GetCell(c);
            if (cell == null) cell = row.CreateCell(c);

            //
            //
            if (!m_bDealPic && bt == Public.CESEnum_BaseType.esBaseTypePic)
            {
                // In the value pass a picture field only stores its name as text; the second pass
                // clears it and places the image.
                cell.SetCellValue(v);
                return;
            }
            if (m_bDealPic && bt == Public.CESEnum_BaseType.esBaseTypePic)
            {
                cell.SetCellValue("");
            }
            // Template formula cells keep their formula and get no value.
            if (cell.CellType == CellType.Formula)
            {                //
                // 不能设定公式    
                return;
            }

            switch (bt)
            {
                // A picture field in the second pass goes to ProcOneCell_Pic and returns, after
                // its text was cleared above.
                case Public.CESEnum_BaseType.esBaseTypePic:
                    ProcOneCell_Pic(sh, r, c, v);
                    return;
                // Attachments get a HYPERLINK formula and URL-flagged string fields a hyperlink
                // object; both then fall through to the value assignment below.
                case Public.CESEnum_BaseType.esBaseTypeLink:
                    ProcOneCell_Link(cell, v, txt);
                    break;
                case Public.CESEnum_BaseType.esBaseTypeString:
                case Public.CESEnum_BaseType.esBaseTypeNText:
                    if (isUrl)
                    {
                        ProcOneCell_Url(cell, v);
                    }
                    break;
                case Public.CESEnum_BaseType.esBaseTypeNum:
                    break;
            }

            // Numbers and dates are parsed with Double.Parse in the current culture, so dates must
            // arrive as Excel serial numbers; non-numeric text throws and ends the run in
            // ExcelOption's catch.
            if (bt == Public.CESEnum_BaseType.esBaseTypeNum)
            {
                cell.SetCellValue(Double.Parse(v));
            }
            else if (bt == Public.CESEnum_BaseType.esBaseTypeDate)
            {
                cell.SetCellValue(Double.Parse(v));
            }
            else
            {
                cell.SetCellValue(v);
            }
        }

        private void ProcOneCell_Pic(ISheet sh, int r, int c, string v)
        {
            //
            // 图片文件
            string[] pics = Directory.GetFiles(m_sPath, v + ".*");
            // The picture named v with any extension is looked for in m_sPath, then its parent
            // directory, then a chart folder under the application base; the first file found is
            // used, and nothing is placed when none is found.
            if (pics.Length == 0)
            {
                pics = Directory.GetFiles(Path.GetDirectoryName(m_sPath), v + ".*"); // 试探上一层目录来取文件
            }

            if (pics.Length <= 0)
            {
                var path = AppDomain.CurrentDomain.BaseDirectory + "chart";
                if (!Directory.Exists(path))
                    return;

                pics = Directory.GetFiles(path, v + ".*");
                if (pics.Length <= 0)
                    return;
            }
            // 如果合并了，会取返回左上角坐标，存在，是否要取图片的默认大小? PS:这里的图片默认大小，不是图片本身的大小
            AddPic(sh, r, c, pics[0]);
        }

        //
        // 将附件设为单元格的超链接
        private void ProcOneCell_Link(ICell cell, string v, string txt)
        {
            string[] filearr = null;
            // The first file in m_sPath whose name starts with v is linked; with none, the cell
            // just keeps its value.
            filearr = Directory.GetFiles(m_sPath, v + "*.*");
            if (filearr == null || filearr.Length <= 0)
            {
                // 不用报错了，有的报告里面附加文件就是没有附件
                return;
            }
            string fileName = Path.GetFileName(filearr[0]);

            fileName = "./" + fileName;
            // The link is relative to the saved workbook's folder. Embedded double quotes are
            // doubled as Excel string syntax requires, and a null txt shows as empty text.
            cell.SetCellFormula("HYPERLINK(\"" + fileName.Replace("\"", "\"\"") + "\",\"" + (txt ?? "").Replace("\"", "\"\"") + "\")");

            // A new style cloned from the cell's own, with a copied font, carries the blue
            // underline, so other cells sharing the template style or font keep their look.
            ICellStyle cf = cell.Sheet.Workbook.CreateCellStyle();
            cf.CloneStyleFrom(cell.CellStyle);
            IFont ff = cf.GetFont(cell.Sheet.Workbook);
            IFont tf = CopyFont(ff);
            tf.Color = IndexedColors.Blue.Index;
            tf.Underline = FontUnderlineType.Single;
            cf.SetFont(tf);
            cell.CellStyle = cf;
        }

        /// <summary>
        /// Turns the cell text into a hyperlink to v. The blue underlined font is set on a copy of
        /// the cell's style.
        /// </summary>
        private void ProcOneCell_Url(ICell cell, string v)
        {
            // HSSF and XSSF each need their own hyperlink class; the choice follows m_sExt.
            if (Pubfunc.IsExcel2003(m_sExt))
            {
                HSSFHyperlink h = new HSSFHyperlink(HyperlinkType.Url);
                h.Address = v;
                cell.Hyperlink = h;
            }
            else
            {
                XSSFHyperlink h = new XSSFHyperlink(HyperlinkType.Url);
                h.Address = v;
                cell.Hyperlink = h;
            }
            ICellStyle cf = cell.Sheet.Workbook.CreateCellStyle();
            cf.CloneStyleFrom(cell.CellStyle);
            IFont ff = cf.GetFont(m_oBook);
            IFont tf = CopyFont(ff);
            tf.Color = IndexedColors.Blue.Index;
            tf.Underline = FontUnderlineType.Single;
            cf.SetFont(tf);
            cell.CellStyle = cf;
        }

        //
        // 设置图片到指定的单元格
        private void AddPic(ISheet sh, int r, int c, string filePath)
        {
            if (string.IsNullOrEmpty(filePath)) return;
            if (File.Exists(filePath) == false) return;


            double newWidth = 0;
            double newHeight = 0;
            int n = 0;
            int m = 0;
            bool isSameRate = false;

            int colspan = 1;
            int rowspan = 1;

            CellRangeAddress range = null;
            // Column widths are in 1/256 of a character and row heights in twips; both are turned
            // into pixels below.
            double cellWidth = GetColumnWidth(sh, c);
            double cellHeight = sh.GetRow(r).Height;


            if (IsMergeCell(sh, r, c, ref range))
            {
                if (range != null)
                {
                    // Only the top-left cell of a merged area places a picture, sized to the whole
                    // area; other cells of the area return without placing one.
                    if (r != range.FirstRow || c != range.FirstColumn) return;

                    cellWidth = 0;
                    for (int i = range.FirstColumn; i <= range.LastColumn; i++)
                    {
                        cellWidth += GetColumnWidth(sh, i);
                    }

                    cellHeight = 0;
                    for (int i = range.FirstRow; i <= range.LastRow; i++)
                    {
                        cellHeight += sh.GetRow(i).Height;
                    }

                    rowspan = range.LastRow - range.FirstRow + 1;
                    colspan = (range.LastColumn - range.FirstColumn + 1);
                }
            }

            //
            // 转换为EMU单位,模板中的文字大小为4号字，ROW高度为20，模板中显示效果：每8.5x1.33 像素 == 1字节
            cellWidth = ((cellWidth / 256) * 8.5);                                       //单元格宽度 换算成 像素
            // Example: width 2560 is 10 characters, 85 pixels; height 300 twips is 15 points,
            // about 19.95 pixels.
            cellHeight = ((cellHeight / 20) * 1.33);                                     //单元格高度 换算成 像素

            Bitmap img = new Bitmap(filePath);
            int imgW = img.Width;
            int imgH = img.Height;
            img.Dispose();
            double imgScalW = 0;
            double imgScalH = 0;

            // An image that fits inside the cell or area is kept at its own size.
            if (cellWidth >= imgW && cellHeight >= imgH)
            {
                //
                // 图片小于单元格大小就不调整大小了
                imgScalW = imgW;
                imgScalH = imgH;
                isSameRate = true;
            }
            else
            {
                isSameRate = false;
                //
                // 比较图片长宽比例和单元格长宽比例，调整图片的大小到最佳
                if (imgW > cellWidth && imgH > cellHeight)
                {
                    // Otherwise the image is fitted keeping its aspect ratio, with newWidth and
                    // newHeight as fractions of the cell. Example: cell 85x20, image 170x20: only
                    // the width overflows, so newWidth 1 and newHeight (85/170)*20/20 = 0.5,
                    // giving 85x10.
                    double w = imgW / cellWidth;
                    double h = imgH / cellHeight;

                    if (w > h) { newWidth = 1; newHeight = (cellWidth / imgW) * (imgH) / (cellHeight); }
                    else { newWidth = (cellHeight / imgH) * (imgW) / (cellWidth); newHeight = 1; }
                }
                else if (imgW > cellWidth && imgH <= cellHeight)
                {
                    newWidth = 1; newHeight = (cellWidth / imgW) * (imgH) / (cellHeight);
                }
                else if (imgW <= cellWidth && imgH > cellHeight)
                {
                    newWidth = (cellHeight / imgH) * (imgW) / (cellWidth); newHeight = 1;
                }
                imgScalW = newWidth * cellWidth;
                imgScalH = newHeight * cellHeight;
            }

            //
            // 图片在Excel所在单元格格内，行列的偏移量
            int offsetR = 0;
            int offsetC = 0;

            //
            // 计算图片在单元格内的位置
            coordinate(sh, r, c, ref n, ref m, cellWidth, cellHeight, imgScalW, imgScalH, colspan, rowspan, ref offsetR, ref offsetC);

            int n2 = 0, m2 = 0;

            // For .xlsx the fit is redone with a 2-pixel margin and the picture centred by offsets
            // in EMU, 9525 per pixel at 96 dpi. For .xls the offsets from coordinate remain, in
            // the 1024-per-column and 256-per-row anchor units, with zero end offsets.
            if (m_oBook is XSSFWorkbook)
            {
                //
                // 计算图片在单元格内的位置
                if (isSameRate == false)
                {
                    newWidth = Math.Min((cellWidth - 2) / imgW, (cellHeight - 2) / imgH);
                    newHeight = newWidth * imgH / (cellHeight);
                    newWidth = newWidth * imgW / (cellWidth);
                    imgScalW = newWidth * cellWidth;
                    imgScalH = newHeight * cellHeight;
                }

                n = (int)((cellWidth - imgScalW) / 2 * 9525);
                m = (int)((cellHeight - imgScalH) / 2 * 9525);
                n2 = n;
                m2 = m;
            }

            byte[] bs = File.ReadAllBytes(filePath);
            // The bytes are registered with the JPEG picture type whatever the file's extension.
            int p = m_oBook.AddPicture(bs, PictureType.JPEG);

            IDrawing dp = sh.CreateDrawingPatriarch();

            // The anchor starts offsetC columns and offsetR rows into the area and ends at the
            // cell just past the area.
            IClientAnchor a = dp.CreateAnchor(n, m, n2, m2, c + offsetC, r + offsetR, c + colspan, r + rowspan);//(dx1, dy1, dx2, dy2, col1, row1, col2, row2));

            IPicture pic = dp.CreatePicture(a, p);
            // Resize sets the final size: the picture's own size when it fits, else the fractions
            // newWidth and newHeight of the anchor.
            if (isSameRate)
            {
                pic.Resize();//图片原始尺寸显示
            }
            else
            {
                pic.Resize(newWidth, newHeight);
            }
        }

        /// <summary>
        /// Returns the column width in 1/256 character units, using 2145 when the sheet reports 0.
        /// </summary>
        private int GetColumnWidth(ISheet sh, int c)
        {
            int w = (int)sh.GetColumnWidth(c);
            if (w == 0)
            {
                w = 2145;
            }
            return w;
        }

        //
        //  计算图片在单元格内的位置
        private void coordinate(ISheet sh, int r, int c, ref int dx1, ref int dy1, double cellWidth, double cellHeight,
          double imgScalW, double imgScalH, int colSpan, int rowSpan, ref int offsetR, ref int offsetC)
        {
            //
            // 根据行高和图片高度计算图片所在的行
            if (colSpan == 1)
            {
                // For a single column the left offset is half the free width as a fraction of the
                // cell, in 0 to 1023 units. Example: cell 85 pixels, image 40 pixels:
                // (45/85)*1023/2 is about 271.
                dx1 = Convert.ToInt32(((cellWidth - imgScalW) / cellWidth) * 1023 / 2);
            }
            else
            {
                // Across several columns, half the free width is walked through the columns, each
                // counted as its width/35 in integer division, adding one to offsetC per column
                // passed; the remainder becomes dx1 in the column where the walk stops.
                double limitW = (cellWidth - imgScalW) / 2;
                double tempW = 0;
                for (int i = 0; i < colSpan; i++)
                {
                    tempW = (GetColumnWidth(sh, c + i) / 35);
                    if (limitW <= tempW)
                    {
                        break;
                    }
                    else
                    {
                        limitW -= tempW;
                        offsetC = offsetC + 1;
                    }
                }

                dx1 = Convert.ToInt32((limitW / tempW) * 1023);
            }

            if (rowSpan == 1)
            {
                // Rows follow the same scheme, with 256 units per row and each row counted as its
                // height/35.
                dy1 = Convert.ToInt32(((cellHeight - imgScalH) / cellHeight) * 256 / 2);
            }
            else
            {
                double limitH = (cellHeight - imgScalH) / 2;
                double tempH = 0;
                for (int i = 0; i < rowSpan; i++)
                {
                    tempH = (sh.GetRow(r + i).Height / 35);
                    if (limitH <= tempH)
                    {
                        break;
                    }
                    else
                    {
                        limitH -= tempH;
                        offsetR++;
                    }
                }
                dy1 = Convert.ToInt32((limitH / tempH) * 256);
            }
        }
        //
        //  在一个sheet中查找给定单元格是否在合并单元格中找到该单元格所在的合并单元格
        private bool IsMergeCell(ISheet sh, int r, int c, ref CellRangeAddress range)
        {
            // Returns the first merged region containing the 0-based cell, as a copy in range;
            // negative coordinates never match.
            if (r < 0 || c < 0) return false;

            int n = sh.NumMergedRegions;
            CellRangeAddress cr;
            for (int i = 0; i < n; i++)
            {
                cr = sh.GetMergedRegion(i);
                if (r >= cr.FirstRow && r <= cr.LastRow && c >= cr.FirstColumn && c <= cr.LastColumn)
                {
                    range = cr.Copy();
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Creates a new font in m_oBook with the source font's settings, so changes to the copy
        /// leave the original and every style using it unchanged.
        /// </summary>
        private IFont CopyFont(IFont font)
        {
            IFont retVal = m_oBook.CreateFont();

            retVal.Boldweight = font.Boldweight;
            retVal.Charset = font.Charset;
            retVal.Color = font.Color;
            retVal.FontHeight = font.FontHeight;
            retVal.FontHeightInPoints = font.FontHeightInPoints;
            retVal.FontName = font.FontName;
            retVal.IsBold = font.IsBold;
            retVal.IsItalic = font.IsItalic;
            retVal.IsStrikeout = font.IsStrikeout;
            retVal.TypeOffset = font.TypeOffset;
            retVal.Underline = font.Underline;

            return retVal;
        }

        /// <summary>
        /// Merges runs of equal neighbouring values in a field's 1-based range: down the rows for
        /// byRow, each run spanning columns c1 to c2, or across the columns for byCol, each
        /// spanning rows r1 to r2. With hasMD a run also needs equal values in the depend field's
        /// column or row. Example: A, A, B, B, B in rows 3 to 7 gives merges 3 to 4 and 5 to 7.
        /// </summary>
        private void MergeCell(ISheet sh, int r1, int c1, int r2, int c2,
          Public.CESEnum_TabStyle style, bool hasMD = false, int mdr1 = 0, int mdc1 = 0, int mdr2 = 0, int mdc2 = 0)
        {
            ICell b;
            string prevVal = "", curVal = "", sbVal = "", sbPrevVal = "";
            int st;
            int ed;

            if (style == Public.CESEnum_TabStyle.byRow)
            {
                st = r1;
                ed = r1;

                for (int i = r1; i <= r2; i++)
                {
                    curVal = GtCellValue(sh, i - 1, c1 - 1, 0);
                    if (hasMD) sbVal = GtCellValue(sh, i - 1, mdc1 - 1, 0);
                    if (curVal.Equals(prevVal))
                    {
                        if (hasMD == false || (hasMD && sbVal.Equals(sbPrevVal)))
                        {
                            ed = i;
                            continue;
                        }
                    }

                    // A run closes when the value changes: merges lying inside it are cleared
                    // first, then one region is added and its top cell centred.
                    if (ed > st)
                    {
                        UnMerge(sh, st - 1, ed - 1, c1 - 1, c2 - 1);
                        sh.AddMergedRegion(new CellRangeAddress(st - 1, ed - 1, c1 - 1, c2 - 1));
                        b = sh.GetRow(st - 1).GetCell(c1 - 1);
                        SetCellCenter(b);
                    }

                    prevVal = curVal;
                    sbPrevVal = sbVal;
                    st = i;
                    ed = i;
                }

                // The last run is closed here because the loop only closes a run when a value
                // changes.
                if (ed > st)
                {
                    UnMerge(sh, st - 1, ed - 1, c1 - 1, c2 - 1);
                    sh.AddMergedRegion(new CellRangeAddress(st - 1, ed - 1, c1 - 1, c2 - 1));
                    b = sh.GetRow(st - 1).GetCell(c1 - 1);
                    SetCellCenter(b);
                }
            }
            else if (style == Public.CESEnum_TabStyle.byCol)
            {
                st = c1;
                ed = c1;

                for (int i = c1; i <= c2; i++)
                {
                    curVal = GtCellValue(sh, r1 - 1, i - 1, 0);
                    if (hasMD) sbVal = GtCellValue(sh, mdr1 - 1, i - 1, 0);
                    if (curVal.Equals(prevVal))
                    {
                        if (hasMD == false || (hasMD && sbVal.Equals(sbPrevVal)))
                        {
                            ed = i;
                            continue;
                        }
                    }

                    if (ed > st)
                    {
                        UnMerge(sh, r1 - 1, r2 - 1, st - 1, ed - 1);
                        sh.AddMergedRegion(new CellRangeAddress(r1 - 1, r2 - 1, st - 1, ed - 1));
                        b = sh.GetRow(r1 - 1).GetCell(st - 1);
                        SetCellCenter(b);
                    }
                    prevVal = curVal;
                    sbPrevVal = sbVal;
                    st = i;
                    ed = i;
                }

                //
                // 处理最后一个值与前一个相同的情况
                if (ed > st)
                {
                    UnMerge(sh, r1 - 1, r2 - 1, st - 1, ed - 1);
                    sh.AddMergedRegion(new CellRangeAddress(r1 - 1, r2 - 1, st - 1, ed - 1));
                    b = sh.GetRow(r1 - 1).GetCell(st - 1);
                    SetCellCenter(b);
                }
            }
        }

        //
        // 清除已经存常规合并单元格
        private void UnMerge(ISheet sh, int r1, int r2, int c1, int c2)
        {
            // Removes every merged region lying wholly inside the 0-based rectangle, iterating
            // from the end so a removal does not shift regions still to be checked.
            int n = sh.NumMergedRegions;
            CellRangeAddress cr;

            for (int i = n - 1; i >= 0; i--)
            {
                cr = sh.GetMergedRegion(i);
                if (cr.FirstRow >= r1 && cr.LastRow <= r2 && cr.FirstColumn >= c1 && cr.LastColumn <= c2)
                {
                    sh.RemoveMergedRegion(i);
                }
            }
        }

        //
        // 设置合并单元格的水平对齐为居中
        private void SetCellCenter(ICell cell)
        {
            // The style object from CellStyle is changed directly rather than cloned, so every
            // cell sharing it is centred as well.
            if (cell == null) return;

            ICellStyle cStyle = cell.CellStyle;                  // 取格式
            cStyle.Alignment = HorizontalAlignment.Center;       // 设置居中左右居中          
            cStyle.VerticalAlignment = VerticalAlignment.Center; // 设置居中上下居中
            cell.CellStyle = cStyle;
        }

        #endregion

        /// <summary>
        /// Shifts column references in formulas across the whole sheet after columns were inserted
        /// at col, the 0-based first new column. Formulas are collected first and rewritten
        /// afterwards, each only when FormulaCell.NeedUpd allows it.
        /// </summary>
        private void ExpandColFormula(ISheet oSh, int col, int num)
        {
            List<FormulaCell> lstFormula = new List<FormulaCell>();
            for (int r = oSh.FirstRowNum; r <= oSh.LastRowNum; r++)
            {
                var oRow = oSh.GetRow(r);
                for (int c = oRow.FirstCellNum; c <= oRow.LastCellNum; c++)
                {
                    // FirstCellNum is -1 for a row without cells, which skips it.
                    if (c == -1) continue;
                    var cell = oRow.GetCell(c);
                    if (cell != null && cell.CellType == CellType.Formula && !string.IsNullOrEmpty(cell.CellFormula))
                    {
                        lstFormula.Add(new FormulaCell(r, c, cell.CellFormula));
                    }
                }
            }
            foreach (var cell in lstFormula)
            {
                if (cell.NeedUpd(col))
                {
                    cell.ExpandCol(col, num);
                    var row = oSh.GetRow(cell.r);
                    var fcell = row.GetCell(cell.c);
                    fcell.SetCellFormula(cell.text);
                }
            }
        }

        /// <summary>
        /// A formula at 0-based row r and column c, with the addresses it refers to; Addr columns
        /// are 1-based numbers derived from the letters.
        /// </summary>
        class FormulaCell
        {
            public int r;
            public int c;
            public string text;
            public List<Addr> addrs;
            public FormulaCell(int r, int c, string text)
            {
                this.r = r;
                this.c = c;
                this.text = text;
                init();
            }

            void init()
            {
                addrs = new List<Addr>();
                // Any run of letters followed by digits counts as an address, with a $ allowed
                // before either part.
                var regex = @"\$?(?<c>[a-zA-Z]+)\$?(?<r>\d+)";
                var ms = Regex.Matches(text, regex);
                foreach (Match item in ms)
                {
                    var cc = new Addr(int.Parse(item.Result("${r}")), item.Result("${c}"));
                    addrs.Add(cc);
                }
            }

            /// <summary>
            /// Rewrites every address whose 1-based column number is at least c, moving it num
            /// columns right; columns with a $ move too, and the $ marks are kept. Example: c 4,
            /// num 2: SUM($D$2:E2) becomes SUM($F$2:G2), while C2 (3) stays.
            /// </summary>
            public void ExpandCol(int c, int num)
            {
                var regex = @"\$?(?<c>[a-zA-Z]+)\$?(?<r>\d+)";
                var ms = Regex.Matches(text, regex);
                List<ReplaceItem> lstRi = new List<ReplaceItem>();
                foreach (Match item in ms)
                {
                    var cc = new Addr(int.Parse(item.Result("${r}")), item.Result("${c}"));
                    if (cc.c >= c)
                    {
                        cc.c += num;
                    }
                    // Each $ in the matched address is kept on its own part, column or row.
                    string s = cc.ToString();
                    // The new column letters are the rebuilt address minus its row digits; a
                    // leading $ is kept when the match starts with one, and a second $ when one
                    // appears later in the match, so A$1 keeps its form.
                    var ri = new ReplaceItem(item.Index, item.Length, (item.Value.StartsWith("$") ? "$" : "") + s.Substring(0, s.Length - cc.r.ToString().Length) + (item.Value.IndexOf("$", 1) >= 0 ? "$" : "") + cc.r);
                    lstRi.Add(ri);
                }
                // Replacements run from the last match backwards so the indexes of earlier matches
                // stay valid.
                foreach (var item in lstRi.OrderByDescending(t => t.start))
                {
                    this.text = this.text.Substring(0, item.start) + item.text + this.text.Substring(item.start + item.len);
                }
            }

            /// <summary>
            /// True when any address has a column number of at least c, except for a formula in
            /// 0-based column c - 1, which is never rewritten. Example: c 4 leaves formulas in
            /// column D alone.
            /// </summary>
            public bool NeedUpd(int c)
            {
                //
                //新插入列的列自动扩充的公式不需要修改
                return this.addrs.Exists(it => it.c >= c && (this.c + 1 != c));
            }

            public class Addr
            {
                public int r;
                public int c;
                public string txt;

                /// <summary>
                /// Converts the letters, in any case, to a 1-based number: AB is 1*26 + 2 = 28.
                /// </summary>
                public Addr(int r, string c)
                {
                    this.r = r;
                    this.c = 0;
                    this.txt = c + r;
                    foreach (var item in c.ToUpper().ToCharArray())
                    {
                        this.c = this.c * 26 + (item - 'A' + 1);
                    }
                }

                /// <summary>
                /// Turns the number back into letters, adding $ before both parts when pre is true.
                /// Example: 28 gives (27 % 26) = 1, B, then 27/26 = 1 gives A, so AB.
                /// </summary>
                public string ToString(bool pre = false)
                {
                    string s = "";
                    var c = this.c;
                    while (c > 0)
                    {
                        var b = (c - 1) % 26;
                        c = (c - 1) / 26;
                        s = (char)('A' + b) + s;
                    }
                    return string.Format("{0}{1}{2}{3}", pre ? "$" : "", s, pre ? "$" : "", r);
                }
            }

            /// <summary>
            /// A pending replacement: the start index and length of the matched text and the text
            /// to put there.
            /// </summary>
            public class ReplaceItem
            {
                public int start;
                public int len;
                public string text;
                public ReplaceItem(int start, int len, string text)
                {
                    this.start = start;
                    this.len = len;
                    this.text = text;
                }
            }
        }

        #endregion
    }
}
