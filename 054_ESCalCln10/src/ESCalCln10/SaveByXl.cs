/*
 * Reads a workbook and extracts cell values into a data XML, following a layout XML whose root
 * "ts" holds "t" table elements with "f" field elements that carry 1-based sheet, row and column
 * numbers. GetXmls loads the layout and opens the file as HSSF for ".xls" or XSSF otherwise. It
 * then overwrites field ranges from workbook names beginning "_ESF" (Tmp_GetFldRng feeding
 * RefreshFldRng), optionally stretches chosen tables down to the next blank row, and finally lets
 * GetData hand each table to GetData_1, GetData_n or GetData_x by its "s" style. One XmlDocument,
 * m_oXml, creates every element and is reloaded several times, which is why the layout root is
 * held separately in m_oTs. The result has the shape rc/d/t/r/f, with each f carrying id "i",
 * value "v", type "bt" and "s" set to 0. Failure yields an empty string.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using NPOI;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Formula.PTG;
using ESCalCln10.Public;


namespace ESCalCln10
{
    public class SaveByXl : Base
    {
        /// <summary>
        /// Creates every element in this class. GetXmls loads the layout into it, RefreshFldRng
        /// reloads it with the names list, and GetXmls reloads it again with the result.
        /// </summary>
        private XmlDocument m_oXml = new XmlDocument();
        /// <summary>
        /// 根节点：ts
        /// </summary>
        private XmlElement m_oTs;

        /// <summary>
        /// Excel文件扩展名
        /// </summary>
        private string m_sExt;

        /// <summary>
        /// Opened in GetXmls and read by every extraction step. GetSheetAt is 0-based, so layout
        /// sheet number "sh" = 1 means the first sheet.
        /// </summary>
        private IWorkbook m_oBook;

        /// <summary>
        /// 获取Excel表中的数据。
        /// </summary>
        /// <param name="ts"></param>
        /// <param name="expandByDataTbls">按数据表行数，动态扩展行列表</param>
        /// <returns></returns>
        public string GetXmls(string ts, string fileName, List<string> expandByDataTbls = null)
        {
            string ret = "";
            try
            {
                ret = ts;
                // With no resolver, loading does not fetch external DTDs or entities referenced by
                // the layout text.
                m_oXml.XmlResolver = null;
                m_oXml.LoadXml(ret);
                // The root must be named "ts". If it is not, m_oTs is null and the first use of it
                // throws, which the catch below turns into an empty result.
                m_oTs = (XmlElement)m_oXml.SelectSingleNode("ts");

                m_sExt = Pubfunc.GetFileExt(fileName);
                FileStream fileStream = new FileStream(fileName, FileMode.Open, FileAccess.Read);
                if (Pubfunc.IsExcel2003(m_sExt))
                {
                    m_oBook = new HSSFWorkbook(fileStream);
                }
                else
                {
                    m_oBook = new NPOI.XSSF.UserModel.XSSFWorkbook(fileStream);
                }
                // The stream is closed once the workbook object is built, and all later reads go
                // through m_oBook.
                fileStream.Close();

                //刷新FldRng
                RefreshFldRng(Tmp_GetFldRng());
                //按需扩展行列
                if (expandByDataTbls != null && expandByDataTbls.Count>0)
                {
                    // This runs after RefreshFldRng, so each listed table grows from its
                    // name-refreshed r2 rather than from the r2 stored in the layout.
                    ExpandRngByData(expandByDataTbls);
                }

                //获取完整数据
                string dataXml = "";
                // The extractor that failed has already passed its message to SetErr, so only the
                // empty result is returned here.
                if (!GetData(ref dataXml)) return "";
                // Reloading replaces the names document with the extracted data, whose root is the
                // "d" element built by GetData.
                m_oXml.LoadXml(dataXml);
                XmlElement dsTsXml = m_oXml.DocumentElement;

                XmlElement rets = m_oXml.CreateElement("rc");
                // Appending moves "d" out of its document into "rc", so the caller receives
                // "<rc><d>…</d></rc>".
                rets.AppendChild(dsTsXml);
                return rets.OuterXml;
            }
            catch (Exception exp)
            {
                // Any exception is passed to SetErr and the empty string below is returned; this
                // includes an unparsable attribute, a missing file, a sheet number beyond the
                // workbook, or the rethrow from GetRCFromRefers.
                SetErr(exp);
            }
            return "";
        }

        /// <summary>
        /// 根据配置信息，抽取数据
        /// </summary>
        /// <param name="dataSpec"></param>
        /// <returns></returns>
        private bool GetData(ref string dataSpec)
        {
            XmlElement dsd = m_oXml.CreateElement("d");
            XmlElement dsTNd = null;
            int tStyle;
            foreach (XmlElement tsTNd in m_oTs.ChildNodes)
            {
                // A table without a numeric "s" makes int.Parse throw, which aborts the whole
                // extraction through GetXmls.
                tStyle = int.Parse(tsTNd.GetAttribute("s"));
                switch ((CESEnum_TabStyle)tStyle)
                {
                    case CESEnum_TabStyle.simple:
                        if (!GetData_1(tsTNd, ref dsTNd)) return false;
                        break;
                    case CESEnum_TabStyle.byRow:
                    case CESEnum_TabStyle.byCol:
                        if (!GetData_n(tsTNd, ref dsTNd)) return false;
                        break;
                    case CESEnum_TabStyle.cross:
                        if (!GetData_x(tsTNd, ref dsTNd)) return false;
                        break;
                }
                if (dsTNd != null)
                {
                    // A deep clone is appended, so the collected "d" holds its own copy of each
                    // table's rows.
                    dsd.AppendChild(dsTNd.CloneNode(true));
                }
            }
            dataSpec = dsd.OuterXml;
            return true;
        }

        /// <summary>
        /// Reads a one-record table. Each field's r1/c1 is converted to a 0-based cell, so r1 = 3
        /// and c1 = 2 read cell B3, and the value is typed by the field's "bt". A field with "nn" =
        /// 1 that reads empty stops extraction with message 3 naming that field.
        /// </summary>
        private bool GetData_1(XmlElement tsTNode, ref XmlElement dsTNode)
        {
            int nSheet = 0, nRow = 0, nCol = 0;

            nSheet = int.Parse(tsTNode.GetAttribute("sh"));
            string tmpValue;
            ISheet workSheet = m_oBook.GetSheetAt(nSheet - 1);

            dsTNode = m_oXml.CreateElement("t");
            dsTNode.SetAttribute("i", tsTNode.GetAttribute("i"));
            dsTNode.SetAttribute("rn", "1");
            XmlElement rowNd = m_oXml.CreateElement("r");
            rowNd.SetAttribute("n", "1");
            dsTNode.AppendChild(rowNd);
            XmlElement fldNd;
            foreach (XmlElement tsFldNd in tsTNode.ChildNodes)
            {
                nRow = int.Parse(tsFldNd.GetAttribute("r1"));
                nCol = int.Parse(tsFldNd.GetAttribute("c1"));
                tmpValue = GtCellValue(workSheet, nRow - 1, nCol - 1, int.Parse(tsFldNd.GetAttribute("bt")));
                if (string.IsNullOrEmpty(tmpValue) && int.Parse(tsFldNd.GetAttribute("nn")) == 1)
                {
                    // The resource text, or the default if resource R3 is missing, has its "@"
                    // replaced by the bracketed field name.
                    SetErr(3, ResourceExternal1.ErrMsg(ResourceExternal1.LoadResString(3, "字段 @ 必填。"), tsFldNd.GetAttribute("n")));
                    return false;
                }
                fldNd = m_oXml.CreateElement("f");
                fldNd.SetAttribute("i", tsFldNd.GetAttribute("i"));
                fldNd.SetAttribute("v", tmpValue);
                fldNd.SetAttribute("bt", tsFldNd.GetAttribute("bt"));
                fldNd.SetAttribute("s", "0");
                rowNd.AppendChild(fldNd);
            }
            return true;
        }

        /// <summary>
        /// Reads a repeating table. For style byRow each record is one sheet row between the
        /// table's r1 and r2; for byCol each record is one column between c1 and c2. Every field is
        /// offset by the record index from its own r1 or c1.
        /// </summary>
        private bool GetData_n(XmlElement tsTNode, ref XmlElement dsTNode)
        {
            int nSheet = 0;
            int nR1 = 0, nC1 = 0, nR2 = 0, nC2 = 0;
            long nRowCount = 0;
            string tmpValue = "";
            int style = 0, r = 0, c = 0, nullok = 0;
            long n = 0;
            string fldNmeList = "";

            nSheet = int.Parse(tsTNode.GetAttribute("sh"));
            ISheet workSheet = m_oBook.GetSheetAt(nSheet - 1);
            nR1 = int.Parse(tsTNode.GetAttribute("r1"));
            nC1 = int.Parse(tsTNode.GetAttribute("c1"));
            nR2 = int.Parse(tsTNode.GetAttribute("r2"));
            nC2 = int.Parse(tsTNode.GetAttribute("c2"));
            style = int.Parse(tsTNode.GetAttribute("s"));

            if (style == (int)Public.CESEnum_TabStyle.byRow)
            {//横向
                // Both bounds are inclusive: r1 = 5 and r2 = 9 give 5 records, and "rn" counts
                // every record, blank ones included.
                nRowCount = nR2 - nR1 + 1;
            }
            else if (style == (int)Public.CESEnum_TabStyle.byCol)
            {//纵向
                nRowCount = nC2 - nC1 + 1;
            }

            dsTNode = m_oXml.CreateElement("t");
            dsTNode.SetAttribute("i", tsTNode.GetAttribute("i"));
            dsTNode.SetAttribute("rn", nRowCount.ToString());

            XmlElement rowNd, fldNd;
            bool isNull;
            for (n = 0; n < nRowCount; n++)
            {
                rowNd = m_oXml.CreateElement("r");
                rowNd.SetAttribute("n", (n + 1).ToString());
                isNull = true;
                fldNmeList = "";
                foreach (XmlElement tsFldNd in tsTNode.ChildNodes)
                {
                    r = int.Parse(tsFldNd.GetAttribute("r1"));
                    c = int.Parse(tsFldNd.GetAttribute("c1"));
                    nR1 = int.Parse(tsFldNd.GetAttribute("r2"));
                    nC1 = int.Parse(tsFldNd.GetAttribute("c2"));
                    nullok = int.Parse(tsFldNd.GetAttribute("nn"));

                    if (style == (int)Public.CESEnum_TabStyle.byRow)
                    {//横向
                        // Example: a field at r1 = 5, c1 = 3 in record index n = 2 reads 0-based
                        // row 5 + 2 - 1 = 6, column 2, which is sheet cell C7.
                        tmpValue = GtCellValue(workSheet, r + (int)n - 1, c - 1, int.Parse(tsFldNd.GetAttribute("bt")));
                    }
                    else if (style == (int)Public.CESEnum_TabStyle.byCol)
                    {//纵向
                        tmpValue = GtCellValue(workSheet, r - 1, c + (int)n - 1, int.Parse(tsFldNd.GetAttribute("bt")));
                    }
                    //数值字段，“0000.00” 统认为是空
                    if (isNull)
                    {
                        // Blankness is tracked across the record's fields and never resets once
                        // cleared. A numeric value equal to zero, such as "0000.00", still counts
                        // as blank, while "0.5" or any non-numeric text marks the record as having
                        // data.
                        if (Pubfunc.IsNumeric(tmpValue))
                        {
                            if (double.Parse(tmpValue) != 0)
                            {
                                isNull = false;
                            }
                        }
                        else if (!string.IsNullOrEmpty(tmpValue))
                        {
                            isNull = false;
                        }
                    }
                    //如果为空
                    if (nullok == 1 && string.IsNullOrEmpty(tmpValue))
                    {
                        // Required fields that read as an empty string are collected without
                        // duplicates. A required field holding "0" is not collected, because only
                        // the empty string counts here.
                        Pubfunc.f_appItemToList(tsFldNd.GetAttribute("n"), ref fldNmeList, ",", false);
                    }
                    fldNd = m_oXml.CreateElement("f");
                    fldNd.SetAttribute("i", tsFldNd.GetAttribute("i"));
                    fldNd.SetAttribute("v", tmpValue);
                    fldNd.SetAttribute("bt", tsFldNd.GetAttribute("bt"));
                    fldNd.SetAttribute("s", "0");
                    rowNd.AppendChild(fldNd);
                }
                // Missing required fields are reported only for records that hold data. A wholly
                // blank record is kept with "nu" = 1 and raises no error.
                if (!isNull && !string.IsNullOrEmpty(fldNmeList))
                {
                    SetErr(3, ResourceExternal1.ErrMsg(ResourceExternal1.LoadResString(3, "字段 @ 必填。"), fldNmeList));
                    return false;
                }
                rowNd.SetAttribute("nu", isNull ? "1" : "0");
                dsTNode.AppendChild(rowNd);
            }
            return true;
        }

        /// <summary>
        /// Reads a cross table. The data-point field ("hm" = 0) spans the area r1..r2 × c1..c2, and
        /// each cell in that area becomes one record. A record holds every row-header field ("hm" =
        /// 1, read at the cell's row and the header's c1), then every column-header field ("hm" =
        /// 2, read at the header's r1 and the cell's column), then the cell's own value.
        /// </summary>
        private bool GetData_x(XmlElement tsTNode, ref XmlElement dsTNode)
        {
            int nSheet = 0;
            int nR1 = 0, nC1 = 0, nR2 = 0, nC2 = 0;
            long rh,ch,rcnt;
            string tmpValue = "";
            int style = 0, r = 0, c = 0;
            string fldNmeList = "";

            nSheet = int.Parse(tsTNode.GetAttribute("sh"));

            int mx, my;
            int xyFldId, xyBt;
            ISheet workSheet = m_oBook.GetSheetAt(nSheet - 1);

            dsTNode = m_oXml.CreateElement("t");
            dsTNode.SetAttribute("i", tsTNode.GetAttribute("i"));

            XmlNodeList ffNds;
            // If the table has no "hm" = 0 field, ffNd is null and the next line throws, which
            // aborts the extraction.
            XmlElement ffNd = (XmlElement)tsTNode.SelectSingleNode("f[./@hm=0]");
            nR1 = int.Parse(ffNd.GetAttribute("r1"));
            nC1 = int.Parse(ffNd.GetAttribute("c1"));
            nR2 = int.Parse(ffNd.GetAttribute("r2"));
            nC2 = int.Parse(ffNd.GetAttribute("c2"));
            xyFldId = int.Parse(ffNd.GetAttribute("i"));
            xyBt = int.Parse(ffNd.GetAttribute("bt"));
            rh = nR2 - nR1 + 1;
            ch = nC2 - nC1 + 1;
            // Example: rows 4..6 and columns 3..7 give rn1 = 3, rn2 = 5 and rn = 15 records.
            rcnt = rh * ch;
            dsTNode.SetAttribute("rn1", rh.ToString());
            dsTNode.SetAttribute("rn2", ch.ToString());
            dsTNode.SetAttribute("rn", rcnt.ToString());

            ffNds = tsTNode.SelectNodes("f[./@hm=1]");
            long wfiCnt = ffNds.Count;
            XmlElement rowNd, fldNd;
            // Each row-header field's attributes are cached by slot: 0 holds "i", 1 holds "c1", 2
            // holds "bt", 3 holds "nn" and 4 holds "n". This lets the per-cell loops avoid
            // querying the XML again.
            string[,] wfi = new string[5, wfiCnt];
            int i;
            for (i = 0; i < wfiCnt; i++)
            {
                ffNd = (XmlElement)ffNds.Item(i);
                wfi[0, i] = ffNd.GetAttribute("i");
                wfi[1, i] = ffNd.GetAttribute("c1");
                wfi[2, i] = ffNd.GetAttribute("bt");
                wfi[3, i] = ffNd.GetAttribute("nn");
                wfi[4, i] = ffNd.GetAttribute("n");
            }
            ffNds = tsTNode.SelectNodes("f[./@hm=2]");
            long wfj = ffNds.Count;
            // Same slot layout as the row-header cache, except that slot 1 holds the column
            // header's "r1".
            string[,] wfj_ = new string[5, wfj];
            for (i = 0; i < wfj; i++)
            {
                ffNd = (XmlElement)ffNds.Item(i);
                wfj_[0, i] = ffNd.GetAttribute("i");
                wfj_[1, i] = ffNd.GetAttribute("r1");
                wfj_[2, i] = ffNd.GetAttribute("bt");
                wfj_[3, i] = ffNd.GetAttribute("nn");
                wfj_[4, i] = ffNd.GetAttribute("n");
            }
            for (mx = nR1; mx <= nR2; mx++)
            {
                for (my = nC1; my <= nC2; my++)
                {
                    rowNd = m_oXml.CreateElement("r");
                    // Records are numbered row by row. In the 3 × 5 example, the cell at row 5,
                    // column 4 gets (5 - 4) * 5 + (4 - 3) + 1 = 7. "x" and "y" keep the 1-based
                    // sheet row and column.
                    rowNd.SetAttribute("n", ((mx - nR1) * ch + (my - nC1) + 1).ToString());
                    rowNd.SetAttribute("x", mx.ToString());
                    rowNd.SetAttribute("y", my.ToString());
                    // This value is replaced once the cell's blankness is known, before the record
                    // is appended.
                    rowNd.SetAttribute("nu", "0");
                    bool isNull = true;
                    fldNmeList = "";
                    for (i = 0; i < wfiCnt; i++)
                    {
                        fldNd = m_oXml.CreateElement("f");
                        r = mx;
                        c = int.Parse(wfi[1, i]);
                        tmpValue = GtCellValue(workSheet, r - 1, c - 1, int.Parse(wfi[2, i]));
                        // Unlike GetData_n, any non-empty text clears blankness here, so a header
                        // reading "0" counts as data.
                        if (!string.IsNullOrEmpty(tmpValue))
                        {
                            isNull = false;
                        }
                        if (int.Parse(wfi[3, i]) == 1 && string.IsNullOrEmpty(tmpValue))
                        {
                            Pubfunc.f_appItemToList(wfi[4, i], ref fldNmeList, ",", false);
                        }
                        fldNd.SetAttribute("i", wfi[0, i]);
                        fldNd.SetAttribute("v", tmpValue);
                        fldNd.SetAttribute("bt", wfi[2, i]);
                        fldNd.SetAttribute("s", "0");
                        rowNd.AppendChild(fldNd);
                    }
                    for (i = 0; i < wfj; i++)
                    {
                        fldNd = m_oXml.CreateElement("f");
                        r = int.Parse(wfj_[1, i]);
                        c = my;
                        tmpValue = GtCellValue(workSheet, r - 1, c - 1, int.Parse(wfj_[2, i]));
                        if (!string.IsNullOrEmpty(tmpValue))
                        {
                            isNull = false;
                        }
                        if (int.Parse(wfj_[3, i]) == 1 && string.IsNullOrEmpty(tmpValue))
                        {
                            Pubfunc.f_appItemToList(wfj_[4, i], ref fldNmeList, ",", false);
                        }
                        fldNd.SetAttribute("i", wfj_[0, i]);
                        fldNd.SetAttribute("v", tmpValue);
                        fldNd.SetAttribute("bt", wfj_[2, i]);
                        fldNd.SetAttribute("s", "0");
                        rowNd.AppendChild(fldNd);
                    }
                    // The data value comes from the area cell itself and is typed by the
                    // data-point field's "bt".
                    tmpValue = GtCellValue(workSheet, mx - 1, my - 1, xyBt);
                    fldNd = m_oXml.CreateElement("f");
                    fldNd.SetAttribute("i", xyFldId.ToString());
                    fldNd.SetAttribute("v", tmpValue);
                    fldNd.SetAttribute("bt", xyBt.ToString());
                    fldNd.SetAttribute("s", "0");
                    rowNd.AppendChild(fldNd);

                    if (!string.IsNullOrEmpty(tmpValue))
                    {
                        isNull = false;
                    }
                    // fldNmeList is reset for each cell, so only this cell's empty required headers
                    // are reported, and only when the cell is not blank.
                    if (!isNull && !string.IsNullOrEmpty(fldNmeList))
                    {
                        SetErr(3, ResourceExternal1.ErrMsg(ResourceExternal1.LoadResString(3, "字段 @ 必填。"), fldNmeList));
                        return false;
                    }
                    rowNd.SetAttribute("nu", isNull ? "1" : "0");
                    dsTNode.AppendChild(rowNd);
                }
            }
            return true;
        }

        /// <summary>
        /// 动态修改本地ExcelXml中的FldRng
        /// </summary>
        /// <param name="nameXml"></param>
        private void RefreshFldRng(string nameXml)
        {
            if (string.IsNullOrEmpty(nameXml)) return;

            // Loading the names replaces the layout in m_oXml, but m_oTs still holds the detached
            // "ts" element, and the edits below land there.
            m_oXml.LoadXml(nameXml);
            XmlElement root = m_oXml.DocumentElement;
            if (!root.HasChildNodes) return;

            XmlElement tNd = null;//t Node
            XmlElement fNd = null;//f Node
            int l_nr_new, l_nr_old;
            string aname;
            string idstr;
            int l_nr1, l_nr2, l_nc1, l_nc2;

            foreach (XmlElement nameNd in root.ChildNodes)
            {
                aname = nameNd.GetAttribute("n");
                // Tmp_GetFldRng removes the first three characters of "_ESF12", leaving "F12", so
                // the field id is "12".
                if (aname.StartsWith("F"))
                {
                    idstr = aname.Substring(1);
                    if (Pubfunc.IsNumeric(idstr))
                    {
                        fNd = (XmlElement)m_oTs.SelectSingleNode("t/f[./@i=" + idstr + "]");
                        if (fNd != null)
                        {
                            l_nr1 = int.Parse(nameNd.GetAttribute("r1"));
                            l_nr2 = int.Parse(nameNd.GetAttribute("r2"));
                            l_nc1 = int.Parse(nameNd.GetAttribute("c1"));
                            l_nc2 = int.Parse(nameNd.GetAttribute("c2"));
                            if (int.Parse(fNd.GetAttribute("r1")) != l_nr1
                            || int.Parse(fNd.GetAttribute("r2")) != l_nr2
                            || int.Parse(fNd.GetAttribute("c1")) != l_nc1
                            || int.Parse(fNd.GetAttribute("c2")) != l_nc2
                            )
                            {
                                fNd.SetAttribute("r1", l_nr1.ToString());
                                fNd.SetAttribute("r2", l_nr2.ToString());
                                fNd.SetAttribute("c1", l_nc1.ToString());
                                fNd.SetAttribute("c2", l_nc2.ToString());
                                tNd = (XmlElement)fNd.ParentNode;
                                if (int.Parse(tNd.GetAttribute("s")) == 2)
                                {//横向
                                    l_nr_new = l_nr2 - l_nr1 + 1;
                                    l_nr_old = int.Parse(tNd.GetAttribute("r2")) - int.Parse(tNd.GetAttribute("r1")) + 1;
                                    if (l_nr_new > l_nr_old)
                                    {
                                        // Example: a table with rows 5..9 (5 rows) and a field
                                        // name covering rows 5..12 (8 rows) gets r2 = 9 + 8 - 5 =
                                        // 12.
                                        tNd.SetAttribute("r2", (int.Parse(tNd.GetAttribute("r2")) + l_nr_new - l_nr_old).ToString());
                                    }
                                }
                                else if (int.Parse(tNd.GetAttribute("s")) == 3)
                                {//纵向
                                    l_nr_new = l_nc2 - l_nc1 + 1;
                                    l_nr_old = int.Parse(tNd.GetAttribute("c2")) - int.Parse(tNd.GetAttribute("c1")) + 1;
                                    if (l_nr_new > l_nr_old)
                                    {
                                        tNd.SetAttribute("c2", (int.Parse(tNd.GetAttribute("c2")) + l_nr_new - l_nr_old).ToString());
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 按数据表行数，动态扩展行列表
        /// </summary>
        /// <param name="expandByDataTbls"></param>
        private void ExpandRngByData(List<string> expandByDataTbls)
        {
            //增加到 到输入表样表示的 下一行空行 处
            XmlElement tsTNode=null;
            int nSheet;
            ISheet workSheet;
            int row_cnt,r,c;
            bool is_blank;
            // For each listed table id, rows below the table are counted while any field's column
            // c1 holds a value in that row. The count is then added to every field's r2 and to the
            // table's r2.
            foreach (string tsId in expandByDataTbls)
            {
                // The id is put straight into the XPath as a numeric comparison, and ids that
                // match no table are skipped.
                tsTNode = (XmlElement)m_oTs.SelectSingleNode("t[./@i=" + tsId + "]");
                if (tsTNode != null)
                {
                    nSheet = int.Parse(tsTNode.GetAttribute("sh"));
                    workSheet = m_oBook.GetSheetAt(nSheet - 1);
                    row_cnt = 0;//增加的行数
                    do
                    {
                        //判断该行是否全为空。
                        is_blank = true;
                        foreach (XmlElement tFldNode in tsTNode.SelectNodes("./f"))
                        {
                            // r2 is 1-based, so used as a 0-based index it points at the row just
                            // below the field. Example: with r2 = 9, data in rows 10 and 11 and
                            // row 12 empty in every field column, row_cnt ends at 2 and r2 becomes
                            // 11.
                            r = int.Parse(tFldNode.GetAttribute("r2")) + row_cnt;
                            c = int.Parse(tFldNode.GetAttribute("c1")) - 1;
                            // The first non-empty field column is enough to count the row, and
                            // scanning moves to the next row. The loop ends only on a row where
                            // every field column is empty.
                            if (!string.IsNullOrEmpty(GtCellValue(workSheet, r, c, 0)))
                            {
                                is_blank = false;
                                row_cnt++;
                                break;
                            }
                        }
                    } while (!is_blank);
                    if (row_cnt > 0)
                    {
                        foreach (XmlElement tFldNode in tsTNode.SelectNodes("./f"))
                        {
                            tFldNode.SetAttribute("r2", (int.Parse(tFldNode.GetAttribute("r2")) + row_cnt) + "");
                        }
                        tsTNode.SetAttribute("r2", (int.Parse(tsTNode.GetAttribute("r2")) + row_cnt) + "");
                    }
                }
            }
        }

        #region 临时代码 取Name[对象表名]
        /// <summary>
        /// Collects every workbook defined name beginning "_ESF" whose formula parses into a
        /// rectangle. Each one becomes an unattached "name" element with a 1-based r1, c1, r2 and
        /// c2, and the list is returned as text for RefreshFldRng.
        /// </summary>
        private string Tmp_GetFldRng()
        {
            XmlElement names = m_oXml.CreateElement("names");
            XmlElement nameNd;
            int r1 = 0, c1 = 0, r2 = 0, c2 = 0;
            int l_nNames = m_oBook.NumberOfNames;
            IName name;
            for (int i = 0; i < l_nNames; i++)
            {
                name = m_oBook.GetNameAt(i);
                if (name.NameName.StartsWith("_ESF") && GetRCFromRefers(name, ref r1, ref c1, ref r2, ref c2))
                {//子表名
                    nameNd = m_oXml.CreateElement("name");
                    // Removing the three-character prefix "_ES" leaves "F<id>", the form
                    // RefreshFldRng looks for.
                    nameNd.SetAttribute("n", name.NameName.Substring(3)); //去掉普通表名的前导
                    nameNd.SetAttribute("r1", r1.ToString());
                    nameNd.SetAttribute("r2", r2.ToString());
                    nameNd.SetAttribute("c1", c1.ToString());
                    nameNd.SetAttribute("c2", c2.ToString());
                    names.AppendChild(nameNd);
                }
            }
            return names.OuterXml;
        }
        private bool GetRCFromRefers(IName name, ref int r1, ref int c1, ref int r2, ref int c2)
        {
            try
            {
                //Sheet1!$C$15
                string[] l_sSplit = name.RefersToFormula.Split('!');
                // The text after "!" is parsed as an area reference. A single cell such as "$C$15"
                // yields equal first and last row and column. A formula without "!" throws an
                // index error at this step.
                NPOI.SS.Formula.PTG.Area3DPtg l_sArea = new Area3DPtg(l_sSplit[1], 1);

                // NPOI gives 0-based positions, so adding 1 makes them 1-based:
                // "Sheet1!$C$15:$E$20" gives r1 = 15, c1 = 3, r2 = 20, c2 = 5.
                r1 = l_sArea.FirstRow + 1;
                c1 = l_sArea.FirstColumn + 1;
                r2 = l_sArea.LastRow + 1;
                c2 = l_sArea.LastColumn + 1;

                return true;
            }
            catch (Exception exp)
            {
                // Exceptions are rethrown, so this method returns true or throws and never returns
                // false. One bad "_ESF" name therefore fails the whole GetXmls call.
                throw exp;
            }
        }
        #endregion
    }
}
