/*
 * Turns a workbook's field values into an rc/d/t/r/f XML snapshot, and produces a report file from
 * that snapshot through the ESCalCln10 client. It also runs rules and assembles their result for
 * the caller, and decides whether a filled book should be saved automatically. makeRcXml walks the
 * template's table nodes and reads each field's cell, either through getValForXml (WPS) or from
 * m_oXlBookData.cells. Rows that are new and fully empty are dropped. In print mode the values are
 * formatted and the sheet is trimmed. ApplyRules relies on the shared mhResult dictionary of
 * changed cells: Rule_Apply runs first, then the charts and conditional formats that those cells
 * touch are refreshed before MakeResult packages everything. CanAutoSaveAfterFill compares current
 * cell values with thisBook.vInDb, which GetAutoSaveFillRtfValFromLocal loads from the local
 * database.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.IO;
using System.DirectoryServices;
using System.Runtime.InteropServices;
using ICSharpCode.SharpZipLib.Zip;

using Microsoft.Win32;
using ESBasic;
using ESCal3;


using CLDBCommon;


using EsWeb.Models;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo : ESBaseObj
    {
        #region
        //下面的三个方法有一个地方调用即可
        public string makeRcXml(XmlElement tpRoot = null, bool topTagIsRc = true, bool useForPrint = false, int sh = -1) //返回d包含的xml
        {
            // With no template passed, the book's own template root moTpRoot is the source of
            // every table and field node.
            if (tpRoot == null) tpRoot = moTpRoot;
            // reDoc only creates nodes. rDat is never appended to it, so the whole result is built
            // as a detached tree and serialized at the end.
            XmlDocument reDoc = new XmlDocument();
            //<d> 包含<t>
            //<t>包含<r>
            //<r>包含<f>
            var shpNodes = useForPrint && sh != -1 ? tpRoot.SelectNodes("ts/t[@sh=" + sh + "]") : tpRoot.GetElementsByTagName("t");//判断打印使用时 shpNodes 取表中相应sheet节点

            // Single <d> root. Each distinct table id gets one <t> under it, each record one <r>,
            // and each field one <f>.
            XmlElement rDat = reDoc.CreateElement("d");
            // Passed by ref to every getValByStyle call below, so whatever one call leaves in it
            // is what the next call receives.
            string areaStyle = "";
            foreach (XmlNode shNode in shpNodes)
            {
                // The sh attribute is 1-based while both value readers below take the 0-based
                // index. For example, sh=2 gives shIdx 1, and a missing sh gives -1.
                var shIdx = Util.GetAttributeInt(shNode, "sh", 0) - 1;
                string thisId = Util.GetAttribute(shNode, "i");
                // A later template node with the same i reuses the existing <t>. Its rows are then
                // filled in place, so several template nodes merge into one output table.
                XmlNode transSh = rDat.SelectSingleNode(string.Format("t[@i='{0}']", thisId));
                if (transSh == null)
                {
                    transSh = reDoc.CreateElement("t");
                    rDat.AppendChild(transSh);
                    Util.SetAttribute(transSh, "i", thisId);
                }

                // The table style decides which of the branches below fills this <t>. A node whose
                // style matches none of them is left as an empty <t>.
                int tpK = Util.GetAttributeInt(shNode, "s", 0); //1 区域  2 行表 3 列表 4三维

                // For cross tables, header sizes are stored first. rn1 is the row span of the hm=1
                // field, for example r1=3 and r2=7 give 5. rn2 is the column span of the hm=2
                // field. The cross branch further down reads both back as its grid size.
                if (tpK == (int)CESEnum_TabStyle.cross)
                {
                    XmlNode df = shNode.SelectSingleNode("f[@hm=1]"); //zPos attr
                    Util.SetAttribute(transSh, "rn1", Util.GetAttributeInt(df, "r2", 0) - Util.GetAttributeInt(df, "r1", 0) + 1);

                    df = shNode.SelectSingleNode("f[@hm=2]");
                    Util.SetAttribute(transSh, "rn2", Util.GetAttributeInt(df, "c2", 0) - Util.GetAttributeInt(df, "c1", 0) + 1);
                }

                // Simple tables produce a single record, with one <f> per template child, each
                // read from that child's own r1/c1 cell.
                if (tpK == (int)CESEnum_TabStyle.simple) //直接取区域
                {
                    //保证下面有节点,在转化到客户端上时引用的次序才是正确的
                    if (transSh.ChildNodes.Count == 0)
                    {
                        // The one row (n=1) is created only when this <t> is still empty, so a
                        // repeated table id appends its fields to the same row.
                        transSh.AppendChild(Util.SetAttribute(reDoc.CreateElement("r"), "n", 1));
                    }

                    // Every field of a simple table lands in this first row.
                    XmlNode thisR = transSh.FirstChild; //行

                    foreach (XmlNode c in shNode.ChildNodes)
                    {
                        string cName = Util.GetAttribute(c, "i");
                        int r = Util.GetAttributeInt(c, "r1", 0);
                        int f = Util.GetAttributeInt(c, "c1", 0);

                        int btId = Util.GetAttributeInt(c, "bt", 0);
                        string reTxt = "";
                        // getValForXml takes 0-based row and column, returns the value, and fills
                        // the display text through reTxt.
                        string reV = getValForXml(shIdx, r - 1, f - 1, ref reTxt);
                        //如果是粘贴上去的数据，不能判断是否为空，要把格式为“=”的值写入，否则有些单元格值为粘贴上去的“=IF(3>2,0,1)”格式，在markcasedlge时引用就出现问题
                        XmlElement t = reDoc.CreateElement("f");
                        thisR.AppendChild(t); //<r> 包含 m_rNode
                        t.SetAttribute("i", Util.GetAttribute(c, "i"));

                        // Style ids -1 and -3 are written as 0, and any other style id is copied
                        // as is. The same mapping is used in all three branches.
                        t.SetAttribute("s", Util.GetAttribute(c, "s") != "-1" && Util.GetAttribute(c, "s") != "-3" ? Util.GetAttribute(c, "s") : "0");
                        Util.SetAttribute(t, "bt", btId);

                        if (useForPrint)
                        {
                            // Formatting through moFormat runs only for non-free-text fields on
                            // non-WPS books, and it may rewrite both reV and reTxt before they are
                            // written.
                            if (btId != (int)EsWeb.Utility.Enum.edBaseDataTp.eFreeText && !thisBook.isWps)
                            {
                                //变格式应str1 格式化应str2
                                moFormat.getValByStyle(cName, ref reV, ref reTxt, ref areaStyle);
                            }

                            // Style -3 suppresses the printed text but still lets the value
                            // through in v.
                            if (Util.GetAttribute(c, "s") == "-3")
                            {
                                t.SetAttribute("txt", "");
                            }
                            else
                                t.SetAttribute("txt", reTxt);
                            // In this branch only shape-table fields get print shape data. The r
                            // and f passed here are the 1-based template coordinates.
                            if (btId == (int)EsWeb.Utility.Enum.edBaseDataTp.eShape_Table) //通过区域打印时,引用区域的表
                            {
                                SetShapeInfoForPrint(t, shIdx, r, f);
                            }
                        }

                        //  aFreeTxt 的值重新从table获取
                        if (btId == (int)EsWeb.Utility.Enum.edBaseDataTp.eFreeText)
                        {
                            // Free-text fields receive txt even when not printing, from the text
                            // just read.
                            t.SetAttribute("txt", reTxt);
                        }
                        // Date fields are written as a number string. If the conversion yields an
                        // empty string, v is left off entirely, whereas other types always get v,
                        // possibly empty.
                        if (btId == (int)EsWeb.Utility.Enum.edBaseDataTp.eDate)
                        {
                            reV = Util.dateToNumStr(reV);
                            if (!string.IsNullOrEmpty(reV)) t.SetAttribute("v", reV);
                        }
                        else
                            t.SetAttribute("v", reV);
                    }

                    // A simple table always reports one record.
                    Util.SetAttribute(transSh, "rn", 1);
                }


                // Row-wise and column-wise lists produce one <r> per row (byRow) or per column
                // (byCol) of the table's range. Each template child supplies one field of that
                // record.
                if (tpK == (int)CESEnum_TabStyle.byRow || tpK == (int)CESEnum_TabStyle.byCol) //直接取区域的行列, 在转化到客户端
                {
                    int r1 = Util.GetAttributeInt(shNode, "r1", 0);
                    int c1 = Util.GetAttributeInt(shNode, "c1", 0);
                    // rNoId is both the index of the next <r> to use and, at the end, the count of
                    // rows kept.
                    int rNoId = 0; //加1的一个值
                    bool isU = true; //判断为空行
                    // Record count along the list direction. For example, byRow with r1=5 and r2=9
                    // gives 5 records, and byCol uses c1..c2 instead.
                    int rCount = tpK == (int)CESEnum_TabStyle.byRow ? Util.GetAttributeInt(shNode, "r2", 0) - r1 + 1 : Util.GetAttributeInt(shNode, "c2", 0) - c1 + 1;
                    for (int sL = 0; sL < rCount; sL++)
                    {
                        isU = true;
                        bool isNew = false;
                        // A row is appended only when none exists at this index yet. isNew
                        // remembers that, so that only rows created here can be removed again if
                        // they turn out empty.
                        if (rNoId > transSh.ChildNodes.Count - 1)
                        {
                            isNew = true;
                            transSh.AppendChild(reDoc.CreateElement("r"));
                        }
                        else isNew = false;

                        XmlNode thisR = transSh.ChildNodes[rNoId];
                        // n is the record's position in the range, not its position among kept
                        // rows. If record 2 is empty and dropped, the kept rows carry n=1 and n=3.
                        Util.SetAttribute(thisR, "n", sL + 1); //设置行的顺序号
                        rNoId = rNoId + 1;

                        // In byRow the sheet row comes from the record and the column from each
                        // field's c1. byCol swaps the roles.
                        int aRow = 0;
                        int aCol = 0;
                        if (tpK == (int)CESEnum_TabStyle.byRow)
                            aRow = r1 + sL;
                        else aCol = c1 + sL;
                        foreach (XmlNode c in shNode.ChildNodes) //明确一个孩子节点才产生一个的列,
                        {
                            string cName = Util.GetAttribute(c, "i");
                            if (tpK == (int)CESEnum_TabStyle.byRow)
                                aCol = Util.GetAttributeInt(c, "c1", 0);
                            else
                                aRow = Util.GetAttributeInt(c, "r1", 0);

                            int btId = Util.GetAttributeInt(c, "bt", 0);
                            string reTxt = "";
                            string reV = "";
                            // WPS books read through getValForXml with 0-based indices. Others
                            // read m_oXlBookData.cells through Util.GetCell with 1-based sheet,
                            // row and column.
                            if (thisBook.isWps)
                            {
                                reV = getValForXml(shIdx, aRow - 1, aCol - 1, ref reTxt);
                            }
                            else
                            {
                                var thisCel = Util.GetCell(m_oXlBookData.cells, shIdx + 1, aRow, aCol);
                                reTxt = thisCel.txt;
                                reV = thisCel.v;

                                // A field marked merge=1 takes its value from the top-left cell of
                                // the merged area, reached by subtracting the stored offsets. For
                                // example, aRow=10 with mergedR "2" reads row 8. Empty offsets
                                // count as 0, and a non-numeric offset makes int.Parse throw.
                                var isMerge = Util.GetAttribute(c, "merge") == "1";
                                if (isMerge)
                                {
                                    int mR = string.IsNullOrEmpty(thisCel.mergedR) ? 0 : int.Parse(thisCel.mergedR);
                                    int mC = string.IsNullOrEmpty(thisCel.mergedC) ? 0 : int.Parse(thisCel.mergedC);
                                    var mCell = Util.GetCell(m_oXlBookData.cells, shIdx + 1, aRow - mR, aCol - mC);
                                    reTxt = mCell.txt;
                                    reV = mCell.v;
                                }
                            }

                            // && binds tighter than ||. For bt 1, "0" counts as empty as well as
                            // "". For any other bt, only "" is empty. One non-empty field marks
                            // the whole record as non-empty.
                            var chkEp = (btId != 1 && reV != "" || btId == 1 && reV != "0" && reV != "");
                            if (chkEp)
                            {//不能判断为空,在本工作簿单元格引用的值在采集服务那里需要读出来做主表的值,如果不写出来那么服务集成开发的时候就没办法标识这些引用所以必须写出来
                                isU = false;
                            }

                            XmlElement t = reDoc.CreateElement("f");
                            thisR.AppendChild(t); //<r> 包含 m_rNode
                            t.SetAttribute("i", Util.GetAttribute(c, "i"));
                            t.SetAttribute("s", Util.GetAttribute(c, "s") != "-1" && Util.GetAttribute(c, "s") != "-3" ? Util.GetAttribute(c, "s") : "0"); //如果整行都是一样的格式编号服务器上不用每次计算随路传去
                            Util.SetAttribute(t, "bt", btId);

                            if (useForPrint)
                            {
                                if (btId != (int)EsWeb.Utility.Enum.edBaseDataTp.eFreeText && !thisBook.isWps)
                                {
                                    //变格式应str1 格式化应str2
                                    moFormat.getValByStyle(cName, ref reV, ref reTxt, ref areaStyle);
                                }
                                
                                if (Util.GetAttribute(c, "s") == "-3")
                                {
                                    t.SetAttribute("txt", "");
                                }
                                else
                                    t.SetAttribute("txt", reTxt);

                                // Unlike the simple branch, link and equation fields also get
                                // print shape data here, using the absolute sheet row and column.
                                if (btId == (int)EsWeb.Utility.Enum.edBaseDataTp.eShape_Table || btId == (int)EsWeb.Utility.Enum.edBaseDataTp.eLink || btId == (int)EsWeb.Utility.Enum.edBaseDataTp.eEqu) //通过区域打印时,引用区域的表
                                {
                                    SetShapeInfoForPrint(t, shIdx, aRow, aCol);
                                }
                            }
                            if (btId == (int)EsWeb.Utility.Enum.edBaseDataTp.eFreeText)
                            {
                                t.SetAttribute("txt", reTxt);
                            }

                            //如果日期则未保存之前是没有v的 
                            if (btId == 3 && Util.IsDate(reV))
                            {
                                // Only bt 3 values that Util.IsDate accepts are converted.
                                // Anything else is written to v unchanged.
                                reV = Util.dateToNumStr(reV);
                                if (!string.IsNullOrEmpty(reV)) t.SetAttribute("v", reV);
                            }
                            else
                                t.SetAttribute("v", reV);
                        }

                        // nu=1 flags a record in which every field tested empty.
                        if (isU)
                            Util.SetAttribute(thisR, "nu", 1);
                        else
                            Util.SetAttribute(thisR, "nu", 0);

                        // An empty row created in this pass is removed and rNoId steps back, so
                        // the next record reuses that index. Empty rows that already existed from
                        // an earlier template node stay, flagged nu=1.
                        if(isU && isNew)
                        {
                            transSh.RemoveChild(thisR);
                            rNoId = rNoId - 1;
                        }

                    }

                    // rn ends up as the number of rows kept; both branches store that same count.
                    if (rNoId == 0)
                        Util.SetAttribute(transSh, "rn", 0); //设置 旧的节点中不赋给默认的值
                    else
                        Util.SetAttribute(transSh, "rn", rNoId);
                }

                //二维表的打印应该按区域打印
                if (tpK == (int)CESEnum_TabStyle.cross)
                {
                    // Cross tables emit one <r> per cell of the data grid, so a grid of rRo rows
                    // by cRo columns yields rRo*cRo rows.
                    string reV = "";
                    string reTxt = "";

                    //创建行但不创建数据点
                    XmlNode dc0 = shNode.SelectSingleNode("f[@hm=0]");
                    // The grid size comes from rn1/rn2, which were set at the top of this loop
                    // iteration. Without them both loops run zero times.
                    int rRo = Util.GetAttributeInt(transSh, "rn1", 0);
                    int cRo = Util.GetAttributeInt(transSh, "rn2", 0);
                    //右下下方的值得有变化列表才变化行列这个值,存储的都被更了
                    int r1 = Util.GetAttributeInt(dc0, "r1", 0);
                    // r1 and c1 are the top-left corner of the hm=0 data field, and every grid
                    // cell is an offset from it.
                    int c1 = Util.GetAttributeInt(dc0, "c1", 0);
                    int aRow = 0;
                    int aCol = 0;
                    // rNo counts across the whole grid. For example, 3 by 4 cells give rows
                    // n=1..12.
                    int rNo = 0;
                    for (int rR = 0; rR < rRo; rR++)
                    {
                        for (int cC = 0; cC < cRo; cC++)
                        {
                            bool isU = true;

                            // Rows are created when missing but, unlike the list branch, never
                            // removed when empty.
                            if (rNo > transSh.ChildNodes.Count - 1)
                            {
                                transSh.AppendChild(reDoc.CreateElement("r"));
                            }

                            XmlNode thisR = transSh.ChildNodes[rNo];
                            Util.SetAttribute(thisR, "n", rNo + 1); //设置行的顺序号
                            rNo = rNo + 1;
                            //给标识属性

                            Util.SetAttribute(thisR, "x", rR + r1);
                            // x and y hold the absolute sheet row and column of the data cell. For
                            // example, rR=1 with r1=4 gives x=5.
                            Util.SetAttribute(thisR, "y", cC + c1);

                            foreach (XmlNode c in shNode.ChildNodes)
                            {
                                string cName = Util.GetAttribute(c, "i");
                                int bt = Util.GetAttributeInt(c, "bt", 0);
                                // hm picks the coordinates. With 0 (also the default when hm is
                                // absent), the field reads the data cell. With 1, it keeps the
                                // grid row and its own column. With 2, it keeps the grid column
                                // and its own row. Any other hm reuses the previous field's
                                // coordinates.
                                switch (Util.GetAttributeInt(c, "hm", 0))
                                {
                                    case 0://数据点
                                        aRow = r1 + rR;
                                        aCol = c1 + cC;
                                        break;
                                    case 1://列表头
                                        aRow = r1 + rR;
                                        aCol = Util.GetAttributeInt(c, "c1", 0);
                                        break;
                                    case 2://行表头
                                        aRow = Util.GetAttributeInt(c, "r1", 0);
                                        aCol = c1 + cC;
                                        break;
                                }

                                if (thisBook.isWps)
                                {
                                    reV = getValForXml(shIdx, aRow - 1, aCol - 1, ref reTxt);
                                }
                                else
                                {
                                    var thisCel = Util.GetCell(m_oXlBookData.cells, shIdx + 1, aRow, aCol);
                                    reTxt = thisCel.txt;
                                    reV = thisCel.v;

                                    bool isMerge = Util.GetAttribute(c, "merge") == "1";
                                    if (isMerge)
                                    {
                                        int mR = string.IsNullOrEmpty(thisCel.mergedR) ? 0 : int.Parse(thisCel.mergedR);
                                        int mC = string.IsNullOrEmpty(thisCel.mergedC) ? 0 : int.Parse(thisCel.mergedC);
                                        var mCell = Util.GetCell(m_oXlBookData.cells, shIdx + 1, aRow - mR, aCol - mC);
                                        reTxt = mCell.txt;
                                        reV = mCell.v;
                                    }
                                }

                                // Same emptiness rule as in the list branch: for bt 1, "0" also
                                // counts as empty.
                                var chkEp = (bt != 1 && reV != "" || bt == 1 && reV != "0" && reV != "");
                                if (chkEp)
                                {
                                    isU = false; //设置主那定为 isU空行
                                }

                                XmlElement t = reDoc.CreateElement("f");
                                thisR.AppendChild(t); //<r> 包含 m_rNode
                                t.SetAttribute("i", Util.GetAttribute(c, "i"));
                                t.SetAttribute("s", Util.GetAttribute(c, "s") != "-1" && Util.GetAttribute(c, "s") != "-3" ? Util.GetAttribute(c, "s") : "0"); //如果整行都是一样的格式编号服务器上不用每次计算随路传去
                                Util.SetAttribute(t, "bt", bt);

                                //日期的存储必须存成数 
                                if (bt == (int)EsWeb.Utility.Enum.edBaseDataTp.eDate && Util.IsDate(reV))
                                {
                                    // v is written here before formatting. When printing, it is
                                    // written again below, after getValByStyle may have changed
                                    // reV.
                                    reV = Util.dateToNumStr(reV);
                                    if (!string.IsNullOrEmpty(reV)) t.SetAttribute("v", reV);
                                }
                                else
                                    t.SetAttribute("v", reV);

                                //如果是打印需要格式化加载可视字符
                                if (useForPrint)
                                {
                                    // In this branch formatting is not skipped for WPS books, and
                                    // the print txt is set only for non-free-text fields.
                                    if (bt != (int)EsWeb.Utility.Enum.edBaseDataTp.eFreeText)
                                    {
                                        //变格式应str1 格式化应str2
                                        moFormat.getValByStyle(cName, ref reV, ref reTxt, ref areaStyle);

                                        if (Util.GetAttribute(c, "s") == "-3")
                                        {
                                            t.SetAttribute("txt", "");
                                        }
                                        else
                                            t.SetAttribute("txt", reTxt);
                                    }
                                    // Second conversion and write, so the printed v reflects the
                                    // formatted value.
                                    if (bt == (int)EsWeb.Utility.Enum.edBaseDataTp.eDate && Util.IsDate(reV))
                                    {
                                        reV = Util.dateToNumStr(reV);
                                        if (!string.IsNullOrEmpty(reV)) t.SetAttribute("v", reV);
                                    }
                                    else
                                        t.SetAttribute("v", reV);
                                }

                                // nu is rewritten after every field, so its final value reflects
                                // the whole row.
                                if (isU)
                                    Util.SetAttribute(thisR, "nu", 1);
                                else
                                    Util.SetAttribute(thisR, "nu", 0);

                                //再打印下保证freetext有合适的值 如果是打印需要格式化加载可视字符
                                if (bt == (int)EsWeb.Utility.Enum.edBaseDataTp.eFreeText)
                                {
                                    t.SetAttribute("txt", reTxt);
                                }
                            }
                        }

                        // Set on each outer pass, and finally equal to rRo*cRo.
                        Util.SetAttribute(transSh, "rn", rNo); //设置 旧的节点中不赋给默认的值
                    }
                }
            }

            // Print output is then trimmed per sheet. print_cutSheet gets tpRoot and rDat by ref,
            // and makeRcXml_getCellNotInFld receives the cs element under the template's first
            // child.
            if (useForPrint)
            {
                print_cutSheet(ref tpRoot, ref rDat, sh);
                XmlElement cs2 = (XmlElement)tpRoot.FirstChild.SelectSingleNode("cs");
                makeRcXml_getCellNotInFld(cs2, sh);
            }

            // The rc wrapper is what _CreateRepCase's XPath rc/d/t/r/f expects.
            if (topTagIsRc) 
            {
                XmlElement nd = reDoc.CreateElement("rc");
                nd.AppendChild(rDat);
                return nd.OuterXml;
            }
            else return rDat.OuterXml;
        }
        /// <summary>
        /// Produces the report file through the ESCalCln10 client and returns its path.
        /// </summary>
        internal string _CreateRepCase(XmlElement tpRoot, string rootPath, string tmpFile, string rtfIds, string formFileName)
        {
            // Values always come from moTpRoot, because null is passed here. The tpRoot argument
            // only chooses the template XML sent along.
            string xmlStr = makeRcXml(null, true, false, -1);

            string tpXml = tpRoot != null ? tpRoot.OuterXml : moTpRoot.OuterXml; //打印输出服务没有主表结构按完全匹配输出

            // rtfIds is a comma list of field ids. Every <f> whose i is not listed keeps its
            // element and txt but has v cleared. For example, rtfIds "5,7" leaves v only on fields
            // 5 and 7.
            if (!string.IsNullOrEmpty(rtfIds))
            {
                string[] ids = Util.ToArray(rtfIds, ",");

                XmlDocument tempDoc = new XmlDocument();
                tempDoc.LoadXml(xmlStr);
                foreach (XmlNode fld in tempDoc.SelectNodes("rc/d/t/r/f"))
                {
                    if (!ids.Contains(Util.GetAttribute(fld, "i")))
                        Util.SetAttribute(fld, "v", "");
                }

                xmlStr = tempDoc.OuterXml;
            }

            // A non-zero ErrNumber after ExcelOption is raised as an Exception carrying ErrDesc,
            // so no path is returned on failure.
            ESCalCln10.ESWebCln aSvr = new ESCalCln10.ESWebCln();
            aSvr.ExcelOption(tmpFile, rootPath, formFileName, tpXml, xmlStr, "", false, "");
            if (aSvr.ErrNumber != 0) throw new Exception(aSvr.ErrDesc);

            // The returned path joins rootPath, formFileName and tmpFile's extension. For example,
            // "out", "f1" and "a.xlsx" give out\f1.xlsx on Windows.
            var extName = Path.GetExtension(tmpFile);
            //返回写成WebAtt可以访问的http的格式
            return rootPath + Path.DirectorySeparatorChar + formFileName + extName;
        }
        /// <summary>
        /// Read-only books are never touched. Otherwise the book's data is pushed to the local
        /// database, the server-side auto-id rules run, and any values they return are shown on the
        /// fields.
        /// </summary>
        public void ApplyRulesOnAutoIdsBeforeSave()
        {
            if (thisBook.IsReadOnly)
            {
                return;
            }

            // Case_FillPropFromLocal1 runs first because the list of auto-id fields is read from
            // m_oFillProp, which it prepares.
            Case_FillPropFromLocal1();
            if (string.IsNullOrWhiteSpace(m_oFillProp.fldIdsHasAutoIdBeforeSave))
            {
                return;
            }

            // 取出本工作簿中具有自动流水的字段所对应的数据表列表
            string tabNames = "";
            // Only fields found in m_oTabs that belong to non-simple tables contribute their
            // table's local name to tabNames.
            var fldIdsHasAutoIdBeforeSaveArray = m_oFillProp.fldIdsHasAutoIdBeforeSave.Split(',');
            foreach (string fldIdHasAutoIdBeforeSave in fldIdsHasAutoIdBeforeSaveArray)
            {
                var tmpFld = m_oTabs.GetFld(fldIdHasAutoIdBeforeSave);
                if (tmpFld != null)
                {
                    var tmpTab = tmpFld.Parent;
                    if (tmpTab.Style != CESEnum_TabStyle.simple)
                    {
                        Pubfunc.f_appItemToList(tmpTab.LocalName, ref tabNames, ",", false);
                    }
                }
            }


            XlRng aRng = null;
            // 把本工作簿的表中数据取到本地数据库的全环境下
            moBaseBook.xl_2_localDb(aRng, tabNames, false);

            // 取出自动流水规则
            string reDoc = "";


            // The connection uses the local database key of m_conn. On failure the error is echoed
            // and nothing is applied.
            cESM aESM = new cESM();
            //然后提交自动规则触发
            aESM.Connect(m_conn, "", Util.localDbKey(m_conn));
            if (!aESM.CreAutoIdBeforeSave(thisBook.kk, thisBook.RtId, thisBook.wftId, thisBook.RcId, thisBook.WiId, ref reDoc))
            {
                this.EchoErr(aESM);
                return;
            }

            // An empty reply means no rule produced values, so the fields stay as they are.
            if (string.IsNullOrEmpty(reDoc))
            {
                return;
            }
            showDataOnFlds(reDoc, false);
        }
        /// <summary>
        /// Runs the given rules through a new Rules instance, then refreshes affected charts and
        /// conditional formats, and returns a combined result object.
        /// </summary>
        internal object ApplyRules(string userBy, List<string> rules, List<RuleInputParam> inputs, int sh = -1, int r = -1, int c = -1,bool wps=false , bool ordExec = false)
        {
            Rules aRules = new Rules(this, m_conn);

            bool hasOp = false; //有操作
            bool expanded = false; //在exlienvent份公式视图中被调用

            // mhResult must exist before Rule_Apply and MakeResult, because both the chart and
            // format steps and MakeResult read its values.
            if (mhResult == null)
            {
                mhResult = new Dictionary<string, Dictionary<string, object>>();
            }

            string ret = "";
            string retErr = "";

            // hasOp, expanded, ret (ids of pictures to open) and retErr come back through ref and
            // drive what MakeResult and the later Mixins add.
            aRules.Rule_Apply(userBy, rules, inputs, ref hasOp, ref expanded, ref ret, ref retErr, false, sh, r, c, -1, -1, !ordExec);




            #region 强制重新计算所有图表
            // Keyed by chart number, so a chart hit by several changed cells is exported only
            // once.
            Dictionary<string, string> hGotNo = new Dictionary<string, string>();//缓存第几个图表已监控过
            ArrayList chartRt = new ArrayList();//监控是本次计算中由触发而变化的图表  图表的Name
            if (moChartsRoot != null && mhResult  != null && mhResult.Count > 0)//有变化的
            {
                foreach (Dictionary<string, object> o in mhResult .Values)
                {
                    // Changed cells store a 0-based sheet index, while chart items use 1-based
                    // sheet numbers.
                    var aSh = Convert.ToInt32(o["t"]) + 1;//在图表的里面sheet实体索引直接加1  
                    var r1 = Convert.ToInt32(o["r"]);
                    var c1 = Convert.ToInt32(o["c"]);
                    // Selects each chart that has a type 0 item whose range contains the changed
                    // cell. For example, r1=5 matches an item with r1=3 and r2=8.
                    foreach (XmlElement item in moChartsRoot.SelectNodes("chart[descendant::item[@type=0 and @sheet=" + aSh + " and @r1<=" + r1 + " and @r2>=" + r1 + " and @c1<=" + c1 + " and @c2>=" + c1 + "]]"))
                    {
                        var no = item.GetAttribute("no");
                        if (hGotNo.ContainsKey(no)) continue;
                        hGotNo.Add(no, no);
                        ESFormat aEsFmt = new ESFormat(moTpRoot.SelectSingleNode("WebContent").SelectSingleNode("sts") as XmlElement);
                        try
                        {
                            // A chart whose export throws is skipped and not added to chartUrl.
                            EsMsChart.ExportOneChartImage(item, m_oXlBookData.cells, aEsFmt, moTpRoot);
                            chartRt.Add("chartImg" + item.GetAttribute("sheet") + "_" + item.GetAttribute("no"));
                        }
                        // ReSharper disable once EmptyGeneralCatchClause
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            #endregion

            //应用条件格式
            if (this.AppApplyConditionFormat || (m_conn.loginInfo.loginType != CESEnum_LoginType.logIESWeb
                && m_conn.loginInfo.loginType != CESEnum_LoginType.logPC && m_conn.loginInfo.loginType != CESEnum_LoginType.logPC))
            {
                // Reached when AppApplyConditionFormat is set or the login type is neither
                // logIESWeb nor logPC.
                Dictionary<string, ESWebFmtCond> fhFmtCondCache = new Dictionary<string, ESWebFmtCond>();
                var fmtConds = m_oWebContentHelper.GetAllFcs(thisBook.kk);
                if (fmtConds != null && fmtConds.Count > 0)
                {
                    if (mhResult != null && mhResult.Count > 0)
                    {
                        // Only conditions tied to the ids of changed cells are fetched. With no
                        // changes the cache stays empty and nothing is applied.
                        var affectIds = from m in mhResult.Values select (m["id"] as string);
                        fhFmtCondCache = m_oWebContentHelper.getFmtConditionByParam(fmtConds, affectIds);
                    }
                    if (fhFmtCondCache.Count > 0)
                    {
                        // appFmtCondition gets mhResult by ref, so format changes travel back in
                        // the same result list.
                        moCalculator.appFmtCondition(fhFmtCondCache, ref mhResult);
                    }
                }

            }

            var ret1 = MakeResult(expanded, hasOp, ret);
            if (chartRt != null && chartRt.Count > 0) //如果有图表要重新导出的
                ret1 = Util.Mixin(ret1, new { chartUrl = chartRt }); //局部刷新的时候同样以后台为准

            if (!string.IsNullOrEmpty(retErr))
            {
                // wordExist is reported only when the rules returned an error text.
                ret1 = Util.Mixin(ret1, new { wordExist = WordFileExist() });
            }

            if (aRules.ContainsUpdRule) {
                ret1 = Util.Mixin(ret1, new { ContainsUpdRule = true });
            }
            return ret1;
        }

        // 填充页面（excel sheet页所有区域按照字段填充一遍包括.net）后是否需要有保存动作(validate & save)
        public bool CanAutoSaveAfterFill() // fillprocess
        {
            // Without configured fields there is never an automatic save.
            if (string.IsNullOrEmpty(thisBook.AutoSaveFillRtfIds))
            {
                return false;
            }
            // 新档
            // 如果没有配置fill后自动保存则不需要保存（直接返回）
            // 如果配置了，则需要进行比对配置的字段，比对字段没有填充数据则不需要保存
            if (!thisBook.IsNew)
            {
                // 旧档，比较本地和数据库里的值
                if (thisBook.vInDb == null || thisBook.vInDb.Count == 0)
                {
                    // For an existing book, no loaded database values means there is nothing to
                    // compare, so no save.
                    return false;
                }
            }
            // vInDb里面存储了要自动保存的字段对应的本地值
            // 比较vInDb的本地值和于数据库的值
            var fhFldIdsWithTabIdAndAreaIdArray = thisBook.AutoSaveFillRtfIds.Split(',');
            var bCanNotAutoSave = false; // 可以自动保存
            var bNeedAutoSave = false; // 是否需要自动保存
            foreach (var fldIdWithTabId in fhFldIdsWithTabIdAndAreaIdArray)
            {
                // Each entry is "tabId.fieldId". For example, "12.34" looks up table 12 and field
                // 34. A malformed entry makes int.Parse throw, and unknown tables or fields are
                // skipped.
                var iTabId = int.Parse(fldIdWithTabId.Split('.')[0]);
                var iRtfId = int.Parse(fldIdWithTabId.Split('.')[1]);
                // 根据RtfId获取字段
                var tmpTab = Tabs.ItemById(iTabId);
                if (tmpTab == null)
                {
                    continue;
                }
                var autoSaveFillFld = tmpTab.Flds.Find(fld => fld.fldId == iRtfId);
                // 取值
                if (autoSaveFillFld != null)
                {
                    // The field's first cell is read from the 1-based sheet id and range start,
                    // converted to the 0-based indices of cells.
                    object autoSaveFillFldValObj = m_oXlBookData.cells[tmpTab.SheetId - 1][autoSaveFillFld.Rng.r1 - 1][autoSaveFillFld.Rng.c1 - 1].v;
                    if (autoSaveFillFldValObj == null || string.IsNullOrEmpty(autoSaveFillFldValObj.ToString()))
                    {
                        // 新档，如果配置了某些fill字段作为自动保存，有填充值则进行自动保存，否则不保存，不检查其他字段是否改变
                        bCanNotAutoSave = true;
                        // Any configured field left empty cancels the save for new and existing
                        // books alike.
                        break;
                    }
                    else if (!thisBook.IsNew)
                    {
                        // 旧档
                        // 进行和数据库数据值的对比，数据库没有存储该字段则不进行自动保存
                        // 数据库里面存在该字段，进行值的比较，有改动则需要保存
                        if (autoSaveFillFld.BaseType == CESEnum_BaseType.esBaseTypeDate && autoSaveFillFldValObj != null && !string.IsNullOrEmpty(autoSaveFillFldValObj.ToString()))
                        {
                            // Date cells are parsed to DateTime, so the comparison with the
                            // database value is made on dates rather than text.
                            autoSaveFillFldValObj = DateTime.Parse(autoSaveFillFldValObj.ToString());
                        }

                        // vInDb keys are "F" plus the field id, matching the column names selected
                        // in GetAutoSaveFillRtfValFromLocal. A field absent there cancels the
                        // save.
                        if (!thisBook.vInDb.ContainsKey("F" + iRtfId))
                        {
                            bCanNotAutoSave = true;
                            break;
                        }
                        else
                        {
                            if (!thisBook.vInDb["F" + iRtfId].Equals(autoSaveFillFldValObj))
                            {
                                bNeedAutoSave = true;
                                continue;
                            }
                        }
                    }
                }
            }
            // A new book saves once all configured fields are filled. An existing one saves only
            // if at least one field differs from the database.
            return bCanNotAutoSave ? false : (thisBook.IsNew || bNeedAutoSave);
        }

        /// <summary>
        /// 从本地读取需要自动保存的字段的值
        /// </summary>
        private void GetAutoSaveFillRtfValFromLocal()
        {
            // Loads into thisBook.vInDb the stored values that CanAutoSaveAfterFill compares
            // against, or sets it to null when there is nothing to load.
            if (string.IsNullOrEmpty(thisBook.AutoSaveFillRtfIds))
            {
                thisBook.vInDb = null;
                return;
            }

            // 14877.179,14878.180,14879.181,14880.182,14883.185,14882.184
            var fhFldIdsWithTabIdAndAreaIdArray = thisBook.AutoSaveFillRtfIds.Split(',');
            var fhFldIdsArray = "";
            var tabNames = "";
            foreach (var fldIdWithTabId in fhFldIdsWithTabIdAndAreaIdArray)
            {
                var iTabId = int.Parse(fldIdWithTabId.Split('.')[0]);
                var iRtfId = int.Parse(fldIdWithTabId.Split('.')[1]);
                // 根据RtfId获取字段
                var tmpTab = Tabs.ItemById(iTabId);
                if (tmpTab == null)
                {
                    continue;
                }
                var autoSaveFillFld = tmpTab.Flds.Find(fld => fld.fldId == iRtfId);
                if (autoSaveFillFld != null)
                {
                    // F2.1,T1,
                    Pubfunc.f_appItemToList("T" + iTabId, ref tabNames, ",", false);
                    // For example, entries "12.34,12.35" give the query select F34,F35 from T12
                    // where kk=?.
                    Pubfunc.f_appItemToList("F" + iRtfId, ref fhFldIdsArray, ",", false);
                }
            }

            // 如果没有对应的数据表，则返回空
            if (fhFldIdsArray == "" || tabNames == "")
            {
                thisBook.vInDb = null;
                return;
            }

            // Case-insensitive keys let the "F"+id lookups match whatever case the database
            // returns for column names.
            Dictionary<string, object> ret = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            string sql = string.Format("select {0} from {1} where kk=?", fhFldIdsArray, tabNames);
            cESParams aParams = new cESParams();
            aParams.SetText(0, "kk", thisBook.kk, false, false, null);

            // Only the first record is read. An empty result leaves vInDb null, which makes an
            // existing book skip the automatic save.
            using (var rs = m_oLocalDba.ExecQuery(sql, aParams, null))
            {
                // 如果记录集为空的话
                if (rs.eof)
                {
                    thisBook.vInDb = null;
                    return;
                }
                for (var i = 0; i < rs.fieldCount; i++)
                {
                    ret.Add(rs.get_fieldName(i), rs.get_fields(i));
                }
            }
            thisBook.vInDb = ret;
        }
        /// <summary>
        /// True only when workDir/wordTmpFile exists and directly contains at least one file.
        /// Subdirectories alone do not count.
        /// </summary>
        internal bool WordFileExist()
        {
            string wordTmpPath = m_conn.loginInfo.workDir + Path.DirectorySeparatorChar + "wordTmpFile" + Path.DirectorySeparatorChar;
            if (!Directory.Exists(wordTmpPath))
            {
                return false;
            }
            var exist = Directory.GetFiles(wordTmpPath);
            if (exist.Length == 0)
            {
                return false;
            }
            return true;
        }
        internal bool ExecStopCond(string ruleId, CESEnum_RuleQryStopCondJudgeAt judgeAt)
        {
            // A fresh Rules instance per call, as in ExecStartCond and ApplyRules.
            Rules aRules = new Rules(this, m_conn);
            return aRules.ExecStopCond(ruleId, judgeAt);
        }
        internal bool ExecStartCond(string ruleId)
        {
            Rules aRules = new Rules(this, m_conn);
            return aRules.ExecStartCond(ruleId);
        }
        /// <summary>
        /// Builds the object returned by ApplyRules, starting from success equal to expanded and
        /// extending it with each Util.Mixin call.
        /// </summary>
        private object MakeResult(bool expanded, bool bHasOps, string openIds)
        {
            var ret = (object)new { success = expanded };

            if (!expanded && bHasOps)
            {
                // Combo data is reloaded from the local database only when the rules performed
                // operations and the book is not expanded.
                var cboRec = localDB.GetCboDatas(m_oLocalDba, thisBook.kk);
                ret = Util.Mixin(ret, new { cboDats = cboRec });
            }

            if (!string.IsNullOrEmpty(openIds))
            {
                var ids = Util.ToArray(openIds, ",");
                // Each comma-separated picture number becomes a GetPic address with a session
                // token.
                var colImgs = from i in ids
                              select _buildOpenImgUrl(i);
                ret = Util.Mixin(ret, new { openImgUrls = colImgs });
            }

            // Non-expanded calls return only the changed cells in mhResult, while expanded calls
            // return the whole book data instead.
            if (!expanded)
            {
                return Util.Mixin(ret, new { result = mhResult.Values });
            }
            else
            {
                return Util.Mixin(ret, new { cellColl = m_oXlBookData });
            }
        }

        /// <summary>The address of the picture numbered no, as the file controller's GetPic serves it to this session.</summary>
        private string _buildOpenImgUrl(string no)
        {
            // tk is Util.Md5 of the number followed by the session id. For example, number "7"
            // hashes "7" plus sesId, so a token only matches within the same session.
            return "File/GetPic?no=" + System.Web.HttpUtility.UrlEncode(no) + "&tk=" + Util.Md5(no + m_conn.loginInfo.sesId);
        }
        #endregion
    }
}
